Imports TORTERIO.BLL
Imports TORTERIO.PlugInLib
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.XMLStructure
Imports TORTERIO.XMLStructure.XMLDocument

''' <summary>Defect pins and 360° camera icons on a plan, called as the host calls the handlers (zoom: 40 px per model unit).</summary>
Public Class PlanIconTests
    ''' <summary>
    ''' Expected colour of a drawn pin for an open defect and for the defect placed through a 360°
    ''' point; pixels are compared by their ARGB value.
    ''' </summary>
    Private Shared ReadOnly Red As Color = Color.FromArgb(220, 30, 30)

    ''' <summary>
    ''' Each test starts here, so log entries and the current plan from an earlier test cannot
    ''' affect its final empty-log assertion.
    ''' </summary>
    Private Shared Function NewPlan(ds As TORTERIODataSource) As XMLDoc
        TORTERIO.LogHandler.Entries.Clear()
        FMBauDoku.DataSource = ds
        Dim doc As New XMLDoc With {.XMLPath = "Plan1.dwf.xml", .DWGPath = "Plan1.dwg"}
        XMLDoc.CurrentXMLDoc = doc : XMLDoc.MainXMLDoc = doc
        Return doc
    End Function

    ''' <summary>
    ''' The values are column-name/value pairs: even indexes are names and odd indexes are values.
    ''' For example, ("STATUS", 0, "X", 2.0) sets STATUS=0 and X=2.0, while an odd count fails at
    ''' values(i + 1).
    ''' </summary>
    Private Shared Sub AddRow(ds As TORTERIODataSource, table As String, ParamArray values As Object())
        Dim r = ds.DataSet.Tables(table).NewRow
        For i = 0 To values.Length - 1 Step 2
            r(values(i)) = values(i + 1)
        Next
        ds.DataSet.Tables(table).Rows.Add(r)
    End Sub

    ''' <summary>A defect with its position at (x, 2) on Plan1.</summary>
    Private Shared Function AddMangel(ds As TORTERIODataSource, status As Integer, x As Double, Optional atv As Object = Nothing, Optional refType As FMBauDoku.MangelPosRefType = 0) As Guid
        Dim uid = Guid.NewGuid
        ' A missing ATV status is stored as DBNull, not Nothing, so the column reads as empty in
        ' the DataRow.
        AddRow(ds, "BAUDOK_MANGEL", "MANGEL_UID", uid, "MANGEL_TEXT", "M" & x, "STATUS", status, "ATV_STATUS_NUM", If(atv, DBNull.Value))
        ' Every position sits on Plan1 at Y=2. With the 40 px zoom, a defect at X=x is drawn at
        ' pixel (40·x, 80).
        AddRow(ds, "BAUDOK_MANGEL_POS", "POS_UID", Guid.NewGuid, "MANGEL_UID", uid, "REF_TYPE", refType, "DWF_NAME", "Plan1.dwf", "X", x, "Y", 2.0)
        Return uid
    End Function

    Private Shared Function Icon(doc As XMLDoc, key As Guid) As ISHGScriptIcon
        ' Graph objects are keyed by the Guid's text, not the Guid itself.
        Return CType(doc.GraphDoc.GraphObjects(key.ToString), ISHGScriptIcon)
    End Function

    <Fact>
    Public Sub DefectPinsAreLoadedDrawnByStatusAndHitTested()
        Dim ds As New TORTERIODataSource, doc = NewPlan(ds)
        ' A fresh temp folder is used so the ATV pin image is read only from this test's file. The
        ' folder is deleted at the end of the test.
        PlugInManager.AppDataPath = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString)
        Dim atvFile = IO.Path.Combine(PlugInManager.AppDataPath, "MangelImages\mangel_atv_40.png")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(atvFile))
        ' A solid lime image lets the pixel at X=8 (320 px) tell the ATV pin apart from the red
        ' default pin.
        Using atvPin As New Bitmap(256, 256), g = Graphics.FromImage(atvPin)
            g.Clear(Color.Lime) : atvPin.Save(atvFile)
        End Using
        ' The statuses are 0, 20 and 30 at X = 2, 4 and 6. The ATV defect (ATV 40) is at X=8, and
        ' the 360° one is at X=10.
        Dim open = AddMangel(ds, 0, 2), closed = AddMangel(ds, 20, 4), deleted = AddMangel(ds, 30, 6)
        Dim atv = AddMangel(ds, 0, 8, 40), in360 = AddMangel(ds, 0, 10, refType:=FMBauDoku.MangelPosRefType.Planpunkt_360)

        Dim h As New MangelScriptIconHandler(ds) With {.Show360InPlan = True}
        h.OnXmlDocChanged(doc, ds, Nothing, New Doku360Info)
        ' The second load must not add duplicates: five defects still give five graph objects.
        h.OnXmlDocChanged(doc, ds, Nothing, New Doku360Info)
        Assert.Equal(5, doc.GraphDoc.GraphObjects.Count)
        Dim pin = Icon(doc, open)
        Assert.Equal("M2", CType(pin.AttachedObjects, TORTERIOGraphNode).ThemeFieldValues("MANGEL_TEXT"))
        Assert.True(doc.Themes.ContainsKey(h.Name))
        Assert.Equal(h.Name, pin.LayerName)

        ' Sampling at 80, 160, 240, 320 and 400 px hits X = 2, 4, 6, 8 and 10. Closed (20) and
        ' deleted (30) defects leave transparent pixels.
        Using bmp As New Bitmap(480, 160), g = Graphics.FromImage(bmp)
            For Each i As ISHGBase In doc.GraphDoc.GraphObjects
                i.Draw(g)
            Next
            Assert.Equal(Red.ToArgb, bmp.GetPixel(80, 80).ToArgb)
            Assert.Equal(0, bmp.GetPixel(160, 80).A)
            Assert.Equal(0, bmp.GetPixel(240, 80).A)
            Assert.Equal(Color.Lime.ToArgb, bmp.GetPixel(320, 80).ToArgb)
            Assert.Equal(Red.ToArgb, bmp.GetPixel(400, 80).ToArgb)
        End Using

        Assert.True(pin.PointInObject(New TORTERIOPoint(80, 80)))
        ' 120 px lies one model unit (40 px) right of the centre, which is outside the pin.
        Assert.False(pin.PointInObject(New TORTERIOPoint(120, 80)))
        ' The pin is 0.5 units wide and centred on (2, 2), so it spans 1.75 to 2.25, which is 20
        ' px at this zoom.
        Assert.Equal(New RectangleF(1.75, 1.75, 0.5, 0.5), pin.GetBounds)
        ' A rectangle from 1.9 overlaps the bounds up to 2.25, but one starting at 3 does not.
        Assert.True(h.AreaIntersects(New ISHRectangle(1.9, 1.9, 1, 1).ToPointArray, pin))
        Assert.False(h.AreaIntersects(New ISHRectangle(3, 3, 1, 1).ToPointArray, pin))
        h.SelectMe(pin)
        Assert.Same(pin, doc.GraphDoc.SelectedObjects(0))
        ' Selecting the pin also stores the defect's Guid text in the session.
        Assert.Equal(open.ToString, CStr(TORTERIO.SessionService.Get("FOTODOK_GoToMangel")))
        Assert.Empty(TORTERIO.LogHandler.Entries)
        IO.Directory.Delete(PlugInManager.AppDataPath, True)
    End Sub

    ''' <summary>The icon was looked up by the raw Guid while its key is the Guid's text.</summary>
    <Fact>
    Public Sub CommandExecutedMovesTheDefectPin()
        Dim ds As New TORTERIODataSource, doc = NewPlan(ds)
        Dim uid = AddMangel(ds, 0, 2)
        Dim h As New MangelScriptIconHandler(ds)
        h.OnXmlDocChanged(doc, ds, Nothing, New Doku360Info)
        ' Only the data row changes here. The icon moves to X=5 only through OnCommandExecuted
        ' with the defect's row.
        ds.DataSet.Tables("BAUDOK_MANGEL_POS").Rows(0)("X") = 5.0
        h.OnCommandExecuted(ds.DataSet.Tables("BAUDOK_MANGEL").DefaultView(0))
        Assert.Equal(5.0, Icon(doc, uid).X)
        Assert.Empty(TORTERIO.LogHandler.Entries)
    End Sub

    <Fact>
    Public Sub CameraIconsAreDrawnAndTheirTurnIsStored()
        Dim ds As New TORTERIODataSource, doc = NewPlan(ds)
        Dim pinCam = Guid.NewGuid, symCam = Guid.NewGuid
        ' No SYMBOL_NAME is given, so this camera is drawn as a pin. Its label is expected to be
        ' "001" from RKV_ID "R-001".
        AddRow(ds, "BAUDOK_KAMERA_POS", "POS_UID", pinCam, "DWF_NAME", "Plan1.dwf", "X", 2.0, "Y", 2.0, "RKV_ID", "R-001")
        AddRow(ds, "BAUDOK_KAMERA_POS", "POS_UID", symCam, "DWF_NAME", "Plan1.dwf", "X", 6.0, "Y", 2.0, "ROTATION", 30.0, "SYMBOL_NAME", "CAM")
        Dim palette As New XMLDoc
        ' The symbol extent is one unit centred on the origin. At X=6 it covers about 220–260 px,
        ' inside the checked range 200–279.
        palette.GraphDoc.GeomGroupDefinitions.Add(New ISHGGroupDefinition With {.Name = "CAM", .Extent = New RectangleF(-0.5, -0.5, 1, 1)}, "CAM")
        Markup.Core.Markup.Instance.Paletts.PalettsItems("Kamera") = New List(Of Markup.Core.PaletteItem) From {
            New Markup.Core.PaletteItem With {.Item = New ISHGGroupInstance("CAM1", "CAM", New TORTERIOPoint), .XMLDoc = palette}}

        Dim h As New Kamera360ScriptIconHandler(ds)
        h.OnXmlDocChanged(doc, ds)
        Dim pin = Icon(doc, pinCam), sym = Icon(doc, symCam)
        Assert.Equal("Kamera", sym.LayerName)
        Assert.Equal("001", CType(pin.AttachedObjects, TORTERIOGraphNode).ThemeFieldValues("BESCHRIFTUNG"))
        Using bmp As New Bitmap(320, 160), g = Graphics.FromImage(bmp)
            pin.Draw(g) : sym.Draw(g)
            Assert.Equal(Color.FromArgb(30, 60, 220).ToArgb, bmp.GetPixel(80, 80).ToArgb)
            Assert.Contains(Enumerable.Range(200, 80), Function(x) bmp.GetPixel(x, 80).A > 0)
        End Using
        Assert.True(sym.PointInObject(New TORTERIOPoint(240, 80)))

        ' The symbol starts at 30° and is turned by a further 90°, so 120° is written to the row,
        ' checked to six decimals. Reloading then reads it back.
        doc.GraphDoc.Rotation = Math.PI / 2
        sym.RotateDelta(Math.PI / 2) : sym.RotateEnd(False)
        Assert.Equal(120.0, CDbl(ds.DataSet.Tables("BAUDOK_KAMERA_POS").Rows(1)("ROTATION")), 6)
        h.OnXmlDocChanged(doc, ds)
        Assert.Equal(120.0, Icon(doc, symCam).Rotation, 6)
        Assert.Empty(TORTERIO.LogHandler.Entries)

        ' A position without X fails to load; the plan is not left suspended.
        AddRow(ds, "BAUDOK_KAMERA_POS", "POS_UID", Guid.NewGuid, "DWF_NAME", "Plan1.dwf", "Y", 2.0)
        ' Loading this X-less row fails, but both suspend flags must be cleared afterwards.
        h.OnXmlDocChanged(doc, ds)
        Assert.False(doc.IsAESuspended OrElse doc.GraphDoc.IsAESuspended)
    End Sub
End Class
