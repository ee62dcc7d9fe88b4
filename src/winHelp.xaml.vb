Imports System.IO
Imports System.Windows
Imports System.Windows.Xps.Packaging
Public Class winHelp

    Private Sub Window_Initialized(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Initialized
        Dim doc As XpsDocument = New XpsDocument("help.xps", FileAccess.Read)
        Me.DocumentViewer1.Document = doc.GetFixedDocumentSequence
        Me.DocumentViewer1.FitToWidth()
        doc.Close()

    End Sub

End Class
