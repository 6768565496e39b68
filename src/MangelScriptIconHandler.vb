' Shows construction defects as script icons on a plan and handles their drawing, hit testing and
' selection. OnXmlDocChanged loads the plan's defect positions, replaces the handler's old icons,
' and attaches a TagDataMangelScript holding the data row to each new icon. Draw later reads that
' tag to choose a status pin or a palette block, paints it with caption text, and stores the drawn
' rectangle back into the tag. GetBounds, AreaIntersects and PointInObject then rely on that
' stored rectangle. The three Show* properties filter what Draw paints, and each setter triggers a
' redraw.
Imports System.Globalization
Imports System.IO
Imports Baudokumentation.Core
Imports DOX.Framework.Core
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Baudoku
Imports TORTERIO.BLL.Extensions
Imports TORTERIO.BLL.FMBauDoku
Imports TORTERIO.BLL.FMBauDoku.Extensions
Imports TORTERIO.TORTERIO2DEngine
Imports TORTERIO.TORTERIO2DEngine.TORTERIODocuments
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.TORTERIO2DEngine.TORTERIOLayers
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.PlugInLib
Imports TORTERIO.XMLStructure
Imports TORTERIO.XMLStructure.XMLDocument
Imports Markup.Core

Public Class MangelScriptIconHandler
  Inherits ISHGScriptIconHandlerBase

  '''<remarks>Datasource für den XML-Write-Name DataSourceName</remarks>
  Private m_ds As TORTERIODataSource

  ''' <summary>
  ''' These flags are read only in Draw (and Show360InPlan also when loading), so changing them
  ''' through the properties below takes effect on the next redraw that each setter requests.
  ''' </summary>
  Private m_ShowDeleted As Boolean = False
  Private m_ShowClosed As Boolean = False
  Private m_Show360InPlan As Boolean = False

  Public Const HandlerName As String = "BAUDOKU_MANGEL"

  ''' <summary>
  ''' Holds the pin bitmap chosen by the latest Draw call; it is overwritten for every icon drawn.
  ''' </summary>
  Private m_LocationPin As Bitmap
  Private m_LocationPinNullPos As Point = New Point(72, 190)
  ''' <summary>
  ''' Pixel in the pin bitmap that is placed on the icon's screen position; Draw scales it together
  ''' with the bitmap.
  ''' </summary>
  Private m_MangelNullPos As Point = New Point(128, 128)
  ''' <summary>
  ''' Pin width in model units; Draw converts it to screen pixels so the pin grows and shrinks with
  ''' the zoom.
  ''' </summary>
  Private m_LocationPinWidthModel As Double = 0.5

  Private m_LookupConv As New LookupConverter
  Private m_FirmaConverter As New FirmaConverter

  ''' <summary>
  ''' Pins per defect status; OK and Neu share the same bitmap, and Neu is the fallback whenever no
  ''' better pin is found.
  ''' </summary>
  Private m_LocationPins As New Dictionary(Of FMBauDoku.MangelStatus, Bitmap)
  ''' <summary>
  ''' Cache of pins per ATV status number, filled lazily by Draw from image files, so each file is
  ''' probed and loaded at most once per handler instance.
  ''' </summary>
  Private m_LocationPinsAtv As New Dictionary(Of Integer, Bitmap)

  Public Property ShowDeleted As Boolean
    Get
      Return m_ShowDeleted
    End Get
    Set(value As Boolean)
      m_ShowDeleted = value
      ' Redraws the view so Draw applies the new filter at once; the same applies to the other two
      ' setters.
      PlugInManager.Instance.RefreshDWFView()
    End Set
  End Property

  Public Property ShowClosed As Boolean
    Get
      Return m_ShowClosed
    End Get
    Set(value As Boolean)
      m_ShowClosed = value
      PlugInManager.Instance.RefreshDWFView()
    End Set
  End Property

  Public Property Show360InPlan As Boolean
    Get
      Return m_Show360InPlan
    End Get
    Set(value As Boolean)
      m_Show360InPlan = value
      PlugInManager.Instance.RefreshDWFView()
    End Set
  End Property

  ''' <summary>
  ''' Registers itself with the icon manager under HandlerName, so icons whose ScriptName is that
  ''' name are drawn and hit-tested by this instance; the status pins are filled right after
  ''' registration.
  ''' </summary>
  Public Sub New(ds As TORTERIODataSource)
    MyBase.New(HandlerName, "Mangelsymboldarsteller")
    m_ds = ds
    ISHGScriptIconManager.RegisterHandler(Me)

    m_LocationPins.Add(FMBauDoku.MangelStatus.OK, My.Resources.Mangel)
    m_LocationPins.Add(FMBauDoku.MangelStatus.Geschlossen, My.Resources.Mangel_Closed)
    m_LocationPins.Add(FMBauDoku.MangelStatus.Geloescht, My.Resources.Mangel_Deleted)
    m_LocationPins.Add(FMBauDoku.MangelStatus.Neu, My.Resources.Mangel)
  End Sub

  ''' <summary>
  ''' Rebuilds all defect icons for a plan document: positions for the plan's DWF name are read,
  ''' previous icons of this handler are removed, and one icon with a graph node is added per
  ''' position row. Any exception is logged and shown, and the Finally block resumes events.
  ''' </summary>
  Public Sub OnXmlDocChanged(xmlDoc As XMLDocument.XMLDoc, ds As TORTERIODataSource, appSpace As ApplicationSpace, dokuInfo As Doku360Info)
    Try
      ' Strips three extensions from the XML path and appends ".dwf", e.g. "C:\p\Plan.dwf.abc.xml"
      ' becomes "Plan.dwf".
      Dim dwf = Path.GetFileNameWithoutExtension(Path.GetFileNameWithoutExtension(Path.GetFileNameWithoutExtension(xmlDoc.XMLPath))) & ".dwf"
      Dim dwg = Path.GetFileNameWithoutExtension(xmlDoc.DWGPath) & ".dwg"

      ' Position rows referenced to the plan itself; when 360 display is on, plan-point rows are
      ' merged into this same table below.
      Dim PosTable = TORTERIO.BLL.FMBauDoku.MangelPosition.SelectPositionsByDwfName(ds, dwf, Me.Name, FMBauDoku.MangelPosRefType.Plan, True)
      Dim paletts As New Dictionary(Of String, Markup.Core.PaletteItem)
      'remove all gscripts in GraphObjects, which were added by the scripthandler before
      'also remove the gscripts which are contained in the GeomGroupInstances

      Dim scriptIcon() As ISHGBase =
          XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.
          Cast(Of Object).
          Select(Function(tBase As Object) CType(tBase, ISHGBase)).
          Where(Function(tBase As ISHGBase) tBase.GraphObjectType = GraphObjectType.TORTERIOScriptIcon AndAlso
            CType(tBase, ISHGScriptIcon).ScriptHandler.Name = Name).ToArray

      ' The icons were first copied into an array so that removing them does not alter the
      ' collection while it is still being enumerated.
      For i = 0 To scriptIcon.Length - 1
        XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.Remove(scriptIcon(i).Name)
      Next

      If Show360InPlan Then
        ' Only used when Show360InPlan is on; the rows are passed to Export360 first and then
        ' merged into PosTable, so they are drawn like ordinary plan positions.
        Dim pos360Planpunkt = TORTERIO.BLL.FMBauDoku.MangelPosition.SelectPositionsByDwfName(ds, dwf, Me.Name, FMBauDoku.MangelPosRefType.Planpunkt_360, True)

        If pos360Planpunkt?.Rows?.Count > 0 Then
          Export360.Maengel360ToPlanPunkte(dokuInfo, pos360Planpunkt)
          PosTable.Merge(pos360Planpunkt)
        End If
      End If


      ' Events stay suspended while all icons are added, so observers are not notified once per
      ' icon.
      If PosTable.Rows.Count > 0 Then
        xmlDoc.GraphDoc.SuspendAE()
        xmlDoc.SuspendAE()

        ' Recreates the theme each load so its field list matches what SetNodeThemeFieldValues
        ' fills.
        AddTheme()
        For Each row As DataRow In PosTable.Rows
          Dim dwgX As Double = CDbl(row("X"))
          Dim dwgY As Double = CDbl(row("Y"))
          ' Height is Z plus the relative offset Z_REL, with a missing Z_REL counted as 0; e.g. Z
          ' 2.5 and Z_REL 0.3 give 2.8.
          Dim dwgZ As Double = CDbl(row("Z") + If(IsDBNull(row("Z_REL")), 0, row("Z_REL")))

          'Mangelsymbol zuordnen---------------------------------
          Dim paletteKey As String = String.Empty
          Dim contPal As Boolean = False

          If paletteKey <> String.Empty Then
            If Not paletts.ContainsKey(paletteKey) Then
              Dim paletteItems As IEnumerable(Of Markup.Core.PaletteItem) = Markup.Core.Markup.Instance.Paletts.PalettsItems.Values.SelectMany(Function(list) list, Function(list, item) item).Where(Function(item) item.Item.BlockName = paletteKey)
              If paletteItems.Count > 0 Then
                paletts.Add(paletteKey, paletteItems.ElementAtOrDefault(0))
              End If
            End If
            contPal = paletts.ContainsKey(paletteKey)
          End If

          ' The defect UID is the graph object key; an object already under that key is removed
          ' first, so a repeated UID leaves only the icon of its last row.
          Dim nodeKey As String = row("MANGEL_UID").ToString
          If xmlDoc.GraphDoc.GraphObjects.ContainsKey(nodeKey) Then
            xmlDoc.GraphDoc.GraphObjects.Remove(nodeKey)
          End If

          Dim newGSicon As ISHGScriptIcon = xmlDoc.GraphDoc.AddScriptIcon(nodeKey, New TORTERIOPoint(dwgX, dwgY, dwgZ))
          newGSicon.ScriptName = Name

          ' The tag carries the data row that Draw, OnCommandExecuted and SelectMe read; its
          ' bounds start empty until the first Draw.
          newGSicon.Tag = New TagDataMangelScript(row, Nothing)
          newGSicon.HID = row("MANGEL_UID").ToString
          newGSicon.IsReadonly = True

          ' Counter-rotates the icon against the plan rotation so it stays upright on screen.
          If xmlDoc.GraphDoc.Rotation <> 0 Then
            newGSicon.Rotation = -xmlDoc.GraphDoc.Rotation
          End If

          ' The layer named after the handler is created on first use; its settings are applied
          ' again for every row.
          Dim scriptLayer As ISHLayer = xmlDoc.GraphDoc.LayerManager.GetLayer(Name)

          If scriptLayer Is Nothing Then
            xmlDoc.GraphDoc.LayerManager.AddLayer(Name, "ISH")
            scriptLayer = xmlDoc.GraphDoc.LayerManager.GetLayer(Name)
          End If

          scriptLayer.InheritFromParent = False
          scriptLayer.PrintAble = True
          ' Drawing order 80 is applied to all defect icons through their shared layer.
          scriptLayer.DrawOrder = 80

          newGSicon.LayerName = Name

          ' Icon and graph node reference each other; OnCommandExecuted later reaches the node
          ' through AttachedObjects.
          Dim newNode = New TORTERIOGraphNode
          newGSicon.AttachedObjects = newNode
          newNode.GElement = newGSicon
          newNode.ThemeStr = Name
          SetNodeThemeFieldValues(newNode, row)

          ' With a palette item the block definition is copied into this document once per key,
          ' and Draw then paints the block instead of the pin.
          If contPal Then
            Dim paletteItem As Markup.Core.PaletteItem = paletts(paletteKey)
            If Not xmlDoc.GraphDoc.GeomGroupDefinitions.ContainsKey(paletteKey) Then
              xmlDoc.GraphDoc.GeomGroupDefinitions.Add(paletteItem.XMLDoc.GraphDoc.GeomGroupDefinitions(paletteKey), paletteKey)
            End If

            CType(newGSicon.Tag, TagDataMangelScript).PaletteItem = paletteItem
          End If
        Next
        If PlugInManager.Instance.ElementsDataProviders.ContainsKey("BaseObjectData") Then
          ' Republishes element data for the whole document once all icons exist, if that provider
          ' is registered.
          PlugInManager.Instance.ElementsDataProviders("BaseObjectData").PublishAll(xmlDoc)
        End If
      End If

    Catch ex As Exception
      TORTERIO.LogHandler.ShowError(GetType(MangelScriptIconHandler), "Fehler beim Laden der Positionsdaten.", ex)
    Finally
      xmlDoc.GraphDoc.ResumeAE()
      xmlDoc.ResumeAE()
    End Try
  End Sub

  ''' <summary>
  ''' Replaces any existing theme of this name with a new one, so fields from an earlier load never
  ''' carry over.
  ''' </summary>
  Private Sub AddTheme()
    If XMLDoc.MainXMLDoc.Themes.ContainsKey(Name) Then
      XMLDoc.MainXMLDoc.Themes.Remove(Name)
    End If

    Dim theme As New ISHTheme(Name)
    XMLDoc.MainXMLDoc.Themes.Add(theme, theme.ThemeName)

    AddUpdateField(theme, "NAME", "Name")
    AddUpdateField(theme, "HID", "Schlüssel")
  End Sub

  ''' <summary>
  ''' Adds a VarChar field only if the theme does not already have one of that name, so repeated
  ''' calls cannot add duplicates.
  ''' </summary>
  Private Sub AddUpdateField(theme As ISHTheme, fieldName As String, displayName As String)
    If theme.GetField(fieldName) Is Nothing Then
      Dim newRow As DataRow = theme.FieldTable.NewRow
      newRow(ISHTheme.ThemeFieldCols.Name) = fieldName
      newRow(ISHTheme.ThemeFieldCols.DisplayName) = displayName
      newRow(ISHTheme.ThemeFieldCols.TypeInt) = ISHTheme.ThemeFieldDataTyp.VarChar
      theme.AddField(newRow)
    End If
  End Sub


  ''' <summary>
  ''' Writes the defect text and UID into the node's theme values; events are suspended only if they
  ''' were not already, so a call made during a load does not resume them too early.
  ''' </summary>
  Private Sub SetNodeThemeFieldValues(node As TORTERIOGraphNode, row As DataRow)
    Dim suspended As Boolean = False
    If Not XMLDoc.CurrentXMLDoc.IsAESuspended Then
      XMLDoc.CurrentXMLDoc.SuspendAE()
      XMLDoc.CurrentXMLDoc.GraphDoc.SuspendAE()
      suspended = True
    End If

    Dim tfv As TORTERIOTypeDescriptor = node.ThemeFieldValues
    tfv("MANGEL_TEXT") = row("MANGEL_TEXT").ToString
    tfv("MANGEL_UID") = row("MANGEL_UID").ToString

    If suspended Then
      XMLDoc.CurrentXMLDoc.ResumeAE()
      XMLDoc.CurrentXMLDoc.GraphDoc.ResumeAE()
    End If

  End Sub

  ''' <summary>
  ''' Refreshes one existing icon after a command: its position row is read again and copied into
  ''' the tag, the theme values and the icon's X/Y, after which colouring and labelling are
  ''' requested. If the query returns no rows, reading Rows(0) throws and the error is only logged.
  ''' </summary>
  Public Sub OnCommandExecuted(mangel As DataRowView)
    Try
      If mangel IsNot Nothing Then
        Dim curDoc = XMLDoc.CurrentXMLDoc
        If curDoc IsNot Nothing Then
          If curDoc.GraphDoc.GraphObjects.ContainsKey(mangel("MANGEL_UID").ToString) Then
            Dim scriptIcon = CType(XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.Item(mangel("MANGEL_UID").ToString), ISHGScriptIcon)

            If TypeOf scriptIcon.Tag Is TagDataMangelScript Then
              Dim positions = TORTERIO.BLL.FMBauDoku.MangelPosition.SelectPosition(m_ds, curDoc.XMLPath, mangel("MANGEL_UID"), FMBauDoku.MangelPosRefType.Plan, False)
              CType(scriptIcon.Tag, TagDataMangelScript).Row = positions.Rows(0)
              SetNodeThemeFieldValues(CType(scriptIcon.AttachedObjects, TORTERIOGraphNode), positions.Rows(0))
              scriptIcon.X = CDbl(positions.Rows(0)("X"))
              scriptIcon.Y = CDbl(positions.Rows(0)("Y"))

              'Wenn ein Mangel markiert wird, aktualisiert sich nur der Charm-Baum nicht die DOX-Katalog-Daten.
              'Alle Eigenschaftenfärbung, welche durch das Command abgefeuert werden, auf diesen Plugin umleiten.
              'funktioniert genau gleich wie die Eigenschaftenfärbung im Planlayout
              PlugInManager.Instance.PublishInformation("Eigenschaftenfärbung", "DOX_BK_HANDLER", Nothing, Nothing)
              PlugInManager.Instance.PublishInformation("Beschriften", "DOX_BK_HANDLER", Nothing, Nothing)
            End If
          End If
        End If
      End If
    Catch ex As Exception
      TORTERIO.LogHandler.LogError(GetType(MangelScriptIconHandler), "Error in handling CommandExecuted.", ex)
    End Try
  End Sub

  ''' <summary>
  ''' Paints one icon and stores its screen rectangle in the tag: either a status pin scaled to
  ''' m_LocationPinWidthModel with up to four caption lines under it, or a palette block instance.
  ''' </summary>
  Public Overrides Sub Draw(g As System.Drawing.Graphics, icon As ISHGScriptIcon)
    Try

      Dim basePoint As PointF = icon.Document.TransformPoint(icon)
      Dim TagData As TagDataMangelScript = icon.Tag
      Dim row As DataRow
      If Not TagData Is Nothing Then
        row = TagData.Row

        ' Rows with Status "30" or ATV_Status_Num "70" are only drawn when ShowDeleted is set, and
        ' the next check hides Status "20" or a set ATV_STATUS_Closed unless ShowClosed is set.
        If Not ShowDeleted And (row("Status").ToString = "30" Or row("ATV_Status_Num").ToString = "70") Then
          Exit Sub
        End If

        'Planausdruck: Mängel von Plan entfernen
        If Not ShowClosed And (row("Status").ToString = "20" Or row("ATV_STATUS_Closed")) Then
          Exit Sub
        End If

        'Wenn TagData.PaletteItem nothing dann Symbol für Bk zeichnen sonst Symbol für KS zeichnen
        If TagData.PaletteItem Is Nothing Then

          ' Default pin, kept if the lookup below fails.
          Dim _LocationPin As Bitmap = m_LocationPins(FMBauDoku.MangelStatus.Neu)

          Try
            Dim status As FMBauDoku.MangelStatus = CType(TagData.Row("STATUS"), FMBauDoku.MangelStatus)
            Dim atvStatus As Object = TagData.Row("ATV_STATUS_NUM")
            ' A non-null ATV status decides the pin before STATUS is looked at; e.g. a value of 5
            ' loads "MangelImages\mangel_atv_5.png" under the application data path.
            If Not IsDBNull(atvStatus) Then
              If Not m_LocationPinsAtv.ContainsKey(CInt(atvStatus)) Then
                Dim imagePath As String = Path.Combine(PlugInManager.AppDataPath, "MangelImages\mangel_atv_" & atvStatus.ToString & ".png")
                If File.Exists(imagePath) Then
                  Dim atvImage As Image = Image.FromFile(imagePath)
                  m_LocationPinsAtv.Add(CInt(atvStatus), CType(atvImage, Bitmap))
                Else
                  ' A missing image caches the Neu pin under that number, so the file check is not
                  ' repeated on every redraw.
                  m_LocationPinsAtv.Add(CInt(atvStatus), m_LocationPins(FMBauDoku.MangelStatus.Neu))
                End If
              End If
              _LocationPin = m_LocationPinsAtv(CInt(atvStatus))
            ElseIf m_LocationPins.ContainsKey(status) Then
              _LocationPin = m_LocationPins(status)
            Else
              _LocationPin = m_LocationPins(FMBauDoku.MangelStatus.Neu)
            End If
          Catch ex As Exception
            TORTERIO.LogHandler.LogError(GetType(MangelScriptIconHandler), "Error in choosing the defect pin.", ex)
          End Try

          ' If the lookup above throws, the error is logged and the icon is drawn with the Neu
          ' pin.
          m_LocationPin = _LocationPin

          ' Worked example: if 0.5 model units map to 40 px and the bitmap is 256×256, scale is
          ' 0.15625 and height 40, and the anchor (128,128) shifts by (20,20), so that pixel lands
          ' on basePoint.
          Dim targetWidth As Integer = CInt(icon.Document.TransformDist2d(m_LocationPinWidthModel))
          Dim scale As Double = targetWidth / m_LocationPin.Width
          Dim targetHeight As Double = m_LocationPin.Height * scale
          Dim targetLocation As Point
          targetLocation = New Point(basePoint.X - m_MangelNullPos.X * scale, basePoint.Y - m_MangelNullPos.Y * scale)

          ' The original transform is copied so it can be restored after drawing with the plan
          ' rotation.
          Dim origTransform As System.Drawing.Drawing2D.Matrix = g.Transform
          ' Reading Graphics.Transform returns a copy, so this matrix can be rotated without
          ' affecting g until it is assigned back.
          Dim currentTransform As System.Drawing.Drawing2D.Matrix = g.Transform

          If XMLDoc.CurrentXMLDoc.GraphDoc.Rotation <> 0 Then
            ' The plan rotation is stored in radians and converted to degrees; rotating about
            ' basePoint turns pin and text around the icon position.
            currentTransform.RotateAt(CSng(TORTERIO.TORTERIO2DEngine.Math.Math.RadToDegree(XMLDoc.CurrentXMLDoc.GraphDoc.Rotation)), basePoint)
            g.Transform = currentTransform
          End If

          g.DrawImage(_LocationPin, targetLocation.X, targetLocation.Y, targetWidth, CInt(targetHeight))
          Dim mangelText As String = row("MANGEL_TEXT").ToString
          Dim mangelUid As String = row("MANGEL_UID").ToString

          ' Art and company UIDs are turned into display text by the converters; a null column
          ' gives an empty line.
          Dim mangelArt As String = If(IsDBNull(row("ART_UID")), "", m_LookupConv.Convert(row("ART_UID").ToString, GetType(String), 1, CultureInfo.CurrentCulture))
          Dim firmaText As String = If(IsDBNull(row("FIRMA_TEXT")), "", row("FIRMA_TEXT").ToString)
          Dim firma As String = If(IsDBNull(row("FIRMA")), "", m_FirmaConverter.Convert(row("FIRMA").ToString, GetType(String), 1, CultureInfo.CurrentCulture))


          ' Font sizes come from model distances (0.3 and later 0.15), so the caption scales with
          ' the zoom like the pin.
          Dim textFont = New System.Drawing.Font("Arial", CSng(XMLDoc.CurrentXMLDoc.GraphDoc.TransformDist2d(0.3)))
          g.DrawString(mangelText, textFont, SystemBrushes.ControlText, targetLocation.X, targetLocation.Y + targetHeight + 5)
          ' Each further line is offset by the sum of all measured line heights so far, so the
          ' lines stack under the pin plus a 5 px gap.
          Dim textHeight = g.MeasureString("Zg", textFont)

          textFont.Dispose()
          textFont = New System.Drawing.Font("Arial", CSng(XMLDoc.CurrentXMLDoc.GraphDoc.TransformDist2d(0.15)))
          g.DrawString(mangelArt, textFont, SystemBrushes.ControlText, targetLocation.X, targetLocation.Y + targetHeight + textHeight.Height + 5) 'mangelArt
          textHeight += g.MeasureString("Zg", textFont)
          g.DrawString(firma, textFont, SystemBrushes.ControlText, targetLocation.X, targetLocation.Y + targetHeight + textHeight.Height + 5) 'FirmaName
          textHeight += g.MeasureString("Zg", textFont)
          g.DrawString(firmaText, textFont, SystemBrushes.ControlText, targetLocation.X, targetLocation.Y + targetHeight + textHeight.Height + 5) 'FirmaName
          textFont.Dispose()

          If icon.Selected Then
            DrawSelectionBorder(g, targetLocation, targetWidth, CSng(targetHeight))
          End If
          ' Restores the unrotated transform for later drawing and disposes the two matrix copies.
          g.Transform = origTransform
          origTransform.Dispose()
          currentTransform.Dispose()

          ' The stored rectangle covers the pin only, not the caption, in unrotated screen
          ' coordinates; hit testing uses it.
          TagData.Bounds = New RectangleF(targetLocation.X, targetLocation.Y, targetWidth, targetHeight)
        Else
          ' The block instance is created once from the palette template and cached in the tag;
          ' later paints reuse it.
          Dim groupInstance As ISHGGroupInstance
          If TagData.PaletteItemInstance Is Nothing Then
            Dim itemTemplate As ISHGGroupInstance = CType(TagData.PaletteItem.Item, ISHGGroupInstance)
            TagData.PaletteItemInstance = New ISHGGroupInstance(System.Guid.NewGuid.ToString, itemTemplate.BlockName, icon)
            groupInstance = TagData.PaletteItemInstance
            groupInstance.ScaleX = itemTemplate.ScaleX
            groupInstance.ScaleY = itemTemplate.ScaleY


            ' Counter-rotates the block against the document rotation, as is done for pins.
            groupInstance.Rotation = -TORTERIO.TORTERIO2DEngine.Math.Math.RadToDegree(icon.Document.Rotation)

            groupInstance.Document = icon.Document
          Else
            groupInstance = TagData.PaletteItemInstance
          End If

          If icon.Selected Then
            groupInstance.DrawSelectionBorder(g)
          End If

          groupInstance.Draw(g)

          ' The block bounds are transformed to screen coordinates so the tag holds the same kind
          ' of rectangle as in the pin branch.
          Dim tmpRec As RectangleF = groupInstance.GetBounds
          Dim topLeft As PointF = icon.Document.TransformPoint(TORTERIOPoint.FromPointF(tmpRec.Location))

          Dim width As Double = icon.Document.TransformDist2d(tmpRec.Width)
          Dim height As Double = icon.Document.TransformDist2d(tmpRec.Height)

          TagData.Bounds = New RectangleF(topLeft.X, topLeft.Y, CSng(width), CSng(height))
        End If
      End If


    Catch ex As Exception
      TORTERIO.LogHandler.LogError(GetType(MangelScriptIconHandler), "Error in drawing tree symbol.", ex)
    End Try
  End Sub

  ''' <summary>
  ''' Fills the rectangle with half-transparent red (alpha 128) and outlines it 2 px outside with a
  ''' 2 px red pen.
  ''' </summary>
  Private Sub DrawSelectionBorder(g As System.Drawing.Graphics, basePoint As PointF, width As Single, height As Single)
    Using brush As New SolidBrush(Color.FromArgb(128, 200, 0, 0)), pen As New Pen(Color.Red, 2)
      g.FillRectangle(brush, basePoint.X, basePoint.Y, width, height)
      g.DrawRectangle(pen, basePoint.X - 2, basePoint.Y - 2, width + 4, height + 4)
    End Using
  End Sub

  ''' <summary>
  ''' Builds a box of the icon's GetBounds size centred on icon.X/Y and reports whether it
  ''' intersects the area; an empty bounds leaves a zero-size box at the icon point.
  ''' </summary>
  Public Overrides Function AreaIntersects(area As TORTERIOPoint(), icon As ISHGScriptIcon) As Boolean
    Dim bounds As RectangleF = icon.GetBounds
    Dim myBounds As New ISHRectangle(icon.X, icon.Y, 0, 0)

    If bounds <> RectangleF.Empty Then
      myBounds.Left -= bounds.Width / 2
      myBounds.Bottom -= bounds.Height / 2
      myBounds.Right = myBounds.Left + bounds.Width
      myBounds.Top = myBounds.Bottom + bounds.Height
    End If

    Dim inters As List(Of TORTERIOPoint) = TORTERIO.TORTERIO2DEngine.Math.Math.IntersectionAreaWithArea(area, myBounds.ToPointArray)
    If inters IsNot Nothing AndAlso inters.Count > 0 Then
      Return True
    End If

    Return False
  End Function


  ''' <summary>
  ''' Undoes SelectMe: clears selection and removes the grip point stored under the icon name plus
  ''' "ICO_0".
  ''' </summary>
  Public Overrides Sub DeselectMe(icon As ISHGScriptIcon)
    icon.Document.SuspendAE()
    icon.SetSelection(False)

    icon.Document.GripPoints.Remove(icon.Name + "ICO_0")
    icon.RemoveSelectedObject(icon, False)

    icon.Document.ResumeAE()
  End Sub


  ''' <summary>
  ''' Converts the stored width and height through the document's TransformDist2d and centres the
  ''' result on icon.X/Y; without a tag it returns an empty rectangle.
  ''' </summary>
  Public Overrides Function GetBounds(icon As ISHGScriptIcon) As RectangleF
    If Not icon.Tag Is Nothing Then
      Dim TagData As TagDataMangelScript = icon.Tag
      Dim TmpRec As RectangleF = TagData.Bounds

      Dim newBounds As New RectangleF

      newBounds.Width = CSng(icon.Document.TransformDist2d(New Point(0, 0), New Point(TmpRec.Width, 0)).X)
      newBounds.Height = CSng(icon.Document.TransformDist2d(New Point(0, 0), New Point(0, TmpRec.Height)).Y)
      newBounds.X = CSng(icon.X - newBounds.Width / 2)
      newBounds.Y = CSng(icon.Y - newBounds.Height / 2)

      Return newBounds
    End If

    Return Nothing
  End Function

  ''' <summary>
  ''' Moving a grip point changes nothing for these icons.
  ''' </summary>
  Public Overrides Sub MoveGripPoint(GripPoint As ISHGGripPoint, Point As TORTERIOPoint, icon As ISHGScriptIcon)

  End Sub

  ''' <summary>
  ''' Without a block instance the point is tested against the rectangle Draw stored, edges
  ''' included; before the first Draw that rectangle is empty. With a block instance the test is
  ''' left to the instance.
  ''' </summary>
  Public Overrides Function PointInObject(Point As TORTERIOPoint, icon As ISHGScriptIcon) As Boolean
    Dim TagData As TagDataMangelScript = icon.Tag

    If TagData IsNot Nothing Then

      If TagData.PaletteItemInstance Is Nothing Then

        Dim tRec As RectangleF = CType(icon.Tag, TagDataMangelScript).Bounds
        Dim bPoint As PointF = tRec.Location
        Dim tSize As New SizeF(tRec.Width, tRec.Height)

        If Point.X >= bPoint.X AndAlso Point.X <= bPoint.X + tSize.Width AndAlso
             Point.Y >= bPoint.Y AndAlso Point.Y <= bPoint.Y + tSize.Height Then
          Return True
        Else
          Return False
        End If
      Else
        Return TagData.PaletteItemInstance.PointInObject(Point)
      End If
    End If

    Return False
  End Function

  Public Overrides Function PointOnObject(Point As TORTERIOPoint, icon As ISHGScriptIcon) As Integer
    'Nur wichtig für Draglinien!
    Return -1
  End Function

  ''' <summary>
  ''' These icons provide no snap points.
  ''' </summary>
  Public Overrides Sub PopulateSnapPoint(Point As TORTERIOPoint, icon As ISHGScriptIcon)

  End Sub


  ''' <summary>
  ''' Wird aufgerufen wenn auf ein Objekt geklick wird welches zu diesem ScriptHandler gehört
  ''' </summary>
  Public Overrides Sub SelectMe(icon As ISHGScriptIcon, Optional MultiSelect As Boolean = False)

    ' Selection steps run only while no grip exists under the icon name plus "ICO_0", so selecting
    ' an already selected icon does not add it twice.
    icon.Document.SuspendAE()
    If icon.Document.GripPoints.Item(icon.Name + "ICO_0") Is Nothing Then

      If icon.ShowGripPoints Then
        If icon.FixedScreen Then
          ' A fixed-screen icon gets its grip at its screen point and the grip is marked
          ' fixed-screen; otherwise the grip sits at the icon's model X/Y.
          icon.Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(icon.ScreenPoint.X, icon.ScreenPoint.Y, 0), icon.Document,
                                                         -1, icon, icon.IsReadonly), icon.Name + "ICO_" + CStr(0))
          CType(icon.Document.GripPoints.Item(icon.Name + "ICO_" + CStr(0)), ISHGGripPoint).FixedScreen = icon.FixedScreen
        Else
          icon.Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(icon.X, icon.Y, 0),
                                                         icon.Document, -1,
                                                         icon, icon.IsReadonly), icon.Name + "ICO_" + CStr(0))
        End If
      End If

      icon.Add2SelectedObject(icon, True, MultiSelect)
      icon.SetSelection(True)
      icon.Document.NotifySelectionChangedSubscribers()

    End If

    ' Switches the defect view to this icon's UID; any error is swallowed so the events suspended
    ' above are still resumed.
    Try
      Dim TagData As TagDataMangelScript = icon.Tag
      If Not TagData Is Nothing Then
        PlugInManager.PluginSwitch.SwitchPluginBaudokumentationMangel(TagData.Row("MANGEL_UID").ToString)
      End If
    Catch ex As Exception
    End Try


    icon.Document.ResumeAE()

  End Sub

  Public Overrides Sub MoveGripPointEnd(GripPoint As ISHGGripPoint, Point As TORTERIOPoint, icon As ISHGScriptIcon)

  End Sub

  ''' <summary>
  ''' Tag data kept on each defect icon: the base holds the data row, and this class adds the drawn
  ''' rectangle and the optional palette block with its cached instance.
  ''' </summary>
  Public Class TagDataMangelScript
    Inherits TagDataMangelScriptBase

    Public Sub New(row As DataRow)
      MyBase.New(row)
    End Sub

    ''' <summary>
    ''' OnXmlDocChanged passes Nothing here, which gives an empty rectangle until Draw sets Bounds.
    ''' </summary>
    Public Sub New(row As DataRow, bounds As RectangleF)
      Me.New(row)

      Me.Bounds = bounds
    End Sub


    ''' <summary>
    ''' Overwritten by every Draw call, so it always holds the rectangle of the latest paint.
    ''' </summary>
    Public Property Bounds As RectangleF
    Public Property PaletteItem As Markup.Core.PaletteItem
    Public Property PaletteItemInstance As ISHGBase


  End Class

End Class
