' Stand-in for CefSharp (the Chromium browser wrapper): the types the plug-in's resource and
' menu handlers and its browser views use. No browser engine is rebuilt; Request, Frame and
' MenuModel are plain in-memory objects of the kind the engine hands to the handlers.
Namespace CefSharp

    ''' <summary>The browser control that hosts the pages.</summary>
    Public Interface IWebBrowser
    End Interface

    Public Interface IBrowser
        ReadOnly Property MainFrame As IFrame
        Sub Reload(Optional ignoreCache As Boolean = False)
    End Interface

    Public Interface IFrame
        ReadOnly Property IsMain As Boolean
        Sub ExecuteJavaScriptAsync(code As String, Optional scriptUrl As String = "about:blank", Optional startLine As Integer = 1)
    End Interface

    Public Interface IRequest
        ReadOnly Property Url As String
    End Interface

    Public Interface IResourceHandler
    End Interface

    Public Interface IResourceRequestHandler
        Function GetResourceHandler(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest) As IResourceHandler
    End Interface

    Public Interface IResourceRequestHandlerFactory
        ReadOnly Property HasHandlers As Boolean
        Function GetResourceRequestHandler(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest, isNavigation As Boolean, isDownload As Boolean, requestInitiator As String, ByRef disableDefaultHandling As Boolean) As IResourceRequestHandler
    End Interface

    Public Interface IContextMenuParams
    End Interface

    Public Interface IRunContextMenuCallback
    End Interface

    Public Interface IWindowInfo
    End Interface

    Public Interface IMenuModel
        Function Clear() As Boolean
    End Interface

    Public Interface IContextMenuHandler
        Sub OnBeforeContextMenu(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, parameters As IContextMenuParams, model As IMenuModel)
        Function OnContextMenuCommand(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, parameters As IContextMenuParams, commandId As CefMenuCommand, eventFlags As CefEventFlags) As Boolean
        Sub OnContextMenuDismissed(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame)
        Function RunContextMenu(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, parameters As IContextMenuParams, model As IMenuModel, callback As IRunContextMenuCallback) As Boolean
    End Interface

    Public Enum CefMenuCommand
        NotFound = -1
    End Enum

    <Flags>
    Public Enum CefEventFlags
        None = 0
    End Enum

    ''' <summary>A response served from a stream.</summary>
    Public Class ResourceHandler
        Implements IResourceHandler
        Public Property MimeType As String
        Public Property StatusCode As Integer
        Public Property StatusText As String
        Public Property Stream As IO.Stream
    End Class

    ''' <summary>A request for a URL.</summary>
    Public Class Request
        Implements IRequest
        Public Property Url As String Implements IRequest.Url
    End Class

    ''' <summary>A frame of a page; it keeps the scripts run in it, in order.</summary>
    Public Class Frame
        Implements IFrame
        Public Property IsMain As Boolean Implements IFrame.IsMain
        Public ReadOnly Property Scripts As New List(Of String)

        Public Sub ExecuteJavaScriptAsync(code As String, Optional scriptUrl As String = "about:blank", Optional startLine As Integer = 1) Implements IFrame.ExecuteJavaScriptAsync
            Scripts.Add(code)
        End Sub
    End Class

    ''' <summary>A context menu's entries, by label.</summary>
    Public Class MenuModel
        Implements IMenuModel
        Public ReadOnly Property Items As New List(Of String)

        Public Function Clear() As Boolean Implements IMenuModel.Clear
            Items.Clear()
            Return True
        End Function
    End Class

    Public Class BindingOptions
        Public Shared ReadOnly Property DefaultBinder As New BindingOptions
    End Class

    Public Class JavascriptBindingSettings
        Public Property LegacyBindingEnabled As Boolean
    End Class

    ''' <summary>The .NET objects a page may call, by the name the page uses.</summary>
    Public Class JavascriptObjectRepository
        Private ReadOnly m_Objects As New Dictionary(Of String, Object)
        Public ReadOnly Property Settings As New JavascriptBindingSettings

        Public Sub Register(name As String, objectToBind As Object, Optional isAsync As Boolean = False, Optional options As BindingOptions = Nothing)
            ' A name can be registered once, as in the library.
            m_Objects.Add(name, objectToBind)
        End Sub
    End Class

    Public Class FrameLoadEndEventArgs
        Inherits EventArgs
        Public ReadOnly Property Frame As IFrame

        Public Sub New(frame As IFrame)
            Me.Frame = frame
        End Sub
    End Class

    Public Class CefSettingsBase
        Public Property BrowserSubprocessPath As String
        Public Property LocalesDirPath As String
        Public Property ResourcesDirPath As String
        Public ReadOnly Property CefCommandLineArgs As New Dictionary(Of String, String)
    End Class

    Public NotInheritable Class Cef
        ''' <summary>Nothing until Initialize is called.</summary>
        Public Shared ReadOnly Property IsInitialized As Boolean?

        Public Shared Function Initialize(settings As CefSettingsBase) As Boolean
            ' The library allows one initialisation per process.
            If _IsInitialized.HasValue Then Throw New InvalidOperationException("Cef.Initialize can only be called once per process.")
            _IsInitialized = True
            Return True
        End Function
    End Class

    Public Module WebBrowserExtensions
        ''' <summary>With no browser engine there are no developer tools to open.</summary>
        <Runtime.CompilerServices.Extension>
        Public Sub ShowDevTools(browser As IBrowser, Optional windowInfo As IWindowInfo = Nothing, Optional inspectElementAtX As Integer = 0, Optional inspectElementAtY As Integer = 0)
        End Sub
    End Module
End Namespace

Namespace CefSharp.Handler
    ''' <summary>The default resource request handler: its callbacks keep their defaults; GetResourceHandler gives none.</summary>
    Public Class ResourceRequestHandler
        Implements IResourceRequestHandler

        Protected Overridable Function GetResourceHandler(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest) As IResourceHandler
            Return Nothing
        End Function

        Private Function IResourceRequestHandler_GetResourceHandler(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest) As IResourceHandler Implements IResourceRequestHandler.GetResourceHandler
            Return GetResourceHandler(chromiumWebBrowser, browser, frame, request)
        End Function
    End Class
End Namespace
