''' <summary>
''' Holds a name, version and date, each as plain text.
''' </summary>
Public Class CModulVersion
    Public Sub New()
    End Sub

    Public Property name As String

    Public Property version As String

    Public Property [date] As String

End Class
