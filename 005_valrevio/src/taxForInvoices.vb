' Computes sales tax for one tax location and keeps one accumulated row per tax code. initialSetup
' must run first to load a DataSet: table 0 holds the location code and name, table 1 the
' location's tax codes in applying order, and table 2 per-item tax codes searched by ItemNumber.
' Each setTaxes method clears the per-code table and adds item-specific taxes where relevant. It
' then applies the location codes to the remaining taxable amount and returns the total tax.
' getTotalTax, taxableCodesAsString and getJournalTable then read those same rows, so they reflect
' only the latest setTaxes call.
Option Compare Text
Public Class taxForInvoices
    ''' <summary>
    ''' One row per TaxCodeID holding summed Tax and Taxable; rows are merged by addTaxCode and read
    ''' by the total, string and journal methods.
    ''' </summary>
    Public dtCodesSetUp As DataTable = New DataTable
    ''' <summary>
    ''' Location code ID set by initialSetup and stamped on every row addTaxCode creates.
    ''' </summary>
    Dim m_taxLocationCodeID As Integer
    Public taxLocationName As String
    Public taxLocationCode As String
    ''' <summary>
    ''' Starts as an empty DataSet. Before initialSetup, loadTaxCodeDatatable adds nothing, and
    ''' setTaxesInvoiceLines fails into its catch and returns 0.
    ''' </summary>
    Public dsTaxIndex As DataSet = New DataSet

    Sub New()
        tableSchema()
    End Sub

    Private Sub tableSchema()
        dtCodesSetUp.Columns.Clear()
        dtCodesSetUp.Columns.Add("LocationCodeID", GetType(Integer))
        dtCodesSetUp.Columns.Add("TaxShipping", GetType(Boolean))
        dtCodesSetUp.Columns.Add("Accum", GetType(Boolean))
        dtCodesSetUp.Columns.Add("TaxCodeID", GetType(Integer))
        dtCodesSetUp.Columns.Add("TaxCode", GetType(String))
        dtCodesSetUp.Columns.Add("TaxRate", GetType(Decimal))
        dtCodesSetUp.Columns.Add("Tax", GetType(Decimal))
        dtCodesSetUp.Columns.Add("Taxable", GetType(Decimal))
        dtCodesSetUp.Columns.Add("CurrencySymbol", GetType(String))

    End Sub

    Private Sub addTaxCode(ByVal LocationCodeID As Integer, ByVal taxCodeID As Integer, ByVal TaxCode As String, ByVal taxRate As Decimal, ByVal taxShipping As Boolean, ByVal accum As Boolean, ByVal tax As Decimal, ByVal taxable As Decimal, ByVal currencySymbol As String)
        ' CodesTableLookup doubles as the merge step: when the code already has a row it adds tax
        ' and taxable into it. Only a code not yet present gets a new row, so each TaxCodeID
        ' appears once.
        If CodesTableLookup(taxCodeID, tax, taxable) < 0 Then
            Dim dr As DataRow = dtCodesSetUp.NewRow
            dr("LocationCodeID") = LocationCodeID
            dr("Accum") = accum
            dr("TaxShipping") = taxShipping
            dr("TaxCodeID") = taxCodeID
            dr("TaxRate") = taxRate
            dr("Tax") = tax
            dr("TaxCode") = TaxCode
            dr("CurrencySymbol") = currencySymbol
            dr("Taxable") = taxable
            dtCodesSetUp.Rows.Add(dr)
        End If
    End Sub

    Private Function CodesTableLookup(ByVal taxcodeID As Integer, ByVal tax As Decimal, ByVal taxable As Decimal) As Integer
        For i = 0 To dtCodesSetUp.Rows.Count - 1
            ' Stops at the first matching row and returns 1 after adding the amounts; -1 means no
            ' row exists and nothing changed.
            If dtCodesSetUp.Rows(i)("TaxCodeID") = taxcodeID Then
                dtCodesSetUp.Rows(i)("Tax") += tax
                dtCodesSetUp.Rows(i)("Taxable") += taxable
                Return 1
            End If
        Next
        Return -1
    End Function

    Private Function loadTaxCodeDatatable(ByVal taxable As Decimal, ByVal Shipping As Decimal, ByVal currencySymbol As String) As Decimal
        Dim i As Integer
        Dim thisTaxable As Decimal
        Dim netTaxable As Decimal
        Dim taxQty As Decimal
        Try
            If dsTaxIndex.Tables.Count > 0 Then
                ' Codes are applied in table 1 order, and taxQty carries the tax computed so far,
                ' so an Accum code also taxes earlier taxes. With taxable 100 and shipping 10, a
                ' 5% TaxShipping code taxes 110 and gives 5.50. A following 10% Accum code then
                ' taxes 100 + 5.50 and gives 10.55. Each tax and its base are merged into the
                ' per-code rows.
                For i = 0 To dsTaxIndex.Tables(1).Rows.Count - 1
                    thisTaxable = taxable
                    If dsTaxIndex.Tables(1).Rows(i)("TaxShipping") Then
                        thisTaxable += Shipping
                    End If
                    If dsTaxIndex.Tables(1).Rows(i)("Accum") Then
                        thisTaxable += taxQty
                    End If
                    netTaxable = thisTaxable
                    thisTaxable = thisTaxable * (CDec(dsTaxIndex.Tables(1).Rows(i)("TaxRate")) / 100)
                    taxQty += thisTaxable
                    addTaxCode(m_taxLocationCodeID, dsTaxIndex.Tables(1).Rows(i)("TaxCodeID"), dsTaxIndex.Tables(1).Rows(i)("TaxCode"), dsTaxIndex.Tables(1).Rows(i)("TaxRate"), dsTaxIndex.Tables(1).Rows(i)("TaxShipping"), dsTaxIndex.Tables(1).Rows(i)("Accum"), thisTaxable, netTaxable, currencySymbol)
                Next
            End If
        Catch ex As Exception
            Dim errMsg As String = "Tax Calculation , Error  - unable to calculate taxes"
            ErrorLog.WriteMsg(errMsg, ex, False)
        End Try
        ' Errors are logged and swallowed. The result sums every row in dtCodesSetUp, including
        ' item-specific taxes added before this call, not only the location taxes computed here.
        Return getTotalTax()
    End Function

    ''' <summary>
    ''' Repeats the compounding calculation without shipping and subtracts each code's tax and base
    ''' from an existing row. A code with no row yet is not added, so only codes already placed by
    ''' item-specific lines are reduced.
    ''' </summary>
    Private Function SalesVoucherTax(ByVal taxable As Decimal, ByVal currencySymbol As String) As Decimal
        Dim i As Integer
        Dim thisTaxable As Decimal
        Dim netTaxable As Decimal
        Dim taxQty As Decimal

        Try
            If dsTaxIndex.Tables.Count > 0 Then
                For i = 0 To dsTaxIndex.Tables(1).Rows.Count - 1
                    thisTaxable = taxable
                    If dsTaxIndex.Tables(1).Rows(i)("Accum") Then
                        thisTaxable += taxQty
                    End If
                    netTaxable = thisTaxable
                    thisTaxable = thisTaxable * (CDec(dsTaxIndex.Tables(1).Rows(i)("TaxRate")) / 100)
                    taxQty += thisTaxable
                    CodesTableLookup(dsTaxIndex.Tables(1).Rows(i)("TaxCodeID"), -thisTaxable, -netTaxable)
                Next
            End If
        Catch ex As Exception
            Dim errMsg As String = "Tax Calculation , Error  - unable to calculate taxes"
            ErrorLog.WriteMsg(errMsg, ex, False)
        End Try
        Return getTotalTax()
    End Function

    Public Sub initialSetup(ByVal taxLocationCodeID As Integer)
        m_taxLocationCodeID = taxLocationCodeID
        Try
            ' If this call throws, the error is logged and dsTaxIndex keeps its previous contents.
            dsTaxIndex = AttributeCache.TaxLocationForCalculations(taxLocationCodeID)
            If dsTaxIndex.Tables.Count > 1 Then
                If dsTaxIndex.Tables(0).Rows.Count > 0 Then
                    ' Code and name come from the first two columns of table 0's first row. With
                    ' fewer than two tables or no rows, both become Strings1.None().
                    taxLocationCode = dsTaxIndex.Tables(0).Rows(0)(0)
                    taxLocationName = dsTaxIndex.Tables(0).Rows(0)(1)
                Else
                    taxLocationName = pelrirex.Strings1.None()
                    taxLocationCode = pelrirex.Strings1.None()
                End If
            Else
                taxLocationName = pelrirex.Strings1.None()
                taxLocationCode = pelrirex.Strings1.None()
            End If
        Catch ex As Exception
            Dim errMsg As String = "Tax Calculation , Error  - unable to read tax locations "
            ErrorLog.WriteMsg(errMsg, ex, False)
        End Try
    End Sub

    Public Function getTotalTax() As Decimal
        Dim tax As Decimal
        ' Sums the Tax column of the accumulated rows; with no rows the result is 0.
        For i = 0 To dtCodesSetUp.Rows.Count - 1
            tax += dtCodesSetUp.Rows(i)("Tax")
        Next
        Return tax
    End Function

    Public Function setTaxesInvoiceLines(ByRef m_dtLines As DataTable, ByVal ShippingCharge As Decimal, ByVal SalesVoucher As Decimal, ByVal currencySymbol As String) As Decimal
        Dim discountsT As Decimal
        Dim taxableT As Decimal
        Dim DiscountVal As Decimal
        Dim taxable As Decimal
        Dim tax As Decimal
        Dim taxcodeIndex As Integer
        ' Results from earlier calls are cleared first, so an empty lines table returns 0 and
        ' leaves no tax rows behind.
        dtCodesSetUp.Clear()

        If m_dtLines.Rows.Count = 0 Then
            Return 0
        End If
        If Not m_dtLines.Columns.Contains("ItemTaxCodeID") Then
            ' m_dtLines is changed in place: it gains ItemTaxCodeID, hidden so TableToString skips
            ' it, and TaxCode, and every line gets labelled.
            m_dtLines.Columns.Add("ItemTaxCodeID", GetType(Integer))
        End If

        If Not m_dtLines.Columns.Contains("TaxCode") Then
            m_dtLines.Columns.Add("TaxCode", GetType(String))
        End If

        Dim DiscExists As Boolean = m_dtLines.Columns.Contains("ItemDiscount")
        Dim qtyField As String
        m_dtLines.Columns("ItemTaxCodeID").ColumnMapping = MappingType.Hidden
        qtyField = ""
        ' POQuantity wins when both quantity columns exist. With neither, reading the empty column
        ' name throws and the catch returns 0.
        If m_dtLines.Columns.Contains("Quantity") = True Then
            qtyField = "Quantity"
        End If
        If m_dtLines.Columns.Contains("POQuantity") = True Then
            qtyField = "POQuantity"
        End If
        Try
            Dim dvTaxItem As DataView
            dvTaxItem = New DataView(dsTaxIndex.Tables(2))
            ' Find needs the view sorted on the key it searches, here ItemNumber.
            dvTaxItem.Sort = "ItemNumber"
            For i = 0 To m_dtLines.Rows.Count - 1
                If IsDBNull(m_dtLines.Rows(i)("ItemTaxCodeID")) Then
                    m_dtLines.Rows(i)("ItemTaxCodeID") = 0
                End If
                tax = Nothing
                ' Resetting these per line stops a table without a discount column from reusing
                ' the previous line's discount.
                DiscountVal = Nothing
                taxcodeIndex = dvTaxItem.Find(m_dtLines.Rows(i)("ItemNumber"))
                If taxcodeIndex >= 0 Then
                    m_dtLines.Rows(i)("ItemTaxCodeID") = dvTaxItem(taxcodeIndex)("TaxCodeID")
                    m_dtLines.Rows(i)("TaxCode") = dvTaxItem(taxcodeIndex)("TaxCode")
                    If DiscExists = True Then
                        ' ItemDiscount is a percentage of the line value. Price 20, quantity 3 and
                        ' discount 10 give 20 × 10 × 3 / 100 = 6, so taxable is 60 − 6 = 54, and a
                        ' 15% item code adds 8.10 tax under that code.
                        DiscountVal = m_dtLines.Rows(i)("UnitPrice") * m_dtLines.Rows(i)("ItemDiscount") * (CDec(m_dtLines.Rows(i)(qtyField)) / 100)
                    End If
                    taxable = (m_dtLines.Rows(i)("UnitPrice") * m_dtLines.Rows(i)(qtyField)) - DiscountVal
                    tax = taxable * (CDec(dvTaxItem(taxcodeIndex)("TaxRate")) / 100)
                    addTaxCode(m_taxLocationCodeID, m_dtLines.Rows(i)("ItemTaxCodeID"), dvTaxItem(taxcodeIndex)("TaxCode"), dvTaxItem(taxcodeIndex)("TaxRate"), False, False, tax, taxable, currencySymbol)
                Else
                    ' Lines without an item-specific code are marked 0 so the second pass taxes
                    ' them with the location codes.
                    m_dtLines.Rows(i)("ItemTaxCodeID") = 0
                End If
            Next
            ' This pass totals gross value and discounts of the code-0 lines only. It labels each
            ' with the location's first tax code, or "n.a." when the location has none.
            For i = 0 To m_dtLines.Rows.Count - 1
                If m_dtLines.Rows(i)("ItemTaxCodeID") = 0 Then
                    If DiscExists = True Then
                        discountsT += (m_dtLines.Rows(i)("UnitPrice") * m_dtLines.Rows(i)("ItemDiscount") * (CDec(m_dtLines.Rows(i)(qtyField)) / 100))
                    End If
                    taxableT += m_dtLines.Rows(i)("UnitPrice") * m_dtLines.Rows(i)(qtyField)
                    If dsTaxIndex.Tables(1).Rows.Count > 0 Then
                        m_dtLines.Rows(i)("TaxCode") = dsTaxIndex.Tables(1).Rows(0)("TaxCode")
                    Else
                        m_dtLines.Rows(i)("TaxCode") = "n.a."
                    End If
                End If
            Next

            'SalesVoucher discounts handed over direct to the discounts varaible- Sales voucher considere to be total tax deductible discount
            If SalesVoucher > 0 Then
                ' The return value is discarded. The voucher reduces existing item-code rows here
                ' and is also subtracted from the location base below.
                SalesVoucherTax(SalesVoucher, currencySymbol)
            End If

        Catch ex As Exception
            Dim errMsg As String = "Tax Calculation , Error  - unable to calculate taxes"
            ErrorLog.WriteMsg(errMsg, ex, False)
            Return 0
        End Try

        ' Net base for the location codes: gross 500, discounts 20 and voucher 30 leave 450, which
        ' loadTaxCodeDatatable taxes together with the shipping charge.
        taxableT = taxableT - discountsT - SalesVoucher
        Return loadTaxCodeDatatable(taxableT, ShippingCharge, currencySymbol)

    End Function

    ''' <summary>
    ''' Sums the Value column of every line as the taxable base; ledger lines get no shipping and no
    ''' item-specific codes.
    ''' </summary>
    Public Function setTaxesGeneralLedgerLines(ByVal m_dtLines As DataTable, ByVal currencySymbol As String) As Decimal
        dtCodesSetUp.Clear()
        Dim taxableT As Decimal
        For i = 0 To m_dtLines.Rows.Count - 1
            taxableT += m_dtLines.Rows(i)("Value")
        Next
        Return loadTaxCodeDatatable(taxableT, 0, currencySymbol)
    End Function

    ''' <summary>
    ''' Taxes a single net amount plus shipping through the location codes only.
    ''' </summary>
    Public Function setTaxesNetValue(ByVal Net As Decimal, ByVal Shipping As Decimal, ByVal currencySymbol As String) As Decimal
        Dim taxableT As Decimal
        dtCodesSetUp.Clear()
        taxableT = Net
        Return loadTaxCodeDatatable(taxableT, Shipping, currencySymbol)
    End Function

    ''' <summary>
    ''' Builds one segment per code, such as "T1 15.00%  $8.10  ", with rate and tax at two decimals
    ''' and the row's currency symbol, all concatenated.
    ''' </summary>
    Public Function taxableCodesAsString() As String
        Dim i As Integer
        Dim the_string As String = ""
        Dim tax As Decimal
        For i = 0 To dtCodesSetUp.Rows.Count - 1
            the_string += dtCodesSetUp.Rows(i)("TaxCode") + " " + Convert.ToDecimal(dtCodesSetUp.Rows(i)("TaxRate")).ToString("N2") + "%  " + dtCodesSetUp.Rows(i)("CurrencySymbol")
            tax = Convert.ToDecimal(dtCodesSetUp.Rows(i)("Tax"))
            the_string += tax.ToString("N2") + "  "
        Next

        Return the_string

    End Function

    ''' <summary>
    ''' Returns an empty ten-column table named taxjrn. MinimumCapacity only reserves room for as
    ''' many rows as there are accumulated codes.
    ''' </summary>
    Public Function getTaxJrnTableSchema() As DataTable
        Dim dtTax As DataTable = New DataTable
        dtTax.MinimumCapacity = dtCodesSetUp.Rows.Count
        dtTax.TableName = "taxjrn"
        dtTax.Columns.Add("LocationCodeID", GetType(Integer))
        dtTax.Columns.Add("TaxCodeID", GetType(Integer))
        dtTax.Columns.Add("TaxRate", GetType(Decimal))
        dtTax.Columns.Add("Taxable", GetType(Decimal))
        dtTax.Columns.Add("Tax", GetType(Decimal))
        dtTax.Columns.Add("SourceID", GetType(Integer))
        dtTax.Columns.Add("InvoiceID", GetType(Integer))
        dtTax.Columns.Add("ConversionRate", GetType(Decimal))
        dtTax.Columns.Add("CurrencyID", GetType(Integer))
        dtTax.Columns.Add("isBase", GetType(Boolean))
        Return dtTax
    End Function

    Public Function getJournalTable(ByVal SourceID As Integer, ByVal CurrencyID As Integer, ByVal ConversionRate As Decimal, ByVal isBaseCurrency As Boolean) As DataTable

        ' Adds one journal row for each accumulated code whose rate FunctionsGL.recordTaxable
        ' accepts. InvoiceID is left 0, and the currency details come from the caller.
        Dim dt As DataTable = getTaxJrnTableSchema.Clone
        Dim dr As DataRow
        For i = 0 To dtCodesSetUp.Rows.Count - 1
            If FunctionsGL.recordTaxable(dtCodesSetUp.Rows(i)("TaxRate")) = True Then
                dr = dt.NewRow
                dr("Taxable") = dtCodesSetUp.Rows(i)("Taxable")
                dr("Tax") = dtCodesSetUp.Rows(i)("Tax")
                dr("TaxCodeID") = dtCodesSetUp.Rows(i)("TaxCodeID")
                dr("LocationCodeID") = dtCodesSetUp.Rows(i)("LocationCodeID")
                dr("SourceID") = SourceID
                ' Stored as a fraction, so a rate of 15 becomes 0.15.
                dr("TaxRate") = CDec(dtCodesSetUp.Rows(i)("TaxRate")) / 100
                dr("InvoiceID") = 0
                dr("ConversionRate") = ConversionRate
                dr("CurrencyID") = CurrencyID
                dr("isBase") = isBaseCurrency
                dt.Rows.Add(dr)
            End If
        Next
        ' AcceptChanges hands the rows to the caller in the Unchanged state.
        dt.AcceptChanges()
        Return dt
    End Function
End Class
