' Validates imported contract price rows held in dtContracts and saves them, and tidies up when
' the page unloads. validateImports fills defaults in each row, checks its item number and, for
' the SL ledger, its contract number through service calls, and records problems as column errors
' rather than throwing. btnImportSave_Click depends on that: it runs validation and only sends the
' table to the service once no row errors remain. On unload the page saves search history, may
' drop a cached account index, stores filter selections in the registry and detaches its
' navigation handler. Option Compare Text makes every string = and <> here case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports pelrirex
Imports mireto.cellRef
Imports gartara
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports valrevio.globals1
Imports valrevio.functions1
Imports mireto
Imports Microsoft.Practices.EnterpriseLibrary
Imports Microsoft.Practices.EnterpriseLibrary.Caching
Imports Microsoft.Practices.EnterpriseLibrary.Common

Partial Public Class AccountPage
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Returns False only when an exception is caught. Bad rows still give True, so callers must
    ''' check dtContracts.HasErrors. With importRecords True, the unit and description are copied
    ''' from the item header; with False, the row's own values are kept.
    ''' </summary>
    Private Function validateImports(importRecords As Boolean) As Boolean
        Dim x As IOperations = Nothing
        Try
            x = ChannelFactoryOp.CreateChannel
            Dim dt As New DataTable
            For Each datarow As DataRow In dtContracts.Rows
                ' Clears errors first so each run flags only the current problems.
                datarow.ClearErrors()
                datarow.Item("TransactionID") = -1
                If IsDBNull(datarow.Item("ContractNo")) Then
                    datarow.Item("ContractNo") = ""
                End If
                If IsDBNull(datarow.Item("ItemNumber")) Then
                    datarow.Item("ItemNumber") = ""
                End If
                If IsDBNull(datarow.Item("Description")) Then
                    datarow.Item("Description") = ""
                End If
                ' Null quantities and lead times default to "1" and "2".
                If IsDBNull(datarow.Item("MinQuantity")) Then
                    datarow.Item("MinQuantity") = "1"
                End If
                If IsDBNull(datarow.Item("LeadTime")) Then
                    datarow.Item("LeadTime") = "2"
                End If
                If IsDBNull(datarow.Item("uomID")) Then
                    datarow.Item("uomID") = 0
                End If
                If IsDBNull(datarow.Item("Unit")) Then
                    datarow.Item("Unit") = ""
                End If
                datarow.Item("LastUpdated") = Now
                ' Rows for the PL ledger always get DefaultContract 0.
                If m_Ledger = "PL" Then
                    datarow.Item("DefaultContract") = 0
                End If

                'validate
                dt = x.ItemHeader(datarow.Item("ItemNumber"), False, My.Settings.UserID, m_UserS)
                ' An empty header table marks the item invalid, but the row still goes through the
                ' price and contract checks.
                If dt.Rows.Count = 0 Then
                    datarow.SetColumnError("ItemNumber", "Item not valid")
                Else
                    If importRecords Then
                        datarow.Item("uomID") = dt.Rows(0).Item("uomID")
                        datarow.Item("Unit") = dt.Rows(0).Item("Unit")
                        datarow.Item("Description") = dt.Rows(0).Item("ItemDesc")
                    End If
                End If
                Dim price As String = datarow.Item("UnitPrice").ToString.Trim
                Dim stPrice As Decimal = Decimal.Zero
                ' The parsed stPrice is discarded; only the pass or fail result is used.
                If Not verifyDecimal.valid(price, stPrice) Then
                    datarow.SetColumnError("UnitPrice", "Price must be a value")
                End If
                'validate contract
                If m_Ledger = "SL" Then
                    If datarow.Item("ContractNo") <> "" Then
                        Dim cont As String = datarow.Item("ContractNo")
                        ' Any existing server contract with this number for the account marks a
                        ' duplicate. The local table is only searched when the server finds none.
                        dt = functions1.SalesContractNoVerify(m_accountID, cont).Copy
                        If dt.Rows.Count > 0 Then
                            datarow.SetColumnError("ContractNo", "contract duplicated")
                        End If

                        If dt.Rows.Count = 0 Then
                            Dim contractNo As String = datarow.Item("ContractNo")
                            Dim lcCont = From getContract In dtContracts
                                         Where getContract.Item("ContractNo").ToString = contractNo
                                         Select New With {.ContractNo = CStr(getContract.Item("ContractNo"))}

                            ' The count includes this row itself, so more than one means another
                            ' row shares the number. For two rows with "C100", each sees a count
                            ' of 2 and both are flagged in turn.
                            If lcCont.Count > 1 Then
                                datarow.SetColumnError("ContractNo", "contract duplicated")
                            End If
                        End If
                    End If
                End If

            Next
            ' One channel serves every row and is closed after the loop. On an exception it is
            ' aborted instead.
            CType(x, IChannel).Close()
            ' Commits the defaults and header values written above as the rows' current values.
            dtContracts.AcceptChanges()
            setCatalogContent(True, True)
            setErrorStatus()
            Return True
        Catch ex As Exception
            If x IsNot Nothing Then CType(x, IChannel).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToValidate(Title), ex, False)
            Return False
        End Try
    End Function

#Region "Save as New Price Records"


    Private Sub btnImportSave_Click(sender As Object, e As RoutedEventArgs)
        Dim msg As String = MessageBox.Show("Save new price data?", Title, MessageBoxButton.OKCancel, MessageBoxImage.Question)
        If msg <> MessageBoxResult.OK Then
            'leave
            Exit Sub
        End If
        ' The empty-table check only runs after the user confirms.
        If dtContracts.Rows.Count = 0 Then
            MessageBox.Show("No new records have been imported", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        'save all imported records
        Dim x As ISales = Nothing
        Try
            ' Validates with False so the row's own unit and description values are kept at save
            ' time.
            If Not validateImports(False) Then Exit Sub
            If dtContracts.HasErrors Then
                MessageBox.Show("Errors must be cleared before saving", Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub
            End If
            Cursor = Cursors.Wait
            Dim trnID As Integer
            x = ChannelFactoryS.CreateChannel
            trnID = x.ContractsInsert(dtContracts, m_Ledger, m_accountID, My.Settings.UserID, m_UserS)
            CType(x, IChannel).Close()
            Cursor = Cursors.Arrow
            ' Only 99 and 0 change the status text. Any other return leaves the text alone and the
            ' button enabled.
            If trnID = 99 Then 'successful save
                txtRowCount.Text = Strings1.TransactionSaved
                ' Disabling the button stops the same rows being inserted twice.
                btnImportSave.IsEnabled = False
            ElseIf trnID = 0 Then
                txtRowCount.Text = StringsE.TrnFailedAtServer
            End If
        Catch ex As Exception
            Cursor = Cursors.Arrow
            If x IsNot Nothing Then CType(x, IChannel).Abort()
            ErrorLog.WriteMsg(StringsE.UnableToReadFileForImport(Title), ex, False)

        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Removes the ledger's account index from the "Attributes" cache so the old entry is no longer
    ''' served. A ledger other than SL or PL leaves the cache untouched.
    ''' </summary>
    Private Sub clearIndexCache()
        Dim lc_appCache As CacheManager = CacheFactory.GetCacheManager("Attributes")
        If m_Ledger = "SL" Then
            If lc_appCache.Contains("dtSLAccountIndex") = True Then
                lc_appCache.Remove("dtSLAccountIndex")
            End If
        ElseIf m_Ledger = "PL" Then
            If lc_appCache.Contains("dtPLAccountIndex") = True Then
                lc_appCache.Remove("dtPLAccountIndex")
            End If
        End If
    End Sub


    Private Sub Page_UnLoaded(sender As Object, e As RoutedEventArgs)
        ' The history file name combines the page Name and the ledger, so each ledger keeps its
        ' own history.
        saveSearchIndexTable(dtSearchHistory, IO.Path.Combine(filepaths.LocalUserProgramData, Name & m_Ledger & "_search.xml"))
        If m_NewAccountAdded And m_Ledger = "SL" Then
            'interplay between partners and sales
            saveSearchIndexTable(dtSearchHistory, IO.Path.Combine(filepaths.LocalUserProgramData, "Sales_Order_Entry_search.xml"))
        End If
        ' The cache is only dropped when the page recorded an update.
        If isUpdated Then clearIndexCache()
        WriteRegistryKeys()
        ' Detaches the handler so the navigation service stops calling this page after it leaves.
        RemoveHandler m_navigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub
    ''' <summary>
    ''' Saves combo selections as index strings, which is "-1" when nothing is selected, plus the
    ''' checkbox state, under the current user's Software key. Any exception is swallowed, so a
    ''' registry failure never blocks unloading.
    ''' </summary>
    Private Sub WriteRegistryKeys()
        Try
            Dim objSubKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Beltevex\" & Name & m_Ledger, True)

            If Not objSubKey Is Nothing Then
                objSubKey.SetValue("type", cmbType.SelectedIndex.ToString)
                objSubKey.SetValue("status", cmbStatus.SelectedIndex.ToString)
                objSubKey.SetValue("region", cmbRegion.SelectedIndex.ToString)
                objSubKey.SetValue("tax", cmbTaxLocation.SelectedIndex.ToString)
                objSubKey.SetValue("ship", cmbDefaultShipMethod.SelectedIndex.ToString)
                objSubKey.SetValue("month", chk6Months.IsChecked.ToString)

                objSubKey.Close()
            Else
                ' Runs when the subkey is missing and builds the key chain. CreateSubKey also
                ' opens a key that already exists.
                Dim objParent As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True)

                Dim newKeyFolder As Microsoft.Win32.RegistryKey = objParent.CreateSubKey("Beltevex")

                Dim newKeyChild As Microsoft.Win32.RegistryKey = newKeyFolder.CreateSubKey(Name & m_Ledger)

                newKeyChild.SetValue("type", cmbType.SelectedIndex.ToString)
                newKeyChild.SetValue("status", cmbStatus.SelectedIndex.ToString)
                newKeyChild.SetValue("region", cmbRegion.SelectedIndex.ToString)
                newKeyChild.SetValue("tax", cmbTaxLocation.SelectedIndex.ToString)
                newKeyChild.SetValue("ship", cmbDefaultShipMethod.SelectedIndex.ToString)
                newKeyChild.SetValue("month", chk6Months.IsChecked.ToString)
                newKeyChild.Close()
                newKeyFolder.Close()
                objParent.Close()
            End If

        Catch ex As Exception

        End Try
    End Sub

End Class
