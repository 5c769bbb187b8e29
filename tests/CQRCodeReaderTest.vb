Imports Xunit

Public Class CQRCodeReaderTest

    ''' <summary>
    ''' The PDF job as CMainWindow.processPDFFile joins it.
    ''' </summary>
    <Fact>
    Public Sub readsTheQRBillFromThePaymentPartOfAPDFPage()
        ' True puts the QR code at 119 points above the page bottom, which lies inside the bottom
        ' third that cropBottomThird keeps.
        Dim pdf = TestData.pdfWithQRCode(TestData.qrBillText(TestData.QRIBAN, "1949.75", "QRR", TestData.QRREFERENCE), True)

        Dim pages = CPDFImageExtractor.getPDFAsImages(pdf)
        Dim content = CQRCodeReader.readQRContentFromImage(CUtils.cropBottomThird(pages.Single()))

        Assert.True(CQRCodeReader.validateQRContent(content))
        Assert.Equal(TestData.QRIBAN, content.iban)
        Assert.Equal(1949.75, content.amount)
        Assert.Equal("CHF", content.currency)
        Assert.Equal("Robert Schneider AG", content.name)
        Assert.Equal(TestData.QRREFERENCE, content.reference)
        ' A structured address gives name, then street and house number joined by a space, then
        ' postal code and town, then country, with CRLF between lines.
        Assert.Equal("Robert Schneider AG" & vbCrLf & "Rue du Lac 1268" & vbCrLf & "2501 Biel" & vbCrLf & "CH", content.creditorText)
    End Sub

    <Fact>
    Public Sub findsNoContentWhenThePagesBottomThirdHoldsNoQRCode()
        Dim pdf = TestData.pdfWithQRCode(TestData.qrBillText(TestData.QRIBAN, "1949.75", "QRR", TestData.QRREFERENCE), False)

        Dim page = CPDFImageExtractor.getPDFAsImages(pdf).Single()

        ' The uncropped page still yields content, so the Nothing below comes only from the crop
        ' leaving the code out.
        Assert.NotNull(CQRCodeReader.readQRContentFromImage(page))
        Dim content = CQRCodeReader.readQRContentFromImage(CUtils.cropBottomThird(page))
        Assert.Null(content)
        Assert.False(CQRCodeReader.validateQRContent(content))
    End Sub

    ''' <summary>
    ''' The screenshot and snip jobs hand their bitmap straight to the reader.
    ''' </summary>
    <Fact>
    Public Sub readsAQRBillWithoutAmountFromABitmap()
        ' An empty amount element leaves Amount Nothing, and NON with an empty reference on an
        ' account outside the QR-IBAN range passes Validate.
        Dim content = CQRCodeReader.readQRContentFromImage(TestData.bitmapWithQRCode(TestData.qrBillText(TestData.IBAN, "", "NON", "")))

        Assert.True(CQRCodeReader.validateQRContent(content))
        Assert.Null(content.amount)
        Assert.Equal("Pia-Maria Rutschmann-Schnyder" & vbCrLf & "Grosse Marktgasse 28" & vbCrLf & "9400 Rorschach" & vbCrLf & "CH", content.debitorText)
    End Sub

    <Fact>
    Public Sub rejectsAQRCodeWhoseTextIsNoQRBill()
        ' The text does not start with SPC, so decoding throws and bill stays Nothing, but the
        ' content still keeps the text.
        Dim content = CQRCodeReader.readQRContentFromImage(TestData.bitmapWithQRCode("https://example.org/rechnung/4711"))

        Assert.Equal("https://example.org/rechnung/4711", content.qrText)
        Assert.False(CQRCodeReader.validateQRContent(content))
    End Sub

    ''' <summary>
    ''' The first and third cases change only the last character of a TestData account or reference;
    ''' the second pairs QRR with an account whose characters 5 to 9 lie outside 30000 to 31999.
    ''' </summary>
    <Theory>
    <InlineData("CH5800791123000889013", "NON", "")>
    <InlineData(TestData.IBAN, "QRR", TestData.QRREFERENCE)>
    <InlineData(TestData.QRIBAN, "QRR", "210000000003139471430009018")>
    <InlineData(TestData.IBAN, "SCOR", "RF18539007547035")>
    Public Sub rejectsAQRBillThatBreaksTheRules(account As String, referenceType As String, reference As String)
        Dim content = CQRCodeReader.readQRContentFromImage(TestData.bitmapWithQRCode(TestData.qrBillText(account, "10.00", referenceType, reference)))

        ' The text keeps the QR-bill layout, so the rejection comes from Validate rather than from
        ' decoding.
        Assert.NotNull(content.bill)
        Assert.False(CQRCodeReader.validateQRContent(content))
    End Sub
End Class
