' Reads a Swiss QR bill from a chosen or dropped PDF, a full screenshot or a snipped screen
' region, shows its fields through bindings and forwards the raw QR text to SelectLine. Every
' input path runs startTransaction to clear the last result, passes images to CQRCodeReader, and
' ends in processQRContent. That method validates and stores the content, sends it on when the
' SelectLine window is open, and raises notifications for all bound properties. The window is its
' own DataContext, so the XAML binds to these properties and to lazily built commands. Status
' fields are written without notifications, so each path must end with raiseAllPropertyChanged.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Codecrete.SwissQRBill.Generator
Imports System.Threading
Imports System.Windows.Threading
Imports System.Runtime.InteropServices.ComTypes
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.ComponentModel
Imports System.Windows.Automation

Public Class CMainWindow
    Inherits CWindowBase

    ''' <summary>
    ''' Window heights switched by the expander commands; the window starts collapsed at 390 and
    ''' grows by 270 to 660 when expanded.
    ''' </summary>
    Private Const cWINDOW_HEIGHT_COLLAPSED As Double = 390
    Private Const cWINDOW_HEIGHT_EXPANDED As Double = 660

    '' Handler für die Kommunikation mit SelectLine
    Private _selectLineHandler As CSelectLine = Nothing
    'Enthält die gelesenen Daten
    Private _qrContent As CQRContent = Nothing

    '' Definition der Commands
    Private _selectPDFCommand As ICommand
    Private _takeScreenShotCommand As ICommand
    Private _snippCommand As ICommand
    ''' <summary>
    ''' Decides which expander command may run: expand only while this is False, collapse only while
    ''' it is True.
    ''' </summary>
    Private _expanderExpanded As Boolean = False
    Private _onExpanderExpandedCommand As ICommand
    Private _onExpanderCollapsedCommand As ICommand
    Private _clearCommand As ICommand
    Private _copyQRTextToClipBoardCommand As ICommand
    Private _showInfoCommand As ICommand
    Private _helpCommand As ICommand
    Private _faqCommand As ICommand
    Private _disclaimerCommand As ICommand
    Private _toggleStickCommand As ICommand


    ''' <summary>
    ''' Backing fields of the bindable drop-zone brushes. The background field is overwritten with
    ''' the success or error brush during a drag, so setDragDropState re-reads the default from
    ''' resources instead of from here.
    ''' </summary>
    Private _dropTextBrush As SolidColorBrush
    Private _dropBackgroundBrush As SolidColorBrush
    Private _dropBorderBrush As SolidColorBrush

    ''' <summary>
    ''' Status texts written by processQRContent and sendToSelectLine; an empty text collapses its
    ''' status line through the matching Visibility property.
    ''' </summary>
    Private Const cMESSAGE_QRCODE_READED As String = "QR-Code gelesen"
    Private Const cMESSAGE_NOQRFOUND As String = "Kein QR-Code gefunden"
    Private Const cMESSAGE_QRCODE_SENT_TO_SELECTLINE As String = "QR-Text an SelectLine gesendet"
    Private Const cMESSAGE_QRCODE_SENT_TO_SELECTLINE_ERROR As String = "SelectLine Fenster «Rechnung einlesen» nicht geöffnet"

    '' Farben zur Visualisierung der Resultate
    Private _successColor As SolidColorBrush
    Private _errorColor As SolidColorBrush

    ''' <summary>
    ''' Result state of the QR read and of the SelectLine hand-over. It is written directly by
    ''' setQRCodeState and setSelectLineState without notifications, so bindings only see a change
    ''' after raiseAllPropertyChanged.
    ''' </summary>
    Private _hasQRError As Boolean = False
    Private _hasSelectLineError As Boolean = False
    Private _meldungQRCode As String = ""
    Private _meldungSelectLine As String = ""

    Sub New()
        InitializeComponent()

        Me.Height = cWINDOW_HEIGHT_COLLAPSED

        '' Handler für die Kommunikation mit SelectLine
        _selectLineHandler = New CSelectLine()

        ' The colour brushes must be loaded before any state or drag feedback reads _successColor
        ' or _errorColor, and before the bindings first read the drop brushes. FindResource throws
        ' if a key is missing.
        initResult()
        initDragDrop()

        Me.DataContext = Me
    End Sub

    ''' <summary>
    ''' Resets the stored content and both status lines and notifies all bindings, so the fields go
    ''' blank before a new read. The doEvents calls sit after the reset and after the notifications,
    ''' because the read that follows runs synchronously on the UI thread.
    ''' </summary>
    Private Sub startTransaction()
        _qrContent = Nothing

        clearResultState()

        My.Application.doEvents()

        raiseAllPropertyChanged()

        My.Application.doEvents()
        My.Application.doEvents()
    End Sub

    ''' <summary>
    ''' Renders every PDF page to an image via CPDFImageExtractor and searches only the bottom third
    ''' of each page, stopping at the first page whose content validates. A failing page resets
    ''' _content to Nothing, so after the loop it holds either the first valid result or Nothing,
    ''' which is also the outcome for a PDF with no pages.
    ''' </summary>
    Private Sub processPDFFile(pdfFileName As String)
        Dim _listImages As List(Of System.Drawing.Image) = CPDFImageExtractor.getPDFAsImages(pdfFileName)

        Dim _content As CQRContent = Nothing
        For Each _img As System.Drawing.Image In _listImages
            ' The cropped copy is disposed right after reading; the full page images are disposed
            ' together after the loop.
            Using _bottomThird = CUtils.cropBottomThird(_img)
                _content = CQRCodeReader.readQRContentFromImage(_bottomThird)
            End Using
            If CQRCodeReader.validateQRContent(_content) Then
                Exit For
            Else
                _content = Nothing
            End If
        Next
        ' Releases all page images, including pages after the first match that were never read.
        _listImages.ForEach(Sub(img) img.Dispose())

        processQRContent(_content)
    End Sub

    ''' <summary>
    ''' Reads the whole bitmap without cropping and disposes it after reading, so callers must not
    ''' use the bitmap once this returns.
    ''' </summary>
    Private Sub processPNGFile(bitmap As System.Drawing.Bitmap)
        Dim _content As CQRContent = CQRCodeReader.readQRContentFromImage(bitmap)
        bitmap.Dispose()

        processQRContent(_content)
    End Sub

    ''' <summary>
    ''' Stores the content only when it is non-null and validates; both failure cases clear
    ''' _qrContent and show the same not-found message. SelectLine is contacted only for valid
    ''' content, so after a failed read the SelectLine message stays empty from the earlier reset
    ''' and its status line stays hidden.
    ''' </summary>
    Private Sub processQRContent(qrCont As CQRContent)
        If (qrCont IsNot Nothing) Then
            If (CQRCodeReader.validateQRContent(qrCont)) Then
                _qrContent = qrCont
                setQRCodeState(False, cMESSAGE_QRCODE_READED)
            Else
                _qrContent = Nothing
                setQRCodeState(True, cMESSAGE_NOQRFOUND)
            End If
        Else
            _qrContent = Nothing
            setQRCodeState(True, cMESSAGE_NOQRFOUND)
        End If

        If (_qrContent IsNot Nothing) Then
            sendToSelectLine(_qrContent.qrText)
        End If

        ' setQRCodeState and setSelectLineState raise nothing themselves, so this single
        ' notification pass is what updates the window.
        raiseAllPropertyChanged()
    End Sub

    ''' <summary>
    ''' Its outcome only changes the SelectLine status fields; the QR status and _qrContent set
    ''' before this call stay as they are either way.
    ''' </summary>
    Private Sub sendToSelectLine(qrText As String)

        '' Stelle fest, ob das SelectLine-Fenster "Rechnung einlesen" angezeigt ist
        If (_selectLineHandler.isSLQRWindowOpen()) Then
            '' An SL senden
            _selectLineHandler.sendToSelectLine(qrText)

            '' Positive Resultate eintragen
            setSelectLineState(False, cMESSAGE_QRCODE_SENT_TO_SELECTLINE)
        Else
            '' Fehler in SL eintragen
            setSelectLineState(True, cMESSAGE_QRCODE_SENT_TO_SELECTLINE_ERROR)
        End If
    End Sub

#Region "Properties QRCode"
    ''' <summary>
    ''' Each QR property returns an empty string, or Nothing for the address and amount properties,
    ''' while _qrContent is Nothing, so bindings show empty fields after a clear or a failed read.
    ''' </summary>
    Public ReadOnly Property qrTextFromQRCode() As String
        Get
            If (_qrContent IsNot Nothing) Then
                Return _qrContent.qrText
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property creditorFromQRCode() As Address
        Get
            If (_qrContent Is Nothing) Then
                Return Nothing
            Else
                Return _qrContent.creditor
            End If
        End Get
    End Property
    Public ReadOnly Property creditorInfoFromQRCode() As String
        Get
            If (_qrContent Is Nothing) Then
                Return ""
            Else
                Return _qrContent.creditorText
            End If
        End Get
    End Property

    Public ReadOnly Property creditorNameFromQRCode() As String
        Get
            If (_qrContent Is Nothing) Then
                Return ""
            Else
                Return _qrContent.name
            End If
        End Get
    End Property

    Public ReadOnly Property debitorFromQRCode() As Address
        Get
            If (_qrContent Is Nothing) Then
                Return Nothing
            Else
                Return _qrContent.debitor
            End If
        End Get
    End Property

    Public ReadOnly Property debitorInfoFromQRCode() As String
        Get
            If (_qrContent Is Nothing) Then
                Return ""
            Else
                Return _qrContent.debitorText
            End If
        End Get
    End Property

    Public ReadOnly Property billingInformationenFromQRCode() As String
        Get
            If (_qrContent Is Nothing) Then
                Return ""
            Else
                Return _qrContent.billingInformationen
            End If
        End Get
    End Property

    Public ReadOnly Property unstructuredMessageFromQRCode() As String
        Get
            If (_qrContent Is Nothing) Then
                Return ""
            Else
                Return _qrContent.unstructuredMessage
            End If
        End Get
    End Property

    ''' <summary>
    ''' Joins the two message parts with CRLF. With no content the result is the line break alone;
    ''' billing text "A" and message "B" give "A", CRLF, "B".
    ''' </summary>
    Public ReadOnly Property messageFromQRCode() As String
        Get
            Return billingInformationenFromQRCode & vbCrLf & unstructuredMessageFromQRCode
        End Get
    End Property

    Public ReadOnly Property ibanFromQRCode() As String
        Get
            If (_qrContent Is Nothing) Then
                Return ""
            Else
                Return _qrContent.iban
            End If
        End Get
    End Property

    Public ReadOnly Property currencyFromQRCode() As String
        Get
            If (_qrContent Is Nothing) Then
                Return ""
            Else
                Return _qrContent.currency
            End If
        End Get
    End Property

    Public ReadOnly Property referenceFromQRCode() As String
        Get
            If (_qrContent Is Nothing) Then
                Return ""
            Else
                Return _qrContent.reference
            End If
        End Get
    End Property

    ''' <summary>
    ''' Nullable so that, with no content, the binding receives Nothing instead of a number.
    ''' </summary>
    Public ReadOnly Property amountFromQRCode() As Double?
        Get
            If (_qrContent Is Nothing) Then
                Return Nothing
            Else
                Return _qrContent.amount
            End If
        End Get
    End Property

