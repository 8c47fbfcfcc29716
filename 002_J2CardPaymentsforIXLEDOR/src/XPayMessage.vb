' Supplies the XML documents exchanged with the card server and the check that decides when enough
' bytes of an incoming message are buffered. The request builders delegate to
' PaxA920_XPay.Common.LegacyPOS. XPayProtocol calls AllDataReceived after each read on both the
' main and auxiliary channels, before parsing what was collected.
Imports System.Net.Sockets

Imports J2_Card_Payments_for_IXLEDOR.ISO
Imports System.Text
Imports System.Xml.Linq


Public Class XPayMessage

    Private Const MESSAGE_LENGTH_FORMAT_STRING As String = "000000000000"
    Private Const K_LengthOfMessageLengthReceived As Integer = 4 * 2 '4 Bytes==> 4*2 Hexa Characters. E.g. 000016F4
    Private Const K_LengthOfMessageLengthSent As Integer = 6 * 2 '6 Bytes==> 6*2 Hexa Characters. E.g. '00000016F4.'

    ''' <summary>
    ''' True once the buffer holds at least eight bytes and at least the length
    ''' GetLengthOfNextMessage reports; since that method returns 0, eight bytes suffice. AndAlso
    ''' matters here: GetLengthOfNextMessage decodes the first eight bytes and would throw on a
    ''' shorter array.
    ''' </summary>
    Public Shared Function AllDataReceived(baDataReceived() As Byte) As Boolean
        Return baDataReceived.Length >= K_LengthOfMessageLengthReceived AndAlso baDataReceived.Length >= XPayMessage.GetLengthOfNextMessage(baDataReceived)
    End Function

    ''' <summary>
    ''' Starts from the blank device request and sets RequestType on the first Device element among
    ''' its descendants to the output constant; callers then adjust the result further.
    ''' </summary>
    Public Shared Function GetBlankDeviceResponse() As XDocument
        Dim os As XDocument = PaxA920_XPay.Common.LegacyPOS.DeviceRequest.BlankDeviceRequest
        os...<Device>.@<RequestType> = PaxA920_XPay.Common.LegacyPOS.CONST_RequestType_Output

        Return os

    End Function
    Public Shared Function GetSaleRequest(transactionAmount As Decimal, cashbackAmount As Decimal, lReturns As Boolean) As XDocument
        Dim xdPayLoad As XDocument = PaxA920_XPay.Common.LegacyPOS.NewXPayRequest()

        Return xdPayLoad
    End Function
    ''' <summary>
    ''' Decodes the first eight bytes as ASCII into sRecordLength and returns 0. ASCII.GetString
    ''' throws ArgumentException when fewer than eight bytes are passed.
    ''' </summary>
    Public Shared Function GetLengthOfNextMessage(ByVal baDataReceived() As Byte) As Integer
        Dim sRecordLength As String = System.Text.ASCIIEncoding.ASCII.GetString(baDataReceived, 0, K_LengthOfMessageLengthReceived)
        Return 0
    End Function

    Public Shared Function GetReversalRequest(transactionAmount As Decimal, cashbackAmount As Decimal, sTransactionSTAN As String, sApprovalCode As String, lReturns As Boolean) As XDocument
        Dim xdPayLoad As XDocument = PaxA920_XPay.Common.LegacyPOS.NewXPayRequest()

        Return xdPayLoad
    End Function


End Class
