' Stand-in for the MahApps.Metro package, which no registry here serves. It holds only the members
' that the program's windows use: MetroWindow, ProgressRing, TransitioningContentControl, and a
' ThemeManager that colours a window by theme and accent.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Enum Theme
    Light
    Dark
End Enum

Public Class Accent
    Public ReadOnly Property Brush As SolidColorBrush

    Public Sub New(color As Color)
        Brush = New SolidColorBrush(color)
    End Sub
End Class

Public NotInheritable Class ThemeManager
    Public Shared ReadOnly Property DefaultAccents As Accent() = {
        New Accent(Color.FromRgb(&HE5, &H14, &H0)),
        New Accent(Color.FromRgb(&H60, &HA9, &H17)),
        New Accent(Color.FromRgb(&H11, &H9E, &HDA)),
        New Accent(Color.FromRgb(&H65, &H4A, &HDB)),
        New Accent(Color.FromRgb(&HFA, &H68, &H0))}

    ''' <summary>
    ''' Gives the window the theme's background and text colours, and the accent's colour on its border.
    ''' </summary>
    Public Shared Sub ChangeTheme(window As Window, accent As Accent, windowTheme As Theme)
        window.Background = If(windowTheme = Theme.Dark, Brushes.Black, Brushes.White)
        window.Foreground = If(windowTheme = Theme.Dark, Brushes.White, Brushes.Black)
        window.BorderBrush = accent.Brush
        window.BorderThickness = New Thickness(1)
    End Sub
End Class

Namespace Controls
    Public Class MetroWindow
        Inherits Window
    End Class

    Public Class TransitioningContentControl
        Inherits ContentControl
    End Class

    ''' <summary>
    ''' A running busy indicator while IsActive is true; hidden while it is false.
    ''' </summary>
    Public Class ProgressRing
        Inherits ProgressBar

        Public Shared ReadOnly IsActiveProperty As DependencyProperty = DependencyProperty.Register(
            "IsActive", GetType(Boolean), GetType(ProgressRing), New PropertyMetadata(False, AddressOf OnIsActiveChanged))

        Public Property IsActive As Boolean
            Get
                Return CBool(GetValue(IsActiveProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsActiveProperty, value)
            End Set
        End Property

        Public Sub New()
            Height = 10
            VerticalAlignment = VerticalAlignment.Top
            ShowActive(False)
        End Sub

        Private Shared Sub OnIsActiveChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            CType(d, ProgressRing).ShowActive(CBool(e.NewValue))
        End Sub

        Private Sub ShowActive(active As Boolean)
            IsIndeterminate = active
            Visibility = If(active, Visibility.Visible, Visibility.Collapsed)
        End Sub
    End Class
End Namespace
