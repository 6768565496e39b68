' Places camera position markers as script icons in a drawing and draws, selects, moves and
' rotates them. OnXmlDocChanged loads the positions for the drawing's DWF name, removes the icons
' owned by this handler, recreates the theme and builds one icon per row through
' CreateScriptIconFromPositionRow. Each icon carries a TagDataGenericScript holding its row, an
' optional palette block and the bounds that Draw last computed. GetBounds, PointInObject and the
' grip and rotation overrides read that tag. Event suspension around bulk changes and a symbol
' cache keyed by block name are the shared state.
Imports System.Guid
Imports DOX.Framework.Core
Imports DOX.Framework.Core.Events
Imports DOX.Framework.Core.FixedGUIDs
Imports TORTERIO.BLL
Imports TORTERIO.TORTERIO2DEngine
Imports TORTERIO.TORTERIO2DEngine.Math
Imports TORTERIO.TORTERIO2DEngine.TORTERIODocuments
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.TORTERIO2DEngine.TORTERIOLayers
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.PlugInLib
Imports TORTERIO.XMLStructure
Imports TORTERIO.XMLStructure.XMLDocument
Imports TORTERIO.XMLStructure.XMLDocument.XMLDoc
Imports Markup.Core
Imports Baudokumentation.Core
''' <summary>
''' Registers itself with ISHGScriptIconManager when constructed, and gives each icon it creates a
''' ScriptName equal to this handler's Name.
''' </summary>
Public Class Kamera360ScriptIconHandler
    Inherits ISHGScriptIconHandlerBase

    ''' <summary>
    ''' Data source for the database reads in OnCommandExecuted and the rotation write in RotateEnd.
    ''' </summary>
    Private m_ds As TORTERIODataSource
    ''' <summary>
    ''' Palette items keyed by symbol block name. Only successful lookups are stored, so a symbol
    ''' with no palette match is searched again for every row that names it.
    ''' </summary>
    Private m_SymbolCache As Dictionary(Of String, PaletteItem) = New Dictionary(Of String, PaletteItem)
    ''' <summary>
    ''' Checked in SelectMe: when False, no grip point is created for a selected icon.
    ''' </summary>
    Public Property AllowWrite As Boolean

    Public Const HandlerName As String = "Kamera360ScriptIconHandler"

    Public Sub New(ds As TORTERIODataSource)
        MyBase.New(HandlerName, HandlerName)
        m_ds = ds
        ISHGScriptIconManager.RegisterHandler(Me)
    End Sub

#Region " Renderer for LocationPin "

    ''' <summary>
    ''' Every icon is put on this layer, which GetLayer creates on first use.
    ''' </summary>
    Private Const LayerName As String = "Kamera"

    ''' <summary>
    ''' Loaded from resources the first time a default pin is drawn, then reused for every icon.
    ''' </summary>
    Private m_LocationPin As Bitmap
    ''' <summary>
    ''' Anchor of the pin bitmap in bitmap pixels. Draw scales it with the image so this pixel lands
    ''' on the icon's screen position.
    ''' </summary>
    Private m_LocationPinNullPos As New Point(40, 40)
    ''' <summary>
    ''' Pin width in model units. Draw multiplies it by icon.ScaleX before converting it to screen
    ''' pixels.
    ''' </summary>
    Private m_LocationPinWidthModel As Double = 1
