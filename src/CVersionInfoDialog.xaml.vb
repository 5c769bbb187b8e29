Public Class CVersionInfoDialog
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' The program itself and the libraries that read the PDF, the QR code and the QR-bill.
        Dim modules = {GetType(CVersionInfoDialog), GetType(ZXing.BarcodeReader), GetType(PdfiumViewer.PdfDocument), GetType(Codecrete.SwissQRBill.Generator.QRBill)}
        listviewModules.ItemsSource = modules.Select(Function(t) New CModulVersion With {
            .name = t.Assembly.GetName().Name,
            .version = t.Assembly.GetName().Version.ToString(),
            .date = IO.File.GetLastWriteTime(t.Assembly.Location).ToString("dd.MM.yyyy")}).ToList()
    End Sub

    Private Sub buttonOK_Click(sender As Object, e As RoutedEventArgs) Handles buttonOK.Click
        Me.Close()
    End Sub

End Class
