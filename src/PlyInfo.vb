''' <summary>
''' Result of GetTree: a sphere grid over the mesh bounds, the bounds themselves, and the cell edge
''' with its reciprocal.
''' </summary>
Public Class PlyInfo

    Public Spheres As PlySphere(,,)

    Public MaxX As Double

    Public MaxY As Double

    Public MaxZ As Double

    Public MinX As Double

    Public MinY As Double

    Public MinZ As Double

    Public SegmentLength As Double

    Public InvertSegmentLength As Double

    Public Sub New()

    End Sub

End Class
