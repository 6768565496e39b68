Imports System.Windows.Media.Media3D

Public Class PointCloudMath
    ''' <summary>
    ''' 2^24 - 1, the largest value that fits in three 8-bit colour channels.
    ''' </summary>
    Public Const m_MaxInt24 As Integer = 16777215
    ''' <summary>
    ''' Upper clamp for the scaled distance in GetColorFromDistance(dist, scaleX). With the default
    ''' scale of 1000 it is reached at a distance of 196.605.
    ''' </summary>
    Public Const m_MaxColourDist As Double = 196605
    ''' <summary>
    ''' Returned instead of a distance when the face calculation throws.
    ''' </summary>
    Public Const m_ErrorDist As Double = 999999999

    Public Shared CrossPoints As List(Of LasPointRecord)
    ''' <summary>
    ''' Counts calls of the face-list overload. It is shared and never reset here.
    ''' </summary>
    Public Shared Property DistCount As Long = 0

    ''' <summary>
    ''' Eigentlicher Punkt zu Dreieck Distanz-Algorithmus.
    ''' Berechnet als dichtesten Punkt last auch das Kreuzprodukt und nicht nur die Ecken abzutpasten. 
    ''' Klappt jetzt zirka 10 mal schneller als das Anzapfen in den Ecken. Trotzallem nicht so effizient wie die Arbeit mit Squares 
    '''    Abhängig sollte aber auch eine Normale sein, um zu sehen welche Dreiecke überhaupt berücksichtigt werden.
    ''' 
    ''' Source: http://www.geometrictools.com/LibMathematics/Distance/Distance.html
    ''' </summary>
    Public Shared Function GetMinDistancePointToFaces(point As LasPointRecord, faces As List(Of PlyFace), byteoffset As Integer) As Double

        Return GetMinDistancePointToFaces(New Vector3D(point.X, point.Y, point.Z), faces, byteoffset)

    End Function


    ''' <summary>
    ''' For each face, the closest point is P1 + s*e0 + t*e1 with s, t &gt;= 0 and s + t &lt;= 1.
    ''' Only squared distances are compared, and the root is taken once at the end. An empty list
    ''' returns Sqrt(Double.MaxValue), about 1.34e154.
    ''' </summary>
    Public Shared Function GetMinDistancePointToFaces(point As Vector3D, faces As List(Of PlyFace), byteoffset As Integer) As Double
        DistCount += 1

        Try
            Dim SqrDistance As Double = Double.MaxValue

            Dim diff As Vector3D
            Dim e0 As Vector3D
            Dim e1 As Vector3D

            Dim a00 As Double
            Dim a01 As Double
            Dim a11 As Double
            Dim b0 As Double
            Dim b1 As Double
            Dim det As Double
            Dim s As Double
            Dim t As Double
            Dim numer As Double
            Dim denom As Double
            Dim tmp0 As Double
            Dim tmp1 As Double

            Dim ClosestPoint As Vector3D
            Dim DiffPoint As Vector3D

            Dim SqrDistanceEdge2 As Double

            '/* Find the face with a minimal distance to this point */
            SqrDistance = Double.MaxValue
            For Each face As PlyFace In faces

                '/* Get vector from first vertex to point */
                diff = point - face.Point1.Point

                '/* Get Directions */
                e0 = face.Point2.Point - face.Point1.Point
                e1 = face.Point3.Point - face.Point1.Point


                '/* Get Vector Length */
                a00 = Vector3D.DotProduct(e0, e0)
                a01 = Vector3D.DotProduct(e0, e1)
                a11 = Vector3D.DotProduct(e1, e1)
                b0 = -Vector3D.DotProduct(diff, e0)
                b1 = -Vector3D.DotProduct(diff, e1)

                '/* Get Determinat of Triangle */
                det = a00 * a11 - a01 * a01
                s = a01 * b1 - a11 * b0
                t = a01 * b0 - a00 * b1

                ' The unconstrained minimum lies on P1's side of the edge P2–P3.
                If (s + t <= det) Then

                    '/* Get Delta Of Closest Point Vom 0 to Center Of Face */
                    If (s < 0.0) Then

                        ' Both parameters are negative: the sign of b0 decides between the edge
                        ' P1–P2 (t = 0) and the edge P1–P3 (s = 0).
                        If (t < 0.0) Then
                            '/* Case Region 4 */
                            If (b0 < 0.0) Then
                                t = 0.0
                                ' The projection -b0/a00 along e0 is clamped to [0, 1], so the
                                ' point stays on the edge.
                                If (-b0 >= a00) Then
                                    s = 1.0
                                Else
                                    s = -b0 / a00
                                End If
                            Else
                                s = 0.0
                                If (b1 >= 0.0) Then
                                    t = 0.0
                                ElseIf (-b1 >= a11) Then
                                    t = 1.0
                                Else
                                    t = -b1 / a11
                                End If
                            End If
                        Else
                            '/* Case Region 3 */
                            s = 0.0
                            ' The point is closest to the edge P1–P3. Its projection onto e1 is
                            ' clamped to [0, 1].
                            If (b1 >= 0.0) Then
                                t = 0.0
                            ElseIf (-b1 >= a11) Then
                                t = 1.0
                            Else
                                t = -b1 / a11
                            End If
                        End If
                    Else
                        If (t < 0.0) Then

                            '/* Case Region 5 */
                            t = 0.0
                            ' The point is closest to the edge P1–P2. Its projection onto e0 is
                            ' clamped to [0, 1].
                            If (b0 >= 0.0) Then
                                s = 0.0
                            ElseIf (-b0 >= a00) Then
                                s = 1.0
                            Else
                                s = -b0 / a00
                            End If
                        Else
                            '/* Case Region 0 */
                            Dim InvDet As Double = 1.0 / det
                            ' Inside the triangle: dividing by det turns s and t into barycentric
                            ' weights.
                            s = s * InvDet
                            t = t * InvDet
                        End If
                    End If
                Else
                    If (s < 0.0) Then

                        '/* Case Region 2*/
                        tmp0 = a01 + b0
                        tmp1 = a11 + b1

                        ' When tmp1 > tmp0 the minimum lies on the edge P2–P3 (s + t = 1).
                        ' Otherwise it lies on the edge P1–P3.
                        If (tmp1 > tmp0) Then

                            numer = tmp1 - tmp0
                            ' |e1 - e0|², the squared length of the edge P2–P3.
                            denom = a00 - 2 * a01 + a11

                            If (numer >= denom) Then
                                s = 1.0
                                t = 0.0
                            Else
                                s = numer / denom
                                t = 1 - s
                            End If
                        Else

                            s = 0.0
                            If (tmp1 <= 0.0) Then
                                t = 1.0
                            ElseIf (b1 >= 0.0) Then
                                t = 0.0
                            Else
                                t = -b1 / a11
                            End If
                        End If
                    ElseIf (t < 0.0) Then

                        '/* Case Region 6 */
                        tmp0 = a01 + b1
                        tmp1 = a00 + b0

                        ' Mirror of region 2 with s and t swapped: edge P2–P3, or else the edge
                        ' P1–P2.
                        If (tmp1 > tmp0) Then
                            numer = tmp1 - tmp0
                            denom = a00 - 2 * a01 + a11
                            If (numer >= denom) Then
                                t = 1.0
                                s = 0
                            Else
                                t = numer / denom
                                s = 1 - t
                            End If
                        Else

                            t = 0.0
                            If (tmp1 <= 0.0) Then
                                s = 1.0
                            ElseIf (b0 >= 0.0) Then
                                s = 0.0
                            Else
                                s = -b0 / a00
                            End If

                        End If
                    Else

                        '/* Case Region 1 */
                        numer = a11 + b1 - a01 - b0

                        ' The minimum on the edge P2–P3 is clamped to its ends. numer <= 0 gives
                        ' P3, and numer >= denom gives P2.
                        If (numer <= 0.0) Then
                            s = 0.0
                            t = 1.0

                        Else
                            denom = a00 - 2.0 * a01 + a11

                            If (numer >= denom) Then
                                s = 1.0
                                t = 0.0
                            Else
                                s = numer / denom
                                t = 1 - s
                            End If
                        End If

                    End If
                End If
                ' /* Get Closest Point Of Dreieck */
                ClosestPoint = face.Point1.Point + s * e0 + t * e1

                ' /* DIfferenz Von den zx Punkten des Dreiecks zu Punkt Diff Punkt*/
                DiffPoint = point - ClosestPoint

                ' /* DOT Produkt des Diff punktes* Diff Punkt = Distanz(kürzeste) ^2 * /
                SqrDistanceEdge2 = DiffPoint.X * DiffPoint.X + DiffPoint.Y * DiffPoint.Y + DiffPoint.Z * DiffPoint.Z

                If (SqrDistanceEdge2 < SqrDistance) Then

                    SqrDistance = SqrDistanceEdge2
                End If

            Next face

            ' /* Der Punkt, der am nächsten wahr*/
            Return System.Math.Sqrt(SqrDistance)
        Catch ex As Exception
            ' The point and its byte offset are logged, and m_ErrorDist is returned instead of
            ' rethrowing.
            SyncLock CloudPoint.m_ErrorList
                CloudPoint.m_ErrorList.Add("Fehler beim ausrechnen der Distanz. P= " & point.X & ", " & point.Y & ", " & point.Z & " Byteoffset: " & byteoffset & vbCrLf & ex.ToString)
            End SyncLock
            Return m_ErrorDist
        End Try


    End Function

    ''' <summary>
    ''' Only the faces of the single cell whose centre is nearest are measured. An empty list
    ''' returns Double.MaxValue.
    ''' </summary>
    Public Shared Function GetMinDistancePointToFaces(point As Vector3D, spheres As List(Of PlySphere), byteoffset As Integer) As Double
        Dim Distance As Double = Double.MaxValue
        Dim NearestSphere As PlySphere = Nothing
        Dim NearestSqrSphereDistance As Double = Double.MaxValue

        For Each sphere In spheres
            Dim diff As Vector3D = point - sphere.Center
            Dim sqrDist As Double = diff.X * diff.X + diff.Y * diff.Y + diff.Z * diff.Z
            If sqrDist < NearestSqrSphereDistance Then
                NearestSqrSphereDistance = sqrDist
                NearestSphere = sphere
            End If
        Next
        If NearestSphere IsNot Nothing Then
            Distance = GetMinDistancePointToFaces(point, NearestSphere.Faces, byteoffset)
        End If
        Return Distance
    End Function

    ''' <summary>
    ''' Returns the start cell plus the cells at ring distance offset, looping from -offset to
    ''' offset+1. The window shifts down by one on each axis where the point lies below the cell
    ''' centre. A cell is taken only if one of its axis offsets equals ±offset.
    ''' </summary>
    Public Shared Function GetNeighborSphere(x As Integer, y As Integer, z As Integer, plyInfo As PlyInfo, point As Vector3D, Optional offset As Integer = 1) As List(Of PlySphere)
        Dim sphere As PlySphere = plyInfo.Spheres(x, y, z)

        Dim spheres As New List(Of PlySphere)({sphere})
        Dim newX As Integer = x
        Dim newY As Integer = y
        Dim newZ As Integer = z

        Dim minX As Integer = 0 - offset
        Dim minY As Integer = 0 - offset
        Dim minZ As Integer = 0 - offset
        Dim maxX As Integer = offset + 1
        Dim maxY As Integer = offset + 1
        Dim maxZ As Integer = offset + 1

        If point.X < sphere.Center.X Then
            minX -= 1
            maxX -= 1
        End If
        If point.Y < sphere.Center.Y Then
            minY -= 1
            maxY -= 1
        End If
        If point.Z < sphere.Center.Z Then
            minZ -= 1
            maxZ -= 1
        End If

        'surrounding cube with 3x3x rasterwith
        For offsetZ As Integer = minZ To maxZ
            For offsetY As Integer = minY To maxY
                For offsetX As Integer = minX To maxX
                    If Math.Abs(offsetZ) = offset OrElse Math.Abs(offsetY) = offset OrElse Math.Abs(offsetX) = offset Then 'take only edge cubes
                        ' Indices are clamped to the grid, so border cells can recur. Contains
                        ' (reference equality, since PlySphere does not override Equals) keeps
                        ' each cell once.
                        newX = Math.Min(Math.Max(x + offsetX, 0), plyInfo.Spheres.GetLength(0) - 1)
                        newY = Math.Min(Math.Max(y + offsetY, 0), plyInfo.Spheres.GetLength(1) - 1)
                        newZ = Math.Min(Math.Max(z + offsetZ, 0), plyInfo.Spheres.GetLength(2) - 1)
                        If Not spheres.Contains(plyInfo.Spheres(newX, newY, newZ)) Then
                            spheres.Add(plyInfo.Spheres(newX, newY, newZ))
                        End If
                    End If
                Next
            Next
        Next
        ' Widens by one ring until a collected cell holds faces or the next ring lies beyond the
        ' grid's longest side. The result replaces the list and keeps only the start cell and the
        ' new ring.
        If spheres.Max(Function(s) s.Faces.Count) = 0 AndAlso offset + 1 < Math.Max(plyInfo.Spheres.GetLength(0), Math.Max(plyInfo.Spheres.GetLength(1), plyInfo.Spheres.GetLength(2))) Then
            spheres = GetNeighborSphere(x, y, z, plyInfo, point, offset + 1)
        End If
        Return spheres
    End Function

    ''' <summary>
    ''' Cell index = floor((coordinate - Min) * InvertSegmentLength), clamped to the grid. Example:
    ''' MinX 10, inverse 0.5, X 15.3 gives floor(2.65) = 2. An empty start cell returns
    ''' Double.MaxValue. Errors are logged with offset 0.
    ''' </summary>
    Public Shared Function GetMinDistancePointToFaces(point As Vector3D, plyInfo As PlyInfo, byteoffset As Integer) As Double
        Dim Distance As Double = Double.MaxValue

        Dim XI As Double = Math.Min(Math.Max(Math.Floor((point.X - plyInfo.MinX) * plyInfo.InvertSegmentLength), 0), plyInfo.Spheres.GetLength(0) - 1)
        Dim YI As Double = Math.Min(Math.Max(Math.Floor((point.Y - plyInfo.MinY) * plyInfo.InvertSegmentLength), 0), plyInfo.Spheres.GetLength(1) - 1)
        Dim ZI As Double = Math.Min(Math.Max(Math.Floor((point.Z - plyInfo.MinZ) * plyInfo.InvertSegmentLength), 0), plyInfo.Spheres.GetLength(2) - 1)


        If plyInfo.Spheres(CInt(XI), CInt(YI), CInt(ZI)) IsNot Nothing Then
            Dim spheres As New List(Of PlySphere)
            spheres.AddRange(GetNeighborSphere(CInt(XI), CInt(YI), CInt(ZI), plyInfo, point, 1))

            For Each sphere In spheres
                If sphere.Faces.Count > 0 Then
                    Dim tempDist As Double = GetMinDistancePointToFaces(point, sphere.Faces, 0)
                    If tempDist < Distance Then Distance = tempDist
                End If
            Next
        End If
        Return Distance
    End Function

    ''' <summary>
    ''' Maps dist in [minDist, maxDist] onto 0..16777215 and splits the result into R, G and B
    ''' bytes. Example: range 0..10, dist 5 gives 8388607.5, which rounds to &amp;H800000, so R 128,
    ''' G 0, B 0.
    ''' </summary>
    Public Shared Function GetColorFromDistance(dist As Double, minDist As Double, maxDist As Double) As UInt16()
        Dim DistScale As Double = (maxDist - minDist) / m_MaxInt24
        Dim Colour As Integer = (dist - minDist) / DistScale
        Dim iR As Integer = (Colour And &HFF0000) >> 16
        Dim iG As Integer = (Colour And &HFF00) >> 8
        Dim iB As Integer = Colour And &HFF

        Return {iR, iG, iB}

    End Function
    ''' <summary>
    ''' valid Distance from 0 to 196'605 m. Anything above that gets rounded
    ''' </summary>
    ''' <param name="dist"></param>
    ''' <returns></returns>
    Public Shared Function GetColorFromDistance(dist As Double, Optional scaleX As Double = 1000) As UInt16()
        Try
            Dim scaledDist As Double = dist * scaleX
            If scaledDist > m_MaxColourDist Then
                scaledDist = m_MaxColourDist
            End If
            Dim iR As Long = (CLng(scaledDist) And &HFF0000) >> 16
            Dim iG As Long = (CLng(scaledDist) And &HFF00) >> 8
            Dim iB As Long = CLng(scaledDist) And &HFF
            Return {iR, iG, iB}
        Catch ex As Exception
            Return New UInt16(2) {}
        End Try

    End Function

    ''' <summary>
    ''' Inverse of the scaled encoder: R 0, G 5, B 220 gives 1500 / 1000 = 1.5.
    ''' </summary>
    Public Shared Function GetDistanceFromColor(r As Integer, g As Integer, b As Integer, Optional scaleX As Double = 1000) As Double
        Return ((r << 16) Or (g << 8) Or b) / scaleX
    End Function

    Public Shared Function GetDistanceFromColor(r As Integer, g As Integer, b As Integer, minDist As Double, maxDist As Double) As Double
        Dim DistScale As Double = (maxDist - minDist) / m_MaxInt24
        Dim dist As Double

        Return dist
    End Function

    Public Shared Function CorrectColorForLas(colors As UInt16()) As UInt16()
        Return CorrectColorForLas(colors(0), colors(1), colors(2))
    End Function
    ''' <summary>
    ''' Inputs must be 0..255. 255 gives 65280, while 256 gives 65536, which CUShort rejects with an
    ''' OverflowException.
    ''' </summary>
    Public Shared Function CorrectColorForLas(r As Integer, g As Integer, b As Integer) As UInt16()
        'max farbwert 65535
        r = r * 256
        g = g * 256
        b = b * 256
        Return {CUShort(r), CUShort(g), CUShort(b)}
    End Function

    Private Const m_MaxRed As Single = 220
    Private Const m_MaxGreen As Single = 180
    Private Const m_MidRed As Single = 255
    Private Const m_MidGreen As Single = 255
    Private Const m_MinRed As Single = 0
    Private Const m_MinGreen As Single = 0

    ''' <summary>
    ''' scaledVal 0 gives (0, 180, 0), 0.5 gives (255, 255, 0) and 1 gives (220, 0, 0). value must
    ''' lie within the range, and minValue must differ from maxValue, or FromArgb or CInt throws.
    ''' </summary>
    Public Shared Function GetHeatColor(value As Double, minValue As Double, maxValue As Double) As System.Drawing.Color
        Dim scaledVal As Double
        Dim green As Double = 0
        Dim red As Double = 0
        Dim blue As Double

        scaledVal = (value - minValue) / (maxValue - minValue)

        If (scaledVal <= 0.5) Then
            green = m_MaxGreen - (m_MaxGreen - m_MidGreen) * 2 * scaledVal
            red = m_MidRed * (2 * scaledVal)
        Else
            green = m_MidRed * (2 - (2 * scaledVal))
            red = m_MaxRed - (m_MaxRed - m_MidRed) * (2 - (2 * scaledVal))
        End If

        Return Drawing.Color.FromArgb(CInt(red), CInt(green), 0)
    End Function

    ''' <summary>
    ''' Get all colors between to as the specified start end end values of a rainbow televsion
    ''' </summary>
    ''' <param name="minDist">The lower Value for almost red</param>
    ''' <param name="maxDist">The upper value for almost violet</param>
    ''' <returns></returns>
    Public Shared Function GetColorArray(minDist As Double, maxDist As Double) As List(Of Drawing.Color)
        Return GetColorArray(minDist, maxDist, Drawing.Color.FromArgb(0, 255, 0), Drawing.Color.FromArgb(255, 0, 0))
    End Function

    ''' <summary>
    ''' Get all colors between to as the specified start end end values of a rainbow televsion
    ''' </summary>
    ''' <param name="minDist">The lower Value for almost red</param>
    ''' <param name="maxDist">The upper value for almost violet</param>
    ''' <param name="startColor">The color at lower value</param>
    ''' <param name="endColor">The color at upper value</param>
    ''' <returns></returns>
    Public Shared Function GetColorArray(minDist As Double, maxDist As Double, startColor As Drawing.Color, endColor As Drawing.Color) As List(Of Drawing.Color)
        Dim Colors As New List(Of Drawing.Color)
        Dim StartHSB As Single() = RGBToHSB(startColor) '0 bis 360 für H,                    ' ist dann rot beim start
        Dim EndHSB As Single() = RGBToHSB(endColor)     '0 bis 100 für S und B Rot: H +100 ' ist dann blau an Ende
        Dim StepLenght As Integer = 1

        If EndHSB(0) < StartHSB(0) Then
            StepLenght = StepLenght * -1
        End If

        For i As Single = StartHSB(0) To EndHSB(0) Step StepLenght
            Dim color As Drawing.Color = HSBtoRGB(CInt(i), CInt(StartHSB(1)), CInt(StartHSB(2)))
            Colors.Add(color)
        Next

        Return Colors
    End Function

    ''' <summary>
    ''' Converts RGB to an array of HSB values.  Hue will range 0-360.  Saturation and Brightness will range from 0-100.
    ''' </summary>
    ''' <param name="color">The System.Drawing.Color to convert.</param>
    ''' <returns>Single()</returns>
    Public Shared Function RGBToHSB(color As Drawing.Color) As Single()
        Dim rtnValue As Single() = {0, 0, 0}
        rtnValue(0) = color.GetHue
        rtnValue(1) = 100
        rtnValue(2) = 100
        Return rtnValue
    End Function


    ''' <summary>
    ''' Converts HSB to an RGB Color
    ''' </summary>
    ''' <param name="H">Hue should be a value from 0 to 360</param>
    ''' <param name="S">Saturation should be a value from 0 to 100</param>
    ''' <param name="V">Value should be a value from 0 to 100</param>
    ''' <returns>System.Drawing.Color</returns>
    Public Shared Function HSBtoRGB(H As Integer, S As Integer, V As Integer) As System.Drawing.Color
        Dim r As Decimal
        Dim g As Decimal
        Dim b As Decimal
        Dim H1 As Decimal = CDec(H)
        Dim S1 As Decimal = CDec(S) / 100
        Dim V1 As Decimal = CDec(V) / 100
        If S1 = 0 Then
            r = V1
            g = V1
            b = V1
        Else
            Dim i As Integer
            Dim f As Decimal
            Dim p As Decimal
            Dim q As Decimal
            Dim t As Decimal
            i = Convert.ToInt32(Math.Floor(H1 / 60))
            f = (H1 / 60) - i
            p = V1 * (1 - S1)
            q = V1 * (1 - (S1 * f))
            t = V1 * (1 - (S1 * (1 - f)))
            Select Case i
                Case 0, 6
                    r = V1
                    g = t
                    b = p
                    Exit Select
                Case 1
                    r = q
                    g = V1
                    b = p
                    Exit Select
                Case 2
                    r = p
                    g = V1
                    b = t
                    Exit Select
                Case 3
                    r = p
                    g = q
                    b = V1
                    Exit Select
                Case 4
                    r = t
                    g = p
                    b = V1
                    Exit Select
                Case 5
                    r = V1
                    g = p
                    b = q
                    Exit Select
            End Select
        End If
        r = r * 255
        g = g * 255
        b = b * 255
        Return System.Drawing.Color.FromArgb(Convert.ToInt32(Math.Round(r, MidpointRounding.AwayFromZero)), Convert.ToInt32(Math.Round(g, MidpointRounding.AwayFromZero)), Convert.ToInt32(Math.Round(b, MidpointRounding.AwayFromZero)))
    End Function

    Public Shared Function GetColorFromDistance(dist As Double, minDist As Double, maxDist As Double, colors As List(Of Drawing.Color)) As System.Drawing.Color
        ' Index = floor((Count - 1) * (dist - minDist) / (maxDist - minDist)), kept within 0..Count - 1. With
        ' 121 colours, range 0..10 and dist 2.5 this gives 30. dist at or below minDist gives index 0.
        Dim arraypos As Double = Math.Floor(((colors.Count - 1) / ((maxDist - minDist) / (dist - minDist))))
        Return colors(Math.Max(0, Math.Min(arraypos, colors.Count - 1)))
    End Function

End Class
