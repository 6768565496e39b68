' A mesh vertex stored as a WPF Vector3D, with optional normal components and its index in the
' vertex list.
Imports System.Windows.Media.Media3D

Public Class PlyPoint

    Public Property Point As Vector3D

    ''' <summary>
    ''' Read-only views of Point; to move the vertex, assign a new Vector3D.
    ''' </summary>
    Public ReadOnly Property X As Double
        Get
            Return Point.X
        End Get
    End Property

    Public ReadOnly Property Y As Double
        Get
            Return Point.Y
        End Get
    End Property

    Public ReadOnly Property Z As Double
        Get
            Return Point.Z
        End Get
    End Property

    Public Property NormalX As Double

    Public Property NormalY As Double

    Public Property NormalZ As Double

    Public Property Index As Integer

    ''' <summary>
    ''' Point stays the zero vector, since Vector3D is a structure.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Normals stay 0.
    ''' </summary>
    Public Sub New(x As Double, y As Double, z As Double)
        Me.New()
        Point = New Vector3D(x, y, z)
    End Sub

    Public Sub New(x As Double, y As Double, z As Double, index As Integer)
        Me.New(x, y, z)
        Me.Index = index
    End Sub

    ''' <summary>
    ''' Index stays 0 unless the seven-argument overload is used.
    ''' </summary>
    Public Sub New(x As Double, y As Double, z As Double, normalX As Double, normalY As Double, normalZ As Double)
        Me.New(x, y, z)

        Me.NormalX = normalX
        Me.NormalY = normalY
        Me.NormalZ = normalZ
    End Sub

    Public Sub New(x As Double, y As Double, z As Double, normalX As Double, normalY As Double, normalZ As Double, index As Integer)
        Me.New(x, y, z, normalX, normalY, normalZ)

        Me.Index = index
    End Sub

End Class
