Imports valrevio.cs_functions
Imports System.Drawing.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.Windows.Markup
Imports valrevio.dl_sp1
Imports valrevio.additional_functions_contr
Imports System.Printing
Imports System.Management
Imports mireto

Partial Public Class AccountBalancePage
    Inherits Windows.Controls.Page

End Class
