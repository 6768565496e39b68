' Backs a positioning panel for defect records: the stored position of the selected defect row on
' the current plan is loaded into X, Y and ZRel, and four commands start placing a new point,
' start moving it, or abort and delete. Control enters through the constructor's event
' subscriptions, the bound properties, and the graph document's commit/abort callback. New and
' Edit suspend AE on both documents, register the commit handler, and start the point draw
' command. A committed point, or one announced through the session service, flows into
' HandlePointCommand, which writes the database, reloads the row and resumes AE. The m_AddingNew
' and m_Editing flags and m_CurrentPosRow are the shared state that every CanExecute check reads.
Imports System.ComponentModel
Imports System.Data.Common
Imports TORTERIO
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Common
Imports TORTERIO.BLL.FMBauDoku
Imports TORTERIO.TORTERIO2DEngine
Imports TORTERIO.TORTERIO2DEngine.TORTERIODocuments
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.TORTERIOGeometrics.TORTERIOGeometrics
Imports TORTERIO.XMLStructure
Imports TORTERIO.XMLStructure.XMLDocument
Imports Microsoft.Practices.Prism.Commands
Public Class MangelPositioningBoxViewModel
  Implements INotifyPropertyChanged

  ''' <summary>
  ''' Subscribes to events raised elsewhere, so that a change of graph selection, of plan or of a
  ''' session value refreshes this model's state.
  ''' </summary>
  Public Sub New(ds As TORTERIODataSource)
    m_ds = ds
    AddHandler BaudokMain.Internal_SelectedGraphElementsChanged, AddressOf OnSelectedGraphElementsChanged
    AddHandler BaudokMain.Internal_XMLDocChanged, AddressOf OnXMLDocChanged
    AddHandler SessionService.SessionValueChanged, AddressOf OnSessionValueChanged
  End Sub
#Region "private members"
  Private m_AddingNew As Boolean
  Private m_Editing As Boolean
  Private m_AddedSymbol As ISHGBase
  Private m_SelectedGraphElement As TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase
  Private m_SelectedElement As DataRowView
  Private m_ds As TORTERIO.XMLStructure.TORTERIODataSource
  ''' <summary>
  ''' Random key under which this instance registers its commit/abort handler with the graph
  ''' document, so RegisterDrawingCommandHandler can tell whether that was already done.
  ''' </summary>
  Private m_CommandCommitHandlerKey As String = Guid.NewGuid.ToString
  ''' <summary>
  ''' Position row of the selected defect on the current plan, or Nothing if it has none; the
  ''' coordinate properties, IsZRelEnabled and the CanExecute checks all read it.
  ''' </summary>
  Private m_CurrentPosRow As DataRow = Nothing
