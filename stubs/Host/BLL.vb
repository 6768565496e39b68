' Stands in for the host's business layer (BLL): defects, their positions on plans, the 360° camera
' positions, lookups and the occupancy layer, read from and written to the data source's tables.
Imports System.Threading.Tasks
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL
    Public Class FMBauDoku
        Public Enum MangelStatus
            Undefined = 0
            Neu = 1
            OK = 10
            OffenAktuell = 11
            Geschlossen = 20
            Geloescht = 30
            open_ = 100
            closed_ = 101
            unknown_ = 102
            fm_free = 200
            fm_corrected = 201
            fm_abgekportet = 202
        End Enum

        Public Enum MangelPosRefType
            Plan
            Planpunkt_360
            Position
            PositionNoPlan
            Foto
            Foto360
            ' The positioning box reads its plan position by this name; InsertPosition stores it as Plan.
            RefTypeMGW = Plan
        End Enum

        Public Enum MangelView
            <ComponentModel.Description("Alle Mängel")> Alle
            <ComponentModel.Description("Offene Mängel")> Offen
        End Enum

        Public Enum Export360Type
            <ComponentModel.Description("Rundgang")> Rundgang
            <ComponentModel.Description("Nur Fotos")> Fotos
        End Enum

        ''' <summary>The Description attribute of an enum value, else its name.</summary>
        Public Shared Function GetEnumDescription(Of T)(value As T) As String
            Dim f = GetType(T).GetField(value.ToString)
            Dim d = CType(f?.GetCustomAttributes(GetType(ComponentModel.DescriptionAttribute), False).FirstOrDefault, ComponentModel.DescriptionAttribute)
            Return If(d Is Nothing, value.ToString, d.Description)
        End Function

        Public Shared Function SelectMaengel(ds As TORTERIODataSource, liegId As String, withDeleted As Boolean) As DataTable
            Return ds.ToTable("BAUDOK_MANGEL", ds.Rows("BAUDOK_MANGEL").Where(Function(r) (liegId Is Nothing OrElse r("LIEGID").ToString = liegId) AndAlso (withDeleted OrElse Not r("STATUS").Equals(CInt(MangelStatus.Geloescht)))))
        End Function

        ''' <summary>The defects with their status text, their plan position (X, Y, Z_REL) and that plan's web plan (PLAN_ID by DWF_NAME); HOEHE_UEBER_0 stays empty.</summary>
        Public Shared Function SelectMaengelForBCF(ds As TORTERIODataSource, mangelUids As IEnumerable(Of String), withDeleted As Boolean) As DataTable
            Dim result = ds.ToTable("BAUDOK_MANGEL", SelectMaengel(ds, Nothing, withDeleted).Rows.Cast(Of DataRow).Where(Function(r) mangelUids.Contains(r("MANGEL_UID").ToString)))
            result.Columns.Add("StatusText") : result.Columns.Add("HOEHE_UEBER_0") : result.Columns.Add("PLAN_ID", GetType(Guid))
            For Each c In {"X", "Y", "Z_REL"}
                result.Columns.Add(c, GetType(Double))
            Next
            For Each r As DataRow In result.Rows
                r("StatusText") = GetEnumDescription(CType(r("STATUS"), MangelStatus))
                Dim pos = ds.Rows("BAUDOK_MANGEL_POS", "MANGEL_UID", r("MANGEL_UID"), "REF_TYPE", CInt(MangelPosRefType.Plan)).FirstOrDefault
                If pos Is Nothing Then Continue For
                r("X") = pos("X") : r("Y") = pos("Y") : r("Z_REL") = pos("Z_REL")
                r("PLAN_ID") = If(ds.Rows("WEB_PLAN", "DWF_NAME", pos("DWF_NAME").ToString).FirstOrDefault?("PLAN_ID"), DBNull.Value)
            Next
            Return result
        End Function

        ''' <summary>The locations (RKV_ID) that have defects; a property's have its LIEGID in front.</summary>
        Public Shared Function SelectMaengelLiegenschaften(ds As TORTERIODataSource) As DataTable
            Return ds.DataSet.Tables("BAUDOK_MANGEL").DefaultView.ToTable(True, "RKV_ID")
        End Function

        Public Shared Function SelectMaengelArt(ds As TORTERIODataSource) As DataTable
            Return ds.DataSet.Tables("BAUDOK_MANGEL_ART").Copy
        End Function

        ''' <summary>Inserts the defect row (a new one gets its MANGEL_UID written into the row) or updates the one with its MANGEL_UID, noting user and time.</summary>
        Public Shared Sub InsertUpdateMaengel(ds As TORTERIODataSource, row As DataRow, userId As Integer, silent As Boolean)
            Dim t = ds.DataSet.Tables("BAUDOK_MANGEL")
            If IsDBNull(row("MANGEL_UID")) Then row("MANGEL_UID") = Guid.NewGuid
            Dim target = ds.Rows("BAUDOK_MANGEL", "MANGEL_UID", row("MANGEL_UID")).FirstOrDefault
            If target Is Nothing Then target = t.NewRow : target("CRUID") = userId : t.Rows.Add(target)
            For Each c As DataColumn In t.Columns
                If row.Table.Columns.Contains(c.ColumnName) AndAlso c.ColumnName <> "CRUID" Then target(c) = row(c.ColumnName)
            Next
            target("CHUID") = userId : target("CHDAT") = Now
            If IsDBNull(target("CRDAT")) Then target("CRDAT") = Now
        End Sub

        ''' <summary>Hands the defect to the order management: notes the order on the defect.</summary>
        Public Shared Sub ProcessMangelForAuftrag(ds As TORTERIODataSource, row As DataRow, userId As Integer, auftragId As Integer)
            For Each r In ds.Rows("BAUDOK_MANGEL", "MANGEL_UID", row("MANGEL_UID"))
                r("AUFTRAG_ID") = auftragId
            Next
        End Sub

        Public Shared Sub PmEventMangelDocAdded(ds As TORTERIODataSource, mangelUid As String, userId As Integer, docId As Integer)
            ds.DataSet.Tables("BAUDOK_MANGEL_EVENT").Rows.Add(mangelUid, "DocAdded", userId, docId)
        End Sub

        Public Shared Function IsProjektAdmin(ds As TORTERIODataSource, projektNr As String, pnr As String) As Boolean
            Return ds.Rows("BAUDOK_PROJEKT", "Projektnr", projektNr, "ADMIN_PNR", pnr).Any
        End Function

        Public Shared Function GetProjectNrs(ds As TORTERIODataSource, liegId As String) As DataTable
            Return ds.ToTable("BAUDOK_PROJEKT", If(liegId Is Nothing, ds.Rows("BAUDOK_PROJEKT"), ds.Rows("BAUDOK_PROJEKT", "LIEGID", liegId)))
        End Function

        ''' <summary>Projects with number and name; all when projektNr is Nothing.</summary>
        Public Shared Function GetProjekNrsConverter(ds As TORTERIODataSource, projektNr As Object) As ProjektNrsDataTable
            Dim result As New ProjektNrsDataTable With {.TableName = "BAUDOK_PROJEKT"}
            result.Merge(ds.ToTable("BAUDOK_PROJEKT", If(projektNr Is Nothing, ds.Rows("BAUDOK_PROJEKT"), ds.Rows("BAUDOK_PROJEKT", "Projektnr", projektNr.ToString))))
            Return result
        End Function

        ''' <summary>Projects (number, name) as a typed table whose rows are read by index.</summary>
        Public Class ProjektNrsDataTable
            Inherits DataTable

            Default Public ReadOnly Property Item(index As Integer) As DataRow
                Get
                    Return Rows(index)
                End Get
            End Property
        End Class

        ''' <summary>The defect's positions (plan in DWF_NAME): their kind as text (REF_TYPE) and number (REF_TYPE_ID), IS360,
        ''' the object on the plan (HID of the defect's pin = MANGEL_UID; no HANDLE) and a second sort key ID2 (empty).</summary>
        Public Shared Function GetAssociatedPlans(ds As TORTERIODataSource, mangelUid As String) As DataTable
            Dim result = ds.ToTable("BAUDOK_MANGEL_POS", ds.Rows("BAUDOK_MANGEL_POS").Where(Function(r) r("MANGEL_UID").ToString = mangelUid))
            result.Columns("REF_TYPE").ColumnName = "REF_TYPE_ID"
            result.Columns.Add("IS360", GetType(Boolean))
            For Each c In {"REF_TYPE", "ID2", "HANDLE", "HID"}
                result.Columns.Add(c)
            Next
            For Each r As DataRow In result.Rows
                Dim kind = CType(r("REF_TYPE_ID"), MangelPosRefType)
                r("REF_TYPE") = kind.ToString : r("HID") = mangelUid
                r("IS360") = kind = MangelPosRefType.Planpunkt_360 OrElse kind = MangelPosRefType.Foto360
            Next
            Return result
        End Function

        Public Shared Sub DeleteAssign(ds As TORTERIODataSource, posUid As String)
            ds.Delete("BAUDOK_MANGEL_POS", "POS_UID", posUid)
        End Sub

        ''' <summary>The defect data for reports: the defects (table Mangel) and their positions.</summary>
        Public Shared Function GetBauDokuUniverse(ds As TORTERIODataSource, filter As Object) As DataSet
            Dim result As New DataSet("BauDoku")
            result.Tables.Add(ds.DataSet.Tables("BAUDOK_MANGEL").Copy)
            result.Tables.Add(ds.DataSet.Tables("BAUDOK_MANGEL_POS").Copy)
            result.Tables(0).TableName = "Mangel" : result.Tables(1).TableName = "Position"
            Return result
        End Function

        ''' <summary>The report data the user may read.</summary>
        Public Shared Function GetBauDokuUniverseWord(ds As TORTERIODataSource, security As DRARALIOSecure.DRARALIOSecurityProvider, filter As Object) As DataSet
            Return If(DRARALIOSecure.DRARALIOSecurityProvider.GetInheritedSecPolicy("Baudokumentation").AllowRead, GetBauDokuUniverse(ds, filter), New DataSet)
        End Function

        Public Shared Function Get360KameraPosition(ds As TORTERIODataSource, posUid As Guid) As DataRow
            Return ds.Rows("BAUDOK_KAMERA_POS", "POS_UID", posUid).FirstOrDefault
        End Function

        ''' <summary>Adds a camera position, with a camera id of its own, in the given room (of the given type) on the plan and gives its POS_UID.</summary>
        Public Shared Function InsertKameraPosition(ds As TORTERIODataSource, xmlDoc As XMLDocument.XMLDoc, x As Double, y As Double, rotation As Double, zRel As Double, is360 As Boolean, zuRkvId As String, typeId As Integer?) As Guid
            Dim uid = Guid.NewGuid
            Dim r = ds.DataSet.Tables("BAUDOK_KAMERA_POS").NewRow
            r("POS_UID") = uid : r("DWF_NAME") = MangelPosition.DwfFileNameFromPath(xmlDoc.XMLPath) : r("RKV_ID") = GetNextRkvId(xmlDoc, Nothing, is360)
            r("ROTATION") = rotation : r("Z_REL") = zRel : r("IS360") = is360
            ds.DataSet.Tables("BAUDOK_KAMERA_POS").Rows.Add(r)
            UpdateKameraPosition(ds, uid, x, y, zuRkvId, typeId)
            Return uid
        End Function

        Public Shared Sub UpdateKameraPosition(ds As TORTERIODataSource, posUid As Guid, rotation As Double)
            FMBelegungLayer.UpdateAPPositionRot(ds, posUid, rotation)
        End Sub

        ''' <summary>Moves the camera position into the given room (of the given type).</summary>
        Public Shared Sub UpdateKameraPosition(ds As TORTERIODataSource, posUid As Guid, x As Double, y As Double, zuRkvId As String, typeId As Integer?)
            For Each r In ds.Rows("BAUDOK_KAMERA_POS", "POS_UID", posUid)
                r("X") = x : r("Y") = y : r("ZU_RKV_ID") = zuRkvId : r("TYPE_ID") = If(typeId, CObj(DBNull.Value))
            Next
        End Sub

        Public Shared Sub UpdateKameraPosition(ds As TORTERIODataSource, posUid As Guid, x As Double, y As Double, rotation As Double, rkvId As String, zuRkvId As String, typeId As Integer?)
            UpdateKameraPosition(ds, posUid, x, y, zuRkvId, typeId)
            For Each r In ds.Rows("BAUDOK_KAMERA_POS", "POS_UID", posUid)
                r("ROTATION") = rotation : r("RKV_ID") = rkvId
            Next
        End Sub

        Public Shared Sub DeletePosCam(ds As TORTERIODataSource, posUid As Guid)
            ds.Delete("BAUDOK_KAMERA_POS", "POS_UID", posUid)
        End Sub

        ''' <summary>The next free camera id on the plan: the plan's name, "_360" for 360° cameras, and a running number.</summary>
        Public Shared Function GetNextRkvId(xmlDoc As XMLDocument.XMLDoc, base As TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase, is360 As Boolean) As String
            Dim prefix = IO.Path.GetFileNameWithoutExtension(MangelPosition.DwfFileNameFromPath(xmlDoc.XMLPath)) & If(is360, "_360_", "_")
            Dim used = xmlDoc.GraphDoc.GraphObjects.Cast(Of TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase).Select(Function(o) o.RKVId).ToList
            Dim n = 1
            While used.Contains(prefix & n.ToString("000"))
                n += 1
            End While
            Return prefix & n.ToString("000")
        End Function

        Public Shared Function Get360Dokus(ds As TORTERIODataSource, withDeleted As Boolean) As DataTable
            Return ds.ToTable("BAUDOK_360DOKU", ds.Rows("BAUDOK_360DOKU").Where(Function(r) withDeleted OrElse Not CBool(r("DELETED"))))
        End Function

        ''' <summary>The 360° documentation stored under the UID (its settings are kept as JSON).</summary>
        Public Shared Function GetDoku360Info(ds As TORTERIODataSource, uid As Guid) As Doku360Info
            Dim r = ds.Rows("BAUDOK_360DOKU", "UID", uid).FirstOrDefault
            Return If(r Is Nothing, Nothing, CType(r("INFO"), Doku360Info).Copy)
        End Function

        ''' <summary>Stores the documentation and gives its UID (a new one for a documentation without).</summary>
        Public Shared Function InsertUpdate360Dokumentation(ds As TORTERIODataSource, info As Doku360Info) As Guid
            Dim uid = If(info.UID = Guid.Empty, Guid.NewGuid, info.UID)
            Dim r = ds.Rows("BAUDOK_360DOKU", "UID", uid).FirstOrDefault
            If r Is Nothing Then r = ds.DataSet.Tables("BAUDOK_360DOKU").Rows.Add(uid)
            info.CHDAT = Now
            r("NAME") = info.Name : r("DISPLAYNAME") = info.DisplayName : r("DESCRIPTION") = info.Description : r("INFO") = info.Copy : r("CHDAT") = info.CHDAT
            If IsDBNull(r("CRDAT")) Then r("CRDAT") = info.CHDAT
            CType(r("INFO"), Doku360Info).UID = uid
            Return uid
        End Function

        Public Shared Sub SetDeleted360Dokumentation(ds As TORTERIODataSource, uid As Guid)
            For Each r In ds.Rows("BAUDOK_360DOKU", "UID", uid)
                r("DELETED") = True
            Next
        End Sub

        Public Shared Sub Set360DokumentationtCloudUrl(ds As TORTERIODataSource, uid As Guid, url As String)
            For Each r In ds.Rows("BAUDOK_360DOKU", "UID", uid)
                r("CLOUD_URL") = url
            Next
        End Sub

        ''' <summary>Takes defects and their positions from an exported 360° documentation into the tables; a position already stored is replaced.</summary>
        Public Shared Sub ImportMaengelFromDoku(ds As TORTERIODataSource, maengel As DataTable, positions As DataTable, userId As Integer, views As IDictionary, overwrite As Boolean, silent As Boolean)
            For Each r As DataRow In maengel.Rows
                InsertUpdateMaengel(ds, r, userId, silent)
            Next
            For Each r As DataRow In positions.Rows
                ds.Delete("BAUDOK_MANGEL_POS", "POS_UID", r("POS_UID").ToString)
                ds.DataSet.Tables("BAUDOK_MANGEL_POS").ImportRow(r)
            Next
        End Sub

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

            Public Shared Function SelectPosition(ds As TORTERIODataSource, mangelUid As Guid) As DataTable
                Return Positions(ds, ds.Rows("BAUDOK_MANGEL_POS", "MANGEL_UID", mangelUid), False)
            End Function

            Public Shared Function SelectPosition(ds As TORTERIODataSource, posUid As Guid, refType As MangelPosRefType, withDeleted As Boolean) As DataTable
                Return Positions(ds, ds.Rows("BAUDOK_MANGEL_POS", "POS_UID", posUid, "REF_TYPE", CInt(refType)), withDeleted)
            End Function

            ''' <summary>Positions on a photo: the element (RKV_ID) and the photo's document id.</summary>
            Public Shared Function SelectPosition(ds As TORTERIODataSource, rkvId As String, docId As Integer, refType As MangelPosRefType, withDeleted As Boolean) As DataTable
                Return Positions(ds, ds.Rows("BAUDOK_MANGEL_POS", "RKV_ID", rkvId, "DOC_ID", docId, "REF_TYPE", CInt(refType)), withDeleted)
            End Function

            ''' <summary>Positions on a photo file of an element: file name and folder.</summary>
            Public Shared Function SelectPosition(ds As TORTERIODataSource, rkvId As String, fileName As String, filePath As String, refType As MangelPosRefType, withDeleted As Boolean) As DataTable
                Return Positions(ds, ds.Rows("BAUDOK_MANGEL_POS", "RKV_ID", rkvId, "DATEINAME", fileName, "DATEIPATH", filePath, "REF_TYPE", CInt(refType)), withDeleted)
            End Function

            Public Shared Function SelectPosition(ds As TORTERIODataSource, rkvId As String, mangelUid As String, fileName As String, filePath As String, refType As MangelPosRefType, withDeleted As Boolean) As DataTable
                Return Positions(ds, SelectPosition(ds, rkvId, fileName, filePath, refType, True).Rows.Cast(Of DataRow).Where(Function(r) r("MANGEL_UID").ToString = mangelUid).ToArray, withDeleted)
            End Function

            Public Shared Sub InsertPosition(ds As TORTERIODataSource, mangelUid As Guid, dwgPath As String, xmlPath As String, x As Double, y As Double, zRel As Double, layer As String,
                                             Optional docId As Integer = 0, Optional fileName As String = "", Optional filePath As String = "", Optional rkvId As String = "", Optional z As Double = 0, Optional is360 As Boolean = False)
                ' A position in a 360° photo, else in a normal photo of an element (rkvId), else on the plan.
                Dim refType = If(is360, MangelPosRefType.Foto360, If(rkvId <> "", MangelPosRefType.Foto, MangelPosRefType.Plan))
                ds.DataSet.Tables("BAUDOK_MANGEL_POS").Rows.Add(Guid.NewGuid, mangelUid, refType, DwfFileNameFromPath(xmlPath), DwgFileNameFromPath(dwgPath), rkvId, If(docId > 0, CObj(docId), DBNull.Value), fileName, filePath, layer, x, y, z, zRel, IO.Path.GetDirectoryName(xmlPath), If(rkvId = "", DBNull.Value, CObj(rkvId)))
            End Sub

            Public Shared Sub UpdatePosition(ds As TORTERIODataSource, posUid As Guid, x As Double, y As Double, zRel As Double, layer As String, Optional z As Double = 0, Optional withZ As Boolean = False)
                For Each r In ds.Rows("BAUDOK_MANGEL_POS", "POS_UID", posUid)
                    r("X") = x : r("Y") = y : r("Z_REL") = zRel : r("LAYER") = layer
                    If withZ Then r("Z") = z
                Next
            End Sub

            Public Shared Sub DeletePosition(ds As TORTERIODataSource, posUid As Guid)
                FMBauDoku.DeleteAssign(ds, posUid.ToString)
            End Sub

            Public Shared Function DwgFileNameFromPath(dwgPath As String) As String
                Return IO.Path.GetFileNameWithoutExtension(IO.Path.GetFileNameWithoutExtension(dwgPath)) & ".dwg"
            End Function

            ''' <summary>RefTypeMGW asks for the defect's own position on the plan (stored as Plan).</summary>
            Public Shared Function SelectPosition(ds As TORTERIODataSource, xmlPath As String, mangelUid As Guid, refType As MangelPosRefType, Optional withDeleted As Boolean = False) As DataTable
                Return Positions(ds, ds.Rows("BAUDOK_MANGEL_POS", "DWF_NAME", DwfFileNameFromPath(xmlPath), "MANGEL_UID", mangelUid, "REF_TYPE", CInt(If(refType = MangelPosRefType.RefTypeMGW, MangelPosRefType.Plan, refType))), withDeleted)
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

    Public Class FMFirmen
        Public Shared Function GetAlleFirmen(ds As TORTERIODataSource, withEmpty As Boolean, onlyActive As Boolean) As DataTable
            Return ds.DataSet.Tables("FIRMA").Copy
        End Function
    End Class

    Public Class FMLiegenschaftsLayer
        Public Shared Function GetAlleLiegenschaften(ds As TORTERIODataSource, kind As String) As DataTable
            Return ds.DataSet.Tables("LIEGENSCHAFT").Copy
        End Function

        Public Shared Function GetAlleObjekte(ds As TORTERIODataSource, liegId As String) As DataTable
            Return ds.ToTable("OBJEKT", If(liegId Is Nothing, ds.Rows("OBJEKT"), ds.Rows("OBJEKT", "LIEGID", liegId)))
        End Function
    End Class

    ''' <summary>Saved list layouts (table LISTENANSICHT): a column's setting (Width, Index) by module, view and user.</summary>
    Public Class FMWPFLayer
        Public Shared Sub SaveListenansicht(ds As TORTERIODataSource, modul As String, ansicht As String, userId As Integer, spalte As String, eigenschaft As String, wert As Object)
            Dim row = ds.Rows("LISTENANSICHT", "MODUL", modul, "ANSICHT", ansicht, "USER_ID", userId, "SPALTE", spalte, "EIGENSCHAFT", eigenschaft).FirstOrDefault
            If row Is Nothing Then row = ds.DataSet.Tables("LISTENANSICHT").Rows.Add(modul, ansicht, userId, spalte, eigenschaft)
            row("WERT") = Convert.ToString(wert, Globalization.CultureInfo.InvariantCulture)
        End Sub

        ''' <summary>Gives the grid's columns (found by header) their saved width and position.</summary>
        Public Shared Sub ApplyListenansicht(ds As TORTERIODataSource, modul As String, ansicht As String, userId As Integer, dataGrid As Object)
            For Each column In dataGrid.Columns
                For Each row In ds.Rows("LISTENANSICHT", "MODUL", modul, "ANSICHT", ansicht, "USER_ID", userId, "SPALTE", If(column.Header, "").ToString)
                    Dim prop = column.GetType.GetProperty(If(row("EIGENSCHAFT").ToString = "Index", "DisplayIndex", row("EIGENSCHAFT").ToString))
                    prop.SetValue(column, ComponentModel.TypeDescriptor.GetConverter(prop.PropertyType).ConvertFromInvariantString(row("WERT").ToString))
                Next
            Next
        End Sub
    End Class

    ''' <summary>Common helpers: dates as 14-digit text (yyyyMMddHHmmss), list rows, module texts.</summary>
    Public Class FMCommon
        Public Shared Function ToX14Date(d As Date) As String
            Return d.ToString("yyyyMMddHHmmss")
        End Function

        ''' <summary>Like ToX14Date, with the time set to zero.</summary>
        Public Shared Function ToX14DateNulled(d As Date) As String
            Return ToX14Date(d.Date)
        End Function

        Public Shared Function FromX14Date(s As String) As Date
            Return Date.ParseExact(s, "yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Puts a first row (an "all" entry) with the key "-1" and the given text into a list table.</summary>
        Public Shared Sub InsertLeerzeileToDatatable(table As DataTable, keyColumn As String, textColumn As String, text As String)
            Dim r = table.NewRow
            r(keyColumn) = "-1"
            r(textColumn) = text
            table.Rows.InsertAt(r, 0)
        End Sub

        ''' <summary>The module's own texts (table MODUL_TEXT: MODUL, KEY, TEXT).</summary>
        Public Shared Function GetIndividuelleModulText(ds As TORTERIODataSource, modul As String) As Dictionary(Of String, String)
            Return ds.Rows("MODUL_TEXT", "MODUL", modul).ToDictionary(Function(r) r("KEY").ToString, Function(r) r("TEXT").ToString)
        End Function
    End Class

    ''' <summary>The view of a plan for reports and 360° documentations.</summary>
    Public Class ViewInfo
        Public Property RKVID As String
        Public Property X As Double
        Public Property Y As Double
        Public Property Zoom As Double
    End Class

    ''' <summary>The name of a person by personnel number.</summary>
    Public Class PNRNameConverter
        Inherits LookupConverter

        Public Sub New()
            MyBase.New("PERSON", "PNR", "NAME")
        End Sub
    End Class

    ''' <summary>The name of a user by user id.</summary>
    Public Class UIDNameConverter
        Inherits LookupConverter

        Public Sub New()
            MyBase.New("BENUTZER", "USER_ID", "NAME")
        End Sub
    End Class

    ''' <summary>The MIME type of a file by its extension.</summary>
    Public Class MimeTypeMappings
        Private Shared ReadOnly Types As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {".html", "text/html"}, {".htm", "text/html"}, {".js", "application/javascript"}, {".css", "text/css"}, {".json", "application/json"},
            {".png", "image/png"}, {".jpg", "image/jpeg"}, {".jpeg", "image/jpeg"}, {".svg", "image/svg+xml"}, {".bin", "application/octet-stream"}}

        Public Shared Function GetMimeForFile(fileName As String) As String
            Dim ext = IO.Path.GetExtension(fileName)
            Return If(Types.ContainsKey(ext), Types(ext), "application/octet-stream")
        End Function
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

    ''' <summary>The settings of a 360° documentation: plan, cameras, start view and export choices.</summary>
    Public Class Doku360Info
        Public Property DS As TORTERIODataSource = FMBauDoku.DataSource
        Public Property UID As Guid
        Public Property Name As String
        Public Property DisplayName As String
        Public Property Description As String
        Public Property CHDAT As Date
        Public Property LiegId As String
        Public Property DWFName As String
        Public Property DWFPath As String
        Public Property DWGName As String
        Public Property DWGPath As String
        Public Property Cams As List(Of String)
        Public Property StartCam As String
        Public Property StartYaw As Double
        Public Property StartPitch As Double
        Public Property StartHfov As Double
        Public Property StartWithPlan As Boolean
        Public Property ExportType As FMBauDoku.Export360Type
        Public Property MangelView As FMBauDoku.MangelView
        Public Property ExportFotoStart As Date?
        Public Property ExportFotoEnd As Date?
        Public Property ElementsFromSameRoom As Boolean
        Public Property HideMinimap As Boolean
        Public Property IsDoorNav As Boolean
        Public Property ShowCamDescription As Boolean
        Public Property ShowInfoPointsInPlan As Boolean
        Public Property DoorDist As Double
        Public Property NavDist As Double
        Public Property ViewToleranz As Double
        Public Property SymbScale As Double = 1
        ''' <summary>The rooms of the current plan, by room id (FillRooms).</summary>
        Public Property Rooms As New Dictionary(Of String, TORTERIO2DEngine.TORTERIOGraphObjects.TORTERIOGraphNode)
        ''' <summary>The rooms of every plan filled so far, by room id (FillCombinedRooms).</summary>
        Public Property CombinedRooms As New Dictionary(Of String, TORTERIO2DEngine.TORTERIOGraphObjects.TORTERIOGraphNode)

        Public Sub FillRooms()
            Rooms = Baudokumentation.Core.Base.GetRoomsFromCurrentPlan(Me)
        End Sub

        Public Sub FillCombinedRooms()
            For Each room In Baudokumentation.Core.Base.GetRoomsFromCurrentPlan(Me)
                CombinedRooms(room.Key) = room.Value
            Next
        End Sub
        Public Property MinSymbScale As Double
        Public Property MaxSymbScale As Double

        Public Function Copy() As Doku360Info
            Dim c = CType(MemberwiseClone(), Doku360Info)
            If Cams IsNot Nothing Then c.Cams = New List(Of String)(Cams)
            Return c
        End Function
    End Class
End Namespace

Namespace TORTERIO.BLL.Documents
    Public Enum DocumentAssignType
        Mangel
    End Enum

    ''' <summary>A document: its key (what it belongs to), category and word, names and data.</summary>
    Public Class Document
        Public Property ID As Integer
        Public Property KeyType As DocumentHelper.DocumentKeyType
        Public Property Key As String
        Public Property Sub_Key_Type As String
        Public Property Sub_Key_Value As String
        Public Property Category As Integer
        Public Property Word As Integer
        Public Property Name As String
        Public Property Label As String
        Public Property Bezeichnung As String
        Public Property Ext As String
        Public Property SourceFile As String
        Public Property Data As Byte()
        Public Property BinaryFormat As DocumentHelper.DocumentBinaryFormat
        Public Property FileCreateDate As Date
        Public Property FileChangeDate As Date
        Public Property DataType As DocumentHelper.DocumentDataType

        Public Sub SetNewDocumentData(data As Byte(), replace As Boolean)
            Me.Data = data
        End Sub
    End Class

    ''' <summary>Stores documents in the table DOKUMENT.</summary>
    Public Class DocumentHelper
        Public Enum DocumentKeyType
            RKVId
            MangelUid
            DOCUMENTKEY
        End Enum

        Public Enum DocumentBinaryFormat
            PNG
        End Enum

        Public Enum DocumentDataType
            DOCDATA
            DOCDATA_TABLE
            FMDS
            JpegImage
            FMDS_DOC_TYPE_ISO_IMG
        End Enum

        Public Shared Property UseDatabaseDocuments As Boolean = True

        Public Shared Function AddDocument(doc As Document, ds As TORTERIODataSource, plugInManager As PlugInLib.PlugInManager, userId As Integer) As Integer
            Dim t = ds.DataSet.Tables("DOKUMENT")
            doc.ID = t.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID"))).DefaultIfEmpty.Max + 1
            If String.IsNullOrEmpty(doc.Ext) Then doc.Ext = IO.Path.GetExtension(If(doc.SourceFile, "")).TrimStart("."c)
            t.Rows.Add(doc.ID, doc.ID, doc.KeyType, doc.Key, doc.Category, doc.Word, doc.Name, doc.Label, doc.Bezeichnung, doc.Ext, doc.Data, doc.FileCreateDate)
            Return doc.ID
        End Function

        Public Shared Sub RemoveDocument(ds As TORTERIODataSource, id As Integer, plugInManager As PlugInLib.PlugInManager)
            FMDocuments.DeleteDocument(ds, id)
        End Sub

        Public Shared Function GetDocumentWeb(id As Integer, ds As TORTERIODataSource, withData As Boolean) As Document
            Dim r = ds.Rows("DOKUMENT", "ID", id).FirstOrDefault
            If r Is Nothing Then Return Nothing
            Return New Document With {.ID = id, .KeyType = CType(r("KEY_TYPE"), DocumentKeyType), .Key = r("DOC_KEY").ToString, .Category = CInt(r("CATEGORY")), .Word = CInt(r("WORD")),
                .Name = r("NAME").ToString, .Label = r("LABEL").ToString, .Bezeichnung = r("BEZEICHNUNG").ToString, .Ext = r("EXT").ToString, .Data = If(withData, TryCast(r("DATA"), Byte()), Nothing),
                .FileCreateDate = If(IsDBNull(r("FILE_CREATE_DATE")), Nothing, CDate(r("FILE_CREATE_DATE")))}
        End Function

        ''' <summary>Writes the document into the folder (as its name with its extension) and gives the file's path.</summary>
        Public Shared Function TempDownloadDocument(id As Integer, ds As TORTERIODataSource, isPdf As Boolean, folder As String, overwrite As Boolean, withData As Boolean) As String
            Dim doc = GetDocumentWeb(id, ds, True)
            Dim path = IO.Path.Combine(folder, IO.Path.ChangeExtension(doc.Name, doc.Ext))
            IO.Directory.CreateDirectory(folder)
            IO.File.WriteAllBytes(path, If(doc.Data, New Byte() {}))
            Return path
        End Function
    End Class
End Namespace

Namespace TORTERIO.BLL
    Public Class FMDocuments
        Public Shared Function SelectDocuments(ds As TORTERIODataSource, keyType As Documents.DocumentHelper.DocumentKeyType, key As String) As DataTable
            Return ds.ToTable("DOKUMENT", ds.Rows("DOKUMENT", "KEY_TYPE", CInt(keyType), "DOC_KEY", key))
        End Function

        ''' <summary>The documents of a key in a category and word that the user may read.</summary>
        Public Shared Function GetAlleDokumente(ds As TORTERIODataSource, security As DRARALIOSecure.DRARALIOSecurityProvider, key As String, category As Integer, word As Integer) As DataTable
            Return ds.ToTable("DOKUMENT", ds.Rows("DOKUMENT", "DOC_KEY", key, "CATEGORY", category, "WORD", word))
        End Function

        Public Shared Sub DeleteDocument(ds As TORTERIODataSource, id As Integer)
            ds.Delete("DOKUMENT", "ID", id)
        End Sub

        Public Shared Sub CreateCategory(ds As TORTERIODataSource, id As String, name As String, code As String, text As String)
            If Not ds.Rows("DOC_CATEGORY", "ID", id).Any Then ds.DataSet.Tables("DOC_CATEGORY").Rows.Add(id, name, code, text)
        End Sub

        Public Shared Sub CreateWord(ds As TORTERIODataSource, category As Integer, word As Integer, text As String)
            If Not ds.Rows("DOC_WORD", "CATEGORY", category, "WORD", word).Any Then ds.DataSet.Tables("DOC_WORD").Rows.Add(category, word, text)
        End Sub
    End Class
End Namespace

Namespace TORTERIO.BLL
    ''' <summary>The web configuration: settings by name (table WEB_CONFIG).</summary>
    Public Class FMWebLayer
        Public Shared Function GetWebConfigProperty(ds As TORTERIODataSource, name As String, defaultValue As String) As String
            Dim r = ds.Rows("WEB_CONFIG", "NAME", name).FirstOrDefault
            Return If(r Is Nothing, defaultValue, r("VALUE").ToString)
        End Function
    End Class

    ''' <summary>Plans published for the web (tables WEB_PLAN_LAYER, WEB_PLAN) and their images.</summary>
    Public Class FMWebPlan
        Public Shared Function SelectWebPlanLayerByPlanId(ds As TORTERIODataSource, planId As Guid) As DataTable
            Return ds.ToTable("WEB_PLAN_LAYER", ds.Rows("WEB_PLAN_LAYER", "plan_id", planId))
        End Function

        Public Shared Function GetViewInfo(ds As TORTERIODataSource, planId As Guid) As ViewInfo
            Dim r = ds.Rows("WEB_PLAN", "PLAN_ID", planId).FirstOrDefault
            Return If(r Is Nothing, Nothing, New ViewInfo With {.RKVID = r("RKV_ID").ToString})
        End Function

        ''' <summary>A plan cut of the given model size around the point, as a JPEG of the given pixel size with the point marked.</summary>
        Public Shared Function GetPlanImageFromPoint(ds As TORTERIODataSource, planId As Guid, doc As Object, point As TORTERIOGeometrics.TORTERIOPoint, cadWidth As Double, cadHeight As Double, imgWidth As Integer, imgHeight As Integer,
                                                     drawMarker As Boolean, layerId As Guid, viewInfo As ViewInfo) As Byte()
            Using bmp As New Bitmap(imgWidth, imgHeight), g = Graphics.FromImage(bmp), ms As New IO.MemoryStream
                g.Clear(Color.White)
                g.DrawRectangle(Pens.Gray, 0, 0, imgWidth - 1, imgHeight - 1)
                If drawMarker Then g.FillEllipse(Brushes.Red, imgWidth \ 2 - 5, imgHeight \ 2 - 5, 10, 10)
                bmp.Save(ms, Imaging.ImageFormat.Jpeg)
                Return ms.ToArray
            End Using
        End Function

        ''' <summary>The plan overview: the image and the same image as the second item (for the next call).</summary>
        Public Shared Function GetPlanOverview(ds As TORTERIODataSource, planId As Guid, doc As Object, depth As Integer, point As TORTERIOGeometrics.TORTERIOPoint, cadWidth As Double, cadHeight As Double, imgWidth As Integer, imgHeight As Integer,
                                               layerId As Guid, viewInfo As ViewInfo, lastImage As Byte(), drawMarker As Boolean) As Tuple(Of Byte(), Byte())
            Dim img = GetPlanImageFromPoint(ds, planId, doc, point, cadWidth, cadHeight, imgWidth, imgHeight, drawMarker, layerId, viewInfo)
            Return Tuple.Create(img, img)
        End Function
    End Class

    Public Class UniversHelper
        ''' <summary>Removes the columns whose name starts with "TAB_" (layout helpers) from the tables.</summary>
        Public Shared Sub RemoveTabColumnsFromTable(data As DataSet, keep As IEnumerable(Of String), tables As IEnumerable(Of String))
            For Each t As DataTable In data.Tables
                For Each c In t.Columns.Cast(Of DataColumn).Where(Function(col) col.ColumnName.StartsWith("TAB_") AndAlso (keep Is Nothing OrElse Not keep.Contains(col.ColumnName))).ToList
                    t.Columns.Remove(c)
                Next
            Next
        End Sub
    End Class
End Namespace

Namespace TORTERIO.BLL.Report
    Public Class ExcelReportConfig
        Public ReadOnly Property ReportName As String
        Public Property OutPutPath As String

        Public Sub New(reportName As String, templatePath As String)
            Me.ReportName = reportName
            OutPutPath = IO.Path.Combine(IO.Path.GetTempPath, reportName & ".csv")
        End Sub
    End Class

    ''' <summary>Writes the first table as a semicolon-separated file at the config's output path.</summary>
    Public Class Excel
        Public Shared Sub WriteExcel(ds As TORTERIODataSource, data As DataSet, config As ExcelReportConfig, withHeader As Boolean)
            Dim t = data.Tables(0)
            Dim lines = t.Rows.Cast(Of DataRow).Select(Function(r) String.Join(";", r.ItemArray))
            If withHeader Then lines = {String.Join(";", t.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))}.Concat(lines)
            IO.File.WriteAllLines(config.OutPutPath, lines)
        End Sub
    End Class

    Public Class Word
        ''' <summary>Copies the template to the target; the in-memory host fills no fields.</summary>
        Public Shared Sub NewWordFromTemplate(ds As TORTERIODataSource, templatePath As String, targetPath As String, data As DataTable)
            IO.File.Copy(templatePath, targetPath, True)
        End Sub

        ''' <summary>Display names of a report's columns (table COLUMN_DISPLAY: REPORT, COLUMN_NAME, DISPLAY_NAME).</summary>
        Public Shared Function GetColumnDisplayNames(ds As TORTERIODataSource, language As Integer, report As String) As Dictionary(Of String, String)
            Return ds.Rows("COLUMN_DISPLAY", "REPORT", If(report, "")).ToDictionary(Function(r) r("COLUMN_NAME").ToString, Function(r) r("DISPLAY_NAME").ToString)
        End Function
    End Class