#End Region

#Region "visibility Sticky"
    ''' <summary>
    ''' stickVisibility and unStickVisibility are computed from Topmost and are always opposite, so
    ''' exactly one of the two bound elements is visible; toggleStickCommand notifies both after
    ''' changing Topmost.
    ''' </summary>
    Public ReadOnly Property stickVisibility() As Visibility
        Get
            If (Me.Topmost) Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property
    Public ReadOnly Property unStickVisibility() As Visibility
        Get
            If (Me.Topmost) Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Same reset as startTransaction but without the doEvents calls; used by the clear command.
    ''' </summary>
    Private Sub clear()
        _qrContent = Nothing

        clearResultState()

        raiseAllPropertyChanged()
    End Sub
    ''' <summary>
    ''' Notifies every property derived from _qrContent or the status fields. A new property
    ''' depending on that state has to be added here, or its binding keeps the old value after a
    ''' read or a clear.
    ''' </summary>
    Private Sub raiseAllPropertyChanged()
        raisePropertyChanged(Function() qrTextFromQRCode)
        raisePropertyChanged(Function() meldungQRCode)
        raisePropertyChanged(Function() meldungQRCodeVisibility)

        raisePropertyChanged(Function() okSelectLineVisibility)
        raisePropertyChanged(Function() errorSelectLineVisibility)

        raisePropertyChanged(Function() meldungQRCodeBackgroundColor)
        raisePropertyChanged(Function() meldungSelectLine)
        raisePropertyChanged(Function() meldungSelectLineVisibility)

        raisePropertyChanged(Function() okQRCodeVisibility)
        raisePropertyChanged(Function() errorQRCodeVisibility)

        raisePropertyChanged(Function() meldungSelectLineBackgroundColor)

        raisePropertyChanged(Function() debitorFromQRCode)
        raisePropertyChanged(Function() creditorFromQRCode)

        raisePropertyChanged(Function() creditorNameFromQRCode)
        raisePropertyChanged(Function() debitorInfoFromQRCode)
        raisePropertyChanged(Function() creditorInfoFromQRCode)

        raisePropertyChanged(Function() ibanFromQRCode)
        raisePropertyChanged(Function() amountFromQRCode)

        raisePropertyChanged(Function() currencyFromQRCode)
        raisePropertyChanged(Function() referenceFromQRCode)
        raisePropertyChanged(Function() billingInformationenFromQRCode)
        raisePropertyChanged(Function() unstructuredMessageFromQRCode)
        raisePropertyChanged(Function() messageFromQRCode)


    End Sub


    ''' <summary>
    ''' Starts waitControl before the caller's synchronous processing, with doEvents calls and a 20
    ''' ms sleep around it. Every caller also calls endWait on its exception path.
    ''' </summary>
    Private Sub startWait()
        My.Application.doEvents()

        waitControl.startWait()

        My.Application.doEvents()

        Thread.Sleep(20)

        My.Application.doEvents()
    End Sub

    Private Sub endWait()
        waitControl.endWait()

        My.Application.doEvents()
    End Sub

#Region "command define pdf selection"
    ''' <summary>
    ''' Each command getter builds its CRelayCommand once and caches it in the backing field, but
    ''' sets Title and ToolTip again on every read. The second lambda is the can-execute test, here
    ''' always True.
    ''' </summary>
    Public ReadOnly Property selectPDFCommand As ICommand
        Get
            If (_selectPDFCommand Is Nothing) Then
                _selectPDFCommand = New CRelayCommand(
                    Sub(x)
                        Dim _fileDialog As New System.Windows.Forms.OpenFileDialog()
                        _fileDialog.Filter = "Pdf Files|*.pdf"

                        ' The reset runs before the dialog opens, so cancelling the dialog still
                        ' clears the previous result.
                        startTransaction()

                        If (_fileDialog.ShowDialog() = Forms.DialogResult.OK) Then
                            Try
                                startWait()

                                processPDFFile(_fileDialog.FileName)

                                endWait()

                            Catch ex As Exception
                                ' endWait also runs in the catch, so a failed read does not leave
                                ' waitControl in its wait state before the error dialog appears.
                                endWait()
                                CStandardDialogs.showSystemError(Me, ex)
                            End Try
                        End If
                        ' Disposed whether or not a file was chosen, and also after a processing
                        ' error, since the Try encloses only the processing.
                        _fileDialog.Dispose()

                    End Sub,
                    Function(x)
                        Return True
                    End Function
                )
            End If

            DirectCast(_selectPDFCommand, CRelayCommand).Title = "Datei öffnen"
            DirectCast(_selectPDFCommand, CRelayCommand).ToolTip = "Datei öffnen"

            Return _selectPDFCommand
        End Get
    End Property

    Public ReadOnly Property takeScreenShotCommand As ICommand
        Get
            If (_takeScreenShotCommand Is Nothing) Then
                _takeScreenShotCommand = New CRelayCommand(
                    Sub(x)
                        Try
                            ' Unlike file selection, the wait state starts before the reset; the
                            ' bitmap from CScreenShot.takeScreenshot is handed to processPNGFile,
                            ' which disposes it.
                            startWait()
                            startTransaction()
                            processPNGFile(CScreenShot.takeScreenshot())
                            endWait()
                        Catch ex As Exception
                            endWait()
                            CStandardDialogs.showSystemError(Me, ex)
                        End Try
                    End Sub,
                    Function(x)
                        Return True
                    End Function
                )
            End If

            DirectCast(_takeScreenShotCommand, CRelayCommand).Title = "Von Bildschirm kopieren"
            DirectCast(_takeScreenShotCommand, CRelayCommand).ToolTip = "Von Bildschirm kopieren"

            Return _takeScreenShotCommand
        End Get

    End Property

    Public ReadOnly Property snippCommand As ICommand
        Get
            If (_snippCommand Is Nothing) Then
                _snippCommand = New CRelayCommand(
                    Sub(x)
                        Try
                            startTransaction()

                            ' A Nothing result from CSnippingDialog.readFromScreen ends the
                            ' command after the reset, without starting the wait state or reading
                            ' anything.
                            Dim _bitmap = CSnippingDialog.readFromScreen()
                            If (_bitmap IsNot Nothing) Then
                                startWait()
                                processPNGFile(_bitmap)
                                endWait()
                            End If
                        Catch ex As Exception
                            endWait()
                            CStandardDialogs.showSystemError(Me, ex)
                        End Try
                    End Sub,
                    Function(x)
                        Return True
                    End Function
                )
            End If

            DirectCast(_snippCommand, CRelayCommand).Title = "Von Bildschirm ausschneiden"
            DirectCast(_snippCommand, CRelayCommand).ToolTip = "Von Bildschirm ausschneiden"

            Return _snippCommand
        End Get
    End Property

