' Adds Computer, User, Log and Windows members to the My namespace, plus an Application member
' that casts the current WPF application. The first three and the MyWindows object come from
' ThreadSafeObjectProvider fields, which create the object on its first GetInstance and keep a
' separate one per thread. Reading a MyWindows property creates a default window through
' Create__Instance__ and keeps it in a public field. Setting that property to Nothing clears the
' field, so the next read builds a new window. Create__Instance__ marks each type while it is
' being built, so a window constructor that reads its own property throws instead of recursing.
Imports System.Windows

Namespace My
    ''' <summary>
    ''' This module is used to define properties on the My namespace.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MyWpfExtension
        ''' <summary>
        ''' A separate Computer object is built on each thread that asks for one, so any state kept
        ''' on it is not shared across threads.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)
        ''' <summary>
        ''' Because MyWindows itself is per thread, so are the default windows it holds; a window
        ''' property read on another thread builds a different instance there.
        ''' </summary>
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        ''' <summary>
        ''' Provides access to the WPF application object.
        ''' </summary>
        Friend ReadOnly Property Application() As Global.BraleTra.Application
            Get
                ' Throws InvalidCastException if the running application is not a
                ' BraleTra.Application, and yields Nothing when no application object exists.
                Return CType(Global.System.Windows.Application.Current, Global.BraleTra.Application)
            End Get
        End Property
        ''' <summary>
        ''' Provides access to objects that can be used to work with the local computer.
        ''' </summary>
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                ' GetInstance creates the object on the first call from a thread and returns that
                ' same object afterwards.
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Provides access to the user for the current thread.
        ''' </summary>
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Provides access to the Log object.
        ''' </summary>
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Provides access to your WPF windows. With default instance if applicable.
        ''' </summary>
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()>
            Get
                ' DebuggerHidden keeps the debugger from stopping in this getter when stepping
                ' into My.Windows.
                Return s_Windows.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Helper class used to expose your WPF windows properties.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
        Friend NotInheritable Class MyWindows
            ''' <summary>
            ''' ThreadStatic gives each thread its own table. A field initialiser would run only for
            ''' the first thread, so Create__Instance__ creates the table whenever it finds Nothing.
            ''' </summary>
            <Global.System.ThreadStatic()>
            Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable
            ''' <summary>
            ''' Returns an existing instance unchanged; for Nothing, it builds a new T while T's
            ''' type is recorded in the table. If T's constructor reads the same My.Windows
            ''' property, the backing field is still Nothing, so this method runs again, finds the
            ''' type key and throws instead of recursing without end.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()>
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                If instance Is Nothing Then
                    ' The table already exists once any window has been built on this thread, so
                    ' only the key test decides whether to throw.
                    If s_WindowBeingCreated IsNot Nothing Then
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable
                    End If
                    ' Add cannot meet a duplicate key here, because the check above throws first
                    ' for a type that is already present.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        ' Different window types may nest: a constructor that reads another
                        ' window's property adds a second key beside this one.
                        Return New T()
                    Finally
                        ' Finally removes the mark even if the constructor throws. The field then
                        ' stays Nothing, and the next read retries construction instead of raising
                        ' the recursion error.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                End If
                Return instance
            End Function
            ''' <summary>
            ''' Clears the caller's reference through ByRef only; the window is not closed, and the
            ''' next getter read creates a new instance.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()>
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                instance = Nothing
            End Sub
            <Global.System.Diagnostics.DebuggerHidden()>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Sub New()
                ' A public parameterless constructor meets the New constraint on
                ' ThreadSafeObjectProvider(Of MyWindows).
                MyBase.New()
            End Sub
            ''' <summary>
            ''' Equals, GetHashCode and ToString here only forward to Object, and GetType returns
            ''' this class's own type, as Object.GetType would; their attributes hide them from
            ''' IntelliSense.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Overrides Function Equals(ByVal o As Object) As Boolean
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
            ''' Public backing field: code that writes it directly bypasses both the lazy creation
            ''' and the setter's Nothing-only rule.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_EditRTB As EditRTB
            ''' <summary>
            ''' Suppresses the code-analysis warning about uncalled code for window properties that
            ''' nothing reads.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
            Public Property EditRTB() As EditRTB
                Get
                    ' Storing the result back means only the first read constructs a window; later
                    ' reads return the same EditRTB.
                    Me.m_EditRTB = Create__Instance__(Me.m_EditRTB)
                    Return Me.m_EditRTB
                End Get
                Set(value As EditRTB)
                    ' Assigning the value already held does nothing, including Nothing when no
                    ' window exists. Assigning any other window throws, so callers can only reset
                    ' the property to Nothing.
                    If value IsNot Me.m_EditRTB Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' Passes the field itself ByRef so that Dispose__Instance__ can set it to
                        ' Nothing.
                        Me.Dispose__Instance__(Me.m_EditRTB)
                    End If
                End Set
            End Property
            ''' <summary>
            ''' Same create-on-read and reset-to-Nothing pattern as EditRTB, here for the
            ''' FileSearchWindow class under the shorter name FileSearch.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_FileSearch As FileSearchWindow
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
            Public Property FileSearch() As FileSearchWindow
                Get
                    ' Throws InvalidOperationException if FileSearchWindow's own constructor reads
                    ' this property.
                    Me.m_FileSearch = Create__Instance__(Me.m_FileSearch)
                    Return Me.m_FileSearch
                End Get
                Set(value As FileSearchWindow)
                    If value IsNot Me.m_FileSearch Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_FileSearch)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_ImportExport As ImportExport
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
            Public Property ImportExport() As ImportExport
                Get
                    ' Nothing in this class clears the field when the window closes; only setting
                    ' the property to Nothing does.
                    Me.m_ImportExport = Create__Instance__(Me.m_ImportExport)
                    Return Me.m_ImportExport
                End Get
                Set(value As ImportExport)
                    If value IsNot Me.m_ImportExport Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_ImportExport)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_InputCombo As InputCombo
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
            Public Property InputCombo() As InputCombo
                Get
                    Me.m_InputCombo = Create__Instance__(Me.m_InputCombo)
                    Return Me.m_InputCombo
                End Get
                Set(value As InputCombo)
                    ' As with EditRTB, setting a different InputCombo instance raises
                    ' ArgumentException, even when that instance was built elsewhere.
                    If value IsNot Me.m_InputCombo Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_InputCombo)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_InputList As InputList
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
            Public Property InputList() As InputList
                Get
                    ' The field stays Nothing until the first read of InputList on this thread.
                    Me.m_InputList = Create__Instance__(Me.m_InputList)
                    Return Me.m_InputList
                End Get
                Set(value As InputList)
                    If value IsNot Me.m_InputList Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_InputList)
                    End If
                End Set
            End Property
            ''' <summary>
            ''' A MainWindow created other than through this getter is not stored in m_MainWindow,
            ''' so reading this property builds a separate instance.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_MainWindow As MainWindow
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
            Public Property MainWindow() As MainWindow
                Get
                    Me.m_MainWindow = Create__Instance__(Me.m_MainWindow)
                    Return Me.m_MainWindow
                End Get
                Set(value As MainWindow)
                    If value IsNot Me.m_MainWindow Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_MainWindow)
                    End If
                End Set
            End Property
            ''' <summary>
            ''' Exposed as Player although the class is PlayerWindow; callers of My.Windows use the
            ''' property name.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_Player As PlayerWindow
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
            Public Property Player() As PlayerWindow
                Get
                    Me.m_Player = Create__Instance__(Me.m_Player)
                    Return Me.m_Player
                End Get
                Set(value As PlayerWindow)
                    If value IsNot Me.m_Player Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_Player)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_ShowLog As ShowLog
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
            Public Property ShowLog() As ShowLog
                Get
                    Me.m_ShowLog = Create__Instance__(Me.m_ShowLog)
                    Return Me.m_ShowLog
                End Get
                Set(value As ShowLog)
                    If value IsNot Me.m_ShowLog Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' Resetting clears only this thread's field, because each thread holds its
                        ' own MyWindows.
                        Me.Dispose__Instance__(Me.m_ShowLog)
                    End If
                End Set
            End Property
            ''' <summary>
            ''' Same EditRTB pattern, for ShowTC.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_ShowTC As ShowTC
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
            Public Property ShowTC() As ShowTC
                Get
                    Me.m_ShowTC = Create__Instance__(Me.m_ShowTC)
                    Return Me.m_ShowTC
                End Get
                Set(value As ShowTC)
                    If value IsNot Me.m_ShowTC Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_ShowTC)
                    End If
                End Set
            End Property
        End Class
    End Module
End Namespace
