Imports System.ServiceModel
Imports System.Data.SqlClient
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.Windows.Media.Animation
Imports Obmevel
Imports Obmevel.PDF

Imports RawPrint
Imports ReadRange
Imports ReadWriteCsv


Partial Public Class ItemDetailsPage
    Inherits System.Windows.Controls.Page

End Class
