Imports System.Data
Imports Xunit
Imports valrevio
Imports gartara.ReportEnums

' The addresses an account page (customer, supplier or the company) shows: the address of the
' asked type is found in the account's address table and written out as its text.
Public Class AccountAddressTests

    Private Shared Function addressTable() As DataTable
        ' The columns address_load returns.
        Dim dt As New DataTable
        For Each c In {"Contact", "Name", "Street", "Line2", "Line3", "PostCode", "Country", "telNo", "eMail"}
            dt.Columns.Add(c, GetType(String))
        Next
        dt.Columns.Add("AddressID", GetType(Integer))
        dt.Columns.Add("TypeID", GetType(Integer))
        dt.Columns.Add("UseName", GetType(Boolean))
        dt.Columns.Add("IsDefault", GetType(Boolean))
        ' Row 11 is the default Contact address with an empty Line2, and row 12 a Ship address
        ' with a Name but an empty Contact, Line3, Country, phone and email, so the expected texts
        ' show which empty fields drop out.
        dt.Rows.Add("Ann Lee", "", "1 Mill Road", "", "Leeds", "LS1 4AB", "UK", "0113 496 0000", "ann@example.com", 11, CInt(AddressTypes.Contact), False, True)
        dt.Rows.Add("", "Depot North", "Unit 7", "Dock Lane", "", "HU1 2CD", "", "", "", 12, CInt(AddressTypes.Ship), True, True)
        Return dt
    End Function

    <Fact>
    Public Sub InvoiceAddressCarriesTheAccountNameAndShipAddressItsOwn()
        Dim dt = addressTable()
        Dim index As Integer
        ' The expected layout is contact, the account name passed in, street, then Line3 and post
        ' code two spaces apart, country, a blank line, and labelled phone and email; the empty
        ' Line2 gives no line.
        Assert.Equal(String.Join(vbCrLf, {"Ann Lee", "Acme Ltd", "1 Mill Road", "Leeds  LS1 4AB", "UK", "", "telno: 0113 496 0000", "email: ann@example.com"}),
                     Addresses.ReadType(dt, "Acme Ltd", False, index, AddressTypes.Contact).Replace(Environment.NewLine, vbCrLf))
        ' index returns the row position of the match, here the first row.
        Assert.Equal(0, index)
        Assert.Equal(String.Join(vbCrLf, {"Depot North", "Unit 7", "Dock Lane", "HU1 2CD"}),
                     Addresses.ReadType(dt, "Acme Ltd", True, index, AddressTypes.Ship).Replace(Environment.NewLine, vbCrLf))
        ' getIndex2 finds the row by AddressID: 12 is the second row.
        Assert.Equal(1, Addresses.getIndex2(dt, 12))
    End Sub

    <Fact>
    Public Sub MissingAddressTypeSaysSoUnderTheAccountName()
        Dim index As Integer
        Dim text = Addresses.ReadType(addressTable(), "Acme Ltd", False, index, AddressTypes.SalesRep)
        Assert.Equal(-1, index)
        Assert.Equal("Acme Ltd" & Environment.NewLine & pelrirex.Strings1.AddressNotfound & Environment.NewLine, text)
    End Sub
End Class
