' Provides a WPF UserControl base that implements INotifyPropertyChanged, with itself as the
' sender of each event. The property name can be passed as text or taken from a lambda such as
' Function() Me.Foo. The lambda overload only resolves the name and then calls the string
' overload, so overriding that overload covers both.
Imports System.ComponentModel
Imports System.Windows.Controls

Public Class CControlBase
    Inherits UserControl
    Implements INotifyPropertyChanged

#Region "dot net framework event handlers"
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
#End Region

#Region "raisePropertyChanged"
    Protected Overridable Sub raisePropertyChanged(PropName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropName))
    End Sub

    Protected Sub raisePropertyChanged(e As Linq.Expressions.Expression(Of Func(Of Object)))
        Dim field = String.Empty
        Dim MemberExpression = TryCast(e.Body, Linq.Expressions.MemberExpression)

        If MemberExpression IsNot Nothing Then
            field = MemberExpression.Member.Name
        Else
            ' A value-type property is boxed to Object, so the lambda body is a Convert node that
            ' wraps the member access. An operand that is not a member access makes the DirectCast
            ' throw InvalidCastException.
            Dim UnaryExpression = TryCast(e.Body, Linq.Expressions.UnaryExpression)

            If UnaryExpression IsNot Nothing Then
                field = DirectCast(UnaryExpression.Operand, Linq.Expressions.MemberExpression).Member.Name
            Else
                Throw New NotSupportedException(e.Body.ToString())
            End If
        End If

        raisePropertyChanged(field)
    End Sub
#End Region

End Class
