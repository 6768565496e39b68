' Stand-in for CefSharp.Wpf's ChromiumWebBrowser and CefSettings. The control renders nothing
' (no browser engine is rebuilt): it becomes initialized when it is loaded into a window, and a
' Load ends at once with FrameLoadEnd for its main frame, which keeps the scripts run in it.
Imports System.Windows
Imports System.Windows.Controls
Imports CefSharp

Namespace CefSharp.Wpf

    Public Class CefSettings
        Inherits CefSettingsBase
    End Class

    Public Class ChromiumWebBrowser
        Inherits Control
        Implements IWebBrowser, IDisposable

        Public Shared ReadOnly IsBrowserInitializedProperty As DependencyProperty = DependencyProperty.Register("IsBrowserInitialized", GetType(Boolean), GetType(ChromiumWebBrowser),
            New PropertyMetadata(False, Sub(d, e) CType(d, ChromiumWebBrowser).OnIsBrowserInitializedChanged(e)))

        Private m_Browser As Browser

        Public Event IsBrowserInitializedChanged As DependencyPropertyChangedEventHandler
        Public Event FrameLoadEnd As EventHandler(Of FrameLoadEndEventArgs)

        Public Property Address As String
        Public Property MenuHandler As IContextMenuHandler
        Public Property ResourceRequestHandlerFactory As IResourceRequestHandlerFactory
        Public ReadOnly Property JavascriptObjectRepository As New JavascriptObjectRepository
        Public ReadOnly Property IsDisposed As Boolean

        Public ReadOnly Property IsBrowserInitialized As Boolean
            Get
                Return CBool(GetValue(IsBrowserInitializedProperty))
            End Get
        End Property

        Private Sub OnIsBrowserInitializedChanged(e As DependencyPropertyChangedEventArgs)
            RaiseEvent IsBrowserInitializedChanged(Me, e)
        End Sub

        Private Sub ChromiumWebBrowser_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            If m_Browser Is Nothing Then
                m_Browser = New Browser(Me)
                ' Initialization here neither navigates to Address nor raises FrameLoadEnd, unlike
                ' CefSharp, which loads a set Address once its browser is created; a Load made
                ' before Loaded only stores the address.
                SetValue(IsBrowserInitializedProperty, True)
            End If
        End Sub

        ''' <summary>Nothing until the browser is initialized.</summary>
        Public Function GetBrowser() As IBrowser
            Return m_Browser
        End Function

        Public Sub Load(url As String)
            Address = url
            If m_Browser IsNot Nothing Then RaiseEvent FrameLoadEnd(Me, New FrameLoadEndEventArgs(m_Browser.MainFrame))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Browser = Nothing
            _IsDisposed = True
        End Sub

        Private Class Browser
            Implements IBrowser
            Private ReadOnly m_Owner As ChromiumWebBrowser

            Public Sub New(owner As ChromiumWebBrowser)
                m_Owner = owner
            End Sub

            Public ReadOnly Property MainFrame As IFrame = New Frame With {.IsMain = True} Implements IBrowser.MainFrame

            Public Sub Reload(Optional ignoreCache As Boolean = False) Implements IBrowser.Reload
                m_Owner.Load(m_Owner.Address)
            End Sub
        End Class
    End Class
End Namespace
