' Supplies the My.Application, My.Computer, My.User, My.Log and My.Windows members for a WPF
' project, and is compiled only when the _MyType constant is not "Empty", so with that setting
' none of these members exist. Computer, User, Log and Windows are each handed out by a provider
' field through GetInstance, while Application is the running WPF application cast to the
' project's own Application class. My.Windows keeps one cached window per property, built on the
' first read and kept until the property is set to Nothing, after which the next read builds a
' fresh one. A per-thread guard makes a window constructor that reads its own My.Windows property
' throw instead of building a second copy, and the partial Application class adds an Info property
' describing the executing assembly.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Each provider field is created once with the module; the Computer, User, Log and Windows
        ''' properties below do no work of their own and just return whatever the matching field's
        ''' GetInstance yields.
        ''' </summary>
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
                ' DirectCast performs only a reference cast, no conversion: it gives Nothing when
                ' Application.Current is Nothing and throws InvalidCastException when the current
                ' application is not this project's Application class.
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
                ' Same pattern as Computer: the object comes from the provider, so when it is
                ' built and whether it is shared is decided by the provider, not here.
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
                ' The MyWindows object returned here is the one holding every cached window field,
                ' so all window caching below lives on whatever instance the provider hands out.
                Return s_Windows.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Module used to define the properties that are available in the My.Windows Namespace
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Friend NotInheritable Class MyWindows
            ''' <summary>
            ''' Backing fields, one per window property, each paired with the property of the same
            ''' name without the m_ prefix. A field is Nothing until its property is first read and
            ''' again after the property is set to Nothing; being Public, it can also be written
            ''' directly, which skips the setter's Nothing-only rule.
            ''' </summary>
            Public m_soe_import_records_select As soe_import_records_select
            Public m_soe_import_records_paste As soe_import_records_paste
            Public m_cu_admin_import_record_select_dlg As cu_admin_import_record_select_dlg
            Public m_soe_quo_confirm_dlg As QuotationConfirmDialog
            Public m_pur_backorder_confirm_dlg As PurchaseOrderConfirmDialog
            Public m_soe_confirm_dlg As SalesOrderConfirmDialog
            Public m_import_items_select_dlg As import_items_select_dlg
            Public m_import_items_image_select_dlg As import_items_image_select_dlg
            Public m_inv_import_stock_select As inv_import_stock_select
            Public m_cmp_from_to_dlg As CmpFromToDialog
            Public m_acc_catalog_import_select As acc_catalog_import_select
            Public m_acc_bank_recon_import_select_dlg As acc_bank_recon_import_select_dlg
            Public m_cmp_address_edit_dlg As AddressEditWindow
            Public m_cmp_return_string_dlg As cmp_return_string_dlg
            Public m_inv_locations_edit_dlg As inv_locations_edit_dlg


            ''' <summary>
            ''' m_mn_gp and the four fields after it work like the ones above; the blank lines
            ''' between them carry no meaning.
            ''' </summary>
            Public m_mn_gp As MnGpWindow


            Public m_database_server As database_server


            Public m_database_backup As DatabaseBackupWindow


            Public m_database_update As DatabaseUpdateWindow


            Public m_inv_stocktake_dlg As InvStocktakeDlg

            ''' <summary>
            ''' Builds no windows; every field starts as Nothing and is filled only when its
            ''' property is read.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' ThreadStatic gives each thread its own table, listing the window types whose
            ''' constructors are running on that thread right now. It has no initializer because a
            ''' thread-static initializer would run for only one thread, so Create__Instance__
            ''' creates it lazily instead.
            ''' </summary>
            <Global.System.ThreadStatic()> _
            Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                If instance Is Nothing Then
                    ' A key for T already present means T's constructor is still running on this
                    ' thread and has read its own property again; the field is still Nothing at
                    ' that point, so without this check a second window would be built and the
                    ' nesting would never end. For example, a MnGpWindow constructor reading
                    ' My.Windows.mn_gp lands here and throws. Constructing a different type from
                    ' inside a constructor is allowed, with both keys in the table together.
                    If s_WindowBeingCreated IsNot Nothing _
                    AndAlso s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                        Throw New Global.System.InvalidOperationException( _
                            "The window cannot be accessed via My.Windows from the Window constructor.")
                    End If

                    ' Created on first use on each thread, since the field has no initializer.
                    If s_WindowBeingCreated Is Nothing Then
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable
                    End If

                    ' Add cannot meet a duplicate key here, because the check above has already
                    ' thrown for that case.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)

                    Try
                        Return New T()
                    Finally
                        ' The Finally runs whether the constructor returns or throws, so a failing
                        ' constructor does not leave T marked as under construction; otherwise
                        ' every later read of that property on this thread would raise the
                        ' InvalidOperationException above.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return instance
                End If
            End Function

            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                ' Only clears the caller's field through ByRef; the window is not closed here, so
                ' a window still on screen stays open while the next read of the property builds a
                ' new one.
                instance = DirectCast(Nothing, T)
            End Sub

            ''' <summary>
            ''' Equals, GetHashCode and ToString just forward to Object; EditorBrowsable Never hides
            ''' them, along with GetType below, from IntelliSense so the window properties are what
            ''' shows.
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
                ' Overloads hides Object.GetType for callers holding a MyWindows reference and
                ' always answers MyWindows; code holding the object as Object still reaches the
                ' inherited GetType.
                Return GetType(MyWindows)
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function


            ''' <summary>
            ''' Every window property follows this shape: the getter stores Create__Instance__'s
            ''' result back into the field so the window is built once and reused, and the setter
            ''' accepts only Nothing.
            ''' </summary>
            Public Property acc_bank_recon_import_select_dlg() As acc_bank_recon_import_select_dlg
                Get
                    Me.m_acc_bank_recon_import_select_dlg = Create__Instance__(Me.m_acc_bank_recon_import_select_dlg)
                    Return Me.m_acc_bank_recon_import_select_dlg
                End Get
                Set(ByVal value As acc_bank_recon_import_select_dlg)
                    ' Returning when value is the current field covers two cases: setting Nothing
                    ' when nothing is cached does nothing, and assigning the cached window back to
                    ' itself is allowed.
                    If value Is Me.m_acc_bank_recon_import_select_dlg Then Return
                    ' Any other value, even another instance of the same window type, is rejected,
                    ' so a property can be cleared but never swapped for a different window.
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    ' After this, the next read of acc_bank_recon_import_select_dlg constructs a
                    ' fresh window.
                    Me.Dispose__Instance__(Me.m_acc_bank_recon_import_select_dlg)
                End Set
            End Property

            Public Property acc_catalog_import_select() As acc_catalog_import_select
                Get
                    Me.m_acc_catalog_import_select = Create__Instance__(Me.m_acc_catalog_import_select)
                    Return Me.m_acc_catalog_import_select
                End Get
                Set(ByVal value As acc_catalog_import_select)
                    If value Is Me.m_acc_catalog_import_select Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Me.m_acc_catalog_import_select)
                End Set
            End Property

            ''' <summary>
            ''' The property is typed as AddressEditWindow while named cmp_address_edit_dlg; callers
            ''' write the property name after My.Windows, and the guard in Create__Instance__ keys
            ''' on the AddressEditWindow type.
            ''' </summary>
            Public Property cmp_address_edit_dlg() As AddressEditWindow
                Get
                    Me.m_cmp_address_edit_dlg = Create__Instance__(Me.m_cmp_address_edit_dlg)
                    Return Me.m_cmp_address_edit_dlg
                End Get
                Set(ByVal value As AddressEditWindow)
                    If value Is Me.m_cmp_address_edit_dlg Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Me.m_cmp_address_edit_dlg)
                End Set
            End Property

            Public Property cmp_from_to_dlg() As CmpFromToDialog
                Get
                    Me.m_cmp_from_to_dlg = Create__Instance__(Me.m_cmp_from_to_dlg)
                    Return Me.m_cmp_from_to_dlg
                End Get
                Set(ByVal value As CmpFromToDialog)
                    If value Is Me.m_cmp_from_to_dlg Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Me.m_cmp_from_to_dlg)
                End Set
            End Property

            Public Property cmp_return_string_dlg() As cmp_return_string_dlg
                Get
                    Me.m_cmp_return_string_dlg = Create__Instance__(Me.m_cmp_return_string_dlg)
                    Return Me.m_cmp_return_string_dlg
                End Get
                Set(ByVal value As cmp_return_string_dlg)
                    If value Is Me.m_cmp_return_string_dlg Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Me.m_cmp_return_string_dlg)
                End Set
            End Property

            Public Property cu_admin_import_record_select_dlg() As cu_admin_import_record_select_dlg
                Get
                    Me.m_cu_admin_import_record_select_dlg = Create__Instance__(Me.m_cu_admin_import_record_select_dlg)
                    Return Me.m_cu_admin_import_record_select_dlg
                End Get
                Set(ByVal value As cu_admin_import_record_select_dlg)
                    If value Is Me.m_cu_admin_import_record_select_dlg Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Me.m_cu_admin_import_record_select_dlg)
                End Set
            End Property

            Public Property database_backup() As DatabaseBackupWindow
                Get
                    Me.m_database_backup = Create__Instance__(Me.m_database_backup)
                    Return Me.m_database_backup
                End Get
                Set(ByVal value As DatabaseBackupWindow)
                    If value Is Me.m_database_backup Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Me.m_database_backup)
                End Set
            End Property

            ''' <summary>
            ''' Reading this property from database_server's own constructor throws, because the
            ''' guard keys on GetType(database_server) and the field is still Nothing then.
            ''' </summary>
            Public Property database_server() As database_server
                Get
                    Me.m_database_server = Create__Instance__(Me.m_database_server)
                    Return Me.m_database_server
                End Get
                Set(ByVal value As database_server)
                    If value Is Me.m_database_server Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Me.m_database_server)
                End Set
            End Property

            Public Property database_update() As DatabaseUpdateWindow
                Get
                    Me.m_database_update = Create__Instance__(Me.m_database_update)
                    Return Me.m_database_update
                End Get
                Set(ByVal value As DatabaseUpdateWindow)
                    If value Is Me.m_database_update Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Me.m_database_update)
                End Set
            End Property

            Public Property import_items_image_select_dlg() As import_items_image_select_dlg
                Get
                    Me.m_import_items_image_select_dlg = Create__Instance__(Me.m_import_items_image_select_dlg)
                    Return Me.m_import_items_image_select_dlg
                End Get
                Set(ByVal value As import_items_image_select_dlg)
                    If value Is Me.m_import_items_image_select_dlg Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Me.m_import_items_image_select_dlg)
                End Set
            End Property

            Public Property import_items_select_dlg() As import_items_select_dlg
                Get
                    Me.m_import_items_select_dlg = Create__Instance__(Me.m_import_items_select_dlg)
                    Return Me.m_import_items_select_dlg
                End Get
                Set(ByVal value As import_items_select_dlg)
                    If value Is Me.m_import_items_select_dlg Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Me.m_import_items_select_dlg)
                End Set
            End Property

            Public Property inv_import_stock_select() As inv_import_stock_select
                Get
                    Me.m_inv_import_stock_select = Create__Instance__(Me.m_inv_import_stock_select)
                    Return Me.m_inv_import_stock_select
                End Get
                Set(ByVal value As inv_import_stock_select)
                    If value Is Me.m_inv_import_stock_select Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Me.m_inv_import_stock_select)
                End Set
            End Property

            Public Property inv_locations_edit_dlg() As inv_locations_edit_dlg
                Get
                    Me.m_inv_locations_edit_dlg = Create__Instance__(Me.m_inv_locations_edit_dlg)
                    Return Me.m_inv_locations_edit_dlg
                End Get
                Set(ByVal value As inv_locations_edit_dlg)
                    If value Is Me.m_inv_locations_edit_dlg Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Me.m_inv_locations_edit_dlg)
                End Set
            End Property

            Public Property inv_stocktake_dlg() As InvStocktakeDlg
                Get
                    ' For example, after inv_stocktake_dlg = Nothing the field is Nothing, so this
                    ' read passes Nothing to Create__Instance__ and a new InvStocktakeDlg is
                    ' constructed and cached.
                    Me.m_inv_stocktake_dlg = Create__Instance__(Me.m_inv_stocktake_dlg)
                    Return Me.m_inv_stocktake_dlg
                End Get
                Set(ByVal value As InvStocktakeDlg)
                    If value Is Me.m_inv_stocktake_dlg Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Me.m_inv_stocktake_dlg)
                End Set
            End Property

            Public Property mn_gp() As MnGpWindow
                Get
                    ' A window read here before and never reset comes back as the same MnGpWindow
                    ' object, so state left on it from an earlier use is still there.
                    Me.m_mn_gp = Create__Instance__(Me.m_mn_gp)
                    Return Me.m_mn_gp
                End Get
                Set(ByVal value As MnGpWindow)
                    If value Is Me.m_mn_gp Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Me.m_mn_gp)
                End Set
            End Property

            Public Property pur_backorder_confirm_dlg() As PurchaseOrderConfirmDialog
                Get
                    Me.m_pur_backorder_confirm_dlg = Create__Instance__(Me.m_pur_backorder_confirm_dlg)
                    Return Me.m_pur_backorder_confirm_dlg
                End Get
                Set(ByVal value As PurchaseOrderConfirmDialog)
                    If value Is Me.m_pur_backorder_confirm_dlg Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Me.m_pur_backorder_confirm_dlg)
                End Set
            End Property

            Public Property soe_confirm_dlg() As SalesOrderConfirmDialog
                Get
                    Me.m_soe_confirm_dlg = Create__Instance__(Me.m_soe_confirm_dlg)
                    Return Me.m_soe_confirm_dlg
                End Get
                Set(ByVal value As SalesOrderConfirmDialog)
                    If value Is Me.m_soe_confirm_dlg Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Me.m_soe_confirm_dlg)
                End Set
            End Property

            Public Property soe_import_records_paste() As soe_import_records_paste
                Get
                    Me.m_soe_import_records_paste = Create__Instance__(Me.m_soe_import_records_paste)
                    Return Me.m_soe_import_records_paste
                End Get
                Set(ByVal value As soe_import_records_paste)
                    If value Is Me.m_soe_import_records_paste Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Me.m_soe_import_records_paste)
                End Set
            End Property

            Public Property soe_import_records_select() As soe_import_records_select
                Get
                    Me.m_soe_import_records_select = Create__Instance__(Me.m_soe_import_records_select)
                    Return Me.m_soe_import_records_select
                End Get
                Set(ByVal value As soe_import_records_select)
                    If value Is Me.m_soe_import_records_select Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Me.m_soe_import_records_select)
                End Set
            End Property

            Public Property soe_quo_confirm_dlg() As QuotationConfirmDialog
                Get
                    ' Like the others, a QuotationConfirmDialog is built only on demand and with
                    ' no constructor arguments, since Create__Instance__ can call only the
                    ' parameterless New.
                    Me.m_soe_quo_confirm_dlg = Create__Instance__(Me.m_soe_quo_confirm_dlg)
                    Return Me.m_soe_quo_confirm_dlg
                End Get
                Set(ByVal value As QuotationConfirmDialog)
                    If value Is Me.m_soe_quo_confirm_dlg Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Me.Dispose__Instance__(Me.m_soe_quo_confirm_dlg)
                End Set
            End Property
        End Class
    End Module
End Namespace

''' <summary>
''' My.Application.Info, as the WPF template gives it: the assembly's title, product, version and
''' folder.
''' </summary>
Partial Class Application
    Inherits Global.System.Windows.Application
    ''' <summary>
    ''' Builds a new AssemblyInfo on every read from GetExecutingAssembly, which is the assembly
    ''' containing this code; callers reading several values can keep the result in a local instead
    ''' of rereading Info.
    ''' </summary>
    Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <Global.System.Diagnostics.DebuggerHidden()> _
        Get
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class

#End If
