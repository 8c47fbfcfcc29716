''' <summary>
''' These tests exercise TrustXPay end to end against the XPayServer module, which is started once
''' on a background thread through a shared field, and XPayProtocol directly against the
''' one-connection listeners from GPETests. When the server asks its menu question, the client shows
''' it as a dialogue, so each test that expects the menu starts ClickWhenShown before the call that
''' blocks on it. The timeout test starts no clicker and lets the server's six-second menu time-out
''' answer. Progress events and log calls are gathered as strings, so tests can check their text and
''' which came last. The server's STAN counter and approved list persist across tests, so codes are
''' checked by format, not value.
''' </summary>
Public Class XPayTests

    ''' <summary>The stand-in listens where TrustXPay's default settings look: localhost:11143, aux 11144.</summary>
    Private Shared ReadOnly ServerStarted As Boolean = StartServer()

    Private Shared Function StartServer() As Boolean
        ' The server's Main loops forever, and IsBackground lets the test process end while it is
        ' still running.
        Dim oThread As New Thread(Sub() XPayServer.XPayServer.Main({})) With {.IsBackground = True}
        oThread.Start()
        Thread.Sleep(500)
        Return True
    End Function

    Private Shared Function NewTrustXPay(dAmount As Decimal, oEvents As List(Of String)) As TrustXPay
        ' Reading ServerStarted forces the shared initialiser to run, so the server is started
        ' before the first request.
        Assert.True(ServerStarted)
        Dim oXPay As TrustXPay = CType(CreateObject("J2CardPayments.TrustXPay"), TrustXPay)
        AddHandler oXPay.Progress, Sub(t, m) oEvents.Add(String.Format("Progress {0}: {1}", t, m))
        oXPay.TenderedAmount = dAmount
        Return oXPay
    End Function

    <Fact>
    Public Sub Sale_ShowsTheDisplayAndMenu_AndIsAccepted()
        Dim oEvents As New List(Of String)
        Dim oXPay = NewTrustXPay(12.5D, oEvents)
        Dim oSeen = ClickWhenShown("Continue")
        Assert.True(oXPay.GetAuthorisation(False))
        Assert.Equal({"Continue", "Decline card"}, oSeen.Result.Buttons)
        ' The server echoes the TotalAmount text it received, so this shows the client sent 12.5D
        ' as "12.50".
        Assert.Contains("Card inserted. Amount 12.50", oSeen.Result.Texts)
        ' The two TextLines of the CashierDisplay output arrive in one Progress event, joined by a
        ' space.
        Assert.Contains("Progress 2: Amount 12.50 Insert card", oEvents)
        Assert.Contains("<InNumber>1</InNumber>", oXPay.GetFullOperationDescription)
        Assert.Equal(enumAEVIResponse.Accepted, oXPay.LastAuthorisedResponse)
        Assert.Equal(enumAEVIResponse.Accepted, oXPay.LastTransactionResponse)
        ' The server derives the code as STAN times 7919 mod 1000000 in six digits, so STAN 1
        ' gives 007919; the STAN depends on how many requests came before, so only the format is
        ' checked.
        Assert.Matches("^\d{6}$", oXPay.LastTransactionAuthCode)
        Assert.Matches("^\d{6}$", oXPay.LastTransactionTranNo)
        Assert.Equal("************0119", oXPay.LastTransactionCardNo)
        ' The server sends the expiry as MMyy of today's date plus two years, which is always four
        ' digits.
        Assert.Matches("^\d{4}$", oXPay.LastTransactionExpiry)
        Assert.Equal(oXPay.LastTransactionResponseObject.ToString, oXPay.LastAuthorisedResponseDescription)
    End Sub

    <Fact>
    Public Sub Sale_DeclinedAtTheMenu_ReturnsFalseWithTheReason()
        Dim oEvents As New List(Of String)
        Dim oXPay = NewTrustXPay(12.5D, oEvents)
        ' With answer 2 the server declines and removes the Tender element, so no auth code or
        ' transaction response is recorded.
        ClickWhenShown("Decline card")
        Assert.False(oXPay.GetAuthorisation(False))
        Assert.Contains("<InNumber>2</InNumber>", oXPay.GetFullOperationDescription)
        Assert.Equal("Progress 9: Declined by the cashier", oEvents.Last)
        Assert.Equal(enumAEVIResponse.NotApplicable, oXPay.LastTransactionResponse)
        Assert.Equal("", oXPay.LastTransactionAuthCode)
    End Sub

    <Fact>
    Public Sub MenuTimeOut_AnswersZero()
        Dim oXPay = NewTrustXPay(3D, New List(Of String))
        ' With no clicker the menu times out and answers 0; the server declines only for 2, so a
        ' 3.00 sale is approved.
        Assert.True(oXPay.GetAuthorisation(False))
        Assert.Contains("<InNumber>0</InNumber>", oXPay.GetFullOperationDescription)
    End Sub

    <Fact>
    Public Sub Refund_IsSentAsAPaymentRefund()
        Dim oXPay = NewTrustXPay(4D, New List(Of String))
        ClickWhenShown("Continue")
        Assert.True(oXPay.GetAuthorisation(True))
        Assert.Equal("PaymentRefund", oXPay.LastTransactionResponseObject.Root.@RequestType)
    End Sub

    <Fact>
    Public Sub Reversal_OfTheLastSaleSucceedsOnce()
        Dim oEvents As New List(Of String)
        Dim oXPay = NewTrustXPay(20D, oEvents)
        ' The property name is used exactly as the class spells it.
        oXPay.CashbackAount = 2D
        ClickWhenShown("Continue")
        Assert.True(oXPay.GetAuthorisation(False))
        ClickWhenShown("Continue")
        ' The reversal names the sale's STAN and approval code, which the server matches against
        ' its approved list and then deletes.
        Assert.True(oXPay.GetReversal(False))
        Assert.Equal("PaymentReversal", oXPay.LastTransactionResponseObject.Root.@RequestType)
        ' The sale's request and the reversal's both carry the cashback.
        Assert.Equal(3, Split(oXPay.GetFullOperationDescription, "<CashbackAmount>2.00</CashbackAmount>").Length)
        ' The reversal is now the last authorised transaction, and the server knows no sale by its STAN.
        ClickWhenShown("Continue")
        Assert.False(oXPay.GetReversal(False))
        ' The server's reason text is passed through as the last Progress event.
        Assert.Equal("Progress 9: Original transaction not found", oEvents.Last)
    End Sub

    <Fact>
    Public Sub Sale_UnderACommaDecimalCulture_SendsTheAmountWithAPoint()
        Dim oCulture = Thread.CurrentThread.CurrentCulture
        ' de-DE writes decimals with a comma, while the server parses the amount with the
        ' invariant culture, so 12.50 is read correctly only if the client sends a point.
        Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim oXPay = NewTrustXPay(12.5D, New List(Of String))
            ClickWhenShown("Continue")
            Assert.True(oXPay.GetAuthorisation(False))
        Finally
            ' This restores the culture in Finally so later tests on this thread are not affected
            ' even when an assertion fails.
            Thread.CurrentThread.CurrentCulture = oCulture
        End Try
    End Sub

    <Fact>
    Public Sub Reversal_WithoutASaleFails()
        Dim oEvents As New List(Of String)
        Assert.False(NewTrustXPay(20D, oEvents).GetReversal(False))
        Assert.Equal("Progress 9: Cannot locate last authorised transaction!", oEvents.Last)
    End Sub

    ''' <summary>The protocol object as TrustXPay holds it, pointed at the port given, its log kept.</summary>
    Private Shared Function NewProtocol(iPort As Integer, oEvents As List(Of String)) As XPayProtocol
        ' The aux port is a free port that nothing listens on, because these tests' own listeners
        ' never open the aux channel; both log delegates write into oEvents.
        Dim oProtocol As New XPayProtocol With {
            .Settings = New clsTrustXPayPluginSettings With {.CardServerNameOrIP = "127.0.0.1", .MainChannelPortNumber = iPort, .AuxChannelPortNumber = GPETests.FreePort()},
            .oLogToEventViewer = New LogToEventViewer With {.LogErrorToEventViewer = Sub(ex) oEvents.Add("Error: " & ex.Message),
                                                             .LogInfoToEventViewer = Sub(m) oEvents.Add("Info: " & m)}}
        ' Here the Progress type is converted with CInt, so it is logged as a number, as in the
        ' TrustXPay events.
        AddHandler oProtocol.Progress, Sub(t, m) oEvents.Add(String.Format("Progress {0}: {1}", CInt(t), m))
        Return oProtocol
    End Function

    <Fact>
    Public Sub CardServerNotThere_FailsAndLogsTheError()
        Dim oEvents As New List(Of String)
        Assert.False(NewProtocol(GPETests.FreePort(), oEvents).GetAuthorisation(False))
        Assert.Contains(oEvents, Function(e) e.StartsWith("Progress 9: "))
        Assert.Contains(oEvents, Function(e) e.StartsWith("Error: "))
    End Sub

    <Fact>
    Public Sub ReplyArrivingInTwoParts_IsReadWhole_ForSaleAndReversal()
        ' XElement.ToString gives no XML declaration, so the reply carries only the elements
        ' written here.
        Dim aPayLoad = Text.Encoding.UTF8.GetBytes(<CardServiceResponse OverallResult="Success">
                                                       <Terminal STAN="000001"/>
                                                       <Tender><Authorisation ApprovalCode="123456" TimeStamp="2026-01-01T10:00:00"/></Tender>
                                                   </CardServiceResponse>.ToString)
        ' The length bytes are reversed into big-endian order on a little-endian machine, which
        ' matches the server's four-byte prefix.
        Dim aReply = Enumerable.Reverse(BitConverter.GetBytes(CUInt(aPayLoad.Length))).Concat(aPayLoad).ToArray
        Dim oProtocol = NewProtocol(GPETests.StartOwnTerminal(aReply), New List(Of String))
        Assert.True(oProtocol.GetAuthorisation(False))
        ' Each own terminal answers a single connection, so the reversal needs a new listener on a
        ' new port.
        oProtocol.Settings.MainChannelPortNumber = GPETests.StartOwnTerminal(aReply)
        ' The reversal refers to the sale just authorised from the canned reply, and that same
        ' reply answers it.
        Assert.True(oProtocol.GetReversal(False))
    End Sub

    <Fact>
    Public Sub CashierCancelsWithLeftCtrlShift_AndTheMessagesAreLogged()
        Dim oEvents As New List(Of String)
        Dim oProtocol = NewProtocol(GPETests.StartOwnTerminal(Nothing), oEvents)
        ' With a Nothing reply the request goes unanswered, so only the held Left Ctrl + Shift can
        ' end the call.
        Assert.False(CancelWhileWaiting(Function() oProtocol.GetAuthorisation(False)))
        Assert.Contains("Progress 9: User cancelled the transaction manually!", oEvents)
        Assert.Contains("Error: User cancelled the transaction manually!", oEvents)
        ' The request XML is logged as Info after the cancellation is reported, so it is the last
        ' event.
        Assert.StartsWith("Info: <CardServiceRequest RequestType=""CardPayment""", oEvents.Last)
    End Sub

End Class
