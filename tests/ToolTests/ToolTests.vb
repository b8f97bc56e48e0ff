Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows.Forms

Public Class ToolTests
    Private Shared ReadOnly Work As New Concurrent.BlockingCollection(Of Action)

    ''' <summary>
    ''' Runs the work on the tests' one UI thread, as a program's main thread: under Mono,
    ''' Application.Exit ends only the message loop of the thread that ran the first. Set when done.
    ''' </summary>
    Private Shared Function OnUiThread(ByVal program As Action) As ManualResetEvent
        Static runner As Thread
        If runner Is Nothing Then
            runner = New Thread(Sub()
                                    For Each a As Action In Work.GetConsumingEnumerable()
                                        a()
                                    Next
                                End Sub)
            runner.SetApartmentState(ApartmentState.STA)
            runner.IsBackground = True
            runner.Start()
        End If
        Dim done As New ManualResetEvent(False)
        Work.Add(Sub()
                     program()
                     done.Set()
                 End Sub)
        Return done
    End Function

    Private Shared Sub Send(ByVal client As TcpClient, ByVal message As String)
        Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes(message)
        client.GetStream().Write(bytes, 0, bytes.Length)
    End Sub

    <Fact>
    Public Sub TcpServerListsMessagesClearsAndTakesASecondClient()
        Dim form As tcpServer.TCPServer = Nothing
        Dim ui As ManualResetEvent = OnUiThread(Sub()
                                        form = New tcpServer.TCPServer
                                        Application.Run(form)
                                    End Sub)
        ' The window shows, and answers, before any client connects.
        Assert.True(WaitUntil(Function() form IsNot Nothing AndAlso form.IsHandleCreated))
        Assert.True(form.BeginInvoke(New Action(Sub() Application.DoEvents())).AsyncWaitHandle.WaitOne(5000))
        Dim list As ListBox = CType(form.Controls("ListBox1"), ListBox)
        Dim first As TcpClient = Nothing
        Assert.True(WaitUntil(Function()
                                  Try
                                      first = New TcpClient("127.0.0.1", 100)
                                      Return True
                                  Catch ex As SocketException
                                      Return False
                                  End Try
                              End Function))
        Send(first, "hello")
        Assert.True(WaitUntil(Function() list.Items.Contains("hello")))

        ' Clear is taken at once, while the client sends nothing.
        Thread.Sleep(500)
        form.BeginInvoke(New Action(Sub() CType(form.Controls("butClear"), Button).PerformClick()))
        Assert.True(WaitUntil(Function() list.Items.Count = 0))

        ' A client that closes is let go with no line for it; the next one is taken.
        first.Close()
        Thread.Sleep(1000)
        Assert.Equal(0, list.Items.Count)
        form.BeginInvoke(New Action(Sub() CType(form.Controls("butConnect"), Button).PerformClick()))
        Using second As New TcpClient("127.0.0.1", 100)
            Send(second, "second client")
            Assert.True(WaitUntil(Function() list.Items.Contains("second client")))
        End Using
        ' A connection that breaks is reported once, not on every tick.
        Dim broken As New TcpClient("127.0.0.1", 100)
        Send(broken, "last")
        Assert.True(WaitUntil(Function() list.Items.Contains("last")))
        broken.Client.LingerState = New LingerOption(True, 0)
        broken.Client.Close()
        Assert.True(WaitUntil(Function() Application.OpenForms.Count > 1))
        Dim box As Form = Application.OpenForms.OfType(Of Form)().First(Function(f) f IsNot form)
        box.BeginInvoke(New Action(Sub() box.Close()))
        Assert.True(WaitUntil(Function() Application.OpenForms.Count = 1))
        Thread.Sleep(1000)
        Assert.Equal(1, Application.OpenForms.Count)
        form.BeginInvoke(New Action(Sub() form.Close()))
        Assert.True(ui.WaitOne(10000))
    End Sub

    <Fact>
    Public Sub TestingTrayOpensConfigAndExits()
        ' Main loads gears.ico from the running executable's folder, in a test run the test host's.
        If Not File.Exists(Path.Combine(Application.StartupPath, "gears.ico")) Then
            File.Copy(Path.Combine(Bin, "gears.ico"), Path.Combine(Application.StartupPath, "gears.ico"))
        End If
        Dim main As Reflection.MethodInfo = GetType(Testing.ConfigForm).Assembly.GetType("Testing.Module1").GetMethod("Main")
        Dim invoker As Control = Nothing
        Dim ready As New ManualResetEvent(False)
        ' The module's tray icon is a window of the thread that first touches the module: the UI thread.
        Dim ui As ManualResetEvent = OnUiThread(Sub()
                                        invoker = New Control
                                        invoker.Handle.ToInt32()
                                        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(main.DeclaringType.TypeHandle)
                                        ready.Set()
                                        main.Invoke(Nothing, Nothing)
                                    End Sub)
        Assert.True(ready.WaitOne(10000))
        Dim tray As NotifyIcon = CType(main.DeclaringType.GetField("systray", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), NotifyIcon)
        Assert.True(WaitUntil(Function() tray.Visible))
        ' The click returns once ConfigForm's modal loop has ended: Exit taken inside that loop ends only it.
        Dim config As IAsyncResult = invoker.BeginInvoke(New Action(Sub() tray.ContextMenu.MenuItems(0).PerformClick()))
        Assert.True(WaitUntil(Function() Application.OpenForms.OfType(Of Testing.ConfigForm).Any()))
        Dim dialog As Form = Application.OpenForms.OfType(Of Testing.ConfigForm).First()
        dialog.BeginInvoke(New Action(Sub() dialog.Close()))
        Assert.True(config.AsyncWaitHandle.WaitOne(10000))
        invoker.BeginInvoke(New Action(Sub() tray.ContextMenu.MenuItems(1).PerformClick()))
        Assert.True(ui.WaitOne(10000))
    End Sub
End Class
