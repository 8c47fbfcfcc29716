' Stand-in for the maker's J2 library, which is not here (see README): only the members that
' the card payments library calls.
Namespace J2

    ''' <summary>Base class of settings shown in a property grid; nothing of it is called.</summary>
    Public Class myPropertyGridPropertiesClass
    End Class

    Namespace J2Convert

        Public Module modConvert

            ''' <summary>
            ''' Converts the text of a number from one base to another, each digit's value being its
            ''' position in Digits.
            ''' </summary>
            Public Function Base(ByVal FromBase As Integer, ByVal ToBase As Integer, ByVal Value As String, ByVal Digits As String) As String
                Dim number As ULong = 0
                For Each c As Char In Value.Trim
                    number = number * CULng(FromBase) + CULng(Digits.IndexOf(c))
                Next
                Dim result As String = ""
                Do
                    result = Digits(CInt(number Mod CULng(ToBase))) & result
                    number \= CULng(ToBase)
                Loop While number > 0
                Return result
            End Function

        End Module

    End Namespace

    Public Module VFPEquivalent

        Public Enum enumCRCFlags
            None = 0
        End Enum

        ''' <summary>The CRC-16 (CCITT polynomial) of the text's UTF-8 bytes, starting from Seed.</summary>
        Public Function myVFPSys2007(ByVal Text As String, ByVal Seed As Integer, ByVal Flags As enumCRCFlags) As Integer
            Dim crc As Integer = Seed And &HFFFF
            For Each b As Byte In System.Text.Encoding.UTF8.GetBytes(Text)
                crc = crc Xor (CInt(b) << 8)
                For i As Integer = 1 To 8
                    crc = If((crc And &H8000) <> 0, (crc << 1) Xor &H1021, crc << 1) And &HFFFF
                Next
            Next
            Return crc
        End Function

    End Module

End Namespace
