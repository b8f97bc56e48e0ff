''' <summary>
''' Runs the program as a tray icon with no main window: Main builds a right-click menu whose Config
''' item opens ConfigForm modally and whose Exit item ends the app. The shared systray field lets
''' EndApp reach the icon Main created.
''' </summary>
Module Module1
    Private systray As New System.Windows.Forms.NotifyIcon
    Sub Main()
        Dim rightclick As New System.Windows.Forms.ContextMenu
        Dim ExitItem As New System.Windows.Forms.MenuItem
        Dim ConfigItem As New System.Windows.Forms.MenuItem
        ConfigItem.Text = "Config"
        ExitItem.Text = "Exit"
        AddHandler ConfigItem.Click, AddressOf OpenConfig
        AddHandler ExitItem.Click, AddressOf EndApp
        rightclick.MenuItems.Add(ConfigItem)
        rightclick.MenuItems.Add(ExitItem)
        systray.ContextMenu = rightclick
        ' The icon file must sit beside the executable, or this constructor throws before the icon
        ' appears.
        systray.Icon = New System.Drawing.Icon(System.Windows.Forms.Application.StartupPath & "\gears.ico")
        systray.Visible = True
        ' With no form passed, the message loop keeps running until EndApp calls Application.Exit,
        ' so closing ConfigForm does not end the program.
        System.Windows.Forms.Application.Run()
    End Sub
    Public Sub OpenConfig(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Each Config click builds a new instance, and the tray menu waits until it closes; it is
        ' disposed then.
        Dim dialog As New ConfigForm
        dialog.ShowDialog()
        dialog.Dispose()
    End Sub
    Private Sub EndApp(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Hidden before exiting so the icon does not stay in the notification area after the loop
        ' stops.
        systray.Visible = False
        System.Windows.Forms.Application.Exit()
    End Sub
End Module
