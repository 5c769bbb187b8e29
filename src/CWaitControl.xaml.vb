' Shows a wait overlay with a wait cursor while work runs. Nested startWait and endWait calls are
' counted, so the control hides only after the last matching endWait. Both paths go through
' isWaiting, which does nothing when no WPF Application exists.
Imports System.Windows
Imports System.Windows.Input

Partial Public Class CWaitControl
    Inherits CControlBase

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private _count As Integer = 0
    Sub startWait()
        isWaiting = True
        _count += 1
    End Sub

    ''' <summary>
    ''' With two startWait calls and one endWait, _count drops from 2 to 1 and the overlay stays.
    ''' The next endWait brings it to 0 and collapses the overlay.
    ''' </summary>
    Sub endWait()
        _count -= 1
        If _count <= 0 Then
            isWaiting = False
        End If
    End Sub

    Private Property isWaiting() As Boolean
        Get
            If System.Windows.Application.Current Is Nothing Then
                Return False
            Else
                If Me.Visibility = Visibility.Visible Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
        Set(value As Boolean)
            If System.Windows.Application.Current IsNot Nothing Then
                If value = True Then
                    Me.Cursor = Cursors.Wait
                    Me.Visibility = Visibility.Visible
                    If System.Windows.Application.Current IsNot Nothing Then
                        ' The cast throws InvalidCastException if the current application does not
                        ' implement IApplication.
                        CType(System.Windows.Application.Current, IApplication).doEvents()
                    End If
                Else
                    Me.Cursor = Cursors.Arrow
                    Me.Visibility = Visibility.Collapsed
                    If System.Windows.Application.Current IsNot Nothing Then
                        CType(System.Windows.Application.Current, IApplication).doEvents()
                    End If
                End If
            End If
        End Set
    End Property

End Class