End Namespace

Namespace TORTERIO.BCF_Writer
    ''' <summary>A defect as a BCF topic: title, place, people, dates, text and its files.</summary>
    Public Class BCFMangel
        Public Property RKVID As String
        Public Property Titel As String
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
        Public Property Z_Rel As Double
        Public Property Autor As String
        Public Property Status As String
        Public Property Dokumente As List(Of String)
        Public Property CreationDate As Date?
        Public Property ModifiedDate As Date?
        Public Property ModifiedAuthor As String
        Public Property MangelText As String
        Public Property Planauschnitt As String
    End Class

    ''' <summary>Writes BCF files: a zip with one folder per topic holding its markup and files.</summary>
    Public Class BCF_Writer
        Public Shared Sub MangelPinBCFM(file As String, topics As List(Of BCFMangel))
            If IO.File.Exists(file) Then IO.File.Delete(file)
            Using zip = IO.Compression.ZipFile.Open(file, IO.Compression.ZipArchiveMode.Create)
                For Each t In topics
                    Dim folder = Guid.NewGuid.ToString
                    Dim markup As New XElement("Markup", New XElement("Topic",
                        New XElement("Title", t.Titel), New XElement("ReferenceLink", t.RKVID), New XElement("TopicStatus", t.Status),
                        New XElement("CreationAuthor", t.Autor), New XElement("CreationDate", t.CreationDate), New XElement("ModifiedAuthor", t.ModifiedAuthor),
                        New XElement("ModifiedDate", t.ModifiedDate), New XElement("Description", t.MangelText),
                        New XElement("Position", New XAttribute("X", t.X), New XAttribute("Y", t.Y), New XAttribute("Z", t.Z))))
                    Using w As New IO.StreamWriter(zip.CreateEntry(folder & "/markup.bcf").Open)
                        w.Write(markup.ToString)
                    End Using
                    For Each f In If(t.Dokumente, New List(Of String))
                        IO.Compression.ZipFileExtensions.CreateEntryFromFile(zip, f, folder & "/" & IO.Path.GetFileName(f))
                    Next
                Next
            End Using
        End Sub
    End Class
