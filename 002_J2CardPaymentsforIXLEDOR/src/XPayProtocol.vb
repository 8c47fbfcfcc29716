Imports System
Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Threading

Imports NORVORA
Imports J2_Async_Socket_Listener.J2AsyncSocketServer
Imports NORVORA.J2EventArg
Imports J2_Dialogue.J2Dialogue
Imports System.Security.Cryptography.X509Certificates

Imports System.Xml.Linq

Public Class XPayProtocol

    ''' <summary>
    ''' Must be set before a transaction runs: the Catch blocks and the Log helpers invoke its
    ''' delegates directly, with no Nothing check.
    ''' </summary>
    Public Property oLogToEventViewer As ILogToEventViewer = Nothing

    Public Delegate Sub delProgress(StatusType As CommonEnumsAndConstants.enumLogType, strMessage As String)

    ''' <summary>
    ''' Raised with status text by both transaction methods, and by ProcessDeviceRequest when the
    ''' device asks to show cashier-display text.
    ''' </summary>
    Public Event Progress As delProgress
    ''' <summary>
    ''' Supplies the host, the ports and Timeout_T0; Timeout_T0 is taken as seconds and multiplied
    ''' by 1000 for the socket timeouts.
    ''' </summary>
    Public Property Settings As clsTrustXPayPluginSettings = Nothing
    ''' <summary>
    ''' Both amounts are passed unchanged to the sale and reversal request builders.
    ''' </summary>
    Public Property TenderedAmount As Decimal = 0
    Public Property CashbackAount As Decimal = 0
    ''' <summary>
    ''' Ordered record of every document in the current exchange: requests, parsed responses,
    ''' aux-channel device requests and their replies. Only GetAuthorisation clears it, so
    ''' GetReversal can find the preceding authorisation here.
    ''' </summary>
    Public ReadOnly XPayMessageList As New List(Of XDocument)

    Private _AbortingTransaction As Boolean = False

    ''' <summary>
    ''' Among root CardServiceResponse documents whose OverallResult is Success, picks the one with
    ''' the greatest Authorisation TimeStamp, or Nothing if there is none. Keys compare as strings,
    ''' so the order is chronological only if the timestamp format sorts lexically. Single throws if
    ''' a successful response lacks exactly one Tender or Authorisation.
    ''' </summary>
    Public Function GetLastAuthorisedTransaction() As XDocument

        Return XPayMessageList _
                                .Where(Function(f) f.Root.Name.LocalName.Equals("CardServiceResponse", StringComparison.InvariantCultureIgnoreCase) AndAlso
                                                   f.<CardServiceResponse>.Single.@<OverallResult>.Equals("Success", StringComparison.InvariantCultureIgnoreCase)) _
                                .OrderBy(Function(f) f.<CardServiceResponse>.Single.<Tender>.Single.<Authorisation>.Single.@<TimeStamp>) _
                                .LastOrDefault

    End Function
    ''' <summary>
    ''' A response without Tender or Authorisation, such as a cancelled one, has no TimeStamp
    ''' and is ordered before those that have one.
    ''' </summary>
    Public Function GetLastTransaction() As XDocument

        ' Axis queries without Single yield Nothing instead of throwing when elements are missing.
        ' OrderBy is stable, so among responses with equal or absent timestamps, the one added
        ' last is returned.
        Return XPayMessageList _
                                .Where(Function(f) f.Root.Name.LocalName.Equals("CardServiceResponse", StringComparison.InvariantCultureIgnoreCase)) _
                                .OrderBy(Function(f) f.<CardServiceResponse>.<Tender>.<Authorisation>.@<TimeStamp>) _
                                .LastOrDefault

    End Function

    ''' <summary>
    ''' Buffer size for the aux listener; the main channel allocates one byte more than this.
    ''' </summary>
    Const K_BufferSize As Integer = 1024 * 8

    ''' <summary>
    ''' Sends one sale request and returns True only when the response root has OverallResult
    ''' Success. Any exception, including a non-success result or a user cancel, is reported through
    ''' Progress and the event log and yields False.
    ''' </summary>
    Public Function GetAuthorisation(lReturns As Boolean) As Boolean
        Dim fError As Boolean = False

        _AbortingTransaction = False
        ' Clearing here discards any earlier authorisation, so reversing it must happen before the
        ' next call.
        XPayMessageList.Clear()


        Try

            ' The listener starts before the main connection so that device requests arriving
            ' mid-transaction can be answered; Finally stops it on every path.
            InitAuxChannel()

            Using oClient As TcpClient = New TcpClient(Settings.CardServerNameOrIP, Settings.MainChannelPortNumber)
                ' Example: a Timeout_T0 of 30 gives 30000 ms. These bound blocking Read and Write
                ' calls but not the DataAvailable wait below.
                oClient.ReceiveTimeout = Settings.Timeout_T0 * 1000
                oClient.SendTimeout = Settings.Timeout_T0 * 1000
                If Not IsConnected(oClient) Then Throw New Exception("TCP Client Not connected!")
                Using ns As NetworkStream = oClient.GetStream()

                    ' Reused first as the outgoing payload and later as the receive buffer.
                    Dim baDataReceived(-1) As Byte
                    Dim baLen As Integer = 0
                    Const K_MAX_LENGTH_OF_DATA_RECEIVED_BLOCK As Integer = K_BufferSize + 1 '8KB+ 1


                    Dim xdResponse As XDocument = Nothing

                    ' Added before sending, so the request appears in the log even when sending
                    ' fails.
                    Dim xdRequest As XDocument = XPayMessage.GetSaleRequest(TenderedAmount, CashbackAount, lReturns)
                    XPayMessageList.Add(xdRequest)


                    If Not ns.CanWrite Then Throw New Exception("Cannot write to Network Stream!")
                    'SendRequest
                    Dim baMsgNext As Byte()
                    baDataReceived = xdRequest.ToXMLString.ToByteArray
                    ' Prefixes the payload with its length as a 4-byte unsigned integer in
                    ' big-endian order. After the reverse on a little-endian machine, a 20-byte
                    ' payload gives 00 00 00 14.
                    baMsgNext = BitConverter.GetBytes(CType(baDataReceived.Length, UInt32)) '00000014
                    If BitConverter.IsLittleEndian Then
                        Array.Reverse(baMsgNext)
                    End If
                    ' '00000014 + MessageToSend()
                    ns.Write((baMsgNext).Concat(baDataReceived).ToArray, 0, baMsgNext.Length + baDataReceived.Length)
                    RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, "Request Sent! Wait for reply!")

                    ' Polls every 200 ms with no time limit. Holding left Ctrl and Shift together
                    ' throws to abandon the transaction.
                    While Not ns.DataAvailable
                        If (VirtualKey.KeyState(VirtualKey.enumVKey.VK_LCONTROL) AndAlso VirtualKey.KeyState(VirtualKey.enumVKey.VK_SHIFT)) Then Throw New Exception("User cancelled the transaction manually!")
                        Thread.Sleep(200)
                    End While

                    baDataReceived = New Byte(K_MAX_LENGTH_OF_DATA_RECEIVED_BLOCK - 1) {}
                    baLen = 0
                    If ns.CanRead Then
                        Do
                            If (VirtualKey.KeyState(VirtualKey.enumVKey.VK_LCONTROL) AndAlso VirtualKey.KeyState(VirtualKey.enumVKey.VK_SHIFT)) Then Throw New Exception("User cancelled the transaction manually!")
                            If (Not IsConnected(oClient)) Then Throw New Exception("TCP Client Disconnected!")
                            ' Reads into the unfilled tail of the buffer. A read may return only
                            ' part of the message, so baLen accumulates across iterations.
                            Dim iBytesRead As Integer = ns.Read(baDataReceived, baLen, baDataReceived.Length - baLen)
                            baLen = baLen + iBytesRead
                        Loop Until XPayMessage.AllDataReceived(baDataReceived.Take(baLen).ToArray)

                        ' Skip(4) drops the length prefix and the rest is decoded as UTF-8;
                        ' malformed XML throws into the Catch.
                        XPayMessageList.Add(XDocument.Parse(Encoding.UTF8.GetString(baDataReceived.Take(baLen).Skip(4).ToArray)))
                    Else
                        Throw New Exception("Cannot read from Network Stream!")
                    End If

                    ' Closed here before the result check; the enclosing Using blocks then dispose
                    ' objects already closed, which is allowed.
                    ns.Close()
                    oClient.Close()

                    xdResponse = XPayMessageList.Last

                    ' A missing OverallResult reads as Nothing and Equals then throws, which the
                    ' Catch also turns into False. A present non-success value becomes the
                    ' exception message shown via Progress.
                    If Not xdResponse.Root.@<OverallResult>.Equals("Success", StringComparison.InvariantCultureIgnoreCase) Then

                        Dim sReasonStatus As String = xdResponse.Root.@<OverallResult>
                        Throw New Exception(sReasonStatus)

                    End If

                End Using
            End Using

        Catch ex As Exception
            ' Errors go both to Progress listeners and to the event log; the method returns False
            ' instead of rethrowing.
            fError = True
            RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Error, ex.Message)
            oLogToEventViewer.LogErrorToEventViewer.Invoke(ex)
        Finally

            ' Runs on every path so the aux port is released; afterwards every collected document
            ' is logged, separated by blank lines.
            StopAuxChannel()

            Dim sAllMessages As String = String.Join(Environment.NewLine + Environment.NewLine, XPayMessageList.Select(Function(f) f.ToString).ToArray())
            Log(sAllMessages)
        End Try

        Return Not fError
    End Function
    ''' <summary>
    ''' Reverses the last successful authorisation still held in XPayMessageList, sending its STAN
    ''' and ApprovalCode. Success and failure are decided and reported as in GetAuthorisation.
    ''' </summary>
    Public Function GetReversal(lReturns As Boolean) As Boolean
        Dim fError As Boolean = False

        ' Unlike GetAuthorisation, this does not clear the list, because the authorisation lookup
        ' below needs it.
        _AbortingTransaction = False

        Try

            InitAuxChannel()

            Using oClient As TcpClient = New TcpClient(Settings.CardServerNameOrIP, Settings.MainChannelPortNumber)
                oClient.ReceiveTimeout = Settings.Timeout_T0 * 1000
                oClient.SendTimeout = Settings.Timeout_T0 * 1000
                If Not IsConnected(oClient) Then Throw New Exception("TCP Client Not connected!")
                Using ns As NetworkStream = oClient.GetStream()

                    Dim baDataReceived(-1) As Byte
                    Dim baLen As Integer = 0
                    Const K_MAX_LENGTH_OF_DATA_RECEIVED_BLOCK As Integer = K_BufferSize + 1 '8KB+ 1


                    Dim xdResponse As XDocument = Nothing

                    Dim xdLastAuthorisedTransaction As XDocument = Me.GetLastAuthorisedTransaction
                    If xdLastAuthorisedTransaction Is Nothing Then Throw New Exception("Cannot locate last authorised transaction!")

                    ' Elements("CardServiceResponse") on the document returns the root. Single
                    ' throws unless exactly one Terminal exists, and a missing or empty STAN
                    ' aborts with a clear message.
                    Dim sSTAN As String = xdLastAuthorisedTransaction.Elements("CardServiceResponse").Single.Elements("Terminal").Single.@<STAN>
                    If StringExtensions.IsNullOrEmpty(sSTAN) Then Throw New Exception("STAN Not found in the last authorised transaction!")

                    ' ApprovalCode comes from Tender/Authorisation; as with STAN, a missing or
                    ' empty value aborts before anything is sent.
                    Dim sApprovalCode As String = xdLastAuthorisedTransaction.Elements("CardServiceResponse").Single.Elements("Tender").Single.Elements("Authorisation").Single.@<ApprovalCode>
                    If StringExtensions.IsNullOrEmpty(sApprovalCode) Then Throw New Exception("ApprovalCode Not found in the last authorised transaction!")

                    Dim xdRequest As XDocument = XPayMessage.GetReversalRequest(TenderedAmount, CashbackAount, sSTAN, sApprovalCode, lReturns)
                    ' Appended after the authorisation exchange, so the final log shows both
                    ' transactions.
                    XPayMessageList.Add(xdRequest)


                    If Not ns.CanWrite Then Throw New Exception("Cannot write to Network Stream!")
                    'SendRequest
                    Dim baMsgNext As Byte()
                    baDataReceived = xdRequest.ToXMLString.ToByteArray
                    baMsgNext = BitConverter.GetBytes(CType(baDataReceived.Length, UInt32)) '00000014
                    If BitConverter.IsLittleEndian Then
                        Array.Reverse(baMsgNext)
                    End If
                    ' '00000014 + MessageToSend()
                    ns.Write((baMsgNext).Concat(baDataReceived).ToArray, 0, baMsgNext.Length + baDataReceived.Length)
                    RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, "Request Sent! Wait for reply!")

                    While Not ns.DataAvailable
                        If (VirtualKey.KeyState(VirtualKey.enumVKey.VK_LCONTROL) AndAlso VirtualKey.KeyState(VirtualKey.enumVKey.VK_SHIFT)) Then Throw New Exception("User cancelled the transaction manually!")
                        Thread.Sleep(200)
                    End While

                    baDataReceived = New Byte(K_MAX_LENGTH_OF_DATA_RECEIVED_BLOCK - 1) {}
                    baLen = 0
                    If ns.CanRead Then
                        Do
                            If (VirtualKey.KeyState(VirtualKey.enumVKey.VK_LCONTROL) AndAlso VirtualKey.KeyState(VirtualKey.enumVKey.VK_SHIFT)) Then Throw New Exception("User cancelled the transaction manually!")
                            If (Not IsConnected(oClient)) Then Throw New Exception("TCP Client Disconnected!")
                            Dim iBytesRead As Integer = ns.Read(baDataReceived, baLen, baDataReceived.Length - baLen)
                            baLen = baLen + iBytesRead
                        Loop Until XPayMessage.AllDataReceived(baDataReceived.Take(baLen).ToArray)

                        XPayMessageList.Add(XDocument.Parse(Encoding.UTF8.GetString(baDataReceived.Take(baLen).Skip(4).ToArray)))
                    Else
                        Throw New Exception("Cannot read from Network Stream!")
                    End If

                    ns.Close()
                    oClient.Close()

                    xdResponse = XPayMessageList.Last

                    If Not xdResponse.Root.@<OverallResult>.Equals("Success", StringComparison.InvariantCultureIgnoreCase) Then

                        Dim sReasonStatus As String = xdResponse.Root.@<OverallResult>
                        Throw New Exception(sReasonStatus)

                    End If

                End Using
            End Using

        Catch ex As Exception
            fError = True
            RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Error, ex.Message)
            oLogToEventViewer.LogErrorToEventViewer.Invoke(ex)
        Finally

            StopAuxChannel()

            Dim sAllMessages As String = String.Join(Environment.NewLine + Environment.NewLine, XPayMessageList.Select(Function(f) f.ToString).ToArray())
            Log(sAllMessages)
        End Try

        Return Not fError
    End Function

