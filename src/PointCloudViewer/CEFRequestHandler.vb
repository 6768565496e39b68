Imports CefSharp

Namespace PointCloudViewer
    ''' <summary>
    ''' Hands the ResourceHandler built by CEFResourceHandler to the browser. All other callbacks
    ''' keep the defaults of CefSharp's ResourceRequestHandler.
    ''' </summary>
    Public Class CEFRequestHandler
        Inherits CefSharp.Handler.ResourceRequestHandler

        Private m_ResourceHandler As ResourceHandler

        Public Sub New(resourceHandler As ResourceHandler)
            m_ResourceHandler = resourceHandler
        End Sub

        Protected Overrides Function GetResourceHandler(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest) As IResourceHandler
            Return m_ResourceHandler
        End Function
    End Class
End Namespace
