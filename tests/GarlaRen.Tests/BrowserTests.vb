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
