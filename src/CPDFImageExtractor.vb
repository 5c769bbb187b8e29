' Renders every page of a PDF file with PdfiumViewer to a 300 dpi bitmap and returns the bitmaps
' in page order.
Imports System.Drawing
Imports PdfiumViewer

Public Class CPDFImageExtractor


    Public Shared Function getPDFAsImages(ByVal pdfFile As String) As List(Of Image)

        Dim dpi = 300

        Dim res As New List(Of Image)

        Using document = PdfDocument.Load(pdfFile)

            For pageIndex As Integer = 0 To document.PageCount - 1

                ' Page sizes are in points, 72 per inch, so a 612 by 792 page gives 2550 by 3300
                ' pixels.
                Dim imgSize = New Size(CType(document.PageSizes(pageIndex).Width / 72 * dpi, Integer),
                                            CType(document.PageSizes(pageIndex).Height / 72 * dpi, Integer))

                res.Add(document.Render(pageIndex, imgSize.Width, imgSize.Height, dpi, dpi, PdfRenderFlags.None))

            Next

        End Using

        Return res

    End Function


End Class
