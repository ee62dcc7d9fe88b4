Imports MahApps.Metro
Imports System
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Security
Imports System.Windows
Imports System.Windows.Input

Public Class winPreview


    ''' <summary>
    ''' Applies the dark theme with accent index 4, then loads the preview from the module fields
    ''' set before the window opens. An empty link leaves the player without a source and shows "Not
    ''' Found" instead.
    ''' </summary>
    Private Sub winPreview_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ThemeManager.ChangeTheme(Me, ThemeManager.DefaultAccents(4), Theme.Dark)
        If Not String.IsNullOrEmpty(strMoviePreviewURL) Then
            MediaElement1.Source = New Uri(strMoviePreviewURL)
            lbltitle.Content = strUnformattedMovieTitle
        End If

        If String.IsNullOrEmpty(strMoviePreviewURL) Then
            lbltitle.Content = "Not Found"
        End If

        Dim myversion As String

        myversion = Environment.OSVersion.Version.ToString()

        ' Only the first character of the OS version text is checked.
        If myversion.StartsWith("5") Then
            'XP
            lblXP.Visibility = Visibility.Visible
        End If

    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        'Finds the selected title and adds it to the downloads grid
        Try
            Dim strTitle As String = strFormattedMovieTitle

            If strFormattedMovieTitle = "" Then
                MsgBox("Error Getting Video Filename. Please Select Another Video")
                Exit Sub
            End If

            ' Queues the video only when the link is present and no queued item has the same
            ' title. Because duplicates are matched by title alone, a different link under an
            ' existing title is refused. The format is read from strFormatToUse at the moment of
            ' the click.
            If Not clsPendingDownloads._DownloadQue.Any(Function(p) p.DLTitle = strTitle) And Not String.IsNullOrEmpty(strMoviePreviewURL) Then
                clsPendingDownloads._DownloadQue.Add(New clsQue(strFormattedMovieTitle, strMoviePreviewURL, strFormatToUse))
              
            ElseIf String.IsNullOrEmpty(strMoviePreviewURL) Then
                MsgBox("Error Getting Video Link. Please Select Another Video")
            Else

                MsgBox(strFormattedMovieTitle & " Already Added")
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Keeps the current source as text so the same address can be assigned again after clearing.
    ''' </summary>
    Property orgPreview As String

    Private Sub btnRefresh_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnRefresh.Click
        'Refresh the preview
        If MediaElement1.Source Is Nothing Then
            Exit Sub
        End If
        orgPreview = MediaElement1.Source.ToString

        ' Clearing the source first makes the next assignment a real change, so the player reloads
        ' instead of ignoring an identical Uri.
        MediaElement1.Source = Nothing
        MediaElement1.Source = New Uri(orgPreview)

    End Sub

    Private Sub lblXP_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles lblXP.MouseUp
        ' Opens the help address from application settings with its default shell handler.
        Process.Start(My.Settings.settingViewerHelpURL)
    End Sub
End Class
