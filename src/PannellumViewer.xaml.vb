Imports CefSharp
Imports CefSharp.Wpf
Imports Baudokumentation.Core
Imports RKVView.BLL
Imports DOX.Framework.Core
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Baudoku
Imports GarlaRen.PointCloudViewer
Imports TORTERIO.PlugInLib
Imports System.IO
Imports DOX.Framework.Core.DataSettings
Imports Markup.Core
Imports TORTERIO.BLL.FMBauDoku
Imports System.ComponentModel
Imports System.Web

Partial Public Class PannellumViewer
    Implements INotifyPropertyChanged

#Region "Members"
    Private Const ConstPannellumURL As String = "http://localhost/Pannellum/"
    Private Const ConstFotoURL As String = "http://localhost/Baudoku_Fotos/"
    Private Const ConstDoxSymbolURL As String = "http://localhost/DoxSymbole/"

    Private Const KeyVerortungsHotSpot As String = "verortungshotspot"

    Public WithEvents Browser As ChromiumWebBrowser
    Private WithEvents m_ResourceHandler As CEFResourceHandler
    Private WithEvents m_CallBackObject As PannellumCallbackObject

    Private m_FotoPath As String = ""
    Private m_CurrentFotos As List(Of BauFoto360)
    Private m_CurrentIndex As Integer = 0

    Private m_Pitch As Double = 0
    ''' <summary>
    ''' The viewer starts at yaw -180 before any photo correction is applied.
    ''' </summary>
    Private m_Yaw As Double = -180
    Private m_Hfov As Double = 90
    Private m_Dragging As Boolean = False

    Private m_HotSpots As New Dictionary(Of String, HotSpot)
    Private m_VerortungsHotSpot As HotSpot = Nothing

    Private m_HotSpotsVisible As Boolean = True

    Private m_VerortungAktiv As Boolean = False

    Private m_DataSource As TORTERIODataSource

    Private m_Symbols As New List(Of String)

    Public Property VerortungAktiv As Boolean
        Get
            Return m_VerortungAktiv
        End Get
        Set(value As Boolean)
            If m_VerortungAktiv <> value Then
                m_VerortungAktiv = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("VerortungAktiv"))
            End If
        End Set
    End Property

    Public Property VerortungsHotSpot As HotSpot
        Get
            Return m_VerortungsHotSpot
        End Get
        Set(value As HotSpot)
            m_VerortungsHotSpot = value
        End Set
    End Property

    ''' <summary>
    ''' Liefert eine Übersicht über alle vorhandenen Hotspots der geladenen Fotos
    ''' In dieser Liste hier sind die Hotspots in der Richtung, in der sie ursprünglich definiert
    ''' wurden. Wenn das Foto später gedreht wird, muss die Korrektur für die Verortung
    ''' dieses Hotspots berücksichtigt werden!
    ''' </summary>
    ''' <returns>the hotspots</returns>
    Public ReadOnly Property HotSpots As Dictionary(Of String, HotSpot)
        Get
            Return m_HotSpots
        End Get
    End Property

    Private p_IsBrowserLoaded As Boolean = False

#End Region '#Region "Members"

#Region "Properties"

    Public Property SelectedElement As ISHGBase

    Public Property DoSynchedReload As Boolean = True

    Public Property CurrentDoku360Info As Doku360Info

    Public m_ScripWinkelKorrektur As Boolean = True

#End Region '#Region "Properties"

#Region "Events"
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Public Event FocusChanged As EventHandler(Of HotSpot)

#End Region '#Region "Events"

