' Parses an ASCII PLY mesh into triangles and indexes them in a regular grid of spheres for
' finding nearby faces. GetFaces reads vertices and then faces after the end_header line. GetTree
' takes those faces and measures their bounding box. It cuts the box into cubes and attaches to
' each cube's enclosing sphere the faces that come within its radius, returning everything in a
' PlyInfo.
Imports System.Globalization
Imports System.Windows.Media.Media3D

Public Class PlyReader

    Public Const End_Header As String = "end_header"

    ''' <summary>
    ''' A missing file gives an empty list. Each data line after the header is split on spaces and
    ''' tabs and parsed with "." as the decimal separator.
    ''' </summary>
    Public Shared Function GetFaces(file As String) As List(Of PlyFace)
        Dim points As New List(Of PlyPoint)
        Dim faces As New List(Of PlyFace)

        If IO.File.Exists(file) Then
            Dim afterHeader As Boolean = False
            Dim readingFaces As Boolean = False

            Dim lines() As String = IO.File.ReadAllLines(file)

            For Each l In lines
                Dim line As String = l.Trim

                If afterHeader Then
                    Dim nfi As New NumberFormatInfo
                    nfi.NumberDecimalSeparator = "."

                    Dim values As List(Of Double) = (From entry In line.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                                   Select Double.Parse(entry, nfi)).ToList

                    ' Vertex lines need at least six values, position then normal, and any extra
                    ' values are ignored. The first line with fewer values switches to face mode
                    ' for good, so vertex and face lines must not mix.
                    If values.Count < 6 Then
                        readingFaces = True
                    End If

                    If readingFaces Then
                        Dim count As Double = values(0)
                        ' Only triangles become faces; lines with any other vertex count are
                        ' skipped. Example: "3 0 1 2" joins the first three vertices read.
                        Select Case count
                            Case 0
                                Exit Select
                            Case 1
                                Exit Select
                            Case 2
                                Exit Select
                            Case 3
                                Dim p1 As Integer = CInt(values(1))
                                Dim p2 As Integer = CInt(values(2))
                                Dim p3 As Integer = CInt(values(3))

                                ' An index beyond the vertices read throws
                                ' ArgumentOutOfRangeException.
                                Dim point1 = points(p1)
                                Dim point2 = points(p2)
                                Dim point3 = points(p3)

                                Dim face As New PlyFace(point1, point2, point3, p1, p2, p3)
                                faces.Add(face)
                            Case 4
                                Exit Select
                        End Select
                    Else
                        Dim point As New PlyPoint(values(0), values(1), values(2), values(3), values(4), values(5))
                        points.Add(point)
                    End If
                End If

                ' Tested after the parsing step so the end_header line itself is never parsed as
                ' data; the match ignores case.
                If line.ToLower.Contains(End_Header.ToLower) Then
                    afterHeader = True
                End If
            Next

        End If

        Return faces
    End Function

    ''' <summary>
    ''' Cuts the bounding box into cubes of edge c. The longest axis gets boxCount cells and the
    ''' others get Ceiling(extent / c), at least one, so a flat mesh keeps one layer. For example,
    ''' extents 10, 4 and 1 with 20 cells give c = 0.5 and 20 x 8 x 2 cells. Each cell gets a
    ''' sphere holding every face within its radius, which costs cells x faces distance checks.
    ''' </summary>
    Public Shared Function GetTree(file As String, Optional boxCount As Integer = 20) As PlyInfo
        Dim result As New PlyInfo

        Dim faces = GetFaces(file)

        If Not faces Is Nothing AndAlso faces.Count > 0 Then
            ' Vertices are gathered per face, so shared ones appear several times; this only
            ' affects the min and max.
            Dim points As New List(Of PlyPoint)

            For Each face In faces
                points.Add(face.Point1)
                points.Add(face.Point2)
                points.Add(face.Point3)
            Next

            Dim minX As Double = points.Min(Function(p) p.X)
            Dim minY As Double = points.Min(Function(p) p.Y)
            Dim minZ As Double = points.Min(Function(p) p.Z)

            Dim maxX As Double = points.Max(Function(p) p.X)
            Dim maxY As Double = points.Max(Function(p) p.Y)
            Dim maxZ As Double = points.Max(Function(p) p.Z)

            Dim dx As Double = maxX - minX
            Dim dy As Double = maxY - minY
            Dim dz As Double = maxZ - minZ

            Dim cx As Integer = boxCount
            Dim cy As Integer = boxCount
            Dim cz As Integer = boxCount

            Dim c As Double

            ' Ties go to X, then Y; equal extents of 10 and 10 use dx to find c.
            If dx > 0 AndAlso dx >= dy AndAlso dx >= dz Then
                c = dx / cx
                cy = Math.Max(1, CInt(Math.Ceiling(dy / c)))
                cz = Math.Max(1, CInt(Math.Ceiling(dz / c)))
            ElseIf dy > 0 AndAlso dy >= dx AndAlso dy >= dz Then
                c = dy / cy
                cx = Math.Max(1, CInt(Math.Ceiling(dx / c)))
                cz = Math.Max(1, CInt(Math.Ceiling(dz / c)))
            ElseIf dz > 0 AndAlso dz >= dx AndAlso dz >= dy Then
                c = dz / cz
                cx = Math.Max(1, CInt(Math.Ceiling(dx / c)))
                cy = Math.Max(1, CInt(Math.Ceiling(dy / c)))
            End If

            ' Half the cube diagonal, so each sphere fully encloses its cube; c = 0.5 gives about
            ' 0.433.
            Dim s As Double = (c / 2) * Math.Sqrt(3)

            Dim spheres(cx - 1, cy - 1, cz - 1) As PlySphere

            For x = 1 To cx
                For y = 1 To cy
                    For z = 1 To cz
                        ' Loop indices start at 1, so cell x spans minX + (x−1)·c to minX + x·c
                        ' and its centre is half a cell in; x = 1 with c = 0.5 gives minX + 0.25.
                        Dim centerX As Double = (minX + (x * c - c / 2))
                        Dim centerY As Double = (minY + (y * c - c / 2))
                        Dim centerZ As Double = (minZ + (z * c - (c / 2)))
                        ' The sphere keeps its 1-based grid position, while the array below is
                        ' 0-based.
                        Dim sphere As New PlySphere(centerX, centerY, centerZ, s, x, y, z)

                        For Each face In faces
                            Dim minDist As Double = PointCloudMath.GetMinDistancePointToFaces(sphere.Center, {face}.ToList, 0)

                            ' A face that touches several spheres is added to each of them.
                            If minDist <= sphere.Radius Then
                                sphere.Faces.Add(face)
                            End If
                        Next

                        spheres(x - 1, y - 1, z - 1) = sphere
                    Next
                Next
            Next

            result.Spheres = spheres
            result.MaxX = maxX
            result.MaxY = maxY
            result.MaxZ = maxZ
            result.MinX = minX
            result.MinY = minY
            result.MinZ = minZ
            result.SegmentLength = c
            ' Multiplying an offset from the minimum by this value gives it in cells; with c = 0.5
            ' it is 2.
            result.InvertSegmentLength = 1 / c

        End If

        ' Without faces the PlyInfo comes back with Spheres set to Nothing and all bounds at 0.
        Return result
    End Function

End Class