#End Region
#Region "public properties"
  ''' <summary>
  ''' A missing row or a NULL column reads as 0. The setter writes the cached row and then persists
  ''' all three coordinates of that row with the fixed code "GG"; without a row it only raises the
  ''' change notice.
  ''' </summary>
  Public Property X As Double
    Get
      If m_CurrentPosRow IsNot Nothing AndAlso Not IsDBNull(m_CurrentPosRow("X")) Then
        Return CDbl(m_CurrentPosRow("X"))
      End If
      Return 0
    End Get
    Set(value As Double)
      If m_CurrentPosRow IsNot Nothing Then
        m_CurrentPosRow("X") = value
        MangelPosition.UpdatePosition(m_ds, m_CurrentPosRow("POS_UID"), CDbl(m_CurrentPosRow("X")), CDbl(m_CurrentPosRow("Y")), CDbl(m_CurrentPosRow("Z_REL")), "GG")
      End If
      OnPropertyChanged("X")
    End Set
  End Property
  ''' <summary>
  ''' Same pattern as X, for column Y.
  ''' </summary>
  Public Property Y As Double
    Get
      If m_CurrentPosRow IsNot Nothing AndAlso Not IsDBNull(m_CurrentPosRow("Y")) Then
        Return CDbl(m_CurrentPosRow("Y"))
      End If
      Return 0
    End Get
    Set(value As Double)
      If m_CurrentPosRow IsNot Nothing Then
        m_CurrentPosRow("Y") = value
        MangelPosition.UpdatePosition(m_ds, m_CurrentPosRow("POS_UID"), CDbl(m_CurrentPosRow("X")), CDbl(m_CurrentPosRow("Y")), CDbl(m_CurrentPosRow("Z_REL")), "GG")
      End If
      OnPropertyChanged("Y")
    End Set
  End Property
  ''' <summary>
  ''' Besides persisting, the setter moves the plan symbol whose HID equals the defect UID to the
  ''' new Z and publishes that HID under a session key so other listeners can refresh it.
  ''' </summary>
  Public Property ZRel As Double
    Get
      If m_CurrentPosRow IsNot Nothing AndAlso Not IsDBNull(m_CurrentPosRow("Z_REL")) Then
        Return CDbl(m_CurrentPosRow("Z_REL"))
      End If
      Return 0
    End Get
    Set(value As Double)
      If m_CurrentPosRow IsNot Nothing Then
        m_CurrentPosRow("Z_REL") = value
        MangelPosition.UpdatePosition(m_ds, m_CurrentPosRow("POS_UID"), CDbl(m_CurrentPosRow("X")), CDbl(m_CurrentPosRow("Y")), CDbl(m_CurrentPosRow("Z_REL")), "GG")
        Dim Symbol As ISHGBase = GetElementFromPIDXUID(m_CurrentPosRow("MANGEL_UID").ToString)
        If Symbol IsNot Nothing Then
          Dim point As TORTERIOPoint = Symbol
          point.Z = value
          SessionService.Set("MangelPositioningBox", "DOX_ElementPositioning_ElementUpdated", Symbol.HID)
        End If
      End If
      OnPropertyChanged("ZRel")
    End Set
  End Property


  ''' <summary>
  ''' True only while a stored position is loaded, since ZRel has no row to write to otherwise.
  ''' </summary>
  Public ReadOnly Property IsZRelEnabled As Boolean
    Get
      Return m_CurrentPosRow IsNot Nothing
    End Get
  End Property
  ''' <summary>
  ''' Setting a new row cancels any running placement, reloads its position and refreshes the
  ''' command states.
  ''' </summary>
  Public Property SelectedElement As DataRowView
    Get
      Return m_SelectedElement
    End Get
    Set(value As DataRowView)
      m_SelectedElement = value
      SelectedElementChanged()
      OnPropertyChanged("SelectedElement")
    End Set
  End Property
#End Region
#Region "private methods"
  Private Sub SelectedElementChanged()
    ' A pending New or Edit belongs to the previous defect, so it is aborted first; in that state
    ' OnAbortDelete only aborts the draw command and asks nothing.
    If m_AddingNew OrElse m_Editing Then
      OnAbortDelete(Nothing)
    End If
    QueryCurrentElementPosition()
    RaiseCanExecuteChanged()
  End Sub
  ''' <summary>
  ''' Keeps a graph element only when exactly one is selected and it is a script icon of this
  ''' handler; an empty, null or larger selection clears it.
  ''' </summary>
  Private Sub OnSelectedGraphElementsChanged(elements As TORTERIOCollections.TORTERIOHashArrayList)
    Try
      m_SelectedGraphElement = Nothing
      If elements?.Count = 1 Then
        Dim selection As ISHGBase = elements(0)
        If TypeOf selection Is ISHGScriptIcon Then
          If (DirectCast(selection, ISHGScriptIcon)).ScriptHandler.Name = Me.HandlerName Then
            m_SelectedGraphElement = selection
          End If
        End If
      End If
      RaiseCanExecuteChanged()
    Catch ex As Exception
      LogHandler.ShowError(GetType(MangelPositioningBoxViewModel), $"Fehler beim verarbeiten der Selektionsinformation.{vbNewLine}{ex.Message}", ex)
    End Try
  End Sub
  ''' <summary>
  ''' On a plan switch, any pending placement is aborted and the position is queried again against
  ''' the new plan path.
  ''' </summary>
  Private Sub OnXMLDocChanged(currXMLDoc As XMLDoc)
    Try
      If m_AddingNew OrElse m_Editing Then
        Me.OnAbortDelete(Nothing)
      End If
      QueryCurrentElementPosition()
      RaiseCanExecuteChanged()
    Catch ex As Exception
      LogHandler.ShowError(GetType(MangelPositioningBoxViewModel), $"Fehler beim laden der Daten für den Planwechsel.{vbNewLine}{ex.Message}", ex)
    End Try
  End Sub

  ''' <summary>
  ''' Each command's enabled state depends on the flags and the position row, so all four are
  ''' re-evaluated together after any change.
  ''' </summary>
  Private Sub RaiseCanExecuteChanged()
    Me.CommandNew.RaiseCanExecuteChanged()
    Me.CommandEdit.RaiseCanExecuteChanged()
    Me.CommandSave.RaiseCanExecuteChanged()
    Me.m_CommandAbortDelete.RaiseCanExecuteChanged()
  End Sub

  ''' <summary>
  ''' A defect has at most one row used per plan, and only the first result is taken.
  ''' </summary>
  Private Sub QueryCurrentElementPosition()
    m_CurrentPosRow = Nothing

    ' Needs both a current plan and a selected defect; the lookup keys on the plan XML path, the
    ' defect UID and the MGW reference type.
    If XMLDoc.CurrentXMLDoc IsNot Nothing AndAlso m_SelectedElement IsNot Nothing Then
      If Not IsDBNull(m_SelectedElement("MANGEL_UID")) Then
        Dim dt As DataTable = MangelPosition.SelectPosition(m_ds, XMLDoc.CurrentXMLDoc.XMLPath, m_SelectedElement("MANGEL_UID"), MangelPosRefType.RefTypeMGW)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
          m_CurrentPosRow = dt.Rows(0)
        End If
      End If
    End If
    ' Raised even when nothing was found, so bound fields fall back to 0 and ZRel becomes
    ' disabled.
    OnPropertyChanged("X")
    OnPropertyChanged("Y")
    OnPropertyChanged("ZRel")
    OnPropertyChanged("IsZRelEnabled")
  End Sub
  Private Sub OnSessionValueChanged(sender As Object, e As SessionValueChangedEventArgs)
    ' Second way to place a point: when another component publishes a positioned point under this
    ' key while New runs, the running draw command is aborted, a script icon is added at that
    ' point, and it is stored like a committed point. Edit mode is not handled here.
    If e.Key = "FOTODOK_ElementPositioning_ElementPositioned" Then
      If m_AddingNew AndAlso HandlerName <> String.Empty Then
        Dim gdoc As ISHGDocument = XMLDoc.CurrentXMLDoc.GraphDoc
        Dim newPoint As TORTERIOPoint = e.NewValue
        gdoc.ExcecuteCmd(ISHGDocument.DrawCommands.Abort)

        ' The icon gets a fresh GUID and this handler's name, so the selection filter in
        ' OnSelectedGraphElementsChanged recognizes it later.
        Dim symbol As ISHGScriptIcon = gdoc.AddScriptIcon(Guid.NewGuid.ToString, newPoint, Me.HandlerName)
        HandlePointCommand(symbol, XMLDoc.CurrentXMLDoc)
      End If
    End If
  End Sub

