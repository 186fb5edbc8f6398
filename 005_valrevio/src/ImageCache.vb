' Resolves images for the WPF interface from three sources. FromUrl maps a web image to a local
' copy under a per-user application-data folder, downloading it once and reusing it after, or
' returns the URL unchanged when client caching is off in settings. FromImageBytes decodes stored
' bytes into a BitmapSource. The two icon functions load bundled PNGs from the application's
' images folder at a fixed decode height.
Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Windows.Media.Imaging

Public Class ImageCache

    Private Shared m_AppCacheDirectory As String

    Public Shared Property AppCacheDirectory As String
        Get
            Return m_AppCacheDirectory
        End Get
        Set(value As String)
            m_AppCacheDirectory = value
        End Set
    End Property

    ''' <summary>
    ''' Runs before any shared member is first used, so FromUrl always starts with a folder path.
    ''' The ImageCacheFolder setting is appended to the roaming application-data folder.
    ''' </summary>
    Shared Sub New()

        AppCacheDirectory = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), My.Settings.ImageCacheFolder)

    End Sub


    Public Shared Function FromUrl(ByVal url As String) As String

        If Not My.Settings.ImageCacheOnClient Then
            Return url
        End If

        If Not Directory.Exists(AppCacheDirectory) Then
            Directory.CreateDirectory(AppCacheDirectory)
        End If

        ' Only the URL's final segment becomes the cache file name. For example, …/a/logo.png and
        ' …/b/logo.png both map to logo.png and share one cached file.
        Dim imageFilePath As String = Path.Combine(m_AppCacheDirectory, Path.GetFileName(url))
        ' An existing file is returned as it is without contacting the server. A download happens
        ' only on the first request for that file name.
        If Not File.Exists(imageFilePath) Then
            Using imageClient As New WebClient()
                imageClient.DownloadFile(url, imageFilePath)
            End Using
        End If

        Return imageFilePath

    End Function

    <System.Runtime.InteropServices.DllImport("gdi32.dll")>
    Private Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Decodes stored image bytes (a logo or user picture) through a GDI bitmap's HBITMAP. GDI+
    ''' reads the stream for the bitmap's lifetime, so it stays open until the pixels are copied;
    ''' the handle, bitmap and stream are freed after.
    ''' </summary>
    Public Shared Function FromImageBytes(ByVal bytes As Byte()) As BitmapSource
        Using ms As New MemoryStream(bytes)
            Using bmp As New System.Drawing.Bitmap(ms)
                Dim hBmp As IntPtr = bmp.GetHbitmap()
                Try
                    Return System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(hBmp, IntPtr.Zero, System.Windows.Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions())
                Finally
                    DeleteObject(hBmp)
                End Try
            End Using
        End Using
    End Function

    Public Shared Function ServerImage18() As BitmapImage

        Dim bitmap As New BitmapImage()
        bitmap.BeginInit()
        bitmap.UriSource = New Uri(Path.Combine(My.Application.Info.DirectoryPath, _
                                                         "images", "app_server.png"))
        ' Only the height is set, so the decoder scales the width to keep the aspect ratio. The
        ' image loads at EndInit.
        bitmap.DecodePixelHeight = 17
        bitmap.EndInit()

        Return bitmap

    End Function

    Public Shared Function Database() As BitmapImage

        Dim bitmap As New BitmapImage()
        bitmap.BeginInit()
        bitmap.UriSource = New Uri(Path.Combine(My.Application.Info.DirectoryPath, _
                                                         "images", "database.png"))
        bitmap.DecodePixelHeight = 18
        bitmap.EndInit()

        Return bitmap

    End Function


End Class
