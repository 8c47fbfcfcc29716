' Stand-in for the XPay card server (see README): a plain console program, not a card server.
' It listens on 127.0.0.1 at the main port (11143 unless the command line names another) for
' CardServiceRequests framed by a four-byte big-endian length. For each one it connects to the
' caller's aux port (11144 unless named second) to show the amount on the CashierDisplay and to
' ask a GetMenu question, then answers on the main channel. The second menu item declines, with
' no Tender in the answer, and so does an amount above 100.00; a PaymentReversal succeeds only
' when it names a sale or refund that this stand-in approved. It prints what it receives and
' sends.
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Module XPayServer

    Private Const K_ApprovalLimit As Decimal = 100D
    Private Const K_MenuTimeOutSeconds As Integer = 6

    ''' <summary>Approval codes of the approved sales and refunds, by STAN.</summary>
    Private ReadOnly _Approved As New Dictionary(Of String, String)
    Private _LastSTAN As Integer = 0

    Public Sub Main(args As String())
        Dim iMainPort As Integer = If(args.Length > 0, CInt(args(0)), 11143)
        Dim iAuxPort As Integer = If(args.Length > 1, CInt(args(1)), 11144)
        Dim oListener As New TcpListener(IPAddress.Loopback, iMainPort)
        oListener.Start()
        Console.WriteLine("XPay card server stand-in listening on 127.0.0.1:{0}, aux port {1}", iMainPort, iAuxPort)
        Do
            Using oClient As TcpClient = oListener.AcceptTcpClient(), oStream As NetworkStream = oClient.GetStream()
                Try
                    Send(oStream, Answer(Receive(oStream), iAuxPort))
                Catch ex As Exception
                    Console.WriteLine("Connection ended: " & ex.Message)
                End Try
            End Using
        Loop
    End Sub

    Private Function ReadExactly(oStream As NetworkStream, iCount As Integer) As Byte()
        Dim aData(iCount - 1) As Byte
        Dim iRead As Integer = 0
        While iRead < iCount
            Dim iBytes As Integer = oStream.Read(aData, iRead, iCount - iRead)
            If iBytes = 0 Then Throw New IO.EndOfStreamException("The connection was closed.")
            iRead += iBytes
        End While
        Return aData
    End Function

    Private Function Receive(oStream As NetworkStream) As XDocument
        Dim aLength As Byte() = ReadExactly(oStream, 4)
        If BitConverter.IsLittleEndian Then Array.Reverse(aLength)
        Dim oDocument As XDocument = XDocument.Parse(Encoding.UTF8.GetString(ReadExactly(oStream, CInt(BitConverter.ToUInt32(aLength, 0)))))
        Console.WriteLine("Received:" & Environment.NewLine & oDocument.ToString)
        Return oDocument
    End Function

    Private Sub Send(oStream As NetworkStream, oDocument As XDocument)
        Dim aPayLoad As Byte() = Encoding.UTF8.GetBytes(oDocument.Declaration.ToString & oDocument.ToString)
        Dim aLength As Byte() = BitConverter.GetBytes(CUInt(aPayLoad.Length))
        If BitConverter.IsLittleEndian Then Array.Reverse(aLength)
        oStream.Write(aLength.Concat(aPayLoad).ToArray, 0, aLength.Length + aPayLoad.Length)
        Console.WriteLine("Sent:" & Environment.NewLine & oDocument.ToString)
    End Sub

    Private Function DeviceRequest(sRequestType As String, oContent As XElement()) As XDocument
        Return New XDocument(New XDeclaration("1.0", "UTF-8", Nothing),
                             <DeviceRequest RequestType=<%= sRequestType %> ApplicationSender="XPayStandIn" WorkstationID="" RequestID=<%= _LastSTAN + 1 %>><%= oContent %></DeviceRequest>)
    End Function

    ''' <summary>Shows the amount on the cashier's display, then asks the menu; returns the InNumber answered.</summary>
    Private Function AskCashier(iAuxPort As Integer, sAmount As String) As Integer
        Using oClient As New TcpClient("127.0.0.1", iAuxPort), oStream As NetworkStream = oClient.GetStream()
            Send(oStream, DeviceRequest("Output", {<Output OutDeviceTarget="CashierDisplay">
                                                       <TextLine>Amount <%= sAmount %></TextLine>
                                                       <TextLine>Insert card</TextLine>
                                                   </Output>}))
            Receive(oStream)
            Send(oStream, DeviceRequest("Input", {<Output OutDeviceTarget="CashierDisplay">
                                                      <TextLine>Card inserted. Amount <%= sAmount %></TextLine>
                                                      <TextLine MenuItem="1">Continue</TextLine>
                                                      <TextLine MenuItem="2">Decline card</TextLine>
                                                  </Output>,
                                                  <Input InDeviceTarget="CashierKeyboard">
                                                      <Command TimeOut=<%= K_MenuTimeOutSeconds %>>GetMenu</Command>
                                                  </Input>}))
            Return CInt(Receive(oStream).Root.<Input>.<InputValue>.<InNumber>.Value)
        End Using
    End Function

    Private Function Answer(oRequest As XDocument, iAuxPort As Integer) As XDocument
        Dim sRequestType As String = oRequest.Root.@RequestType
        Dim sAmount As String = oRequest.Root.<TotalAmount>.Value
        Dim iMenuAnswer As Integer = AskCashier(iAuxPort, sAmount)
        _LastSTAN += 1
        Dim sSTAN As String = _LastSTAN.ToString("D6")
        Dim sApprovalCode As String = (_LastSTAN * 7919 Mod 1000000).ToString("D6")
        Dim sResult As String = "Success"
        If iMenuAnswer = 2 Then
            sResult = "Declined by the cashier"
        ElseIf Decimal.Parse(sAmount, CultureInfo.InvariantCulture) > K_ApprovalLimit Then
            sResult = "Declined: amount above the limit"
        ElseIf sRequestType = "PaymentReversal" Then
            Dim oOriginal As XElement = oRequest.Root.<OriginalTransaction>.Single
            Dim sOriginalCode As String = Nothing
            If _Approved.TryGetValue(oOriginal.@STAN, sOriginalCode) AndAlso sOriginalCode = oOriginal.@ApprovalCode Then
                _Approved.Remove(oOriginal.@STAN)
            Else
                sResult = "Original transaction not found"
            End If
        Else
            _Approved(sSTAN) = sApprovalCode
        End If
        If sResult <> "Success" Then sApprovalCode = ""
        Dim oResponse As New XDocument(New XDeclaration("1.0", "UTF-8", Nothing),
                             <CardServiceResponse RequestType=<%= sRequestType %> ApplicationSender="XPayStandIn" WorkstationID="" RequestID=<%= oRequest.Root.@RequestID %> OverallResult=<%= sResult %>>
                                 <Terminal TerminalID="STANDIN1" STAN=<%= sSTAN %>/>
                                 <Tender>
                                     <TotalAmount Currency="GBP"><%= sAmount %></TotalAmount>
                                     <Authorisation ApprovalCode=<%= sApprovalCode %> CardPAN="************0119"
                                         ExpiryDate=<%= Date.Today.AddYears(2).ToString("MMyy") %> TimeStamp=<%= Date.Now.ToString("yyyy-MM-ddTHH:mm:ss.fff") %>/>
                                 </Tender>
                             </CardServiceResponse>)
        ' Declined at the menu, the operation ends before a card is tendered: no Tender element.
        If iMenuAnswer = 2 Then oResponse.Root.<Tender>.Remove()
        Return oResponse
    End Function

End Module
