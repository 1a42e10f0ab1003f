Imports Windows.ApplicationModel.Activation
Imports Windows.UI.Xaml
Imports Windows.UI.Xaml.Controls

NotInheritable Class App
    Inherits Application

    ''' <summary>
    ''' Each launch builds a new frame and replaces whatever the window held before.
    ''' </summary>
    Protected Overrides Sub OnLaunched(e As LaunchActivatedEventArgs)
        '(1) ウィンドウにフレームを置き、MainPageを表示する
        Dim rootFrame As New Frame()
        Window.Current.Content = rootFrame
        ' The launch arguments reach MainPage as its navigation parameter.
        rootFrame.Navigate(GetType(MainPage), e.Arguments)
        ' Without activation, the window is never shown.
        Window.Current.Activate()
    End Sub

End Class
