Option Strict On
Option Explicit On


Namespace My.Resources
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class StringsA1
        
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("pelrirex.StringsA1", GetType(StringsA1).Assembly)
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
        
        Friend Shared ReadOnly Property AccountTotalsBalanced() As String
            Get
                Return ResourceManager.GetString("AccountTotalsBalanced", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountTotalsNotBalanced() As String
            Get
                Return ResourceManager.GetString("AccountTotalsNotBalanced", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BalanceTransfer() As String
            Get
                Return ResourceManager.GetString("BalanceTransfer", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property JournalCreditNotes() As String
            Get
                Return ResourceManager.GetString("JournalCreditNotes", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property JournalCreditNotesabrv() As String
            Get
                Return ResourceManager.GetString("JournalCreditNotesabrv", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property JournalDebitNotes() As String
            Get
                Return ResourceManager.GetString("JournalDebitNotes", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property JournalDebitNotesAbrv() As String
            Get
                Return ResourceManager.GetString("JournalDebitNotesAbrv", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property JournalPrepayments() As String
            Get
                Return ResourceManager.GetString("JournalPrepayments", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property JournalPurchasing() As String
            Get
                Return ResourceManager.GetString("JournalPurchasing", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property JournalPurchasingAbrv() As String
            Get
                Return ResourceManager.GetString("JournalPurchasingAbrv", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property JournalSales() As String
            Get
                Return ResourceManager.GetString("JournalSales", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property JournalSalesAbrv() As String
            Get
                Return ResourceManager.GetString("JournalSalesAbrv", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property JournalSalesDiscounts() As String
            Get
                Return ResourceManager.GetString("JournalSalesDiscounts", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property JournalSalesVouchers() As String
            Get
                Return ResourceManager.GetString("JournalSalesVouchers", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property JRNForExchangeAdjustment() As String
            Get
                Return ResourceManager.GetString("JRNForExchangeAdjustment", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NoPostingRequired() As String
            Get
                Return ResourceManager.GetString("NoPostingRequired", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