#Region "AuxChannel"
    ''' <summary>
    ''' Local listener serving device requests, with ProcessDeviceRequest as its receive callback
    ''' and K_BufferSize as its buffer size.
    ''' </summary>
    Private WithEvents _AuxChannel As AsynchronousSocketListener = Nothing
    ''' <summary>
    ''' Collects aux-channel bytes across callbacks until AllDataReceived reports a complete
    ''' message; emptied on start and after each parsed message.
    ''' </summary>
    Private _baDataReceived() As Byte = {}
    Private _LogRowNumber As Object = 0


    Private Sub InitAuxChannel()

        If _AuxChannel IsNot Nothing Then
            _AuxChannel.Stop()
            _AuxChannel = Nothing
        End If

        _AuxChannel = New AsynchronousSocketListener(AddressOf ProcessDeviceRequest, 1, K_BufferSize)
        _AuxChannel.Start(Settings.AuxChannelPortNumber, New IPAddress(New Byte() {127, 0, 0, 1}))

        _baDataReceived = {}
    End Sub
    ''' <summary>
    ''' Called from Finally after each transaction; the listener is discarded, so the next
    ''' transaction builds a fresh one.
    ''' </summary>
    Private Sub StopAuxChannel()
        _AuxChannel.Stop()
        _AuxChannel = Nothing
    End Sub
    ''' <summary>
    ''' Connected reflects only the last socket operation, so the poll probes the live state. Poll
    ''' with SelectRead is true when data is readable or the peer has closed, and with nothing
    ''' Available that means closed. Example: peer closed and nothing buffered gives Poll True,
    ''' Available 0, result False.
    ''' </summary>
    Private Function IsConnected(ByVal oClient As TcpClient) As Boolean
        If Not oClient.Connected Then Return False
        Return Not (oClient.Client.Poll(1, SelectMode.SelectRead) AndAlso oClient.Available = 0)
    End Function

    ''' <summary>
    ''' The listener calls this for each received chunk. Chunks are buffered until a message is
    ''' complete; the request is then parsed, recorded and answered by its RequestType: Output shows
    ''' cashier-display text and replies Success, while Input goes to ParseInput. Exceptions,
    ''' including unsupported types, are only logged, and no reply buffer is set.
    ''' </summary>
    Private Sub ProcessDeviceRequest(ByVal args As System.Net.Sockets.SocketAsyncEventArgs)
        Try

            Dim token As J2_Async_Socket_Listener.J2AsyncSocketServer.Token
            ' This Token is the listener library's type, not ISO.Token; its DataReceived holds the
            ' bytes of this callback.
            token = CType(args.UserToken, J2_Async_Socket_Listener.J2AsyncSocketServer.Token)

            _baDataReceived = _baDataReceived.Concat(token.DataReceived).ToArray

            If XPayMessage.AllDataReceived(_baDataReceived) Then
                ' Skips the 4-byte length prefix, as on the main channel.
                Dim AuxChannelRequest As XDocument = XDocument.Parse(Encoding.UTF8.GetString(_baDataReceived.Skip(4).ToArray))
                _baDataReceived = {}
                XPayMessageList.Add(AuxChannelRequest)

                ' Upper-casing both sides makes the match case-insensitive.
                Select Case AuxChannelRequest.Root.@<RequestType>.ToUpperInvariant
                    Case "Output".ToUpperInvariant

                        If AuxChannelRequest.Root.<Output>.Single.@<OutDeviceTarget>.Equals("CashierDisplay", StringComparison.InvariantCultureIgnoreCase) Then
                            ' Joins the non-empty TextLine values with spaces into one Progress
                            ' message.
                            Dim sMessage As String = String.Join(" ", AuxChannelRequest.Root.<Output>.Single.Elements.Where(Function(f) f.Name.LocalName.Equals("TextLine", StringComparison.InvariantCultureIgnoreCase) AndAlso Not StringExtensions.IsNullOrEmpty(f.Value)).Select(Function(f) (f.Value)).ToArray)
                            RaiseEvent Progress(CommonEnumsAndConstants.enumLogType.Warning, sMessage)
                        End If

                        ' The reply is sent even when the target is not CashierDisplay. Single
                        ' below requires the blank document to have exactly one Output under its
                        ' root.
                        Dim docDeviceResponse As XDocument = XPayMessage.GetBlankDeviceResponse()
                        docDeviceResponse.Root.@<RequestType> = "Output"
                        docDeviceResponse.Root.<Output>.Single.@<OutResult> = "Success"


                        XPayMessageList.Add(docDeviceResponse)
                        ' The reply is recorded first; SendDeviceResponse then places the framed
                        ' bytes in the buffer of args.
                        SendDeviceResponse(args, docDeviceResponse)

                    Case "Input".ToUpperInvariant
                        Dim docDeviceResponse As XDocument = ParseInput(AuxChannelRequest.Root)
                        XPayMessageList.Add(docDeviceResponse)
                        SendDeviceResponse(args, docDeviceResponse)

                    Case Else
                        Throw New NotImplementedException(String.Format("Request type '{0}' is not yet supported!", AuxChannelRequest.Root.@<RequestType>))
                End Select

            End If

        Catch ex As Exception
            Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Answers only the GetMenu command, by showing a dialogue and returning the chosen item; any
    ''' other command throws, which ProcessDeviceRequest logs. The request must carry both an Input
    ''' element holding the command and an Output element holding the menu lines.
    ''' </summary>
    Private Function ParseInput(xeRequest As XElement) As XDocument

        Dim xdResponse As XDocument = XPayMessage.GetBlankDeviceResponse()
        If xeRequest.<Input>.Single.<Command>.Value.ToUpperInvariant = "GetMenu".ToUpperInvariant Then
            Dim oMenu As New J2_Dialogue.J2Dialogue.myDialogueMessage

            ' TextLine elements with attributes are the selectable items; those without attributes
            ' form the prompt text below.
            Dim xeMenuItems = xeRequest.<Output>.Single.Elements.Where(Function(f) f.Name.LocalName.Equals("TextLine", StringComparison.InvariantCultureIgnoreCase) AndAlso f.HasAttributes)

            For Each xeMenuItem In xeMenuItems

                ' MenuItem is converted implicitly from String, so a non-numeric value throws
                ' InvalidCastException. The item becomes a button tag of 2 raised to that number,
                ' so MenuItem 3 gives 8.
                Dim iMenuItem As Integer = xeMenuItem.@<MenuItem>
                Dim dbTag As DialogueButtons = CType(Math.Pow(2, iMenuItem), DialogueButtons)
                oMenu.ButtonsCustomText.Add(dbTag, xeMenuItem.Value)
            Next xeMenuItem

            oMenu.Icon = DialogueIcon.Question
            oMenu.MessageText = String.Join(Environment.NewLine, xeRequest.<Output>.Single.Elements.Where(Function(f) f.Name.LocalName.Equals("TextLine", StringComparison.InvariantCultureIgnoreCase) AndAlso Not f.HasAttributes).Select(Function(f) (f.Value.Trim)).ToArray)
            ' TimeOut is in seconds, so 10 gives 10000 ms. A dialogue result below 1 is raised to
            ' 1, so the InNumber sent is at least 0; a result of 4 sends 3.
            Dim iAnswer As Integer = Math.Max(GenDialogue(oMenu, Nothing, CInt(xeRequest.<Input>.Single.<Command>.@<TimeOut>) * 1000), 1)

            'XPay Manual 6.8.1 Response Values InNumber is binary string base 16! Pah!
            xdResponse.Root.@<RequestType> = "Input"
            xdResponse.Root.<Output>.Single.@<OutResult> = "Success"
            ' Adds the Input element carrying the selection after the request type and Output
            ' result are set.
            xdResponse.Root.Add(<Input InDeviceTarget='CashierKeyboard' InResult='Success'>
                                        <InputValue>
                                            <InNumber><%= iAnswer - 1 %></InNumber>
                                        </InputValue>
                                    </Input>)


        Else
            Throw New NotImplementedException(String.Format("Command '{0}' is not yet supported!", xeRequest.<Input>.Single.<Command>.Value))
        End If
        Return xdResponse
    End Function
    ''' <summary>
    ''' Frames the reply exactly like the main-channel request: a 4-byte big-endian length followed
    ''' by the payload bytes.
    ''' </summary>
    Private Sub SendDeviceResponse(ByVal args As System.Net.Sockets.SocketAsyncEventArgs, ByVal xdResponse As XDocument)
        Try
            Dim baPayLoad() As Byte = xdResponse.ToXMLString.ToByteArray
            Dim baMsgNext As Byte() = BitConverter.GetBytes(CType(baPayLoad.Length, UInt32)) '00000014
            If BitConverter.IsLittleEndian Then
                Array.Reverse(baMsgNext)
            End If
            ' Hands the framed bytes to the socket event args; failures are logged, not rethrown.
            args.SetBuffer((baMsgNext).Concat(baPayLoad).ToArray, 0, baMsgNext.Length + baPayLoad.Length)

        Catch ex As Exception
            Log(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only ObjectDisposedException is swallowed; any other failure of the logger propagates to the
    ''' caller.
    ''' </summary>
    Private Sub Log(oException As Exception)
        Try
            oLogToEventViewer.LogErrorToEventViewer.Invoke(oException)

        Catch odEx As ObjectDisposedException
            'Swallow this Exception
        End Try
    End Sub
    ''' <summary>
    ''' Writes information messages, such as the full message log, with the same disposal handling.
    ''' </summary>
    Private Sub Log(msg As String)
        Try
            oLogToEventViewer.LogInfoToEventViewer.Invoke(msg)

        Catch odEx As ObjectDisposedException
            'Swallow this Exception
        End Try
    End Sub
    Private Sub _AuxChannel_ClientAccepted(ByVal e As System.Net.Sockets.SocketAsyncEventArgs) Handles _AuxChannel.ClientAccepted
    End Sub
    Private Sub _AuxChannel_ClientDisconnected(ByVal e As System.Net.Sockets.SocketAsyncEventArgs) Handles _AuxChannel.ClientDisconnected
        If _AuxChannel.IsListening Then

        End If
    End Sub
    Private Sub _AuxChannel_HandledError(sender As Object, e As J2EventArg.ErrorEventArgs) Handles _AuxChannel.HandledError
    End Sub
#End Region

End Class