#End Region
#Region "commands"
  ' ==================================================================
  '
  '   New Command
  '
  ' ==================================================================
  Private m_CommandNew As New DelegateCommand(Of Object)(AddressOf Me.OnNew, AddressOf Me.OnCanNew)
  Public ReadOnly Property CommandNew As DelegateCommand(Of Object)
    Get
      Return m_CommandNew
    End Get
  End Property

  ' ==================================================================
  '
  '   Edit Command
  '
  ' ==================================================================
  Private m_CommandEdit As New DelegateCommand(Of Object)(AddressOf Me.OnEdit, AddressOf Me.OnCanEdit)
  Public ReadOnly Property CommandEdit As DelegateCommand(Of Object)
    Get
      Return m_CommandEdit
    End Get
  End Property

  ' ==================================================================
  '
  '   Save Command
  '
  ' ==================================================================
  Private m_CommandSave As New DelegateCommand(Of Object)(AddressOf Me.OnSave, AddressOf Me.OnCanSave)
  Public ReadOnly Property CommandSave As DelegateCommand(Of Object)
    Get
      Return m_CommandSave
    End Get
  End Property
  ' ==================================================================
  '
  '   Abort  Command
  '
  ' ==================================================================
  Private m_CommandAbortDelete As New DelegateCommand(Of Object)(AddressOf Me.OnAbortDelete, AddressOf Me.OnCanAbortDelete)
  Public ReadOnly Property CommandAbortDelete As DelegateCommand(Of Object)
    Get
      Return m_CommandAbortDelete
    End Get
  End Property
