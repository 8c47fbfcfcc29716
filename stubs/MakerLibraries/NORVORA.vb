' Stand-in for the maker's NORVORA library, which is not here (see README): only the members
' that J2Dialogue and the card payments library call, each doing its work on this machine.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Xml.Linq

Namespace NORVORA

    ''' <summary>The host program's application object, handed in by the program.</summary>
    Public Interface ioApp
        ReadOnly Property AppDesktop As System.Windows.Forms.Form
    End Interface

    Public Module StringExtensions

        ''' <summary>The FS (file separator) control character, 28.</summary>
        Public Const vbFS As String = ChrW(28)

        <Extension>
        Public Function IsNullOrEmpty(ByVal value As String) As Boolean
            Return String.IsNullOrEmpty(value)
        End Function

        Public Function Replicate(ByVal value As String, ByVal count As Integer) As String
            Return String.Concat(Enumerable.Repeat(value, count))
        End Function

        <Extension>
        Public Function EqualsAny(ByVal value As String, ByVal ParamArray candidates() As String) As Boolean
            Return candidates.Contains(value)
        End Function

        <Extension>
        Public Function ToByteArray(ByVal value As String) As Byte()
            Return System.Text.Encoding.UTF8.GetBytes(value)
        End Function

        ''' <summary>The document's text, led by its XML declaration where it has one.</summary>
        <Extension>
        Public Function ToXMLString(ByVal document As XDocument) As String
            If document.Declaration Is Nothing Then Return document.ToString
            Return document.Declaration.ToString & vbCrLf & document.ToString
        End Function

    End Module

    Public Module Binary

        Public Function FlagTest(ByVal value As Integer, ByVal flag As Integer) As Boolean
            Return (value And flag) = flag
        End Function

    End Module

    ''' <summary>
    ''' Reads whether a key is held down. On an X display the keyboard is read through libX11;
    ''' without one no key counts as held.
    ''' </summary>
    Public Module VirtualKey

        Public Enum enumVKey
            SHIFT = &H10
            LCONTROL = &HA2
            VK_SHIFT = &H10
            VK_LCONTROL = &HA2
        End Enum

        <DllImport("libX11.so.6")>
        Private Function XOpenDisplay(ByVal name As IntPtr) As IntPtr
        End Function

        <DllImport("libX11.so.6")>
        Private Function XKeysymToKeycode(ByVal display As IntPtr, ByVal keysym As IntPtr) As Byte
        End Function

        <DllImport("libX11.so.6")>
        Private Function XQueryKeymap(ByVal display As IntPtr, <Out> ByVal keys() As Byte) As Integer
        End Function

        Private _Display As IntPtr = IntPtr.Zero
        Private ReadOnly _Lock As New Object

        Public Function KeyState(ByVal key As enumVKey) As Boolean
            ' X keysyms: Control_L, and Shift_L with Shift_R for either Shift.
            Dim keysyms As Integer() = If(key = enumVKey.LCONTROL, {&HFFE3}, {&HFFE1, &HFFE2})
            Try
                SyncLock _Lock
                    If String.IsNullOrEmpty(System.Environment.GetEnvironmentVariable("DISPLAY")) Then Return False
                    If _Display = IntPtr.Zero Then _Display = XOpenDisplay(IntPtr.Zero)
                    If _Display = IntPtr.Zero Then Return False
                    Dim keys(31) As Byte
                    XQueryKeymap(_Display, keys)
                    Return keysyms.Any(Function(k)
                                           Dim code As Byte = XKeysymToKeycode(_Display, New IntPtr(k))
                                           Return code <> 0 AndAlso (keys(code \ 8) And (1 << (code Mod 8))) <> 0
                                       End Function)
                End SyncLock
            Catch ex As DllNotFoundException
                Return False
            End Try
        End Function

    End Module

    ''' <summary>A reversible voucher number cipher, with a key of this stand-in's own.</summary>
    Public Module Crypt

        Private ReadOnly _Key As Byte() = System.Text.Encoding.ASCII.GetBytes("StandInVoucherKy")

        Private Function Transform(ByVal data As Byte(), ByVal encrypt As Boolean) As Byte()
            Using aes As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
                aes.Key = _Key
                aes.IV = _Key
                Dim transformer = If(encrypt, aes.CreateEncryptor(), aes.CreateDecryptor())
                Return transformer.TransformFinalBlock(data, 0, data.Length)
            End Using
        End Function

        Public Function EncryptVoucherNo(ByVal voucherNo As ULong) As String
            Return Convert.ToBase64String(Transform(BitConverter.GetBytes(voucherNo), True))
        End Function

        Public Function DecryptVoucherNo(ByVal encryptedVoucherNo As String) As ULong
            Return BitConverter.ToUInt64(Transform(Convert.FromBase64String(encryptedVoucherNo), False), 0)
        End Function

    End Module

    Namespace J2Errors

        Public Class myAppException
            Inherits Exception
        End Class

    End Namespace

    Namespace J2EventArg

        Public Class ErrorEventArgs
            Inherits EventArgs

            Public ReadOnly Property [Error] As Exception

            Public Sub New(ByVal ex As Exception)
                [Error] = ex
            End Sub

        End Class

    End Namespace

    Namespace J2Logs

        ''' <summary>The Windows event log is not here: each entry goes to standard error with its level.</summary>
        Public Module modLog

            Private Sub Write(ByVal level As String, ByVal message As String)
                Console.Error.WriteLine("[{0}] {1}", level, message)
            End Sub

            Public Sub LogError(ByVal ex As Exception)
                Write("Error", ex.ToString)
            End Sub

            Public Sub WriteErrorToEventLog(ByVal ex As Exception, ByVal eventID As Integer)
                Write("Error", ex.ToString)
            End Sub

            Public Sub WriteInfoToEventLog(ByVal message As String, ByVal eventID As Integer)
                Write("Information", message)
            End Sub

            Public Sub WriteWarningToEventLog(ByVal message As String, ByVal eventID As Integer)
                Write("Warning", message)
            End Sub

        End Module

    End Namespace

End Namespace
