' Downloads an XML earthquake feed and draws each item on the Bing map as a coloured ellipse with
' a hidden detail panel that a tap toggles. myContent holds the last downloaded or loaded text,
' which the save button writes to a timestamped file in the app's local EarthQuakeData folder. The
' show button's caption acts as its mode: one caption lists the saved files by name and fills
' myFilePaths in the same order, and the other hides the list and downloads again. Picking a list
' entry relies on that order to find the file, then draws its items the same way. Markers are
' never removed from myMap, so each load adds to what is already shown.
Imports Windows.ApplicationModel.Activation
Imports System.Xml
Imports System.Xml.Linq
Imports Windows.UI
Imports Windows.UI.Xaml
Imports Windows.UI.Xaml.Controls
Imports Windows.UI.Xaml.Media
Imports Bing.Maps


Public NotInheritable Class MainPage
    Inherits Page


    ''' <summary>
    ''' Raised once per live item and never reset, so each live panel gets a higher z-index than
    ''' every panel drawn before it.
    ''' </summary>
    Private zIndexNo As Integer = 0
    ''' <summary>
    ''' Raised once per list selection; every panel drawn from that saved file gets this one value.
    ''' </summary>
    Private savedZIndexNo As Integer = 0
    ''' <summary>
    ''' Stays Nothing until a download or file read succeeds; the save button does nothing while it
    ''' is Nothing.
    ''' </summary>
    Private myContent As String
    ''' <summary>
    ''' Full paths, cleared and refilled each time the list is shown; position i belongs to list
    ''' item i.
    ''' </summary>
    Private myFilePaths As New List(Of String)

    Dim myUri As Uri = New Uri("http://nmz.mogken.com/api?c=10&f=xml", UriKind.Absolute)


    ''' <summary>
    ''' Runs on every navigation to the page, so each visit downloads again and adds more markers.
    ''' </summary>
    Protected Overrides Sub OnNavigatedTo(e As Windows.UI.Xaml.Navigation.NavigationEventArgs)

        DataShow()

    End Sub

    ''' <summary>
    ''' Async Sub cannot be awaited, so its callers return before the download finishes.
    ''' </summary>
    Private Async Sub DataShow()

        Dim myHttpClient As New Net.Http.HttpClient

        ' Await frees the UI thread during the download; a failed download is told and draws nothing.
        ' myContent keeps this text for the save button until a saved file replaces it.
        Try
            myContent = Await myHttpClient.GetStringAsync(myUri)
        Catch ex As Exception
            Call New Windows.UI.Popups.MessageDialog("データを取得できませんでした。").ShowAsync()
            Return
        End Try
        myMap.MapType = MapType.Aerial

        Dim dateTimeText As String = String.Empty
        Dim place As String = String.Empty
        Dim latitude As String = String.Empty
        Dim longitude As String = String.Empty
        Dim magnitude As String = String.Empty
        Dim intensity As String = String.Empty
        ' dayStr is local today as year-MM-dd; the "00" format pads month 3 to "03" and day 7 to
        ' "07".
        Dim nowYear As Integer = DateTime.Now.Year
        Dim nowMonth As Integer = DateTime.Now.Month
        Dim nowNumberDay As Integer = DateTime.Now.Day
        Dim dayStr = nowYear.ToString() + "-" + nowMonth.ToString("00") + "-" + nowNumberDay.ToString("00")

        Dim xml As System.Xml.Linq.XElement = XElement.Parse(myContent)

        ' Only direct item children of the root are read; each gives one panel and one ellipse.
        For Each item As XElement In xml.Elements("item")

            zIndexNo = zIndexNo + 1

            ' Element returns Nothing for a missing child, so an item lacking any of these six
            ' elements throws on .Value.
            place = item.Element("epicenter_location_name").Value

            dateTimeText = item.Element("detection_date").Value
            latitude = item.Element("epicenter_coor_lat").Value
            longitude = item.Element("epicenter_coor_long").Value
            magnitude = item.Element("magnitude").Value
            intensity = item.Element("intensity").Value
            ' The string coordinates are converted implicitly to numbers, and non-numeric text
            ' throws. The centre moves with every item and ends on the last one.
            myMap.Center = New Bing.Maps.Location(latitude, longitude)

            'MapLayer()で「現在の情報」データ作成
            Dim myStackPanel As New StackPanel

            Dim myEllipse As New Windows.UI.Xaml.Shapes.Ellipse
            myEllipse.Width = 20
            myEllipse.Height = 20
            myEllipse.Stroke = New SolidColorBrush(Colors.Blue)

            myStackPanel.SetValue(Windows.UI.Xaml.Controls.Canvas.ZIndexProperty, zIndexNo)


            myStackPanel.Background = New SolidColorBrush(Colors.Gainsboro)
            ' Starts collapsed; only the ellipse's Tapped handler shows it.
            myStackPanel.Visibility = Windows.UI.Xaml.Visibility.Collapsed


            Dim myTextBlock As New Windows.UI.Xaml.Controls.TextBlock
            myTextBlock.Padding = New Windows.UI.Xaml.Thickness(5)
            myTextBlock.Text = "発生日時=" + dateTimeText + vbNewLine + "震源地=" + place + vbNewLine + "マグニチュード=" + magnitude + vbNewLine + "震度=" + intensity
            myTextBlock.Foreground = New SolidColorBrush(Colors.Navy)
            myTextBlock.FontSize = 20


            myStackPanel.Children.Add(myTextBlock)

            ' Anchored at the same location as the ellipse, so the details open over the marker.
            MapLayer.SetPosition(myStackPanel, New Location(latitude, longitude))
            myMap.Children.Add(myStackPanel)


            '震源の位置の表示
            Dim todayDay As DateTime = DateTime.Now
            ' Yesterday is built the same way as dayStr. AddDays handles rollover, so on day 1 of
            ' month 3 it yields the last day of month 2.
            Dim yesterdayYear As Integer = todayDay.AddDays(-1).Year
            Dim yesterdayMonth = todayDay.AddDays(-1).Month.ToString("00")
            Dim yesterdayNumberDay = todayDay.AddDays(-1).Day.ToString("00")
            Dim yesterdayStr = CStr(yesterdayYear) + "-" + yesterdayMonth + "-" + yesterdayNumberDay


            ' Colour comes from a substring match on detection_date: orange for yesterday, red for
            ' today, yellow otherwise. A date not written in year-MM-dd form always turns yellow.
            If dateTimeText.Contains(yesterdayStr) Then
                myEllipse.Fill = New SolidColorBrush(Colors.Orange)
            Else
                If dateTimeText.Contains(dayStr) Then
                    myEllipse.Fill = New SolidColorBrush(Colors.Red)
                Else
                    myEllipse.Fill = New SolidColorBrush(Colors.Yellow)

                End If

            End If

            MapLayer.SetPosition(myEllipse, New Location(latitude, longitude))
            myMap.Children.Add(myEllipse)
            ' myStackPanel is declared inside the loop, so each lambda captures its own panel and
            ' a tap opens only that quake's details.
            AddHandler myEllipse.Tapped, Sub() myStackPanel.Visibility = Windows.UI.Xaml.Visibility.Visible
            ' A tap on the open panel hides it again.
            AddHandler myStackPanel.Tapped, Sub() myStackPanel.Visibility = Windows.UI.Xaml.Visibility.Collapsed

        Next

    End Sub


    Private Async Sub dataSaveButton_Click(sender As Object, e As RoutedEventArgs) Handles dataSaveButton.Click

        If myContent Is Nothing Then Return
        Dim myTime As DateTime = DateTime.Now
        ' The name is built from local time down to the second. A second save in the same second
        ' replaces the first.
        Dim nameTime As String = myTime.ToString("yyyy年MM月dd日HH時mm分ss秒") + ".xml"

        Dim myLocalFolder = Windows.Storage.ApplicationData.Current.LocalFolder
        ' OpenIfExists creates the folder on the first save and reuses it afterwards.
        Dim myDataFolder = Await myLocalFolder.CreateFolderAsync("EarthQuakeData", Windows.Storage.CreationCollisionOption.OpenIfExists)

        ' ReplaceExisting lets a same-second save overwrite the earlier file instead of failing.
        Dim myFile = Await myDataFolder.CreateFileAsync(nameTime, Windows.Storage.CreationCollisionOption.ReplaceExisting)
        Await Windows.Storage.FileIO.WriteTextAsync(myFile, myContent)

        Dim dialog As New Windows.UI.Popups.MessageDialog("データを保存しました。")
        Await dialog.ShowAsync()

    End Sub

    Private Async Sub dataShowButton_Click(sender As Object, e As RoutedEventArgs) Handles dataShowButton.Click

        ' The caption is the only mode state; a caption matching neither string makes the click do
        ' nothing.
        Dim myButtonContent = Me.dataShowButton.Content.ToString

        If myButtonContent = "過去のデータ一覧" Then

            ListBox1.Visibility = Windows.UI.Xaml.Visibility.Visible

            Dim myLocalFolder = Windows.Storage.ApplicationData.Current.LocalFolder
            Dim myDataFolder = Await myLocalFolder.CreateFolderAsync("EarthQuakeData", Windows.Storage.CreationCollisionOption.OpenIfExists)

            ' The order returned here fixes both the list positions and the myFilePaths positions.
            Dim myFiles As IReadOnlyList(Of Windows.Storage.StorageFile) = Await myDataFolder.GetFilesAsync()
            Dim myFileNames As List(Of String) = New List(Of String)
            myFilePaths.Clear()

            For Each myFile In myFiles
                ' The list shows names without ".xml", which is the timestamp part of each saved
                ' name.
                myFileNames.Add(System.IO.Path.GetFileNameWithoutExtension(myFile.Path))
                myFilePaths.Add(myFile.Path)

            Next

            ' A new list replaces the old source, so files saved since the last listing now
            ' appear.
            ListBox1.ItemsSource = myFileNames
            Me.dataShowButton.Content = "現在のデータ表示"

        ElseIf myButtonContent = "現在のデータ表示" Then

            ListBox1.Visibility = Windows.UI.Xaml.Visibility.Collapsed
            Me.dataShowButton.Content = "過去のデータ一覧"
            ' Not awaited; it fetches live data again and adds its markers on top of the existing
            ' ones.
            DataShow()

        End If

    End Sub


    Private Async Sub ListBox1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListBox1.SelectionChanged


        ' Raised before any file is matched, so it also rises when the selection finds no file.
        savedZIndexNo = savedZIndexNo + 1
        Dim myLocalFolder = Windows.Storage.ApplicationData.Current.LocalFolder
        ' Lists the folder again instead of keeping the files from the show button; only paths in
        ' myFilePaths link the two listings.
        Dim myDataFolder = Await myLocalFolder.CreateFolderAsync("EarthQuakeData", Windows.Storage.CreationCollisionOption.OpenIfExists)

        Dim myFiles As IReadOnlyList(Of Windows.Storage.StorageFile) = Await myDataFolder.GetFilesAsync()


        Dim selectedIndex = ListBox1.SelectedIndex

        For Each myFile In myFiles

            ' Paths are matched to the list by position: myFilePaths is filled in the same order as
            ' the list items, and IndexOf returns the first place a path appears.
            If myFilePaths.IndexOf(myFile.Path) = selectedIndex Then

                ' Replaces myContent, so a save after this writes the loaded file's text under a
                ' new timestamp.
                myContent = Await Windows.Storage.FileIO.ReadTextAsync(myFile)

                Dim dateTimeText As String = String.Empty
                Dim place As String = String.Empty
                Dim latitude As String = String.Empty
                Dim longitude As String = String.Empty
                Dim magnitude As String = String.Empty
                Dim intensity As String = String.Empty
                Dim nowYear As Integer = DateTime.Now.Year
                Dim nowMonth As Integer = DateTime.Now.Month
                Dim nowNumberDay As Integer = DateTime.Now.Day
                ' Colours use today's date, not the day the file was saved, so an old file's
                ' markers are mostly yellow.
                Dim dayStr = nowYear.ToString() + "-" + nowMonth.ToString("00") + "-" + nowNumberDay.ToString("00")
                Dim xml As System.Xml.Linq.XElement = XElement.Parse(myContent)

                For Each item As XElement In xml.Elements("item")

                    zIndexNo = zIndexNo + 1

                    place = item.Element("epicenter_location_name").Value
                    dateTimeText = item.Element("detection_date").Value
                    latitude = item.Element("epicenter_coor_lat").Value
                    longitude = item.Element("epicenter_coor_long").Value
                    magnitude = item.Element("magnitude").Value
                    intensity = item.Element("intensity").Value
                    ' The centre moves with each item, as in DataShow, ending on the file's last
                    ' item.
                    myMap.Center = New Bing.Maps.Location(latitude, longitude)

                    'MapLayer()で「現在の情報」データ作成
                    Dim myStackPanel As New StackPanel

                    Dim myEllipse As New Windows.UI.Xaml.Shapes.Ellipse
                    myEllipse.Width = 20
                    myEllipse.Height = 20
                    myEllipse.Stroke = New SolidColorBrush(Colors.Blue)

                    ' All markers from one saved file share savedZIndexNo, which rises by one per
                    ' selection, so panels from a later selection draw above those from an earlier
                    ' one.
                    myStackPanel.SetValue(Windows.UI.Xaml.Controls.Canvas.ZIndexProperty, savedZIndexNo)

                    myStackPanel.Background = New SolidColorBrush(Colors.Gainsboro)
                    myStackPanel.Visibility = Windows.UI.Xaml.Visibility.Collapsed
                    Dim myTextBlock As New Windows.UI.Xaml.Controls.TextBlock
                    myTextBlock.Padding = New Windows.UI.Xaml.Thickness(5)
                    myTextBlock.Text = "発生日時=" + dateTimeText + vbNewLine + "震源地=" + place + vbNewLine + "マグニチュード=" + magnitude + vbNewLine + "震度=" + intensity
                    myTextBlock.Foreground = New SolidColorBrush(Colors.Navy)
                    myTextBlock.FontSize = 20

                    myStackPanel.Children.Add(myTextBlock)

                    MapLayer.SetPosition(myStackPanel, New Location(latitude, longitude))
                    ' The panel and ellipse are built as in DataShow; only the z-index source
                    ' differs.
                    myMap.Children.Add(myStackPanel)


                    '震源の位置の表示
                    Dim todayDay As DateTime = DateTime.Now
                    Dim yesterdayYear As Integer = todayDay.AddDays(-1).Year
                    Dim yesterdayMonth = todayDay.AddDays(-1).Month.ToString("00")
                    Dim yesterdayNumberDay = todayDay.AddDays(-1).Day.ToString("00")
                    Dim yesterdayStr = CStr(yesterdayYear) + "-" + yesterdayMonth + "-" + yesterdayNumberDay


                    If dateTimeText.Contains(yesterdayStr) Then
                        myEllipse.Fill = New SolidColorBrush(Colors.Orange)
                    Else
                        If dateTimeText.Contains(dayStr) Then
                            myEllipse.Fill = New SolidColorBrush(Colors.Red)
                        Else
                            myEllipse.Fill = New SolidColorBrush(Colors.Yellow)

                        End If

                    End If



                    MapLayer.SetPosition(myEllipse, New Location(latitude, longitude))
                    myMap.Children.Add(myEllipse)
                    ' Each iteration declares its own panel, so each lambda toggles only its own
                    ' quake's details.
                    AddHandler myEllipse.Tapped, Sub() myStackPanel.Visibility = Windows.UI.Xaml.Visibility.Visible
                    AddHandler myStackPanel.Tapped, Sub() myStackPanel.Visibility = Windows.UI.Xaml.Visibility.Collapsed


                Next

            End If

        Next
        ' Hiding the list and restoring the listing caption means the next button click lists the
        ' files again.
        ListBox1.Visibility = Windows.UI.Xaml.Visibility.Collapsed
        Me.dataShowButton.Content = "過去のデータ一覧"

    End Sub

End Class
