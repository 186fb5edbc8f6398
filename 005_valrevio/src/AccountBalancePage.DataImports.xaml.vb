Imports cs_application
Imports Neodynamic.WinControls.BarcodeProfessional
Imports valrevio.lc_currency
Imports pelrirex
Imports System.Data.SqlClient
Imports AutomaticUpdaterWPF
Imports System.ServiceModel
Imports System.Data.SqlTypes

Partial Public Class AccountBalancePage
    Inherits System.Windows.Controls.Page

End Class
