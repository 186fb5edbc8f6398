Option Strict On
Option Explicit On


Namespace My.Resources
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class StringsCue
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '<summary>
        '  Returns the cached ResourceManager instance used by this class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("pelrirex.Strings1", GetType(Strings1).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '<summary>
        '  Overrides the current thread's CurrentUICulture property for all
        '  resource lookups using this strongly typed resource class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property ChangesHaveNotBeenSaved() As String
            Get
                Return ResourceManager.GetString("ChangesHaveNotBeenSaved", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DocumentPrinted() As String
            Get
                Return ResourceManager.GetString("DocumentPrinted", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MsgNoTransactionsToPost() As String
            Get
                Return ResourceManager.GetString("MsgNoTransactionsToPost", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PurchasingWaitSupplier() As String
            Get
                Return ResourceManager.GetString("PurchasingWaitSupplier", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RecordDeletedGeneric() As String
            Get
                Return ResourceManager.GetString("RecordDeletedGeneric", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RecordSavedGeneric() As String
            Get
                Return ResourceManager.GetString("RecordSavedGeneric", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatusDateInterval() As String
            Get
                Return ResourceManager.GetString("StatusDateInterval", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatusPreview() As String
            Get
                Return ResourceManager.GetString("StatusPreview", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatusRecordsFound() As String
            Get
                Return ResourceManager.GetString("StatusRecordsFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TransactionSavedGeneric() As String
            Get
                Return ResourceManager.GetString("TransactionSavedGeneric", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateSucceededGeneric() As String
            Get
                Return ResourceManager.GetString("UpdateSucceededGeneric", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UserValidateFailed() As String
            Get
                Return ResourceManager.GetString("UserValidateFailed", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
