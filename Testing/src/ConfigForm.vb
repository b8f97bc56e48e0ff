''' <summary>
''' Settings window opened modally from the tray menu's Config item.
''' </summary>
Public Class ConfigForm

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

End Class
