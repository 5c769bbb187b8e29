Public Class CScreenShot

    ''' <summary>
    ''' A picture of all monitors together, in device pixels.
    ''' </summary>
    Public Shared Function takeScreenshot() As System.Drawing.Bitmap
        Dim bounds = System.Windows.Forms.SystemInformation.VirtualScreen
        Dim screenshot As New System.Drawing.Bitmap(bounds.Width, bounds.Height)

        Using g = System.Drawing.Graphics.FromImage(screenshot)
            g.CopyFromScreen(bounds.X, bounds.Y, 0, 0, bounds.Size)
        End Using

        Return screenshot
    End Function
End Class