End Namespace

Namespace TORTERIO.BLL.Baudoku
    ''' <summary>Sizes of the plan images in defect reports.</summary>
    Public Class BaudokuReportSettings
        Public Property DrawIconMarker As Boolean = True
        Public Property PlanOverviewDepth As Integer
        Public Property PlanOverviewCadWidth As Double
        Public Property PlanOverviewCadHeight As Double
        Public Property PlanOverviewImgWidth As Integer
        Public Property PlanOverviewImgHeight As Integer
        Public Property PlanSnipCadWidth As Double
        Public Property PlanSnipCadHeight As Double
        Public Property PlanSnipImgWidth As Integer
        Public Property PlanSnipImgHeight As Integer

        ''' <summary>Sets the sizes not given to the web configuration's or the built-in ones.</summary>
        Public Sub SetDefaultsFromWebConfig(ds As TORTERIODataSource)
            If PlanOverviewCadWidth = 0 Then PlanOverviewCadWidth = 100 : PlanOverviewCadHeight = 70
            If PlanOverviewImgWidth = 0 Then PlanOverviewImgWidth = 800 : PlanOverviewImgHeight = 560
            If PlanSnipCadWidth = 0 Then PlanSnipCadWidth = 20 : PlanSnipCadHeight = 14
            If PlanSnipImgWidth = 0 Then PlanSnipImgWidth = 400 : PlanSnipImgHeight = 280
        End Sub
    End Class

    Public Class BaudokuReportParam
        Public Property Settings As BaudokuReportSettings
    End Class
