' Downloads a video page and pulls out its title, a thumbnail address and the stream links with
' their itag formats, then picks one download link by a fixed format order. YouTubeVideoURL is the
' only entry point: it resets the shared lists, fetches and decodes the page, cuts out the block
' of links and hands it to DoParse. DoParse fills linksFound, FormatsFound and linksFoundCleaned,
' and then GetFormatToUse chooses a format and calls one of the Get...MovieLink helpers to set the
' download link. Setting the thumbnail or the download link raises PropertyChanged so listeners
' can update. Callers read the results from the underscore-prefixed properties after the call
' returns.
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Public Class DownloadYoutubeControl
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' YouTubeVideoURL clears these lists, and the chosen link and format, first, so a second call on
    ''' the same instance keeps nothing of the first.
    ''' </summary>
    Dim linksFound As New List(Of String)
    ''' <summary>
    ''' Receives the cleaned form of each raw link. DoParse walks linksFound backwards, so this list
    ''' is in reverse page order, and _AllYoutubeVidLinks points at this same list object.
    ''' </summary>
    Dim linksFoundCleaned As New List(Of String)
    ''' <summary>
    ''' Holds the itag text matched in each raw link, or an empty string where none matched. Entries
    ''' line up by index with linksFoundCleaned, and GetFormatToUse compares whole entries only.
    ''' </summary>
    Dim FormatsFound As New List(Of String)

    ''' <summary>
    ''' Returns the cut-out link block. On any exception it returns the exception's message instead,
    ''' and the properties keep whatever was set before the failure.
    ''' </summary>
    Public Function YouTubeVideoURL(ByVal url As String) As String

        Try
            linksFound.Clear() : linksFoundCleaned.Clear() : FormatsFound.Clear()
            ' Resets the fields directly rather than through the properties, so no PropertyChanged
            ' is raised for the reset.
            propDownloadLink = Nothing : propDirectDownloadString = Nothing : propSelectedFormat = Nothing
            Dim strPageSource As String
            Dim strYoutubeVidThumbnail As String, strCleanUpCharactersInString As String
            Dim intMaxCharacters As Integer, regexClean As Regex
            Dim strVideoFile As String

            strYoutubeVidThumbnail = "http://img.youtube.com/vi/"

            Dim regexThumbnailID As New Regex("(?<=v(\=|\/))([-a-zA-Z0-9_]+)|(?<=youtu\.be\/)([-a-zA-Z0-9_]+)")
            Dim regexThumbmatch As Match = regexThumbnailID.Match(url)

            ' With no ID match, the thumbnail keeps its earlier value and no event is raised.
            If regexThumbmatch.Success Then
                Me._YoutubeVidThumbnail = strYoutubeVidThumbnail + regexThumbmatch.Value + "/0.jpg"
            End If

            Dim request As WebRequest : Dim response As WebResponse
            ' A synchronous request, so the calling thread waits for the whole response; HTTP
            ' errors surface as a WebException and end in the Catch below.
            request = WebRequest.Create(url) : response = request.GetResponse()

            Using reader As New IO.StreamReader(response.GetResponseStream)
                strPageSource = reader.ReadToEnd() : reader.Close()
            End Using

            ' (?s) lets . cross line breaks, and the greedy (.*) runs to the last </title> in the
            ' page; with no title tag, Groups(2).Value is empty and both titles become empty.
            Dim regexTitle As New Regex("(?s)(<title>)(.*)(</title>)", RegexOptions.None)
            Dim regexTitlematch As Match = regexTitle.Match(strPageSource)

            Dim strTitleFromSource As String = regexTitlematch.Groups(2).Value
            Dim strFormattedTitle As String = strTitleFromSource
            ' \W strips every non-word character, spaces included, so "My Video: Part 2" becomes
            ' "MyVideoPart2" before the 70-character cut.
            strCleanUpCharactersInString = "(\W)" : regexClean = New Regex(strCleanUpCharactersInString)

            intMaxCharacters = 70
            strFormattedTitle = regexClean.Replace(strFormattedTitle, "")

            If strFormattedTitle.Length > intMaxCharacters Then
                strFormattedTitle = strFormattedTitle.Substring(0, intMaxCharacters)
            End If

            Me._YoutubeFormattedTitle = strFormattedTitle
            Me._YoutubeVidTitle = strTitleFromSource

            'decode html and remove escape chars
            Dim clsURLDecode As New clsURLDecode
            ' Decodes twice because DecodeString turns %25 into % only at its end. A
            ' double-encoded %253D becomes %3D in the first pass and "=" in the second.
            strPageSource = clsURLDecode.DecodeString(strPageSource)
            strPageSource = clsURLDecode.DecodeString(strPageSource)
            ' Must run before the next line, which deletes every backslash and would leave a bare
            ' "u0026" in place of "&".
            strPageSource = Replace(strPageSource, "\\u0026", "&")
            strPageSource = Replace(strPageSource, "\", "") 'remove slash
            ' The unescaped dots match any character, so this rewrites "sig=" to "signature="
            ' after any "youtube" + char + "com&".
            strPageSource = Regex.Replace(strPageSource, "youtube.com&sig=", "youtube.com&signature=") 'needed

            ' Outside (?s) the greedy (.*) stops at a line break, so the match reaches the last
            ' itag on that line. Only the first match is used, and with none m.Value is empty and
            ' DoParse finds no links.
            Dim strRegex As String = "(url=http://o-o---preferred)(.*)(itag=\d\d|itag=\d)"
            Dim r As New Regex(strRegex, System.Text.RegularExpressions.RegexOptions.None)
            Dim m As Match = r.Match(strPageSource)

            strVideoFile = m.Value

            ' Puts each link on its own line and starts it with "|", which is the marker DoParse's
            ' pattern searches for.
            strVideoFile = Regex.Replace(strVideoFile, "http://o-o---preferred", vbCrLf & "|http://o-o---preferred")

            DoParse(strVideoFile)

            Return strVideoFile

        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Fills linksFound with each "|...url=" run, then derives FormatsFound and linksFoundCleaned
    ''' from it in step. It returns an empty string that YouTubeVideoURL does not use.
    ''' </summary>
    Private Function DoParse(ByVal strInputHtml As String) As String

        ' . does not cross \n, so each match runs from a "|" to the last "url=" before the next
        ' line break.
        Dim regexInput As New Regex("\|.*url=") : Dim matches As MatchCollection = regexInput.Matches(strInputHtml)

        Dim intCounter As Integer
        For intCounter = 0 To matches.Count - 1 Step 1

            linksFound.Add(matches(intCounter).Value)
        Next

        Dim regex2 As New Regex("&itag=\d+|""&itag=\d+|""&itag=\d+,|&itag=\d+,")

        If (linksFound.Count > 0) Then
            ' Shares the list reference, so the property sees links added below and the Clear at
            ' the start of the next call.
            Me._AllYoutubeVidLinks = linksFoundCleaned

            ' Walking backwards keeps FormatsFound and linksFoundCleaned aligned by index, both in
            ' reverse page order.
            For intCounter = linksFound.Count - 1 To 0 Step -1

                'get the format for the link found
                Dim m2 As Match = regex2.Match(linksFound.Item(intCounter))
                FormatsFound.Add(m2.Value)

                'clean up link to get url, remove | from start and x&itag= from end of link
                Dim cleanLink As String = Regex.Replace(linksFound.Item(intCounter), "(""&itag=\d+|""&itag=\d+,)", "")
                cleanLink = Regex.Replace(cleanLink, ",$", "")
                cleanLink = Regex.Replace(cleanLink, "&itag=\d+$", "")
                cleanLink = Regex.Replace(cleanLink, "\|", "")
                cleanLink = Regex.Replace(cleanLink, "&url=", "")
                AddCleanedLinks(cleanLink)

            Next
            ' Runs only when at least one link was found; otherwise format and link stay Nothing
            ' from the reset.
            GetFormatToUse()
        End If

        Return ""

    End Function

    Private Sub AddCleanedLinks(ByVal strCleanURL As String)

        linksFoundCleaned.Add(strCleanURL)

    End Sub

    Dim propAllLinks As List(Of String)
    Public Property _AllYoutubeVidLinks() As List(Of String)
        Get
            Return propAllLinks
        End Get
        Set(ByVal value As List(Of String))
            propAllLinks = value
        End Set
    End Property

    ''' <summary>
    ''' Returns its argument unchanged.
    ''' </summary>
    Public Function AllDownloadLinks(listAllDownloadLinks As List(Of String)) As List(Of String)

        Return listAllDownloadLinks
    End Function

    ''' <summary>
    ''' Tests itags in a fixed order (MP4, then FLV, then WEBM, then 3GP), and the first one present
    ''' wins regardless of page order. For example, {"&amp;itag=43","&amp;itag=18"} picks MP4. The
    ''' itag only decides the family: the link is the first cleaned link whose text has the matching
    ''' type, which may carry another itag. For 3GP only the format is set, and the link stays
    ''' Nothing.
    ''' </summary>
    Private Sub GetFormatToUse()
        If FormatsFound.Count > 0 And FormatsFound.Contains("&itag=18") Then
            _YoutubeVidSelectedFormat = "MP4" : GetMP4MovieLink()

        ElseIf FormatsFound.Count > 0 And FormatsFound.Contains("&itag=22") Then
            _YoutubeVidSelectedFormat = "MP4" : GetMP4MovieLink()

        ElseIf FormatsFound.Count > 0 And FormatsFound.Contains("&itag=37") Then
            _YoutubeVidSelectedFormat = "MP4" : GetMP4MovieLink()
        ElseIf FormatsFound.Count > 0 And FormatsFound.Contains("&itag=38") Then
            _YoutubeVidSelectedFormat = "MP4" : GetMP4MovieLink()

        ElseIf FormatsFound.Count > 0 And FormatsFound.Contains("&itag=83") Then
            _YoutubeVidSelectedFormat = "MP4" : GetMP4MovieLink()
        ElseIf FormatsFound.Count > 0 And FormatsFound.Contains("&itag=82") Then
            _YoutubeVidSelectedFormat = "MP4" : GetMP4MovieLink()
        ElseIf FormatsFound.Count > 0 And FormatsFound.Contains("&itag=85") Then
            _YoutubeVidSelectedFormat = "MP4" : GetMP4MovieLink()
        ElseIf FormatsFound.Count > 0 And FormatsFound.Contains("&itag=84") Then
            _YoutubeVidSelectedFormat = "MP4" : GetMP4MovieLink()

        ElseIf FormatsFound.Count > 0 And FormatsFound.Contains("&itag=5") Then
            _YoutubeVidSelectedFormat = "FLV" : GetFLVMovieLink()
        ElseIf FormatsFound.Count > 0 And FormatsFound.Contains("&itag=6") Then
            _YoutubeVidSelectedFormat = "FLV" : GetFLVMovieLink()
        ElseIf FormatsFound.Count > 0 And FormatsFound.Contains("&itag=34") Then
            _YoutubeVidSelectedFormat = "FLV" : GetFLVMovieLink()
        ElseIf FormatsFound.Count > 0 And FormatsFound.Contains("&itag=35") Then
            _YoutubeVidSelectedFormat = "FLV" : GetFLVMovieLink()

        ElseIf FormatsFound.Count > 0 And FormatsFound.Contains("&itag=43") Then
            _YoutubeVidSelectedFormat = "WEBM" : GetWEBMMovieLink()
        ElseIf FormatsFound.Count > 0 And FormatsFound.Contains("&itag=44") Then
            _YoutubeVidSelectedFormat = "WEBM" : GetWEBMMovieLink()
        ElseIf FormatsFound.Count > 0 And FormatsFound.Contains("&itag=45") Then
            _YoutubeVidSelectedFormat = "WEBM" : GetWEBMMovieLink()

        ElseIf FormatsFound.Count > 0 And FormatsFound.Contains("&itag=100") Then
            _YoutubeVidSelectedFormat = "WEBM" : GetWEBMMovieLink()
        ElseIf FormatsFound.Count > 0 And FormatsFound.Contains("&itag=101") Then
            _YoutubeVidSelectedFormat = "WEBM" : GetWEBMMovieLink()

        ElseIf FormatsFound.Count > 0 And FormatsFound.Contains("&itag=46") Then
            _YoutubeVidSelectedFormat = "WEBM" : GetWEBMMovieLink()
        ElseIf FormatsFound.Count > 0 And FormatsFound.Contains("&itag=102") Then
            _YoutubeVidSelectedFormat = "WEBM" : GetWEBMMovieLink()

        ElseIf FormatsFound.Count > 0 And FormatsFound.Contains("&itag=13") Then
            _YoutubeVidSelectedFormat = "3GP"
        ElseIf FormatsFound.Count > 0 And FormatsFound.Contains("&itag=17") Then
            _YoutubeVidSelectedFormat = "3GP"

        End If


    End Sub

    Private Sub GetMP4MovieLink()
        Dim mp4Link As String = linksFoundCleaned.Find(AddressOf FindMP4InList)
        ' In a single-line If both colon-separated statements are conditional. With no
        ' "&type=video/mp4" link the format stays "MP4" as set by the caller, while the link stays
        ' Nothing.
        If mp4Link IsNot Nothing Then _YoutubeVidDownloadLink = mp4Link : _YoutubeVidSelectedFormat = "MP4"
    End Sub
    ''' <summary>
    ''' List.Find returns the first link for which this is True, or Nothing when none is.
    ''' </summary>
    Private Function FindMP4InList(ByVal mp4 As String) As Boolean
        If mp4.Contains("&type=video/mp4") Then Return True
        Return False
    End Function

    Private Sub GetFLVMovieLink()
        Dim flvLink As String = linksFoundCleaned.Find(AddressOf FindFLVInList)
        If flvLink IsNot Nothing Then _YoutubeVidDownloadLink = flvLink : _YoutubeVidSelectedFormat = "FLV"
    End Sub
    Private Function FindFLVInList(ByVal flv As String) As Boolean
        If flv.Contains("&type=video/x-flv") Then Return True
        Return False
    End Function

    Private Sub GetWEBMMovieLink()
        Dim webmLink As String = linksFoundCleaned.Find(AddressOf FindWEBMInList)
        If webmLink IsNot Nothing Then _YoutubeVidDownloadLink = webmLink : _YoutubeVidSelectedFormat = "WEBM"
    End Sub
    Private Function FindWEBMInList(ByVal webm As String) As Boolean
        If webm.Contains("&type=video/webm") Then Return True
        Return False
    End Function

    Public propCleanTitle As String
    Public Property _YoutubeFormattedTitle() As String
        Get
            Return propCleanTitle
        End Get
        Set(ByVal value As String)
            propCleanTitle = value
        End Set
    End Property

    Public propTitle As String
    Public Property _YoutubeVidTitle() As String
        Get
            Return propTitle
        End Get
        Set(ByVal value As String)
            propTitle = value
        End Set
    End Property

    Public propSelectedFormat As String
    Public Property _YoutubeVidSelectedFormat() As String
        Get
            Return propSelectedFormat
        End Get
        Set(ByVal value As String)
            propSelectedFormat = value
        End Set
    End Property

    Public propDownloadLink As String

    Public Property _YoutubeVidDownloadLink() As String
        Get
            Return propDownloadLink
        End Get
        Set(ByVal value As String)
            propDownloadLink = value
            ' Stores the text of a Response.AppendHeader call with a Refresh header aimed at the
            ' link; the text is only kept, not run.
            propDirectDownloadString = "Response.AppendHeader(""Refresh"", ""0; url=" + value + """)"
            OnDLlinkPropertyChanged("_YoutubeVidDownloadLink")
        End Set
    End Property

    Public propThumb As String

    Public Property _YoutubeVidThumbnail() As String
        Get
            Return propThumb
        End Get
        Set(ByVal value As String)
            ' Raises the event on every set, even when the value is unchanged.
            propThumb = value : OnPropertyChanged("_YoutubeVidThumbnail")
        End Set
    End Property

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Raises the same event as OnPropertyChanged; only the name differs.
    ''' </summary>
    Protected Sub OnDLlinkPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    ''' <summary>
    ''' Public like the other backing fields, so writing it directly bypasses the properties and
    ''' their events, as the reset in YouTubeVideoURL does.
    ''' </summary>
    Public propDirectDownloadString As String

    Public Property _YouTubeDirectDownloadLink() As String

        Get
            Return propDirectDownloadString
        End Get

        Set(ByVal value As String)
            propDirectDownloadString = value
        End Set

    End Property

End Class
