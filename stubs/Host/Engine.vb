' Stands in for the host's 2D graph engine: points, keyed lists, the graph document with its graph
' objects, layers, grip points and block definitions, script icons with their handlers, and the 2D math.
' Model units map to screen pixels by the document's Zoom; there is no CAD renderer.
Namespace TORTERIO.TORTERIOGeometrics
    Public Class TORTERIOPoint
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
        ''' <summary>Degrees for blocks and icons.</summary>
        Public Property Rotation As Double

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double, Optional z As Double = 0)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared Function FromPointF(p As PointF) As TORTERIOPoint
            Return New TORTERIOPoint(p.X, p.Y)
        End Function
    End Class

    Public Class ISHRectangle
        Public Property Left As Double
        Public Property Bottom As Double
        Public Property Right As Double
        Public Property Top As Double

        Public Sub New(left As Double, bottom As Double, width As Double, height As Double)
            Me.Left = left : Me.Bottom = bottom : Right = left + width : Top = bottom + height
        End Sub

        Public Function ToPointArray() As TORTERIOPoint()
            Return {New TORTERIOPoint(Left, Bottom), New TORTERIOPoint(Right, Bottom), New TORTERIOPoint(Right, Top), New TORTERIOPoint(Left, Top)}
        End Function
    End Class
End Namespace

Namespace TORTERIO.TORTERIOCollections
    ''' <summary>A list whose items also have a key: an Integer reads by position, a String by key (Nothing when missing).</summary>
    Public Class TORTERIOHashArrayList
        Inherits ArrayList
        Private ReadOnly m_Keys As New List(Of String)

        Default Public Overloads ReadOnly Property Item(key As String) As Object
            Get
                Dim i = m_Keys.IndexOf(key)
                Return If(i < 0, Nothing, MyBase.Item(i))
            End Get
        End Property

        Public Overloads Sub Add(item As Object, key As String)
            MyBase.Add(item) : m_Keys.Add(key)
        End Sub

        Public Function ContainsKey(key As String) As Boolean
            Return m_Keys.Contains(key)
        End Function

        Public Overloads Sub Remove(key As String)
            Dim i = m_Keys.IndexOf(key)
            If i >= 0 Then RemoveAt(i) : m_Keys.RemoveAt(i)
        End Sub

        Public Overrides Sub Clear()
            MyBase.Clear() : m_Keys.Clear()
        End Sub
    End Class
End Namespace

