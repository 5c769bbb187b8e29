''' <summary>
''' What windows and controls need of the running application, without knowing its class.
''' </summary>
Public Interface IApplication
    ReadOnly Property mainWindow As CWindowBase
    Sub shutdown()
    Sub doEvents()
End Interface
