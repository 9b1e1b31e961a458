' Stand-in for WinRTXamlToolkit's CountdownControl, which no package registry here serves.
' It holds only what MainPage uses: Seconds starts a count down by whole seconds, shown as
' large text, and CountdownComplete is raised once when it reaches zero.
Namespace Global.WinRTXamlToolkit.Controls

    Public Class CountdownControl
        Inherits UserControl

        Private WithEvents myTimer As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(1)}
        Private myText As New TextBlock With {.FontSize = 120}
        Private mySeconds As Integer

        Public Event CountdownComplete As RoutedEventHandler

        Public Sub New()
            Me.Content = myText
        End Sub

        Public Property Seconds As Integer
            Get
                Return mySeconds
            End Get
            Set(value As Integer)
                mySeconds = value
                myText.Text = value.ToString()
                myTimer.Start()
            End Set
        End Property

        Private Sub myTimer_Tick(sender As Object, e As Object) Handles myTimer.Tick
            mySeconds -= 1
            myText.Text = mySeconds.ToString()
            If mySeconds <= 0 Then
                myTimer.Stop()
                RaiseEvent CountdownComplete(Me, New RoutedEventArgs())
            End If
        End Sub
    End Class
End Namespace
