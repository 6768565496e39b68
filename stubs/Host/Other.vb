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

        Public Shared Sub LogError(source As Type, message As String, ex As Exception)
            Entries.Add(source.Name & ": " & message & " " & ex?.Message)
        End Sub
    End Class
End Namespace

Namespace Markup.Core
    Public Class Markup
        Public Shared ReadOnly Property Instance As New Markup
        Public ReadOnly Property Paletts As New MarkupPaletts
    End Class

    ''' <summary>The symbol palettes: palette name to its items.</summary>
    Public Class MarkupPaletts
        Public ReadOnly Property PalettsItems As New Dictionary(Of String, List(Of PaletteItem))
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
    End Class

    ''' <summary>Values shared by the host's parts for the session, with a change event.</summary>
    Public Class SessionService
    End Class
End Namespace
