Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

' The value converters that the pages name as xmlns:c="clr-namespace:paramo_library.cs_layout;assembly=mireto".
' "Hi" is the number as stored, "Lo" the text shown with fewer decimals.
Namespace Global.paramo_library.cs_layout

    ''' <summary>
    ''' Shows a number, or numeric text, with NoOfDecimals decimals in the "N" format of the
    ''' binding's culture; anything else is shown as it is. Back, the text is read as a number of
    ''' the source's type, and text that is no number is refused.
    ''' </summary>
    Public MustInherit Class NumberConverter
        Implements IValueConverter

        Public Property NoOfDecimals As Integer = 2

        Protected Overridable Function Text(d As Decimal, parameter As Object, culture As CultureInfo) As String
            Return d.ToString("N" & NoOfDecimals, culture)
        End Function

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim d As Decimal
            If Not Decimal.TryParse(System.Convert.ToString(value, culture), NumberStyles.Any, culture, d) Then Return value
            Return Text(d, parameter, culture)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Dim d As Decimal
            If Not Decimal.TryParse(System.Convert.ToString(value, culture), NumberStyles.Any, culture, d) Then Return DependencyProperty.UnsetValue
            Return System.Convert.ChangeType(d, If(Nullable.GetUnderlyingType(targetType), targetType), culture)
        End Function
    End Class

    ''' <summary>The number as typed, without rounding or grouping.</summary>
    Public Class unconvertInputToDouble
        Inherits NumberConverter
        Protected Overrides Function Text(d As Decimal, parameter As Object, culture As CultureInfo) As String
            Return d.ToString(culture)
        End Function
    End Class

    Public Class convNoOfDecToHigh
        Inherits unconvertInputToDouble
    End Class

    Public Class conv_TtoHiFmt
        Inherits NumberConverter
    End Class

    Public Class convHiToLoNoOfDec2Dec
        Inherits NumberConverter
    End Class

    ''' <summary>NoOfDecimals is set on the page, 2 when not.</summary>
    Public Class convHiToLoNoofDec
        Inherits NumberConverter
    End Class

    Public Class conv_ToHighTo4Dec
        Inherits NumberConverter
        Public Sub New()
            NoOfDecimals = 4
        End Sub
    End Class

    Public Class conv_TtoHiFmt4Dec
        Inherits conv_ToHighTo4Dec
    End Class

    Public Class convLoToHiDec
        Inherits NumberConverter
        Public Sub New()
            NoOfDecimals = 0
        End Sub
    End Class

    ''' <summary>The decimals come from the ConverterParameter, 2 without one.</summary>
    Public Class conv_TtoHiFmtNoOfDec
        Inherits NumberConverter
        Protected Overrides Function Text(d As Decimal, parameter As Object, culture As CultureInfo) As String
            If parameter Is Nothing Then Return MyBase.Text(d, parameter, culture)
            Return d.ToString("N" & CInt(parameter), culture)
        End Function
    End Class

    ''' <summary>Above 1 with 2 decimals, else with 4, as conversion rates are shown.</summary>
    Public Class convHiToLoNoOfDec4Or2Dec
        Inherits NumberConverter
        Protected Overrides Function Text(d As Decimal, parameter As Object, culture As CultureInfo) As String
            If d > 1 Then Return d.ToString("N2", culture)
            Return d.ToString("N4", culture)
        End Function
    End Class

    ''' <summary>A credit without its minus sign.</summary>
    Public Class conv_TtoHi_RM_Credit
        Inherits NumberConverter
        Protected Overrides Function Text(d As Decimal, parameter As Object, culture As CultureInfo) As String
            Return MyBase.Text(Math.Abs(d), parameter, culture)
        End Function
    End Class

    ''' <summary>With optional set, zero is shown as an empty box.</summary>
    Public Class convertDoubletoString
        Inherits NumberConverter
        Public Property [optional] As Boolean
        Protected Overrides Function Text(d As Decimal, parameter As Object, culture As CultureInfo) As String
            If [optional] AndAlso d = 0 Then Return ""
            Return MyBase.Text(d, parameter, culture)
        End Function
    End Class

    ''' <summary>4 decimals unless NoOfDecimals says otherwise; with NegativeInBrackets, -5 shows as (5.0000).</summary>
    Public Class convertDbl4DecToString
        Inherits NumberConverter
        Public Property NegativeInBrackets As Boolean
        Public Sub New()
            NoOfDecimals = 4
        End Sub
        Protected Overrides Function Text(d As Decimal, parameter As Object, culture As CultureInfo) As String
            If NegativeInBrackets AndAlso d < 0 Then Return "(" & MyBase.Text(-d, parameter, culture) & ")"
            Return MyBase.Text(d, parameter, culture)
        End Function
    End Class

    Public Class convertInvertBool
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If TypeOf value Is Boolean Then Return Not CBool(value)
            Return value
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Convert(value, targetType, parameter, culture)
        End Function
    End Class

    ''' <summary>A saved search (item number) as the text of its line in the search list.</summary>
    Public Class convIntToSearchIndex
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return System.Convert.ToString(value, culture)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return value
        End Function
    End Class

End Namespace
