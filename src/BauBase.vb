' Base user control for construction documentation views. It places, moves, deletes and documents
' camera standpoints on the current plan. It also handles the buttons for locating defects, while
' derived controls supply the concrete steps. Two storage paths exist side by side. When the
' property RKVView.Baudoku.UseDBForCams is set, cameras are database rows shown as script icons
' and placed through a drawing command handler. Otherwise they are palette symbols drawn inside a
' markup session, which is closed and marked FIXED when saved. StartNewCam or MoveCam set the
' shared state (m_AddingNew, m_Moving, the placing points, m_AddedSymbol,
' m_CurrentlyPlacingPosUID), BaseMouseAction and OnCommandCommitAbort advance it, and SaveNewCam,
' CancelNewCam or CancelMoveCam reset it.
Imports TORTERIO
Imports TORTERIO.BLL
Imports TORTERIO.Crypto
Imports TORTERIO.TORTERIOCollections
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.TORTERIO2DEngine
Imports TORTERIO.TORTERIO2DEngine.Math
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.TORTERIO2DEngine.TORTERIODocuments
Imports TORTERIO.LogHandler
Imports TORTERIO.PlugInLib
Imports TORTERIO.PlugInLib.Infrastructure
Imports TORTERIO.PropertyService
Imports TORTERIO.SessionService
Imports TORTERIO.Wpf
Imports TORTERIO.Wpf.Controls
Imports TORTERIO.XMLStructure
Imports TORTERIO.XMLStructure.XMLDocument
Imports DRARALIOSecure
Imports Markup.Core
Imports System.Windows.Controls
Imports System.Windows.Media
Imports RKVView.BLL
Imports RKVView.BLL.XML
Imports TORTERIO.BLL.Baudoku
Imports System.Windows
Imports MahApps.Metro.IconPacks
Imports ControlzEx
Imports System.Net.Http
Imports Baudokumentation.Core

''' <summary>
''' Derived controls supply the actual buttons, the 360° documentation info, image loading and the
''' defect-location entry points. This class only switches the buttons' visibility and enabled state
''' and runs the shared camera workflows.
''' </summary>
Public MustInherit Class BauBase
    Inherits UserControl

    ''' <summary>
    ''' In markup mode the first click is the camera position. For a normal camera the second click,
    ''' m_SecondPoint, gives the viewing direction. In database mode HandlePointCommand sets it, and
    ''' its being non-Nothing stops a second row from being inserted.
    ''' </summary>
    Protected m_FirstPoint As TORTERIOPoint
    Protected m_SecondPoint As TORTERIOPoint

    ''' <summary>
    ''' Guid of the database row being placed. SaveNewCamDBNew sets it. It is used to update the
    ''' row's angle, to find and select its icon (the icon key is this Guid as a string), and by
    ''' CancelNewCam to delete the row. SaveNewCam sets it back to Nothing, which for a Guid is
    ''' Guid.Empty.
    ''' </summary>
    Protected m_CurrentlyPlacingPosUID As Guid
    ''' <summary>
    ''' Viewer mode read from the session when placing starts, so that SetCurrentViewMode can
    ''' restore it after Normal was forced.
    ''' </summary>
    Protected m_CurrentViewMode As ViewModes

    Protected m_RejectChanges As Boolean = True
    Protected m_AllowChanges As Boolean = True

    ''' <summary>
    ''' Selects the 360° variant. It uses a different markup header and palette block, one click
    ''' completes placing, and no viewing direction is set.
    ''' </summary>
    Protected m_Is360 As Boolean = False

    Private m_MaengelViewModel As MaengelViewModel
    Private m_SecPolicy As DRARALIOSecurityPolicy

    Private m_SecPolicyFoto As DRARALIOSecurityPolicy


    Private m_AddingNew As Boolean = False
    ''' <summary>
    ''' A per-instance key for the commit handler on the graph document.
    ''' RegisterDrawingCommandHandler checks this key, so repeated starts never register this
    ''' control's handler twice.
    ''' </summary>
    Private m_CommandCommitHandlerKey As String = Guid.NewGuid.ToString
    ''' <summary>
    ''' True from MoveCam until SaveNewCam or CancelMoveCam. In database mode it makes
    ''' OnCommandCommitAbort collect dragged camera icons.
    ''' </summary>
    Private m_Moving As Boolean

    ''' <summary>
    ''' The symbol being placed. In markup mode it is the palette item passed to OnSymbolAdded; in
    ''' database mode it is the script icon built from the inserted row.
    ''' </summary>
    Private m_AddedSymbol As ISHGBase = Nothing

    ''' <summary>
    ''' Read once, when the control is created. The default False selects the markup path.
    ''' </summary>
    Private m_UseDBForCams As Boolean = PropertyService.Get(Of Boolean)("RKVView.Baudoku.UseDBForCams", False)

    ''' <summary>
    ''' Latest graph object per name for 360° icons dragged while moving. A camera moved several
    ''' times is written once, at its final spot, by SaveMoveCam. It is emptied where a move ends
    ''' (SaveNewCam, CancelMoveCam) and by XMLDocChanged.
    ''' </summary>
    Private m_MovedCams As New Dictionary(Of String, ISHGBase)

#Region "Abstract"
    Public MustOverride ReadOnly Property ButtonNew As Button
    Public MustOverride ReadOnly Property ButtonSave As Button
    Public MustOverride ReadOnly Property ButtonCancel As Button
    Public MustOverride ReadOnly Property ButtonMovePos As Button
    Public MustOverride ReadOnly Property ButtonUpdatePos As Button
    Public MustOverride ReadOnly Property ButtonCancelMove As Button

    Public MustOverride ReadOnly Property ButtonMangVerortungNeu As Button
    Public MustOverride ReadOnly Property ButtonMangVerortungSave As Button
    Public MustOverride ReadOnly Property ButtonMangVerortungDelete As Button

    Public MustOverride ReadOnly Property ButtonDeleteCam As Button
    Public MustOverride ReadOnly Property ButtonCamDoc As Button

    Public MustOverride ReadOnly Property ButtonTakePhoto360 As Button
    Public MustOverride ReadOnly Property ButtonNewAndFoto As Button

    Public MustOverride ReadOnly Property ButtonDeleteCurrentFoto As Button

    ''' <summary>
    ''' Used by every RKV-id and room lookup by point in this class.
    ''' </summary>
    Public MustOverride Property Current360DokuInfo As Doku360Info

    Public MustOverride Function LoadImages(base As ISHGBase, Optional selectedDate As DateTime? = Nothing) As Boolean

#End Region
#Region "Events"
    ''' <summary>
    ''' Raised with True when placing or moving begins and with False when the buttons return to
    ''' their normal layout.
    ''' </summary>
    Public Event OnLockTab(sender As Object, [lock] As Boolean)
    Public Event OnSelectedGraphElementsChanged(Elements As TORTERIOHashArrayList)
