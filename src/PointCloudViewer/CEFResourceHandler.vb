' Serves browser requests from registered URL prefixes and answers them from disk folders,
' embedded string resources or caller-supplied byte callbacks. Callers register prefixes with
' AddUrl, AddResource or AddDynamicResource, and CefSharp then asks GetResourceRequestHandler for
' each request, which picks the matching prefix and branches on its handler kind. The point-cloud
' kind shares the distance range and colour state with GetStreamForFile, so LAS/LAZ files are
' recoloured along the gradient that RecalculateColorList builds. FormatJavascript and
' ExecuteJavaScript turn .NET values into JavaScript literals for calls back into the page.
Imports CefSharp
Imports url = System.Net.WebUtility

Namespace PointCloudViewer
    Public Class CEFResourceHandler
        Implements IResourceRequestHandlerFactory
        Implements ComponentModel.INotifyPropertyChanged


        ''' <summary>
        ''' Handler kinds stored per prefix in m_UrlHandlers; GetResourceRequestHandler uses -1
        ''' internally to mean that no prefix matched.
        ''' </summary>
        Public Const HANDLER_DEFAULT As Integer = 0
        Public Const HANDLER_RESOURCE As Integer = 1
        Public Const HANDLER_POINTCLOUD As Integer = 2
        Public Const HANDLER_DYNAMIC As Integer = 3

        ''' <summary>
        ''' Compared against the relative file name after slashes are turned into backslashes, so
        ''' the trailing backslash must stay.
        ''' </summary>
        Private Const PointCloudsSubFolder = "pointclouds\"
        Private m_MinDist As Double? = Nothing
        Private m_MaxDist As Double? = Nothing
        Private m_MinDistColor As Color = Color.FromArgb(255, 0, 255, 0)
        Private m_MaxDistColor As Color = Color.FromArgb(255, 255, 0, 0)
        ''' <summary>
        ''' All three dictionaries are keyed by the lowercased URL prefix, and requests are
        ''' lowercased before being matched against them.
        ''' </summary>
        Private m_UrlDictionary As New Dictionary(Of String, GetPath)
        Private m_UrlHandlers As New Dictionary(Of String, Integer)
        Private m_ContentDictionary As New Dictionary(Of String, GetContent)

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Public Delegate Function GetPath() As String

        Public Delegate Function GetContent(filename As String) As Byte()


        Public ReadOnly Property PointcloudUrl As String

        Public ReadOnly Property GeometryUrl As String


        Public Property MinDist As Double?
            Get
                Return m_MinDist
            End Get
            Set(value As Double?)
                m_MinDist = value
                ' Each setter rebuilds the gradient, but none of them raises PropertyChanged; only
                ' the auto-fill from a .minmax file in GetResourceRequestHandler does.
                RecalculateColorList()
            End Set
        End Property

        Public Property MaxDist As Double?
            Get
                Return m_MaxDist
            End Get
            Set(value As Double?)
                m_MaxDist = value
                RecalculateColorList()
            End Set
        End Property


        Public Property MinDistColor As Color
            Get
                Return m_MinDistColor
            End Get
            Set(value As Color)
                m_MinDistColor = value
                RecalculateColorList()
            End Set
        End Property

        Public Property MaxDistColor As Color
            Get
                Return m_MaxDistColor
            End Get
            Set(value As Color)
                m_MaxDistColor = value
                RecalculateColorList()
            End Set
        End Property


        ''' <summary>
        ''' Stays at its previous value, Nothing at first, until both distances are set.
        ''' </summary>
        Public Property colorList As List(Of System.Drawing.Color)

        ''' <summary>
        ''' Dictionary.Add throws if the same prefix is registered twice, whatever its letter case.
        ''' </summary>
        Public Sub AddUrl(tUrl As String, folderFunc As GetPath, Optional specialHandler As Integer = HANDLER_DEFAULT)
            m_UrlDictionary.Add(tUrl.ToLower, folderFunc)
            m_UrlHandlers.Add(tUrl.ToLower, specialHandler)
        End Sub

        Public Sub AddResource(tUrl As String, tIndexName As String)
            AddUrl(tUrl, Function() tIndexName, HANDLER_RESOURCE)
        End Sub

        Public Sub AddDynamicResource(tUrl As String, contentFunc As GetContent)
            ' The "/" folder only has to be non-blank so that the request passes the
            ' matched-prefix check; the bytes come from contentFunc.
            AddUrl(tUrl, Function() "/", HANDLER_DYNAMIC)
            m_ContentDictionary.Add(tUrl.ToLower, contentFunc)
        End Sub

        Public ReadOnly Property HasHandlers As Boolean Implements IResourceRequestHandlerFactory.HasHandlers
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' When several prefixes match, the one enumerated last overwrites the earlier ones. A
        ''' matched prefix whose branch produces nothing still gets an empty HTML page, and an
        ''' exception is logged and ends in Nothing.
        ''' </summary>
        Public Function GetResourceRequestHandler(browserControl As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest, isNavigation As Boolean, isDownload As Boolean, requestInitiator As String, ByRef disableDefaultHandling As Boolean) As IResourceRequestHandler Implements IResourceRequestHandlerFactory.GetResourceRequestHandler
            Dim matchedUrl As String = ""
            Dim folderName As String = ""
            Dim specialHandler As Integer = -1
            Dim fileName As String

            Try
                For Each kvp In m_UrlDictionary
                    If request.Url.ToLower.StartsWith(kvp.Key) Then
                        matchedUrl = kvp.Key
                        folderName = kvp.Value.Invoke
                        If m_UrlHandlers.ContainsKey(kvp.Key) Then
                            specialHandler = m_UrlHandlers(kvp.Key)
                        End If
                    End If
                Next

                ' A GetPath callback that returns a blank folder skips every branch but still
                ' reaches the empty-page fallback, because a prefix did match.
                If Not String.IsNullOrWhiteSpace(matchedUrl) AndAlso Not String.IsNullOrWhiteSpace(folderName) AndAlso specialHandler > -1 Then
                    disableDefaultHandling = True

                    Select Case specialHandler
                        Case HANDLER_POINTCLOUD,
                            HANDLER_DEFAULT
                            fileName = request.Url.Substring(matchedUrl.Length)
                            fileName = System.Net.WebUtility.UrlDecode(fileName)
                            fileName = fileName.Replace("/", "\")
                            If fileName.StartsWith("\") Then fileName = fileName.Substring(1)

                            Dim neuerfilename As String = IO.Path.Combine(folderName, fileName)

                            ' An empty or one-character remainder, such as a bare "/", serves
                            ' Index.html from the folder.
                            If fileName.Length < 2 Then
                                neuerfilename = IO.Path.Combine(folderName, "Index.html")
                            End If

                            ' This check runs on the combined path after URL decoding, so encoded
                            ' ".." segments are caught as well.
                            Dim insideFolder As Boolean = IsInsideFolder(folderName, neuerfilename)

                            If insideFolder AndAlso specialHandler = HANDLER_POINTCLOUD Then
                                If fileName.StartsWith(PointCloudsSubFolder) AndAlso neuerfilename.EndsWith("cloud.js") Then
                                    ' Missing distances are filled only once, from the first
                                    ' cloud.js that has a .minmax file; values already set are
                                    ' never overwritten.
                                    If MinDist Is Nothing OrElse MaxDist Is Nothing Then

                                        Dim parts() As String = neuerfilename.Split("\")
                                        ' Uses the cloud's folder name as the file name: "...\site
                                        ' A\cloud.js" gives "...\site A\site A.minmax".
                                        Dim minmaxFn As String = IO.Path.Combine(neuerfilename.Substring(0, neuerfilename.Length - "cloud.js".Length), parts(parts.Length - 2) & ".minmax")

                                        If IO.File.Exists(minmaxFn) Then
                                            Dim minmax() As Double = LasFile.ReadMinMaxFile(minmaxFn)

                                            If MinDist Is Nothing Then
                                                MinDist = minmax(0)
                                                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("MinDist"))
                                            End If
                                            If MaxDist Is Nothing Then
                                                MaxDist = minmax(1)
                                                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("MaxDist"))
                                            End If
                                            RecalculateColorList()
                                        End If
                                    End If
                                End If
                            End If

                            ' A file outside the folder or missing on disk falls through to the
                            ' empty-page fallback.
                            If insideFolder AndAlso IO.File.Exists(neuerfilename) Then
                                Return New CEFRequestHandler(New ResourceHandler With {
                                .MimeType = TORTERIO.BLL.MimeTypeMappings.GetMimeForFile(neuerfilename),
                                .StatusCode = 200,
                                .StatusText = "OK",
                                .Stream = GetStreamForFile(neuerfilename)
                                })
                            End If


                        Case HANDLER_RESOURCE

                            fileName = request.Url.Substring(matchedUrl.Length)
                            fileName = System.Net.WebUtility.UrlDecode(fileName)
                            fileName = fileName.Replace("/", "\")
                            If fileName.StartsWith("\") Then fileName = fileName.Substring(1)
                            ' With no path after the prefix, the index name given to AddResource
                            ' is looked up instead.
                            If fileName.Length < 2 Then fileName = folderName

                            Dim strName As String = IO.Path.GetFileNameWithoutExtension(fileName)
                            ' Only the base name is used as the resource key, so "js/main.js"
                            ' looks up "main". Non-string resources are not served.
                            Dim s As Object = My.Resources.ResourceManager.GetObject(strName)
                            If TypeOf s Is String Then
                                Return New CEFRequestHandler(New ResourceHandler With {
                                .MimeType = TORTERIO.BLL.MimeTypeMappings.GetMimeForFile(fileName),
                                .StatusCode = 200,
                                .StatusText = "OK",
                                .Stream = New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(CStr(s)))
                                })
                            End If

                        Case HANDLER_DYNAMIC
                            Dim s As String = request.Url.Substring(matchedUrl.Length)
                            s = System.Net.WebUtility.UrlDecode(s)

                            ' If no callback is stored, control falls through to the empty-page
                            ' fallback; a Nothing buffer instead returns Nothing straight away.
                            If m_ContentDictionary.ContainsKey(matchedUrl) AndAlso m_ContentDictionary(matchedUrl) IsNot Nothing Then
                                Dim buf() As Byte = m_ContentDictionary(matchedUrl).Invoke(s)
                                If buf IsNot Nothing Then
                                    Return New CEFRequestHandler(New ResourceHandler With {
                                        .MimeType = TORTERIO.BLL.MimeTypeMappings.GetMimeForFile(s),
                                        .StatusCode = 200,
                                        .StatusText = "OK",
                                        .Stream = New IO.MemoryStream(buf)
                                        })
                                Else
                                    Return Nothing
                                End If
                            End If

                    End Select
                End If

                ' Reached for any matched prefix whose branch did not return, so matched URLs get
                ' a blank page rather than default loading.
                If specialHandler > -1 Then
                    Return New CEFRequestHandler(New ResourceHandler With {
                    .MimeType = TORTERIO.BLL.MimeTypeMappings.GetMimeForFile("Index.html"),
                    .StatusCode = 200,
                    .StatusText = "OK",
                    .Stream = New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes("<html></html>"))
                    })
                End If
            Catch ex As Exception
                TORTERIO.LogHandler.LogError(GetType(CEFResourceHandler), "Fehler im CEFResourceHandler " & vbNewLine & ex.Message, ex)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' The added trailing separator makes base "C:\data" reject "C:\data2\x". GetFullPath
        ''' resolves ".." first, so "C:\data\..\secret" becomes "C:\secret" and fails the prefix
        ''' test.
        ''' </summary>
        Private Shared Function IsInsideFolder(baseFolder As String, filePath As String) As Boolean
            Dim basePath As String = IO.Path.GetFullPath(baseFolder)
            If Not basePath.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then basePath &= IO.Path.DirectorySeparatorChar
            Dim fullPath As String = IO.Path.GetFullPath(filePath)
            Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function GetStreamForFile(filePath As String) As IO.Stream
            ' Only LAS/LAZ files are recoloured, and only when both distances are known;
            ' everything else, and those files without a range, are read whole into memory.
            If IO.Path.GetExtension(filePath).ToLower() = ".las" OrElse IO.Path.GetExtension(filePath).ToLower() = ".laz" Then

                If Me.MinDist IsNot Nothing AndAlso Me.MaxDist IsNot Nothing Then
                    ' Min/Max accept a range given in either order, for example MinDist 10 and
                    ' MaxDist 2 give the range 2..10.
                    Dim minDist As Double = Math.Min(m_MinDist.Value, m_MaxDist.Value)
                    Dim maxDist As Double = Math.Max(m_MinDist.Value, m_MaxDist.Value)
                    Return CloudPoint.ConvertColorsInLASFile(filePath, minDist, maxDist, Me.colorList)
                End If
            End If
            Return New IO.MemoryStream(IO.File.ReadAllBytes(filePath))
        End Function

        ''' <summary>
        ''' Uses the same normalised order as GetStreamForFile, so the gradient and the recolouring
        ''' agree on which end is the minimum.
        ''' </summary>
        Private Sub RecalculateColorList()
            If m_MinDist IsNot Nothing AndAlso m_MaxDist IsNot Nothing Then
                Dim minDist As Double = Math.Min(m_MinDist.Value, m_MaxDist.Value)
                Dim maxDist As Double = Math.Max(m_MinDist.Value, m_MaxDist.Value)
                colorList = PointCloudMath.GetColorArray(minDist, maxDist, MinDistColor, MaxDistColor)
            End If
        End Sub

        Public Shared Sub ExecuteJavaScript(MainFrame As IFrame, jsString As String, ParamArray params() As Object)
            If MainFrame IsNot Nothing Then MainFrame.ExecuteJavaScriptAsync(FormatJavascript(jsString, params), "about:blank", 1)
        End Sub

        ''' <summary>
        ''' Each parameter becomes a JavaScript literal before String.Format fills {0}, {1}, and so
        ''' on, so literal braces in jsString must be doubled. Example: ("f({0},{1},{2})", 1.5,
        ''' True, "a'b") gives "f(1.5,true,'a\'b')".
        ''' </summary>
        Public Shared Function FormatJavascript(jsString As String, ParamArray params() As Object) As String
            Dim lst As New List(Of String)
            For Each itm In params
                If TypeOf itm Is Double Then
                    ' Invariant culture keeps the decimal point, so that 1.5 is not written as
                    ' "1,5" under other locales.
                    lst.Add(CDbl(itm).ToString(System.Globalization.CultureInfo.InvariantCulture))
                ElseIf TypeOf itm Is Single Then
                    lst.Add(CSng(itm).ToString(System.Globalization.CultureInfo.InvariantCulture))
                ElseIf TypeOf itm Is Boolean Then
                    lst.Add(itm.ToString.ToLowerInvariant())
                ElseIf TypeOf itm Is JsonText Then
                    ' Inserted unquoted and unescaped, so the text must already be valid
                    ' JavaScript.
                    lst.Add(CStr(DirectCast(itm, JsonText).text))
                Else
                    If itm Is Nothing OrElse IsDBNull(itm) Then
                        ' Nothing and DBNull become empty text, which leaves an empty gap in the
                        ' formatted call.
                        lst.Add("")
                    Else
                        lst.Add("'" & System.Web.HttpUtility.JavaScriptStringEncode(itm.ToString) & "'")
                    End If
                End If
            Next
            Return String.Format(jsString, lst.ToArray)
        End Function
    End Class

    ''' <summary>
    ''' Wraps text that FormatJavascript should insert verbatim rather than as a quoted string. The
    ''' property has no declared type, so it is stored as Object and converted back with CStr.
    ''' </summary>
    Public Class JsonText
        Public Property text
        Public Sub New(text As String)
            Me.text = text
        End Sub
    End Class
End Namespace
