''' <summary>
''' Holds one search result's title, link, thumbnail and runtime as strings. They are set once in
''' the constructor and exposed only through read-only properties, so a result cannot change after
''' it is created. The constructor's Try shows any exception in a message box instead of letting it
''' escape to the caller.
''' </summary>
Public Class BingResults

    Private _Title As String
    Private _URL As String
    Private _Thumb As String
    Private _Runtime As String

    Public ReadOnly Property Runtime As String
        Get
            Return _Runtime
        End Get
    End Property

    Public ReadOnly Property Thumb As String
        Get
            Return _Thumb
        End Get
    End Property

    Public ReadOnly Property Title As String
        Get
            Return _Title
        End Get
    End Property

    Public ReadOnly Property URL As String
        Get
            Return _URL
        End Get
    End Property

    Public Sub New(ByVal strTitle As String, ByVal strUrl As String, ByVal strThumb As String, ByVal strRuntime As String)
        Try
            _Title = strTitle
            _URL = strUrl
            _Thumb = strThumb
            _Runtime = strRuntime

        Catch ex As Exception
            MsgBox(ex.ToString)

        End Try


    End Sub

End Class