#End Region

    ''' <summary>
    ''' Supplies the write right for the document dialog in CamDocuments and for the New button in
    ''' BaseStopMangelVerortung.
    ''' </summary>
    Property SecPolicy As DRARALIOSecurityPolicy
        Get
            Return m_SecPolicy
        End Get
        Set(value As DRARALIOSecurityPolicy)
            m_SecPolicy = value
        End Set
    End Property

    Property SecPolicyFoto As DRARALIOSecurityPolicy
        Get
            Return m_SecPolicyFoto
        End Get
        Set(value As DRARALIOSecurityPolicy)
            m_SecPolicyFoto = value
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

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Sets the view model and policy up front; both can also be assigned later through their
    ''' properties.
    ''' </summary>
    Public Sub New(maengelViewModel As MaengelViewModel, secPolicy As DRARALIOSecurityPolicy)
        Me.New()
        Me.m_MaengelViewModel = maengelViewModel
        Me.m_SecPolicy = secPolicy
    End Sub

#Region "Button Visibility"

    Public Overridable Sub NoCamSelected()
        ButtonDeleteCam.Visibility = Visibility.Collapsed
        ButtonCamDoc.Visibility = Visibility.Collapsed
        ButtonTakePhoto360.Visibility = Visibility.Collapsed
        ButtonDeleteCurrentFoto.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' The camera actions appear only when no markup session is active. A Nothing Markup instance
    ''' counts as inactive through the If(…, False) fallback.
    ''' </summary>
    Public Overridable Sub OneCamSelected()
        If Not If(Markup.Core.Markup.Instance?.MarkupActive, False) Then
            ButtonCamDoc.Visibility = Visibility.Visible
            ButtonDeleteCam.Visibility = Visibility.Visible
            ButtonTakePhoto360.Visibility = Visibility.Visible
            ButtonDeleteCurrentFoto.Visibility = Visibility.Visible
        End If
    End Sub


    ''' <summary>
    ''' Enters placing mode. Save stays disabled until the camera is complete; HandlePointCommand,
    ''' OnSymbolAdded or BaseMouseAction enable it. The host is asked to lock its tab.
    ''' </summary>
    Public Overridable Sub BtnVisibilityNewPos()
        ButtonNew.Visibility = Visibility.Collapsed
        ButtonNewAndFoto.Visibility = Visibility.Collapsed

        ButtonSave.Visibility = Visibility.Visible
        ButtonCancel.Visibility = Visibility.Visible
        ButtonCancelMove.Visibility = Visibility.Collapsed
        ButtonDeleteCam.Visibility = Visibility.Collapsed
        ButtonCamDoc.Visibility = Visibility.Collapsed

        ButtonSave.IsEnabled = False
        ButtonUpdatePos.IsEnabled = False
        ButtonMovePos.IsEnabled = False
        ButtonMangVerortungNeu.IsEnabled = False

        RaiseEvent OnLockTab(Me, True)
    End Sub

    ''' <summary>
    ''' Cancelling a placement leaves the same button layout as saving it.
    ''' </summary>
    Public Sub BtnVisibilityCanclePos()
        BtnVisibilitySavePos()
    End Sub

    Public Overridable Sub BtnVisibilitySavePos()
        ButtonNew.Visibility = Visibility.Visible
        ButtonNewAndFoto.Visibility = Visibility.Visible
        ButtonDeleteCam.Visibility = Visibility.Visible
        ButtonCamDoc.Visibility = Visibility.Visible

        ButtonSave.Visibility = Visibility.Collapsed
        ButtonCancel.Visibility = Visibility.Collapsed
        ButtonCancelMove.Visibility = Visibility.Collapsed

        ButtonSave.IsEnabled = False
        ButtonMovePos.IsEnabled = True
        ButtonUpdatePos.IsEnabled = True
        ButtonMangVerortungNeu.IsEnabled = True

        RaiseEvent OnLockTab(Me, False)
    End Sub

    ''' <summary>
    ''' A move needs no further input before saving, so Save is enabled at once.
    ''' </summary>
    Public Overridable Sub BtnVisibilityMovePos()
        ButtonNew.Visibility = Visibility.Collapsed
        ButtonNewAndFoto.Visibility = Visibility.Collapsed
        ButtonDeleteCam.Visibility = Visibility.Collapsed
        ButtonCamDoc.Visibility = Visibility.Collapsed

        ButtonSave.Visibility = Visibility.Visible
        ButtonCancelMove.Visibility = Visibility.Visible

        ButtonSave.IsEnabled = True
        ButtonMovePos.IsEnabled = False
        ButtonUpdatePos.IsEnabled = False
        ButtonMangVerortungNeu.IsEnabled = False

        RaiseEvent OnLockTab(Me, True)
    End Sub

    Public Sub BtnVisibilityCancleMovePos()
        BtnVisibilitySavePos()
    End Sub
