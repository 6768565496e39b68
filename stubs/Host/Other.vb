' Stands in for the host's smaller parts the plug-in calls: logging, the markup palettes (Markup.Core),
' the construction-documentation core (Baudokumentation.Core) and the element framework (DOX.Framework.Core).
Imports TORTERIO.BLL
Imports System.Threading.Tasks
Imports TORTERIO.XMLStructure

Namespace TORTERIO
    ''' <summary>The host's log; errors are kept in memory instead of being shown.</summary>
    Public Class LogHandler
        Public Shared ReadOnly Property Entries As New List(Of String)

        Public Shared Sub ShowError(source As Type, message As String, ex As Exception)
            LogError(source, message, ex)
        End Sub

        Public Shared Sub ShowWarn(source As Type, message As String, Optional ex As Exception = Nothing)
            LogError(source, message, ex)
        End Sub

        Public Shared Sub ShowInfo(source As Type, message As String, Optional title As String = Nothing)
            Entries.Add(source.Name & ": " & message)
        End Sub

        Public Shared Sub LogError(source As Type, message As String, ex As Exception)
            Entries.Add(source.Name & ": " & message & " " & ex?.Message)
        End Sub
    End Class
End Namespace

Namespace Markup.Core
    ''' <summary>Markups: recorded change sessions on a plan, each with a header row (table MARKUP_HEADER) and its changes.</summary>
    Public Class Markup
        Public Shared ReadOnly Property Instance As New Markup
        Public ReadOnly Property Paletts As New MarkupPaletts
        Public ReadOnly Property Changes As New List(Of MarkupChange)
        Public Property MarkupGUID As Guid?

        Public ReadOnly Property MarkupActive As Boolean
            Get
                Return MarkupGUID.HasValue
            End Get
        End Property

        Public Shared Function DwfFileNameFromPath(xmlPath As String) As String
            Return FMBauDoku.MangelPosition.DwfFileNameFromPath(xmlPath)
        End Function

        Public Sub CreateMarkup(doc As XMLDocument.XMLDoc, name As String, gewerkId As Integer)
            MarkupGUID = Guid.NewGuid
            FMBauDoku.DataSource.DataSet.Tables("MARKUP_HEADER").Rows.Add(MarkupGUID.Value, DwfFileNameFromPath(doc.XMLPath), name, "OPEN", gewerkId)
            Changes.Clear()
        End Sub

        Public Sub ReOpenMarkup(uid As Guid, options As Object)
            MarkupGUID = uid
            Changes.Clear()
        End Sub

        Public Sub AddChange(change As MarkupChange)
            Changes.Add(change)
        End Sub

        Public Sub CloseMarkup()
            MarkupGUID = Nothing
        End Sub

        ''' <summary>Closes the markup and undoes its moves.</summary>
        Public Sub CancelMarkup(uid As Guid, options As Object)
            For Each c In Enumerable.Reverse(Changes).Where(Function(ch) ch.OldPosition IsNot Nothing)
                c.Element.X = c.OldPosition.X : c.Element.Y = c.OldPosition.Y
            Next
            Changes.Clear()
            MarkupGUID = Nothing
        End Sub
    End Class

    ''' <summary>One change of a markup: an element, and for a move its old and new position.</summary>
    Public Class MarkupChange
        Public ReadOnly Property Element As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase
        Public ReadOnly Property Text As String
        Public ReadOnly Property OldValue As Object
        Public ReadOnly Property NewValue As Object
        Public ReadOnly Property OldPosition As TORTERIO.TORTERIOGeometrics.TORTERIOPoint
        Public ReadOnly Property NewPosition As TORTERIO.TORTERIOGeometrics.TORTERIOPoint
        Public Property OldRotation As Double
        Public Property NewRotation As Double

        Public Sub New(element As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase, text As String, oldValue As Object, newValue As Object, oldPosition As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, newPosition As TORTERIO.TORTERIOGeometrics.TORTERIOPoint)
            Me.Element = element : Me.Text = text : Me.OldValue = oldValue : Me.NewValue = newValue : Me.OldPosition = oldPosition : Me.NewPosition = newPosition
        End Sub
    End Class

    ''' <summary>The markup headers in the data source.</summary>
    Public Class DBLayer
        ''' <summary>Headers of the plan with the given name; state "%" matches every state.</summary>
        Public Shared Function SelectHeader(ds As TORTERIODataSource, dwfName As String, state As String, name As String) As DataTable
            Return ds.ToTable("MARKUP_HEADER", ds.Rows("MARKUP_HEADER", "DWF_NAME", dwfName, "NAME", name).Where(Function(r) state = "%" OrElse r("STATE").ToString = state))
        End Function

        Public Shared Sub UpdateHeaderState(ds As TORTERIODataSource, uid As Guid, state As String, userId As Integer)
            For Each r In ds.Rows("MARKUP_HEADER", "UID", uid)
                r("STATE") = state
            Next
        End Sub
    End Class

    ''' <summary>The symbol palettes: palette name to its items.</summary>
    Public Class MarkupPaletts
        Public ReadOnly Property PalettsItems As New Dictionary(Of String, List(Of PaletteItem))

        Public Function GetPaletItemBySymbolName(name As String) As PaletteItem
            Return PalettsItems.Values.SelectMany(Function(l) l).FirstOrDefault(Function(i) i.Item.BlockName = name)
        End Function

        ''' <summary>Places a new instance of the item (with its trade, and with an id in the open markup) on the current plan (at the origin) and hands it to placed.</summary>
        Public Sub DrawItem(item As PaletteItem, placed As Action(Of TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase))
            Dim doc = XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc
            Dim block = item.Item.BlockName
            If Not doc.GeomGroupDefinitions.ContainsKey(block) Then doc.GeomGroupDefinitions.Add(item.XMLDoc.GraphDoc.GeomGroupDefinitions(block), block)
            Dim inst As New TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGGroupInstance(Guid.NewGuid.ToString, block, New TORTERIO.TORTERIOGeometrics.TORTERIOPoint) With {
                .Document = doc, .AttachedObjects = New TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.TORTERIOGraphNode, .GewerkID = item.Item.GewerkID,
                .MarkupElementId = If(Markup.Instance.MarkupActive, Guid.NewGuid.ToString, String.Empty)}
            doc.GraphObjects.Add(inst, inst.Name)
            placed(inst)
        End Sub
    End Class

    ''' <summary>A palette symbol: the block instance and the palette plan holding its definition.</summary>
    Public Class PaletteItem
        Public Property Thumbnail As Image
        Public Property Item As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase
        Public Property XMLDoc As XMLDocument.XMLDoc
    End Class
End Namespace

Namespace TORTERIO
    ''' <summary>The host's settings by key; a test or the start example sets them.</summary>
    Public Class PropertyService
        Public Shared ReadOnly Property Settings As New Dictionary(Of String, Object)

        Public Shared Function [Get](key As String) As String
            Return [Get](Of String)(key, String.Empty)
        End Function

        Public Shared Function [Get](Of T)(key As String, defaultValue As T) As T
            Return If(Settings.ContainsKey(key), CType(Settings(key), T), defaultValue)
        End Function
    End Class

    Namespace Utilites
        Public Class Info
            Public Shared ReadOnly Property TempFolder As String = IO.Path.GetTempPath
        End Class

        Public Class M_Utilities
            ''' <summary>Whether the text is a usable name: not empty and without characters a file name cannot hold.</summary>
            Public Shared Function CheckString(text As String) As Boolean
                Return Not String.IsNullOrWhiteSpace(text) AndAlso text.IndexOfAny(IO.Path.GetInvalidFileNameChars) < 0
            End Function
        End Class
    End Namespace

    Namespace Crypto
        Public Class AESCrypto
            ''' <summary>Decrypts nothing: the text is handed on unchanged.</summary>
            Public Shared Function DecryptByPassword(text As String, password As String, salt As String) As String
                Return text
            End Function
        End Class
    End Namespace
