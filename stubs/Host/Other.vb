' Stands in for the host's smaller parts the plug-in calls: logging, the markup palettes (Markup.Core),
' the construction-documentation core (Baudokumentation.Core) and the element framework (DOX.Framework.Core).
Imports TORTERIO.BLL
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

        Public Shared Sub ShowInfo(source As Type, message As String)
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

        ''' <summary>Places a new instance of the item on the current plan (at the origin) and hands it to placed.</summary>
        Public Sub DrawItem(item As PaletteItem, placed As Action(Of TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase))
            Dim doc = XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc
            Dim block = item.Item.BlockName
            If Not doc.GeomGroupDefinitions.ContainsKey(block) Then doc.GeomGroupDefinitions.Add(item.XMLDoc.GraphDoc.GeomGroupDefinitions(block), block)
            Dim inst As New TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGGroupInstance(Guid.NewGuid.ToString, block, New TORTERIO.TORTERIOGeometrics.TORTERIOPoint) With {
                .Document = doc, .AttachedObjects = New TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.TORTERIOGraphNode}
            doc.GraphObjects.Add(inst, inst.Name)
            placed(inst)
        End Sub
    End Class

    ''' <summary>A palette symbol: the block instance and the palette plan holding its definition.</summary>
    Public Class PaletteItem
        Public Property Item As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase
        Public Property XMLDoc As XMLDocument.XMLDoc
    End Class
End Namespace

Namespace Baudokumentation.Core
    Public Class Export360
        ''' <summary>Makes defect positions set in 360° photos usable as plan points; the in-memory rows already hold plan coordinates.</summary>
        Public Shared Sub Maengel360ToPlanPunkte(dokuInfo As Doku360Info, positions As DataTable)
        End Sub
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
    End Class

    Public Class DataElements
        Public Shared Function SelectElement(ds As TORTERIODataSource, key As Object, appSpace As String) As DataElement
            Dim r = ds.Rows("DOX_ELEMENT", "GUID", key.ToString).FirstOrDefault
            Return If(r Is Nothing, Nothing, New DataElement With {.GUID = r("GUID").ToString})
        End Function
    End Class

    Public Class DataElementPosition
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
