Imports System.Windows

Partial Public Class CFAQDialog
    Inherits CWindowBase

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' OK only closes the window; DialogResult is not set.
    ''' </summary>
    Private Sub buttonOK_Click(sender As Object, e As RoutedEventArgs) Handles buttonOK.Click
        Me.Close()
    End Sub
End Class
