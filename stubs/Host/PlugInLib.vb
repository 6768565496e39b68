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
        ''' <summary>Information published to other plug-ins: topic and target.</summary>
        Public ReadOnly Property Published As New List(Of Tuple(Of String, String))
        Public Event ViewRefreshRequested As EventHandler

        Public Sub RefreshDWFView()
            RaiseEvent ViewRefreshRequested(Me, EventArgs.Empty)
        End Sub

        Public Sub PublishInformation(topic As String, target As String, data As Object, param As Object)
            Published.Add(Tuple.Create(topic, target))
        End Sub
    End Class

    ''' <summary>Brings another plug-in to the front, showing the given item.</summary>
    Public Class PlugInSwitcher
        Public Property CurrentMangelUid As String

        Public Sub SwitchPluginBaudokumentationMangel(mangelUid As String)
            CurrentMangelUid = mangelUid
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

Namespace DRARALIOSecure
    Public Class DRARALIOUser
        Public Property ID As Integer
        Public Property PNR As String
        Public Property Name As String
    End Class

    ''' <summary>What a user may do with a security object; GroupLevel grades the user's group.</summary>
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
            Return If(Policies.ContainsKey(name), Policies(name), New DRARALIOSecurityPolicy)
        End Function

        Public Shared Function GetInheritedSecPolicyProjectDependend(name As String, rkvId As String) As DRARALIOSecurityPolicy
            Return If(Policies.ContainsKey(name & "|" & rkvId), Policies(name & "|" & rkvId), GetInheritedSecPolicy(name))
        End Function
    End Class
End Namespace
