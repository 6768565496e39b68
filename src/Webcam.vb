' Shows a live webcam preview and, on capture, stamps the latest frame with the current time as
' EXIF data, then saves it as a JPEG. The JPEG goes either to a file in the given directory or
' into a new document keyed by the RKV id. Load creates and starts the capture, and each
' ImageCaptured event replaces m_Image and the preview. The capture button reads m_Image, so a
' frame must have arrived first. Closing the form stops the capture.
Imports System.Drawing.Imaging
Imports System.IO
Imports TORTERIO.BLL

Public Class Webcam

    Private m_WebCam As WebCam_Capture.WebCamCapture
    Private m_RKVId As String
    Private m_Dir As String
    Private m_ds As TORTERIO.XMLStructure.TORTERIODataSource
    Private m_Image As Image

    Public Sub New(ByVal RKVId As String, Directory As String, ds As TORTERIO.XMLStructure.TORTERIODataSource)
        InitializeComponent()
        m_RKVId = RKVId
        m_Dir = Directory
        m_ds = ds

    End Sub

    Private Sub Webcam_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Capture runs until the form closes, so it is stopped here.
        m_WebCam.Stop()
    End Sub

    Public Sub Webcam_Load() Handles MyBase.Load
        m_WebCam = New WebCam_Capture.WebCamCapture
        ' The handler is attached before Start so that frames from the first one onward reach
        ' m_Image.
        AddHandler m_WebCam.ImageCaptured, AddressOf WebCam_ImageCaptured
        m_WebCam.Stop()
        m_WebCam.TimeToCapture_milliseconds = 20
        m_WebCam.Start(m_WebCam.FrameNumber)
    End Sub

    Private Sub cmdCapture_Click(sender As Object, e As EventArgs) Handles cmdCapture.Click
        Try
            'ExifData
            Dim ep = My.Resources.FakeImage.PropertyItems(0)
            ' A PropertyItem is taken from a resource image and reused; id 306 is the EXIF
            ' DateTime tag.
            ep.Id = 306

            Dim data As String = Now().ToString("yyyy:MM:dd HH:mm:ss")
            Dim encoding As New System.Text.ASCIIEncoding()
            Dim bytes As Byte() = encoding.GetBytes(data.ToCharArray())
            ' The format gives 19 ASCII characters, and this grows the array to 20, leaving a
            ' trailing zero byte.
            ReDim Preserve bytes(19)
            ep.Value = bytes
            m_Image.SetPropertyItem(ep)

            ' With a directory, the file name joins the RKV id (dashes replaced by underscores),
            ' the first 8 characters of the FMCommon value, and the frame's width and height.
            If m_Dir <> String.Empty Then
                'Zuordnung zu RKV soll später 
                m_Image.Save(IO.Path.Combine(m_Dir, m_RKVId.Replace("-", "_") & "_" & FMCommon.ToX14DateNulled(Now).Substring(0, 8) & ".ISHTHUMB_" & m_Image.Width & "_" & m_Image.Height & ".JPG"), ImageFormat.Jpeg)
            Else
                'Direkt Dokument hinzufügen...
                Dim doc As New TORTERIO.BLL.Documents.Document
                ' The JPEG is encoded in memory so its bytes can become the document's data.
                Using stream = New MemoryStream
                    m_Image.Save(stream, ImageFormat.Jpeg)
                    doc.Data = stream.ToArray
                End Using
                doc.Name = "Foto " & Now.ToString("yyyy.MM.dd HH:mm:ss")
                doc.DataType = Documents.DocumentHelper.DocumentDataType.FMDS_DOC_TYPE_ISO_IMG
                doc.FileCreateDate = Now
                doc.FileChangeDate = Now
                doc.Key = m_RKVId
                doc.KeyType = Documents.DocumentHelper.DocumentKeyType.RKVId
                doc.Category = MaengelViewModel.DocCatId
                doc.Word = MaengelViewModel.DocWordId
                Documents.DocumentHelper.AddDocument(doc, m_ds, TORTERIO.PlugInLib.PlugInManager.Instance, TORTERIO.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
            End If
        Catch ex As Exception
            TORTERIO.LogHandler.ShowError(GetType(Webcam), "Fehler beim Speichern des Fotos!", ex)
        End Try
        ' Runs after success and after a logged error alike, so each capture ends the dialog.
        Me.Close()
    End Sub

    Private Sub WebCam_ImageCaptured(sender As Object, e As WebCam_Capture.WebcamEventArgs)
        ' m_Image keeps the full-size frame for saving; only the preview is scaled. The previous
        ' frame and preview are no longer used and are released.
        m_Image?.Dispose()
        m_Image = e.WebCamImage
        Dim oldPreview = PictureBox1.Image
        PictureBox1.Image = New Bitmap(m_Image, PictureBox1.Width, PictureBox1.Height)
        oldPreview?.Dispose()
    End Sub

End Class
