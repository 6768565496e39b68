' Stands in for the host's business layer (BLL): defects, their positions on plans, the 360° camera
' positions, lookups and the occupancy layer, read from and written to the data source's tables.
Imports System.Threading.Tasks
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL
    Public Class FMBauDoku
        Public Enum MangelStatus
            Neu = 0
            OK = 10
            Geschlossen = 20
            Geloescht = 30
        End Enum

        Public Enum MangelPosRefType
            Plan
            Planpunkt_360
        End Enum

        ''' <summary>The data source the host opened.</summary>
        Public Shared Property DataSource As TORTERIODataSource

        ''' <summary>The camera positions on the plan with the given .dwf name.</summary>
        Public Shared Function Get360KameraPositions(ds As TORTERIODataSource, dwfName As String) As DataTable
            Return ds.ToTable("BAUDOK_KAMERA_POS", ds.Rows("BAUDOK_KAMERA_POS", "DWF_NAME", dwfName))
        End Function

        Public Class MangelPosition
            ''' <summary>The positions of one kind on the plan with the given .dwf name, with their defect's columns.</summary>
            Public Shared Function SelectPositionsByDwfName(ds As TORTERIODataSource, dwfName As String, handlerName As String, refType As MangelPosRefType, withDeleted As Boolean) As DataTable
                Return Positions(ds, ds.Rows("BAUDOK_MANGEL_POS", "DWF_NAME", dwfName, "REF_TYPE", CInt(refType)), withDeleted)
            End Function

            Public Shared Function SelectPosition(ds As TORTERIODataSource, xmlPath As String, mangelUid As Guid, refType As MangelPosRefType, withDeleted As Boolean) As DataTable
                Return Positions(ds, ds.Rows("BAUDOK_MANGEL_POS", "DWF_NAME", DwfFileNameFromPath(xmlPath), "MANGEL_UID", mangelUid, "REF_TYPE", CInt(refType)), withDeleted)
            End Function

            ''' <summary>"Plan.dwf.xml" gives "Plan.dwf".</summary>
            Public Shared Function DwfFileNameFromPath(xmlPath As String) As String
                Return IO.Path.GetFileNameWithoutExtension(IO.Path.GetFileNameWithoutExtension(IO.Path.GetFileNameWithoutExtension(xmlPath))) & ".dwf"
            End Function

            ''' <summary>Copies of the position rows joined with their defect; without withDeleted, deleted defects are left out.</summary>
            Private Shared Function Positions(ds As TORTERIODataSource, rows As DataRow(), withDeleted As Boolean) As DataTable
                Dim result = ds.ToTable("BAUDOK_MANGEL_POS", rows)
                Dim mangel = ds.DataSet.Tables("BAUDOK_MANGEL")
                For Each c As DataColumn In mangel.Columns
                    If Not result.Columns.Contains(c.ColumnName) Then result.Columns.Add(c.ColumnName, c.DataType)
                Next
                For Each r In result.Rows.Cast(Of DataRow).ToList
                    For Each m In ds.Rows("BAUDOK_MANGEL", "MANGEL_UID", r("MANGEL_UID"))
                        For Each c As DataColumn In mangel.Columns
                            r(c.ColumnName) = m(c)
                        Next
                    Next
                    If Not withDeleted AndAlso r("STATUS").Equals(CInt(MangelStatus.Geloescht)) Then r.Delete()
                Next
                result.AcceptChanges()
                Return result
            End Function
        End Class
    End Class

    Public Class FMBelegungLayer
        ''' <summary>Stores the rotation (degrees) of a camera position.</summary>
        Public Shared Sub UpdateAPPositionRot(ds As TORTERIODataSource, posUid As Guid, rotation As Double)
            For Each r In ds.Rows("BAUDOK_KAMERA_POS", "POS_UID", posUid)
                r("ROTATION") = rotation
            Next
        End Sub
    End Class

    ''' <summary>The text of a lookup entry (defect kind ...) by its UID.</summary>
    Public Class LookupConverter
        Private ReadOnly m_Table, m_KeyColumn, m_TextColumn As String

        Public Sub New()
            Me.New("BAUDOK_LOOKUP", "UID", "TEXT")
        End Sub

        Protected Sub New(table As String, keyColumn As String, textColumn As String)
            m_Table = table : m_KeyColumn = keyColumn : m_TextColumn = textColumn
        End Sub

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object
            Dim r = FMBauDoku.DataSource?.Rows(m_Table, m_KeyColumn, value.ToString).FirstOrDefault
            Return If(r Is Nothing, "", r(m_TextColumn).ToString)
        End Function
    End Class

    ''' <summary>The name of a company by its ID.</summary>
    Public Class FirmaConverter
        Inherits LookupConverter

        Public Sub New()
            MyBase.New("FIRMA", "FIRMA_ID", "NAME")
        End Sub
    End Class

    ''' <summary>The location text (building, floor, room) of a room by its RKV id.</summary>
    Public Class RaumIDToStandortConverter
        Inherits LookupConverter

        Public Sub New()
            MyBase.New("RAUM", "RKV_ID", "STANDORT")
        End Sub
    End Class

    ''' <summary>Runs work on a worker thread, then its continuation on the caller's thread when it has a synchronisation context.</summary>
    Public Class TaskHelper(Of T)
        Private ReadOnly m_Cancel As New Threading.CancellationTokenSource

        Public Shared Function Create(work As Func(Of Threading.CancellationToken, T), continuation As Func(Of Task(Of T), Object)) As TaskHelper(Of T)
            Dim h As New TaskHelper(Of T)
            Dim scheduler = If(Threading.SynchronizationContext.Current Is Nothing, TaskScheduler.Default, TaskScheduler.FromCurrentSynchronizationContext)
            Task.Run(Function() work(h.m_Cancel.Token), h.m_Cancel.Token).ContinueWith(continuation, scheduler)
            Return h
        End Function

        Public Sub Cancel()
            m_Cancel.Cancel()
        End Sub
    End Class

    ''' <summary>The base of the host's cached value converters.</summary>
    Public MustInherit Class DataConverterBase
        Public Overridable Sub InvalidateCache()
        End Sub
    End Class

    ''' <summary>The settings of a 360° documentation.</summary>
    Public Class Doku360Info
    End Class
End Namespace

Namespace TORTERIO.BLL.Baudoku
    ''' <summary>What a defect icon carries: its position row.</summary>
    Public Class TagDataMangelScriptBase
        Public Property Row As DataRow

        Public Sub New(row As DataRow)
            Me.Row = row
        End Sub
    End Class
End Namespace

Namespace TORTERIO.BLL.Baudoku
    Public Enum HotSpotType
        MangelOpen
        MangelInside
        MangelOutside
        Door
        DoorCorner
        Planquadrat
        Doxsymbol
    End Enum

    ''' <summary>A photo of the construction documentation.</summary>
    Public Class BauFoto
    End Class

    ''' <summary>A 360° photo.</summary>
    Public Class BauFoto360
        Inherits BauFoto
    End Class

    ''' <summary>A 360° camera standpoint.</summary>
    Public Class Cam360
    End Class

    ''' <summary>A spot in a 360° photo: direction (angle, pitch), kind and what it points at.</summary>
    Public Class HotSpot
    End Class
End Namespace
