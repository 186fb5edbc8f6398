' Validates WPF input controls by handing their text to separate checkers and marking the control
' in place. A failed check paints the background yellow and sets a tooltip saying what is
' expected. A passed check restores a white background and clears the tooltip. Each method also
' returns the result as a Boolean, so a form can run several checks and combine them before
' saving.
Option Compare Text
Imports System.Windows.Controls
Imports System.Windows.Media
Imports mireto
Public Class ControlValidations
  ''' <summary>
  ''' Unlike the other checks, the reset to white happens before verifyTime.is24HrFormat is asked,
  ''' so the control is cleared first and only a failure repaints it.
  ''' </summary>
  Public Shared Function Is24hrFormat(ByRef txt As TextBox) As Boolean
    txt.Background = Brushes.White
    txt.ToolTip = Nothing
    If verifyTime.is24HrFormat(txt.Text) = False Then
      txt.ToolTip = "Enter time in a 24hr hhmm format"
      txt.Background = Brushes.Yellow
      Return False
    Else
      Return True
    End If
  End Function

  Public Shared Function WholeNumber(ByRef txt As TextBox) As Boolean
    If isWholeNumber.valid(txt.Text) = False Then
      txt.ToolTip = "Value must be a whole number"
      txt.Background = Brushes.Yellow
      Return False
    Else
      txt.Background = Brushes.White
      txt.ToolTip = Nothing
      Return True
    End If
  End Function

  ''' <summary>
  ''' Only a Text equal to the empty string fails; a value made of spaces counts as an entry.
  ''' </summary>
  Public Shared Function EntryRequired(ByRef txt As TextBox) As Boolean
    If txt.Text = "" Then
      txt.ToolTip = "Entry required"
      txt.Background = Brushes.Yellow
      Return False
    Else
      txt.Background = Brushes.White
      txt.ToolTip = Nothing
      Return True
    End If
  End Function

  Public Shared Function EmailFormat(ByRef txt As TextBox) As Boolean
    If EMail.valid(txt.Text) = False Then
      txt.ToolTip = "email address format incorrect"
      txt.Background = Brushes.Yellow

      Return False
    Else
      txt.Background = Brushes.White
      txt.ToolTip = Nothing
      Return True
    End If
  End Function

  ''' <summary>
  ''' The tooltip names a range of 0 to 100, but the range itself is decided by
  ''' verifyDecimalPercentage.valid.
  ''' </summary>
  Public Shared Function Percentage(ByRef txt As TextBox) As Boolean
    If verifyDecimalPercentage.valid(txt.Text) = False Then
      txt.Background = Brushes.Yellow
      txt.ToolTip = "Value must be between 0 and 100"
      Return False
    Else
      txt.Background = Brushes.White
      txt.ToolTip = Nothing
      Return True
    End If
  End Function

  Public Shared Function WholeNumberPlusZero(ByRef txt As TextBox) As Boolean
    If isWholeNumberPlusZero.valid(txt.Text) = False Then
      txt.ToolTip = "Value must be a whole number plus zero"
      txt.Background = Brushes.Yellow
      Return False
    Else
      txt.Background = Brushes.White
      txt.ToolTip = Nothing
      Return True
    End If
  End Function

  Public Shared Function DecimalValidate(txt As TextBox) As Boolean
    Dim value As String = txt.Text
    Dim x As Decimal = 0D
    If verifyDecimal.valid(value, x) = False Then
      txt.ToolTip = "Entry must be a value"
      txt.Background = Brushes.Yellow
      Return False
    Else
      txt.Background = Brushes.White
      txt.ToolTip = Nothing
      Return True
    End If
  End Function

  ''' <summary>
  ''' A WPF ComboBox reports SelectedIndex -1 when nothing is chosen, so any index of 0 or more
  ''' passes.
  ''' </summary>
  Public Shared Function cmbSelected(cmb As ComboBox) As Boolean
    If cmb.SelectedIndex < 0 Then
      cmb.Background = Brushes.Yellow
      cmb.ToolTip = "Selection required"
      Return False
    Else
      cmb.Background = Brushes.White
      cmb.ToolTip = Nothing
      Return True
    End If
  End Function


End Class
