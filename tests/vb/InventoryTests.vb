Imports System.ComponentModel
Imports System.IO
Imports Xunit
Imports valrevio

' Inventory: item images come from the catalogue's image location through the client's cache,
' and the stores location label dialog opens on its designer resources.
Public Class InventoryTests

    <Fact>
    Public Sub ItemImageIsFetchedOnceIntoTheClientCache()
        Dim server As String = Path.Combine(Path.GetTempPath(), "inv_img_" & Guid.NewGuid.ToString("N"))
        Dim cache As String = server & "_cache"
        Directory.CreateDirectory(server)
        Dim s = valrevio.My.MySettings.Default
        Dim oldCache As String = ImageCache.AppCacheDirectory
        Try
            s.ImageCacheOnClient = True
            ImageCache.AppCacheDirectory = cache
            Dim source As String = Path.Combine(server, "bolt_m8.png")
            File.WriteAllBytes(source, {1, 2, 3})
            Dim url As String = New Uri(source).ToString

            Dim cached As String = ImageCache.FromUrl(url)
            Assert.Equal(Path.Combine(cache, "bolt_m8.png"), cached)
            Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(cached))

            ' A second view of the image reads the local copy, even when the server has lost it.
            File.Delete(source)
            Assert.Equal(cached, ImageCache.FromUrl(url))

            s.ImageCacheOnClient = False
            Assert.Equal(url, ImageCache.FromUrl(url))
        Finally
            s.Reload()
            ImageCache.AppCacheDirectory = oldCache
            Directory.Delete(server, True)
            If Directory.Exists(cache) Then Directory.Delete(cache, True)
        End Try
    End Sub

    <Fact>
    Public Sub LocationLabelDialogFindsItsDesignerResources()
        ' InitializeComponent reads the form icon this way; without the form's resource set it
        ' throws MissingManifestResourceException and the dialog never opens.
        Dim resources As New ComponentResourceManager(GetType(frmStoresLocPrintDLG))
        Assert.Null(resources.GetObject("$this.Icon"))
    End Sub

End Class
