' Stands in for the host's plan structure: the data source (the host database as an in-memory DataSet
' whose tables the BLL reads and writes), the open plan documents and their themes.
Namespace TORTERIO.XMLStructure
    ''' <summary>The host database: a DataSet holding the tables below; a test or the start example fills them.</summary>
    Public Class TORTERIODataSource
        Inherits XMLDataSource
        Private Shared ReadOnly Schema As String() = {
            "BAUDOK_MANGEL MANGEL_UID:Guid MANGEL_TEXT STATUS:Int32 ATV_STATUS_NUM:Int32 ATV_STATUS_CLOSED:Boolean=False ART_UID FIRMA FIRMA_TEXT Projektnr LIEGID RKV_ID GEWERK GEFAEHRDUNG CRUID:Int32 CHUID:Int32 AUFTRAG_ID:Int32 MASSNAHME_TEXT DRINGLICHKEIT SCHADEN:Boolean MASSNAHME_VERANLDT:DateTime Auftragsnummer:Int32 Langtitel KOMMENTAR Auftraggeber CRDAT:DateTime CHDAT:DateTime",
            "BAUDOK_PROJEKT Projektnr Projektname ProjektDisplay LIEGID RKV_ID veranw_pnr Projektleiter Beteiligte ADMIN_PNR",
            "BAUDOK_MANGEL_ART ART_UID TEXT",
            "BAUDOK_MANGEL_EVENT MANGEL_UID EVENT USER_ID:Int32 DOC_ID:Int32",
            "BAUDOK_360DOKU UID:Guid NAME DISPLAYNAME DESCRIPTION DELETED:Boolean=False CLOUD_URL INFO:Object CRDAT:DateTime CHDAT:DateTime",
            "BAUDOK_MANGEL_POS POS_UID:Guid MANGEL_UID:Guid REF_TYPE:Int32 DWF_NAME DWG_NAME RKV_ID DOC_ID:Int32 DATEINAME DATEIPATH LAYER X:Double Y:Double Z:Double=0 Z_REL:Double DWF_Path ZU_RKV_ID",
            "BAUDOK_KAMERA_POS POS_UID:Guid DWF_NAME X:Double Y:Double Z_REL:Double ROTATION:Double=0 RKV_ID ZU_RKV_ID SYMBOL_NAME IS360:Boolean=True TYPE_ID:Int32",
            "BAUDOK_LOOKUP UID TEXT",
            "FIRMA FIRMA_ID NAME",
            "RAUM RKV_ID STANDORT",
            "MODUL_TEXT MODUL KEY TEXT",
            "PERSON PNR NAME",
            "WEB_CONFIG NAME VALUE",
            "WEB_PLAN PLAN_ID:Guid RKV_ID DWF_NAME",
            "WEB_PLAN_LAYER plan_id:Guid layer_id:Guid",
            "COLUMN_DISPLAY REPORT COLUMN_NAME DISPLAY_NAME",
            "LISTENANSICHT MODUL ANSICHT USER_ID:Int32 SPALTE EIGENSCHAFT WERT",
            "DOKUMENT ID:Int32 DOCID:Int32 KEY_TYPE:Int32 DOC_KEY CATEGORY:Int32 WORD:Int32 NAME LABEL BEZEICHNUNG EXT DATA:Byte[] FILE_CREATE_DATE:DateTime",
            "DOC_CATEGORY ID NAME CODE TEXT",
            "DOC_WORD CATEGORY:Int32 WORD:Int32 TEXT",
            "BENUTZER USER_ID NAME",
            "LIEGENSCHAFT liegid wirtMitLiegID",
            "OBJEKT OBJID BEZ LIEGID",
            "DOX_SYMBOL TYPE_ID:Guid REPRESENTATION:Int32 SYMBOL_NAME",
            "MARKUP_HEADER UID:Guid DWF_NAME NAME STATE GEWERK_ID:Int32",
            "DOX_ELEMENT GUID NAME TYPE_ID:Guid",
            "DOX_POSITION POS_UID:Guid ELEMENT_UID:Guid DWF_NAME X:Double Y:Double Z_REL:Double ROTATION:Double=0 RKV_ID ZU_RKV_ID",
            "DOX_SYMB_REPRESENTATION APPSPACE_UID:Guid USER_ID:Int32 REPRESENTATION:Int32"}

        Public ReadOnly Property DataSet As New DataSet("TORTERIO")

        ''' <summary>Makes the tables; a column is written NAME[:Type][=default], String when no type is given.</summary>
        Public Sub New()
            For Each tableDef In Schema
                Dim parts = tableDef.Split(" "c)
                Dim t = DataSet.Tables.Add(parts(0))
                For Each colDef In parts.Skip(1)
                    Dim nameType = colDef.Split("="c)(0).Split(":"c)
                    Dim col = t.Columns.Add(nameType(0), Type.GetType("System." & If(nameType.Length > 1, nameType(1), "String")))
                    If colDef.Contains("=") Then col.DefaultValue = Convert.ChangeType(colDef.Split("="c)(1), col.DataType)
                Next
            Next
        End Sub

        ''' <summary>The rows of a table whose columns equal the given values (pairs of column and value; strings ignore case).</summary>
        Friend Function Rows(table As String, ParamArray columnValues As Object()) As DataRow()
            Return DataSet.Tables(table).Rows.Cast(Of DataRow).Where(
                Function(r) Enumerable.Range(0, columnValues.Length \ 2).All(
                    Function(i) If(TypeOf columnValues(2 * i + 1) Is String,
                                   String.Equals(r(columnValues(2 * i)).ToString, columnValues(2 * i + 1), StringComparison.OrdinalIgnoreCase),
                                   r(columnValues(2 * i)).Equals(columnValues(2 * i + 1))))).ToArray
        End Function

        ''' <summary>There is no database server: no connection.</summary>
        Public ReadOnly Property Connection As Common.DbConnection

        Public Function GetNewParameter(name As String, value As Object) As Common.DbParameter
            Return New SqlClient.SqlParameter(name, value)
        End Function

        ''' <summary>Given SQL is not run: it gives an empty table.</summary>
        Public Function RunQuery(sql As String, parameters As Common.DbParameter()) As DataTable
            Return New DataTable
        End Function

        ''' <summary>Given SQL is not run: it gives no value.</summary>
        Public Function GetValue(sql As String, parameters As Common.DbParameter()) As Object
            Return Nothing
        End Function

        ''' <summary>Removes the rows of a table whose columns equal the given values.</summary>
        Friend Sub Delete(table As String, ParamArray columnValues As Object())
            For Each r In Rows(table, columnValues)
                r.Delete()
            Next
            DataSet.Tables(table).AcceptChanges()
        End Sub

        ''' <summary>A new table with the given table's columns, holding copies of the rows.</summary>
        Friend Function ToTable(table As String, rows As IEnumerable(Of DataRow)) As DataTable
            Dim result = DataSet.Tables(table).Clone
            For Each r In rows
                result.ImportRow(r)
            Next
            Return result
        End Function
    End Class
End Namespace

Namespace TORTERIO.XMLStructure
    Public Class XMLDataSource
    End Class

    ''' <summary>The open project; the host sets it.</summary>
    Public Class XMLProject
        Public Shared Property ActiveProject As New XMLProject
        Public Property DefaultDataSource As TORTERIODataSource
    End Class
End Namespace

Namespace TORTERIO.XMLStructure.XMLDocument
    ''' <summary>An open plan: its files, graph document and themes. The host sets the current and main plan.</summary>
    Public Class XMLDoc
        Inherits TORTERIO2DEngine.AESuspendable
        Public Shared Property CurrentXMLDoc As XMLDoc
        Public Shared Property MainXMLDoc As XMLDoc

        Public Property XMLPath As String
        Public Property DWGPath As String
        Public Property IsViewportAviable As Boolean
        Public ReadOnly Property GraphDoc As New TORTERIO2DEngine.TORTERIODocuments.ISHGDocument
        Public ReadOnly Property Themes As New TORTERIOCollections.TORTERIOHashArrayList
        ''' <summary>The plan's viewports, counted from 1.</summary>
        Public ReadOnly Property ViewPortCol As New Collection
    End Class

    ''' <summary>A viewport of a CAD plan: the point its view is turned about.</summary>
    Public Class TORTERIOAcadViewport
        Public Property RotationNullPoint As New TORTERIOGeometrics.TORTERIOPoint
    End Class
End Namespace

Namespace TORTERIO.XMLStructure
    ''' <summary>A theme: named data fields shown for graph objects.</summary>
    Public Class ISHTheme
        Public Enum ThemeFieldCols
            Name
            DisplayName
            TypeInt
        End Enum

        Public Enum ThemeFieldDataTyp
            VarChar
        End Enum

        Public ReadOnly Property ThemeName As String
        Public ReadOnly Property FieldTable As New DataTable("Fields")

        Public Sub New(name As String)
            ThemeName = name
            FieldTable.Columns.Add("Name")
            FieldTable.Columns.Add("DisplayName")
            FieldTable.Columns.Add("TypeInt", GetType(Integer))
        End Sub

        Public Function GetField(name As String) As DataRow
            Return FieldTable.Rows.Cast(Of DataRow).FirstOrDefault(Function(r) r(ThemeFieldCols.Name).ToString = name)
        End Function

        Public Sub AddField(row As DataRow)
            FieldTable.Rows.Add(row)
        End Sub
    End Class
End Namespace
