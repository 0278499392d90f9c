' Stand-in for HelixToolkit.Wpf, which the package registry here does not serve. It draws nothing
' of its own: it holds a plain Viewport3D on its background, with the members that GCodeViewport3D
' calls. It has no mouse camera controls.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Media3D

''' <summary>
''' A Viewport3D on a background, which also makes the whole area take mouse events, with a camera
''' that ZoomExtents can fit to the scene.
''' </summary>
Public Class HelixViewport3D
    Inherits Border

    Public ReadOnly Property Viewport As Viewport3D = New Viewport3D()

    Public Property ShowViewCube As Boolean
    Public Property ViewCubeOpacity As Double
    Public Property ViewCubeWidth As Double
    Public Property ViewCubeHeight As Double
    Public Property ZoomExtentsWhenLoaded As Boolean
    Public Property ShowCoordinateSystem As Boolean
    Public Property IsInertiaEnabled As Boolean
    Public Property InfiniteSpin As Boolean
    Public Property RotateAroundMouseDownPoint As Boolean
    Public Property ZoomAroundMouseDownPoint As Boolean

    ''' <summary>Raised when the camera is replaced or one of its properties changes.</summary>
    Public Event CameraChanged As RoutedEventHandler

    Public Sub New()
        Child = Viewport
    End Sub

    Public ReadOnly Property Children As Visual3DCollection
        Get
            Return Viewport.Children
        End Get
    End Property

    Public Property Camera As ProjectionCamera
        Get
            Return TryCast(Viewport.Camera, ProjectionCamera)
        End Get
        Set(value As ProjectionCamera)
            If Camera IsNot Nothing AndAlso Not Camera.IsFrozen Then RemoveHandler Camera.Changed, AddressOf OnCameraPropertyChanged
            Viewport.Camera = value
            If value IsNot Nothing Then AddHandler value.Changed, AddressOf OnCameraPropertyChanged
            OnCameraPropertyChanged(value, EventArgs.Empty)
        End Set
    End Property

    Private Sub OnCameraPropertyChanged(sender As Object, e As EventArgs)
        RaiseEvent CameraChanged(Me, New RoutedEventArgs())
    End Sub

    ''' <summary>
    ''' Keeps the look direction and moves the camera back from the centre of the scene's bounds
    ''' until a sphere around them fills the narrower field of view. The animation time is ignored.
    ''' </summary>
    Public Sub ZoomExtents(Optional animationTime As Double = 0)
        Dim cam = TryCast(Camera, PerspectiveCamera)
        Dim bounds = Rect3D.Empty
        For Each visual In Children
            AddBounds(visual, Matrix3D.Identity, bounds)
        Next
        If cam Is Nothing OrElse bounds.IsEmpty Then Exit Sub

        Dim center As New Point3D(bounds.X + bounds.SizeX / 2, bounds.Y + bounds.SizeY / 2, bounds.Z + bounds.SizeZ / 2)
        Dim radius = Math.Max(New Vector3D(bounds.SizeX, bounds.SizeY, bounds.SizeZ).Length / 2, 0.5)
        Dim halfFov = cam.FieldOfView / 2 * Math.PI / 180
        ' FieldOfView is horizontal; a viewport taller than wide sees less vertically.
        If Viewport.ActualWidth > 0 AndAlso Viewport.ActualHeight > Viewport.ActualWidth Then
            halfFov = Math.Atan(Math.Tan(halfFov) * Viewport.ActualWidth / Viewport.ActualHeight)
        End If
        Dim distance = radius / Math.Sin(halfFov)
        Dim dir = cam.LookDirection
        dir.Normalize()
        cam.Position = center - dir * distance
        cam.LookDirection = dir * distance
    End Sub

    ''' <summary>Adds the points of every LinesVisual3D and the bounds of every model, in world space.</summary>
    Private Shared Sub AddBounds(visual As Visual3D, parent As Matrix3D, ByRef bounds As Rect3D)
        Dim world = parent
        If visual.Transform IsNot Nothing Then world = Matrix3D.Multiply(visual.Transform.Value, parent)
        Dim toWorld As New MatrixTransform3D(world)
        Dim lines = TryCast(visual, LinesVisual3D)
        If lines IsNot Nothing AndAlso lines.Points IsNot Nothing Then
            For Each p In lines.Points
                bounds.Union(toWorld.Transform(p))
            Next
        End If
        Dim model = TryCast(visual, ModelVisual3D)
        If model Is Nothing Then Exit Sub
        If model.Content IsNot Nothing AndAlso Not model.Content.Bounds.IsEmpty Then
            bounds.Union(toWorld.TransformBounds(model.Content.Bounds))
        End If
        For Each inner In model.Children
            AddBounds(inner, world, bounds)
        Next
    End Sub

End Class
