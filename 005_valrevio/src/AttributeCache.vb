' Keeps reference data fetched from the remote company, accounts, sales and operations services so
' that repeated requests do not call the service again. Most getters follow one pattern: look up a
' fixed key in the "Attributes" cache manager, return the stored value if present, otherwise open
' a channel, call the service with the user settings, close the channel and store the result under
' that key. The clear and flush methods remove entries so that the next getter call fetches fresh
' data. A few methods skip the cache, write a DataSet to an XML file under the local program data
' folder instead, and return that DataSet. Option Compare Text makes string comparisons in this
' file case-insensitive.
Option Compare Text

Imports System.ServiceModel.Channels
Imports Microsoft.Practices.EnterpriseLibrary.Caching

''' <summary>
''' Holds only shared members and no fields, so all state lives in the named cache managers and the
''' written XML files, and calls may come in any order.
''' </summary>
Public Class AttributeCache


#Region "Sales"

    Public Shared Function TaxLocations() As DataTable
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")

        ' If the cached table has no rows, the whole "Attributes" cache is flushed, not just this
        ' key, but the empty table is still returned to this caller. The next call to any getter
        ' then goes to the service again.
        If cacheManager.Contains("dtTaxLocations") Then
            TaxLocations = CType(cacheManager.GetData("dtTaxLocations"), DataTable)
            If TaxLocations.Rows.Count = 0 Then
                cacheManager.Flush()
            End If
        Else
            ' The channel is closed before the table is cached here; a service exception leaves
            ' nothing stored under the key, so the next call tries the service again.
            Dim ws As gartara.ICompany = ChannelFactoryC.CreateChannel()
            TaxLocations = ws.TaxLocationsLoad(My.Settings.UserID, m_UserS)
            CType(ws, IChannel).Close()
            cacheManager.Add("dtTaxLocations", TaxLocations)
        End If

    End Function
    Public Shared Function TaxCodes() As DataTable
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")

        ' Same flow as TaxLocations: an empty cached table flushes every "Attributes" entry and is
        ' still returned once.
        If cacheManager.Contains("dtTaxCodes") Then
            TaxCodes = CType(cacheManager.GetData("dtTaxCodes"), DataTable)
            If TaxCodes.Rows.Count = 0 Then
                cacheManager.Flush()
            End If
        Else
            Dim ws As gartara.ICompany = ChannelFactoryC.CreateChannel()
            TaxCodes = ws.TaxCodesLoad(My.Settings.UserID, m_UserS)
            cacheManager.Add("dtTaxCodes", TaxCodes)
            CType(ws, IChannel).Close()
        End If

    End Function
    ''' <summary>
    ''' Removes only the tax codes entry, so the next TaxCodes call reloads from the service while
    ''' other cached data stays.
    ''' </summary>
    Public Shared Sub clearTaxCodesCache()
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")
        Dim cm As CacheManager = CacheFactory.GetCacheManager("Attributes")

        If cm.Contains("dtTaxCodes") Then
            cm.Remove("dtTaxCodes")
        End If
    End Sub
    Public Shared Function TaxLocationForCalculations(ByVal TaxLocationCodeID As Integer) As DataSet
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")

        ' Each location ID gets its own entry, for example ID 7 is stored as
        ' "dsTaxLocationForCalculation7". A cached DataSet with no tables flushes the whole
        ' "Attributes" cache.
        If cacheManager.Contains("dsTaxLocationForCalculation" & TaxLocationCodeID.ToString) Then
            TaxLocationForCalculations = CType(cacheManager.GetData("dsTaxLocationForCalculation" & TaxLocationCodeID.ToString), DataSet)
            If TaxLocationForCalculations.Tables.Count = 0 Then
                cacheManager.Flush()
            End If
        Else
            Dim ws As gartara.ICompany = ChannelFactoryC.CreateChannel()
            TaxLocationForCalculations = ws.loadTaxLocationsCodes("loc_calculation", TaxLocationCodeID, My.Settings.UserID, m_UserS)
            cacheManager.Add("dsTaxLocationForCalculation" & TaxLocationCodeID.ToString, TaxLocationForCalculations)
            CType(ws, IChannel).Close()
        End If

    End Function
    ''' <summary>
    ''' Clears every entry in both the "Attributes" and "Strings" cache managers, then reloads the
    ''' editable item attributes, which also rewrites their XML file.
    ''' </summary>
    Public Shared Sub flushAllCaches()
        Dim cm As CacheManager = CacheFactory.GetCacheManager("Attributes")
        cm.Flush()

        cm = CacheFactory.GetCacheManager("Strings")
        cm.Flush()

        ' Called with the default CountAssociations of False, so only the file without the "c"
        ' suffix is rewritten.
        getItemAttributesEditableDB()
    End Sub
    ''' <summary>
    ''' Leaves the cache managers alone; it fetches the labels and the non-editable item attributes
    ''' again and overwrites their XML files.
    ''' </summary>
    Public Shared Sub flushAppLabels()

        getAppLabelsDB()
        getItemAttributesNonEditableDB()

    End Sub
    Public Shared Sub flushItemImages()

        ' The folder is the ImageCacheFolder setting placed under the roaming application data
        ' folder of the current user.
        Dim WorkingFolder As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), My.Settings.ImageCacheFolder)
        ' A missing folder is a no-op. Only files directly in the folder are deleted; subfolders
        ' and their contents stay.
        If My.Computer.FileSystem.DirectoryExists(WorkingFolder) = True Then
            Dim dir As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(WorkingFolder)
            Dim files As System.IO.FileInfo() = dir.GetFiles()
            For Each file As System.IO.FileInfo In files
                file.Delete()
            Next
        End If

    End Sub
    ''' <summary>
    ''' After this, ItemCategoryAsIndentedTreeStructure rebuilds the indented tree from the service
    ''' on its next call.
    ''' </summary>
    Public Shared Sub flushInventoryCategoryIndentedTreeView()

        Dim cm As CacheManager = CacheFactory.GetCacheManager("Attributes")
        cm.Remove("dtCategoryTVasString")

    End Sub
    ''' <summary>
    ''' After this, EquipmentCategoryAsIndentedTreeStructure rebuilds its tree on its next call.
    ''' </summary>
    Public Shared Sub flushEquipmentCategoryIndentedTreeView()

        Dim cm As CacheManager = CacheFactory.GetCacheManager("Attributes")
        cm.Remove("dtEQCategoryTVasString")

    End Sub
    Public Shared Function CompanyLogo() As Byte()
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")

        ' Unlike the table getters, the cached byte array is returned without any emptiness check.
        If cacheManager.Contains("Logo") Then
            CompanyLogo = CType(cacheManager.GetData("Logo"), Byte())
            Exit Function
        Else
            Dim ws As gartara.ICompany = ChannelFactoryC.CreateChannel()
            CompanyLogo = ws.loadLogo(My.Settings.AccountID, My.Settings.UserID, m_UserS)
            cacheManager.Add("Logo", CompanyLogo)
            CType(ws, IChannel).Close()
            Exit Function
        End If
    End Function
    Public Shared Function InvoiceAgeingDays() As DataTable
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")

        If cacheManager.Contains("InvoiceAgeing") Then
            InvoiceAgeingDays = CType(cacheManager.GetData("InvoiceAgeing"), DataTable)
            Exit Function
        Else
            Dim ws As gartara.IAccounts = ChannelFactoryA.CreateChannel()
            ' Only the first table of the settings DataSet is kept. Copy gives a standalone table
            ' with the same rows, so it can be cached apart from the DataSet it came from.
            InvoiceAgeingDays = ws.AdminAdditionalSettingsLoad(My.Settings.UserID, m_UserS).Tables(0).Copy()
            CType(ws, IChannel).Close()
            cacheManager.Add("InvoiceAgeing", InvoiceAgeingDays)
            CType(ws, IChannel).Close()
            Exit Function
        End If
    End Function
    ''' <summary>
    ''' Only the default call without association counts is cached under "dsOeCache". A True
    ''' argument always goes straight to the service and neither reads nor replaces the cached set.
    ''' </summary>
    Public Shared Function OeAttributes(Optional ByVal CountAssociations As Boolean = False) As DataSet
        If CountAssociations = False Then
            Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")

            If cacheManager.Contains("dsOeCache") Then
                OeAttributes = CType(cacheManager.GetData("dsOeCache"), DataSet)
                ' A cached set with no tables flushes the whole "Attributes" cache and is still
                ' returned.
                If OeAttributes.Tables.Count = 0 Then
                    cacheManager.Flush()
                End If
            Else
                Dim ws As gartara.ICompany = ChannelFactoryC.CreateChannel()
                OeAttributes = ws.oeAttributesload(CountAssociations)
                cacheManager.Add("dsOeCache", OeAttributes)
                CType(ws, IChannel).Close()
            End If
        Else
            Dim ws As gartara.ICompany = ChannelFactoryC.CreateChannel()
            OeAttributes = ws.oeAttributesload(CountAssociations)
            CType(ws, IChannel).Close()
        End If
    End Function
    Public Shared Sub clearOeAttributesCache()
        Dim CacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")
        If CacheManager.Contains("dsOeCache") Then
            CacheManager.Remove("dsOeCache")
        End If
    End Sub
    Public Shared Function CompanyAddresses() As DataTable
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")

        If cacheManager.Contains("adrCompany") Then
            CompanyAddresses = CType(cacheManager.GetData("adrCompany"), DataTable)
            If CompanyAddresses.Rows.Count = 0 Then
                cacheManager.Flush()
            End If
        Else
            Dim ws As gartara.ICompany = ChannelFactoryC.CreateChannel()
            CompanyAddresses = ws.address_load(gartara.ReportEnums.Source.Company, My.Settings.AccountID, My.Settings.UserID, m_UserS)
            cacheManager.Add("adrCompany", CompanyAddresses)
            CType(ws, IChannel).Close()
        End If

    End Function
    Public Shared Sub clearCompanyAddressCache()
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")
        If cacheManager.Contains("adrCompany") Then
            cacheManager.Remove("adrCompany")
        End If
    End Sub
#End Region

#Region "Purchasing"
    Public Shared Function SupplierAttributes() As DataSet
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")

        ' A cached set with no tables is returned as is and nothing is flushed, so it stays cached
        ' until removed some other way.
        If cacheManager.Contains("dsSuAttributes") Then
            SupplierAttributes = CType(cacheManager.GetData("dsSuAttributes"), DataSet)
            If SupplierAttributes.Tables.Count = 0 Then
                Exit Function
            End If
        Else
            Dim ws As gartara.ICompany = ChannelFactoryC.CreateChannel()
            SupplierAttributes = ws.loadSuppAttributes(My.Settings.UserID, m_UserS)
            cacheManager.Add("dsSuAttributes", SupplierAttributes)
            CType(ws, IChannel).Close()
        End If
        Exit Function
    End Function
#End Region

#Region "CRM"
    Public Shared Function CustomerAttributes() As DataSet
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")

        ' Same as SupplierAttributes: an empty cached set is returned and kept; the cache is not
        ' flushed.
        If cacheManager.Contains("dsCuAttributes") Then
            CustomerAttributes = CType(cacheManager.GetData("dsCuAttributes"), DataSet)
            If CustomerAttributes.Tables.Count = 0 Then
                Exit Function
            End If
        Else
            Dim ws As gartara.ICompany = ChannelFactoryC.CreateChannel()
            CustomerAttributes = ws.getAttributesCU(False)
            cacheManager.Add("dsCuAttributes", CustomerAttributes)
            CType(ws, IChannel).Close()
        End If
        Exit Function
    End Function
#End Region

#Region "CURRENCY"
    Public Shared Function Currency() As DataTable
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")

        If cacheManager.Contains("dtCurrency") Then
            Currency = CType(cacheManager.GetData("dtCurrency"), DataTable)
            If Currency.Rows.Count = 0 Then
                cacheManager.Flush()
            End If
        Else
            Dim ws As gartara.ICompany = ChannelFactoryC.CreateChannel()
            ' Only the first table from the service result is cached.
            Currency = ws.getCurrencies(My.Settings.UserID, m_UserS).Tables(0)
            cacheManager.Add("dtCurrency", Currency)
            CType(ws, IChannel).Close()
        End If

    End Function
#End Region

#Region "WAREHOUSE"

    ''' <summary>
    ''' Each plant type is cached under its own key built from the enum's integer value, so the
    ''' result for one type never replaces another.
    ''' </summary>
    Public Shared Function WarehouseIndex(ByVal rpt As gartara.DocumentEnums.PlantTypes) As DataTable
        Dim PType As Integer = Convert.ToInt32(rpt)
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")
        If cacheManager.Contains("dtWarehouseIndex_" & PType.ToString) Then
            WarehouseIndex = CType(cacheManager.GetData("dtWarehouseIndex_" & PType.ToString), DataTable)
            If WarehouseIndex.Rows.Count = 0 Then
                cacheManager.Flush()
            End If
        Else
            Dim ws As gartara.ICompany = ChannelFactoryC.CreateChannel()
            WarehouseIndex = ws.PlantIndexLoad(rpt, My.Settings.UserID, m_UserS)
            cacheManager.Add("dtWarehouseIndex_" & PType.ToString, WarehouseIndex)
            CType(ws, IChannel).Close()
        End If
    End Function

    ''' <summary>
    ''' Removes the entries for these four plant types only. Keys built from any other PlantTypes
    ''' value stay in the cache.
    ''' </summary>
    Public Shared Sub clearWarehouseIndexCaches()
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")
        If cacheManager.Contains("dtWarehouseIndex_" & CInt(gartara.DocumentEnums.PlantTypes.Subsidiary).ToString) Then
            cacheManager.Remove("dtWarehouseIndex_" & CInt(gartara.DocumentEnums.PlantTypes.Subsidiary).ToString)
        End If
        If cacheManager.Contains("dtWarehouseIndex_" & CInt(gartara.DocumentEnums.PlantTypes.Branch).ToString) Then
            cacheManager.Remove("dtWarehouseIndex_" & CInt(gartara.DocumentEnums.PlantTypes.Branch).ToString)
        End If
        If cacheManager.Contains("dtWarehouseIndex_" & CInt(gartara.DocumentEnums.PlantTypes.Department).ToString) Then
            cacheManager.Remove("dtWarehouseIndex_" & CInt(gartara.DocumentEnums.PlantTypes.Department).ToString)
        End If
        If cacheManager.Contains("dtWarehouseIndex_" & CInt(gartara.DocumentEnums.PlantTypes.Section).ToString) Then
            cacheManager.Remove("dtWarehouseIndex_" & CInt(gartara.DocumentEnums.PlantTypes.Section).ToString)
        End If
    End Sub
#End Region

#Region "Accounts"
    Public Shared Function GLAccountIndex() As DataTable
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")

        If cacheManager.Contains("dtGLAccountIndex") Then
            GLAccountIndex = CType(cacheManager.GetData("dtGLAccountIndex"), DataTable)
            If GLAccountIndex.Rows.Count = 0 Then
                cacheManager.Flush()
            End If
        Else
            Dim ws As gartara.IAccounts = ChannelFactoryA.CreateChannel()
            GLAccountIndex = ws.glAccountIndexLoad(My.Settings.UserID, m_UserS)
            cacheManager.Add("dtGLAccountIndex", GLAccountIndex)
            CType(ws, IChannel).Close()
        End If

    End Function
    Public Shared Sub clearGLAccountIndexCache()
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")
        If cacheManager.Contains("dtGLAccountIndex") Then
            cacheManager.Remove("dtGLAccountIndex")
        End If
    End Sub
    ''' <summary>
    ''' The arguments passed to CustomerListLoad are fixed, so the single cached table always
    ''' reflects that one request.
    ''' </summary>
    Public Shared Function CustomerAccountIndex_Simple() As DataTable
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")

        If cacheManager.Contains("dtSLAccountIndex") Then
            CustomerAccountIndex_Simple = CType(cacheManager.GetData("dtSLAccountIndex"), DataTable)
            If CustomerAccountIndex_Simple.Rows.Count = 0 Then
                cacheManager.Flush()
            End If
        Else
            Dim ws As gartara.ISales = ChannelFactoryS.CreateChannel()
            CustomerAccountIndex_Simple = ws.CustomerListLoad("stripped", 0, True, My.Settings.UserID, m_UserS)
            CType(ws, IChannel).Close()
            cacheManager.Add("dtSLAccountIndex", CustomerAccountIndex_Simple)
        End If

    End Function
    Public Shared Sub clearCustomerAccountIndexCache()
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")
        If cacheManager.Contains("dtSLAccountIndex") Then
            cacheManager.Remove("dtSLAccountIndex")
        End If
    End Sub
    ''' <summary>
    ''' Same flow as CustomerAccountIndex_Simple, using the operations service and the
    ''' "dtPLAccountIndex" key.
    ''' </summary>
    Public Shared Function SupplierAccountIndex_Simple() As DataTable
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")

        If cacheManager.Contains("dtPLAccountIndex") Then
            SupplierAccountIndex_Simple = CType(cacheManager.GetData("dtPLAccountIndex"), DataTable)
            If SupplierAccountIndex_Simple.Rows.Count = 0 Then
                cacheManager.Flush()
            End If
        Else
            Dim ws As gartara.IOperations = ChannelFactoryOp.CreateChannel()
            SupplierAccountIndex_Simple = ws.SupplierListLoad("stripped", 0, True, My.Settings.UserID, m_UserS)
            CType(ws, IChannel).Close()
            cacheManager.Add("dtPLAccountIndex", SupplierAccountIndex_Simple)
        End If

    End Function
    Public Shared Sub clearSupplierAccountIndexCache()
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")
        If cacheManager.Contains("dtPLAccountIndex") Then
            cacheManager.Remove("dtPLAccountIndex")
        End If
    End Sub

    ''' <summary>
    ''' Takes the first table of the admin attributes DataSet. GLTransactionTypes and
    ''' BankTransactionTypes read the second table of the same call, but each caches its own result,
    ''' so each makes its own service call the first time.
    ''' </summary>
    Public Shared Function GLAccountTypes() As DataTable
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")
        If cacheManager.Contains("dtGLAccountTypes") Then
            GLAccountTypes = CType(cacheManager.GetData("dtGLAccountTypes"), DataTable)
            If GLAccountTypes.Rows.Count = 0 Then
                cacheManager.Flush()
            End If
        Else
            Dim ws As gartara.IAccounts = ChannelFactoryA.CreateChannel()
            GLAccountTypes = ws.AdminAttributesLoad(My.Settings.UserID, m_UserS).Tables(0)
            cacheManager.Add("dtGLAccountTypes", GLAccountTypes)
            CType(ws, IChannel).Close()
        End If
        Exit Function

    End Function
    Public Shared Function GLTransactionTypes() As DataTable
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")
        If cacheManager.Contains("dtGLTransactionTypes") Then
            GLTransactionTypes = CType(cacheManager.GetData("dtGLTransactionTypes"), DataTable)
            If GLTransactionTypes.Rows.Count = 0 Then
                cacheManager.Flush()
            End If
        Else
            Dim ws As gartara.IAccounts = ChannelFactoryA.CreateChannel()
            ' Caches the second table unfiltered; BankTransactionTypes filters the same table.
            GLTransactionTypes = ws.AdminAttributesLoad(My.Settings.UserID, m_UserS).Tables(1)
            cacheManager.Add("dtGLTransactionTypes", GLTransactionTypes)
            CType(ws, IChannel).Close()
        End If
        Exit Function

    End Function
    Public Shared Function BankTransactionTypes() As DataTable
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")
        If cacheManager.Contains("dtBankTransactionTypes") Then
            BankTransactionTypes = CType(cacheManager.GetData("dtBankTransactionTypes"), DataTable)
            If BankTransactionTypes.Rows.Count = 0 Then
                cacheManager.Flush()
            End If
        Else
            Dim ws As gartara.IAccounts = ChannelFactoryA.CreateChannel()
            Dim dtAllTypes As DataTable = ws.AdminAttributesLoad(My.Settings.UserID, m_UserS).Tables(1)
            CType(ws, IChannel).Close()
            ' Keeps only rows whose CanDelete column equals 1. CopyToDataTable throws
            ' InvalidOperationException when no row matches, so in that case nothing is cached and
            ' the exception reaches the caller.
            BankTransactionTypes = dtAllTypes.Select("CanDelete=1").CopyToDataTable
            cacheManager.Add("dtBankTransactionTypes", BankTransactionTypes)
        End If
        Exit Function

    End Function
    ''' <summary>
    ''' Removes only the entry stored under this key; other entries in the "Attributes" cache stay.
    ''' </summary>
    Public Shared Sub flushBankPrepaymentDefaults()
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")
        cacheManager.Remove("dsGLAccountTypes")
    End Sub
#End Region

#Region "ITEMS"
    ''' <summary>
    ''' Not cached in memory: every call hits the service and rewrites the file. With
    ''' CountAssociations True the file name gets a "c" suffix, for example
    ''' "inv_attributes_editablec.xml", so the two variants are kept in separate files.
    ''' </summary>
    Public Shared Function getItemAttributesEditableDB(Optional ByVal CountAssociations As Boolean = False) As DataSet
        Dim suffix As String = ""
        If CountAssociations = True Then
            suffix = "c"
        End If
        Dim ws As gartara.ICompany = ChannelFactoryC.CreateChannel()
        getItemAttributesEditableDB = ws.loadInventoryAttributesEditable(CountAssociations)
        ' WriteSchema stores the column types alongside the data, so the file can be read back
        ' into a typed DataSet. The channel is closed before the file is written, so a failed
        ' write does not leave it open.
        CType(ws, IChannel).Close()
        getItemAttributesEditableDB.WriteXml(filepaths.LocalUserProgramData & "\inv_attributes_editable" & suffix & ".xml", XmlWriteMode.WriteSchema)
        Exit Function

    End Function
    ''' <summary>
    ''' Always fetches from the service and overwrites "inv_attributes_noneditable.xml" with the
    ''' schema included.
    ''' </summary>
    Public Shared Function getItemAttributesNonEditableDB() As DataSet
        Dim ws As gartara.ICompany = ChannelFactoryC.CreateChannel()
        getItemAttributesNonEditableDB = ws.loadInventoryAttributesNonEditable.Copy
        CType(ws, IChannel).Close()
        getItemAttributesNonEditableDB.WriteXml(filepaths.LocalUserProgramData & "\inv_attributes_noneditable.xml", XmlWriteMode.WriteSchema)
        Exit Function

    End Function
