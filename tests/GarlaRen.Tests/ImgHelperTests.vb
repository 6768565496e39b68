Imports System.Drawing.Imaging

Public Class ImgHelperTests
    <Fact>
    Public Sub ImgHelper_WritesThumbnailSetsDateAndCopiesItems()
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        Dim file = Path.Combine(dir, "photo.jpg")
        Using bmp As New Bitmap(40, 20)
            Using g = Graphics.FromImage(bmp) : g.Clear(Color.Red) : End Using
            bmp.Save(file, ImageFormat.Jpeg)
        End Using
        ' A 40 × 20 JPEG resized to 10 keeps its 2:1 shape as 10 × 5, and the call writes the
        ' thumbnail file whose name is built on the next line.
        Assert.Equal(New Size(10, 5), ImgHelper.GetResizedImage(file, 10).Size)
        Dim thumb = Path.Combine(dir, "photo.ISHTHUMB_10_5.jpg")
        ' A thumbnail is handed back unscaled.
        Assert.Equal(New Size(10, 5), ImgHelper.GetResizedImage(thumb, 4).Size)

        Dim taken As New DateTime(2021, 3, 4, 5, 6, 7)
        Using img As New Bitmap(thumb), other As New Bitmap(file)
            ImgHelper.SetImageDate(img, taken)
            Assert.Equal(2S, img.GetPropertyItem(&H132).Type) ' ASCII
            ImgHelper.CopyPropertyItem(img, other)
            ' The date set on the thumbnail survives the copy to the other image, down to the
            ' second.
            Assert.Equal(taken, ImgHelper.GetImageDate(other).Value)
        End Using
        ' This comes after the Using because both bitmaps keep their files open until they are
        ' disposed.
        Directory.Delete(dir, True)
    End Sub
End Class
