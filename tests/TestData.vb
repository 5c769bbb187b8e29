Imports System.Drawing
Imports System.Globalization
Imports System.Text
Imports ZXing

''' <summary>
''' Makes the invoices the tests read: QR-bill texts, and their QR codes in a bitmap or drawn as
''' filled rectangles on the one page of a PDF.
''' </summary>
Friend Module TestData

    ''' <summary>
    ''' Characters 5 to 9 are 31999, inside the 30000 to 31999 range that Validate counts as a
    ''' QR-IBAN; in IBAN they are 00791, outside it.
    ''' </summary>
    Friend Const QRIBAN As String = "CH4431999123000889012"
    Friend Const QRREFERENCE As String = "210000000003139471430009017"
    Friend Const IBAN As String = "CH5800791123000889012"

    ''' <summary>
    ''' 32 elements joined by CRLF, which the decoder strips before splitting on LF: 18 amount, 19
    ''' currency, 27 to 29 reference type, reference and message, 30 EPD, 31 billing information.
    ''' </summary>
    Friend Function qrBillText(account As String, amount As String, referenceType As String, reference As String) As String
        Return String.Join(vbCrLf, {"SPC", "0200", "1", account,
            "S", "Robert Schneider AG", "Rue du Lac", "1268", "2501", "Biel", "CH",
            "", "", "", "", "", "", "", amount, "CHF",
            "S", "Pia-Maria Rutschmann-Schnyder", "Grosse Marktgasse", "28", "9400", "Rorschach", "CH",
            referenceType, reference, "Auftrag vom 15.06.2020", "EPD", "//S1/10/10201409/11/200701"})
    End Function

    Private Function qrMatrix(text As String) As Common.BitMatrix
        Dim hints As New Dictionary(Of EncodeHintType, Object) From {{EncodeHintType.CHARACTER_SET, "UTF-8"}, {EncodeHintType.MARGIN, 0}}
        ' A 0 by 0 size with margin 0 gives one cell per module and no quiet zone, so the matrix
        ' width counts modules only.
        Return New QrCode.QRCodeWriter().encode(text, BarcodeFormat.QR_CODE, 0, 0, hints)
    End Function

    Friend Function bitmapWithQRCode(text As String) As Bitmap
        Dim writer As New BarcodeWriter With {.Format = BarcodeFormat.QR_CODE}
        writer.Options = New Common.EncodingOptions With {.Width = 400, .Height = 400, .Margin = 4}
        writer.Options.Hints(EncodeHintType.CHARACTER_SET) = "UTF-8"
        Return writer.Write(text)
    End Function

    ''' <summary>
    ''' An A4 page with the QR code 46 mm wide where the payment part has it (bottom third), or
    ''' near the top of the page.
    ''' </summary>
    Friend Function pdfWithQRCode(text As String, inPaymentPart As Boolean) As String
        Dim matrix = qrMatrix(text)
        ' 130 points at 72 per inch is about 45.9 mm, spread over the module count.
        Dim moduleSize = 130.0 / matrix.Width
        ' PDF y counts up from the bottom: at 119 the code spans 119 to 249, below 842 / 3 ≈
        ' 280.7, so the crop keeps it; at 662 it spans 662 to 792.
        Dim left = 190.0, bottom = If(inPaymentPart, 119.0, 662.0)

        ' 0 g sets the fill to black, each dark module becomes an x y w h re rectangle, and the
        ' closing f fills them all.
        Dim content As New StringBuilder("0 g" & vbLf)
        For row = 0 To matrix.Height - 1
            For column = 0 To matrix.Width - 1
                If matrix(column, row) Then
                    ' Matrix row 0 is the top row, so rows are flipped against the upward y axis.
                    content.AppendLine(String.Format(CultureInfo.InvariantCulture, "{0:0.###} {1:0.###} {2:0.###} {2:0.###} re",
                                                     left + column * moduleSize, bottom + (matrix.Height - 1 - row) * moduleSize, moduleSize))
                End If
            Next
        Next
        content.Append("f")

        Dim objects = {"<< /Type /Catalog /Pages 2 0 R >>",
                       "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                       "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Contents 4 0 R >>",
                       "<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf & content.ToString() & vbLf & "endstream"}
        Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)
        For index = 0 To objects.Length - 1
            ' The text is ASCII, so character counts equal the byte offsets the xref table needs,
            ' as for /Length.
            offsets.Add(pdf.Length)
            pdf.Append((index + 1) & " 0 obj" & vbLf & objects(index) & vbLf & "endobj" & vbLf)
        Next
        Dim xref = pdf.Length
        ' Entry 0 is the free list head; each entry is 20 bytes: offset, generation, n, space and
        ' LF.
        pdf.Append("xref" & vbLf & "0 " & (objects.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each offset In offsets
            pdf.Append(offset.ToString("0000000000") & " 00000 n " & vbLf)
        Next
        pdf.Append("trailer" & vbLf & "<< /Size " & (objects.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF")

        Dim file = IO.Path.GetTempFileName() & ".pdf"
        IO.File.WriteAllText(file, pdf.ToString(), Encoding.ASCII)
        Return file
    End Function
End Module