#End Region


#Region "command Expand/Collapse"
    Public ReadOnly Property onExpanderExpandedCommand As ICommand
        Get
            If (_onExpanderExpandedCommand Is Nothing) Then
                _onExpanderExpandedCommand = New CRelayCommand(
                    Sub(x)
                        _expanderExpanded = True
                        ' Enlarges the window so the expanded section fits; the collapse command
                        ' restores cWINDOW_HEIGHT_COLLAPSED.
                        Me.Height = cWINDOW_HEIGHT_EXPANDED
                    End Sub,
                    Function(x)
                        ' Enabled only while collapsed, the mirror of the collapse command's test.
                        Return Not _expanderExpanded
                    End Function
                )
            End If

            DirectCast(_onExpanderExpandedCommand, CRelayCommand).Title = "Erweitern"
            DirectCast(_onExpanderExpandedCommand, CRelayCommand).ToolTip = "Erweitern"

            Return _onExpanderExpandedCommand
        End Get
    End Property

    Public ReadOnly Property onExpanderCollapsedCommand As ICommand
        Get
            If (_onExpanderCollapsedCommand Is Nothing) Then
                _onExpanderCollapsedCommand = New CRelayCommand(
                    Sub(x)
                        _expanderExpanded = False
                        Me.Height = cWINDOW_HEIGHT_COLLAPSED
                    End Sub,
                    Function(x)
                        ' Enabled only while expanded.
                        Return _expanderExpanded
                    End Function
                )
            End If

            DirectCast(_onExpanderCollapsedCommand, CRelayCommand).Title = "Reduzieren"
            DirectCast(_onExpanderCollapsedCommand, CRelayCommand).ToolTip = "Reduzieren"

            Return _onExpanderCollapsedCommand
        End Get
    End Property

    ''' <summary>
    ''' Event handlers that forward to the expand and collapse commands with a Nothing parameter,
    ''' which neither command's action reads.
    ''' </summary>
    Private Sub _expand(sender As Object, e As RoutedEventArgs)
        onExpanderExpandedCommand.Execute(Nothing)
    End Sub

    Private Sub _collapse(sender As Object, e As RoutedEventArgs)
        onExpanderCollapsedCommand.Execute(Nothing)
    End Sub
