' Stand-in for the Bing Maps control: a map keeps its type, centre and children, each child at the
' location that MapLayer gives it. It draws nothing.
Namespace Bing.Maps

    Public Enum MapType
        Road
        Aerial
    End Enum

    Public Class Location
        Public Property Latitude As Double
        Public Property Longitude As Double

        Public Sub New(latitude As Double, longitude As Double)
            Me.Latitude = latitude
            Me.Longitude = longitude
        End Sub

        Public Overrides Function ToString() As String
            Return Latitude & "," & Longitude
        End Function
    End Class

    Public Class Map
        Inherits Panel
        Public Property MapType As MapType
        Public Property Center As Location
    End Class

    Public Class MapLayer
        Public Shared ReadOnly Property PositionProperty As New Windows.UI.Xaml.DependencyProperty

        Public Shared Sub SetPosition(element As Windows.UI.Xaml.DependencyObject, location As Location)
            element.SetValue(PositionProperty, location)
        End Sub
    End Class

End Namespace
