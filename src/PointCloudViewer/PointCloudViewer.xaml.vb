' A WPF control that hosts a CefSharp Chromium browser, shows a point cloud web page through it
' and drives that page by calling functions on its PoViewerInterface script object. The Loaded
' handler creates the browser once. It routes requests under two local base addresses to the point
' cloud and geometry folders through a CEFResourceHandler. It also registers a CallbackObject as
' "callbackObj", so page script can report camera, measurement, Schnitt, annotation and room
' events back into the control. Coordinates go to the page through TransformToPointcloud and come
' back through TransformFromPointcloud; both read offsets from the PointCloudInfo.xml dictionary
' that RefreshViewer loads. Scripts issued before the browser is initialized are formatted and
' buffered, then run after the main frame has loaded and its defaults are applied.
Imports CefSharp
Imports CefSharp.Wpf
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports TORTERIO.TORTERIOGeometrics
Imports System.Xml.Linq
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.TORTERIO2DEngine.TORTERIODocuments
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Media3D
Imports TORTERIO.XMLStructure
Imports System.Threading
Imports System.Threading.Thread
Imports TORTERIO.PlugInLib
Imports TORTERIO.TORTERIO2DEngine

Namespace PointCloudViewer
    ''' <summary>
    ''' Interaktionslogik für PointCloudViewer.xaml
    ''' </summary>
    Public Class PointCloudViewer
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Base addresses of the two virtual folders. The resource handler serves requests under
        ''' them from the point cloud and geometry directories, and the point cloud address is also
        ''' the page the browser opens and reloads.
        ''' </summary>
        Private Const ConstPointCloudUrl As String = "http://localhost/Pointcloud/"
        Private Const ConstGeometryUrl As String = "http://localhost/Geometry/"

        ''' <summary>
        ''' Keys in PointCloudInfo.xml whose values are semicolon-separated lists: point cloud
        ''' folder names and geometry file names (with extension) that start selected in the lists
        ''' and are loaded when the page finishes loading.
        ''' </summary>
        Private Const ConstDefaultPointcloud As String = "DefaultPointclouds"
        Private Const ConstDefaultGeometries As String = "DefaultGeometries"


        ''' <summary>
        ''' Read from the "pointclouds" subfolder by RefreshViewer. Each child element of the root
        ''' becomes one dictionary entry, keyed by its local name and holding its text.
        ''' </summary>
        Private Const PointCloudInfoFileName As String = "PointCloudInfo.xml"
        ''' <summary>
        ''' Transform keys. OffsetX/Y/Z apply in both directions, while the ToPc and FromPc variants
        ''' are only added in TransformToPointcloud and TransformFromPointcloud respectively. A
        ''' missing key counts as 0.
        ''' </summary>
        Private Const OffsetRotationX As String = "OffsetRotationX"
        Private Const OffsetRotationY As String = "OffsetRotationY"
        Private Const OffsetRotationDegrees As String = "OffsetRotationDegrees"
        Private Const OffsetX As String = "OffsetX"
        Private Const OffsetY As String = "OffsetY"
        Private Const OffsetZ As String = "OffsetZ"
        Private Const OffsetXToPc As String = "OffsetXToPc"
        Private Const OffsetYToPc As String = "OffsetYToPc"
        Private Const OffsetZToPc As String = "OffsetZToPc"
        Private Const OffsetXFromPc As String = "OffsetXFromPc"
        Private Const OffsetYFromPc As String = "OffsetYFromPc"
        Private Const OffsetZFromPc As String = "OffsetZFromPc"

        ''' <summary>
        ''' Camera position and angles that FrameLoadEnd applies after each main-frame load. The
        ''' angles are stored in degrees and converted to radians before they are sent to the page.
        ''' </summary>
        Private Const DefaultCameraX As String = "DefaultCameraX"
        Private Const DefaultCameraY As String = "DefaultCameraY"
        Private Const DefaultCameraZ As String = "DefaultCameraZ"
        Private Const DefaultCameraHorAngle As String = "DefaultCameraHorAngle"
        Private Const DefaultCameraVerAngle As String = "DefaultCameraVerAngle"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Raised with the stored object when the page reports a click on an annotation or a
        ''' selected room whose key is known.
        ''' </summary>
        Public Event FocusChanged As EventHandler(Of ISHGBase)

        ''' <summary>
        ''' Created in the Loaded handler, and only when the CEF library exists. It stays Nothing
        ''' otherwise, so members that touch it directly need the control to have been loaded with
        ''' CEF available.
        ''' </summary>
        Public WithEvents Browser As ChromiumWebBrowser
        ''' <summary>
        ''' Held in a field so the object registered with the browser stays referenced for the
        ''' control's lifetime.
        ''' </summary>
        Private m_CallBackObject As CallbackObject

        'Camerawerte
        Private p_HorizontalAngle As Double
        ''' <summary>
        ''' Camera state as last reported by the page, in point cloud coordinates; no transform is
        ''' applied to it.
        ''' </summary>
        Private p_VerticalAngle As Double
        Private p_ViewX As Double
        Private p_ViewY As Double
        Private p_ViewZ As Double
        ''' <summary>
        ''' Measurement points in document coordinates. Each setPoints callback replaces the whole
        ''' array, and an empty or unparsable text gives an empty array.
        ''' </summary>
        Private p_MeasurePoints() As TORTERIOPoint

        ''' <summary>
        ''' Keyed by the last three characters of each RKVId. Looked up when the page reports a
        ''' click with the default-collection flag set to true. For equal keys the first point is
        ''' kept.
        ''' </summary>
        Private p_CurrentAnnotationPoints As New Dictionary(Of String, ISHGBase)
        ''' <summary>
        ''' Keyed by HID and filled by AddDoxElementAnnotations. Looked up when the page reports a
        ''' click with the flag set to false.
        ''' </summary>
        Private p_VerorteteDoxElements As New Dictionary(Of String, ISHGBase)

        ''' <summary>
        ''' Keyed by RKVId, filled by SetRoomsForRoomSelect, and looked up when the page reports a
        ''' selected room.
        ''' </summary>
        Private p_CurrentRooms As New Dictionary(Of String, ISHGBase)

        'Ordner für die Pointclouds
        Private p_PointCloudPath As String

        ''' <summary>
        ''' Declared WithEvents so that its MinDist/MaxDist change notifications can be re-raised
        ''' under this control's property names.
        ''' </summary>
        Private WithEvents p_ResourceHandler As CEFResourceHandler

        ''' <summary>
        ''' Nothing when the info file is missing or fails to load. GetDoubleFromPointCloudInfo then
        ''' yields 0 for every key, so both transforms use zero offsets and a zero rotation angle.
        ''' </summary>
        Private p_PointCloudInfo As Dictionary(Of String, String) = Nothing

        ''' <summary>
        ''' Filled either by setSchnittPunkte from the page (transformed back to document
        ''' coordinates) or by CalculateExactSchnitt from .las files. Each call replaces the list as
        ''' a whole.
        ''' </summary>
        Private p_Schnittpunkte As List(Of TORTERIOPoint)
        Private p_Schnittbox As Rect3D

        ''' <summary>
        ''' The box stays in point cloud coordinates as the page sends it; setSchnittBox does not
        ''' transform it.
        ''' </summary>
        Private p_ThreadSchnitt As Thread = Nothing

        Private p_CurrentPlacementPoint As TORTERIOPoint = Nothing

        ''' <summary>
        ''' When the SetZToSchnitt property is true, setSchnittBox also moves the camera height to
        ''' the middle of the new box.
        ''' </summary>
        Private p_SetZToSchnitt As Object = False

        ''' <summary>
        ''' Scripts already formatted with their arguments while the browser was not yet
        ''' initialized. FrameLoadEnd runs them in order and then clears the list.
        ''' </summary>
        Private p_BufferedJavascript As New List(Of String)
        'In designtime Browser = null => also KEINE NullreferenceException
        Private p_IsBrowserLoaded As Boolean = False

        ''' <summary>
        ''' The camera values below are only changed by the page callbacks; setting a view from code
        ''' goes through SetViewPosition and SetViewAngles instead.
        ''' </summary>
        Public ReadOnly Property HorizontalAngle() As Double
            Get
                Return p_HorizontalAngle
            End Get
        End Property
        Public ReadOnly Property VerticalAngle() As Double
            Get
                Return p_VerticalAngle
            End Get
        End Property
        Public ReadOnly Property ViewX() As Double
            Get
                Return p_ViewX
            End Get
        End Property
        Public ReadOnly Property ViewY() As Double
            Get
                Return p_ViewY
            End Get
        End Property
        Public ReadOnly Property ViewZ() As Double
            Get
                Return p_ViewZ
            End Get
        End Property
        Public ReadOnly Property MeasurePoints() As TORTERIOPoint()
            Get
                Return p_MeasurePoints
            End Get
        End Property
        Public ReadOnly Property SchnittPunkte() As List(Of TORTERIO.TORTERIOGeometrics.TORTERIOPoint)
            Get
                Return p_Schnittpunkte
            End Get
        End Property
        Public ReadOnly Property SchnittBox() As Rect3D
            Get
                Return p_Schnittbox
            End Get
        End Property
        ''' <summary>
        ''' The setter raises the change notification that tells listeners a placement position came
        ''' back from the page.
        ''' </summary>
        Public Property CurrentPlacingPoint() As TORTERIOPoint
            Get
                Return p_CurrentPlacementPoint
            End Get
            Set(value As TORTERIOPoint)
                p_CurrentPlacementPoint = value
                RaisePropertyChanged("CurrentPlacingPoint")
            End Set
        End Property
        ''' <summary>
        ''' These four properties are stored on the resource handler, which only exists after the
        ''' Loaded handler has created it.
        ''' </summary>
        Public Property MinDistance() As Double?
            Get
                Return p_ResourceHandler.MinDist
            End Get
            Set(value As Double?)
                p_ResourceHandler.MinDist = value

            End Set
        End Property
        Public Property MaxDistance() As Double?
            Get
                Return p_ResourceHandler.MaxDist
            End Get
            Set(value As Double?)
                p_ResourceHandler.MaxDist = value
            End Set
        End Property
        Public Property MinDistanceColor As System.Drawing.Color
            Get
                Return p_ResourceHandler.MinDistColor
            End Get
            Set(value As System.Drawing.Color)
                p_ResourceHandler.MinDistColor = value
            End Set
        End Property
        Public Property MaxDistanceColor As System.Drawing.Color
            Get
                Return p_ResourceHandler.MaxDistColor
            End Get
            Set(value As System.Drawing.Color)
                p_ResourceHandler.MaxDistColor = value
            End Set
        End Property
        ''' <summary>
        ''' Nothing until OnBrowserInit has marked the browser as initialized.
        ''' </summary>
        Private ReadOnly Property MainFrame() As IFrame
            Get
                If IsBrowserLoaded() Then
                    Return Browser.GetBrowser().MainFrame
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public Property SetZToSchnitt As Boolean
            Get
                Return p_SetZToSchnitt
            End Get
            Set(value As Boolean)
                p_SetZToSchnitt = value
            End Set
        End Property

        Public Sub New()
            ' Dieser Aufruf ist erforderlich.
            InitializeComponent()
            ' Fügen Sie nach dem InitializeComponent()-Aufruf beliebigen Initialisierungscode hinzu.
        End Sub

        Private Sub PointCloudViewer_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            ' Loaded can fire again whenever the control re-enters the visual tree. The Browser Is
            ' Nothing check keeps the browser, the handler and the registration to a single
            ' creation.
            If Browser Is Nothing AndAlso PlugInManager.LibCefExists Then
                'Pfade setzen
                If Not Cef.IsInitialized.HasValue OrElse Not Cef.IsInitialized.Value Then

                    ' Cef may only be initialized once per process, so settings are built only
                    ' while it is not yet initialized. The subprocess, locales and resources all
                    ' come from the plug-in manager's library path.
                    Dim lSettings As New CefSharp.Wpf.CefSettings()
                    lSettings.BrowserSubprocessPath = System.IO.Path.Combine(PlugInManager.LibCefPath, "CefSharp.BrowserSubprocess.exe")
                    lSettings.LocalesDirPath = System.IO.Path.Combine(PlugInManager.LibCefPath, "locales")
                    lSettings.ResourcesDirPath = PlugInManager.LibCefPath

                    'Initialisieren
                    CefSharp.Cef.Initialize(lSettings)

                End If
                Browser = New ChromiumWebBrowser
                Browser.MenuHandler = New CEFMenuHandler
                'Javascript callbacks erstellen
                m_CallBackObject = New CallbackObject(Me)


                ' Legacy binding makes callbackObj available to page script without an explicit
                ' bind call. The object is registered for asynchronous calls, so script calls into
                ' it do not block the page waiting for a result.
                Browser.JavascriptObjectRepository.Settings.LegacyBindingEnabled = True
                Browser.JavascriptObjectRepository.Register("callbackObj", m_CallBackObject, True, BindingOptions.DefaultBinder)
                Browser.Name = "Browser"

                p_ResourceHandler = New CEFResourceHandler()
                ' The folders are supplied as functions, so the handler reads the current paths
                ' when a request arrives rather than the values at creation time.
                p_ResourceHandler.AddUrl(ConstPointCloudUrl, Function() TORTERIO.BLL.Baudoku.Base.PointcloudPath, CEFResourceHandler.HANDLER_POINTCLOUD)
                p_ResourceHandler.AddUrl(ConstGeometryUrl, Function() TORTERIO.BLL.Baudoku.Base.GeometryPath, CEFResourceHandler.HANDLER_DEFAULT)

                Browser.ResourceRequestHandlerFactory = p_ResourceHandler

                Browser.Address = ConstPointCloudUrl
                ' Inserted at index 0 so that any other children of MainGrid draw on top of the
                ' browser.
                MainGrid.Children.Insert(0, Browser)

            End If
        End Sub

        ''' <summary>
        ''' The handler for the browser's initialized-state change. From this point
        ''' ExecuteJavaScript sends scripts immediately instead of buffering them, and the start
        ''' page is loaded so FrameLoadEnd runs with a ready frame.
        ''' </summary>
        Public Sub OnBrowserInit(sender As Object, args As DependencyPropertyChangedEventArgs) Handles Browser.IsBrowserInitializedChanged
            If CType(args.NewValue, Boolean) AndAlso Browser.IsInitialized Then
                p_IsBrowserLoaded = True
                Browser.Load(ConstPointCloudUrl)
            End If
        End Sub

        ''' <summary>
        ''' Re-raises the handler's distance changes so that bindings on MinDistance/MaxDistance
        ''' refresh.
        ''' </summary>
        Private Sub OnResouceHandlerPropertyChanger(sender As Object, e As PropertyChangedEventArgs) Handles p_ResourceHandler.PropertyChanged
            If e.PropertyName = "MaxDist" Then
                RaisePropertyChanged("MaxDistance")
            ElseIf e.PropertyName = "MinDist" Then
                RaisePropertyChanged("MinDistance")
            End If
        End Sub

        Private Function IsBrowserLoaded() As Boolean
            Return p_IsBrowserLoaded
        End Function

        Public Sub OnXMLDocChanged(listBoxPointCloud As ListBox, listBoxGeometry As ListBox)
            RefreshViewer(listBoxPointCloud, listBoxGeometry)
        End Sub

        ''' <summary>
        ''' Aktualisiert die Pointcloud und die Geometrieliste und reloaded die Seite in Chromium
        ''' </summary>
        ''' <param name="listBoxPointCloud"></param>
        ''' <param name="listBoxGeometry"></param>
        Public Sub RefreshViewer(listBoxPointCloud As ListBox, listBoxGeometry As ListBox)
            ' Rebuilds both list sources from disk, refreshes the info dictionary and reloads the
            ' page. If the pointclouds folder is missing, the dictionary keeps whatever it held
            ' before.
            Dim newDirPointCloud = System.IO.Path.Combine(TORTERIO.BLL.Baudoku.Base.PointcloudPath, "pointclouds")
            Dim selectedPointClouds As New List(Of String)
            ' Columns shared by both lists. Selected drives LoadOrUnloadItem, and Path is the
            ' argument sent to the page.
            Dim tPointCloudViewSource As New DataTable
            tPointCloudViewSource.Columns.Add("Selected", GetType(Boolean))
            tPointCloudViewSource.Columns.Add("DisplayName", GetType(String))
            tPointCloudViewSource.Columns.Add("Path", GetType(String))
            tPointCloudViewSource.Columns.Add("IsPointCloud", GetType(Boolean))

            If Directory.Exists(newDirPointCloud) Then
                Dim infoPath = System.IO.Path.Combine(newDirPointCloud, PointCloudInfoFileName)
                If File.Exists(infoPath) Then
                    Try
                        ' A duplicate element name makes Dictionary.Add throw, and a malformed
                        ' file makes Load throw. Either way the catch leaves the dictionary
                        ' Nothing, so no defaults or offsets apply.
                        Using stream = New FileStream(infoPath, FileMode.Open, FileAccess.Read)
                            Dim xml As XElement = XElement.Load(stream)
                            p_PointCloudInfo = New Dictionary(Of String, String)
                            For Each elem In xml.Elements()
                                p_PointCloudInfo.Add(elem.Name.LocalName, elem.Value)
                            Next
                        End Using
                    Catch ex As Exception
                        p_PointCloudInfo = Nothing
                    End Try

                Else
                    p_PointCloudInfo = Nothing
                End If

                If p_PointCloudInfo IsNot Nothing Then
                    If p_PointCloudInfo.ContainsKey(ConstDefaultPointcloud) Then
                        selectedPointClouds.AddRange(p_PointCloudInfo(ConstDefaultPointcloud).Split(";"))
                    End If
                End If
                ' One row per subfolder. The folder name alone is both the display text and the
                ' Path. Default selection is an exact, case-sensitive match against the
                ' DefaultPointclouds list, e.g. "a;b" selects folders a and b only.
                For Each pointClouds In Directory.GetDirectories(newDirPointCloud)
                    Dim lineSel As DataRow = tPointCloudViewSource.NewRow
                    lineSel("Selected") = selectedPointClouds.Contains(System.IO.Path.GetFileName(pointClouds))
                    lineSel("DisplayName") = System.IO.Path.GetFileName(pointClouds)
                    lineSel("Path") = System.IO.Path.GetFileName(pointClouds)
                    lineSel("IsPointCloud") = True
                    tPointCloudViewSource.Rows.Add(lineSel)
                Next
            End If
            listBoxPointCloud.ItemsSource = tPointCloudViewSource.DefaultView

            Dim selectedGeometries As New List(Of String)
            'Load Geometries From Dir 
            tPointCloudViewSource = tPointCloudViewSource.Clone()
            tPointCloudViewSource.Columns.Add("Color", GetType(Color))
            If Directory.Exists(TORTERIO.BLL.Baudoku.Base.GeometryPath) Then
                If p_PointCloudInfo IsNot Nothing Then
                    If p_PointCloudInfo.ContainsKey(ConstDefaultGeometries) Then
                        selectedGeometries.AddRange(p_PointCloudInfo(ConstDefaultGeometries).Split(";"))
                    End If
                End If
                For Each geometryFile In Directory.GetFiles(TORTERIO.BLL.Baudoku.Base.GeometryPath)
                    ' Only .mtl and .ply files, compared case-insensitively, become geometry rows.
                    ' Their Path is the full geometry address plus file name, which matches what
                    ' LoadGeometry builds. Each starts half-transparent grey (alpha 127, RGB 170).
                    If System.IO.Path.GetExtension(geometryFile).ToLower() = ".mtl" OrElse System.IO.Path.GetExtension(geometryFile).ToLower() = ".ply" Then
                        Dim lineSel As DataRow = tPointCloudViewSource.NewRow
                        lineSel("Selected") = selectedGeometries.Contains(System.IO.Path.GetFileName(geometryFile))
                        lineSel("DisplayName") = System.IO.Path.GetFileNameWithoutExtension(geometryFile)
                        lineSel("Path") = ConstGeometryUrl & System.IO.Path.GetFileName(geometryFile)
                        lineSel("IsPointCloud") = False
                        lineSel("Color") = Color.FromArgb(127, 170, 170, 170)
                        tPointCloudViewSource.Rows.Add(lineSel)
                    End If
                Next
            End If
            listBoxGeometry.ItemsSource = tPointCloudViewSource.DefaultView


            ' The page is reloaded only once the browser exists and is initialized. Reloading
            ' raises FrameLoadEnd again, which reapplies the defaults from the freshly read info.
            ' Load is used if the browser has navigated elsewhere, for example to the GPU page.
            If Browser IsNot Nothing AndAlso Browser.IsBrowserInitialized AndAlso Browser.GetBrowser() IsNot Nothing Then
                If Browser.Address <> ConstPointCloudUrl Then
                    Browser.Load(ConstPointCloudUrl)
                Else
                    Browser.GetBrowser().Reload(False)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Expects a DataRowView from one of the tables that RefreshViewer builds. loadItem, when
        ''' given, overrides the row's Selected value, which is how ReloadAll forces an unload
        ''' followed by a load.
        ''' </summary>
        Public Sub LoadOrUnloadItem(item As Object, Optional loadItem As Boolean? = Nothing)
            If item IsNot Nothing Then
                Dim scriptString As String = ""
                Dim selectedLine As DataRowView = item
                Dim selected As Boolean = CBool(selectedLine("Selected"))
                If loadItem.HasValue Then selected = loadItem.Value
                ' IsPointCloud chooses between the point cloud and geometry functions. The row's
                ' Path is passed as the single argument, and it matches the names that
                ' LoadPointCloud and LoadGeometry send.
                If selectedLine("IsPointCloud") Then
                    If selected Then
                        scriptString = "PoViewerInterface.loadPointCloud({0});"
                    Else
                        scriptString = "PoViewerInterface.unloadPointCloud({0});"
                    End If

                Else
                    If selected Then
                        scriptString = "PoViewerInterface.loadGeometry({0});"
                    Else
                        scriptString = "PoViewerInterface.unloadGeometry({0});"
                    End If
                End If

                ExecuteJavaScript(scriptString, selectedLine("Path"))

            End If
        End Sub

        ''' <summary>
        ''' Only geometry rows have a Color. Its byte channels are scaled to 0..1 for the page; the
        ''' default grey becomes about 0.667 per colour channel and 127/255 ≈ 0.498 alpha.
        ''' </summary>
        Public Sub SetGeometryColorFromItem(item As Object)
            If item IsNot Nothing Then
                Dim selectedLine As DataRowView = item
                If Not selectedLine("IsPointCloud") Then
                    Dim col As Color = If(selectedLine("Color"), Color.FromArgb(0, 0, 0, 0))
                    SetGeometryColor(selectedLine("Path"), col.R / 255D, col.G / 255D, col.B / 255D, col.A / 255D)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Stores the folder only; nothing else in this control reads it back.
        ''' </summary>
        Public Sub SetPointCloudFolder(pointCloudPath As String)
            p_PointCloudPath = pointCloudPath
        End Sub

        Public Sub FrameLoadEnd(sender As Object, args As CefSharp.FrameLoadEndEventArgs) Handles Browser.FrameLoadEnd
            ' Only the main frame counts, so the defaults are not reapplied for subframe loads.
            If args.Frame.IsMain Then
                If p_PointCloudInfo IsNot Nothing Then
                    If p_PointCloudInfo.ContainsKey(ConstDefaultPointcloud) Then
                        ' Default point clouds and geometries are loaded first. A short pause
                        ' follows before the camera defaults are set, so the view is placed after
                        ' the loads have been issued. For example, a DefaultCameraHorAngle of 90
                        ' is sent as about 1.5708 radians.
                        For Each pointCloud In p_PointCloudInfo(ConstDefaultPointcloud).Split(";")
                            LoadPointCloud(pointCloud)
                        Next
                    End If

                    If p_PointCloudInfo.ContainsKey(ConstDefaultGeometries) Then
                        For Each geom In p_PointCloudInfo(ConstDefaultGeometries).Split(";")
                            LoadGeometry(geom)
                        Next
                    End If
                    System.Threading.Thread.Sleep(10)
                    Dim x = GetDoubleFromPointCloudInfo(DefaultCameraX)
                    Dim y = GetDoubleFromPointCloudInfo(DefaultCameraY)
                    Dim z = GetDoubleFromPointCloudInfo(DefaultCameraZ)
                    Dim ha = TORTERIO.TORTERIO2DEngine.Math.Math.DegreeToRad(GetDoubleFromPointCloudInfo(DefaultCameraHorAngle))
                    Dim va = TORTERIO.TORTERIO2DEngine.Math.Math.DegreeToRad(GetDoubleFromPointCloudInfo(DefaultCameraVerAngle))
                    SetViewPosition(x, y, z)
                    SetViewAngles(ha, va)
                End If
                ' Buffered scripts run after the defaults, so calls made before initialization
                ' take effect on top of them.
                For Each bufferedScript In p_BufferedJavascript
                    MainFrame.ExecuteJavaScriptAsync(bufferedScript, "about:blank", 1)
                Next
                p_BufferedJavascript.Clear()
            End If
        End Sub

        ''' <summary>
        ''' Entries with a blank RKVId are skipped. For duplicate RKVIds the first room is kept, so
        ''' a selection from the page focuses that room.
        ''' </summary>
        Public Sub SetRoomsForRoomSelect(tRooms As IEnumerable(Of ISHGPolyLine))
            p_CurrentRooms.Clear()
            For Each r In tRooms
                If Not String.IsNullOrWhiteSpace(r.RKVId) AndAlso Not p_CurrentRooms.ContainsKey(r.RKVId) Then
                    p_CurrentRooms.Add(r.RKVId, r)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Builds the height added to a point sent to the page by summing values stored on the wall
        ''' and floor polygons found at the point. Each key is tried in upper case first and in
        ''' lower case only if the upper-case entry is missing or unparsable. Example: wall
        ''' HOEHE_FBOK 0.2 plus METER_UEBER_ADRIA 150, floor HOEHE_FBOK 0.1, and a 360 camera give
        ''' 0.2 + 150 + 0.1 + 1.5 = 151.8.
        ''' </summary>
        Public Function GetZOffset(point As TORTERIOPoint, Optional cam As ISHGBase = Nothing) As Double
            Dim offset = 0.0

            Dim tXmlDoc As ISHGDocument = TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc
            Dim tWandpoly = Baudokumentation.Core.Base.GetPolyFromGewerk(point, tXmlDoc, TORTERIO.BLL.Common.ObjectKeyProvider.GewerkIds.Wand)
            Dim tBodenPoly = Baudokumentation.Core.Base.GetPolyFromGewerk(point, tXmlDoc, TORTERIO.BLL.Common.ObjectKeyProvider.GewerkIds.Raumboden)

            If tWandpoly IsNot Nothing Then
                Dim lNode = CType(CType(tWandpoly, ISHGBase).AttachedObjects, TORTERIOGraphNode)
                If lNode IsNot Nothing AndAlso lNode.ThemeFieldValues IsNot Nothing Then
                    ' Parsing and conversion both use the current culture. Non-numeric values are
                    ' ignored rather than failing the sum.
                    If lNode.ThemeFieldValues.ContainsKey("HOEHE_FBOK".ToUpper()) AndAlso Double.TryParse(lNode.ThemeFieldValues("HOEHE_FBOK".ToUpper()), New Double) Then
                        offset += CDbl(lNode.ThemeFieldValues("HOEHE_FBOK".ToUpper()))
                    ElseIf lNode.ThemeFieldValues.ContainsKey("HOEHE_FBOK".ToLower()) AndAlso Double.TryParse(lNode.ThemeFieldValues("HOEHE_FBOK".ToLower()), New Double) Then
                        offset += CDbl(lNode.ThemeFieldValues("HOEHE_FBOK".ToLower()))
                    End If
                    If lNode.ThemeFieldValues.ContainsKey("METER_UEBER_ADRIA".ToUpper()) AndAlso Double.TryParse(lNode.ThemeFieldValues("METER_UEBER_ADRIA".ToUpper()), New Double) Then
                        offset += CDbl(lNode.ThemeFieldValues("METER_UEBER_ADRIA".ToUpper()))
                    ElseIf lNode.ThemeFieldValues.ContainsKey("METER_UEBER_ADRIA".ToLower()) AndAlso Double.TryParse(lNode.ThemeFieldValues("METER_UEBER_ADRIA".ToLower()), New Double) Then
                        offset += CDbl(lNode.ThemeFieldValues("METER_UEBER_ADRIA".ToLower()))
                    End If
                End If
            End If

            ' Only HOEHE_FBOK is read from the floor polygon; METER_UEBER_ADRIA is added from the
            ' wall polygon alone.
            If tBodenPoly IsNot Nothing Then
                Dim lNode = CType(CType(tBodenPoly, ISHGBase).AttachedObjects, TORTERIOGraphNode)
                If lNode IsNot Nothing AndAlso lNode.ThemeFieldValues IsNot Nothing Then

                    If lNode.ThemeFieldValues.ContainsKey("HOEHE_FBOK".ToUpper()) AndAlso Double.TryParse(lNode.ThemeFieldValues("HOEHE_FBOK".ToUpper()), New Double) Then
                        offset += CDbl(lNode.ThemeFieldValues("HOEHE_FBOK".ToUpper()))
                    ElseIf lNode.ThemeFieldValues.ContainsKey("HOEHE_FBOK".ToLower()) AndAlso Double.TryParse(lNode.ThemeFieldValues("HOEHE_FBOK".ToLower()), New Double) Then
                        offset += CDbl(lNode.ThemeFieldValues("HOEHE_FBOK".ToLower()))
                    End If

                End If
            End If

            ' Only cameras whose block name passes the 360-camera check raise the point by 1.5.
            If cam IsNot Nothing Then
                If TORTERIO.BLL.Baudoku.Base.Check360KameraBlockName(cam.BlockName) Then
                    offset += 1.5
                End If
            End If
            Return offset
        End Function

        ''' <summary>
        ''' ACHTUNG ZOFFSET NUR FÜR DEBUGGING VERWENDEN
        ''' </summary>
        ''' <param name="point"></param>
        ''' <param name="cam"></param>
        ''' <param name="zOffset"></param>
        ''' <returns></returns>
        Public Function TransformToPointcloud(point As TORTERIOPoint, Optional cam As ISHGBase = Nothing, Optional zOffset As Double? = Nothing) As TORTERIO.TORTERIOGeometrics.TORTERIOPoint
            ' Maps a document point into point cloud coordinates. X and Y are rotated by minus
            ' OffsetRotationDegrees around (OffsetRotationX, OffsetRotationY), then
            ' OffsetX+OffsetXToPc and OffsetY+OffsetYToPc are subtracted. Z drops
            ' OffsetZ+OffsetZToPc and gains either the given zOffset or GetZOffset. Example with
            ' no rotation: OffsetX 100 and OffsetXToPc 2 take X 105 to 3; Z 10 with OffsetZ 5 and
            ' a camera offset of 1.5 becomes 6.5.
            Dim tRotX = GetDoubleFromPointCloudInfo(OffsetRotationX)
            Dim tRotY = GetDoubleFromPointCloudInfo(OffsetRotationY)
            Dim tRotDeg = GetDoubleFromPointCloudInfo(OffsetRotationDegrees)
            Dim tOffsetX = GetDoubleFromPointCloudInfo(OffsetX) + GetDoubleFromPointCloudInfo(OffsetXToPc)
            Dim tOffsetY = GetDoubleFromPointCloudInfo(OffsetY) + GetDoubleFromPointCloudInfo(OffsetYToPc)
            Dim tOffsetZ = GetDoubleFromPointCloudInfo(OffsetZ) + GetDoubleFromPointCloudInfo(OffsetZToPc)
            Dim tRotRad = TORTERIO.TORTERIO2DEngine.Math.Math.DegreeToRad(tRotDeg)

            Dim tRotPoint As New TORTERIOPoint(tRotX, tRotY)
            ' Only X and Y go through the rotation; Z is set separately below.
            Dim tNewPoint = New TORTERIOPoint(point.X, point.Y)
            tNewPoint = TORTERIO.TORTERIO2DEngine.Math.Math.RotateVector(tRotPoint, tNewPoint, -tRotRad)
            tNewPoint.X -= tOffsetX
            tNewPoint.Y -= tOffsetY
            tNewPoint.Z = point.Z - tOffsetZ
            Dim tOffsetCam As Double
            ' A supplied zOffset replaces the GetZOffset lookup entirely, including the camera
            ' height.
            If zOffset.HasValue Then
                tOffsetCam = zOffset.Value
            Else
                tOffsetCam = GetZOffset(point, cam)
            End If
            tNewPoint.Z += tOffsetCam

            Return tNewPoint
        End Function

        ''' <summary>
        ''' Undoes the forward mapping in reverse order: the offsets (using the FromPc variants) are
        ''' added first, then the point is rotated by the plus angle. With equal ToPc and FromPc
        ''' offsets, X and Y return to their document values. Z gets no GetZOffset share, so a round
        ''' trip keeps that added height.
        ''' </summary>
        Public Function TransformFromPointcloud(point As TORTERIOPoint) As TORTERIO.TORTERIOGeometrics.TORTERIOPoint
            Dim tRotX = GetDoubleFromPointCloudInfo(OffsetRotationX)
            Dim tRotY = GetDoubleFromPointCloudInfo(OffsetRotationY)
            Dim tRotDeg = GetDoubleFromPointCloudInfo(OffsetRotationDegrees)
            Dim tOffsetX = GetDoubleFromPointCloudInfo(OffsetX) + GetDoubleFromPointCloudInfo(OffsetXFromPc)
            Dim tOffsetY = GetDoubleFromPointCloudInfo(OffsetY) + GetDoubleFromPointCloudInfo(OffsetYFromPc)
            Dim tOffsetZ = GetDoubleFromPointCloudInfo(OffsetZ) + GetDoubleFromPointCloudInfo(OffsetZFromPc)
            Dim tRotRad = TORTERIO.TORTERIO2DEngine.Math.Math.DegreeToRad(tRotDeg)

            Dim tRotPoint As New TORTERIOPoint(tRotX, tRotY)
            Dim tNewPoint = New TORTERIOPoint(point.X, point.Y)
            tNewPoint.X += tOffsetX
            tNewPoint.Y += tOffsetY
            tNewPoint = TORTERIO.TORTERIO2DEngine.Math.Math.RotateVector(tRotPoint, tNewPoint, tRotRad)
            tNewPoint.Z = point.Z + tOffsetZ
            Return tNewPoint
        End Function

        Public Function GetAngleOffset() As Double
            Return GetDoubleFromPointCloudInfo(OffsetRotationDegrees)
        End Function

        ''' <summary>
        ''' Returns 0 when the info is not loaded, the key is missing or the value is not a number
        ''' in the current culture, so every transform term falls back to neutral.
        ''' </summary>
        Private Function GetDoubleFromPointCloudInfo(propertyName As String) As Double
            Dim res As Double
            If p_PointCloudInfo IsNot Nothing AndAlso p_PointCloudInfo.ContainsKey(propertyName) AndAlso Double.TryParse(p_PointCloudInfo(propertyName), res) Then
                Return res
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Gathers, from every .las file in the "schnitt" subfolder, the points inside the current
        ''' Schnitt box and replaces the Schnitt point list with them. Unlike setSchnittPunkte, it
        ''' raises no change notification.
        ''' </summary>
        Private Sub CalculateExactSchnitt()
            Dim schnittPath = System.IO.Path.Combine(TORTERIO.BLL.Baudoku.Base.PointcloudPath, "schnitt")
            Dim tList As New List(Of TORTERIOPoint)
            If System.IO.Directory.Exists(schnittPath) Then
                For Each schnittFile In System.IO.Directory.GetFiles(schnittPath)
                    If System.IO.Path.GetExtension(schnittFile).ToLower() = ".las" Then
                        Dim res = CloudPoint.GetPointsInBounds(schnittFile, p_Schnittbox)
                        For Each schnittPoint In res
                            tList.Add(New TORTERIOPoint(schnittPoint.X, schnittPoint.Y, schnittPoint.Z))
                        Next
                    End If
                Next
            End If
            p_Schnittpunkte = tList
        End Sub

        ''' <summary>
        ''' The wrappers below only format a PoViewerInterface call. Arguments are filled in by
        ''' CEFResourceHandler, and each call is buffered if the browser is not yet initialized.
        ''' </summary>
        Public Sub SetViewPosition(x As Double, y As Double, z As Double)
            ExecuteJavaScript("PoViewerInterface.setViewPosition({0},{1},{2});", x, y, z)
        End Sub

        Public Sub LoadPointCloud(name As String)
            ExecuteJavaScript("PoViewerInterface.loadPointCloud({0});", name)
        End Sub

        ''' <summary>
        ''' Prefixes the geometry base address so the argument equals the Path stored for geometry
        ''' rows, which keeps later unload and colour calls matching.
        ''' </summary>
        Public Sub LoadGeometry(name As String)
            ExecuteJavaScript("PoViewerInterface.loadGeometry({0});", ConstGeometryUrl & name)
        End Sub

        Public Sub SetGeometryColor(name As String, r As Double, g As Double, b As Double, alpha As Double)
            ExecuteJavaScript("PoViewerInterface.setGeometryColor({0},{1},{2},{3},{4});", name, r, g, b, alpha)
        End Sub

        Public Sub SetViewAngles(tAngleHor As Double, tAngleVer As Double)
            ExecuteJavaScript("PoViewerInterface.setViewAngles({0},{1});", tAngleHor, tAngleVer)
        End Sub
        Public Sub StartDistanceMeasurement()
            ExecuteJavaScript("PoViewerInterface.startDistanceMeasurement();")
        End Sub
        Public Sub DeleteMeasurement()
            ExecuteJavaScript("PoViewerInterface.deleteMeasurements();")
        End Sub
        ''' <summary>
        ''' Qualität.
        ''' </summary>
        ''' <param name="value"></param>
        Public Sub ChangeQuality(value As Double)
            ' CInt rounds half to even, so 2.5 becomes 2 and 3.5 becomes 4.
            ExecuteJavaScript("PoViewerInterface.setQuality({0});", CInt(value))
        End Sub
        Public Sub RemoveAllAnnotations()
            ExecuteJavaScript("PoViewerInterface.removeAllAnnotations();")
        End Sub
        ''' <summary>
        ''' Does nothing, and keeps the previous lookup, while the browser is not initialized,
        ''' because this path is not buffered. Each point becomes one object in a script array text
        ''' and is stored under the last three characters of its RKVId, e.g. "AB12345" gives "345",
        ''' which is both the title and the click ID.
        ''' </summary>
        Public Sub AddAnnotations(tPoints As IEnumerable(Of ISHGBase))
            If IsBrowserLoaded() Then
                Dim sb As String = "["

                p_CurrentAnnotationPoints.Clear()
                For Each result As ISHGBase In tPoints
                    If sb.Length > 1 Then
                        sb &= ", "
                    End If

                    Dim tID As String = Right(result.RKVId, 3)
                    sb &= CreateAnnotationString(result, tID, tID, True)

                    If Not p_CurrentAnnotationPoints.ContainsKey(tID) Then
                        p_CurrentAnnotationPoints.Add(tID, result)
                    End If
                Next

                sb &= "]"

                ' The array text is wrapped in JsonText so the formatter inserts it as script code
                ' rather than as a quoted string.
                ExecuteJavaScript("PoViewerInterface.addAnnotations({0});", New JsonText(sb))
            End If
        End Sub
        ''' <summary>
        ''' Replaces the located elements shown on the page. Items are late-bound objects that must
        ''' expose Koords and Element (with Name and TypeId). Each gets an annotation 1.5 below its
        ''' placed object, plus a placed object at the transformed point, keyed by HID for clicks.
        ''' </summary>
        Public Sub AddDoxElementAnnotations(tCloudPoints As IEnumerable(Of Object))
            If IsBrowserLoaded() Then
                Dim sb As String = "["

                p_VerorteteDoxElements.Clear()
                ' Placed objects are cleared on the page before new ones are added, matching the
                ' cleared HID lookup.
                ExecuteJavaScript("PoViewerInterface.removeObjects();")

                For Each rpt As Object In tCloudPoints
                    Dim tCloudPoint As ISHGBase = rpt.Koords
                    If sb.Length > 1 Then
                        sb &= ", "
                    End If
                    sb &= CreateAnnotationString(tCloudPoint, rpt.Element.Name, tCloudPoint.HID, False, -1.5)
                    Dim tTransformedPoint As TORTERIO.TORTERIOGeometrics.TORTERIOPoint = TransformToPointcloud(New TORTERIOPoint(tCloudPoint.X, tCloudPoint.Y, tCloudPoint.Z))
                    Dim tInputString As String = ""
                    ' Only this one type ID gets a named model; every other element is placed with
                    ' an empty type string.
                    If CType(rpt.Element.TypeId, Guid).ToString() = Guid.Parse("E6806797-DFB9-46AF-87BB-28F6E1875F9D").ToString() Then
                        tInputString = "fireextinguisher"
                    End If
                    ExecuteJavaScript("PoViewerInterface.placeObjectAt({0},{1},{2},{3},{4});", tInputString, tTransformedPoint.X, tTransformedPoint.Y, tTransformedPoint.Z, tCloudPoint.HID)

                    ' Dictionary.Add throws on a repeated HID, which would end the loop after some
                    ' objects were already placed.
                    p_VerorteteDoxElements.Add(tCloudPoint.HID, tCloudPoint)
                Next

                sb &= "]"

                ExecuteJavaScript("PoViewerInterface.addObjektAnnotations({0});", New JsonText(sb))
            End If
        End Sub
        Public Sub RemoveDoxElementAnnotations()
            If IsBrowserLoaded() Then
                ExecuteJavaScript("PoViewerInterface.removeObjektAnnotations();")
            End If
        End Sub

        ''' <summary>
        ''' Produces one script object literal with single-quoted strings. The position comes from
        ''' TransformToPointcloud plus extraOffsetZ and is written with invariant culture so
        ''' decimals use a point, e.g. {'title':'345','position':[1.5,2,3],...}. The goto action
        ''' calls callbackObj.setAnnotationClick with the collection flag and ID, which leads to
        ''' AnnotationClicked_JSCallback.
        ''' </summary>
        Private Function CreateAnnotationString(tPoint As ISHGBase, tPointTitle As String, tPointID As String, useDefaultCollection As Boolean, Optional extraOffsetZ As Double = 0.0) As String
            Dim tTransformedPoint As TORTERIO.TORTERIOGeometrics.TORTERIOPoint = TransformToPointcloud(New TORTERIOPoint(tPoint.X, tPoint.Y, tPoint.Z))
            tTransformedPoint.Z += extraOffsetZ
            Dim tXStr As String = tTransformedPoint.X.ToString(CultureInfo.InvariantCulture)
            Dim tYStr As String = tTransformedPoint.Y.ToString(CultureInfo.InvariantCulture)
            Dim tZStr As String = tTransformedPoint.Z.ToString(CultureInfo.InvariantCulture)
            ' Boolean.ToString gives "True"/"False", so it is lowered to form the script literals
            ' true/false.
            Dim hasDefaultCollectionString As String = useDefaultCollection.ToString(CultureInfo.InvariantCulture).ToLower()

            Dim result As String = "{'title':'" & EscapeJsString(tPointTitle) & "',"
            result &= "'position':[" & tXStr & "," & tYStr & "," & tZStr & "],"
            result &= "'actions':[{'icon': Potree.resourcePath + '/icons/goto.svg','onclick': function(){callbackObj.setAnnotationClick(" & hasDefaultCollectionString & ", '" & EscapeJsString(tPointID) & "');} }] }"

            Return result
        End Function

        Private Function EscapeJsString(text As String) As String
            If text Is Nothing Then
                Return Nothing
            End If
            ' Backslashes are escaped first so the backslashes added for quotes and line breaks
            ' are not doubled. Example: O'Neil becomes O\'Neil.
            Return text.Replace("\", "\\").Replace("'", "\'").Replace(vbCr, "\r").Replace(vbLf, "\n")
        End Function

        Public Sub RemoveAllRooms()
            ExecuteJavaScript("PoViewerInterface.removeAllRooms();")
        End Sub

        ''' <summary>
        ''' Sends one room polygon as a script object with a Polygon array of X/Y/Z objects written
        ''' with invariant culture. The points are passed on as given, without
        ''' TransformToPointcloud. Two points give {
        ''' 'Polygon':[{'X':1,'Y':2,'Z':0},{'X':3,'Y':4,'Z':0}]}.
        ''' </summary>
        Public Sub AddRoom(tRoom As List(Of TORTERIOPoint), tRoomCount As Integer, tRoomIndex As Integer, tOffsetZ As Double, tRKVID As String)
            Dim tListString As String = "{ 'Polygon':["
            ' isFirst turns True after the first point has been written; from then on a comma is
            ' put before each following point.
            Dim isFirst As Boolean = False
            For Each p As TORTERIOPoint In tRoom
                If isFirst Then
                    tListString &= ","
                Else
                    isFirst = True
                End If

                Dim tXStr As String = p.X.ToString(CultureInfo.InvariantCulture)
                Dim tYStr As String = p.Y.ToString(CultureInfo.InvariantCulture)
                Dim tZStr As String = p.Z.ToString(CultureInfo.InvariantCulture)
                tListString &= "{'X':" & tXStr & ",'Y':" & tYStr & ",'Z':" & tZStr & "}"

            Next
            tListString &= "]}"

            ExecuteJavaScript("PoViewerInterface.loadRoom({0},{1},{2},{3},{4});", New JsonText(tListString), tRoomCount, tRoomIndex, tOffsetZ, tRKVID)
        End Sub

        Public Sub UpdateObjektZ(objectHID As String, z As Double)
            ExecuteJavaScript("PoViewerInterface.updateGeometryZ({0},{1});", objectHID, z)
        End Sub
        Public Sub RemoveObjekt(objectHID As String)
            ExecuteJavaScript("PoViewerInterface.removeGeometry({0});", objectHID)
        End Sub
        Public Sub SetRoomsVisible(isVisible As Boolean)
            ExecuteJavaScript("PoViewerInterface.setRoomsVisible({0});", isVisible)
        End Sub

        Public Sub SetHorizontalSchnitt(start As Double, height As Double)
            ' The first argument is a fixed ID for the horizontal Schnitt, followed by its start
            ' and height.
            ExecuteJavaScript("PoViewerInterface.setHorizontalSchnitt({0},{1},{2});", "horizontSchnitt", start, height)
        End Sub
        Public Sub SetHorizontalSchnittbox(start As Double, height As Double)
            ExecuteJavaScript("PoViewerInterface.setHorizontalSchnittbox({0},{1});", start, height)
        End Sub
        Public Sub StartPlacingObject(typ As String)
            ExecuteJavaScript("PoViewerInterface.startObjectPlacement({0});", typ)
        End Sub
        Public Sub StopPlacingObject()
            ExecuteJavaScript("PoViewerInterface.stopObjectPlacement();")
        End Sub

        ''' <summary>
        ''' Called from the page whenever the camera turns. Values are always stored, but change
        ''' notifications are raised only while the control is visible, and only for angles that
        ''' actually changed.
        ''' </summary>
        Private Sub SetViewAngle_JSCallback(tAngleHor As Double, tAngleVer As Double)
            If p_HorizontalAngle <> tAngleHor Then
                p_HorizontalAngle = tAngleHor
                If Me.IsVisible Then
                    RaisePropertyChanged("HorizontalAngle")
                End If
            End If
            If p_VerticalAngle <> tAngleVer Then
                p_VerticalAngle = tAngleVer
                If Me.IsVisible Then
                    RaisePropertyChanged("VerticalAngle")
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same pattern as the angle callback. An unchanged coordinate raises nothing, and a change
        ''' while hidden is stored silently.
        ''' </summary>
        Private Sub UpdateViewPosition_JSCallback(x As Double, y As Double, z As Double)
            If p_ViewX <> x Then
                p_ViewX = x
                If Me.IsVisible Then
                    RaisePropertyChanged("ViewX")
                End If
            End If
            If p_ViewY <> y Then
                p_ViewY = y
                If Me.IsVisible Then
                    RaisePropertyChanged("ViewY")
                End If
            End If
            If p_ViewZ <> z Then
                p_ViewZ = z
                If Me.IsVisible Then
                    RaisePropertyChanged("ViewZ")
                End If
            End If
        End Sub

        ''' <summary>
        ''' The page sends points as "X_Y_Z" entries separated by semicolons. Unparsable entries are
        ''' dropped, and the rest are mapped back to document coordinates. Example: "1.5_2_3;bad"
        ''' yields one point. The notification is raised even when the list ends up empty.
        ''' </summary>
        Private Sub SetMeasurementPoints_JSCallback(tPointText As String)
            Dim tPointList As New List(Of TORTERIOPoint)
            If Not String.IsNullOrWhiteSpace(tPointText) Then
                For Each pointString As String In tPointText.Split(";")
                    Dim tPoint As TORTERIOPoint = ParsePoint(pointString)
                    If tPoint IsNot Nothing Then
                        'transform
                        tPoint = TransformFromPointcloud(New TORTERIOPoint(tPoint.X, tPoint.Y, tPoint.Z))


                        tPointList.Add(tPoint)
                    End If
                Next
            End If
            p_MeasurePoints = tPointList.ToArray()
            RaisePropertyChanged("MeasurePoints")
        End Sub

        ''' <summary>
        ''' The flag selects which lookup the ID belongs to: the RKVId suffixes from AddAnnotations
        ''' or the HIDs from AddDoxElementAnnotations. Unknown IDs are ignored.
        ''' </summary>
        Private Sub AnnotationClicked_JSCallback(tDefaultCollection As Boolean, tTitle As String)
            If tDefaultCollection Then
                If p_CurrentAnnotationPoints.ContainsKey(tTitle) Then
                    RaiseEvent FocusChanged(Me, p_CurrentAnnotationPoints(tTitle))
                End If
            Else
                If p_VerorteteDoxElements.ContainsKey(tTitle) Then
                    RaiseEvent FocusChanged(Me, p_VerorteteDoxElements(tTitle))
                End If
            End If
        End Sub

        Private Sub RoomSelected_JSCallback(tRKVId As String)
            If p_CurrentRooms.ContainsKey(tRKVId) Then
                RaiseEvent FocusChanged(Me, p_CurrentRooms(tRKVId))
            End If
        End Sub

        Public Sub RaisePropertyChanged(name As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub
        ''' <summary>
        ''' When the browser is not yet initialized, the script is formatted now and buffered. This
        ''' captures the argument values at call time, and FrameLoadEnd runs the text later.
        ''' </summary>
        Public Sub ExecuteJavaScript(jsString As String, ParamArray params As Object())
            If IsBrowserLoaded() Then
                CEFResourceHandler.ExecuteJavaScript(MainFrame, jsString, params)
            Else
                p_BufferedJavascript.Add(CEFResourceHandler.FormatJavascript(jsString, params))
            End If
        End Sub

        ''' <summary>
        ''' Expects exactly three parts separated by underscores. Each is parsed with "." as the
        ''' decimal separator and with exponents allowed, e.g. "1.5_-2e3_0" gives (1.5, -2000, 0).
        ''' Any other part count or any failed part returns Nothing.
        ''' </summary>
        Public Function ParsePoint(text As String) As TORTERIOPoint
            Dim xyz() As String = text.Split("_")

            If xyz.Length = 3 Then
                Dim provider As New System.Globalization.NumberFormatInfo
                provider.NumberDecimalSeparator = "."

                Dim x As Double
                Dim xBool As Boolean = Double.TryParse(xyz(0), Globalization.NumberStyles.Number Or Globalization.NumberStyles.AllowExponent, provider, x)

                Dim y As Double
                Dim yBool As Boolean = Double.TryParse(xyz(1), Globalization.NumberStyles.Number Or Globalization.NumberStyles.AllowExponent, provider, y)


                Dim z As Double
                Dim zBool As Boolean = Double.TryParse(xyz(2), Globalization.NumberStyles.Number Or Globalization.NumberStyles.AllowExponent, provider, z)

                If xBool Then
                    If yBool Then
                        If zBool Then
                            Return New TORTERIOPoint(x, y, z)

                        End If
                    End If
                End If
            End If
            Return Nothing
        End Function
        Private Sub cmdGPU_Click(sender As Object, e As RoutedEventArgs)
            ' Replaces the viewer page with Chromium's GPU information page. The viewer page comes
            ' back only on the next load, for example through RefreshViewer.
            Browser.Load("chrome://gpu/")
        End Sub

        ''' <summary>
        ''' An explicit unload followed by a load for each row, so items already shown on the page
        ''' are loaded again.
        ''' </summary>
        Public Sub ReloadAll(selected As List(Of DataRowView))
            For Each selectedLine In selected
                LoadOrUnloadItem(selectedLine, False)
                LoadOrUnloadItem(selectedLine, True)
            Next
        End Sub

        ''' <summary>
        ''' Errors during disposal are reported through the log handler instead of being passed to
        ''' the caller.
        ''' </summary>
        Public Sub DisposeBrowser()
            Try
                If Browser IsNot Nothing AndAlso Not Browser.IsDisposed Then
                    Browser.Dispose()
                End If
            Catch ex As Exception
                TORTERIO.LogHandler.ShowError(GetType(PointCloudViewer), "Fehler beim Dispose des Browsers!", ex)
            End Try
        End Sub


        ''' <summary>
        ''' The object that page script calls as callbackObj. Its camelCase methods are the names
        ''' the script uses, and each one forwards into the owning viewer's private callbacks or
        ''' fields.
        ''' </summary>
        Public Class CallbackObject
            Private p_PointCloudViewer As PointCloudViewer
            ''' <summary>
            ''' The last measurement text passed on, used to ignore repeated reports of the same
            ''' text.
            ''' </summary>
            Public Property PointString As String
            Public Sub New(tPointCloudViewer As PointCloudViewer)
                p_PointCloudViewer = tPointCloudViewer
            End Sub
            Public Sub setAngle(tAngleHor As Double, tAngleVer As Double)
                p_PointCloudViewer.SetViewAngle_JSCallback(tAngleHor, tAngleVer)
            End Sub
            Public Sub updateViewPosition(tx As Double, ty As Double, tz As Double)
                p_PointCloudViewer.UpdateViewPosition_JSCallback(tx, ty, tz)
            End Sub
            Public Sub setPoints(tPointText As String)
                'Manchmal wurden 2 gleiche Punkte gespeichert
                If Not PointString = tPointText Then 'currentPointString -> KEINE NullrefenceException, wenn das Javascript unsinn Macht => der Eintrag jedoch null accepted
                    p_PointCloudViewer.SetMeasurementPoints_JSCallback(tPointText)
                    PointString = tPointText 'Global Variable Merken, um Doppelte zu vermeinden
                End If
            End Sub

            Public Sub setAnnotationClick(tDefaultCollection As Boolean, tTitle As String)
                p_PointCloudViewer.AnnotationClicked_JSCallback(tDefaultCollection, tTitle)
            End Sub

            Public Sub setSelectedRoom(tRKVid As String)
                p_PointCloudViewer.RoomSelected_JSCallback(tRKVid)
            End Sub

            ''' <summary>
            ''' Only a List(Of Object), which is how a script array arrives through the binding, is
            ''' read; anything else leaves the Schnitt point list empty. Each entry is parsed as
            ''' X_Y_Z and mapped back to document coordinates before listeners are notified.
            ''' </summary>
            Public Sub setSchnittPunkte(tId As String, tPoints As Object)
                Dim tList As New List(Of TORTERIOPoint)
                If TypeOf (tPoints) Is List(Of Object) Then
                    For Each line In tPoints
                        Dim tPoint = p_PointCloudViewer.ParsePoint(line)
                        If tPoint IsNot Nothing Then
                            tPoint = p_PointCloudViewer.TransformFromPointcloud(tPoint)
                            tList.Add(tPoint)
                        End If
                    Next
                End If
                p_PointCloudViewer.p_Schnittpunkte = tList
                p_PointCloudViewer.RaisePropertyChanged("SchnittPunkte")
            End Sub

            Public Sub setSchnittBox(tPoints As Object)
                ' Expects exactly two X_Y_Z entries, the minimum and maximum corners, and builds
                ' the box from the min corner and the differences. Example: min (0,0,1) and max
                ' (10,5,3) give a size of 10 by 5 by 2, and with SetZToSchnitt the camera is moved
                ' to Z 2.
                If TypeOf (tPoints) Is IList(Of Object) AndAlso CType(tPoints, IList(Of Object)).Count = 2 Then
                    Dim tMin = p_PointCloudViewer.ParsePoint(tPoints(0))
                    Dim tMax = p_PointCloudViewer.ParsePoint(tPoints(1))
                    p_PointCloudViewer.p_Schnittbox = New Rect3D(tMin.X, tMin.Y, tMin.Z, tMax.X - tMin.X, tMax.Y - tMin.Y, tMax.Z - tMin.Z)
                    If p_PointCloudViewer.SetZToSchnitt Then
                        p_PointCloudViewer.ExecuteJavaScript("viewer.scene.view.position.set(viewer.scene.view.position.x,viewer.scene.view.position.y,{0});", tMin.Z + (tMax.Z - tMin.Z) / 2)
                    End If
                End If
            End Sub


            ''' <summary>
            ''' The placement point from the page is mapped back to document coordinates and raised
            ''' by 1.5. Setting CurrentPlacingPoint raises its change notification for listeners.
            ''' </summary>
            Public Sub setObjectPlacement(tPointString As String)
                Dim tPoint = p_PointCloudViewer.ParsePoint(tPointString)
                tPoint = p_PointCloudViewer.TransformFromPointcloud(tPoint)
                tPoint.Z += 1.5
                p_PointCloudViewer.CurrentPlacingPoint = tPoint
            End Sub

        End Class
    End Class
End Namespace
