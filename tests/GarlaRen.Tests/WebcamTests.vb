Imports System.Data
Imports System.Windows.Forms
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure

''' <summary>
''' The webcam form as a user runs it: shown, a frame captured, "Speichern" clicked. Mono's JPEG encoder
''' writes no EXIF, so the date Webcam sets on the frame is not read back here.
''' </summary>
Public Class WebcamTests
    ''' <summary>
    ''' In the saved file name the hyphens become underscores: 100200_003_012.
    ''' </summary>
    Private Const Rkv As String = "100200-003-012"

    ''' <summary>
    ''' The form is shown, and messages are pumped for up to 10 s until the preview holds a frame.
    ''' Capture is then clicked, which must hide the form without logging anything.
    ''' </summary>
    Private Shared Sub TakePhoto(folder As String, ds As TORTERIODataSource)
        TORTERIO.LogHandler.Entries.Clear()
        Using frm As New GarlaRen.Webcam(Rkv, folder, ds)
            frm.Show()
            Dim preview = CType(frm.Controls.Find("PictureBox1", True).Single, PictureBox)
            Dim until = Now.AddSeconds(10)
            Do While preview.Image Is Nothing AndAlso Now < until
                Application.DoEvents() : Threading.Thread.Sleep(20)
            Loop
            CType(frm.Controls.Find("cmdCapture", True).Single, Button).PerformClick()
            Application.DoEvents()
            Assert.False(frm.Visible)
        End Using
        Assert.Empty(TORTERIO.LogHandler.Entries)
    End Sub

    Private Shared Sub AssertFrame(data As Byte())
        ' Every saved frame must be a 320×240 JPEG.
        Using img = Image.FromStream(New MemoryStream(data))
            Assert.Equal(Imaging.ImageFormat.Jpeg.Guid, img.RawFormat.Guid)
            Assert.Equal(New Size(320, 240), img.Size)
        End Using
    End Sub

    <Fact>
    Public Sub WithAFolderThePhotoIsSavedThereUnderTheCamerasName()
        ' A unique temp folder ensures the single file found is the one this photo produced.
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N"))).FullName
        TakePhoto(folder, New TORTERIODataSource)
        Dim file = Directory.GetFiles(folder).Single
        ' The expected name is the RKV id with underscores, today's date as yyyyMMdd, then the
        ' thumbnail suffix.
        Assert.Equal("100200_003_012_" & Now.ToString("yyyyMMdd") & ".ISHTHUMB_320_240.JPG", Path.GetFileName(file))
        AssertFrame(IO.File.ReadAllBytes(file))
    End Sub

    <Fact>
    Public Sub WithoutAFolderThePhotoBecomesADocumentOfTheCamera()
        Dim ds As New TORTERIODataSource
        ' With an empty folder, the frame is stored as a document keyed by the camera's RKV id. It
        ' is read back by that document's ID.
        TakePhoto(String.Empty, ds)
        Dim row = FMDocuments.SelectDocuments(ds, Documents.DocumentHelper.DocumentKeyType.RKVId, Rkv).Rows.Cast(Of DataRow).Single
        AssertFrame(Documents.DocumentHelper.GetDocumentWeb(CInt(row("ID")), ds, True).Data)
    End Sub
End Class
