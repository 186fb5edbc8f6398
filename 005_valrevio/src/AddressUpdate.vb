' Validates an edited address as a whole rather than field by field. The rule is handed a binding
' group, takes its first bound item as a data row view, and rejects the edit when the Street
' column is empty; every other case passes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Microsoft.Win32
Imports System.Windows.Controls.DataVisualization.Charting
Imports pelrirex.paramo_res
Imports System.Data.SqlClient

Class AddressUpdate
    Inherits ValidationRule
    Public Overrides Function Validate(ByVal value As Object, ByVal cultureInfo As System.Globalization.CultureInfo) As ValidationResult
        Dim result As ValidationResult = ValidationResult.ValidResult
        Dim id As Integer
        Dim street, line_two, line_three, postcode, Country, tel, fax, contact As String
        Dim bg As BindingGroup
        ' The rule must be attached to a BindingGroup, because the value it receives is assigned
        ' straight to one.
        bg = value
        Dim item As System.Data.DataRowView = TryCast(bg.Items(0), System.Data.DataRowView)
        id = item.Row("AddressID").ToString()
        street = item.Row("Street").ToString()
        line_two = item.Row("Line2").ToString()
        line_three = item.Row("Line3").ToString()
        postcode = item.Row("PostCode").ToString()
        Country = item.Row("Country").ToString()
        tel = item.Row("TelNo").ToString()
        fax = item.Row("FaxNo").ToString()
        contact = item.Row("Contact").ToString()

        ' A DBNull street also fails here, because DBNull.ToString returns an empty string.
        If String.IsNullOrEmpty(street) = True Then
            Return New ValidationResult(False, String.Format("ContactName cannot be null or empty."))
        End If


        Return result
    End Function
End Class
