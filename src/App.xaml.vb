''' <summary>
''' アプリケーションの起動。MainPage を表示します。
''' </summary>
NotInheritable Class App
    Inherits Application

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Protected Overrides Sub OnLaunched(e As LaunchActivatedEventArgs)
        ' Each launch replaces the window's content with a new Frame.
        Dim rootFrame As New Frame()
        Window.Current.Content = rootFrame
        ' Launch arguments reach MainPage as its navigation parameter, before Activate shows the
        ' window.
        rootFrame.Navigate(GetType(MainPage), e.Arguments)
        Window.Current.Activate()
    End Sub
End Class