Namespace TORTERIO.TORTERIO2DEngine
    ''' <summary>Something whose change notifications (AE) can be held back while it is changed in bulk.</summary>
    Public MustInherit Class AESuspendable
        Private m_Suspended As Integer

        Public ReadOnly Property IsAESuspended As Boolean
            Get
                Return m_Suspended > 0
            End Get
        End Property

        Public Sub SuspendAE()
            m_Suspended += 1
        End Sub

        Public Sub ResumeAE()
            If m_Suspended > 0 Then m_Suspended -= 1
        End Sub
    End Class

    Public Enum ViewModes
        Normal
    End Enum

    Public Enum GraphObjectType
        Point
        PolyLine
        TORTERIOScriptIcon = 12
        iaotBlock
    End Enum
End Namespace

Namespace TORTERIO.TORTERIO2DEngine.Math
    Public Class Math
        Public Shared Function RadToDegree(rad As Double) As Double
            Return rad * 180 / System.Math.PI
        End Function

        Public Shared Function DegreeToRad(degree As Double) As Double
            Return degree * System.Math.PI / 180
        End Function

        ''' <summary>The angle (radians) of the line from p1 to p2 against the x axis.</summary>
        Public Shared Function AngleFromXAxis(p1 As TORTERIOGeometrics.TORTERIOPoint, p2 As TORTERIOGeometrics.TORTERIOPoint) As Double
            Return System.Math.Atan2(p2.Y - p1.Y, p2.X - p1.X)
        End Function

        Public Shared Function GetDist2d(p1 As TORTERIOGeometrics.TORTERIOPoint, p2 As TORTERIOGeometrics.TORTERIOPoint) As Double
            Return System.Math.Sqrt((p2.X - p1.X) ^ 2 + (p2.Y - p1.Y) ^ 2)
        End Function

        ''' <summary>The point p turned about center by rad.</summary>
        Public Shared Function RotateVector(center As TORTERIOGeometrics.TORTERIOPoint, p As TORTERIOGeometrics.TORTERIOPoint, rad As Double) As TORTERIOGeometrics.TORTERIOPoint
            Dim dx = p.X - center.X, dy = p.Y - center.Y
            Return New TORTERIOGeometrics.TORTERIOPoint(center.X + dx * System.Math.Cos(rad) - dy * System.Math.Sin(rad), center.Y + dx * System.Math.Sin(rad) + dy * System.Math.Cos(rad), p.Z)
        End Function

        ''' <summary>Corners of each area inside the other, and the crossings of their edges; empty when they do not meet.</summary>
        Public Shared Function IntersectionAreaWithArea(area1 As TORTERIOGeometrics.TORTERIOPoint(), area2 As TORTERIOGeometrics.TORTERIOPoint()) As List(Of TORTERIOGeometrics.TORTERIOPoint)
            Dim result = area1.Where(Function(p) InArea(p, area2)).Concat(area2.Where(Function(p) InArea(p, area1))).ToList
            For i = 0 To area1.Length - 1
                For j = 0 To area2.Length - 1
                    Dim p = Crossing(area1(i), area1((i + 1) Mod area1.Length), area2(j), area2((j + 1) Mod area2.Length))
                    If p IsNot Nothing Then result.Add(p)
                Next
            Next
            Return result
        End Function

        Private Shared Function InArea(p As TORTERIOGeometrics.TORTERIOPoint, area As TORTERIOGeometrics.TORTERIOPoint()) As Boolean
            Dim inside = False
            Dim j = area.Length - 1
            For i = 0 To area.Length - 1
                If (area(i).Y > p.Y) <> (area(j).Y > p.Y) AndAlso
                   p.X < (area(j).X - area(i).X) * (p.Y - area(i).Y) / (area(j).Y - area(i).Y) + area(i).X Then inside = Not inside
                j = i
            Next
            Return inside
        End Function

        Private Shared Function Crossing(p1 As TORTERIOGeometrics.TORTERIOPoint, p2 As TORTERIOGeometrics.TORTERIOPoint, q1 As TORTERIOGeometrics.TORTERIOPoint, q2 As TORTERIOGeometrics.TORTERIOPoint) As TORTERIOGeometrics.TORTERIOPoint
            Dim d = (p2.X - p1.X) * (q2.Y - q1.Y) - (p2.Y - p1.Y) * (q2.X - q1.X)
            If d = 0 Then Return Nothing
            Dim t = ((q1.X - p1.X) * (q2.Y - q1.Y) - (q1.Y - p1.Y) * (q2.X - q1.X)) / d
            Dim u = ((q1.X - p1.X) * (p2.Y - p1.Y) - (q1.Y - p1.Y) * (p2.X - p1.X)) / d
            If t < 0 OrElse t > 1 OrElse u < 0 OrElse u > 1 Then Return Nothing
            Return New TORTERIOGeometrics.TORTERIOPoint(p1.X + t * (p2.X - p1.X), p1.Y + t * (p2.Y - p1.Y))
        End Function
    End Class
End Namespace

Namespace TORTERIO.TORTERIO2DEngine.TORTERIOLayers
    Public Class ISHLayer
        Public Property Name As String
        Public Property InheritFromParent As Boolean = True
        Public Property PrintAble As Boolean
        Public Property DrawOrder As Integer
        Public Property IsVirtual As Boolean
    End Class

    Public Class ISHLayerManager
        Private ReadOnly m_Layers As New Dictionary(Of String, ISHLayer)

        Public Function GetLayer(name As String) As ISHLayer
            Return If(m_Layers.ContainsKey(name), m_Layers(name), Nothing)
        End Function

        Public Sub AddLayer(name As String, parent As String)
            m_Layers(name) = New ISHLayer With {.Name = name}
        End Sub
    End Class
End Namespace

