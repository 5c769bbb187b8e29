Imports System.Windows.Interop

Public Class CScreenScalingHelper

    ''' <summary>
    ''' The size, in device pixels, of the monitor that the window is on; scale receives the
    ''' window's display scale (1 at 96 dpi). The window's handle is created if it has none yet.
    ''' </summary>
    Public Shared Function getCurrentMonitorSize(window As Window, ByRef scale As Double) As System.Drawing.Size
        Dim screen = System.Windows.Forms.Screen.FromHandle(New WindowInteropHelper(window).EnsureHandle())
        scale = VisualTreeHelper.GetDpi(window).DpiScaleX

        Return screen.Bounds.Size
    End Function
End Class
