' The page's jobs through the program's start, with the feed stand-in serving these tests' items and
' an empty EarthQuakeData folder for each test.
Public Class JobTests
    Private Shared ReadOnly feedFile As String = IO.Path.GetTempFileName()
    Private ReadOnly dataFolder As String
    Private ReadOnly output As New IO.StringWriter

    Shared Sub New()
        QuakeApi.Start("8932", feedFile)
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:8932")
    End Sub

    Public Sub New()
        ' On Unix, LocalApplicationData comes from XDG_DATA_HOME, so each test gets a fresh app
        ' local folder under a new temporary directory.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", IO.Directory.CreateTempSubdirectory().FullName)
        dataFolder = IO.Directory.CreateDirectory(Windows.Storage.ApplicationData.Current.LocalFolder.Path & "/EarthQuakeData").FullName
        Feed(Quake(0, "A", 35.1), Quake(1, "B", 36.2), Quake(5, "C", 33.3))
    End Sub

    ' An item at latitude, latitude + 100.
    Private Shared Function Quake(daysAgo As Integer, place As String, latitude As Double) As XElement
        Return <item><epicenter_location_name><%= place %></epicenter_location_name>
                   <detection_date><%= Date.Now.AddDays(-daysAgo).ToString("yyyy-MM-dd HH:mm:ss") %></detection_date>
                   <epicenter_coor_lat><%= latitude %></epicenter_coor_lat><epicenter_coor_long><%= latitude + 100 %></epicenter_coor_long>
                   <magnitude>4.<%= daysAgo %></magnitude><intensity><%= daysAgo + 1 %></intensity></item>
    End Function

    Private Shared Sub Feed(ParamArray items As XElement())
        Call <quakes><%= items %></quakes>.Save(feedFile)
    End Sub

    ' Starts the program from its entry point, with no input lines.
    Private Sub Start()
        ' With no input lines, the host loop ends at once, so App.Main returns after the launch's
        ' Activate; everything printed collects in output across starts.
        Console.SetIn(New IO.StringReader(""))
        Console.SetOut(output)
        App.Main()
    End Sub

    Private Shared Function Find(name As String) As Object
        Return CType(Window.Current.Content, FrameworkElement).FindName(name)
    End Function

    <Fact>
    Public Sub LaunchMarksEachQuakeWithItsColourAndHiddenDetailsOrTellsAFailedDownload()
        Start()
        Dim map = Find("myMap"), quakes = XElement.Load(feedFile).Elements().ToList(), colours = {"Red", "Orange", "Yellow"}
        ' Expected centre is C's location, the last item in feed order, and two children per item.
        Assert.Equal("Aerial 33.3,133.3 6", $"{map.MapType} {map.Center} {map.Children.Count}")
        For i = 0 To 2
            ' Children alternate by item: item i's panel is at 2i and its marker at 2i + 1.
            Dim panel = map.Children(2 * i), ellipse = map.Children(2 * i + 1), q = quakes(i)
            Assert.Equal(Visibility.Collapsed, CType(panel.Visibility, Visibility))
            Assert.Equal($"発生日時={q.<detection_date>.Value}{vbCrLf}震源地={q.<epicenter_location_name>.Value}{vbCrLf}マグニチュード={q.<magnitude>.Value}{vbCrLf}震度={q.<intensity>.Value}", CStr(panel.Children(0).Text))
            Assert.Equal($"{q.<epicenter_coor_lat>.Value},{q.<epicenter_coor_long>.Value} {colours(i)}", $"{ellipse.GetValue(MapLayer.PositionProperty)} {ellipse.Fill.Color.Name}")
        Next
        Dim proxy = Net.Http.HttpClient.DefaultProxy
        Net.Http.HttpClient.DefaultProxy = New Net.WebProxy("http://127.0.0.1:1")
        Try
            Start()
        Finally
            Net.Http.HttpClient.DefaultProxy = proxy
        End Try
        Find("dataSaveButton").RaiseClick()
        Assert.Empty(IO.Directory.GetFiles(dataFolder))
        Assert.Contains("データを取得できませんでした。", output.ToString())
    End Sub

    <Fact>
    Public Sub TappingAMarkerShowsItsOwnPanelAndTappingThePanelHidesIt()
        Start()
        Dim children = Find("myMap").Children
        ' Child 3 is B's marker, so only B's panel at index 2 should become visible.
        children(3).RaiseTapped()
        Assert.Equal({Visibility.Collapsed, Visibility.Visible, Visibility.Collapsed}, {children(0).Visibility, children(2).Visibility, children(4).Visibility})
        children(2).RaiseTapped()
        Assert.Equal(Visibility.Collapsed, CType(children(2).Visibility, Visibility))
    End Sub

    <Fact>
    Public Sub SaveWritesTheFeedTextAndASecondSaveInTheSameSecondReplacesIt()
        Start()
        ' Waits for the next whole second, so both saves fall within one second and get the same
        ' seconds-stamped name; for example, at .300 it sleeps 700 ms.
        Threading.Thread.Sleep(1000 - Date.Now.Millisecond)
        Find("dataSaveButton").RaiseClick()
        Find("dataSaveButton").RaiseClick()
        Dim file = Assert.Single(IO.Directory.GetFiles(dataFolder))
        Assert.Matches("/\d{4}年\d\d月\d\d日\d\d時\d\d分\d\d秒\.xml$", file)
        Assert.Equal(New Net.Http.HttpClient().GetStringAsync("http://nmz.mogken.com/api?c=10&f=xml").Result, IO.File.ReadAllText(file))
        Assert.Contains("データを保存しました。", output.ToString())
    End Sub

    <Fact>
    Public Sub ListShowsTheSavedNamesInOrderAndNoneBeforeAnySave()
        Start()
        Dim show = Find("dataShowButton"), list = Find("ListBox1")
        show.RaiseClick()
        Assert.Equal("Visible 0 現在のデータ表示", $"{list.Visibility} {list.ItemsSource.Count} {show.Content}")
        ' The second click returns to the current data; the files are then written b before a, to
        ' show the list's order comes from the names.
        show.RaiseClick()
        IO.File.WriteAllText(dataFolder & "/b.xml", "")
        IO.File.WriteAllText(dataFolder & "/a.xml", "")
        show.RaiseClick()
        Assert.Equal({"a", "b"}, CType(list.ItemsSource, IEnumerable(Of String)))
    End Sub

    <Fact>
    Public Sub SelectingASavedFileDrawsItsQuakesAndClosesTheList()
        Start()
        ' One item, D, a day old; the expected eight children are the launch's six plus D's panel
        ' and marker.
        Call <quakes><%= Quake(1, "D", 40.4) %></quakes>.Save(dataFolder & "/saved.xml")
        Find("dataShowButton").RaiseClick()
        Find("ListBox1").SelectedIndex = 0
        Dim map = Find("myMap")
        Assert.Equal("8 40.4,140.4 Orange", $"{map.Children.Count} {map.Center} {map.Children(7).Fill.Color.Name}")
        Assert.Equal("Collapsed 過去のデータ一覧", $"{Find("ListBox1").Visibility} {Find("dataShowButton").Content}")
    End Sub

    <Fact>
    Public Sub BackToTheCurrentDataDownloadsAndDrawsTheFeedAgain()
        Start()
        Find("dataShowButton").RaiseClick()
        ' Rewrites the feed before going back, so the re-download draws E after the launch's six
        ' children.
        Feed(Quake(0, "E", 43.5))
        Find("dataShowButton").RaiseClick()
        Dim map = Find("myMap")
        Assert.Equal("8 43.5,143.5", $"{map.Children.Count} {map.Center}")
        Assert.Equal("Collapsed 過去のデータ一覧", $"{Find("ListBox1").Visibility} {Find("dataShowButton").Content}")
    End Sub

    <Fact>
    Public Sub ListingAgainAfterASaveReopensTheNewestFile()
        ' 0.xml sorts ahead of the saved file, whose name starts with the year's digits, so index
        ' 1 selects the new save.
        IO.File.WriteAllText(dataFolder & "/0.xml", "<quakes/>")
        Start()
        Find("dataShowButton").RaiseClick()
        Find("dataShowButton").RaiseClick()
        Find("dataSaveButton").RaiseClick()
        Find("dataShowButton").RaiseClick()
        Find("ListBox1").SelectedIndex = 1
        ' Six children each from the launch, the redraw on going back, and the selected file's
        ' three items.
        Assert.Equal(18, CInt(Find("myMap").Children.Count))
    End Sub
End Class