#End Region


    ''' <summary>
    ''' Any active draw command is aborted first. Removal goes through XMLDoc.CurrentXMLDoc, while
    ''' new icons are added to the xmlDoc argument.
    ''' </summary>
    Public Sub OnXmlDocChanged(xmlDoc As XMLDocument.XMLDoc, ds As TORTERIODataSource)
        'deactivate command prior to any operation to avoid unwanted command execution
        If xmlDoc?.GraphDoc?.CMDActive Then xmlDoc.GraphDoc.ExcecuteCmd(ISHGDocument.DrawCommands.Abort)
        ' Notifications stay off during the rebuild. They are switched back on after the Try
        ' block, so this also happens when loading fails.
        xmlDoc.GraphDoc.DropNotifySubscribers = True

        ' Strips the directory and up to three extensions. For example "C:\p\plan.dwf.xml.gz"
        ' becomes "plan.dwf.xml", then "plan.dwf", then "plan", giving "plan.dwf".
        Dim dwfPath As String = IO.Path.GetFileNameWithoutExtension(IO.Path.GetFileNameWithoutExtension(IO.Path.GetFileNameWithoutExtension(xmlDoc.XMLPath))) & ".dwf"
        ' Two strips here, so "A.dwg.xml" becomes "A.dwg", then "A", then "A.dwg".
        Dim dwgPath As String = IO.Path.GetFileNameWithoutExtension(IO.Path.GetFileNameWithoutExtension(xmlDoc.DWGPath)) & ".dwg"

        Dim tDataTable As DataTable
        Try
            tDataTable = FMBauDoku.Get360KameraPositions(ds, dwfPath) ' DWF Position

            ' ScriptIcons entfernen, falls vorhanden
            Dim tToRemove = (From tBase As ISHGBase In XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects
                             Where tBase.GraphObjectType = GraphObjectType.TORTERIOScriptIcon AndAlso CType(tBase, ISHGScriptIcon).ScriptHandler.Name = Me.Name).ToArray()
            ' Names are copied into an array first, so the collection is not changed while it is
            ' being queried.
            For i As Integer = 0 To tToRemove.Length - 1
                XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.Remove(tToRemove(i).Name)
            Next

            ' When the table is Nothing, the comparison yields Nothing, which If treats as False.
            ' The old icons stay removed and no new ones are added.
            If tDataTable?.Rows.Count > 0 Then
                ' Thema hinzufügen
                AddTheme()

                ' Both documents are suspended so each added icon does not trigger its own update.
                ' Finally resumes them even if a row throws. A throwing row stops the remaining
                ' rows, and the outer Catch reports the error.
                xmlDoc.GraphDoc.SuspendAE()
                xmlDoc.SuspendAE()
                Try
                    For Each tRow As DataRow In tDataTable.Rows
                        CreateScriptIconFromPositionRow(tRow, xmlDoc)
                    Next
                Finally
                    xmlDoc.GraphDoc.ResumeAE()
                    xmlDoc.ResumeAE()
                End Try
            End If
        Catch ex As Exception
            ' Errors are shown to the user and not rethrown, so the notification reset below still
            ' runs.
            LogHandler.ShowError(GetType(Kamera360ScriptIconHandler), "Fehler beim Laden der Positionsdaten.", ex)
        End Try

        ' A single notification replaces the ones dropped during the rebuild.
        If XMLDoc.CurrentXMLDoc?.GraphDoc IsNot Nothing Then
            XMLDoc.CurrentXMLDoc.GraphDoc.DropNotifySubscribers = False
            XMLDoc.CurrentXMLDoc.GraphDoc.NotifySubscribers(Nothing, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Reads the columns SYMBOL_NAME, POS_UID, X, Y, Z_REL, RKV_ID, IS360, ROTATION and ZU_RKV_ID.
    ''' A missing column throws to the caller.
    ''' </summary>
    Public Function CreateScriptIconFromPositionRow(tPos As DataRow, xmlDoc As XMLDocument.XMLDoc) As ISHGScriptIcon
        Dim tSymbol = tPos("SYMBOL_NAME").ToString
        Dim tHasSymbol As Boolean = False

        ' A DBNull symbol gives an empty string from ToString, so the icon falls back to the
        ' default pin.
        If tSymbol <> String.Empty Then
            If Not m_SymbolCache.ContainsKey(tSymbol) Then
                ' Flattens all palettes into one list. The first item whose BlockName matches is
                ' cached.
                Dim tList = Markup.Core.Markup.Instance.Paletts.PalettsItems.Values.SelectMany(Function(list) list, Function(list, item) item).Where(Function(item) item.Item.BlockName = tSymbol).ToList
                If tList.Count > 0 Then
                    m_SymbolCache.Add(tSymbol, tList(0))
                End If
            End If

            tHasSymbol = m_SymbolCache.ContainsKey(tSymbol)
        End If

        ' POS_UID is the graph object key. An object already under that key is removed first, so a
        ' duplicate row replaces the earlier icon.
        Dim tHandle = tPos("POS_UID").ToString
        If xmlDoc.GraphDoc.GraphObjects.ContainsKey(tHandle) Then xmlDoc.GraphDoc.GraphObjects.Remove(tHandle)
        ' A null Z_REL becomes 0.
        Dim tScriptIcon = xmlDoc.GraphDoc.AddScriptIcon(tHandle, New TORTERIOPoint(tPos("X"), tPos("Y"), If(IsDBNull(tPos("Z_REL")), 0, tPos("Z_REL"))))
        tScriptIcon.ScriptName = Name
        tScriptIcon.Tag = New TagDataGenericScript(tPos, Nothing)
        ' The icon is marked read-only, but its grip point stays visible.
        tScriptIcon.IsReadonly = True
        tScriptIcon.SetGripPointVisible(True)
        tScriptIcon.GewerkID = 1001
        tScriptIcon.RKVId = tPos("RKV_ID").ToString
        ' IS360 chooses between the 360 block name and the plain one.
        tScriptIcon.BlockName = If(tPos("IS360"), "AL_FO_STANDPUNKT_360", "AL_FO_STANDPUNKT")
        If xmlDoc.IsViewportAviable Then
            tScriptIcon.Rotation = tPos("ROTATION")
        Else
            tScriptIcon.Rotation = tPos("ROTATION")
        End If

        Dim tLayer = GetLayer(xmlDoc, LayerName)
        tScriptIcon.LayerName = tLayer.Name

        'Feldwerte als Thema zum GraphNode hinzufügen
        Dim tNode = New TORTERIOGraphNode()
        ' The node and the icon refer to each other. OnCommandExecuted later reaches the node
        ' through AttachedObjects.
        tScriptIcon.AttachedObjects = tNode
        tNode.GElement = tScriptIcon
        tNode.ThemeStr = "KAMERA"
        ' Fills the KAMERA theme fields from the row.
        SetNodeThemeFieldValues(tNode, tPos)

        'ScriptIcon mit Group Instance
        If tHasSymbol Then
            ' The block definition is copied from the palette item's own document into this one,
            ' under the symbol name, only if it is not there yet.
            Dim tBlock = m_SymbolCache(tSymbol)
            If Not xmlDoc.GraphDoc.GeomGroupDefinitions.ContainsKey(tSymbol) Then
                xmlDoc.GraphDoc.GeomGroupDefinitions.Add(tBlock.XMLDoc.GraphDoc.GeomGroupDefinitions(tSymbol), tSymbol)
            End If
            ' A non-null PaletteItem makes Draw take the block branch instead of the pin.
            CType(tScriptIcon.Tag, TagDataGenericScript).PaletteItem = tBlock
        End If

        Return tScriptIcon
    End Function
    ''' <summary>
    ''' An empty name falls back to the handler's Name. Print, order and virtual settings are
    ''' applied again on each call, including to an existing layer.
    ''' </summary>
    Private Function GetLayer(xmlDoc As XMLDoc, layerName As String) As ISHLayer
        If IsDBNull(layerName) OrElse layerName = String.Empty Then layerName = Me.Name
        Dim nLayer = xmlDoc.GraphDoc.LayerManager.GetLayer(layerName)
        If nLayer Is Nothing Then
            ' Neuen Layer anlegen
            xmlDoc.GraphDoc.LayerManager.AddLayer(layerName, "ISH")
            nLayer = xmlDoc.GraphDoc.LayerManager.GetLayer(layerName)
        End If
        nLayer.InheritFromParent = False
        nLayer.PrintAble = True
        nLayer.DrawOrder = 80
        nLayer.IsVirtual = True
        Return nLayer
    End Function
    'Feldwerte zu einem Thema hinzufügen
    Private Sub AddTheme()
        'erstmal raus
        If MainXMLDoc.Themes.ContainsKey(Me.Name) Then MainXMLDoc.Themes.Remove(Me.Name)
        'Thema zuweisen
        Dim ntheme As New ISHTheme(Me.Name)
        ' Replaces any earlier theme of this name with a new empty one, so fields set on the old
        ' theme are dropped.
        MainXMLDoc.Themes.Add(ntheme, ntheme.ThemeName)
    End Sub
    ''' <summary>
    ''' Adds a VarChar field only when no field of that name exists. The display name of an existing
    ''' field is left unchanged.
    ''' </summary>
    Private Sub AddUpdateField(theme As ISHTheme, name As String, displayName As String)
        If theme.GetField(name) Is Nothing Then
            'Field noch nicht enthalten
            Dim tFieldRow As DataRow
            tFieldRow = theme.FieldTable.NewRow
            tFieldRow(ISHTheme.ThemeFieldCols.Name) = name
            tFieldRow(ISHTheme.ThemeFieldCols.DisplayName) = displayName
            tFieldRow(ISHTheme.ThemeFieldCols.TypeInt) = ISHTheme.ThemeFieldDataTyp.VarChar
            theme.AddField(tFieldRow)
        End If
    End Sub
    ''' <summary>
    ''' Suspends events only when they are not already suspended, and resumes only what it suspended
    ''' here. This leaves an outer suspension, such as the creation loop's, in place.
    ''' </summary>
    Private Sub SetNodeThemeFieldValues(node As TORTERIOGraphNode, row As DataRow)
        'IMPORTANT
        Dim suspendedHere As Boolean = False
        If (CurrentXMLDoc.IsAESuspended = False) Then
            CurrentXMLDoc.SuspendAE()
            CurrentXMLDoc.GraphDoc.SuspendAE()
            suspendedHere = True
        End If

        Dim ntfv = node.ThemeFieldValues

        ' Keeps the last three characters. For example "R-0042" gives "042", and shorter values
        ' are kept whole.
        ntfv("BESCHRIFTUNG") = Right(row("RKV_ID").ToString, 3) 'Weil Freifeldbeschriftung zu klein ist.
        ntfv("BEZEICHNUNG") = "Foto"
        ntfv("INFO") = row("RKV_ID").ToString
        ntfv("ZU_RAUM_ID") = row("ZU_RKV_ID").ToString

        If (suspendedHere) Then
            CurrentXMLDoc.ResumeAE()
            CurrentXMLDoc.GraphDoc.ResumeAE()
        End If
    End Sub
    ''' <summary>
    ''' After a DOX_Save for one of these icons, reloads its position row and refreshes the tag row,
    ''' theme fields and X/Y. Then it asks the DOX_BK_HANDLER plug-ins to recolour and relabel.
    ''' </summary>
    Private Sub OnCommandExecuted(e As CommandExecutedEventArgs)
        Try
            If e.Command.Name = "DOX_Save" AndAlso TypeOf e.Param Is SingleEntryCommandParameter Then
                Dim tParam As SingleEntryCommandParameter = e.Param
                ' With no current document, the null-conditional result is Nothing and the block
                ' is skipped.
                If CurrentXMLDoc?.GraphDoc.GraphObjects.ContainsKey(tParam.GUID) Then
                    Dim tIcon As ISHGScriptIcon = CurrentXMLDoc.GraphDoc.GraphObjects(tParam.GUID)
                    If TypeOf tIcon.Tag Is TagDataGenericScript Then
                        '  Änderungen bei Bemerkung und Position übernehmen
                        Dim tEntry = DataElements.SelectElement(m_ds, tParam.GUID, String.Empty)
                        ' The position query is scoped by the current user's symbol representation
                        ' for the BAUDOK app space.
                        Dim neUserId = DRARALIOSecurityProvider.CurrentUser.ID
                        Dim AppSpaceDaten = DataSettings.SpecialFunctions.GetSymbRepresentation(m_ds, BAUDOK_AppSpaceUid, neUserId)
                        Dim tRow As DataRow = Nothing
                        Dim tTable = DataElementPosition.SelectPosition(m_ds, CurrentXMLDoc.XMLPath, New Guid(tEntry.GUID), AppSpaceDaten)
                        If tTable IsNot Nothing AndAlso tTable.Rows.Count > 0 Then
                            tRow = tTable.Rows(0)
                            ' Only the first returned row is used.
                            CType(tIcon.Tag, TagDataGenericScript).Row = tTable.Rows(0)
                            SetNodeThemeFieldValues(tIcon.AttachedObjects, tTable.Rows(0))
                            ' Only X and Y are taken over. The rotation is not updated here.
                            tIcon.X = tTable.Rows(0)("X")
                            tIcon.Y = tTable.Rows(0)("Y")
                            PlugInManager.Instance.PublishInformation("Eigenschaftenfärbung", "DOX_BK_HANDLER", Nothing, Nothing)
                            PlugInManager.Instance.PublishInformation("Beschriften", "DOX_BK_HANDLER", Nothing, Nothing)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Failures are only logged, so the save itself is not disturbed.
            LogHandler.LogError(GetType(Kamera360ScriptIconHandler), "Error in handling CommandExecuted.", ex)
        End Try
    End Sub

#Region "Base Overrides"

    ''' <summary>
    ''' Draws either the default pin bitmap or a group instance of the palette block. In both cases
    ''' it stores the drawn rectangle in tData.Bounds, in screen pixels, for later hit tests.
    ''' Exceptions are logged, not thrown.
    ''' </summary>
    Public Overrides Sub Draw(g As Graphics, icon As ISHGScriptIcon)
        Try
            Dim tBase = icon.Document.TransformPoint(icon)
            Dim tData = CType(icon.Tag, TagDataGenericScript)

            ' If the tag is not a TagDataGenericScript, CType throws and the Catch logs it.
            If tData Is Nothing Then Exit Sub

            Dim tRow = tData.Row
            If tRow Is Nothing Then Exit Sub

            ' Saved so the rotation applied below can be undone before bounds are recorded.
            Dim backTrans = g.Transform.Clone
            Dim tScale As Double = 1
            If tData.PaletteItem Is Nothing Then
                ' Default-Punkt zeichnen
                If m_LocationPin Is Nothing Then
                    m_LocationPin = My.Resources.Pin360Cam
                End If

                ' Integer pixel width. For example, if 1 × ScaleX maps to 40 px and the bitmap is
                ' 80 px wide, nScaling is 0.5 and the height halves too.
                Dim nWidth As Integer = icon.Document.TransformDist2d(m_LocationPinWidthModel * icon.ScaleX)
                Dim nScaling = nWidth / m_LocationPin.Width
                Dim nHeight = m_LocationPin.Height * nScaling

                Dim tTrans2 = g.Transform.Clone
                ' The document rotation is converted from radians to degrees and applied around
                ' the icon point, so the pin turns about its anchor.
                If CurrentXMLDoc.GraphDoc.Rotation <> 0 Then
                    tTrans2.RotateAt(CSng(TORTERIO.TORTERIO2DEngine.Math.Math.RadToDegree(CurrentXMLDoc.GraphDoc.Rotation)), tBase)
                    g.Transform = tTrans2
                End If
                ' With nScaling 0.5, the anchor (40, 40) shifts the image by (20, 20), so that
                ' bitmap pixel lands on tBase.
                Dim nPos As New Point(tBase.X - m_LocationPinNullPos.X * nScaling, tBase.Y - m_LocationPinNullPos.Y * nScaling)
                g.DrawImage(m_LocationPin, nPos.X, nPos.Y, nWidth, CInt(nHeight))

                ' Two label lines go below the pin, with heights of 0.3 and 0.15 model units times
                ' ScaleY. The second line is offset by the height of "Zg" in the first font.
                If tScale > 0 Then
                    Dim text = ""
                    Dim desc = ""
                    ' Text zur Position anzeigen
                    Dim nFont = New Font("Arial", XMLDoc.CurrentXMLDoc.GraphDoc.TransformDist2d(0.3 * icon.ScaleY * tScale))
                    g.DrawString(text, nFont, Brushes.Black, nPos.X, nPos.Y + nHeight + 5)
                    Dim nDescSize = g.MeasureString("Zg", nFont)
                    nFont.Dispose()
                    nFont = New Font("Arial", XMLDoc.CurrentXMLDoc.GraphDoc.TransformDist2d(0.15 * icon.ScaleY * tScale))
                    g.DrawString(desc, nFont, Brushes.Gray, nPos.X, nPos.Y + nHeight + nDescSize.Height + 5)
                    nFont.Dispose()
                End If

                ' Selektionsanzeige
                If icon.Selected Then
                    ' The selection highlight uses the same rectangle as the pin image.
                    DrawSelectionBorder(g, nPos, nWidth, nHeight)
                End If
                g.Transform = backTrans

                ' The stored rectangle is the unrotated pin area in screen pixels.
                tData.Bounds = New RectangleF(nPos.X, nPos.Y, nWidth, nHeight)
            Else
                ' Geometrieblock importieren
                If tData.PaletteItemInstance Is Nothing Then
                    ' Built once per icon, with the block scale multiplied by the icon scale. Each
                    ' block attribute is added as its Copy().
                    Dim tBlock = CType(tData.PaletteItem.Item, ISHGGroupInstance)
                    tData.PaletteItemInstance = New ISHGGroupInstance(Guid.NewGuid.ToString, tBlock.BlockName, icon)
                    Dim tGroup = CType(tData.PaletteItemInstance, ISHGGroupInstance)
                    tGroup.ScaleX = tBlock.ScaleX * icon.ScaleX
                    tGroup.ScaleY = tBlock.ScaleY * icon.ScaleY
                    tGroup.Rotation = icon.Rotation
                    tGroup.Document = icon.Document

                    If tBlock.Attributes IsNot Nothing Then
                        For Each tAttr As ISHGAttribute In tBlock.Attributes
                            Dim tNewAttr = tAttr.Copy()
                            tGroup.Attributes.Add(tNewAttr)
                        Next
                    End If
                Else
                    ' An existing instance only gets its rotation refreshed. Its scale keeps the
                    ' values set when it was built.
                    Dim tGroup = CType(tData.PaletteItemInstance, ISHGGroupInstance)
                    tGroup.Rotation = icon.Rotation
                End If

                ' Selektion anzeigen
                If icon.Selected Then
                    tData.PaletteItemInstance.DrawSelectionBorder(g)
                End If

                tData.PaletteItemInstance.Color = Color.Black
                tData.PaletteItemInstance.Draw(g)

                ' Boundaries merken für sauberes Selektieren
                Dim tBoundaries = tData.PaletteItemInstance.GetBounds()
                ' The instance bounds come in model units and are converted to screen units to
                ' match the pin branch.
                Dim tBoundsLoc = icon.Document.TransformPoint(TORTERIOPoint.FromPointF(tBoundaries.Location))
                Dim tWidth = icon.Document.TransformDist2d(tBoundaries.Width)
                Dim tHeight = icon.Document.TransformDist2d(tBoundaries.Height)
                tData.Bounds = New RectangleF(tBoundsLoc.X, tBoundsLoc.Y, tWidth, tHeight)
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(Kamera360ScriptIconHandler), "Error in drawing tree symbol.", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Semi-transparent red fill, plus a 2 px red outline drawn 2 px outside the area.
    ''' </summary>
    Private Sub DrawSelectionBorder(g As Graphics, basePoint As PointF, width As Single, height As Single)
        Using tBrush As New SolidBrush(Color.FromArgb(128, 200, 0, 0)), tPen As New Pen(Color.Red, 2)
            g.FillRectangle(tBrush, basePoint.X, basePoint.Y, width, height)
            g.DrawRectangle(tPen, basePoint.X - 2, basePoint.Y - 2, width + 4, height + 4)
        End Using
    End Sub
    ''' <summary>
    ''' Builds a rectangle centred on the icon from GetBounds. For example, at (10, 5) with bounds 4
    ''' × 2 it gets Left 8, Bottom 4, Right 12 and Top 6. With empty bounds it stays a zero-size
    ''' rectangle at the icon point.
    ''' </summary>
    Public Overrides Function AreaIntersects(area() As TORTERIOPoint, icon As ISHGScriptIcon) As Boolean
        Dim tBoundaries = icon.GetBounds()
        Dim nRect = New ISHRectangle(icon.X, icon.Y, 0, 0)
        If tBoundaries <> RectangleF.Empty Then
            nRect.Left -= tBoundaries.Width / 2
            nRect.Bottom -= tBoundaries.Height / 2
            nRect.Right = nRect.Left + tBoundaries.Width
            nRect.Top = nRect.Bottom + tBoundaries.Height
        End If

        ' Any non-empty intersection counts as a hit.
        Dim inters = TORTERIO.TORTERIO2DEngine.Math.Math.IntersectionAreaWithArea(area, nRect.ToPointArray)
        Return inters IsNot Nothing AndAlso inters.Count > 0
    End Function
    Public Overrides Sub DeselectMe(icon As ISHGScriptIcon)
        icon.Document.SuspendAE()
        icon.SetSelection(False)
        ' Griffpunkt entfernen
        icon.Document.GripPoints.Remove(icon.Name & "ICO_0")
        icon.RemoveSelectedObject(icon, False)
        icon.Document.ResumeAE()
    End Sub
    ''' <summary>
    ''' Converts the cached width and height through TransformDist2d and centres the result on the
    ''' icon's X/Y. With no tag, the result is an empty RectangleF.
    ''' </summary>
    Public Overrides Function GetBounds(icon As ISHGScriptIcon) As RectangleF
        If icon.Tag IsNot Nothing Then
            Dim tData = CType(icon.Tag, TagDataGenericScript)
            Dim tBounds = tData.Bounds

            ' Iconbreite generieren
            Dim tWidth = icon.Document.TransformDist2d(New Point(0, 0),
                                                       New Point(CInt(tBounds.Width), 0)).X
            Dim tHeight = icon.Document.TransformDist2d(New Point(0, 0),
                                                        New Point(0, CInt(tBounds.Height))).Y
            Dim tResult = New RectangleF()
            tResult.Width = tWidth
            tResult.Height = tHeight
            tResult.X = icon.X - tWidth / 2
            tResult.Y = icon.Y - tHeight / 2

            Return tResult
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Moves the icon and, if a block instance exists, that instance's point too, so both stay
    ''' together while dragging.
    ''' </summary>
    Public Overrides Sub MoveGripPoint(GripPoint As ISHGGripPoint, Point As TORTERIOGeometrics.TORTERIOPoint, icon As ISHGScriptIcon)
        'Alle Punkte anfassbar
        icon.X = Point.X
        icon.Y = Point.Y
        If icon.Tag IsNot Nothing Then
            Dim tData = CType(icon.Tag, TagDataGenericScript)
            If tData.PaletteItemInstance IsNot Nothing AndAlso TypeOf tData.PaletteItemInstance Is ISHGBase Then
                Dim tPoint As TORTERIOPoint = tData.PaletteItemInstance
                tPoint.X = Point.X
                tPoint.Y = Point.Y
            End If
        End If
    End Sub
    Public Overrides Sub MoveGripPointEnd(gripPoint As ISHGGripPoint, point As TORTERIOPoint, icon As ISHGScriptIcon)
    End Sub
    ''' <summary>
    ''' Without a block instance, tests the point against the cached Bounds, with all edges
    ''' inclusive. A missing tag gives False.
    ''' </summary>
    Public Overrides Function PointInObject(Point As TORTERIOPoint, icon As ISHGScriptIcon) As Boolean
        If icon.Tag IsNot Nothing Then
            Dim tData = CType(icon.Tag, TagDataGenericScript)
            If tData.PaletteItemInstance Is Nothing Then
                ' Falls gar kein BlockInstance geladen -> Pruefung reicht
                Dim tBounds = tData.Bounds
                Dim tTopLeftV2 = tBounds.Location
                Dim tBoundsV2 = New SizeF(tBounds.Width, tBounds.Height)
                If Point.X >= tTopLeftV2.X AndAlso
                    Point.X <= tTopLeftV2.X + tBoundsV2.Width AndAlso
                    Point.Y >= tTopLeftV2.Y AndAlso
                    Point.Y <= tTopLeftV2.Y + tBoundsV2.Height Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return tData.PaletteItemInstance.PointInObject(Point)
            End If
        End If

        Return False
    End Function
    ''' <summary>
    ''' -1 reports that no grip point was hit.
    ''' </summary>
    Public Overrides Function PointOnObject(Point As TORTERIOPoint, icon As ISHGScriptIcon) As Integer
        Return -1 ' kein GripPoint
    End Function
    Public Overrides Sub PopulateSnapPoint(Point As TORTERIOPoint, icon As ISHGScriptIcon)
        ' nicht implementiert
    End Sub
    ''' <summary>
    ''' Works only while no grip point exists under the key Name &amp; "ICO_0", the same key
    ''' DeselectMe removes. Events stay suspended until the end.
    ''' </summary>
    Public Overrides Sub SelectMe(icon As ISHGScriptIcon, Optional MultiSelect As Boolean = False)
        icon.Document.SuspendAE()
        If icon.Document.GripPoints(icon.Name & "ICO_0") Is Nothing Then
            ' Griffpunkt hinzufügen
            If AllowWrite AndAlso icon.ShowGripPoints Then
                '   Griffpunkt erstellen
                If icon.FixedScreen Then
                    ' For fixed-screen icons, the grip point is placed at the screen point and
                    ' marked fixed-screen too.
                    icon.Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(icon.ScreenPoint.X, icon.ScreenPoint.Y, 0),
                                                                    icon.Document, -1, icon, Not icon.ShowGripPoints),
                                                                    icon.Name & "ICO_" & 0)
                    CType(icon.Document.GripPoints.Item(icon.Name & "ICO_" & 0), ISHGGripPoint).FixedScreen = icon.FixedScreen
                Else
                    icon.Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(icon.X, icon.Y, 0), icon.Document, -1, icon,
                                                                    Not icon.ShowGripPoints), icon.Name & "ICO_" & 0)
                End If
            End If

            ' Registers the selection and notifies subscribers once.
            icon.Add2SelectedObject(icon, True, MultiSelect)
            icon.SetSelection(True)
            icon.Document.NotifySelectionChangedSubscribers()
        End If
        icon.Document.ResumeAE()
    End Sub
    ''' <summary>
    ''' Only block instances rotate. Default pins ignore interactive rotation.
    ''' </summary>
    Public Overrides Sub RotateDelta(icon As ISHGScriptIcon, radDegree As Double)
        Dim tData = CType(icon.Tag, TagDataGenericScript)
        If tData IsNot Nothing AndAlso tData.PaletteItemInstance IsNot Nothing Then
            tData.PaletteItemInstance.RotateDelta(radDegree)
        End If
    End Sub
    Public Overrides Sub RotateEnd(icon As ISHGScriptIcon, abort As Boolean)
        Dim tData = CType(icon.Tag, TagDataGenericScript)
        If tData IsNot Nothing AndAlso tData.PaletteItemInstance IsNot Nothing Then
            tData.PaletteItemInstance.RotateEnd(abort)
            If Not abort Then
                ' The stored rotation is the block's own rotation in degrees, the value that loading
                ' gives the icon back. For example 30 turned by π/2 gives 120. An aborted rotation is
                ' not written.
                FMBelegungLayer.UpdateAPPositionRot(m_ds, tData.PosUid, tData.PaletteItemInstance.Rotation)
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Per-icon state shared by all the handler overrides: the source row, the last drawn screen
    ''' rectangle, and the optional palette block with its lazily built instance.
    ''' </summary>
    Public Class TagDataGenericScript
        Public Property Row As DataRow
        Public Property Bounds As RectangleF
        Public Property PaletteItem As PaletteItem
        Public Property PaletteItemInstance As ISHGBase
        ''' <summary>
        ''' Cast from the POS_UID column, which must hold a Guid. Without a row, the result is
        ''' Guid.Empty.
        ''' </summary>
        Public ReadOnly Property PosUid As Guid
            Get
                If Row IsNot Nothing Then
                    Return Row("POS_UID")
                Else
                    Return Guid.Empty
                End If
            End Get
        End Property

        Public Sub New(row As DataRow, bounds As RectangleF)
            Me.Row = row
            Me.Bounds = bounds
        End Sub
    End Class
End Class
