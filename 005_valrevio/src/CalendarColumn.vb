Imports System.Windows.Forms

''' <summary>
''' A DataGridView column of dates, edited with a DateTimePicker (the asset import grid's
''' installation date).
''' </summary>
Public Class CalendarColumn
    Inherits DataGridViewColumn

    Public Sub New()
        MyBase.New(New CalendarCell())
    End Sub
End Class

''' <summary>A date cell: shown as text in the column's format, edited in a CalendarEditingControl.</summary>
Public Class CalendarCell
    Inherits DataGridViewTextBoxCell

    Public Sub New()
        ' "d" is the current culture's short date pattern, the same form that the picker's Short
        ' format and ToShortDateString use, so the cell's text and the editor's text agree.
        Style.Format = "d"
    End Sub

    Public Overrides Sub InitializeEditingControl(rowIndex As Integer, initialFormattedValue As Object, dataGridViewCellStyle As DataGridViewCellStyle)
        MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
        ' The grid builds its editing control from EditType, so this cast holds. The base call
        ' runs first because it hands over the style and the initial value before the picker's own
        ' Value is set.
        Dim picker As CalendarEditingControl = CType(DataGridView.EditingControl, CalendarEditingControl)
        ' An empty cell (a new row or a null date) opens on today.
        picker.Value = If(TypeOf Value Is Date, CDate(Value), Date.Today)
    End Sub

    Public Overrides ReadOnly Property EditType As Type
        Get
            ' The grid creates and hosts a control of this type whenever a cell in the column goes
            ' into edit.
            Return GetType(CalendarEditingControl)
        End Get
    End Property

    Public Overrides ReadOnly Property ValueType As Type
        Get
            ' With a Date value type, the grid parses the text returned by the picker back into a
            ' Date before committing it to the cell.
            Return GetType(Date)
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultNewRowValue As Object
        Get
            ' A new row starts on today, the same fallback that InitializeEditingControl uses for
            ' an empty cell.
            Return Date.Today
        End Get
    End Property
End Class

''' <summary>The DateTimePicker that edits a CalendarCell.</summary>
Public Class CalendarEditingControl
    Inherits DateTimePicker
    Implements IDataGridViewEditingControl

    ''' <summary>
    ''' Backing field for EditingControlValueChanged. OnValueChanged sets it and the grid clears it
    ''' through the property.
    ''' </summary>
    Private m_Changed As Boolean

    Public Sub New()
        Format = DateTimePickerFormat.Short
    End Sub

    Public Property EditingControlFormattedValue As Object Implements IDataGridViewEditingControl.EditingControlFormattedValue
        Get
            ' This is culture-formatted text, not a Date. The grid turns it back into a Date
            ' because ValueType is Date.
            Return Value.ToShortDateString()
        End Get
        Set(value As Object)
            ' Values that are not strings are ignored. Date.Parse throws on text that the current
            ' culture cannot read.
            If TypeOf value Is String Then Me.Value = Date.Parse(CStr(value))
        End Set
    End Property

    Public Function GetEditingControlFormattedValue(context As DataGridViewDataErrorContexts) As Object Implements IDataGridViewEditingControl.GetEditingControlFormattedValue
        ' The context is ignored, so formatting, parsing and commit all receive the same
        ' short-date text.
        Return EditingControlFormattedValue
    End Function

    Public Sub ApplyCellStyleToEditingControl(dataGridViewCellStyle As DataGridViewCellStyle) Implements IDataGridViewEditingControl.ApplyCellStyleToEditingControl
        Font = dataGridViewCellStyle.Font
        ' Only the drop-down calendar takes the cell's colours; the picker's own box keeps its
        ' defaults.
        CalendarForeColor = dataGridViewCellStyle.ForeColor
        CalendarMonthBackground = dataGridViewCellStyle.BackColor
    End Sub

    Public Property EditingControlRowIndex As Integer Implements IDataGridViewEditingControl.EditingControlRowIndex

    ''' <summary>The picker keeps the arrow, paging and Home/End keys; the grid takes the rest.</summary>
    Public Function EditingControlWantsInputKey(key As Keys, dataGridViewWantsInputKey As Boolean) As Boolean Implements IDataGridViewEditingControl.EditingControlWantsInputKey
        ' Masking with Keys.KeyCode strips the modifier bits, so Shift+Left or Ctrl+Home still
        ' match the navigation cases.
        Select Case key And Keys.KeyCode
            Case Keys.Left, Keys.Up, Keys.Down, Keys.Right, Keys.Home, Keys.End, Keys.PageDown, Keys.PageUp
                Return True
            Case Else
                ' Every other key goes to the picker only when the grid has not claimed it.
                Return Not dataGridViewWantsInputKey
        End Select
    End Function

    Public Sub PrepareEditingControlForEdit(selectAll As Boolean) Implements IDataGridViewEditingControl.PrepareEditingControlForEdit
    End Sub

    Public ReadOnly Property RepositionEditingControlOnValueChange As Boolean Implements IDataGridViewEditingControl.RepositionEditingControlOnValueChange
        Get
            ' Changing the date never makes the grid move or resize the hosted picker.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The grid fills this in when it hosts the control. Until then it is Nothing, which is why
    ''' OnValueChanged uses ?.
    ''' </summary>
    Public Property EditingControlDataGridView As DataGridView Implements IDataGridViewEditingControl.EditingControlDataGridView

    Public Property EditingControlValueChanged As Boolean Implements IDataGridViewEditingControl.EditingControlValueChanged
        Get
            Return m_Changed
        End Get
        Set(value As Boolean)
            m_Changed = value
        End Set
    End Property

    Public ReadOnly Property EditingPanelCursor As Cursor Implements IDataGridViewEditingControl.EditingPanelCursor
        Get
            Return MyBase.Cursor
        End Get
    End Property

    ''' <summary>Tells the grid that the cell changed, so that the new date is committed.</summary>
    Protected Overrides Sub OnValueChanged(eventargs As EventArgs)
        ' The flag is set before the grid is notified, so the grid sees the edit as changed when
        ' it reacts to the dirty cell.
        m_Changed = True
        ' When no grid hosts the control, a value change only sets the flag.
        EditingControlDataGridView?.NotifyCurrentCellDirty(True)
        MyBase.OnValueChanged(eventargs)
    End Sub
End Class
