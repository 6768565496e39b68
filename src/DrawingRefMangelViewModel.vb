' Lists the plan references of the selected element and lets the user open or delete them. Setting
' SelectedElement, or calling UpdateRefs, starts a cancellable background query through
' FMBauDoku.GetAssociatedPlans. Its continuation gives each row a display name, sorts the view,
' restores the row whose POS_UID equals SelectPosUid and rebuilds the quick-open list. The open
' command opens the drawing, selects the graph objects that match the multi-selection and zooms to
' one of them using ViewDistance. The delete command removes the selected assignments after a
' confirmation and then runs the query again, while command availability depends on the selected
' row and the write permission of the policy loaded in the constructor.
Imports TORTERIO.BLL
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Unity
Imports TORTERIO.Wpf.Common
Imports TORTERIO.PlugInLib
Imports TORTERIO.XMLStructure
Imports TORTERIO.LogHandler
Imports DOX.Framework.Core
Imports DOX.[Module].Common
Imports Microsoft.Win32
Imports Secure.Interface
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Xaml
Imports Baudokumentation.Core
Imports Baudokumentation.Integration


Public Class DrawingRefMangelViewModel
	Implements IDataErrorInfo
	Implements INotifyPropertyChanged

	Private m_PluginManager As PlugInManager
	Private m_DrawingRefs As DataView
	''' <summary>
	''' Kept as text so the view can bind to it and IDataErrorInfo can flag input that is not a
	''' whole number.
	''' </summary>
	Private m_ViewDistance As String = "10" 'default 10
	Private m_SelectedDrawingRef As DataRowView
	''' <summary>
	''' Multi-selection from the view, as DataRowView items. OnOpenDrawingRef selects graph objects
	''' for these rows and OnDeleteDrawingRef deletes each of them, while the single
	''' SelectedDrawingRef only decides whether the commands are enabled.
	''' </summary>
	Private m_SelectedDrawingRefs As IList
	Private m_SelectedElement As DataRowView
	Private m_ds As TORTERIODataSource
	''' <summary>
	''' POS_UID of the reference that should be selected again after each reload of DrawingRefs.
	''' </summary>
	Private m_SelectPosUid As Guid
	Private m_SecPolicy As DRARALIOSecurityPolicy
	''' <summary>
	''' One row per distinct REF_TYPE; each of these rows carries the open command in its added
	''' column so a quick-open button can bind to it.
	''' </summary>
	Public Property QuickOpenItems As List(Of DataRowView)
	Public Property OpenDrawingRefCommand As DelegateCommand(Of Object)
	Public Property DeleteDrawingRefCommand As DelegateCommand(Of Object)
	''' <summary>
	''' The running reference query, kept so a newer query can cancel it.
	''' </summary>
	Private m_TaskQueryDrawingRef As TaskHelper(Of DataTable)

	Public Property DrawingRefs As DataView
		Get
			Return m_DrawingRefs
		End Get
		Set(value As DataView)
			m_DrawingRefs = value
			OnPropertyChanged("DrawingRefs")
		End Set
	End Property

	Public Property ViewDistance As String
		Get
			Return m_ViewDistance
		End Get
		Set(value As String)
			m_ViewDistance = value
			OnPropertyChanged("ViewDistance")
		End Set
	End Property

	Public Property SelectedDrawingRef As DataRowView
		Get
			Return m_SelectedDrawingRef
		End Get
		Set(value As DataRowView)
			m_SelectedDrawingRef = value
			OnPropertyChanged("SelectedDrawingRef")
			' Open and delete availability depend on the selected row, so both commands re-evaluate
			' it whenever the selection changes.
			OpenDrawingRefCommand.RaiseCanExecuteChanged()
			DeleteDrawingRefCommand.RaiseCanExecuteChanged()
		End Set
	End Property

	Public Property SelectedDrawingRefs As IList
		Get
			Return m_SelectedDrawingRefs
		End Get
		Set(value As IList)
			m_SelectedDrawingRefs = value
			' Only stores the list. The row set that open and delete act on is read from this
			' field when the command runs.
			OnCanDeleteDrawingRef(Nothing)
		End Set
	End Property

	Public Property SelectedElement As DataRowView
		Get
			Return m_SelectedElement
		End Get
		Set(value As DataRowView)
			m_SelectedElement = value
			' The reference query starts before PropertyChanged is raised for the element.
			SelectedElementChanged()
			OnPropertyChanged("SelectedElement")
		End Set
	End Property

	Public Property SelectPosUid As Guid
		Get
			Return m_SelectPosUid
		End Get
		Set(value As Guid)
			m_SelectPosUid = value
		End Set
	End Property

    Public Sub New(ds As TORTERIODataSource, pm As PlugInManager)
        m_ds = ds
        m_PluginManager = pm
        ' The policy inherited for "Baudokumentation" is read once here; its AllowWrite decides
        ' later whether deleting is allowed.
        m_SecPolicy = DRARALIOSecurityProvider.GetInheritedSecPolicy("Baudokumentation")
        ' The commands must exist before SelectedDrawingRef is first set, because its setter calls
        ' RaiseCanExecuteChanged on both.
        OpenDrawingRefCommand = New DelegateCommand(Of Object)(AddressOf OnOpenDrawingRef, AddressOf OnCanOpenDrawingRef)
        DeleteDrawingRefCommand = New DelegateCommand(Of Object)(AddressOf OnDeleteDrawingRef, AddressOf OnCanDeleteDrawingRef)
    End Sub

	Private Sub SelectedElementChanged()
		QueryDrawingRef()
	End Sub

	Friend Sub UpdateRefs()
		QueryDrawingRef()
	End Sub

	''' <summary>
	''' Without a selected element the list and quick-open items are cleared at once; otherwise any
	''' earlier query is cancelled and a new one is started.
	''' </summary>
	Private Sub QueryDrawingRef()
		Try
			If SelectedElement IsNot Nothing Then
				If m_TaskQueryDrawingRef IsNot Nothing Then
					m_TaskQueryDrawingRef.Cancel()
				End If
				' The work function reads SelectedElement again when it runs, so it queries the
				' element selected at that moment. An empty MANGEL_UID yields no table, which the
				' continuation treats like an empty result.
				m_TaskQueryDrawingRef = TaskHelper(Of DataTable).Create(Function(token As CancellationToken)
																		   Dim ds As DataTable = Nothing
																		   If SelectedElement IsNot Nothing AndAlso SelectedElement("MANGEL_UID").ToString() <> String.Empty Then
																			   ds = FMBauDoku.GetAssociatedPlans(m_ds, SelectedElement("MANGEL_UID").ToString())
																		   End If

																		   Return ds
																	   End Function,
																   Function(task As Task(Of DataTable))
																	   ' A cancelled query has been replaced by a newer
																	   ' one, so its result is dropped and nothing here is
																	   ' changed.
																	   If task.IsCanceled Then
																		   Return Nothing
																	   End If

																	   Dim ds As DataTable = task.Result
																	   If ds IsNot Nothing AndAlso ds.Rows.Count > 0 Then
																		   ' Each query returns a new table, so the display
																		   ' column is added once per result.
																		   ds.Columns.Add("DRAWINGNAME", GetType(String))
																		   For Each row As DataRow In ds.Rows
																			   If row("RKV_ID").ToString() <> String.Empty Then
																				   Dim rkvID As String = CStr(row("RKV_ID"))
																				   ' Only the first 14 characters of RKV_ID go into the
																				   ' lookup; a 20-character id is cut to 14, while a
																				   ' 13-character id is skipped and the row keeps its
																				   ' stored DWF_NAME.
																				   If rkvID.Length >= 14 Then
																					   Dim dwfName As Object = m_PluginManager.QueryInformation("rkvid:" & rkvID.Substring(0, 14), "FMS Baum", "DOXModue_Common")
																					   ' A non-empty string returned by the plug-in lookup
																					   ' replaces the stored DWF_NAME, which is also the
																					   ' file that OnOpenDrawingRef later opens.
																					   If dwfName IsNot Nothing AndAlso TypeOf dwfName Is String AndAlso dwfName <> String.Empty Then
																						   row("DWF_NAME") = dwfName
																					   End If
																				   End If
																			   End If
																			   ' The display name is the file name without its
																			   ' folder and extension, so a DWF_NAME of
																			   ' "C:\plans\floor1.dwf" shows as "floor1". Rows
																			   ' without any DWF_NAME get the placeholder text
																			   ' below.
																			   If row("DRAWINGNAME").ToString() = String.Empty AndAlso row("DWF_NAME").ToString() <> String.Empty Then
																				   row("DRAWINGNAME") = Path.GetFileNameWithoutExtension(CStr(row("DWF_NAME")))
																			   End If
																			   If row("DRAWINGNAME").ToString() = String.Empty Then
																				   row("DRAWINGNAME") = "(kein Plan gefunden)"
																			   End If
																		   Next
																		   DrawingRefs = ds.DefaultView
																	   Else
																		   DrawingRefs = Nothing
																	   End If

																	   If DrawingRefs IsNot Nothing Then
																		   ' The sort order also decides which row per REF_TYPE
																		   ' becomes the quick-open item in LoadQuickOpenItems:
																		   ' the one with the lowest ID2.
																		   DrawingRefs.Sort = "REF_TYPE, ID2"

																		   ' The selection is only moved when the current row
																		   ' does not already carry the wanted POS_UID.
																		   ' Otherwise the first matching row in sort order is
																		   ' chosen, and setting it refreshes both commands.
																		   If m_SelectPosUid <> Nothing AndAlso m_SelectPosUid <> Guid.Empty Then
																			   If SelectedDrawingRef IsNot Nothing AndAlso CType(SelectedDrawingRef("POS_UID"), Guid) = m_SelectPosUid Then
																			   Else
																				   Dim query = From tDrawRef In DrawingRefs
																							   Where CType(tDrawRef("POS_UID"), Guid) = m_SelectPosUid
                                            Select tDrawRef
                                        If query IsNot Nothing AndAlso query.Count > 0 Then
                                            SelectedDrawingRef = CType(query(0), DataRowView)
                                        End If
																			   End If

																		   End If
																	   End If

                                        ' Runs after DrawingRefs has been set and sorted, because
                                        ' the quick-open list is built from that view.
                                        LoadQuickOpenItems()

                                        Return Nothing
                                    End Function)

            Else
                DrawingRefs = Nothing
                LoadQuickOpenItems()
            End If
        Catch ex As Exception
            LogError(GetType(DrawingRef), "Error while loading QueryDrawingRef", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the first row of each REF_TYPE in view order; for types A, A, B the list holds two
    ''' rows. The command column is added to the table of the current view, which each query creates
    ''' anew.
    ''' </summary>
    Private Sub LoadQuickOpenItems()
        If DrawingRefs IsNot Nothing Then
            Dim tColl As New Dictionary(Of String, DataRowView)
            DrawingRefs.Table.Columns.Add("OpenDrawingRefCommand", GetType(DelegateCommand(Of Object)))
            For Each dvs As DataRowView In DrawingRefs
                If Not tColl.ContainsKey(CStr(dvs("REF_TYPE"))) Then
                    tColl.Add(CStr(dvs("REF_TYPE")), dvs)
                    dvs("OpenDrawingRefCommand") = OpenDrawingRefCommand
                End If
            Next
            QuickOpenItems = tColl.Values.ToList()
        Else
            QuickOpenItems = Nothing
        End If
        OnPropertyChanged("QuickOpenItems")
    End Sub

    Private Sub OnOpenDrawingRef(param As Object)
        Try
            Dim tDrawRef As DataRowView
            ' A parameter array carries the row to open in its first element; a null first
            ' element, or no array at all, falls back to SelectedDrawingRef.
            If param IsNot Nothing AndAlso TypeOf (param) Is Array Then
                tDrawRef = CType(param(0), DataRowView)
                If CType(param, Array).Length = 2 Then
                    param = param(1)
                Else
                    param = String.Empty
                End If
            Else
                tDrawRef = SelectedDrawingRef
            End If
            If tDrawRef Is Nothing Then
                tDrawRef = SelectedDrawingRef
            End If
            If tDrawRef IsNot Nothing Then
                ' The session flag is set before the drawing is opened, and DoEvents lets queued
                ' Windows Forms messages run before and after opening.
                TORTERIO.SessionService.Set("Baudokumentation", "RKVView_ViewerDoc_Foreground", 1)
                System.Windows.Forms.Application.DoEvents()
                m_PluginManager.OpenDrawingWaitForNew(CStr(tDrawRef("DWF_NAME")))
                System.Windows.Forms.Application.DoEvents()
                Dim tDistance As Double
                ' Text that is not a number, such as "abc", falls back to a zoom distance of 10.
                If Not Double.TryParse(ViewDistance, tDistance) Then
                    tDistance = 10 'Default
                End If
                ' The following dictionaries group matched Position references by RKV_ID: rows
                ' with a non-zero DOC_ID go as (DOC_ID, POS_UID) pairs, rows with a file go as
                ' (path, POS_UID) pairs, and IS360 rows of either kind only add their POS_UID to
                ' the separate 360 list.
                Dim rkvIDs As New Dictionary(Of String, List(Of KeyValuePair(Of Integer, String)))
                Dim ddrs As New Dictionary(Of String, List(Of KeyValuePair(Of String, String)))
                Dim _360Ids As New Dictionary(Of String, List(Of String))
                Dim tRKVID As String = Nothing
                Dim tHandle As String = Nothing
                Dim tHID As String = Nothing
                Dim tParam As DataRowView = Nothing
                If TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc?.GraphDoc IsNot Nothing Then
                    ' The old selection is cleared, and the new one is built inside a select
                    ' transaction that EndSelectTransaction closes after the loop.
                    TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.DeselectObjects()
                    TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.BeginSelectTransaction()
                    If m_SelectedDrawingRefs IsNot Nothing AndAlso m_SelectedDrawingRefs.Count > 0 Then
                        Dim tCount As Integer = 0
                        ' Each graph object is checked against every selected reference. A
                        ' Position or PositionNoPlan row matches by RKV_ID, while any other type
                        ' matches by HANDLE or HID, and each match selects the object and ends the
                        ' inner scan.
                        For Each go As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase In TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects
                            For Each drawRef As DataRowView In m_SelectedDrawingRefs
                                If drawRef("RKV_ID").ToString() <> String.Empty Then
                                    If go.RKVId = drawRef("RKV_ID").ToString() Then
                                        tParam = drawRef
                                        ' A row whose RKV_ID matches but whose type is not a
                                        ' position type does not count here and is checked against
                                        ' HANDLE and HID below.
                                        If drawRef("REF_TYPE_ID") = FMBauDoku.MangelPosRefType.Position OrElse drawRef("REF_TYPE_ID") = FMBauDoku.MangelPosRefType.PositionNoPlan Then
                                            go.SelectMe(True)
                                            tRKVID = drawRef("RKV_ID").ToString()
                                            ' A stored document id takes precedence; only without
                                            ' one are DATEIPATH and DATEINAME joined into a file
                                            ' path.
                                            If Not IsDBNull(drawRef("DOC_ID")) AndAlso drawRef("DOC_ID") <> 0 Then
                                                If CBool(drawRef("IS360")) Then
                                                    If Not _360Ids.ContainsKey(drawRef("RKV_ID").ToString()) Then
                                                        _360Ids.Add(drawRef("RKV_ID").ToString(), New List(Of String))
                                                    End If
                                                    _360Ids.Item(drawRef("RKV_ID").ToString()).Add(drawRef("POS_UID").ToString())
                                                Else
                                                    If Not rkvIDs.ContainsKey(drawRef("RKV_ID").ToString()) Then
                                                        rkvIDs.Add(drawRef("RKV_ID").ToString(), New List(Of KeyValuePair(Of Integer, String)))
                                                    End If
                                                    rkvIDs.Item(drawRef("RKV_ID").ToString()).Add(New KeyValuePair(Of Integer, String)(CInt(drawRef("DOC_ID")), drawRef("POS_UID").ToString()))
                                                End If
                                            ElseIf Not IsDBNull(drawRef("DATEINAME")) AndAlso drawRef("DATEINAME").ToString() <> String.Empty Then
                                                Dim tFileName As String = IO.Path.Combine(drawRef("DATEIPATH").ToString(), drawRef("DATEINAME").ToString())
                                                If CBool(drawRef("IS360")) Then
                                                    If Not _360Ids.ContainsKey(drawRef("RKV_ID").ToString()) Then
                                                        _360Ids.Add(drawRef("RKV_ID").ToString(), New List(Of String))
                                                    End If
                                                    _360Ids.Item(drawRef("RKV_ID").ToString()).Add(drawRef("POS_UID").ToString())
                                                Else
                                                    If Not ddrs.ContainsKey(drawRef("RKV_ID").ToString()) Then
                                                        ddrs.Add(drawRef("RKV_ID").ToString(), New List(Of KeyValuePair(Of String, String)))
                                                    End If
                                                    ddrs.Item(drawRef("RKV_ID").ToString()).Add(New KeyValuePair(Of String, String)(tFileName, drawRef("POS_UID").ToString()))
                                                End If
                                            End If
                                            tCount += 1
                                            Exit For
                                        End If
                                    End If
                                End If
                                If drawRef("HANDLE").ToString() <> String.Empty Then
                                    If go.AcadHandle = drawRef("HANDLE").ToString() Then
                                        If drawRef("REF_TYPE_ID") <> FMBauDoku.MangelPosRefType.Position AndAlso drawRef("REF_TYPE_ID") <> FMBauDoku.MangelPosRefType.PositionNoPlan Then
                                            go.SelectMe(True)
                                            tHandle = drawRef("HANDLE").ToString()
                                            tCount += 1
                                            Exit For
                                        End If
                                    End If
                                End If
                                If drawRef("HID").ToString() <> String.Empty Then
                                    If go.HID = drawRef("HID").ToString() Then
                                        If drawRef("REF_TYPE_ID") <> FMBauDoku.MangelPosRefType.Position AndAlso drawRef("REF_TYPE_ID") <> FMBauDoku.MangelPosRefType.PositionNoPlan Then
                                            go.SelectMe(True)
                                            tHID = drawRef("HID").ToString()
                                            tCount += 1
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                            ' The scan of graph objects stops once the number of matches reaches
                            ' the number of selected references. With fewer matches it runs
                            ' through every object.
                            If tCount = m_SelectedDrawingRefs.Count Then
                                Exit For
                            End If
                        Next
                    End If
                    TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.EndSelectTransaction()
                End If
                ' The zoom prefers RKV_ID, then HID, then HANDLE, each of the reference that matched.
                If tRKVID <> String.Empty Then
                    m_PluginManager.ZoomOnElement("", tRKVID, "", "", tDistance, False)
                ElseIf tHID <> String.Empty Then
                    m_PluginManager.ZoomOnElement("", "", tHID, "", tDistance, False)
                ElseIf tHandle <> String.Empty Then
                    m_PluginManager.ZoomOnElement("", "", "", tHandle, tDistance, False)
                End If
            End If
        Catch ex As Exception
            ' Any failure while opening or selecting is shown to the user instead of only being
            ' logged.
            ShowError(GetType(DrawingRef), "Fehler beim öffnen des Planverweises.", ex)
        End Try
    End Sub

    Private Function OnCanOpenDrawingRef(param As Object) As Boolean
        Try
            ' Opening needs only a selected row; a row given through the command parameter does
            ' not change this result.
            Return m_SelectedDrawingRef IsNot Nothing
        Catch ex As Exception
            LogError(GetType(DrawingRefViewModel), "Fehler beim prüfen der Ausführungsberechtigungen für das Öffnen eines Planverweises.", ex)
        End Try
        Return False
    End Function

    Private Sub OnDeleteDrawingRef(param As Object)
        ' Nothing is deleted unless the user answers Yes. Each selected row is then removed by its
        ' POS_UID, and the list is queried again so deleted rows disappear.
        If MsgBox("Wollen Sie diese Zuweisung(en) wirklich löschen?", MsgBoxStyle.Question + MsgBoxStyle.Critical + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            If m_SelectedDrawingRefs IsNot Nothing AndAlso m_SelectedDrawingRefs.Count > 0 Then
                For Each drawRef As DataRowView In m_SelectedDrawingRefs
                    FMBauDoku.DeleteAssign(m_ds, drawRef("POS_UID").ToString())
                Next
            End If
            MsgBox("Zuweisung(en) wurde erfolgreich gelöscht.", MsgBoxStyle.Information)
            QueryDrawingRef()
        End If
    End Sub

    Private Function OnCanDeleteDrawingRef(param As Object) As Boolean
        Try
            ' Deleting requires a selected row with a stored POS_UID and write permission. If this
            ' check throws, the error is logged and the command stays disabled.
            Return m_SelectedDrawingRef IsNot Nothing AndAlso Not IsDBNull(m_SelectedDrawingRef("POS_UID")) AndAlso m_SecPolicy.AllowWrite
        Catch ex As Exception
            LogError(GetType(DrawingRefViewModel), "Fehler beim prüfen der Ausführungsberechtigungen für das Löschen eines Planverweises.", ex)
        End Try
        Return False
    End Function

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' The property name is compared in lower case, and only ViewDistance is checked. Text
            ' such as "10" passes, while "-5" or "2.5" fails the unsigned whole-number parse and
            ' returns the message.
            Select Case columnName.ToLower
                Case "viewdistance"
                    Dim tValue As UInteger
                    If Not UInteger.TryParse(m_ViewDistance, tValue) Then
                        Return "Anzeigebereich muß eine ganze Zahl sein."
                    End If
            End Select
            Return String.Empty
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(ByVal Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

End Class
