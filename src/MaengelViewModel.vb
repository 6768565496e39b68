' Loads the defect (Mangel) rows into a DataView, adds display texts, and removes rows the user's
' security policy does not allow. It turns the status, property, object, project and type
' selections into a row-filter string, and exposes Prism commands for adding, deleting, documents,
' photos, reports and BCF export. Edits come back through the table's RowChanged event:
' OnMangelRowChanged decides whether a change may be saved, and OnSave writes it and updates the
' matching plan icon through RefreshPlan. Loading, saving and rollback share the m_RejectEvents
' flag, so their own row changes are not handled as user edits. Selection changes go to the
' positioning and drawing-reference view models and to the plan icon handler, and reports and BCF
' export read the same rows.
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.Practices.Prism.Commands
Imports TORTERIO
Imports TORTERIO.BLL
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.Multimedia.Camera
Imports TORTERIO.PlugInLib
Imports TORTERIO.XMLStructure
Imports TORTERIO.BCF_Writer
Imports Xbim.BCF
Imports Newtonsoft.Json

Public Class MaengelViewModel
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' DocCatId and DocWordId are the category/word pair under which defect documents are stored
    ''' and looked up. AddDocument, OnTakeFoto and the report image search all pass this same pair,
    ''' so changing one value hides documents stored under the other.
    ''' </summary>
    Public Const DocCatId As Integer = 4000
    Public Const DocWordId As Integer = 1

    ''' <summary>
    ''' Re-entry guard for OnMangelRowChanged. LoadData, OnSave and the two rollback paths set it
    ''' while they change rows themselves, so those changes are neither saved again nor rejected.
    ''' LoadData and OnSave clear it in a Finally block; the rollback paths clear it right after
    ''' RejectChanges.
    ''' </summary>
    Private m_RejectEvents As Boolean
    Private m_PluginManager As PlugInLib.PlugInManager
    Private m_SecPolicy As DRARALIOSecurityPolicy
    Private m_SecPolicyProjekt As DRARALIOSecurityPolicy
    Private m_LookUpConverter As New BLL.LookupConverter
    Private m_FirmaConverter As New BLL.FirmaConverter
    Private m_RaumIDToStandortConverter As New BLL.RaumIDToStandortConverter
    ''' <summary>
    ''' CommandQuickAdd sets this flag, and the next left click handled by MouseAction uses it up.
    ''' MouseAction clears it in its Finally block, whether or not a defect was created.
    ''' </summary>
    Private m_AddingNew As Boolean = False
    ''' <summary>
    ''' DefaultView of the table built in LoadData. Its Table also receives new rows, and that
    ''' table's RowChanged event drives saving.
    ''' </summary>
    Private m_Maengel As DataView
    ''' <summary>
    ''' Report_Images and Report_PlanView choose which extra image rows UpdateReportDataSet adds for
    ''' the defect reports: document pictures and rendered plan images. Both start enabled.
    ''' </summary>
    Private m_Report_Images As Boolean = True
    Private m_Report_PlanView As Boolean = True

    ''' <summary>
    ''' Auswahl des aktuell ausgewählten Mangels
    ''' </summary>
    ''' <remarks></remarks>
    Private m_SelectedMangel As DataRowView
    ''' <summary>
    ''' LoadData replaces this view as a whole and disposes the old view and its table. Anyone
    ''' holding the old reference must read this property again after PropertyChanged.
    ''' </summary>
    Public Property Maengel As DataView
        Get
            Return m_Maengel
        End Get
        Set(value As DataView)
            m_Maengel = value
            OnPropertyChanged("Maengel")
        End Set
    End Property

    Public Event SelectedMangelChanged(mangel As DataRowView)
    ''' <summary>
    ''' The order matters. The two child view models receive the row before PropertyChanged is
    ''' raised, and the CanExecute states are re-evaluated after EnableEdit changes, so bound
    ''' buttons follow the new selection. SelectedMangelChanged is raised last, when everything else
    ''' already reflects the new row.
    ''' </summary>
    Public Property SelectedMangel As DataRowView
        Get
            Return m_SelectedMangel
        End Get
        Set(value As DataRowView)
            m_SelectedMangel = value

            PosBoxViewModel.SelectedElement = m_SelectedMangel
            DrawingRefViewModel.SelectedElement = m_SelectedMangel

            OnPropertyChanged("SelectedMangel")
            If m_SelectedMangel IsNot Nothing Then
                EnableEdit = True
            Else
                EnableEdit = False
            End If

            ' CommandDelete asks OnCanDeleteRow about the new row. The delete button therefore
            ' follows the write rights, creator, project admin role and order assignment of the
            ' newly selected defect.
            CommandDelete.RaiseCanExecuteChanged()
            CommandImages.RaiseCanExecuteChanged()
            CommandDocument.RaiseCanExecuteChanged()
            CommandTakeFoto.RaiseCanExecuteChanged()

            ' The icon handler is read again on each change and may be Nothing; in that case the
            ' plan side is skipped and only the list changes.
            Dim iconHandler As MangelScriptIconHandler = BaudokMain.MangelScriptIconHandler
            If iconHandler IsNot Nothing Then
                iconHandler.OnCommandExecuted(m_SelectedMangel)
            End If

            RaiseEvent SelectedMangelChanged(m_SelectedMangel)
        End Set
    End Property

    Private m_Firmen As DataView
    Public Property Firmen As DataView
        Get
            Return m_Firmen
        End Get
        Set(value As DataView)
            m_Firmen = value
            OnPropertyChanged("Firmen")
        End Set
    End Property

    Private m_ShowDeleted As Boolean
    ''' <summary>
    ''' ShowDeleted also affects OnSave. While it is off, a defect whose status has just become
    ''' Geloescht has its plan icon removed from the drawing; while it is on, the icon stays and
    ''' only its data is updated.
    ''' </summary>
    Public Property ShowDeleted As Boolean
        Get
            Return m_ShowDeleted
        End Get
        Set(value As Boolean)
            m_ShowDeleted = value
            FilterMaengel()
            OnPropertyChanged("ShowDeleted")
        End Set
    End Property

    Private m_ShowDeletedPlan As Boolean
    ''' <summary>
    ''' ShowDeletedPlan and ShowClosedPlan only hand the flag to the icon handler. Unlike
    ''' Show360InPlan, they do not ask it to rebuild its icons.
    ''' </summary>
    Public Property ShowDeletedPlan As Boolean
        Get
            Return m_ShowDeletedPlan
        End Get
        Set(value As Boolean)
            m_ShowDeletedPlan = value
            Dim iconHandler As MangelScriptIconHandler = BaudokMain.MangelScriptIconHandler
            If iconHandler IsNot Nothing Then
                iconHandler.ShowDeleted = m_ShowDeletedPlan
            End If
            OnPropertyChanged("ShowDeletedPlan")
        End Set
    End Property

    Private m_ShowClosedPlan As Boolean
    Public Property ShowClosedPlan As Boolean
        Get
            Return m_ShowClosedPlan
        End Get
        Set(value As Boolean)
            m_ShowClosedPlan = value
            Dim iconHandler As MangelScriptIconHandler = BaudokMain.MangelScriptIconHandler
            If iconHandler IsNot Nothing Then
                iconHandler.ShowClosed = m_ShowClosedPlan
            End If
            OnPropertyChanged("ShowClosedPlan")
        End Set
    End Property

    Private m_Show360InPlan As Boolean
    ''' <summary>
    ''' Besides storing the flag on the icon handler, the setter calls OnXmlDocChanged with the
    ''' current drawing and data source, so the handler rebuilds its icons under the new setting.
    ''' </summary>
    Public Property Show360InPlan As Boolean
        Get
            Return m_Show360InPlan
        End Get
        Set(value As Boolean)
            m_Show360InPlan = value
            Dim iconHandler As MangelScriptIconHandler = BaudokMain.MangelScriptIconHandler
            If iconHandler IsNot Nothing Then
                iconHandler.Show360InPlan = m_Show360InPlan
                If BaudokMain.MangelScriptIconHandler IsNot Nothing Then
                    BaudokMain.MangelScriptIconHandler.OnXmlDocChanged(XMLDocument.XMLDoc.CurrentXMLDoc, FMBauDoku.DataSource, Nothing, New Doku360Info())
                End If
            End If
            OnPropertyChanged("Show360InPlan")
        End Set
    End Property

    Private m_EnableEdit As Boolean = False
    ''' <summary>
    ''' Follows the selection: the SelectedMangel setter sets it True when a row is selected and
    ''' False when none is.
    ''' </summary>
    Public Property EnableEdit As Boolean
        Get
            Return m_EnableEdit
        End Get
        Set(value As Boolean)
            m_EnableEdit = value
            OnPropertyChanged("EnableEdit")
        End Set
    End Property

    ''' <summary>
    ''' Viewder für die Auswahl der Position
    ''' </summary>
    ''' <remarks></remarks>
    Private m_PosBoxViewModel As MangelPositioningBoxViewModel
    ''' <summary>
    ''' Created in the constructor with the data source. The SelectedMangel setter gives it every
    ''' newly selected row.
    ''' </summary>
    Public Property PosBoxViewModel As MangelPositioningBoxViewModel
        Get
            Return m_PosBoxViewModel
        End Get
        Set(value As MangelPositioningBoxViewModel)
            m_PosBoxViewModel = value
            OnPropertyChanged("PosBoxViewModel")
        End Set
    End Property

    Private m_MaengelFilter As String
    ''' <summary>
    ''' Holds the filter string built by FilterMaengel in DataColumn expression syntax (=, like,
    ''' AND). It is published through PropertyChanged. SelectMangel clears it when it widens the
    ''' filters, but the filter setters it then calls rebuild it.
    ''' </summary>
    Public Property MaengelFilter As String
        Get
            Return m_MaengelFilter
        End Get
        Set(value As String)
            m_MaengelFilter = value
            OnPropertyChanged("MaengelFilter")
        End Set
    End Property

    Private m_FilterText As String
    ''' <summary>
    ''' Only stored and published through PropertyChanged; SelectMangel clears it together with the
    ''' other filters.
    ''' </summary>
    Public Property FilterText As String
        Get
            Return m_FilterText
        End Get
        Set(value As String)
            m_FilterText = value
            OnPropertyChanged("FilterText")
        End Set
    End Property

    ''' <summary>
    ''' Maps each MangelStatus value except Undefined to its description, for choosing a defect's
    ''' status. StatusFilter below also includes Undefined, which SelectMangel selects when it
    ''' widens the filters.
    ''' </summary>
    Private m_Status As Dictionary(Of Integer, String)
    Public Property Status As Dictionary(Of Integer, String)
        Get
            Return m_Status
        End Get
        Set(value As Dictionary(Of Integer, String))
            m_Status = value
            OnPropertyChanged("Status")
        End Set
    End Property

    Private m_StatusFilter As Dictionary(Of Integer, String)
    Public Property StatusFilter As Dictionary(Of Integer, String)
        Get
            Return m_StatusFilter
        End Get
        Set(value As Dictionary(Of Integer, String))
            m_StatusFilter = value
            OnPropertyChanged("StatusFilter")
        End Set
    End Property

    ''' <summary>
    ''' Starts at OffenAktuell, so the first FilterMaengel call after LoadData limits the list to
    ''' that status. A status id of 0 adds no status clause at all.
    ''' </summary>
    Private m_SelectedStatusFilterID As Integer = BLL.FMBauDoku.MangelStatus.OffenAktuell
    Public Property SelectedStatusFilterID As Integer
        Get
            Return m_SelectedStatusFilterID
        End Get
        Set(value As Integer)
            m_SelectedStatusFilterID = value
            OnPropertyChanged("SelectedStatusFilterID")
            FilterMaengel()
        End Set
    End Property

    ''' <summary>
    ''' Viewmodel für die Zuordnung
    ''' </summary>
    ''' <remarks></remarks>
    Private m_DrawingRefViewModel As DrawingRefMangelViewModel
    ''' <summary>
    ''' Gets the selected row from the SelectedMangel setter and, from SelectMangel, the position to
    ''' preselect. SavePositionIn360Foto and DeletePositionIn360Foto call its UpdateRefs after
    ''' changing positions.
    ''' </summary>
    Public Property DrawingRefViewModel As DrawingRefMangelViewModel
        Get
            Return m_DrawingRefViewModel
        End Get
        Set(value As DrawingRefMangelViewModel)
            m_DrawingRefViewModel = value
            OnPropertyChanged("DrawingRefViewModel")
        End Set
    End Property

    Private m_AllowRead As Boolean
    Public Property AllowRead As Boolean
        Get
            Return m_AllowRead
        End Get
        Set(value As Boolean)
            m_AllowRead = value
            OnPropertyChanged("AllowRead")
        End Set
    End Property

    Private m_AllowWrite As Boolean
    Public Property AllowWrite As Boolean
        Get
            Return m_AllowWrite
        End Get
        Set(value As Boolean)
            m_AllowWrite = value
            OnPropertyChanged("AllowWrite")
        End Set
    End Property

    Private m_FilterLiegenschaft As DataView
    ''' <summary>
    ''' Rebuilt by LoadFilterLiegenschaft. It holds only properties that have defects and, from
    ''' GroupLevel above 100, that the user may read, plus the row inserted with the label Alle
    ''' Liegenschaften.
    ''' </summary>
    Public Property FilterLiegenschaft As DataView
        Get
            Return m_FilterLiegenschaft
        End Get
        Set(value As DataView)
            m_FilterLiegenschaft = value
            OnPropertyChanged("FilterLiegenschaft")
        End Set
    End Property
    Private m_SelectedFilterLiegenschaft As DataRowView
    ''' <summary>
    ''' Choosing a property first reloads the object list for its LIEGID. LoadFilterObjekt resets
    ''' SelectedFilterObjekt, whose own setter already runs FilterMaengel, and the final
    ''' FilterMaengel here builds the filter from the new property and the reset object. With
    ''' Nothing the object list is not reloaded, and FilterMaengel ignores the object selection
    ''' while no property is selected.
    ''' </summary>
    Public Property SelectedFilterLiegenschaft As DataRowView
        Get
            Return m_SelectedFilterLiegenschaft
        End Get
        Set(value As DataRowView)
            m_SelectedFilterLiegenschaft = value
            OnPropertyChanged("SelectedFilterLiegenschaft")
            If SelectedFilterLiegenschaft IsNot Nothing Then
                If m_SelectedFilterLiegenschaft IsNot Nothing Then
                    ' For the id "-1", the value every filter clause treats as no restriction,
                    ' LoadFilterObjekt clears both the object list and its selection.
                    LoadFilterObjekt(SelectedFilterLiegenschaft("LIEGID").ToString())
                End If
            End If
            FilterMaengel()
        End Set
    End Property

    Private m_FilterObjekt As DataView
    Public Property FilterObjekt As DataView
        Get
            Return m_FilterObjekt
        End Get
        Set(value As DataView)
            m_FilterObjekt = value
            OnPropertyChanged("FilterObjekt")
        End Set
    End Property
    Private m_SelectedFilterObjekt As DataRowView
    ''' <summary>
    ''' Only counts in FilterMaengel together with a selected property, because the object clause is
    ''' built as the prefix LIEGID-OBJID.
    ''' </summary>
    Public Property SelectedFilterObjekt As DataRowView
        Get
            Return m_SelectedFilterObjekt
        End Get
        Set(value As DataRowView)
            m_SelectedFilterObjekt = value
            OnPropertyChanged("SelectedFilterObjekt")
            FilterMaengel()
        End Set
    End Property

    Private m_FilterProjekts As DataView
    Public Property FilterProjekts As DataView
        Get
            Return m_FilterProjekts
        End Get
        Set(value As DataView)
            m_FilterProjekts = value
            OnPropertyChanged("FilterProjekts")
        End Set
    End Property
    Private m_SelectedFilterProjekt As DataRowView
    Public Property SelectedFilterProjekt As DataRowView
        Get
            Return m_SelectedFilterProjekt
        End Get
        Set(value As DataRowView)
            m_SelectedFilterProjekt = value
            OnPropertyChanged("SelectedFilterProjekt")
            FilterMaengel()
        End Set
    End Property

    Private m_FilterArts As DataView
    Public Property FilterArts As DataView
        Get
            Return m_FilterArts
        End Get
        Set(value As DataView)
            m_FilterArts = value
            OnPropertyChanged("FilterArts")
        End Set
    End Property

    Private m_SelectedFilterArt As DataRowView
    Public Property SelectedFilterArt As DataRowView
        Get
            Return m_SelectedFilterArt
        End Get
        Set(value As DataRowView)
            m_SelectedFilterArt = value
            OnPropertyChanged("SelectedFilterArt")
            FilterMaengel()
        End Set
    End Property

    Public Property Report_Images As Boolean
        Get
            Return m_Report_Images
        End Get
        Set(value As Boolean)
            m_Report_Images = value
            OnPropertyChanged("Report_Images")
        End Set
    End Property

    Public Property Report_PlanView As Boolean
        Get
            Return m_Report_PlanView
        End Get
        Set(value As Boolean)
            m_Report_PlanView = value
            OnPropertyChanged("Report_PlanView")
        End Set
    End Property

    Private _SelectedMaengel As List(Of DataRowView)
    ''' <summary>
    ''' OnWriteBCF exports exactly the rows held in this list, not the filtered view; an empty or
    ''' Nothing list only shows a message.
    ''' </summary>
    Public Property SelectedMaengel As List(Of DataRowView)
        Get
            Return _SelectedMaengel
        End Get
        Set(value As List(Of DataRowView))
            _SelectedMaengel = value
        End Set
    End Property

    Private _CommandSaveAnsicht As System.Windows.Input.ICommand
    Public Property CommandSaveAnsicht As System.Windows.Input.ICommand
        Get
            Return _CommandSaveAnsicht
        End Get
        Set(value As System.Windows.Input.ICommand)
            _CommandSaveAnsicht = value
        End Set
    End Property

    ''' <summary>
    ''' The DelegateCommand fields are initialised before this body runs, so they already exist when
    ''' property setters call RaiseCanExecuteChanged. AllowRead and AllowWrite are copied once from
    ''' the Baudokumentation policy, while LoadData and the CanExecute methods read m_SecPolicy
    ''' directly. Nothing is loaded here: LoadData must be called to fill Maengel and the filter
    ''' lists.
    ''' </summary>
    Public Sub New(pluginManager As PlugInLib.PlugInManager)
        m_SecPolicy = DRARALIOSecurityProvider.GetInheritedSecPolicy("Baudokumentation")
        m_SecPolicyProjekt = DRARALIOSecurityProvider.GetInheritedSecPolicy("Projektmanagement")
        m_PluginManager = pluginManager
        AllowRead = m_SecPolicy.AllowRead
        AllowWrite = m_SecPolicy.AllowWrite
        PosBoxViewModel = New MangelPositioningBoxViewModel(FMBauDoku.DataSource)
        DrawingRefViewModel = New DrawingRefMangelViewModel(FMBauDoku.DataSource, pluginManager)
        CommandSaveAnsicht = New DelegateCommand(AddressOf OnSaveAnsicht)

        FillStatus()
        FillFilterStatus()
    End Sub

    Public Event RequestSaveDataGridView As EventHandler
    ''' <summary>
    ''' Only raises RequestSaveDataGridView with EventArgs.Empty; any saving is left to the event's
    ''' subscribers.
    ''' </summary>
    Private Sub OnSaveAnsicht()
        RaiseEvent RequestSaveDataGridView(Me, EventArgs.Empty)
    End Sub
    ''' <summary>
    ''' Walks every MangelStatus value and skips Undefined. Each integer value is mapped to the
    ''' GetEnumDescription text, so the keys are the same integers the STATUS column and
    ''' SelectedStatusFilterID use.
    ''' </summary>
    Private Sub FillStatus()
        Status = New Dictionary(Of Integer, String)
        For Each myEnum As Object In [Enum].GetValues(GetType(BLL.FMBauDoku.MangelStatus))
            If myEnum <> BLL.FMBauDoku.MangelStatus.Undefined Then
                Status.Add(CInt(myEnum), BLL.FMBauDoku.GetEnumDescription(CType(CInt(myEnum), BLL.FMBauDoku.MangelStatus)))
            End If
        Next
        OnPropertyChanged("Status")
    End Sub

    ''' <summary>
    ''' Same mapping as FillStatus, but Undefined is kept, so the filter list offers one more entry
    ''' than the status list.
    ''' </summary>
    Private Sub FillFilterStatus()
        StatusFilter = New Dictionary(Of Integer, String)
        For Each myEnum As Object In [Enum].GetValues(GetType(BLL.FMBauDoku.MangelStatus))
            StatusFilter.Add(CInt(myEnum), BLL.FMBauDoku.GetEnumDescription(CType(CInt(myEnum), BLL.FMBauDoku.MangelStatus)))
        Next
        OnPropertyChanged("StatusFilter")
    End Sub

    ''' <summary>
    ''' Filtert den Mängel-Dataview nach den gewählten Filterkriterien
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub FilterMaengel()

        ' Builds a row-filter expression into MaengelFilter. Every clause except the status
        ' one starts with " AND "; the one left at the front when no status clause came first
        ' is cut off further down. For example, status 3 with project P7 gives
        ' "STATUS = 3 AND Projektnr = 'P7'".
        Dim filter As String = ""

        'Status auswerten
        If m_SelectedStatusFilterID <> 0 Then
            ' The status id is appended unquoted as a number; every other clause compares text and
            ' is quoted.
            filter &= "STATUS = " & m_SelectedStatusFilterID
        End If

        'Liegenschaft auswerten
        If SelectedFilterLiegenschaft IsNot Nothing AndAlso SelectedFilterLiegenschaft("liegID") <> "-1" Then
            ' Property clause: LIEGID must be a prefix of RKV_ID. For example, LIEGID 100200 keeps
            ' RKV_ID 100200-010-003. The catch-all id -1 adds no clause.
            filter &= " AND RKV_ID like '" & SelectedFilterLiegenschaft("LIEGID").ToString & "%'"
        End If

        'Objekt auswerten
        If SelectedFilterObjekt IsNot Nothing AndAlso SelectedFilterObjekt("OBJID") <> "-1" AndAlso SelectedFilterLiegenschaft IsNot Nothing Then
            ' Object clause: the prefix is LIEGID, a hyphen and OBJID, for example '100200-010%'.
            ' It narrows the property clause above; both clauses stay in the filter, joined with
            ' AND.
            filter &= " AND RKV_ID like '" & SelectedFilterLiegenschaft("LIEGID")?.ToString & "-" & SelectedFilterObjekt("OBJID").ToString & "%'"
        End If

        'Projekt auswerten
        If SelectedFilterProjekt IsNot Nothing AndAlso SelectedFilterProjekt("Projektnr") <> "-1" Then
            ' Project clause: exact text match on Projektnr. The catch-all id -1 adds nothing, so
            ' all projects stay visible.
            filter &= " AND Projektnr = '" & SelectedFilterProjekt("Projektnr").ToString() & "'"
        End If

        'Art auswerten
        If SelectedFilterArt IsNot Nothing AndAlso SelectedFilterArt("ART_UID") <> "-1" Then
            ' Type clause: ART_UID is compared as quoted text against the selected type's ART_UID.
            filter &= " AND ART_UID = '" & SelectedFilterArt("ART_UID").ToString() & "'"
        End If

        'Filter auswerten
        If filter.StartsWith(" AND ") Then filter = filter.Substring(5)

        ' Filter zuweisen
        MaengelFilter = filter
    End Sub

    ''' <summary>
    ''' Rebuilds Maengel from the database. The old table is unhooked and disposed, and the new one
    ''' gets eight display-text columns. Rows the user may not see are removed, the texts are
    ''' filled, and only after AcceptChanges is the table hooked to OnMangelRowChanged. The previous
    ''' sort is kept and the filter lists are reloaded after the defects. Errors are shown through
    ''' LogHandler, and m_RejectEvents is cleared in any case.
    ''' </summary>
    Public Sub LoadData()
        m_RejectEvents = True
        Try
            'Sortierung abchecken
            Dim sortBefore As String = ""
            If Maengel IsNot Nothing Then
                sortBefore = Maengel.Sort

                ' The handler is removed before disposing, so the old table can no longer call
                ' OnMangelRowChanged.
                RemoveHandler Maengel.Table.RowChanged, AddressOf OnMangelRowChanged

                Maengel.Table.Dispose()
                Maengel.Dispose()
                Maengel = Nothing
            End If

            If m_SecPolicy.AllowRead Then
                Dim tMaengel As DataTable = BLL.FMBauDoku.SelectMaengel(FMBauDoku.DataSource, Nothing, False)
                If tMaengel IsNot Nothing Then
                    tMaengel.Columns.Add("STATUS_TEXT")
                    tMaengel.Columns.Add("ART_TEXT")
                    tMaengel.Columns.Add("MASSNAHME_TEXT_TEXT")
                    tMaengel.Columns.Add("DRINGLICHKEIT_TEXT")
                    tMaengel.Columns.Add("GEWERK_TEXT")
                    tMaengel.Columns.Add("GEFAEHRDUNG_TEXT")
                    tMaengel.Columns.Add("FIRMA_TEXT_TEXT")
                    tMaengel.Columns.Add("STANDORT_TEXT")

                    'Wenn die Gruppenstufe kleiner 5 ist, dann darf der/die BenutzerIn nur in seineN Projekten
                    'sehen. Es gibt also eine Liste der Projekte
                    If m_SecPolicy.GroupLevel > 100 Then
                        ' From GroupLevel above 100, each row is checked. It is removed when the
                        ' user lacks read rights on the first six characters of its RKV_ID. From
                        ' GroupLevel 600 it is also removed when it has no Projektnr, or when its
                        ' Projektnr is not among GetProjektsForUser's projects. At 100 or below,
                        ' all rows stay.
                        Dim foundRow As List(Of DataRow) = New List(Of DataRow)
                        Dim projekts As DataTable = GetProjektsForUser(m_SecPolicy, Nothing)
                        For Each tRow As Object In tMaengel.Rows
                            'Zuerst dürfen alle Mängel gesehen werden, die keiner Liegenschaft zugeordnet sind
                            'Um hier zu unterscheiden, ob sie einer Liegenschaft zugeordnet sind, wird anhand der RKVID festgestellt, ob Sie einer Liegenschaft zugehörig sind
                            Dim tRkvIdTemp As String = tRow("RKV_ID").ToString
                            If tRkvIdTemp Is Nothing Then
                                tRkvIdTemp = ""
                            End If

                            'Es kann sich im Falle von Zusatz-Threaden auch um eme RKVId mit 16-Stellen handeln
                            If tRkvIdTemp.Length > 6 Then
                                ' Only the first six characters count for the project-dependent
                                ' rights check; for example, 100200-010-003 is checked as 100200.
                                tRkvIdTemp = tRkvIdTemp.Substring(0, 6)
                            End If

                            If DRARALIOSecurityProvider.GetInheritedSecPolicyProjectDependend("Baudokumentation", tRkvIdTemp).AllowRead Then
                                'Wenn die Gruppenstufe größer gleich 6 ist, dann darf er nur die Projekte sehen, für die er Leserechte hat
                                If m_SecPolicy.GroupLevel >= 600 Then
                                    'Dazu gehört noch, dass er bei seinen Projekten die als Verantwortlicher, oder Projektleiter, oder Beteiligter eingetragen ist, sehen darf
                                    If IsDBNull(tRow("Projektnr")) Then
                                        'Hier festhalten, dass die Zeile gefunden worden ist
                                        foundRow.Add(tRow)
                                    Else
                                        Dim sel As DataRow() = projekts.Select("Projektnr = '" & tRow("Projektnr").ToString & "'")
                                        If sel.Length = 0 Then
                                            foundRow.Add(tRow)
                                        End If
                                    End If
                                End If

                            Else
                                'Hier festhalten, dass die Zeile gefunden worden ist
                                foundRow.Add(tRow)
                            End If

                        Next

                        ' Rows are collected first and removed after the loop, because removing
                        ' from tMaengel.Rows during its For Each would break the enumeration.
                        If foundRow.Count > 0 Then
                            ' Nicht zutreffende Mängel aus Liste entfernen
                            For Each tRow As DataRow In foundRow
                                tMaengel.Rows.Remove(tRow)
                            Next
                        End If

                    End If

                    For Each row In tMaengel.Rows
                        ' STATUS_TEXT holds the enum member name, not the description text that
                        ' Status and StatusFilter show.
                        row("STATUS_TEXT") = [Enum].GetName(GetType(BLL.FMBauDoku.MangelStatus), row("STATUS"))
                        ' Each *_TEXT column gets the display text of its code column through the
                        ' lookup, company or location converter, so the list can show text instead
                        ' of codes.
                        row("ART_TEXT") = m_LookUpConverter.Convert(row("ART_UID"), GetType(String), 1, Globalization.CultureInfo.CurrentCulture)
                        row("MASSNAHME_TEXT_TEXT") = m_LookUpConverter.Convert(row("MASSNAHME_TEXT"), GetType(String), 1, Globalization.CultureInfo.CurrentCulture)
                        row("DRINGLICHKEIT_TEXT") = m_LookUpConverter.Convert(row("DRINGLICHKEIT"), GetType(String), 1, Globalization.CultureInfo.CurrentCulture)
                        row("GEWERK_TEXT") = m_LookUpConverter.Convert(row("GEWERK"), GetType(String), 1, Globalization.CultureInfo.CurrentCulture)
                        row("GEFAEHRDUNG_TEXT") = m_LookUpConverter.Convert(row("GEFAEHRDUNG"), GetType(String), 1, Globalization.CultureInfo.CurrentCulture)
                        row("FIRMA_TEXT_TEXT") = m_FirmaConverter.Convert(row("FIRMA"), GetType(String), 1, Globalization.CultureInfo.CurrentCulture)
                        row("STANDORT_TEXT") = m_RaumIDToStandortConverter.Convert(row("RKV_ID"), GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
                    Next
                    ' AcceptChanges makes the filled text columns part of each row's Original
                    ' version. A later RejectChanges in OnMangelRowChanged then reverts only the
                    ' user's edit and keeps the display texts.
                    tMaengel.AcceptChanges()

                    ' From here on, every change to a row of this table, including adding a new
                    ' one, goes through OnMangelRowChanged.
                    AddHandler tMaengel.RowChanged, AddressOf OnMangelRowChanged

                    ' The sort saved from the disposed view is applied again, so a column sort
                    ' survives a reload. On the first load sortBefore is empty and nothing is
                    ' sorted.
                    Maengel = tMaengel.DefaultView
                    If Maengel IsNot Nothing Then
                        ' Sortierung wiederherstellen
                        Maengel.Sort = sortBefore
                    End If

                    ' Applies the current filter selections to the new data before the filter
                    ' lists themselves are reloaded below.
                    FilterMaengel()
                End If

                ' The four lists are only loaded with read rights. Each reload tries to keep the
                ' previous selection, and each selection change runs FilterMaengel again.
                LoadFirmen()
                LoadFilterLiegenschaft()
                LoadFilterProjekts()
                LoadFilterArts()
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(MaengelViewModel), "Fehler beim Laden der Mängel!", ex)
        Finally
            m_RejectEvents = False
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the companies view with a fresh load, disposing the previous view and table first.
    ''' If the load fails, Firmen stays Nothing and the error is shown.
    ''' </summary>
    Private Sub LoadFirmen()
        Try
            If Firmen IsNot Nothing Then
                Firmen.Dispose()
                Firmen.Table.Dispose()
                Firmen = Nothing
            End If

            Dim firms As DataTable = FMFirmen.GetAlleFirmen(FMBauDoku.DataSource, True, True)
            If firms IsNot Nothing Then
                Firmen = firms.DefaultView
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(MaengelViewModel), "Fehler beim Laden der Firmen!", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the property filter list: all properties, minus those the user may not read (from
    ''' GroupLevel above 100) and minus those with no defect, plus a labelled catch-all row. The
    ''' previous selection is captured first and found again by LIEGID; if it is gone, the first row
    ''' of the view is selected.
    ''' </summary>
    Private Sub LoadFilterLiegenschaft()
        Try

            Dim sel As DataRowView = SelectedFilterLiegenschaft

            'Alle Liegenschaften laden
            Dim tLiegenschaften As System.Data.DataTable = BLL.FMLiegenschaftsLayer.GetAlleLiegenschaften(BLL.FMBauDoku.DataSource, "Wirtschaftskoerper")

            Dim tMaengelLiegenschaften As DataTable = BLL.FMBauDoku.SelectMaengelLiegenschaften(BLL.FMBauDoku.DataSource)
            Dim foundRow As ArrayList = New ArrayList
            ' Clearing the selection runs FilterMaengel without a property clause until a row is
            ' selected again below.
            SelectedFilterLiegenschaft = Nothing
            If tMaengelLiegenschaften Is Nothing Then
                'Dieser Fall sollte niemals auftreten können!
                tMaengelLiegenschaften = New DataTable
                ' An empty table with an RKV_ID column makes the defect check below remove every
                ' property instead of throwing.
                tMaengelLiegenschaften.Columns.Add("RKV_ID", GetType(String))
            End If

            For Each tRowLieg As DataRow In tLiegenschaften.Rows
                ' An error on a single property is swallowed, and that property stays in the list.
                Try
                    'Wenn die Gruppenstufe kleiner gleich 1 ist, dann darf nur seine eigene Liegenschaft sehen
                    'Es gibt also eine eigene Liste der Liegenschaften
                    Dim foundCriteria As Boolean = False
                    If m_SecPolicy.GroupLevel > 100 Then

                        'Es darf nur gefiltert werden, wenn er Leserechte auf eine Liegenschaft hat.
                        'Wenn nicht, dann kann er diese auch nicht im Filter auswählen
                        If Not DRARALIOSecurityProvider.GetInheritedSecPolicyProjectDependend("Baudokumentation", tRowLieg("LIEGID").ToString).AllowRead Then
                            foundRow.Add(tRowLieg)
                            foundCriteria = True
                        End If
                    End If

                    If Not foundCriteria Then

                        ' A property stays only if some defect's RKV_ID starts with its LIEGID,
                        ' tested with Like against LIEGID followed by *. For example, LIEGID
                        ' 100200 stays when a defect has RKV_ID 100200-010-003.
                        If tMaengelLiegenschaften.Rows.Cast(Of Object).Select(Of DataRow)(Function(tRow As Object) CType(tRow, DataRow)).Select(Of DataRow)(Function(tRow As DataRow) tRow).Where(
                            Function(tRow As DataRow)
                                Return (tRow("RKV_ID").ToString Like tRowLieg("LIEGID").ToString & "*")
                            End Function).Count = 0 Then
                            foundRow.Add(tRowLieg)
                        End If
                    End If
                Catch
                End Try
            Next

            If foundRow.Count > 0 Then
                ' Nicht zutreffende Aufträge aus Liste entfernen
                For Each tRow As DataRow In foundRow
                    tLiegenschaften.Rows.Remove(tRow)
                Next
            End If

            FMCommon.InsertLeerzeileToDatatable(tLiegenschaften, "liegid", "wirtMitLiegID", "Alle Liegenschaften")

            FilterLiegenschaft = tLiegenschaften.DefaultView
            If FilterLiegenschaft?.Count > 0 Then
                If sel IsNot Nothing Then
                    For Each row In FilterLiegenschaft
                        ' The match is made by LIEGID value, because the old DataRowView belongs
                        ' to the replaced table.
                        If sel("LIEGID").ToString = row("LIEGID").ToString Then
                            SelectedFilterLiegenschaft = DirectCast(row, DataRowView)
                            Exit For
                        End If
                    Next
                End If

                If SelectedFilterLiegenschaft Is Nothing Then
                    SelectedFilterLiegenschaft = FilterLiegenschaft(0)
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(MaengelViewModel), "Fehler beim Befüllen der Liegenschaften!" & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the objects of one property for the object filter, adds a display column of the form
    ''' "BEZ (OBJID)", for example "Haus A (010)", and a catch-all row, then selects the first row.
    ''' An empty result clears the selection but leaves the previous FilterObjekt view in place.
    ''' </summary>
    Private Sub LoadFilterObjekt(liegId As String)
        Try

            'Ist die Liegenschaft nicht gesetzt, dann auch das Objekt nicht laden
            If liegId = "-1" Then
                SelectedFilterObjekt = Nothing
                FilterObjekt = Nothing
                Exit Sub
            End If

            Dim tObjekte As System.Data.DataTable = BLL.FMLiegenschaftsLayer.GetAlleObjekte(BLL.FMBauDoku.DataSource, liegId)
            If tObjekte IsNot Nothing AndAlso tObjekte.Rows.Count > 0 Then
                tObjekte.Columns.Add("BEZ_Text")
                For Each row In tObjekte.Rows
                    row("BEZ_Text") = row("BEZ") + " (" & row("OBJID") & ")"
                Next

                SelectedFilterObjekt = Nothing
                FMCommon.InsertLeerzeileToDatatable(tObjekte, "OBJID", "BEZ_Text", "Alle Objekte")

                FilterObjekt = tObjekte.DefaultView

                SelectedFilterObjekt = FilterObjekt(0)
            Else
                SelectedFilterObjekt = Nothing
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(MaengelViewModel), "Fehler beim Befüllen der Objekte!" & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as LoadFilterLiegenschaft, for the projects from GetProjektsForUser without a
    ''' property restriction; the previous selection is found again by Projektnr.
    ''' </summary>
    Private Sub LoadFilterProjekts()
        Try

            Dim sel As DataRowView = SelectedFilterProjekt
            Dim tProjekts As DataTable = GetProjektsForUser(m_SecPolicy, Nothing)

            SelectedFilterProjekt = Nothing
            FMCommon.InsertLeerzeileToDatatable(tProjekts, "Projektnr", "ProjektDisplay", "Alle Projekte")

            FilterProjekts = tProjekts.DefaultView
            If FilterProjekts?.Count > 0 Then
                If sel IsNot Nothing Then
                    For Each row In FilterProjekts
                        If sel("Projektnr").ToString = row("Projektnr").ToString Then
                            SelectedFilterProjekt = DirectCast(row, DataRowView)
                            Exit For
                        End If
                    Next
                End If

                If SelectedFilterProjekt Is Nothing Then
                    SelectedFilterProjekt = FilterProjekts(0)
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(MaengelViewModel), "Fehler beim Befüllen der Projekte!" & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the defect types, fills ART_TEXT through the lookup converter, adds a catch-all row,
    ''' and always selects the first row of the new view.
    ''' </summary>
    Private Sub LoadFilterArts()
        Try

            Dim sel As DataRowView = SelectedFilterArt

            Dim tArts As DataTable = FMBauDoku.SelectMaengelArt(FMBauDoku.DataSource)

            SelectedFilterArt = Nothing
            If tArts IsNot Nothing AndAlso tArts.Rows.Count > 0 Then
                tArts.Columns.Add("ART_TEXT")
                For Each row In tArts.Rows
                    row("ART_TEXT") = m_LookUpConverter.Convert(row("ART_UID"), GetType(String), 1, Globalization.CultureInfo.CurrentCulture)
                Next
            End If
            tArts.AcceptChanges()

            FMCommon.InsertLeerzeileToDatatable(tArts, "ART_UID", "ART_TEXT", "Alle Arten")
            FilterArts = tArts.DefaultView
            SelectedFilterArt = FilterArts(0)

        Catch ex As Exception
            LogHandler.ShowError(GetType(MaengelViewModel), "Fehler beim Befüllen der Art!" & ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Decides for each row change whether it is saved or rolled back. Saving is possible for the
    ''' selected row, for any row while nothing is selected, and for newly added rows. Changes to
    ''' other rows, and row states other than Modified or Added, are rejected. A change of STATUS to
    ''' Geloescht also needs OnCanDeleteRow. For an added row, reading the Original version throws;
    ''' the exception is swallowed and saving goes ahead.
    ''' </summary>
    Private Sub OnMangelRowChanged(sender As Object, e As System.Data.DataRowChangeEventArgs)

        If m_RejectEvents Then Exit Sub

        ' Nur prüfen, wenn die Row mit der Anzeige übereinstimmt.
        ' Wichtig: Wenn eine Row hinzugefügt wird, ist die SelectedRow noch nich gesetzt.
        If SelectedMangel Is Nothing OrElse e.Row Is SelectedMangel.Row OrElse e.Row.RowState = DataRowState.Added Then
            If e.Row.RowState = DataRowState.Modified OrElse e.Row.RowState = DataRowState.Added Then
                ' Zeile gelöscht:
                Dim allowSave As Boolean = True
                Try
                    ' Example: when a user without delete rights changes a row from OffenAktuell
                    ' to Geloescht, allowSave becomes False, the message below is shown and the
                    ' row is reset.
                    If e.Row("STATUS", DataRowVersion.Current) <> e.Row("STATUS", DataRowVersion.Original) _
                        AndAlso e.Row("STATUS", DataRowVersion.Current) = BLL.FMBauDoku.MangelStatus.Geloescht Then
                        allowSave = OnCanDeleteRow(e.Row)
                    End If
                Catch ex As Exception
                End Try

                If allowSave Then
                    ' AcceptChanges inside OnSave raises RowChanged again. OnSave has set
                    ' m_RejectEvents, so that nested call returns at once.
                    OnSave(e.Row)
                    Exit Sub
                End If

                ' The message depends on the reason for the refusal: a defect with an
                ' Auftragsnummer can only go once that order is deleted.
                If IsDBNull(e.Row("Auftragsnummer")) Then
                    MsgBox("Sie besitzen nicht die benötigten Rechte um diesen Mangel zu löschen!", MsgBoxStyle.Exclamation, "Mangel löschen...")
                Else
                    MsgBox(String.Format("Dieser Mangel ist bereits einem Auftrag zugewiesen.{0}Bitte löschen Sie den Auftrag {1}.", vbCrLf, e.Row("Auftragsnummer").ToString), MsgBoxStyle.Exclamation, "Mangel löschen...")
                End If

                ' Sonst zurückstellen:
                m_RejectEvents = True
                ' RejectChanges raises RowChanged itself, so the guard is set around it. For an
                ' added row, RejectChanges removes the row from the table.
                e.Row.RejectChanges()
                m_RejectEvents = False
                Exit Sub
            End If
        End If

        ' Sonst zurückstellen:
        m_RejectEvents = True
        ' Reached for rows other than the selected one and for states other than Modified or
        ' Added; their changes are reverted instead of saved.
        e.Row.RejectChanges()
        m_RejectEvents = False

    End Sub

    ''' <summary>
    ''' Writes a row and then updates what depends on it. InsertUpdateMaengel stores it and
    ''' ProcessMangelForAuftrag handles the order side. The property filter is reloaded, because it
    ''' lists only properties with defects. The plan icon then gets the new values. The deletion
    ''' test must run before row.AcceptChanges: afterwards Original equals Current and a status
    ''' change can no longer be seen.
    ''' </summary>
    Private Sub OnSave(row As DataRow)
        Try
            m_RejectEvents = True

            If row IsNot Nothing Then
                BLL.FMBauDoku.InsertUpdateMaengel(BLL.FMBauDoku.DataSource, row, DRARALIOSecurityProvider.CurrentUser.ID, False)
                BLL.FMBauDoku.ProcessMangelForAuftrag(BLL.FMBauDoku.DataSource, row, DRARALIOSecurityProvider.CurrentUser.ID, -1)

                Dim deletePlanObj As Boolean = False
                Try
                    ' Example: STATUS going from OffenAktuell to Geloescht while ShowDeleted is
                    ' off sets deletePlanObj, and RefreshPlan removes the icon. For an added row,
                    ' the Original read throws and deletePlanObj stays False.
                    If Not ShowDeleted AndAlso
                            row("STATUS", DataRowVersion.Current) <> row("STATUS", DataRowVersion.Original) AndAlso
                            row("STATUS", DataRowVersion.Current) = BLL.FMBauDoku.MangelStatus.Geloescht Then
                        deletePlanObj = True
                    End If
                Catch ex As Exception
                End Try

                row.AcceptChanges()
                LoadFilterLiegenschaft()

                RefreshPlan(row, True, deletePlanObj)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(MaengelViewModel), "Fehler beim Speichern des Mangels!", ex)
        Finally
            ' Runs even after an error, so the table is left without pending changes and the next
            ' edit is compared against the accepted values.
            Maengel.Table.AcceptChanges()
            m_RejectEvents = False
        End Try
    End Sub

    ''' <summary>
    ''' Copies the data of every row in the given view into its plan icon without redrawing, then
    ''' redraws the plan once. Errors are swallowed.
    ''' </summary>
    Private Sub RefreshPlan(maengel As DataView)
        Try
            For Each dv As DataRowView In maengel
                RefreshPlan(dv.Row, False, False)
            Next

            PlugInManager.Instance.RefreshDWFView()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Finds the first BAUDOKU_MANGEL script icon whose HID equals the row's MANGEL_UID, ignoring
    ''' case, and copies into the icon's tag row every column whose name also exists in the tag
    ''' table. With delete the icon is removed from the drawing, and with refresh the plan is
    ''' redrawn. Errors are swallowed, and a drawing without a matching icon is left unchanged.
    ''' </summary>
    Private Sub RefreshPlan(mangelrow As DataRow, Optional refresh As Boolean = True, Optional delete As Boolean = False)
        Try
            For Each myGraphObject As ISHGBase In XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects
                If myGraphObject.GraphObjectType = TORTERIO2DEngine.GraphObjectType.TORTERIOScriptIcon Then
                    Dim scriptIcon As ISHGScriptIcon = DirectCast(myGraphObject, ISHGScriptIcon)
                    If scriptIcon.ScriptName = "BAUDOKU_MANGEL" Then
                        If scriptIcon.HID.ToLower() = mangelrow!MANGEL_UID.ToString().ToLower() Then
                            Dim data As MangelScriptIconHandler.TagDataMangelScript = DirectCast(scriptIcon.Tag, MangelScriptIconHandler.TagDataMangelScript)
                            For Each tColumn As DataColumn In mangelrow.Table.Columns
                                If data.Row.Table.Columns.Contains(tColumn.ColumnName) Then
                                    data.Row(tColumn.ColumnName) = mangelrow(tColumn.ColumnName)
                                End If
                            Next
                            If delete Then
                                XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.Remove(myGraphObject.GetKey())
                            End If
                            ' Leaving the loop right after the match also means the collection is
                            ' not enumerated any further after Remove.
                            Exit For
                        End If
                    End If
                End If
            Next

            If refresh Then PlugInManager.Instance.RefreshDWFView()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Overload for view rows: Nothing, for example no selection, gives False.
    ''' </summary>
    Private Function OnCanDeleteRow(row As DataRowView) As Boolean
        If row IsNot Nothing Then
            Return OnCanDeleteRow(row.Row)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Deleting needs write rights and no Auftragsnummer on the row, plus one of: GroupLevel at
    ''' most 500, being the creator (CRUID), or being project admin of the row's ProjektNr. Example:
    ''' a GroupLevel 600 user who is neither creator nor admin gets False; the same user as creator
    ''' gets True.
    ''' </summary>
    Private Function OnCanDeleteRow(row As DataRow) As Boolean
        'Gruppenzugriff hat geklappt; Schreibchecks folgen
        If m_SecPolicy.AllowWrite Then
            If row IsNot Nothing Then

                If IsDBNull(row("Auftragsnummer")) Then
                    'Es besteht die Möglichkeit, zu löschen
                    'Sonst darf nur der löschen, der ihn auch erstellt hat, oder der Projektadministrator

                    If m_SecPolicy.GroupLevel <= 500 OrElse
                    row("CRUID") = DRARALIOSecurityProvider.CurrentUser.ID OrElse
                    FMBauDoku.IsProjektAdmin(FMBauDoku.DataSource, row("ProjektNr").ToString, DRARALIOSecurityProvider.CurrentUser.PNR) Then
                        Return True
                    End If
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Fügt dem markierten Mangel ein Dokument hinzu
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AddDocument()

        ' Opens the document dialog for the selected defect and afterwards reports each new
        ' document. Documents are keyed by MANGEL_UID. With an RKV_ID of at least six characters,
        ' a second key is attached: the first six characters, "_" and MANGEL_UID, for example
        ' "100200_<uid>". The report image search uses the same second key.
        If m_SelectedMangel IsNot Nothing Then
            Dim key As String = m_SelectedMangel("MANGEL_UID").ToString

            Dim doc As BLL.DRARALIO.FDoc = New BLL.DRARALIO.FDoc(FMBauDoku.DataSource, PlugInLib.PlugInManager.Instance, DocCatId, DocWordId, key, True)

            If Not IsDBNull(m_SelectedMangel("RKV_ID")) AndAlso m_SelectedMangel("RKV_ID") <> String.Empty AndAlso m_SelectedMangel("RKV_ID").ToString.Length >= 6 Then
                doc.ZusaetzlicheRkvIds.Add(m_SelectedMangel("RKV_ID").ToString.Substring(0, 6) & "_" & m_SelectedMangel("MANGEL_UID").ToString)
            End If

            doc.DocAssignType = BLL.Documents.DocumentAssignType.Mangel
            doc.DocAssignPrimaryKey = key

            ' The document list is read before and after the modal dialog, and DOCIDs present only
            ' afterwards count as added. For example, before {5, 7} and after {5, 7, 9} sends
            ' PmEventMangelDocAdded only for 9. A DOCID that appears twice in the second list is
            ' sent once.
            Using docActual As DataTable = FMDocuments.GetAlleDokumente(FMBauDoku.DataSource,
                                                        PlugInLib.PlugInManager.Instance.SecurityProvider,
                                                        key,
                                                        DocCatId,
                                                        DocWordId)

                doc.ShowDialog()

                Using docAfterwards As DataTable = FMDocuments.GetAlleDokumente(FMBauDoku.DataSource,
                                                        PlugInLib.PlugInManager.Instance.SecurityProvider,
                                                        key,
                                                        DocCatId,
                                                        DocWordId)

                    'Die before und afterwards Tabellen vergleichen, um zu sehen, ob Dokumente hinzugefügt worden sind
                    Dim listBefore As List(Of Integer) = New List(Of Integer)
                    Dim listAfter As List(Of Integer) = New List(Of Integer)

                    If docActual IsNot Nothing AndAlso docActual.Rows.Count > 0 Then
                        For Each row In docActual.Rows
                            listBefore.Add(CInt(row("DOCID")))
                        Next
                    End If

                    If docAfterwards IsNot Nothing AndAlso docAfterwards.Rows.Count > 0 Then
                        For Each row In docAfterwards.Rows
                            If Not listBefore.Contains(CInt(row("DOCID"))) AndAlso Not listAfter.Contains(CInt(row("DOCID"))) Then
                                listAfter.Add(CInt(row("DOCID")))
                            End If
                        Next
                    End If

                    If listAfter IsNot Nothing AndAlso listAfter.Count > 0 Then
                        For Each docid As Integer In listAfter
                            FMBauDoku.PmEventMangelDocAdded(FMBauDoku.DataSource, m_SelectedMangel("MANGEL_UID").ToString, DRARALIOSecurityProvider.CurrentUser.ID, docid)
                        Next
                    End If


                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Creates or moves the defect's position in a 360° photo. posUid is ByRef: when it is
    ''' Guid.Empty, a new Guid is generated, the position is inserted under it and the caller gets
    ''' the new id back; otherwise the existing position is updated. Returns True only when the
    ''' insert or update ran without error. An empty rkvID, or Nothing (which VB compares equal to
    ''' an empty string), shows a message and returns False.
    ''' </summary>
    Public Function SavePositionIn360Foto(ByRef posUid As Guid, mangelUid As Guid, rkvID As String, x As Double, y As Double, fileName As String, filePath As String, Optional z As Double = 0.0, Optional zRel As Double = 0.0, Optional docId As Integer = -1) As Boolean
        Dim erg As Boolean = False
        Try
            If rkvID <> String.Empty Then
                If posUid = Guid.Empty Then
                    posUid = Guid.NewGuid()

                    FMBauDoku.MangelPosition.InsertPosition(FMBauDoku.DataSource, mangelUid, XMLDocument.XMLDoc.CurrentXMLDoc.DWGPath, XMLDocument.XMLDoc.CurrentXMLDoc.XMLPath, x, y, zRel, "GG", docId, fileName, filePath, rkvID, z, True)
                    erg = True
                Else
                    FMBauDoku.MangelPosition.UpdatePosition(FMBauDoku.DataSource, posUid, x, y, zRel, "GG", z, True)
                    erg = True
                End If

                ' Refreshes the drawing references so the new or moved position appears in their
                ' list.
                DrawingRefViewModel.UpdateRefs()
            Else
                MsgBox("Der gewählte Standpunkt hat leider keine gültige RKV-Id.",
                       MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(MaengelViewModel), "Fehler beim Positionieren im 360° Foto!", ex)
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Deletes a position and refreshes the references. It returns True even when the delete
    ''' failed; the error is only logged.
    ''' </summary>
    Public Function DeletePositionIn360Foto(posUid As Guid) As Boolean
        Try
            FMBauDoku.MangelPosition.DeletePosition(FMBauDoku.DataSource, posUid)

            DrawingRefViewModel.UpdateRefs()
        Catch ex As Exception
            LogHandler.ShowError(GetType(MaengelViewModel), "Fehler beim Löschen der Position im 360° Foto!", ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Selects a defect picked elsewhere, together with one of its positions. SelectPosUid is
    ''' set first, so it is already in place when the SelectedMangel setter passes the new row
    ''' on to DrawingRefViewModel. If the defect is already selected, only the position is
    ''' switched. If the defect is not found in the view, the text, status, property, project and
    ''' type filters are widened, the object filter following the property, and the search is
    ''' repeated.
    ''' </summary>
    Public Function SelectMangel(mangelUid As Guid, posUid As Guid) As Boolean
        Dim ret As Boolean = False

        If DrawingRefViewModel IsNot Nothing Then
            DrawingRefViewModel.SelectPosUid = posUid
        End If

        If SelectedMangel IsNot Nothing Then
            If CType(SelectedMangel("MANGEL_UID"), Guid) = mangelUid Then
                ret = True
                SelectPosition(posUid)
                Return ret
            End If
        End If

        If Maengel IsNot Nothing Then
            ' Searches only the rows of the view. objects is evaluated lazily, so Count and
            ' objects(0) each run the search again.
            Dim objects As IEnumerable(Of Object) = Maengel.Cast(Of Object).Where(Function(tMangel As Object) CType(tMangel("MANGEL_UID"), Guid) = mangelUid).Select(Of Object)(Function(tMangel As Object) tMangel)

            If objects IsNot Nothing AndAlso objects.Count > 0 Then
                SelectedMangel = objects(0)
                ret = True
            Else
                ' Each selection setter below calls FilterMaengel. The MaengelFilter that remains
                ' is therefore rebuilt from the status value and the first rows of the lists, not
                ' left empty as set here.
                MaengelFilter = String.Empty
                FilterText = String.Empty
                SelectedStatusFilterID = BLL.FMBauDoku.MangelStatus.Undefined
                SelectedFilterLiegenschaft = FilterLiegenschaft(0)
                SelectedFilterProjekt = FilterProjekts(0)
                SelectedFilterArt = FilterArts(0)

                ' The same search runs again on the view after the filters were reset; if the row
                ' is still not found, the selection stays unchanged and False is returned.
                objects = Maengel.Cast(Of Object).Where(Function(tMangel As Object) CType(tMangel("MANGEL_UID"), Guid) = mangelUid).Select(Of Object)(Function(tMangel As Object) tMangel)
                If objects IsNot Nothing AndAlso objects.Count > 0 Then
                    SelectedMangel = objects(0)
                    ret = True
                End If
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Selects the drawing reference with the given POS_UID in DrawingRefViewModel. Returns True
    ''' when it was already selected or was found, and False when DrawingRefViewModel or its list is
    ''' Nothing or no reference matches.
    ''' </summary>
    Private Function SelectPosition(posUid As Guid) As Boolean
        Dim ret As Boolean = False

        If DrawingRefViewModel IsNot Nothing Then
            If DrawingRefViewModel.SelectedDrawingRef IsNot Nothing Then
                If CType(DrawingRefViewModel.SelectedDrawingRef("POS_UID"), Guid) = posUid Then
                    ret = True
                    Return ret
                End If
            End If

            If DrawingRefViewModel.DrawingRefs IsNot Nothing Then
                Dim objects As IEnumerable(Of Object) = DrawingRefViewModel.DrawingRefs.Cast(Of Object).Where(Function(tDrawRef As Object) CType(tDrawRef("POS_UID"), Guid) = posUid).Select(Of Object)(Function(tDrawRef As Object) tDrawRef)

                If objects IsNot Nothing AndAlso objects.Count > 0 Then
                    DrawingRefViewModel.SelectedDrawingRef = objects(0)
                    ret = True
                End If
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Gibt die Daten für die Projekte des angemeldete User zurück. Gibt es eine Liegenschafts-Id, dann werden auch nur die Projekte zurückgegeben,
    ''' die diese Liegenschafts-Id als Kriterium haben, sonst alle.
    ''' </summary>
    ''' <returns>DataTable mit Projekten</returns>
    ''' <remarks></remarks> 
    Public Shared Function GetProjektsForUser(secpolicy As DRARALIOSecurityPolicy, Optional liegId As String = Nothing) As DataTable
        ' Only Projektnr, Projektname and ProjektDisplay are returned. An empty or missing
        ' table comes back as loaded, with all its columns. From GroupLevel 600 a project
        ' stays only when the user's PNR equals veranw_pnr or is a whole entry of the ";"-ended
        ' lists Projektleiter or Beteiligte. Beteiligte "17;42;" matches PNR 42, "17;142;" does not.
        Dim tProjekts As DataTable = FMBauDoku.GetProjectNrs(FMBauDoku.DataSource, liegId)
        If tProjekts IsNot Nothing AndAlso tProjekts.Rows.Count > 0 Then
            'Wenn die Gruppenstufe kleiner 5 ist, dann darf der/die BenutzerIn nur in seineN Projekten
            'sehen. Es gibt also eine Liste der Projekte
            If secpolicy.GroupLevel > 100 Then
                Dim foundRow As ArrayList = New ArrayList
                ' First pass, from GroupLevel above 100: every project whose RKV_ID gives no
                ' Projektmanagement read right is collected and removed after the loop, not during
                ' it.
                For Each tRow As Object In tProjekts.Rows
                    'Es darf nur gefiltert werden, wenn er Leserechte auf ein Projekt hat.
                    'Wenn nicht, dann kann er diese auch nicht im Filter auswählen
                    'Wenn er kein Leserecht auf das Projekt hat, dann Zeile später aus Liste löschen
                    If Not DRARALIOSecurityProvider.GetInheritedSecPolicyProjectDependend("Projektmanagement", tRow("RKV_ID").ToString).AllowRead Then
                        foundRow.Add(tRow)
                    End If
                Next

                If foundRow.Count > 0 Then
                    ' Nicht zutreffende Aufträge aus Liste entfernen
                    For Each tRow As DataRow In foundRow
                        tProjekts.Rows.Remove(tRow)
                    Next
                End If

                foundRow = New ArrayList
                'Sonst sieht er nur seine Projekte.
                If secpolicy.GroupLevel >= 600 Then
                    Dim tRows As EnumerableRowCollection(Of DataRow) = tProjekts.AsEnumerable.Select(Of DataRow)(Function(tProjekt As DataRow) tProjekt).Where(
                            Function(tProjekt As DataRow)
                                Return (Not tProjekt("veranw_pnr").ToString = DRARALIOSecurityProvider.CurrentUser.PNR AndAlso
                                        Not (";" & tProjekt("Projektleiter").ToString) Like ("*;" & DRARALIOSecurityProvider.CurrentUser.PNR & ";*") AndAlso
                                        Not (";" & tProjekt("Beteiligte").ToString) Like ("*;" & DRARALIOSecurityProvider.CurrentUser.PNR & ";*"))
                            End Function)
                    If tRows IsNot Nothing AndAlso tRows.Count > 0 Then
                        foundRow.AddRange(tRows.ToArray)
                    End If
                End If

                If foundRow.Count > 0 Then
                    ' Nicht zutreffende Aufträge aus Liste entfernen
                    For Each tRow As DataRow In foundRow
                        tProjekts.Rows.Remove(tRow)
                    Next
                End If

                tProjekts.AcceptChanges()
            End If

            'Die Spalten ausfiltern, die nicht benötigt werden
            tProjekts = tProjekts.DefaultView.ToTable(tProjekts.TableName, False, {"Projektnr", "Projektname", "ProjektDisplay"})
        End If

        Return tProjekts
    End Function

    ''' <summary>
    ''' Creates a row with the defaults of a new defect: status OffenAktuell, SCHADEN False, a title
    ''' with the creation time, CRUID and CHUID set to the current user, and MASSNAHME_VERANLDT set
    ''' to now. The row is not added to the table here; adding it is what triggers the save through
    ''' OnMangelRowChanged.
    ''' </summary>
    Private Function GetDefaultNewMangel() As DataRow
        Dim r As DataRow = Maengel.Table.NewRow
        r("STATUS") = BLL.FMBauDoku.MangelStatus.OffenAktuell
        r("SCHADEN") = False
        r("MANGEL_TEXT") = "neuer Mangel " & Now.ToString("yyyy.MM.dd HH:mm")
        r("CRUID") = DRARALIOSecurityProvider.CurrentUser.ID
        r("CHUID") = DRARALIOSecurityProvider.CurrentUser.ID
        r("MASSNAHME_VERANLDT") = Now
        Return r
    End Function

    ''' <summary>
    ''' From GroupLevel 600, a new defect must get a project. The user picks one from the projects
    ''' of the property given by the first six characters of rkvID, for example 100200 for
    ''' 100200-010-003. Returns False when there are none, the dialog is cancelled or an empty
    ''' number comes back. Below 600 it returns True and leaves ProjektNr unset. rkvID needs at
    ''' least six characters; otherwise Substring throws to the caller's handler.
    ''' </summary>
    Private Function NewMangelProjektNr(ByRef row As DataRow, rkvID As String) As Boolean
        Dim proceed As Boolean = True
        'Die Projketnr muss gesetzt werden
        If m_SecPolicy.GroupLevel >= 600 Then
            'Es muss die Projektnr angegeben werden
            Dim projekte As DataTable = GetProjektsForUser(m_SecPolicy, rkvID.Substring(0, 6))
            Dim projektnr As String = Nothing
            If projekte IsNot Nothing AndAlso projekte.Rows.Count > 0 Then

                Dim dlg As dProjektSelection = New dProjektSelection(projekte.DefaultView)
                If dlg.ShowDialog = True Then
                    projektnr = dlg.SelectedProjekNr
                    If projektnr = String.Empty Then
                        proceed = False
                    End If
                    ' The number is written even when it is empty; proceed is then False and the
                    ' caller does not add the row.
                    row("ProjektNr") = projektnr
                Else
                    proceed = False
                End If

            Else
                MsgBox("Sie besitzen keine Projekte in dieser Liegenschaft!", MsgBoxStyle.Exclamation, "Mangel hinzufüge...")
                proceed = False
            End If
        End If

        Return proceed
    End Function

    ''' <summary>
    ''' Finds the DataRowView wrapping the given row in Maengel and selects it. If the current
    ''' filter hides the row, SelectedMangel becomes Nothing; BringCurrentMangelToView is raised in
    ''' either case.
    ''' </summary>
    Private Sub SetSelectedMangel(newRow As DataRow)
        Dim tMangel As DataRowView = Nothing
        For Each tRow As DataRowView In Maengel
            If tRow.Row Is newRow Then
                tMangel = tRow
                Exit For
            End If
        Next

        SelectedMangel = tMangel
        ScrollToSelectedMangel()
    End Sub

    ''' <summary>
    ''' Raised by SetSelectedMangel and ScrollToSelectedMangel with the current selection, which may
    ''' be Nothing.
    ''' </summary>
    Public Event BringCurrentMangelToView(mangel As DataRowView)
    Public Sub ScrollToSelectedMangel()
        RaiseEvent BringCurrentMangelToView(SelectedMangel)
    End Sub

    ''' <summary>
    ''' Creates a defect from a plan click once CommandQuickAdd has set m_AddingNew. Only a
    ''' left-button Click uses up the flag; other mouse events leave it set. The room under the
    ''' click gives the RKV_ID, and the defect is added, selected, given a position at that point
    ''' and shown as an icon.
    ''' </summary>
    Public Sub MouseAction(sender As Object, e As TORTERIO2DEngine.TORTERIODocuments.EngineMouseEventArgs)

        If m_AddingNew Then
            If e.Button = System.Windows.Forms.MouseButtons.Left Then
                If e.Action = TORTERIO2DEngine.TORTERIODocuments.EngineMouseEventArgs.MouseAction.Click Then
                    Try
                        ' The click point is transformed into drawing coordinates, including the
                        ' plan rotation. The room lookup and the stored position both use this
                        ' transformed point.
                        Dim punkt As TORTERIOPoint = XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.TransformPointCAD_WithRotation(New PointF(e.X, e.Y))

                        Dim mangel As DataRow = GetDefaultNewMangel()

                        'RKVId bestimmen.
                        Dim rkvId As String = Baudokumentation.Core.Base.GetRoomRkvIdByPoint(New BLL.Doku360Info, punkt, Nothing, True, True, True, True)
                        If rkvId <> String.Empty Then
                            If NewMangelProjektNr(mangel, rkvId) Then
                                mangel("RKV_ID") = rkvId
                                ' Adding the row raises RowChanged with state Added, so
                                ' OnMangelRowChanged saves it through OnSave before the position
                                ' below is inserted for its MANGEL_UID.
                                Maengel.Table.Rows.Add(mangel)
                                SetSelectedMangel(mangel)

                                'Position anlegen
                                FMBauDoku.MangelPosition.InsertPosition(FMBauDoku.DataSource, CType(mangel("MANGEL_UID"), Guid), XMLDocument.XMLDoc.CurrentXMLDoc.DWGPath, XMLDocument.XMLDoc.CurrentXMLDoc.XMLPath, punkt.X, punkt.Y, punkt.Z, "GG", 0, "", "", "", 0.0, False)
                                ' OnXmlDocChanged makes the icon handler rebuild its icons for the
                                ' current drawing, so the new position appears as an icon.
                                Dim handler As TORTERIO2DEngine.TORTERIOGraphObjects.ISHGScriptIconHandlerBase = TORTERIO2DEngine.TORTERIOGraphObjects.ISHGScriptIconManager.GetHandler("BAUDOKU_MANGEL")
                                If handler IsNot Nothing AndAlso TypeOf (handler) Is MangelScriptIconHandler Then
                                    CType(handler, MangelScriptIconHandler).OnXmlDocChanged(XMLDocument.XMLDoc.CurrentXMLDoc, FMBauDoku.DataSource, Nothing, New Doku360Info)
                                End If

                            End If
                        Else
                            MsgBox("Es wurde keine gültige RKVID angegeben!", MsgBoxStyle.Exclamation, "Mangel...")
                        End If

                    Catch ex As Exception
                        LogHandler.ShowError(GetType(MaengelViewModel), "Fehler beim Erstellen des Mangels!", ex)
                    Finally
                        m_AddingNew = False
                    End Try

                End If
            End If
        End If
    End Sub

#Region "Commands"
    Private m_CommandRefresh As New DelegateCommand(Of Object)(AddressOf OnRefresh, AddressOf OnCanRefresh)
    Public ReadOnly Property CommandRefresh As DelegateCommand(Of Object)
        Get
            Return m_CommandRefresh
        End Get
    End Property
    ''' <summary>
    ''' Reloads all data, then writes the reloaded rows into the plan icons and redraws the plan
    ''' once.
    ''' </summary>
    Private Sub OnRefresh(ByVal param As Object)
        LoadData()
        RefreshPlan(Maengel)
    End Sub

    Private Function OnCanRefresh(ByVal param As Object) As Boolean
        Return True
    End Function

    Private m_CommandAdd As New DelegateCommand(Of Object)(AddressOf OnAddMangel, AddressOf OnCanAddMangel)
    Public ReadOnly Property CommandAdd As DelegateCommand(Of Object)
        Get
            Return m_CommandAdd
        End Get
    End Property
    ''' <summary>
    ''' Adds a defect from the toolbar. A selected plan object with GewerkID 1001 and a ZU_RAUM_ID
    ''' theme value proposes that room as location. The location dialog must then return a non-empty
    ''' RKV_ID, and NewMangelProjektNr may ask for a project. Only then is the row added, and so
    ''' saved through OnMangelRowChanged, and selected.
    ''' </summary>
    Private Sub OnAddMangel(ByVal param As Object)
        Try
            Dim mangel As DataRow = GetDefaultNewMangel()
            Dim rkvId As String = String.Empty

            'WENN NEUER MANGEL AUS MAUS --> Standortvorschlag
            If XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects.Count > 0 Then
                ' Only the first selected object with GewerkID 1001 is looked at.
                Dim doors As IEnumerable(Of ISHGBase) = XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects.Cast(Of Object).Select(Of ISHGBase)(Function(base As Object) CType(base, ISHGBase)).Select(Of ISHGBase)(Function(base As ISHGBase) base).Where(
                        Function(base As ISHGBase) base.GewerkID = 1001)
                If doors.Count > 0 Then
                    Dim myObject As ISHGBase = doors(0)
                    If myObject IsNot Nothing AndAlso myObject.AttachedObjects IsNot Nothing AndAlso TypeOf myObject.AttachedObjects Is TORTERIOGraphNode Then
                        Dim theme As TORTERIOTypeDescriptor = CType(myObject.AttachedObjects, TORTERIOGraphNode).ThemeFieldValues
                        If theme IsNot Nothing AndAlso theme("ZU_RAUM_ID") IsNot Nothing AndAlso Not IsDBNull(theme("ZU_RAUM_ID")) Then
                            'Gerade ausgewähltes Objekt ist eine Tür und als Standort soll die RKVID einträgt werden
                            rkvId = theme("ZU_RAUM_ID").ToString
                        End If
                    End If
                End If
            End If

            Dim rkvDialog As BLL.StandortSelector = New BLL.StandortSelector(BLL.FMBauDoku.DataSource, rkvId, True)
            rkvDialog.ShowDialog()
            Dim nonModalResult As Nullable(Of Boolean) = rkvDialog.NonModualDialogResult
            ' The two checks together continue only when the dialog result is True and the
            ' dialog's text is not empty. A result of Nothing passes the outer test but fails the
            ' HasValue test inside; False leaves at once.
            If Not nonModalResult.HasValue OrElse nonModalResult.Value = True Then
                If rkvDialog.ToString <> String.Empty AndAlso nonModalResult.HasValue Then
                    rkvId = rkvDialog.ToString
                    mangel("RKV_ID") = rkvId
                Else
                    Exit Sub
                End If
            Else
                Exit Sub
            End If


            'Die Projketnr muss gesetzt werden
            If NewMangelProjektNr(mangel, rkvId) Then
                ' Adding raises RowChanged with state Added, and OnMangelRowChanged passes the row
                ' to OnSave, so the defect is stored before it is selected.
                Maengel.Table.Rows.Add(mangel)
                SetSelectedMangel(mangel)
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(MaengelViewModel), "Fehler beim Erstellen des Mangels!", ex)
        End Try
    End Sub

    Private Function OnCanAddMangel(ByVal param As Object) As Boolean
        Return m_SecPolicy.AllowWrite
    End Function

    Private m_CommandDelete As New DelegateCommand(Of Object)(AddressOf OnDelete, AddressOf OnCanDelete)
    Public ReadOnly Property CommandDelete As DelegateCommand(Of Object)
        Get
            Return m_CommandDelete
        End Get
    End Property
    ''' <summary>
    ''' Deleting is a status change, not a row removal. Setting Status to Geloescht reaches
    ''' OnMangelRowChanged through the table's RowChanged event; that handler checks OnCanDeleteRow
    ''' and then saves or reverts, and OnSave removes the plan icon while ShowDeleted is off. Only a
    ''' DataRowView param is handled.
    ''' </summary>
    Private Sub OnDelete(ByVal param As Object)
        Try
            If param IsNot Nothing AndAlso TypeOf (param) Is DataRowView Then
                If MsgBox("Wollen Sie diesen Mangel wirklich löschen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Mangel löschen...") = MsgBoxResult.Yes Then
                    'Status setzen, der Rest geht dann automatisch
                    CType(param, DataRowView)("Status") = BLL.FMBauDoku.MangelStatus.Geloescht
                End If
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(MaengelViewModel), "Fehler beim Löschen des Mangels!", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks SelectedMangel, not param. The SelectedMangel setter asks for this again on each
    ''' selection change.
    ''' </summary>
    Private Function OnCanDelete(ByVal param As Object) As Boolean
        Return OnCanDeleteRow(SelectedMangel)
    End Function

    Private m_CommandImages As New DelegateCommand(Of Object)(AddressOf OnImages, AddressOf OnCanImages)
    Public ReadOnly Property CommandImages As DelegateCommand(Of Object)
        Get
            Return m_CommandImages
        End Get
    End Property
    Private Sub OnImages(ByVal param As Object)

    End Sub

    Private Function OnCanImages(ByVal param As Object) As Boolean
        Return SelectedMangel IsNot Nothing
    End Function

    Private m_CommandImagesWithCamera As New DelegateCommand(Of Object)(AddressOf OnImagesWithCamera, AddressOf OnCanImagesWithCamera)
    Public ReadOnly Property CommandImagesWithCamera As DelegateCommand(Of Object)
        Get
            Return m_CommandImagesWithCamera
        End Get
    End Property
    Private Sub OnImagesWithCamera(ByVal param As Object)

    End Sub

    Private Function OnCanImagesWithCamera(ByVal param As Object) As Boolean
        Return SelectedMangel IsNot Nothing
    End Function

    Private m_CommandDocument As New DelegateCommand(Of Object)(AddressOf OnDocument, AddressOf OnCanDocument)
    Public ReadOnly Property CommandDocument As DelegateCommand(Of Object)
        Get
            Return m_CommandDocument
        End Get
    End Property
    Private Sub OnDocument(ByVal param As Object)
        AddDocument()
    End Sub

    Private Function OnCanDocument(ByVal param As Object) As Boolean
        ' Document and photo commands both need write rights and a selected defect.
        Return m_SecPolicy.AllowWrite AndAlso m_SelectedMangel IsNot Nothing
    End Function

    Private m_CommandReports As New DelegateCommand(Of Object)(AddressOf OnReports, AddressOf OnCanReports)
    Public ReadOnly Property CommandReports As DelegateCommand(Of Object)
        Get
            Return m_CommandReports
        End Get
    End Property
    Private Sub OnReports(ByVal param As Object)
        Reports()
    End Sub

    Private Function OnCanReports(ByVal param As Object) As Boolean
        Return m_SecPolicy.AllowRead
    End Function

    Private m_CommandTakeFoto As New DelegateCommand(Of Object)(AddressOf OnTakeFoto, AddressOf OnCanTakeFoto)
    Public ReadOnly Property CommandTakeFoto As DelegateCommand(Of Object)
        Get
            Return m_CommandTakeFoto
        End Get
    End Property

    ''' <summary>
    ''' Takes a photo with the camera dialog and stores it as a JPEG document of the selected
    ''' defect, keyed by MANGEL_UID with DocCatId and DocWordId and named Foto_ plus a timestamp.
    ''' Before the image is encoded, a timestamp property item is written into the bitmap.
    ''' </summary>
    Private Sub OnTakeFoto(ByVal param As Object)
        If m_SelectedMangel IsNot Nothing Then
            Dim fc As FCamera = New FCamera

            If fc.ShowDialog() = Windows.Forms.DialogResult.OK Then

                Try
                    Dim key As String = m_SelectedMangel("MANGEL_UID").ToString

                    If key <> String.Empty Then

                        'Aus einem Fake-Bild die Eigenschaft holen, damit die Daten-Feld-Eigeschaften schon gesetzt sind
                        Dim myPropertyItem As System.Drawing.Imaging.PropertyItem = My.Resources.FakeImage.PropertyItems(0)
                        ' PropertyItem has no public constructor, so the first item of a resource
                        ' image is reused and given id 306 and a new value.
                        myPropertyItem.Id = 306
                        Dim imageTime As String = Now.ToString("yyyy:MM:dd HH:mm:ss")
                        Dim timeByte As Byte() = New System.Text.ASCIIEncoding().GetBytes(imageTime.ToCharArray())
                        ' ReDim Preserve to upper bound 19 gives 20 bytes: the 19 ASCII characters
                        ' of "yyyy:MM:dd HH:mm:ss" plus one trailing zero byte.
                        ReDim Preserve timeByte(19)
                        myPropertyItem.Value = timeByte
                        'Property setzen
                        Dim img As System.Drawing.Bitmap = CType(fc.Camera.Photo, System.Drawing.Bitmap)
                        img.SetPropertyItem(myPropertyItem)

                        'Neues Dokument mit dem Bild der Kamera befüllen
                        Dim doc As BLL.Documents.Document = New BLL.Documents.Document()
                        Using ms As New IO.MemoryStream()
                            ' The bitmap is encoded as JPEG into memory, and those bytes become
                            ' the document data.
                            img.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
                            doc.SetNewDocumentData(ms.ToArray(), True)
                        End Using
                        doc.Name = "Foto_" & Now.ToString("yyyy_MM_dd_HH_mm_ss")
                        doc.DataType = BLL.Documents.DocumentHelper.DocumentDataType.JpegImage
                        doc.SourceFile = "Foto_" & Now.ToString("yyyy_MM_dd_HH_mm_ss") & ".jpg"
                        doc.Bezeichnung = "Foto " & Now.ToString("yyyy.MM.dd:HH:mm:ss")
                        doc.Key = key
                        doc.KeyType = BLL.Documents.DocumentHelper.DocumentKeyType.MangelUid
                        doc.Category = DocCatId
                        doc.Word = DocWordId

                        'Document anlegen
                        BLL.Documents.DocumentHelper.AddDocument(doc, FMBauDoku.DataSource, PlugInLib.PlugInManager.Instance, PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                    Else
                        MsgBox("Für diesen Mangel wurde keine gültige RKV-ID (Standort) angegeben!", MsgBoxStyle.Exclamation, "Dokumente...")
                    End If

                Catch ex As Exception
                    LogHandler.ShowError(GetType(Webcam), "Fehler beim Speichern des Fotos!", ex)
                End Try
            End If
            ' The camera form is disposed whether the dialog was confirmed or not.
            fc.Dispose()
        Else
            MsgBox("Es wurde kein Mangel angegeben!", MsgBoxStyle.Exclamation, "Dokumente...")
        End If
    End Sub

    Private Function OnCanTakeFoto(ByVal param As Object) As Boolean
        Return m_SecPolicy.AllowWrite AndAlso m_SelectedMangel IsNot Nothing
    End Function

    Private m_CommandQuickAdd As New DelegateCommand(Of Object)(AddressOf OnQuickAdd, AddressOf OnCanQuickAdd)
    Public ReadOnly Property CommandQuickAdd As DelegateCommand(Of Object)
        Get
            Return m_CommandQuickAdd
        End Get
    End Property
    ''' <summary>
    ''' Only sets m_AddingNew; the defect itself is created by the next left click that MouseAction
    ''' handles.
    ''' </summary>
    Private Sub OnQuickAdd(ByVal param As Object)
        m_AddingNew = True
    End Sub

    Private Function OnCanQuickAdd(ByVal param As Object) As Boolean
        Return m_SecPolicy.AllowWrite
    End Function

    Private m_CommandOpenAuftrag As New DelegateCommand(Of Object)(AddressOf OnOpenAuftrag, AddressOf OnCanOpenAuftrag)
    Public ReadOnly Property CommandOpenAuftrag As DelegateCommand(Of Object)
        Get
            Return m_CommandOpenAuftrag
        End Get
    End Property
    ''' <summary>
    ''' Only numeric, non-null values switch to the order module; errors are shown with the full
    ''' exception text.
    ''' </summary>
    Private Sub OnOpenAuftrag(ByVal param As Object)
        If param IsNot Nothing AndAlso Not IsDBNull(param) AndAlso IsNumeric(param) Then
            'Sprung ins AUftragsmodul
            Try
                PlugInLib.PlugInManager.PluginSwitch.SwitchPluginAuftragsverwaltung(CType(param, Integer))
            Catch ex As Exception
                MsgBox("Fehler beim Anzeigen des Auftrags!" & vbCrLf & ex.ToString, MsgBoxStyle.Exclamation, "Auftrag anzeigen...")
            End Try
        End If

    End Sub

    Private Function OnCanOpenAuftrag(ByVal param As Object) As Boolean
        Return True
    End Function

    Private m_CommandWriteBCF As New DelegateCommand(Of Object)(AddressOf OnWriteBCF, AddressOf OnCanWriteBCF)
    Public ReadOnly Property CommandWriteBCF As DelegateCommand(Of Object)
        Get
            Return m_CommandWriteBCF
        End Get
    End Property
    ''' <summary>
    ''' Exports the rows in SelectedMaengel as a BCF archive. For each defect it collects title,
    ''' coordinates, author, status, dates and comment. It writes plan snippet and overview images
    ''' and the defect's current documents into a working folder, then hands the list to
    ''' BCF_Writer.MangelPinBCFM. Plan image sizes come from the web config entry
    ''' Baudoku_ReportSettings, completed with defaults. Any error is shown in a message box.
    ''' </summary>
    Private Sub OnWriteBCF(ByVal param As Object)
        Try
            If SelectedMaengel?.Count > 0 Then
                Dim muids As List(Of String) = New List(Of String)
                SelectedMaengel.ForEach(Sub(tRow As DataRowView)
                                            muids.Add(tRow("MANGEL_UID").ToString)
                                        End Sub)
                ' Reloads the chosen defects by uid with the columns the export reads, such as
                ' Langtitel, X, Y, Z_REL, PLAN_ID, HOEHE_UEBER_0 and StatusText.
                Dim tMaengel As DataTable = BLL.FMBauDoku.SelectMaengelForBCF(BLL.FMBauDoku.DataSource, muids, False)

                If tMaengel?.Rows.Count > 0 Then
                    Dim fileDialog As System.Windows.Forms.SaveFileDialog = New Windows.Forms.SaveFileDialog
                    ' The dialog shows only *.bcfzip files, and DefaultExt supplies .bcfzip when a
                    ' name is typed without an extension.
                    fileDialog.Filter = "BCF | *.bcfzip"
                    fileDialog.DefaultExt = "bcfzip"
                    fileDialog.RestoreDirectory = True

                    If fileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        Dim bcfFile As String = fileDialog.FileName
                        ' A working folder named "document" beside the chosen file collects
                        ' plan images and documents. Once the archive is written, the folder is
                        ' deleted if the export created it, otherwise only the files it wrote.
                        Dim docfolder As String = IO.Path.Combine(String.Concat(IO.Path.GetDirectoryName(bcfFile), "\"), "document")
                        Dim listMangels As List(Of Topic) = New List(Of Topic)
                        Dim list As List(Of BCFMangel) = New List(Of BCFMangel)

                        Dim reportConfig As BLL.Baudoku.BaudokuReportParam = New BLL.Baudoku.BaudokuReportParam
                        Dim configString As String = BLL.FMWebLayer.GetWebConfigProperty(BLL.FMBauDoku.DataSource, "Baudoku_ReportSettings", Nothing)
                        ' An empty setting keeps the settings of a new BaudokuReportParam. A
                        ' Nothing result is replaced by new settings, and SetDefaultsFromWebConfig
                        ' completes the settings in either case.
                        If configString <> String.Empty Then
                            reportConfig.Settings = JsonConvert.DeserializeObject(Of BLL.Baudoku.BaudokuReportSettings)(configString)
                        End If
                        If reportConfig.Settings Is Nothing Then
                            reportConfig.Settings = New BLL.Baudoku.BaudokuReportSettings
                        End If
                        reportConfig.Settings.SetDefaultsFromWebConfig(BLL.FMBauDoku.DataSource)

                        Dim planstatus As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
                        ' Caches, per plan, the layer id, the view info and the first overview
                        ' render, so each plan is read and rendered once however many defects lie
                        ' on it.
                        Dim lastplans As Dictionary(Of Guid, Tuple(Of Guid, BLL.ViewInfo, Byte())) = New Dictionary(Of Guid, Tuple(Of Guid, BLL.ViewInfo, Byte()))
                        Dim ownDocfolder As Boolean = Not IO.Directory.Exists(docfolder)
                        If ownDocfolder Then
                            IO.Directory.CreateDirectory(docfolder)
                        End If

                        'Die Daten für die Mängel in eine Liste schreiben
                        Dim converterPNR As BLL.PNRNameConverter = New BLL.PNRNameConverter
                        Dim converterUID As BLL.UIDNameConverter = New BLL.UIDNameConverter
                        ' The fixed "." decimal separator makes Double.Parse read HOEHE_UEBER_0
                        ' the same way under every culture.
                        Dim nummerformat As System.Globalization.NumberFormatInfo = New System.Globalization.NumberFormatInfo
                        nummerformat.NumberDecimalSeparator = "."
                        For Each row As DataRow In tMaengel.Rows

                            Dim custom_Points As BCFMangel = New BCFMangel With {.RKVID = row("RKV_ID").ToString}
                            'Die Titel definieren
                            custom_Points.Titel = If(row("Langtitel").ToString <> String.Empty, row("Langtitel").ToString(), row("MANGEL_TEXT").ToString)
                            'X-, Y- u. Z_Rel-Werte definieren; ansonsten wird von BCFMangel = 0.0 übernummen
                            custom_Points.X = If(IsDBNull(row("X")), 0, row("X"))
                            custom_Points.Y = If(IsDBNull(row("Y")), 0, row("Y"))
                            custom_Points.Z_Rel = If(IsDBNull(row("Z_REL")), 0, row("Z_REL"))
                            custom_Points.Z = custom_Points.Z_Rel

                            ' The author is the name for the Auftraggeber PNR when one is set;
                            ' otherwise it is the creator's name from CRUID.
                            custom_Points.Autor = If(row("Auftraggeber").ToString <> String.Empty, converterPNR.Convert(row("Auftraggeber").ToString, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture), converterUID.Convert(row("CRUID").ToString, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture))

                            ' Status is the StatusText column of the BCF query, not the enum name
                            ' shown in the list.
                            custom_Points.Status = row("StatusText").ToString

                            '
                            'We can have multiple Links to different documents/Filepaths
                            '
                            custom_Points.Dokumente = New List(Of String)
                            custom_Points.CreationDate = CType(row("CRDAT"), Date?)
                            custom_Points.ModifiedDate = CType(row("CHDAT"), Date?)
                            custom_Points.ModifiedAuthor = CType(converterUID.Convert(row("CHUID").ToString, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture), String)
                            custom_Points.MangelText = row("KOMMENTAR").ToString

                            ' Z starts as Z_REL; a zero becomes 1.8, and a numeric HOEHE_UEBER_0
                            ' is added on top. Example: an empty Z_REL and HOEHE_UEBER_0 "12.5"
                            ' give 0, then 1.8, then 14.3.
                            If custom_Points.Z = 0.0 Then
                                custom_Points.Z = 1.8
                            End If

                            If IsNumeric(row("HOEHE_UEBER_0")) Then
                                custom_Points.Z += Double.Parse(CStr(row("HOEHE_UEBER_0")), nummerformat)
                            End If

                            ' Plan images are made only for defects with a PLAN_ID, and X and Y
                            ' are then converted with CDbl for the point passed to both image
                            ' calls.
                            If Not IsDBNull(row("PLAN_ID")) Then
                                Dim planId As Guid = CType(row("PLAN_ID"), Guid)
                                Dim deltaPoint = New TORTERIOGeometrics.TORTERIOPoint(CDbl(row("X")), CDbl(row("Y")))
                                'Plan schon in der Liste 'lastplans', die wir bereits gelesen haben?
                                If Not lastplans.ContainsKey(planId) Then
                                    'Plan noch nicht in der Liste 'lastplans' -> Den aktuellen Plan holen, um auf den läuft-Zeitstand zu gelangen
                                    Dim tPlanLayers As DataTable = BLL.FMWebPlan.SelectWebPlanLayerByPlanId(BLL.FMBauDoku.DataSource, planId)
                                    If tPlanLayers?.Rows.Count > 0 Then
                                        Dim layerId As Guid = CType(tPlanLayers.Rows(0)("layer_id"), Guid)
                                        Dim tPlanViewInfo As BLL.ViewInfo = BLL.FMWebPlan.GetViewInfo(BLL.FMBauDoku.DataSource, planId)
                                        ' The first overview call, with no base image and True,
                                        ' runs once per plan. Its second result is cached as the
                                        ' base image for every later defect on that plan.
                                        Dim result = BLL.FMWebPlan.GetPlanOverview(BLL.FMBauDoku.DataSource, planId, Nothing, reportConfig.Settings.PlanOverviewDepth, deltaPoint, reportConfig.Settings.PlanOverviewCadWidth, reportConfig.Settings.PlanOverviewCadHeight, reportConfig.Settings.PlanOverviewImgWidth, reportConfig.Settings.PlanOverviewImgHeight, layerId, tPlanViewInfo, Nothing, True)
                                        lastplans.Add(planId, New Tuple(Of Guid, BLL.ViewInfo, Byte())(layerId, tPlanViewInfo, CType(result.Item2, Byte())))
                                    End If
                                End If

                                ' Checked again because no cache entry is created when the plan
                                ' has no layers; such defects get no plan images.
                                If lastplans.ContainsKey(planId) Then
                                    Dim curLayer As Guid = lastplans(planId).Item1
                                    Dim curViewInfo As BLL.ViewInfo = lastplans(planId).Item2
                                    Dim overviewImage As Byte() = lastplans(planId).Item3
                                    Dim byteArray As Byte() = BLL.FMWebPlan.GetPlanImageFromPoint(BLL.FMBauDoku.DataSource, planId, Nothing, deltaPoint, reportConfig.Settings.PlanSnipCadWidth, reportConfig.Settings.PlanSnipCadHeight, reportConfig.Settings.PlanSnipImgWidth, reportConfig.Settings.PlanSnipImgHeight, reportConfig.Settings.DrawIconMarker, curLayer, curViewInfo)
                                    ' For each defect, the snippet around its point and an
                                    ' overview built on the cached base image are rendered. The
                                    ' overview's first result is what is written to disk.
                                    Dim result = BLL.FMWebPlan.GetPlanOverview(BLL.FMBauDoku.DataSource, planId, Nothing, reportConfig.Settings.PlanOverviewDepth, deltaPoint, reportConfig.Settings.PlanOverviewCadWidth, reportConfig.Settings.PlanOverviewCadHeight, reportConfig.Settings.PlanOverviewImgWidth, reportConfig.Settings.PlanOverviewImgHeight, curLayer, curViewInfo, overviewImage, False)

                                    ' Files are named after MANGEL_UID, for example
                                    ' <uid>_PlanAusschnitt.jpg, so defects on the same plan do not
                                    ' overwrite each other's images.
                                    Dim filenameImageSnip As String = IO.Path.Combine(docfolder, row("MANGEL_UID").ToString & "_PlanAusschnitt.jpg")
                                    Dim filenameImageOverview As String = IO.Path.Combine(docfolder, row("MANGEL_UID").ToString & "_PlanUebersicht.jpg")
                                    System.IO.File.WriteAllBytes(filenameImageSnip, byteArray)
                                    System.IO.File.WriteAllBytes(filenameImageOverview, result.Item1)
                                    custom_Points.Dokumente.Add(filenameImageSnip)
                                    custom_Points.Dokumente.Add(filenameImageOverview)
                                    custom_Points.Planauschnitt = filenameImageSnip
                                End If
                            End If

                            'Die Dokumente eintragen 
                            Dim SqlDocs As String = ""
                            ' Picks documents whose RKVID ends with the defect uid, which covers
                            ' both keys AddDocument uses: the plain uid and "100200_<uid>". A null
                            ' LaufzeitBis counts as tomorrow and so as still valid; documents
                            ' whose LaufzeitBis has passed are left out.
                            SqlDocs &= "Select doc.id,doc.crdat from ixDoc doc" & vbCrLf
                            SqlDocs &= "inner join T_DOC_EXT ext on ext.DocID = doc.ID" & vbCrLf
                            SqlDocs &= "where right(doc.RKVID,len(lower(@mangel_uid)))=lower(@mangel_uid) and isnull(LaufzeitBis,DATEADD(DAY, 1, GETDATE())) > GETDATE()" & vbCrLf

                            ' The uid goes in as the @mangel_uid parameter; the SQL text stays the
                            ' same for every defect.
                            Dim tDocs As DataTable = BLL.FMBauDoku.DataSource.RunQuery(SqlDocs, New System.Data.Common.DbParameter() {BLL.FMBauDoku.DataSource.GetNewParameter("@mangel_uid", row("mangel_uid"))})
                            If tDocs.Rows.Count > 0 Then
                                For Each docRow As DataRow In tDocs.Rows
                                    'Daten aus dem Dokument holen und in den Docpath als Datei speichern
                                    Dim document As BLL.Documents.Document = BLL.Documents.DocumentHelper.GetDocumentWeb(CInt(docRow("id")), BLL.FMBauDoku.DataSource, True)
                                    'The file extension is set with the DataType, so we have to correct this here
                                    If Not document.Ext.StartsWith(".") Then
                                        document.Ext = "." & document.Ext
                                    End If
                                    ' An extension without a dot gets one, so "jpg" becomes
                                    ' ".jpg". Each document is written under its id, for example
                                    ' 4711.jpg, and listed in Dokumente next to the plan images.
                                    Dim filenamePath As String = IO.Path.Combine(docfolder, document.Id & document.Ext)
                                    IO.File.WriteAllBytes(filenamePath, document.Data)
                                    custom_Points.Dokumente.Add(filenamePath)
                                Next
                            End If


                            list.Add(custom_Points)
                        Next

                        'Der eigentliche BCF-Export start in V2 hier 
                        BCF_Writer.MangelPinBCFM(bcfFile, list)

                        'Da die Dateien nun ins das BCF-File kopiert worden sind, kann er Tempordner wieder gelöscht werden.
                        Try
                            ' Errors during cleanup are swallowed, so a failing delete does not
                            ' turn a finished export into an error message.
                            If ownDocfolder Then
                                IO.Directory.Delete(docfolder, True)
                            Else
                                ' When the folder already existed, only the files listed in
                                ' Dokumente are deleted, and anything else in the folder is left
                                ' alone.
                                list.ForEach(Sub(tM As BCFMangel) tM.Dokumente.ForEach(AddressOf IO.File.Delete))
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Else
                MsgBox("Es wurde kein Mangel ausgewählt!",
                       MsgBoxStyle.Exclamation,
                       "BCF-Export")
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

    End Sub

    Private Function OnCanWriteBCF(ByVal param As Object) As Boolean
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Builds a quoted, comma-separated list of the MANGEL_UIDs in the filtered view; for example,
    ''' two rows give "'u1','u2'". An empty view, or Nothing, gives an empty string.
    ''' </summary>
    Private Function GetAllCurrentIds() As String
        Dim sb As New System.Text.StringBuilder()

        If Maengel?.Count > 0 Then
            For Each tRow As DataRowView In Maengel
                sb.Append("'" & tRow("MANGEL_UID").ToString & "',")
            Next
        End If

        Return sb.ToString.TrimEnd(",")
    End Function

    ''' <summary>
    ''' Open report windows keyed by their ID, so they can be tiled, minimised and restored
    ''' together. ReportFormClosing removes a window when it closes.
    ''' </summary>
    Dim m_ReportWindows As Dictionary(Of Guid, BLL.DRARALIO.FReports) = New Dictionary(Of Guid, BLL.DRARALIO.FReports)
    ''' <summary>
    ''' Name of the temp subfolder for the images of a defect report. It is emptied at the start of
    ''' each report run and deleted whenever a report window closes.
    ''' </summary>
    Private m_TmpFolderName As String = "RKVView_Mangel_Report_Temp"
    ''' <summary>
    ''' Opens a non-modal report window for the defect reports, wires its window and data events to
    ''' this class, and registers it in m_ReportWindows. Errors are swallowed.
    ''' </summary>
    Private Sub Reports()
        Try

            Dim sohlen As String() = {"000000-000-000"}
            Dim sInfoText As String = ""

            Dim sReportPath As String = PlugInLib.PlugInManager.ReportsPath

            Dim frmReports As BLL.DRARALIO.FReports = New BLL.DRARALIO.FReports(sReportPath, "BFD", sohlen, BLL.FMBauDoku.DataSource.Connection, sInfoText, DRARALIOSecurityProvider.CurrentUser.Name, BLL.DRARALIO.ReportWindowStyle.Filter, BLL.DRARALIO.EnumReportAusgabe.Vorschau)
            frmReports.Filter = BLL.DRARALIO.FReports.FilterScope.Maengel
            AddHandler frmReports.FormClosing, AddressOf ReportFormClosing

            AddHandler frmReports.ArrangeReportWindows, AddressOf ArrangeReportWindows
            AddHandler frmReports.MinimizeReportWindows, AddressOf MinimizeWindows
            AddHandler frmReports.RestoreReportWindows, AddressOf RestoreWindows
            AddHandler frmReports.UpdateReportDataSetEvent, AddressOf UpdateReportDataSet
            ' @muids limits the report to the defects currently visible in the filtered list.
            frmReports.SQLParameters.Add("@muids", GetAllCurrentIds())

            ' Registered before Show, so arranging, minimising and restoring include the window
            ' from the moment it is shown.
            m_ReportWindows.Add(frmReports.ID, frmReports)
            frmReports.StartPosition = Windows.Forms.FormStartPosition.CenterScreen
            frmReports.Show()

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Supplies report data when a report window asks for it. MaengelSarch fills a Word template
    ''' into a .docx in the user's documents folder. UniverseExcel writes an Excel report with
    ''' column captions taken from the display-name table. The defect reports "maengel" and
    ''' "maengel_einzelliste" get a copy of their data with display texts and extra rows for images.
    ''' Any other report is left untouched.
    ''' </summary>
    Private Sub UpdateReportDataSet(sender As Object, e As BLL.DRARALIO.UpdateReportDataSetEventArgs)
        If e.ReportType = BLL.DRARALIO.UpdateReportDataSetEventArgs.ReportTypes.MaengelSarch Then
            'Der Spezialbericht liefert die Daten verfügbar. Man kann hier die RTF-Vorlage direkt aufrufen
            Using data As DataSet = BLL.FMBauDoku.GetBauDokuUniverseWord(BLL.FMBauDoku.DataSource, PlugInLib.PlugInManager.Instance.SecurityProvider, Nothing)
                ' Only a data set containing a Mangel table is used; otherwise no file is written
                ' and no question is asked.
                If data IsNot Nothing AndAlso data.Tables.Count > 0 AndAlso data.Tables.Contains("Mangel") Then
                    ' The file name is the report name plus a timestamp, so repeated runs write
                    ' separate files.
                    Dim wordFile As String = IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal), e.ReportName & "_" & Now.ToString("yyyyMMddhhmmss") & ".docx")
                    BLL.Report.Word.NewWordFromTemplate(BLL.FMBauDoku.DataSource, e.ReportPath, wordFile, data.Tables("Mangel"))

                    If IO.File.Exists(wordFile) Then
                        If MsgBox("Möchten Sie den Bericht öffnen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Bericht...") = MsgBoxResult.Yes Then
                            Process.Start(wordFile)
                        End If
                    End If
                End If
            End Using
        ElseIf e.ReportType = BLL.DRARALIO.UpdateReportDataSetEventArgs.ReportTypes.UniverseExcel Then
            Using data As DataSet = BLL.FMBauDoku.GetBauDokuUniverse(BLL.FMBauDoku.DataSource, Nothing)
                If data IsNot Nothing AndAlso data.Tables.Count > 0 Then
                    Dim reportConfig As BLL.Report.ExcelReportConfig = New BLL.Report.ExcelReportConfig(e.ReportName, e.ReportPath)
                    Dim displayNames As Dictionary(Of String, String) = BLL.Report.Word.GetColumnDisplayNames(BLL.FMBauDoku.DataSource, 0, data.DataSetName)
                    BLL.UniversHelper.RemoveTabColumnsFromTable(data, Nothing, Nothing)

                    '
                    'Work the column names
                    '
                    If displayNames IsNot Nothing AndAlso displayNames.Count > 0 Then
                        For Each tTable As DataTable In data.Tables
                            For Each tColumn As DataColumn In tTable.Columns
                                If displayNames.ContainsKey(tColumn.ColumnName) Then
                                    ' Only Caption changes; the column names stay as they are, so
                                    ' code that reads columns by name is unaffected.
                                    tColumn.Caption = displayNames(tColumn.ColumnName)
                                End If
                            Next
                            tTable.AcceptChanges()
                        Next
                    End If

                    '
                    'Write the Excel report with values from the Baudoku DB
                    '
                    BLL.Report.Excel.WriteExcel(BLL.FMBauDoku.DataSource, data, reportConfig, True)

                    ' The user is only asked to open the file when WriteExcel actually produced it
                    ' at OutPutPath.
                    If IO.File.Exists(reportConfig.OutPutPath) Then
                        If MsgBox("Möchten Sie den Bericht öffnen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Bericht...") = MsgBoxResult.Yes Then
                            Process.Start(reportConfig.OutPutPath)
                        End If
                    End If
                End If
            End Using
        Else
            If e.ReportName.ToLower = "maengel" OrElse e.ReportName.ToLower = "maengel_einzelliste" Then
                'Wenn Bilder mit dem Bericht ausgegeben werden sollen, dann muss als erste Spalte das TabellenId mitgegeben werden.
                System.GC.AddMemoryPressure(300 * 1024 * 1024)

                ' Works on a copy, so e.Data stays as the report window delivered it. The 300 MB
                ' memory pressure added just before is removed again after the new rows are
                ' appended.
                e.UpdatedData = e.Data.Copy

                If Not e.UpdatedData.Columns.Contains("ImageCount") Then
                    e.UpdatedData.Columns.Add("ImageCount", GetType(Integer))
                End If
                ' The helper columns are dropped and added again, so each exists exactly once with
                ' the types given below, whether or not the incoming data already had them.
                If e.UpdatedData.Columns.Contains("DATA") Then e.UpdatedData.Columns.Remove("DATA")
                If e.UpdatedData.Columns.Contains("STATUS_TEXT") Then e.UpdatedData.Columns.Remove("STATUS_TEXT")
                If e.UpdatedData.Columns.Contains("T_MASSNAHME_TEXT") Then e.UpdatedData.Columns.Remove("T_MASSNAHME_TEXT")
                If e.UpdatedData.Columns.Contains("T_DRINGLICHKEIT") Then e.UpdatedData.Columns.Remove("T_DRINGLICHKEIT")
                If e.UpdatedData.Columns.Contains("T_GEWERK") Then e.UpdatedData.Columns.Remove("T_GEWERK")
                If e.UpdatedData.Columns.Contains("T_GEFAEHRDUNG") Then e.UpdatedData.Columns.Remove("T_GEFAEHRDUNG")
                If e.UpdatedData.Columns.Contains("T_FIRMA") Then e.UpdatedData.Columns.Remove("T_FIRMA")
                If e.UpdatedData.Columns.Contains("IsImage") Then e.UpdatedData.Columns.Remove("IsImage")
                If e.UpdatedData.Columns.Contains("IMG_PATH") Then e.UpdatedData.Columns.Remove("IMG_PATH")
                If e.UpdatedData.Columns.Contains("IMG_TABLE") Then e.UpdatedData.Columns.Remove("IMG_TABLE")
                If e.UpdatedData.Columns.Contains("T_ART") Then e.UpdatedData.Columns.Remove("T_ART")
                If e.UpdatedData.Columns.Contains("STANDORT_TEXT") Then e.UpdatedData.Columns.Remove("STANDORT_TEXT")

                ' DATA is a byte-array column, and IsImage and IMG_TABLE get defaults False and 1,
                ' so the original defect rows count as non-image rows in table 1.
                e.UpdatedData.Columns.Add("DATA", GetType(Byte()))
                e.UpdatedData.Columns.Add("STATUS_TEXT")
                e.UpdatedData.Columns.Add("T_MASSNAHME_TEXT")
                e.UpdatedData.Columns.Add("T_DRINGLICHKEIT")
                e.UpdatedData.Columns.Add("T_GEWERK")
                e.UpdatedData.Columns.Add("T_GEFAEHRDUNG")
                e.UpdatedData.Columns.Add("T_FIRMA")
                e.UpdatedData.Columns.Add(New DataColumn("IsImage", GetType(Boolean)) With {.DefaultValue = False})
                e.UpdatedData.Columns.Add("IMG_PATH")
                e.UpdatedData.Columns.Add(New DataColumn("IMG_TABLE", GetType(Integer)) With {.DefaultValue = 1})
                e.UpdatedData.Columns.Add("T_ART")
                e.UpdatedData.Columns.Add("STANDORT_TEXT")

                Dim lkUpConverter As BLL.LookupConverter = New BLL.LookupConverter

                Dim firmconv As BLL.FirmaConverter = New BLL.FirmaConverter

                Dim newRows As List(Of DataRow) = New List(Of DataRow)

                Dim tmpFolder As String = IO.Path.Combine(TORTERIO.Utilites.Info.TempFolder, m_TmpFolderName)
                Dim reportImageCounter As Integer = 0

                If IO.Directory.Exists(tmpFolder) Then
                    IO.Directory.Delete(tmpFolder, True)
                End If
                ' Deleting the folder first removes the images of a previous run.
                IO.Directory.CreateDirectory(tmpFolder)

                For Each row As DataRow In e.UpdatedData.Rows
                    row("STATUS_TEXT") = [Enum].GetName(GetType(BLL.FMBauDoku.MangelStatus), row("STATUS"))
                    row("T_MASSNAHME_TEXT") = lkUpConverter.Convert(row("MASSNAHME_TEXT"), GetType(String), 1, Globalization.CultureInfo.CurrentCulture)
                    row("T_DRINGLICHKEIT") = lkUpConverter.Convert(row("DRINGLICHKEIT"), GetType(String), 1, Globalization.CultureInfo.CurrentCulture)
                    row("T_GEWERK") = lkUpConverter.Convert(row("GEWERK"), GetType(String), 1, Globalization.CultureInfo.CurrentCulture)
                    row("T_GEFAEHRDUNG") = lkUpConverter.Convert(row("GEFAEHRDUNG"), GetType(String), 1, Globalization.CultureInfo.CurrentCulture)
                    row("T_FIRMA") = firmconv.Convert(row("FIRMA"), GetType(String), 1, Globalization.CultureInfo.CurrentCulture)
                    row("T_ART") = lkUpConverter.Convert(row("ART_UID"), GetType(String), 1, Globalization.CultureInfo.CurrentCulture)
                    row("STANDORT_TEXT") = m_RaumIDToStandortConverter.Convert(row("RKV_ID"), GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)

                    Dim imageCount As Integer = 0
                    'Es gibts Bilder in den Dokumenten und im Plan (Positionen für den Mangel)
                    'Plan abarbeiten
                    If m_Report_PlanView Then
                        ' For maengel_einzelliste the counter restarts for each defect, and again
                        ' before the document pictures, so each group of images begins in table 1.
                        ' For maengel it runs on across all defects.
                        If e.ReportName.ToLower = "maengel_einzelliste" Then
                            reportImageCounter = 0
                        End If

                        Using tPositions As DataTable = FMBauDoku.MangelPosition.SelectPosition(FMBauDoku.DataSource, CType(row("MANGEL_UID"), Guid))
                            If tPositions?.Rows.Count > 0 Then
                                ' renderedIds lives for one defect only; the same id on another
                                ' defect is rendered again.
                                Dim renderedIds As List(Of String) = New List(Of String)
                                For Each pos As Object In tPositions.Rows
                                    'Eigene, neue Zeilen anlegen; Die SVG-Datei aufbereiten und hinzufügen. Pro SVF eine neue Zeile..
                                    'ACHTUNG: Mängel, die auf einem Plan bereits untergebracht sind, sind nicht mehr genauer lokalisierbar!
                                    Dim tRow As DataRow = e.UpdatedData.NewRow
                                    ' Each image becomes a copy of the defect row carrying
                                    ' IsImage, IMG_PATH and IMG_TABLE.
                                    tRow.ItemArray = row.ItemArray

                                    Dim tFileLocal As String = IO.Path.Combine(CStr(If(pos("DWF_Path").Equals(DBNull.Value), String.Empty, pos("DWF_Path"))), CStr(If(pos("DWF_NAME").Equals(DBNull.Value), String.Empty, pos("DWF_NAME"))))
                                    Dim rkvId As String = String.Empty

                                    ' Chooses the id the plan image is rendered for. A position
                                    ' with neither DOC_ID nor DATEINAME falls back to the
                                    ' lowercase MANGEL_UID, and a ZU_RKV_ID always takes
                                    ' precedence. A position without any of these renders nothing.
                                    ' A null MANGEL_UID in the fallback case stops the remaining
                                    ' positions of this defect.
                                    If IsDBNull(pos("DOC_ID")) OrElse pos("DOC_ID").ToString = String.Empty Then
                                        If IsDBNull(pos("DATEINAME")) OrElse pos("DATEINAME").ToString = String.Empty Then
                                            If Not IsDBNull(pos("MANGEL_UID")) Then
                                                rkvId = pos("MANGEL_UID").ToString.ToLower
                                            Else
                                                Exit For
                                            End If
                                        End If
                                    End If

                                    If Not IsDBNull(pos("ZU_RKV_ID")) Then
                                        rkvId = pos("ZU_RKV_ID").ToString.ToLower
                                    End If

                                    If rkvId <> String.Empty Then
                                        ' renderedIds holds the ids already rendered for this
                                        ' defect, so several positions on the same id give one
                                        ' image.
                                        If Not renderedIds.Contains(rkvId) Then
                                            ' The file name is the id with hyphens replaced by
                                            ' underscores, plus a timestamp and .jpg.
                                            Dim pictureName As String = IO.Path.Combine(tmpFolder, rkvId.Replace("-", "_") & "_" & Now.ToString("yyyyMMddhhss") & ".jpg")


                                            ' The position's plan file is opened, and DoEvents
                                            ' processes pending UI messages before
                                            ' GetBitmapFromPlan renders the area of the id.
                                            m_PluginManager.OpenDrawingWaitForNew(tFileLocal)
                                            Windows.Forms.Application.DoEvents()

                                            ' When GetBitmapFromPlan returns Nothing, no file is
                                            ' written, yet the image row is still added with that
                                            ' path.
                                            Using img As Image = BaudokMain.GetBitmapFromPlan(rkvId, 10.0)
                                                If img IsNot Nothing Then
                                                    img.Save(pictureName)
                                                End If
                                            End Using

                                            imageCount += 1
                                            reportImageCounter += 1
                                            tRow("IsImage") = True
                                            tRow("IMG_PATH") = "file:///" & pictureName
                                            ' IMG_TABLE alternates with the counter: counter
                                            ' values 1, 2, 3, 4 give tables 1, 2, 1, 2.
                                            tRow("IMG_TABLE") = If(reportImageCounter Mod 2 = 0, 2, 1)

                                            newRows.Add(tRow)

                                            renderedIds.Add(rkvId)

                                        End If
                                    End If
                                Next


                            End If
                        End Using
                    End If

                    If m_Report_Images Then
                        If e.ReportName.ToLower = "maengel_einzelliste" Then
                            reportImageCounter = 0
                        End If

                        Dim ids As List(Of String) = New List(Of String)
                        ' The same two document keys as in AddDocument: MANGEL_UID and, with an
                        ' RKV_ID of at least six characters, the first six characters plus "_"
                        ' plus MANGEL_UID.
                        ids.Add(row("MANGEL_UID").ToString)

                        If Not IsDBNull(row("RKV_ID")) AndAlso row("RKV_ID") <> String.Empty AndAlso row("RKV_ID").ToString.Length >= 6 Then
                            ids.Add(row("RKV_ID").ToString.Substring(0, 6) & "_" & row("MANGEL_UID").ToString)
                        End If

                        'Bilder
                        For Each tId As String In ids
                            Using tDocs As DataTable = BLL.FMDocuments.GetAlleDokumente(BLL.FMBauDoku.DataSource, PlugInLib.PlugInManager.Instance.SecurityProvider, tId, MaengelViewModel.DocCatId, MaengelViewModel.DocWordId)
                                If tDocs IsNot Nothing AndAlso tDocs.Rows.Count > 0 Then
                                    ' ImageCount counts every document found, including non-image
                                    ' files, while only the extensions checked below get an image
                                    ' row.
                                    imageCount += tDocs.Rows.Count
                                    For Each docRow As Object In tDocs.Rows
                                        If Not IsDBNull(docRow("ext")) AndAlso docRow("ext") IsNot Nothing Then
                                            Dim tFileExtension As String = docRow("ext").ToString.ToLower.Trim()
                                            ' The extension check ignores case and surrounding
                                            ' blanks; other types such as pdf are counted but not
                                            ' shown.
                                            If tFileExtension = "jpg" OrElse tFileExtension = "jpeg" OrElse tFileExtension = "png" OrElse tFileExtension = "tiff" OrElse tFileExtension = "bmp" Then
                                                Dim isPDF As Boolean = False
                                                'Vergrößern der Tabelle im RTF innerhalb der Schleife, sonst können aus dem Template nicht alle Bilder ausgelesen werden
                                                Dim tRow As DataRow = e.UpdatedData.NewRow
                                                tRow.ItemArray = row.ItemArray
                                                Dim tTempPath As String = BLL.Documents.DocumentHelper.TempDownloadDocument(CInt(docRow("ID")), BLL.FMBauDoku.DataSource, isPDF, tmpFolder, True, True)
                                                Dim uriFile As String = "file:///" & tTempPath
                                                reportImageCounter += 1
                                                tRow("IsImage") = True
                                                tRow("IMG_PATH") = uriFile
                                                tRow("IMG_TABLE") = If(reportImageCounter Mod 2 = 0, 2, 1)
                                                newRows.Add(tRow)

                                                Try
                                                    Dim scaleFactor As Double

                                                    ' Forced collections before and after release image
                                                    ' objects that still hold the temp file open, so the
                                                    ' file can be read and overwritten.
                                                    System.GC.Collect()
                                                    System.GC.WaitForPendingFinalizers()
                                                    System.GC.WaitForFullGCComplete()
                                                    If IO.File.Exists(tTempPath) Then
                                                        Using img As Image = Image.FromFile(tTempPath)
                                                            ' Pictures taller than 900 pixels are scaled to
                                                            ' height 900 with the aspect ratio kept. For
                                                            ' example, 3000 × 2000 (width × height) gives factor
                                                            ' 0.45 and 1350 × 900, saved as JPEG over the
                                                            ' downloaded file.
                                                            If img.Size.Height > 900 Then
                                                                scaleFactor = 900 / img.Size.Height
                                                                Using newImg As Bitmap = New Bitmap(img, New Size(CInt(img.Size.Width * scaleFactor), 900))
                                                                    ' Image.FromFile keeps the file locked while the
                                                                    ' image lives, so the source is disposed before the
                                                                    ' smaller copy is saved to the same path.
                                                                    img.Dispose()
                                                                    newImg.Save(tTempPath, Imaging.ImageFormat.Jpeg)
                                                                End Using

                                                            End If
                                                        End Using
                                                    End If
                                                Catch ex As Exception
                                                    LogHandler.LogError(GetType(MaengelViewModel), "Fehler beim Verkleiner der Bilder für den Report!", ex)
                                                Finally
                                                    System.GC.Collect()
                                                    System.GC.WaitForPendingFinalizers()
                                                    System.GC.WaitForFullGCComplete()
                                                End Try

                                            End If
                                        End If
                                    Next

                                End If
                            End Using
                        Next

                    End If
                    ' ImageCount is the number of rendered plan images plus all documents found
                    ' under both keys.
                    row("ImageCount") = imageCount
                Next

                ' New rows are appended only after the loop, so e.UpdatedData.Rows is not changed
                ' while it is being enumerated.
                For Each row As DataRow In newRows
                    e.UpdatedData.Rows.Add(row)
                Next

                System.GC.RemoveMemoryPressure(300 * 1024 * 1024)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drops a closing report window from m_ReportWindows unless CloseAllReportWindows has tagged
    ''' it IGNORE. That method clears the dictionary itself, and removing entries here during its
    ''' loop over Values would break that loop. The shared image temp folder is deleted on every
    ''' close, whichever window closes.
    ''' </summary>
    Private Sub ReportFormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs)
        Try

            Dim report As BLL.DRARALIO.FReports = DirectCast(sender, BLL.DRARALIO.FReports)
            Dim key As Guid = report.ID
            If m_ReportWindows.ContainsKey(key) Then
                If report.Tag <> "IGNORE" Then
                    m_ReportWindows.Remove(key)
                End If
            End If

        Catch
        Finally
            Try
                Dim tmpFolder As String = IO.Path.Combine(TORTERIO.Utilites.Info.TempFolder, m_TmpFolderName)
                If IO.Directory.Exists(tmpFolder) Then
                    IO.Directory.Delete(tmpFolder, True)
                End If
            Catch ex As Exception
            End Try

        End Try
    End Sub
    ''' <summary>
    ''' Tags each window so ReportFormClosing leaves the dictionary alone, closes and disposes it,
    ''' and then clears the dictionary in one step.
    ''' </summary>
    Private Sub CloseAllReportWindows()
        Try
            For Each frm As BLL.DRARALIO.FReports In m_ReportWindows.Values
                frm.Tag = "IGNORE"
                frm.Close()
                frm.Dispose()
            Next
            m_ReportWindows.Clear()
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Tiles all registered report windows side by side over the working area of the sender's
    ''' screen, at full height. For example, a width of 1920 with three windows gives 640 pixels
    ''' each, at x 0, 640 and 1280.
    ''' </summary>
    Private Sub ArrangeReportWindows(sender As Object, e As EventArgs)
        With Screen.FromHandle(CType(sender, BLL.DRARALIO.FReports).Handle)
            Dim tWidth As Integer = CInt(.WorkingArea.Width / m_ReportWindows.Count)
            Dim tCounter As Integer = 0
            For Each frm As Form In m_ReportWindows.Values
                frm.WindowState = FormWindowState.Normal
                frm.Location = New Point(tWidth * tCounter, 0)
                frm.Size = New System.Drawing.Size(tWidth, .WorkingArea.Height)
                tCounter += 1
            Next
        End With
    End Sub

    ''' <summary>
    ''' Minimise and restore act on every registered report window, not just the one that raised the
    ''' event.
    ''' </summary>
    Private Sub MinimizeWindows(sender As Object, e As EventArgs)
        For Each frm As Form In m_ReportWindows.Values
            frm.WindowState = FormWindowState.Minimized
        Next
    End Sub

    Private Sub RestoreWindows(sender As Object, e As EventArgs)
        For Each frm As Form In m_ReportWindows.Values
            frm.WindowState = FormWindowState.Normal

        Next
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The setters above pass their property name as a literal string, so renaming a property also
    ''' means updating the string it raises here.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal Name As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(Name))
    End Sub
End Class
