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
        Timer1.Interval = 100
        Timer1.Start()
        'set up TCP listener
        tcpListener = New TcpListener(portNumber)
        tcpListener.Start()
        System.Console.WriteLine("start")
        ListBox1.Items.Add("Waiting for connection...")
        ListBox1.Update()
        'accept calls: the timer takes the first client once one is waiting, so the form shows at once
    End Sub
    Private Sub butClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butClear.Click
        ListBox1.Items.Clear()
    End Sub

    Private Sub butConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butConnect.Click
        ' Takes the next client waiting on the listener, as the timer takes the first.
        If tcpListener.Pending() Then tcpClient = tcpListener.AcceptTcpClient()
        Call listen()
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If tcpClient Is Nothing AndAlso tcpListener.Pending() Then tcpClient = tcpListener.AcceptTcpClient()
        listen()
        System.Console.WriteLine("listen")
    End Sub

    Sub listen()
        Application.DoEvents()
        'read from VB client  
        Try
            ' Reads only once the client has sent something or closed, so the window never waits.
            If tcpClient Is Nothing OrElse Not tcpClient.Client.Poll(0, SelectMode.SelectRead) Then Exit Sub
            'listen for new message
            Dim networkStream As NetworkStream = tcpClient.GetStream
            ' VB array bounds are upper indexes, so this holds ReceiveBufferSize + 1 bytes. Read
            ' fills at most ReceiveBufferSize of them.
            Dim bytesHost(tcpClient.ReceiveBufferSize) As Byte
            ' Returns 0 once the client closes: the timer then waits for the next client.
            Dim bytesRead As Integer = networkStream.Read(bytesHost, 0, tcpClient.ReceiveBufferSize)
            If bytesRead = 0 Then
                tcpClient.Close()
                tcpClient = Nothing
                Exit Sub
            End If
            'convert to string
            Dim strMessage As String
            ' One read may hold part of a message or several.
            strMessage = Encoding.ASCII.GetString(bytesHost, 0, bytesRead)
            'display incoming message
            ListBox1.Items.Add(strMessage)
            ListBox1.Update()
            ListBox1.SelectedIndex = ListBox1.Items.Count - 1
        Catch ex As Exception
            ' A broken connection is shown once and dropped; the timer then waits for the next client.
            tcpClient = Nothing
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
