Imports CefSharp
Imports GarlaRen.PointCloudViewer

Public Class BrowserTests
    <Fact>
    Public Sub ExecuteJavaScriptFormatsEachValueForThePage()
        Dim frame As New Frame
        Dim prev = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            CEFResourceHandler.ExecuteJavaScript(frame, "f({0},{1},{2},{3},{4},{5});", 1.5, 2.25F, True, New JsonText("{""a"":1}"), 3, "it's ""x""")
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = prev
        End Try
        Assert.Equal({"f(1.5,2.25,true,{""a"":1},'3','it\u0027s \""x\""');"}, frame.Scripts)
        ' Without a frame nothing is run.
        CEFResourceHandler.ExecuteJavaScript(Nothing, "f();")
    End Sub

    ''' <summary>What the browser gets for a URL: MIME type, a space and the text.</summary>
    Private Shared Function Serve(handler As CEFResourceHandler, url As String) As String
        Dim request As New Request With {.Url = url}
        Dim res = DirectCast(handler.GetResourceRequestHandler(Nothing, Nothing, Nothing, request, True, False, "", False).GetResourceHandler(Nothing, Nothing, Nothing, request), ResourceHandler)
        Return res.MimeType & " " & New StreamReader(res.Stream).ReadToEnd
    End Function

    <Fact>
    Public Sub The360PageAndItsViewerComeFromTheResources()
        Dim handler As New CEFResourceHandler
        handler.AddResource("http://localhost/Pannellum/", "Index.html")
        Assert.StartsWith("text/html <!DOCTYPE html>", Serve(handler, "http://localhost/Pannellum/"))
        Assert.StartsWith("application/javascript // Pannellum 2.5.7", Serve(handler, "http://localhost/Pannellum/pannellum_js.js"))
        Assert.StartsWith("text/css /* Pannellum 2.5.7", Serve(handler, "http://localhost/Pannellum/pannellum_css.css"))
    End Sub

    <Fact>
    Public Sub ThePointCloudPageComesFromTheHostsData()
        Dim handler As New CEFResourceHandler
        handler.AddUrl("http://localhost/Pointcloud/", Function() TORTERIO.BLL.Baudoku.Base.PointcloudPath, CEFResourceHandler.HANDLER_POINTCLOUD)
        Assert.Contains("var PoViewerInterface", Serve(handler, "http://localhost/Pointcloud/"))
    End Sub

    <Fact>
    Public Sub NoContextMenuInTheBrowser()
        Dim model As New MenuModel
        model.Items.AddRange({"Back", "Reload"})
        Dim handler As IContextMenuHandler = New CEFMenuHandler
        handler.OnBeforeContextMenu(Nothing, Nothing, Nothing, Nothing, model)
        Assert.Empty(model.Items)
        Assert.False(handler.RunContextMenu(Nothing, Nothing, Nothing, Nothing, model, Nothing))
    End Sub
End Class
