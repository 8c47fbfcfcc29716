' Runs card-terminal transactions over TCP: GetAuthorisation sends a sale or return request, and
' GetReversal sends a refund built from the last authorised message. Both follow the same
' exchange. They connect, write one request, and read an acknowledgement reply. They then read
' further replies until one is not an activity message, and write a confirmation for that final
' reply. Every message sent or parsed is appended to GPEMessageList, and the two query functions
' search that list. GetAuthorisation clears the list, so GetReversal can only find a transaction
' left there by an earlier GetAuthorisation on the same instance. Status text goes out through the
' Progress event and a full message log through LogData.
Imports System.Net.Sockets
Imports NORVORA
Imports NORVORA.VirtualKey

Public Class GPEProtocol

    ''' <summary>
    ''' Handlers get a log level and text; both methods raise this with the error text in Catch, and
    ''' always again in Finally with every message's description joined by blank lines.
    ''' </summary>
    Public Delegate Sub delLogData(LogType As CommonEnumsAndConstants.enumLogType, strMessage As String)
    ''' <summary>
    ''' Raised with short status text for the user at each stage of the exchange, and with the error
    ''' text when an exception ends a transaction.
    ''' </summary>
    Public Delegate Sub delProgress(StatusType As CommonEnumsAndConstants.enumLogType, strMessage As String)

    Public Event LogData As delLogData
    Public Event Progress As delProgress

    Public Property CardTerminalNameOrIP As String = ""
    Public Property CardTerminalListeningPort As Integer = 2050
    ''' <summary>
    ''' Seconds; multiplied by 1000 before being set on the TcpClient, so 120 becomes 120000 ms.
    ''' </summary>
    Public Property ReceiveTimeout As Integer = 120
    ''' <summary>
    ''' Seconds, converted to milliseconds the same way as ReceiveTimeout.
    ''' </summary>
    Public Property SendTimeout As Integer = 15

    ''' <summary>
    ''' A list of GPE Messages sent and received that can be logged for future reference
    ''' </summary>
    Public ReadOnly GPEMessageList As New System.Collections.Generic.List(Of GPEMessage)

    ''' <summary>
    ''' Get the full correct last authorised transaction. That can be a sale or return
    ''' But only the ones accepted or approved offline. Not the declines
    ''' 
    ''' Do not get the lasts declined transaction
    ''' </summary>
    Public Function GetLastAuthorisedTransaction() As GPEMessage
        ' The Where runs after the sort, so LastOrDefault yields the newest matching message by
        ' DateTimeValue, or Nothing when none match. The ContainsKey checks come first so the "T"
        ' lookup never runs on a message without that field.
        Return (From o In GPEMessageList Order By o.DateTimeValue Where o.DataFields.ContainsKey("R"c) AndAlso o.Response.Equals(enumResponse.Accepted) AndAlso o.DataFields.ContainsKey("T"c) AndAlso o.DataFields("T"c).EqualsAny({"00", "04"})).LastOrDefault
    End Function

    ''' <summary>
    ''' Get the full last transaction. That can be a sale or return
    ''' This includes the declined ones
    ''' 
    ''' this here might give you a most recent declined transaction, not the ones accepted. so don't use this one if you are looking for valid transactions
    ''' </summary>
    Public Function GetLastTransaction() As GPEMessage

        ' Unlike GetLastAuthorisedTransaction, this does not test Response and also accepts a "T"
        ' value of "10".
        Return (From o In GPEMessageList Order By o.DateTimeValue Where o.DataFields.ContainsKey("R"c) AndAlso o.DataFields.ContainsKey("T"c) AndAlso o.DataFields("T"c).EqualsAny({"00", "04", "10"})).LastOrDefault

    End Function

    ''' <summary>
    ''' Passed into the sale request by GetAuthorisation and into the refund request by GetReversal;
    ''' both amounts are read at call time.
    ''' </summary>
    Public Property TenderedAmount As Decimal = 0
    Public Property CashbackAount As Decimal = 0

    Private _AbortingTransaction As Boolean = False

    ''' <summary>
    ''' Returns True only if the whole exchange finished without an exception; a declined final
    ''' response still returns True, so callers must inspect the messages (for example via
    ''' GetLastAuthorisedTransaction) for the outcome.
    ''' </summary>
    Public Function GetAuthorisation(lReturns As Boolean) As Boolean
        Dim lErrors As Boolean = False
        Dim aRequest As Byte()

        _AbortingTransaction = False

        ' Clearing here means the list afterwards holds only this transaction's messages, which is
        ' what GetReversal later searches.
        GPEMessageList.Clear()
        Try

            ' The constructor connects at once; a connection failure throws and is reported
            ' through the Catch below.
            Using oTCPClient As New System.Net.Sockets.TcpClient(CardTerminalNameOrIP, CardTerminalListeningPort)

                oTCPClient.ReceiveTimeout = ReceiveTimeout * 1000
                oTCPClient.SendTimeout = SendTimeout * 1000

                If IsConnected(oTCPClient) = False Then
                    Throw New Exception("TCP Client Not connected!")
                End If

                Using stream As NetworkStream = oTCPClient.GetStream()

                    aRequest = {}
                    Dim intLen As Integer = 0
                    Dim oReceivedMessage As GPEMessage = Nothing
                    Dim oSentMessage As GPEMessage
                    Dim intBytesRead As Integer

                    ' The request is stored before sending so it appears in the Finally log even
                    ' if the write fails.
                    GPEMessageList.Add(GPEMessage.GetSaleRequest(TenderedAmount, CashbackAount, lReturns))

                    oSentMessage = GPEMessageList.Last
                    If stream.CanWrite Then
                        aRequest = oSentMessage.GetRequestByteArray
                        stream.Write(aRequest, 0, aRequest.Length)
                        ' Marked Processed only after the write succeeded.
                        oSentMessage.Processed = True
                    Else
                        Throw New Exception("Cannot write to Network Stream!")
                    End If

                    RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, "Request Sent! Wait for reply!")
                    ' This wait has no time limit of its own: it ends only when data arrives or
                    ' when KeyState is true for both LCONTROL and SHIFT, checked every 200 ms.
                    While stream.DataAvailable = False

                        If KeyState(enumVKey.LCONTROL) AndAlso KeyState(enumVKey.SHIFT) Then
                            Throw New Exception("User cancelled the transaction manually!")
                        End If

                        Threading.Thread.Sleep(200)
                    End While

                    ' New Byte(6000) makes 6001 bytes, since VB gives the upper bound, and one
                    ' reply must fit in that space.
                    aRequest = New Byte(6000) {}
                    intLen = 0
                    If stream.CanRead Then
                        Do

                            If KeyState(enumVKey.LCONTROL) AndAlso KeyState(enumVKey.SHIFT) Then
                                Throw New Exception("User cancelled the transaction manually!")
                            End If

                            If IsConnected(oTCPClient) = False Then
                                Throw New Exception("TCP Client Disconnected!")
                            End If

                            ' Read may return only part of a reply, so each call appends at offset
                            ' intLen into the space still left.
                            intBytesRead = stream.Read(aRequest, intLen, aRequest.Length - intLen)

                            ' The loop stops once the last byte received so far equals 3. For
                            ' example, reads of 40 and then 25 bytes ending in 3 give intLen 65,
                            ' and the ReDim below keeps indices 0 to 64.
                            intLen += intBytesRead
                        Loop Until aRequest(intLen - 1) = 3

                        ReDim Preserve aRequest(intLen - 1)
                        ' ParseByteArray's result is stored even when badly formatted, so the
                        ' Finally log shows it before the check below throws.
                        GPEMessageList.Add(GPEMessage.ParseByteArray(aRequest))

                    Else
                        Throw New Exception("Cannot read from Network Stream!")
                    End If

                    oReceivedMessage = GPEMessageList.Last
                    ' This first reply is only checked for format; the loop below always reads at
                    ' least one more message after it.
                    If oReceivedMessage.CorrectlyFormatted = False Then
                        Throw New Exception("Confirmation Response is not correctly formatted!" & Environment.NewLine & oReceivedMessage.ErrorMessage)
                    End If

                    RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, "Request received by Card Terminal!" & Environment.NewLine & "Processing Transaction!")
                    '' as soon as you get this confirmation back, stop trying to send any commands to the card terminal,
                    '' as iit is in the processing cycle. trying to send another command will do what to it?
                    Do
                        ' Same unbounded wait as before the first reply, cancellable only by the
                        ' key combination.
                        While stream.DataAvailable = False

                            If KeyState(enumVKey.LCONTROL) AndAlso KeyState(enumVKey.SHIFT) Then
                                Throw New Exception("User cancelled the transaction manually!")
                            End If

                            Threading.Thread.Sleep(200)
                        End While

                        aRequest = New Byte(6000) {}
                        intLen = 0
                        If stream.CanRead Then
                            Do

                                If KeyState(enumVKey.LCONTROL) AndAlso KeyState(enumVKey.SHIFT) Then
                                    Throw New Exception("User cancelled the transaction manually!")
                                End If

                                If IsConnected(oTCPClient) = False Then
                                    Throw New Exception("TCP Client Disconnected!")
                                End If

                                intBytesRead = stream.Read(aRequest, intLen, aRequest.Length - intLen)

                                intLen += intBytesRead
                            Loop Until aRequest(intLen - 1) = 3

                            ReDim Preserve aRequest(intLen - 1)
                            ' Each activity message is appended to the list too, so the log shows
                            ' the terminal's progress messages in order.
                            GPEMessageList.Add(GPEMessage.ParseByteArray(aRequest))
                        Else
                            Throw New Exception("Cannot read from Network Stream!")
                        End If

                        ' After the loop, oReceivedMessage is the first reply that is not an
                        ' activity message; that reply is the one confirmed and the one
                        ' GetReversal judges.
                        oReceivedMessage = GPEMessageList.Last
                        If oReceivedMessage.CorrectlyFormatted = False Then
                            Throw New Exception("Incorrectly formatted response!")
                        End If

                    Loop While oReceivedMessage.IsActivityMessage

                    ' The confirmation is built from the final reply and sent with
                    ' GetConfirmationByteArray, not GetRequestByteArray.
                    GPEMessageList.Add(oReceivedMessage.GetConfirmationMessage)
                    oSentMessage = GPEMessageList.Last
                    If stream.CanWrite Then
                        aRequest = oSentMessage.GetConfirmationByteArray
                        stream.Write(aRequest, 0, aRequest.Length)
                    Else
                        Throw New Exception("Cannot write to Newtowk Stream!")
                    End If
                    oSentMessage.Processed = True
                    RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, "Confirmed back receipt of message")

                    ' Closed explicitly; the Using blocks would also dispose them.
                    stream.Close()
                    oTCPClient.Close()

                End Using
            End Using

        Catch ex As Exception
            ' The flag makes Finally log at Exception level and makes the function return False.
            lErrors = True
            RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Error, ex.Message)
            RaiseEvent LogData(CommonEnumsAndConstants.enumLogType.Error, ex.Message)
        Finally

            ' Runs on success and failure alike, so every message in the list, including a partly
            ' completed exchange, is logged.
            RaiseEvent LogData(If(lErrors, CommonEnumsAndConstants.enumLogType.Exception, CommonEnumsAndConstants.enumLogType.Informational), String.Join(String.Concat(Environment.NewLine, Environment.NewLine), GPEMessageList.Select(Function(o) o.GetDescription).ToArray))

        End Try

        ' True only when no exception was raised.
        Return lErrors = False

    End Function

    ''' <summary>
    ''' Depends on GPEMessageList from an earlier GetAuthorisation, because this method does not
    ''' clear it. New messages are appended, so the Finally log also repeats the earlier
    ''' transaction's messages.
    ''' </summary>
    Public Function GetReversal() As Boolean
        Dim lErrors As Boolean = False
        Dim aRequest As Byte()

        Try
            ' Sent before connecting, with empty text at Warning level.
            RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, "")

            Using oTCPClient As New System.Net.Sockets.TcpClient(CardTerminalNameOrIP, CardTerminalListeningPort)

                oTCPClient.ReceiveTimeout = ReceiveTimeout * 1000
                oTCPClient.SendTimeout = SendTimeout * 1000

                If IsConnected(oTCPClient) = False Then
                    Throw New Exception("TCP Client Not connected!")
                End If

                Using stream As NetworkStream = oTCPClient.GetStream()

                    aRequest = {}
                    Dim intLen As Integer = 0
                    Dim oReceivedMessage As GPEMessage = Nothing
                    Dim oSentMessage As GPEMessage
                    Dim intBytesRead As Integer

                    ' Searched before anything is written; if there is none, the throw ends the
                    ' call and the open connection is disposed by the Using blocks.
                    Dim oLastAuthorised As GPEMessage = GetLastAuthorisedTransaction()
                    If oLastAuthorised Is Nothing Then
                        Throw New Exception("Could not find the last authorised transaction sale!")
                    End If

                    ' The refund is built from the stored authorised message, using the current
                    ' TenderedAmount and CashbackAount rather than the earlier sale's values.
                    GPEMessageList.Add(oLastAuthorised.GetRefundRequest(TenderedAmount, CashbackAount))

                    oSentMessage = GPEMessageList.Last
                    If stream.CanWrite Then
                        aRequest = oSentMessage.GetRequestByteArray
                        stream.Write(aRequest, 0, aRequest.Length)
                        oSentMessage.Processed = True
                    Else
                        Throw New Exception("Cannot write to Network Stream!")
                    End If

                    RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, "Request Sent! Wait for reply!")
                    ' Same wait-for-data loop as GetAuthorisation, cancellable only by LCONTROL
                    ' with SHIFT.
                    While stream.DataAvailable = False

                        If KeyState(enumVKey.LCONTROL) AndAlso KeyState(enumVKey.SHIFT) Then
                            Throw New Exception("User cancelled the transaction manually!")
                        End If

                        Threading.Thread.Sleep(200)
                    End While

                    aRequest = New Byte(6000) {}
                    intLen = 0
                    If stream.CanRead Then
                        Do

                            If KeyState(enumVKey.LCONTROL) AndAlso KeyState(enumVKey.SHIFT) Then
                                Throw New Exception("User cancelled the transaction manually!")
                            End If

                            If IsConnected(oTCPClient) = False Then
                                Throw New Exception("TCP Client Disconnected!")
                            End If

                            intBytesRead = stream.Read(aRequest, intLen, aRequest.Length - intLen)

                            ' Same framing rule as GetAuthorisation: reading continues until the
                            ' last byte received equals 3.
                            intLen += intBytesRead
                        Loop Until aRequest(intLen - 1) = 3

                        ReDim Preserve aRequest(intLen - 1)
                        GPEMessageList.Add(GPEMessage.ParseByteArray(aRequest))

                    Else
                        Throw New Exception("Cannot read from Network Stream!")
                    End If

                    oReceivedMessage = GPEMessageList.Last
                    If oReceivedMessage.CorrectlyFormatted = False Then
                        ' The parser's ErrorMessage is added to the exception text, so it reaches
                        ' both Progress and LogData.
                        Throw New Exception("Confirmation Response is not correctly formatted!" & Environment.NewLine & oReceivedMessage.ErrorMessage)
                    End If

                    RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, "Request received by Card Terminal!" & Environment.NewLine & "Processing Transaction!")
                    '' as soon as you get this confirmation back, stop trying to send any commands to the card terminal,
                    '' as iit is in the processing cycle. trying to send another command will do what to it?
                    Do
                        While stream.DataAvailable = False

                            If KeyState(enumVKey.LCONTROL) AndAlso KeyState(enumVKey.SHIFT) Then
                                Throw New Exception("User cancelled the transaction manually!")
                            End If

                            Threading.Thread.Sleep(200)
                        End While

                        ' As in GetAuthorisation, activity messages are read past until the final
                        ' response comes.
                        aRequest = New Byte(6000) {}
                        intLen = 0
                        If stream.CanRead Then
                            Do

                                If KeyState(enumVKey.LCONTROL) AndAlso KeyState(enumVKey.SHIFT) Then
                                    Throw New Exception("User cancelled the transaction manually!")
                                End If

                                If IsConnected(oTCPClient) = False Then
                                    Throw New Exception("TCP Client Disconnected!")
                                End If

                                ' The buffer is recreated for each message so a shorter reply
                                ' leaves no stale bytes from the previous one.
                                intBytesRead = stream.Read(aRequest, intLen, aRequest.Length - intLen)

                                intLen += intBytesRead
                            Loop Until aRequest(intLen - 1) = 3

                            ReDim Preserve aRequest(intLen - 1)
                            GPEMessageList.Add(GPEMessage.ParseByteArray(aRequest))
                        Else
                            Throw New Exception("Cannot read from Network Stream!")
                        End If

                        oReceivedMessage = GPEMessageList.Last
                        If oReceivedMessage.CorrectlyFormatted = False Then
                            Throw New Exception("Incorrectly formatted response!")
                        End If

                    Loop While oReceivedMessage.IsActivityMessage

                    ' The confirmation is sent whether the final response is accepted or rejected.
                    GPEMessageList.Add(oReceivedMessage.GetConfirmationMessage)
                    oSentMessage = GPEMessageList.Last
                    If stream.CanWrite Then
                        aRequest = oSentMessage.GetConfirmationByteArray
                        stream.Write(aRequest, 0, aRequest.Length)
                    Else
                        Throw New Exception("Cannot write to Newtowk Stream!")
                    End If
                    oSentMessage.Processed = True
                    RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, "Confirmed back receipt of message")

                    stream.Close()
                    oTCPClient.Close()


                    ' Only this method reports the outcome through Progress. It shows Success when
                    ' Response is Accepted, and otherwise shows the reply's "R" field at Error
                    ' level; the function still returns True in that case.
                    If oReceivedMessage.Response = enumResponse.Accepted Then
                        RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Success, "Reversal Authorised")
                    Else
                        RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Error, $"Rejected ({oReceivedMessage.DataFields("R"c)})")
                    End If

                End Using
            End Using

        Catch ex As Exception
            lErrors = True
            RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Error, ex.Message)
            RaiseEvent LogData(CommonEnumsAndConstants.enumLogType.Error, ex.Message)
        Finally

            ' The log includes the earlier authorisation's messages as well as this reversal's.
            RaiseEvent LogData(If(lErrors, CommonEnumsAndConstants.enumLogType.Exception, CommonEnumsAndConstants.enumLogType.Informational), String.Join(String.Concat(Environment.NewLine, Environment.NewLine), GPEMessageList.Select(Function(o) o.GetDescription).ToArray))

        End Try

        Return lErrors = False

    End Function

    ''' <summary>
    ''' TcpClient.Connected only reflects the state after the last operation, so a socket poll is
    ''' added. Poll with SelectRead is true when data can be read or the peer has closed. If it is
    ''' true while Available is 0, nothing is pending, so the connection is treated as closed.
    ''' </summary>
    Private Function IsConnected(oClient As System.Net.Sockets.TcpClient) As Boolean

        IsConnected = True

        If oClient.Connected = False Then
            IsConnected = False
        Else
            ' Detect if client disconnected
            If oClient.Client.Poll(1, SelectMode.SelectRead) AndAlso oClient.Available = 0 Then
                IsConnected = False
            End If
        End If
    End Function

End Class
