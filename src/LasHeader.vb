''' <summary>
''' Holds the fields of a LAS public header block as ReadHeader fills them, and converts stored
''' integer coordinates to real ones through scale and offset.
''' </summary>
Public Class LasHeader

    Public Signature As String
    Public SourceID As String
    Public GlobalEncoding As String

    Public GuidData1 As String
    Public GuidData2 As String
    Public GuidData3 As String
    Public GuidData4 As String

    Public VersionMajor As Int16
    Public VersionMinor As Int16

    Public SystemIdentifier As String
    Public GeneratingSoftware As String
    Public CreationDay As UInt16
    Public CreationYear As UInt16
    Public HeaderSize As UInt16
    Public OffsetToPointData As UInt32
    Public NumberOfVarLengthRecords As UInt32
    Public PointRecordFormat As Integer
    Public PointRecordLength As UInt16
    Public LegacyNumberOfPointRecords As UInt32
    Public LegacyNumberOfPointsByReturn As UInt32

    Public ScaleX As Double
    Public ScaleY As Double
    Public ScaleZ As Double

    Public OffsetX As Double
    Public OffsetY As Double
    Public OffsetZ As Double

    Public MaxX As Double
    Public MinX As Double
    Public MaxY As Double
    Public MinY As Double
    Public MaxZ As Double
    Public MinZ As Double

    ''' <summary>
    ''' Filled only for minor version 4 or more; otherwise 0.
    ''' </summary>
    Public WaveDataRecordStart As UInt64
    Public StartFirstExtendedVariableLengthRecord As UInt64
    Public NumberExtendedVariableLengthRecord As UInt32
    Public NumberOfPointRecords As UInt64
    Public NumberOfPointsByReturn As UInt64

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Each coordinate is stored value × scale + offset; X 123456 with ScaleX 0.001 and OffsetX
    ''' 500000 gives 500123.456.
    ''' </summary>
    Public Function TransformPoint(coords As Integer()) As Double()
        Return New Double() {coords(0) * ScaleX + OffsetX, coords(1) * ScaleY + OffsetY, coords(2) * ScaleZ + OffsetZ}
    End Function


    ''' <summary>
    ''' Changes and returns the same record. CInt rounds half to even, so 500123.456 becomes 500123,
    ''' and a result beyond Int32 throws OverflowException.
    ''' </summary>
    Public Function TransformPoint(point As LasPointRecord) As LasPointRecord
        Dim coords = TransformPoint(New Integer() {point.X, point.Y, point.Z})
        point.X = CInt(coords(0))
        point.Y = CInt(coords(1))
        point.Z = CInt(coords(2))

        Return point
    End Function
End Class
