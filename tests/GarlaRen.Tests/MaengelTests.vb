Imports System.Windows.Forms
Imports DRARALIOSecure
Imports TORTERIO.BLL
Imports TORTERIO.PlugInLib
Imports TORTERIO.XMLStructure
Imports TORTERIO.XMLStructure.XMLDocument

' The tests share the host stand-in's current plan, data source and log.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A defect's plan references, through DrawingRefMangelViewModel as MaengelViewModel makes it and the view drives it.
''' MaengelViewModel and MangelPositioningBoxViewModel touch BaudokMain, which Mono cannot load: their jobs are followed by reading.</summary>
Public Class MaengelTests
    ''' <summary>Answers the next modal forms (MsgBox ...) in turn with the given results.</summary>
    Private Shared Sub Answer(ParamArray results As DialogResult())
        Dim queue As New Queue(Of DialogResult)(results)
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim f = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(x) x.Modal AndAlso x.DialogResult = DialogResult.None)
                               If f Is Nothing Then Return
                               f.DialogResult = queue.Dequeue()
                               If queue.Count = 0 Then t.Dispose()
                           End Sub
        t.Start()
    End Sub

    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim until = Now.AddSeconds(10)
        Do Until condition() OrElse Now > until
            Application.DoEvents() : Threading.Thread.Sleep(20)
        Loop
    End Sub

    <Fact>
    Public Sub PlanReferencesAreListedOpenedAndDeleted()
        TORTERIO.LogHandler.Entries.Clear()
        DRARALIOSecurityProvider.Policies("Baudokumentation") = New DRARALIOSecurityPolicy With {.AllowRead = True, .AllowWrite = True}
        Dim ds As New TORTERIODataSource : FMBauDoku.DataSource = ds
        Dim doc As New XMLDoc With {.XMLPath = "Plan1.dwf.xml", .DWGPath = "Plan1.dwg"}
        XMLDoc.CurrentXMLDoc = doc : XMLDoc.MainXMLDoc = doc
        Dim uid = Guid.NewGuid
        ds.DataSet.Tables("BAUDOK_MANGEL").Rows.Add(uid, "Riss", CInt(FMBauDoku.MangelStatus.OffenAktuell))
        FMBauDoku.MangelPosition.InsertPosition(ds, uid, doc.DWGPath, doc.XMLPath, 2, 2, 0, "GG")
        Call New MangelScriptIconHandler(ds).OnXmlDocChanged(doc, ds, Nothing, New Doku360Info)

        Dim vm As New DrawingRefMangelViewModel(FMBauDoku.DataSource, PlugInManager.Instance)
        vm.SelectedElement = FMBauDoku.SelectMaengel(ds, Nothing, False).DefaultView(0)
        WaitFor(Function() vm.QuickOpenItems IsNot Nothing)
        Assert.Equal("Plan1", vm.DrawingRefs(0)("DRAWINGNAME"))
        Assert.Single(vm.QuickOpenItems)

        vm.ViewDistance = "2.5"
        Assert.NotEmpty(vm.Item("ViewDistance"))
        vm.ViewDistance = "20"
        Assert.Empty(vm.Item("ViewDistance"))

        ' The quick-open row holds the open command; it becomes executable once a row is selected after binding.
        Dim quickOpen = CType(vm.QuickOpenItems(0)("OpenDrawingRefCommand"), Windows.Input.ICommand)
        Dim openChanged = False
        AddHandler quickOpen.CanExecuteChanged, Sub() openChanged = True
        Assert.False(quickOpen.CanExecute(Nothing))

        ' What the list's selection and a double click do.
        vm.SelectedDrawingRef = vm.DrawingRefs(0)
        vm.SelectedDrawingRefs = New List(Of DataRowView) From {vm.DrawingRefs(0)}
        Assert.True(openChanged AndAlso quickOpen.CanExecute(Nothing))
        quickOpen.Execute({vm.QuickOpenItems(0)})
        Assert.Equal(uid.ToString, PlugInManager.Instance.ZoomedElement)
        PlugInManager.Instance.ZoomedElement = Nothing
        vm.OpenDrawingRefCommand.Execute(Nothing)
        Assert.Equal(uid.ToString, PlugInManager.Instance.ZoomedElement)
        Assert.Equal(uid.ToString, CType(doc.GraphDoc.SelectedObjects(0), TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase).HID)

        Assert.True(CType(vm.DeleteDrawingRefCommand, Windows.Input.ICommand).CanExecute(Nothing))
        Answer(DialogResult.Yes, DialogResult.OK)
        vm.DeleteDrawingRefCommand.Execute(Nothing)
        Assert.Empty(ds.DataSet.Tables("BAUDOK_MANGEL_POS").Rows)
        WaitFor(Function() vm.DrawingRefs Is Nothing)
        Assert.Null(vm.DrawingRefs)
        Assert.Empty(TORTERIO.LogHandler.Entries)
    End Sub
End Class
