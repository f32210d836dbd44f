''' <summary>
''' A UDP socket on System.Net.Sockets. Each datagram received after StartAsyncReceive is raised
''' through onDataArrival; failures while sending or receiving are raised through onError.
''' </summary>
Public Class AKUDP
    Public Event onConnect()
    Public Event onDisconnect()
    Public Event onError(ByVal Description As String)
    Public Event onDataArrival(ByVal Data() As Byte, ByVal Count As Integer, ByVal IP As String, ByVal Port As Integer)

    ''' <summary>
    ''' Nothing while closed.
    ''' </summary>
    Private Sock As Socket

    Public ReadOnly Property State As AKTCPState
        Get
            Return If(Sock Is Nothing, AKTCPState.sckClosed, AKTCPState.sckConnected)
        End Get
    End Property

    Public ReadOnly Property SupportIPv4 As Boolean
        Get
            Return Socket.OSSupportsIPv4
        End Get
    End Property

    Public ReadOnly Property SupportIPv6 As Boolean
        Get
            Return Socket.OSSupportsIPv6
        End Get
    End Property

    ''' <summary>
    ''' Opens an IPv4 socket bound to LocalPort (0: any free port). An empty Host leaves the socket
    ''' without a fixed peer. onConnect is raised before this returns.
    ''' </summary>
    Public Sub Connect(ByVal Host As String, ByVal Port As Integer, ByVal LocalPort As Integer)
        Open(AddressFamily.InterNetwork, IPAddress.Any, Host, Port, LocalPort)
    End Sub

    Public Sub ConnectIPv6(ByVal Host As String, ByVal Port As Integer, ByVal LocalPort As Integer)
        Open(AddressFamily.InterNetworkV6, IPAddress.IPv6Any, Host, Port, LocalPort)
    End Sub

    Private Sub Open(ByVal Family As AddressFamily, ByVal Local As IPAddress, ByVal Host As String, ByVal Port As Integer, ByVal LocalPort As Integer)
        Try
            Dim s As New Socket(Family, SocketType.Dgram, ProtocolType.Udp)
            s.Bind(New IPEndPoint(Local, LocalPort))
            If Host <> "" Then s.Connect(Host, Port)
            Sock = s
        Catch ex As Exception
            RaiseEvent onError(ex.Message)
            Return
        End Try
        RaiseEvent onConnect()
    End Sub

    ''' <summary>
    ''' Sends one datagram to IP:Port. An address that does not parse is raised through onError.
    ''' </summary>
    Public Sub SendData(ByVal Data() As Byte, ByVal IP As String, ByVal Port As Integer)
        Try
            Sock.SendTo(Data, New IPEndPoint(IPAddress.Parse(IP), Port))
        Catch ex As Exception
            RaiseEvent onError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Receives in the background until the socket is closed.
    ''' </summary>
    Public Sub StartAsyncReceive()
        Dim Receiving As Task = ReceiveLoop(Sock)
    End Sub

    Private Async Function ReceiveLoop(ByVal s As Socket) As Task
        Dim Buffer(65535) As Byte
        Dim From As EndPoint = s.LocalEndPoint
        Try
            Do
                Dim r As SocketReceiveFromResult = Await s.ReceiveFromAsync(New ArraySegment(Of Byte)(Buffer), SocketFlags.None, From)
                Dim Data(r.ReceivedBytes - 1) As Byte
                Array.Copy(Buffer, Data, r.ReceivedBytes)
                Dim Sender As IPEndPoint = r.RemoteEndPoint
                RaiseEvent onDataArrival(Data, r.ReceivedBytes, Sender.Address.ToString, Sender.Port)
            Loop
        Catch ex As Exception
            ' The receive that Close cancels is not an error.
            If s Is Sock Then RaiseEvent onError(ex.Message)
        End Try
    End Function

    Public Sub Close()
        Dim s As Socket = Sock
        Sock = Nothing
        s.Close()
        RaiseEvent onDisconnect()
    End Sub

    ''' <summary>
    ''' One character per byte, with the byte's value as its code.
    ''' </summary>
    Public Function BytesToString(ByVal Data() As Byte) As String
        Return System.Text.Encoding.Latin1.GetString(Data)
    End Function
End Class
