Imports System.ComponentModel
Imports System.Net
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports MahApps.Metro
Imports MahApps.Metro.Controls


''' <summary>
''' Main window of a desktop tool that finds videos on YouTube and downloads them to a chosen
''' folder. A search term either goes to the Bing video search, whose hits are listed with
''' thumbnails, or, when it is a youtube.com link, is resolved by getVideoInfo into a title, a
''' download link and a format, which land in shared fields and are added to the pending list.
''' Start-all moves the pending list into downloadQue as "url##STRINGSPLIT##path" strings, and
''' DoDownload1 and its completion handler then download them one at a time. A run counter and a key
''' checked by a remote validation service decide whether the search tab is usable.
''' </summary>
Class MainWindow
    ''' <summary>
    ''' Refilled on each Bing search: cleared first, then one BingResults per hit, and bound to
    ''' lstMusicDisplay once the loop ends.
    ''' </summary>
    Private _BingCollection As New ObjectModel.ObservableCollection(Of BingResults)
    Public ReadOnly Property BingCollection() As ObjectModel.ObservableCollection(Of BingResults)
        Get
            Return _BingCollection
        End Get

    End Property
    ''' <summary>
    ''' Only downloader 1's busy flag is checked here; when it is idle the window closes without a
    ''' prompt.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If boolDownloaderbusy1 Then
            Select Case MessageBox.Show("You have active downloads. Do you wish to close the program anyway?", "Cancel Download And Close?", MessageBoxButton.YesNo)
                Case MessageBoxResult.Yes
                    e.Cancel = False

                Case MessageBoxResult.No
                    e.Cancel = True
                Case Else
                    Return
            End Select
        End If

    End Sub

    Private Sub imgSettings_MouseUp(sender As Object, e As MouseButtonEventArgs)
 

    End Sub
    ''' <summary>
    ''' Resets the fields that getVideoInfo fills, so a failed lookup cannot leave the previous
    ''' video's title or link behind for the next add or preview.
    ''' </summary>
    Sub ClearErrors()
        strEmbedurl = Nothing
        strFormattedMovieTitle = Nothing
        strFormatToUse = Nothing
        strMoviePreviewURL = Nothing
        strThumbnailpath = Nothing
        strUnformattedMovieTitle = Nothing
    End Sub
    Public Property ytURLtoGet As String
    ''' <summary>
    ''' Order matters: the pending list is bound before anything can be added to it, and reg runs
    ''' before UpdateCheck, so the search tab can already be locked when an update closes the
    ''' window.
    ''' </summary>
    Private Sub MainWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ThemeManager.ChangeTheme(Me, ThemeManager.DefaultAccents(4), Theme.Dark)
        lstQue.ItemsSource = clsPendingDownloads._DownloadQue
        setdownloadfolder()
        boolDownloaderbusy1 = False
        boolDownloaderbusy2 = False
        reg()
        UpdateCheck()
    End Sub

    Public Property CurrentOffset As UShort

    Sub startStory()
        Dim StoryWeb As Storyboard = CType(FindResource("Storyboard1"), Storyboard)
        StoryWeb.Begin()
    End Sub
    Sub storyError()
        Dim StoryWeb As Storyboard = CType(FindResource("storyError"), Storyboard)
        StoryWeb.Begin()
    End Sub
    Sub storyFolderError()
        Dim StoryWeb As Storyboard = CType(FindResource("storyErrorDownloadFolder"), Storyboard)
        StoryWeb.Begin()
    End Sub
    ''' <summary>
    ''' Falls back to the user's Videos folder when no path is stored yet, then saves and reloads
    ''' the setting so the label shows the persisted value.
    ''' </summary>
    Sub setdownloadfolder()
        Try
            If String.IsNullOrEmpty(My.Settings.settingDownloadPath) Then My.Settings.settingDownloadPath = Environment.GetFolderPath(Environment.SpecialFolder.MyVideos)
            My.Settings.Save()
            My.Settings.Reload()
            lblDrivePath.Content = My.Settings.settingDownloadPath
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs synchronously on the UI thread, so the window does not respond until Execute returns or
    ''' throws; the progress ring is turned off on both paths.
    ''' </summary>
    Private Sub PerformBingSearch()
        startStory()
        Try
            BingCollection.Clear()
            Dim accountKey As String = "YOUR_BING_ACCOUNT_KEY"
            Dim rootUri = New Uri("https://api.datamarket.azure.com/Bing/Search/")
            Dim bingcontainer = New Bing.BingSearchContainer(rootUri)

            ' The account key is used as both the user name and the password of the credential.
            bingcontainer.Credentials = New NetworkCredential(accountKey, accountKey)

            ' The term is limited to youtube.com by prefixing "site:youtube.com " to the user's
            ' text.
            Dim webquery = bingcontainer.Video("site:youtube.com " & _ytURLtoGet, Nothing, Nothing, "Off", Nothing, Nothing, Nothing, Nothing)
            Dim exec = webquery.Execute()
            ' time
            For Each Movie In exec
                ' RunTime is treated as milliseconds; for example 3,725,000 ms becomes
                ' 01h:02m:05s, and a zero runtime formats as 00h:00m:00s and is then shown as
                ' "NA".
                Dim timespanRuntime As TimeSpan = TimeSpan.FromMilliseconds(Movie.RunTime)
                Dim strRunTime As String = String.Format("{0:D2}h:{1:D2}m:{2:D2}s",
                                           timespanRuntime.Hours,
                                           timespanRuntime.Minutes,
                                           timespanRuntime.Seconds)
                If strRunTime = "00h:00m:00s" Then
                    strRunTime = "NA"
                End If

                _BingCollection.Add(New BingResults(Movie.Title, Movie.MediaUrl, Movie.Thumbnail.MediaUrl, strRunTime))
            Next

            lstMusicDisplay.ItemsSource = BingCollection
            ProgressRing1.IsActive = False
        Catch ex As Exception
            ProgressRing1.IsActive = False
            MsgBox(ex.Message)
        End Try


    End Sub

    Sub ParseInputURL()
        Try
            _ytURLtoGet = Trim(txtSearchInput.Text)
            If _ytURLtoGet.Contains("youtube.com") Then
                getVideoInfo()
                manualinput()

            Else
                PerformBingSearch()
            End If

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' exu runs on every key release, not just Enter, and each call made while unregistered adds
    ''' one to the run counter.
    ''' </summary>
    Private Sub txtSearchInput_KeyUp(sender As Object, e As KeyEventArgs) Handles txtSearchInput.KeyUp
        Try
            If exu() Then
                tabRegister.IsSelected = True
                tabGetVideos.IsEnabled = False
                Exit Sub
            End If
            If e.Key = Key.Enter Then
                ParseInputURL()
            End If

        Catch ex As Exception

        End Try

    End Sub


    Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnSearch.Click
        Try
            If exu() Then
                tabRegister.IsSelected = True
                tabGetVideos.IsEnabled = False
                Exit Sub
            End If
            ParseInputURL()

        Catch ex As Exception
            MsgBox("Error Searching.")
        End Try


    End Sub

    ''' <summary>
    ''' The first block only stops when nothing is selected; the second removes by SelectedIndex, so
    ''' the shown title and the removed entry are the same item.
    ''' </summary>
    Private Sub btnListBoxDeleteFromQue_Click(sender As Object, e As RoutedEventArgs)

        Try
            If lstQue.SelectedItem Is Nothing Then
                MsgBox("You Must Select An Item")
                Exit Sub
            End If
        Catch
        End Try
        Try
            If lstQue.HasItems Then
                transAddedToDownloads.Content = clsPendingDownloads._DownloadQue.Item(lstQue.SelectedIndex).DLTitle & " removed"
                clsPendingDownloads._DownloadQue.RemoveAt(lstQue.SelectedIndex)
            End If


        Catch ex As Exception
            MsgBox(ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Hovering a queue entry selects it, so the delete button in that entry's template acts on the
    ''' entry under the mouse.
    ''' </summary>
    Private Sub ListBoxItem_MouseEnter(ByVal sender As Object, ByVal e As MouseEventArgs)

        Try
            lstQue.SelectedItem = TryCast(sender, Border).DataContext
            If Not lstQue.IsFocused Then
                lstQue.Focus()
            End If

        Catch ex As Exception

        End Try


    End Sub


    ''' <summary>
    ''' The button's Tag holds the video URL; the preview window opens only when getVideoInfo
    ''' produced a download link, otherwise the shared fields are cleared.
    ''' </summary>
    Private Sub btnSmPreviewVideo_Click(sender As Object, e As RoutedEventArgs)

        Try
            Dim strURL As String = CType(sender, Button).Tag

            If Not String.IsNullOrEmpty(strURL) Then
                _ytURLtoGet = strURL
                startStory()
                getVideoInfo()
                If String.IsNullOrEmpty(strMoviePreviewURL) Then
                    MsgBox("Error Getting Preview Movie. Please Try Another Video")
                    ClearErrors()
                    Exit Sub
                End If


                Dim preview As New winPreview
                preview.Show()

            End If
            If String.IsNullOrEmpty(strURL) Then
                storyError()
            End If

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Expects getVideoInfo to have filled the shared fields just before. In VB an = comparison
    ''' treats Nothing as "", so a title left Nothing by ClearErrors also takes the first branch.
    ''' </summary>
    Sub manualinput()
        Try
            If strFormattedMovieTitle = "" Then
                MsgBox("Error Getting Video Filename. Perhaps It Was Deleted. Please Select Another Video")
                ClearErrors()
                Exit Sub
            End If
            ' Duplicates are detected by formatted title only, so two different links that give
            ' the same title cannot both be queued.
            If Not clsPendingDownloads._DownloadQue.Any(Function(p) p.DLTitle = strFormattedMovieTitle) And Not String.IsNullOrEmpty(strMoviePreviewURL) Then
                clsPendingDownloads._DownloadQue.Add(New clsQue(strFormattedMovieTitle, strMoviePreviewURL, strFormatToUse))
                transAddedToDownloads.Content = strFormattedMovieTitle & " added."
            ElseIf String.IsNullOrEmpty(strMoviePreviewURL) Then
                MsgBox("Error Getting Video Link. Please Select Another Video")
            Else
                MsgBox(strFormattedMovieTitle & " Already Added")

            End If


        Catch ex As Exception
            transAddedToDownloads.Content = "An Error Occured."
        End Try


    End Sub
    ''' <summary>
    ''' Same add logic as manualinput, but the URL comes from the button's Tag and the shared fields
    ''' are cleared afterwards, so the next lookup starts from nothing.
    ''' </summary>
    Private Sub btnSmDownload_Click(sender As Object, e As RoutedEventArgs)

        Try

            Dim strURL As String = CType(sender, Button).Tag

            If Not String.IsNullOrEmpty(strURL) Then
                _ytURLtoGet = strURL
                startStory()
                getVideoInfo()
            End If
            If String.IsNullOrEmpty(strURL) Then
                storyError()
            End If

            If strFormattedMovieTitle = "" Then
                MsgBox("Error Getting Video Filename. Please Select Another Video")
                ClearErrors()
                Exit Sub
            End If
            If Not clsPendingDownloads._DownloadQue.Any(Function(p) p.DLTitle = strFormattedMovieTitle) And Not String.IsNullOrEmpty(strMoviePreviewURL) Then
                clsPendingDownloads._DownloadQue.Add(New clsQue(strFormattedMovieTitle, strMoviePreviewURL, strFormatToUse))
                transAddedToDownloads.Content = strFormattedMovieTitle & " added."
            ElseIf String.IsNullOrEmpty(strMoviePreviewURL) Then
                MsgBox("Error Getting Video Link. Please Select Another Video")
            Else
                MsgBox(strFormattedMovieTitle & " Already Added")

            End If
            ClearErrors()
        Catch ex As Exception
            transAddedToDownloads.Content = "An Error Occured."
        End Try

    End Sub
    Public Property VideoURLFromSearch As String
    ''' <summary>
    ''' Only stores the clicked thumbnail's Tag in VideoURLFromSearch; an empty Tag plays the error
    ''' storyboard instead.
    ''' </summary>
    Private Sub Thumb_MouseUp(sender As Object, e As MouseButtonEventArgs)
        Try
            Dim strURL As String = CType(sender, Image).Tag
            If Not String.IsNullOrEmpty(strURL) Then
                _VideoURLFromSearch = strURL

            End If
            If String.IsNullOrEmpty(strURL) Then
                storyError()
            End If

        Catch ex As Exception

        End Try


    End Sub
    Public Property FormatToUse As String

    ''' <summary>
    ''' Fills the shared title, link and format fields from one DownloadYoutubeControl lookup; any
    ''' exception is swallowed, leaving them as ClearErrors set them.
    ''' </summary>
    Sub getVideoInfo()
        Try
            ClearErrors()

            Dim getinfo As New DownloadYoutubeControl
            getinfo.YouTubeVideoURL(_ytURLtoGet)
            ' Every character outside A-Z, a-z and 0-9 becomes an underscore so the title can be
            ' used as a file name; "My Video - YouTube" becomes "My_Video___YouTube".
            getinfo._YoutubeFormattedTitle = System.Text.RegularExpressions.Regex.Replace(getinfo._YoutubeFormattedTitle, "[^a-zA-Z0-9]", "_")

            If getinfo._YoutubeFormattedTitle.Length < 1 Then
                storyError()
                Exit Sub
            End If
            ' When the last seven characters are "YouTube" and the title is longer than 8, every
            ' occurrence of that text is removed; "My_Video___YouTube" becomes "My_Video___".
            If Right(getinfo._YoutubeFormattedTitle, 7).Contains("YouTube") And getinfo._YoutubeFormattedTitle.Length > 8 Then
                getinfo._YoutubeFormattedTitle = Replace(getinfo._YoutubeFormattedTitle, Right(getinfo._YoutubeFormattedTitle, 7), "")
            End If
            strFormattedMovieTitle = getinfo._YoutubeFormattedTitle
            strMoviePreviewURL = getinfo._YoutubeVidDownloadLink
            strFormatToUse = getinfo._YoutubeVidSelectedFormat


            strUnformattedMovieTitle = getinfo._YoutubeVidTitle



        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' The downloads tab shows the folder in the embedded browser only when the stored path exists;
    ''' otherwise the folder error storyboard plays.
    ''' </summary>
    Private Sub tabcontrolSearchAndFolder_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles tabcontrolSearchAndFolder.SelectionChanged
        If tabDownloadsFolder.IsSelected Then
            If Not String.IsNullOrEmpty(My.Settings.settingDownloadPath) And IO.Directory.Exists(My.Settings.settingDownloadPath) Then
                wbDownloadsFolder.Navigate(My.Settings.settingDownloadPath)

            Else
                storyFolderError()

            End If
        End If


    End Sub

    Private Sub wbDownloadsFolder_KeyUp(sender As Object, e As KeyEventArgs) Handles wbDownloadsFolder.KeyUp
        Try
            If e.Key = Key.F5 Then
                wbDownloadsFolder.Refresh()
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub openDownloadShell_Click(sender As Object, e As RoutedEventArgs) Handles openDownloadShell.Click
        Try
            System.Diagnostics.Process.Start(My.Settings.settingDownloadPath)
        Catch ex As Exception
            MsgBox("Error Opening Downloads Folder. Check Settings")
        End Try
    End Sub


    ''' <summary>
    ''' Refuses to start while downloader 1 is running. Otherwise it empties the visible pending
    ''' list into downloadQue and starts only the first entry; the rest are started one by one from
    ''' client_DownloadFileCompleted.
    ''' </summary>
    Private Sub btnStartAllDownloads_Click(sender As Object, e As RoutedEventArgs) Handles btnStartAllDownloads.Click
        If boolDownloaderbusy1 Then

            MsgBox("Downloader Is Currently Busy")
            Exit Sub

        End If
        While clsPendingDownloads._DownloadQue.Count > 0
            Dim strLocalFile As String
            ' Builds path\title.format, for example C:\Videos\My_Video___.mp4 when the title is
            ' My_Video___ and the format mp4.
            strLocalFile = My.Settings.settingDownloadPath & "\" & clsPendingDownloads._DownloadQue.Item(0).DLTitle & "." &
