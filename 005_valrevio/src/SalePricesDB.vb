' Loads an item's sale price breaks from a WCF operations service and wraps each row in a bindable
' object whose setters check and persist edits. getSalePrices opens a channel from the shared
' factory, reads the first table of the result, closes the channel (aborting it on failure) and
' maps each row to an ItemSalePriceDataObject. On that object, setting UnitPrice, QtyBreak,
' LeadTime or PriceTypeID to a different value stamps LastUpdated with the current time and then
' calls UpdateItemPrice, whose result is discarded. Insert and UpdateItemPrice each create and
' close their own channel.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.Data
Imports System.ComponentModel
Imports gartara
Imports mireto
Imports System.Runtime.CompilerServices

Public Class SalePricesDB

    ''' <summary>
    ''' Creates and closes a channel from the shared factory; any exception is logged through
    ''' ErrorLog and swallowed, and 0 is returned on every path.
    ''' </summary>
    Public Shared Function Insert(isp As ItemSalePriceDataObject) As Int32
        Try
            Dim factory = globals2.ChannelFactoryOp
            Dim ics As IOperations = factory.CreateChannel()
            CType(ics, System.ServiceModel.Channels.IChannel).Close()
        Catch ex As Exception
            Dim origin = "Error  - unable to insert data  "
            ErrorLog.WriteMsg(origin, ex, False)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Reports failure only by its return value: False when creating or closing the channel throws,
    ''' True otherwise, with nothing logged.
    ''' </summary>
    Public Shared Function UpdateItemPrice(isp As ItemSalePriceDataObject) As Boolean
        Try
            Dim factory = globals2.ChannelFactoryOp
            Dim ics As IOperations = factory.CreateChannel()

            CType(ics, System.ServiceModel.Channels.IChannel).Close()

        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Errors are not handled here, so a service failure, a missing result table or a failed
    ''' cast reaches the caller. An empty table gives an empty list.
    ''' </summary>
    Public Shared Function getSalePrices(ItemNumber As String, singleitem As String) As List(Of ItemSalePriceDataObject)
        'Wcf call changes
        Dim dt As New DataTable

        Dim factory = globals2.ChannelFactoryOp
        ' The channel is created outside the Try, so a failure here reaches the caller without any
        ' Abort call.
        Dim ics As IOperations = factory.CreateChannel()

        Try
            ' Only the first table of the returned DataSet is used; Copy puts its schema and rows
            ' into a new table.
            dt = ics.SalePricesLoad(ItemNumber, 0, 0, My.Settings.UserID, globals1.m_UserS).Tables(0).Copy

            CType(ics, System.ServiceModel.Channels.IChannel).Close()
        Catch
            ' Abort rather than Close, because a channel faulted by the failed call would throw
            ' again on Close and hide the original error, which Throw then passes on unchanged.
            CType(ics, System.ServiceModel.Channels.IChannel).Abort()
            Throw
        End Try

        Dim SalePricesL As New List(Of ItemSalePriceDataObject)
        For Each row As DataRow In dt.Rows
            ' Column names differ from property names here: RecordID fills PriceBreakID and
            ' MinQuantity fills QtyBreak, while the other columns map by name.
            Dim SalePrices As New ItemSalePriceDataObject(CInt(row("RecordID")), CStr(row("ItemNumber")), CStr(row("Description")), CDec(row("UnitPrice")), CInt(row("MinQuantity")), CInt(row("LeadTime")), CInt(row("PriceTypeID")), CDate(row("LastUpdated")), CDec(row("AvgInvValue")))
            SalePricesL.Add(SalePrices)
        Next
        Return SalePricesL
    End Function

End Class

