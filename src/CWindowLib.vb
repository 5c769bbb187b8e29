' Declares user32 functions and Win32 message, style and key constants, plus helpers that find
' windows by class name. Window walks go through GetWindow: GW_CHILD gives a window's first child
' and GW_HWNDNEXT its next sibling, and a zero handle ends the chain. isClassNameEqual and
' GetClassName read a class name into a 255-space buffer through the ANSI GetClassName
' declaration. The search helpers compare each visited window with that name.
Imports System.Runtime.InteropServices.Marshal
Imports System.Text
Public Class CWindowLib
   ''' <summary>
   ''' Values match the Win32 header constants of the same names; the declarations below take them
   ''' as IntPtr arguments.
   ''' </summary>
   Public Const WM_ACTIVATEAPP = &H1C
   Public Const WM_SETFOCUS = &H7
   Public Const WM_KILLFOCUS = &H8
   Public Const SW_SHOW = 1
   Public Const SW_HIDE = 0
   Public Const GWL_STYLE As Long = -16
    Public Const GWL_EXSTYLE As Long = -20
    Public Const WS_EX_APPWINDOW As Long = &H40000
    Public Const WS_EX_TOOLWINDOW As Long = &H80
   Public Const GW_CHILD As Long = 5
   Public Const GW_HWNDNEXT As Long = 2
   Public Const GW_HWNDFIRST As Long = 0
   Public Const WM_SETTEXT = &HC
   Public Const WM_GETTEXT = &HD
   Public Const WM_PAINT = &HF
   Public Const WM_LBUTTONDOWN As Long = &H201
   Public Const WM_LBUTTONUP = &H202
   Public Const WM_KEYDOWN As Integer = &H100
   Public Const WM_KEYUP As Integer = &H101
   Public Const VK_F9 As Integer = &H78
   Public Const VK_CONTROL As Integer = &H11
   Public Const VK_SHIFT As Integer = &H10

   ''' <summary>
   ''' Declared Auto with a String last parameter so WM_SETTEXT can pass text directly; the
   ''' marshaller hands user32 a pointer to a null-terminated copy.
   ''' </summary>
   Public Declare Auto Function SendMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal wMsg As IntPtr, ByVal wParam As IntPtr, ByVal s As String) As IntPtr
   Declare Function FindWindowEx Lib "user32" Alias "FindWindowExA" (ByVal hWndParent As IntPtr, ByVal hWndChildAfter As IntPtr, ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
   Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
   ''' <summary>
   ''' FindWindowEx with no parent and no child to start after: a top-level window by class and title.
   ''' </summary>
   Declare Function FindWindowEx Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr

   ''' <summary>
   ''' Callback for EnumChildWindows, which calls it for every descendant of the parent until it
   ''' returns False.
   ''' </summary>
   Public Delegate Function EnumChildProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As Boolean
   Declare Function EnumChildWindows Lib "user32" (ByVal hWndParent As IntPtr, ByVal lpEnumFunc As EnumChildProc, ByVal lParam As IntPtr) As Boolean

   Declare Function GetClassNameA Lib "user32" (ByVal hWnd As IntPtr, ByVal lpClassName As Text.StringBuilder, ByVal nMaxCount As Integer) As Integer
   Declare Function GetWindowTextA Lib "user32" (ByVal hWnd As IntPtr, ByVal lpString As Text.StringBuilder, ByVal nMaxCount As Integer) As Integer
   Declare Function PostMessage Lib "user32" Alias "PostMessageA" (ByVal hWnd As IntPtr, ByVal Msg As IntPtr,
                                                                   ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer
   Declare Function GetDesktopWindow Lib "user32" () As IntPtr
   Declare Function GetFocus Lib "user32" () As IntPtr
   Declare Function SetParent Lib "user32" (ByVal hWndChild As IntPtr, ByVal hWndNewParent As IntPtr) As IntPtr
   Declare Function ShowWindow Lib "user32" (ByVal hWnd As IntPtr, ByVal nCmdShow As IntPtr) As IntPtr
   Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal hwnd As IntPtr, ByVal nIndex As IntPtr) As IntPtr
   Declare Function SetWindowLong Lib "user32.dll" Alias "SetWindowLongA" (ByVal hWnd As IntPtr, ByVal nIndex As IntPtr, ByVal dwNewLong As IntPtr) As IntPtr
   Declare Function RegisterWindowMessage Lib "user32" Alias "RegisterWindowMessageA" (ByVal lpString As String) As IntPtr
   Declare Auto Function GetWindow Lib "user32" (ByVal hwnd As IntPtr, ByVal wCmd As IntPtr) As IntPtr
   Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hwnd As IntPtr, ByRef lpdwProcessId As IntPtr) As IntPtr
   Declare Function GetClassName Lib "User32" Alias "GetClassNameA" (ByVal hwnd As IntPtr, ByVal lpClassName As String, ByVal nMaxCount As IntPtr) As IntPtr
   Declare Sub keybd_event Lib "user32.dll" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwflags As Integer, ByVal dwExtraInfo As IntPtr)

   Public Shared Function isClassNameEqual(Hwnd As IntPtr, ClassName As String) As Boolean
      Try
         Dim sText As String = Space(255)
         ' The API returns the number of characters copied, not counting the terminator, so the
         ' first strLength characters hold the name.
         Dim strLength As Integer = GetClassName(Hwnd, sText, 255)
         If sText.Length >= strLength Then
            ' The comparison ignores case, so "Edit" matches "EDIT"; any exception in the block
            ' yields False.
            If sText.Substring(0, strLength).ToLower = ClassName.ToLower Then
               Return True
            End If
         End If
      Catch ex As Exception
      End Try
      Return False
   End Function

   Public Shared Function GetClassName(Hwnd As IntPtr) As String
      Dim sText As String = Space(255)
      Dim strLength As Integer = GetClassName(Hwnd, sText, 255)
      ' Returns an empty string when nothing is copied, for example for an invalid handle.
      Return sText.Substring(0, strLength)
   End Function

   ''' <summary>
   ''' Returns the first top-level window of ProcessID whose class is WindowName, or IntPtr.Zero if
   ''' there is none.
   ''' </summary>
   Public Shared Function GetWindowHand(ByVal WindowName As String, ByVal ProcessID As Integer) As IntPtr

      Dim p As New IntPtr
      ' The desktop's children are the top-level windows, walked in Z order.
      Dim lChild As IntPtr = GetWindow(GetDesktopWindow, GW_CHILD)
      While lChild <> IntPtr.Zero
         ' Fills p with the id of the process that created lChild.
         GetWindowThreadProcessId(lChild, p)
         If p = ProcessID Then
            ' WindowName is compared with the class name, not with the window title.
            If isClassNameEqual(lChild, WindowName) Then
               Return lChild
            End If
         End If
         lChild = GetWindow(lChild, GW_HWNDNEXT)
      End While
      Return IntPtr.Zero

   End Function

   Public Shared Function GetChildWindowHand(ByVal WindowName As String, ByVal ParentWindow As IntPtr) As IntPtr
      Dim lChild As IntPtr = GetWindow(ParentWindow, GW_CHILD)
      While lChild <> IntPtr.Zero
         Dim found = isClassNameEqual(lChild, WindowName)
         If found Then
            Return lChild
         Else
            ' Searches this child's subtree before moving to its next sibling, so the first match
            ' in depth-first order is returned; zero if none.
            Dim winChild As IntPtr = GetChildWindowHand(WindowName, lChild)
            If winChild <> IntPtr.Zero Then
               Return winChild
            End If
         End If
         lChild = GetWindow(lChild, GW_HWNDNEXT)
      End While
      Return IntPtr.Zero

   End Function

   Public Shared Function GetAllChildWindowHand(ByVal processId As Integer, ByVal ParentWindow As IntPtr) As List(Of IntPtr)
      Dim winList As New List(Of IntPtr)
      Dim lChild As IntPtr
      Dim p As New IntPtr
      ' Nothing is collected unless ParentWindow belongs to processId.
      GetWindowThreadProcessId(ParentWindow, p)
      If p = processId Then
         ' Walks the windows after ParentWindow at its own level, not its children. Each handle is
         ' added before the loop test, so the last entry is IntPtr.Zero.
         lChild = GetWindow(ParentWindow, GW_HWNDNEXT)
         winList.Add(lChild)
         While lChild <> IntPtr.Zero
            lChild = GetWindow(lChild, GW_HWNDNEXT)
            winList.Add(lChild)
         End While
      End If
      Return winList
   End Function


End Class
