' Code-behind for a dialog that picks which 360° cameras of the current plan go into a 360°
' documentation and edits that documentation's export settings. On Loaded it fills the two enum
' combo boxes, copies the Doku360Info passed to the constructor into the controls, and builds a
' DataTable of cameras whose useCam and startCam columns the grid and context menu edit. The
' change handlers write each control value straight back into that same Doku360Info, but only
' while m_AllowChanges is True. The OK handler checks the name, settles folder and start camera
' conflicts and closes the window, and callers then read the outcome through the Get... functions,
' which query the controls and the camera table.
Imports System.Windows
Imports System.Windows.Controls
Imports TORTERIO
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure
Imports TORTERIO.TORTERIO2DEngine
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.PlugInLib

''' <summary>
''' Interaktionslogik für W360RundgangSelection.xaml
''' </summary>
Public Class W360RundgangSelection
    ''' <summary>
    ''' View over the camera table built in LoadCams; the grid edits it, and GetSelectedCams and
    ''' GetStartCam read its underlying Table.
    ''' </summary>
    Private m_dtCams As DataView
    ''' <summary>
    ''' Parent folder for documentation folders; the OK handler combines it with the entered name to
    ''' test for an existing folder.
    ''' </summary>
    Private m_dest As String
    ''' <summary>
    ''' The object being edited. The change handlers write into it directly, so edits are applied as
    ''' they happen, and Cancel does not undo them within this class.
    ''' </summary>
    Private m_EditDoku As Doku360Info = Nothing
    ''' <summary>
    ''' While False, every change handler ignores control events, so filling the controls from
    ''' m_EditDoku does not write the values back into it.
    ''' </summary>
    Private m_AllowChanges As Boolean = True
    Private m_DisplayNamePool As List(Of String)
    ''' <summary>
    ''' Each pool setter also assigns the list as ItemsSource of the matching text box, so that box
    ''' shows this same list instance.
    ''' </summary>
    Private m_NamePool As List(Of String)
    Private m_DescriptionPool As List(Of String)

    Public Property NonModualDialogResult As Boolean?

    Public ReadOnly Property EditDoku As Doku360Info
        Get
            Return m_EditDoku
        End Get
    End Property

    Public Property DisplayNamePool As List(Of String)
        Set(value As List(Of String))
            m_DisplayNamePool = value
            tb360DokuDisplayName.ItemsSource = m_DisplayNamePool
        End Set
        Get
            Return m_DisplayNamePool
        End Get
    End Property

    Public Property NamePool As List(Of String)
        Set(value As List(Of String))
            m_NamePool = value
            tb360DokuName.ItemsSource = m_NamePool
        End Set
        Get
            Return m_NamePool
        End Get
    End Property

    Public Property DescriptionPool As List(Of String)
        Set(value As List(Of String))
            m_DescriptionPool = value
            tb360DokuBeschreibung.ItemsSource = m_DescriptionPool
        End Set
        Get
            Return m_DescriptionPool
        End Get
    End Property

    ''' <summary>
    ''' Only stores the arguments; controls and the camera table are filled later, in the Loaded
    ''' handler.
    ''' </summary>
    Public Sub New(destinationFolder As String, dokuInfo As Doku360Info)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_dest = destinationFolder
        m_EditDoku = dokuInfo

    End Sub

    ''' <summary>
    ''' Copies every setting of m_EditDoku into its control; with no object to edit, the controls
    ''' keep their XAML defaults.
    ''' </summary>
    Private Sub FromDokuInfo()
        If m_EditDoku IsNot Nothing Then
            tb360DokuName.Text = m_EditDoku.Name
            tb360DokuDisplayName.Text = m_EditDoku.DisplayName
            tb360DokuBeschreibung.Text = m_EditDoku.Description
            cb360DokuShowInfoInPlan.IsChecked = m_EditDoku.ShowInfoPointsInPlan
            ' The enum is cast to Integer because the combo box items come from dictionaries keyed
            ' by Integer in the Loaded handler.
            cmbExportType.SelectedValue = CInt(m_EditDoku.ExportType)
            nudNavDist.Value = m_EditDoku.NavDist
            nudToleranz.Value = m_EditDoku.ViewToleranz
            swPannellumenabledSwitch.IsChecked = m_EditDoku.ElementsFromSameRoom
            chkDoorNav.IsChecked = m_EditDoku.IsDoorNav
            cmbMangelView.SelectedValue = CInt(m_EditDoku.MangelView)
            chkShowCamDescription.IsChecked = m_EditDoku.ShowCamDescription
            chkStartWithPlan.IsChecked = m_EditDoku.StartWithPlan
            chkShowMinimap.IsChecked = m_EditDoku.HideMinimap
            nudDoorToleranz.Value = m_EditDoku.DoorDist
            nudSymbScale.Value = m_EditDoku.SymbScale
            ' Inverse of the conversion in nudSymbMinScale_ValueChanged: a stored 4 shows as 100 /
            ' 4 = 25, and entering 25 stores 1 / 25 * 100 = 4 again.
            nudSymbMinScale.Value = 100 / m_EditDoku.MinSymbScale
            nudSymbMaxScale.Value = 100 / m_EditDoku.MaxSymbScale
            dpFotoVon.SelectedDate = m_EditDoku.ExportFotoStart
            dpFotoBis.SelectedDate = m_EditDoku.ExportFotoEnd
            ShowStartWinkel()
        End If
    End Sub

    ''' <summary>
    ''' Shows the stored start view with each angle rounded to one decimal, so a yaw of 12.345
    ''' appears as 12.3; it reads m_EditDoku without a null check.
    ''' </summary>
    Private Sub ShowStartWinkel()
        lStartView.Content = "Startansicht:  H: " & System.Math.Round(m_EditDoku.StartYaw, 1) & " V: " & System.Math.Round(m_EditDoku.StartPitch, 1) & " Zoom: " & System.Math.Round(m_EditDoku.StartHfov, 1)
    End Sub

    ''' <summary>
    ''' Builds one row per 360° camera of the plan. It marks a row useCam when its ID appears in the
    ''' cameras taken into the export, and startCam when its ID equals the stored start camera. It
    ''' also adds the room data that the camera's room ID resolves to.
    ''' </summary>
    Private Sub LoadCams()
        Dim cams = Baudokumentation.Core.Base.GetAllPlan360Cams(EditDoku)

        Dim rooms = Baudokumentation.Core.Base.GetRoomsFromCurrentPlan(EditDoku)

        Dim startCamID As String = Nothing
        Dim useCams As List(Of String) = Nothing

        Dim dt As New DataTable()
        ' Both flag columns default to False, so a row that is never assigned a flag below reads
        ' as unchecked instead of DBNull, which keeps the CBool calls in the Get functions
        ' working.
        dt.Columns.Add(New System.Data.DataColumn("startCam", GetType(System.Boolean)) With {.DefaultValue = False})
        dt.Columns.Add(New System.Data.DataColumn("useCam", GetType(System.Boolean)) With {.DefaultValue = False})
        dt.Columns.Add("Beschriftung", GetType(String))
        dt.Columns.Add("Bezeichnung", GetType(String))
        dt.Columns.Add("Info", GetType(String))
        dt.Columns.Add("Zu-Raum-ID", GetType(String))
        dt.Columns.Add("TUERSCHILDNUMMER", GetType(String))
        dt.Columns.Add("RAUMNUTZUNG", GetType(String))

        ' With m_EditDoku Nothing the null-conditional comparison yields Nothing, which If treats
        ' as False, so the selection-based branch runs; the same happens for an unsaved
        ' documentation whose UID is Guid.Empty.
        If m_EditDoku?.UID <> Guid.Empty Then
            'Bei Bearbeitung der Kameras
            Baudokumentation.Core.Dokumentation360.GetDokuCams(m_EditDoku)
            useCams = m_EditDoku.Cams

            startCamID = m_EditDoku.StartCam
        Else
            'Kameras die exportiert werden sollen (Dabei anhand der ausgewählten Objekte filter)
            useCams = XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects.Cast(Of Object).Select(Function(basePanoPoint) CType(basePanoPoint, ISHGBase)).Where(Function(basePanoPoint) (basePanoPoint.GewerkID = 1001) And (TORTERIO.BLL.Baudoku.Base.Check360KameraBlockName(basePanoPoint.BlockName))).Select(Function(basePanoPoint) basePanoPoint.RKVId).ToList()
        End If

        If cams?.Count > 0 Then
            For Each cam In cams
                Dim dr As DataRow = dt.NewRow()

                Dim zuRaumID As String = Baudokumentation.Core.Base.ZuRaumIdFromElement(EditDoku, cam, False, False, False)

                ' When no camera is marked for use, useCam stays at its default of False for every
                ' row.
                If useCams?.Count > 0 Then
                    dr.Item("useCam") = useCams.Contains(cam.RKVID)
                End If

                ' The label is the last three characters of the ID, so an ID ending in 017 is
                ' shown and sorted as 017.
                dr.Item("Beschriftung") = Right(cam.RKVID, 3)
                dr.Item("Bezeichnung") = ""
                dr.Item("Info") = cam.RKVID
                dr.Item("Zu-Raum-ID") = zuRaumID
                ' VB treats a Nothing string as equal to String.Empty here, so with no stored
                ' start camera no row gets its startCam flag set.
                If startCamID <> String.Empty Then dr.Item("startCam") = cam.RKVID = startCamID

                ' If rooms is Nothing, the null-conditional yields Nothing, which If treats as
                ' False; the two room columns then stay empty.
                If rooms?.ContainsKey(zuRaumID) Then
                    dr.Item("TUERSCHILDNUMMER") = rooms(zuRaumID).GetThemeFieldValue("TUERSCHILDNUMMER")
                    dr.Item("RAUMNUTZUNG") = rooms(zuRaumID).GetThemeFieldValue("RAUMNUTZUNG")
                End If

                dt.Rows.Add(dr)
            Next

            ' Commits the freshly added rows, so later grid edits are the only pending changes in
            ' the table.
            dt.AcceptChanges()
        End If

        ' The grid is bound to the table's DefaultView, so check box edits in the grid land in the
        ' same rows the Get functions read.
        m_dtCams = dt.DefaultView
        m_dtCams.Sort = "Beschriftung"

        dgCams.ItemsSource = m_dtCams

    End Sub

    ''' <summary>
    ''' Returns the Info (camera ID) of every row flagged useCam, in the table's insertion order
    ''' rather than the view's sort order; before LoadCams has run, or when no cameras exist, the
    ''' list is empty.
    ''' </summary>
    Public Function GetSelectedCams() As List(Of String)
        Dim selectedCamList As New List(Of String)

        If m_dtCams IsNot Nothing AndAlso m_dtCams.Count > 0 Then
            For Each drv In m_dtCams.Table.Rows
                If CBool(drv("useCam")) Then
                    selectedCamList.Add(drv("Info"))
                End If
            Next
        End If

        Return selectedCamList
    End Function

    ''' <summary>
    ''' Returns the ID of the first row flagged startCam in insertion order, or Nothing when no row
    ''' is flagged or the table is empty.
    ''' </summary>
    Public Function GetStartCam() As String

        If m_dtCams IsNot Nothing AndAlso m_dtCams.Count > 0 Then
            For Each drv In m_dtCams.Table.Rows
                If CBool(drv("startCam")) Then
                    Return drv("Info")
                End If
            Next
        End If
        Return Nothing
    End Function

    Public Function Get360DokuName() As String
        Return tb360DokuName.Text
    End Function

    Public Function Get360DokuDescription() As String
        Return tb360DokuBeschreibung.Text
    End Function

    Public Function Get360DokuDisplayName() As String
        ' A display name that is empty or only spaces falls back to the documentation name.
        If tb360DokuDisplayName.Text?.Trim <> String.Empty Then
            Return tb360DokuDisplayName.Text
        Else
            Return tb360DokuName.Text
        End If
    End Function

    Public Function Get360DokuSameRoom() As Boolean
        ' The If operator maps an unset (Nothing) check state to False.
        Return (If(swPannellumenabledSwitch.IsChecked, False))
    End Function

    Public Function Get360DokuShowInfoInPlan() As Boolean
        Return cb360DokuShowInfoInPlan.IsChecked
    End Function

    ''' <summary>
    ''' Accepts the dialog only when CheckString accepts the name, any existing folder of that name
    ''' may be overwritten, and any conflict between the start camera and the selected cameras is
    ''' settled.
    ''' </summary>
    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        Dim doName As String = Get360DokuName()
        Dim doFolder As String = IO.Path.Combine(m_dest, doName)

        If Utilites.M_Utilities.CheckString(doName) Then
            Dim ok As Boolean = True
            Dim doDelete As Boolean = False
            If System.IO.Directory.Exists(doFolder) Then
                ' Answering No keeps the dialog open, with nothing deleted.
                If MsgBox("Ein 360°-Dokumentation mit diesem Namen existiert bereits!" & vbCrLf & vbCrLf & "Möchten Sie die 360° Dokumentation Überschreiben?" & vbCrLf & "Es gehen eventuell Daten verloren!", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "360° Dokumentation...") = MsgBoxResult.Yes Then
                    ' The whole existing folder, including its contents, is deleted only
                    ' after the user answers Yes and the start camera question is not cancelled.
                    doDelete = True
                Else
                    ok = False
                End If
            End If

            If ok Then
                Dim selectedCams As List(Of String) = GetSelectedCams()
                Dim startCam As String = GetStartCam()

                ' Only a start camera that is left out of the selected cameras triggers the
                ' question; having no start camera at all is accepted.
                If startCam IsNot Nothing AndAlso selectedCams.Contains(startCam) = False Then
                    Select Case MsgBox("Die ausgewählte Startkamera wird, mit den aktuellen Einstellungen, nicht in die 360°-Dokumentation übernommen!" & vbCrLf & vbCrLf & "Möchten Sie die Startkamera in die 360°-Dokumentaion mitübernehmen?", MsgBoxStyle.Information + MsgBoxStyle.YesNoCancel, "360° Dokumentation...")
                        ' Yes marks the start camera's row for use, so later calls to
                        ' GetSelectedCams include it.
                        Case MsgBoxResult.Yes
                            If m_dtCams IsNot Nothing AndAlso m_dtCams.Count > 0 Then
                                For Each drv In m_dtCams.Table.Rows
                                    If CBool(drv("startCam")) Then
                                        drv("useCam") = True
                                        Exit For
                                    End If
                                Next
                            End If
                        ' No clears the start flag instead, so GetStartCam returns Nothing
                        ' afterwards.
                        Case MsgBoxResult.No
                            If m_dtCams IsNot Nothing AndAlso m_dtCams.Count > 0 Then
                                For Each drv In m_dtCams.Table.Rows
                                    If CBool(drv("startCam")) Then
                                        drv("startCam") = False
                                        Exit For
                                    End If
                                Next
                            End If
                        ' Cancel leaves before the folder delete and without closing, so nothing
                        ' is changed on disk and the user can go on editing.
                        Case MsgBoxResult.Cancel
                            Exit Sub
                    End Select

                End If

                If doDelete Then System.IO.Directory.Delete(doFolder, True)
                Me.DialogResult = True
                ' Mirrors the result in a plain property, which stays readable after the window
                ' has closed.
                NonModualDialogResult = True
                Me.Close()
            End If
        Else
            MsgBox("Der Dokumentations-Name darf nur aus Buchstaben und Zahlen bestehen und muss mit einem Buchstaben beginnen!", vbOKOnly + vbExclamation, "360° Dokumentation...")
        End If
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
        NonModualDialogResult = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Fills the combo boxes before FromDokuInfo, so the SelectedValue it assigns can match an
    ''' item. The whole load runs with m_AllowChanges False, and the Finally block turns it back on
    ''' even when loading fails.
    ''' </summary>
    Private Sub W360RundgangSelection_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            m_AllowChanges = False

            Dim TypeList As New Dictionary(Of Integer, String)

            ' Each enum value becomes an Integer key whose text is the enum description, which is
            ' the key form FromDokuInfo selects by.
            For Each typ In System.Enum.GetValues(GetType(FMBauDoku.Export360Type))
                TypeList.Add(typ, FMBauDoku.GetEnumDescription(Of FMBauDoku.Export360Type)(typ))
            Next

            Dim ViewList As New Dictionary(Of Integer, String)

            For Each view In System.Enum.GetValues(GetType(FMBauDoku.MangelView))
                ViewList.Add(view, FMBauDoku.GetEnumDescription(Of FMBauDoku.MangelView)(view))
            Next

            cmbExportType.ItemsSource = TypeList
            cmbMangelView.ItemsSource = ViewList

            Call FromDokuInfo()

            ' Runs after FromDokuInfo; an error here is logged and shown, and the dialog stays
            ' open with whatever was filled so far.
            Call LoadCams()
        Catch ex As Exception
            LogHandler.ShowError(GetType(W360RundgangSelection), "Fehler beim Auslesen der 360° Kameras.", ex)
        Finally
            m_AllowChanges = True
        End Try
    End Sub
    ''' <summary>
    ''' Marks every highlighted grid row for use; the rows are DataRowView items of m_dtCams, so the
    ''' change reaches the table GetSelectedCams reads.
    ''' </summary>
    Private Sub cmiAddSelection_Click(sender As Object, e As RoutedEventArgs)
        Try
            If dgCams.SelectedItems IsNot Nothing AndAlso dgCams.SelectedItems.Count > 0 Then
                For Each elem As System.Data.DataRowView In dgCams.SelectedItems
                    elem.Item("useCam") = True
                Next
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(W360RundgangSelection), "Fehler beim Ändern der Auswahl.", ex)
        End Try
    End Sub
    Private Sub cmiRemoveSelection_Click(sender As Object, e As RoutedEventArgs)
        Try
            If dgCams.SelectedItems IsNot Nothing AndAlso dgCams.SelectedItems.Count > 0 Then
                For Each elem As System.Data.DataRowView In dgCams.SelectedItems
                    elem.Item("useCam") = False
                Next
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(W360RundgangSelection), "Fehler beim Ändern der Auswahl.", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the selection handlers, this walks the whole bound view, so every camera row is
    ''' marked.
    ''' </summary>
    Private Sub cmiSelectAll_Click(sender As Object, e As RoutedEventArgs)
        Try
            If dgCams.ItemsSource IsNot Nothing AndAlso TypeOf (dgCams.ItemsSource) Is System.Data.DataView Then
                For Each elem As System.Data.DataRowView In dgCams.ItemsSource
                    elem.Item("useCam") = True
                Next
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(W360RundgangSelection), "Fehler beim Ändern der Auswahl.", ex)
        End Try
    End Sub
    Private Sub cmiSelectNone_Click(sender As Object, e As RoutedEventArgs)
        Try
            If dgCams.ItemsSource IsNot Nothing AndAlso TypeOf (dgCams.ItemsSource) Is System.Data.DataView Then
                For Each elem As System.Data.DataRowView In dgCams.ItemsSource
                    elem.Item("useCam") = False
                Next
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(W360RundgangSelection), "Fehler beim Ändern der Auswahl.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' SelectedValue is the Integer dictionary key and is assigned straight to the enum property.
    ''' </summary>
    Private Sub cmbExportType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If m_EditDoku IsNot Nothing AndAlso m_AllowChanges Then
            m_EditDoku.ExportType = cmbExportType.SelectedValue
        End If
    End Sub

    ''' <summary>
    ''' Like every handler below, this skips the write while m_AllowChanges is False, which is the
    ''' case while the Loaded handler fills the controls.
    ''' </summary>
    Private Sub nudNavDist_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double?))
        If m_EditDoku IsNot Nothing AndAlso m_AllowChanges Then
            m_EditDoku.NavDist = nudNavDist.Value
        End If
    End Sub

    Private Sub nudToleranz_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double?))
        If m_EditDoku IsNot Nothing AndAlso m_AllowChanges Then
            m_EditDoku.ViewToleranz = nudToleranz.Value
        End If
    End Sub

    Private Sub swPannellumenabledSwitch_CheckedChanged(sender As Object, e As RoutedEventArgs)
        If m_EditDoku IsNot Nothing AndAlso m_AllowChanges Then
            m_EditDoku.ElementsFromSameRoom = swPannellumenabledSwitch.IsChecked
        End If
    End Sub

    Private Sub chkDoorNav_CheckedChanged(sender As Object, e As RoutedEventArgs)
        If m_EditDoku IsNot Nothing AndAlso m_AllowChanges Then
            m_EditDoku.IsDoorNav = chkDoorNav.IsChecked
        End If
    End Sub

    Private Sub cb360DokuShowInfoInPlan_CheckedChanged(sender As Object, e As RoutedEventArgs)
        If m_EditDoku IsNot Nothing AndAlso m_AllowChanges Then
            m_EditDoku.ShowInfoPointsInPlan = cb360DokuShowInfoInPlan.IsChecked
        End If
    End Sub

    Private Sub cmbMangelView_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If m_EditDoku IsNot Nothing AndAlso m_AllowChanges Then
            m_EditDoku.MangelView = cmbMangelView.SelectedValue
        End If
    End Sub

    Private Sub chkShowCamDescription_CheckedChanged(sender As Object, e As RoutedEventArgs)
        If m_EditDoku IsNot Nothing AndAlso m_AllowChanges Then
            m_EditDoku.ShowCamDescription = chkShowCamDescription.IsChecked
        End If
    End Sub

    Private Sub nudDoorToleranz_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double?))
        If m_EditDoku IsNot Nothing AndAlso m_AllowChanges Then
            m_EditDoku.DoorDist = nudDoorToleranz.Value
        End If
    End Sub

    Private Sub nudSymbScale_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double?))
        ' A cleared number box yields Nothing, and that value is not written.
        If m_EditDoku IsNot Nothing AndAlso m_AllowChanges AndAlso nudSymbScale.Value.HasValue Then
            m_EditDoku.SymbScale = nudSymbScale.Value
        End If
    End Sub

    Private Sub nudSymbMinScale_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double?))
        ' A zero would divide by zero and is skipped, and a cleared box compares as Nothing and is
        ' skipped too. A value of 50 is stored as 1 / 50 * 100 = 2.
        If m_EditDoku IsNot Nothing AndAlso m_AllowChanges AndAlso nudSymbMinScale.Value <> 0 Then
            m_EditDoku.MinSymbScale = (1 / nudSymbMinScale.Value) * 100 'Drehen wegen Scale
        End If
    End Sub

    Private Sub nudSymbMaxScale_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double?))
        ' Same inverse mapping as the minimum scale, with 20 stored as 5; FromDokuInfo applies 100
        ' / value to show it again.
        If m_EditDoku IsNot Nothing AndAlso m_AllowChanges AndAlso nudSymbMaxScale.Value <> 0 Then
            m_EditDoku.MaxSymbScale = (1 / nudSymbMaxScale.Value) * 100 'Drehen wegen Scale
        End If
    End Sub

    Private Sub dpFotoVon_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        If m_EditDoku IsNot Nothing AndAlso m_AllowChanges Then
            m_EditDoku.ExportFotoStart = dpFotoVon.SelectedDate
        End If
    End Sub

    Private Sub dpFotoBis_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        If m_EditDoku IsNot Nothing AndAlso m_AllowChanges Then
            m_EditDoku.ExportFotoEnd = dpFotoBis.SelectedDate
        End If
    End Sub

    Private Sub chkStartWithPlan_CheckedChanged(sender As Object, e As RoutedEventArgs)
        If m_EditDoku IsNot Nothing AndAlso m_AllowChanges Then
            m_EditDoku.StartWithPlan = chkStartWithPlan.IsChecked
        End If
    End Sub

    Private Sub chkShowMinimap_CheckedChanged(sender As Object, e As RoutedEventArgs)
        If m_EditDoku IsNot Nothing AndAlso m_AllowChanges Then
            m_EditDoku.HideMinimap = chkShowMinimap.IsChecked
        End If
    End Sub

