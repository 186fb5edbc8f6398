Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows

Public Class StockLocations
    Implements IMultiValueConverter

    ''' <summary>
    ''' Expects the location first and the quantity second, joined with no separator; for example
    ''' "A1" and 3.5 give "A13.50" where the decimal mark is a period.
    ''' </summary>
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim Location As String = CStr(values(0))
        Dim Quantity As Decimal = CDec(values(1))
        Return (Location & Quantity.ToString("N2"))
    End Function
    ''' <summary>
    ''' Always throws, so this converter only supports one-way bindings.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
