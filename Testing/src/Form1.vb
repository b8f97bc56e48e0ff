''' <summary>
''' Blank window titled Form1; its layout and title are set in the designer partial.
''' </summary>
Public Class Form1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

End Class