#End Region
    ''' <summary>
    ''' Any exception, including one from a missing current document, is swallowed. The call
    ''' therefore never throws into callers such as the Finally block of SaveNewCam.
    ''' </summary>
    Public Sub RaiseOnSelectedGraphElementsChanged()
        Try
            RaiseEvent OnSelectedGraphElementsChanged(XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Selects the camera with the RKV id in the plan, so that ucBaudokMain opens its photos.
    ''' </summary>
    Protected Sub SelectKamera(rkvId As String)
        ' GewerkID 1001 marks camera symbols here and also in DeleteCam, CamDocuments and
        ' TakePhoto360. The first match wins, and nothing happens if there is none.
        Dim kamera = XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.Cast(Of ISHGBase)().FirstOrDefault(Function(g) g.GewerkID = 1001 AndAlso g.RKVId = rkvId)
        If kamera IsNot Nothing Then
            XMLDoc.CurrentXMLDoc.GraphDoc.DeselectObjects()
            kamera.SelectMe(False)
            RaiseOnSelectedGraphElementsChanged()
        End If
    End Sub


    ''' <summary>
    ''' Returns False when no plan graph document is open, and StartNewCamDB then does nothing. The
    ''' key check makes repeated calls from StartNewCamDB and MoveCam harmless.
    ''' </summary>
    Private Function RegisterDrawingCommandHandler() As Boolean
        If XMLDoc.CurrentXMLDoc?.GraphDoc IsNot Nothing Then
            Dim graphDoc = XMLDoc.CurrentXMLDoc.GraphDoc
            If graphDoc.ExistEventHandler(m_CommandCommitHandlerKey) = False Then
                Dim handler = New ISHGDocument.CommandCommitAbort(AddressOf OnCommandCommitAbort)
                graphDoc.AddEventHandler(m_CommandCommitHandlerKey, handler)
            End If
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' This handler does two jobs. During database placing, a committed PointId pick delivers the
    ''' clicked point. During a database-mode move, each grip drag or committed move of a 360°
    ''' camera script icon is recorded under its name, so a later drag of the same camera replaces
    ''' the earlier one.
    ''' </summary>
    Private Sub OnCommandCommitAbort(sender As Object, e As CommandCommitAbortEventArgs)
        ' Only the final Commit of a point pick counts; PointId events with any other
        ' RealCommandText are ignored.
        If m_AddingNew AndAlso
            e.CommandText = TORTERIODocuments.ISHGDocument.DrawCommands.PointId AndAlso
            TypeOf e.CommandObj Is TORTERIOPoint AndAlso
            e.RealCommandText = TORTERIODocuments.ISHGDocument.DrawCommands.Commit Then

            Dim currentPoint = CType(e.CommandObj, TORTERIOPoint)
            HandlePointCommand(currentPoint, XMLDoc.CurrentXMLDoc)
        End If
        If m_UseDBForCams = True AndAlso m_Moving Then
            ' Both a grip-point drag and a committed Move count as a move.
            If e.CommandText = TORTERIODocuments.ISHGDocument.DrawCommands.GripPointMove OrElse
                (e.CommandText = TORTERIODocuments.ISHGDocument.DrawCommands.Commit AndAlso
                    e.RealCommandText = TORTERIODocuments.ISHGDocument.DrawCommands.Move) Then

                Dim graphBase = CType(e.CommandObj, ISHGBase)
                If TypeOf graphBase Is ISHGScriptIcon AndAlso TypeOf CType(graphBase, ISHGScriptIcon).ScriptHandler Is Kamera360ScriptIconHandler Then
                    If m_MovedCams.ContainsKey(graphBase.Name) Then
                        m_MovedCams(graphBase.Name) = graphBase
                    Else
                        m_MovedCams.Add(graphBase.Name, graphBase)
                    End If
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Runs after a committed point pick. The first pick inserts the camera row and builds its
    ''' icon; later picks are ignored because m_FirstPoint is already set. It then resumes what
    ''' StartNewCamDB suspended, restores the view mode and selects the new icon, so the selection
    ''' event carries it.
    ''' </summary>
    Private Sub HandlePointCommand(point As TORTERIOPoint, doc As XMLDoc)
        If AddingNew Then
            If m_FirstPoint Is Nothing Then
                m_FirstPoint = point
                SaveNewCamDBNew(point, m_Is360)

                ' A 360° camera needs no direction, so it can be saved at once. A normal camera
                ' waits for BaseMouseAction to set its angle.
                If m_Is360 Then
                    ButtonSave.IsEnabled = True
                End If

            End If
        End If


        ' This runs even when the pick was ignored, so each committed pick resumes the document.
        XMLDoc.CurrentXMLDoc.ResumeAE()
        XMLDoc.CurrentXMLDoc.GraphDoc.ResumeAE()
        RaiseOnSelectedGraphElementsChanged()
        SetCurrentViewMode()

        ' The icon exists only if the script icon handler created it for the new row. Its key is
        ' the row Guid as a string.
        If doc.GraphDoc.GraphObjects.ContainsKey(m_CurrentlyPlacingPosUID.ToString) Then
            Dim camIcon = CType(doc.GraphDoc.GraphObjects(m_CurrentlyPlacingPosUID.ToString), ISHGBase)
            camIcon.SelectMe(False)
        End If
        RaiseOnSelectedGraphElementsChanged()

    End Sub

    ''' <summary>
    ''' True from the start of placing until it is saved or cancelled. It gates both mouse handling
    ''' and point commits.
    ''' </summary>
    Property AddingNew As Boolean
        Get
            Return m_AddingNew
        End Get
        Set(value As Boolean)
            m_AddingNew = value
        End Set
    End Property

    Property AddedSymbol As ISHGBase
        Get
            Return m_AddedSymbol
        End Get
        Set(value As ISHGBase)
            m_AddedSymbol = value
        End Set
    End Property

#Region "Neuausrichtung Punkt"
    ''' <summary>
    ''' Entry point for the New button; m_UseDBForCams fixes which storage path is used.
    ''' </summary>
    Sub StartNewCam()

        If m_UseDBForCams Then
            StartNewCamDB()
        Else
            StartNewCamMarkup()
        End If

    End Sub

    ''' <summary>
    ''' Markup path. It requires that no markup is active, that the plan has a DWG path and that a
    ''' palette holds a matching camera block. It then opens the plan's camera markup header and
    ''' lets the user draw the first matching palette item; OnSymbolAdded receives the dropped
    ''' symbol.
    ''' </summary>
    Sub StartNewCamMarkup()
        Try
            If Not ucBaudokMain.IsMarkupActiveMsg() Then
                Dim headerType = "Baudokumentation_Kameras"

                ' Without a DWG path the method leaves before m_AddingNew is set or the view mode
                ' is touched.
                If XMLDoc.CurrentXMLDoc.DWGPath Is Nothing OrElse XMLDoc.CurrentXMLDoc.DWGPath Is String.Empty Then
                    MsgBox("Der Plan enthält keinen gültigen DWG-Pfad!" & Chr(13) & Chr(10) & "Es können keine Fotostandpunkte positioniert werden.", MsgBoxStyle.Exclamation)
                    Exit Sub
                End If

                If m_Is360 Then
                    headerType = "Baudokumentation_Kameras360"
                End If

                ' Palette items are flattened across all palettes and filtered by block name for
                ' the normal or 360° variant; cams(0) below is the first match.
                Dim cams = From lists In Markup.Core.Markup.Instance.Paletts.PalettsItems.Values
                           From item In lists
                           Where Baudoku.Base.CheckKameraBlockName(item.Item.BlockName, m_Is360)
                           Select item

                If cams.Count = 0 Then
                    Dim message = "Das Kamerasymbol konnte leider nicht in den vorhandenen Paletten gefunden werden."
                    If m_Is360 Then message = "Das 360° Kamerasymbol konnte leider nicht in den vorhandenen Paletten gefunden werden."
                    MsgBox(message, MsgBoxStyle.Exclamation)
                Else

                    BtnVisibilityNewPos()

                    m_AddingNew = True

                    ' An existing default header for this camera kind is reopened. Only when there
                    ' is none is a new markup created with GewerkID 1001.
                    Dim markupUid = ucBaudokMain.SelectDefaultMarkupHeaderUID(headerType)
                    If markupUid IsNot Nothing Then
                        Markup.Core.Markup.Instance.ReOpenMarkup(markupUid, Nothing)
                    Else
                        Markup.Core.Markup.Instance.CreateMarkup(XMLDoc.CurrentXMLDoc, headerType, 1001)
                    End If
                    Markup.Core.Markup.Instance.Paletts.DrawItem(cams(0), AddressOf OnSymbolAdded)
                End If
            End If

            ' Read even when placing was refused above. The mode is forced to Normal only when placing
            ' started, and restored by SetCurrentViewMode.
            m_CurrentViewMode = SessionService.Get("RKVView_ViewerDoc_ViewMode")

            If m_AddingNew AndAlso m_CurrentViewMode <> ViewModes.Normal Then
                SessionService.Set("RKVView_ViewerDoc_ViewMode", ViewModes.Normal)
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(BauBase), "Fehler beim Erstellen eines neuen Standpunktes!", ex)

        End Try
    End Sub

    ''' <summary>
    ''' Database path. It registers the commit handler, suspends the document's AE handling and
    ''' starts the engine's point-pick command; the pick arrives in OnCommandCommitAbort. The
    ''' session flag DOX_ElementPositioning_IsPositioning is set here, and SaveNewCam sets it back
    ''' to False.
    ''' </summary>
    Sub StartNewCamDB()
        Try

            If XMLDoc.CurrentXMLDoc.DWGPath Is Nothing OrElse XMLDoc.CurrentXMLDoc.DWGPath Is String.Empty Then
                MsgBox("Der Plan enthält keinen gültigen DWG-Pfad!" & Chr(13) & Chr(10) & "Es können keine Fotostandpunkte positioniert werden.", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            If RegisterDrawingCommandHandler() Then

                BtnVisibilityNewPos()

                m_AddingNew = True

                XMLDoc.CurrentXMLDoc.SuspendAE()
                XMLDoc.CurrentXMLDoc.GraphDoc.SuspendAE()

                XMLDoc.CurrentXMLDoc.GraphDoc.ExcecuteCmd(TORTERIODocuments.ISHGDocument.DrawCommands.PointId)

                SessionService.Set("BauBase", "DOX_ElementPositioning_IsPositioning", True)
            End If

            ' The mode is forced to Normal only while placing is active. The stored value lets
            ' SetCurrentViewMode restore it later.
            m_CurrentViewMode = SessionService.Get("RKVView_ViewerDoc_ViewMode")

            If m_AddingNew AndAlso m_CurrentViewMode <> ViewModes.Normal Then
                SessionService.Set("RKVView_ViewerDoc_ViewMode", ViewModes.Normal)
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(BauBase), "Fehler beim Erstellen eines neuen Standpunktes!", ex)

        End Try
    End Sub

    ''' <summary>
    ''' Handles Save for both flows. Markup placing closes the markup, and moving writes the
    ''' collected database positions. Database placing needs nothing more here, because the row was
    ''' written at the click. The Finally block resets all placing and moving state, the buttons and
    ''' the view mode, even when a step failed.
    ''' </summary>
    Function SaveNewCam(ds As TORTERIODataSource) As Boolean
        SaveNewCam = False
        Try

            If m_AddingNew AndAlso Not m_UseDBForCams Then
                ' If the markup save fails, the method returns False, but the Finally block still
                ' runs and clears the state.
                If Not SaveNewCamMarkup(ds) Then Return False
            ElseIf m_Moving Then
                SaveMoveCam(ds)
            End If
            SaveNewCam = True
            ' Rebuilds the script icons from the database so that saved positions appear on the
            ' plan.
            ReloadScriptIconHandler()
            SessionService.Set("BauBase", "DOX_ElementPositioning_IsPositioning", False)

        Catch ex As Exception
            LogHandler.ShowError(GetType(BauBase), "Fehler beim Verschieben der Kameras.", ex)
        Finally
            ' Balances the SuspendAE calls of StartNewCamDB; it also runs after markup saves.
            XMLDoc.CurrentXMLDoc.ResumeAE()
            XMLDoc.CurrentXMLDoc.GraphDoc.ResumeAE()
            m_AddingNew = False
            m_Moving = False
            m_MovedCams.Clear()

            ' Withdraws the write access that MoveCam granted to the script icon handler.
            GetKameraScriptIconHandler.AllowWrite = False
            m_FirstPoint = Nothing
            m_SecondPoint = Nothing
            m_AddedSymbol = Nothing
            m_CurrentlyPlacingPosUID = Nothing
            BtnVisibilitySavePos()
            SetCurrentViewMode()
            RaiseOnSelectedGraphElementsChanged()
        End Try
    End Function

    ''' <summary>
    ''' Closes the open markup and sets its header to FIXED for the current user, then resets the
    ''' placing state. It returns False only when one of these steps threw.
    ''' </summary>
    Function SaveNewCamMarkup(ds As TORTERIODataSource)

        Dim retValue As Boolean = False
        Try
            Dim markupUid = Markup.Core.Markup.Instance.MarkupGUID
            Markup.Core.Markup.Instance.CloseMarkup()
            DBLayer.UpdateHeaderState(ds, markupUid, "FIXED", PlugInManager.Instance.SecurityProvider.CurrentUser.ID)

            m_AddingNew = False

            m_FirstPoint = Nothing
            m_SecondPoint = Nothing
            m_AddedSymbol = Nothing
            BtnVisibilitySavePos()
            SetCurrentViewMode()
            RaiseOnSelectedGraphElementsChanged()
            retValue = True
        Catch ex As Exception
            LogHandler.ShowError(GetType(BauBase), "Fehler beim Speichern des Standpunktes!", ex)
        End Try
        Return retValue
    End Function

    Private Sub SaveNewCamDB()

        Dim angle As Double = 0
        Dim offset As Double = 0

        If m_FirstPoint IsNot Nothing Then
            If Not m_Is360 AndAlso m_SecondPoint IsNot Nothing Then

                angle = TORTERIO.TORTERIO2DEngine.Math.Math.AngleFromXAxis(m_FirstPoint, m_SecondPoint) - offset - XMLDoc.CurrentXMLDoc.GraphDoc.Rotation
                angle = TORTERIO.TORTERIO2DEngine.Math.Math.RadToDegree(angle)

                FMBauDoku.UpdateKameraPosition(FMBauDoku.DataSource, m_CurrentlyPlacingPosUID, angle)
            Else
                Dim doku = Me.Current360DokuInfo
                Dim rkvId = Baudokumentation.Core.Base.GetRkvIdByPoint(doku, m_FirstPoint, Nothing, True, False, True, True)

                m_CurrentlyPlacingPosUID = FMBauDoku.InsertKameraPosition(FMBauDoku.DataSource, XMLDoc.CurrentXMLDoc, m_FirstPoint.X, m_FirstPoint.Y, angle, 1, m_Is360, rkvId.Item1, rkvId.Item2)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Inserts the camera row at the picked point. The angle is the negative plan rotation in
    ''' degrees, so a plan rotated by 0.5 rad gives about −28.65°. The row is then read back and
    ''' turned into an icon by the script icon handler. The RKV ids come from GetRkvIdByPoint on the
    ''' current 360° documentation info.
    ''' </summary>
    Private Sub SaveNewCamDBNew(point As TORTERIOPoint, is360 As Boolean)
        Dim doku = Me.Current360DokuInfo
        Dim rkvId = Baudokumentation.Core.Base.GetRkvIdByPoint(doku, point, Nothing, True, False, True, True)

        'Die Kamera wird verdreht positioniert, von daher gibt es keine Notwendigkeit für die Rotation
        m_CurrentlyPlacingPosUID = FMBauDoku.InsertKameraPosition(FMBauDoku.DataSource, XMLDoc.CurrentXMLDoc, point.X, point.Y, -TORTERIO.TORTERIO2DEngine.Math.Math.RadToDegree(XMLDoc.CurrentXMLDoc.GraphDoc.Rotation), 1, is360, rkvId.Item1, rkvId.Item2)

        ' If no row is read back, no icon is built and m_AddedSymbol stays Nothing, so later
        ' clicks set no direction.
        Dim row = FMBauDoku.Get360KameraPosition(FMBauDoku.DataSource, m_CurrentlyPlacingPosUID)

        If row IsNot Nothing Then
            Dim cam = GetKameraScriptIconHandler().CreateScriptIconFromPositionRow(row, XMLDoc.CurrentXMLDoc)
            m_AddedSymbol = cam
        End If
    End Sub

    ''' <summary>
    ''' Called on each left click after a normal database camera was inserted, so the direction
    ''' follows the most recent click.
    ''' </summary>
    Private Sub UpdateNewCamDB(clickPoint As TORTERIOPoint, rotOffset As Double, is360 As Boolean)

        Dim rotation = GetCameraRotation(clickPoint, rotOffset)

        ' The added symbol must be a TORTERIOPoint for this cast. Icon and database row get the
        ' same angle.
        CType(m_AddedSymbol, TORTERIOPoint).Rotation = rotation
        FMBauDoku.UpdateKameraPosition(FMBauDoku.DataSource, m_CurrentlyPlacingPosUID, rotation)

    End Sub

    ''' <summary>
    ''' Angle from the placed symbol to the click, minus rotOffset, converted to degrees. Only
    ''' values above 360 are wrapped, and only once: a raw 370° becomes 10°, while negative results
    ''' stay negative. An offset of π/2 turns a raw π into 90°.
    ''' </summary>
    Private Function GetCameraRotation(clickPoint As TORTERIOPoint, rotOffset As Double) As Double
        Dim angle = TORTERIO.TORTERIO2DEngine.Math.Math.AngleFromXAxis(m_AddedSymbol, clickPoint) - rotOffset
        angle = TORTERIO.TORTERIO2DEngine.Math.Math.RadToDegree(angle)
        If angle > 360 Then
            angle = angle - 360
        End If

        Return angle
    End Function

    ''' <summary>
    ''' Writes the final positions of dragged 360° cameras. Only icons whose Tag is the handler's
    ''' TagDataGenericScript are written, keyed by its PosUid, with RKV ids recomputed for the new
    ''' spot. In markup mode the method only closes the markup and marks it FIXED, because
    ''' m_MovedCams is filled only when m_UseDBForCams is set.
    ''' </summary>
    Public Sub SaveMoveCam(ds As TORTERIODataSource)

        If Not m_UseDBForCams AndAlso Markup.Core.Markup.Instance IsNot Nothing Then
            Dim markupUid = Markup.Core.Markup.Instance.MarkupGUID
            Markup.Core.Markup.Instance.CloseMarkup()
            DBLayer.UpdateHeaderState(ds, markupUid, "FIXED", PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
        End If

        ' With ?. a Nothing dictionary yields a Nothing comparison, which If treats as False.
        If m_MovedCams?.Count > 0 Then

            For Each cam In m_MovedCams.Values
                If TypeOf cam.Tag Is Kamera360ScriptIconHandler.TagDataGenericScript Then
                    Dim tag = CType(cam.Tag, Kamera360ScriptIconHandler.TagDataGenericScript)
                    Dim doku = Me.Current360DokuInfo
                    Dim rkvId = Baudokumentation.Core.Base.GetRkvIdByPoint(doku, New TORTERIOPoint(cam.X, cam.Y), Nothing, True, False, True, True)
                    FMBauDoku.UpdateKameraPosition(ds, tag.PosUid, cam.X, cam.Y, rkvId.Item1, rkvId.Item2)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Shared, so it needs no instance. It asks the handler to reload the icons of the current
    ''' document from FMBauDoku.DataSource.
    ''' </summary>
    Public Shared Sub ReloadScriptIconHandler()
        GetKameraScriptIconHandler.OnXmlDocChanged(XMLDoc.CurrentXMLDoc, FMBauDoku.DataSource)
    End Sub

    ''' <summary>
    ''' Cancels placing in either mode. In markup mode it first undoes the markup symbol. It then
    ''' resets state and buttons, resumes the document, deletes the row inserted at the first click,
    ''' clears the selection, reloads the icons and restores the view mode.
    ''' </summary>
    Public Sub CancelNewCam(ds As TORTERIODataSource)
        If Not m_UseDBForCams Then
            CancelNewCamMarkup(ds)
        End If
        Try
            BtnVisibilityCanclePos()

            m_AddingNew = False

            m_FirstPoint = Nothing
            m_SecondPoint = Nothing
            m_AddedSymbol = Nothing

            XMLDoc.CurrentXMLDoc.ResumeAE()
            XMLDoc.CurrentXMLDoc.GraphDoc.ResumeAE()

            FMBauDoku.DeletePosCam(ds, m_CurrentlyPlacingPosUID)

            XMLDoc.CurrentXMLDoc.GraphDoc.DeselectObjects()

            ReloadScriptIconHandler()

            SetCurrentViewMode()

        Catch ex As Exception
            LogHandler.ShowError(GetType(BauBase), "Fehler beim Abbrechen des Standpunktes!", ex)

        End Try
    End Sub

    ''' <summary>
    ''' If a symbol was already dropped, it is made the only selection and removed with a committed
    ''' Delete; otherwise the running draw command is aborted. In both cases the markup is then
    ''' closed and marked FIXED.
    ''' </summary>
    Private Sub CancelNewCamMarkup(ds As TORTERIODataSource)
        Try
            If m_AddedSymbol IsNot Nothing Then
                XMLDoc.CurrentXMLDoc.GraphDoc.DeselectObjects()
                m_AddedSymbol.SelectMe(False)
                XMLDoc.CurrentXMLDoc.GraphDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Delete)
                XMLDoc.CurrentXMLDoc.GraphDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Commit)
                m_AddedSymbol = Nothing
            Else
                XMLDoc.CurrentXMLDoc.GraphDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Abort)
            End If

            Dim markupUid = Markup.Core.Markup.Instance.MarkupGUID
            Markup.Core.Markup.Instance.CloseMarkup()
            DBLayer.UpdateHeaderState(ds, markupUid, "FIXED", PlugInManager.Instance.SecurityProvider.CurrentUser.ID)

        Catch ex As Exception
            LogHandler.ShowError(GetType(BauBase), "Fehler beim Abbrechen des Standpunktes!", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only a single selected camera (GewerkID 1001) is handled, and only if it comes from a markup
    ''' element or is a script icon; any other camera comes from the DWG and is refused. After
    ''' confirmation all documents stored under its RKV id are removed first. Then the camera itself
    ''' is deleted: the database row for a script icon, or the symbol inside the reopened markup.
    ''' </summary>
    Sub DeleteCam(ds As TORTERIODataSource)
        Try
            ' With no document or selection the ?. chain yields Nothing, the comparison is
            ' Nothing, and the If below treats it as False.
            Dim oneSelected = XMLDoc.CurrentXMLDoc?.GraphDoc?.SelectedObjects?.Count = 1
            If oneSelected Then
                Dim selectedCam = CType(XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects(0), ISHGBase)

                If selectedCam.GewerkID = 1001 Then
                    If selectedCam.MarkupElementId <> String.Empty OrElse
                        selectedCam.GraphObjectType = GraphObjectType.TORTERIOScriptIcon Then

                        Dim docTable As DataTable = Nothing
                        Dim message = "Wollen Sie den gewählten Standpunkt wirklich löschen?" & vbNewLine & vbNewLine

                        ' The warning about attached photos is added only when documents exist.
                        ' The same table is reused for deleting them below.
                        If selectedCam.RKVId <> String.Empty Then
                            docTable = FMDocuments.SelectDocuments(ds, TORTERIO.BLL.Documents.DocumentHelper.DocumentKeyType.RKVId, selectedCam.RKVId)

                            If docTable?.Rows.Count > 0 Then
                                message &= "Es werden alle Bilder und Dokumente von diesem Standpunkt gelöscht!" & vbNewLine
                            End If
                        End If

                        If MsgBox(message, vbQuestion + vbYesNo) = vbYes Then
                            If docTable?.Rows.Count > 0 Then
                                For Each row In docTable.Rows 'Lösche alle Fotos und Dokumente des zu löschenden Standpunktes
                                    TORTERIO.BLL.Documents.DocumentHelper.RemoveDocument(ds, row.Item("ID"), PlugInManager.Instance)
                                Next
                            End If

                            If selectedCam.GraphObjectType = GraphObjectType.TORTERIOScriptIcon Then 'Script-Symbol
                                DeleteCamDB(ds, selectedCam)
                                ReloadScriptIconHandler()
                            Else
                                ' The camera is still the single selection when DeleteMarkupCam
                                ' runs its Delete command.
                                DeleteMarkupCam(ds)
                            End If
                            selectedCam.DeselectMe()
                        End If
                    Else
                        MsgBox("Der gewählte Standpunkt kann nicht gelöscht werden, da er aus der Zeichnung (DWG) stammt!", vbExclamation)
                    End If
                Else
                    'Keine Kamera!
                End If

            End If

        Catch ex As Exception
            LogHandler.ShowError(Me.GetType, "Fehler beim Löschen der Kamera.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes only the database row. The icon disappears when the caller reloads the script icon
    ''' handler.
    ''' </summary>
    Sub DeleteCamDB(ds As TORTERIODataSource, selectedCam As ISHGBase)
        If selectedCam.GraphObjectType = GraphObjectType.TORTERIOScriptIcon AndAlso TypeOf selectedCam.Tag Is Kamera360ScriptIconHandler.TagDataGenericScript Then
            Dim info = CType(selectedCam.Tag, Kamera360ScriptIconHandler.TagDataGenericScript)
            FMBauDoku.DeletePosCam(ds, info.PosUid)
        End If
    End Sub

    ''' <summary>
    ''' Reopens the plan's default header for the current camera kind, then runs Delete and Commit
    ''' on the current selection. It then closes the header and marks it FIXED. Without a header
    ''' nothing is done.
    ''' </summary>
    Public Sub DeleteMarkupCam(ds As TORTERIODataSource)
        Try
            Dim planHeaderUID As Guid?
            planHeaderUID = ucBaudokMain.SelectDefaultMarkupHeaderUID(If(m_Is360, "Baudokumentation_Kameras360", "Baudokumentation_Kameras"))

            If planHeaderUID IsNot Nothing Then
                Markup.Core.Markup.Instance.ReOpenMarkup(planHeaderUID, Nothing)

                XMLDoc.CurrentXMLDoc.GraphDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Delete)
                XMLDoc.CurrentXMLDoc.GraphDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Commit)

                Markup.Core.Markup.Instance.CloseMarkup()

                DBLayer.UpdateHeaderState(ds, planHeaderUID, "FIXED", PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(BauBase), "Fehler beim Löschen des Standpunktes!", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the document dialog for the first selected camera's RKV id, using the view model's
    ''' category and word ids and the write right from SecPolicy. After the dialog closes, the
    ''' selection event is raised again.
    ''' </summary>
    Sub CamDocuments(ds As TORTERIODataSource)
        Try
            Dim anySelected = XMLDoc.CurrentXMLDoc?.GraphDoc?.SelectedObjects?.Count > 0


            If anySelected Then
                Dim selectedCam = CType(XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects(0), ISHGBase)
                If selectedCam.GewerkID = 1001 Then
                    Dim cam360Rkv = selectedCam.RKVId
                    If cam360Rkv <> String.Empty Then
                        Dim frmRKVDoc = New DRARALIO.FDoc(ds, PlugInManager.Instance, MaengelViewModel.DocCatId, MaengelViewModel.DocWordId, cam360Rkv, SecPolicy.AllowWrite)
                        frmRKVDoc.ShowDialog()
                        RaiseOnSelectedGraphElementsChanged()
                    Else
                        MsgBox("Der gewählte Standpunkt hat leider keine gültige RKV-ID.", MsgBoxStyle.Information)
                    End If
                End If
            Else
                MsgBox("Bitte wählen Sie zuerst einen Kamera Standpunkt.", MsgBoxStyle.Information)
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(BauBase), "Fehler beim Öffnen der Dokumente des Standpunktes!", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only photos stored as documents (IsDoc) can be deleted; photos from the plan directory are
    ''' refused.
    ''' </summary>
    Sub DeleteFoto(ds As TORTERIODataSource, foto As BauFoto360)
        Try
            If foto IsNot Nothing Then
                If foto.IsDoc Then 'Löschen wird nur nicht Planverzeichnisfotos
                    If MsgBox("Wollen Sie das aktuelle Foto wirklich löschen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        FMDocuments.DeleteDocument(ds, foto.DocId)
                        MsgBox("Foto wurde erfolgreich gelöscht.", MsgBoxStyle.Information)
                        RaiseOnSelectedGraphElementsChanged()
                    End If
                Else
                    MsgBox("Planverzeichnis Fotos können nicht gelöscht werden.", MsgBoxStyle.Exclamation)
                End If
            Else
                MsgBox("Es wurde kein Foto zum Löschen gefunden.", MsgBoxStyle.Information)
            End If


        Catch ex As Exception
            LogHandler.ShowError(GetType(BauBase), "Fehler beim Löschen des Fotos!", ex)
        End Try
    End Sub

#End Region


#Region "Verschieben Punkt"

    ''' <summary>
    ''' Starts a move. In markup mode no other markup may be active and a camera header must exist,
    ''' which is reopened. Both modes then open the script icon handler for writing and register the
    ''' commit handler, whose drag events fill m_MovedCams in database mode. m_Moving is set first
    ''' and reset on each refusal.
    ''' </summary>
    Sub MoveCam()
        Try
            m_Moving = True

            If Not m_UseDBForCams Then
                If ucBaudokMain.IsMarkupActiveMsg() Then
                    m_Moving = False
                    Exit Sub
                End If

                Dim planHeaderUID As Guid?
                planHeaderUID = ucBaudokMain.SelectDefaultMarkupHeaderUID(If(m_Is360, "Baudokumentation_Kameras360", "Baudokumentation_Kameras"))

                If planHeaderUID IsNot Nothing Then
                    Markup.Core.Markup.Instance.ReOpenMarkup(planHeaderUID, Nothing)
                Else
                    m_Moving = False
                    MsgBox("Es ist noch kein Markupvorgang für diesen Plan vorhanden.", MsgBoxStyle.Information)
                    Exit Sub
                End If
            End If

            If m_Moving Then
                GetKameraScriptIconHandler.AllowWrite = True
                BtnVisibilityMovePos()
                RegisterDrawingCommandHandler()
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(BauBase), "Fehler beim Aktualisieren der Standpunkte!", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks the handler up by name on each call. It throws when the handler is missing or of
    ''' another type, and the callers' Catch blocks log that error.
    ''' </summary>
    Private Shared Function GetKameraScriptIconHandler() As Kamera360ScriptIconHandler
        Dim handler = ISHGScriptIconManager.GetHandler("Kamera360ScriptIconHandler")

        If handler IsNot Nothing AndAlso TypeOf handler Is Kamera360ScriptIconHandler Then
            Return CType(handler, Kamera360ScriptIconHandler)
        Else
            Throw New Exception("Kamera360ScriptIconHandler nicht gefunden")
        End If
    End Function


    ''' <summary>
    ''' Discards a move. In markup mode the markup is cancelled instead of closed. In database mode
    ''' positions were only collected in m_MovedCams, so reloading the icons from the database shows
    ''' the stored positions again.
    ''' </summary>
    Sub CancelMoveCam()
        Try

            BtnVisibilityCancleMovePos()
            XMLDoc.CurrentXMLDoc.GraphDoc.DeselectObjects()

            If m_UseDBForCams = False AndAlso Markup.Core.Markup.Instance IsNot Nothing Then
                Dim markupUid = Markup.Core.Markup.Instance.MarkupGUID
                Markup.Core.Markup.Instance.CancelMarkup(markupUid, Nothing)
            End If

            ReloadScriptIconHandler()

            SetCurrentViewMode()
            m_Moving = False
            m_MovedCams.Clear()
            GetKameraScriptIconHandler.AllowWrite = False
        Catch ex As Exception
            LogHandler.ShowError(GetType(BauBase), "Fehler beim Abbrechen des Standpunktes!", ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Delegates to ucBaudokMain to refresh the positions from Excel for the current camera kind's
    ''' markup header.
    ''' </summary>
    Sub UpdateCamPos()
        Try
            ucBaudokMain.UpdateCamsPosFromExcel(If(m_Is360, "Baudokumentation_Kameras360", "Baudokumentation_Kameras"))
        Catch ex As Exception
            LogHandler.ShowError(GetType(BauBase), "Fehler beim Aktualisieren der Standpunkte!", ex)
        End Try

    End Sub

#Region "Funktionllität"
    ''' <summary>
    ''' Callback from Palettes.DrawItem when the markup symbol is dropped. It gets the next RKV id
    ''' and writes it to the symbol and to its theme fields; the label is the last three characters,
    ''' so an id "X-0042" shows "042". ZU_RAUM_ID is set from the room found at the symbol's
    ''' position.
    ''' </summary>
    Protected Sub OnSymbolAdded(base As ISHGBase)
        m_AddedSymbol = base
        Dim rkvId As String = FMBauDoku.GetNextRkvId(XMLDoc.CurrentXMLDoc, base, m_Is360)
        m_AddedSymbol.RKVId = rkvId

        ' Requires AttachedObjects to be a TORTERIOGraphNode; otherwise the cast throws.
        Dim tdfv = CType(m_AddedSymbol.AttachedObjects, TORTERIOGraphNode).ThemeFieldValues
        tdfv("INFO") = rkvId
        tdfv("BEZEICHNUNG") = "Foto"
        tdfv("BESCHRIFTUNG") = Right(rkvId, 3)

        If XMLDoc.CurrentXMLDoc?.GraphDoc IsNot Nothing Then 'um die Zimmernummer zu füllen
            tdfv("ZU_RAUM_ID") = Baudokumentation.Core.Base.GetRoomRkvIdByPoint(Me.Current360DokuInfo, m_AddedSymbol, Nothing, False, False, False, False)

            RaiseOnSelectedGraphElementsChanged()
        End If

        ' A 360° camera is complete with its position alone. A normal one waits for the direction
        ' click in BaseMouseAction.
        If m_Is360 Then
            ButtonSave.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Writes the saved mode back only when it was not Normal, because placing changed the mode
    ''' only in that case. Errors are ignored.
    ''' </summary>
    Protected Sub SetCurrentViewMode()
        Try
            If m_CurrentViewMode <> ViewModes.Normal Then
                SessionService.Set("RKVView_ViewerDoc_ViewMode", m_CurrentViewMode)
            End If
        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Toggles the settings grid and swaps the icon kind and brush. FindResource throws when the
    ''' EyeBoxOpen or EyeBoxClose resource cannot be found.
    ''' </summary>
    Protected Sub ShowSettingsMenu(spPointCloudSettings As Grid, cmdShowMenuContent As PackIconMaterial)
        If spPointCloudSettings.Visibility = Visibility.Visible Then
            spPointCloudSettings.Visibility = Visibility.Collapsed
            cmdShowMenuContent.Kind = PackIconMaterialKind.EyeBox
            cmdShowMenuContent.Foreground = FindResource("EyeBoxOpen")
        Else
            spPointCloudSettings.Visibility = Visibility.Visible
            cmdShowMenuContent.Kind = PackIconMaterialKind.EyeBoxOutline
            cmdShowMenuContent.Foreground = FindResource("EyeBoxClose")
        End If
    End Sub

    ''' <summary>
    ''' Handles a left mouse-down while adding. The screen point is mapped to plan coordinates and,
    ''' if the plan has a viewport, rotated by minus the plan rotation around that viewport's
    ''' RotationNullPoint. For the script icon of a normal database camera, each click sets the
    ''' direction. In markup mode the first click gives the position and the second the direction: a
    ''' 360° camera is complete after one click, a normal one after two.
    ''' </summary>
    Protected Sub BaseMouseAction(e As EngineMouseEventArgs, rotOffset As Double)
        If AddingNew AndAlso e.Button = Forms.MouseButtons.Left AndAlso e.Action = EngineMouseEventArgs.MouseAction.MouseDown Then

            Dim graphDoc = XMLDoc.CurrentXMLDoc.GraphDoc

            Dim point = graphDoc.TransformPointCAD(New System.Drawing.PointF(e.X, e.Y))

            If XMLDoc.CurrentXMLDoc.IsViewportAviable Then
                ' Only the viewport at index 1 of ViewPortCol supplies the rotation centre.
                Dim viewPort As TORTERIOAcadViewport = XMLDoc.CurrentXMLDoc.ViewPortCol.Item(1)
                point = TORTERIO.TORTERIO2DEngine.Math.Math.RotateVector(New TORTERIOPoint(viewPort.RotationNullPoint.x, viewPort.RotationNullPoint.y), point, -XMLDoc.CurrentXMLDoc.GraphDoc.Rotation)
            End If

            Dim placingComplete = False
            If TypeOf m_AddedSymbol Is ISHGScriptIcon Then
                If Not m_Is360 Then
                    UpdateNewCamDB(point, rotOffset, m_Is360)

                    ' Redraws the view so the turned icon is shown.
                    PlugInManager.Instance.RefreshDWFView()

                    ButtonSave.IsEnabled = True
                End If
            Else
                If Not Me.m_UseDBForCams Then
                    If m_FirstPoint Is Nothing Then
                        m_FirstPoint = point
                        placingComplete = m_Is360
                    Else
                        ' Each further click overwrites m_SecondPoint, so the last click decides
                        ' the direction.
                        m_SecondPoint = point
                        placingComplete = Not m_Is360
                    End If

                    If AddingNew Then
                        If placingComplete Then
                            ButtonSave.IsEnabled = True
                            If Not m_Is360 Then
                                If Not m_AddedSymbol Is Nothing Then
                                    ' The angle is measured from the dropped symbol, not from
                                    ' m_FirstPoint.
                                    Dim rotation = GetCameraRotation(m_SecondPoint, rotOffset)
                                    CType(m_AddedSymbol, TORTERIOPoint).Rotation = rotation
                                End If

                                PlugInManager.Instance.RefreshDWFView()
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub
#End Region

#Region "Mangelverortung"

    ''' <summary>
    ''' Returns the defect-location buttons to their idle state. New is enabled only when a defect
    ''' is selected and SecPolicy allows writing.
    ''' </summary>
    Protected Sub BaseStopMangelVerortung()
        ButtonMangVerortungDelete.Visibility = Windows.Visibility.Collapsed
        ButtonMangVerortungSave.Visibility = Windows.Visibility.Collapsed

        ButtonMangVerortungNeu.Visibility = Windows.Visibility.Visible
        If Me.MaengelViewModel?.SelectedMangel IsNot Nothing Then
            ButtonMangVerortungNeu.IsEnabled = m_SecPolicy.AllowWrite
        Else
            ButtonMangVerortungNeu.IsEnabled = False
        End If
    End Sub


    ''' <summary>
    ''' Returns True only when a view model exists and a defect is selected. Without a view model it
    ''' returns False and shows no message.
    ''' </summary>
    Protected Function BaseSaveMangelVerortung() As Boolean
        Dim retValue As Boolean = False
        If Me.MaengelViewModel IsNot Nothing Then
            If Me.MaengelViewModel.SelectedMangel IsNot Nothing Then
                ButtonMangVerortungNeu.Visibility = Windows.Visibility.Collapsed
                ButtonMangVerortungDelete.Visibility = Windows.Visibility.Visible
                ButtonMangVerortungSave.Visibility = Windows.Visibility.Collapsed
                retValue = True
            Else
                MsgBox("Bitte wählen Sie zuerst einen Mangel aus!", MsgBoxStyle.Information, "Mangel positionieren...")
            End If
        End If
        Return retValue
    End Function


    Public MustOverride Sub NewMangelVerortung()
    Public MustOverride Sub SaveMangelVerortung()
    Public MustOverride Sub StopMangelVerortung()

#End Region


    ''' <summary>
    ''' Drops the icons collected for the previous plan, so SaveMoveCam cannot write them against
    ''' the new one.
    ''' </summary>
    Public Sub XMLDocChanged(CurrXMLDoc As XMLDoc)
        Me.m_MovedCams.Clear()
    End Sub

    ''' <summary>
    ''' Tells the 360° camera over the network to take a photo, downloads it and stores it as a
    ''' document under the selected camera's RKV id, updating statusLabel at each step. It returns
    ''' True only after the document was added. Refusals and errors end with a message or a logged
    ''' error and return the default False of the Async Function.
    ''' </summary>
    Async Function TakePhoto360(ds As TORTERIODataSource, statusLabel As Label) As Task(Of Boolean)
        Try
            If XMLDoc.CurrentXMLDoc?.GraphDoc?.SelectedObjects?.Count > 0 Then
                Dim selectedCam = CType(XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects(0), ISHGBase)
                If selectedCam.GewerkID = 1001 Then
                    Dim cam360Rkv = selectedCam.RKVId
                    If cam360Rkv <> String.Empty Then
                        ' The camera password is kept encrypted in the settings and is decrypted
                        ' with BaudokMain's password and salt before each use.
                        Dim password = Crypto.AESCrypto.DecryptByPassword(My.Settings.Cam360Password, BaudokMain.CryptoPwd, BaudokMain.CryptoSalt)
                        statusLabel.Content = "Foto wird aufgenommen..."
                        Dim filename = Await TORTERIO_ThetaConnector.Camera360.TakePhoto(My.Settings.Cam360IP, My.Settings.Cam360User, password)
                        ' An empty file name means the camera reported no photo. It is turned into
                        ' an exception so that the Catch block reports it.
                        If filename <> String.Empty Then
                            statusLabel.Content = "Foto wird heruntergeladen..."
                            Dim fotoStream = Await TORTERIO_ThetaConnector.Camera360.DownloadPhoto(My.Settings.Cam360IP, My.Settings.Cam360User, password, filename)
                            statusLabel.Content = "Foto wird gespeichert..."
                            If fotoStream IsNot Nothing Then
                                Dim doc = New TORTERIO.BLL.Documents.Document
                                doc.KeyType = TORTERIO.BLL.Documents.DocumentHelper.DocumentKeyType.RKVId
                                doc.Sub_Key_Type = String.Empty
                                doc.Sub_Key_Value = String.Empty
                                doc.Key = cam360Rkv
                                doc.Category = MaengelViewModel.DocCatId
                                doc.Word = MaengelViewModel.DocWordId
                                doc.Name = System.IO.Path.GetFileNameWithoutExtension(filename)
                                doc.Label = doc.Name
                                doc.Bezeichnung = doc.Name
                                doc.Data = fotoStream.ToArray
                                doc.Ext = IO.Path.GetExtension(filename)
                                doc.SourceFile = String.Empty
                                ' The format is set to PNG whatever extension the camera file has.
                                ' DataType is set only when documents are stored in the database.
                                doc.BinaryFormat = TORTERIO.BLL.Documents.DocumentHelper.DocumentBinaryFormat.PNG
                                If TORTERIO.BLL.Documents.DocumentHelper.UseDatabaseDocuments = True Then
                                    doc.DataType = TORTERIO.BLL.Documents.DocumentHelper.DocumentDataType.DOCDATA_TABLE
                                End If
                                TORTERIO.BLL.Documents.DocumentHelper.AddDocument(doc, ds, PlugInManager.Instance, PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                                statusLabel.Content = "Foto erfolgreich aufgenommen..."
                                RaiseOnSelectedGraphElementsChanged()
                                Return True
                            Else
                                Throw New Exception("Kein gültiges 360°-Fotos gefunden.")
                            End If
                        Else
                            Throw New Exception("Kein gültiges 360°-Fotos erhalten.")
                        End If
                    Else
                        MsgBox("Der gewählte Standpunkt hat leider keine gültige RKV-ID.", MsgBoxStyle.Information)
                    End If
                Else
                    'Keine Kamera!
                End If
            Else
                MsgBox("Bitte wählen Sie zuerst einen Kamera Standpunkt.", MsgBoxStyle.Information)
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(BauBase), "Fehler beim Aufnehmen des 360°-Fotos!" & vbNewLine & ex.Message, ex)
        End Try
    End Function

End Class
