Public Class CHelpDialog
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    ''' <summary>
    ''' DialogResult is never set, so ShowDialog returns False.
    ''' </summary>
    Private Sub buttonOK_Click(sender As Object, e As RoutedEventArgs) Handles buttonOK.Click
        Me.Close()
    End Sub

End Class
