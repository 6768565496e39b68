Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Baudokumentation.Core
Imports TORTERIO
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Baudoku
Imports TORTERIO.PlugInLib
Imports TORTERIO.TORTERIO2DEngine.TORTERIODocuments
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.XMLStructure.XMLDocument

''' <summary>
''' Camera screen for the 360° photos. It shows the selected camera's photos by date in the
''' PannellumViewer, with hotspots for the neighbouring cameras and the defects placed in the photo,
''' and keeps the view angles in step with the plan and the point cloud.
''' </summary>
Public Class uc360View

    ''' <summary>
    ''' Nothing without the CEF library.
    ''' </summary>
    Private WithEvents m_PannellumViewer As PannellumViewer
    Private m_Kamera As ISHGBase
    Private m_NewWithFoto As Boolean = False

    Public Event OnViewAnglesChanged(horizontal As Double, vertical As Double, viewType As ViewerType)

    Public Sub New()
        InitializeComponent()
        m_Is360 = True
        If PlugInManager.LibCefExists() Then
            m_PannellumViewer = New PannellumViewer(FMBauDoku.DataSource, Current360DokuInfo)
            grdViewer.Children.Add(m_PannellumViewer)
        End If
    End Sub

    Public ReadOnly Property PannellumViewer As PannellumViewer
        Get
            Return m_PannellumViewer
        End Get
    End Property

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
    Public Overrides ReadOnly Property ButtonTakePhoto360 As Button
        Get
            Return cmdFoto360
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonDeleteCurrentFoto As Button
        Get
            Return cmdDeleteFoto
        End Get
    End Property
