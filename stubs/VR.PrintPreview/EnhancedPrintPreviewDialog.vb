' Stand-in for VR.PrintPreview's EnhancedPrintPreviewDialog. The program uses only what the
' framework's PrintPreviewDialog has (Document, ShowDialog, Width, Height,
' PrintPreviewControl.Zoom), so the dialog is that one under this name.
Imports System.Windows.Forms

Namespace VR.PrintPreview

    Public Class EnhancedPrintPreviewDialog
        Inherits PrintPreviewDialog
    End Class

End Namespace
