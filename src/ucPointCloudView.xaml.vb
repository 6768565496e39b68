' Hosts a point cloud viewer inside this WPF control and connects it to the current graph document
' and to the control's own inputs. The viewer reports changes through PropertyChanged events.
' These are posted onto the UI context captured in Loaded and then copied into the graph document,
' the distance boxes or the session. Rooms, navigation points and DOX script icons are queried
' from the document's graph objects and handed to the viewer. Three section sliders keep bottom
' plus height equal to top. Each change updates the section box at once, while the section itself
' is applied only after a 500 ms pause in changes.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports TORTERIO.BLL
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.PlugInLib
Imports DOX.Framework.Core

Partial Public Class ucPointCloudView

    ''' <summary>
    ''' Debounce timer for the horizontal section. RefreshSchnitt restarts it on every slider
    ''' change, and the Tick handler stops it before applying, so only the values left after a 500
    ''' ms pause reach SetHorizontalSchnitt. Its Tick handler is attached in the Loaded handler.
    ''' </summary>
    Private WithEvents m_SchnittTimer As New Windows.Forms.Timer With {.Interval = 500}
    Private m_MaengelViewModel As MaengelViewModel
    Private m_SecPolicy As DRARALIOSecurityPolicy
    ''' <summary>
    ''' Captured in the Loaded handler and used by both Post-based handlers. Those handlers may only
    ''' run after Loaded has fired, because until then this is Nothing.
    ''' </summary>
    Dim m_UiThreadCtx As System.Threading.SynchronizationContext
    Private m_PointCloudViewer As PointCloudViewer.PointCloudViewer
    ''' <summary>
    ''' Graph document polyline that mirrors the viewer's current distance measurement; it is
    ''' Nothing while no measurement points exist.
    ''' </summary>
    Private m_MeasurePolyLine As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine = Nothing
    ''' <summary>
    ''' Starts as True and is set to True again by cmdRefreshClick right before the viewer is
    ''' refreshed.
    ''' </summary>
    Private m_RefreshRooms As Boolean = True
    ''' <summary>
    ''' Re-entrancy guard for the three section sliders: while one handler corrects the other
    ''' sliders, their ValueChanged handlers return at once instead of recursing.
    ''' </summary>
    Dim m_SchnittNoChange As Boolean = False
    ''' <summary>
    ''' Set by the Loaded handler; the section slider handlers ignore every value change before
    ''' then, such as initial values applied while the XAML is built.
    ''' </summary>
    Dim m_Loaded As Boolean = False
    Dim m_JumpToClick As Boolean = False

    Public Event OnViewAnglesChanged(horizontal As Double, vertical As Double, viewType As ViewerType)

    Public ReadOnly Property PointCloudViewer As PointCloudViewer.PointCloudViewer
        Get
            Return m_PointCloudViewer
        End Get
    End Property

    Public Property RefreshRooms As Boolean
        Get
            Return m_RefreshRooms
        End Get
        Set(value As Boolean)
            m_RefreshRooms = value
        End Set
    End Property

    Public Property SecPolicy As DRARALIOSecurityPolicy
        Get
            Return m_SecPolicy
        End Get
        Set(value As DRARALIOSecurityPolicy)
            m_SecPolicy = value
        End Set
    End Property

    Public Property MaengelViewModel As MaengelViewModel
        Get
            Return m_MaengelViewModel
        End Get
        Set(value As MaengelViewModel)
            m_MaengelViewModel = value
        End Set
    End Property

    ''' <summary>
    ''' InitializeComponent must come before Init, because Init adds the viewer to the
    ''' gPointCloudViewer panel created by the XAML.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Call InitializeComponent()
        Init()
    End Sub

    Public Sub New(maengelViewModel As MaengelViewModel, secPolicy As DRARALIOSecurityPolicy)
        Me.New()

        m_MaengelViewModel = maengelViewModel
        m_SecPolicy = secPolicy
    End Sub

    ''' <summary>
    ''' Creates the viewer and places it in the panel. The many handlers that test
    ''' m_PointCloudViewer for Nothing depend on this having run.
    ''' </summary>
    Public Sub Init()
        m_PointCloudViewer = New PointCloudViewer.PointCloudViewer
        gPointCloudViewer.Children.Add(m_PointCloudViewer)
    End Sub

    Private Sub ucPointCloudView_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        AddHandler m_SchnittTimer.Tick, AddressOf m_SchnittTimer_Tick
        m_UiThreadCtx = System.Threading.SynchronizationContext.Current
        m_Loaded = True
    End Sub

    Public Sub cmdMeasureClick()
        m_PointCloudViewer.StartDistanceMeasurement()
    End Sub

    Public Sub cmdDeleteMeasureClick()
        m_PointCloudViewer.DeleteMeasurement()
    End Sub

    Public Sub cmdQualityChanged()
        If Not m_PointCloudViewer Is Nothing Then m_PointCloudViewer.ChangeQuality(tbPointCloudQuality.Value)
    End Sub

    ''' <summary>
    ''' Forwards the event arguments to the captured UI context, so the handler below can touch WPF
    ''' controls and the graph document. Post does not wait, so the viewer's properties are read
    ''' when the posted call runs, not when the event was raised.
    ''' </summary>
    Public Sub OnCloudViewerPropertyChangedAsync(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        m_UiThreadCtx.Post(AddressOf OnCloudViewerPropertyChangedSync, e)
    End Sub

    Public Sub OnCloudViewerPropertyChangedSync(e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "VerticalAngle", "HorizontalAngle"
                Dim offset = m_PointCloudViewer.GetAngleOffset()
                ' Horizontal: the viewer angle is negated, turned to degrees, shifted by 180 and
                ' reduced by the viewer's angle offset. For example, 0 rad with offset 0 gives
                ' 180, and π/2 gives 90. Vertical: 180 minus the angle in degrees, so π/2 gives 90
                ' and 0 gives 180.
                Dim hAngle = (TORTERIO.TORTERIO2DEngine.Math.Math.RadToDegree(-m_PointCloudViewer.HorizontalAngle) + 180) - offset
                Dim vAngle = 180 - TORTERIO.TORTERIO2DEngine.Math.Math.RadToDegree(m_PointCloudViewer.VerticalAngle)
                RaiseEvent OnViewAnglesChanged(hAngle, vAngle, ViewerType.PointCloud)
            Case "MeasurePoints"
                Dim doc = TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc
                ' An empty or missing point list removes the measure polyline from the graph
                ' document and drops it, so the next measurement adds a new one. Otherwise the
                ' polyline is reused with the new points.
                If m_PointCloudViewer.MeasurePoints Is Nothing OrElse m_PointCloudViewer.MeasurePoints.Length = 0 Then
                    If m_MeasurePolyLine IsNot Nothing Then
                        doc.RemoveGraphObject(m_MeasurePolyLine)
                        m_MeasurePolyLine = Nothing
                    End If
                Else
                    If m_MeasurePolyLine Is Nothing Then
                        ' The display flags are set only when the polyline is created; later
                        ' measurement updates just replace its Points.
                        m_MeasurePolyLine = doc.AddPolyLine("xxxx", Nothing)
                        m_MeasurePolyLine.Filled = False
                        m_MeasurePolyLine.M_Show = True
                        m_MeasurePolyLine.M_SingleLengths = True
                        m_MeasurePolyLine.M_GesLength = True
                    End If
                    m_MeasurePolyLine.Points = m_PointCloudViewer.MeasurePoints
                End If
            Case "MinDistance"
                ' Writing the box raises nudMinDist_ValueChanged, which sets the same value back
                ' on the viewer.
                nudMinDist.Value = m_PointCloudViewer.MinDistance
            Case "MaxDistance"
                nudMaxDist.Value = m_PointCloudViewer.MaxDistance
            Case "SchnittPunkte"
                ' With no graph document open, the refresh is skipped. Otherwise the DWF view is
                ' redrawn, and ExternalDraw paints the section points during that redraw.
                If TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc Is Nothing Then Return
                PlugInManager.Instance.RefreshDWFView()
            Case "CurrentPlacingPoint"
                ' A Nothing placing point is ignored, so the session keeps the previously stored
                ' position.
                If (m_PointCloudViewer.CurrentPlacingPoint IsNot Nothing) Then
                    TORTERIO.SessionService.Set("FOTODOK", "FOTODOK_ElementPositioning_ElementPositioned", m_PointCloudViewer.CurrentPlacingPoint)
                End If
        End Select
    End Sub

    Public Sub OnPointCloudFocusChanged(sender As Object, tBase As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase)
        ' The focused object is passed as the Post state, so the lambda's e is tBase: it is
        ' selected and then zoomed to on the UI thread.
        m_UiThreadCtx.Post(Sub(e)
                               e.SelectMe()
                               PlugInManager.Instance.ZoomOnElement(e, 10)
                           End Sub, tBase)
    End Sub

    Private Sub pcRoomsEnabledSwitch_Checked()
        If Not m_PointCloudViewer Is Nothing Then m_PointCloudViewer.SetRoomsVisible(True)
    End Sub

    Private Sub pcRoomsEnabledSwitch_Unchecked()
        If Not m_PointCloudViewer Is Nothing Then m_PointCloudViewer.SetRoomsVisible(False)
    End Sub

    ''' <summary>
    ''' Existing annotations are cleared first, so an empty sequence simply removes them all.
    ''' </summary>
    Public Sub SetAnnotationsInPointCloud(tPoints As IEnumerable(Of TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase))
        If Not m_PointCloudViewer Is Nothing Then
            m_PointCloudViewer.RemoveAllAnnotations()
            m_PointCloudViewer.AddAnnotations(tPoints)
        End If
    End Sub

    Public Sub SetRoomsInPointCloud()
        ' Rooms are the polylines among the graph objects with GewerkID 49; other objects of that
        ' Gewerk are skipped.
        Dim lineRooms = From room As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase In TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects
                        Select room Where room.GewerkID = 49 AndAlso TypeOf room Is TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine Select TryCast(room, TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine)
        ' Zero-based position of the current room, passed to the viewer together with the total
        ' count.
        Dim roomIndex As Integer = 0

        m_PointCloudViewer.RemoveAllRooms()

        ' Each room polyline becomes one list of viewer points, built with a z offset taken from
        ' its first point.
        For Each polyLine In lineRooms
            Dim newParts = New List(Of TORTERIOPoint)
            Dim zOffset As Double = 0
            If (Not polyLine.Points Is Nothing AndAlso polyLine.Points.Count > 0) Then
                ' The offset found for the first point is applied to every point of the room and
                ' is also added to the 0.001 height passed to AddRoom.
                zOffset = Me.PointCloudViewer.GetZOffset(polyLine.Points(0))
            End If
            ' A polyline whose Points is Nothing yields an empty point list instead of failing.
            For Each vp3 In If(polyLine.Points, Enumerable.Empty(Of TORTERIOPoint)())
                Dim transPoint = m_PointCloudViewer.TransformToPointcloud(New TORTERIOPoint(vp3.X, vp3.Y, vp3.Z), , zOffset)
                ' A point equal to an earlier one (by the point type's equality) is nudged by 1e-8
                ' toward the last added point, on X if the X values differ, else on Y. Example:
                ' last (1,0) and repeated (2,0) become (1.99999999,0). If it equals the last point
                ' exactly, neither branch applies and it is added unchanged.
                If (newParts.Contains(transPoint)) Then
                    Dim lastPoint As TORTERIOPoint = newParts.Item(newParts.Count - 1)
                    If lastPoint.X < transPoint.X Then
                        transPoint.X -= 0.00000001
                    ElseIf lastPoint.X > transPoint.X Then
                        transPoint.X += 0.00000001
                    ElseIf lastPoint.Y < transPoint.Y Then
                        transPoint.Y -= 0.00000001
                    ElseIf lastPoint.Y > transPoint.Y Then
                        transPoint.Y += 0.00000001
                    End If
                End If
                newParts.Add(transPoint)
            Next

            ' roomIndex is the index of the room and lineRooms.Count() is the total. The deferred
            ' query is enumerated again on each call.
            m_PointCloudViewer.AddRoom(newParts, lineRooms.Count(), roomIndex, 0.001 + zOffset, polyLine.RKVId)
            roomIndex += 1

        Next
        ' The same deferred query is enumerated again here, so room selection sees the graph
        ' objects as they are at this moment.
        m_PointCloudViewer.SetRoomsForRoomSelect(lineRooms)
    End Sub

    Public Sub cmdRefreshClick(sender As Object, e As EventArgs)
        If Not m_PointCloudViewer Is Nothing Then
            m_RefreshRooms = True
            m_PointCloudViewer.RefreshViewer(lbPointClouds, lbGeometry)
        End If
    End Sub

    Public Sub LoadPCDoxElements()
        ' Nothing happens before Init has created the viewer.
        If IsNothing(m_PointCloudViewer) Then Return

        m_PointCloudViewer.RemoveDoxElementAnnotations()
        ' AndAlso ensures the DirectCast to a script icon is only attempted on objects whose type
        ' is TORTERIOScriptIcon. Only icons whose script handler is named DOX_GENERIC are kept.
        Dim baseDoxPoints = From baseDoxPoint As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase In TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects
                            Where baseDoxPoint.GraphObjectType = TORTERIO.TORTERIO2DEngine.GraphObjectType.TORTERIOScriptIcon AndAlso
                                DirectCast(baseDoxPoint, TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGScriptIcon).ScriptHandler.Name = "DOX_GENERIC"
        Dim tPoints = From baseDoxPoint In baseDoxPoints Select New With {.baseDoxPoint = baseDoxPoint, Key .zrel = CType(baseDoxPoint, TORTERIOPoint).Z}
        ' Each icon is paired with the data element selected by its HID. The query is deferred, so
        ' these lookups run when the viewer enumerates it.
        Dim tArray = From tpoint In tPoints Select New With {.Koords = tpoint.baseDoxPoint, .Element = DataElements.SelectElement(TORTERIO.BLL.FMBauDoku.DataSource, New HID(tpoint.baseDoxPoint.HID), "")}
        m_PointCloudViewer.AddDoxElementAnnotations(tArray)
    End Sub

    Private Sub nudMinDist_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double?))
        If m_PointCloudViewer Is Nothing Then Exit Sub
        ' An empty box (Nothing) is ignored, and the viewer keeps its previous minimum distance.
        If Not nudMinDist.Value Is Nothing Then m_PointCloudViewer.MinDistance = nudMinDist.Value
    End Sub

    Private Sub nudMaxDist_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double?))
        If m_PointCloudViewer Is Nothing Then Exit Sub
        ' Same rule as the minimum: only a non-empty value is passed on.
        If Not nudMaxDist.Value Is Nothing Then m_PointCloudViewer.MaxDistance = nudMaxDist.Value
    End Sub

    Private Sub btnColorChange_Click(sender As Object, e As RoutedEventArgs)
        ' Works only when the list is bound to a DataView. It collects the rows whose Selected
        ' column is true and reloads the viewer with just those rows.
        If lbPointClouds.ItemsSource IsNot Nothing Then
            If TypeOf lbPointClouds.ItemsSource Is System.Data.DataView Then
                Dim view = CType(lbPointClouds.ItemsSource, System.Data.DataView)
                Dim activeTables As New List(Of System.Data.DataRowView)
                Dim rowView As System.Data.DataRowView

                For Each rowView In view
                    If CBool(rowView.Item("Selected")) Then
                        activeTables.Add(rowView)
                    End If
                Next

                m_PointCloudViewer.ReloadAll(activeTables)
            End If
        End If
    End Sub

    Private Sub cmdShowMenuClick(sender As Object, e As RoutedEventArgs)
        ' Toggles the settings panel and swaps the icon and its brush resource to match the new
        ' state.
        If spPointCloudSettings.Visibility = Visibility.Visible Then
            spPointCloudSettings.Visibility = Visibility.Collapsed
            cmdShowMenuContent.Kind = MahApps.Metro.IconPacks.PackIconMaterialKind.EyeBox
            cmdShowMenuContent.Foreground = FindResource("EyeBoxOpen")
        Else
            spPointCloudSettings.Visibility = Visibility.Visible
            cmdShowMenuContent.Kind = MahApps.Metro.IconPacks.PackIconMaterialKind.EyeBoxOutline
            cmdShowMenuContent.Foreground = FindResource("EyeBoxClose")
        End If
    End Sub

    Private Sub cpMinimumColor_SelectedColorChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Windows.Media.Color))
        If m_PointCloudViewer Is Nothing Then Exit Sub
        Dim color = cpMinimumColor.SelectedColor
        ' Copies the WPF color channel by channel into a System.Drawing color, alpha included.
        m_PointCloudViewer.MinDistanceColor = Drawing.Color.FromArgb(color.A, color.R, color.G, color.B)
    End Sub

    Private Sub cpMaximumColor_SelectedColorChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Windows.Media.Color))
        If m_PointCloudViewer Is Nothing Then Exit Sub
        Dim color = cpMaximumColor.SelectedColor
        m_PointCloudViewer.MaxDistanceColor = Drawing.Color.FromArgb(color.A, color.R, color.G, color.B)
    End Sub

    Private Sub cbList_Checked(sender As Object, e As RoutedEventArgs)
        ItemChange(sender)
    End Sub

    Private Sub cbList_Unchecked(sender As Object, e As RoutedEventArgs)
        ItemChange(sender)
    End Sub

    ''' <summary>
    ''' Only a CheckBox sender counts: its DataContext is the list item the viewer loads or unloads.
    ''' Other senders are ignored.
    ''' </summary>
    Private Sub ItemChange(sender)
        If TypeOf sender Is CheckBox Then
            Dim data As Object = sender.DataContext
            m_PointCloudViewer.LoadOrUnloadItem(data, Nothing)
        End If
    End Sub

    Private Sub GeometryMaterialChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Windows.Media.Color))
        ' The changed item is taken from the sender's DataContext and its color is applied by the
        ' viewer.
        If m_PointCloudViewer Is Nothing OrElse sender Is Nothing Then Exit Sub
        Dim data As Object = sender.DataContext
        m_PointCloudViewer.SetGeometryColorFromItem(data)
    End Sub

    Private Sub btnDevTools_Click(sender As Object, e As RoutedEventArgs)
        ' Opens the CefSharp developer tools for the viewer's embedded browser.
        CefSharp.WebBrowserExtensions.ShowDevTools(m_PointCloudViewer.Browser.GetBrowser(), Nothing, 0, 0)
    End Sub

    ' SCHNITT TIMER SETTINGS

    Public Sub ExternalDraw(ByVal e As TORTERIO.TORTERIO2DEngine.TORTERIODocuments.ExternalDrawObjectsEventArgs)
        ' Draws nothing when there are no section points or no open graph document.
        If m_PointCloudViewer Is Nothing OrElse m_PointCloudViewer.SchnittPunkte Is Nothing Then Exit Sub

        If (TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc Is Nothing OrElse TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc Is Nothing) Then Exit Sub

        Dim points = m_PointCloudViewer.SchnittPunkte

        Dim CurrentDoc = TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc
        ' A length of 0.1 is converted into drawing units and used both as the pen width and as
        ' the stroke length. Each section point is drawn as a short red horizontal stroke starting
        ' at its transformed position.
        Dim distancex = CurrentDoc.TransformDist2d(0.1)

        Dim mypen As New Drawing.Pen(Drawing.Color.Red, distancex)

        If Not CurrentDoc Is Nothing Then
            For Each point In points
                Dim point2 = CurrentDoc.TransformPoint(New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(point.X, point.Y))
                e.Graphics.DrawLine(mypen, point2.X, point2.Y, point2.X + CSng(distancex), point2.Y)
            Next
        End If
        mypen.Dispose()

    End Sub

    ''' <summary>
    ''' The top slider wins: height is capped at top, then bottom is derived as top minus height.
    ''' Example: top 0.6 and height 0.8 give height 0.6 and bottom 0.
    ''' </summary>
    Private Sub tbSchnittOben_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        If Not m_Loaded Then Exit Sub
        If m_SchnittNoChange Then Exit Sub
        m_SchnittNoChange = True
        If tbSchnittHoehe.Value > tbSchnittOben.Value Then
            tbSchnittHoehe.Value = tbSchnittOben.Value
        End If
        tbSchnittUnten.Value = tbSchnittOben.Value - tbSchnittHoehe.Value
        RefreshSchnitt()
        m_SchnittNoChange = False
    End Sub

    ''' <summary>
    ''' Height is capped at 1 minus bottom, then top becomes bottom plus height. Example: bottom 0.7
    ''' and height 0.5 give height 0.3 and top 1.0.
    ''' </summary>
    Private Sub tbSchnittHoehe_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        If Not m_Loaded Then Exit Sub
        If m_SchnittNoChange Then Exit Sub
        m_SchnittNoChange = True
        If tbSchnittHoehe.Value > 1 - tbSchnittUnten.Value Then
            tbSchnittHoehe.Value = 1 - tbSchnittUnten.Value
        End If
        tbSchnittOben.Value = tbSchnittUnten.Value + tbSchnittHoehe.Value
        RefreshSchnitt()
        m_SchnittNoChange = False
    End Sub

    ''' <summary>
    ''' Bottom follows the same rule as height: bottom is kept, height is capped at 1 minus bottom,
    ''' and top is recomputed.
    ''' </summary>
    Private Sub tbSchnittUnten_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        If Not m_Loaded Then Exit Sub
        If m_SchnittNoChange Then Exit Sub
        m_SchnittNoChange = True
        If tbSchnittHoehe.Value > 1 - tbSchnittUnten.Value Then
            tbSchnittHoehe.Value = 1 - tbSchnittUnten.Value
        End If
        tbSchnittOben.Value = tbSchnittUnten.Value + tbSchnittHoehe.Value
        RefreshSchnitt()
        m_SchnittNoChange = False
    End Sub

    ''' <summary>
    ''' The section box is updated at once. Restarting the timer then delays the section itself
    ''' until no slider has changed for 500 ms.
    ''' </summary>
    Private Sub RefreshSchnitt()
        m_PointCloudViewer.SetHorizontalSchnittbox(tbSchnittUnten.Value, tbSchnittHoehe.Value)
        m_SchnittTimer.Stop()
        m_SchnittTimer.Start()
    End Sub

    Private Sub m_SchnittTimer_Tick(sender As Object, e As EventArgs)
        ' Stopping first makes the timer fire only once per burst of changes.
        m_SchnittTimer.Stop()
        m_PointCloudViewer.SetHorizontalSchnitt(tbSchnittUnten.Value, tbSchnittHoehe.Value)
    End Sub

    Private Sub cbSchnittKamera_Checked(sender As Object, e As RoutedEventArgs)
        If m_PointCloudViewer Is Nothing Then Exit Sub
        ' Tells the viewer whether the camera height should follow the section.
        m_PointCloudViewer.SetZToSchnitt = cbSchnittKamera.IsChecked
    End Sub

    Public Sub LoadNavPoints(base As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase, dokuInfo As Doku360Info)
        ' The starting point is excluded from its own neighbours by comparing RKVId values.
        Dim myId As String = base.RKVId
        Dim zuRaumID = Baudokumentation.Core.Base.ZuRaumIdFromElement(dokuInfo, base)
        ' Candidates are 360 camera points, meaning GewerkID 1001 with a block name accepted by
        ' the check. For each candidate the query computes its angle in degrees from the starting
        ' point, its 2D distance and its room id. Because And does not short-circuit, all three
        ' conditions are evaluated for every object.
        Dim basePanoPoints = From basePanoPoint As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase In TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects
                            Where basePanoPoint.GewerkID = 1001 And
                                    TORTERIO.BLL.Baudoku.Base.Check360KameraBlockName(basePanoPoint.BlockName) And
                                    basePanoPoint.RKVId <> myId
                            Select basePanoPoint,
                                angle = TORTERIO.TORTERIO2DEngine.Math.Math.AngleFromXAxis(CType(base, TORTERIO.TORTERIOGeometrics.TORTERIOPoint), basePanoPoint) / Math.PI * 180,
                                distance = TORTERIO.TORTERIO2DEngine.Math.Math.GetDist2d(base, CType(basePanoPoint, TORTERIOPoint)),
                                raumid = Baudokumentation.Core.Base.ZuRaumIdFromElement(dokuInfo, basePanoPoint)

        ' Keeps the points closer than 15 units, farthest first. Passing them to
        ' SetAnnotationsInPointCloud replaces all existing annotations.
        Dim neighbours = From point In basePanoPoints Order By point.distance Descending Where point.distance < 15 Select point.basePanoPoint

        SetAnnotationsInPointCloud(neighbours)
    End Sub

    Public Function HasPointClouds() As Boolean
        ' True only when the list is bound to a DataView with at least one row; any other source
        ' counts as having no point clouds.
        If lbPointClouds.ItemsSource IsNot Nothing Then
            If TypeOf lbPointClouds.ItemsSource Is System.Data.DataView Then
                If CType(lbPointClouds.ItemsSource, System.Data.DataView).Count > 0 Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    Public Sub MouseAction(ByVal sender As Object, ByVal e As TORTERIO.TORTERIO2DEngine.TORTERIODocuments.EngineMouseEventArgs)

    End Sub
End Class