Namespace TORTERIO.TORTERIO2DEngine.TORTERIODocuments
    ''' <summary>The plan's graph document: screen point = model point * Zoom.</summary>
    Public Class ISHGDocument
        Inherits AESuspendable
        Public Enum DrawCommands
            Abort
            Commit
            PointId
            Delete
            Move
            GripPointMove
        End Enum

        Public Delegate Sub CommandCommitAbort(sender As Object, e As CommandCommitAbortEventArgs)
        Public Delegate Sub ExternalDrawObjects(sender As Object, e As ExternalDrawObjectsEventArgs)
        Public Delegate Sub MouseActionHandler(sender As Object, e As EngineMouseEventArgs)

        Private ReadOnly m_CommandHandlers As New Dictionary(Of String, CommandCommitAbort)
        Private ReadOnly m_ExternalDraws As New SortedList(Of String, ExternalDrawObjects)
        ''' <summary>Handlers told of mouse actions on the plan.</summary>
        Public ReadOnly Property MouseHandlers As New List(Of MouseActionHandler)
        Public Property GraphEditmode As Boolean

        Public ReadOnly Property GraphObjects As New TORTERIOCollections.TORTERIOHashArrayList
        Public ReadOnly Property SelectedObjects As New TORTERIOCollections.TORTERIOHashArrayList
        Public ReadOnly Property GripPoints As New TORTERIOCollections.TORTERIOHashArrayList
        Public ReadOnly Property GeomGroupDefinitions As New TORTERIOCollections.TORTERIOHashArrayList
        Public ReadOnly Property LayerManager As New TORTERIOLayers.ISHLayerManager
        ''' <summary>Turn of the plan in radians.</summary>
        Public Property Rotation As Double
        Public Property Zoom As Double = 40
        Public Property CMDActive As Boolean
        Public Property DropNotifySubscribers As Boolean

        Public Function AddScriptIcon(name As String, point As TORTERIOGeometrics.TORTERIOPoint, Optional scriptName As String = Nothing) As TORTERIOGraphObjects.ISHGScriptIcon
            Dim icon As New TORTERIOGraphObjects.ISHGScriptIcon With {.Name = name, .X = point.X, .Y = point.Y, .Z = point.Z, .Document = Me}
            If scriptName IsNot Nothing Then icon.ScriptName = scriptName
            GraphObjects.Add(icon, name)
            Return icon
        End Function

        Public Function TransformPoint(p As TORTERIOGeometrics.TORTERIOPoint) As PointF
            Return New PointF(CSng(p.X * Zoom), CSng(p.Y * Zoom))
        End Function

        ''' <summary>Model distance to screen pixels.</summary>
        Public Function TransformDist2d(dist As Double) As Double
            Return dist * Zoom
        End Function

        ''' <summary>Screen vector from p1 to p2 in model units.</summary>
        Public Function TransformDist2d(p1 As Point, p2 As Point) As TORTERIOGeometrics.TORTERIOPoint
            Return New TORTERIOGeometrics.TORTERIOPoint((p2.X - p1.X) / Zoom, (p2.Y - p1.Y) / Zoom)
        End Function

        ''' <summary>Ends the running command with cmd (Delete removes the selected objects from the plan) and tells the command handlers.</summary>
        Public Sub ExcecuteCmd(cmd As DrawCommands)
            CMDActive = False
            If cmd = DrawCommands.Delete Then
                For Each o As TORTERIOGraphObjects.ISHGBase In SelectedObjects
                    RemoveGraphObject(o)
                Next
            End If
            For Each h In m_CommandHandlers.Values.ToList
                h(Me, New CommandCommitAbortEventArgs With {.CommandText = cmd, .RealCommandText = cmd})
            Next
        End Sub

        Public Function ExistEventHandler(key As String) As Boolean
            Return m_CommandHandlers.ContainsKey(key)
        End Function

        Public Sub AddEventHandler(key As String, handler As CommandCommitAbort)
            m_CommandHandlers(key) = handler
        End Sub

        ''' <summary>Registers a mouse handler once; the same method of the same object again is ignored.</summary>
        Public Sub AddEventHandler(handler As MouseActionHandler)
            If Not MouseHandlers.Contains(handler) Then MouseHandlers.Add(handler)
        End Sub

        ''' <summary>Registers a drawing delegate by name; the order places it among the others.</summary>
        Public Sub SetExternalDrawObjectsDelegate(name As String, handler As ExternalDrawObjects, order As Integer)
            m_ExternalDraws(order.ToString("000") & name) = handler
        End Sub

        Public Function AddPolyLine(name As String, points As TORTERIOGeometrics.TORTERIOPoint()) As TORTERIOGraphObjects.ISHGPolyLine
            Dim line As New TORTERIOGraphObjects.ISHGPolyLine With {.Name = name, .Points = points, .Document = Me}
            GraphObjects.Add(line, name)
            Return line
        End Function

        Public Sub RemoveGraphObject(obj As TORTERIOGraphObjects.ISHGBase)
            GraphObjects.Remove(obj.Name)
        End Sub

        Public Sub DeselectObjects()
            For Each o As TORTERIOGraphObjects.ISHGBase In SelectedObjects
                o.Selected = False
            Next
            SelectedObjects.Clear() : GripPoints.Clear()
        End Sub

        Public Sub BeginSelectTransaction()
            SuspendAE()
        End Sub

        Public Sub EndSelectTransaction()
            ResumeAE()
            NotifySelectionChangedSubscribers()
        End Sub

        Public Function RotatePoint(center As TORTERIOGeometrics.TORTERIOPoint, p As TORTERIOGeometrics.TORTERIOPoint, rad As Double) As TORTERIOGeometrics.TORTERIOPoint
            Return Math.Math.RotateVector(center, p, rad)
        End Function

        ''' <summary>Screen point to model point.</summary>
        Public Function TransformPointCAD(p As PointF) As TORTERIOGeometrics.TORTERIOPoint
            Return New TORTERIOGeometrics.TORTERIOPoint(p.X / Zoom, p.Y / Zoom)
        End Function

        ''' <summary>Screen point to model point of the plan turned by Rotation.</summary>
        Public Function TransformPointCAD_WithRotation(p As PointF) As TORTERIOGeometrics.TORTERIOPoint
            Return Math.Math.RotateVector(New TORTERIOGeometrics.TORTERIOPoint, TransformPointCAD(p), -Rotation)
        End Function

        ''' <summary>Tells the plan's views of a change; the stand-in has none.</summary>
        Public Sub NotifySubscribers(sender As Object, e As EventArgs)
        End Sub

        Public Sub NotifySelectionChangedSubscribers()
        End Sub
    End Class
End Namespace

Namespace TORTERIO.TORTERIO2DEngine.TORTERIODocuments
    ''' <summary>A draw command that ended: the command, the command it ended with, and its object (a point ...).</summary>
    Public Class CommandCommitAbortEventArgs
        Inherits EventArgs
        Public Property CommandText As ISHGDocument.DrawCommands
        Public Property RealCommandText As ISHGDocument.DrawCommands
        Public Property CommandObj As Object
    End Class

    ''' <summary>Lets a plug-in draw onto the plan after the host has drawn it.</summary>
    Public Class ExternalDrawObjectsEventArgs
        Inherits EventArgs
        Public Property Graphics As Graphics
    End Class

    ''' <summary>A mouse action on the plan, at a screen point.</summary>
    Public Class EngineMouseEventArgs
        Inherits EventArgs
        Public Enum MouseAction
            Click
            MouseDown
            MouseUp
            MouseMove
        End Enum

        Public Property Action As MouseAction
        Public Property Button As Windows.Forms.MouseButtons
        Public Property X As Integer
        Public Property Y As Integer
    End Class