End Namespace

Namespace CloudServices
    ''' <summary>The host's document cloud, kept in memory: users log in, files are uploaded as documents.</summary>
    Public Class CloudServices
        Public Enum DOC_CAT
            S360FOTODOKU
        End Enum

        Public Enum DOC_WID
            RKV_IMMOBILIEN
        End Enum

        Public Class CloudUser
            Public Property URL As String
            Public Property UserName As String
            Public Property Password As String
        End Class

        Public Class CloudDocument
            Public Property ID As Integer
            Public Property Name As String
            Public Property Title As String
            Public Property Schlagwoerter2 As String
            Public Property Data As Byte()
        End Class

        ''' <summary>The user signed in to the host, with the cloud's address.</summary>
        Public Shared Property CurrentUser As New CloudUser With {.URL = "https://cloud.example/CloudServices/"}
        Public Shared ReadOnly Property Documents As New List(Of CloudDocument)
        Public ReadOnly Property Url As String
        Private m_LoggedIn As Boolean

        Public Sub New(url As String)
            Me.Url = url
        End Sub

        Public Function Login(userName As String, password As String, domain As String) As Boolean
            m_LoggedIn = CurrentUser IsNot Nothing AndAlso CurrentUser.UserName = userName AndAlso CurrentUser.Password = password
            Return m_LoggedIn
        End Function

        ''' <summary>Stores the stream as a document and gives its ID; 0 when not logged in.</summary>
        Public Function UploadStream(data As IO.Stream, name As String, keyWord1 As String, title As String, description As String, cat As DOC_CAT, wid As DOC_WID, keyWord2 As String, folder As String, key As String) As Integer
            If Not m_LoggedIn Then Return 0
            Using ms As New IO.MemoryStream
                data.CopyTo(ms)
                Documents.Add(New CloudDocument With {.ID = Documents.Count + 1, .Name = name, .Title = title, .Schlagwoerter2 = key, .Data = ms.ToArray})
            End Using
            Return Documents.Count
        End Function

        Public Function GetDocumentNoData(id As Integer) As CloudDocument
            Dim d = Documents.FirstOrDefault(Function(x) x.ID = id)
            Return If(d Is Nothing, Nothing, New CloudDocument With {.ID = d.ID, .Name = d.Name, .Title = d.Title, .Schlagwoerter2 = d.Schlagwoerter2})
        End Function
    End Class
End Namespace

Namespace Baudokumentation.Core
    ''' <summary>Writes a 360° documentation into a folder: the template, and into its package.nw the settings and the defects with their positions as JSON.</summary>
    Public Class Export360
        Private ReadOnly m_Template, m_Export As String
        Private ReadOnly m_Info As Doku360Info

        Public Sub New(templatePath As String, exportPath As String, info As Doku360Info)
            m_Template = templatePath : m_Export = exportPath : m_Info = info
        End Sub

        Public Sub ExportDoku(ds As TORTERIODataSource)
            If IO.Directory.Exists(m_Template) Then
                For Each f In IO.Directory.GetFiles(m_Template, "*", IO.SearchOption.AllDirectories)
                    Dim target = IO.Path.Combine(m_Export, f.Substring(m_Template.Length).TrimStart(IO.Path.DirectorySeparatorChar))
                    IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(target))
                    IO.File.Copy(f, target, True)
                Next
            End If
            Dim data = IO.Path.Combine(m_Export, "package.nw")
            IO.Directory.CreateDirectory(data)
            Dim info = m_Info.Copy : info.DS = Nothing
            IO.File.WriteAllText(IO.Path.Combine(data, "Doku360Info.json"), Newtonsoft.Json.JsonConvert.SerializeObject(info))
            IO.File.WriteAllText(IO.Path.Combine(data, "maengel.json"), Newtonsoft.Json.JsonConvert.SerializeObject(FMBauDoku.SelectMaengel(ds, Nothing, False)))
            IO.File.WriteAllText(IO.Path.Combine(data, "maengelPosition.json"), Newtonsoft.Json.JsonConvert.SerializeObject(ds.DataSet.Tables("BAUDOK_MANGEL_POS")))
        End Sub

        ''' <summary>Makes defect positions set in 360° photos usable as plan points; the in-memory rows already hold plan coordinates.</summary>
        Public Shared Sub Maengel360ToPlanPunkte(dokuInfo As Doku360Info, positions As DataTable)
        End Sub
    End Class

    ''' <summary>Reads what Export360 wrote.</summary>
    Public Class Dokumentation360
        Public Shared Function FolderPlan(doku360Path As String) As String
            Return IO.Path.Combine(doku360Path, "plan")
        End Function

        Public Shared Function ReaDoku360InfoJson(path As String) As Doku360Info
            Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of Doku360Info)(IO.File.ReadAllText(path))
        End Function

        Public Shared Function ReadMaengelJson(path As String) As DataTable
            Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(IO.File.ReadAllText(path))
        End Function

        Public Shared Function ReadMaengelPosJson(path As String) As DataTable
            Return ReadMaengelJson(path)
        End Function

        Public Class PlanViewInfo
            Public Property viewInfo As ViewInfo
        End Class

        Public Shared Function ReadPlanViewInfo(path As String) As PlanViewInfo
            Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of PlanViewInfo)(IO.File.ReadAllText(path))
        End Function

        ''' <summary>Sets the documentation's cameras to the 360° cameras of its plan, when none are chosen.</summary>
        Public Shared Sub GetDokuCams(info As Doku360Info)
            If info.Cams Is Nothing Then info.Cams = Base.GetAllPlan360Cams(info).Select(Function(c) c.RKVId).ToList
        End Sub
    End Class

    ''' <summary>Finds rooms and cameras on the current plan; rooms are polylines of the room floor trade.</summary>
    Public Class Base
        Public Shared Function GetAllPlan360Cams(info As Doku360Info) As List(Of TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase)
            Return XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.Cast(Of TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase).Where(Function(o) TORTERIO.BLL.Baudoku.Base.Check360KameraBlockName(o.BlockName)).ToList
        End Function

        Public Shared Function GetRoomsFromCurrentPlan(info As Doku360Info) As Dictionary(Of String, TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.TORTERIOGraphNode)
            Return TORTERIO.BLL.Common.ObjectKeyProvider.Rooms.Where(Function(r) TypeOf r.AttachedObjects Is TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.TORTERIOGraphNode).
                GroupBy(Function(r) r.RKVId).ToDictionary(Function(g) g.Key, Function(g) CType(g.First.AttachedObjects, TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.TORTERIOGraphNode))
        End Function

        ''' <summary>The polyline of the trade whose area holds the point.</summary>
        Public Shared Function GetPolyFromGewerk(point As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, doc As TORTERIO.TORTERIO2DEngine.TORTERIODocuments.ISHGDocument, gewerk As TORTERIO.BLL.Common.ObjectKeyProvider.GewerkIds) As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine
            Return doc.GraphObjects.OfType(Of TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPolyLine).FirstOrDefault(
                Function(p) p.GewerkID = gewerk AndAlso p.Points?.Length > 2 AndAlso TORTERIO.TORTERIO2DEngine.Math.Math.IntersectionAreaWithArea({point}, p.Points).Count > 0)
        End Function

        Public Shared Function GetRoomRkvIdByPoint(info As Doku360Info, point As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, doc As XMLDocument.XMLDoc, ParamArray options As Boolean()) As String
            Return GetRkvIdByPoint(info, point, doc).Item1
        End Function

        ''' <summary>The RKV id and type (its trade) of the room holding the point; both Nothing outside every room.</summary>
        Public Shared Function GetRkvIdByPoint(info As Doku360Info, point As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, doc As XMLDocument.XMLDoc, ParamArray options As Boolean()) As Tuple(Of String, Integer?)
            Dim room = GetPolyFromGewerk(point, If(doc, XMLDocument.XMLDoc.CurrentXMLDoc).GraphDoc, TORTERIO.BLL.Common.ObjectKeyProvider.GewerkIds.Raumboden)
            Return Tuple.Create(room?.RKVId, room?.GewerkID)
        End Function

        Public Shared Function ZuRaumIdFromElement(info As Doku360Info, element As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase, ParamArray options As Boolean()) As String
            Return GetRoomRkvIdByPoint(info, element, Nothing)
        End Function
    End Class
