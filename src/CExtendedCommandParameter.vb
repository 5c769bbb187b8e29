''' <summary>
''' Plain holder that pairs two Object values, originalParameter and commandTarget. Each sits in its
''' own private field with no validation or change notification, and both start as Nothing.
''' </summary>
Public Class CExtendedCommandParameter
    Public Sub New()
    End Sub

    Public Property originalParameter As Object
        Get
            Return _originalParameter
        End Get
        Set(value As Object)
            _originalParameter = value
        End Set
    End Property
    Private _originalParameter As Object

    Public Property commandTarget As Object
        Get
            Return _commandTarget
        End Get
        Set(value As Object)
            _commandTarget = value
        End Set
    End Property
    Private _commandTarget As Object

End Class
