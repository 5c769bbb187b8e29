' Supplies the My namespace members for a WPF project and is compiled only when the project's My
' type is not Empty. My.Application casts the running WPF application. My.Computer, My.User,
' My.Log and My.Windows each come from a ThreadSafeObjectProvider that creates its object on first
' use. My.Windows holds one field per window class: each property builds its window on first read
' through Create__Instance__, keeps returning that instance, and accepts only Nothing on
' assignment to drop it. A per-thread table of types under construction stops a window constructor
' from reaching its own My.Windows property.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF/XBAP projects.
    ''' </summary>
    ''' <remarks></remarks>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Module MyWpfExtension
        ''' <summary>
        ''' Each provider keeps its instance per thread, so two threads reading My.Computer get
        ''' separate Computer objects. The same holds for My.Windows, and so for the windows it
        ''' caches.
        ''' </summary>
        Private ReadOnly s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private ReadOnly s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private ReadOnly s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private ReadOnly s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)

        ''' <summary>
        ''' Returns the application object for the running application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
        Friend ReadOnly Property Application() As Global.RalbeRa.Application
            Get
                ' Returns Nothing before an application object exists. Throws InvalidCastException
                ' if Application.Current is not RalbeRa.Application.
                Return CType(Global.System.Windows.Application.Current, Global.RalbeRa.Application)
            End Get
        End Property

        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                ' Created on the first read on a thread and returned unchanged on later reads from
                ' that same thread.
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns information for the current Web user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns the Application Log.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property


        ''' <summary>
        ''' Provides access to WPF windows added to this project.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()>
            Get
                ' Every window property hangs off this one MyWindows object, so on a given thread
                ' two reads of My.Windows.CMainWindow yield the same window.
                Return s_Windows.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' One instance per thread comes from s_Windows. Each window class gets a property plus a
        ''' public m_ field that holds its cached instance.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
        Friend NotInheritable Class MyWindows

            ''' <summary>
            ''' Used as a set: keys are window types whose constructors are running on this thread,
            ''' and values are always Nothing. ThreadStatic gives each thread its own table, created
            ''' lazily on the first window creation there.
            ''' </summary>
            <Global.System.ThreadStatic()> Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable
            <Global.System.Diagnostics.DebuggerHidden()>
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(instance As T) As T
                If instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' Example: reading My.Windows.CMainWindow while m_CMainWindow is Nothing
                        ' adds the CMainWindow key and runs its constructor. If that constructor
                        ' reads My.Windows.CMainWindow, the field is still Nothing and the key is
                        ' present, so this throws. Reading My.Windows.CFAQDialog there instead
                        ' works, because the key is per type.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        ' The first creation on this thread allocates the table, and later
                        ' creations reuse it.
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable
                    End If
                    ' T is recorded before New T runs. A constructor that reads its own My.Windows
                    ' property then finds the key and gets the InvalidOperationException above
                    ' instead of recursing. The key goes again once the constructor has returned
                    ' or thrown, so a later creation of T is allowed.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        ' Relies on the New constraint on T, so each window class must have a
                        ' public parameterless constructor.
                        Return New T
                    Finally
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return instance
                End If
            End Function

            <Global.System.Diagnostics.DebuggerHidden()>
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                ' Only clears the caller's field through ByRef; the window is neither closed nor
                ' disposed here.
                instance = Nothing
            End Sub

            <Global.System.Diagnostics.DebuggerHidden()>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' The Object overrides below only forward to the base, and the Friend GetType overload
            ''' returns GetType(MyWindows). With EditorBrowsable Never, they stay out of
            ''' IntelliSense lists on My.Windows.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Overrides Function Equals(o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function


            ''' <summary>
            ''' The getter stores the result of Create__Instance__ back into m_CDisclaimerDialog, so
            ''' the first read constructs the dialog and later reads return it. In the setter,
            ''' assigning the same reference does nothing, including Nothing when nothing is cached.
            ''' Any other non-Nothing value throws ArgumentException. Nothing clears the cache, and
            ''' the next read builds a new dialog.
            ''' </summary>
            Public Property CDisclaimerDialog() As Global.RalbeRa.CDisclaimerDialog
                Get
                    m_CDisclaimerDialog = Create__Instance__(m_CDisclaimerDialog)
                    Return m_CDisclaimerDialog
                End Get
                Set
                    If value Is m_CDisclaimerDialog Then Exit Property
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_CDisclaimerDialog)
                End Set
            End Property
            ''' <summary>
            ''' Reading this public field directly tells whether a dialog is cached without
            ''' constructing one, unlike the property. Writing it bypasses the Nothing-only rule.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
            Public m_CDisclaimerDialog As Global.RalbeRa.CDisclaimerDialog

            ''' <summary>
            ''' Same lazy, per-thread caching and Nothing-only setter as CDisclaimerDialog above.
            ''' </summary>
            Public Property CFAQDialog() As Global.RalbeRa.CFAQDialog
                Get
                    m_CFAQDialog = Create__Instance__(m_CFAQDialog)
                    Return m_CFAQDialog
                End Get
                Set
                    If value Is m_CFAQDialog Then Exit Property
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_CFAQDialog)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
            Public m_CFAQDialog As Global.RalbeRa.CFAQDialog

            ''' <summary>
            ''' CHelpDialog follows the same pattern. Its constructor must not read
            ''' My.Windows.CHelpDialog, or Create__Instance__ throws InvalidOperationException.
            ''' </summary>
            Public Property CHelpDialog() As Global.RalbeRa.CHelpDialog
                Get
                    m_CHelpDialog = Create__Instance__(m_CHelpDialog)
                    Return m_CHelpDialog
                End Get
                Set
                    If value Is m_CHelpDialog Then Exit Property
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_CHelpDialog)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
            Public m_CHelpDialog As Global.RalbeRa.CHelpDialog

            ''' <summary>
            ''' Setting My.Windows.CMainWindow = Nothing forgets the cached main window without
            ''' closing it, and the next read constructs a second CMainWindow.
            ''' </summary>
            Public Property CMainWindow() As Global.RalbeRa.CMainWindow
                Get
                    m_CMainWindow = Create__Instance__(m_CMainWindow)
                    Return m_CMainWindow
                End Get
                Set
                    If value Is m_CMainWindow Then Exit Property
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_CMainWindow)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
            Public m_CMainWindow As Global.RalbeRa.CMainWindow

            ''' <summary>
            ''' CMessageBox is cached like the others, so on one thread successive reads reuse the
            ''' same message box window until the property is set to Nothing.
            ''' </summary>
            Public Property CMessageBox() As Global.RalbeRa.CMessageBox
                Get
                    m_CMessageBox = Create__Instance__(m_CMessageBox)
                    Return m_CMessageBox
                End Get
                Set
                    If value Is m_CMessageBox Then Exit Property
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_CMessageBox)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
            Public m_CMessageBox As Global.RalbeRa.CMessageBox

            ''' <summary>
            ''' If the CSnippingDialog constructor throws, m_CSnippingDialog stays Nothing: the
            ''' Finally only removes the type key and no assignment happens, so the next read tries
            ''' again.
            ''' </summary>
            Public Property CSnippingDialog() As Global.RalbeRa.CSnippingDialog
                Get
                    m_CSnippingDialog = Create__Instance__(m_CSnippingDialog)
                    Return m_CSnippingDialog
                End Get
                Set
                    If value Is m_CSnippingDialog Then Exit Property
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_CSnippingDialog)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
            Public m_CSnippingDialog As Global.RalbeRa.CSnippingDialog

            ''' <summary>
            ''' Once a cached CVersionInfoDialog has been closed, the property still returns that
            ''' same instance until it is cleared with Nothing.
            ''' </summary>
            Public Property CVersionInfoDialog() As Global.RalbeRa.CVersionInfoDialog
                Get
                    m_CVersionInfoDialog = Create__Instance__(m_CVersionInfoDialog)
                    Return m_CVersionInfoDialog
                End Get
                Set
                    If value Is m_CVersionInfoDialog Then Exit Property
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_CVersionInfoDialog)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
            Public m_CVersionInfoDialog As Global.RalbeRa.CVersionInfoDialog

            ''' <summary>
            ''' CWindowBase is the base of CDisclaimerDialog and CFAQDialog. This property still
            ''' builds and caches a plain CWindowBase under its own type key, separate from any
            ''' derived window's field.
            ''' </summary>
            Public Property CWindowBase() As Global.RalbeRa.CWindowBase
                Get
                    m_CWindowBase = Create__Instance__(m_CWindowBase)
                    Return m_CWindowBase
                End Get
                Set
                    If value Is m_CWindowBase Then Exit Property
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_CWindowBase)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
            Public m_CWindowBase As Global.RalbeRa.CWindowBase

        End Class
    End Module
End Namespace
#End If
