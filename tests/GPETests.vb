Imports System.Net
Imports System.Net.Sockets

Public Class GPETests

    ''' <summary>
    ''' A Shared ReadOnly field is initialised once, on first use of the class, so one terminal
    ''' thread serves every test here.
    ''' </summary>
    Private Shared ReadOnly TerminalPort As Integer = StartTerminal()

    Friend Shared Function FreePort() As Integer
        ' Port 0 makes the system pick an unused port; the listener is stopped at once so the
        ' caller can bind it, or, as in TerminalNotThere, connect to a port nobody listens on.
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        ' Assigning to the function name sets the return value, which is read before Stop releases
        ' the port.
        FreePort = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
    End Function

    Private Shared Function StartTerminal() As Integer
        Dim iPort As Integer = FreePort()
        ' The terminal's Main runs on its own thread; IsBackground lets the test process exit
        ' while it is still running.
        Dim oThread As New Thread(Sub() GPETerminal.GPETerminal.Main({iPort.ToString})) With {.IsBackground = True}
        oThread.Start()
        ' There is no readiness signal, so the 500 ms pause gives the terminal time to start
        ' listening before the first test connects.
        Thread.Sleep(500)
        Return iPort
    End Function

    ''' <summary>A listener of the test's own that reads the request and answers with the bytes given, in two parts as a network may deliver them, or nothing.</summary>
    Friend Shared Function StartOwnTerminal(aReply As Byte()) As Integer
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        Task.Run(Sub()
                     Using oClient = oListener.AcceptTcpClient()
                         ' The request is read once, into a buffer of up to 6001 bytes, and its
                         ' content is ignored.
                         oClient.GetStream().Read(New Byte(6000) {}, 0, 6001)
                         If aReply IsNot Nothing Then
                             ' Writing the first four bytes, pausing and then writing the rest
                             ' makes the client's read cover a split reply; a reply shorter than
                             ' four bytes would fail here.
                             oClient.GetStream().Write(aReply, 0, 4)
                             Thread.Sleep(300)
                             oClient.GetStream().Write(aReply, 4, aReply.Length - 4)
                         End If
                         ' Holding the connection open for three seconds means a client waiting
                         ' for a Nothing reply sees no close, only silence.
                         Thread.Sleep(3000)
                     End Using
                     oListener.Stop()
                 End Sub)
        ' The port is returned at once while the task waits, and the listener accepts exactly one
        ' connection.
        Return CType(oListener.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Shared Function NewGPE(iPort As Integer, dAmount As Decimal, oEvents As List(Of String)) As HSBC_GPE
        ' Creating through the ProgID exercises the COM registration before the object is cast
        ' back to the class.
        Dim oGPE As HSBC_GPE = CType(CreateObject("J2CardPayments.HSBCGPE"), HSBC_GPE)
        AddHandler oGPE.Progress, Sub(t, m) oEvents.Add(String.Format("Progress {0}: {1}", t, m))
        AddHandler oGPE.LogData, Sub(t, m) oEvents.Add(String.Format("LogData {0}: {1}", t, m))
        oGPE.CardTerminalNameOrIP = "127.0.0.1"
        oGPE.CardTerminalListeningPort = iPort
        oGPE.TenderedAmount = dAmount
        Return oGPE
    End Function

    <Fact>
    Public Sub Sale_Approved_SkipsActivityMessagesAndConfirms()
        Dim oEvents As New List(Of String)
        Dim oGPE = NewGPE(TerminalPort, 12.5D, oEvents)
        Assert.True(oGPE.GetAuthorisation(False))
        Assert.Equal(enumResponse.Accepted, oGPE.LastAuthorisedResponse)
        ' DataFields is keyed by Char, and the terminal puts "RESULT" in field 'M' of an approved
        ' response.
        Assert.Equal("RESULT", oGPE.LastTransactionResponseObject.DataFields("M"c))
        Assert.Contains("Approval code (U):", oGPE.LastAuthorisedResponseDescription)
        Assert.Contains("Insert card", oGPE.GetFullOperationDescription)
        Assert.Contains("Progress 2: Confirmed back receipt of message", oEvents)
        Assert.StartsWith("LogData 3: Sent", oEvents.Last)
    End Sub

    <Fact>
    Public Sub Sale_AboveTheLimit_IsDeclined()
        Dim oGPE = NewGPE(TerminalPort, 150D, New List(Of String))
        Assert.True(oGPE.GetAuthorisation(False))
        ' A declined sale still returns True, as a completed exchange, but it leaves no authorised
        ' response and an empty description.
        Assert.Equal(enumResponse.Rejected, oGPE.LastTransactionResponse)
        Assert.Equal(enumResponse.NotApplicable, oGPE.LastAuthorisedResponse)
        Assert.Equal("", oGPE.LastAuthorisedResponseDescription)
    End Sub

    <Fact>
    Public Sub Refund_IsSentAsARefund()
        Dim oGPE = NewGPE(TerminalPort, 5D, New List(Of String))
        Assert.True(oGPE.GetAuthorisation(True))
        Assert.Contains("Message (M): REFUND", oGPE.GetFullOperationDescription)
        Assert.Equal(enumResponse.Accepted, oGPE.LastAuthorisedResponse)
    End Sub

    <Fact>
    Public Sub Reversal_OfTheSaleIsAuthorisedOnce_ThenRejected()
        Dim oEvents As New List(Of String)
        Dim oGPE = NewGPE(TerminalPort, 20D, oEvents)
        Assert.True(oGPE.GetAuthorisation(False))
        ' The first reversal matches the sale just authorised; the second finds it already
        ' reversed and reports Rejected (21), though GetReversal still returns True.
        Assert.True(oGPE.GetReversal())
        Assert.Contains("Progress 4: Reversal Authorised", oEvents)
        Assert.True(oGPE.GetReversal())
        Assert.Contains("Progress 9: Rejected (21)", oEvents)
    End Sub

    <Fact>
    Public Sub Reversal_WithoutAnAuthorisedSaleFails()
        Dim oEvents As New List(Of String)
        Assert.False(NewGPE(TerminalPort, 20D, oEvents).GetReversal())
        Assert.Contains("Progress 9: Could not find the last authorised transaction sale!", oEvents)
    End Sub

    <Fact>
    Public Sub BadlyFormattedReply_Fails()
        Dim oEvents As New List(Of String)
        ' The reply ends in byte 3, as a frame does, so the client stops reading but then cannot
        ' parse it.
        Dim oGPE = NewGPE(StartOwnTerminal(Text.Encoding.ASCII.GetBytes("not a frame" & ChrW(3))), 1D, oEvents)
        Assert.False(oGPE.GetAuthorisation(False))
        Assert.Contains(oEvents, Function(e) e.StartsWith("Progress 9: Confirmation Response is not correctly formatted!"))
        ' The last event is LogData of type 10, which follows the formatting failure.
        Assert.StartsWith("LogData 10:", oEvents.Last)
    End Sub

    <Fact>
    Public Sub TerminalNotThere_FailsWithTheSocketError()
        Dim oEvents As New List(Of String)
        Assert.False(NewGPE(FreePort(), 1D, oEvents).GetAuthorisation(False))
        ' "Progress 9: " is twelve characters long, so Length > 12 requires the socket error to
        ' carry some text.
        Assert.Contains(oEvents, Function(e) e.StartsWith("Progress 9: ") AndAlso e.Length > 12)
        Assert.Contains(oEvents, Function(e) e.StartsWith("LogData 9: "))
    End Sub

    <Fact>
    Public Sub CashierCancelsWithLeftCtrlShift()
        Dim oEvents As New List(Of String)
        ' With a Nothing reply the terminal never answers, so GetAuthorisation keeps waiting until
        ' the held keys cancel it.
        Dim oGPE = NewGPE(StartOwnTerminal(Nothing), 1D, oEvents)
        Assert.False(CancelWhileWaiting(Function() oGPE.GetAuthorisation(False)))
        Assert.Contains("Progress 9: User cancelled the transaction manually!", oEvents)
    End Sub

    <Fact>
    Public Sub GPEMessage_FrameReadsBack()
        Dim oSent = GPEMessage.GetSaleRequest(12.5D, 1D, False)
        Dim oRead = GPEMessage.ParseByteArray(oSent.GetRequestByteArray)
        Assert.True(oRead.CorrectlyFormatted)
        Assert.Equal(oSent.DataFields, oRead.DataFields)
        ' Only the yyMMddHHmmss form is compared, because that is the precision the frame carries.
        Assert.Equal(oSent.DateTimeValue.ToString("yyMMddHHmmss"), oRead.DateTimeValue.ToString("yyMMddHHmmss"))
    End Sub

    <Fact>
    Public Sub GPEMessage_RefusesAWrongCRCOrLength()
        Dim aFrame = GPEMessage.GetSaleRequest(12.5D, 1D, False).GetRequestByteArray
        ' The second-to-last byte is switched between "0" and "1", so it always changes; the CRC16
        ' message shows that this byte falls within the checksum.
        aFrame(aFrame.Length - 2) = If(aFrame(aFrame.Length - 2) = AscW("0"c), CByte(AscW("1"c)), CByte(AscW("0"c)))
        Dim oRead = GPEMessage.ParseByteArray(aFrame)
        Assert.False(oRead.CorrectlyFormatted)
        Assert.Contains("CRC16", oRead.ErrorMessage)
        ' Twenty bytes plus a final byte 3 make a frame that ends early, which must also be
        ' refused.
        Assert.False(GPEMessage.ParseByteArray(aFrame.Take(20).Concat({CByte(3)}).ToArray).CorrectlyFormatted)
    End Sub

End Class
