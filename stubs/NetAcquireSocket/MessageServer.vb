' Stand-in for the NetAcquireSocket library, which can't be had here: a small MLLP message server
' with the members the form calls. Events are raised on the thread that created the server.

''' <summary>A connected host; ToString shows its remote address and port.</summary>
Public Class HostInfo
    Friend ReadOnly Client As TcpClient
    Private ReadOnly RemoteEndPoint As String

    Friend Sub New(ByVal Client As TcpClient)
        Me.Client = Client
        RemoteEndPoint = Client.Client.RemoteEndPoint.ToString()
    End Sub

    Public Overrides Function ToString() As String
        Return RemoteEndPoint
    End Function
End Class

Public Class ConnectionEventArgs
    Inherits EventArgs
    Public ReadOnly Property Host As HostInfo

    Friend Sub New(ByVal Host As HostInfo)
        Me.Host = Host
    End Sub
End Class

Public Class MessageReceivedEventArgs
    Inherits EventArgs
    Public ReadOnly Property Message As String

    Friend Sub New(ByVal Message As String)
        Me.Message = Message
    End Sub
End Class

Public Class MessageServer
    Private Const StartBlock As Byte = 11
    Private Const EndBlock As Byte = 28
    Private ReadOnly Context As SynchronizationContext = SynchronizationContext.Current
    Private ReadOnly Creator As Thread = Thread.CurrentThread
    Private ReadOnly Hosts As New List(Of HostInfo)
    Private Listener As TcpListener

    Public Event ConnectionAccepted As EventHandler(Of ConnectionEventArgs)
    Public Event ConnectionClosed As EventHandler(Of ConnectionEventArgs)
    Public Event MessageReceived As EventHandler(Of MessageReceivedEventArgs)

    ''' <summary>A server that listens nowhere.</summary>
    Public Sub New()
    End Sub

    ''' <summary>Listens on Address (an IP address or a host name) and Port.</summary>
    Public Sub New(ByVal Address As String, ByVal Port As String)
        Dim IP As IPAddress = Nothing
        If Not IPAddress.TryParse(Address, IP) Then
            IP = Dns.GetHostAddresses(Address).First(Function(a) a.AddressFamily = AddressFamily.InterNetwork)
        End If
        Listener = New TcpListener(IP, CInt(Port))
        Listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        Listener.Start()
        Dim Acceptor As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        Acceptor.Start()
    End Sub

    ''' <summary>Writes the text, as it is, to every connected host.</summary>
    Public Sub Send(ByVal Message As String)
        Dim Bytes As Byte() = Encoding.UTF8.GetBytes(Message)
        For Each Host As HostInfo In ConnectedHosts()
            Host.Client.GetStream().Write(Bytes, 0, Bytes.Length)
        Next
    End Sub

    Private Function ConnectedHosts() As HostInfo()
        SyncLock Hosts
            Return Hosts.ToArray()
        End SyncLock
    End Function

    ''' <summary>Stops listening, if it listens, and closes the connections, raising ConnectionClosed for each.</summary>
    Public Sub Close()
        If Listener IsNot Nothing Then Listener.Stop()
        For Each Host As HostInfo In ConnectedHosts()
            Drop(Host)
        Next
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim Host As New HostInfo(Listener.AcceptTcpClient())
                SyncLock Hosts
                    Hosts.Add(Host)
                End SyncLock
                Raise(Sub() RaiseEvent ConnectionAccepted(Me, New ConnectionEventArgs(Host)))
                Dim Reader As New Thread(Sub() ReadLoop(Host)) With {.IsBackground = True}
                Reader.Start()
            Loop
        Catch ex As Exception
            ' The listener was stopped.
        End Try
    End Sub

    ''' <summary>Raises MessageReceived for each message framed by a start block and an end block.</summary>
    Private Sub ReadLoop(ByVal Host As HostInfo)
        Dim Buffer(4095) As Byte
        Dim Pending As New List(Of Byte)
        Try
            Dim Stream As NetworkStream = Host.Client.GetStream()
            Do
                Dim Count As Integer = Stream.Read(Buffer, 0, Buffer.Length)
                If Count = 0 Then Exit Do
                Pending.AddRange(Buffer.Take(Count))
                Do
                    Dim First As Integer = Pending.IndexOf(StartBlock)
                    Dim Last As Integer = If(First < 0, -1, Pending.IndexOf(EndBlock, First))
                    If Last < 0 Then Exit Do
                    Dim Message As String = Encoding.UTF8.GetString(Pending.ToArray(), First + 1, Last - First - 1)
                    Pending.RemoveRange(0, Last + 1)
                    Raise(Sub() RaiseEvent MessageReceived(Me, New MessageReceivedEventArgs(Message)))
                Loop
            Loop
        Catch ex As Exception
            ' The connection was closed.
        End Try
        Drop(Host)
    End Sub

    Private Sub Drop(ByVal Host As HostInfo)
        SyncLock Hosts
            If Not Hosts.Remove(Host) Then Return
        End SyncLock
        Host.Client.Close()
        Raise(Sub() RaiseEvent ConnectionClosed(Me, New ConnectionEventArgs(Host)))
    End Sub

    Private Sub Raise(ByVal Handler As Action)
        If Context Is Nothing OrElse Thread.CurrentThread Is Creator Then
            Handler()
        Else
            Context.Post(Sub(State) Handler(), Nothing)
        End If
    End Sub
End Class
