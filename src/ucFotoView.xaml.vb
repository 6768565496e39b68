Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Baudokumentation.Core
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Baudoku
Imports TORTERIO.TORTERIO2DEngine.TORTERIODocuments
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.XMLStructure.XMLDocument

''' <summary>
''' Camera screen for the normal photos. It lists the selected camera's photos between the two
''' dates and shows the chosen one in fpFotoPos, where ucBaudokMain adds its defect markers.
''' </summary>
Public Class ucFotoView

    ''' <summary>
    ''' The selected camera and all its photos. ClearCache empties the list, so the photos are read
    ''' again for the next camera; the date filter only picks from it.
    ''' </summary>
    Private m_Kamera As ISHGBase
    Private m_Fotos As List(Of BauFoto360)
    Private m_CurrentDate As DateTime?
    Private m_NewWithFoto As Boolean = False

    Public Event OnUpdateGrippointPos(base As ISHGBase, doc As ISHGDocument)

#Region "Buttons"
    Public Overrides ReadOnly Property ButtonNew As Button
        Get
            Return cmdNew
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonNewAndFoto As Button
        Get
            Return cmdNewFoto
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonSave As Button
        Get
            Return cmdSave
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonCancel As Button
        Get
            Return cmdCancel
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonMovePos As Button
        Get
            Return cmdCamUpdatePos
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonUpdatePos As Button
        Get
            Return cmdCamsUpdatePos
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonCancelMove As Button
        Get
            Return cmdCancelMove
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonMangVerortungNeu As Button
        Get
            Return btnVerortungNeu
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonMangVerortungSave As Button
        Get
            Return btnVerortungSave
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonMangVerortungDelete As Button
        Get
            Return btnVerortungDelete
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonDeleteCam As Button
        Get
            Return cmdDelete
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonCamDoc As Button
        Get
            Return cmdDocuments
        End Get
    End Property
    ''' <summary>
    ''' A normal camera takes its photo with the webcam.
    ''' </summary>
    Public Overrides ReadOnly Property ButtonTakePhoto360 As Button
        Get
            Return cmdFoto
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonDeleteCurrentFoto As Button
        Get
            Return cmdDeleteFoto
        End Get
    End Property
#End Region

    Public Overrides Property Current360DokuInfo As Doku360Info = New Doku360Info

    ''' <summary>
    ''' The date of the last shown photo, so that the next camera opens at the same day; it stays
    ''' when ClearCache or NoCamSelected empty the list.
    ''' </summary>
    Public ReadOnly Property CurrentDate As DateTime?
        Get
            Return m_CurrentDate
        End Get
    End Property

    Public Sub ClearCache()
        m_Fotos = Nothing
        lbFotos.ItemsSource = Nothing
    End Sub

    ''' <summary>
    ''' Without a selected camera no camera's photos are listed or shown.
    ''' </summary>
    Public Overrides Sub NoCamSelected()
        MyBase.NoCamSelected()
        m_Kamera = Nothing
        ClearCache()
    End Sub

    Public Overrides Function LoadImages(base As ISHGBase, Optional selectedDate As DateTime? = Nothing) As Boolean
        m_Kamera = base
        If m_Fotos Is Nothing Then
            m_Fotos = LoadFotos(base)
        End If
        ' A missing or unreadable date leaves that side of the filter open.
        Dim minDate = If(ReadDate(lbMinDate), Date.MinValue)
        Dim maxDate = If(ReadDate(lbMaxDate), Date.MaxValue)
        Dim fotos = m_Fotos.Where(Function(f) f.FotoDate.Value.Date >= minDate AndAlso f.FotoDate.Value.Date <= maxDate).ToList()
        lbFotos.ItemsSource = fotos
        lbFotos.SelectedItem = FindFotoOfDay(fotos, selectedDate)
        Return fotos.Count > 0
    End Function

    ''' <summary>
    ''' The photo taken on the given day, else the newest.
    ''' </summary>
    Friend Shared Function FindFotoOfDay(fotos As List(Of BauFoto360), day As DateTime?) As BauFoto360
        Return If(fotos.FirstOrDefault(Function(f) day.HasValue AndAlso f.FotoDate.Value.Date = day.Value.Date), fotos.FirstOrDefault())
    End Function

    ''' <summary>
    ''' A camera's photos, newest first: its documents (key type RKVId) and the
    ''' "RKV_yyyyMMdd.ISHTHUMB_w_h.JPG" files that Webcam saves in the plan's folder. With a cache
    ''' folder the documents are also written there as files, for the 360° viewer to serve.
    ''' </summary>
    Friend Shared Function LoadFotos(kamera As ISHGBase, Optional cacheFolder As String = Nothing) As List(Of BauFoto360)
        Dim fotos As New List(Of BauFoto360)
        Dim ds = FMBauDoku.DataSource
        Dim docs = FMDocuments.SelectDocuments(ds, Documents.DocumentHelper.DocumentKeyType.RKVId, kamera.RKVId)
        For Each row As DataRow In docs.Rows
            Dim doc = Documents.DocumentHelper.GetDocumentWeb(CInt(row("ID")), ds, True)
            Dim name = doc.Id & "." & doc.Ext.TrimStart("."c)
            Try
                Dim img = Drawing.Image.FromStream(New MemoryStream(doc.Data))
                Dim foto = New BauFoto360 With {.IsDoc = True, .DocId = doc.Id, .Image = img, .FotoDate = If(ImgHelper.GetImageDate(img), doc.FileCreateDate),
                                                .FotoNameWihtoutThumb = name, .FotoBaudokuDirName = String.Empty, .StandpunktRkvId = kamera.RKVId}
                If cacheFolder IsNot Nothing Then
                    Directory.CreateDirectory(cacheFolder)
                    File.WriteAllBytes(Path.Combine(cacheFolder, name), doc.Data)
                    foto.FotoPath = Path.Combine(cacheFolder, name)
                    foto.FotoParentFolder = cacheFolder
                    foto.CanDelete = True
                End If
                fotos.Add(foto)
            Catch ex As ArgumentException
                ' A document that is no image is not listed.
            End Try
        Next

        Dim dwgPath = XMLDoc.CurrentXMLDoc?.DWGPath
        If Not String.IsNullOrEmpty(dwgPath) AndAlso Directory.Exists(Path.GetDirectoryName(dwgPath)) Then
            Dim planFolder = Path.GetDirectoryName(dwgPath)
            For Each filePath In Directory.GetFiles(planFolder, kamera.RKVId.Replace("-", "_") & "_*.ISHTHUMB_*")
                ' Read through a copy, so that Webcam can overwrite the file later.
                Dim img = Drawing.Image.FromStream(New MemoryStream(File.ReadAllBytes(filePath)))
                Dim name = Path.GetFileName(filePath)
                fotos.Add(New BauFoto360 With {.FotoPath = filePath, .FotoParentFolder = planFolder, .Image = img,
                                               .FotoDate = If(ImgHelper.GetImageDate(img), File.GetLastWriteTime(filePath)),
                                               .FotoNameWihtoutThumb = name.Substring(0, name.IndexOf(".ISHTHUMB")) & Path.GetExtension(name),
                                               .FotoBaudokuDirName = planFolder, .StandpunktRkvId = kamera.RKVId})
            Next
        End If
        Return fotos.OrderByDescending(Function(f) f.FotoDate).ToList()
    End Function

    ''' <summary>
    ''' The filter dates are written as ucBaudokMain sets them, "dd.MM.yyyy".
    ''' </summary>
    Private Shared Function ReadDate(dateField As TextBox) As Date?
        Dim result As Date
        If Date.TryParseExact(dateField.Text, "dd.MM.yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, result) Then
            Return result
        End If
        Return Nothing
    End Function

    Private Sub lbDate_TextChanged(sender As Object, e As TextChangedEventArgs)
        If m_Kamera IsNot Nothing Then
            LoadImages(m_Kamera, CurrentDate)
        End If
    End Sub

    ''' <summary>
    ''' The photo is shown here first; ucBaudokMain then swaps in the full-size file, if there is
    ''' one, and draws the photo's defect markers.
    ''' </summary>
    Private Sub lbFotos_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim foto = CType(lbFotos.SelectedItem, BauFoto360)
        If foto IsNot Nothing Then m_CurrentDate = foto.FotoDate
        fpFotoPos.Foto = foto?.Image
        ucBaudokMain.SelectedBauDokuImage = foto
    End Sub

    ''' <summary>
    ''' Shows a photo stored as a document, first selecting the camera it is attached to (the
    ''' document's key). thumbPath is not needed for it.
    ''' </summary>
    Public Sub SelectImage(thumbPath As String, docId As Integer)
        ShowKamera(Documents.DocumentHelper.GetDocumentWeb(docId, FMBauDoku.DataSource, False)?.Key)
        ShowFoto(m_Fotos?.FirstOrDefault(Function(f) f.IsDoc AndAlso f.DocId = docId))
    End Sub

    ''' <summary>
    ''' Shows a photo of the camera rkvId from the plan's folder, first selecting that camera. path
    ''' is the position's folder and file name, as SaveMangelVerortung stores them.
    ''' </summary>
    Public Sub SelectImage(rkvId As String, path As String)
        ShowKamera(rkvId)
        ShowFoto(m_Fotos?.FirstOrDefault(Function(f) Not f.IsDoc AndAlso IO.Path.Combine(f.FotoBaudokuDirName, f.FotoNameWihtoutThumb) = path))
    End Sub

    ''' <summary>
    ''' Another camera than the shown one is selected in the plan, so that ucBaudokMain loads its
    ''' photos (SelectedGraphElementsChanged) and reads their markers under it.
    ''' </summary>
    Private Sub ShowKamera(rkvId As String)
        If m_Kamera Is Nothing OrElse m_Kamera.RKVId <> rkvId Then
            SelectKamera(rkvId)
        End If
    End Sub

    Private Sub ShowFoto(foto As BauFoto360)
        If foto IsNot Nothing Then
            ' A photo outside the date filter widens the filter to its day.
            If ReadDate(lbMinDate) > foto.FotoDate.Value.Date Then lbMinDate.Text = foto.FotoDate.Value.ToString("dd.MM.yyyy")
            If ReadDate(lbMaxDate) < foto.FotoDate.Value.Date Then lbMaxDate.Text = foto.FotoDate.Value.ToString("dd.MM.yyyy")
            lbFotos.SelectedItem = foto
        End If
    End Sub

#Region "Kamera"
    Private Sub cmdNew_Click(sender As Object, e As RoutedEventArgs)
        m_NewWithFoto = sender Is cmdNewFoto
        StartNewCam()
    End Sub

    Private Sub cmdSave_Click(sender As Object, e As RoutedEventArgs)
        Dim newKamera = AddedSymbol
        If SaveNewCam(FMBauDoku.DataSource) AndAlso m_NewWithFoto Then
            TakeFoto(newKamera)
        End If
        m_NewWithFoto = False
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs)
        m_NewWithFoto = False
        CancelNewCam(FMBauDoku.DataSource)
    End Sub

    Private Sub cmdDelete_Click(sender As Object, e As RoutedEventArgs)
        DeleteCam(FMBauDoku.DataSource)
    End Sub

    Private Sub cmdDocuments_Click(sender As Object, e As RoutedEventArgs)
        CamDocuments(FMBauDoku.DataSource)
    End Sub

    Private Sub cmdFoto_Click(sender As Object, e As RoutedEventArgs)
        TakeFoto(m_Kamera)
    End Sub

    Private Sub cmdDeleteFoto_Click(sender As Object, e As RoutedEventArgs)
        DeleteFoto(FMBauDoku.DataSource, lbFotos.SelectedItem)
    End Sub

    Private Sub cmdShowMenu_Click(sender As Object, e As RoutedEventArgs)
        ShowSettingsMenu(spSettings, cmdShowMenuContent)
    End Sub

    ''' <summary>
    ''' Without a folder the webcam attaches its photo to the camera as a document.
    ''' </summary>
    Private Sub TakeFoto(kamera As ISHGBase)
        If kamera IsNot Nothing AndAlso kamera.RKVId <> String.Empty Then
            Using frm As New Webcam(kamera.RKVId, String.Empty, FMBauDoku.DataSource)
                frm.ShowDialog()
            End Using
            RaiseOnSelectedGraphElementsChanged()
        End If
    End Sub

    Public Sub MouseAction(sender As Object, e As EngineMouseEventArgs)
        BaseMouseAction(e, 0)
    End Sub

    ''' <summary>
    ''' The angles change in the viewers without a selection change, so the view grip of a selected
    ''' 360° camera is brought up to date on each drawing.
    ''' </summary>
    Public Sub ExtDraw(sender As Object, e As ExternalDrawObjectsEventArgs, dokuInfo As Doku360Info)
        Dim doc = XMLDoc.CurrentXMLDoc?.GraphDoc
        If doc?.SelectedObjects?.Count = 1 Then
            Dim kamera = CType(doc.SelectedObjects(0), ISHGBase)
            If Baudoku.Base.Check360KameraBlockName(kamera.BlockName) Then
                RaiseEvent OnUpdateGrippointPos(kamera, doc)
            End If
        End If
    End Sub
