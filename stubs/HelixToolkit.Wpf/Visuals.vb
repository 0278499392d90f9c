' Stand-in for HelixToolkit.Wpf, which the package registry here does not serve. These visuals are
' not rendered: each keeps the values set on it and draws nothing.
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

''' <summary>Line segments, one for each consecutive pair of points.</summary>
Public Class LinesVisual3D
    Inherits ModelVisual3D
    Public Property Color As Color
    Public Property Thickness As Double
    Public Property Points As Point3DCollection
End Class

Public Class BoundingBoxWireFrameVisual3D
    Inherits ModelVisual3D
    Public Property Color As Color
    Public Property Thickness As Double
    Public Property BoundingBox As Rect3D
End Class

Public Class GridLinesVisual3D
    Inherits ModelVisual3D
    Public Property Width As Double
    Public Property Length As Double
    Public Property MinorDistance As Double
    Public Property MajorDistance As Double
    Public Property Thickness As Double
    Public Property Fill As Brush
    Public Property Normal As Vector3D
    Public Property Center As Point3D
    Public Property Visible As Boolean
End Class

Public Class ArrowVisual3D
    Inherits ModelVisual3D
    Public Property Point1 As Point3D
    Public Property Point2 As Point3D
    Public Property Diameter As Double
    Public Property HeadLength As Double
    Public Property Fill As Brush
End Class

Public Class BillboardTextVisual3D
    Inherits ModelVisual3D
    Public Property Text As String
    Public Property Foreground As Brush
    Public Property FontSize As Double
    Public Property Position As Point3D
End Class