End Namespace

Namespace DOX.Framework.Core
    Public Class FixedGUIDs
        Public Shared ReadOnly BAUDOK_AppSpaceUid As New Guid("5b0c1d2e-0000-4000-8000-000000000001")
    End Class

    ''' <summary>An application space (a view of the element catalogue).</summary>
    Public Class ApplicationSpace
    End Class

    Public Class DataElement
        Public Property GUID As String
        Public Property Name As String
        Public Property TypeId As Guid
    End Class

    ''' <summary>The key of a catalogue element.</summary>
    Public Class HID
        Private ReadOnly m_Value As String

        Public Sub New(value As String)
            m_Value = value
        End Sub

        Public Overrides Function ToString() As String
            Return m_Value
        End Function
    End Class

    Public Class DataElements
        Public Shared Function SelectElement(ds As TORTERIODataSource, key As Object, appSpace As String) As DataElement
            Dim r = ds.Rows("DOX_ELEMENT", "GUID", key.ToString).FirstOrDefault
            Return If(r Is Nothing, Nothing, New DataElement With {.GUID = r("GUID").ToString, .Name = r("NAME").ToString, .TypeId = CType(r("TYPE_ID"), Guid)})
        End Function
    End Class

    Public Class DataElementPosition
        ''' <summary>The markup symbol assigned to an element type for the representation; Nothing when none is.</summary>
        Public Shared Function SelectAssignedMarkupSymbolName(ds As TORTERIODataSource, typeId As Guid, representation As Integer) As String
            Return ds.Rows("DOX_SYMBOL", "TYPE_ID", typeId, "REPRESENTATION", representation).FirstOrDefault?("SYMBOL_NAME").ToString
        End Function
        ''' <summary>The element's positions on the plan of the given xml path.</summary>
        Public Shared Function SelectPosition(ds As TORTERIODataSource, xmlPath As String, elementUid As Guid, representation As Integer) As DataTable
            Dim dwf = FMBauDoku.MangelPosition.DwfFileNameFromPath(xmlPath)
            Return ds.ToTable("DOX_POSITION", ds.Rows("DOX_POSITION", "ELEMENT_UID", elementUid, "DWF_NAME", dwf))
        End Function
    End Class
