''' <summary>
''' The page tests, through the example's pages and tests/site's as tests/run serves them.
''' </summary>
Public Class PageTests
    ''' <summary>
    ''' FORMSHIELD_URL overrides the server address; when it is unset, If falls back to port 8090 on
    ''' the local machine.
    ''' </summary>
    Private Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("FORMSHIELD_URL"), "http://127.0.0.1:8090")
    ''' <summary>
    ''' Each test gets its own client with a cookie container, so cookies set on GetPage go back
    ''' with PostAnswer and picture requests.
    ''' </summary>
    Private ReadOnly _client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer}) With {.BaseAddress = New Uri(BaseUrl)}

    Private Function GetPage(ByVal path As String) As String
        Return _client.GetStringAsync(path).Result
    End Function

    Private Shared Function ImageTag(ByVal page As String) As String
        ' Only an img whose first attribute is id="Shield" matches; with none, Value is an empty
        ' string.
        Return Regex.Match(page, "<img id=""Shield"" [^>]*>").Value
    End Function

    Private Shared Function ImageSource(ByVal page As String) As String
        ' HtmlDecode undoes entities such as the &quot; that ShowsTheChallengeAsAnImage expects in
        ' a path.
        Return HttpUtility.HtmlDecode(Regex.Match(ImageTag(page), "src=""([^""]*)""").Groups(1).Value)
    End Function

    Private Shared Function ClearText(ByVal page As String) As String
        Dim src As String = ImageSource(page)
        ' Everything after the first ? is parsed, so
        ' "/ViewState.aspx?__formShieldID=Shield&text=AB12" gives "AB12"; a src without text, like
        ' Default.aspx's, gives Nothing.
        Return HttpUtility.ParseQueryString(src.Substring(src.IndexOf("?"c) + 1))("text")
    End Function

    ''' <summary>
    ''' Posts the page back with its hidden fields and an answer, as the Check button does.
    ''' </summary>
    Private Function PostAnswer(ByVal path As String, ByVal page As String, ByVal answer As String) As String
        ' Check=Check makes the post read as a click on the Check button, and Answer carries the
        ' typed text.
        Dim fields As New Dictionary(Of String, String) From {{"Answer", answer}, {"Check", "Check"}}
        For Each input As Match In Regex.Matches(page, "<input [^>]*type=""hidden""[^>]*>")
            ' Every hidden input is copied with its decoded value, carrying the page's state back;
            ' a repeated name keeps its last value.
            fields(Regex.Match(input.Value, "name=""([^""]*)""").Groups(1).Value) = HttpUtility.HtmlDecode(Regex.Match(input.Value, "value=""([^""]*)""").Groups(1).Value)
        Next
        Return _client.PostAsync(path, New FormUrlEncodedContent(fields)).Result.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>
    ''' Fetches a picture and checks its content type and size.
    ''' </summary>
    Private Function GetPicture(ByVal src As String, ByVal mediaType As String, ByVal width As Integer, ByVal height As Integer) As Bitmap
        Dim response As HttpResponseMessage = _client.GetAsync(src).Result
        Assert.Equal(mediaType, response.Content.Headers.ContentType.MediaType)
        Dim picture As New Bitmap(response.Content.ReadAsStreamAsync().Result)
        Assert.Equal(New Size(width, height), picture.Size)
        Return picture
    End Function

    <Fact> _
    Public Sub ShowsTheChallengeAsAnImage()
        Dim tag As String = ImageTag(GetPage("/ViewState.aspx"))
        Assert.Contains("src=""/ViewState.aspx?__formShieldID=Shield&", tag)
        Assert.Contains("alt=""Type the text""", tag)
        Assert.Contains("width=""300px""", tag)
        Assert.Contains("height=""60px""", tag)
        Assert.Contains("align=""middle""", tag)
        ' A path ending in a%22b shows the quote from the request path is written into src as
        ' &quot;.
        Assert.Contains("src=""/ViewState.aspx/a&quot;b?__formShieldID=Shield&", ImageTag(GetPage("/ViewState.aspx/a%22b")))
    End Sub

    <Fact> _
    Public Sub ServesThePictureFromTheSamePage()
        Dim src As String = ImageSource(GetPage("/Default.aspx"))
        Assert.StartsWith("/Default.aspx?__formShieldID=Shield&properties=", src)
        ' Default.aspx sends its settings in a properties parameter with no clear text, yet serves
        ' the picture itself.
        Assert.DoesNotContain("&text=", src)
        GetPicture(src, "image/png", 250, 50)
    End Sub

    <Theory> _
    <InlineData("Bmp")> _
    <InlineData("Gif")> _
    <InlineData("Jpeg")> _
    <InlineData("Png")> _
    <InlineData("Tiff")> _
    Public Sub ServesEveryImageFormat(ByVal format As String)
        ' One name serves both as an ImageFormat property and, lower-cased, as the media subtype,
        ' as Jpeg and image/jpeg.
        Dim picture As Bitmap = GetPicture("/Default.aspx?__formShieldID=Shield&text=AB12&pixelFormat=Format24bppRgb&imageFormat=" & format, "image/" & format.ToLowerInvariant(), 250, 50)
        ' The static ImageFormat property is read by reflection and its Guid compared with
        ' RawFormat, so the bytes decode as that format.
        Assert.Equal(CType(GetType(Imaging.ImageFormat).GetProperty(format).GetValue(Nothing), Imaging.ImageFormat).Guid, picture.RawFormat.Guid)
    End Sub

    <Fact> _
    Public Sub ServesThePictureFromAnImageProvider()
        Dim src As String = ImageSource(GetPage("/Provided.aspx"))
        Assert.StartsWith("/Provider.aspx?__formShieldID=Shield&properties=", src)
        GetPicture(src, "image/png", 250, 50)
    End Sub

    <Theory> _
    <InlineData("/ViewState.aspx", False)> _
    <InlineData("/Session.aspx", False)> _
    <InlineData("/FormField.aspx", False)> _
    <InlineData("/ViewState.aspx", True)> _
    <InlineData("/FormField.aspx", True)> _
    Public Sub AcceptsTheRightAnswer(ByVal path As String, ByVal restart As Boolean)
        Dim page As String = GetPage(path)
        If restart Then
            ' Touching Web.config restarts the application before the answer comes back
            IO.File.SetLastWriteTimeUtc(IO.Path.Combine(Environment.GetEnvironmentVariable("FORMSHIELD_SITE"), "Web.config"), DateTime.UtcNow)
            ' The pause and the request to Default.aspx let the application start again before the
            ' post; FORMSHIELD_SITE must name the site folder, as Path.Combine throws on Nothing.
            Threading.Thread.Sleep(2000)
            GetPage("/Default.aspx")
        End If
        ' The answer is read from the page's own img src, so this passes only if the text survives
        ' the round trip, restart included.
        Assert.Contains("Right: you typed the text in the picture.", PostAnswer(path, page, ClearText(page)))
    End Sub

    <Theory> _
    <InlineData("/ViewState.aspx")> _
    <InlineData("/Session.aspx")> _
    <InlineData("/FormField.aspx")> _
    Public Sub RefusesAWrongAnswerAndDrawsANewText(ByVal path As String)
        Dim page As String = GetPage(path)
        Dim oldText As String = ClearText(page)
        Dim refused As String = PostAnswer(path, page, oldText & "X")
        Assert.Contains("Wrong: here is a new picture.", refused)
        Assert.DoesNotContain("Right:", refused)
        Dim newText As String = ClearText(refused)
        Assert.NotEqual(oldText, newText)
        ' The new text is answered with the refused page's hidden fields, so the new challenge
        ' travels with that page.
        Assert.Contains("Right:", PostAnswer(path, refused, newText))
    End Sub

    <Fact> _
    Public Sub ClearQueryStringCarriesTheText()
        Dim page As String = GetPage("/ViewState.aspx")
        Dim text As String = ClearText(page)
        Assert.Matches("^[A-Z0-9]{6}$", text)
        Assert.Contains("value=""" & text & """", ImageTag(page))
        ' 300 by 60 matches the width and height attributes that ShowsTheChallengeAsAnImage checks
        ' on this page.
        GetPicture(ImageSource(page), "image/png", 300, 60)
    End Sub
End Class
