Imports CefSharp
Imports GarlaRen.PointCloudViewer

''' <summary>
''' Calls the handlers' interface methods the way the browser would, with the stub browser types
''' standing in for the real ones.
''' </summary>
Public Class BrowserTests
    <Fact>
    Public Sub ExecuteJavaScriptFormatsEachValueForThePage()
        Dim frame As New Frame
        Dim prev = Threading.Thread.CurrentThread.CurrentCulture
        ' German culture writes 1.5 as "1,5", so the expected "1.5" shows that numbers are
        ' formatted independently of the culture.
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

    <Fact>
    Public Sub NoContextMenuInTheBrowser()
        Dim model As New MenuModel
        model.Items.AddRange({"Back", "Reload"})
        Dim handler As IContextMenuHandler = New CEFMenuHandler
        ' The handler must empty the model, and RunContextMenu then returns False, so CefSharp has
        ' no entries left to show.
        handler.OnBeforeContextMenu(Nothing, Nothing, Nothing, Nothing, model)
        Assert.Empty(model.Items)
        Assert.False(handler.RunContextMenu(Nothing, Nothing, Nothing, Nothing, model, Nothing))
    End Sub

    ' A request as the browser makes it: the factory's request handler hands out the response, or there is none.
    Private Shared Function Serve(h As IResourceRequestHandlerFactory, url As String) As ResourceHandler
        ' The factory gives Nothing when the URL falls under no registered prefix.
        Dim rrh = h.GetResourceRequestHandler(Nothing, Nothing, Nothing, New Request With {.Url = url}, True, False, "", False)
        If rrh Is Nothing Then Return Nothing
        Assert.IsType(Of CEFRequestHandler)(rrh)
        ' The request is not passed again here, so the handler must answer from the URL it
        ' received through the factory.
        Return rrh.GetResourceHandler(Nothing, Nothing, Nothing, Nothing)
    End Function

    Private Shared Function Text(r As ResourceHandler) As String
        ' This reads from the stream's current position, so it assumes the handler leaves the
        ' stream at position 0.
        Return $"{r.StatusCode} {r.MimeType} " & New StreamReader(r.Stream).ReadToEnd
    End Function

    ' Files sit at the folder's top: the handler joins sub-paths with "\", a separator only on Windows.
    <Fact>
    Public Sub FilesOfThePrefixFolderAreServed_UnknownOnesGetTheEmptyPage()
        Using lt As New LasTests
            File.WriteAllText(Path.Combine(lt.Dir, "Index.html"), "<p>start</p>")
            File.WriteAllText(Path.Combine(lt.Dir, "a b.svg"), "<svg/>")
            Dim h As New CEFResourceHandler
            h.AddUrl("http://localhost/Baudoku_Fotos/", Function() lt.Dir)
            Assert.Equal("200 text/html <p>start</p>", Text(Serve(h, "http://localhost/Baudoku_Fotos/")))
            ' The prefix matches regardless of case, and %20 is decoded to a space before the file
            ' is looked up.
            Assert.Equal("200 image/svg+xml <svg/>", Text(Serve(h, "http://localhost/baudoku_fotos/a%20b.svg")))
            ' A missing file still answers 200 with an empty HTML page rather than an error.
            Assert.Equal("200 text/html <html></html>", Text(Serve(h, "http://localhost/Baudoku_Fotos/none.svg")))
            Assert.Null(Serve(h, "http://localhost/Other/Index.html"))
        End Using
    End Sub

    <Fact>
    Public Sub StringResourcesByBareNameAndDynamicBytesAreServed()
        Dim h As New CEFResourceHandler
        h.AddResource("http://localhost/Pannellum/", "Index.html")
        ' The callback receives the decoded file name, and its bytes 65 and 66 come back as the
        ' text AB.
        h.AddDynamicResource("http://localhost/DoxSymbole/", Function(f) If(f = "a b.png", New Byte() {65, 66}, Nothing))
        Assert.StartsWith("200 text/html <!DOCTYPE html>", Text(Serve(h, "http://localhost/Pannellum/")))
        ' The MIME type follows the extension: .js gives application/javascript and .css gives
        ' text/css.
        Assert.StartsWith("200 application/javascript // Pannellum", Text(Serve(h, "http://localhost/Pannellum/pannellum_js.js")))
        Assert.StartsWith("200 text/css /* Pannellum", Text(Serve(h, "http://localhost/Pannellum/pannellum_css.css")))
        Assert.Equal("200 text/html <html></html>", Text(Serve(h, "http://localhost/Pannellum/none.js")))
        Assert.Equal("200 image/png AB", Text(Serve(h, "http://localhost/DoxSymbole/a%20b.png")))
    End Sub

    <Fact>
    Public Sub PointCloudLasComesRecolouredOnceBothBoundsAreSet()
        Using lt As New LasTests
            Dim las = lt.MakeLas("scan.las", 3, 8)
            ' The bounds are given in swapped order, yet the response must still equal the file
            ' recoloured over 1 to 3.
            Dim h As New CEFResourceHandler With {.MinDist = 3, .MaxDist = 1}
            h.AddUrl("http://localhost/Pointcloud/", Function() lt.Dir, CEFResourceHandler.HANDLER_POINTCLOUD)
            Dim r = Serve(h, "http://localhost/Pointcloud/scan.las")
            Assert.Equal(200, r.StatusCode)
            ' The response stream must be a MemoryStream; ToArray returns all of its bytes
            ' whatever its position.
            Assert.Equal(CloudPoint.ConvertColorsInLASFile(las, 1, 3, PointCloudMath.GetColorArray(1, 3)).ToArray, DirectCast(r.Stream, MemoryStream).ToArray)
        End Using
    End Sub
End Class
