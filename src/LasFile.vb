' Reads the header and point records of a LAS point-cloud file and writes them back out. The path
' constructor stores the path and parses the header into LasInfo. The two-path constructor also
' copies every byte before the point data into CopyFile, so WritePoints can then append point
' records after that copied header. ReadPoints sets each record's ColorBytePos to an absolute file
' position, and WriteLasPointColor uses it to overwrite the colour in place with a heat colour
' taken from the point's Distance. Only point formats 2 and 3 and header minor versions of 2 or
' more are handled; others raise NotImplementedException.
Imports System.IO
Imports Baudokumentation.Core

Public Class LasFile

    ''' <summary>
    ''' Source path; the short ReadPoints overload reads from it.
    ''' </summary>
    Public File As String

    ''' <summary>
    ''' Target of the short WritePoints overload; it stays Nothing unless the two-path constructor
    ''' set it.
    ''' </summary>
    Public CopyFile As String


    ''' <summary>
    ''' Header is Nothing until a path constructor runs, and also when the file lacks the LASF
    ''' signature.
    ''' </summary>
    Public LasInfo As New LasInfo

    ''' <summary>
    ''' Compared with the first four bytes of a file before it is read, copied or patched.
    ''' </summary>
    Public Const LASF As String = "LASF"

    Public Sub New()

    End Sub

    Public Sub New(lasFile As String)
        Me.New()

        File = lasFile

        ' Throws NotImplementedException for minor versions below 2 and stores Nothing when the
        ' signature does not match.
        LasInfo.Header = ReadHeader(File)
    End Sub

    Public Sub New(lasFile As String, copyFile As String)
        Me.New(lasFile)

        Me.CopyFile = copyFile

        ' Copies the header and variable-length records up to OffsetToPointData, so it needs the
        ' header parsed by the previous constructor.
        CopyHeader(File, copyFile, LasInfo.Header)
    End Sub

    ''' <summary>
    ''' Opens the file read-only and returns Nothing unless it starts with LASF, so callers must
    ''' check the result.
    ''' </summary>
    Public Function ReadHeader(file As String) As LasHeader
        Dim header As LasHeader = Nothing

        Using fs As New FileStream(file, FileMode.Open, FileAccess.Read)
            If ByteConverter.ReadString(fs, 0, 4) = LASF Then
                header = ReadHeader(fs)
            End If
            fs.Close()
        End Using

        Return header
    End Function

    ''' <summary>
    ''' Reads each field at its fixed byte offset in the public header block. The version bytes at
    ''' 24 and 25 are read first because they decide whether to go on and which optional fields
    ''' exist.
    ''' </summary>
    Private Shared Function ReadHeader(fs As FileStream) As LasHeader
        Dim header As New LasHeader

        header.VersionMajor = ByteConverter.ReadByte(fs, 24)

        header.VersionMinor = ByteConverter.ReadByte(fs, 25)

        If header.VersionMinor < 2 Then
            Throw New NotImplementedException
        End If

        'Header eintragen

        'File Signature (“LASF”)
        header.Signature = ByteConverter.ReadString(fs, 0, 4)

        'File Source ID (Flight Line Number)
        header.SourceID = ByteConverter.ReadString(fs, 4, 2)

        'Global Encoding
        header.GlobalEncoding = ByteConverter.ReadString(fs, 6, 2)

        'Project ID - GUID data 1
        header.GuidData1 = ByteConverter.ReadString(fs, 8, 4)

        'Project ID - GUID data 2
        header.GuidData2 = ByteConverter.ReadString(fs, 12, 2)

        'Project ID - GUID data 3
        header.GuidData3 = ByteConverter.ReadString(fs, 14, 2)

        'Project ID - GUID data 4
        header.GuidData4 = ByteConverter.ReadString(fs, 16, 8)

        'System Identifier
        header.SystemIdentifier = ByteConverter.ReadString(fs, 26, 32)

        'generating software
        header.GeneratingSoftware = ByteConverter.ReadString(fs, 58, 32)

        'File Creation Day of Year
        header.CreationDay = ByteConverter.ReadUShort(fs, 90)

        'File Creation Year
        header.CreationYear = ByteConverter.ReadUShort(fs, 92)


        'Header Size
        header.HeaderSize = ByteConverter.ReadUShort(fs, 94)

        'Offset to point data
        header.OffsetToPointData = ByteConverter.ReadUInt32(fs, 96)

        'Number of Variable Length Records
        header.NumberOfVarLengthRecords = ByteConverter.ReadUInt32(fs, 100)

        ' Point Data Format ID (0-99 for spec)
        header.PointRecordFormat = ByteConverter.ReadByte(fs, 104)

        'Point Data Record Length
        header.PointRecordLength = ByteConverter.ReadUShort(fs, 105)

        'Legacy Number of Point Records
        header.LegacyNumberOfPointRecords = ByteConverter.ReadUInt32(fs, 107)


        'x scale factor
        header.ScaleX = ByteConverter.ReadDouble(fs, 131)

        'y scale factor
        header.ScaleY = ByteConverter.ReadDouble(fs, 139)

        'z scale factor
        header.ScaleZ = ByteConverter.ReadDouble(fs, 147)

        'x offset
        header.OffsetX = ByteConverter.ReadDouble(fs, 155)

        'y offset
        header.OffsetY = ByteConverter.ReadDouble(fs, 163)

        'z offset
        header.OffsetZ = ByteConverter.ReadDouble(fs, 171)

        'max X
        header.MaxX = ByteConverter.ReadDouble(fs, 179)

        'min X
        header.MinX = ByteConverter.ReadDouble(fs, 187)

        'max Y
        header.MaxY = ByteConverter.ReadDouble(fs, 195)

        'min Y
        header.MinY = ByteConverter.ReadDouble(fs, 203)

        'max z
        header.MaxZ = ByteConverter.ReadDouble(fs, 211)

        'min Z
        header.MinZ = ByteConverter.ReadDouble(fs, 219)

        ' Version 1.4 headers add the waveform, extended-record and 64-bit point-count fields from
        ' byte 227; for 1.2 and 1.3 these stay 0.
        If header.VersionMinor >= 4 Then
            'Start of Waveform Data Packet Record
            header.WaveDataRecordStart = ByteConverter.ReadUInt64(fs, 227)

            'Start of first Extended Variable Length Record
            header.StartFirstExtendedVariableLengthRecord = ByteConverter.ReadUInt64(fs, 235)

            'Number of Extended Variable Length Records
            header.NumberExtendedVariableLengthRecord = ByteConverter.ReadUInt32(fs, 243)

            'Number of point records
            header.NumberOfPointRecords = ByteConverter.ReadUInt64(fs, 247)

        End If

        Return header
    End Function

    ''' <summary>
    ''' Reads the header again from source to learn where the point data starts, then copies that
    ''' many bytes.
    ''' </summary>
    Public Function CopyHeader(source As String, dest As String) As Boolean
        Dim header = ReadHeader(source)

        Return CopyHeader(source, dest, header)
    End Function

    Public Function CopyHeader(source As String, dest As String, header As LasHeader) As Boolean
        ' CInt throws OverflowException for an offset above Int32.MaxValue.
        Return CopyHeader(source, dest, CInt(header.OffsetToPointData))
    End Function

    ''' <summary>
    ''' Creates or overwrites dest with the first endPos bytes of source. Nothing is written when
    ''' source lacks the signature, and the result is True either way.
    ''' </summary>
    Private Function CopyHeader(source As String, dest As String, endPos As Integer) As Boolean

        Using fs As New FileStream(source, FileMode.Open, FileAccess.Read)
            If ByteConverter.ReadString(fs, 0, 4) = LasFile.LASF Then
                Dim bytes(endPos) As Byte

                ' Rewinds so the copy starts at byte 0, whatever position the signature check
                ' left.
                fs.Position = 0
                fs.Read(bytes, 0, endPos)

                Using fsDest As New FileStream(dest, FileMode.Create, FileAccess.Write)
                    fsDest.Write(bytes, 0, endPos)
                    fsDest.Close()
                End Using

            End If
            fs.Close()
        End Using

        Return True
    End Function

    Public Function ReadPoints(offset As Integer, count As Integer) As List(Of LasPointRecord)
        Return ReadPoints(File, LasInfo.Header, offset, count)
    End Function

    ''' <summary>
    ''' offset is an absolute byte position in the file, normally OffsetToPointData plus a multiple
    ''' of PointRecordLength; count is the number of records wanted.
    ''' </summary>
    Public Function ReadPoints(file As String, header As LasHeader, offset As Integer, count As Integer) As List(Of LasPointRecord)

        Dim points As New List(Of LasPointRecord)

        ' Example: 1000 format 3 records of 34 bytes each need 34000 bytes.
        Dim countBytes As Integer = count * header.PointRecordLength

        Dim bytes(countBytes - 1) As Byte

        Dim endOffset As Integer = countBytes + offset

        Using fs As New FileStream(file, FileMode.Open, FileAccess.Read)
            If ByteConverter.ReadString(fs, 0, 4) = LasFile.LASF Then

                ' Near the end of the file the buffer shrinks to what remains, so fewer records
                ' come back; with offset 1000 and a 20000-byte file, 19000 bytes are read.
                If endOffset > fs.Length Then
                    countBytes = CInt(fs.Length - offset)
                    ReDim bytes(countBytes - 1)
                End If

                If Not fs.Position = offset Then
                    fs.Position = offset
                End If

                fs.Read(bytes, 0, countBytes)
            End If
            fs.Close()
        End Using

        ' Records are decoded from the buffer, so their positions count from 0 at offset.
        Using ms As New MemoryStream(bytes)
            points = ReadPointRecords(ms, header)
            ' Turns buffer-relative colour positions into file positions. In format 3 the second
            ' record's colour sits at 34 + 28 = 62 in the buffer, so with offset 1000 it becomes
            ' 1062.
            points.ForEach(Sub(p) p.ColorBytePos += offset)
        End Using

        Return points
    End Function


    ''' <summary>
    ''' Appends to CopyFile, so the constructor that copies the header must have run first.
    ''' </summary>
    Public Function WritePoints(points As List(Of LasPointRecord)) As Boolean
        Return WritePoints(CopyFile, LasInfo.Header.PointRecordLength, points)
    End Function

    ''' <summary>
    ''' Builds all records in memory back to back, each pointSize bytes long, then appends them in
    ''' one write to the end of file. Calling it again adds further records after the earlier ones.
    ''' </summary>
    Public Function WritePoints(file As String, pointSize As Integer, points As List(Of LasPointRecord)) As Boolean
        Using ms As New MemoryStream
            Dim offset As Integer = 0
            For Each point In points
                WritePointRecord(ms, offset, point, pointSize)
                offset += pointSize
            Next

            Using fs As New FileStream(file, FileMode.Append, FileAccess.Write)
                ' GetBuffer can be longer than the data written, so only ms.Length bytes go out.
                fs.Write(ms.GetBuffer, 0, CInt(ms.Length))

                fs.Close()
            End Using
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Patches each point's colour in place at its ColorBytePos and leaves all other bytes
    ''' untouched. It does nothing when the file lacks the signature or points is Nothing. The
    ''' positions must come from ReadPoints on a file with this same layout.
    ''' </summary>
    Public Shared Sub WriteLasPointColor(file As String, points As List(Of LasPointRecord), minDist As Double, maxDist As Double)
        Using fs As New FileStream(file, FileMode.Open, FileAccess.ReadWrite)
            If ByteConverter.ReadString(fs, 0, 4) = LasFile.LASF AndAlso Not points Is Nothing Then
                For Each point In points
                    PointCloudMath.GetColorFromDistance(point.Distance, minDist, maxDist)

                    ' Heat colour scaled between minDist and maxDist, then converted by
                    ' CorrectColorForLas into the UShort values written below.
                    Dim c = PointCloudMath.GetHeatColor(point.Distance, minDist, maxDist)

                    Dim correctColor As UShort() = PointCloudMath.CorrectColorForLas(New UShort() {c.R, c.G, c.B})

                    Dim pos As Integer = point.ColorBytePos
                    ' Red, green and blue go out as three consecutive 2-byte values at
                    ' ColorBytePos, +2 and +4, in BitConverter's machine byte order.
                    Dim bytes = BitConverter.GetBytes(correctColor(0))

                    fs.Position = pos
                    fs.Write(bytes, 0, 2)

                    pos = point.ColorBytePos + 2
                    bytes = BitConverter.GetBytes(correctColor(1))

                    fs.Position = pos
                    fs.Write(bytes, 0, 2)

                    pos = point.ColorBytePos + 4
                    bytes = BitConverter.GetBytes(correctColor(2))

                    fs.Position = pos
                    fs.Write(bytes, 0, 2)
                Next
                fs.Close()
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Decodes back-to-back records from the start of the stream. The record count is the stream
    ''' length divided by PointRecordLength, rounded.
    ''' </summary>
    Private Shared Function ReadPointRecords(fs As Stream, header As LasHeader) As List(Of LasPointRecord)
        Dim points As New List(Of LasPointRecord)

        If header.PointRecordFormat <> 2 AndAlso header.PointRecordFormat <> 3 Then
            Throw New NotImplementedException
        Else
            ' A 3400-byte buffer of 34-byte records gives 100.
            Dim countRecords As Integer = CInt(Math.Round(fs.Length / header.PointRecordLength))

            For i = 0 To countRecords - 1
                Dim pos As Integer = i * header.PointRecordLength
                Dim pointRecord = ReadPointRecord(fs, pos, header.PointRecordFormat)
                points.Add(pointRecord)
            Next
        End If

        Return points
    End Function

    ''' <summary>
    ''' offset is where the record starts in the stream. Fields follow the format 2 and 3 order:
    ''' coordinates at 0 to 11, intensity at 12, flags at 14, classification at 15, scan angle at
    ''' 16, user data at 17 and point source at 18, then GPS time and colour.
    ''' </summary>
    Private Shared Function ReadPointRecord(fs As Stream, offset As Integer, pointType As Integer) As LasPointRecord
        Dim p As New LasPointRecord
        Dim pos As Integer = offset

        'X
        p.X = ByteConverter.ReadInt32(fs, pos)

        pos += 4

        'Y
        p.Y = ByteConverter.ReadInt32(fs, pos)

        pos += 4

        'Z
        p.Z = ByteConverter.ReadInt32(fs, pos)

        pos += 4

        'Intensity
        p.Intensity = ByteConverter.ReadUShort(fs, pos)

        pos += 2

        ByteConverter.ReadByte(fs, pos)

        ' Moves past the flag byte; classification follows at record byte 15.
        pos += 1

        'Classification
        p.Classification = CStr(ByteConverter.ReadByte(fs, pos))

        pos += 1

        ' A signed byte: 200 is read as -56.
        p.ScanAngleRank = CStr((ByteConverter.ReadByte(fs, pos) Xor 128) - 128)

        pos += 1

        'User Data
        p.UserData = CStr(ByteConverter.ReadByte(fs, pos))

        pos += 1

        'Point Source ID
        p.PointSourceID = ByteConverter.ReadUShort(fs, pos)

        pos += 2

        ' Only format 3 has the 8-byte GPS time, which pushes the colour from record byte 20 to
        ' 28.
        If pointType = 3 Then
            'GPS Time
            p.GPSTime = ByteConverter.ReadDouble(fs, pos)
            pos += 8
        End If

        ' Relative to the stream read; ReadPoints adds its file offset, and WriteLasPointColor
        ' writes the new colour at that file position.
        p.ColorBytePos = pos

        'Red
        p.Red = ByteConverter.ReadUShort(fs, pos)

        pos += 2

        'Green
        p.Green = ByteConverter.ReadUShort(fs, pos)

        pos += 2

        'Blue
        p.Blue = ByteConverter.ReadUShort(fs, pos)

        pos += 2

        Return p
    End Function

    ''' <summary>
    ''' Writes the format 2 layout; a longer (format 3) record gets the GPS time at byte 20 and the
    ''' colour in its last six bytes. Bytes 14 to 17 (flags, classification, scan angle, user data)
    ''' are written as zero.
    ''' </summary>
    Private Shared Sub WritePointRecord(fs As Stream, offset As Integer, point As LasPointRecord, pointSize As Integer)
        'X
        Dim bytes() As Byte = BitConverter.GetBytes(point.X)
        ' Every field is placed at an absolute position, so the memory stream grows as needed.
        fs.Position = offset
        fs.Write(bytes, 0, bytes.Length)

        'Y
        bytes = BitConverter.GetBytes(point.Y)
        fs.Position = offset + 4
        fs.Write(bytes, 0, bytes.Length)

        'Z
        bytes = BitConverter.GetBytes(point.Z)
        fs.Position = offset + 8
        fs.Write(bytes, 0, bytes.Length)

        'Intensity
        bytes = BitConverter.GetBytes(point.Intensity)
        fs.Position = offset + 12
        fs.Write(bytes, 0, bytes.Length)

        '4 Bytes leer
        bytes = New Byte() {0, 0, 0, 0}

        fs.Position = offset + 14
        fs.Write(bytes, 0, bytes.Length)

        'Point Source ID
        bytes = BitConverter.GetBytes(point.PointSourceID)
        fs.Position = offset + 18
        fs.Write(bytes, 0, bytes.Length)

        'GPS Time
        If pointSize > 26 Then
            fs.Position = offset + 20
            fs.Write(BitConverter.GetBytes(point.GPSTime), 0, 8)
        End If

        'Red
        bytes = BitConverter.GetBytes(point.Red)
        ' With pointSize 34, red lands at 28 right after the GPS time, followed by green at 30 and
        ' blue at 32; with 26, red follows the point source ID at 20.
        fs.Position = offset + pointSize - 6
        fs.Write(bytes, 0, bytes.Length)

        'Green
        bytes = BitConverter.GetBytes(point.Green)
        fs.Position = offset + pointSize - 4
        fs.Write(bytes, 0, bytes.Length)

        'Blue
        bytes = BitConverter.GetBytes(point.Blue)
        fs.Position = offset + pointSize - 2
        fs.Write(bytes, 0, bytes.Length)

    End Sub

    ''' <summary>
    ''' Reads a text file of semicolon-separated numbers and returns the first two, parsed by CDbl
    ''' under the current culture; a missing file gives all zeros. For example, "3;17" yields 3 in
    ''' slot 0 and 17 in slot 1, and later fields are ignored.
    ''' </summary>
    Public Shared Function ReadMinMaxFile(file As String) As Double()
        Dim result As Double() = New Double(2) {}
        If IO.File.Exists(file) Then
            Dim line As String = IO.File.ReadAllText(file)
            Dim values As String() = line.Split(";"c)

            result(0) = CDbl(values(0))
            result(1) = CDbl(values(1))
        End If

        Return result
    End Function

End Class