End Namespace

Namespace TORTERIO.BLL.Common
    ''' <summary>Keys of the plan's objects; the rooms are the polylines with the room floor trade.</summary>
    Public Class ObjectKeyProvider
        Public Enum GewerkIds
            ' The rooms' trade: ucPointCloudView selects rooms by GewerkID 49, and ucBaudokMain links a camera's room with 49.
            Raumboden = 49
            Wand = 2
        End Enum

        Friend Shared Function Rooms() As IEnumerable(Of TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase)
            Return XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.Cast(Of TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase).Where(Function(o) o.GewerkID = GewerkIds.Raumboden AndAlso o.RKVId IsNot Nothing)
        End Function

        ''' <summary>The floors of the rooms on the plan: the first 14 characters of their RKV ids.</summary>
        Public Shared Function GetFloorIds_FromROOMs_Arr() As String()
            Return Rooms.Where(Function(r) r.RKVId.Length >= 14).Select(Function(r) r.RKVId.Substring(0, 14)).Distinct.ToArray
        End Function

        ''' <summary>The properties of the rooms on the plan: the first 6 characters of their RKV ids.</summary>
        Public Shared Function GetLiegIds_FromROOMs_Arr() As String()
            Return Rooms.Where(Function(r) r.RKVId.Length >= 6).Select(Function(r) r.RKVId.Substring(0, 6)).Distinct.ToArray
        End Function
    End Class
End Namespace

Namespace TORTERIO.BLL.Baudoku
    Public Class Base
        ''' <summary>The host's point-cloud data: stubs/Host/Pointcloud, which the build copies into the program's folder.</summary>
        Public Shared ReadOnly Property PointcloudPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Pointcloud")
        Public Shared ReadOnly Property GeometryPath As String = IO.Path.Combine(PointcloudPath, "geometries")

        Public Shared Function Check360KameraBlockName(blockName As String) As Boolean
            Return blockName = "AL_FO_STANDPUNKT_360"
        End Function

        ''' <summary>Whether the block is the plain camera standpoint (the 360° one when is360).</summary>
        Public Shared Function CheckKameraBlockName(blockName As String, Optional is360 As Boolean? = Nothing) As Boolean
            Return If(is360.GetValueOrDefault, Check360KameraBlockName(blockName), blockName = "AL_FO_STANDPUNKT")
        End Function
    End Class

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

    ''' <summary>A photo of the construction documentation: a stored document (DocId) or a file in the plan's photo folder.</summary>
    Public Class BauFoto
        Public Property IsDoc As Boolean
        Public Property DocId As Integer
        Public Property FotoPath As String
        Public Property FotoNameWihtoutThumb As String
        Public Property FotoBaudokuDirName As String
        Public Property Image As Image
    End Class

    ''' <summary>A 360° photo taken at a camera standpoint.</summary>
    Public Class BauFoto360
        Inherits BauFoto
        Public Property FotoDate As Date?
        Public Property FotoParentFolder As String
        Public Property StandpunktRkvId As String
        Public Property ZuRaumId As String
        Public Property CanDelete As Boolean
        ''' <summary>Degrees by which the photo's north differs from the plan's.</summary>
        Public Property Winkelkorretur As Double

        ''' <summary>Sets Winkelkorretur to the stored turn of the standpoint's camera (if stored) and gives it.</summary>
        Public Function GetWinkelKorrektur(ds As TORTERIODataSource) As Double
            Dim r = ds.Rows("BAUDOK_KAMERA_POS", "RKV_ID", If(StandpunktRkvId, "")).FirstOrDefault
            If r IsNot Nothing Then Winkelkorretur = CDbl(r("ROTATION"))
            Return Winkelkorretur
        End Function
    End Class

    ''' <summary>A 360° camera standpoint.</summary>
    Public Class Cam360
        Public Property RKVID As String
    End Class

    ''' <summary>A spot in a 360° photo: direction (angle, pitch), kind and what it points at.</summary>
    Public Class HotSpot
        Public Property point As Cam360
        Public Property BaseJumpPoint As Cam360
        Public Property title As String
        Public Property description As String
        Public Property angle As Double
        Public Property pitch As Double
        Public Property type As HotSpotType
        Public Property dataRow As DataRow
        Public Property StandpunktRkvID As String
        Public Property Fade As Boolean
        Public Property Scale As Double = 1
        ''' <summary>The catalogue element the spot shows, if any.</summary>
        Public Property doxElement As DOX.Framework.Core.DataElement
    End Class
End Namespace
