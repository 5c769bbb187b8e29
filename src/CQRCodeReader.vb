Imports Codecrete.SwissQRBill.Generator
Imports ZXing

''' <summary>
''' Finds the QR code in an image and reads it as a Swiss QR-bill.
''' </summary>
Public Class CQRCodeReader

    ''' <summary>
    ''' Nothing when the image holds no QR code. A QR code whose text is no QR-bill still gives
    ''' content, with bill Nothing, which validateQRContent rejects.
    ''' </summary>
    Public Shared Function readQRContentFromImage(image As System.Drawing.Image) As CQRContent
        Dim reader As New BarcodeReader()
        reader.Options.PossibleFormats = New List(Of BarcodeFormat) From {BarcodeFormat.QR_CODE}
        reader.Options.TryHarder = True
        reader.Options.CharacterSet = "UTF-8"

        Dim result As Result
        Using bitmap As New System.Drawing.Bitmap(image)
            result = reader.Decode(bitmap)
        End Using
        If result Is Nothing Then
            Return Nothing
        End If

        Dim bill As Bill = Nothing
        Try
            bill = QRBill.DecodeQrCodeText(result.Text)
        Catch ex As QRBillValidationException
            ' Not laid out as a QR-bill; validateQRContent rejects it.
        End Try

        Return New CQRContent(result.Text, bill)
    End Function

    ''' <summary>
    ''' True only for a QR-bill whose data keeps the QR-bill rules.
    ''' </summary>
    Public Shared Function validateQRContent(content As CQRContent) As Boolean
        If content Is Nothing OrElse content.bill Is Nothing Then
            Return False
        End If

        Return QRBill.Validate(content.bill).IsValid
    End Function
End Class
