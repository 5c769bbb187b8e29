' Lets the user cut a rectangle out of a screenshot. The constructor captures the monitor into a
' bitmap and shows it as the window background. A left-button drag on the overlay canvas draws a
' selection rectangle, and on release it is scaled back to device pixels and cropped into
' selectedRange. readFromScreen shows the dialog modally and returns that bitmap afterwards.
' Escape, a tiny selection or any exception leaves it Nothing. _scale links the capture size and
' the conversion of canvas coordinates into pixels.
Imports System.Runtime.InteropServices
Imports System.Windows.Media.Imaging

Public Class CSnippingDialog

    <DllImport("gdi32.dll")>
    Private Shared Function DeleteObject(hObject As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Anchor of the current drag, in canvas units.
    ''' </summary>
    Private _startPoint As Point
    ''' <summary>
    ''' True only between a left press and a left release, so mouse moves without a press are
    ''' ignored.
    ''' </summary>
    Private _isSelecting As Boolean = False
    ''' <summary>
    ''' Full-resolution capture; it is disposed when a selection ends or on escape.
    ''' </summary>
    Private _screenBmp As System.Drawing.Bitmap
    ' Device pixels per device-independent unit of the monitor that was captured.
    Private _scale As Double = 1
    Private _selectedRange As System.Drawing.Bitmap = Nothing

    Public ReadOnly Property selectedRange As System.Drawing.Bitmap
        Get
            Return _selectedRange
        End Get
    End Property

    ''' <summary>
    ''' Blocks until the dialog closes, then returns the cropped bitmap or Nothing.
    ''' </summary>
    Public Shared Function readFromScreen() As System.Drawing.Bitmap
        Dim snipper As CSnippingDialog = New CSnippingDialog()
        snipper.ShowDialog()
        Return snipper.selectedRange
    End Function

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        CaptureScreen()

    End Sub

    Private Sub CaptureScreen()
        Try
            Dim monitorSize As System.Drawing.Size = CScreenScalingHelper.getCurrentMonitorSize(Me, _scale)
            _screenBmp = New System.Drawing.Bitmap(monitorSize.Width, monitorSize.Height)

            Using g = System.Drawing.Graphics.FromImage(_screenBmp)
                ' Copies a block the size of the monitor from the screen origin into the bitmap.
                g.CopyFromScreen(0, 0, 0, 0, monitorSize)
            End Using

            ' GetHbitmap creates a GDI handle that WPF does not take over, so the Finally block
            ' frees it even if the conversion throws.
            Dim hBitmap As IntPtr = _screenBmp.GetHbitmap()

            Try
                Dim bmpSrc As BitmapSource = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions())

                BackgroundImg.Source = bmpSrc
                ' The bitmap counts as 96 dpi; sized in device-independent units it covers the
                ' screen one to one.
                BackgroundImg.Width = monitorSize.Width / _scale
                BackgroundImg.Height = monitorSize.Height / _scale
            Finally
                DeleteObject(hBitmap)
            End Try
        Catch ex As Exception
            ' On failure the dialog closes as soon as it is shown, with selectedRange still
            ' Nothing; a window closed before ShowDialog would make ShowDialog throw.
            AddHandler Me.Loaded, Sub() Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' A left press starts a zero-size rectangle at the pointer position.
    ''' </summary>
    Private Sub CanvasOverlay_MouseDown(sender As Object, e As MouseButtonEventArgs)
        Try
            If e.ChangedButton = MouseButton.Left Then
                _isSelecting = True
                _startPoint = e.GetPosition(CanvasOverlay)
                Canvas.SetLeft(SelectionRect, _startPoint.X)
                Canvas.SetTop(SelectionRect, _startPoint.Y)
                SelectionRect.Width = 0
                SelectionRect.Height = 0
                SelectionRect.Visibility = Visibility.Visible
            End If
        Catch ex As Exception
            _selectedRange = Nothing
            Me.Close()
        End Try
    End Sub

    Private Sub CanvasOverlay_MouseMove(sender As Object, e As MouseEventArgs)
        Try
            If _isSelecting Then
                Dim pos As Point = e.GetPosition(CanvasOverlay)
                ' Min and Abs keep the rectangle valid when dragging left or up. For a start of
                ' (100,50) and a pointer at (40,80), the rectangle is x=40, y=50, w=60, h=30.
                Dim x As Double = Math.Min(_startPoint.X, pos.X)
                Dim y As Double = Math.Min(_startPoint.Y, pos.Y)
                Dim w As Double = Math.Abs(_startPoint.X - pos.X)
                Dim h As Double = Math.Abs(_startPoint.Y - pos.Y)
                Canvas.SetLeft(SelectionRect, x)
                Canvas.SetTop(SelectionRect, y)
                SelectionRect.Width = w
                SelectionRect.Height = h
            End If
        Catch ex As Exception
            _selectedRange = Nothing
            Me.Close()
        End Try
    End Sub

    Private Sub CanvasOverlay_MouseUp(sender As Object, e As MouseButtonEventArgs)
        Try
            If e.ChangedButton = MouseButton.Left AndAlso _isSelecting Then
                _isSelecting = False
                SelectionRect.Visibility = Visibility.Hidden

                ' Absolute Koordinaten
                ' The canvas counts in device-independent units, the screenshot in device pixels.
                Dim startPtX As Integer = CInt(Canvas.GetLeft(SelectionRect) * _scale)
                Dim startPtY As Integer = CInt(Canvas.GetTop(SelectionRect) * _scale)
                ' At a scale of 1.5 that rectangle becomes a 90×45 pixel region at (60,75); CInt
                ' rounds to the nearest integer.
                Dim width As Integer = CInt(SelectionRect.Width * _scale)
                Dim height As Integer = CInt(SelectionRect.Height * _scale)

                ' Screenshot-Ausschnitt erzeugen
                If width > 1 AndAlso height > 1 Then

                    ' A width or height of 1 pixel or less, such as a plain click, skips cropping
                    ' and leaves selectedRange Nothing.
                    Try
                        Dim result As System.Drawing.Bitmap = New System.Drawing.Bitmap(width, height)
                        Using g = System.Drawing.Graphics.FromImage(result)
                            ' Copies the source region at (startPtX, startPtY) to the origin of
                            ' result at the same pixel size.
                            g.DrawImage(_screenBmp, New System.Drawing.RectangleF(0, 0, width, height), New System.Drawing.RectangleF(startPtX, startPtY, width, height), System.Drawing.GraphicsUnit.Pixel)
                        End Using

                        Dim hBitmap As IntPtr = result.GetHbitmap()
                        Dim bmpSrc As BitmapSource = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions())

                        ' Makes a separate bitmap from result, so result can be disposed right
                        ' after.
                        _selectedRange = New System.Drawing.Bitmap(result)
                        DeleteObject(hBitmap)
                        result.Dispose()
                    Catch ex As Exception
                        _selectedRange = Nothing
                    End Try
                End If

                ' The dialog closes after every left release that ends a drag, whether or not a
                ' range was cut.
                If _screenBmp IsNot Nothing Then _screenBmp.Dispose()
                Me.Close()
            End If
        Catch ex As Exception
            _selectedRange = Nothing
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The Escape key and a click on the ESC text both cancel through escape.
    ''' </summary>
    Private Sub Window_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Escape Then
            escape()
        End If
    End Sub

    Private Sub TextBlockESC_MouseDown(sender As Object, e As MouseButtonEventArgs)
        escape()
    End Sub

    ''' <summary>
    ''' Frees the capture and closes with selectedRange set to Nothing, so readFromScreen returns
    ''' Nothing.
    ''' </summary>
    Private Sub escape()
        If _screenBmp IsNot Nothing Then _screenBmp.Dispose()
        _selectedRange = Nothing
        Me.Close()
    End Sub
End Class