#Region "Einstellungsmenü"
    ''' <summary>
    ''' Toggles the settings panel between Visible and Collapsed, so it takes no space while hidden.
    ''' </summary>
    Private Sub cmdShowMenuClick(sender As Object, e As RoutedEventArgs)
        'Menü ein oder ausblenden
        If spPointCloudSettings.Visibility = System.Windows.Visibility.Visible Then
            spPointCloudSettings.Visibility = System.Windows.Visibility.Collapsed
        Else
            spPointCloudSettings.Visibility = System.Windows.Visibility.Visible
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Finds the start camera among all plan objects by the same GewerkID and block name filter as
    ''' LoadCams, comparing IDs case-insensitively. When exactly one object matches, it deselects
    ''' everything else, selects that object and zooms onto it.
    ''' </summary>
    Private Sub CmdSelectStartCam_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim searchItem As String = GetStartCam()

            ' GetStartCam returns Nothing when no start camera is flagged, and VB compares that as
            ' equal to String.Empty, so this message branch is taken.
            If searchItem <> String.Empty Then

                Dim alleItems As List(Of ISHGBase) = XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.Cast(Of Object).Select(Function(basePanoPoint) CType(basePanoPoint, ISHGBase)).Where(Function(basePanoPoint) ((basePanoPoint.GewerkID = 1001) And (TORTERIO.BLL.Baudoku.Base.Check360KameraBlockName(basePanoPoint.BlockName))) And basePanoPoint.RKVId.ToLower = searchItem.ToLower).ToList
                ' Finding no match, or more than one, counts as not found.
                If alleItems?.Count = 1 Then
                    XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.DeselectObjects()
                    Call alleItems(0).SelectMe(False)

                    'Dieser zoom ist wichtig, sonst kam die Kamera die gesetzt wird, falsch sein!
                    PlugInManager.Instance.ZoomOnElement(alleItems(0), 10)
                Else
                    MsgBox("Die definierte Startkamera konnte nicht im Plan gefunden werden.", vbInformation + vbOKOnly, "Export...")
                End If
            Else
                MsgBox("Es ist keine Startkamera definiert." & vbNewLine & "Bitte definieren Sie zuerst eine Startkamera.", vbInformation + vbOKOnly, "Export...")
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(W360RundgangSelection), "Fehler beim Auswählen der Startkamera.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the current view as the start view, but only when the single selected plan object is
    ''' the start camera, with IDs compared case-insensitively.
    ''' </summary>
    Private Sub CmdGetStartView_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim searchItem As String = GetStartCam()

            If searchItem <> String.Empty Then
                If XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects?.Count = 1 AndAlso TypeOf (XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects(0)) Is ISHGBase AndAlso (CType(XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects(0), ISHGBase).RKVId.ToLower = searchItem.ToLower) Then
                    'Selektiertes Objekte entspricht der Startkamera
                    m_EditDoku.StartYaw = ucBaudokMain.Theta - 180
                    ' The viewer angles are converted before storing: Theta 200 gives yaw 200 -
                    ' 180 = 20, and Phi 80 gives pitch 90 - 80 = 10; Hfov is stored unchanged as
                    ' the zoom.
                    m_EditDoku.StartPitch = 90 - ucBaudokMain.Phi
                    m_EditDoku.StartHfov = ucBaudokMain.Hfov

                    ' Refreshes the label so the new angles show at once with one decimal.
                    ShowStartWinkel()
                Else
                    MsgBox("Bitte wählen Sie die Startkamera, im Plan, aus und setzen Sie die gewünschte Ansicht", vbInformation + vbOKOnly, "Export...")
                End If
            Else
                MsgBox("Es ist keine Startkamera definiert." & vbNewLine & "Bitte definieren Sie zuerst eine Startkamera.", vbInformation + vbOKOnly, "Export...")
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(W360RundgangSelection), "Fehler beim Auslesen des Startwinkels.", ex)
        End Try
    End Sub
End Class