#End Region

    ''' <summary>
    ''' Always fetches from the service and overwrites "app_labels.xml" with the schema included.
    ''' </summary>
    Public Shared Function getAppLabelsDB() As DataSet
        getAppLabelsDB = New DataSet
        Dim ws As gartara.ICompany = ChannelFactoryC.CreateChannel()
        getAppLabelsDB = ws.AppLabelsLoad(My.Settings.UserID, m_UserS)
        CType(ws, IChannel).Close()
        getAppLabelsDB.WriteXml(filepaths.LocalUserProgramData & "\app_labels.xml", XmlWriteMode.WriteSchema)
    End Function

    ''' <summary>
    ''' Fetches the category rows from the first table of the branch load for ID 0, then orders them
    ''' as a depth-first tree with indented display text before caching them.
    ''' </summary>
    Public Shared Function ItemCategoryAsIndentedTreeStructure() As DataTable
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")

        If cacheManager.Contains("dtCategoryTVasString") Then
            ItemCategoryAsIndentedTreeStructure = CType(cacheManager.GetData("dtCategoryTVasString"), DataTable)
            If ItemCategoryAsIndentedTreeStructure.Rows.Count = 0 Then
                cacheManager.Flush()
            End If
        Else
            Dim ws As gartara.IOperations = ChannelFactoryOp.CreateChannel()
            ItemCategoryAsIndentedTreeStructure = ws.CategoryBranchLoad(0, My.Settings.UserID, m_UserS).Tables(0)
            CType(ws, IChannel).Close()
            'now expand the tree
            ItemCategoryAsIndentedTreeStructure = expandTree(ItemCategoryAsIndentedTreeStructure)
            cacheManager.Add("dtCategoryTVasString", ItemCategoryAsIndentedTreeStructure)
        End If

    End Function
    ''' <summary>
    ''' Same as the item category tree, using the equipment category structure from the company
    ''' service and its own cache key.
    ''' </summary>
    Public Shared Function EquipmentCategoryAsIndentedTreeStructure() As DataTable
        Dim cacheManager As CacheManager = CacheFactory.GetCacheManager("Attributes")

        If cacheManager.Contains("dtEQCategoryTVasString") Then
            EquipmentCategoryAsIndentedTreeStructure = CType(cacheManager.GetData("dtEQCategoryTVasString"), DataTable)
            If EquipmentCategoryAsIndentedTreeStructure.Rows.Count = 0 Then
                cacheManager.Flush()
            End If
        Else
            Dim ws As gartara.ICompany = ChannelFactoryC.CreateChannel()
            EquipmentCategoryAsIndentedTreeStructure = ws.PlantEquipCategoryStructure(My.Settings.UserID, m_UserS).Copy
            CType(ws, IChannel).Close()
            'now expand the tree
            EquipmentCategoryAsIndentedTreeStructure = expandTree(EquipmentCategoryAsIndentedTreeStructure)
            cacheManager.Add("dtEQCategoryTVasString", EquipmentCategoryAsIndentedTreeStructure)
        End If

    End Function
    ''' <summary>
    ''' Adds a Depth column to the incoming table and copies its schema into an empty result table.
    ''' Each row whose ParentCategoryID is 0 is added at depth 0, and its descendants follow
    ''' directly after it. Rows that cannot be reached from such a row do not appear in the result.
    ''' </summary>
    Private Shared Function expandTree(ByVal dtCategory As DataTable) As DataTable
        dtCategory.Columns.Add("Depth", GetType(Int32))
        Dim dtTree As New DataTable
        ' Clone is taken after Depth is added, so the result table has that column too.
        dtTree = dtCategory.Clone

        Dim dr As DataRow
        For Each dr In dtCategory.Rows
            If dr("ParentCategoryID") = 0 Then ' we are assuming that root node has categoryID = 0
                ' Depth is set on the source row before ImportRow, so the imported copy carries
                ' the value.
                dr("Depth") = 0
                dtTree.ImportRow(dr)
                expandOnNode(dtTree, dtCategory, dr.Item("CategoryID"), 1)
            End If
        Next

        Dim SubCatSymbol As String = "-"
        Dim Indent As String
        Dim I As Integer
        ' Display holds the category name prefixed with one "-" for each depth level. For example,
        ' "Bolts" at depth 2 becomes "--Bolts", and a top-level row keeps its bare name.
        dtTree.Columns.Add("Display", GetType(String))
        For I = 0 To dtTree.Rows.Count - 1
            Indent = dtTree.Rows.Item(I).Item("Category")
            Dim J As Object
            ' With Depth 0 the loop does not run, so the name is used unchanged.
            For J = 1 To dtTree.Rows.Item(I).Item("Depth")
                Indent = Indent.Insert(0, SubCatSymbol)
            Next
            dtTree.Rows.Item(I).Item("Display") = Indent
        Next

        expandTree = dtTree

    End Function
    ''' <summary>
    ''' Walks the full source table for each node and imports every child in source-table order.
    ''' Each child is expanded recursively right after it is imported, so the result is a pre-order
    ''' listing: a parent, then its whole subtree, then its next sibling.
    ''' </summary>
    Private Shared Sub expandOnNode(ByRef dtTree As DataTable, ByRef dtCategory As DataTable, ByVal CategoryID As Integer, ByVal depth As Integer)
        Dim dr As DataRow
        For Each dr In dtCategory.Rows
            ' A row's depth is one more than its parent's; for example, children of a top-level
            ' row get depth 1 and their children get depth 2.
            If dr("ParentCategoryID") = CategoryID Then
                dr("Depth") = depth
                dtTree.ImportRow(dr)
                expandOnNode(dtTree, dtCategory, dr.Item("CategoryID"), depth + 1)
            End If
        Next
    End Sub

End Class