#End Region
#Region "implementations of new, edit, save and abortdelete"
  Private ReadOnly Property SymbolName As String
    Get
      Return String.Empty
    End Get
  End Property
  Private ReadOnly Property HandlerName As String
    Get
      Return "BAUDOKU_MANGEL"
    End Get
  End Property
  ''' <summary>
  ''' Returns False without a graph document, so callers neither set a mode flag nor start the draw
  ''' command. The key check keeps repeated New or Edit calls from adding the handler twice, which
  ''' would deliver each commit twice.
  ''' </summary>
  Private Function RegisterDrawingCommandHandler() As Boolean
    If XMLDoc.CurrentXMLDoc?.GraphDoc IsNot Nothing Then
      Dim GraphDoc As ISHGDocument = XMLDoc.CurrentXMLDoc.GraphDoc
      If Not GraphDoc.ExistEventHandler(Me.m_CommandCommitHandlerKey) Then
        Dim cmdhandler As New TORTERIODocuments.ISHGDocument.CommandCommitAbort(AddressOf OnCommandCommitAbort)
        GraphDoc.AddEventHandler(m_CommandCommitHandlerKey, cmdhandler)
      End If
      Return True
    End If
    Return False
  End Function

  ''' <summary>
  ''' AE is suspended on both documents before placement starts; HandlePointCommand and
  ''' OnAbortDelete resume it. The session flag announces to other components that positioning is
  ''' running.
  ''' </summary>
  Public Sub OnNew(param As Object)
    XMLDoc.CurrentXMLDoc.SuspendAE()
    XMLDoc.CurrentXMLDoc.GraphDoc.SuspendAE()
    If Me.HandlerName <> String.Empty Then
      If RegisterDrawingCommandHandler() Then
        m_AddingNew = True
        XMLDoc.CurrentXMLDoc.GraphDoc.ExcecuteCmd(TORTERIODocuments.ISHGDocument.DrawCommands.PointId)
        SessionService.Set("MangelPositioningBox", "DOX_ElementPositioning_IsPositioning", True)
      End If
    Else
      MsgBox("Bitte legen Sie zuerst die Positionsmethode in den Elementvorlagen fest.", MsgBoxStyle.Information, "Element Positionieren...")
    End If
    RaiseCanExecuteChanged()
  End Sub
  Public Function OnCanNew(param As Object) As Boolean
    ' A new marker is offered only when a defect is selected and has no position on the current plan.
    Return Not m_AddingNew And (m_SelectedElement IsNot Nothing) And (m_CurrentPosRow Is Nothing)
  End Function
  ''' <summary>
  ''' Like OnNew, but sets m_Editing and does not publish the positioning flag; the committed point
  ''' then updates the existing row.
  ''' </summary>
  Public Sub OnEdit(param As Object)
    XMLDoc.CurrentXMLDoc.SuspendAE()
    XMLDoc.CurrentXMLDoc.GraphDoc.SuspendAE()
    If Me.HandlerName <> String.Empty Then
      If RegisterDrawingCommandHandler() Then
        m_Editing = True
        XMLDoc.CurrentXMLDoc.GraphDoc.ExcecuteCmd(TORTERIODocuments.ISHGDocument.DrawCommands.PointId)
      End If
      RaiseCanExecuteChanged()
    Else
      MsgBox("Bitte legen Sie zuerst die Positionsmehtode in den Elementvorlagen fest.")
    End If
  End Sub
  ''' <summary>
  ''' Enabled when a script icon of this handler is selected and no edit runs, or whenever a
  ''' position row is loaded.
  ''' </summary>
  Public Function OnCanEdit(param As Object) As Boolean
    Return (Not m_Editing AndAlso m_SelectedGraphElement IsNot Nothing) OrElse (m_CurrentPosRow IsNot Nothing)
  End Function
  Private Sub OnSave(param As Object)
    If HandlerName = String.Empty AndAlso SymbolName <> String.Empty Then
      If Markup.Core.Markup.Instance.MarkupActive Then
        m_AddingNew = False
        m_Editing = False
        m_AddedSymbol = Nothing
        XMLDoc.CurrentXMLDoc.GraphDoc.DeselectObjects()
        RaiseCanExecuteChanged()
      End If
    End If
  End Sub
  ''' <summary>
  ''' Enabled during any placement, so save is available while New or Edit runs.
  ''' </summary>
  Private Function OnCanSave(param As Object) As Boolean
    Return m_AddingNew OrElse (m_Editing AndAlso HandlerName <> String.Empty)
  End Function
  ''' <summary>
  ''' While adding or editing, this aborts the draw command. In every other state it asks before
  ''' deleting the stored position; without m_CurrentPosRow there is none, and nothing is deleted.
  ''' </summary>
  Public Sub OnAbortDelete(param As Object)
    Dim DeleteMessage As String = "Wollen Sie diese Positionierung wirklich löschen?"
    Dim DeleteTitle As String = "Positionierung löschen..."
    XMLDoc.CurrentXMLDoc.SuspendAE()
    XMLDoc.CurrentXMLDoc.GraphDoc.SuspendAE()
    If Me.HandlerName <> String.Empty Then
      With XMLDoc.CurrentXMLDoc.GraphDoc
        If m_AddingNew OrElse m_Editing Then
          .ExcecuteCmd(TORTERIODocuments.ISHGDocument.DrawCommands.Abort)
          SessionService.Set("MangelPositioningBox", "DOX_ElementPositioning_IsPositioning", False)
        ElseIf m_CurrentPosRow IsNot Nothing AndAlso MsgBox(DeleteMessage, MsgBoxStyle.Question + MsgBoxStyle.YesNo, DeleteTitle) = MsgBoxResult.Yes Then
          ' The row is deleted first, but the defect UID is still read from the in-memory row to
          ' find the symbol; its HID is kept so the removal can be published after the icon
          ' handler has reloaded.
          MangelPosition.DeletePosition(m_ds, m_CurrentPosRow("POS_UID"))
          Dim MangelElement As ISHGBase = GetElementFromPIDXUID(m_CurrentPosRow("MANGEL_UID").ToString)
          Dim elementRKVID As String = String.Empty

          If MangelElement IsNot Nothing Then
            elementRKVID = MangelElement.HID
          End If

          XMLDoc.CurrentXMLDoc.GraphDoc.DeselectObjects()
          m_CurrentPosRow = Nothing
          OnPropertyChanged("X")
          OnPropertyChanged("Y")
          OnPropertyChanged("ZRel")
          OnPropertyChanged("IsZRelEnabled")
          ' Lets the defect icon handler reload for the current plan after the delete.
          If BaudokMain.MangelScriptIconHandler IsNot Nothing Then
            BaudokMain.MangelScriptIconHandler.OnXmlDocChanged(XMLDoc.CurrentXMLDoc, m_ds, Nothing, New Doku360Info)
          End If
          If elementRKVID <> String.Empty Then
            SessionService.Set("MangelPositioningBox", "DOX_ElementPositioning_ElementRemoved", elementRKVID)
          End If
        End If
        ' Reached in both branches, also when the user answers No.
        m_AddingNew = False
        m_Editing = False

      End With
    ElseIf m_AddingNew OrElse m_Editing Then
      If m_AddedSymbol IsNot Nothing Then
        XMLDoc.CurrentXMLDoc.GraphDoc.DeselectObjects()
        m_AddedSymbol.SelectMe(False)
        XMLDoc.CurrentXMLDoc.GraphDoc.ExcecuteCmd(TORTERIODocuments.ISHGDocument.DrawCommands.Delete)
        XMLDoc.CurrentXMLDoc.GraphDoc.ExcecuteCmd(TORTERIODocuments.ISHGDocument.DrawCommands.Commit)
      End If
      m_AddingNew = False
      m_Editing = False
      m_AddedSymbol = Nothing
    ElseIf m_SelectedGraphElement IsNot Nothing Then
      If MsgBox(DeleteMessage, MsgBoxStyle.Question + MsgBoxStyle.YesNo, DeleteTitle) = MsgBoxResult.Yes Then
        m_SelectedGraphElement.SelectMe(False)
        XMLDoc.CurrentXMLDoc.GraphDoc.ExcecuteCmd(TORTERIODocuments.ISHGDocument.DrawCommands.Delete)
        XMLDoc.CurrentXMLDoc.GraphDoc.ExcecuteCmd(TORTERIODocuments.ISHGDocument.DrawCommands.Commit)
        m_SelectedGraphElement = Nothing
      End If
    End If
    RaiseCanExecuteChanged()
    ' Pairs with the SuspendAE calls at the top of this method.
    XMLDoc.CurrentXMLDoc.ResumeAE()
    XMLDoc.CurrentXMLDoc.GraphDoc.ResumeAE()
  End Sub
  Public Function OnCanAbortDelete(param As Object) As Boolean
    Return m_AddingNew OrElse m_Editing OrElse (m_SelectedGraphElement IsNot Nothing) OrElse (m_CurrentPosRow IsNot Nothing)
  End Function
  '
  Private Sub OnSymbolAdded(ds As TORTERIODataSource, base As ISHGBase)
    Try
      ' Gives the added symbol a new id and writes it into the INFO, BEZEICHNUNG and BESCHRIFTUNG
      ' theme fields, the label getting only the last three characters; errors are logged, not
      ' shown.
      Dim newRkvId As String = GetNextRkvId(ds)
      m_AddedSymbol.RKVId = newRkvId
      With CType(m_AddedSymbol.AttachedObjects, TORTERIOGraphNode).ThemeFieldValues
        .Item("INFO") = newRkvId
        .Item("BEZEICHNUNG") = "Mangel"
        .Item("BESCHRIFTUNG") = Right(newRkvId, 3)
      End With

    Catch ex As Exception
      LogHandler.LogError(GetType(MangelPositioningBoxViewModel), "Error in OnSymbolAdded.", ex)
    End Try
  End Sub
  ''' <summary>
  ''' Builds the next defect id for the floor by taking the larger of the highest id on the plan and
  ''' in the database and incrementing its trailing three-digit counter.
  ''' </summary>
  Private Function GetNextRkvId(ds As TORTERIODataSource) As String
    Dim etageId As String = Nothing
    ' The floor key is the first 14 characters of the first floor id; without floor ids it is the
    ' plan file name with underscores turned into hyphens.
    Dim floorIds As String() = TORTERIO.BLL.Common.ObjectKeyProvider.GetFloorIds_FromROOMs_Arr
    If floorIds.Length > 0 Then
      etageId = floorIds(0).Substring(0, 14)
    Else
      etageId = System.IO.Path.GetFileNameWithoutExtension(XMLDoc.CurrentXMLDoc.XMLPath).Replace("_", "-")
    End If

    'RKVId für das aktuell letzte Symbol ermitteln, mit Zahl + 1
    Dim etageSymbols = From base As ISHGBase In XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects Select base Where base.GewerkID = 1001 Order By base.RKVId Descending
    Dim highestEtageRkvId As String = String.Empty
    If etageSymbols.Count > 0 Then highestEtageRkvId = etageSymbols(0).RKVId

    'Auch höchste RKVID in Datenbank prüfen
    ' The database lookup is limited to IDs whose first 14 characters equal the floor key. The
    ' plan lookup above only filters by GewerkID.
    Dim sql As String = "select isnull(max(rkv_id),'') from QRR_360CAMS where left(rkv_id,14)=@rkvid and gewerk_id = " & 1001
    Dim highestDbRkvId As Object
    highestDbRkvId = ds.GetValue(sql, New DbParameter() {ds.GetNewParameter("@rkvid", etageId)})
    If IsDBNull(highestDbRkvId) OrElse highestDbRkvId = String.Empty Then highestDbRkvId = ""

    ' Plain string comparison picks the larger of the two ids.
    Dim highestRkvId As String = If(highestEtageRkvId > highestDbRkvId, highestEtageRkvId, highestDbRkvId)
    ' Example: with no ids found and a floor key E1 this gives E1-MANGEL-000; its last part 000
    ' becomes 1, and the result is the id minus its last three characters plus 001, so
    ' E1-MANGEL-001. From E1-MANGEL-041 the result is E1-MANGEL-042.
    If highestRkvId = String.Empty Then highestRkvId = $"{etageId}-MANGEL-000"
    Dim strParts As String() = highestRkvId.Split("-")
    Dim newNumber As Integer = CDbl(strParts(strParts.Length - 1)) + 1
    Dim newRkvId As String = $"{highestRkvId.Substring(0, highestRkvId.Length - 3)}{newNumber.ToString.PadLeft(3, "0")}"
    Return newRkvId

  End Function

  '
  Private Sub OnCommandCommitAbort(sender As Object, e As CommandCommitAbortEventArgs)
    ' Acts only on a committed point draw command while New or Edit runs; other commands and
    ' aborts are ignored here.
    If m_AddingNew OrElse m_Editing Then
      If e.CommandText = TORTERIODocuments.ISHGDocument.DrawCommands.PointId AndAlso TypeOf e.CommandObj Is TORTERIO.TORTERIOGeometrics.TORTERIOPoint AndAlso e.RealCommandText = TORTERIODocuments.ISHGDocument.DrawCommands.Commit Then
        Dim point = DirectCast(e.CommandObj, TORTERIOPoint)
        Dim doc = XMLDoc.CurrentXMLDoc
        HandlePointCommand(point, doc)
      End If
    End If

  End Sub
#End Region
  ''' <summary>
  ''' Adding inserts a row and then queries it again, so that m_CurrentPosRow points at the new
  ''' row for later edits and deletes. Editing updates an existing row and queries it again; without
  ''' a row it changes nothing.
  ''' </summary>
  Private Sub HandlePointCommand(point As TORTERIOPoint, doc As XMLDoc)
    If m_AddingNew Then
      ' Stores the point's Z together with the plan's DWG and XML paths; a selected defect row is
      ' needed, which OnCanNew requires before New can start.
      MangelPosition.InsertPosition(m_ds, m_SelectedElement("MANGEL_UID"), doc.DWGPath, doc.XMLPath, point.X, point.Y, point.Z, "GG")
      QueryCurrentElementPosition()
    ElseIf m_Editing AndAlso m_CurrentPosRow IsNot Nothing Then
      MangelPosition.UpdatePosition(m_ds, m_CurrentPosRow("POS_UID"), point.X, point.Y, point.Z, "GG")
      QueryCurrentElementPosition()
    End If
    ' Runs after both insert and update, so the icon handler reloads for the current plan.
    If BaudokMain.MangelScriptIconHandler IsNot Nothing Then
      BaudokMain.MangelScriptIconHandler.OnXmlDocChanged(XMLDoc.CurrentXMLDoc, m_ds, Nothing, New Doku360Info)
    End If
    ' Ends the placement: clears the published positioning flag and both mode flags, then resumes
    ' the AE that was suspended when New or Edit started.
    SessionService.Set("MangelPositioningBox", "DOX_ElementPositioning_IsPositioning", False)
    m_AddingNew = False
    m_Editing = False
    RaiseCanExecuteChanged()
    XMLDoc.CurrentXMLDoc.ResumeAE()
    XMLDoc.CurrentXMLDoc.GraphDoc.ResumeAE()
  End Sub

  ''' <summary>
  ''' Searches all graph objects of the current plan for an HID equal to the defect UID; the first
  ''' match wins, and Nothing is returned when none matches.
  ''' </summary>
  Public Function GetElementFromPIDXUID(mangelUID As String) As ISHGBase
    Dim symbol As ISHGBase() = (From gds As ISHGBase In TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects Where gds.HID = mangelUID).ToArray
    If symbol.Length > 0 Then
      Return symbol(0)
    Else
      Return Nothing
    End If
  End Function

  ' Sub for raising property changed
  Private Sub OnPropertyChanged(Name As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
  End Sub

  Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
End Class