clsPendingDownloads._DownloadQue.Item(0).FormatToUse
            Dim urltodownload As String
            urltodownload = clsPendingDownloads._DownloadQue.Item(0).DLURL
            If Not String.IsNullOrEmpty(strLocalFile) And Not String.IsNullOrEmpty(urltodownload) Then
                ' The URL and local path are packed into one string with ##STRINGSPLIT## between
                ' them; the regexes below split them again.
                downloadQue.Enqueue(urltodownload & "##STRINGSPLIT##" & strLocalFile)
            End If
            clsPendingDownloads._DownloadQue.RemoveAt(0)
        End While
        If downloadQue.Count > 0 Then
            Dim strUrltoDownload As String
            Dim strLocalFile As String


            strUrltoDownload = System.Text.RegularExpressions.Regex.Replace(downloadQue(0).ToString, "##STRINGSPLIT##.*", "")
            strLocalFile = System.Text.RegularExpressions.Regex.Replace(downloadQue(0).ToString, "http://.*itag=\d+##STRINGSPLIT##|http://.*itag=\d##STRINGSPLIT##", "")
            DoDownload1(strUrltoDownload, strLocalFile)

        End If
    End Sub
    Private _DownloadingFile As String
    Public Property DownloadingFile As String
        Get
            Return _DownloadingFile
        End Get
        Set(ByVal value As String)
            _DownloadingFile = value
        End Set
    End Property
    Private downloadCollection As New System.Collections.Specialized.NameValueCollection
    Private queueKey As String
    Private values As String()
    ''' <summary>
    ''' Holds "url##STRINGSPLIT##path" strings; the head is the download being started, and
    ''' DoDownload1 dequeues it once the async download has begun.
    ''' </summary>
    Private downloadQue As New Queue

    ''' <summary>
    ''' One client shared by every DoDownload2 call, so downloader 2 can run only one transfer at a
    ''' time.
    ''' </summary>
    Private client2 As New WebClient

    Private _startDate As DateTime = DateTime.Now
    Public Property startDateTime As DateTime
        Get
            Return _startDate
        End Get
        Set(ByVal value As DateTime)
            _startDate = value
        End Set
    End Property
    Sub StartDownload(ByVal urltoget As String, ByVal localfile As String)

        DoDownload1(urltoget, localfile)

    End Sub
    Public boolDownloaderbusy1 As Boolean = False
    ''' <summary>
    ''' Requires the entry for urltoget to be at the head of downloadQue, because it dequeues the
    ''' head after starting the transfer. A new WebClient is made per file, and its completion
    ''' handler chains to the next entry.
    ''' </summary>
    Public Sub DoDownload1(ByVal urltoget As String, ByVal localfile As String)
        Try
            boolDownloaderbusy1 = True

            If Not IO.Directory.Exists(My.Settings.settingDownloadPath) Then
                MsgBox("Check Your Download Folder In The Settings Tab. Path is invalid currently")
                boolDownloaderbusy1 = False
                Exit Sub
            End If

            If downloadQue.Count > 0 Then

                Dim client As New WebClient()

                client.Headers("User-Agent") = ""

                AddHandler client.DownloadProgressChanged, AddressOf client_DownloadProgressChanged
                AddHandler client.DownloadFileCompleted, AddressOf client_DownloadFileCompleted

                prgctlProgress.Visibility = Visibility.Visible

                Dim strLocalPath As String
                Dim strLocalFileNoPath As String
                strLocalPath = IO.Path.GetDirectoryName(localfile)
                strLocalFileNoPath = IO.Path.GetFileName(localfile)
                If IO.File.Exists(localfile) Then
                    ' An existing file is not overwritten: the name gets a 12-hour clock prefix,
                    ' so a.mp4 at 3:14:07 becomes 03_14_07a.mp4.
                    strLocalFileNoPath = Format(Now, "hh_mm_ss") & strLocalFileNoPath
                End If
                localfile = strLocalPath & "\" & strLocalFileNoPath
                DownloadingFile = strLocalFileNoPath

                boolDownloaderbusy1 = True
                startDateTime = DateTime.Now
                ' Returns at once; progress and completion come later through the two handlers
                ' registered above.
                client.DownloadFileAsync(New Uri(urltoget), localfile)

                prgctlProgress.Visibility = Visibility.Visible

                downloadQue.Dequeue()

            End If
        Catch ex As Exception
            
            boolDownloaderbusy1 = False
            ' Recognised only by the exact English exception message; the failing entry is dropped
            ' and the next one, if any, is started before the message box appears.
            If ex.Message = "The remote server returned an error: (403) Forbidden." Then
                downloadQue.Dequeue()
                If downloadQue.Count > 0 Then
                    Dim strUrltoDownload As String
                    Dim strLocalFile As String


                    strUrltoDownload = System.Text.RegularExpressions.Regex.Replace(downloadQue(0).ToString, "##STRINGSPLIT##.*", "")
                    strLocalFile = System.Text.RegularExpressions.Regex.Replace(downloadQue(0).ToString, "http://.*itag=\d+##STRINGSPLIT##|http://.*itag=\d##STRINGSPLIT##", "")
                    DoDownload1(strUrltoDownload, strLocalFile)
                    MsgBox("Forbidden Video")
                End If
            End If
            prgctlProgress.Visibility = Visibility.Hidden
            boolDownloaderbusy1 = False
        End Try
    End Sub

    Private Sub client_DownloadProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)
        Try
            lblctlDownloadTitle.Content = DownloadingFile
            ' For example 250,000 of 1,000,000 bytes gives 25, which is truncated to an integer
            ' for the progress bar.
            Dim Percentage As Double = (e.BytesReceived / e.TotalBytesToReceive) * 100
            Dim nonDecimalPercentage As Integer = CInt(Math.Truncate(Percentage))
            prgctlProgress.Value = nonDecimalPercentage
            ' Tests the Seconds component of the elapsed time, then divides by TotalSeconds;
            ' 500,000 bytes after 2 seconds shows 500 received at 250 kb/s, with sizes divided by
            ' 1000.
            If (DateTime.Now - _startDate).Seconds > 0 Then
                Dim SpeedBps As Double = (e.BytesReceived / 1000) / (DateTime.Now - _startDate).TotalSeconds
                lblctlProgressPercent.Content = (e.BytesReceived / 1000).ToString("n0") + " bytes received of " + (e.TotalBytesToReceive / 1000).ToString("n0") + ": " + e.ProgressPercentage.ToString() + "% at " + SpeedBps.ToString("n0") & "kb/s"
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs for success, failure and cancellation alike. The queue head is the next file at this
    ''' point, because DoDownload1 already dequeued the finished one, so it is started whatever the
    ''' outcome.
    ''' </summary>
    Private Sub client_DownloadFileCompleted(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
        prgctlProgress.Visibility = Visibility.Hidden
        Dim downloadError = e.Error
        boolDownloaderbusy1 = False
        If downloadError Is Nothing Then
            lblctlDownloadTitle.Content = DownloadingFile + " Completed"
        Else
            lblctlDownloadTitle.Content = DownloadingFile + " Failed: " + downloadError.Message
        End If
        If downloadQue.Count > 0 Then
            Dim strUrltoDownload As String
            Dim strLocalFile As String


            strUrltoDownload = System.Text.RegularExpressions.Regex.Replace(downloadQue(0).ToString, "##STRINGSPLIT##.*", "")
            strLocalFile = System.Text.RegularExpressions.Regex.Replace(downloadQue(0).ToString, "http://.*itag=\d+##STRINGSPLIT##|http://.*itag=\d##STRINGSPLIT##", "")
            boolDownloaderbusy1 = False
            DoDownload1(strUrltoDownload, strLocalFile)

        End If
    End Sub

#Region "Downloader2"
    Private _startDate2 As DateTime = DateTime.Now
    Public Property startDateTime2 As DateTime
        Get
            Return _startDate2
        End Get
        Set(ByVal value As DateTime)
            _startDate2 = value
        End Set
    End Property
    Public boolDownloaderbusy2 As Boolean = False
    Private _DownloadingFile2 As String
    Public Property DownloadingFile2 As String
        Get
            Return _DownloadingFile2
        End Get
        Set(ByVal value As String)
            _DownloadingFile2 = value
        End Set
    End Property
    ''' <summary>
    ''' One line of the completed-downloads list; the given file name is stored with " Downloaded"
    ''' appended.
    ''' </summary>
    Class completedDownloads
        Public Property DownloadComplete As String
        Public Sub New(ByVal strDownloadedFile As String)
            _DownloadComplete = strDownloadedFile & " Downloaded"
        End Sub
    End Class
    Private _CompletedDownloadsCollection As New ObjectModel.ObservableCollection(Of completedDownloads)
    Public ReadOnly Property CompletedDownloadsCollection() As ObjectModel.ObservableCollection(Of completedDownloads)
        Get
            Return _CompletedDownloadsCollection
        End Get

    End Property
    ''' <summary>
    ''' Saves to the download folder as strTitle.strFormatToUse, with a time prefix when that name
    ''' is already taken. Handlers are added to the shared client2 on each call.
    ''' </summary>
    Public Sub DoDownload2(ByVal urltoget As String, Optional ByVal strTitle As String = Nothing, Optional ByVal strFormatToUse As String = Nothing)

        Try
            boolDownloaderbusy2 = True
            If Not IO.Directory.Exists(My.Settings.settingDownloadPath) Then

                MsgBox("Check Your Download Folder In The Settings Tab. Path is invalid currently")
                boolDownloaderbusy2 = False
                client2.CancelAsync()

                Exit Sub

            End If

            ' Always true here, since the opposite case returned above.
            If IO.Directory.Exists(My.Settings.settingDownloadPath) Then
                boolDownloaderbusy2 = True
                prgctlProgress2.Visibility = Visibility.Visible
                AddHandler client2.DownloadProgressChanged, AddressOf client2_DownloadProgressChanged
                AddHandler client2.DownloadFileCompleted, AddressOf client2_DownloadFileCompleted

                _DownloadingFile2 = strTitle & "." & strFormatToUse
                If IO.File.Exists(My.Settings.settingDownloadPath & "\" & _DownloadingFile2) Then
                    _DownloadingFile2 = Format(Now, "hh_mm_ss") & _DownloadingFile2
                End If
                Dim Location As String
                Location = My.Settings.settingDownloadPath & "\" & _DownloadingFile2

                startDateTime2 = DateTime.Now
                client2.DownloadFileAsync(New Uri(urltoget), Location)

            End If
            prgctlProgress2.Visibility = Visibility.Visible

        Catch ex As Exception
            prgctlProgress2.Visibility = Visibility.Hidden
            MsgBox("Error Downloading Contact Support Or Try Again")
            boolDownloaderbusy2 = False
            client2.CancelAsync()

        End Try


    End Sub
    Private Sub client2_DownloadProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)

        Try

            lblctlDownload2Title.Content = DownloadingFile2
            Dim Percentage As Double = (e.BytesReceived / e.TotalBytesToReceive) * 100
            Dim nonDecimalPercentage As Integer = CInt(Math.Truncate(Percentage))
            prgctlProgress2.Value = nonDecimalPercentage
            If (DateTime.Now - _startDate2).Seconds > 0 Then
                Dim SpeedBps As Double = (e.BytesReceived / 1000) / (DateTime.Now - _startDate2).TotalSeconds
                lblctlProgressPercent2.Content = (e.BytesReceived / 1000).ToString("n0") + " bytes received of " + (e.TotalBytesToReceive / 1000).ToString("n0") + ": " + e.ProgressPercentage.ToString() + "% at " + SpeedBps.ToString("n0") & "kb/s"
            End If

        Catch ex As Exception
            MsgBox("Error Downloading Contact Support Or Try Again")
            client2.CancelAsync()
            boolDownloaderbusy2 = False

        End Try

    End Sub
    ''' <summary>
    ''' Records the file in the completed list, then removes the first pending entry when any exist.
    ''' And binds tighter than Or, and boolDownloaderbusy2 was set False just above, so the outer
    ''' test passes whenever this handler runs.
    ''' </summary>
    Private Sub client2_DownloadFileCompleted(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)

        prgctlProgress2.Visibility = Visibility.Hidden
        client2.CancelAsync()
        boolDownloaderbusy2 = False
        Try
            lblctlDownload2Title.Content = DownloadingFile2 + " Completed"

            boolDownloaderbusy2 = False
            _CompletedDownloadsCollection.Add(New completedDownloads(_DownloadingFile2))

            If boolDownloaderbusy2 = False Or boolDownloaderbusy1 = False And clsPendingDownloads._DownloadQue.Count > 0 Then

                If clsPendingDownloads._DownloadQue.Count > 0 Then
                    clsPendingDownloads._DownloadQue.RemoveAt(0)
                End If

            End If

        Catch ex As Exception
            MsgBox("Error On Download Complete.  Contact Support")

        End Try
    End Sub
#End Region

    ''' <summary>
    ''' The dialog is shown before its options are set, and the label takes the selected path even
    ''' when it is not saved; only a path that exists is stored and the folder view refreshed.
    ''' </summary>
    Private Sub btnSelectFolder_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectFolder.Click
        Try

            Dim fd As New System.Windows.Forms.FolderBrowserDialog()


            If fd.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
            fd.ShowNewFolderButton = True

            fd.RootFolder = Environment.SpecialFolder.Personal

            fd.ShowNewFolderButton = True

            lblDrivePath.Content = fd.SelectedPath

            If IO.Directory.Exists(lblDrivePath.Content.ToString) Then

                My.Settings.settingDownloadPath = lblDrivePath.Content.ToString
                My.Settings.Save()
                My.Settings.Reload()
                wbDownloadsFolder.Refresh()

            End If
        Catch
            MsgBox("Error Selecting Folder")


        End Try


    End Sub

    ''' <summary>
    ''' Reads the whole response body at the stored update URL as a version string and compares it
    ''' with this assembly's version. Any failure, including network errors or text that is not a
    ''' version, only shows a message.
    ''' </summary>
    Sub UpdateCheck()
        Try
            Dim httpreq As HttpWebRequest = HttpWebRequest.Create(My.Settings.settingUpdateURL)

            Dim httpres As HttpWebResponse = httpreq.GetResponse()
            Dim htmlstr As IO.StreamReader
            htmlstr = New IO.StreamReader(httpres.GetResponseStream)
            Dim strweb As String = htmlstr.ReadToEnd
            htmlstr.Close() : httpres.Close()

            Dim asm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
            Dim verInfo As Version = asm.GetName().Version
            ' Compared as versions, part by part, so 10.0.0.0 is newer than 2.0.0.0.
            If New Version(strweb.Trim) > verInfo Then
                ' Starts the updater by relative path and closes this window, so the update runs
                ' after this window has closed.
                Process.Start("Updater.exe")

                Me.Close()

                Exit Sub

            End If


        Catch
            MsgBox("Error Starting Updater")

        End Try
    End Sub

    Public Property C4 As Boolean

    ''' <summary>
    ''' Returns True, meaning the search tab is locked, when the stored run count exceeds 30 and the
    ''' key check has not passed. Each other unregistered call adds one to the count, so a count of
    ''' 30 still passes once and moves to 31. An exception shows a message and returns False.
    ''' </summary>
    Function exu() As Boolean
        Try
            If _C4 Then
                Return False
            End If

            Dim cou As Integer = modReg.GetRunKey
            If cou > 30 Then

                Return True
            End If
            modReg.UpdateRunKey(1)

            Return False

        Catch ex As Exception
            MessageBox.Show("A Serious Error Occurred. Please Restart The Program", "Serious Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Function
        End Try

    End Function
    ''' <summary>
    ''' Sets _C4 from the key check before calling exu, so a registered user skips the counter; this
    ''' call to exu also counts one run at startup.
    ''' </summary>
    Sub reg()
        Try

            modReg.SetNewKeys()

            If modReg.CheckKeysMatch Then
                _C4 = True
            Else
                _C4 = False
            End If

            Me.Title = Me.Title + Space(1) & modReg.GetVersionKey & "  Your Key " & modReg.GetTrialKey
            If exu() Then
                tabRegister.IsSelected = True
                tabGetVideos.IsEnabled = False
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub imgHelp_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles imgHelp.MouseUp
        Dim frmHelp As New winHelp
        frmHelp.Show()
    End Sub

    ''' <summary>
    ''' Codes of one character or less are ignored; the check runs asynchronously and the answer
    ''' arrives in testCode_TestPinCompleted.
    ''' </summary>
    Private Sub btnRegister_Click(sender As Object, e As RoutedEventArgs) Handles btnRegister.Click
        Try
            If txtRegister.Text.Length > 1 Then
                ProgressRing1.IsActive = True
                Dim testCode As New serviceValidate.ValidatePinClient
                AddHandler testCode.TestPinCompleted, AddressOf testCode_TestPinCompleted
                testCode.TestPinAsync(txtRegister.Text)

            End If

        Catch ex As Exception
            ProgressRing1.IsActive = False
            MsgBox("And Error Occured Trying To Validate Code")
        End Try

    End Sub

    Private Sub testCode_TestPinCompleted(sender As Object, e As serviceValidate.TestPinCompletedEventArgs)

        Try
            ProgressRing1.IsActive = False
            ' The service is expected to answer "<code> Is Valid"; removing " Is Valid" must give
            ' exactly the trimmed typed code. For example, "ABC123 Is Valid" for input " ABC123 "
            ' passes.
            If System.Text.RegularExpressions.Regex.Replace(e.Result.ToString, " Is Valid", "") = Trim(txtRegister.Text) Then
                Dim _key As String = System.Text.RegularExpressions.Regex.Replace(e.Result.ToString, " Is Valid", "")
                txtRegister.Foreground = Brushes.Green
                txtRegister.BorderBrush = Brushes.Green
                btnRegister.Visibility = Visibility.Hidden
                txtRegister.Text = _key & " Has Been Validated."
                ' The validated code is stored through modReg as both the trial key and the UP
                ' key, and C4 is set so exu stops counting.
                modReg.UpdateTrialKey(_key)
                modReg.UpdateUPKey(_key)
                Me.Title = "Adult Movie Downloader 2.0.0.0 Registered " & modReg.GetTrialKey

                C4 = True
                reok()
            Else
                ProgressRing1.IsActive = False
                MsgBox("Error Checking Code. Please Retry Or Connect To Internet")
                txtRegister.Foreground = Brushes.Red
                txtRegister.BorderBrush = Brushes.Red

            End If
            ' These checks run after the comparison above.
            If e.Result = Nothing Then
                MsgBox("Error Validating Code")
                ProgressRing1.IsActive = False
            End If
            If Not IsNothing(e.Error) Then
                ProgressRing1.IsActive = False
                txtRegister.Foreground = Brushes.Red
                txtRegister.BorderBrush = Brushes.Red
                MsgBox("Error Validating Code")
            End If

        Catch ex As Exception
            ProgressRing1.IsActive = False
            MsgBox("Error Checking Code")
        End Try

    End Sub

    ''' <summary>
    ''' Reverses the lock that exu's callers apply: the register tab is deselected and the search
    ''' tab is enabled and selected.
    ''' </summary>
    Sub reok()
        tabRegister.IsSelected = False
        tabGetVideos.IsEnabled = True
        tabGetVideos.IsSelected = True


    End Sub

End Class
