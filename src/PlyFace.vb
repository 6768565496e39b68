''' <summary>
''' A triangle from a PLY mesh: its three vertices and their positions in the file's vertex list.
''' </summary>
Public Class PlyFace

    Public Property Point1 As PlyPoint

    Public Property Point2 As PlyPoint

    Public Property Point3 As PlyPoint

    ''' <summary>
    ''' Zero-based indices, in the order GetFaces read the vertices.
    ''' </summary>
    Public Property Index1 As Integer

    Public Property Index2 As Integer

    Public Property Index3 As Integer

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Leaves the indices at 0.
    ''' </summary>
    Public Sub New(point1 As PlyPoint, point2 As PlyPoint, point3 As PlyPoint)
        Me.New()
        Me.Point1 = point1
        Me.Point2 = point2
        Me.Point3 = point3
    End Sub

    Public Sub New(point1 As PlyPoint, point2 As PlyPoint, point3 As PlyPoint, index1 As Integer, index2 As Integer, index3 As Integer)
        Me.New(point1, point2, point3)
        Me.Index1 = index1
        Me.Index2 = index2
        Me.Index3 = index3
    End Sub

End Class
