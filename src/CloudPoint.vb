' Processes LAS point-cloud files record by record: it colors each point by its distance to a PLY
' mesh, thins a file down to roughly a requested point count, re-maps stored colors onto a given
' gradient and collects points inside a box. The distance coloring and both thinning routines
' build a new file. Each copies the input header first and then writes point records from the
' header's point-data offset onward. Each also resets the shared m_ErrorList on entry, writes its
' entries to a .log file beside the output and returns False when the list is non-empty. Colors
' sit in the last six bytes of each record as three 16-bit values, low byte first.
Imports System.IO
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Public Class CloudPoint

#Region "Reduce Point Count"
    ''' <summary>
    ''' Replaced at the start of each processing call, so it describes only the latest run; parallel
    ''' workers append to it under SyncLock.
    ''' </summary>
    Public Shared m_ErrorList As New List(Of String)
    ''' <summary>
    ''' Streams the point data in blocks of pointCountToRead records and colors each record in place
    ''' by its distance to the mesh. Each block is written to the output at the same offset, so
    ''' every byte except the color field is copied unchanged. The smallest and largest distances
    ''' are saved as "min;max" in a .minmax file.
    ''' </summary>
    Public Shared Function CompareLasToPly(lasInput As String, lasOutput As String, plyGeometry As String, Optional useTree As Boolean = True, Optional pointCountToRead As Integer = 40000) As Boolean
        m_ErrorList = New List(Of String)
        ' Typed Object to hold either the tree or the flat face list; the same value goes to
        ' GetMinDistancePointToFaces for every point.
        Dim plyFaces As Object
        If useTree Then
            plyFaces = PlyReader.GetTree(plyGeometry, 20)
        Else
            plyFaces = PlyReader.GetFaces(plyGeometry)
        End If

        Dim lasfile As New LasFile(lasInput)
        If IO.File.Exists(lasOutput) Then IO.File.Delete(lasOutput)

        ' Must run before the output stream is opened below: FileMode.Open fails on a missing
        ' file, and the file was just deleted.
        lasfile.CopyHeader(lasInput, lasOutput)

        ' Start at the opposite extremes so the first distance replaces both.
        Dim minGlobal As Double = Double.MaxValue
        Dim maxGlobal As Double = Double.MinValue
        Dim minMaxLock As New Object
        Dim globalOffset = lasfile.LasInfo.Header.OffsetToPointData

        'build output
        Dim lasInputLength = New IO.FileInfo(lasInput).Length

        Dim pointCount As Double = (lasInputLength - lasfile.LasInfo.Header.OffsetToPointData) / lasfile.LasInfo.Header.PointRecordLength
        ' Records per parallel work item; a full block of 40000 records splits into 100 items.
        Dim readPointCount As Integer = 400

        Dim recordLength As UShort = lasfile.LasInfo.Header.PointRecordLength
        ' Bytes per full block, e.g. 34-byte records times 40000 give 1,360,000; the buffer keeps
        ' this size and only the final, shorter block uses less of it.
        Dim readBytes As Integer = lasfile.LasInfo.Header.PointRecordLength * pointCountToRead
        Dim readBuffer(readBytes - 1) As Byte

        Dim CorrectByteRange = Sub(pointIndexSerial As Integer)
                                   ' Work item 3 covers records 1200 to 1599 of the current block.
                                   Dim startIndex As Integer = pointIndexSerial * readPointCount
                                   ' The last range of a block ends at the last record read.
                                   Dim endIndex As Integer = Math.Min(startIndex + readPointCount, readBytes \ recordLength) - 1
                                   For pointIndex = startIndex To endIndex

                                       Dim bufferByteOffset As Integer = pointIndex * recordLength
                                       ' The first twelve bytes of a record are the raw X, Y and Z
                                       ' integers, which the header's TransformPoint turns into
                                       ' real coordinates.
                                       Dim XYZ() As Integer = {BitConverter.ToInt32(readBuffer, bufferByteOffset), BitConverter.ToInt32(readBuffer, bufferByteOffset + 4), BitConverter.ToInt32(readBuffer, bufferByteOffset + 8)}
                                       Dim pnt() As Double = lasfile.LasInfo.Header.TransformPoint(XYZ)
                                       Dim pointVector As New Vector3D(pnt(0), pnt(1), pnt(2))
                                       Dim distance = PointCloudMath.GetMinDistancePointToFaces(pointVector, plyFaces, bufferByteOffset)
                                       ' If GetColorFromDistance throws, the point keeps this zero
                                       ' color. If only CorrectColorForLas throws, it keeps the
                                       ' unconverted color. Either way the logged error makes the
                                       ' method return False.
                                       Dim colorArray(2) As UShort
                                       Try
                                           colorArray = PointCloudMath.GetColorFromDistance(distance, 1000)
                                           colorArray = PointCloudMath.CorrectColorForLas(colorArray)

                                       Catch ex As Exception
                                           SyncLock m_ErrorList
                                               m_ErrorList.Add("Fehler beim ausrechnen der Farbe. P= " & pointVector.X & ", " & pointVector.Y & ", " & pointVector.Z & " Byteoffset: " & bufferByteOffset & vbCrLf & ex.ToString)
                                           End SyncLock

                                       End Try

                                       ' Start of the six color bytes at the record's end: with
                                       ' 34-byte records, record 2 gives 2*34 + 28 = 96.
                                       Dim colorByteIndex As Integer = pointIndex * recordLength + recordLength - 6

                                       ' Each channel is split low byte first, so 0xAB12 becomes
                                       ' 0x12 then 0xAB.
                                       readBuffer(colorByteIndex) = colorArray(0) And 255
                                       readBuffer(colorByteIndex + 1) = (colorArray(0) And 65280) >> 8
                                       readBuffer(colorByteIndex + 2) = colorArray(1) And 255
                                       readBuffer(colorByteIndex + 3) = (colorArray(1) And 65280) >> 8
                                       readBuffer(colorByteIndex + 4) = colorArray(2) And 255
                                       readBuffer(colorByteIndex + 5) = (colorArray(2) And 65280) >> 8

                                       ' Workers run concurrently, so the shared extremes change
                                       ' only under the lock.
                                       SyncLock minMaxLock
                                           If distance < minGlobal Then minGlobal = distance
                                           If distance > maxGlobal Then maxGlobal = distance
                                       End SyncLock
                                   Next
                               End Sub

        Dim stepCount As Long = 0
        PointCloudMath.DistCount = 0
        Using lasInStream As New FileStream(lasInput, FileMode.Open, FileAccess.Read)
            Using lasOutStream As New FileStream(lasOutput, FileMode.Open, FileAccess.Write)
                ' Both streams start at the first record, so each block lands at the same offset
                ' in the output as in the input.
                lasInStream.Position = lasfile.LasInfo.Header.OffsetToPointData
                lasOutStream.Position = lasfile.LasInfo.Header.OffsetToPointData
                Do

                    ' Shrinks the final read to the bytes left; readBytes stays shrunk, which only
                    ' affects the last pass because the loop then ends.
                    If lasInStream.Position + readBytes > lasInStream.Length - 1 Then
                        readBytes = lasInStream.Length - lasInStream.Position
                    End If

                    lasInStream.Read(readBuffer, 0, readBytes)

                    ' Splits the block into 400-record ranges, rounded up: a final block of 1000
                    ' records gives ceil(2.5) = 3 items, the last clamped to 200 records.
                    Parallel.For(0, CInt(Math.Ceiling(readBytes / recordLength / readPointCount)), CorrectByteRange)


                    ' Parallel.For returns only after every item finishes, so the block is written
                    ' with all its color bytes updated.
                    lasOutStream.Write(readBuffer, 0, readBytes)

                    stepCount += 1
                Loop While lasInStream.Position < lasInStream.Length - 1
            End Using
        End Using
        Dim myMinmax = minGlobal.ToString & ";" & maxGlobal.ToString
        IO.File.WriteAllText(IO.Path.ChangeExtension(lasOutput, ".minmax"), myMinmax)

        Dim errorLog As String = ""
        For Each item In m_ErrorList
            errorLog &= item & vbCrLf & vbCrLf
        Next
        Dim logfile As String = IO.Path.ChangeExtension(lasOutput, ".log")
        ' Written only when errors occurred, one entry per failed point, separated by blank lines.
        If errorLog <> "" Then IO.File.WriteAllText(logfile, errorLog)

        If m_ErrorList IsNot Nothing AndAlso m_ErrorList.Count > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Thins a file by keeping every step-th record, where the step is the input record count
    ''' divided by pointCount, rounded up; the header count is then set to the records written.
    ''' </summary>
    Public Shared Function ReducePoint(lasInput As String, lasOutput As String, pointCount As Integer, Optional pointCountToRead As Integer = 40000) As Boolean

        m_ErrorList = New List(Of String)
        Dim lasfile As New LasFile(lasInput)
        If IO.File.Exists(lasOutput) Then IO.File.Delete(lasOutput)

        lasfile.CopyHeader(lasInput, lasOutput)

        'build output
        Dim lasInputLength = New IO.FileInfo(lasInput).Length
        Dim newCount As Long = 0
        Dim inputPointCount = (lasInputLength - lasfile.LasInfo.Header.OffsetToPointData) / lasfile.LasInfo.Header.PointRecordLength
        ' E.g. 1,000,000 records and pointCount 250,000 give a step of 4; a pointCount above the
        ' input count gives 1 and keeps everything. A pointCount of zero makes the quotient
        ' infinite, and the conversion to Integer throws.
        Dim desiredStepCount As Integer = Math.Ceiling(inputPointCount / pointCount)

        Dim recordLength = lasfile.LasInfo.Header.PointRecordLength

        Dim readBytes As Integer = lasfile.LasInfo.Header.PointRecordLength * pointCountToRead
        Dim readBuffer(readBytes - 1) As Byte


        Using lasInStream As New FileStream(lasInput, FileMode.Open, FileAccess.Read)
            Using lasOutStream As New FileStream(lasOutput, FileMode.Open, FileAccess.Write)
                lasInStream.Position = lasfile.LasInfo.Header.OffsetToPointData
                lasOutStream.Position = lasfile.LasInfo.Header.OffsetToPointData
                Do

                    If lasInStream.Position + readBytes > lasInStream.Length - 1 Then
                        readBytes = lasInStream.Length - lasInStream.Position
                    End If

                    lasInStream.Read(readBuffer, 0, readBytes)

                    ' The index runs up to the whole-file count, but only indexes inside the
                    ' bytes read are copied. Each block therefore contributes every step-th
                    ' record counted from its own start.
                    For pointIncIndex = 0 To inputPointCount Step desiredStepCount

                        ' With a 40000-record block and step 4, records 0, 4, ..., 39996 of the
                        ' block pass, adding 10000 records per full block.
                        If pointIncIndex * recordLength < readBytes Then
                            Dim newPointData(recordLength - 1) As Byte
                            Array.Copy(readBuffer, CInt(pointIncIndex * recordLength), newPointData, 0, recordLength)
                            lasOutStream.Write(newPointData, 0, newPointData.Length)
                            newCount += 1
                        End If
                    Next


                Loop While lasInStream.Position < lasInStream.Length - 1
                ' Offset 107 of the LAS public header holds the point record count as a 32-bit
                ' unsigned integer; it is overwritten with the number actually written.
                lasOutStream.Position = 107
                Dim br() As Byte = BitConverter.GetBytes(CUInt(newCount))
                lasOutStream.Write(br, 0, br.Length)
            End Using
        End Using
        Dim errorLog As String = ""
        For Each item In m_ErrorList
            errorLog &= item & vbCrLf & vbCrLf
        Next
        Dim logfile As String = IO.Path.ChangeExtension(lasOutput, ".log")
        If errorLog <> "" Then IO.File.WriteAllText(logfile, errorLog)

        ' Nothing in this method adds to m_ErrorList, so it returns True whenever it completes.
        If m_ErrorList IsNot Nothing AndAlso m_ErrorList.Count > 0 Then
            Return False
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' Builds the same kind of thinned file as ReducePoint but seeks to each kept record and reads
    ''' it alone. The step is therefore counted across the whole file: with step 4 it keeps records
    ''' 0, 4, 8 and so on, never restarting at a block boundary.
    ''' </summary>
    Public Shared Function ReducePointSlow(lasInput As String, lasOutput As String, pointCount As Integer) As Boolean

        m_ErrorList = New List(Of String)
        Dim lasfile As New LasFile(lasInput)
        If IO.File.Exists(lasOutput) Then IO.File.Delete(lasOutput)

        lasfile.CopyHeader(lasInput, lasOutput)

        'build output
        Dim lasInputLength = New IO.FileInfo(lasInput).Length
        Dim newCount As Long = 0
        Dim inputPointCount = (lasInputLength - lasfile.LasInfo.Header.OffsetToPointData) / lasfile.LasInfo.Header.PointRecordLength
        Dim desiredStepCount As Integer = Math.Ceiling(inputPointCount / pointCount)

        Dim pointsToReadPerEntry As Integer = 1

        Dim recordLength As UShort = lasfile.LasInfo.Header.PointRecordLength

        Dim readBytes As Integer = lasfile.LasInfo.Header.PointRecordLength * pointsToReadPerEntry
        Dim readBuffer(readBytes - 1) As Byte

        Using lasInStream As New FileStream(lasInput, FileMode.Open, FileAccess.Read)
            Using lasOutStream As New FileStream(lasOutput, FileMode.Open, FileAccess.Write)
                lasInStream.Position = lasfile.LasInfo.Header.OffsetToPointData
                lasOutStream.Position = lasfile.LasInfo.Header.OffsetToPointData

                For stepIndex = 0 To inputPointCount - 1 Step desiredStepCount


                    ' Record 8 with 34-byte records lies 272 bytes past the point-data offset.
                    lasInStream.Position = lasfile.LasInfo.Header.OffsetToPointData + (stepIndex * recordLength)
                    lasInStream.Read(readBuffer, 0, readBytes)


                    lasOutStream.Write(readBuffer, 0, readBytes)
                    newCount += 1
                Next
                lasOutStream.Position = 107
                Dim br() As Byte = BitConverter.GetBytes(CUInt(newCount))
                lasOutStream.Write(br, 0, br.Length)
            End Using
        End Using
        Dim errorLog As String = ""
        For Each item In m_ErrorList
            errorLog &= item & vbCrLf & vbCrLf
        Next
        Dim logfile As String = IO.Path.ChangeExtension(lasOutput, ".log")
        If errorLog <> "" Then IO.File.WriteAllText(logfile, errorLog)

        If m_ErrorList IsNot Nothing AndAlso m_ErrorList.Count > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

#End Region

#Region "Potree Color"

    ''' <summary>
    ''' Recolors every point on a copy held in memory and returns that copy rewound; the file on
    ''' disk is left unchanged. Each stored color is decoded back to a distance, then placed on the
    ''' colors gradient between minDist and maxDist.
    ''' </summary>
    Public Shared Function ConvertColorsInLASFile(lasInput As String, minDist As Double, maxDist As Double, colors As List(Of System.Drawing.Color)) As MemoryStream
        Dim lasfile As New LasFile(lasInput)

        Dim pointOffset As UInt32 = lasfile.LasInfo.Header.OffsetToPointData


        Dim pointRecordLength As UShort = lasfile.LasInfo.Header.PointRecordLength


        Dim ms As New MemoryStream(IO.File.ReadAllBytes(lasInput))

        Dim pointCount As Integer = (ms.Length - pointOffset) / pointRecordLength

        Dim colorBytes(5) As Byte
        For currentPoint = 0 To pointCount - 1
            ' Color is read from the last six bytes of each record, where CompareLasToPly writes it.
            Dim pointByte As Long = pointOffset + pointRecordLength * currentPoint + pointRecordLength - 6 'posOfColor
            ' Only each channel's high byte feeds the decoding below: a stored 0xAB00 yields 171.
            Dim red As UInt16 = ByteConverter.ReadUShort(ms, pointByte)
            Dim green As UInt16 = ByteConverter.ReadUShort(ms, pointByte + 2)
            Dim blue As UInt16 = ByteConverter.ReadUShort(ms, pointByte + 4)

            ' Undoes CorrectColorForLas, then decodes using the same factor of 1000 that
            ' CompareLasToPly passes when encoding.
            Dim dist = PointCloudMath.GetDistanceFromColor(red >> 8, green >> 8, blue >> 8, 1000)
            Dim myColor = PointCloudMath.GetColorFromDistance(dist, minDist, maxDist, colors)
            Dim lasColor = PointCloudMath.CorrectColorForLas(myColor.R, myColor.G, myColor.B)


            colorBytes(0) = lasColor(0) And 255
            colorBytes(1) = (lasColor(0) And 65280) >> 8
            colorBytes(2) = lasColor(1) And 255
            colorBytes(3) = (lasColor(1) And 65280) >> 8
            colorBytes(4) = lasColor(2) And 255
            colorBytes(5) = (lasColor(2) And 65280) >> 8

            ' The reads moved past the color field, so the position is set back before it is
            ' overwritten.
            ms.Position = pointByte
            ms.Write(colorBytes, 0, colorBytes.Length)

        Next

        ' Rewound so the caller reads the stream from its first byte.
        ms.Position = 0
        Return ms

    End Function


