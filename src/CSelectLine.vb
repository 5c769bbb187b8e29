' Finds a dialog of class TDlgRechnungsdatenEinlesenAssi under the main window of the current
' user's AuftragCHSQL or ReweCHSQL processes and writes QR code text into its TXMemo child with
' WM_SETTEXT. Window searches run through EnumChildWindows. Its callback appends each visited
' window's handle, class and title to the shared _helperList. Every search clears that list first
' and then scans it, so searches must not overlap. sendToSelectLine first locates the dialog, then
' enumerates again inside it to find the memo.
Imports System.Security

Public Class CSelectLine

    Private Class CWindowFinderHelper
        Public Property hwnd As IntPtr = 0
        Public Property className As String = ""
        Public Property windowTitle As String = ""
    End Class

    Private Shared _SLAuftragProcessName As String = "AuftragCHSQL"
    Private Shared _SLReweProcessName As String = "ReweCHSQL"
    Private Shared _SLRechnungEinlesenWindowClassName As String = "TDlgRechnungsdatenEinlesenAssi"
    Private Shared _SLQRTextFeldClassName As String = "TXMemo"
    ''' <summary>
    ''' Filled by ChildWindowCallback and read right after each enumeration; its contents belong
    ''' only to the most recent enumeration.
    ''' </summary>
    Private _helperList As New List(Of CWindowFinderHelper)


    Public Sub sendToSelectLine(qrCodeText As String)
        Dim sltmpHwnd As IntPtr = getQRMemoHandle()

        ' If no matching dialog or memo is open, the text is dropped without any error.
        If sltmpHwnd <> IntPtr.Zero Then
            Call CWindowLib.SendMessage(sltmpHwnd, CWindowLib.WM_SETTEXT, 0, qrCodeText)

        End If
    End Sub

    Public Function isSLQRWindowOpen() As Boolean
        _helperList.Clear()
        If getSLRechnungenEinlesenClassHandle() <> IntPtr.Zero Then
            Return True

        End If

        Return False
    End Function

    Private Function getQRMemoHandle() As IntPtr
        Dim qrMemoHandle As IntPtr = IntPtr.Zero

        _helperList.Clear()

        Dim slRechnungenEinlesenhwnd As IntPtr = getSLRechnungenEinlesenClassHandle()


        If slRechnungenEinlesenhwnd <> IntPtr.Zero Then
            _helperList.Clear()
            ' Cleared again because the dialog search above left the main window's descendants in
            ' the list.
            Call CWindowLib.EnumChildWindows(slRechnungenEinlesenhwnd, AddressOf ChildWindowCallback, IntPtr.Zero)

            ' There is no early exit, so when several memos match, the last one enumerated wins.
            For Each helper In _helperList
                If helper.className = _SLQRTextFeldClassName Then
                    qrMemoHandle = helper.hwnd

                End If
            Next
        End If

        Return qrMemoHandle

    End Function

    Private Function getSLRechnungenEinlesenClassHandle() As IntPtr
        Dim slRechnungenEinlesenhwnd As IntPtr = IntPtr.Zero
        Dim mainWindowHwnd As IntPtr = IntPtr.Zero

        Dim processList As New List(Of Process)

        For Each p As Process In Process.GetProcessesByName(_SLAuftragProcessName)
            If p.StartInfo.UserName = My.User.Name Then
                processList.Add(p)

            End If
        Next

        For Each p As Process In Process.GetProcessesByName(_SLReweProcessName)
            If p.StartInfo.UserName = My.User.Name Then
                processList.Add(p)

            End If
        Next

        ' Processes are tried in list order, all AuftragCHSQL ones before ReweCHSQL, and the first
        ' one holding the dialog ends the search.
        For Each proc In processList
            slRechnungenEinlesenhwnd = getSLRechnungenEinlesenClassHandle(proc.MainWindowHandle)

            If slRechnungenEinlesenhwnd <> IntPtr.Zero Then
                Exit For
            End If
        Next


        Return slRechnungenEinlesenhwnd
    End Function

    Private Function getSLRechnungenEinlesenClassHandle(mainWindowHwnd As IntPtr) As IntPtr
        Dim slRechnungenEinlesenhwnd As IntPtr = IntPtr.Zero

        _helperList.Clear()

        If mainWindowHwnd <> IntPtr.Zero Then
            Call CWindowLib.EnumChildWindows(mainWindowHwnd, AddressOf ChildWindowCallback, IntPtr.Zero)
        End If

        For Each helper In _helperList
            If helper.className = _SLRechnungEinlesenWindowClassName Then
                slRechnungenEinlesenhwnd = helper.hwnd

            End If
        Next

        Return slRechnungenEinlesenhwnd
    End Function

    ''' <summary>
    ''' Returning True asks EnumChildWindows to continue, so every descendant is recorded; the
    ''' 256-character buffers cut names longer than 255 characters.
    ''' </summary>
    Private Function ChildWindowCallback(hWnd As IntPtr, lParam As IntPtr) As Boolean

        Dim className As New System.Text.StringBuilder(256)
        Call CWindowLib.GetClassNameA(hWnd, className, className.Capacity)

        Dim windowTitle As New System.Text.StringBuilder(256)
        Call CWindowLib.GetWindowTextA(hWnd, windowTitle, windowTitle.Capacity)

        Dim helper As New CWindowFinderHelper With {.hwnd = hWnd, .className = className.ToString, .windowTitle = windowTitle.ToString}

        _helperList.Add(helper)



        Return True
    End Function


End Class
