' Fills its parent with a white panel that holds a zoomed picture box, then loads a remote PNG
' into it without blocking. The constructor builds the controls at once, and a thread-pool task
' downloads and decodes the image and hands it to the UI thread. Any failure along the way leaves
' the box empty.
Imports System.Windows.Forms

<System.Runtime.InteropServices.ComVisible(True)>
Public Class ImagePane

    Public Sub New()
        Me.Dock = DockStyle.Fill
        Me.BackColor = Color.White
        Dim pic As New PictureBox With {
            .Dock = DockStyle.Fill,
            .SizeMode = PictureBoxSizeMode.Zoom,
            .Cursor = Cursors.Hand
        }
        Me.Controls.Add(pic)

        Task.Run(Sub()
                     Try
                         Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12 Or Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls
                         Using wc As New Net.WebClient()
                             Dim data() As Byte = wc.DownloadData("https://www.imagehost.example/images/RockFallDyn2D/RockFallDyn2D-4.png")
                             ' The stream stays open: GDI+ reads from it for as long as the image lives.
                             Dim ms As New IO.MemoryStream(data)
                             Dim img As Image = Image.FromStream(ms)
                             ' Controls may only be changed on the thread that created them, so
                             ' the assignment is marshalled back through Invoke.
                             pic.Invoke(New MethodInvoker(Sub() pic.Image = img))
                         End Using
                     Catch ex As Exception
                     End Try
                 End Sub)
    End Sub
End Class