#End Region


    Public ReadOnly Property clearCommand As ICommand
        Get
            If (_clearCommand Is Nothing) Then
                _clearCommand = New CRelayCommand(
                    Sub(x)
                        Try
                            ' Resets QR and SelectLine state without starting the wait state,
                            ' since nothing is read.
                            clear()
                        Catch ex As Exception
                            CStandardDialogs.showSystemError(Me, ex)
                        End Try
                    End Sub,
                    Function(x)
                        Return True
                    End Function
                )
            End If

            DirectCast(_clearCommand, CRelayCommand).Title = "Löschen"
            DirectCast(_clearCommand, CRelayCommand).ToolTip = "Zahlungsempfänger löschen"

            Return _clearCommand
        End Get
    End Property

#Region "Code to text in clipBoard"
    Public ReadOnly Property copyQRTextToClipBoardCommand As ICommand
        Get
            If (_copyQRTextToClipBoardCommand Is Nothing) Then
                _copyQRTextToClipBoardCommand = New CRelayCommand(
                    Sub(x)
                        ' Copies the raw QR text as read, not the formatted fields shown in the
                        ' window.
                        My.Computer.Clipboard.SetText(qrTextFromQRCode)
                    End Sub,
                    Function(x)
                        ' Enabled only while content is stored, because qrTextFromQRCode is an
                        ' empty string otherwise.
                        Return qrTextFromQRCode <> ""
                    End Function
                    )
            End If
            DirectCast(_copyQRTextToClipBoardCommand, CRelayCommand).Title = "Kopieren"
            DirectCast(_copyQRTextToClipBoardCommand, CRelayCommand).ToolTip = "Kopieren"

            Return _copyQRTextToClipBoardCommand
        End Get
    End Property
