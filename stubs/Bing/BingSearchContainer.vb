' Stand-in for the client of the retired Bing Search service, which no registry serves. Video
' searches BingCatalogue.txt, a small made-up catalogue copied beside the program: a result is a
' line whose title holds each plain word of the query and whose page address holds the HOST of
' each site:HOST word, ignoring case.
Imports System.IO
Imports System.Net

Namespace Bing
    Public Class BingSearchContainer
        Public Property Credentials As ICredentials

        Public Sub New(serviceRoot As Uri)
        End Sub

        Public Function Video(query As String, options As String, market As String, adult As String, latitude As Double?, longitude As Double?, filters As String, sortBy As String) As VideoQuery
            Return New VideoQuery(query)
        End Function
    End Class

    Public Class VideoQuery
        Private ReadOnly words As String()

        Public Sub New(query As String)
            words = query.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        End Sub

        Public Function Execute() As IEnumerable(Of VideoResult)
            Dim results As New List(Of VideoResult)
            For Each line As String In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BingCatalogue.txt"))
                If line.StartsWith("#") Then Continue For
                Dim fields As String() = line.Split(ControlChars.Tab)
                If words.All(Function(word) If(word.StartsWith("site:"), Holds(fields(1), word.Substring(5)), Holds(fields(0), word))) Then
                    results.Add(New VideoResult With {.Title = fields(0), .MediaUrl = fields(1), .Thumbnail = New Thumbnail With {.MediaUrl = fields(2)}, .RunTime = CInt(fields(3))})
                End If
            Next
            Return results
        End Function

        Private Shared Function Holds(text As String, word As String) As Boolean
            Return text.IndexOf(word, StringComparison.OrdinalIgnoreCase) >= 0
        End Function
    End Class

    Public Class VideoResult
        Public Property Title As String
        Public Property MediaUrl As String
        Public Property Thumbnail As Thumbnail
        ''' <summary>Milliseconds; 0 where the catalogue gives none.</summary>
        Public Property RunTime As Integer
    End Class

    Public Class Thumbnail
        Public Property MediaUrl As String
    End Class
End Namespace
