Partial Class TCPServer
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents butClear As System.Windows.Forms.Button
    Friend WithEvents butConnect As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Me.ListBox1 = New System.Windows.Forms.ListBox
		Me.butClear = New System.Windows.Forms.Button
		Me.butConnect = New System.Windows.Forms.Button
		Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
		Me.SuspendLayout()
		'
		'ListBox1
		'
		Me.ListBox1.Location = New System.Drawing.Point(8, 32)
		Me.ListBox1.Name = "ListBox1"
		Me.ListBox1.Size = New System.Drawing.Size(272, 186)
		Me.ListBox1.TabIndex = 0
		'
		'butClear
		'
		Me.butClear.Location = New System.Drawing.Point(184, 232)
		Me.butClear.Name = "butClear"
		Me.butClear.Size = New System.Drawing.Size(96, 32)
		Me.butClear.TabIndex = 1
		Me.butClear.Text = "Clear"
		'
		'butConnect
		'
		Me.butConnect.Location = New System.Drawing.Point(8, 232)
		Me.butConnect.Name = "butConnect"
		Me.butConnect.Size = New System.Drawing.Size(96, 32)
		Me.butConnect.TabIndex = 2
		Me.butConnect.Text = "Connect"
		'
		'Timer1
		'
		Me.Timer1.Enabled = True
		'
		'TCPServer
		'
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.ClientSize = New System.Drawing.Size(292, 273)
		Me.Controls.Add(Me.butConnect)
		Me.Controls.Add(Me.butClear)
		Me.Controls.Add(Me.ListBox1)
		Me.Name = "TCPServer"
		Me.Text = "TCP Server"
		Me.ResumeLayout(False)

	End Sub

End Class
