Option Compare Text
Imports System.ServiceModel
Imports gartara


Public Class Saleprices
    Public Shared Function LoadSaleAndContractPrices(AccountID As Integer, ItemNo As String) As DataTable
        Dim dt As New DataTable()
        Dim ser As ISales = Nothing
        Try
            ser = globals3.ChannelFactoryS.CreateChannel
            dt = ser.oeGetPrices(AccountID, ItemNo, My.Settings.UserID, globals1.m_UserS)
            CType(ser, Channels.IChannel).Close()
        Catch ex As Exception
            If ser IsNot Nothing Then CType(ser, Channels.IChannel).Abort()
            ErrorLog.WriteMsg(pelrirex.StringsE.UnableToLoad("Sale Prices"), ex, False)
        End Try
        Return dt
    End Function
    Public Shared Function getPriceIndex(ByRef dt As DataTable, PriceTypeID As Integer, Quantity As Integer) As Integer
        ' The rows of a type come lowest MinQuantity first. This returns the index of the last row
        ' of the type whose MinQuantity the quantity reaches, else the first row of the type, or -1
        ' when none matches.
        Dim index As Integer = -1
        For rowCount As Integer = 0 To dt.Rows.Count - 1
            If dt.Rows(rowCount).Item("PriceTypeID") = PriceTypeID Then
                If index = -1 OrElse dt.Rows(rowCount).Item("MinQuantity") <= Quantity Then index = rowCount
            End If
        Next
        Return index
    End Function
End Class
