' Hosts the construction-documentation panel, with tabs for photos, 360° panoramas and a point
' cloud, plus the Mängel list, all tied to the plan open in XMLDoc.CurrentXMLDoc. Loaded wires the
' child views' events, builds the Mängel view model, hooks the current plan and applies
' permissions, and Unloaded removes the shared handlers and the browsers again. Selecting a single
' camera element in the plan runs SelectedGraphElementsChanged, which loads either the photo view
' or the 360° view, the point cloud position and a direction grip point. View-angle changes from
' any viewer, or from dragging that grip point, go through OnViewAnglesChanged into the shared
' Theta/Phi and on to the other viewers. Session keys handled in OnSessionValueChanged let other
' parts of the program jump to Mängel and their marked positions, and shared helpers reposition
' cameras from an Excel sheet, either through a markup or straight in the database.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports Baudokumentation.Core
Imports TORTERIO
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Baudoku
Imports TORTERIO.TORTERIO2DEngine
Imports TORTERIO.TORTERIO2DEngine.Base
Imports TORTERIO.TORTERIO2DEngine.TORTERIODocuments
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.TORTERIO2DEngine.Math
Imports TORTERIO.TORTERIOCollections
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.PlugInLib
Imports TORTERIO.XMLStructure
Imports TORTERIO.XMLStructure.XMLDocument