#Region "Constructor"


    Public Sub New(dataSource As TORTERIODataSource, doku360Info As Doku360Info)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_DataSource = dataSource
        Me.CurrentDoku360Info = doku360Info
    End Sub

    Private Sub PannellumViewer_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        ' Loaded can fire again when the control is re-attached. This check makes sure only one
        ' browser is ever created.
        If Browser Is Nothing Then

            If TORTERIO.PlugInLib.PlugInManager.LibCefExists = True Then

                ' CefSharp can be initialized only once per process, so the settings apply only on
                ' the first call.
                If Cef.IsInitialized Is Nothing OrElse Not Cef.IsInitialized Then
                    Dim MyCefSetting As New CefSharp.Wpf.CefSettings
                    MyCefSetting.BrowserSubprocessPath = Path.Combine(PlugInManager.LibCefPath, "CefSharp.BrowserSubprocess.exe")
                    MyCefSetting.LocalesDirPath = Path.Combine(PlugInManager.LibCefPath, "locales")
                    MyCefSetting.ResourcesDirPath = PlugInManager.LibCefPath
                    MyCefSetting.CefCommandLineArgs.Add("disable-gpu-shader-disk-cache", "1")
                    Cef.Initialize(MyCefSetting)
                End If

                Browser = New ChromiumWebBrowser()
                ' Legacy binding makes the registered callbackObj available to the page without an
                ' explicit bind call in the script.
                Browser.JavascriptObjectRepository.Settings.LegacyBindingEnabled = True
                Browser.MenuHandler = New CEFMenuHandler       'Verhindert, dass sich Fenster fehlerhaft aufriegeln.

                m_CallBackObject = New PannellumCallbackObject(Me)
                ' The object is registered before the address is set, so the page can reach
                ' callbackObj from its first load.
                Browser.JavascriptObjectRepository.Register("callbackObj", m_CallBackObject, True, BindingOptions.DefaultBinder)
                Browser.Name = "Browser"

                m_ResourceHandler = New CEFResourceHandler()
                m_ResourceHandler.AddResource(ConstPannellumURL, "Index.html")
                ' The lambda reads m_FotoPath on every request. Later changes made by SetFiles and
                ' SetCurrentFile therefore apply without registering the URL again.
                m_ResourceHandler.AddUrl(ConstFotoURL, Function() m_FotoPath, 0)
                m_ResourceHandler.AddDynamicResource(ConstDoxSymbolURL, AddressOf GetDoxSymbol)

                Browser.ResourceRequestHandlerFactory = m_ResourceHandler
                Browser.Address = ConstPannellumURL

                ' The browser is inserted at index 0, so any other children of MainGrid are drawn
                ' above it.
                MainGrid.Children.Insert(0, Browser)
            End If
        End If
    End Sub

    Private Function GetDoxSymbol(filename As String) As Byte()
        ' Symbols are looked up by file name without its extension. Example: "Pin.png" looks up
        ' "Pin".
        Dim p = Markup.Core.Markup.Instance.Paletts.GetPaletItemBySymbolName(Path.GetFileNameWithoutExtension(filename))
        If p IsNot Nothing AndAlso p.Thumbnail IsNot Nothing Then
            Using stream As New MemoryStream()
                ' The thumbnail is always encoded as PNG, whatever extension was requested.
                p.Thumbnail.Save(stream, Drawing.Imaging.ImageFormat.Png)
                Return stream.ToArray()
            End Using
        End If
        Return Nothing
    End Function

#End Region '#Region "Constructor"

#Region "Privat Consts"
    Private Class PannellumCallbackObject


        Private m_PannellumViewer As PannellumViewer

        Public Sub New(viewer As PannellumViewer)
            m_PannellumViewer = viewer
        End Sub

        Public Sub setViewAngles(pitch As Double, yaw As Double, hfov As Double)
            ' These assignments go through the property setters and raise PropertyChanged.
            ' SetViewAngles writes the fields directly and raises nothing.
            m_PannellumViewer.Pitch = pitch
            m_PannellumViewer.Yaw = yaw
            m_PannellumViewer.Hfov = hfov
        End Sub

        Public Sub setDragging(dragging As Boolean)
            m_PannellumViewer.m_Dragging = dragging
        End Sub

        Public Sub hotspotClick(id As String)
            ' Unknown ids are ignored. This includes the placement marker's key, because that
            ' marker is not in m_HotSpots.
            If m_PannellumViewer.m_HotSpots.ContainsKey(id) Then
                m_PannellumViewer.RaiseFocusChanged(m_PannellumViewer.m_HotSpots.Item(id))
            End If
        End Sub

        ''' <summary>
        ''' The yaw is wrapped once, so any value between -540 and 540 ends up within -180 to 180.
        ''' Example: 270 becomes -90.
        ''' </summary>
        Public Sub clickKoordinaten(mouseButton As Integer, pitch As Double, yaw As Double)
            If yaw > 180 Then yaw = yaw - 360
            If yaw < -180 Then yaw = yaw + 360

            ' The marker moves only while placement is active and the button value is 2.
            If m_PannellumViewer.m_VerortungAktiv AndAlso mouseButton = 2 Then

                If m_PannellumViewer.m_VerortungsHotSpot Is Nothing Then
                    ' This yaw comes from the viewer and already contains the photo correction, so
                    ' it is stored as is. AddHotSpot, by contrast, adds the correction itself.
                    m_PannellumViewer.m_VerortungsHotSpot = New HotSpot With {.point = Nothing, .title = "", .angle = yaw, .pitch = pitch, .type = HotSpotType.MangelOpen, .description = ""}
                Else
                    m_PannellumViewer.m_VerortungsHotSpot.angle = yaw
                    m_PannellumViewer.m_VerortungsHotSpot.pitch = pitch
                End If
                ' The field is written directly instead of through the property, so the change
                ' notification has to be raised by hand.
                m_PannellumViewer.RaisePropertyChanged("VerortungsHotSpot")
                m_PannellumViewer.UpdateHotspots()
            End If
        End Sub

    End Class

