''' <summary>
''' State for the selected video, shared module-wide and read by the preview window when it loads
''' and saves.
''' </summary>
Module modMovieInfo
    Public strMoviePreviewURL As String
    Public strFormattedMovieTitle As String
    Public strUnformattedMovieTitle As String
    Public strThumbnailpath As String
    Public previewImages As New List(Of String)
    Public strEmbedurl As String

    Public strFormatToUse As String

End Module