#End Region

    ''' <summary>
    ''' ucBaudokMain refills its rooms on each plan change.
    ''' </summary>
    Public Overrides Property Current360DokuInfo As Doku360Info = New Doku360Info

    ''' <summary>
    ''' The camera's documents are written into a new cache folder; the viewer deletes the folder of
    ''' the photos it replaces.
    ''' </summary>
    Public Overrides Function LoadImages(base As ISHGBase, Optional selectedDate As DateTime? = Nothing) As Boolean
        If m_PannellumViewer Is Nothing Then Return False
        m_Kamera = base
        Dim cacheFolder = Path.Combine(Path.GetTempPath(), "Baudoku360", Guid.NewGuid().ToString())
        Dim fotos = ucFotoView.LoadFotos(base, cacheFolder)
        m_PannellumViewer.SetFiles(cacheFolder, fotos)
        cbFotoDatum.ItemsSource = fotos
        cbFotoDatum.SelectedItem = ucFotoView.FindFotoOfDay(fotos, selectedDate)
        If fotos.Count = 0 Then
            ' Clears the photo of the previous camera.
            ShowFoto()
        End If
        Return fotos.Count > 0
    End Function

    Private Sub cbFotoDatum_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If cbFotoDatum.SelectedIndex >= 0 Then
            ShowFoto()
        End If
    End Sub

    ''' <summary>
    ''' The viewer reloads its page; once loaded, ViewerPropertyChanged opens the photo with the
    ''' hotspots set here.
    ''' </summary>
    Private Sub ShowFoto()
        m_PannellumViewer.SetCurrentFile(System.Math.Max(cbFotoDatum.SelectedIndex, 0))
        LoadHotspots()
    End Sub

    ''' <summary>
    ''' Neighbouring 360° cameras less than 15 units away are pins, "inside" in the camera's own
    ''' room; a click on one selects it. The defects placed in the photo follow. The viewer adds the
    ''' photo's angle correction to each.
    ''' </summary>
    Private Sub LoadHotspots()
        m_PannellumViewer.ClearHotSpots()
        Dim foto = m_PannellumViewer.GetCurrentFoto()
        If foto Is Nothing Then Exit Sub

        Dim roomId = Baudokumentation.Core.Base.ZuRaumIdFromElement(Current360DokuInfo, m_Kamera)
        Dim neighbours = From kamera In XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.Cast(Of ISHGBase)()
                       Where kamera.GewerkID = 1001 AndAlso Baudoku.Base.Check360KameraBlockName(kamera.BlockName) AndAlso kamera.RKVId <> m_Kamera.RKVId AndAlso
                           TORTERIO.TORTERIO2DEngine.Math.Math.GetDist2d(m_Kamera, kamera) < 15
        For Each kamera In neighbours
            ' The plan grip turns by Theta = -angle - 90 and the viewer's yaw is Theta - 180.
            Dim yaw = -TORTERIO.TORTERIO2DEngine.Math.Math.RadToDegree(TORTERIO.TORTERIO2DEngine.Math.Math.AngleFromXAxis(m_Kamera, kamera)) - 270
            Dim spotType = If(Baudokumentation.Core.Base.ZuRaumIdFromElement(Current360DokuInfo, kamera) = roomId, HotSpotType.MangelInside, HotSpotType.MangelOutside)
            m_PannellumViewer.AddHotSpot(Nothing, Right(kamera.RKVId, 3), yaw, 0, spotType, kamera.RKVId, "KAMERA_" & kamera.RKVId, standpunktRkvId:=kamera.RKVId)
        Next

        Dim positions = FMBauDoku.MangelPosition.SelectPosition(FMBauDoku.DataSource, m_Kamera.RKVId, foto.FotoNameWihtoutThumb, foto.FotoBaudokuDirName, FMBauDoku.MangelPosRefType.Foto360, False)
        If positions IsNot Nothing Then
            For Each row As DataRow In positions.Rows
                ' X is the yaw without the correction and Y the pitch (SaveMangelVerortung).
                m_PannellumViewer.AddHotSpot(Nothing, row("MANGEL_TEXT").ToString(), CDbl(row("X")), CDbl(row("Y")), HotSpotType.MangelOpen, String.Empty, row("POS_UID").ToString(), row)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The page calls back on the browser's thread.
    ''' </summary>
    Private Sub m_PannellumViewer_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles m_PannellumViewer.PropertyChanged
        Dispatcher.InvokeAsync(Sub() ViewerPropertyChanged(e.PropertyName))
    End Sub

    Private Sub ViewerPropertyChanged(name As String)
        Select Case name
            Case "Pitch", "Yaw"
                ' The reverse of ucBaudokMain.OnViewAnglesChanged, which gives the viewer pitch
                ' 90 - Phi and yaw Theta - 180; the viewer's yaw carries the photo's correction.
                RaiseEvent OnViewAnglesChanged(m_PannellumViewer.Yaw - m_PannellumViewer.GetCurrentWinkelKorrektur() + 180, 90 - m_PannellumViewer.Pitch, ViewerType.Foto360)
            Case "Hfov"
                ucBaudokMain.Hfov = m_PannellumViewer.Hfov
            Case "DoSynchedReload"
                ' The page has loaded: open the current photo with its hotspots.
                If m_PannellumViewer.DoSynchedReload Then
                    m_PannellumViewer.Reload(False)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' A defect's hotspot selects the defect in the list (through ucBaudokMain), a camera's
    ''' hotspot selects that camera and so opens its photos.
    ''' </summary>
    Private Sub m_PannellumViewer_FocusChanged(sender As Object, spot As HotSpot) Handles m_PannellumViewer.FocusChanged
        Dispatcher.InvokeAsync(Sub()
                                   If spot.dataRow IsNot Nothing Then
                                       SessionService.Set("FOTODOK_GoToMangel", spot.dataRow("MANGEL_UID").ToString())
                                   Else
                                       SelectKamera(spot.StandpunktRkvID)
                                   End If
                               End Sub)
    End Sub

#Region "Kamera"
    Private Sub cmdNew_Click(sender As Object, e As RoutedEventArgs)
        m_NewWithFoto = sender Is cmdNewFoto
        StartNewCam()
    End Sub

    Private Async Sub cmdSave_Click(sender As Object, e As RoutedEventArgs)
        Dim newKamera = AddedSymbol
        Dim withFoto = m_NewWithFoto
        m_NewWithFoto = False
        If SaveNewCam(FMBauDoku.DataSource) AndAlso withFoto AndAlso newKamera IsNot Nothing Then
            ' TakePhoto360 takes the photo for the selected camera.
            newKamera.SelectMe(False)
            Await TakePhoto360(FMBauDoku.DataSource, lbStatus)
        End If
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

    Private Async Sub cmdFoto360_Click(sender As Object, e As RoutedEventArgs)
        Await TakePhoto360(FMBauDoku.DataSource, lbStatus)
    End Sub

    Private Sub cmdDeleteFoto_Click(sender As Object, e As RoutedEventArgs)
        DeleteFoto(FMBauDoku.DataSource, m_PannellumViewer?.GetCurrentFoto())
    End Sub

    Private Sub cmdShowMenu_Click(sender As Object, e As RoutedEventArgs)
        ShowSettingsMenu(spSettings, cmdShowMenuContent)
    End Sub

    Private Sub cmdRundgaenge_Click(sender As Object, e As RoutedEventArgs)
        Dim rundgaenge = New W360Rundgaenge(FMBauDoku.DataSource, Current360DokuInfo)
        rundgaenge.Show()
    End Sub

    Private Sub btnDevToolsPannellum_Click(sender As Object, e As RoutedEventArgs)
        CefSharp.WebBrowserExtensions.ShowDevTools(m_PannellumViewer.Browser.GetBrowser(), Nothing, 0, 0)
    End Sub

    Public Sub MouseAction(sender As Object, e As EngineMouseEventArgs)
        BaseMouseAction(e, 0)
    End Sub
#End Region

#Region "Mangelverortung"
    Public Overrides Sub NewMangelVerortung()
        If MaengelViewModel?.SelectedMangel Is Nothing OrElse m_PannellumViewer?.GetCurrentFoto() Is Nothing Then
            MsgBox("Bitte wählen Sie zuerst einen Mangel und ein 360° Foto aus!", MsgBoxStyle.Information, "Mangel positionieren...")
        Else
            ' A right click in the photo sets the position.
            m_PannellumViewer.VerortungsHotSpot = Nothing
            m_PannellumViewer.VerortungAktiv = True
            ButtonMangVerortungNeu.Visibility = Visibility.Collapsed
            ButtonMangVerortungSave.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Stores X as the yaw without the photo's correction and Y as the pitch, as ucBaudokMain turns
    ''' the viewer to them; a position the defect already has in this photo is moved.
    ''' </summary>
    Public Overrides Sub SaveMangelVerortung()
        Dim spot = m_PannellumViewer?.VerortungsHotSpot
        Dim foto = m_PannellumViewer?.GetCurrentFoto()
        If spot IsNot Nothing AndAlso foto IsNot Nothing AndAlso BaseSaveMangelVerortung() Then
            Dim positions = SelectMangelPositions(foto)
            Dim posUid = If(positions IsNot Nothing AndAlso positions.Rows.Count > 0, CType(positions.Rows(0)("POS_UID"), Guid), Guid.Empty)
            MaengelViewModel.SavePositionIn360Foto(posUid, CType(MaengelViewModel.SelectedMangel("MANGEL_UID"), Guid), m_Kamera.RKVId, spot.angle - m_PannellumViewer.GetCurrentWinkelKorrektur(), spot.pitch,
                                                   foto.FotoNameWihtoutThumb, foto.FotoBaudokuDirName, docId:=If(foto.IsDoc, foto.DocId, -1))
            m_PannellumViewer.VerortungAktiv = False
            LoadHotspots()
            m_PannellumViewer.UpdateHotspots()
        End If
    End Sub

    ''' <summary>
    ''' Removes the selected defect's positions in the shown photo.
    ''' </summary>
    Private Sub btnVerortungDelete_Click(sender As Object, e As RoutedEventArgs)
        Dim foto = m_PannellumViewer?.GetCurrentFoto()
        If foto IsNot Nothing AndAlso MaengelViewModel?.SelectedMangel IsNot Nothing Then
            For Each row As DataRow In SelectMangelPositions(foto).Rows
                MaengelViewModel.DeletePositionIn360Foto(CType(row("POS_UID"), Guid))
            Next
            LoadHotspots()
        End If
        StopMangelVerortung()
    End Sub

    Public Overrides Sub StopMangelVerortung()
        If m_PannellumViewer IsNot Nothing Then
            m_PannellumViewer.VerortungAktiv = False
            m_PannellumViewer.UpdateHotspots()
        End If
        BaseStopMangelVerortung()
    End Sub

    ''' <summary>
    ''' The selected defect's positions in the photo, read as ucBaudokMain.ShowMangelPos360 reads
    ''' them.
    ''' </summary>
    Private Function SelectMangelPositions(foto As BauFoto360) As DataTable
        Return FMBauDoku.MangelPosition.SelectPosition(FMBauDoku.DataSource, m_Kamera.RKVId, MaengelViewModel.SelectedMangel("MANGEL_UID").ToString(), foto.FotoNameWihtoutThumb, foto.FotoBaudokuDirName, FMBauDoku.MangelPosRefType.Foto360, False)
    End Function
#End Region

End Class
