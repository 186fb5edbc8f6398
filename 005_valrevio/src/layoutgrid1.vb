''' <summary>
''' The root panel of AccountBalancePage.xaml: a Grid whose first row (the account header) takes its
''' height and whose second row (the tabs, spanning both columns) fills the rest.
''' </summary>
Public Class layoutgrid1
    Inherits Grid

    Public Sub New()
        RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        RowDefinitions.Add(New RowDefinition)
        ColumnDefinitions.Add(New ColumnDefinition)
        ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
    End Sub
End Class
