Namespace SpecialWindowsFormsControls

    ''' <summary>
    ''' The report pages' date picker (hosted in a WindowsFormsHost): a Windows Forms DateTimePicker
    ''' that draws a flat one-pixel border over its sunken edge.
    ''' </summary>
    Public Class FlatDateTimePicker
        Inherits System.Windows.Forms.DateTimePicker

        Private Const WM_PAINT As Integer = &HF

        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            MyBase.WndProc(m)
            If m.Msg = WM_PAINT Then
                Using g As System.Drawing.Graphics = CreateGraphics()
                    System.Windows.Forms.ControlPaint.DrawBorder(g, ClientRectangle, System.Drawing.SystemColors.ControlDark,
                                                                 System.Windows.Forms.ButtonBorderStyle.Solid)
                End Using
            End If
        End Sub
    End Class

End Namespace
