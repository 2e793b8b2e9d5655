Partial Class ImagePane
    Inherits System.Windows.Forms.UserControl

    Private Sub InitializeComponent()
        SuspendLayout()
        '
        ' ImagePane
        '
        Name = "ImagePane"
        ResumeLayout(False)
    End Sub
End Class
