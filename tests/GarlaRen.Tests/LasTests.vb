''' <summary>
''' Builds small LAS point-cloud files in a temporary folder and checks the point-cloud code against
''' bytes it can predict exactly. MakeLas writes a fixed header, 60 filler bytes and records whose
''' fields follow from their index, so expected outputs can be sliced straight from the input file.
''' BrowserTests also creates instances to use MakeLas and Dir. Dispose deletes the folder with
''' everything it holds.
''' </summary>
Public Class LasTests
    Implements IDisposable

    ''' <summary>
    ''' A new GUID names the folder, and xUnit builds one instance per test, so tests never share
    ''' files.
    ''' </summary>
    Friend ReadOnly Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
    Private Const PointStart As Integer = 287 ' 227-byte header + one 60-byte VLR

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub

    ' A LAS 1.<minor> file of n records in format 2 (26 bytes) or 3 (34 bytes). Record i has X = i,
    ' GPS time i / 2 and, as CompareLasToPly stores it, the colour of distance 1.005 + i / 4.
    Friend Function MakeLas(name As String, format As Integer, n As Integer, Optional minor As Byte = 2) As String
        Dim file = Path.Combine(Dir, name)
        Using w As New BinaryWriter(IO.File.Create(file))
            ' Header layout: the signature at 0, version 1.minor at bytes 24 and 25, header size
            ' at 94, point offset at 96, one VLR at 100, format at 104, record length at 105 and
            ' point count at 107.
            w.Write("LASF".ToCharArray) : w.Write(New Byte(19) {}) : w.Write(CByte(1)) : w.Write(minor)
            w.Write(New Byte(67) {}) : w.Write(CUShort(227)) : w.Write(CUInt(PointStart)) : w.Write(1UI)
            w.Write(CByte(format)) : w.Write(CUShort(If(format = 3, 34, 26))) : w.Write(CUInt(n))
            For k = 1 To 5 : w.Write(CUInt(n + k)) : Next
            For k = 0 To 11 : w.Write(If(k < 3, 0.01, 0.0)) : Next
            ' These 60 bytes count from 1 to 60, so any copy of them can be checked byte for byte.
            w.Write(Enumerable.Range(1, 60).Select(Function(k) CByte(k)).ToArray)
            For i = 0 To n - 1
                ' X, Y and Z = i, 2i and 3i, intensity i, four zero bytes and source ID 7 make 20
                ' bytes; the GPS time of format 3 moves the 16-bit colours from offset 20 to 28.
                w.Write(i) : w.Write(2 * i) : w.Write(3 * i) : w.Write(CUShort(i)) : w.Write(0) : w.Write(CUShort(7))
                If format = 3 Then w.Write(i / 2)
                For Each c In PointCloudMath.CorrectColorForLas(PointCloudMath.GetColorFromDistance(1.005 + i / 4, 1000)) : w.Write(c) : Next
            Next
        End Using
        Return file
    End Function

    <Fact>
    Public Sub ReducePoint_KeepsHeaderVlrAndEveryNthRecord()
        Dim src = MakeLas("in.las", 2, 10)
        Dim inp = File.ReadAllBytes(src)
        Dim expected = inp.Take(PointStart).Concat({0, 2, 4, 6, 8}.SelectMany(Function(i) inp.Skip(PointStart + 26 * i).Take(26))).ToArray
        ' Byte 107 is the low byte of the point count, which must drop from 10 to 5 while records
        ' 0, 2, 4, 6 and 8 are kept.
        expected(107) = 5
        ' Blocks of 4 records leave a last block of 2; the slow path's steps end on the last record.
        Assert.True(CloudPoint.ReducePoint(src, Path.Combine(Dir, "fast.las"), 5, 4))
        Assert.Equal(expected, File.ReadAllBytes(Path.Combine(Dir, "fast.las")))
        Assert.True(CloudPoint.ReducePointSlow(src, Path.Combine(Dir, "slow.las"), 5))
        Assert.Equal(expected, File.ReadAllBytes(Path.Combine(Dir, "slow.las")))
    End Sub

    <Theory, InlineData(2), InlineData(3)>
    Public Sub LasFile_ReadsCopiesAppendsAndRecolours(format As Integer)
        Dim src = MakeLas("in.las", format, 3)
        Dim len = If(format = 3, 34, 26)
        Dim las As New LasFile(src, Path.Combine(Dir, "copy.las"))
        Dim h = las.LasInfo.Header
        Assert.Equal({format, len, PointStart, 3, 0.01},
                     {h.PointRecordFormat, h.PointRecordLength, h.OffsetToPointData, h.LegacyNumberOfPointRecords, h.ScaleX})
        Dim pts = las.ReadPoints(PointStart + len, 2)
        Assert.Equal({1, 2}, pts.Select(Function(p) p.X))
        las.WritePoints(pts)
        Dim inp = File.ReadAllBytes(src)
        ' The copy keeps the header unchanged and receives only the two written records, so it
        ' equals the input without record 0.
        Assert.Equal(inp.Take(PointStart).Concat(inp.Skip(PointStart + len)), File.ReadAllBytes(Path.Combine(Dir, "copy.las")))

        pts(0).Distance = 0 : pts(1).Distance = 1
        ' Recolours src in place over the range 0 to 1: distance 0 turns green 180 and distance 1
        ' red 220, each times 256, while record 0 and the GPS times stay as they were.
        LasFile.WriteLasPointColor(src, pts, 0, 1)
        Assert.Equal(inp.Take(PointStart + len), File.ReadAllBytes(src).Take(PointStart + len))
        Dim back = New LasFile(src).ReadPoints(PointStart + len, 2)
        Assert.Equal({0, 180 * 256, 0, 220 * 256, 0, 0}, back.SelectMany(Function(p) {CInt(p.Red), p.Green, p.Blue}))
        Assert.Equal(If(format = 3, {0.5, 1.0}, {0.0, 0.0}), back.Select(Function(p) p.GPSTime))
    End Sub

    <Fact>
    Public Sub LasFile_RefusesOldVersionAndReadsMinMax()
        Assert.Throws(Of NotImplementedException)(Function() New LasFile(MakeLas("old.las", 2, 1, 1)))
        File.WriteAllText(Path.Combine(Dir, "a.minmax"), 0.5.ToString & ";" & 2.5.ToString)
        Assert.Equal({0.5, 2.5}, LasFile.ReadMinMaxFile(Path.Combine(Dir, "a.minmax")).Take(2))
    End Sub

    <Fact>
    Public Sub ByteConverter_ReadsUnsignedValuesAboveSignedRange()
        Dim ms As New MemoryStream(Enumerable.Repeat(CByte(255), 8).ToArray)
        ' Eight 0xFF bytes read from offset 0 must come back as the largest unsigned values, not
        ' as -1.
        Assert.Equal(UInteger.MaxValue, ByteConverter.ReadUInt32(ms, 0))
        Assert.Equal(ULong.MaxValue, ByteConverter.ReadUInt64(ms, 0))
    End Sub

    <Fact>
    Public Sub ConvertColorsInLASFile_MapsStoredDistanceOntoRamp()
        Dim src = MakeLas("in.las", 3, 8)
        Dim inp = File.ReadAllBytes(src)
        Dim colors = PointCloudMath.GetColorArray(1, 3)
        ' For i = 2, distance 1.505 gives (0.505 / 2) × 120 = 30.3, which is step 30; src itself
        ' is left unchanged.
        Dim outp = CloudPoint.ConvertColorsInLASFile(src, 1, 3, colors).ToArray
        Assert.Equal(inp, File.ReadAllBytes(src))
        For i = 0 To 7
            ' Distance 1.005 + i / 4 lies in ramp step 15 * i of 120 between 1 and 3.
            Dim c = colors(15 * i)
            Dim at = PointStart + 34 * i + 28
            Assert.Equal(PointCloudMath.CorrectColorForLas(c.R, c.G, c.B), {0, 2, 4}.Select(Function(k) BitConverter.ToUInt16(outp, at + k)))
            Assert.Equal(inp.Take(at).Skip(at - 28), outp.Take(at).Skip(at - 28))
        Next
        ' Closer than the minimum (1.005 of 1.2..3), a point gets the ramp's first colour.
        outp = CloudPoint.ConvertColorsInLASFile(src, 1.2, 3, colors).ToArray
        Assert.Equal(PointCloudMath.CorrectColorForLas(colors(0).R, colors(0).G, colors(0).B), {0, 2, 4}.Select(Function(k) BitConverter.ToUInt16(outp, PointStart + 28 + k)))
    End Sub
End Class
