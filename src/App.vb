''' <summary>
''' Starts the app: Main gives Application.Start a factory for App, and the launch shows MainPage in
''' a new frame, then activates the window.
''' </summary>
Public Class App
    Inherits Application

    Protected Overrides Sub OnLaunched(args As LaunchActivatedEventArgs)
        Dim rootFrame As New Frame
        Window.Current.Content = rootFrame
        rootFrame.Navigate(GetType(MainPage))
        Window.Current.Activate()
    End Sub

    Shared Sub Main()
        Application.Start(Function(p) New App())
    End Sub
End Class