#End Region

#Region "Mangelverortung"
    Public Overrides Sub NewMangelVerortung()
        If MaengelViewModel?.SelectedMangel Is Nothing OrElse lbFotos.SelectedItem Is Nothing Then
            MsgBox("Bitte wählen Sie zuerst einen Mangel und ein Foto aus!", MsgBoxStyle.Information, "Mangel positionieren...")
        Else
            ' A right click in the photo sets the position.
            fpFotoPos.CurrentMarker = Nothing
            fpFotoPos.AllowPos = True
            ButtonMangVerortungNeu.Visibility = Visibility.Collapsed
            ButtonMangVerortungSave.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' The position is stored in image pixels with the photo's file and folder name (and its
    ''' document id), as ucBaudokMain reads a photo's markers back.
    ''' </summary>
    Public Overrides Sub SaveMangelVerortung()
        Dim foto = CType(lbFotos.SelectedItem, BauFoto360)
        If foto IsNot Nothing AndAlso fpFotoPos.CurrentMarker IsNot Nothing AndAlso BaseSaveMangelVerortung() Then
            Dim pos = fpFotoPos.CurrentMarker.Position
            FMBauDoku.MangelPosition.InsertPosition(FMBauDoku.DataSource, CType(MaengelViewModel.SelectedMangel("MANGEL_UID"), Guid), XMLDoc.CurrentXMLDoc.DWGPath, XMLDoc.CurrentXMLDoc.XMLPath, pos.X, pos.Y, 0.0, "GG", If(foto.IsDoc, foto.DocId, 0), foto.FotoNameWihtoutThumb, foto.FotoBaudokuDirName, m_Kamera.RKVId, 0.0, False)
            MaengelViewModel.DrawingRefViewModel.UpdateRefs()
            ReloadMarker(foto)
        End If
    End Sub

    ''' <summary>
    ''' Removes the selected defect's positions in the shown photo.
    ''' </summary>
    Private Sub btnVerortungDelete_Click(sender As Object, e As RoutedEventArgs)
        Dim foto = CType(lbFotos.SelectedItem, BauFoto360)
        If foto IsNot Nothing AndAlso MaengelViewModel?.SelectedMangel IsNot Nothing Then
            Dim positions = FMBauDoku.MangelPosition.SelectPosition(FMBauDoku.DataSource, m_Kamera.RKVId, MaengelViewModel.SelectedMangel("MANGEL_UID").ToString(), foto.FotoNameWihtoutThumb, foto.FotoBaudokuDirName, FMBauDoku.MangelPosRefType.Foto, False)
            For Each row As DataRow In positions.Rows
                MaengelViewModel.DeletePositionIn360Foto(CType(row("POS_UID"), Guid))
            Next
            ReloadMarker(foto)
        End If
        StopMangelVerortung()
    End Sub

    Public Overrides Sub StopMangelVerortung()
        fpFotoPos.AllowPos = False
        fpFotoPos.CurrentMarker = Nothing
        BaseStopMangelVerortung()
    End Sub

    Private Sub ReloadMarker(foto As BauFoto360)
        fpFotoPos.AllowPos = False
        ' A new selection makes ucBaudokMain read the photo's markers again.
        ucBaudokMain.SelectedBauDokuImage = Nothing
        ucBaudokMain.SelectedBauDokuImage = foto
    End Sub
#End Region

End Class
