' Manages the production item order page's load and unload, and its acknowledge-date popup. On
' load it runs a stored procedure to set the production find sort order. If a department reload is
' flagged, it also refreshes the order display. On unload it drops data bindings and stops the
' progress bar. The popup calendar fills a text box with the chosen date, treating 1/1/2001 as no
' date. OK, or a quick double-click, writes the date to the current order and optionally to its
' BOM details, then saves the line.
Option Compare Text

Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports System.Drawing
Imports System.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging
Imports System.Windows.Markup
Imports System.Windows.Documents
Imports System.Net.Mail
Imports System.ServiceModel
Imports mireto.Connection
Imports additional_functions_contr
Imports mireto.ImportExport
Imports mireto.Globals
Imports taka_utilities
Imports clipboard_printing
Imports printing_functions
Imports saving_and_validate

Partial Public Class ProdItemOrderPage
    Inherits System.Windows.Controls.Page

#Region "Controls"
#End Region

#Region "Page UI Events"
    Private Sub Page_Loaded() Handles Me.Loaded

        Try

            Using poCon As New SqlConnection(ConnectionString)
                Using poCom As New SqlCommand()
                    With poCom
                        .Connection = poCon
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "usp_setViewProductionFindSort"
                        ' An empty or null sort property falls back to sorting on the two
                        ' Landscape business data columns.
                        .Parameters.AddWithValue("@Sorting", IIf(String.IsNullOrEmpty(sSortProductionByProperty), "Landscape.BusinessData1, Landscape.BusinessData4", sSortProductionByProperty))
                    End With
                    poCon.Open()
                    poCom.ExecuteNonQuery()
                End Using
            End Using


            ' The flag is cleared before refreshing, so one reload request causes only one
            ' refresh.
            If _DepartmentReload = True Then
                _DepartmentReload = False

                'refresh the data
                showProductionItemOrder(gProductionItemOrder, gFullProductionItemOrder)

            End If


        Catch ex As Exception
            ' Any failure, whether in the sort procedure or the refresh, gives only this generic
            ' message; the exception details are not shown.
            ShowMessage("Error on page production order, please restart the application.")
        End Try


    End Sub


    Private Sub Page_UnLoaded() Handles Me.Unloaded

        ' Clearing both data contexts releases the bound order data when the user leaves the page.
        Me.prod_item_order.DataContext = Nothing
        MainListView.DataContext = Nothing

        Me.StopProgressbar()

    End Sub
#End Region


#Region "Close Page"
    Private Sub btnStores_Click(sender As Object, e As RoutedEventArgs)
        pagePPMTabSetup(gActivePage, gActivePageParent)
    End Sub


#End Region

#Region "Ack Date"

    Private Sub PopUpAckDate_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles DateTimeAck.MouseDoubleClick
        ' OK only fires if the double-click comes within the system double-click time of the
        ' stored click time. For example, 300 ms elapsed against a 500 ms setting accepts the
        ' date; a longer gap is ignored.
        If (DateTime.Now - gMouseClickTimerProd).TotalMilliseconds <= System.Windows.Forms.SystemInformation.DoubleClickTime Then
            btnPopUpOK_Click(sender, e)
        End If
    End Sub

    Private Sub DateTimeAck_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs) Handles DateTimeAck.SelectedDatesChanged
        If DateTimeAck.SelectedDate IsNot Nothing Then
            ' 1/1/2001 is the "no date" value, so it shows as blank rather than as a real date.
            If DateTimeAck.SelectedDate.Value = #1/1/2001# Then
                txtDateAck.Text = ""
            Else
                txtDateAck.Text = Format(DateTimeAck.SelectedDate, "dd-MMM-yyyy")
            End If
        End If
    End Sub

    Private Sub btnPopUpOK_Click(sender As Object, e As RoutedEventArgs) Handles btnPopUpOK.Click

        If gProductionItemOrder Is Nothing = False Then


            If gProductionBOMDetails Is Nothing = False Then
                'check if date changed on the bom too
                Dim bAckBOMsDate As Boolean = True
                ' The BOM check and prompt apply only when the BOM details carry a sales BOM item
                ' order ID.
                If gProductionBOMDetails.SalesBOMItemOrderID Is Nothing = False Then
                    ' With no real date, the popup closes and the label prompts for a date;
                    ' nothing is saved.
                    If DateTimeAck.SelectedDate Is Nothing OrElse DateTimeAck.SelectedDate.Value = #1/1/2001# Then
                        TextBlocklblAcknowledge.Text = "Acknowledge Date: Select Date"
                        PopupAckDate.IsOpen = False
                        Return
                    Else

                        ' Answering no still sets the order's date but leaves the BOM details'
                        ' date unchanged.
                        bAckBOMsDate = ShowMessageYesNo("Set the details acknowldge date on the lines?")
                        gProductionItemOrder.DateAcknowledge = DateTimeAck.SelectedDate
                        If bAckBOMsDate Then
                            gProductionBOMDetails.DateAcknowledge = DateTimeAck.SelectedDate
                        End If

                    End If
                End If
            End If

            ' This check also covers orders without BOM details, which skipped the check above.
            If DateTimeAck.SelectedDate Is Nothing OrElse DateTimeAck.SelectedDate.Value = #1/1/2001# Then
                TextBlocklblAcknowledge.Text = "Acknowledge Date: Select Date"
                PopupAckDate.IsOpen = False
                Return
            Else

                lblAcknowledge.Text = "Ack:" & Format(DateTimeAck.SelectedDate, "dd-MMM-yyyy")
                gProductionItemOrder.DateAcknowledge = DateTimeAck.SelectedDate

                'update
                Me.Update_Save_Line()

            End If
        End If

        ' Also reached when there is no current order, so the popup closes without changing
        ' anything.
        PopupAckDate.IsOpen = False

    End Sub

    Private Sub btnPopUpCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnPopUpCancel.Click
        ' Cancel closes the popup without touching the order or the label, though the calendar
        ' keeps its selection.
        PopupAckDate.IsOpen = False
    End Sub

#End Region

End Class
