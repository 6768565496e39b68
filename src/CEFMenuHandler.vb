''' <summary>
''' Suppresses the right-click menu of a CefSharp browser control. Before any context menu appears,
''' its model is emptied, so no entries remain to show or select. Command handling and running the
''' menu both return False, which leaves them to CefSharp's default handling with nothing to
''' display. Dismissal needs no cleanup.
''' </summary>
Public Class CEFMenuHandler
    Implements CefSharp.IContextMenuHandler


    Sub OnBeforeContextMenu(browserControl As CefSharp.IWebBrowser, browser As CefSharp.IBrowser, frame As CefSharp.IFrame, parameters As CefSharp.IContextMenuParams, model As CefSharp.IMenuModel) Implements CefSharp.IContextMenuHandler.OnBeforeContextMenu
        model.Clear()
    End Sub

    Function OnContextMenuCommand(browserControl As CefSharp.IWebBrowser, browser As CefSharp.IBrowser, frame As CefSharp.IFrame, parameters As CefSharp.IContextMenuParams, commandId As CefSharp.CefMenuCommand, eventFlags As CefSharp.CefEventFlags) As Boolean Implements CefSharp.IContextMenuHandler.OnContextMenuCommand
        Return False
    End Function

    Sub OnContextMenuDismissed(browserControl As CefSharp.IWebBrowser, browser As CefSharp.IBrowser, frame As CefSharp.IFrame) Implements CefSharp.IContextMenuHandler.OnContextMenuDismissed


    End Sub

    Function RunContextMenu(browserControl As CefSharp.IWebBrowser, browser As CefSharp.IBrowser, frame As CefSharp.IFrame, parameters As CefSharp.IContextMenuParams, model As CefSharp.IMenuModel, callback As CefSharp.IRunContextMenuCallback) As Boolean Implements CefSharp.IContextMenuHandler.RunContextMenu
        Return False
    End Function
End Class