Public Class ucBaudokMain

    ''' <summary>
    ''' Policy read under "Baudokumentation". Its AllowWrite enables the new-location buttons, and a
    ''' GroupLevel of 100 or below can replace the photo write right in SetBerechtigung.
    ''' </summary>
    Private m_SecPolicy As DRARALIOSecurityPolicy
    ''' <summary>
    ''' Policy read under "BaudokumentationFotos". It is handed to the photo and 360° views and is
    ''' one half of the photo-edit condition in SetBerechtigung.
    ''' </summary>
    Private m_SecPolicyFoto As DRARALIOSecurityPolicy
    ''' <summary>
    ''' Policy read under "Markup". Its AllowWrite is needed for every markup-based camera button in
    ''' SetBerechtigung.
    ''' </summary>
    Private m_MarkupSecPolicy As DRARALIOSecurityPolicy
    Private m_Image As Drawing.Image
    Private m_MaengelViewModel As MaengelViewModel
    Private m_CurrentlyLoading As String = ""
    Private m_Last360RundgangPath As String
    Private m_LastSelected As ISHGBase = Nothing

    ''' <summary>
    ''' Shared by all instances, so one selected photo is seen by every panel. It is typed Object,
    ''' but the property below only ever stores a BauFoto.
    ''' </summary>
    Shared m_SelectedBauDokuImage As Object
    Public Shared Event SelectedBauDokuImageChanged(selectedBauDokuImage As BauFoto)

    ''' <summary>
    ''' Shared view angles in degrees, since OnViewAnglesChanged and UpdateGrippointPos pass them
    ''' through DegreeToRad. Theta is the horizontal angle and Phi the vertical one. They start at 0
    ''' and 90, and Hfov starts at 90.
    ''' </summary>
    Shared m_Theta As Double = 0
    Shared m_Phi As Double = 90
    Shared m_Hfov As Double = 90

    ''' <summary>
    ''' Exposed as String over a Double backing field, so VB converts on every get and set. A string
    ''' that is not a number makes the setter throw an InvalidCastException.
    ''' </summary>
    Public Shared Property Theta As String
        Get
            Return m_Theta
        End Get
        Set(value As String)
            m_Theta = value
        End Set
    End Property

    Public Shared Property Phi As String
        Get
            Return m_Phi
        End Get
        Set(value As String)
            m_Phi = value
        End Set
    End Property

    Public Shared Property Hfov As String
        Get
            Return m_Hfov
        End Get
        Set(value As String)
            m_Hfov = value
        End Set
    End Property

    ''' <summary>
    ''' Raises SelectedBauDokuImageChanged only when a different instance is assigned. Assigning the
    ''' same object again, or Nothing while it is already Nothing, raises nothing.
    ''' </summary>
    Public Shared Property SelectedBauDokuImage As BauFoto
        Get
            Return m_SelectedBauDokuImage
        End Get
        Set(value As BauFoto)
            If m_SelectedBauDokuImage IsNot value Then
                m_SelectedBauDokuImage = value
                RaiseEvent SelectedBauDokuImageChanged(m_SelectedBauDokuImage)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the same shared value as SelectedBauDokuImage, without a setter and without raising
    ''' the event.
    ''' </summary>
    Public Shared ReadOnly Property GetSelectedBauDokuImage As BauFoto
        Get
            Return m_SelectedBauDokuImage
        End Get
    End Property

    ''' <summary>
    ''' The security provider is skipped in the designer.
    ''' </summary>
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        If Not ComponentModel.DesignerProperties.GetIsInDesignMode(Me) Then
            ' The three policies are inherited by name. SetBerechtigung reads all of them
            ' unguarded on Loaded, which only runs its body outside the designer.
            m_SecPolicy = DRARALIOSecurityProvider.GetInheritedSecPolicy("Baudokumentation")
            m_SecPolicyFoto = DRARALIOSecurityProvider.GetInheritedSecPolicy("BaudokumentationFotos")
            m_MarkupSecPolicy = DRARALIOSecurityProvider.GetInheritedSecPolicy("Markup")
        End If
    End Sub

    ''' <summary>
    ''' Order matters here: the Mängel view model must exist before the current plan is hooked, and
    ''' permissions are set last, after the child views have received their policies.
    ''' </summary>
    Private Sub ucBaudokMain_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not ComponentModel.DesignerProperties.GetIsInDesignMode(Me) Then
            ' Unloaded removes the shared handlers, so they are added again on each load.
            AddHandler SessionService.SessionValueChanged, AddressOf OnSessionValueChanged

            ' Kategorien anlegen bzw. mit default-Werten auffüllen
            FMDocuments.CreateCategory(FMBauDoku.DataSource, CStr(MaengelViewModel.DocCatId), "Baudokumentation", "BAUDOKUMENTATION", "Baudokumentation")
            FMDocuments.CreateWord(FMBauDoku.DataSource, MaengelViewModel.DocCatId, MaengelViewModel.DocWordId, "Foto")

            ' The point cloud view receives only the main policy, while the photo and 360° views
            ' also receive the photo policy.
            FotoView.SecPolicy = m_SecPolicy
            PointCloudView.SecPolicy = m_SecPolicy
            View360.SecPolicy = m_SecPolicy

            FotoView.SecPolicyFoto = m_SecPolicyFoto
            View360.SecPolicyFoto = m_SecPolicyFoto

            ' Both date labels start at today's date in the dd.MM.yyyy format, so the shown range
            ' covers a single day until the photo view changes it.
            FotoView.lbMinDate.Text = Now.ToString("dd.MM.yyyy")
            FotoView.lbMaxDate.Text = FotoView.lbMinDate.Text

            ' All viewer wiring, including the handler for the shared selected-image event, is
            ' done only when the CEF library exists. Without it the point cloud tab is hidden, and
            ' no photo markers are loaded on image changes.
            If PlugInManager.LibCefExists() Then
                AddHandler PointCloudView.PointCloudViewer.PropertyChanged, AddressOf PointCloudView.OnCloudViewerPropertyChangedAsync
                AddHandler PointCloudView.PointCloudViewer.FocusChanged, AddressOf PointCloudView.OnPointCloudFocusChanged
                AddHandler FotoView.OnUpdateGrippointPos, AddressOf Me.UpdateGrippointPos
                AddHandler FotoView.OnSelectedGraphElementsChanged, AddressOf SelectedGraphElementsChangedForceRefresh
                AddHandler View360.OnSelectedGraphElementsChanged, AddressOf SelectedGraphElementsChangedForceRefresh
                AddHandler View360.OnViewAnglesChanged, AddressOf OnViewAnglesChanged
                AddHandler PointCloudView.OnViewAnglesChanged, AddressOf OnViewAnglesChanged

                AddHandler SelectedBauDokuImageChanged, AddressOf SelectedBauDokuImageChangedMangel

                AddHandler FotoView.OnLockTab, AddressOf LockTab
                AddHandler View360.OnLockTab, AddressOf LockTab
                ' The point cloud tab is selected first and the photo tab afterwards. The net
                ' result is the photo tab when it is enabled, otherwise the point cloud tab when
                ' it is enabled.
                If tabPointCloud.IsEnabled Then
                    tabPointCloud.IsSelected = True
                End If
                PointCloudView.PointCloudViewer.IsEnabled = True
                If tabFotos.IsEnabled Then
                    tabFotos.IsSelected = True
                End If
            Else
                tabPointCloud.Visibility = Visibility.Collapsed
            End If

            ' The "BaudokumentationDebug" policy is read here only. Write rights on it reveal the
            ' developer-tools buttons of both browser viewers and the debug tab.
            If DRARALIOSecurityProvider.GetInheritedSecPolicy("BaudokumentationDebug").AllowWrite Then
                PointCloudView.btnDevTools.Visibility = Visibility.Visible
                View360.btnDevToolsPannellum.Visibility = Visibility.Visible
                tabDebug.Visibility = Visibility.Visible
            End If

            ' The already open plan is hooked here, after GenerateMaengelView, so it gets the
            ' Mängel mouse handler too.
            GenerateMaengelView()
            XMLDocChanged(XMLDoc.CurrentXMLDoc)

            SetBerechtigung()
        End If
    End Sub

    ''' <summary>
    ''' Enables the buttons from the three policies. Example: with Markup write allowed, no photo
    ''' write right and GroupLevel 100, the camera buttons are enabled. With GroupLevel 101 they are
    ''' disabled. cmdDocuments skips the Markup check.
    ''' </summary>
    Private Sub SetBerechtigung()
        FotoView.btnVerortungNeu.IsEnabled = m_SecPolicy.AllowWrite
        View360.btnVerortungNeu.IsEnabled = m_SecPolicy.AllowWrite

        FotoView.cmdNew.IsEnabled = m_MarkupSecPolicy.AllowWrite And (m_SecPolicyFoto.AllowWrite Or m_SecPolicy.GroupLevel <= 100)
        View360.cmdNew.IsEnabled = m_MarkupSecPolicy.AllowWrite And (m_SecPolicyFoto.AllowWrite Or m_SecPolicy.GroupLevel <= 100)

        FotoView.cmdDelete.IsEnabled = m_MarkupSecPolicy.AllowWrite And (m_SecPolicyFoto.AllowWrite Or m_SecPolicy.GroupLevel <= 100)
        View360.cmdDelete.IsEnabled = m_MarkupSecPolicy.AllowWrite And (m_SecPolicyFoto.AllowWrite Or m_SecPolicy.GroupLevel <= 100)
        FotoView.cmdCamUpdatePos.IsEnabled = m_MarkupSecPolicy.AllowWrite And (m_SecPolicyFoto.AllowWrite Or m_SecPolicy.GroupLevel <= 100)
        View360.cmdCamUpdatePos.IsEnabled = m_MarkupSecPolicy.AllowWrite And (m_SecPolicyFoto.AllowWrite Or m_SecPolicy.GroupLevel <= 100)
        FotoView.cmdCamsUpdatePos.IsEnabled = m_MarkupSecPolicy.AllowWrite And (m_SecPolicyFoto.AllowWrite Or m_SecPolicy.GroupLevel <= 100)
        View360.cmdCamsUpdatePos.IsEnabled = m_MarkupSecPolicy.AllowWrite And (m_SecPolicyFoto.AllowWrite Or m_SecPolicy.GroupLevel <= 100)

        FotoView.cmdDocuments.IsEnabled = m_SecPolicyFoto.AllowWrite Or m_SecPolicy.GroupLevel <= 100
        View360.cmdDocuments.IsEnabled = m_SecPolicyFoto.AllowWrite Or m_SecPolicy.GroupLevel <= 100
    End Sub

    ''' <summary>
    ''' Clearing m_LastSelected makes the next call treat even the same element as new, so the views
    ''' reload. The photo and 360° views raise their selection changes through this method.
    ''' </summary>
    Public Sub SelectedGraphElementsChangedForceRefresh(Elements As TORTERIOHashArrayList)
        m_LastSelected = Nothing
        SelectedGraphElementsChanged(Elements)
    End Sub

    ''' <summary>
    ''' Reacts to the plan selection. A single camera element (GewerkID 1001) loads the photo or
    ''' 360° views for it, and any other count resets both views. All errors are shown through
    ''' LogHandler and not rethrown.
    ''' </summary>
    Public Sub SelectedGraphElementsChanged(Elements As TORTERIOHashArrayList)
        Try

            ' The direction grip point is dropped on every call. PopulateSnapPoints adds it again
            ' only when a 360° camera is selected.
            If XMLDoc.CurrentXMLDoc.GraphDoc.GripPoints.ContainsKey("GRIPPOINT_306KAM_NAME") Then
                XMLDoc.CurrentXMLDoc.GraphDoc.GripPoints.Remove("GRIPPOINT_306KAM_NAME")
            End If
            If Elements.Count = 1 Then
                Dim element = CType(Elements(0), ISHGBase)
                ' Re-selecting the element already shown does nothing, which avoids reloading
                ' images on repeated selection events.
                If m_LastSelected IsNot element Then
                    m_LastSelected = element
                    FotoView.NoCamSelected()
                    View360.NoCamSelected()

                    If element.GewerkID = 1001 Then
                        If TypeOf element Is ISHGGroupInstance Then
                            Dim editMode = False
                            ' Edit mode needs an active markup, an element that belongs to a
                            ' markup, and exactly one of the photo and 360° tabs enabled, with the
                            ' camera kind matching that tab. With both tabs enabled, edit mode
                            ' stays off.
                            If Markup.Core.Markup.Instance.MarkupActive AndAlso Not element.MarkupElementId = String.Empty Then
                                If (tabFotos.IsEnabled AndAlso Not tabPannellum.IsEnabled AndAlso Baudoku.Base.CheckKameraBlockName(element.BlockName)) OrElse (Not tabFotos.IsEnabled AndAlso tabPannellum.IsEnabled AndAlso Baudoku.Base.Check360KameraBlockName(element.BlockName)) Then
                                    editMode = True
                                End If
                            End If
                            ' Edit mode is set before the grip points are drawn, on every
                            ' group-instance camera, so leaving edit mode also happens here.
                            SetGraphEditmode(editMode)
                            CType(element, ISHGGroupInstance).DrawGripPoints()
                        End If

                        ' Normal cameras are checked first. A 360° camera is handled only when the
                        ' 360° view is not in the middle of adding a new one.
                        If Baudoku.Base.CheckKameraBlockName(element.BlockName) Then
                            FotoView.OneCamSelected()
                            If Not tabFotos.IsSelected AndAlso tabFotos.IsEnabled Then
                                tabFotos.IsSelected = True
                            End If
                            ' The cache is cleared before loading, so images of the previously
                            ' selected camera are not reused for this one.
                            FotoView.ClearCache()
                            FotoView.LoadImages(element, FotoView.CurrentDate)
                        ElseIf Baudoku.Base.Check360KameraBlockName(element.BlockName) AndAlso View360.AddingNew = False Then
                            View360.OneCamSelected()
                            If PointCloudView.PointCloudViewer IsNot Nothing Then
                                ' Moves the point cloud view to the camera position converted into
                                ' point-cloud coordinates.
                                Dim lokPointCloud = PointCloudView.PointCloudViewer.TransformToPointcloud(element, element, Nothing)
                                PointCloudView.PointCloudViewer.SetViewPosition(lokPointCloud.X, lokPointCloud.Y, lokPointCloud.Z)
                                ' RefreshRooms is set by XMLDocChanged. The rooms are pushed into
                                ' the point cloud once, on the first 360° camera selected after a
                                ' plan change, and the flag is then cleared.
                                If PointCloudView.RefreshRooms Then
                                    PointCloudView.SetRoomsInPointCloud()
                                    PointCloudView.RefreshRooms = False
                                End If
                            End If
                            If View360.PannellumViewer IsNot Nothing Then
                                ' The date of the panorama currently shown is kept, so the newly
                                ' selected camera opens at the same date where possible. Without a
                                ' current photo the date is Nothing.
                                Dim currDate = View360.PannellumViewer.GetCurrentFoto()?.FotoDate
                                View360.PannellumViewer.SelectedElement = element
                                View360.LoadImages(element, currDate)
                            End If
                            ' Uses the 360° doku info that View360.LoadImages has just filled for
                            ' this element.
                            PointCloudView.LoadNavPoints(element, View360.Current360DokuInfo)
                            PointCloudView.LoadPCDoxElements()
                            PopulateSnapPoints(element)
                            ' Switches to the 360° tab unless it is already active or the point
                            ' cloud tab is active and actually has point clouds.
                            If Not tabPannellum.IsSelected AndAlso (Not tabPointCloud.IsSelected OrElse Not PointCloudView.HasPointClouds()) AndAlso tabPannellum.IsEnabled Then
                                tabPannellum.IsSelected = True
                            End If
                        End If
                    End If
                End If
            Else
                m_LastSelected = Nothing
                FotoView.NoCamSelected()
                View360.NoCamSelected()
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(ucBaudokMain), "Fehler beim Laden der Baudokumentationsdaten!", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Hooks the plan into this panel: the extra draw delegate under the key "BaudokHandler", and
    ''' the mouse handlers of the photo view, the 360° view and the Mängel view model, the last only
    ''' when it already exists. It then refreshes the cached rooms and tells every view about the
    ''' new plan.
    ''' </summary>
    Public Sub XMLDocChanged(CurrXMLDoc As XMLDoc)
        If XMLDoc.CurrentXMLDoc IsNot Nothing AndAlso XMLDoc.CurrentXMLDoc.GraphDoc IsNot Nothing Then
            XMLDoc.CurrentXMLDoc.GraphDoc.SetExternalDrawObjectsDelegate("BaudokHandler", New ISHGDocument.ExternalDrawObjects(AddressOf ExtDraw), 99)
            XMLDoc.CurrentXMLDoc.GraphDoc.AddEventHandler(New ISHGDocument.MouseActionHandler(AddressOf FotoView.MouseAction))
            XMLDoc.CurrentXMLDoc.GraphDoc.AddEventHandler(New ISHGDocument.MouseActionHandler(AddressOf View360.MouseAction))
            If m_MaengelViewModel IsNot Nothing Then
                XMLDoc.CurrentXMLDoc.GraphDoc.AddEventHandler(New ISHGDocument.MouseActionHandler(AddressOf m_MaengelViewModel.MouseAction))
            End If
            ' Photo thumbnails of the previous plan are discarded before the views reload.
            FotoView.ClearCache()
            View360.Current360DokuInfo.FillRooms()
            View360.Current360DokuInfo.FillCombinedRooms()
            FotoView.XMLDocChanged(CurrXMLDoc)
            View360.XMLDocChanged(CurrXMLDoc)
            If PointCloudView.PointCloudViewer IsNot Nothing Then
                ' Consumed by SelectedGraphElementsChanged, which pushes the rooms into the point
                ' cloud at the next 360° camera selection.
                PointCloudView.RefreshRooms = True
                PointCloudView.PointCloudViewer.OnXMLDocChanged(PointCloudView.lbPointClouds, PointCloudView.lbGeometry)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Session keys act as messages from other parts of the program. Values that carry several
    ''' parts are joined with ";" and are split here by position.
    ''' </summary>
    Private Sub OnSessionValueChanged(sender As Object, e As SessionValueChangedEventArgs)
        Select Case e.Key
            Case "DOX_ElementPositioning_IsPositioning"
                If PointCloudView.PointCloudViewer IsNot Nothing Then
                    ' The comparison is late bound on Object. True starts placing the object type
                    ' "fireextinguisher" in the point cloud. Any other value stops placing and
                    ' reloads the placed elements.
                    If e.NewValue = True Then
                        PointCloudView.PointCloudViewer.StartPlacingObject("fireextinguisher")
                    Else
                        PointCloudView.PointCloudViewer.StopPlacingObject()
                        PointCloudView.LoadPCDoxElements()
                    End If
                End If
            Case "DOX_ElementPositioning_ElementUpdated"
                If PointCloudView.PointCloudViewer IsNot Nothing Then
                    Dim hid As Object = e.NewValue
                    ' Finds the plan element whose HID equals the sent value, by late-bound
                    ' comparison. Only the first match is used to update the height in the point
                    ' cloud, but the elements are reloaded even without a match.
                    Dim ele = XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.Cast(Of ISHGBase)().Where(Function(element) CObj(element.HID) = hid).ToArray()
                    If ele.Length > 0 Then
                        PointCloudView.PointCloudViewer.UpdateObjektZ(hid, ele(0).Z)
                    End If
                    PointCloudView.LoadPCDoxElements()
                End If
            Case "DOX_ElementPositioning_ElementRemoved"
                If PointCloudView.PointCloudViewer IsNot Nothing Then
                    Dim val = e.NewValue
                    PointCloudView.PointCloudViewer.RemoveObjekt(val)
                    PointCloudView.LoadPCDoxElements()
                End If

            Case "FOTODOK_MangelFotoPositioningDocID"
                ' The expected form is "thumbPath;docId;positionId". The second part is converted
                ' to Integer. Fewer than three parts, or a non-numeric id, makes this throw, since
                ' this handler has no Try.
                Dim mangelFotoPos = e.NewValue.ToString().Split(";"c)
                Dim thumbPath As String = mangelFotoPos(0)
                Dim thumbDocId As Integer = mangelFotoPos(1)
                Dim positionId As String = mangelFotoPos(2)
                FotoView.fpFotoPos.HighlightMarker = positionId
                FotoView.SelectImage(thumbPath, thumbDocId)
                If tabFotos.IsEnabled Then
                    tabFotos.IsSelected = True
                End If

            Case "FOTODOK_MangelFotoPositioningPath"
                ' The expected form is "rkvId;path;positionId". The position is highlighted before
                ' the image is selected, so the marker is already marked when the image loads.
                Dim mangelFotoPos = e.NewValue.ToString().Split(";"c)
                Dim rkvId As String = mangelFotoPos(0)
                Dim path As String = mangelFotoPos(1)
                Dim positionId As String = mangelFotoPos(2)
                FotoView.fpFotoPos.HighlightMarker = positionId
                FotoView.SelectImage(rkvId, path)
                If tabFotos.IsEnabled Then
                    tabFotos.IsSelected = True
                End If

            Case "FOTODOK_Mangel360FotoPositioningPath"
                ' The expected form is "elementRkvId;positionUid", which is what ShowMangelPos360
                ' writes. The view is turned only when the 360° viewer shows that same element,
                ' and the second part must parse as a Guid.
                Dim mangelFotoPos = e.NewValue.ToString().Split(";"c)
                Dim xmlElementRkvId As String = mangelFotoPos(0)
                Dim positionId As String = mangelFotoPos(1)
                If tabPannellum.IsEnabled Then
                    tabPannellum.IsSelected = True
                End If
                If View360.PannellumViewer IsNot Nothing AndAlso View360.PannellumViewer.SelectedElement IsNot Nothing AndAlso View360.PannellumViewer.SelectedElement.RKVId = xmlElementRkvId Then
                    Dim positionDT = FMBauDoku.MangelPosition.SelectPosition(View360.PannellumViewer.CurrentDoku360Info.DS, New Guid(positionId), FMBauDoku.MangelPosRefType.Foto360, False)
                    If positionDT IsNot Nothing AndAlso positionDT.Rows.Count > 0 Then
                        Dim posX As Double = positionDT.Rows(0).Item("X")
                        Dim posY As Double = positionDT.Rows(0).Item("Y")
                        ' The stored Y goes first and X second. This is the same order in which
                        ' OnViewAnglesChanged passes the vertical and then the horizontal angle to
                        ' the panorama.
                        View360.PannellumViewer.SetViewAngles(posY, posX)
                    End If
                End If

            Case "FOTODOK_GoToMangel"
                Dim errorText As String = Nothing
                Try
                    ' Only the first part, the Mangel UID, is used. An empty UID or a missing list
                    ' does nothing, and a failed Guid parse is reported in the message box below.
                    Dim pos = e.NewValue.ToString().Split(";"c)
                    Dim mangelUid As String = pos(0)
                    If mangelUid <> String.Empty Then
                        If m_MaengelViewModel?.Maengel IsNot Nothing Then
                            If m_MaengelViewModel.SelectMangel(New Guid(mangelUid), Nothing) Then
                                m_MaengelViewModel.ScrollToSelectedMangel()
                                ' The expander is opened only after a successful selection, so the
                                ' scrolled-to entry is visible.
                                If Not exMaengel.IsExpanded Then
                                    exMaengel.IsExpanded = True
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' The exception text is kept and shown after the Try, so the message box is
                    ' not raised from inside the handler.
                    errorText = ex.ToString()
                End Try
                If errorText IsNot Nothing Then
                    MsgBox("Es konnte nicht zu dem gewünschten Element navigiert werden!" & vbNewLine & errorText, vbExclamation)
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Runs when the selected Mangel changes. If the 360° tab is active and shows a photo, it looks
    ''' up that Mangel's position in the current panorama and sends it through the key that
    ''' OnSessionValueChanged turns into a view rotation.
    ''' </summary>
    Public Sub ShowMangelPos360()
        Try
            If m_MaengelViewModel?.SelectedMangel IsNot Nothing Then
                If View360?.PannellumViewer?.SelectedElement IsNot Nothing Then
                    If tabPannellum?.IsSelected Then
                        Dim img360 = View360.PannellumViewer.GetCurrentFoto()
                        If img360 IsNot Nothing Then
                            Dim fotoName = img360.FotoNameWihtoutThumb
                            Dim fotoDirName = img360.FotoBaudokuDirName
                            ' The lookup key is the selected element, the Mangel UID, and the
                            ' photo name and folder. Only the first row found is used.
                            Dim positionsDt = FMBauDoku.MangelPosition.SelectPosition(FMBauDoku.DataSource, View360.PannellumViewer.SelectedElement.RKVId, m_MaengelViewModel.SelectedMangel("MANGEL_UID").ToString(), fotoName, fotoDirName, FMBauDoku.MangelPosRefType.Foto360, False)
                            If positionsDt IsNot Nothing AndAlso positionsDt.Rows.Count > 0 Then
                                ' Writes "ZU_RKV_ID;POS_UID", which is the two-part form that the
                                ' FOTODOK_Mangel360FotoPositioningPath case splits.
                                SessionService.Set("FOTODOK_Mangel360FotoPositioningPath", positionsDt.Rows(0)("ZU_RKV_ID").ToString() & ";" & positionsDt.Rows(0)("POS_UID").ToString())
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(ucBaudokMain), "Fehler beim Zoomen zum Mangel in 360° Foto!", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disposes the image only when it is set. The caller's variable is left pointing at the
    ''' disposed image even though it is passed ByRef.
    ''' </summary>
    Public Shared Sub ImageDispose(ByRef image As Drawing.Image)
        If image IsNot Nothing Then
            image.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Ersten vorhandenen Markup Header für das Baudokumentationsmarkup
    ''' </summary>
    Public Shared Function SelectDefaultMarkupHeaderUID(Optional markupName As String = "Baudokumentation_Kameras") As Guid?
        ' Looks up headers with the given markup name for the plan file name derived from the
        ' current XML path. The first row wins, and no row gives Nothing.
        Dim headerDT As DataTable = Markup.Core.DBLayer.SelectHeader(FMBauDoku.DataSource, Markup.Core.Markup.DwfFileNameFromPath(XMLDoc.CurrentXMLDoc.XMLPath), "%", markupName)
        If headerDT IsNot Nothing AndAlso headerDT.Rows.Count > 0 Then
            Return headerDT.Rows(0).Item("UID")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Loads a panorama file as a frozen bitmap. The file name must form an absolute Uri, or the
    ''' Uri constructor throws.
    ''' </summary>
    Public Function LoadPanoImage(fileName As String) As Media.ImageSource
        Dim bi As New BitmapImage()
        bi.BeginInit()
        bi.CreateOptions = BitmapCreateOptions.PreservePixelFormat Or BitmapCreateOptions.IgnoreColorProfile
        ' OnLoad decodes the whole file during EndInit, so the file is not kept open after this
        ' returns.
        bi.CacheOption = BitmapCacheOption.OnLoad
        bi.UriSource = New Uri(fileName)
        bi.EndInit()
        ' Freezing makes the bitmap immutable, so it can be used from threads other than the one
        ' that loaded it.
        bi.Freeze()
        Return bi
    End Function

    ''' <summary>
    ''' Keeps all views on one direction. The shared angles are updated and the plan redrawn, and
    ''' then every viewer except the source is turned, so the source does not receive its own change
    ''' back.
    ''' </summary>
    Private Sub OnViewAnglesChanged(horizontal As Double, vertical As Double, viewType As ViewerType)
        Theta = horizontal
        Phi = vertical
        PlugInManager.Instance.RefreshDWFView()

        If Not viewType = ViewerType.PointCloud Then
            If PointCloudView.PointCloudViewer IsNot Nothing Then
                Dim offset = PointCloudView.PointCloudViewer.GetAngleOffset()
                ' Converts to point-cloud radians. Example: horizontal 30, vertical 80 and an
                ' offset of 10 give DegreeToRad(140) and DegreeToRad(10).
                Dim t = Math.DegreeToRad(180 - offset - Theta)
                Dim p = Math.DegreeToRad(90 - Phi)
                PointCloudView.PointCloudViewer.SetViewAngles(t, p)
            End If
        End If

        If Not viewType = ViewerType.Foto360 AndAlso View360.PannellumViewer IsNot Nothing Then
            ' The panorama gets the vertical angle 90 − Phi and the horizontal angle Theta − 180.
            ' Example: Theta 30 and Phi 80 give 10 and −150.
            View360.PannellumViewer.SetViewAngles(90 - Phi, Theta - 180)
        End If
    End Sub

    ''' <summary>
    ''' Only 360° cameras get the grip point. It is stored under the key "GRIPPOINT_306KAM_NAME",
    ''' which SelectedGraphElementsChanged removes again at every selection change.
    ''' </summary>
    Public Sub PopulateSnapPoints([base] As ISHGBase)
        If Baudoku.Base.Check360KameraBlockName([base].BlockName) Then
            Dim graphDoc = XMLDoc.CurrentXMLDoc.GraphDoc
            m_Pano360GripPoint = New ISHGGripPoint([base], graphDoc, False)
            m_Pano360GripPoint.MoveHandler = AddressOf GrippointMove
            graphDoc.GripPoints.Add(m_Pano360GripPoint, "GRIPPOINT_306KAM_NAME")

            ' Places the new grip point from the current Theta at once, so it does not start on
            ' top of the camera.
            Me.UpdateGrippointPos([base], graphDoc)
        End If
    End Sub

    ''' <summary>
    ''' The one direction grip point of the selected 360° camera. Both GrippointMove and
    ''' UpdateGrippointPos read it.
    ''' </summary>
    Private m_Pano360GripPoint As ISHGGripPoint

    ''' <summary>
    ''' Dragging the grip point turns the view. The angle between the camera and the dragged point
    ''' becomes Theta, and OnViewAnglesChanged is called with NONE as the source, so both the point
    ''' cloud and the panorama follow.
    ''' </summary>
    Private Sub GrippointMove(point As TORTERIOPoint)
        Dim graphDoc = XMLDoc.CurrentXMLDoc.GraphDoc
        Dim attached = CType(m_Pano360GripPoint.AttachedPoint, ISHGBase)
        Dim angle = Math.AngleFromXAxis(attached, point)
        ' Example: an angle of 0 radians gives Theta = −0 − 90 = −90.
        Theta = -Math.RadToDegree(angle) - 90
        OnViewAnglesChanged(Theta, Phi, ViewerType.NONE)
        Me.UpdateGrippointPos(attached, graphDoc)
        PlugInManager.Instance.RefreshDWFView()
    End Sub

    ''' <summary>
    ''' Places the grip point 3 units from the camera, rotated by the current Theta. It does nothing
    ''' until PopulateSnapPoints has created the grip point. The photo view also calls this through
    ''' OnUpdateGrippointPos.
    ''' </summary>
    Private Sub UpdateGrippointPos(base As ISHGBase, doc As ISHGDocument)
        If m_Pano360GripPoint IsNot Nothing Then
            ' Example: with Theta −90 the rotation is π/2 − π = −π/2 radians.
            Dim begleiterRot = -Math.DegreeToRad(Theta) - System.Math.PI
            Dim rotatedP = doc.RotatePoint([base], New TORTERIOPoint([base].X, [base].Y + 3), begleiterRot)
            m_Pano360GripPoint.X = rotatedP.X
            m_Pano360GripPoint.Y = rotatedP.Y
        End If
    End Sub

    ''' <summary>
    ''' Creates one view model and shares it between the Mängel list, the photo view and the 360°
    ''' view, so a selection in one is seen by all of them.
    ''' </summary>
    Private Sub GenerateMaengelView()
        m_MaengelViewModel = New MaengelViewModel(PlugInManager.Instance)

        ucMaengel.ViewModel = m_MaengelViewModel
        ' A new Mangel selection clears the photo highlight, ends any placing of Mangel positions
        ' in both views, and then tries to show the position in the 360° view.
        AddHandler m_MaengelViewModel.SelectedMangelChanged, Sub(mangel)
                                                                 FotoView.fpFotoPos.HighlightMarker = Nothing
                                                                 View360.StopMangelVerortung()
                                                                 FotoView.StopMangelVerortung()

                                                                 ShowMangelPos360()
                                                             End Sub

        FotoView.MaengelViewModel = m_MaengelViewModel
        FotoView.MaengelViewModel = m_MaengelViewModel

        View360.MaengelViewModel = m_MaengelViewModel
    End Sub

    ''' <summary>
    ''' Handles the shared selected-image event. It shows the full image when one exists next to the
    ''' thumbnail and loads the Mangel markers stored for that image and the selected plan element.
    ''' </summary>
    Private Sub SelectedBauDokuImageChangedMangel(selectedBauDokuImage As BauFoto)
        Try

            Dim positionsDT As DataTable = Nothing

            If selectedBauDokuImage IsNot Nothing Then
                Dim img = selectedBauDokuImage.Image
                Dim rkvId As String = ""
                Dim baudokuDirName As String = ""
                If Not selectedBauDokuImage.IsDoc Then
                    rkvId = selectedBauDokuImage.FotoPath
                    baudokuDirName = selectedBauDokuImage.FotoNameWihtoutThumb
                    ' Maps a thumbnail path to the full-size file. Example: "C:\f\a.ISHTHUMB.jpg"
                    ' becomes "C:\f\a" plus ".jpg", which is "C:\f\a.jpg". The thumbnail image is
                    ' kept when that file does not exist.
                    If rkvId.Contains("ISHTHUMB") Then
                        rkvId = rkvId.Substring(0, rkvId.IndexOf(".ISHTHUMB")) & Path.GetExtension(rkvId)
                    End If
                    If File.Exists(rkvId) Then
                        img = Drawing.Image.FromFile(rkvId)
                    End If
                End If

                ' The image is set only when it is a different object, so the same image is not
                ' assigned again.
                If FotoView.fpFotoPos.Foto IsNot img Then
                    FotoView.fpFotoPos.Foto = img
                End If

                ' Needs a selected plan element. With no selection, indexing throws and the catch
                ' below reports the error.
                Dim xmlElementId As String = CType(XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects(0), ISHGBase).RKVId

                If xmlElementId <> String.Empty Then
                    ' Document photos are looked up by their DocId. Folder photos are looked up by
                    ' their name and folder, which reuses rkvId for the folder name.
                    If selectedBauDokuImage.IsDoc Then
                        positionsDT = FMBauDoku.MangelPosition.SelectPosition(FMBauDoku.DataSource, xmlElementId, selectedBauDokuImage.DocId, FMBauDoku.MangelPosRefType.Foto, False)
                    Else
                        rkvId = selectedBauDokuImage.FotoBaudokuDirName
                        positionsDT = FMBauDoku.MangelPosition.SelectPosition(FMBauDoku.DataSource, xmlElementId, baudokuDirName, rkvId, FMBauDoku.MangelPosRefType.Foto, False)
                    End If
                End If
            Else
                FotoView.fpFotoPos.Foto = Nothing
            End If
            ' The marker list is rebuilt from scratch on every call. No rows, or no selected
            ' image, gives Nothing, and DrawMarkers then runs in both cases.
            If positionsDT Is Nothing OrElse positionsDT.Rows.Count = 0 Then
                FotoView.fpFotoPos.Markers = Nothing
            Else
                FotoView.fpFotoPos.Markers = New List(Of PictureMarker)
                For Each posDR As DataRow In positionsDT.Rows
                    FotoView.fpFotoPos.Markers.Add(New PictureMarker(posDR, FotoView.fpFotoPos.MangelColor))
                Next
            End If
            FotoView.fpFotoPos.DrawMarkers()

        Catch ex As Exception
            LogHandler.ShowError(GetType(ucBaudokMain), "Fehler beim Laden der Mangelpositionen im Foto!", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Releases the CEF browsers of both viewers and the shared events, which Loaded adds again.
    ''' </summary>
    Private Sub ucBaudokMain_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' Only the two shared handlers are removed here. The instance-level handlers from Loaded
        ' stay attached to their child views.
        RemoveHandler SessionService.SessionValueChanged, AddressOf OnSessionValueChanged
        RemoveHandler SelectedBauDokuImageChanged, AddressOf SelectedBauDokuImageChangedMangel
        If View360.PannellumViewer IsNot Nothing Then
            View360.PannellumViewer.DisposeBrowser()
        End If
        If PointCloudView.PointCloudViewer IsNot Nothing Then
            PointCloudView.PointCloudViewer.DisposeBrowser()
        End If

    End Sub

    ''' <summary>
    ''' Zeichnen der zusätzlichen Graph-Objekte
    ''' </summary>
    Public Sub ExtDraw(sender As Object, e As ExternalDrawObjectsEventArgs)
        ' Forwards plan drawing to the photo view, with the 360° view's doku info as an extra
        ' argument.
        FotoView.ExtDraw(sender, e, View360.Current360DokuInfo)
    End Sub

    ''' <summary>
    ''' Changes the plan's edit mode only when it differs and then publishes the new value under the
    ''' session key "RKVView_ViewerDoc_GraphEditMode". Setting the same mode again publishes
    ''' nothing.
    ''' </summary>
    Public Shared Sub SetGraphEditmode(mode As Boolean)

        Dim docGMode As Boolean = XMLDoc.CurrentXMLDoc.GraphDoc.GraphEditmode

        If docGMode <> mode Then
            XMLDoc.CurrentXMLDoc.GraphDoc.GraphEditmode = mode
            SessionService.Set(GetType(ucBaudokMain).ToString(), "RKVView_ViewerDoc_GraphEditMode", mode)
        End If

    End Sub

    ''' <summary>
    ''' Returns True after informing the user while a markup is active, so callers stop before
    ''' opening another markup.
    ''' </summary>
    Public Shared Function IsMarkupActiveMsg() As Boolean
        If Markup.Core.Markup.Instance.MarkupActive Then
            MsgBox("Es ist noch ein Markupvorgang aktiv. Bitte schliessen Sie diesen zuerst.", vbInformation)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Two kinds of camera are handled here. Block cameras (the 360° ones) change through the
    ''' markup, so a markup header must exist and is reopened first. All other cameras are written
    ''' straight to the database at the end. When the file dialog is cancelled, no block camera is
    ''' matched or an exception occurs, the reopened markup is cancelled again.
    ''' </summary>
    Public Shared Sub UpdateCamsPosFromExcel(markupName As String)
        ' Holds the header that was reopened, so every exit path below can cancel it again.
        Dim markupHeaderUID = DirectCast(Nothing, Guid?)
        Dim isCloudMove = False
        Try
            ' A markup is needed only when the plan holds block cameras with GewerkID 1001.
            ' Without them, the sheet is applied with no markup at all.
            If XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.Cast(Of ISHGBase).Where(Function(tCam) tCam.GraphObjectType = GraphObjectType.iaotBlock AndAlso tCam.GewerkID = 1001).ToList.Count > 0 Then
                If IsMarkupActiveMsg() Then
                    Exit Sub
                Else
                    markupHeaderUID = SelectDefaultMarkupHeaderUID(markupName)
                    If markupHeaderUID.HasValue Then
                        Markup.Core.Markup.Instance.ReOpenMarkup(markupHeaderUID.Value, Nothing)
                    Else
                        MsgBox("Es ist noch kein ein Markupvorgang für diesen Plan vorhanden.", vbInformation)
                        Exit Sub
                    End If
                End If
            End If

            Dim ofd As New Forms.OpenFileDialog()
            ofd.Filter = "Tabellenkalkulation *.xlsx|*.xlsx"
            If ofd.ShowDialog() = Forms.DialogResult.OK Then
                Dim excelPackage As New OfficeOpenXml.ExcelPackage()
                ' If the file cannot be opened or read, the exception goes to the Catch, which
                ' cancels the reopened markup.
                Using ms As New FileStream(ofd.FileName, FileMode.Open)
                    excelPackage.Load(ms)
                End Using
                ' The first worksheet becomes a table of strings. Its first row gives the column
                ' names.
                Dim dt As DataTable = ExcelPackageToDataTable(excelPackage)
                Dim counter As Integer = 0
                Dim mupHasPos As Boolean = False
                Dim mupHasNewId As Boolean = False
                Dim mupHasRaumId As Boolean = False

                'DataTable Check --> X-Y-Position, neue_rkv_id, zu_raum_id in tabelle?
                mupHasPos = dt.Columns.Contains("X")
                ' DataTable column lookups ignore case when the name is unique, so "new_rkv_id"
                ' here and "NEW_RKV_ID" below refer to the same column.
                mupHasNewId = dt.Columns.Contains("new_rkv_id")
                mupHasRaumId = dt.Columns.Contains("zu_raum_id")

                'Get Kameras des sichtbaren Dokuments
                Dim tCams As List(Of ISHGBase) = XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.Cast(Of ISHGBase).Where(Function(tCam) tCam.GewerkID = 1001).ToList()
                ' One entry for each camera that is not a 360° camera: the camera, its room id,
                ' and the value stored with the room id. They are written to the database after
                ' the loop.
                Dim kameraUIDPosScriptByRKVId As New List(Of (ISHGBase, String, Integer?))()

                ' Every row needs an RKV_ID column, or the lookup throws into the Catch. Rows
                ' without a matching camera are skipped.
                For Each row As DataRow In dt.Rows
                    'Aktuelle Kamera suchen
                    For Each cam As ISHGBase In tCams
                        'Re-Positionierung
                        If row("RKV_ID").ToString() = cam.RKVId Then
                            ' Block cameras count as 360° cameras. They change through the markup,
                            ' and any match among them lets the markup be closed below.
                            Dim is360cam = cam.GraphObjectType = GraphObjectType.iaotBlock
                            'Infos zum Speichern in DB FMBauDoku_UP_UpdateKameraPositions
                            Dim posUidScriptByRKVId = New ValueTuple(Of ISHGBase, String, Integer?)(cam, "", Nothing)
                            If is360cam Then
                                isCloudMove = True
                            End If

                            Dim lokAttObj = CType(cam.AttachedObjects, TORTERIOGraphNode).ThemeFieldValues


                            ' The new id is also written to the INFO field, and its last three
                            ' characters to BESCHRIFTUNG. Example: "R01-123" gives "123".
                            If mupHasNewId Then
                                cam.RKVId = row("NEW_RKV_ID").ToString()
                                lokAttObj("INFO") = cam.RKVId
                                lokAttObj("BESCHRIFTUNG") = Right(cam.RKVId, 3)

                                If mupHasRaumId Then
                                    lokAttObj("ZU_RAUM_ID") = row("ZU_RAUM_ID").ToString()
                                    posUidScriptByRKVId.Item2 = row("ZU_RAUM_ID").ToString()
                                    ' A room id taken from the sheet also sets 49 as the value
                                    ' stored with it, which keeps the room lookup below from
                                    ' running.
                                    posUidScriptByRKVId.Item3 = 49
                                End If

                                ' For 360° cameras the id change is recorded as a markup change
                                ' with no positions.
                                If is360cam Then
                                    Dim tempCh = New Markup.Core.MarkupChange(cam, String.Empty, Nothing, Nothing, Nothing, Nothing)
                                    Markup.Core.Markup.Instance.AddChange(tempCh)
                                End If
                                counter += 1
                            End If

                            ' Only the X column is checked. When it is present, Y and DREHUNG must
                            ' be present too, or the lookup throws into the Catch.
                            If mupHasPos Then
                                Dim oldPos = New TORTERIOPoint(cam.X, cam.Y)

                                ' Decimal points are swapped for the current culture's separator,
                                ' so "12.5" parses as 12.5 under a comma culture. Text that still
                                ' fails to parse leaves the camera where it is.
                                Dim newX = row("X").ToString().Replace(".", NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)
                                Dim newY = row("Y").ToString().Replace(".", NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)
                                Dim newR = row("DREHUNG").ToString().Replace(".", NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)
                                Dim xValue, yValue, rValue As Double
                                If Double.TryParse(newX, xValue) AndAlso Double.TryParse(newY, yValue) AndAlso Double.TryParse(newR, rValue) Then
                                    Dim newPos = New TORTERIOPoint(xValue, yValue)
                                    MoveKameraPoint(cam, oldPos, newPos, rValue, is360cam)
                                    ' The counter grows once for the id change and once for the
                                    ' move, so a row that does both adds 2 to the reported number.
                                    counter += 1

                                    ' With no room id from the sheet, the room is taken from the
                                    ' new position, as a room id and the value stored with it.
                                    If String.IsNullOrEmpty(posUidScriptByRKVId.Item2) Then
                                        Dim tRootDoc = New Doku360Info()
                                        Dim roomIdShort = Baudokumentation.Core.Base.GetRkvIdByPoint(tRootDoc, newPos, Nothing, True, False, True, True)
                                        posUidScriptByRKVId.Item2 = roomIdShort.Item1
                                        posUidScriptByRKVId.Item3 = roomIdShort.Item2
                                    End If
                                End If
                            End If

                            ' As a last resort the camera keeps the room id it already has, stored
                            ' with 49.
                            If String.IsNullOrEmpty(posUidScriptByRKVId.Item2) Then
                                posUidScriptByRKVId.Item2 = CStr(lokAttObj("ZU_RAUM_ID"))
                                posUidScriptByRKVId.Item3 = 49
                            End If

                            ' 360° cameras are left out of the database list, since their changes
                            ' live in the markup.
                            If Not is360cam Then
                                kameraUIDPosScriptByRKVId.Add(posUidScriptByRKVId)
                            End If

                            ' Removing the camera is safe because the loop is left at once. Each
                            ' camera is matched at most once, so a later row with the same RKV_ID
                            ' finds none.
                            tCams.Remove(cam)
                            Exit For
                        End If
                    Next
                Next

                ' The markup is closed and its header set to FIXED only when at least one 360°
                ' camera was matched. Otherwise the reopened markup holds no change and is cancelled.
                If isCloudMove AndAlso markupHeaderUID.HasValue Then
                    Markup.Core.Markup.Instance.CloseMarkup()
                    ' The header is set to FIXED under the current user's ID right after the
                    ' markup is closed.
                    Markup.Core.DBLayer.UpdateHeaderState(FMBauDoku.DataSource, markupHeaderUID.Value, "FIXED", PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                ElseIf markupHeaderUID.HasValue AndAlso Markup.Core.Markup.Instance IsNot Nothing Then
                    Markup.Core.Markup.Instance.CancelMarkup(markupHeaderUID.Value, Nothing)
                End If

                '4. Update auslösen
                'StoredProc
                For Each entry In kameraUIDPosScriptByRKVId
                    ' Only script-icon cameras are written. Their Tag holds the position UID used
                    ' as the database key, along with the values collected above.
                    If TypeOf entry.Item1 Is ISHGScriptIcon Then
                        Dim lokCam = entry.Item1
                        Dim tag = CType(lokCam.Tag, Kamera360ScriptIconHandler.TagDataGenericScript)
                        FMBauDoku.UpdateKameraPosition(FMBauDoku.DataSource, tag.PosUid, lokCam.X, lokCam.Y, lokCam.Rotation, lokCam.RKVId, entry.Item2, entry.Item3)
                    End If
                Next

                'scScriptIcon neu laden
                BauBase.ReloadScriptIconHandler()

                ' Reports the counter, which counts id changes and moves separately, not cameras.
                LogHandler.ShowInfo(GetType(ucBaudokMain), $"Es wurden erfolgreich {counter} Standpunkte aktualisiert.", "Standpunkte aktualisieren...")
            ElseIf markupHeaderUID.HasValue AndAlso Markup.Core.Markup.Instance IsNot Nothing Then
                Markup.Core.Markup.Instance.CancelMarkup(markupHeaderUID.Value, Nothing)
            End If
        Catch ex As Exception
            ' The reopened markup is cancelled on any failure, so no markup is left open after an
            ' error.
            If markupHeaderUID.HasValue AndAlso Markup.Core.Markup.Instance IsNot Nothing Then
                Markup.Core.Markup.Instance.CancelMarkup(markupHeaderUID.Value, Nothing)
            End If
            LogHandler.ShowError(GetType(ucBaudokMain), "Fehler beim Aktualisieren der 360° Standpunkte.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the first worksheet into a table of text columns. The first row gives the names, and
    ''' every following row becomes a data row with each cell's displayed text. An empty sheet gives
    ''' an empty table.
    ''' </summary>
    Public Shared Function ExcelPackageToDataTable(excelPackage As OfficeOpenXml.ExcelPackage) As DataTable
        Dim result As DataTable = New DataTable()
        Dim workSheet = excelPackage.Workbook.Worksheets(1)
        If workSheet.Dimension Is Nothing Then
            Return result
        End If
        'Änderung für die fehlende Spalten von Excel
        Dim names As New List(Of String)
        Dim indexCompare As Integer = 1
        ' Enumerating the range yields only cells that exist, so gaps between header cells appear
        ' as jumps in the column number. indexCompare tracks the next column expected.
        For Each excelCell As OfficeOpenXml.ExcelRangeBase In workSheet.Cells(1, 1, 1, workSheet.Dimension.End.Column)
            'DataTable Column Name Handling
            Dim colName = excelCell.Text.Trim()

            ' Each empty cell in the header row gets a "Header_n" column. Example: cells in A and
            ' D give "X", "Header_2", "Header_3" and D's name.
            While excelCell.Start.Column <> indexCompare
                Dim missingColumnName = "Header_" & indexCompare
                names.Add(missingColumnName)

                result.Columns.Add(missingColumnName)
                indexCompare = indexCompare + 1
            End While

            names.Add(colName)

            ' Repeated names get a suffix with their count so far. Example: headers "X", "X", "X"
            ' give "X", "X_2" and "X_3". Only the name without the suffix is kept in names.
            Dim countSameColName As Integer = CInt(names.LongCount(Function(x) x.Equals(colName)))
            If countSameColName > 1 Then
                colName += "_" & countSameColName
            End If
            result.Columns.Add(colName)
            indexCompare = indexCompare + 1
        Next
        ' Empty header cells after the last filled one get "Header_n" columns too, so the data
        ' cells under them have a column.
        While indexCompare <= workSheet.Dimension.End.Column
            result.Columns.Add("Header_" & indexCompare)
            indexCompare = indexCompare + 1
        End While

        'DataTable Row Handling
        For sheetRowIterator As Integer = 2 To workSheet.Dimension.End.Row
            ' Data rows run from row 2 to the last used row. Each cell goes into the column at its
            ' sheet position, so cells missing from a row stay empty.
            Dim excelCells As OfficeOpenXml.ExcelRange = workSheet.Cells(sheetRowIterator, 1, sheetRowIterator, workSheet.Dimension.End.Column)
            Dim tRow As DataRow = result.NewRow
            For Each excelCell As OfficeOpenXml.ExcelRangeBase In excelCells
                tRow(excelCell.Start.Column - 1) = excelCell.Text
            Next
            result.Rows.Add(tRow)
        Next
        Return result
    End Function

    ''' <summary>
    ''' 360° cameras are moved by a markup change that holds the old and new position and rotation,
    ''' and the object itself is not moved here. All other cameras are moved and rotated directly.
    ''' </summary>
    Private Shared Sub MoveKameraPoint(base As ISHGBase, oldPos As TORTERIOPoint, newPos As TORTERIOPoint, newRotation As Double, isMarkup As Boolean)
        ' Anything other than a camera element with GewerkID 1001, or a missing position, is
        ' ignored without error.
        If base?.GewerkID = 1001 AndAlso oldPos IsNot Nothing AndAlso newPos IsNot Nothing Then
            If isMarkup Then
                Dim change = New Markup.Core.MarkupChange(base, String.Empty, Nothing, Nothing, oldPos, newPos)
                change.OldRotation = base.Rotation
                change.NewRotation = newRotation
                Markup.Core.Markup.Instance.AddChange(change)
            Else
                base.X = newPos.X
                base.Y = newPos.Y
                base.Rotation = newRotation
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lets a child view claim the tab control while it edits. Locking enables only the sender's
    ''' tab and disables all others, or disables every tab when the sender is of an unknown type.
    ''' Unlocking enables all tabs again.
    ''' </summary>
    Private Sub LockTab(sender As Object, lock As Boolean)

        Dim activeTab As TabItem = Nothing
        ' The sender's type picks its tab: uc360View gives the 360° tab, ucFotoView the photo tab
        ' and ucPointCloudView the point cloud tab.
        If sender IsNot Nothing Then
            If TypeOf sender Is uc360View Then
                activeTab = tabPannellum
            ElseIf TypeOf sender Is ucFotoView Then
                activeTab = tabFotos
            ElseIf TypeOf sender Is ucPointCloudView Then
                activeTab = tabPointCloud
            End If
        End If

        For Each elem As Object In tcBauDoku.Items
            If TypeOf elem Is TabItem Then
                'bei Lock ist sender für diesen Tab oder keiner enabled
                'bei UnLock sind alle wieder enabled!
                If lock Then
                    If elem Is activeTab Then
                        CType(elem, TabItem).IsEnabled = lock
                    Else
                        CType(elem, TabItem).IsEnabled = Not lock
                    End If
                Else
                    CType(elem, TabItem).IsEnabled = True
                End If
            End If
        Next
    End Sub

End Class
