Imports System.Net.Sockets
Imports System.Text
Imports System.Threading.Thread

Public Class TCPServer

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Dim tcpClient As TcpClient
    Dim tcpListener As TcpListener

    'constants
    Const portNumber As Integer = 100

    Private Sub TCPServer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The interval reuses the port constant, so changing the port also changes the 100 ms poll
        ' rate.
        Timer1.Interval = portNumber
        Timer1.Start()
        'set up TCP listener
        tcpListener = New TcpListener(portNumber)
        tcpListener.Start()
        System.Console.WriteLine("start")
        ListBox1.Items.Add("Waiting for connection...")
        ' Repaint now, because Load then blocks in AcceptTcpClient before the form is shown.
        ListBox1.Update()
        'accept calls
        tcpClient = tcpListener.AcceptTcpClient()
        Call listen()
    End Sub
    Private Sub butClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butClear.Click
        ListBox1.Items.Clear()
    End Sub

    Private Sub butConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butConnect.Click
        ' Takes the next client on the listener, as Load takes the first.
        tcpClient = tcpListener.AcceptTcpClient()
        Call listen()
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        listen()
        System.Console.WriteLine("listen")
    End Sub

    Sub listen()
        Application.DoEvents()
        'read from VB client  
        Try
            'listen for new message
            Dim networkStream As NetworkStream = tcpClient.GetStream
            ' VB array bounds are upper indexes, so this holds ReceiveBufferSize + 1 bytes. Read
            ' fills at most ReceiveBufferSize of them.
            Dim bytesHost(tcpClient.ReceiveBufferSize) As Byte
            ' Blocks the UI thread until data arrives, and returns 0 once the client closes.
            Dim bytesRead As Integer = networkStream.Read(bytesHost, 0, tcpClient.ReceiveBufferSize)
            'convert to string
            Dim strMessage As String
            ' One read may hold part of a message or several.
            strMessage = Encoding.ASCII.GetString(bytesHost, 0, bytesRead)
            'display incoming message
            ListBox1.Items.Add(strMessage)
            ListBox1.Update()
            ListBox1.SelectedIndex = ListBox1.Items.Count - 1
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
