' Describes one grid cell: a centre point, a radius, the faces assigned to it and its three grid
' indexes. PointCloudMath reads cells from PlyInfo.Spheres(x, y, z), uses Center to pick the
' nearest cell and uses Faces for point-to-triangle distances.
Imports System.Windows.Media.Media3D

Public Class PlySphere
    Public Property Center As Vector3D
    Public Property Radius As Double
    Public Property Faces As New List(Of PlyFace)
    Public Property IndexX As Integer
    Public Property IndexY As Integer
    Public Property IndexZ As Integer

    Sub New()

    End Sub

    Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
        Me.New()
        Center = New Vector3D(x, y, z)
    End Sub

    Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal radius As Double)

        Me.New(x, y, z)
        Me.Radius = radius
    End Sub
    ''' <summary>
    ''' Each constructor chains to the shorter one, so the centre is set first, then the radius,
    ''' then the indexes.
    ''' </summary>
    Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal radius As Double, ByVal indexX As Integer, ByVal indexY As Integer, ByVal indexZ As Integer)

        Me.New(x, y, z, radius)
        Me.IndexX = indexX
        Me.IndexY = indexY
        Me.IndexZ = indexZ
    End Sub

    Public Overrides Function ToString() As String
        Return "Faces: " & Faces.Count
    End Function
End Class