#End Region

#Region "Version Info Dialog"
    Public ReadOnly Property showInfoCommand As ICommand
        Get
            If (_showInfoCommand Is Nothing) Then
                _showInfoCommand = New CRelayCommand(
                    Sub(x)
                        Try
                            ' The info, help, FAQ and disclaimer commands each create a new dialog
                            ' per call and show it modally with this window as owner; errors go to
                            ' CStandardDialogs.showSystemError.
                            Dim _versionInfoDialog = New CVersionInfoDialog()
                            _versionInfoDialog.Owner = Me

                            _versionInfoDialog.ShowDialog()

                        Catch ex As Exception
                            CStandardDialogs.showSystemError(Me, ex)
                        End Try
                    End Sub,
                    Function(x)
                        Return True
                    End Function
                    )
            End If

            DirectCast(_showInfoCommand, CRelayCommand).Title = "Info"
            DirectCast(_showInfoCommand, CRelayCommand).ToolTip = "Info"

            Return _showInfoCommand
        End Get
    End Property
#End Region

#Region "Help Dialog"
    Public ReadOnly Property helpCommand As ICommand
        Get
            If (_helpCommand Is Nothing) Then
                _helpCommand = New CRelayCommand(
                    Sub(x)
                        Try
                            Dim _helpDialog = New CHelpDialog()
                            _helpDialog.Owner = Me

                            _helpDialog.ShowDialog()

                        Catch ex As Exception
                            CStandardDialogs.showSystemError(Me, ex)
                        End Try
                    End Sub,
                    Function(x)
                        Return True
                    End Function
                    )
            End If

            DirectCast(_helpCommand, CRelayCommand).Title = "Hilfe"
            DirectCast(_helpCommand, CRelayCommand).ToolTip = "Hilfe"

            Return _helpCommand
        End Get
    End Property
