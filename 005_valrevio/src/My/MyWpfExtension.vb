#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        Private s_Computer As New MyProject.ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New MyProject.ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private s_Log As New MyProject.ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)
        Private s_Windows As New MyProject.ThreadSafeObjectProvider(Of MyWindows)

        ''' <summary>
        ''' Returns information about the current application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Application
            Get
                ' Returns Nothing when the process has no WPF Application. If Application.Current
                ' is some other Application type, DirectCast throws InvalidCastException.
                Return DirectCast(Global.System.Windows.Application.Current, Application)
            End Get
        End Property

        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Returns information for the current Web user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Returns application log
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Provides access to WPF windows defined in this project.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                ' DebuggerHidden keeps the debugger from stepping into this accessor.
                Return s_Windows.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Module used to define the properties that are available in the My.Windows Namespace
        ''' </summary>
        <Global.Microsoft.VisualBasic.MyGroupCollection( _
            "System.Windows.Window", "Create__Instance__", "Dispose__Instance__", "My.MyWpfExtenstionModule.Windows")> _
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Friend NotInheritable Class MyWindows
            ''' <summary>
            ''' The compiler adds one property per window type in the project, named after the type,
            ''' with its backing field m_<type>, built on Create__Instance__ and Dispose__Instance__.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' This field is thread-static, so each thread tracks only the windows it is
            ''' constructing. It has no initializer because a thread-static initializer runs on one
            ''' thread only, and other threads would see Nothing. The check below covers that case.
            ''' </summary>
            <Global.System.ThreadStatic()> _
            Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable
            ''' <summary>
            ''' Returns the cached window, or builds one if the argument is Nothing. Any other
            ''' argument comes back unchanged, so a window stays alive until its property is set to
            ''' Nothing.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                If instance Is Nothing Then
                    ' If this type is already being constructed on this thread, the window's own
                    ' constructor has reached back through My.Windows. Without this check the
                    ' getter would start a second New T() and recurse until the stack overflows.
                    If s_WindowBeingCreated IsNot Nothing _
                    AndAlso s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                        Throw New Global.System.InvalidOperationException( _
                            "The window cannot be accessed via My.Windows from the Window constructor.")
                    End If

                    ' The table is created the first time each thread needs it. See the note on
                    ' the field.
                    If s_WindowBeingCreated Is Nothing Then
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable
                    End If

                    ' The type is marked before the constructor runs so that re-entry from inside
                    ' it is caught above. The key cannot already be present at this point, so Add
                    ' never fails on a duplicate.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)

                    Try
                        ' Relies on the New constraint. A window type without a public
                        ' parameterless constructor cannot be exposed through these properties.
                        Return New T()
                    Finally
                        ' The type is removed in Finally so a constructor that throws does not
                        ' leave it marked. Otherwise every later access on this thread would raise
                        ' the re-entry error instead of trying again.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return instance
                End If
            End Function

            ''' <summary>
            ''' Only drops the reference and does not close or hide the window. ByRef is required so
            ''' the caller's backing field becomes Nothing, not a local copy.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                instance = DirectCast(Nothing, T)
            End Sub

            ''' <summary>
            ''' These overrides only defer to the base class. The attribute keeps them out of
            ''' IntelliSense so the My.Windows member list shows just the windows.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function


        End Class
    End Module
End Namespace

''' <summary>
''' My.Application.Info, as the WPF template gives it: the assembly's title, product, version and
''' folder.
''' </summary>
Partial Class Application
    Inherits Global.System.Windows.Application
    Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <Global.System.Diagnostics.DebuggerHidden()> _
        Get
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class

#End If
