Option Strict On
Option Explicit On


Namespace My.Resources
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class Strings1a
        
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("pelrirex.Strings1a", GetType(Strings1a).Assembly)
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
        
        Friend Shared ReadOnly Property AddressDefaultAddressNotFound() As String
            Get
                Return ResourceManager.GetString("AddressDefaultAddressNotFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AddressFound() As String
            Get
                Return ResourceManager.GetString("AddressFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AddressNotFound() As String
            Get
                Return ResourceManager.GetString("AddressNotFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangesHaveNotBeenSaved() As String
            Get
                Return ResourceManager.GetString("ChangesHaveNotBeenSaved", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DateRequired() As String
            Get
                Return ResourceManager.GetString("DateRequired", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DateRequiredAtOnce() As String
            Get
                Return ResourceManager.GetString("DateRequiredAtOnce", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DocumentPrinted() As String
            Get
                Return ResourceManager.GetString("DocumentPrinted", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DocumentSetup() As String
            Get
                Return ResourceManager.GetString("DocumentSetup", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Emailed() As String
            Get
                Return ResourceManager.GetString("Emailed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EmailFailed() As String
            Get
                Return ResourceManager.GetString("EmailFailed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EMailFileAttachmentNotFound() As String
            Get
                Return ResourceManager.GetString("EMailFileAttachmentNotFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EmailFormatInvalid() As String
            Get
                Return ResourceManager.GetString("EmailFormatInvalid", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EMailSetup() As String
            Get
                Return ResourceManager.GetString("EMailSetup", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EMailStarted() As String
            Get
                Return ResourceManager.GetString("EMailStarted", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EntityHeaderCustomer() As String
            Get
                Return ResourceManager.GetString("EntityHeaderCustomer", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EntityHeaderSupplier() As String
            Get
                Return ResourceManager.GetString("EntityHeaderSupplier", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LineUpdate() As String
            Get
                Return ResourceManager.GetString("LineUpdate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MsgNoRecordSelected() As String
            Get
                Return ResourceManager.GetString("MsgNoRecordSelected", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MsgNoTransactionsToPost() As String
            Get
                Return ResourceManager.GetString("MsgNoTransactionsToPost", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property None() As String
            Get
                Return ResourceManager.GetString("None", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PickLineLock() As String
            Get
                Return ResourceManager.GetString("PickLineLock", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PurchasingWaitSupplier() As String
            Get
                Return ResourceManager.GetString("PurchasingWaitSupplier", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RecordDeleted() As String
            Get
                Return ResourceManager.GetString("RecordDeleted", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RecordFound() As String
            Get
                Return ResourceManager.GetString("RecordFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RecordNewRecordMode() As String
            Get
                Return ResourceManager.GetString("RecordNewRecordMode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RecordNotFound() As String
            Get
                Return ResourceManager.GetString("RecordNotFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RecordSaved() As String
            Get
                Return ResourceManager.GetString("RecordSaved", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RecordsFound() As String
            Get
                Return ResourceManager.GetString("RecordsFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RecordUpdated() As String
            Get
                Return ResourceManager.GetString("RecordUpdated", resourceCulture)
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
        
        Friend Shared ReadOnly Property StatusTransactionStarted() As String
            Get
                Return ResourceManager.GetString("StatusTransactionStarted", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatusUpdate() As String
            Get
                Return ResourceManager.GetString("StatusUpdate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ToolTipDeleteRecord() As String
            Get
                Return ResourceManager.GetString("ToolTipDeleteRecord", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ToolTipInvalidValue() As String
            Get
                Return ResourceManager.GetString("ToolTipInvalidValue", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ToolTipPressEnterToUpdate() As String
            Get
                Return ResourceManager.GetString("ToolTipPressEnterToUpdate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ToolTipRemoveFromPreview() As String
            Get
                Return ResourceManager.GetString("ToolTipRemoveFromPreview", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ToolTipUpdateRecord() As String
            Get
                Return ResourceManager.GetString("ToolTipUpdateRecord", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TransactionSaved() As String
            Get
                Return ResourceManager.GetString("TransactionSaved", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UnitConversionNotDivisible() As String
            Get
                Return ResourceManager.GetString("UnitConversionNotDivisible", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UserValidateFailed() As String
            Get
                Return ResourceManager.GetString("UserValidateFailed", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
