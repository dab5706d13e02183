' The part of MainPage that the XAML compiler writes from MainPage.xaml.
Imports Windows.UI.Xaml
Imports Windows.UI.Xaml.Controls

Partial Class MainPage
    Friend WithEvents myCanvas As Canvas
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents recognizeButton As Button
    Friend WithEvents clearButton As Button
    Friend WithEvents MediaElement1 As MediaElement

    Private Sub InitializeComponent()
        Application.LoadComponent(Me, New Uri("ms-appx:///MainPage.xaml"))
    End Sub
End Class
