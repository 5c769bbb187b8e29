' Wraps a WPF dialog with a Windows Forms style API: the static Show overloads and showHelp build
' a CMessageBox, set its title, text and owner, size it from the message, reveal only the
' requested buttons and icon, then show it modally. The button handlers set DialogResult, which
' also closes the dialog, and the caller gets True only for OK or Yes.
Imports System.Windows.Forms

Public Class CMessageBox

    Public Sub New()
        MyBase.New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        WindowState = WindowState.Normal
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub

    Private Sub buttonOK_Click(sender As Object, e As RoutedEventArgs) Handles buttonOK.Click, buttonYes.Click
        Me.DialogResult = True
    End Sub

    Private Sub buttonCancel_Click(sender As Object, e As RoutedEventArgs) Handles buttonNo.Click, buttonCancel.Click
        Me.DialogResult = False
    End Sub

    ''' <summary>
    ''' The shorter overloads forward to the full one with no icon and, here, only an OK button.
    ''' </summary>
    Public Shared Shadows Function Show(ByVal owner As CWindowBase, ByVal message As String, ByVal title As String) As Boolean
        Return CMessageBox.Show(owner, message, title, MessageBoxButtons.OK, MessageBoxIcon.None)
    End Function

    Public Shared Shadows Function Show(ByVal owner As CWindowBase, ByVal message As String, ByVal title As String, ByVal buttons As MessageBoxButtons) As Boolean
        Return CMessageBox.Show(owner, message, title, buttons, MessageBoxIcon.None)
    End Function

    Public Shared Shadows Function Show(ByVal owner As CWindowBase, ByVal message As String, ByVal title As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon) As Boolean
        Dim messageBox As CMessageBox = New CMessageBox()
        messageBox.Title = title
        messageBox.textblockText.Text = message
        messageBox.Owner = owner
        ' If() turns a Nothing message into an empty string, so getWindowHeight can split it
        ' without a null check.
        messageBox.Height = getWindowHeight(If(message, ""))
        ' Only the buttons named by the MessageBoxButtons value are made visible here.
        If (buttons = MessageBoxButtons.OK Or buttons = MessageBoxButtons.OKCancel) Then
            messageBox.buttonOK.Visibility = Visibility.Visible
        End If
        If (buttons = MessageBoxButtons.OKCancel Or buttons = MessageBoxButtons.YesNoCancel) Then
            messageBox.buttonCancel.Visibility = Visibility.Visible
        End If
        If (buttons = MessageBoxButtons.YesNo Or buttons = MessageBoxButtons.YesNoCancel) Then
            messageBox.buttonYes.Visibility = Visibility.Visible
        End If
        If (buttons = MessageBoxButtons.YesNo Or buttons = MessageBoxButtons.YesNoCancel) Then
            messageBox.buttonNo.Visibility = Visibility.Visible
        End If
        Select Case (icon)
            Case MessageBoxIcon.Error
                messageBox.imageError.Visibility = Visibility.Visible

            Case MessageBoxIcon.Exclamation
                messageBox.imageWarning.Visibility = Visibility.Visible

            Case MessageBoxIcon.Question
                messageBox.imageQuestion.Visibility = Visibility.Visible

            Case MessageBoxIcon.Information
                messageBox.imageInfo.Visibility = Visibility.Visible

            ' With no matching icon the picture column shrinks to zero width, so the text takes
            ' the full row.
            Case Else
                messageBox.columnPic.Width = New GridLength(0)
        End Select
        ' ShowDialog gives a nullable Boolean, and only True from OK or Yes maps to True; No,
        ' Cancel or any other close gives False.
        Return If(messageBox.ShowDialog(), True, False)
    End Function

    ''' <summary>
    ''' Always shows an OK button with the help image and keeps the picture column.
    ''' </summary>
    Public Shared Function showHelp(ByVal owner As CWindowBase, ByVal message As String, ByVal title As String) As Boolean
        Dim messageBox As CMessageBox = New CMessageBox()
        messageBox.Title = title
        messageBox.textblockText.Text = message
        messageBox.Owner = owner
        messageBox.Height = getWindowHeight(If(message, ""))
        messageBox.buttonOK.Visibility = Visibility.Visible
        messageBox.imageHelp.Visibility = Visibility.Visible
        Return If(messageBox.ShowDialog(), True, False)
    End Function

    ''' <summary>
    ''' Split on CR yields one more piece than there are CRs. Line count is checked before length,
    ''' so 5 CRs (6 pieces) with 250 characters gives 300, not 400. An empty string is one piece of
    ''' length 0 and gives 200.
    ''' </summary>
    Private Shared Function getWindowHeight(ByVal text As String) As Double
        Dim cntCR As Integer = text.Split(CChar(vbCr)).Count()
        If (cntCR > 10) Then
            Return 400
        End If
        If (cntCR > 4) Then
            Return 300
        End If
        If (text.Length > 200) Then
            Return 400
        End If
        If (text.Length > 100) Then
            Return 300
        End If
        Return 200
    End Function
End Class