#End Region '#Region "Privat Consts"

#Region "Public Propertys"

    Public Property Pitch As Double
        Get
            Return m_Pitch
        End Get
        Set(value As Double)
            ' The event is raised only when the value actually changes.
            If m_Pitch <> value Then
                m_Pitch = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Pitch"))
            End If
        End Set
    End Property

    Public Property Yaw As Double
        Get
            Return m_Yaw
        End Get
        Set(value As Double)
            If m_Yaw <> value Then
                m_Yaw = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Yaw"))
            End If
        End Set
    End Property

    Public Property Hfov As Double
        Get
            Return m_Hfov
        End Get
        Set(value As Double)
            If m_Hfov <> value Then
                m_Hfov = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Hfov"))
            End If
        End Set
    End Property


    ''' <summary>
    ''' Liefert eine Übersicht über alle aktuell geladenen Fotos
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property CurrentFotos As List(Of BauFoto360)
        Get
            Return m_CurrentFotos
        End Get
    End Property


#End Region '#Region "Public Propertys"

#Region "Public Functions"

    ''' <summary>
    ''' This sets the field only. It raises no PropertyChanged and does not update the viewer.
    ''' </summary>
    Public Sub SetYawWithoutEvent(Yaw As Double)
        m_Yaw = Yaw
    End Sub

    Public Sub OnBrowserInit(sender As Object, args As Windows.DependencyPropertyChangedEventArgs) Handles Browser.IsBrowserInitializedChanged
        If CBool(args.NewValue) AndAlso Browser.IsInitialized Then
            ' The flag has to be set before Reload, because ExecuteJavaScript and RefreshViewer do
            ' nothing while it is False.
            p_IsBrowserLoaded = True
            Browser.Load(ConstPannellumURL)
            Reload(True)
        End If
    End Sub

    Public Sub DisposeBrowser()
        Try
            If Browser IsNot Nothing AndAlso Browser.IsDisposed = False Then
                Browser.Dispose()
            End If
        Catch ex As Exception
            TORTERIO.LogHandler.ShowError(GetType(PannellumViewer), "Fehler beim Dispose des Browsers!", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lädt eine Liste von Fotos in den Viewer, Laden des ersten Fotos und Leeren der Hotspots
    ''' </summary>
    ''' <param name="path">the physical path auf the folder with the photos</param>
    ''' <param name="files">that photo files to load</param>
    Public Sub SetFiles(path As String, files As List(Of BauFoto360))

        ' This must run before m_CurrentFotos is replaced below, because it reads the correction
        ' of the photo that is still current. Subtracting it turns m_Yaw back into an uncorrected
        ' yaw before the new list is loaded. It is only subtracted when SetCurrentFile added it.
        If m_ScripWinkelKorrektur = False Then
            Dim previousCorrection = Me.GetCurrentWinkelKorrektur
            m_Yaw -= previousCorrection
        End If
        '2022-01-25: Es muss zwischen den Fotos die Winkeränderung in % (Januar) im Vergleich zu absoluten Winkeländerungen im Vorzeichen(Nov.2021) berücksichtigt werden
        m_ScripWinkelKorrektur = True

        ' path must not be Nothing. A trailing backslash is added so the folder and a file name
        ' can be joined directly.
        If Not path.EndsWith("\") Then
            path &= "\"
        End If
        m_FotoPath = path

        ' ClearFotoCache runs while m_CurrentFotos still holds the previous list, so it deletes
        ' the folders of the photos being replaced, not the new ones.
        ClearFotoCache()

        If files IsNot Nothing AndAlso files.Count > 0 Then
            For Each bauFoto In files
                bauFoto.GetWinkelKorrektur(FMBauDoku.DataSource)
            Next

            m_CurrentFotos = New List(Of BauFoto360)(files)

        Else
            m_CurrentFotos = Nothing
        End If
        ClearHotSpots()
    End Sub

    ''' <summary>
    ''' Setzt das Foto mit dem angegebenen Index als aktuell ein und lädt es
    ''' </summary>
    ''' <param name="index">the index of the selected foto</param>
    Public Sub SetCurrentFile(index As Integer)

        ' m_Yaw holds the yaw with the current photo's correction added. It is first brought back
        ' to the raw yaw, and the new photo's correction is added further down. Example: yaw 10
        ' with an old correction of 30 gives -20, and a new correction of 45 gives 25. The result
        ' is not wrapped, so it can leave the range -180 to 180.
        If m_ScripWinkelKorrektur = False Then
            ' Wenn das Flag m_ScripWinkelKorrektur falsch ist, wurde schon ein Foto geladen und die Winkelkorrektur
            ' muss noch zurückgesetzt werden
            Dim previousCorrection = Me.GetCurrentWinkelKorrektur
            m_Yaw -= previousCorrection
            '2022-01-25: Es muss zwischen den Fotos die Winkeränderung in % (Januar) im Vergleich zu absoluten Winkeländerungen im Vorzeichen(Nov.2021) berücksichtigt werden
        End If
        ' From here on, m_Yaw contains this photo's correction, so the next switch has to undo it.
        m_ScripWinkelKorrektur = False
        '2022-01-25: Es muss zwischen den Fotos die Winkeränderung in % (Januar) im Vergleich zu absoluten Winkeländerungen im Vorzeichen(Nov.2021) berücksichtigt werden

        m_CurrentIndex = index
        Dim theFoto = Me.GetCurrentFoto
        If theFoto IsNot Nothing Then
            m_FotoPath = theFoto.FotoParentFolder
        End If

        '2022-01-25: Das neue Foto wird mit der Winkelkorrektur (in % jeweils auf den neuen Winkel bezogen geladen)
        m_Yaw += Me.GetCurrentWinkelKorrektur
        Reload(True)
    End Sub


    Public Function GetCurrentWinkelKorrektur() As Double
        ' This returns 0 when no photo is current, so adding or subtracting it has no effect.
        GetCurrentWinkelKorrektur = 0
        Dim theFoto = Me.GetCurrentFoto
        If theFoto IsNot Nothing Then
            GetCurrentWinkelKorrektur = theFoto.Winkelkorretur
        End If
    End Function


    ''' <summary>
    ''' Gibt die aktuelle RKV-ID des Raums zurück, in dem das Foto aufgenommen wurde
    ''' </summary>
    ''' <returns></returns>
    Public Function GetCurrentRoomRkvID() As String
        GetCurrentRoomRkvID = String.Empty
        Dim theFoto = Me.GetCurrentFoto
        If theFoto IsNot Nothing Then
            GetCurrentRoomRkvID = theFoto.ZuRaumId
        End If
    End Function


    ''' <summary>
    ''' Gibt die aktuelle RKV-ID des Stantdpunkts zurück, in dem das Foto aufgenommen wurde
    ''' </summary>
    ''' <returns></returns>
    Public Function GetCurrentStandpunktRkvID() As String
        GetCurrentStandpunktRkvID = String.Empty
        Dim theFoto = Me.GetCurrentFoto
        If theFoto IsNot Nothing Then
            GetCurrentStandpunktRkvID = theFoto.StandpunktRkvId
        End If
    End Function

    Private m_FoldersToClear As List(Of String)
    ''' <summary>
    ''' Löscht die aktuellen Fotos aus dem Cache, sofern es sich um importierte Fotos handelt
    ''' </summary>
    Private Sub ClearFotoCache()
        Try
            If m_FoldersToClear Is Nothing Then m_FoldersToClear = New List(Of String)
            ' Only folders of photos with both IsDoc and CanDelete set are deleted.
            If m_CurrentFotos IsNot Nothing AndAlso m_CurrentFotos.Count > 0 Then
                For Each Foto360 In m_CurrentFotos

                    If Foto360.IsDoc AndAlso Foto360.CanDelete AndAlso Directory.Exists(Foto360.FotoParentFolder) Then
                        Try
                            Directory.Delete(Foto360.FotoParentFolder, True)
                        Catch ex As Exception
                            'Eintrag in Liste, dass das Verzeichnis später nochmal geleert werden soll
                            If Not m_FoldersToClear.Contains(Foto360.FotoParentFolder) Then
                                m_FoldersToClear.Add(Foto360.FotoParentFolder)
                            End If
                        End Try
                    End If
                Next
            End If


            'Einträge löschen, wo direkt gelöscht werden konnte
            ' DEBUG: Direktes Löschen funktioniert nicht mit dem temporären Fotoverzeichnis
            If m_FoldersToClear.Count > 0 Then
                ' The loop runs backwards so RemoveAt does not shift entries that have not been
                ' visited yet. An entry is also dropped when its folder no longer exists.
                For i = m_FoldersToClear.Count - 1 To 0 Step -1
                    Try
                        'Löschversuch
                        If Directory.Exists(m_FoldersToClear(i)) Then
                            Directory.Delete(m_FoldersToClear(i), True)
                        End If
                        m_FoldersToClear.RemoveAt(i)
                    Catch ex As Exception
                    End Try
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Reloads the current image. Will trigger rescan of the HTML document.
    ''' </summary>
    ''' <param name="reloadBrowser">if true, the browser page is reloaded</param>
    Public Sub Reload(reloadBrowser As Boolean)
        If Not reloadBrowser Then
            ' Nothing is sent when there are no photos or the index is past the end of the list.
            If m_CurrentFotos IsNot Nothing AndAlso m_CurrentFotos.Count > m_CurrentIndex Then
                Dim foto = m_CurrentFotos(m_CurrentIndex)
                ' The photo path is made relative to its parent folder, because the foto URL
                ' resolves against m_FotoPath.
                Dim url = (ConstFotoURL & HttpUtility.UrlEncode(foto.FotoPath.Replace(foto.FotoParentFolder, ""))).Replace("\", "/")
                If Not String.IsNullOrWhiteSpace(url) Then
                    ExecuteJavaScript("openFoto({0},{1},{2});", url, m_Pitch, m_Yaw)
                    UpdateHotspots()
                End If
            End If
        Else
            RefreshViewer()
        End If
    End Sub

    ''' <summary>
    ''' Setzt die Ausrichtung des Fotos auf das Foto
    ''' </summary>
    ''' <param name="pitch"></param>
    ''' <param name="yaw"></param>
    Public Sub SetViewAngles(pitch As Double, yaw As Double)
        ' Incoming angles are ignored while the user drags, so they cannot fight the drag.
        If Not m_Dragging Then
            m_Pitch = pitch
            m_Yaw = yaw

            ' The yaw passed in is raw, and the current photo's correction is added. Example: yaw
            ' 90 with a correction of 15 is sent to the viewer as 105.
            m_Yaw += Me.GetCurrentWinkelKorrektur
            '2022-01-25: Es muss zwischen den Fotos die Winkeränderung in % (Januar) im Vergleich zu absoluten Winkeländerungen im Vorzeichen(Nov.2021) berücksichtigt werden

            ExecuteJavaScript("setViewAngles({0},{1});", m_Pitch, m_Yaw)
            ' Die Werte werden NICHT zurückgegeben, damit keine Propertychanged-Events ausgelöst werden
            ' und die Verortung daher nicht ständig aktualisiert wird
        End If
    End Sub

    ''' <summary>
    ''' Löscht alle bisherigen Hotspots
    ''' </summary>
    Public Sub ClearHotSpots()
        m_HotSpots.Clear()
    End Sub

    ''' <summary>
    ''' Fügt einen neuen Hotspot hinzu
    ''' </summary>
    ''' <param name="point">die Punktwolke</param>
    ''' <param name="title">the hotspot text</param>
    ''' <param name="angle">the yaw setting</param>
    ''' <param name="pitch">the pitch setting</param>
    ''' <param name="type">the hotspot ype</param>
    ''' <param name="description">the hotspot description</param>
    ''' <param name="tKey">key for internal identification</param>
    ''' <param name="dataRow">the current data row that is represented by this hotspot</param>
    ''' <param name="standpunktRkvId">the RKV ID of the Standpunkt of this hotspot</param>
    ''' <param name="isFaded">Gibt an, ob der Hotspot ausgeblendet angezeigt werden soll</param>
    ''' <returns></returns>
    Public Function AddHotSpot(point As TORTERIO.BLL.Baudoku.Cam360, title As String, angle As Double,
                              pitch As Double, type As TORTERIO.BLL.Baudoku.HotSpotType, description As String,
                              tKey As String, Optional dataRow As DataRow = Nothing,
                              Optional standpunktRkvId As String = "", Optional isFaded As Boolean = False,
                              Optional baseJumpPoint As TORTERIO.BLL.Baudoku.Cam360 = Nothing) As HotSpot

        ' A key that already exists is ignored, and Nothing is returned. The existing hotspot
        ' stays unchanged.
        If Not m_HotSpots.ContainsKey(tKey) Then
            ' The correction of the photo that is current at insert time is added once. Hotspots
            ' already in the dictionary are not adjusted when the photo changes later.
            angle += Me.GetCurrentWinkelKorrektur
            Dim newHotSpot = New HotSpot With {.point = point, .title = title, .angle = angle, .pitch = pitch, .type = type, .description = description, .dataRow = dataRow, .StandpunktRkvID = standpunktRkvId, .Fade = isFaded, .BaseJumpPoint = baseJumpPoint}
            m_HotSpots.Add(tKey, newHotSpot)
            Return newHotSpot
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Fügt einen neuen Hotspot hinzu auf Basis eines bestehenden Hotspot-Objekts
    ''' </summary>
    ''' <param name="key">the unique hotspot key f.e. tki and row index and type</param>
    ''' <param name="hotSpot">the hotspot to add</param>
    Public Sub AddHotSpot(key As String, hotSpot As HotSpot)
        If Not m_HotSpots.ContainsKey(key) Then
            ' This changes the angle on the caller's object. Adding the same instance again under
            ' another key adds the correction again.
            hotSpot.angle += Me.GetCurrentWinkelKorrektur
            '2022-01-25: Es muss zwischen den Fotos die Winkeränderung in % (Januar) im Vergleich zu absoluten Winkeländerungen im Vorzeichen(Nov.2021) berücksichtigt werden

            m_HotSpots.Add(key, hotSpot)
        End If
    End Sub

    ''' <summary>
    ''' Updates the hotspot display in the viewer
    ''' </summary>
    Public Sub UpdateHotspots()

        Try
            Dim filter = GetHotspotTypeFilter()
            m_Symbols.Clear()
            ' All hotspots are removed and then redrawn. m_Symbols is cleared before the loop
            ' because AddHotSpotIntoViewer fills it again.
            ExecuteJavaScript("removeHotspots();")
            If Me.m_HotSpotsVisible Then
                ' The loop iterates a copy, so changes to m_HotSpots during the loop cannot
                ' invalidate the enumeration.
                For Each entry In New Dictionary(Of String, HotSpot)(m_HotSpots)
                    AddHotSpotIntoViewer(entry.Key, entry.Value, filter)
                Next
            End If

            ' The placement marker is drawn even when hotspots are hidden. It is never stored in
            ' m_HotSpots.
            If m_VerortungAktiv AndAlso m_VerortungsHotSpot IsNot Nothing Then
                AddHotSpotIntoViewer(KeyVerortungsHotSpot, m_VerortungsHotSpot, filter)
            End If

            ' This must come after the loop, because only then does m_Symbols hold every symbol in
            ' use.
            AddSymbolStylesIntoViewer()


        Catch ex As Exception
            TORTERIO.LogHandler.ShowError(GetType(PannellumViewer), "Fehler beim Erstellen der Hotspots!", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the hotspot types to show. There is no type filter setting, so every type is shown.
    ''' </summary>
    Private Function GetHotspotTypeFilter() As HotSpotType()
        Return [Enum].GetValues(GetType(HotSpotType)).Cast(Of HotSpotType).ToArray
    End Function

    ''' <summary>
    ''' Returns the list of defect states to show according to the current filter setting
    ''' </summary>
    Private Function GetMangelStatusFilter() As MangelStatus()
        ' Only unknown_ is returned. In AddHotSpotIntoViewer, open and closed defects therefore
        ' always pass the status check.
        Return {MangelStatus.unknown_}
    End Function
    ''' <summary>
    ''' Fügt einen Hotspot mit den angegebenen Eigenschaften hinzu
    ''' </summary>
    ''' <param name="id">the internal id</param>
    ''' <param name="spot">the hotspot to add</param>
    ''' <param name="typefilter">the etypes to show</param>
    Private Sub AddHotSpotIntoViewer(id As String, spot As HotSpot, typefilter As HotSpotType())
        Dim title = spot.title
        Dim spotPitch = spot.pitch
        Dim angle = spot.angle
        Dim desc = spot.description
        Dim className As String = ""
        Dim fit = typefilter.Contains(spot.type)
        ' A value of -1 means no symbol was assigned. It is sent to the viewer as 0.
        Dim sizeFactor As Double = -1 'Skalierungsfaktor

        Select Case spot.type
            Case TORTERIO.BLL.Baudoku.HotSpotType.MangelInside
                className = "custom-pnlm-pin-inside"
            Case TORTERIO.BLL.Baudoku.HotSpotType.MangelOutside
                className = "custom-pnlm-pin-outside"
            Case TORTERIO.BLL.Baudoku.HotSpotType.Door
                className = "custom-pnlm-door"
            Case TORTERIO.BLL.Baudoku.HotSpotType.DoorCorner
                className = "custom-pnlm-door-corner"
            Case TORTERIO.BLL.Baudoku.HotSpotType.Planquadrat, TORTERIO.BLL.Baudoku.HotSpotType.Doxsymbol
                className = "custom-pnlm-gear"
                If spot.doxElement IsNot Nothing Then

                    Dim userId = TORTERIO.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID
                    Dim targetSymbolName = DataElementPosition.SelectAssignedMarkupSymbolName(m_DataSource, spot.doxElement.TypeId, DataSettings.SpecialFunctions.GetSymbRepresentation(TORTERIO.BLL.FMBauDoku.DataSource, FixedGUIDs.BAUDOK_AppSpaceUid, userId))

                    If Not String.IsNullOrWhiteSpace(targetSymbolName) Then
                        If Markup.Core.Markup.Instance.Paletts.GetPaletItemBySymbolName(targetSymbolName) IsNot Nothing Then
                            ' The symbol name is added as an extra CSS class. addElementStyles
                            ' later supplies the style for that class.
                            className &= " " & targetSymbolName
                            sizeFactor = spot.Scale
                            If Not m_Symbols.Contains(targetSymbolName) Then
                                m_Symbols.Add(targetSymbolName)
                            End If
                        End If
                    End If

                End If

            Case TORTERIO.BLL.Baudoku.HotSpotType.MangelOpen
                className = "custom-pnlm-mangel-open"
                If spot.dataRow IsNot Nothing Then
                    Dim filter = GetMangelStatusFilter()
                    ' Statuses other than closed_ and open_ keep the open class and are not
                    ' filtered.
                    Select Case spot.dataRow.Item("Status")
                        Case TORTERIO.BLL.FMBauDoku.MangelStatus.closed_
                            className = "custom-pnlm-mangel-closed"
                            If Not filter.Contains(TORTERIO.BLL.FMBauDoku.MangelStatus.closed_) AndAlso
                               Not filter.Contains(TORTERIO.BLL.FMBauDoku.MangelStatus.unknown_) Then
                                fit = False
                            End If
                        Case TORTERIO.BLL.FMBauDoku.MangelStatus.open_
                            className = "custom-pnlm-mangel-open"
                            If Not filter.Contains(TORTERIO.BLL.FMBauDoku.MangelStatus.open_) AndAlso
                               Not filter.Contains(TORTERIO.BLL.FMBauDoku.MangelStatus.unknown_) Then
                                fit = False
                            End If
                    End Select
                End If
        End Select

        If spot.Fade Then
            className &= " hot-spot-fade"
        End If

        If fit Then
            ExecuteJavaScript("addHotspot({0},{1},{2},{3},{4},{5},{6});", spotPitch, angle, title, id, className, desc, If(sizeFactor < 0, 0, sizeFactor))
        End If
    End Sub

    Private Sub AddSymbolStylesIntoViewer()
        Dim sym As String = ""
        ' Names are joined with ";" and the trailing separator is removed. Example: A and B become
        ' "A;B". With no symbols, an empty string is sent.
        For Each k In m_Symbols
            sym &= k & ";"
        Next
        sym = sym.TrimEnd(";"c)
        ExecuteJavaScript("addElementStyles({0},{1});", ConstDoxSymbolURL, sym)
    End Sub

    ''' <summary>
    ''' Steuert die Sichtbarkeit der Hotspots
    ''' </summary>
    ''' <param name="visible">if true, all hotspot are visible, otherwise, they are hidden</param>
    Public Sub SetHotspotsVisibility(visible As Boolean)
        m_HotSpotsVisible = visible
    End Sub

    ''' <summary>
    ''' Returns the current Photo
    ''' </summary>
    ''' <returns></returns>
    Public Function GetCurrentFoto() As BauFoto360
        ' When m_CurrentFotos is Nothing, the comparison yields Nothing, which If treats as False.
        If m_CurrentFotos?.Count > m_CurrentIndex Then
            Return m_CurrentFotos(m_CurrentIndex)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Calls made before the browser is initialized, or while it has no main frame, are dropped
    ''' silently and are not queued.
    ''' </summary>
    Public Sub ExecuteJavaScript(ByVal jsString As String, ParamArray params() As Object)
        'Nur ausführen, wenn der Browser auch geladen ist
        If p_IsBrowserLoaded Then
            'Javascript nur ausführen, wenn auch eine Browser Instanz existiert!
            If Browser?.GetBrowser()?.MainFrame IsNot Nothing Then
                'Hier wird das Javascript ausgeführt.
                CEFResourceHandler.ExecuteJavaScript(Browser.GetBrowser().MainFrame, jsString, params)
            End If
        End If
    End Sub

    Public Sub RefreshViewer()
        'Hole Status ob Browser geladen ist
        Dim BrowserLoaded = If(p_IsBrowserLoaded, Me.Browser?.IsBrowserInitialized, False)
        'Nur fortfahren, wenn dieser existiert here Browser geladen ist bzw. nicht existiert (isNull)
        If BrowserLoaded Is Nothing OrElse BrowserLoaded = True Then
            'Existiert here Browseraktuall?
            If Me.Browser?.GetBrowser() IsNot Nothing AndAlso BrowserLoaded IsNot Nothing Then
                Try
                    'Ist der Browser schon geladen?
                    If Me.Browser.Address <> ConstPannellumURL Then
                        'Nein muss initial geladen werden.
                        Me.Browser.Load(ConstPannellumURL)
                    Else
                        'Ja, muss aktuallisiert werden.
                        CEFResourceHandler.ExecuteJavaScript(Me.Browser.GetBrowser().MainFrame, "window.location.reload();")
                    End If
                Catch ex As Exception
                    'Fehler ignorieren
                End Try
            End If
        End If
    End Sub

#End Region '#Region "Public Functions"

#Region "Events"

    Private Sub RaiseFocusChanged(ByVal elemt As HotSpot)
        RaiseEvent FocusChanged(Me, elemt)
    End Sub

    Private Sub RaisePropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Private Sub OnBrowserFrameLoaded(sender As Object, args As FrameLoadEndEventArgs) Handles Browser.FrameLoadEnd
        ' This is raised on every FrameLoadEnd, including frames inside the page, to signal
        ' listeners that a load finished.
        RaisePropertyChanged("DoSynchedReload")
    End Sub

#End Region '#Region "Events"

End Class
