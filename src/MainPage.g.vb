' What the XAML compiler makes of MainPage.xaml on Windows, written by hand.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MainPage
    Friend WithEvents myMap As Bing.Maps.Map
    Friend WithEvents dataSaveButton As Button
    Friend WithEvents dataShowButton As Button
    Friend WithEvents ListBox1 As ListBox

    Private Sub InitializeComponent()
        Application.LoadComponent(Me, New Uri("ms-appx:///MainPage.xaml"))
        myMap = FindName("myMap")
        dataSaveButton = FindName("dataSaveButton")
        dataShowButton = FindName("dataShowButton")
        ListBox1 = FindName("ListBox1")
    End Sub
End Class
