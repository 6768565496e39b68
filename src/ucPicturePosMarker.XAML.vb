Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' This is a defect marker on a plan image. The row supplies the text, status, ids and the X/Y
''' position.
''' </summary>
Public Class PictureMarker
    Public Event PositionChanged(pos As System.Windows.Point)

    Public Property Color As System.Windows.Media.Color

    Private m_Position As System.Windows.Point
    Public Property Position As System.Windows.Point
        Get
            Return m_Position
        End Get
        Set(value As System.Windows.Point)
            m_Position = value
            ' This is raised on every assignment, even when the value is unchanged.
            RaiseEvent PositionChanged(Position)
        End Set
    End Property

    Public Property MangelRow As System.Data.DataRow

    Public ReadOnly Property MangelStatus As TORTERIO.BLL.FMBauDoku.MangelStatus
        Get
            ' Without a row the enum's default value is returned.
            Dim result As New TORTERIO.BLL.FMBauDoku.MangelStatus
            If Not IsNothing(Me.MangelRow) Then
                result = CType(Me.MangelRow("STATUS"), TORTERIO.BLL.FMBauDoku.MangelStatus)
            End If

            Return result
        End Get
    End Property

    Public ReadOnly Property MangelText As String
        Get
            Dim result As String = String.Empty
            If Not IsNothing(Me.MangelRow) Then
                result = Me.MangelRow("MANGEL_TEXT").ToString
            End If

            Return result
        End Get
    End Property

    Public ReadOnly Property MangelUID As System.Guid
        Get
            ' Guid.Empty means "no row", here and in PosUID.
            Dim result As System.Guid = Guid.Empty
            If Not IsNothing(Me.MangelRow) Then
                result = Me.MangelRow("MANGEL_UID")
            End If

            Return result
        End Get
    End Property

    Public ReadOnly Property PosUID As System.Guid
        Get
            Dim result As System.Guid = Guid.Empty
            If Not IsNothing(Me.MangelRow) Then
                result = Me.MangelRow("POS_UID")
            End If

            Return result
        End Get
    End Property

    Public Sub New()
        Me.Color = Colors.Red
    End Sub

    Public Sub New(ByVal color As Color)
        Me.Color = Colors.Red
        Me.Color = color
    End Sub

    Public Sub New(ByVal mangelRow As DataRow)
        Me.New()
        Me.MangelRow = mangelRow
        If Not IsNothing(mangelRow) Then
            ' Position is only set when a row is given. Otherwise it stays (0,0), which DrawMarker
            ' treats as unset.
            Me.Position = New System.Windows.Point(mangelRow("X"), mangelRow("Y"))
        End If
    End Sub

    Public Sub New(ByVal mangelRow As DataRow, ByVal color As Color)
        Me.New(mangelRow)
        Me.Color = color
    End Sub

    Public Sub New(ByVal mangelRow As DataRow, ByVal position As Point)
        Me.New()
        Me.MangelRow = mangelRow
        Me.Position = position
    End Sub

    Public Sub New(ByVal mangelRow As DataRow, ByVal position As Point, ByVal color As Color)
        Me.New(mangelRow, position)
        Me.Color = color
    End Sub

    Public Sub DrawMarker(parent As Canvas, picBox As Image, image As System.Drawing.Image, width As Double, height As Double, Optional color As Color? = Nothing)
        ' A Position equal to the default point (0,0) counts as unset, so nothing is drawn for a
        ' marker at the exact origin.
        If Me.Position <> Nothing Then

            Dim pos = ucPicturePosMarker.PosToImage(Me.Position, picBox, image)
            ' The point is shifted by half the size so the marker is centred on it.
            pos = New Point(x:=pos.X - width / 2, y:=pos.Y - height / 2)

            Dim outline = New Shapes.Ellipse()
            outline.Stroke = New SolidColorBrush(Colors.White)
            outline.Fill = New SolidColorBrush(Colors.White)

            outline.Width = width
            outline.Height = height

            Dim Circle = New Shapes.Ellipse()
            Circle.Stroke = New SolidColorBrush(GetColor(color))
            Circle.Fill = New SolidColorBrush(GetColor(color))
            ' The coloured circle is inset 3 on each side inside the white outline, which leaves a
            ' white ring. Width and height must be at least 6.
            Circle.Width = width - 6
            Circle.Height = height - 6

            Dim marker = New TextBlock()
            marker.Text = "!"
            marker.Foreground = New SolidColorBrush(Colors.White)
            marker.Foreground = New SolidColorBrush(Colors.White)
            marker.TextAlignment = TextAlignment.Center
            marker.FontWeight = FontWeights.Bold

            ' All three elements share one tooltip, so hovering any part shows the defect text and
            ' status.
            outline.ToolTip = Me.MangelText & Environment.NewLine & Environment.NewLine & "Status: " & Me.MangelStatus.ToString

            Circle.ToolTip = outline.ToolTip
            marker.ToolTip = outline.ToolTip

            ' The elements are added as outline, circle, then text, so each is drawn on top of the
            ' one before.
            parent.Children.Add(outline)
            Canvas.SetLeft(outline, pos.X)
            Canvas.SetTop(outline, pos.Y)

            parent.Children.Add(Circle)
            Canvas.SetLeft(Circle, pos.X + 3)
            Canvas.SetTop(Circle, pos.Y + 3)

            parent.Children.Add(marker)
            ' This roughly centres the "!" horizontally. The 2 and 4 offsets are fixed and do not
            ' scale with the marker size.
            Canvas.SetLeft(marker, pos.X + width / 2 - 2)
            Canvas.SetTop(marker, pos.Y + 4)

        End If
    End Sub

    Private Function GetColor(Optional fixColor As Color? = Nothing) As Color
        ' An explicit colour wins. Otherwise the status decides, and any other status keeps the
        ' Color property (red unless set).
        If fixColor.HasValue Then
            Return fixColor.Value
        Else
            Dim result As Color = Color
            Select Case Me.MangelStatus
                Case TORTERIO.BLL.FMBauDoku.MangelStatus.fm_free
                    result = Colors.Red
                Case TORTERIO.BLL.FMBauDoku.MangelStatus.fm_corrected
                    result = Colors.Green
                Case TORTERIO.BLL.FMBauDoku.MangelStatus.fm_abgekportet
                    result = Colors.Blue
            End Select
            Return result
        End If
    End Function
End Class
