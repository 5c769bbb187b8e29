Imports System.Windows

Partial Public Class CDisclaimerDialog
    Inherits CWindowBase

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub CDisclaimerDialog_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        textboxNutzungsbedingungen.Text = System.Text.Encoding.UTF8.GetString(My.Resources.Nutzungsbedingungen)
    End Sub

    ''' <summary>
    ''' OK closes the disclaimer without setting DialogResult.
    ''' </summary>
    Private Sub buttonOK_Click(sender As Object, e As RoutedEventArgs) Handles buttonOK.Click
        Me.Close()
    End Sub
End Class