#End Region

#Region "FAQ Dialog"
    Public ReadOnly Property faqCommand As ICommand
        Get
            If (_faqCommand Is Nothing) Then
                _faqCommand = New CRelayCommand(
                    Sub(x)
                        Try
                            Dim _faqDialog = New CFAQDialog()
                            _faqDialog.Owner = Me

                            _faqDialog.ShowDialog()

                        Catch ex As Exception
                            CStandardDialogs.showSystemError(Me, ex)
                        End Try
                    End Sub,
                    Function(x)
                        Return True
                    End Function
                    )
            End If

            DirectCast(_faqCommand, CRelayCommand).Title = "FAQ"
            DirectCast(_faqCommand, CRelayCommand).ToolTip = "FAQ"

            Return _faqCommand
        End Get
    End Property
#End Region

#Region "Disclaimer Dialog"
    Public ReadOnly Property disclaimerCommand As ICommand
        Get
            If (_disclaimerCommand Is Nothing) Then
                _disclaimerCommand = New CRelayCommand(
                    Sub(x)
                        Try
                            Dim _disclaimerDialog = New CDisclaimerDialog()
                            _disclaimerDialog.Owner = Me

                            _disclaimerDialog.ShowDialog()

                        Catch ex As Exception
                            CStandardDialogs.showSystemError(Me, ex)
                        End Try
                    End Sub,
                    Function(x)
                        Return True
                    End Function
                    )
            End If

            DirectCast(_disclaimerCommand, CRelayCommand).Title = "Disclimer"
            DirectCast(_disclaimerCommand, CRelayCommand).ToolTip = "Disclimer"

            Return _disclaimerCommand
        End Get
    End Property
#End Region


#Region "Toggle Stick"
    Public ReadOnly Property toggleStickCommand As ICommand
        Get
            If (_toggleStickCommand Is Nothing) Then
                _toggleStickCommand = New CRelayCommand(
                    Sub(x)
                        Try
                            ' Only Topmost changes; the two visibilities are notified here because
                            ' they are computed from it and nothing else raises their change.
                            Me.Topmost = Not Me.Topmost
                            raisePropertyChanged(Function() stickVisibility)
                            raisePropertyChanged(Function() unStickVisibility)
                        Catch ex As Exception
                            CStandardDialogs.showSystemError(Me, ex)
                        End Try
                    End Sub,
                    Function(x)
                        Return True
                    End Function
                    )
            End If

            DirectCast(_toggleStickCommand, CRelayCommand).Title = "Stick"
            DirectCast(_toggleStickCommand, CRelayCommand).ToolTip = "Stick"

            Return _toggleStickCommand
        End Get
    End Property
#End Region


