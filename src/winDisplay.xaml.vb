Imports System.Windows

Public Class winDisplay
    Public Sub New(PID As String, Name As String)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        ProfileDisplay.DisplayProfile(PID.Trim(), Name)

    End Sub
    ''' <summary>
    ''' Only forwards to the control, after the constructor has already passed it the profile.
    ''' </summary>
    Public WriteOnly Property ShowImages As Boolean
        Set(value As Boolean)
            ProfileDisplay.ShowImages = value
        End Set
    End Property
    Private Sub winDisplay_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' Read in Loaded, after the constructor has passed the profile to the control.
        Me.Title = $"Profile display for {ProfileDisplay.Title}"
    End Sub

End Class
