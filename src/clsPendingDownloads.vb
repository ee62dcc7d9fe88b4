Imports System.Collections.ObjectModel
Imports System.ComponentModel


Public Class clsPendingDownloads
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' Shared, so every instance and the preview window's direct Add calls all use one queue. The
    ''' collection raises its own change events, so bound views see additions without
    ''' PropertyChanged.
    ''' </summary>
    Public Shared _DownloadQue As New ObservableCollection(Of clsQue)

    Public Sub New()

    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public ReadOnly Property DownloadURLTitleCollection As ObservableCollection(Of clsQue)
        Get
            Return _DownloadQue
        End Get
      End Property

    ''' <summary>
    ''' The argument is ignored, and the event always names DownloadURLTitleCollection.
    ''' </summary>
    Protected Sub OnPropertyChanged(downloadcollection As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DownloadURLTitleCollection"))
    End Sub

  
End Class
