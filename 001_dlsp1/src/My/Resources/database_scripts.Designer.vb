Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")> _
    Friend Class database_scripts

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("dl_sp1.database_scripts", GetType(database_scripts).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property defaultaccountdata() As String
            Get
                Return ResourceManager.GetString("defaultaccountdata", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property defaultproductiondata() As String
            Get
                Return ResourceManager.GetString("defaultproductiondata", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property procedures() As String
            Get
                Return ResourceManager.GetString("procedures", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property rebuildTableIndexes() As String
            Get
                Return ResourceManager.GetString("rebuildTableIndexes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property tables() As String
            Get
                Return ResourceManager.GetString("tables", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property udf_functions() As String
            Get
                Return ResourceManager.GetString("udf_functions", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
