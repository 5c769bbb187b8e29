' Stand-in for the PdfiumViewer library, which is not served here: only the members that RalbeRa
' calls. The work is handed to the native PDFium of the packages bblanchon.PDFium.Linux and
' bblanchon.PDFium.Win32; under Mono, PdfiumViewer.dll.config maps "pdfium" to x64/ or arm64/.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Public Enum PdfRenderFlags
    None = 0
End Enum

Public Class PdfDocument
    Implements IDisposable

    Private Const FPDFBitmap_BGRA As Integer = 4

    Private Declare Function LoadLibrary Lib "kernel32" Alias "LoadLibraryA" (ByVal fileName As String) As IntPtr
    Private Declare Sub FPDF_InitLibrary Lib "pdfium" ()
    Private Declare Function FPDF_LoadMemDocument Lib "pdfium" (ByVal data As IntPtr, ByVal size As Integer, ByVal password As IntPtr) As IntPtr
    Private Declare Function FPDF_GetLastError Lib "pdfium" () As UInteger
    Private Declare Function FPDF_GetPageCount Lib "pdfium" (ByVal document As IntPtr) As Integer
    Private Declare Function FPDF_GetPageSizeByIndex Lib "pdfium" (ByVal document As IntPtr, ByVal index As Integer, ByRef width As Double, ByRef height As Double) As Integer
    Private Declare Function FPDF_LoadPage Lib "pdfium" (ByVal document As IntPtr, ByVal index As Integer) As IntPtr
    Private Declare Sub FPDF_ClosePage Lib "pdfium" (ByVal page As IntPtr)
    Private Declare Sub FPDF_CloseDocument Lib "pdfium" (ByVal document As IntPtr)
    Private Declare Function FPDFBitmap_CreateEx Lib "pdfium" (ByVal width As Integer, ByVal height As Integer, ByVal format As Integer, ByVal firstScan As IntPtr, ByVal stride As Integer) As IntPtr
    Private Declare Function FPDFBitmap_FillRect Lib "pdfium" (ByVal bitmap As IntPtr, ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal height As Integer, ByVal color As UInteger) As Integer
    Private Declare Sub FPDF_RenderPageBitmap Lib "pdfium" (ByVal bitmap As IntPtr, ByVal page As IntPtr, ByVal startX As Integer, ByVal startY As Integer, ByVal sizeX As Integer, ByVal sizeY As Integer, ByVal rotate As Integer, ByVal flags As Integer)
    Private Declare Sub FPDFBitmap_Destroy Lib "pdfium" (ByVal bitmap As IntPtr)

    ' The file's bytes stay pinned while PDFium holds the document.
    Private _data As GCHandle
    Private _document As IntPtr
    Private ReadOnly _pageSizes As New List(Of SizeF)

    Shared Sub New()
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            ' The package puts pdfium.dll into x86\, x64\ or arm64\ beside the program.
            LoadLibrary(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(PdfDocument).Assembly.Location),
                                        RuntimeInformation.ProcessArchitecture.ToString().ToLower(), "pdfium.dll"))
        End If
        FPDF_InitLibrary()
    End Sub

    Private Sub New(data As Byte())
        _data = GCHandle.Alloc(data, GCHandleType.Pinned)
        _document = FPDF_LoadMemDocument(_data.AddrOfPinnedObject(), data.Length, IntPtr.Zero)
        If _document = IntPtr.Zero Then
            Dim errorCode = FPDF_GetLastError()
            _data.Free()
            Throw New IO.InvalidDataException("PDF cannot be read (PDFium error " & errorCode & ")")
        End If
        For index = 0 To FPDF_GetPageCount(_document) - 1
            Dim width, height As Double
            FPDF_GetPageSizeByIndex(_document, index, width, height)
            _pageSizes.Add(New SizeF(CSng(width), CSng(height)))
        Next
    End Sub

    Public Shared Function Load(path As String) As PdfDocument
        Return New PdfDocument(IO.File.ReadAllBytes(path))
    End Function

    Public ReadOnly Property PageCount As Integer
        Get
            Return _pageSizes.Count
        End Get
    End Property

    ''' <summary>
    ''' In points, 72 per inch.
    ''' </summary>
    Public ReadOnly Property PageSizes As IList(Of SizeF)
        Get
            Return _pageSizes.AsReadOnly()
        End Get
    End Property

    ''' <summary>
    ''' Draws the page on white into a new bitmap of width x height pixels that carries the given
    ''' resolution.
    ''' </summary>
    Public Function Render(page As Integer, width As Integer, height As Integer, dpiX As Single, dpiY As Single, flags As PdfRenderFlags) As Image
        Dim result As New Bitmap(width, height, PixelFormat.Format32bppArgb)
        result.SetResolution(dpiX, dpiY)

        Dim pdfPage = FPDF_LoadPage(_document, page)
        If pdfPage = IntPtr.Zero Then
            Throw New IO.InvalidDataException("PDF page " & page & " cannot be read (PDFium error " & FPDF_GetLastError() & ")")
        End If

        ' PDFium draws straight into the bitmap's pixels; both use the BGRA byte order.
        Dim pixels = result.LockBits(New Rectangle(0, 0, width, height), ImageLockMode.ReadWrite, result.PixelFormat)
        Dim pdfBitmap = FPDFBitmap_CreateEx(width, height, FPDFBitmap_BGRA, pixels.Scan0, pixels.Stride)
        FPDFBitmap_FillRect(pdfBitmap, 0, 0, width, height, &HFFFFFFFFUI)
        FPDF_RenderPageBitmap(pdfBitmap, pdfPage, 0, 0, width, height, 0, flags)
        FPDFBitmap_Destroy(pdfBitmap)
        result.UnlockBits(pixels)

        FPDF_ClosePage(pdfPage)
        Return result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _document <> IntPtr.Zero Then
            FPDF_CloseDocument(_document)
            _document = IntPtr.Zero
            _data.Free()
        End If
    End Sub
End Class
