Imports System.Windows.Forms
Imports DRARALIOSecure
Imports TORTERIO.BLL
Imports TORTERIO.PlugInLib
Imports TORTERIO.TORTERIO2DEngine.TORTERIODocuments
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.XMLStructure
Imports TORTERIO.XMLStructure.XMLDocument

''' <summary>The defect list and its commands, run through MaengelViewModel as ucBaudokMain and the Maengel view join it.</summary>
Public Class MaengelTests
    Private m_ds As TORTERIODataSource
    Private m_Doc As XMLDoc
    Private m_Dir As String
    Private m_Handler As MangelScriptIconHandler

    ''' <summary>A host with Plan1 open, the pin handler registered and the defect list view model made as ucBaudokMain makes it.</summary>
    Private Function NewList(Optional groupLevel As Integer = 100) As MaengelViewModel
        TORTERIO.LogHandler.Entries.Clear()
        m_ds = New TORTERIODataSource : FMBauDoku.DataSource = m_ds
        m_Dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N"))).FullName
        m_Doc = New XMLDoc With {.XMLPath = Path.Combine(m_Dir, "Plan1.dwf.xml"), .DWGPath = Path.Combine(m_Dir, "Plan1.dwg")}
        XMLDoc.CurrentXMLDoc = m_Doc : XMLDoc.MainXMLDoc = m_Doc
        DRARALIOSecurityProvider.SetPolicy("Baudokumentation", New DRARALIOSecurityPolicy With {.AllowRead = True, .AllowWrite = True, .GroupLevel = groupLevel})
        m_Handler = New MangelScriptIconHandler(m_ds)
        Dim vm As New MaengelViewModel(PlugInManager.Instance)
        ' What Maengel.xaml.vb does with the filter.
        AddHandler vm.PropertyChanged, Sub(s, e)
                                           If e.PropertyName = "MaengelFilter" AndAlso vm.Maengel IsNot Nothing Then vm.Maengel.RowFilter = vm.MaengelFilter
                                       End Sub
        Return vm
    End Function

    ''' <summary>A defect; with x, also its position on Plan1 at (x, 2).</summary>
    Private Function AddMangel(text As String, status As FMBauDoku.MangelStatus, rkvId As String, Optional art As String = "A1", Optional x As Double? = Nothing) As Guid
        Dim uid = Guid.NewGuid
        m_ds.DataSet.Tables("BAUDOK_MANGEL").Rows.Add(Values(m_ds.DataSet.Tables("BAUDOK_MANGEL"), "MANGEL_UID", uid, "MANGEL_TEXT", text, "STATUS", CInt(status), "RKV_ID", rkvId, "ART_UID", art, "CRUID", 1))
        If x.HasValue Then m_ds.DataSet.Tables("BAUDOK_MANGEL_POS").Rows.Add(Values(m_ds.DataSet.Tables("BAUDOK_MANGEL_POS"), "POS_UID", Guid.NewGuid, "MANGEL_UID", uid, "REF_TYPE", CInt(FMBauDoku.MangelPosRefType.Plan), "DWF_NAME", "Plan1.dwf", "X", x.Value, "Y", 2.0, "Z_REL", 0.0))
        Return uid
    End Function

    Private Shared Function Values(t As DataTable, ParamArray pairs As Object()) As DataRow
        Dim r = t.NewRow
        For i = 0 To pairs.Length - 1 Step 2
            r(CStr(pairs(i))) = pairs(i + 1)
        Next
        Return r
    End Function

    Private Function Stored(uid As Guid, Optional table As String = "BAUDOK_MANGEL") As DataRow()
        Return m_ds.DataSet.Tables(table).Select($"MANGEL_UID = '{uid}'")
    End Function

    Private Shared Function Row(vm As MaengelViewModel, uid As Guid) As DataRowView
        Return vm.Maengel.Cast(Of DataRowView).Single(Function(r) CType(r("MANGEL_UID"), Guid) = uid)
    End Function

    ''' <summary>Answers the next modal forms (MsgBox, host dialogs) in turn, as a user would.</summary>
    Private Shared Sub Answer(ParamArray answers As Action(Of Form)())
        Dim queue As New Queue(Of Action(Of Form))(answers), seen As New HashSet(Of Form)
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim f = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(x) x.Visible AndAlso x.Modal AndAlso Not seen.Contains(x))
                               If f Is Nothing Then Return
                               seen.Add(f)
                               queue.Dequeue()(f)
                               If queue.Count = 0 Then t.Dispose()
                           End Sub
        t.Start()
    End Sub

    Private Shared Function Press(result As DialogResult) As Action(Of Form)
        Return Sub(f) f.DialogResult = result
    End Function

    Private Shared Function AllControls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim until = Now.AddSeconds(10)
        Do Until condition() OrElse Now > until
            Application.DoEvents() : Threading.Thread.Sleep(20)
        Loop
    End Sub

    <Fact>
    Public Sub LoadDataListsTheReadableDefectsWithTheirTextsAndFilters()
        Dim vm = NewList(200)
        DRARALIOSecurityProvider.SetPolicy("Baudokumentation", New DRARALIOSecurityPolicy With {.AllowRead = True}, "100200")
        Dim mine = AddMangel("Riss", FMBauDoku.MangelStatus.OffenAktuell, "100200-003-012")
        AddMangel("Fremd", FMBauDoku.MangelStatus.OffenAktuell, "999999-001-001")
        AddMangel("Erledigt", FMBauDoku.MangelStatus.Geschlossen, "100200-003-012")
        vm.CommandRefresh.Execute(Nothing)

        Assert.Equal(mine, CType(vm.Maengel.Cast(Of DataRowView).Single()("MANGEL_UID"), Guid))
        Assert.Equal("OffenAktuell", Row(vm, mine)("STATUS_TEXT"))
        Assert.Contains(vm.FilterLiegenschaft.Cast(Of DataRowView), Function(r) r("LIEGID").ToString = "100200")
        vm.SelectedFilterLiegenschaft = vm.FilterLiegenschaft.Cast(Of DataRowView).First(Function(r) r("LIEGID").ToString = "100200")
        Assert.Equal($"STATUS = {CInt(FMBauDoku.MangelStatus.OffenAktuell)} AND RKV_ID like '100200%'", vm.MaengelFilter)
        vm.SelectedStatusFilterID = 0
        Assert.Equal(2, vm.Maengel.Count)
        Assert.Empty(TORTERIO.LogHandler.Entries)
    End Sub

    ''' <summary>" AND " was trimmed as a set of characters, so a lone type clause lost its "A".</summary>
    <Fact>
    Public Sub TheTypeFilterAloneKeepsItsColumnName()
        Dim vm = NewList()
        AddMangel("Riss", FMBauDoku.MangelStatus.OffenAktuell, "100200-003-012", "A1")
        AddMangel("Fleck", FMBauDoku.MangelStatus.OffenAktuell, "100200-003-012", "A2")
        vm.CommandRefresh.Execute(Nothing)
        vm.SelectedStatusFilterID = 0
        vm.SelectedFilterArt = vm.FilterArts.Cast(Of DataRowView).First(Function(r) r("ART_UID").ToString = "A2")
        Assert.Equal("ART_UID = 'A2'", vm.MaengelFilter)
        Assert.Equal("Fleck", vm.Maengel.Cast(Of DataRowView).Single()("MANGEL_TEXT"))
    End Sub

    <Fact>
    Public Sub AnEditedRowIsSavedAndDeletingHidesItsPin()
        Dim vm = NewList()
        Dim uid = AddMangel("Riss", FMBauDoku.MangelStatus.OffenAktuell, "100200-003-012", x:=2)
        m_Handler.OnXmlDocChanged(m_Doc, m_ds, Nothing, New Doku360Info)
        vm.CommandRefresh.Execute(Nothing)
        vm.SelectedMangel = Row(vm, uid)

        vm.SelectedMangel("MANGEL_TEXT") = "Riss, breiter"
        Assert.Equal("Riss, breiter", Stored(uid)(0)("MANGEL_TEXT"))
        Assert.True(vm.CommandDelete.CanExecute(Nothing))
        Answer(Press(DialogResult.Yes))
        vm.CommandDelete.Execute(vm.SelectedMangel)
        Assert.Equal(CInt(FMBauDoku.MangelStatus.Geloescht), CInt(Stored(uid)(0)("STATUS")))
        Assert.False(m_Doc.GraphDoc.GraphObjects.ContainsKey(uid.ToString))
        Assert.Empty(TORTERIO.LogHandler.Entries)
    End Sub

    <Fact>
    Public Sub AddTakesTheLocationOfTheSelectedDoor()
        Dim vm = NewList()
        vm.CommandRefresh.Execute(Nothing)
        Dim door = m_Doc.GraphDoc.AddScriptIcon("door", New TORTERIOPoint(1, 1))
        door.GewerkID = 1001
        door.AttachedObjects = New TORTERIOGraphNode
        CType(door.AttachedObjects, TORTERIOGraphNode).ThemeFieldValues("ZU_RAUM_ID") = "100200-003-012"
        m_Doc.GraphDoc.SelectedObjects.Add(door, "door")

        Answer(Press(DialogResult.OK))
        vm.CommandAdd.Execute(Nothing)
        Assert.Equal("100200-003-012", vm.SelectedMangel("RKV_ID"))
        Assert.Single(Stored(CType(vm.SelectedMangel("MANGEL_UID"), Guid)))
        Assert.Empty(TORTERIO.LogHandler.Entries)
    End Sub

    ''' <summary>The pins were refreshed only for a handler type that is not the registered one, so the new pin never showed.</summary>
    <Fact>
    Public Sub QuickAddByAClickStoresTheDefectAndShowsItsPin()
        Dim vm = NewList()
        vm.CommandRefresh.Execute(Nothing)
        m_Doc.GraphDoc.AddRoom("100200-003-012", New RectangleF(0, 0, 10, 10))
        m_Doc.GraphDoc.AddEventHandler(New ISHGDocument.MouseActionHandler(AddressOf vm.MouseAction))
        vm.CommandQuickAdd.Execute(Nothing)
        m_Doc.GraphDoc.Click(MouseButtons.Left, New PointF(80, 80))

        Dim uid = CType(vm.SelectedMangel("MANGEL_UID"), Guid)
        Assert.Equal("100200-003-012", Stored(uid)(0)("RKV_ID"))
        Assert.Single(Stored(uid, "BAUDOK_MANGEL_POS"))
        Assert.True(m_Doc.GraphDoc.GraphObjects.ContainsKey(uid.ToString))
        Assert.Empty(TORTERIO.LogHandler.Entries)
    End Sub

    <Fact>
    Public Sub DocumentsAndAPhotoAreAttachedToTheDefect()
        Dim vm = NewList()
        Dim uid = AddMangel("Riss", FMBauDoku.MangelStatus.OffenAktuell, "100200-003-012")
        vm.CommandRefresh.Execute(Nothing)
        vm.SelectedMangel = Row(vm, uid)

        Answer(Sub(f)
                   Dim added As New BLL.Documents.Document With {.Key = uid.ToString, .Name = "Plan.pdf", .Category = 4000, .Word = 1}
                   added.SetNewDocumentData({1, 2, 3}, True)
                   BLL.Documents.DocumentHelper.AddDocument(added, m_ds, PlugInManager.Instance, 1)
                   f.DialogResult = DialogResult.OK
               End Sub)
        vm.CommandDocument.Execute(Nothing)
        Assert.Single(FMBauDoku.MangelDocEvents(m_ds, uid.ToString))

        Answer(Press(DialogResult.OK))
        vm.CommandTakeFoto.Execute(Nothing)
        Dim docs = FMDocuments.GetAlleDokumente(m_ds, PlugInManager.Instance.SecurityProvider, uid.ToString, 4000, 1)
        Dim photo = BLL.Documents.DocumentHelper.GetDocumentWeb(CInt(docs.Rows(1)("ID")), m_ds, True)
        Using img = Image.FromStream(New MemoryStream(photo.Data))
            Assert.Equal(Imaging.ImageFormat.Jpeg.Guid, img.RawFormat.Guid)
            Assert.StartsWith(Now.ToString("yyyy:MM:dd"), Text.Encoding.ASCII.GetString(img.GetPropertyItem(306).Value))
        End Using
        Assert.Empty(TORTERIO.LogHandler.Entries)
    End Sub

    <Fact>
    Public Sub OpenOrderSwitchesToTheOrderPlugIn()
        Dim vm = NewList()
        vm.CommandOpenAuftrag.Execute(4711)
        Assert.Equal(4711, PlugInManager.PluginSwitch.CurrentAuftragsnummer)
    End Sub

    ''' <summary>Every defect's plan images were written to the same two files, so all topics got the last one's.</summary>
    <Fact>
    Public Sub BcfExportGivesEachTopicItsOwnPlanImages()
        Dim vm = NewList()
        Dim a = AddMangel("Riss", FMBauDoku.MangelStatus.OffenAktuell, "100200-003-012", x:=2)
        Dim b = AddMangel("Fleck", FMBauDoku.MangelStatus.OffenAktuell, "100200-003-012", x:=8)
        vm.CommandRefresh.Execute(Nothing)
        vm.SelectedMaengel = vm.Maengel.Cast(Of DataRowView).ToList

        Dim file = Path.Combine(m_Dir, "out.bcfzip")
        Answer(Sub(f)
                   AllControls(f).OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
                   AllControls(f).OfType(Of Button).First(Function(c) c.Text = "Save").PerformClick()
               End Sub)
        vm.CommandWriteBCF.Execute(Nothing)

        Using zip = IO.Compression.ZipFile.OpenRead(file)
            Dim snip = Function(uid As Guid) zip.Entries.Single(Function(en) en.Name = uid.ToString & "_PlanAusschnitt.jpg")
            Dim bytes = Function(en As IO.Compression.ZipArchiveEntry) New BinaryReader(en.Open).ReadBytes(CInt(en.Length))
            Assert.NotEqual(bytes(snip(a)), bytes(snip(b)))
        End Using
        Assert.False(Directory.Exists(Path.Combine(m_Dir, "document")))
    End Sub

    <Fact>
    Public Sub TheDefectListReportGetsARowPerDocumentImage()
        Dim vm = NewList()
        Dim uid = AddMangel("Riss", FMBauDoku.MangelStatus.OffenAktuell, "100200-003-012")
        Dim jpg As New BLL.Documents.Document With {.Key = uid.ToString, .Name = "f.jpg", .Ext = "jpg", .Category = 4000, .Word = 1}
        Using bmp As New Bitmap(20, 1200), ms As New MemoryStream
            bmp.Save(ms, Imaging.ImageFormat.Jpeg) : jpg.SetNewDocumentData(ms.ToArray, True)
        End Using
        BLL.Documents.DocumentHelper.AddDocument(jpg, m_ds, PlugInManager.Instance, 1)
        vm.CommandRefresh.Execute(Nothing)
        vm.Report_PlanView = False

        vm.CommandReports.Execute(Nothing)
        Dim report = Application.OpenForms.OfType(Of BLL.DRARALIO.FReports).Single
        Dim data = report.RunReport("maengel")
        report.Close()
        Dim image = data.Select("IsImage = True").Single
        Assert.Equal(1, data.Select("IsImage = False").Single()("ImageCount"))
        Using img = Image.FromFile(image("IMG_PATH").ToString.Substring(8))
            Assert.Equal(900, img.Height)
        End Using
    End Sub

    ''' <summary>SelectMangel widened every filter but the type, so a defect of another type was not found.</summary>
    <Fact>
    Public Sub GoingToAHiddenDefectWidensTheFilters()
        Dim vm = NewList()
        AddMangel("Riss", FMBauDoku.MangelStatus.OffenAktuell, "100200-003-012", "A1")
        Dim closed = AddMangel("Fleck", FMBauDoku.MangelStatus.Geschlossen, "100200-003-012", "A2")
        vm.CommandRefresh.Execute(Nothing)
        vm.SelectedFilterArt = vm.FilterArts.Cast(Of DataRowView).First(Function(r) r("ART_UID").ToString = "A1")

        Assert.True(vm.SelectMangel(closed, Guid.Empty))
        Assert.Equal(closed, CType(vm.SelectedMangel("MANGEL_UID"), Guid))
        Assert.Equal(2, vm.Maengel.Count)
        vm.ShowClosedPlan = True : vm.ShowDeletedPlan = True
        Assert.True(m_Handler.ShowClosed AndAlso m_Handler.ShowDeleted)
    End Sub

    <Fact>
    Public Sub APositionIsPlacedMovedAndDeletedOnThePlan()
        Dim vm = NewList()
        Dim uid = AddMangel("Riss", FMBauDoku.MangelStatus.OffenAktuell, "100200-003-012")
        Dim other = AddMangel("Fleck", FMBauDoku.MangelStatus.OffenAktuell, "100200-003-012", x:=1)
        vm.CommandRefresh.Execute(Nothing)
        vm.SelectedMangel = Row(vm, uid)
        Dim box = vm.PosBoxViewModel

        box.CommandNew.Execute(Nothing)
        SessionService.Set("Test", "FOTODOK_ElementPositioning_ElementPositioned", New TORTERIOPoint(3, 4))
        Assert.Equal(4.0, box.Y)
        Assert.True(m_Doc.GraphDoc.GraphObjects.ContainsKey(uid.ToString))
        box.X = 5 : box.ZRel = 1.5
        Dim pos = Stored(uid, "BAUDOK_MANGEL_POS").Single
        Assert.Equal({5.0, 1.5}, {CDbl(pos("X")), CDbl(pos("Z_REL"))})

        ' The box shows the other defect's X and Y once it is selected.
        Dim changed As New List(Of String)
        AddHandler box.PropertyChanged, Sub(s, e) changed.Add(e.PropertyName)
        vm.SelectedMangel = Row(vm, other)
        Assert.Contains("X", changed) : Assert.Equal(1.0, box.X)
        vm.SelectedMangel = Row(vm, uid)
        Answer(Press(DialogResult.Yes))
        box.CommandAbortDelete.Execute(Nothing)
        Assert.Empty(Stored(uid, "BAUDOK_MANGEL_POS"))
        Assert.False(box.IsZRelEnabled)
        Assert.Empty(TORTERIO.LogHandler.Entries)
    End Sub

    <Fact>
    Public Sub PlanReferencesAreListedOpenedAndDeleted()
        Dim vm = NewList()
        Dim uid = AddMangel("Riss", FMBauDoku.MangelStatus.OffenAktuell, "100200-003-012", x:=2)
        vm.CommandRefresh.Execute(Nothing)
        vm.SelectedMangel = Row(vm, uid)
        Dim refs = vm.DrawingRefViewModel
        WaitFor(Function() refs.DrawingRefs IsNot Nothing)

        Assert.Equal("Plan1", refs.DrawingRefs(0)("DRAWINGNAME"))
        refs.ViewDistance = "2.5"
        Assert.NotEmpty(refs.Item("ViewDistance"))
        refs.ViewDistance = "20"
        refs.SelectedDrawingRef = refs.DrawingRefs(0)
        refs.SelectedDrawingRefs = New List(Of DataRowView) From {refs.DrawingRefs(0)}
        refs.OpenDrawingRefCommand.Execute(Nothing)
        Assert.Equal("Plan1.dwf", Path.GetFileName(PlugInManager.Instance.LastOpenedDrawing))

        Answer(Press(DialogResult.Yes), Press(DialogResult.OK))
        refs.DeleteDrawingRefCommand.Execute(Nothing)
        Assert.Empty(Stored(uid, "BAUDOK_MANGEL_POS"))
        WaitFor(Function() refs.DrawingRefs Is Nothing)
        Assert.Null(refs.DrawingRefs)
        Assert.Empty(TORTERIO.LogHandler.Entries)
    End Sub
End Class
