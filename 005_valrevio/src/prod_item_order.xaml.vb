Imports System.Data.SqlClient
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports Obmevel
Imports Obmevel.Utils
Imports Neodynamic.WinControls.BarcodeProfessional
Imports Obmevel.PDF
Imports System.Drawing.Printing
Imports System.Printing
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps.Serialization
Imports ReachFramework
Imports System.Drawing
Imports System.Windows.Forms
Imports pelrirex.strings
Imports Microsoft.WindowsAPICodePack
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports ServiceStack
Imports ServiceStack.Redis
Imports ServiceStack.Messaging
Imports Microsoft.SqlServer.Management.Sdk.Sfc
Imports valrevio.dm_run
Imports valrevio.WCFService
Imports AutocompleteMenuNS
Imports valrevio.paramo_functions



Partial Public Class ProdItemOrderPage
    Inherits System.Windows.Controls.Page
    Implements System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector




End Class