#End Region

#Region "Snappoint"

    ''' <summary>
    ''' Scans every record, converts its raw coordinates as CompareLasToPly does, and returns a
    ''' thinned list of the points inside bounds.
    ''' </summary>
    Public Shared Function GetPointsInBounds(lasInput As String, bounds As Rect3D) As List(Of Point3D)
        Dim lasfile As New LasFile(lasInput)

        Dim pointOffset As UInt32 = lasfile.LasInfo.Header.OffsetToPointData


        Dim pointRecordLength As UShort = lasfile.LasInfo.Header.PointRecordLength


        pointOffset = lasfile.LasInfo.Header.OffsetToPointData


        Dim pointCount As Double = (New IO.FileInfo(lasInput).Length - pointOffset) / pointRecordLength

        Dim myReturnList As New List(Of Point3D)

        Dim skipCount As Integer = 0

        Using fs As New FileStream(lasInput, FileMode.Open, FileAccess.Read)
            For pointIndex = 0 To pointCount - 1
                Dim pointByte As Long = pointOffset + pointRecordLength * pointIndex

                ' After the X read the stream already sits at Y, so of these three reads only the
                ' first may seek.
                Dim x As Integer = ByteConverter.ReadInt32(fs, pointByte)
                Dim y As Integer = ByteConverter.ReadInt32(fs, pointByte + 4)
                Dim z As Integer = ByteConverter.ReadInt32(fs, pointByte + 8)


                'skipper to make thinned out results
                Dim pnt As Double() = lasfile.LasInfo.Header.TransformPoint(New Integer() {x, y, z})
                Dim myPoint As New Point3D(pnt(0), pnt(1), pnt(2))
                If bounds.Contains(myPoint) Then
                    ' Counts only points inside bounds: of 45 such points, the 20th and 40th are
                    ' returned.
                    skipCount += 1
                    If skipCount < 20 Then Continue For
                    'only add each 20nd point
                    myReturnList.Add(myPoint)
                    skipCount = 0
                End If
            Next
        End Using
        Return myReturnList
    End Function

#End Region


End Class
