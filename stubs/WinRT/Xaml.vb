' Stand-in for the Windows Runtime's XAML, colours, dialogs and app host: it keeps the element tree
' and raises its events, but draws nothing. The host prints the window as text and reads input lines.
Namespace Windows.UI

    Public Structure Color
        ''' <summary>
        ''' A colour holds only its name here, unlike Windows.UI.Color, which holds A, R, G and B
        ''' bytes.
        ''' </summary>
        Public ReadOnly Name As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Structure

    ' Colours are known by their names alone.
    Public Class Colors
        Public Shared ReadOnly Blue As New Color("Blue"), Gainsboro As New Color("Gainsboro"), Navy As New Color("Navy"),
            Orange As New Color("Orange"), Red As New Color("Red"), Yellow As New Color("Yellow")
    End Class

End Namespace

Namespace Windows.UI.Xaml

    Public Enum Visibility
        Visible
        Collapsed
    End Enum

    Public Class RoutedEventArgs
    End Class

    Public Structure Thickness
        ''' <summary>
        ''' The length is ignored here, unlike Windows.UI.Xaml.Thickness, which sets all four sides
        ''' to it.
        ''' </summary>
        Public Sub New(uniformLength As Double)
        End Sub
    End Structure

    Public Class DependencyProperty
    End Class

    Public Class DependencyObject
        Private ReadOnly values As New Dictionary(Of DependencyProperty, Object)

        Public Sub SetValue(dp As DependencyProperty, value As Object)
            values(dp) = value
        End Sub

        Public Function GetValue(dp As DependencyProperty) As Object
            ' An unset property gives Nothing here, unlike Windows.UI.Xaml, where it gives the
            ' default value from the property's registered metadata.
            Return values.GetValueOrDefault(dp)
        End Function
    End Class

    Public Class UIElement
        Inherits DependencyObject
        Public Property Visibility As Visibility
        Public Event Tapped(sender As Object, e As RoutedEventArgs)

        ' The host's tap.
        Public Sub RaiseTapped()
            RaiseEvent Tapped(Me, New RoutedEventArgs)
        End Sub

        ' The elements directly below this one.
        Friend Function Items() As IEnumerable(Of UIElement)
            If TypeOf Me Is Panel Then Return CType(Me, Panel).Children
            Dim content = TryCast(TryCast(Me, ContentControl)?.Content, UIElement)
            Return If(content Is Nothing, New UIElement() {}, {content})
        End Function
    End Class

    Public Class FrameworkElement
        Inherits UIElement
        Public Property Name As String
        ''' <summary>
        ''' Width and Height start at 0 here, unlike Windows.UI.Xaml, where an unset size is NaN,
        ''' meaning automatic.
        ''' </summary>
        Public Property Width As Double
        Public Property Height As Double

        ' Searches this element and all the elements below it.
        Public Function FindName(name As String) As Object
            If Me.Name = name Then Return Me
            Return Items().OfType(Of FrameworkElement).Select(Function(item) item.FindName(name)).FirstOrDefault(Function(found) found IsNot Nothing)
        End Function
    End Class

    Public Class Window
        Public Shared ReadOnly Property Current As New Window
        Public Property Content As UIElement

        ' Shows the window once the Async Subs end: here, prints it as text, one line an element.
        Public Sub Activate()
            Dispatcher.WaitIdle()
            Print(Content, "", "")
        End Sub

        Private Shared Sub Print(element As Object, indent As String, index As String)
            Dim line = (indent & index & element.GetType().Name & " " & TryCast(element, FrameworkElement)?.Name).TrimEnd()
            If element.Visibility = Visibility.Collapsed Then line &= " Collapsed"
            If TypeOf element Is Button Then line &= " " & element.Content.ToString()
            If TypeOf element Is TextBlock Then line &= " " & element.Text.Replace(vbCrLf, " ")
            If TypeOf element Is ListBox AndAlso element.ItemsSource IsNot Nothing Then line &= " [" & String.Join(", ", CType(element.ItemsSource, IEnumerable).Cast(Of Object)) & "]"
            If TypeOf element Is Map Then line &= " " & element.MapType.ToString() & " " & element.Center?.ToString()
            Dim position = element.GetValue(MapLayer.PositionProperty)
            If position IsNot Nothing Then line &= " at " & position.ToString()
            If TypeOf element Is Shapes.Ellipse Then line &= " " & element.Fill.Color.Name
            Console.WriteLine(line)
            Dim i = 0
            For Each item In CType(element, UIElement).Items()
                Print(item, indent & "  ", i & " ")
                i += 1
            Next
        End Sub
    End Class

    ' The UI thread's dispatcher: counts the running Async Subs, for the host to wait on.
    Friend Class Dispatcher
        Inherits Threading.SynchronizationContext
        Private Shared running As Integer

        Public Overrides Sub OperationStarted()
            Threading.Interlocked.Increment(running)
        End Sub

        Public Overrides Sub OperationCompleted()
            Threading.Interlocked.Decrement(running)
        End Sub

        Public Shared Sub WaitIdle()
            Threading.SpinWait.SpinUntil(Function() running = 0)
        End Sub
    End Class

    Public Delegate Sub ApplicationInitializationCallback(p As ApplicationInitializationCallbackParams)

    Public Class ApplicationInitializationCallbackParams
    End Class

    Public Class Application
        Private Shared current As Application

        Public Sub New()
            current = Me
        End Sub

        Protected Overridable Sub OnLaunched(args As ApplicationModel.Activation.LaunchActivatedEventArgs)
        End Sub

        ' The host: creates and launches the app, then reads input lines until they end, each a click
        ' ("NAME"), a list selection or a tap on a panel's child ("NAME N"), and shows the window after each.
        Public Shared Sub Start(callback As ApplicationInitializationCallback)
            Threading.SynchronizationContext.SetSynchronizationContext(New Dispatcher)
            callback(New ApplicationInitializationCallbackParams)
            current.OnLaunched(New ApplicationModel.Activation.LaunchActivatedEventArgs)
            Dim line = Console.ReadLine()
            Do While line IsNot Nothing
                Dim words = line.Split(" "c)
                Dim element = CType(Window.Current.Content, FrameworkElement).FindName(words(0))
                If TypeOf element Is Button Then element.RaiseClick()
                If TypeOf element Is ListBox Then element.SelectedIndex = CInt(words(1))
                If TypeOf element Is Panel Then element.Children(CInt(words(1))).RaiseTapped()
                Window.Current.Activate()
                line = Console.ReadLine()
            Loop
        End Sub

        ' Builds the XAML file beside the program into the component. Attributes that no property takes
        ' and markup extensions are skipped.
        Public Shared Sub LoadComponent(component As Object, resourceLocator As Uri)
            Build(component, XElement.Load(IO.Path.Combine(AppContext.BaseDirectory, resourceLocator.AbsolutePath.TrimStart("/"c))))
        End Sub

        Private Shared Sub Build(target As Object, markup As XElement)
            For Each attribute In markup.Attributes()
                Dim prop = target.GetType().GetProperty(attribute.Name.LocalName)
                If prop IsNot Nothing AndAlso Not attribute.Value.StartsWith("{") Then
                    prop.SetValue(target, If(prop.PropertyType.IsEnum, [Enum].Parse(prop.PropertyType, attribute.Value), Convert.ChangeType(attribute.Value, prop.PropertyType)))
                End If
            Next
            For Each child In markup.Elements()
                Dim space = child.Name.NamespaceName
                Dim element = Activator.CreateInstance(GetType(Application).Assembly.GetType(If(space.StartsWith("using:"), space.Substring(6), "Windows.UI.Xaml.Controls") & "." & child.Name.LocalName))
                Build(element, child)
                If TypeOf target Is Panel Then target.Children.Add(element) Else target.Content = element
            Next
        End Sub
    End Class

