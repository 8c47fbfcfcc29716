''' <summary>
''' Does a calling program's part: a point-of-sale program that asks questions through
''' J2Dialogue and creates the card payment classes by ProgId, as a COM client would.
''' </summary>
Module Program

    ''' <summary>
    ''' Main picks a mode from the first argument, returns 0 when the mode ran and 1 after printing
    ''' the usage line for a missing or unknown mode. The gpe and xpay modes create their object by
    ''' ProgId, print its events, set TenderedAmount and call GetAuthorisation, then print the
    ''' members named in these arrays, and call GetReversal when "reverse" is given. Arguments after
    ''' the mode are read by position, so a missing one throws IndexOutOfRangeException. "refund"
    ''' and "reverse" count wherever they stand in args.
    ''' </summary>
    Private ReadOnly GPEResults As String() = {"LastAuthorisedResponse", "TransactionResponse", "LastAuthorisedResponseDescription",
                                               "LastTransactionResponse", "LastTransactionResponseDescription",
                                               "LastTransactionResponseObject", "GetFullOperationDescription"}

    Private ReadOnly XPayResults As String() = {"LastAuthorisedResponse", "LastAuthorisedResponseDescription", "LastTransactionResponse",
                                                "LastTransactionAuthCode", "LastTransactionTranNo", "LastTransactionCardNo",
                                                "LastTransactionExpiry", "LastTransactionResponseDescription",
                                                "LastTransactionResponseObject", "GetFullOperationDescription"}

    Private Sub PrintResults(oPayment As Object, sNames As String())
        For Each sName In sNames
            ' Each name is resolved by late binding at run time, so a name the object lacks throws
            ' MissingMemberException.
            Console.WriteLine("{0}: {1}", sName, CallByName(oPayment, sName, CallType.Get))
        Next
    End Sub

    Private Sub PrintEvent(sEvent As String, iType As Integer, strMessage As String)
        Console.WriteLine("{0} ({1}): {2}", sEvent, iType, strMessage)
    End Sub

    Function Main(args As String()) As Integer
        Dim sCommand As String = If(args.Length > 0, args(0), "")
        Select Case sCommand
            Case "dialogue"
                Console.WriteLine(YesNo(args(1), WindowCaption:="Example").ToString)

            Case "voucher"
                ' The object is typed Object, so test and the voucher calls are late bound and
                ' only checked when called.
                Dim oHelper As Object = CreateObject("IBSHelper")
                Console.WriteLine(oHelper.test())
                ' Only the round trip is guarded; a failure in test ends the program.
                Try
                    Dim sEncrypted As String = oHelper.EncryptVoucherNumber(args(1))
                    Console.WriteLine(sEncrypted)
                    Console.WriteLine(oHelper.DecryptEncryptedVoucherNumber(sEncrypted))
                Catch ex As Exception
                    Console.WriteLine("{0}: {1}", ex.GetType.Name, ex.Message)
                End Try

            Case "gpe"
                Dim oGPE As HSBC_GPE = CType(CreateObject("J2CardPayments.HSBCGPE"), HSBC_GPE)
                AddHandler oGPE.LogData, Sub(t, m) PrintEvent("LogData", t, m)
                AddHandler oGPE.Progress, Sub(t, m) PrintEvent("Progress", t, m)
                oGPE.CardTerminalNameOrIP = args(1)
                oGPE.CardTerminalListeningPort = CInt(args(2))
                ' Parsing is culture-invariant, so "12.50" is 12.50 on any machine, while "12,50"
                ' reads the comma as a group separator and gives 1250.
                oGPE.TenderedAmount = Decimal.Parse(args(3), Globalization.CultureInfo.InvariantCulture)
                Console.WriteLine("GetAuthorisation: {0}", oGPE.GetAuthorisation(args.Contains("refund")))
                PrintResults(oGPE, GPEResults)
                If args.Contains("reverse") Then Console.WriteLine("GetReversal: {0}", oGPE.GetReversal())

            Case "xpay"
                Dim oXPay As TrustXPay = CType(CreateObject("J2CardPayments.TrustXPay"), TrustXPay)
                AddHandler oXPay.Progress, Sub(t, m) PrintEvent("Progress", t, m)
                oXPay.TenderedAmount = Decimal.Parse(args(1), Globalization.CultureInfo.InvariantCulture)
                Console.WriteLine("GetAuthorisation: {0}", oXPay.GetAuthorisation(args.Contains("refund")))
                PrintResults(oXPay, XPayResults)
                If args.Contains("reverse") Then
                    ' Unlike gpe, the reversal gets the refund flag, and the results are printed a
                    ' second time afterwards.
                    Console.WriteLine("GetReversal: {0}", oXPay.GetReversal(args.Contains("refund")))
                    PrintResults(oXPay, XPayResults)
                End If

            Case Else
                Console.WriteLine("Usage: Example dialogue <text> | voucher <number> | gpe <host> <port> <amount> [refund] [reverse] | xpay <amount> [refund] [reverse]")
                Return 1
        End Select
        Return 0
    End Function

End Module
