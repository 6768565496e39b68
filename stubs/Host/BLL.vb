' Stands in for the host's business layer (BLL): defects, their positions on plans, the 360° camera
' positions, lookups and the occupancy layer, read from and written to the data source's tables.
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
