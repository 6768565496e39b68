' Hosts a ucBaudokMain view inside an ElementHost below a plug-in header, registers the Mangel and
' Kamera360 script icon handlers with the graphics engine and forwards host notifications to them.
' The constructor captures the active project's default data source and loads the module texts for
' the header title and tab name. Load then builds the header and the view and hooks an external
' draw delegate into the current graph document. On a selection or XML document change, the
' handlers and the view are updated first, the draw delegate is registered again, and only then
' are the shared internal events raised for other listeners.
Imports System.ComponentModel
Imports TORTERIO
Imports TORTERIO.BLL
Imports TORTERIO.Common.Enumerations
Imports TORTERIO.PlugInLib
Imports TORTERIO.TORTERIO2DEngine.TORTERIODocuments
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
<PlugInInfo(BaudokMain.ProvidedName, True, BaudokMain.ProvidedName)>
<SecurityInfo(BaudokMain.ProvidedName)>
Public Class BaudokMain
    Inherits PlugInLib.AbstractPlugInUC

#Region "Member"
    ''' <summary>
    ''' Serves as the plug-in and security key, the key for the module text lookup and the name
    ''' under which the external draw delegate is registered.
    ''' </summary>
    Public Const ProvidedName As String = "Baudokumentation"
    Public Const ProvidedNameFotos As String = "BaudokumentationFotos"
    Public Const DebugProvidedName As String = "BaudokumentationDebug"
    Friend Const CryptoPwd As String = "abcdef"
    Friend Const CryptoSalt As String = "zyxwvu"

    ''' <summary>
    ''' Shared across instances and reassigned by LoadIndividuelleTexte on every construction, so
    ''' the most recently constructed instance determines both texts.
    ''' </summary>
    Public Shared p_PlugInUeberschrift As String
    Public Shared p_HeaderUeberschrift As String

    ''' <summary>
    ''' Stays Nothing when the active project has no default data source, and is then passed as
    ''' Nothing to the text lookup and to both script icon handlers.
    ''' </summary>
    Private m_DataSource As XMLStructure.TORTERIODataSource

    Private m_Header As New PlugInLib.ucHeader

    Private m_ucBauDocMain As ucBaudokMain


#End Region


#Region "CTor"

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        If XMLStructure.XMLProject.ActiveProject.DefaultDataSource IsNot Nothing Then
            m_DataSource = XMLStructure.XMLProject.ActiveProject.DefaultDataSource
        End If

        m_Header = New ucHeader

        ' Called after m_Header is created so that the title can be assigned to it; the header is
        ' only added to panTop and docked later, in Load.
        LoadIndividuelleTexte()

    End Sub
#End Region

#Region "Methods"


    ''' <summary>
    ''' Both handlers receive the data source captured in the constructor, so this must run after
    ''' construction.
    ''' </summary>
    Public Overrides Function InitializePlugIn(ByVal GraphDoc As TORTERIO2DEngine.TORTERIODocuments.ISHGDocument, ByVal CurrXMLDoc As XMLStructure.XMLDocument.XMLDoc) As Boolean

        ' Das soll ganz oben stehen, da dies für die MangelScriptIconHandler Verwendung im XMLViewerCreator.vb relevant ist.
        TORTERIO2DEngine.TORTERIOGraphObjects.ISHGScriptIconManager.RegisterHandler(New MangelScriptIconHandler(m_DataSource))
        TORTERIO2DEngine.TORTERIOGraphObjects.ISHGScriptIconManager.RegisterHandler(New Kamera360ScriptIconHandler(m_DataSource))

    End Function

#End Region

