' Part of the stand-in servers: what the HTTP and SMTP stand-ins share, a listener on 127.0.0.1
' that hands each connection to a thread of its own.
Public MustInherit Class LoopbackServer

    Private m_listener As TcpListener

    ''' <summary>
    ''' Prepares the listener on 127.0.0.1:<paramref name="port"/>.
    ''' </summary>
    Protected Sub New(ByVal port As Integer)
        m_listener = New TcpListener(IPAddress.Loopback, port)
    End Sub

    ''' <summary>
    ''' Starts listening; each connection is answered by Serve on a thread of its own.
    ''' </summary>
    Public Sub Start()
        m_listener.Start()
        Dim t As New Thread(AddressOf AcceptLoop)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub AcceptLoop()
        Do
            Dim client As TcpClient = m_listener.AcceptTcpClient()
            Dim t As New Thread(AddressOf Serve)
            t.IsBackground = True
            t.Start(client)
        Loop
    End Sub

    ''' <summary>
    ''' Answers one connection (a TcpClient).
    ''' </summary>
    Protected MustOverride Sub Serve(ByVal state As Object)

End Class