''' <summary>
''' IEditableObject is implemented with empty methods, so a grid's cancel restores nothing; by then
''' each setter has already stored its value and passed the object to UpdateItemPrice.
''' </summary>
Public Class ItemSalePriceDataObject
    Implements INotifyPropertyChanged
    Implements IEditableObject
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Overridable Sub OnPropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub


    Public Sub BeginEdit() Implements IEditableObject.BeginEdit
    End Sub
    Public Sub CancelEdit() Implements IEditableObject.CancelEdit
    End Sub
    Public Sub EndEdit() Implements IEditableObject.EndEdit
    End Sub

    Private m_PriceBreakID As Int32
    Private m_ItemNumber As String
    Private m_Description As String
    Private m_UnitPrice As Decimal
    Private m_QtyBreak As Int32
    Private m_LeadTime As Int32
    Private m_PriceTypeID As Int32
    Private m_LastUpdated As Date
    Private m_AvgInvValue As Decimal

    Public Sub New()

    End Sub

    Public Sub New(PriceBreakID As Int32, ItemNumber As String, Description As String, UnitPrice As Decimal, QtyBreak As Int32, LeadTime As Int32, PriceTypeID As Int32, LastUpdated As Date, AvgInvValue As Decimal)
        m_PriceBreakID = PriceBreakID
        m_ItemNumber = ItemNumber
        m_Description = Description
        m_UnitPrice = UnitPrice
        m_QtyBreak = QtyBreak
        m_LeadTime = LeadTime
        m_PriceTypeID = PriceTypeID
        m_LastUpdated = LastUpdated
        m_AvgInvValue = AvgInvValue
    End Sub


    Public Property PriceBreakID() As Int32
        Get
            Return m_PriceBreakID
        End Get
        Set(value As Int32)
            m_PriceBreakID = value
        End Set
    End Property

    Public Property ItemNumber() As String
        Get
            Return m_ItemNumber
        End Get
        Set(value As String)
            m_ItemNumber = value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return m_Description
        End Get
        Set(value As String)
            m_Description = value
        End Set
    End Property
    Public Property UnitPrice() As Decimal
        Get
            Return m_UnitPrice
        End Get
        Set(value As Decimal)
            If m_UnitPrice <> value Then  ''had to add this check as with the trigger enable an erroe was being thrown when no value was changed
                ' The new value is turned into text for verifyDecimal.valid; when that returns
                ' False the setter throws before anything is stored, leaving the old price and
                ' LastUpdated untouched and the service uncalled.
                Dim testValue As String = CStr(value)
                Dim qty As Decimal = 0

                If Not (verifyDecimal.valid(testValue, qty)) Then
                    ''throw exception
                    Throw New Exception("Value must be a positive number")
                End If
                m_UnitPrice = value
                OnPropertyChanged("UnitPrice")
                'this is a temp fix for updating last updated no trigger enable
                LastUpdated = Now()
                ' The price is stored and announced before this call and the Boolean result is
                ' ignored, so a False from UpdateItemPrice leaves the new value in place.
                Dim result = SalePricesDB.UpdateItemPrice(Me)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Exposed as Decimal but stored as Int32; the comparison widens the field, so setting 5 when 5
    ''' is stored does nothing, while 7 goes on to the whole-number check.
    ''' </summary>
    Public Property QtyBreak() As Decimal
        Get
            Return m_QtyBreak
        End Get
        Set(value As Decimal)
            If m_QtyBreak <> value Then

                If Not isWholeNumber.valid(CStr(value)) Then  ''check if a whole number
                    Throw New ArgumentException("Value must be a whole number")
                End If

                ' Convert.ToInt32 throws OverflowException for a value outside the Int32 range,
                ' after the check passes but before anything is stored. Only LastUpdated's
                ' notification is raised for this change.
                m_QtyBreak = Convert.ToInt32(value)
                'this is a temp fix for updating last updated no trigger enable
                LastUpdated = Now()
                Dim result = SalePricesDB.UpdateItemPrice(Me)
            End If
        End Set
    End Property
    Public Property LeadTime() As Int32
        Get
            Return m_LeadTime
        End Get
        Set(value As Int32)
            ' Same flow as QtyBreak: validate the text form, store, stamp LastUpdated and call
            ' UpdateItemPrice, with no LeadTime notification raised.
            If (m_LeadTime <> value) Then

                If Not isWholeNumber.valid(CStr(value)) Then  ''check if a whole number
                    Throw New ArgumentException("Value must be a whole number")
                End If

                m_LeadTime = value
                'this is a temp fix for updating last updated no trigger enable
                LastUpdated = Now()
                Dim result = SalePricesDB.UpdateItemPrice(Me)
            End If
        End Set
    End Property

    Public Property PriceTypeID() As Int32
        Get
            Return m_PriceTypeID
        End Get
        Set(value As Int32)
            ' Any differing value is accepted without validation, then LastUpdated is stamped and
            ' UpdateItemPrice is called, as for the other edited fields.
            If m_PriceTypeID <> value Then

                m_PriceTypeID = value
                'this is a temp fix for updating last updated no trigger enable
                LastUpdated = Now()
                Dim result = SalePricesDB.UpdateItemPrice(Me)
            End If
        End Set
    End Property

    Public Property LastUpdated() As Date
        Get
            Return m_LastUpdated
        End Get
        Set(value As Date)
            ' There is no equality check here, so each assignment, including the one made by every
            ' accepted edit above, raises a LastUpdated notification.
            m_LastUpdated = value
            OnPropertyChanged("LastUpdated")

        End Set
    End Property

    Public Property AvgInvValue() As Decimal
        Get
            Return m_AvgInvValue
        End Get
        Set(value As Decimal)
            ' Stored without notification or a service call; on load the value comes from the
            ' AvgInvValue column.
            m_AvgInvValue = value
        End Set
    End Property

End Class
