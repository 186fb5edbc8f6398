''' <summary>
''' Reads and writes application settings for mass unit, currency symbol and display date format.
''' </summary>
Public Class settings

    Public Shared Sub setMassUnit(massUnit As String)
        My.Settings.massUnit = massUnit
    End Sub
    Public Shared Sub setCurrencySymbol(CurrencySymbol As String)
        My.Settings.CurrencySymbol = CurrencySymbol
    End Sub
    ''' <summary>
    ''' Only this setter calls Save; the other two setters leave persisting to a later Save.
    ''' </summary>
    Public Shared Sub writeDisplayDateFormat(format As String)
        My.Settings.DateFormatDisplay = format
        My.Settings.Save()
    End Sub

    Public Shared Function getDisplayDateFormat() As Object
        Return My.Settings.DateFormatDisplay
    End Function
End Class
