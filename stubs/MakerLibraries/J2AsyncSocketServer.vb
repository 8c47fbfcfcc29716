' Stand-in for the maker's J2_Async_Socket_Listener library, which is not here (see README):
' a TCP listener that hands each block it receives to a callback and sends back the reply
' that the callback sets.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports NORVORA.J2EventArg

Namespace J2_Async_Socket_Listener.J2AsyncSocketServer

    ''' <summary>The UserToken of each connection's SocketAsyncEventArgs.</summary>
    Public Class Token
        ''' <summary>Just the bytes of the last block received.</summary>
        Public Property DataReceived As Byte() = {}
    End Class

    Public Class AsynchronousSocketListener

        Public Event ClientAccepted(ByVal e As SocketAsyncEventArgs)
        Public Event ClientDisconnected(ByVal e As SocketAsyncEventArgs)
        Public Event HandledError(ByVal sender As Object, ByVal e As ErrorEventArgs)

        Private ReadOnly _Callback As Action(Of SocketAsyncEventArgs)
        Private ReadOnly _BufferSize As Integer
        Private ReadOnly _Slots As SemaphoreSlim
        Private ReadOnly _Clients As New List(Of Socket)
        Private ReadOnly _Threads As New List(Of Thread)
        Private _Listener As Socket

        Public ReadOnly Property IsListening As Boolean

        Public Sub New(ByVal callback As Action(Of SocketAsyncEventArgs), ByVal maxConnections As Integer, ByVal bufferSize As Integer)
            _Callback = callback
            _BufferSize = bufferSize
            _Slots = New SemaphoreSlim(maxConnections)
        End Sub

        Public Sub Start(ByVal port As Integer, ByVal address As IPAddress)
            _Listener = New Socket(address.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
            _Listener.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            _Listener.Bind(New IPEndPoint(address, port))
            _Listener.Listen(_Slots.CurrentCount)
            _IsListening = True
            StartThread(AddressOf AcceptClients)
        End Sub

        ''' <summary>Closes the listener and every connection, and waits for their threads to end.</summary>
        Public Sub [Stop]()
            _IsListening = False
            _Listener?.Close()
            Dim oThreads As Thread()
            SyncLock _Clients
                _Clients.ForEach(Sub(c) c.Close())
                oThreads = _Threads.ToArray
            End SyncLock
            For Each t In oThreads
                If t IsNot Thread.CurrentThread Then t.Join(2000)
            Next
        End Sub

        Private Sub StartThread(ByVal work As ThreadStart)
            Dim t As New Thread(work) With {.IsBackground = True}
            ' Windows Forms dialogues may be shown from the callback.
            t.SetApartmentState(ApartmentState.STA)
            SyncLock _Clients
                _Threads.Add(t)
            End SyncLock
            t.Start()
        End Sub

        Private Sub AcceptClients()
            Try
                While IsListening
                    _Slots.Wait()
                    Dim client As Socket = _Listener.Accept()
                    SyncLock _Clients
                        _Clients.Add(client)
                    End SyncLock
                    StartThread(Sub() Serve(client))
                End While
            Catch ex As Exception When Not IsListening
                ' Stop closed the listener.
            Catch ex As Exception
                RaiseEvent HandledError(Me, New ErrorEventArgs(ex))
            End Try
        End Sub

        Private Sub Serve(ByVal client As Socket)
            Dim buffer(_BufferSize - 1) As Byte
            Dim token As New Token
            Dim args As New SocketAsyncEventArgs With {.AcceptSocket = client, .UserToken = token}
            Try
                RaiseEvent ClientAccepted(args)
                Do
                    Dim count As Integer = client.Receive(buffer)
                    If count = 0 Then Exit Do
                    token.DataReceived = buffer.Take(count).ToArray
                    args.SetBuffer(buffer, 0, count)
                    _Callback(args)
                    ' A callback that replies puts its reply in the buffer with SetBuffer.
                    If args.Buffer IsNot buffer Then client.Send(args.Buffer, args.Offset, args.Count, SocketFlags.None)
                Loop
            Catch ex As Exception When Not IsListening
                ' Stop closed the connection.
            Catch ex As Exception
                RaiseEvent HandledError(Me, New ErrorEventArgs(ex))
            Finally
                client.Close()
                SyncLock _Clients
                    _Clients.Remove(client)
                End SyncLock
                RaiseEvent ClientDisconnected(args)
                _Slots.Release()
            End Try
        End Sub

    End Class

End Namespace
