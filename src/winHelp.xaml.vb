Imports System.IO
Imports System.Windows
Imports System.Windows.Xps.Packaging
Public Class winHelp
    ' Stays open while the viewer shows its pages, and is closed with the window.
    Private doc As XpsDocument

    Private Sub Window_Initialized(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Initialized
        doc = New XpsDocument("help.xps", FileAccess.Read)
        Me.DocumentViewer1.Document = doc.GetFixedDocumentSequence
        Me.DocumentViewer1.FitToWidth()

    End Sub

    Private Sub Window_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Closed
        doc.Close()
    End Sub

End Class
