' Abstract base for view models that raises PropertyChanged and keeps a dirty flag, HasChanged.
' Every notification goes through OnPropertyChanged(String, Boolean), which sets the flag when
' asked and then raises the event. The overloads without a flag pass True. The lambda overloads
' first turn an expression such as Function() Me.Name into the property's name.
Imports System.ComponentModel

Public MustInherit Class CViewModelBase
    Implements INotifyPropertyChanged

#Region "propertiesHasChanged"
    ''' <summary>
    ''' Assigning HasChanged only stores the value and raises no event. It is the way to clear the
    ''' flag, which OnPropertyChanged only ever sets to True.
    ''' </summary>
    Public Overridable Property HasChanged As Boolean
        Get
            Return _HasChanged
        End Get
        Set(value As Boolean)
            _HasChanged = value
        End Set
    End Property
    Protected _HasChanged As Boolean = False
#End Region


#Region "dot net framework event handlers"
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
#End Region

#Region "verify property names"
    Public Sub VerifyPropertyName(ByVal PropName As String)
        Dim matches = From Prop In Me.GetType().GetProperties() Select Prop Where Prop.Name = PropName
    End Sub
#End Region

#Region "raisePropertyChanged"

    Protected Overridable Sub OnPropertyChanged(ByVal PropName As String, ByVal DoSetChangedFlag As Boolean)

        If DoSetChangedFlag Then
            _HasChanged = True
        End If

        VerifyPropertyName(PropName)

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropName))
    End Sub

    Protected Sub OnPropertyChanged(ByVal PropName As String)
        OnPropertyChanged(PropName, True)
    End Sub

    Protected Sub OnPropertyChanged(e As Linq.Expressions.Expression(Of Func(Of Object)))
        OnPropertyChanged(e, True)
    End Sub

    Protected Sub OnPropertyChanged(e As Linq.Expressions.Expression(Of Func(Of Object)), ByVal DoSetChangedFlag As Boolean)
        Dim field = String.Empty
        Dim MemberExpression = TryCast(e.Body, Linq.Expressions.MemberExpression)

        If MemberExpression IsNot Nothing Then
            field = MemberExpression.Member.Name
        Else
            Dim UnaryExpression = TryCast(e.Body, Linq.Expressions.UnaryExpression)

            If UnaryExpression IsNot Nothing Then
                field = DirectCast(UnaryExpression.Operand, Linq.Expressions.MemberExpression).Member.Name
            Else
                Throw New NotSupportedException(e.Body.ToString())
            End If
        End If

        OnPropertyChanged(field, DoSetChangedFlag)
    End Sub

    ''' <summary>
    ''' Raises PropertyChanged once for each public property found by reflection, HasChanged
    ''' included. It goes through the one-argument overload, so it also marks the object as changed.
    ''' </summary>
    Protected Overridable Sub raiseAllPropertyChanged()
        For Each info As System.Reflection.PropertyInfo In Me.[GetType]().GetProperties()
            OnPropertyChanged(info.Name)
        Next
    End Sub

#End Region

#Region "constructor and finalizer"
    Protected Sub New()
    End Sub
#End Region
End Class
