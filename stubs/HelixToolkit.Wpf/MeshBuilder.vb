' Stand-in for HelixToolkit.Wpf, which the package registry here does not serve. It builds real
' triangles for the shapes GCodeViewport3D asks for; each triangle has its own three corners and
' faces out of its shape.
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Public Class MeshBuilder

    Private ReadOnly _positions As New Point3DCollection()
    Private ReadOnly _indices As New Int32Collection()

    ''' <summary>The flags are taken for the caller's sake: no normals or texture coordinates are made.</summary>
    Public Sub New(generateNormals As Boolean, generateTextureCoordinates As Boolean, generateExtras As Boolean)
    End Sub

    Public Sub AddSphere(center As Point3D, radius As Double, thetaDiv As Integer, phiDiv As Integer)
        ' Point at angle theta around Z and angle phi down from the top.
        Dim at = Function(i As Integer, j As Integer)
                     Dim theta = 2 * Math.PI * i / thetaDiv, phi = Math.PI * j / phiDiv
                     Return center + New Vector3D(Math.Sin(phi) * Math.Cos(theta), Math.Sin(phi) * Math.Sin(theta), Math.Cos(phi)) * radius
                 End Function
        For i = 0 To thetaDiv - 1
            For j = 0 To phiDiv - 1
                AddQuad(at(i, j), at(i, j + 1), at(i + 1, j + 1), at(i + 1, j))
            Next
        Next
    End Sub

    Public Sub AddCylinder(p1 As Point3D, p2 As Point3D, radius As Double, thetaDiv As Integer,
                           Optional cap1 As Boolean = False, Optional cap2 As Boolean = False)
        Dim axis = p2 - p1
        For k = 0 To thetaDiv - 1
            Dim a0 = OnCircle(p1, axis, radius, k, thetaDiv), a1 = OnCircle(p1, axis, radius, k + 1, thetaDiv)
            AddQuad(a0, a1, a1 + axis, a0 + axis)
            If cap1 Then AddTriangle(p1, a1, a0)
            If cap2 Then AddTriangle(p2, a0 + axis, a1 + axis)
        Next
    End Sub

    Public Sub AddCone(origin As Point3D, apex As Point3D, baseRadius As Double, baseCap As Boolean, thetaDiv As Integer)
        Dim axis = apex - origin
        For k = 0 To thetaDiv - 1
            Dim a0 = OnCircle(origin, axis, baseRadius, k, thetaDiv), a1 = OnCircle(origin, axis, baseRadius, k + 1, thetaDiv)
            AddTriangle(a0, a1, apex)
            If baseCap Then AddTriangle(origin, a1, a0)
        Next
    End Sub

    Public Function ToMesh(Optional freeze As Boolean = False) As MeshGeometry3D
        Dim mesh As New MeshGeometry3D With {.Positions = _positions.Clone(), .TriangleIndices = _indices.Clone()}
        If freeze Then mesh.Freeze()
        Return mesh
    End Function

    ''' <summary>Point k of n around a circle whose normal is axis, counter-clockwise seen from its tip.</summary>
    Private Shared Function OnCircle(center As Point3D, axis As Vector3D, radius As Double, k As Integer, n As Integer) As Point3D
        Dim w = axis
        w.Normalize()
        Dim u = Vector3D.CrossProduct(w, If(Math.Abs(w.Z) < 0.9, New Vector3D(0, 0, 1), New Vector3D(1, 0, 0)))
        u.Normalize()
        Dim v = Vector3D.CrossProduct(w, u)
        Dim t = 2 * Math.PI * k / n
        Return center + (u * Math.Cos(t) + v * Math.Sin(t)) * radius
    End Function

    Private Sub AddQuad(a As Point3D, b As Point3D, c As Point3D, d As Point3D)
        AddTriangle(a, b, c)
        AddTriangle(a, c, d)
    End Sub

    Private Sub AddTriangle(a As Point3D, b As Point3D, c As Point3D)
        For Each p In {a, b, c}
            _indices.Add(_positions.Count)
            _positions.Add(p)
        Next
    End Sub

End Class
