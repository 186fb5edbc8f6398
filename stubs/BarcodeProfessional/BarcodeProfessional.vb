' Stand-in for Neodynamic's BarcodeProfessional WinForms control (namespace
' Neodynamic.WinControls.BarcodeProfessional), with the members the program calls. ZXing.Net
' encodes the symbol; the control draws its bars at the sizes set in inches, on its own surface,
' on a page (DrawOnCanvas) or into an image file (Save). LicenseOwner and LicenseKey are kept as
' the program sets them: no key is made or checked.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports ZXing
Imports ZXing.Common
Imports ZXing.OneD

Namespace Neodynamic.WinControls.BarcodeProfessional

    Public Enum Symbology
        UPCA = 1
        EAN13 = 2
        Code128 = 5
    End Enum

    ''' <summary>Code 128 character sets; B and CodeSetB name set B too.</summary>
    Public Enum Code128
        Auto = 0
        Code128CharSetA = 1
        Code128CharSetB = 2
        Code128CharSetC = 3
        B = Code128CharSetB
        CodeSetB = Code128CharSetB
    End Enum

    Public Class BarcodeProfessional
        Inherits Control

        Public Shared Property LicenseOwner As String
        Public Shared Property LicenseKey As String

        Private m_Code As String = ""
        Private m_Symbology As Symbology = Symbology.Code128
        Private m_CharSet As Code128 = Code128.Auto
        Private m_BarHeight As Single = 1
        Private m_BarWidth As Single = 0.01
        Private m_QuietZone As Single = 0.1
        Private m_Top As Single
        Private m_Bottom As Single

        ''' <summary>ZXing adds the check digit of EAN-13 and UPC-A whenever the code lacks it.</summary>
        Public Property AddChecksum As Boolean = True
        ''' <summary>Wide to narrow bar ratio; the three symbologies here have no wide bars.</summary>
        Public Property BarRatio As Single = 2

        Public Sub New()
            BackColor = Color.White
            ForeColor = Color.Black
        End Sub

        Public Property Code As String
            Get
                Return m_Code
            End Get
            Set(value As String)
                m_Code = If(value, "") : Invalidate()
            End Set
        End Property

        Public Property Symbology As Symbology
            Get
                Return m_Symbology
            End Get
            Set(value As Symbology)
                m_Symbology = value : Invalidate()
            End Set
        End Property

        Public Property Code128CharSet As Code128
            Get
                Return m_CharSet
            End Get
            Set(value As Code128)
                m_CharSet = value : Invalidate()
            End Set
        End Property

        ''' <summary>Height of the bars, in inches.</summary>
        Public Property BarHeight As Single
            Get
                Return m_BarHeight
            End Get
            Set(value As Single)
                m_BarHeight = value : Invalidate()
            End Set
        End Property

        ''' <summary>Width of the narrowest bar, in inches.</summary>
        Public Property BarWidth As Single
            Get
                Return m_BarWidth
            End Get
            Set(value As Single)
                m_BarWidth = value : Invalidate()
            End Set
        End Property

        ''' <summary>Blank space left and right of the bars, in inches.</summary>
        Public Property QuietZoneWidth As Single
            Get
                Return m_QuietZone
            End Get
            Set(value As Single)
                m_QuietZone = value : Invalidate()
            End Set
        End Property

        Public Property TopMargin As Single
            Get
                Return m_Top
            End Get
            Set(value As Single)
                m_Top = value : Invalidate()
            End Set
        End Property

        Public Property BottomMargin As Single
            Get
                Return m_Bottom
            End Get
            Set(value As Single)
                m_Bottom = value : Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            Invalidate()
        End Sub

        ''' <summary>The modules of the symbol, one row, no margin.</summary>
        Private Function Encode() As BitMatrix
            Dim hints As New Dictionary(Of EncodeHintType, Object) From {{EncodeHintType.MARGIN, 0}}
            Select Case m_Symbology
                Case Symbology.EAN13
                    Return New EAN13Writer().encode(m_Code, BarcodeFormat.EAN_13, 0, 1, hints)
                Case Symbology.UPCA
                    Return New UPCAWriter().encode(m_Code, BarcodeFormat.UPC_A, 0, 1, hints)
                Case Else
                    If m_CharSet <> Code128.Auto Then hints(EncodeHintType.FORCE_CODE_SET) = "ABC".Substring(m_CharSet - 1, 1)
                    Return New Code128Writer().encode(m_Code, BarcodeFormat.CODE_128, 0, 1, hints)
            End Select
        End Function

        ''' <summary>How many units of the Graphics make an inch (Display is a printer's 1/100 inch).</summary>
        Private Shared Function UnitsPerInch(g As Graphics) As Single
            Select Case g.PageUnit
                Case GraphicsUnit.Display : Return 100
                Case GraphicsUnit.Point : Return 72
                Case GraphicsUnit.Inch : Return 1
                Case GraphicsUnit.Document : Return 300
                Case GraphicsUnit.Millimeter : Return 25.4F
                Case Else : Return g.DpiX
            End Select
        End Function

        ''' <summary>Draws the bars with the code under them, the quiet zone and margins included, at position.</summary>
        Public Sub DrawOnCanvas(g As Graphics, position As PointF)
            If m_Code = "" Then Return
            Dim modules As BitMatrix = Encode()
            Dim unit As Single = UnitsPerInch(g)
            Dim left As Single = position.X + m_QuietZone * unit
            Dim top As Single = position.Y + m_Top * unit
            Dim w As Single = m_BarWidth * unit
            Using brush As New SolidBrush(ForeColor)
                For i As Integer = 0 To modules.Width - 1
                    If modules(i, 0) Then g.FillRectangle(brush, left + i * w, top, w, m_BarHeight * unit)
                Next
                Dim caption As String = If(Text = "", m_Code, m_Code & "  " & Text)
                g.DrawString(caption, Font, brush, left, top + m_BarHeight * unit)
            End Using
        End Sub

        ''' <summary>Writes the barcode as an image of 300 dots per inch.</summary>
        Public Sub Save(fileName As String, format As Imaging.ImageFormat)
            Const dpi As Single = 300
            Dim modules As BitMatrix = Encode()
            Dim width As Integer = CInt((2 * m_QuietZone + modules.Width * m_BarWidth) * dpi) + 1
            Dim height As Integer = CInt((m_Top + m_BarHeight + m_Bottom) * dpi + Font.GetHeight(dpi)) + 1
            Using bmp As New Bitmap(width, height)
                bmp.SetResolution(dpi, dpi)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.PageUnit = GraphicsUnit.Pixel
                    g.Clear(BackColor)
                    DrawOnCanvas(g, PointF.Empty)
                End Using
                bmp.Save(fileName, format)
            End Using
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            e.Graphics.Clear(BackColor)
            e.Graphics.PageUnit = GraphicsUnit.Pixel
            Try
                DrawOnCanvas(e.Graphics, PointF.Empty)
            Catch ex As ArgumentException
                TextRenderer.DrawText(e.Graphics, ex.Message, Font, ClientRectangle, Color.DarkRed)
            End Try
        End Sub
    End Class

End Namespace
