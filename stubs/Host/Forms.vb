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
    Public Class UpdateReportDataSetEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>The report window.</summary>
    Public Class FReports
        Inherits Form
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