End Namespace

Namespace DOX.Framework.Core.DataSettings
    Public Class SpecialFunctions
        ''' <summary>The user's symbol representation in an application space; 0 when none is set.</summary>
        Public Shared Function GetSymbRepresentation(ds As TORTERIODataSource, appSpaceUid As Guid, userId As Integer) As Integer
            Dim r = ds.Rows("DOX_SYMB_REPRESENTATION", "APPSPACE_UID", appSpaceUid, "USER_ID", userId).FirstOrDefault
            Return If(r Is Nothing, 0, CInt(r("REPRESENTATION")))
        End Function
    End Class
End Namespace

Namespace DOX.Framework.Core.Events
    Public Class Command
        Public Property Name As String
    End Class

    Public Class CommandExecutedEventArgs
        Inherits EventArgs
        Public Property Command As Command
        Public Property Param As Object
    End Class

    Public Class SingleEntryCommandParameter
        Public Property GUID As String
    End Class
End Namespace

Namespace TORTERIO
    Public Class SessionValueChangedEventArgs
        Inherits EventArgs
        Public Property Source As Object
        Public Property Key As String
        Public Property NewValue As Object
    End Class

    ''' <summary>Values shared by the host's parts for the session, with a change event.</summary>
    Public Class SessionService
        Private Shared ReadOnly m_Values As New Dictionary(Of String, Object)
        Public Shared Event SessionValueChanged As EventHandler(Of SessionValueChangedEventArgs)

        Public Shared Function [Get](key As String) As Object
            Return If(m_Values.ContainsKey(key), m_Values(key), Nothing)
        End Function

        Public Shared Sub [Set](key As String, value As Object)
            [Set](Nothing, key, value)
        End Sub

        ''' <summary>Stores the value and tells the listeners, naming the source that set it.</summary>
        Public Shared Sub [Set](source As Object, key As String, value As Object)
            m_Values(key) = value
            RaiseEvent SessionValueChanged(source, New SessionValueChangedEventArgs With {.Source = source, .Key = key, .NewValue = value})
        End Sub
    End Class
End Namespace

Namespace TORTERIO_ThetaConnector
    ''' <summary>A 360° camera; answers with photos it draws itself, over no network.</summary>
    Public Class Camera360
        Public Shared Function TakePhoto(ip As String, user As String, password As String) As Task(Of String)
            Return Task.FromResult("R" & Date.Now.ToString("yyyyMMddHHmmss") & ".JPG")
        End Function

        ''' <summary>A 2:1 panorama: sky over ground, with the file name written on it.</summary>
        Public Shared Function DownloadPhoto(ip As String, user As String, password As String, fileName As String) As Task(Of IO.MemoryStream)
            Dim ms As New IO.MemoryStream
            Using bmp As New Bitmap(512, 256), g = Graphics.FromImage(bmp)
                g.Clear(Color.SkyBlue)
                g.FillRectangle(Brushes.DarkGreen, 0, 128, 512, 128)
                g.DrawString(fileName, SystemFonts.DefaultFont, Brushes.White, 4, 4)
                bmp.Save(ms, Imaging.ImageFormat.Jpeg)
            End Using
            Return Task.FromResult(ms)
        End Function
    End Class
End Namespace

Namespace TORTERIO.QRCode
    Public Class QRCode
        Public Enum BorderSize
            None
            Medium
        End Enum

        ''' <summary>The QR code of the text; size is pixels per module (-1: 10), a border adds the quiet zone.</summary>
        Public Shared Function GetQRCode(text As String, size As Integer, border As BorderSize) As Bitmap
            Using gen As New QRCoder.QRCodeGenerator, data = gen.CreateQrCode(text, QRCoder.QRCodeGenerator.ECCLevel.M), code As New QRCoder.QRCode(data)
                Return code.GetGraphic(If(size > 0, size, 10), Color.Black, Color.White, border <> BorderSize.None)
            End Using
        End Function
    End Class
End Namespace

Namespace DOX.[Module].Common
    ''' <summary>The DOX module's plan-reference view and its view model; the plug-in names them only as the source of log entries.</summary>
    Public Class DrawingRef
    End Class

    Public Class DrawingRefViewModel
    End Class
End Namespace
