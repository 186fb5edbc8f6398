Namespace csfunctions

    Public Class Class1
        ''' <summary>A GDI+ copy of a WPF image, through a PNG stream so that transparency is kept.</summary>
        Public Shared Function BitmapSourceToBitmap(source As BitmapSource) As System.Drawing.Bitmap
            Using stream As New IO.MemoryStream
                Dim encoder As New PngBitmapEncoder
                encoder.Frames.Add(BitmapFrame.Create(source))
                encoder.Save(stream)
                Using decoded As New System.Drawing.Bitmap(stream)
                    Return New System.Drawing.Bitmap(decoded)
                End Using
            End Using
        End Function
    End Class

End Namespace
