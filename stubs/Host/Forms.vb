' Stands in for the host's WinForms parts the plug-in uses: the plug-in base control and header, the
' plug-in attributes, the progress window and the report and document dialogs (plain forms that
' hand back what they were given).
Imports System.Windows.Forms
Imports TORTERIO.XMLStructure.XMLDocument

Namespace TORTERIO.PlugInLib
    ''' <summary>Names a plug-in class to the plug-in manager.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class PlugInInfoAttribute
        Inherits Attribute
        Public ReadOnly Property Name As String
        Public ReadOnly Property Visible As Boolean
        Public ReadOnly Property TabName As String

        Public Sub New(name As String, visible As Boolean, tabName As String)
            Me.Name = name : Me.Visible = visible : Me.TabName = tabName
        End Sub
    End Class

    ''' <summary>Names the security object whose policy governs a plug-in.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class SecurityInfoAttribute
        Inherits Attribute
        Public ReadOnly Property Name As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>The control a plug-in shows in the host's tab; the host calls the overridables.</summary>
    Public Class AbstractPlugInUC
        Inherits UserControl

        Public Overridable Function InitializePlugIn(GraphDoc As TORTERIO2DEngine.TORTERIODocuments.ISHGDocument, CurrXMLDoc As XMLDoc) As Boolean
            Return True
        End Function

        Public Overridable Sub SelectedGraphElementsChanged(Elements As TORTERIOCollections.TORTERIOHashArrayList)
        End Sub

        Public Overridable Sub XMLDocChanged(CurrXMLDoc As XMLDoc)
        End Sub
    End Class

    ''' <summary>The title bar of a plug-in.</summary>
    Public Class ucHeader
        Inherits UserControl
        Public Property Title As String
        Public Property ShowReports As Boolean = True
        Public Property ShowHelp As Boolean = True
    End Class
End Namespace

Namespace TORTERIO
    ''' <summary>A small window telling that a long job runs.</summary>
    Public Class WProgress
        Inherits Form

        Public Shared Function ShowProgress(text As String) As WProgress
            Dim w As New WProgress With {.Text = text}
            w.Show()
            Return w
        End Function
    End Class
End Namespace

Namespace TORTERIO.BLL.DRARALIO
    Public Enum ReportWindowStyle
        Filter
    End Enum

    Public Enum EnumReportAusgabe
        Vorschau
    End Enum

    ''' <summary>Asks the caller for a report's data: the window's data in Data, the caller's answer in UpdatedData.</summary>
    Public Class UpdateReportDataSetEventArgs
        Inherits EventArgs
        Public Enum ReportTypes
            MaengelSarch
            UniverseExcel
            ''' <summary>A list report run on the window's data (e.g. "maengel").</summary>
            Liste
        End Enum

        Public Property ReportType As ReportTypes
        Public Property ReportName As String
        Public Property ReportPath As String
        Public Property Data As DataTable
        Public Property UpdatedData As DataTable
    End Class

    ''' <summary>The report window: lists the reports of a folder and asks its owner for their data.</summary>
    Public Class FReports
        Inherits Form
        Public Enum FilterScope
            Maengel
        End Enum

        Public ReadOnly Property ID As Guid = Guid.NewGuid
        Public ReadOnly Property ReportPath As String
        Public Property Filter As FilterScope
        Public ReadOnly Property SQLParameters As New Dictionary(Of String, Object)
        Public Event ArrangeReportWindows As EventHandler
        Public Event MinimizeReportWindows As EventHandler
        Public Event RestoreReportWindows As EventHandler
        Public Event UpdateReportDataSetEvent As EventHandler(Of UpdateReportDataSetEventArgs)

        Public Sub New(reportPath As String, prefix As String, sohlen As String(), connection As System.Data.Common.DbConnection, infoText As String, userName As String, style As ReportWindowStyle, output As EnumReportAusgabe)
            Me.ReportPath = reportPath : Text = prefix & " " & infoText
        End Sub

        ''' <summary>Asks the owner for the data of a report and gives its answer.</summary>
        Public Function RequestData(e As UpdateReportDataSetEventArgs) As DataTable
            RaiseEvent UpdateReportDataSetEvent(Me, e)
            Return e.UpdatedData
        End Function
    End Class

    ''' <summary>The documents dialog of a key (an element, a defect); returns the key it was given.</summary>
    Public Class FDoc
        Inherits Form
        Public ReadOnly Property Key As String
        Public ReadOnly Property AllowWrite As Boolean
        Public ReadOnly Property ZusaetzlicheRkvIds As New List(Of String)
        Public Property DocAssignType As Documents.DocumentAssignType
        Public Property DocAssignPrimaryKey As String

        Public Sub New(ds As XMLStructure.TORTERIODataSource, plugInManager As PlugInLib.PlugInManager, categoryId As Integer, wordId As Integer, key As String, allowWrite As Boolean)
            Me.Key = key : Me.AllowWrite = allowWrite : Text = key
        End Sub
    End Class
End Namespace

Namespace TORTERIO.BLL
    ''' <summary>The location picker: starts at the given RKV id and gives the chosen one by ToString.</summary>
    Public Class StandortSelector
        Inherits Form
        Public Property SelectedRkvId As String

        Public Sub New(ds As XMLStructure.TORTERIODataSource, rkvId As String, modal As Boolean)
            SelectedRkvId = rkvId
        End Sub

        ''' <summary>True after OK, False after Cancel, Nothing before the dialog closed.</summary>
        Public ReadOnly Property NonModualDialogResult As Boolean?
            Get
                If DialogResult = DialogResult.None Then Return Nothing
                Return DialogResult = DialogResult.OK
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return SelectedRkvId
        End Function
    End Class
End Namespace

Namespace TORTERIO.Multimedia.Camera
    ''' <summary>A camera device: its photo is a frame it draws itself.</summary>
    Public Class CameraDevice
        Public ReadOnly Property Photo As Image
            Get
                Dim bmp As New Bitmap(640, 480)
                Using g = Graphics.FromImage(bmp)
                    g.Clear(Color.LightGray)
                    g.DrawString(Date.Now.ToString("G"), SystemFonts.DefaultFont, Brushes.Black, 8, 8)
                End Using
                Return bmp
            End Get
        End Property
    End Class

    ''' <summary>The take-a-photo dialog; the caller reads Camera.Photo after OK.</summary>
    Public Class FCamera
        Inherits Form
        Public ReadOnly Property Camera As New CameraDevice
    End Class
End Namespace
