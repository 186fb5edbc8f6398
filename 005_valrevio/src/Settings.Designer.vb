Option Compare Text
Option Strict On
Option Explicit On

Namespace My
<Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "12.0.0.0"),  _
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase
    
    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
    
#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
    Private Shared addedHandler As Boolean

    Private Shared addedHandlerLockObject As New Object

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
        If My.Application.SaveMySettingsOnExit Then
            My.Settings.Save()
        End If
    End Sub
#End If
#End Region
    
    Public Shared ReadOnly Property [Default]() As MySettings
        Get
            
#If _MyType = "WindowsForms" Then
               If Not addedHandler Then
                    SyncLock addedHandlerLockObject
                        If Not addedHandler Then
                            AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                            addedHandler = True
                        End If
                    End SyncLock
                End If
#End If
            Return defaultInstance
        End Get
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("http://www.vendor.example")>  _
    Public Property homeURL() As String
        Get
            Return CType(Me("homeURL"),String)
        End Get
        Set
            Me("homeURL") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Administrator")>  _
    Public Property NoCompanyUserName() As String
        Get
            Return CType(Me("NoCompanyUserName"),String)
        End Get
        Set
            Me("NoCompanyUserName") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property UserID() As Integer
        Get
            Return CType(Me("UserID"),Integer)
        End Get
        Set
            Me("UserID") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Kg")>  _
    Public Property MassUnit() As String
        Get
            Return CType(Me("MassUnit"),String)
        End Get
        Set
            Me("MassUnit") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property AccountName() As String
        Get
            Return CType(Me("AccountName"),String)
        End Get
        Set
            Me("AccountName") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property CurrencySymbol() As String
        Get
            Return CType(Me("CurrencySymbol"),String)
        End Get
        Set
            Me("CurrencySymbol") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property RegNo() As String
        Get
            Return CType(Me("RegNo"),String)
        End Get
        Set
            Me("RegNo") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property VatNo() As String
        Get
            Return CType(Me("VatNo"),String)
        End Get
        Set
            Me("VatNo") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property QuotationText1() As String
        Get
            Return CType(Me("QuotationText1"),String)
        End Get
        Set
            Me("QuotationText1") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property CatalogImagePath() As String
        Get
            Return CType(Me("CatalogImagePath"),String)
        End Get
        Set
            Me("CatalogImagePath") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property Website() As String
        Get
            Return CType(Me("Website"),String)
        End Get
        Set
            Me("Website") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public Property FiscalYrEnd() As Date
        Get
            Return CType(Me("FiscalYrEnd"),Date)
        End Get
        Set
            Me("FiscalYrEnd") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("2")>  _
    Public Property DecimalsRound() As String
        Get
            Return CType(Me("DecimalsRound"),String)
        End Get
        Set
            Me("DecimalsRound") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property AccountID() As Integer
        Get
            Return CType(Me("AccountID"),Integer)
        End Get
        Set
            Me("AccountID") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property CurrencyID() As Integer
        Get
            Return CType(Me("CurrencyID"),Integer)
        End Get
        Set
            Me("CurrencyID") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property RoleID() As Integer
        Get
            Return CType(Me("RoleID"),Integer)
        End Get
        Set
            Me("RoleID") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Please notify us immediately if you are unable to ship as specified")>  _
    Public Property PurchaseOrderText() As String
        Get
            Return CType(Me("PurchaseOrderText"),String)
        End Get
        Set
            Me("PurchaseOrderText") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Standard terms 30 Days.  Make all payments to:")>  _
    Public Property SalesInvoiceText() As String
        Get
            Return CType(Me("SalesInvoiceText"),String)
        End Get
        Set
            Me("SalesInvoiceText") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Thank you for your business !")>  _
    Public Property SalesInvoiceText2() As String
        Get
            Return CType(Me("SalesInvoiceText2"),String)
        End Get
        Set
            Me("SalesInvoiceText2") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Purchase Authorisation: ")>  _
    Public Property PurchaseOrderText2() As String
        Get
            Return CType(Me("PurchaseOrderText2"),String)
        End Get
        Set
            Me("PurchaseOrderText2") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property UserName() As String
        Get
            Return CType(Me("UserName"),String)
        End Get
        Set
            Me("UserName") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property UserLastLogin() As String
        Get
            Return CType(Me("UserLastLogin"),String)
        End Get
        Set
            Me("UserLastLogin") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Shipping terms:")>  _
    Public Property CatalogShippingText() As String
        Get
            Return CType(Me("CatalogShippingText"),String)
        End Get
        Set
            Me("CatalogShippingText") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property InvoiceShip() As Boolean
        Get
            Return CType(Me("InvoiceShip"),Boolean)
        End Get
        Set
            Me("InvoiceShip") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property BalBrackets() As Integer
        Get
            Return CType(Me("BalBrackets"),Integer)
        End Get
        Set
            Me("BalBrackets") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property SMTPAlways() As Boolean
        Get
            Return CType(Me("SMTPAlways"),Boolean)
        End Get
        Set
            Me("SMTPAlways") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("localhost")>  _
    Public Property ipAddress() As String
        Get
            Return CType(Me("ipAddress"),String)
        End Get
        Set
            Me("ipAddress") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Code128-B")>  _
    Public Property defBarcode() As String
        Get
            Return CType(Me("defBarcode"),String)
        End Get
        Set
            Me("defBarcode") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0.01")>  _
    Public Property defBarWidth() As Decimal
        Get
            Return CType(Me("defBarWidth"),Decimal)
        End Get
        Set
            Me("defBarWidth") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("mm")>  _
    Public Property DimensionUnit() As String
        Get
            Return CType(Me("DimensionUnit"),String)
        End Get
        Set
            Me("DimensionUnit") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowErrorMsgBox() As Boolean
        Get
            Return CType(Me("ShowErrorMsgBox"),Boolean)
        End Get
        Set
            Me("ShowErrorMsgBox") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("8888")>  _
    Public Property Port() As Integer
        Get
            Return CType(Me("Port"),Integer)
        End Get
        Set
            Me("Port") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property hostName() As String
        Get
            Return CType(Me("hostName"),String)
        End Get
        Set
            Me("hostName") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property isMultiUser() As Boolean
        Get
            Return CType(Me("isMultiUser"),Boolean)
        End Get
        Set
            Me("isMultiUser") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property WindowPosition() As String
        Get
            Return CType(Me("WindowPosition"),String)
        End Get
        Set
            Me("WindowPosition") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property isServer() As Boolean
        Get
            Return CType(Me("isServer"),Boolean)
        End Get
        Set
            Me("isServer") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
    Public Property OrderPolicy() As Integer
        Get
            Return CType(Me("OrderPolicy"),Integer)
        End Get
        Set
            Me("OrderPolicy") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property RecordZeroTax() As Boolean
        Get
            Return CType(Me("RecordZeroTax"),Boolean)
        End Get
        Set
            Me("RecordZeroTax") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property ImageDatabase() As Boolean
        Get
            Return CType(Me("ImageDatabase"),Boolean)
        End Get
        Set
            Me("ImageDatabase") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Image_Cache")>  _
    Public Property ImageCacheFolder() As String
        Get
            Return CType(Me("ImageCacheFolder"),String)
        End Get
        Set
            Me("ImageCacheFolder") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ImageCacheOnClient() As Boolean
        Get
            Return CType(Me("ImageCacheOnClient"),Boolean)
        End Get
        Set
            Me("ImageCacheOnClient") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("7")>  _
    Public Property ShippingWindow() As Integer
        Get
            Return CType(Me("ShippingWindow"),Integer)
        End Get
        Set
            Me("ShippingWindow") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property localDB() As Boolean
        Get
            Return CType(Me("localDB"),Boolean)
        End Get
        Set
            Me("localDB") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property InvoiceRec() As Boolean
        Get
            Return CType(Me("InvoiceRec"),Boolean)
        End Get
        Set
            Me("InvoiceRec") = value
        End Set
    End Property
End Class
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.valrevio.My.MySettings
            Get
                Return Global.valrevio.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
