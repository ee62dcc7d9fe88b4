Imports System.ComponentModel

''' <summary>
''' One queued download, made of a title, a link and an output format, fixed at construction and
''' read-only afterwards. The preview window creates it on Save and uses DLTitle alone to detect
''' duplicates.
''' </summary>
Public Class clsQue

    Private _DLTitle As String
    Private _DLURL As String
    Private _FormatToUse As String


    Public ReadOnly Property DLTitle As String
        Get
            Return _DLTitle
        End Get
    End Property

    Public ReadOnly Property DLURL As String
        Get
            Return _DLURL
        End Get
    End Property


    Public ReadOnly Property FormatToUse As String
        Get
            Return _FormatToUse
        End Get
    End Property

    ''' <summary>
    ''' Any exception during assignment is shown in a message box rather than thrown.
    ''' </summary>
    Public Sub New(ByVal DLstrTitle As String, ByVal DLstrUrl As String, ByVal DLFormatToUse As String)
        Try
            _DLTitle = DLstrTitle
            _DLURL = DLstrUrl
            _FormatToUse = DLFormatToUse

        Catch ex As Exception
            MsgBox(ex.ToString)

        End Try

    End Sub

 
End Class
