' Shows a grid of 360° tours, built by merging database rows with the export folders found under
' the app-data "360_Rundgang_Export" directory, and lets the user create, re-export, copy, upload,
' open, delete and import defects from them. Load360Dokus builds the DataTable behind dgCams and
' m_dtCams. Most handlers then read the Path, UID or Name column of the selected DataRowView, so
' they rely on the columns that method adds. Long work such as export, copy, cloud upload and
' template unzip goes through TaskHelper(Of Object).Create: a work function, plus a second
' function that closes the progress window, reloads and reports. On Loaded the list is filled
' first, then a HEAD request compares the server template's Last-Modified with a stored date and
' offers a download when the server copy is newer.
Imports System.Windows
Imports Threading = System.Threading
Imports TORTERIO.Wpf.Controls

''' <summary>
''' Besides the buttons, the window exposes four Prism commands. Two take a tour UID as a Guid, two
''' take a cloud URL as a String, and each ignores any parameter of another type.
''' </summary>
Public Class W360Rundgaenge

	''' <summary>
	''' Enthält die URL für den Download der Vorlage des 360°-Rundgangs
	''' </summary>
	Private Const TemplateURL As String = "https://update.alsavex.at/downloads/ISHUpdate/RKVView/Baudoku_Template.zip"

	''' <summary>
	''' Enthält die Informtionen zu den Kameras der 360°-Dokumentation
	''' </summary>
	Private m_dtCams As DataView
	''' <summary>
	''' Data source handed to every FMBauDoku call in this window and to the export itself.
	''' </summary>
	Private m_ds As TORTERIO.XMLStructure.TORTERIODataSource
	''' <summary>
	''' Shared by all instances: it is set while a template download runs, so a second window's
	''' update check does not offer another download at the same time.
	''' </summary>
	Private Shared IsDownloadingTemplate = False

	''' <summary>
	''' The DialogResult with whichn the dialog was closed
	''' </summary>
	Public Property NonModualDialogResult As Boolean?

	''' <summary>
	''' Enthält die Informationen zur 360°-Dokumentation
	''' </summary>
	Private m_Doku360Info As TORTERIO.BLL.Doku360Info
	''' <summary>
	''' Holds the task started by Export; it is replaced on every export.
	''' </summary>
	Private m_TaskCreateRG As TORTERIO.BLL.TaskHelper(Of Object)

	''' <summary>
	''' Enthält die Informtionen des Tasks, der die Vorlage für die 360°-Dokumentation herunterlädt
	''' </summary>
	Private m_TaskDownloadUpdate As TORTERIO.BLL.TaskHelper(Of Object)

	''' <summary>
	''' ds and doku360Info are only stored here; nothing is loaded until the Loaded event fires.
	''' </summary>
	Public Sub New(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal doku360Info As TORTERIO.BLL.Doku360Info)

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		If TORTERIO.PropertyService.Get("RKVView.Costumer").ToLower = "jalrinix" Then
			' The two fixed-destination export buttons become visible only when the configured
			' customer property matches one value (compared lower-case); otherwise they keep their
			' XAML visibility.
			Me.btExportInt.Visibility = Windows.Visibility.Visible
			Me.btExportExt.Visibility = Windows.Visibility.Visible
		End If

		' Kept as a template for new tours; New360Dokumentation works on a copy of it.
		m_Doku360Info = doku360Info
		m_ds = ds
	End Sub

	''' <summary>
	''' Lädt die Liste der 360°-Dokumentationen aus der Datenbank und dem Dateisystem
	''' </summary>
	Private Sub Load360Dokus()
		Try
			' The checkbox decides whether rows flagged as deleted are included.
			Dim dt = TORTERIO.BLL.FMBauDoku.Get360Dokus(m_ds, chkShowDeleted.IsChecked.Value)
			If (dt IsNot Nothing) Then
				Dim tp = IO.Path.Combine(TORTERIO.PlugInLib.PlugInManager.AppDataPath, "360_Rundgang_Export")
				' Each status column is added only if the returned table lacks it; rows already in
				' the table receive the DefaultValue. IsInDB defaults to True because every
				' queried row comes from the database, while folder-only rows set it to False
				' further down.
				If (Not dt.Columns.Contains("IsOnDisk")) Then
					dt.Columns.Add(New DataColumn("IsOnDisk", GetType(Boolean)) With {.DefaultValue = False})
				End If
				If (Not dt.Columns.Contains("IsOutOfDate")) Then
					dt.Columns.Add(New DataColumn("IsOutOfDate", GetType(Boolean)) With {.DefaultValue = False})
				End If
				If (Not dt.Columns.Contains("IsInDB")) Then
					dt.Columns.Add(New DataColumn("IsInDB", GetType(Boolean)) With {.DefaultValue = True})
				End If
				If (Not dt.Columns.Contains("IsInCloud")) Then
					dt.Columns.Add(New DataColumn("IsInCloud", GetType(Boolean)) With {.DefaultValue = False})
				End If
				If (Not dt.Columns.Contains("CloudUrl")) Then
					dt.Columns.Add("CloudUrl", GetType(String))
				End If
				If (Not dt.Columns.Contains("CloudURLText")) Then
					dt.Columns.Add("CloudURLText", GetType(String))
				End If
				If (Not dt.Columns.Contains("Path")) Then
					dt.Columns.Add("Path", GetType(String))
				End If

				' Each subfolder is one exported tour: its identity comes from
				' package.nw\Doku360Info.json, and a CloudURL.txt beside package.nw marks it as
				' uploaded.
				If (IO.Directory.Exists(tp)) Then
					Dim exportPath = IO.Directory.GetDirectories(tp)
					If (exportPath IsNot Nothing AndAlso exportPath.Count > 0) Then
						For Each p In exportPath
							Dim tpPkg = IO.Path.Combine(p, "package.nw")
							Dim rowUid As System.Guid = Guid.Empty
							Dim cloudUrlPath As String = IO.Path.Combine(p, "CloudURL.txt")
							Dim jsonPath As String = IO.Path.Combine(tpPkg, "Doku360Info.json")
							Dim tDoku360 As TORTERIO.BLL.Doku360Info = Nothing
							Dim tCloudUrl As String = String.Empty
							Dim tCloudUrlText As String = "In Cloud öffnen"
							Dim tInCloud As Boolean = False
							' The file's whole text is used as the cloud URL, exactly as written
							' by the cloud upload below.
							If (IO.File.Exists(cloudUrlPath)) Then
								tCloudUrl = IO.File.ReadAllText(cloudUrlPath)
								tInCloud = True
							End If

							If (IO.File.Exists(jsonPath)) Then
								' An unreadable JSON is reported and the folder is then treated as
								' unmatched, which gives it its own row with an empty UID.
								Try
									tDoku360 = Baudokumentation.Core.Dokumentation360.ReaDoku360InfoJson(jsonPath)
								Catch ex As Exception
									TORTERIO.LogHandler.ShowError(GetType(W360RundgangSelection), "Fehler beim Auslesen der Informationen zur Dokumentation." & vbCrLf & """" & jsonPath & """", ex)
									tDoku360 = Nothing
								End Try
							End If

							If (tDoku360 IsNot Nothing) Then
								' Matches by UID. Several database rows with the same UID all
								' receive this folder's path and flags.
								Dim tRows = dt.Select("UID = '" & tDoku360.UID.ToString & "'")
								If (tRows IsNot Nothing AndAlso tRows.Count > 0) Then
									rowUid = tDoku360.UID
									For Each tRow In tRows
										tRow("IsOnDisk") = True
										' A cloud URL already stored in the database wins; the
										' file's URL only fills rows that have none.
										If (tRow("IsInCloud") = False) Then
											If (tInCloud) Then
												tRow("IsInCloud") = True
												tRow("CloudUrl") = tCloudUrl
												tRow("CloudURLText") = tCloudUrlText

											End If
										End If
										tRow("Path") = p
										' The folder is flagged out of date when its stored change
										' date is earlier than the row's CHDAT, meaning the
										' database entry changed after the export. For example, a
										' folder saved on day 1 and a row changed on day 3 give
										' IsOutOfDate = True.
										If (TORTERIO.BLL.FMCommon.ToX14Date(tDoku360.CHDAT) < TORTERIO.BLL.FMCommon.ToX14Date(CDate(tRow("CHDAT")))) Then
											tRow("IsOutOfDate") = 1
										End If
									Next
								End If
							End If

							' Reached when there was no JSON, the JSON failed, or its UID matched
							' no row (for example a deleted tour while deleted rows are hidden).
							' The folder still gets a row, keeping the JSON's UID if one was read.
							If (rowUid = Guid.Empty) Then
								'FileInfo auslesen
								Dim dirInfo As New IO.DirectoryInfo(p)
								'ZeilenInfo erstellen
								Dim row As DataRow = dt.NewRow
								If (tDoku360 IsNot Nothing) Then
									rowUid = tDoku360.UID
								End If
								row("UID") = rowUid
								row("Name") = dirInfo.Name
								' Folder-only rows have no database dates, so both date columns
								' use the folder's creation time.
								row("CRDAT") = dirInfo.CreationTime
								row("CHDAT") = dirInfo.CreationTime
								row("Path") = p

								row("IsInCloud") = tInCloud
								If (tInCloud) Then
									row("CloudUrl") = tCloudUrl
									row("CloudURLText") = tCloudUrlText
								End If
								row("IsOnDisk") = True
								row("IsInDB") = False
								dt.Rows.Add(row)
							End If
						Next
						dt.AcceptChanges()
					End If
				End If

				' Commits the added columns and rows so every row ends up in the Unchanged state.
				dt.AcceptChanges()

				' Keeps the user's grid sort across reloads. On the first load m_dtCams is
				' Nothing, and VB compares a Nothing string as equal to an empty one, so the sort
				' falls back to Name.
				Dim oSort = If(m_dtCams?.Sort <> String.Empty, m_dtCams.Sort, "Name")
				m_dtCams = dt.DefaultView
				m_dtCams.Sort = oSort

				dgCams.ItemsSource = m_dtCams
			Else
				' A Nothing result from Get360Dokus clears the grid, but m_dtCams keeps the
				' previous view.
				dgCams.ItemsSource = Nothing
			End If
		Catch ex As Exception
			TORTERIO.LogHandler.ShowError(GetType(W360RundgangSelection), "Fehler beim Auslesen der 360° Foto Dokumentationen.", ex)
		End Try
	End Sub

	''' <summary>
	''' Returns an empty string when no row is selected or the tour is only in the database.
	''' </summary>
	Private Function GetSelected360DokumentationPath() As String
		Dim oSelectedItem = dgCams.SelectedItem
		If (oSelectedItem IsNot Nothing AndAlso TypeOf (oSelectedItem) Is DataRowView) Then
			Return DirectCast(oSelectedItem, DataRowView)("Path").ToString
		End If

		Return String.Empty
	End Function


	''' <summary>
	''' Returns the UID column as text, or an empty string when no row is selected.
	''' </summary>
	Private Function GetSelected360DokumentationUID() As String
		Dim oSelectedItem = dgCams.SelectedItem
		If (oSelectedItem IsNot Nothing AndAlso TypeOf (oSelectedItem) Is DataRowView) Then
			Return DirectCast(oSelectedItem, DataRowView)("UID").ToString
		End If

		Return String.Empty
	End Function

	''' <summary>
	''' Returns the Name column of the selected row, or an empty string when nothing is selected.
	''' </summary>
	Private Function GetSelected360DokumentationName() As String
		Dim oSelectedItem = dgCams.SelectedItem
		If (oSelectedItem IsNot Nothing AndAlso TypeOf (oSelectedItem) Is DataRowView) Then
			Return CStr(DirectCast(oSelectedItem, DataRowView)("Name"))
		End If

		Return String.Empty
	End Function

	Private Sub btnNew_Click(sender As Object, e As RoutedEventArgs)
		Try
			New360Dokumentation()
		Catch ex As Exception
			TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Erstellen der 360°-Dokumentation.", ex)
		End Try
	End Sub

	''' <summary>
	''' Works on a copy so the dialog's edits never change the template in m_Doku360Info; info
	''' points in the plan start switched on.
	''' </summary>
	Private Sub New360Dokumentation()
		Try
			If (m_Doku360Info Is Nothing) Then
				m_Doku360Info = New TORTERIO.BLL.Doku360Info
			End If
			Dim doku360Info = m_Doku360Info.Copy
			doku360Info.ShowInfoPointsInPlan = True
			Edit360Dokumentation(doku360Info)
		Catch ex As Exception
			TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Erstellen der 360°-Dokumentation.", ex)
		End Try
	End Sub

	''' <summary>
	''' Reloads the tour from the database by UID. With onlyUpdate True (the refresh command) the
	''' selection dialog is skipped and the tour is exported straight away.
	''' </summary>
	Private Sub Edit360Dokumentation(ByVal dokuUid As Guid, Optional onlyUpdate As Boolean = False)
		Try
			Dim doku360Info = TORTERIO.BLL.FMBauDoku.GetDoku360Info(m_ds, dokuUid)
			Edit360Dokumentation(doku360Info, onlyUpdate)
		Catch ex As Exception
			TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Erstellen der 360°-Dokumentation.", ex)
		End Try
	End Sub

	Private Sub Edit360Dokumentation(ByVal dokuInfo As TORTERIO.BLL.Doku360Info, Optional onlyUpdate As Boolean = False)
		Try
			If (dokuInfo IsNot Nothing) Then

				Dim tp = IO.Path.Combine(TORTERIO.PlugInLib.PlugInManager.AppDataPath, "360_Rundgang_Export")
				Dim doExport As Boolean = False

				' Opens the tour's stored drawing and waits for it before anything else. Export
				' later takes the drawing paths from the current XML document, so this keeps the
				' tour tied to its own drawing.
				If (dokuInfo.DWFPath <> String.Empty AndAlso dokuInfo.DWFName <> String.Empty) Then
					TORTERIO.PlugInLib.PlugInManager.Instance.OpenDrawingWaitForNew(IO.Path.Combine(dokuInfo.DWFPath, dokuInfo.DWFName))
				End If

				If onlyUpdate Then
					' The refresh path reloads the tour's cameras via GetDokuCams and exports
					' without asking the user.
					Baudokumentation.Core.Dokumentation360.GetDokuCams(dokuInfo)
					doExport = True
				Else
					Dim w360 = New W360RundgangSelection(tp, dokuInfo)
					' Each pool holds the distinct, non-empty values of one grid column in sorted
					' order. For example, Names "B", "", "A", "B" become ["A", "B"].
					w360.DisplayNamePool = m_dtCams.ToTable(True, "DisplayName").
						AsEnumerable.Select(Function(tRow) tRow(0).ToString).
						Where(Function(tValue) tValue <> String.Empty).
						Select(Function(tValue) tValue).OrderBy(Function(tValue) tValue).ToList
					w360.NamePool = m_dtCams.ToTable(True, "Name").
						AsEnumerable.Select(Function(tRow) tRow(0).ToString).
						Where(Function(tValue) tValue <> String.Empty).
						Select(Function(tValue) tValue).OrderBy(Function(tValue) tValue).ToList
					w360.DescriptionPool = m_dtCams.ToTable(True, "Description").
						AsEnumerable.Select(Function(tRow) tRow(0).ToString).
						Where(Function(tValue) tValue <> String.Empty).
						Select(Function(tValue) tValue).OrderBy(Function(tValue) tValue).ToList

					' ShowDialog returns Boolean?; a Nothing or False result (cancel or close)
					' leaves doExport False, so nothing is saved.
					If (w360.ShowDialog()) Then
						dokuInfo.Name = w360.Get360DokuName()
						dokuInfo.DisplayName = w360.Get360DokuDisplayName()
						dokuInfo.Description = w360.Get360DokuDescription()
						dokuInfo.StartCam = w360.GetStartCam()
						dokuInfo.Cams = w360.GetSelectedCams()
						dokuInfo.ShowInfoPointsInPlan = w360.Get360DokuShowInfoInPlan()
						'Startansicht
						dokuInfo.StartPitch = w360.EditDoku.StartPitch
						dokuInfo.StartYaw = w360.EditDoku.StartYaw
						dokuInfo.StartHfov = w360.EditDoku.StartHfov
						doExport = True
					End If
				End If

				If doExport Then
					Export(m_ds, dokuInfo)
				End If

			Else
				MsgBox("Die 360°-Dokumentation konnte nicht gefunden werden!", MsgBoxStyle.Exclamation, "360° Dokumentation...")
			End If
		Catch ex As Exception
			TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Erstellen der 360°-Dokumentation.", ex)
		End Try
	End Sub

	''' <summary>
	''' Order matters. The cameras are checked, a default name is set, an existing folder needs
	''' confirmation, the drawing paths are taken from the open document, and the tour is saved to
	''' the database to get its UID. Only then is the folder written in the background.
	''' </summary>
	Private Sub Export(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal doku360Info As TORTERIO.BLL.Doku360Info)
		' Workaround, to use in lambda functions
		Dim tpProgress As TORTERIO.WProgress = Nothing
		Try
			If (doku360Info IsNot Nothing) Then
				' A Nothing camera list makes the comparison Nothing, which If treats as False, so
				' it gets the "no cameras" message.
				If (doku360Info.Cams?.Count > 0) Then
					Dim tpTemplate As String = TORTERIO.PlugInLib.PlugInManager.BaudokuTemplatePath
					Dim tp = IO.Path.Combine(TORTERIO.PlugInLib.PlugInManager.AppDataPath, "360_Rundgang_Export")

					tpProgress = TORTERIO.WProgress.ShowProgress("Die 360°-Dokumentation wird erstellt.")

					' Only the first non-empty LiegId of the rooms is stored on the tour.
					Dim liegIds = TORTERIO.BLL.Common.ObjectKeyProvider.GetLiegIds_FromROOMs_Arr()

					If (String.IsNullOrWhiteSpace(doku360Info.Name)) Then
						' The name is also the export folder's name. A missing name becomes
						' "Doku_" plus the current time in the X14 format, and two tours with the
						' same name share one folder.
						doku360Info.Name = "Doku_" & TORTERIO.BLL.FMCommon.ToX14Date(Date.Now)
					End If
					Dim tpExport As String = IO.Path.Combine(tp, doku360Info.Name)
					If (liegIds IsNot Nothing AndAlso liegIds.Length > 0) Then
						If (liegIds(0) <> String.Empty) Then
							doku360Info.LiegId = liegIds(0)
						End If
					End If

					' On No, the progress window is closed and the method returns before anything
					' is written to the database or disk.
					If IO.Directory.Exists(tpExport) Then
						If MsgBox("Ein 360°-Dokumentation mit diesem Namen existiert bereits!" & vbCrLf & vbCrLf & "Möchten Sie die 360° Dokumentation Überschreiben?" & vbCrLf & "Es gehen eventuell Daten verloren!", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "360° Dokumentation...") = MsgBoxResult.Yes Then
							Try
								IO.Directory.Delete(tpExport, True)
							Catch ex As Exception
								Dim iEx = New Exception("Der Ordner """ & tpExport & """ konnte nicht gelöscht werden.", ex)
								TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Der Ordner """ & tpExport & """ konnte nicht gelöscht werden.", iEx)
								' Rethrowing aborts the export; the outer Catch then closes the
								' progress window.
								Throw iEx
							End Try
						Else
							tpProgress.Close()
							Exit Sub
						End If
					End If

					' The DWF and DWG locations always come from the currently open document, not
					' from the values the tour had before.
					Dim XDoc = TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc
					doku360Info.DWFPath = IO.Path.GetDirectoryName(XDoc.XMLPath)
					doku360Info.DWFName = TORTERIO.BLL.FMBauDoku.MangelPosition.DwfFileNameFromPath(XDoc.XMLPath)
					doku360Info.DWGPath = IO.Path.GetDirectoryName(XDoc.DWGPath)
					doku360Info.DWGName = TORTERIO.BLL.FMBauDoku.MangelPosition.DwgFileNameFromPath(XDoc.DWGPath)

					' The database UID is set on doku360Info before the task captures it, so the
					' exported folder carries the same UID that Load360Dokus later matches on.
					Dim dokUid = TORTERIO.BLL.FMBauDoku.InsertUpdate360Dokumentation(m_ds, doku360Info)
					doku360Info.UID = dokUid

					' The work function writes the tour from the template folder into tpExport.
					' The second function reloads the grid, closes the progress window and offers
					' to start the exported viewer.
					m_TaskCreateRG = TORTERIO.BLL.TaskHelper(Of Object).Create(
					Function(token As Threading.CancellationToken)
						Dim export360 As New Baudokumentation.Core.Export360(tpTemplate, tpExport, doku360Info)
						export360.ExportDoku(ds)
						Return Nothing
					End Function,
					Function(task As Task(Of Object))
						Load360Dokus()
						tpProgress.Close()

						If (MsgBox("Die 360°-Dokumentation wurde erfolgreich erstellt!" & vbCrLf & vbCrLf & "Möchten Sie die Dokumentation öffnen?", MsgBoxStyle.Information + MsgBoxStyle.YesNo, "360° Dokumentation...") = MsgBoxResult.Yes) Then
							' The viewer executable is expected directly in the export folder; the
							' open button below uses the same rule.
							Dim pData = IO.Path.Combine(tpExport, "360_Rundgang.exe")
							If (IO.File.Exists(pData)) Then
								Process.Start(pData)
							Else
								MsgBox("Die 360°-Dokumentation konnte nicht gefunden werden!", MsgBoxStyle.Exclamation, "360° Dokumentation...")
							End If
						End If

						Return Nothing
					End Function)

				Else
					MsgBox("Es wurden keine 360° Kameras ausgewählt!", MsgBoxStyle.Exclamation, "360° Dokumentation...")
				End If
			Else
				MsgBox("Die 360°-Dokumentation konnte nicht gefunden werden!", MsgBoxStyle.Exclamation, "360° Dokumentation...")
			End If
		Catch ex As Exception
			TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Erstellen der 360°-Dokumentation.", ex)
			If (tpProgress IsNot Nothing) Then
				tpProgress.Close()
			End If
		End Try
	End Sub

	''' <summary>
	''' Copies the whole tour folder to a folder the user picks.
	''' </summary>
	Private Sub btnFileExport_Click(sender As Object, e As RoutedEventArgs)
		Try
			CopyExportToFolder(False, False)
		Catch ex As Exception
			TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Exportieren der 360°-Dokumentation.", ex)
		End Try
	End Sub

	''' <summary>
	''' Copies to a fixed destination folder without a folder dialog.
	''' </summary>
	Private Sub btnFileExportIntern_Click(sender As Object, e As RoutedEventArgs)
		Try
			CopyExportToFolder(False, False, "\\fileserver.example\dfs\app\rkvweb\intern")
		Catch ex As Exception
			TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Exportieren der 360°-Dokumentation.", ex)
		End Try
	End Sub
	''' <summary>
	''' Copies to a fixed destination folder without a folder dialog.
	''' </summary>
	Private Sub btnFileExportExtern_Click(sender As Object, e As RoutedEventArgs)
		Try
			CopyExportToFolder(False, False, "\\fileserver.example\dfs\app\rkvweb\extern")
		Catch ex As Exception
			TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Exportieren der 360°-Dokumentation.", ex)
		End Try
	End Sub
	''' <summary>
	''' Copies only package.nw, into a subfolder named after the tour's UID and Name.
	''' </summary>
	Private Sub btnFileExportWeb_Click(sender As Object, e As RoutedEventArgs)
		Try
			CopyExportToFolder(True, True)
		Catch ex As Exception
			TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Exportieren der 360°-Dokumentation.", ex)
		End Try
	End Sub
	''' <summary>
	''' Shared, so the last chosen export folder is preselected in every window of this process.
	''' </summary>
	Private Shared m_LastExport As String
	Private m_TaskFileExport As TORTERIO.BLL.TaskHelper(Of Object)
	''' <summary>
	''' Worked example for destination D and a tour folder ...\Tour1. A plain copy goes to D\Tour1.
	''' With both flags set, the source becomes ...\Tour1\package.nw and the target becomes
	''' D\package.nw\&lt;UID&gt;_&lt;Name&gt;.
	''' </summary>
	Private Sub CopyExportToFolder(ByVal onlyCopyPackageNW As Boolean, ByVal renameToUID As Boolean, Optional destination As String = Nothing)

		Dim pfDok360 As String = GetSelected360DokumentationPath()
		' Rows that exist only in the database have an empty Path, so nothing at all happens for
		' them.
		If onlyCopyPackageNW AndAlso Not String.IsNullOrWhiteSpace(pfDok360) Then
			pfDok360 = IO.Path.Combine(pfDok360, "package.nw")
		End If
		If Not String.IsNullOrWhiteSpace(pfDok360) Then
			If (destination Is Nothing) Then
				destination = m_LastExport
				Dim dFolder As New System.Windows.Forms.FolderBrowserDialog
				dFolder.SelectedPath = destination
				' Cancelling leaves m_LastExport unchanged and copies nothing.
				If (dFolder.ShowDialog <> Forms.DialogResult.OK) Then
					Exit Sub
				End If
				destination = dFolder.SelectedPath
				m_LastExport = destination
			End If
			destination = IO.Path.Combine(destination, New IO.DirectoryInfo(pfDok360).Name)
			If renameToUID Then
				destination = IO.Path.Combine(destination, GetSelected360DokumentationUID() & "_" & GetSelected360DokumentationName())
			End If


			Dim tpProgress = TORTERIO.WProgress.ShowProgress("Die 360°-Dokumentation wird exportiert.")

			m_TaskFileExport = TORTERIO.BLL.TaskHelper(Of Object).Create(
				Function(token As Threading.CancellationToken)
					' Overwrite is True, so files already at the destination are replaced.
					My.Computer.FileSystem.CopyDirectory(pfDok360, destination, True)
					Return Nothing
				End Function,
					Function(task As Task(Of Object))
						tpProgress.Close()

						If (MsgBox("Der Offline 360°-Dokumentation wurde erfolgreich exportiert!" & vbCrLf & "Möchten Sie den Ordner öffnen?", MsgBoxStyle.Information + MsgBoxStyle.YesNo, "360° Dokumentation...") = MsgBoxResult.Yes) Then
							If (IO.Directory.Exists(destination)) Then
								Process.Start(destination)
							End If
						End If

						Return Nothing
					End Function)
		End If

	End Sub

	''' <summary>
	''' Holds the task started by the cloud upload; it is replaced on every upload.
	''' </summary>
	Private m_TaskCloudExport As TORTERIO.BLL.TaskHelper(Of Object)
	''' <summary>
	''' Zips package.nw, checks the size, logs in, uploads with the tour's UID, deletes the zip,
	''' then builds the viewer URL and writes it to CloudURL.txt. The completion step stores the URL
	''' in the database and reloads the grid.
	''' </summary>
	Private Sub btnCloudExport_Click(sender As Object, e As RoutedEventArgs)
		Try
			If (dgCams.SelectedItem IsNot Nothing AndAlso TypeOf (dgCams.SelectedItem) Is DataRowView) Then
				Dim dokuPath As String = DirectCast(dgCams.SelectedItem, DataRowView)("Path").ToString
				Dim dokuDisplayName As String = CStr(DirectCast(dgCams.SelectedItem, DataRowView)("Name"))
				Dim dokuUid As Guid = DirectCast(dgCams.SelectedItem, DataRowView)("UID")
				Dim dokuCloudUrl As String = String.Empty
				If (Not String.IsNullOrWhiteSpace(dokuPath)) Then
					' A cloud user must already be signed in; otherwise an error is shown and no
					' task is started.
					If Not CloudServices.CloudServices.CurrentUser Is Nothing Then
						Dim tpProgress = TORTERIO.WProgress.ShowProgress("Die 360°-Dokumentation wird in die Cloud exportiert.")
						' Both variables are captured by the two lambdas and carry the result from
						' the work function to the completion step. error_ codes: 1 means login
						' failed, 2 means the zip is missing, and -10 means too large (message
						' already shown). 0 with no positive upload id (an exception or a failed
						' upload) gives the generic message.
						Dim uploadResult = -1
						Dim error_ = 0
						m_TaskCloudExport = TORTERIO.BLL.TaskHelper(Of Object).Create(
							Function(token As Threading.CancellationToken)
								Try
									Dim url = CloudServices.CloudServices.CurrentUser.URL
									Dim ws As New CloudServices.CloudServices(url)
									Dim tpPackageNw = IO.Path.Combine(dokuPath, "package.nw")
									Dim tpPackageNwZip = IO.Path.Combine(dokuPath, "package.nw.zip")
									' A zip left from an earlier run is reused as it is, not
									' rebuilt.
									If Not IO.File.Exists(tpPackageNwZip) Then
										IO.Compression.ZipFile.CreateFromDirectory(tpPackageNw, tpPackageNwZip, IO.Compression.CompressionLevel.Optimal, False)
									End If
									If (IO.File.Exists(tpPackageNwZip)) Then

										Dim fileSize As Long = New IO.FileInfo(tpPackageNwZip).Length
										' 2147483648 bytes is 2^31, that is 2 GiB; a zip of
										' exactly that size is rejected.
										If (fileSize < 2147483648) Then
											If ws.Login(CloudServices.CloudServices.CurrentUser.UserName, CloudServices.CloudServices.CurrentUser.Password, "") Then
												Dim title As String = dokuDisplayName
												Dim descr As String = ""
												Dim keyWord1 As String = "ISHCloud-Areas-360Foto"
												Dim CatID As CloudServices.CloudServices.DOC_CAT = CloudServices.CloudServices.DOC_CAT.S360FOTODOKU
												Dim wid As CloudServices.CloudServices.DOC_WID = CloudServices.CloudServices.DOC_WID.RKV_IMMOBILIEN
												ws.Login(CloudServices.CloudServices.CurrentUser.UserName, CloudServices.CloudServices.CurrentUser.Password, "")
												Using fs = New IO.FileStream(tpPackageNwZip, IO.FileMode.Open)
													' The tour's UID is sent along with the file, which
													' links the cloud document to this tour.
													uploadResult = ws.UploadStream(fs, IO.Path.GetFileName(tpPackageNwZip), keyWord1, title, descr, CatID, wid, "360FotoDoku", "", dokuUid.ToString)
												End Using
												Try
													' The zip is removed whatever the upload returned; a
													' failed delete is only logged.
													IO.File.Delete(tpPackageNwZip)
												Catch ex As Exception
													TORTERIO.LogHandler.LogError(GetType(BaudokMain), "Fehler beim Löschen der hochgeladenen 360° Dokumentations ZIP Datei", ex)
												End Try

												If (uploadResult > 0) Then
													ws.Login(CloudServices.CloudServices.CurrentUser.UserName, CloudServices.CloudServices.CurrentUser.Password, "")
													Dim doc = ws.GetDocumentNoData(uploadResult)
													Dim changeDir As String = url
													' The public base is the service URL cut before
													' "CloudServices". For example, a URL of the form
													' <base>CloudServices/… yields <base>. A configured
													' change URL overrides it when set.
													If (changeDir.Contains("CloudServices")) Then
														changeDir = changeDir.Substring(0, changeDir.IndexOf("CloudServices"))
													End If
													dokuCloudUrl = TORTERIO.PropertyService.Get(Of String)("RKVView.Baudokumentation.360DokuChangeUrl", changeDir) & "360FotoDoku/" & doc.Schlagwoerter2 & "/start.htm"
													' Written next to package.nw so that Load360Dokus
													' shows the folder as in the cloud even for rows
													' without a stored URL.
													IO.File.WriteAllText(IO.Path.Combine(dokuPath, "CloudURL.txt"), dokuCloudUrl)
												End If
											Else
												error_ = 1
											End If
										Else
											error_ = -10
											MsgBox("Die 360°-Dokumentation überschreitet die maximale Uploadgröße (2 GB)!", MsgBoxStyle.Exclamation, "360° Dokumentation...")
										End If
									Else
										error_ = 2
									End If
								Catch ex As Exception
									TORTERIO.LogHandler.LogError(GetType(BaudokMain), "Fehler beim Hochladen der 360°-Dokumentation.", ex)
								End Try
								Return Nothing
							End Function,
							Function(task As Task(Of Object))
								tpProgress.Close()
								If (uploadResult > 0) Then
									' Stores the URL in the database only after a positive upload
									' id; the grid is then reloaded to show it.
									TORTERIO.BLL.FMBauDoku.Set360DokumentationtCloudUrl(m_ds, dokuUid, dokuCloudUrl)
									Load360Dokus()
									MsgBox("Die 360°-Dokumentation wurde erfolgreich in die Cloud exportiert!", MsgBoxStyle.Information, "360° Dokumentation...")
								Else
									If (error_ = 1) Then
										TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Es konnte keine Verbindung zu den CloudServices hergestellt werden, überprüfen Sie Ihre Einstellungen!", Nothing)
									ElseIf (error_ = 2) Then
										TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Die 360°-Dokumentation konnte nicht gefunden werden!", Nothing)
									ElseIf (error_ <> -10) Then
										TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Hochladen des Dokuments", Nothing)
									End If
								End If
								Return Nothing
							End Function)
					Else
						TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Es konnte keine Verbindung zu den CloudServices hergestellt werden, überprüfen Sie Ihre Einstellungen!", Nothing)
					End If
				Else
					MsgBox("Es wurde keine 360°-Dokumentation ausgewählt", MsgBoxStyle.Exclamation, "360° Dokumentation...")
				End If
			End If

		Catch ex As Exception
			TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Hochladen der 360°-Dokumentation.", ex)
		End Try
	End Sub

	''' <summary>
	''' Starts the local 360_Rundgang.exe of the selected folder. Database-only rows have no path
	''' and get the "none selected" message.
	''' </summary>
	Private Sub btnCloudOpen_Click(sender As Object, e As RoutedEventArgs)
		Try
			Dim pfDok360 As String = GetSelected360DokumentationPath()
			If Not String.IsNullOrWhiteSpace(pfDok360) Then
				Dim pData = IO.Path.Combine(pfDok360, "360_Rundgang.exe")
				If (IO.File.Exists(pData)) Then
					Process.Start(pData)
				Else
					MsgBox("Die 360°-Dokumentation konnte nicht gefunden werden!", MsgBoxStyle.Exclamation, "360° Dokumentation...")
				End If
			Else
				MsgBox("Es wurde keine 360°-Dokumentation ausgewählt", MsgBoxStyle.Exclamation, "360° Dokumentation...")
			End If

		Catch ex As Exception
			TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Öffnen der 360°-Dokumentation.", ex)
		End Try
	End Sub

	''' <summary>
	''' An empty URL still shows the QR panel, with no image in it.
	''' </summary>
	Private Sub ShowQRCode(cloudUrl As String)
		Try
			imQRCode.Source = Nothing
			If (cloudUrl <> String.Empty) Then
				Using img = TORTERIO.QRCode.QRCode.GetQRCode(cloudUrl, -1, TORTERIO.QRCode.QRCode.BorderSize.Medium)
					If (img IsNot Nothing) Then
						Using ms = New IO.MemoryStream
							img.Save(ms, Drawing.Imaging.ImageFormat.Png)
							ms.Position = 0

							Dim bmpImg = New Windows.Media.Imaging.BitmapImage()
							bmpImg.BeginInit()
							' OnLoad makes the bitmap read the whole stream during EndInit, which
							' is needed because the MemoryStream is disposed right after.
							bmpImg.CacheOption = Windows.Media.Imaging.BitmapCacheOption.OnLoad
							bmpImg.StreamSource = ms
							bmpImg.EndInit()
							imQRCode.Source = bmpImg
						End Using
					End If
				End Using
			End If

			gQRCode.Visibility = Windows.Visibility.Visible
		Catch ex As Exception
			TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Anzeigen des QR-Codes.", ex)
		End Try
	End Sub

	''' <summary>
	''' Asks two independent questions: remove the local folder (only if it exists) and mark the
	''' database entry deleted (only if IsInDB). The grid reloads only if either was done.
	''' </summary>
	Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs)
		Try
			If TypeOf (dgCams?.SelectedItem) Is DataRowView Then
				Dim drv = DirectCast(dgCams.SelectedItem, DataRowView)
				Dim p = drv("Path").ToString
				Dim doLoad As Boolean = False
				If (Not String.IsNullOrWhiteSpace(p)) Then
					If (IO.Directory.Exists(p)) Then
						If (MsgBox("Möchten Sie die 360°-Dokumentation von Ihrem PC löschen?", MsgBoxStyle.Information + MsgBoxStyle.YesNo, "360° Dokumentation...") = MsgBoxResult.Yes) Then
							My.Computer.FileSystem.DeleteDirectory(p, FileIO.DeleteDirectoryOption.DeleteAllContents)
							doLoad = True
						End If
					End If
				End If
				If (CBool(drv("IsInDB")) = True) Then
					If (MsgBox("Möchten Sie die 360°-Dokumentation aus der Datenbank löschen?", MsgBoxStyle.Information + MsgBoxStyle.YesNo, "360° Dokumentation...") = MsgBoxResult.Yes) Then
						TORTERIO.BLL.FMBauDoku.SetDeleted360Dokumentation(m_ds, drv("UID"))
						doLoad = True
					End If
				End If
				If doLoad Then
					Load360Dokus()
				End If
			End If

		Catch ex As Exception
			TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Löschen der 360°-Dokumentation.", ex)
		End Try
	End Sub

	''' <summary>
	''' Shared, so the last import folder is preselected in every window of this process.
	''' </summary>
	Private Shared m_LastImportExternPath As String = ""
	''' <summary>
	''' Imports defects from any tour folder the user picks, not just one listed in the grid.
	''' </summary>
	Private Sub btnImportExtern_Click(sender As Object, e As RoutedEventArgs)
		Try
			Dim dFolder As New System.Windows.Forms.FolderBrowserDialog
			dFolder.SelectedPath = m_LastImportExternPath
			dFolder.ShowNewFolderButton = False
			If (dFolder.ShowDialog = Forms.DialogResult.OK) Then
				m_LastImportExternPath = dFolder.SelectedPath
				ImportMaengel(m_LastImportExternPath)
			End If
		Catch ex As Exception
			TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Importieten der 360°-Dokumentation.", ex)
		End Try
	End Sub

	Private Sub btnImport_Click(sender As Object, e As RoutedEventArgs)
		Try
			Dim pfDok360 As String = GetSelected360DokumentationPath()
			ImportMaengel(pfDok360)
		Catch ex As Exception
			TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Importieten der 360°-Dokumentation.", ex)
		End Try
	End Sub

	''' <summary>
	''' Needs package.nw with both maengel.json and maengelPosition.json. Plan views are read from
	''' viewInfo.json in each subfolder of the plan folder, and the import runs under the current
	''' user's ID.
	''' </summary>
	Private Sub ImportMaengel(doku360Path As String)
		Try
			If (Not String.IsNullOrWhiteSpace(doku360Path) AndAlso IO.Directory.Exists(doku360Path)) Then
				Dim tpPkg = IO.Path.Combine(doku360Path, "package.nw")
				If (IO.Directory.Exists(tpPkg)) Then
					Dim tpMaengelJson As String = IO.Path.Combine(tpPkg, "maengel.json")
					Dim tpMaengelPosJson As String = IO.Path.Combine(tpPkg, "maengelPosition.json")
					' Path.Combine with a single argument returns that path unchanged.
					Dim tpPlan As String = IO.Path.Combine(Baudokumentation.Core.Dokumentation360.FolderPlan(doku360Path))
					If (IO.File.Exists(tpMaengelJson) AndAlso IO.File.Exists(tpMaengelPosJson)) Then
						Dim tMaengelImport = Baudokumentation.Core.Dokumentation360.ReadMaengelJson(tpMaengelJson)
						Dim tMaengelPosImport = Baudokumentation.Core.Dokumentation360.ReadMaengelPosJson(tpMaengelPosJson)
						Dim tMaengelViews As New Dictionary(Of String, TORTERIO.BLL.ViewInfo)
						If (IO.Directory.Exists(tpPlan)) Then
							Dim diTp = New System.IO.DirectoryInfo(tpPlan)
							For Each di In diTp.GetDirectories
								Dim tpMaengelView = IO.Path.Combine(di.FullName, "viewInfo.json")
								If (IO.File.Exists(tpMaengelView)) Then
									Dim tPlanViewInfo = Baudokumentation.Core.Dokumentation360.ReadPlanViewInfo(tpMaengelView)
									' Views are keyed by RKVID; when two plan folders share an
									' RKVID, only the first one read is kept.
									If (tPlanViewInfo?.viewInfo IsNot Nothing AndAlso Not tMaengelViews.ContainsKey(tPlanViewInfo.viewInfo.RKVID)) Then
										tMaengelViews.Add(tPlanViewInfo.viewInfo.RKVID, tPlanViewInfo.viewInfo)
									End If
								End If
							Next
						End If
						TORTERIO.BLL.FMBauDoku.ImportMaengelFromDoku(m_ds, tMaengelImport, tMaengelPosImport, DRARALIOSecurityProvider.CurrentUser.ID, tMaengelViews, False, False)
						MsgBox("360 Dokumentation erfolgreich importiert.", MsgBoxStyle.Information, "360 Dokumentation...")
					Else
						MsgBox("Es konnten kein Mängel in der 360 Dokumentation gefunden werden!", MsgBoxStyle.Exclamation, "360 Dokumentation...")
					End If

				Else
					MsgBox("Die 360 Dokumentation konnte nicht gefunden werden!", MsgBoxStyle.Exclamation, "360 Dokumentation...")
				End If
			Else
				MsgBox("Die 360 Dokumentation konnte nicht gefunden werden!", MsgBoxStyle.Exclamation, "360 Dokumentation...")
			End If
		Catch ex As Exception
			TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Importieten der 360°-Dokumentation.", ex)
		End Try
	End Sub

	''' <summary>
	''' The list is filled before the network check, so the grid shows even if the template server
	''' is slow or unreachable.
	''' </summary>
	Private Async Sub W360Rundgaenge_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		Try
			Load360Dokus()
			Await CheckForTemplateUpdate()
		Catch ex As Exception
			TORTERIO.LogHandler.ShowError(GetType(W360RundgangSelection), "Fehler beim Auslesen der 360° Foto Dokumentationen.", ex)
		End Try
	End Sub

#Region "Template"
	''' <summary>
	''' Download new template version 
	''' </summary>
	Public Async Function CheckForTemplateUpdate() As Task
		Try
			If TORTERIO.PropertyService.Get(Of Boolean)(TORTERIO.PlugInLib.Infrastructure.Configs.RKVView_Baudokumentation_Update360Template, False) Then
				Dim tpExportDir As String = IO.Path.Combine(TORTERIO.PlugInLib.PlugInManager.AppDataPath, "360_Rundgang")
				Dim tpUpdatedate As String = IO.Path.Combine(tpExportDir, "updatedate.txt")

				'check if update is needed
				Dim client = GetDefaultHttpClient()
				Dim request = New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Head, TemplateURL)
				Dim response = Await client.SendAsync(request)

				If (response.IsSuccessStatusCode) Then
					Dim oCurrentModified = response.Content.Headers.LastModified
					If (oCurrentModified IsNot Nothing AndAlso oCurrentModified.HasValue) Then
						'Check if new update is available
						Dim bCheckUpdate As Boolean = False
						If (IO.Directory.Exists(tpExportDir) AndAlso IO.File.Exists(tpUpdatedate)) Then
							Dim sUpdate = My.Computer.FileSystem.ReadAllText(tpUpdatedate)
							If (Not String.IsNullOrWhiteSpace(sUpdate)) Then
								Dim dUpdate As Date = TORTERIO.BLL.FMCommon.FromX14Date(sUpdate)
								If (oCurrentModified.Value.DateTime > dUpdate) Then
									bCheckUpdate = True
								End If
							Else
								bCheckUpdate = True
							End If
						Else
							bCheckUpdate = True
						End If

						' The prompt is shown only when an update is needed and no download is
						' running; the short-circuit AndAlso skips the MsgBox otherwise.
						If (bCheckUpdate AndAlso Not IsDownloadingTemplate AndAlso MsgBox("Es wurde eine neue Version der Vorlage für die 360°-Dokumentation gefunden!" & vbCrLf & vbCrLf & "Möchten Sie die neue Version herunterladen?", MsgBoxStyle.Information + MsgBoxStyle.YesNo, "360° Dokumentation...") = MsgBoxResult.Yes) Then
							Dim oProgress As TORTERIO.WProgress = TORTERIO.WProgress.ShowProgress("Die Vorlage der 360°-Dokumentation wird aktualisiert.")
							Await DownloadTemplate(oCurrentModified.Value.DateTime, oProgress)
						End If
					End If
				End If
			End If
		Catch ex As Exception
			TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Überprufen auf Updates der Vorlage für die 360°-Dokumentation.", ex)
		End Try
	End Function

	''' <summary>
	''' Downloads the new template and override the existing template
	''' </summary>
	Public Async Function DownloadTemplate(updateDate As Date, tSpinner As TORTERIO.WProgress) As Task
		Try
			' Set before any file work; it is reset in the completion function or in the Catch.
			IsDownloadingTemplate = True
			Dim tpExport = IO.Path.Combine(TORTERIO.PlugInLib.PlugInManager.AppDataPath, "360_Rundgang")
			Dim tpZip = tpExport & ".zip"
			If (IO.File.Exists(tpZip)) Then
				My.Computer.FileSystem.DeleteFile(tpZip)
			End If
			If (Not IO.File.Exists(tpZip)) Then
				Using filestream As New IO.FileStream(tpZip, IO.FileMode.Create)
					Dim client = GetDefaultHttpClient()
					Using networkstream As IO.Stream = Await client.GetStreamAsync(TemplateURL)
						Await networkstream.CopyToAsync(filestream)
					End Using
				End Using
			End If

			If (IO.File.Exists(tpZip)) Then
				Dim isExtracted As Boolean = False
				m_TaskDownloadUpdate = TORTERIO.BLL.TaskHelper(Of Object).Create(
					Function(token As Threading.CancellationToken)
						Try
							If (IO.Directory.Exists(tpExport)) Then
								IO.Directory.Delete(tpExport, True)
							End If
							IO.Compression.ZipFile.ExtractToDirectory(tpZip, tpExport)
							My.Computer.FileSystem.DeleteFile(tpZip)
							' Stores the server's Last-Modified, not the local time, so the next
							' check compares two server dates.
							IO.File.WriteAllText(IO.Path.Combine(tpExport, "updatedate.txt"), TORTERIO.BLL.FMCommon.ToX14Date(updateDate))
							isExtracted = True
						Catch ex As Exception
							TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Entpacken der Vorlage für die 360°-Dokumentation.", ex)
						End Try
						Return Nothing
					End Function,
					Function(task As Task(Of Object))
						tSpinner.Close()
						' Cleared only here, after extraction finished or failed, so no new prompt
						' can start a second download in between.
						IsDownloadingTemplate = False
						If (isExtracted) Then
							MsgBox("Die Vorlage für die 360°-Dokumentation wurde erfolgreich aktualisiert.", MsgBoxStyle.Information, "360° Dokumentation...")
						End If
						Return Nothing
					End Function)
			End If

		Catch ex As Exception
			IsDownloadingTemplate = False
			If (tSpinner IsNot Nothing) Then
				tSpinner.Close()
			End If
			TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Herunterladen der Vorlage für die 360°-Dokumentation.", ex)
		End Try
	End Function

	''' <summary>
	''' Each call builds a new client that uses the system proxy with the logged-on user's
	''' credentials. The one-hour timeout leaves room for the large template download.
	''' </summary>
	Private Function GetDefaultHttpClient() As Net.Http.HttpClient
		Dim defaultHandler As Net.Http.HttpClientHandler = New Net.Http.HttpClientHandler()
		defaultHandler.Proxy = Net.WebRequest.DefaultWebProxy
		defaultHandler.Proxy.Credentials = Net.CredentialCache.DefaultCredentials
		defaultHandler.UseDefaultCredentials = True
		' Increase Timeout
		Return New Net.Http.HttpClient(defaultHandler) With {.Timeout = New TimeSpan(1, 0, 0)}
	End Function

#End Region

	Private Sub BtnRefresh_Click(sender As Object, e As RoutedEventArgs)
		Load360Dokus()
	End Sub

	''' <summary>
	''' Reloads with the new checkbox state, which Load360Dokus passes to the database query.
	''' </summary>
	Private Sub ChkShowDeleted_Checked(sender As Object, e As RoutedEventArgs)
		Load360Dokus()
	End Sub

	Private Sub bCloseQRCode_Click(sender As Object, e As RoutedEventArgs)
		gQRCode.Visibility = Windows.Visibility.Collapsed
	End Sub

	''' <summary>
	''' CanExecute is always True; the handler itself checks the parameter type.
	''' </summary>
	Private m_CommandRefreshDoku As New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnRefreshDoku, AddressOf OnCanRefreshDoku)
	Public ReadOnly Property CommandRefreshDoku As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
		Get
			Return m_CommandRefreshDoku
		End Get
	End Property

	Private Sub OnRefreshDoku(param As Object)
		Try
			' Re-exports the tour with this UID without showing the selection dialog.
			If (param IsNot Nothing) AndAlso (TypeOf (param) Is Guid) Then
				Dim dokuUid As Guid = param
				Edit360Dokumentation(dokuUid, True)
			End If
		Catch ex As Exception
			TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Erstellen der 360°-Dokumentation.", ex)
		End Try
	End Sub

	Private Function OnCanRefreshDoku(param As Object) As Boolean
		Return True
	End Function

	Private m_CommandEditDoku As New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnEditDoku, AddressOf OnCanEditDoku)
	Public ReadOnly Property CommandEditDoku As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
		Get
			Return m_CommandEditDoku
		End Get
	End Property

	Private Sub OnEditDoku(param As Object)
		Try
			' Opens the selection dialog for the tour with this UID and exports it if the user
			' confirms.
			If (param IsNot Nothing) AndAlso (TypeOf (param) Is Guid) Then
				Dim dokuUid As Guid = param
				Edit360Dokumentation(dokuUid)
			End If
		Catch ex As Exception
			TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Bearbeiten der 360°-Dokumentation.", ex)
		End Try
	End Sub

	Private Function OnCanEditDoku(param As Object) As Boolean
		Return True
	End Function

	Private m_CommandOpenCloud As New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnOpenCloud, AddressOf OnCanOpenCloud)
	Public ReadOnly Property CommandOpenCloud As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
		Get
			Return m_CommandOpenCloud
		End Get
	End Property

	Private Sub OnOpenCloud(param As Object)
		Try
			If (param IsNot Nothing) AndAlso (TypeOf (param) Is String) Then
				Dim tUri As Uri = Nothing
				' Only absolute http or https URIs are started; any other string is ignored
				' without a message.
				If (Uri.TryCreate(param.ToString.Trim, UriKind.Absolute, tUri) AndAlso
					(tUri.Scheme = Uri.UriSchemeHttp OrElse tUri.Scheme = Uri.UriSchemeHttps)) Then
					Process.Start(tUri.AbsoluteUri)
				End If
			End If
		Catch ex As Exception
			TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Öffnen des Links zur 360°-Dokumentation.", ex)
		End Try
	End Sub

	Private Function OnCanOpenCloud(param As Object) As Boolean
		Return True
	End Function

	Private m_CommandOpenQRCode As New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnOpenQRCode, AddressOf OnCanOpenQRCode)
	Public ReadOnly Property CommandOpenQRCode As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
		Get
			Return m_CommandOpenQRCode
		End Get
	End Property

	Private Sub OnOpenQRCode(param As Object)
		Try
			' Shows the QR panel for the given cloud URL string.
			If (param IsNot Nothing) AndAlso (TypeOf (param) Is String) Then
				ShowQRCode(param.ToString)
			End If
		Catch ex As Exception
			TORTERIO.LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Anzeigen des QR-Codes.", ex)
		End Try
	End Sub

	Private Function OnCanOpenQRCode(param As Object) As Boolean
		Return True
	End Function

End Class