End Namespace

Namespace Windows.UI.Xaml.Media

    Public Class Brush
    End Class

    Public Class SolidColorBrush
        Inherits Brush
        Public Property Color As Color

        Public Sub New(color As Color)
            Me.Color = color
        End Sub
    End Class

End Namespace

Namespace Windows.UI.Xaml.Shapes

    Public Class Ellipse
        Inherits FrameworkElement
        Public Property Fill As Media.Brush
        Public Property Stroke As Media.Brush
    End Class

End Namespace

Namespace Windows.UI.Xaml.Controls

    Public Class Panel
        Inherits FrameworkElement
        Public ReadOnly Property Children As New List(Of UIElement)
        Public Property Background As Media.Brush
    End Class

    Public Class StackPanel
        Inherits Panel
    End Class

    Public Class Grid
        Inherits Panel
    End Class

    Public Class Canvas
        Inherits Panel
        Public Shared ReadOnly Property ZIndexProperty As New DependencyProperty
    End Class

    Public Class TextBlock
        Inherits FrameworkElement
        Public Property Text As String
        Public Property Foreground As Media.Brush
        Public Property FontSize As Double
        Public Property Padding As Thickness
    End Class

    Public Class ContentControl
        Inherits FrameworkElement
        Public Property Content As Object
    End Class

    Public Class Button
        Inherits ContentControl
        Public Event Click(sender As Object, e As RoutedEventArgs)

        ' The host's click.
        Public Sub RaiseClick()
            RaiseEvent Click(Me, New RoutedEventArgs)
            Dispatcher.WaitIdle()
        End Sub
    End Class

    Public Class SelectionChangedEventArgs
        Inherits RoutedEventArgs
    End Class

    Public Class ListBox
        Inherits FrameworkElement
        Private source As Object
        Private index As Integer = -1
        Public Event SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        ' New items clear the selection without raising SelectionChanged.
        Public Property ItemsSource As Object
            Get
                Return source
            End Get
            Set(value As Object)
                source = value
                index = -1
            End Set
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return index
            End Get
            Set(value As Integer)
                If value = index Then Return
                index = value
                RaiseEvent SelectionChanged(Me, New SelectionChangedEventArgs)
            End Set
        End Property
    End Class

    Public Class Page
        Inherits ContentControl

        Protected Friend Overridable Sub OnNavigatedTo(e As Navigation.NavigationEventArgs)
        End Sub
    End Class

    ' Navigate creates the page, makes it the frame's content and tells it so.
    Public Class Frame
        Inherits ContentControl

        Public Function Navigate(sourcePageType As Type) As Boolean
            Dim page As Page = Activator.CreateInstance(sourcePageType)
            Content = page
            page.OnNavigatedTo(New Navigation.NavigationEventArgs)
            Return True
        End Function
    End Class

End Namespace

Namespace Windows.UI.Xaml.Navigation

    Public Class NavigationEventArgs
    End Class

End Namespace

Namespace Windows.ApplicationModel.Activation

    Public Class LaunchActivatedEventArgs
    End Class

End Namespace

Namespace Windows.UI.Popups

    Public Class MessageDialog
        Public Property Content As String

        Public Sub New(content As String)
            Me.Content = content
        End Sub

        ' Shows the dialog: here, prints its text on a line of its own.
        Public Function ShowAsync() As Task
            ' The returned task is already complete, unlike Windows.UI.Popups, where ShowAsync
            ' finishes only when the user picks a command.
            Console.WriteLine(Content)
            Return Task.CompletedTask
        End Function
    End Class

End Namespace
