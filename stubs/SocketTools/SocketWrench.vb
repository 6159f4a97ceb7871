' Stand-in for the SocketTools SocketWrench TCP client, a commercial library that can't be had
' here: the members the program calls, handed on to System.Net.Sockets. It checks no licence key.
' Its events are raised on the thread that connected (the form's), since their handlers show
' message boxes.
Imports System.Net.Sockets
Imports System.Threading

Public Class SocketWrench
    Public Event OnConnect As EventHandler
    Public Event OnRead As EventHandler
    Public Event OnDisconnect As EventHandler

    Public Property Blocking As Boolean = True
    Public Property Secure As Boolean
    Public ReadOnly Property LastErrorString As String = ""

    Private client As TcpClient
    Private context As SynchronizationContext
    Private ReadOnly pending As New List(Of Byte)

    Public Function Initialize(ByVal key As String) As Boolean
        Return True
    End Function

    Public Sub Uninitialize()
        Disconnect()
    End Sub

    ''' <summary>Closes any connection without raising OnDisconnect and clears the last error.</summary>
    Public Sub Reset()
        Disconnect()
        _LastErrorString = ""
    End Sub

    Public Function Connect(ByVal host As String, ByVal port As Integer, ByVal timeout As Integer) As Boolean
        Reset()
        Dim socket As New TcpClient()
        Try
            If Not socket.ConnectAsync(host, port).Wait(timeout * 1000) Then
                socket.Close()
                _LastErrorString = "The connection to " & host & " timed out"
                Return False
            End If
        Catch ex As AggregateException
            socket.Close()
            _LastErrorString = ex.InnerException.Message
            Return False
        End Try
        client = socket
        context = SynchronizationContext.Current
        Dim reader As New Thread(AddressOf Receive) With {.IsBackground = True}
        reader.Start(socket)
        Raise(Sub() RaiseEvent OnConnect(Me, EventArgs.Empty))
        Return True
    End Function

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return client IsNot Nothing AndAlso client.Connected
        End Get
    End Property

    Public Function Write(ByVal buffer As Byte(), ByVal length As Integer) As Integer
        If Not IsConnected Then Return -1
        Try
            Return client.Client.Send(buffer, 0, length, SocketFlags.None)
        Catch ex As SocketException
            _LastErrorString = ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>Takes up to length bytes of what has arrived; OnRead comes again while more waits.</summary>
    Public Function Read(ByVal buffer As Byte(), ByVal length As Integer) As Integer
        SyncLock pending
            Dim count As Integer = Math.Min(length, pending.Count)
            pending.CopyTo(0, buffer, 0, count)
            pending.RemoveRange(0, count)
            If pending.Count > 0 Then Raise(Sub() RaiseEvent OnRead(Me, EventArgs.Empty))
            Return count
        End SyncLock
    End Function

    Public Sub Disconnect()
        Dim socket As TcpClient = client
        client = Nothing
        If socket IsNot Nothing Then socket.Close()
        SyncLock pending
            pending.Clear()
        End SyncLock
    End Sub

    ''' <summary>Reads what the peer sends: OnRead for data, OnDisconnect when the peer closes.</summary>
    Private Sub Receive(ByVal state As Object)
        Dim socket As TcpClient = CType(state, TcpClient)
        Dim chunk(4095) As Byte
        Do
            Dim count As Integer
            Try
                count = socket.Client.Receive(chunk)
            Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                count = 0
            End Try
            ' A socket closed here by Disconnect or Reset ends quietly.
            If socket IsNot client Then Exit Sub
            If count = 0 Then
                Raise(Sub() If socket Is client Then RaiseEvent OnDisconnect(Me, EventArgs.Empty))
                Exit Sub
            End If
            SyncLock pending
                pending.AddRange(chunk.Take(count))
            End SyncLock
            Raise(Sub() RaiseEvent OnRead(Me, EventArgs.Empty))
        Loop
    End Sub

    Private Sub Raise(ByVal handler As Action)
        If context Is Nothing Then
            handler()
        Else
            context.Post(Sub(s) handler(), Nothing)
        End If
    End Sub
End Class
