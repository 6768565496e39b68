' Stands in for the host's plug-in library: the plug-in manager (view refresh, published information,
' element data providers, the plug-in switch, the app-data folder) and the security provider with its
' current user. State is kept in memory.
Imports TORTERIO.XMLStructure.XMLDocument

Namespace TORTERIO.PlugInLib
    Public Class PlugInManager
        Public Shared ReadOnly Property Instance As New PlugInManager
        ''' <summary>The host's folder for plug-in data (MangelImages ...).</summary>
        Public Shared Property AppDataPath As String = IO.Path.Combine(IO.Path.GetTempPath, "TORTERIO")
        Public Shared ReadOnly Property PluginSwitch As New PlugInSwitcher
        Public ReadOnly Property SecurityProvider As New DRARALIOSecure.DRARALIOSecurityProvider
        Public ReadOnly Property ElementsDataProviders As New Dictionary(Of String, ElementsDataProvider)

        Public Shared Property ReportsPath As String = IO.Path.Combine(AppDataPath, "Reports")
        ''' <summary>The 360° tour template, where the plug-in's template update unpacks it.</summary>
        Public Shared Property BaudokuTemplatePath As String = IO.Path.Combine(AppDataPath, "360_Rundgang")
        Public Shared Property LibCefPath As String = IO.Path.Combine(AppDataPath, "cef")
        ''' <summary>The loaded plug-ins by type name.</summary>
        Public ReadOnly Property PlugIns As New Dictionary(Of String, PlugInEntry)
        ''' <summary>The element last zoomed to.</summary>
        Public Property ZoomedElement As Object

        ''' <summary>Whether the browser engine's library is installed.</summary>
        Public Shared ReadOnly Property LibCefExists As Boolean
            Get
                Return IO.File.Exists(IO.Path.Combine(LibCefPath, "libcef.dll"))
            End Get
        End Property

        ''' <summary>Redraws the plan; the stand-in draws it only on GetBitmap.</summary>
        Public Sub RefreshDWFView()
        End Sub

        Public Sub UpdateView()
            RefreshDWFView()
        End Sub

        Public Sub ZoomOnElement(element As Object, viewDistance As Double)
            ZoomedElement = element
            RefreshDWFView()
        End Sub

        ''' <summary>Zooms on the element given by key, RKV id, HID or handle (the first one given).</summary>
        Public Sub ZoomOnElement(key As String, rkvId As String, hid As String, handle As String, viewDistance As Double, selectIt As Boolean)
            ZoomOnElement({key, rkvId, hid, handle}.FirstOrDefault(Function(s) s <> ""), viewDistance)
        End Sub

        ''' <summary>The current plan drawn onto a bitmap.</summary>
        Public Function GetBitmap() As Image
            Dim bmp As New Bitmap(800, 600)
            Using g = Graphics.FromImage(bmp)
                For Each o As TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase In XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects
                    o.Draw(g)
                Next
            End Using
            Return bmp
        End Function

        ''' <summary>Opens the plan (its .xml beside the given file) as the current plan; the plan already open (same .dwf name) stays as it is.</summary>
        Public Sub OpenDrawingWaitForNew(path As String)
            If XMLDoc.CurrentXMLDoc IsNot Nothing AndAlso BLL.FMBauDoku.MangelPosition.DwfFileNameFromPath(XMLDoc.CurrentXMLDoc.XMLPath) = BLL.FMBauDoku.MangelPosition.DwfFileNameFromPath(path) Then Return
            XMLDoc.CurrentXMLDoc = New XMLDoc With {.XMLPath = path & ".xml", .DWGPath = IO.Path.ChangeExtension(path, ".dwg")}
            If XMLDoc.MainXMLDoc Is Nothing Then XMLDoc.MainXMLDoc = XMLDoc.CurrentXMLDoc
        End Sub

        ''' <summary>Asks the other plug-ins; none answers in the stand-in.</summary>
        Public Function QueryInformation(query As String, target As String, source As String) As Object
            Return Nothing
        End Function

        ''' <summary>Tells the other plug-ins; none listens in the stand-in.</summary>
        Public Sub PublishInformation(topic As String, target As String, data As Object, param As Object)
        End Sub
    End Class

    Public Class PlugInEntry
        Public Property TabName As String
    End Class

    ''' <summary>Brings another plug-in to the front, showing the given item.</summary>
    Public Class PlugInSwitcher
        Public Property CurrentAuftragId As Integer

        ''' <summary>Shows the defect in the construction documentation, which listens for the session value.</summary>
        Public Sub SwitchPluginBaudokumentationMangel(mangelUid As String)
            SessionService.Set("FOTODOK_GoToMangel", mangelUid)
        End Sub

        Public Sub SwitchPluginAuftragsverwaltung(auftragId As Integer)
            CurrentAuftragId = auftragId
        End Sub
    End Class

    ''' <summary>Hands a plan's element data to the host's data views.</summary>
    Public Class ElementsDataProvider
        Public Property LastPublished As XMLDoc

        Public Sub PublishAll(doc As XMLDoc)
            LastPublished = doc
        End Sub
    End Class
End Namespace

Namespace TORTERIO.PlugInLib.Infrastructure
    ''' <summary>Names of the host's property-service settings.</summary>
    Public Class Configs
        Public Const RKVView_Baudokumentation_Update360Template As String = "RKVView.Baudokumentation.Update360Template"
    End Class
End Namespace

Namespace DRARALIOSecure
    Public Class DRARALIOUser
        Public Property ID As Integer
        Public Property PNR As String
        Public Property Name As String
    End Class

    ''' <summary>What a user may do with a security object; GroupLevel grades the user's group: a lower level grants more.</summary>
    Public Class DRARALIOSecurityPolicy
        Public Property AllowRead As Boolean
        Public Property AllowWrite As Boolean
        Public Property GroupLevel As Integer
    End Class

    ''' <summary>The current user and the policies the settings give; without a setting a policy allows nothing.</summary>
    Public Class DRARALIOSecurityProvider
        Public Shared Property CurrentUser As New DRARALIOUser
        ''' <summary>Policies by security object name, or name and project (RKV id) as "name|rkvId".</summary>
        Public Shared ReadOnly Property Policies As New Dictionary(Of String, DRARALIOSecurityPolicy)

        Public Shared Function GetInheritedSecPolicy(name As String) As DRARALIOSecurityPolicy
            Return If(Policies.ContainsKey(name), Policies(name), New DRARALIOSecurityPolicy With {.GroupLevel = Integer.MaxValue})
        End Function

        Public Shared Function GetInheritedSecPolicyProjectDependend(name As String, rkvId As String) As DRARALIOSecurityPolicy
            Return If(Policies.ContainsKey(name & "|" & rkvId), Policies(name & "|" & rkvId), GetInheritedSecPolicy(name))
        End Function
    End Class
End Namespace
