' Supplies the My.Application, My.Computer, My.Log, My.User and My.Windows shortcuts for a WPF
' application. Every service object except Application comes from a ThreadSafeObjectProvider, so
' it is created on first read on a thread and reused there afterwards. My.Windows holds one lazily
' built instance per window type: reading a property creates the window if its field is Nothing,
' and setting it to Nothing drops the reference so the next read builds a new one. A thread-static
' marker table stops a window's constructor from reading its own My.Windows property, which would
' otherwise recurse.
Option Strict On
Option Explicit On
Imports System.ComponentModel
Namespace My
<Global.Microsoft.VisualBasic.HideModuleName()>
Module MyWpfExtension
    ''' <summary>
    ''' Each provider holds its object per thread, so code on different threads gets separate
    ''' instances rather than sharing one.
    ''' </summary>
    Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
    Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)
    Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
    Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)

    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
    Friend ReadOnly Property Application() As Global.BLTModUpdater.Application
        Get
            ' The cast throws if the current application is of another type, and yields Nothing
            ' when no application is running.
            Return CType(Global.System.Windows.Application.Current, Global.BLTModUpdater.Application)
        End Get
    End Property

    Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
        Get
            Return s_Computer.GetInstance()
        End Get
    End Property

    Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
        Get
            Return s_Log.GetInstance()
        End Get
    End Property

    Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
        Get
            Return s_User.GetInstance()
        End Get
    End Property

    ''' <summary>
    ''' MyWindows is itself per thread, so windows created through it on one thread are not seen
    ''' from another.
    ''' </summary>
    Friend ReadOnly Property Windows() As MyWindows
        <DebuggerHidden()> Get
            Return s_Windows.GetInstance()
        End Get
    End Property
    
   <EditorBrowsable(EditorBrowsableState.Never)> _
    Friend NotInheritable Class MyWindows

   ''' <summary>
   ''' Keys are the window types whose constructors are running on this thread; the value is unused.
   ''' ThreadStatic keeps each thread's table apart and leaves it Nothing until first use.
   ''' </summary>
   <Global.System.ThreadStatic()> Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable

   ''' <summary>
   ''' Nothing in a backing field means the next property read will build a new window.
   ''' </summary>
   <EditorBrowsable(EditorBrowsableState.Never)> Public m_GitCloneDialog As Global.BLTModUpdater.GitCloneDialog

   <EditorBrowsable(EditorBrowsableState.Never)> Public m_GitCredentialsListWindow As Global.BLTModUpdater.GitCredentialsListWindow

   <EditorBrowsable(EditorBrowsableState.Never)> Public m_GitSettingsWindow As Global.BLTModUpdater.GitSettingsWindow

   <EditorBrowsable(EditorBrowsableState.Never)> Public m_MainWindow As Global.BLTModUpdater.MainWindow

        <DebuggerHidden()> _
        <EditorBrowsable(EditorBrowsableState.Never)> _
        Public Sub New()
            MyBase.New()
        End Sub

        <EditorBrowsable(EditorBrowsableState.Never)> _
        Public Overrides Function Equals(ByVal o As Object) As Boolean
            Return MyBase.Equals(o)
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)> _
        Public Overrides Function GetHashCode() As Integer
            Return MyBase.GetHashCode()
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)> _
        Public Overrides Function ToString() As String
            Return MyBase.ToString()
        End Function

        <EditorBrowsable(EditorBrowsableState.Never)> _
        Friend Overloads Function [GetType]() As Global.System.Type
            Return GetType(MyWindows)
        End Function

        ''' <summary>
        ''' Returns the given instance unchanged if it exists; otherwise builds a new T with its
        ''' parameterless constructor. While that constructor runs, T is marked in the per-thread
        ''' table, so if the constructor reads the same My.Windows property, the second call finds
        ''' the mark and throws instead of recursing without end.
        ''' </summary>
        <DebuggerHidden()> _
        Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal Instance As T) As T
            If Instance Is Nothing Then
                If s_WindowBeingCreated IsNot Nothing Then
                    If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                        Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                    End If
                Else
                    ' Created on first use per thread, because a ThreadStatic field gets no
                    ' initializer on other threads.
                    s_WindowBeingCreated = New Global.System.Collections.Hashtable()
                End If
                s_WindowBeingCreated.Add(GetType(T), Nothing)
                Try
                    Return New T()
                Finally
                    ' Unmarked once the constructor returns or throws, so a later read can create a
                    ' fresh window.
                    s_WindowBeingCreated.Remove(GetType(T))
                End Try
            Else
                Return Instance
            End If
        End Function

        ''' <summary>
        ''' Only clears the caller's field through ByRef; the window is not closed, so an open
        ''' window stays open but is no longer returned by My.Windows.
        ''' </summary>
        <DebuggerHidden()> _
        Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
            instance = Nothing
        End Sub

        Public Property GitCloneDialog() As Global.BLTModUpdater.GitCloneDialog
            Get
                ' Written back to the field so later reads return the same window.
                m_GitCloneDialog = Create__Instance__(Of Global.BLTModUpdater.GitCloneDialog)(m_GitCloneDialog)
                Return m_GitCloneDialog
            End Get
            Set(ByVal value As Global.BLTModUpdater.GitCloneDialog)
                ' Assigning the same instance does nothing, assigning Nothing releases the held
                ' window, and any other window throws, so a window built elsewhere cannot be
                ' swapped in.
                If value IsNot m_GitCloneDialog Then
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of Global.BLTModUpdater.GitCloneDialog)(m_GitCloneDialog)
                End If
            End Set
        End Property

        Public Property GitCredentialsListWindow() As Global.BLTModUpdater.GitCredentialsListWindow
            Get
                m_GitCredentialsListWindow = Create__Instance__(Of Global.BLTModUpdater.GitCredentialsListWindow)(m_GitCredentialsListWindow)
                Return m_GitCredentialsListWindow
            End Get
            Set(ByVal value As Global.BLTModUpdater.GitCredentialsListWindow)
                If value IsNot m_GitCredentialsListWindow Then
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of Global.BLTModUpdater.GitCredentialsListWindow)(m_GitCredentialsListWindow)
                End If
            End Set
        End Property

        Public Property GitSettingsWindow() As Global.BLTModUpdater.GitSettingsWindow
            Get
                m_GitSettingsWindow = Create__Instance__(Of Global.BLTModUpdater.GitSettingsWindow)(m_GitSettingsWindow)
                Return m_GitSettingsWindow
            End Get
            Set(ByVal value As Global.BLTModUpdater.GitSettingsWindow)
                If value IsNot m_GitSettingsWindow Then
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of Global.BLTModUpdater.GitSettingsWindow)(m_GitSettingsWindow)
                End If
            End Set
        End Property

        Public Property MainWindow() As Global.BLTModUpdater.MainWindow
            Get
                m_MainWindow = Create__Instance__(Of Global.BLTModUpdater.MainWindow)(m_MainWindow)
                Return m_MainWindow
            End Get
            Set(ByVal value As Global.BLTModUpdater.MainWindow)
                If value IsNot m_MainWindow Then
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of Global.BLTModUpdater.MainWindow)(m_MainWindow)
                End If
            End Set
        End Property
    End Class


End Module
End Namespace
