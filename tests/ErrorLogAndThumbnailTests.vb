Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports Xunit

Public Class ErrorLogAndThumbnailTests

    <Fact>
    Public Sub CreateThumbnailWritesAQuarterSizeGif()
        Dim source As String = Path.GetTempFileName() & ".png"
        Dim destination As String = Path.GetTempFileName() & ".gif"
        Using picture As New Bitmap(80, 40)
            picture.Save(source, ImageFormat.Png)
        End Using
        ImageThumbnail.CreateThumbnail(source, destination)
        Using thumbnail As Image = Image.FromFile(destination)
            Assert.Equal(ImageFormat.Gif.Guid, thumbnail.RawFormat.Guid)
            Assert.Equal(New Size(20, 10), thumbnail.Size)
        End Using
    End Sub

    <Fact>
    Public Sub AMissingPageIsLoggedAndMailed()
        Dim page As String = "nosuch" & Guid.NewGuid().ToString("N") & ".aspx"
        Dim ex As WebException = Assert.Throws(Of WebException)(Function() GetPage(page))
        Assert.Equal(HttpStatusCode.NotFound, CType(ex.Response, HttpWebResponse).StatusCode)
        Assert.Contains("/" & page, File.ReadAllText(Path.Combine(Root, "src", "DorbevelUnited.log")))
        Assert.Contains("/" & page, File.ReadAllText(Path.Combine(Root, "run", "smtp.log")))
    End Sub

End Class