#Region "Private Methods"

    Private Sub BaudokMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' The view must exist before RegisterExternalDelegate, because ExternalDraw dereferences
        ' m_ucBauDocMain as soon as the graph document calls it.
        LoadHeader()

        m_ucBauDocMain = New ucBaudokMain

        RegisterExternalDelegate()

        ' Add the UIElementCollection object to the child property of the 
        ' ElementHost control to be added to the form.
        hostMain.Child = m_ucBauDocMain

    End Sub

    Private Sub LoadHeader()
        panTop.Controls.Add(m_Header)
        m_Header.ShowReports = False
        m_Header.ShowHelp = False
        m_Header.Dock = DockStyle.Fill

    End Sub

    ' Temporäre eigene Funktion
    Private Sub LoadIndividuelleTexte()

        Try

            Dim dic As Dictionary(Of String, String)

            dic = FMCommon.GetIndividuelleModulText(Me.m_DataSource, ProvidedName)

            ' A missing key throws, which is caught below and logged; the header title and tab
            ' name then keep their previous values.
            p_PlugInUeberschrift = dic("PlugInUeberschrift")
            p_HeaderUeberschrift = dic("HeaderUeberschrift")

            m_Header.Title = p_HeaderUeberschrift

            ' The plug-in is looked up by this type's full name; if it is not registered the
            ' exception is caught and logged like a missing text.
            PlugInManager.Instance.PlugIns.Item(GetType(BaudokMain).FullName).TabName = p_PlugInUeberschrift


        Catch ex As Exception
            LogHandler.ShowError(GetType(BaudokMain), "Fehler beim Setzen der Texte " & ex.Message, ex)
        End Try

    End Sub

    Private Sub RegisterExternalDelegate()
        Try
            ' Without a graph document there is nothing to draw into; XMLDocChanged calls this
            ' method again, so registration can succeed later.
            If XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc Is Nothing Then
                Exit Sub
            End If

            Dim DelEx As ISHGDocument.ExternalDrawObjects = AddressOf ExternalDraw
            XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.SetExternalDrawObjectsDelegate(ProvidedName, DelEx, 99)

        Catch ex As Exception

        End Try
    End Sub

    Private Sub ExternalDraw(ByVal sender As Object, ByVal e As TORTERIO.TORTERIO2DEngine.TORTERIODocuments.ExternalDrawObjectsEventArgs)


        ' Passes the draw event arguments straight to the point cloud view, which draws into the
        ' plan.
        m_ucBauDocMain.PointCloudView.ExternalDraw(e)

    End Sub


    ''' <summary>
    ''' Zooms on the element, using the ID for all three identifiers, then after each of zoom, view
    ''' update and DWF refresh sleeps and pumps the message loop 21 times so the view can repaint
    ''' before the bitmap is read. This blocks the calling thread for at least 650 ms (350 + 150 +
    ''' 150).
    ''' </summary>
    Public Shared Function GetBitmapFromPlan(RKVID As String, Optional viewDistance As Double = 10) As System.Drawing.Image

        PlugInManager.Instance.ZoomOnElement(RKVID, RKVID, RKVID, Nothing, viewDistance, True)
        System.Windows.Forms.Application.DoEvents()

        Threading.Thread.Sleep(350)

        For i = 0 To 20
            Windows.Forms.Application.DoEvents()
        Next

        PlugInManager.Instance.UpdateView()
        System.Windows.Forms.Application.DoEvents()

        Threading.Thread.Sleep(150)

        For i = 0 To 20
            Windows.Forms.Application.DoEvents()
        Next

        PlugInManager.Instance.RefreshDWFView()
        System.Windows.Forms.Application.DoEvents()

        Threading.Thread.Sleep(150)

        For i = 0 To 20
            Windows.Forms.Application.DoEvents()
        Next

        Return PlugInManager.Instance.GetBitmap()

    End Function

    Friend Shared Event Internal_SelectedGraphElementsChanged As Action(Of TORTERIO.TORTERIOCollections.TORTERIOHashArrayList)

    Friend Shared Event Internal_XMLDocChanged As Action(Of XMLStructure.XMLDocument.XMLDoc)

    Public Shared ReadOnly Property MangelScriptIconHandler As MangelScriptIconHandler
        Get

            ' Returns Nothing when no handler is registered under this key, for example before
            ' InitializePlugIn has run.
            Dim handler As ISHGScriptIconHandlerBase = ISHGScriptIconManager.GetHandler("BAUDOKU_MANGEL")

            If handler IsNot Nothing AndAlso TypeOf handler Is ISHGScriptIconHandlerBase Then
                Return CType(handler, MangelScriptIconHandler)
            Else
                Return Nothing
            End If

        End Get
    End Property

    Public Shared ReadOnly Property Kamera360ScriptIconHandler As Kamera360ScriptIconHandler
        Get

            Dim handler As ISHGScriptIconHandlerBase = ISHGScriptIconManager.GetHandler("Kamera360ScriptIconHandler")
            If handler IsNot Nothing AndAlso TypeOf handler Is ISHGScriptIconHandlerBase Then
                Return CType(handler, Kamera360ScriptIconHandler)
            Else
                Return Nothing
            End If

        End Get
    End Property

#End Region


#Region "OverridableMethods"
    ''' <summary>
    ''' Expects Load to have created m_ucBauDocMain; the view is updated before the event is raised,
    ''' so subscribers observe the updated view.
    ''' </summary>
    Public Overrides Sub SelectedGraphElementsChanged(ByVal Elements As TORTERIO.TORTERIOCollections.TORTERIOHashArrayList)
        m_ucBauDocMain.SelectedGraphElementsChanged(Elements)

        RaiseEvent Internal_SelectedGraphElementsChanged(Elements)
    End Sub


    Public Overrides Sub XMLDocChanged(ByVal CurrXMLDoc As TORTERIO.XMLStructure.XMLDocument.XMLDoc)
        Dim MangelScriptIcon As MangelScriptIconHandler = MangelScriptIconHandler
        If MangelScriptIcon IsNot Nothing Then
            ' Passes the 360° documentation info currently shown in the view, so this also depends
            ' on m_ucBauDocMain existing.
            MangelScriptIcon.OnXmlDocChanged(CurrXMLDoc, m_DataSource, Nothing, m_ucBauDocMain.View360.Current360DokuInfo)
        End If

        Dim scriptIconHandler As Kamera360ScriptIconHandler = Kamera360ScriptIconHandler
        If scriptIconHandler IsNot Nothing Then
            scriptIconHandler.OnXmlDocChanged(CurrXMLDoc, m_DataSource)
        End If


        m_ucBauDocMain.XMLDocChanged(CurrXMLDoc)

        ' Registers the draw delegate again so that it is attached to the graph document of the
        ' newly active XML document.
        RegisterExternalDelegate()

        RaiseEvent Internal_XMLDocChanged(CurrXMLDoc)
    End Sub



#End Region


End Class