#Region "Behandlung PDF durch Drag_Drop"
    ''' <summary>
    ''' Loads the drop-zone brushes; FindResource throws on a missing key, which would make the
    ''' constructor fail.
    ''' </summary>
    Private Sub initDragDrop()
        _dropTextBrush = FindResource("scbDropTextBrush")
        _dropBackgroundBrush = FindResource("scbDropBackground")
        _dropBorderBrush = FindResource("scbDropBorder")
    End Sub

    ''' <summary>
    ''' Called only from _drop after canDrop has passed; resets the old result and reads the file as
    ''' file selection does.
    ''' </summary>
    Private Sub processDrop(file As String)
        Try
            startWait()
            startTransaction()

            processPDFFile(file)

            endWait()
        Catch ex As Exception
            endWait()
            CStandardDialogs.showSystemError(Me, ex)
        End Try
    End Sub

    ''' <summary>
    ''' A droppable payload gets the success brush; anything else gets the error brush and effect
    ''' None, with Handled left False.
    ''' </summary>
    Public Sub _dragEnter(sender As Object, e As DragEventArgs)
        Dim files = getFiles(e)

        If (Not canDrop(files)) Then
            setDragDropState(sender, False, False)
            e.Effects = DragDropEffects.None
            e.Handled = False
        Else
            setDragDropState(sender, True, False)
        End If
    End Sub

    ''' <summary>
    ''' Runs repeatedly during the drag: exactly one PDF gives Copy and the success brush, anything
    ''' else None and the error brush. getFiles runs on each call, but for a virtual attachment it
    ''' only builds the temp path here and writes no file.
    ''' </summary>
    Public Sub _dragOver(sender As Object, e As DragEventArgs)
        Dim files = getFiles(e)

        If (canDrop(files)) Then
            e.Effects = DragDropEffects.Copy
        Else
            e.Effects = DragDropEffects.None
            setDragDropState(sender, False, False)

            Return
        End If

        setDragDropState(sender, True, False)
    End Sub

    Public Sub _dragLeave(sender As Object, e As DragEventArgs)
        ' Leaving restores the default resource brush; isOK has no effect when setDefault is True.
        setDragDropState(sender, True, True)
    End Sub

    ''' <summary>
    ''' Accepts exactly one name with a .pdf extension in any letter case: "Rechnung.PDF" passes,
    ''' while two PDFs or "scan.png" fail. Only the name is checked, not the file content.
    ''' </summary>
    Private Function canDrop(files As List(Of String)) As Boolean
        If (files.Count <> 1) Then
            Return False
        End If

        ' check extension
        If (Not System.IO.Path.GetExtension(files(0)).ToLower = ".pdf") Then
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Errors from reading the payload or processing are reported, and the drop zone goes back to
    ''' its default brush in every case.
    ''' </summary>
    Private Sub _drop(sender As Object, e As DragEventArgs)
        Try
            Dim files = getFiles(e)
            If (canDrop(files)) Then
                processDrop(files(0))
            End If
        Catch ex As Exception
            CStandardDialogs.showSystemError(Me, ex)
        End Try

        setDragDropState(sender, True, True)
    End Sub
    ''' <summary>
    ''' Collects dropped file paths, first from a FileDrop payload and otherwise from a
    ''' FileGroupDescriptor with FileContents, whose data is written to a temp file on the actual
    ''' drop. Any exception yields an empty list, which canDrop rejects.
    ''' </summary>
    Private Function getFiles(e As DragEventArgs) As List(Of String)
        Dim _files As New List(Of String)

        Try
            ' When only "FileName" is offered, GetData(FileDrop) can return Nothing and AddRange
            ' throws; the Catch then turns this into an empty list.
            If (e.Data.GetDataPresent("FileName") Or e.Data.GetDataPresent(DataFormats.FileDrop)) Then
                Dim _fileNames As String() = e.Data.GetData(DataFormats.FileDrop)
                _files.AddRange(_fileNames.ToList())
            End If

            If (_files.Count = 0) Then
                ' MS outlook attachment b64 enc adapted from: https://stackoverflow.com/questions/5619219/how-to-convert-filegroupdescriptor-to-memorystream-and-then-how-to-use-this-str
                If (e.Data.GetDataPresent("FileGroupDescriptor")) Then
                    ' Retrieve the stream that contains the compound document structure of the items that have been dragged into memory.
                    Dim _ms As System.IO.Stream = e.Data.GetData("FileGroupDescriptor")
                    ' We know the FileGroupDescriptor parameter is just a MemoryStream, so we can just read all of the contents into a binary buffer.
                    Dim _buffer(512) As Byte
                    ' Reads at most 512 bytes into a 513-element buffer, so the last element
                    ' always stays zero.
                    _ms.Read(_buffer, 0, 512)

                    ' Interpret the buffer as ASCII to get the file name from the compound document
                    Dim _fileName As String = ""
                    ' Builds the name from bytes 76 through 436 (513 minus 77), skipping zero
                    ' bytes and turning each other byte into one character.
                    For i As Integer = 76 To _buffer.Length - 77
                        If (_buffer(i) <> 0) Then
                            _fileName = _fileName & Convert.ToChar(_buffer(i))
                        End If
                    Next

                    _ms.Close()

                    ' The attachment itself comes as FileContents; on the drop it is saved under its
                    ' own name in the temp folder, and that file is what the drop reads.
                    Dim _tempFile As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetFileName(_fileName))
                    ' Only the Drop event writes the attachment; DragEnter and DragOver get the
                    ' same temp path with no file behind it, which is enough for canDrop's
                    ' extension test.
                    If (e.RoutedEvent Is DragDrop.DropEvent) Then
                        ' File.Create overwrites an existing temp file with the same name.
                        Using _contents As System.IO.Stream = e.Data.GetData("FileContents"), _out As System.IO.Stream = System.IO.File.Create(_tempFile)
                            _contents.CopyTo(_out)
                        End Using
                    End If
                    _files.Add(_tempFile)
                End If

            End If

        Catch ex As Exception
            _files = New List(Of String)
        End Try

        Return _files
    End Function
    ''' <summary>
    ''' setDefault takes precedence and restores the scbDropBackground resource; otherwise isOK
    ''' picks the success or error brush loaded by initResult. Assigning through the property raises
    ''' its change notification.
    ''' </summary>
    Private Sub setDragDropState(sender As Object, isOK As Boolean, setDefault As Boolean)
        If (setDefault) Then
            dropBackgroundBrush = FindResource("scbDropBackground")
        Else
            If (isOK) Then
                dropBackgroundBrush = _successColor
            Else
                dropBackgroundBrush = _errorColor
            End If
        End If
    End Sub

    ''' <summary>
    ''' Bindable drop-zone brushes; unlike the status fields, each setter raises its own change
    ''' notification.
    ''' </summary>
    Public Property dropTextBrush() As SolidColorBrush
        Get
            Return _dropTextBrush
        End Get
        Set(ByVal value As SolidColorBrush)
            _dropTextBrush = value
            raisePropertyChanged(Function() dropTextBrush)
        End Set
    End Property
    Public Property dropBackgroundBrush() As SolidColorBrush
        Get
            Return _dropBackgroundBrush
        End Get
        Set(ByVal value As SolidColorBrush)
            _dropBackgroundBrush = value
            raisePropertyChanged(Function() dropBackgroundBrush)
        End Set
    End Property
#End Region

#Region "Zugriff mit xaml auf die States"
    ''' <summary>
    ''' Loads the error and success brushes shared by the status backgrounds and the drag feedback.
    ''' </summary>
    Private Sub initResult()
        _errorColor = FindResource("scbError")
        _successColor = FindResource("scbSuccess")
    End Sub

    ''' <summary>
    ''' Writes the fields without notifications; callers publish the change through
    ''' raiseAllPropertyChanged.
    ''' </summary>
    Private Sub setQRCodeState(hasError As Boolean, message As String)
        _hasQRError = hasError
        _meldungQRCode = message
    End Sub

    Private Sub setSelectLineState(hasError As Boolean, message As String)
        _hasSelectLineError = hasError
        _meldungSelectLine = message
    End Sub

    ''' <summary>
    ''' Empty messages collapse both status lines; False error flags select the success brush and
    ''' the ok indicators.
    ''' </summary>
    Private Sub clearResultState()
        _meldungQRCode = ""
        _meldungSelectLine = ""

        _hasQRError = False
        _hasSelectLineError = False
    End Sub

    ''' <summary>
    ''' The public setter notifies the message and its visibility but not the error-based
    ''' properties; code in this window sets messages through setQRCodeState instead.
    ''' </summary>
    Public Property meldungQRCode() As String
        Get
            Return _meldungQRCode
        End Get
        Set(value As String)
            _meldungQRCode = value
            raisePropertyChanged(Function() meldungQRCode)
            raisePropertyChanged(Function() meldungQRCodeVisibility)
        End Set
    End Property

    ''' <summary>
    ''' Visible only for a non-empty message, so the status line disappears after a reset.
    ''' </summary>
    Public ReadOnly Property meldungQRCodeVisibility() As Visibility
        Get
            If (meldungQRCode = "") Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property
    ''' <summary>
    ''' okQRCodeVisibility and errorQRCodeVisibility are opposite readings of _hasQRError; with no
    ''' error, including after a reset, the ok indicator is the visible one.
    ''' </summary>
    Public ReadOnly Property okQRCodeVisibility() As Windows.Visibility
        Get
            If (_hasQRError) Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property

    Public ReadOnly Property errorQRCodeVisibility() As Windows.Visibility
        Get
            If (_hasQRError) Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property


    ''' <summary>
    ''' Error brush after a failed read, success brush otherwise, including the reset state.
    ''' </summary>
    Public ReadOnly Property meldungQRCodeBackgroundColor As SolidColorBrush
        Get
            If (_hasQRError) Then
                Return _errorColor
            Else
                Return _successColor
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same setter pattern as meldungQRCode; sendToSelectLine writes the value through
    ''' setSelectLineState instead.
    ''' </summary>
    Public Property meldungSelectLine() As String
        Get
            Return _meldungSelectLine
        End Get
        Set(value As String)
            _meldungSelectLine = value
            raisePropertyChanged(Function() meldungSelectLine)
            raisePropertyChanged(Function() meldungSelectLineVisibility)
        End Set
    End Property

    ''' <summary>
    ''' Visible only after a hand-over attempt, because only sendToSelectLine sets a non-empty
    ''' message.
    ''' </summary>
    Public ReadOnly Property meldungSelectLineVisibility() As Visibility
        Get
            If (meldungSelectLine = "") Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property

    ''' <summary>
    ''' okSelectLineVisibility and errorSelectLineVisibility are opposite readings of
    ''' _hasSelectLineError, which is True only when the SelectLine window was not open.
    ''' </summary>
    Public ReadOnly Property okSelectLineVisibility() As Windows.Visibility
        Get
            If (_hasSelectLineError) Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property

    Public ReadOnly Property errorSelectLineVisibility() As Windows.Visibility
        Get
            If (_hasSelectLineError) Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property


    ''' <summary>
    ''' Error brush when the SelectLine window was not open, success brush otherwise.
    ''' </summary>
    Public ReadOnly Property meldungSelectLineBackgroundColor As SolidColorBrush
        Get
            If (_hasSelectLineError) Then
                Return _errorColor
            Else
                Return _successColor
            End If
        End Get
    End Property




#End Region

End Class
