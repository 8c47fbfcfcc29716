Imports System.Globalization
Imports System.Text

''' <summary>
''' One message sent to or received from the HSBC GPE terminal. On the wire it is ASCII framed
''' by STX and ETX, laid out as the XPayMessage module describes: STX, protocol type (2),
''' protocol version (2), terminal id (8), date-time yyMMddHHmmss (12), tags (4), the length of
''' the data fields in hex (4), the data fields, each FS + a one-letter key + its value, the
''' CRC16 of the data fields in hex (4), ETX.
''' Fields: M the kind of message (SALE, REFUND, REVERSAL, ACK, ACTIVITY, RESULT, CONFIRM);
''' A the amount and B the cashback, in pounds with two decimals; R the response code (up to 10
''' is accepted); T the outcome ("00" approved, "04" approved offline, "10" declined); U the
''' approval code; N the terminal's transaction number; X a text for the display.
''' </summary>
Public Class GPEMessage

    Private Const STX As Char = ChrW(2)
    Private Const ETX As Char = ChrW(3)
    Private Const K_Header As String = "B001        "
    Private Const K_Tags As String = "0000"
    Private Const K_DateTimeFormat As String = "yyMMddHHmmss"
    Private Const K_Digits As String = "0123456789ABCDEF"

    Private _MessageType As enumGPEMessageType = enumGPEMessageType.NotSetYet

    Public Property DateTimeValue As Date = Now
    Public Property Processed As Boolean = False
    Public Property CorrectlyFormatted As Boolean = True
    Public Property ErrorMessage As String = ""
    Public ReadOnly Property DataFields As New Dictionary(Of Char, String)

    Public ReadOnly Property IsActivityMessage As Boolean
        Get
            Return DataFields.ContainsKey("M"c) AndAlso DataFields("M"c) = "ACTIVITY"
        End Get
    End Property

    ''' <summary>
    ''' NotApplicable without an R field; codes up to and including 10 are accepted, higher
    ''' ones rejected.
    ''' </summary>
    Public ReadOnly Property Response As enumResponse
        Get
            If Not DataFields.ContainsKey("R"c) Then Return enumResponse.NotApplicable
            Return If(CInt(DataFields("R"c)) <= 10, enumResponse.Accepted, enumResponse.Rejected)
        End Get
    End Property

    Private Shared Function NewRequest(sKind As String, Amount As Decimal, Cashback As Decimal) As GPEMessage
        Dim oMessage As New GPEMessage With {._MessageType = enumGPEMessageType.Sent}
        oMessage.DataFields("M"c) = sKind
        oMessage.DataFields("A"c) = Amount.ToString("F2", CultureInfo.InvariantCulture)
        oMessage.DataFields("B"c) = Cashback.ToString("F2", CultureInfo.InvariantCulture)
        Return oMessage
    End Function

    ''' <summary>A sale request, or a refund request when lReturns is True.</summary>
    Public Shared Function GetSaleRequest(Sale As Decimal, Cashback As Decimal, lReturns As Boolean) As GPEMessage
        Return NewRequest(If(lReturns, "REFUND", "SALE"), Sale, Cashback)
    End Function

    ''' <summary>The reversal request of this authorised transaction, naming its N and U.</summary>
    Public Function GetRefundRequest(Amount As Decimal, Cashback As Decimal) As GPEMessage
        Dim oMessage As GPEMessage = NewRequest("REVERSAL", Amount, Cashback)
        oMessage.DataFields("N"c) = DataFields("N"c)
        oMessage.DataFields("U"c) = DataFields("U"c)
        Return oMessage
    End Function

    ''' <summary>The confirmation sent back for this final response.</summary>
    Public Function GetConfirmationMessage() As GPEMessage
        Dim oMessage As New GPEMessage With {._MessageType = enumGPEMessageType.Sent}
        oMessage.DataFields("M"c) = "CONFIRM"
        If DataFields.ContainsKey("N"c) Then oMessage.DataFields("N"c) = DataFields("N"c)
        Return oMessage
    End Function

    Private Shared Function ToHex(iValue As Integer) As String
        Return J2.J2Convert.modConvert.Base(10, 16, iValue.ToString, K_Digits).PadLeft(4, "0"c)
    End Function

    Private Shared Function CRC16(sFields As String) As String
        Return ToHex(J2.VFPEquivalent.myVFPSys2007(sFields, 0, J2.VFPEquivalent.enumCRCFlags.None))
    End Function

    Private Function GetFieldsString() As String
        Return String.Concat(DataFields.Select(Function(f) vbFS & f.Key & f.Value))
    End Function

    Public Function GetRequestByteArray() As Byte()
        Dim sFields As String = GetFieldsString()
        Return Encoding.ASCII.GetBytes(String.Concat(STX, K_Header, DateTimeValue.ToString(K_DateTimeFormat, CultureInfo.InvariantCulture),
                                                     K_Tags, ToHex(sFields.Length), sFields, CRC16(sFields), ETX))
    End Function

    Public Function GetConfirmationByteArray() As Byte()
        Return GetRequestByteArray()
    End Function

    ''' <summary>
    ''' Reads a received frame. A bad frame does not throw: CorrectlyFormatted is then False and
    ''' ErrorMessage says why.
    ''' </summary>
    Public Shared Function ParseByteArray(baData() As Byte) As GPEMessage
        Dim oMessage As New GPEMessage With {._MessageType = enumGPEMessageType.Received}
        Try
            Dim sFrame As String = Encoding.ASCII.GetString(baData)
            ' STX and the header take 33 characters; the CRC and ETX 5 more.
            If sFrame.Length < 38 OrElse sFrame(0) <> STX OrElse sFrame(sFrame.Length - 1) <> ETX Then
                Throw New FormatException("The message is not framed by STX and ETX.")
            End If
            oMessage.DateTimeValue = Date.ParseExact(sFrame.Substring(13, 12), K_DateTimeFormat, CultureInfo.InvariantCulture)
            Dim iLength As Integer = Convert.ToInt32(sFrame.Substring(29, 4), 16)
            If sFrame.Length <> iLength + 38 Then Throw New FormatException("The data length does not match the message.")
            Dim sFields As String = sFrame.Substring(33, iLength)
            If sFrame.Substring(33 + iLength, 4) <> CRC16(sFields) Then Throw New FormatException("The CRC16 does not match the data fields.")
            For Each sField In sFields.Split({vbFS}, StringSplitOptions.RemoveEmptyEntries)
                oMessage.DataFields(sField(0)) = sField.Substring(1)
            Next
        Catch ex As Exception
            oMessage.CorrectlyFormatted = False
            oMessage.ErrorMessage = ex.Message
        End Try
        Return oMessage
    End Function

    Private Shared Function FieldName(cKey As Char) As String
        Select Case cKey
            Case "M"c : Return "Message"
            Case "A"c : Return "Amount"
            Case "B"c : Return "Cashback"
            Case "R"c : Return "Response code"
            Case "T"c : Return "Outcome"
            Case "U"c : Return "Approval code"
            Case "N"c : Return "Transaction number"
            Case "X"c : Return "Display text"
            Case Else : Return "Field"
        End Select
    End Function

    ''' <summary>A readable text of the message, a line for each field.</summary>
    Public Function GetDescription() As String
        Dim sb As New StringBuilder(String.Format("{0} {1:yyyy-MM-dd HH:mm:ss}", _MessageType, DateTimeValue))
        If Not CorrectlyFormatted Then sb.Append(" incorrectly formatted: " & ErrorMessage)
        For Each oField In DataFields
            sb.AppendLine().AppendFormat("{0} ({1}): {2}", FieldName(oField.Key), oField.Key, oField.Value)
        Next
        Return sb.ToString
    End Function

End Class
