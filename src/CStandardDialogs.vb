' Shows errors through CMessageBox with an OK button, an error icon and a "System Error" title.
' The Exception overloads show the message, a blank line and the stack trace, and step is appended
' to the title.
Imports System.Windows.Forms

Public Class CStandardDialogs
    Public Shared Sub showSystemError(ByVal owner As CWindowBase, ByVal msg As String)
        CMessageBox.Show(owner, msg, "System Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Public Shared Sub showSystemError(ByVal owner As CWindowBase, ByVal ex As Exception)
        CMessageBox.Show(owner, ex.Message & vbCrLf & vbCrLf & ex.StackTrace, "System Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Public Shared Sub showSystemError(ByVal owner As CWindowBase, ByVal ex As Exception, ByVal [step] As String)
        CMessageBox.Show(owner, ex.Message & vbCrLf & vbCrLf & ex.StackTrace, "System Error " & [step], MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
End Class
