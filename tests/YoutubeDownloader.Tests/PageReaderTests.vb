Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit

''' <summary>
''' Checks how DownloadYoutubeControl reads a watch page and picks a download link, plus one test of
''' clsURLDecode. StreamMap builds each page's stream map and ReadPage serves it once on a free
''' loopback port while YouTubeVideoURL fetches it. Tests then check the reader's fields and its
''' returned text. A reader can be handed to ReadPage again, so a second page is read into the same
''' object.
''' </summary>
Public Class PageReaderTests

    ' A stream map as the page holds it, partly encoded twice: each link runs from url= to its
    ' &itag=N, and the last one is dropped by DoParse, which takes a link only up to the next url=.
    Private Shared Function StreamMap(ParamArray links As String()) As String
        Dim map As New StringBuilder
        For Each link As String In links
            map.Append("url=http%3A%2F%2Fo-o---preferred---sn-a1.c.youtube.com%2Fvideoplayback%3F" & link & "&")
        Next
        ' The trailing id=last link is never counted, so two links passed in give a link count of
        ' 2.
        Return map.ToString() & "url=http%3A%2F%2Fo-o---preferred---sn-a1.c.youtube.com%2Fvideoplayback%3Fid%3Dlast&itag=99"
    End Function

    ''' <summary>
    ''' Binding port 0 lets the system pick an unused port, which is read back and released for the
    ''' listener or for a refused connection.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ''' <summary>Serves the page once on 127.0.0.1 and reads it as getVideoInfo does.</summary>
    Private Shared Function ReadPage(page As String, ByRef returned As String, Optional getinfo As DownloadYoutubeControl = Nothing) As DownloadYoutubeControl
        Dim address As String = "http://127.0.0.1:" & FreePort() & "/"
        Using listener As New HttpListener
            listener.Prefixes.Add(address)
            listener.Start()
            ' GetContext runs on a worker task because YouTubeVideoURL blocks on the request; the
            ' listener must already be started.
            Dim serving = Task.Run(Sub()
                                       Dim context As HttpListenerContext = listener.GetContext()
                                       Dim body As Byte() = Encoding.UTF8.GetBytes(page)
                                       context.Response.OutputStream.Write(body, 0, body.Length)
                                       context.Response.Close()
                                   End Sub)
            If getinfo Is Nothing Then getinfo = New DownloadYoutubeControl
            ' The &t=1 after the id must not reach the thumbnail address, which expects abc_DEF-12
            ' alone.
            returned = getinfo.YouTubeVideoURL(address & "watch?v=abc_DEF-12&t=1")
            ' The five-second limit keeps a reader that never sends a request from hanging the
            ' test.
            serving.Wait(5000)
            Return getinfo
        End Using
    End Function

    <Fact>
    Public Sub AddingByAddressReadsTitleThumbnailFormatAndLink()
        Dim page As String = "<html><head><title>My Video - Part 1 - YouTube</title></head><body><embed flashvars=""fmt_stream_map=" &
            StreamMap("id%3D1%26type%3Dvideo%252Fwebm&itag=43", "id%3D2%26type%3Dvideo%252Fmp4%253B%2520codecs%253Davc1&itag=18") & """></body></html>"
        Dim returned As String = Nothing
        Dim changed As New List(Of String)
        Dim getinfo As New DownloadYoutubeControl
        ' Records property names in order, so the test can require exactly the thumbnail and link
        ' notifications.
        AddHandler getinfo.PropertyChanged, Sub(sender, e) changed.Add(e.PropertyName)
        ReadPage(page, returned, getinfo)

        ' The returned text is url=, a line break, a bar, then the first link decoded.
        Assert.StartsWith("url=" & vbCrLf & "|http://o-o---preferred---sn-a1.c.youtube.com/videoplayback?id=1&type=video/webm", returned)
        Assert.Equal("My Video - Part 1 - YouTube", getinfo._YoutubeVidTitle)
        ' Spaces and hyphens go: "My Video - Part 1 - YouTube" becomes "MyVideoPart1YouTube".
        Assert.Equal("MyVideoPart1YouTube", getinfo._YoutubeFormattedTitle)
        Assert.Equal("http://img.youtube.com/vi/abc_DEF-12/0.jpg", getinfo._YoutubeVidThumbnail)
        Assert.Equal("MP4", getinfo._YoutubeVidSelectedFormat)
        ' MP4 wins though WebM comes first; %252F decodes twice to a slash and %2520 to a space.
        Assert.Equal("http://o-o---preferred---sn-a1.c.youtube.com/videoplayback?id=2&type=video/mp4; codecs=avc1&itag=18", getinfo._YoutubeVidDownloadLink)
        Assert.Equal(2, getinfo._AllYoutubeVidLinks.Count)
        Assert.Equal("Response.AppendHeader(""Refresh"", ""0; url=" & getinfo._YoutubeVidDownloadLink & """)", getinfo._YouTubeDirectDownloadLink)
        Assert.Equal({"_YoutubeVidThumbnail", "_YoutubeVidDownloadLink"}, changed)
    End Sub

    <Fact>
    Public Sub ASecondVideoOnTheSameReaderLeavesNoLinkOfTheFirst()
        Dim getinfo As DownloadYoutubeControl = ReadPage(StreamMap("id%3D1%26type%3Dvideo%252Fmp4&itag=18"), Nothing)
        ReadPage(StreamMap("id%3D2%26type%3Dvideo%252Fwebm&itag=43"), Nothing, getinfo)

        Assert.Equal("WEBM", getinfo._YoutubeVidSelectedFormat)
        Assert.Equal("http://o-o---preferred---sn-a1.c.youtube.com/videoplayback?id=2&type=video/webm&itag=43", getinfo._YoutubeVidDownloadLink)
        ' A count of 1 shows the first page's links were cleared before the second page was read.
        Assert.Equal(1, getinfo._AllYoutubeVidLinks.Count)
    End Sub

    <Fact>
    Public Sub APageWithMoreThan21LinksKeepsEveryLink()
        ' Twenty-five numbered WebM links, more than twenty-one, all expected in the list.
        Dim links As String() = Enumerable.Range(1, 25).Select(Function(i) "id%3D" & i & "%26type%3Dvideo%252Fwebm&itag=43").ToArray()
        Dim getinfo As DownloadYoutubeControl = ReadPage(StreamMap(links), Nothing)

        Assert.Equal(25, getinfo._AllYoutubeVidLinks.Count)
        Assert.Equal("WEBM", getinfo._YoutubeVidSelectedFormat)
    End Sub

    <Fact>
    Public Sub AddressWhereNothingAnswersGivesTheErrorAndNoLink()
        Dim getinfo As New DownloadYoutubeControl
        ' Nothing listens on the freshly freed port, so the request fails and the reader must
        ' return an error text.
        Dim returned As String = getinfo.YouTubeVideoURL("http://127.0.0.1:" & FreePort() & "/watch?v=abc")

        Assert.False(returned.StartsWith("url="))
        Assert.NotEmpty(returned)
        Assert.Null(getinfo._YoutubeVidDownloadLink)
        Assert.Null(getinfo._YoutubeVidTitle)
    End Sub

    <Fact>
    Public Sub FormatPreferenceIsMp4ThenFlvThenWebm()
        Dim mp4 As String = "id%3D4%26type%3Dvideo%252Fmp4&itag=22"
        Dim flv As String = "id%3D5%26type%3Dvideo%252Fx-flv&itag=5"
        Dim webm As String = "id%3D6%26type%3Dvideo%252Fwebm&itag=45"
        Dim threeGp As String = "id%3D7%26type%3Dvideo%252F3gpp&itag=17"
        Dim linkStart As String = "http://o-o---preferred---sn-a1.c.youtube.com/videoplayback?"

        Dim getinfo As DownloadYoutubeControl = ReadPage(StreamMap(webm, flv, mp4), Nothing)
        Assert.Equal("MP4", getinfo._YoutubeVidSelectedFormat)
        Assert.Equal(linkStart & "id=4&type=video/mp4&itag=22", getinfo._YoutubeVidDownloadLink)

        getinfo = ReadPage(StreamMap(webm, flv), Nothing)
        Assert.Equal("FLV", getinfo._YoutubeVidSelectedFormat)
        Assert.Equal(linkStart & "id=5&type=video/x-flv&itag=5", getinfo._YoutubeVidDownloadLink)

        ' With 3GP first and WebM second, WebM is still chosen.
        getinfo = ReadPage(StreamMap(threeGp, webm), Nothing)
        Assert.Equal("WEBM", getinfo._YoutubeVidSelectedFormat)
        Assert.Equal(linkStart & "id=6&type=video/webm&itag=45", getinfo._YoutubeVidDownloadLink)

        ' 3GP names the format only: no download link is chosen for it.
        getinfo = ReadPage(StreamMap(threeGp), Nothing)
        Assert.Equal("3GP", getinfo._YoutubeVidSelectedFormat)
        Assert.Null(getinfo._YoutubeVidDownloadLink)
    End Sub

    <Fact>
    Public Sub DecodingOpensPercent25CodesForTheSecondPassAndKeepsUnlistedOnes()
        Dim decoder As New clsURLDecode
        ' One pass turns %2521 into %21, %253A into %3A, %20 into a space and %2F into a slash,
        ' but keeps %2f and %41.
        Dim once As String = decoder.DecodeString("a%2521b%20c%253Ad%2fe%41f%2F")

        Assert.Equal("a%21b c%3Ad%2fe%41f/", once)
        ' The second pass opens %21 and %3A, giving ! and :, and still keeps %2f and %41.
        Assert.Equal("a!b c:d%2fe%41f/", decoder.DecodeString(once))
    End Sub
End Class
