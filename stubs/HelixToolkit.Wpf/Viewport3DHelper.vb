' Stand-in for HelixToolkit.Wpf, which the package registry here does not serve.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Media3D

Public NotInheritable Class Viewport3DHelper

    ''' <summary>
    ''' The screen position, in the viewport's own pixels, of a world point seen through the
    ''' viewport's PerspectiveCamera. A point behind the camera, or a viewport without such a camera
    ''' or size, gives (NaN, NaN).
    ''' </summary>
    Public Shared Function Point3DtoPoint2D(viewport As Viewport3D, point As Point3D) As Point
        Dim cam = TryCast(viewport.Camera, PerspectiveCamera)
        Dim w = viewport.ActualWidth, h = viewport.ActualHeight
        If cam Is Nothing OrElse w <= 0 OrElse h <= 0 Then Return New Point(Double.NaN, Double.NaN)

        Dim look = cam.LookDirection
        look.Normalize()
        Dim right = Vector3D.CrossProduct(look, cam.UpDirection)
        right.Normalize()
        Dim up = Vector3D.CrossProduct(right, look)

        Dim d = point - cam.Position
        Dim depth = Vector3D.DotProduct(d, look)
        If depth <= 0 Then Return New Point(Double.NaN, Double.NaN)

        ' FieldOfView spans the width; the same pixels per unit apply vertically.
        Dim pixelsPerUnit = w / 2 / Math.Tan(cam.FieldOfView / 2 * Math.PI / 180)
        Return New Point(w / 2 + Vector3D.DotProduct(d, right) / depth * pixelsPerUnit,
                         h / 2 - Vector3D.DotProduct(d, up) / depth * pixelsPerUnit)
    End Function

End Class
