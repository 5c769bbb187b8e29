''' <summary>
''' Exposes the WPF application through IApplication: the current main window cast to CWindowBase,
''' shutdown, and a doEvents that lets queued dispatcher work run.
''' </summary>
Public Class Application
   Inherits System.Windows.Application
   Implements IApplication

    Private ReadOnly Property IApplication_mainWindow As CWindowBase Implements IApplication.mainWindow
        Get
            Return DirectCast(System.Windows.Application.Current.MainWindow, CWindowBase)
        End Get
    End Property

    Private Sub IApplication_shutdown() Implements IApplication.shutdown
        Shutdown()
    End Sub

    Public Sub doEvents() Implements IApplication.doEvents

      If System.Windows.Application.Current Is Nothing = False Then
         ' Invoke blocks until this Background-priority delegate runs, so pending higher-priority
         ' work such as input and rendering is processed first.
         System.Windows.Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New Threading.ThreadStart(AddressOf Application.doNothing))
      End If

   End Sub

   Public Shared Sub doNothing()
      System.Threading.Thread.Sleep(10)

   End Sub


End Class
