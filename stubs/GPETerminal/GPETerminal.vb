' Stand-in for the HSBC GPE card terminal (see README): a plain console program, not a terminal.
' It listens on 127.0.0.1 at the port given on its command line and, for each connection, reads
' a request frame and answers an acknowledgement. A sale or refund then gets two activity
' messages and a final response: approved up to 100.00 with an approval code and transaction
' number of its own, declined above that. A reversal gets an activity message, then is accepted
' when it names a transaction that this stand-in approved, else rejected. Last it reads the
' confirmation. Every frame received and sent is printed.
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets

Public Module GPETerminal

    Private Const K_ApprovalLimit As Decimal = 100D
    Private Const K_PauseMilliSeconds As Integer = 400

    ''' <summary>Approval codes of the transactions approved and not yet reversed, by transaction number.</summary>
    Private ReadOnly _Approved As New Dictionary(Of String, String)
    Private _LastTransactionNo As Integer = 0

    Public Sub Main(args As String())
        Dim oListener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        oListener.Start()
        Console.WriteLine("GPE terminal stand-in listening on 127.0.0.1:{0}", args(0))
        Do
            Using oClient As TcpClient = oListener.AcceptTcpClient(), oStream As NetworkStream = oClient.GetStream()
                Try
                    Serve(oStream)
                Catch ex As Exception
                    Console.WriteLine("Connection ended: " & ex.Message)
                End Try
            End Using
        Loop
    End Sub

    Private Function ReadFrame(oStream As NetworkStream) As GPEMessage
        Dim oBytes As New List(Of Byte)
        Do
            Dim iByte As Integer = oStream.ReadByte()
            If iByte < 0 Then Throw New IO.EndOfStreamException("The connection was closed.")
            oBytes.Add(CByte(iByte))
        Loop Until oBytes.Last = 3
        Dim oMessage As GPEMessage = GPEMessage.ParseByteArray(oBytes.ToArray)
        Console.WriteLine("Received: " & oMessage.GetDescription)
        Return oMessage
    End Function

    ''' <summary>Sends a message of the kind given, with fields written as key letter and value.</summary>
    Private Sub Send(oStream As NetworkStream, sKind As String, ParamArray sFields() As String)
        Dim oMessage As New GPEMessage
        oMessage.DataFields("M"c) = sKind
        For Each sField In sFields
            oMessage.DataFields(sField(0)) = sField.Substring(1)
        Next
        Dim aFrame As Byte() = oMessage.GetRequestByteArray
        oStream.Write(aFrame, 0, aFrame.Length)
        Console.WriteLine("Sent: " & oMessage.GetDescription)
        Threading.Thread.Sleep(K_PauseMilliSeconds)
    End Sub

    Private Sub Serve(oStream As NetworkStream)
        Dim oRequest As GPEMessage = ReadFrame(oStream)
        If Not oRequest.CorrectlyFormatted Then Return
        Send(oStream, "ACK")
        If oRequest.DataFields("M"c) = "REVERSAL" Then
            Send(oStream, "ACTIVITY", "XReversing")
            Dim sTransactionNo As String = oRequest.DataFields("N"c)
            Dim sApprovalCode As String = Nothing
            If _Approved.TryGetValue(sTransactionNo, sApprovalCode) AndAlso sApprovalCode = oRequest.DataFields("U"c) Then
                _Approved.Remove(sTransactionNo)
                Send(oStream, "RESULT", "R00", "N" & sTransactionNo)
            Else
                Send(oStream, "RESULT", "R21", "N" & sTransactionNo)
            End If
        Else
            Send(oStream, "ACTIVITY", "XInsert card")
            Send(oStream, "ACTIVITY", "XEnter PIN")
            _LastTransactionNo += 1
            Dim sTransactionNo As String = _LastTransactionNo.ToString("D6")
            If Decimal.Parse(oRequest.DataFields("A"c), CultureInfo.InvariantCulture) <= K_ApprovalLimit Then
                Dim sApprovalCode As String = (_LastTransactionNo * 7919 Mod 1000000).ToString("D6")
                _Approved(sTransactionNo) = sApprovalCode
                Send(oStream, "RESULT", "R00", "T00", "U" & sApprovalCode, "N" & sTransactionNo)
            Else
                Send(oStream, "RESULT", "R12", "T10", "N" & sTransactionNo)
            End If
        End If
        ReadFrame(oStream)
    End Sub

End Module
