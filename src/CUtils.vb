Imports System.Drawing

Public Class CUtils

    ''' <summary>
    ''' The bottom third of the image, where a QR-bill's payment part holds the QR code, as a new
    ''' bitmap.
    ''' </summary>
    Public Shared Function cropBottomThird(image As Image) As Bitmap
        Dim height As Integer = image.Height \ 3
        Dim result As New Bitmap(image.Width, height)

        Using g = Graphics.FromImage(result)
            g.DrawImage(image, New Rectangle(0, 0, image.Width, height), New Rectangle(0, image.Height - height, image.Width, height), GraphicsUnit.Pixel)
        End Using

        Return result
    End Function
End Class