End Namespace

Namespace TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
    ''' <summary>A graph object; its base point is the point it inherits.</summary>
    Public Class ISHGBase
        Inherits TORTERIOGeometrics.TORTERIOPoint
        Public Property Name As String
        Public Property Document As TORTERIODocuments.ISHGDocument
        Public Property Tag As Object
        Public Property HID As String
        Public Property IsReadonly As Boolean
        Public Property AcadHandle As String
        Public Property MarkupElementId As String = String.Empty
        Public Property LayerName As String
        Public Property AttachedObjects As Object
        Public Property FixedScreen As Boolean
        Public Property GewerkID As Integer
        Public Property RKVId As String
        Public Property BlockName As String
        Public Property ScaleX As Double = 1
        Public Property ScaleY As Double = 1
        Public Property Color As Color = Color.Black
        Public Property ShowGripPoints As Boolean
        Public Property Selected As Boolean
        Private m_RotationStart As Double?

        Public Overridable ReadOnly Property GraphObjectType As GraphObjectType
            Get
                Return GraphObjectType.Point
            End Get
        End Property

        Public ReadOnly Property ScreenPoint As PointF
            Get
                Return Document.TransformPoint(Me)
            End Get
        End Property

        Public Function GetKey() As String
            Return Name
        End Function

        Public Overridable Sub SelectMe(Optional multiSelect As Boolean = False)
            Add2SelectedObject(Me, True, multiSelect)
            SetSelection(True)
        End Sub

        Public Overridable Sub DeselectMe()
            SetSelection(False)
            RemoveSelectedObject(Me, True)
        End Sub

        Public Sub SetSelection(value As Boolean)
            Selected = value
        End Sub

        Public Sub SetGripPointVisible(value As Boolean)
            ShowGripPoints = value
        End Sub

        Public Sub Add2SelectedObject(obj As ISHGBase, notify As Boolean, multiSelect As Boolean)
            If Not multiSelect Then Document.SelectedObjects.Clear()
            If Not Document.SelectedObjects.ContainsKey(obj.Name) Then Document.SelectedObjects.Add(obj, obj.Name)
        End Sub

        Public Sub RemoveSelectedObject(obj As ISHGBase, notify As Boolean)
            Document.SelectedObjects.Remove(obj.Name)
        End Sub

        Public Overridable Sub Draw(g As Graphics)
        End Sub

        Public Overridable Sub DrawSelectionBorder(g As Graphics)
        End Sub

        ''' <summary>Model bounds.</summary>
        Public Overridable Function GetBounds() As RectangleF
            Return New RectangleF(CSng(X), CSng(Y), 0, 0)
        End Function

        ''' <summary>Takes a screen point.</summary>
        Public Overridable Function PointInObject(point As TORTERIOGeometrics.TORTERIOPoint) As Boolean
            Return False
        End Function

        Public Overridable Sub RotateDelta(radDegree As Double)
            If Not m_RotationStart.HasValue Then m_RotationStart = Rotation
            Rotation += Math.Math.RadToDegree(radDegree)
        End Sub

        Public Overridable Sub RotateEnd(abort As Boolean)
            If abort AndAlso m_RotationStart.HasValue Then Rotation = m_RotationStart.Value
            m_RotationStart = Nothing
        End Sub
    End Class

    ''' <summary>An icon drawn, hit-tested and turned by the script handler named by ScriptName.</summary>
    Public Class ISHGScriptIcon
        Inherits ISHGBase
        Private m_ScriptName As String

        Public Property ScriptName As String
            Get
                Return m_ScriptName
            End Get
            Set(value As String)
                m_ScriptName = value
                ScriptHandler = ISHGScriptIconManager.GetHandler(value)
            End Set
        End Property

        Public Property ScriptHandler As ISHGScriptIconHandlerBase

        Public Overrides ReadOnly Property GraphObjectType As GraphObjectType
            Get
                Return GraphObjectType.TORTERIOScriptIcon
            End Get
        End Property

        Public Overrides Sub Draw(g As Graphics)
            ScriptHandler?.Draw(g, Me)
        End Sub

        Public Overrides Function GetBounds() As RectangleF
            Return If(ScriptHandler Is Nothing, MyBase.GetBounds, ScriptHandler.GetBounds(Me))
        End Function

        Public Overrides Function PointInObject(point As TORTERIOGeometrics.TORTERIOPoint) As Boolean
            Return ScriptHandler IsNot Nothing AndAlso ScriptHandler.PointInObject(point, Me)
        End Function

        Public Overrides Sub SelectMe(Optional multiSelect As Boolean = False)
            ScriptHandler?.SelectMe(Me, multiSelect)
        End Sub

        Public Overrides Sub DeselectMe()
            ScriptHandler?.DeselectMe(Me)
        End Sub

        Public Overrides Sub RotateDelta(radDegree As Double)
            ScriptHandler?.RotateDelta(Me, radDegree)
        End Sub

        Public Overrides Sub RotateEnd(abort As Boolean)
            ScriptHandler?.RotateEnd(Me, abort)
        End Sub
    End Class

    Public MustInherit Class ISHGScriptIconHandlerBase
        Public ReadOnly Property Name As String
        Public ReadOnly Property Description As String

        Protected Sub New(name As String, description As String)
            Me.Name = name : Me.Description = description
        End Sub

        Public MustOverride Sub Draw(g As Graphics, icon As ISHGScriptIcon)
        Public MustOverride Function AreaIntersects(area As TORTERIOGeometrics.TORTERIOPoint(), icon As ISHGScriptIcon) As Boolean
        Public MustOverride Sub SelectMe(icon As ISHGScriptIcon, Optional MultiSelect As Boolean = False)
        Public MustOverride Sub DeselectMe(icon As ISHGScriptIcon)
        Public MustOverride Function GetBounds(icon As ISHGScriptIcon) As RectangleF
        Public MustOverride Sub MoveGripPoint(GripPoint As ISHGGripPoint, Point As TORTERIOGeometrics.TORTERIOPoint, icon As ISHGScriptIcon)
        Public MustOverride Sub MoveGripPointEnd(GripPoint As ISHGGripPoint, Point As TORTERIOGeometrics.TORTERIOPoint, icon As ISHGScriptIcon)
        Public MustOverride Function PointInObject(Point As TORTERIOGeometrics.TORTERIOPoint, icon As ISHGScriptIcon) As Boolean
        Public MustOverride Function PointOnObject(Point As TORTERIOGeometrics.TORTERIOPoint, icon As ISHGScriptIcon) As Integer
        Public MustOverride Sub PopulateSnapPoint(Point As TORTERIOGeometrics.TORTERIOPoint, icon As ISHGScriptIcon)

        Public Overridable Sub RotateDelta(icon As ISHGScriptIcon, radDegree As Double)
        End Sub

        Public Overridable Sub RotateEnd(icon As ISHGScriptIcon, abort As Boolean)
        End Sub
    End Class

    Public Class ISHGScriptIconManager
        Private Shared ReadOnly m_Handlers As New Dictionary(Of String, ISHGScriptIconHandlerBase)

        Public Shared Sub RegisterHandler(handler As ISHGScriptIconHandlerBase)
            m_Handlers(handler.Name) = handler
        End Sub

        Public Shared Function GetHandler(name As String) As ISHGScriptIconHandlerBase
            Return If(name IsNot Nothing AndAlso m_Handlers.ContainsKey(name), m_Handlers(name), Nothing)
        End Function
    End Class

    Public Class ISHGGripPoint
        Inherits ISHGBase
        Public ReadOnly Property Index As Integer
        ''' <summary>The point the grip moves.</summary>
        Public ReadOnly Property AttachedPoint As TORTERIOGeometrics.TORTERIOPoint
        ''' <summary>Called with the new point while the grip is dragged.</summary>
        Public Property MoveHandler As Action(Of TORTERIOGeometrics.TORTERIOPoint)

        Public Sub New(point As TORTERIOGeometrics.TORTERIOPoint, document As TORTERIODocuments.ISHGDocument, index As Integer, owner As ISHGBase, isReadonly As Boolean)
            X = point.X : Y = point.Y : Z = point.Z
            Me.Document = document : Me.Index = index : AttachedPoint = owner : Me.IsReadonly = isReadonly
        End Sub

        ''' <summary>A grip on the given point itself.</summary>
        Public Sub New(point As TORTERIOGeometrics.TORTERIOPoint, document As TORTERIODocuments.ISHGDocument, isReadonly As Boolean)
            Me.New(point, document, -1, Nothing, isReadonly)
            AttachedPoint = point
        End Sub
    End Class

    Public Class ISHGAttribute
        Public Property Name As String
        Public Property Value As String

        Public Function Copy() As ISHGAttribute
            Return CType(MemberwiseClone(), ISHGAttribute)
        End Function
    End Class

    ''' <summary>A block definition: its extent in model units around the insertion point.</summary>
    Public Class ISHGGroupDefinition
        Public Property Name As String
        Public Property Extent As RectangleF
    End Class

    ''' <summary>A placed block: drawn as the outline of its definition's extent, scaled and turned.</summary>
    Public Class ISHGGroupInstance
        Inherits ISHGBase
        Public ReadOnly Property Attributes As New List(Of ISHGAttribute)

        Public Sub New(name As String, blockName As String, point As TORTERIOGeometrics.TORTERIOPoint)
            Me.Name = name : Me.BlockName = blockName : X = point.X : Y = point.Y : Z = point.Z
        End Sub

        Public Overrides ReadOnly Property GraphObjectType As GraphObjectType
            Get
                Return GraphObjectType.iaotBlock
            End Get
        End Property

        Private Function Corners() As TORTERIOGeometrics.TORTERIOPoint()
            Dim def = TryCast(Document?.GeomGroupDefinitions(BlockName), ISHGGroupDefinition)
            Dim r = If(def Is Nothing, RectangleF.Empty, def.Extent)
            Dim a = Rotation * System.Math.PI / 180
            Return {New PointF(r.Left, r.Top), New PointF(r.Right, r.Top), New PointF(r.Right, r.Bottom), New PointF(r.Left, r.Bottom)}.
                Select(Function(c) New TORTERIOGeometrics.TORTERIOPoint(X + c.X * ScaleX * System.Math.Cos(a) - c.Y * ScaleY * System.Math.Sin(a),
                                                                      Y + c.X * ScaleX * System.Math.Sin(a) + c.Y * ScaleY * System.Math.Cos(a))).ToArray
        End Function

        ''' <summary>Shows a grip on the insertion point.</summary>
        Public Sub DrawGripPoints()
            If Not Document.GripPoints.ContainsKey(Name & "GRP_0") Then Document.GripPoints.Add(New ISHGGripPoint(Me, Document, 0, Me, IsReadonly), Name & "GRP_0")
        End Sub

        Public Overrides Sub Draw(g As Graphics)
            g.DrawPolygon(New Pen(Color), Corners.Select(Function(c) Document.TransformPoint(c)).ToArray)
        End Sub

        Public Overrides Sub DrawSelectionBorder(g As Graphics)
            g.DrawPolygon(New Pen(Color.Red, 2), Corners.Select(Function(c) Document.TransformPoint(c)).ToArray)
        End Sub

        Public Overrides Function GetBounds() As RectangleF
            Dim c = Corners()
            Dim x0 = c.Min(Function(p) p.X), y0 = c.Min(Function(p) p.Y)
            Return New RectangleF(CSng(x0), CSng(y0), CSng(c.Max(Function(p) p.X) - x0), CSng(c.Max(Function(p) p.Y) - y0))
        End Function

        Public Overrides Function PointInObject(point As TORTERIOGeometrics.TORTERIOPoint) As Boolean
            Dim b = GetBounds()
            Dim topLeft = Document.TransformPoint(TORTERIOGeometrics.TORTERIOPoint.FromPointF(b.Location))
            Return New RectangleF(topLeft, New SizeF(CSng(Document.TransformDist2d(b.Width)), CSng(Document.TransformDist2d(b.Height)))).Contains(CSng(point.X), CSng(point.Y))
        End Function
    End Class

    ''' <summary>A line through points.</summary>
    Public Class ISHGPolyLine
        Inherits ISHGBase
        Public Property Points As TORTERIOGeometrics.TORTERIOPoint()
        Public Property Filled As Boolean
        ''' <summary>Show measures: the lengths of the segments and the whole length.</summary>
        Public Property M_Show As Boolean
        Public Property M_SingleLengths As Boolean
        Public Property M_GesLength As Boolean

        Public Overrides ReadOnly Property GraphObjectType As GraphObjectType
            Get
                Return GraphObjectType.PolyLine
            End Get
        End Property
    End Class

    ''' <summary>The data node attached to a graph object: its theme and field values.</summary>
    Public Class TORTERIOGraphNode
        Public Property GElement As ISHGBase
        Public Property ThemeStr As String
        Public ReadOnly Property ThemeFieldValues As New TORTERIOTypeDescriptor

        Public Function GetThemeFieldValue(name As String) As Object
            Return If(ThemeFieldValues.ContainsKey(name), ThemeFieldValues(name), Nothing)
        End Function
    End Class

    ''' <summary>Field values by name; a missing field reads as Nothing.</summary>
    Public Class TORTERIOTypeDescriptor
        Inherits Dictionary(Of String, Object)

        Default Public Shadows Property Item(key As String) As Object
            Get
                Return If(ContainsKey(key), MyBase.Item(key), Nothing)
            End Get
            Set(value As Object)
                MyBase.Item(key) = value
            End Set
        End Property
    End Class
End Namespace

Namespace TORTERIO.TORTERIO2DEngine.Win32
    ''' <summary>The Windows GDI call the engine uses to free bitmap handles.</summary>
    Public Class GDI
        <Runtime.InteropServices.DllImport("gdi32.dll")>
        Public Shared Function DeleteObject(hObject As IntPtr) As Boolean
        End Function
    End Class
End Namespace
