' Lets the user set a defect position on a photo with the right mouse button and draws defect
' markers as circles on a Canvas laid over a WPF Image. PictureMarker keeps a position in photo
' pixels and an optional data row that supplies status, text and ids; each Position assignment
' raises PositionChanged. The control turns the GDI photo into an ImageSource through an HBITMAP
' and wires the current marker's PositionChanged to CurrentMarkerChanged. It redraws every marker
' when the photo, the canvas size or the current position changes. Because positions stay in
' pixels and are converted on each draw, markers stay on the same spot when the control resizes.
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports Drawing = System.Drawing
Imports Baudokumentation.Mangelverwaltung.Model
Imports CloudServices
Imports TORTERIO
Imports TORTERIO.TORTERIO2DEngine.Win32
Imports GarlaRen.PictureMarker

''' <summary>
''' With a MangelRow, status, text and ids are read from its columns; without one they fall back to
''' the enum's zero value, an empty string and Guid.Empty.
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
            ' Raised on every assignment, even when the value is unchanged; the control depends on
            ' this to redraw and report the position.
            RaiseEvent PositionChanged(Position)
        End Set
    End Property

    Public Property MangelRow As System.Data.DataRow

    Public ReadOnly Property MangelStatus As TORTERIO.BLL.FMBauDoku.MangelStatus
        Get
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
            Dim result As System.Guid = Guid.Empty
            If Not IsNothing(Me.MangelRow) Then
                ' The column value is unboxed directly, so the row must hold a Guid in MANGEL_UID;
                ' the same holds for POS_UID below.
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

    ''' <summary>
    ''' X and Y in the row are photo pixel coordinates. A null row leaves Position at (0,0), which
    ''' drawing treats as not placed.
    ''' </summary>
    Public Sub New(ByVal mangelRow As DataRow)
        Me.New()
        Me.MangelRow = mangelRow
        If Not IsNothing(mangelRow) Then
            Me.Position = New System.Windows.Point(mangelRow("X"), mangelRow("Y"))
        End If
    End Sub

    Public Sub New(ByVal mangelRow As DataRow, ByVal color As Color)
        ' Chaining reads Position from the row first, and then the given color replaces the
        ' default red.
        Me.New(mangelRow)
        Me.Color = color
    End Sub

    ''' <summary>
    ''' The explicit position is used, and the row's X and Y columns are not read.
    ''' </summary>
    Public Sub New(ByVal mangelRow As DataRow, ByVal position As Point)
        Me.New()
        Me.MangelRow = mangelRow
        Me.Position = position
    End Sub

    Public Sub New(ByVal mangelRow As DataRow, ByVal position As Point, ByVal color As Color)
        Me.New(mangelRow, position)
        Me.Color = color
    End Sub

    ''' <summary>
    ''' Converts the pixel position to canvas coordinates, then shifts by half the size so the
    ''' circle is centred on that point; e.g. width 20 at canvas point (100,50) puts the top-left
    ''' corner at (90,40).
    ''' </summary>
    Public Sub DrawMarker(parent As Canvas, picBox As Image, image As System.Drawing.Image, width As Double, height As Double, Optional color As Color? = Nothing)
        ' A Point equal to Nothing is (0,0), so a marker at the photo's origin is treated as unset
        ' and not drawn.
        If Me.Position <> Nothing Then

            Dim pos = ucPicturePosMarker.PosToImage(Me.Position, picBox, image)
            pos = New Point(x:=pos.X - width / 2, y:=pos.Y - height / 2)

            Dim outline = New Shapes.Ellipse()
            outline.Stroke = New SolidColorBrush(Colors.White)
            outline.Fill = New SolidColorBrush(Colors.White)

            outline.Width = width
            outline.Height = height

            ' The inner circle is 6 units smaller and offset by 3 on each side, leaving a 3-unit
            ' white ring from the outline behind it.
            Dim Circle = New Shapes.Ellipse()
            Circle.Stroke = New SolidColorBrush(GetColor(color))
            Circle.Fill = New SolidColorBrush(GetColor(color))
            Circle.Width = width - 6
            Circle.Height = height - 6

            Dim marker = New TextBlock()
            marker.Text = "!"
            marker.Foreground = New SolidColorBrush(Colors.White)
            marker.Foreground = New SolidColorBrush(Colors.White)
            marker.TextAlignment = TextAlignment.Center
            marker.FontWeight = FontWeights.Bold

            ' All three shapes share one tooltip, so hovering anywhere on the marker shows the
            ' text and status.
            outline.ToolTip = Me.MangelText & Environment.NewLine & Environment.NewLine & "Status: " & Me.MangelStatus.ToString

            Circle.ToolTip = outline.ToolTip
            marker.ToolTip = outline.ToolTip

            parent.Children.Add(outline)
            Canvas.SetLeft(outline, pos.X)
            Canvas.SetTop(outline, pos.Y)

            parent.Children.Add(Circle)
            Canvas.SetLeft(Circle, pos.X + 3)
            Canvas.SetTop(Circle, pos.Y + 3)

            parent.Children.Add(marker)
            ' The exclamation mark sits near the horizontal centre and 4 units below the top edge.
            Canvas.SetLeft(marker, pos.X + width / 2 - 2)
            Canvas.SetTop(marker, pos.Y + 4)

        End If
    End Sub

    ''' <summary>
    ''' An explicit color wins. Otherwise the status picks red, green or blue, and any other status
    ''' keeps the marker's own Color.
    ''' </summary>
    Private Function GetColor(Optional fixColor As Color? = Nothing) As Color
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

Partial Public Class ucPicturePosMarker
    Inherits System.Windows.Controls.UserControl


    ''' <summary>
    ''' Carries the current marker's pixel position, or (0,0) when there is no current marker.
    ''' </summary>
    Public Event PosChanged(ByVal position As Point)

    ''' <summary>
    ''' Diameter in canvas units used for every marker's width and height.
    ''' </summary>
    Dim m_CrossLength As Single = 20
    Dim m_WpfFoto As ImageSource


    ''' <summary>
    ''' get/set the current image
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Foto As Drawing.Image
        Get
            Return m_Foto
        End Get
        Set(value As Drawing.Image)
            ' A new photo rebuilds the ImageSource and drops the current marker and the Markers
            ' list. Callers must set Markers after Foto. Clearing CurrentMarker also redraws and
            ' raises PosChanged with (0,0).
            m_Foto = value
            iFoto.Source = Nothing
            m_WpfFoto = Nothing
            m_WpfFoto = ImageToImageSource(m_Foto)
            iFoto.Source = m_WpfFoto
            CurrentMarker = Nothing
            Markers = Nothing
            DrawMarkers()
        End Set

    End Property
    Dim m_Foto As Drawing.Image


    Public Property AllowPos As Boolean
        Get
            Return cbAllowPos.IsChecked
        End Get
        Set(value As Boolean)
            ' The setter also shows or hides the position label and hint, and the constructor
            ' below skips this by writing the checkbox directly.
            cbAllowPos.IsChecked = value
            If value Then
                lPosition.Visibility = Visibility.Visible
                lMangelPosHint.Visibility = Visibility.Visible
            Else
                lPosition.Visibility = Visibility.Collapsed
                lMangelPosHint.Visibility = Visibility.Collapsed
            End If
        End Set
    End Property


    ''' <summary>
    ''' get/set the vericolor
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MangelColor As Color = Colors.Red
    ''' <summary>
    ''' Color given to a marker created by a right-click when no current marker exists.
    ''' </summary>
    Public Property PosMangelColor As Color = Colors.Orange

    ''' <summary>
    ''' get/set the position of the mangel
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property HighlightMarker As String = String.Empty


    ''' <summary>
    ''' get/set the position of the cross
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CurrentMarker As PictureMarker
        Get
            Return m_CurrentMarker
        End Get
        Set(value As PictureMarker)
            ' The old marker is unhooked so its later moves no longer redraw this control.
            If m_CurrentMarker IsNot Nothing Then
                RemoveHandler m_CurrentMarker.PositionChanged, AddressOf CurrentMarkerChanged
            End If

            m_CurrentMarker = value

            If m_CurrentMarker IsNot Nothing Then
                AddHandler m_CurrentMarker.PositionChanged, AddressOf CurrentMarkerChanged
                ' Calling at once updates the label, redraws, and raises PosChanged for the newly
                ' assigned marker.
                CurrentMarkerChanged(m_CurrentMarker.Position)
            Else
                CurrentMarkerChanged(Nothing)
            End If
        End Set

    End Property

    ''' <summary>
    ''' Starts as a marker at (0,0) that is not drawn until it gets a position.
    ''' </summary>
    Dim m_CurrentMarker As New PictureMarker

    ''' <summary>
    ''' Drawn after the current marker. Assigning Foto sets this to Nothing, which DrawMarkers
    ''' tolerates.
    ''' </summary>
    Public Property Markers As List(Of PictureMarker) = New List(Of PictureMarker)


    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub


    Public Sub New(foto As Drawing.Image, Optional startPositioning As Boolean = True)
        ' MyClass.New runs InitializeComponent so iFoto and the other named elements exist before
        ' the Foto setter uses them.
        MyClass.New()

        Me.Foto = foto
        cbAllowPos.IsChecked = startPositioning
    End Sub

    Private Sub iFoto_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        '-------------- Sender MouseRightButtonDown -----------
        Try
            'zur doppelten Sicherheit Position nochmal abfragen
            Dim currPos As Point = e.GetPosition(iFoto)
            ' Placement needs the right button and a checked box; an unchecked box gives False and
            ' an indeterminate one gives Nothing, and both skip placement.
            Dim allowed As Boolean? = If(e.ChangedButton = MouseButton.Right, cbAllowPos.IsChecked, False)
            ' A click exactly at the control's origin counts as no position.
            Dim bPosFestgelegt As Boolean? = allowed AndAlso currPos <> Nothing

            If bPosFestgelegt Then
                If Me.Foto Is Nothing Then Exit Sub

                If bPosFestgelegt Then
                    If CurrentMarker Is Nothing Then
                        ' After a photo change the current marker is Nothing, so the first click
                        ' creates one; assigning it through the property wires the change handler.
                        CurrentMarker = New PictureMarker(PosMangelColor)
                    End If
                    ' The click is stored in photo pixels, not control units. The Position setter
                    ' then raises PositionChanged, which redraws through CurrentMarkerChanged.
                    CurrentMarker.Position = PixelFromImage(currPos, iFoto, Foto)
                End If

            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(ucPicturePosMarker), "Fehler beim Positionieren des Mangels!", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads coordinates from m_CurrentMarker itself; with no marker the label shows X: 0 Y: 0 and
    ''' PosChanged gets (0,0).
    ''' </summary>
    Private Sub CurrentMarkerChanged(pos As Point)
        Dim posX As Double = 0
        Dim posY As Double = 0
        Dim position As New Point

        If m_CurrentMarker IsNot Nothing Then
            posX = m_CurrentMarker.Position.X
            posY = m_CurrentMarker.Position.Y

            position = m_CurrentMarker.Position
        End If

        lPosition.Content = "X: " & posX & " Y: " & posY

        DrawMarkers()
        RaiseEvent PosChanged(position)

    End Sub
    ''' <summary>
    ''' Resizing changes the Image's ActualWidth and ActualHeight, so canvas positions must be
    ''' computed again to keep markers on the same pixels.
    ''' </summary>
    Private Sub cFotoPos_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles cFotoPos.SizeChanged
        Try
            DrawMarkers()
        Catch ex As Exception
            LogHandler.ShowError(GetType(ucPicturePosMarker), "Fehler beim Zeichnen Positionen!", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Going through the Foto setter also clears the image source, the current marker and the
    ''' Markers list.
    ''' </summary>
    Public Sub Clear()
        Foto = Nothing
    End Sub


    ''' <summary>
    ''' Full redraw: the canvas is emptied, the current marker is added first and the list after it,
    ''' so later markers appear on top.
    ''' </summary>
    Public Sub DrawMarkers()
        '---------- Draw Marker ----------
        cFotoPos.Children.Clear()

        'Cross
        If CurrentMarker IsNot Nothing Then
            If CurrentMarker.Position <> Nothing Then
                DrawMarker(CurrentMarker)
            End If
        End If

        If Markers IsNot Nothing AndAlso Markers.Count > 0 Then
            For Each marker In Markers
                ' A marker whose POS_UID string matches HighlightMarker is drawn orange whatever
                ' its status; the comparison uses Guid.ToString's hyphenated lowercase form.
                If marker.PosUID.ToString = HighlightMarker Then
                    DrawMarker(marker, Windows.Media.Colors.Orange)
                Else
                    DrawMarker(marker)
                End If

            Next

        End If

    End Sub

    Private Sub DrawMarker(marker As PictureMarker, Optional color As Color? = Nothing)
        ' Width and height are both m_CrossLength, so markers are always circles.
        marker.DrawMarker(cFotoPos, iFoto, Foto, m_CrossLength, m_CrossLength, color)
    End Sub

    ''' <summary>
    ''' converts point on controlcoordinates to pixelkoordinates of image
    ''' </summary>
    ''' <param name="controlPos"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PixelFromImage(ByVal controlPos As Point, ByVal picBox As System.Windows.Controls.Image, image As Drawing.Image) As Point
        ' Scales by the ratio of photo pixels to rendered size and rounds; e.g. a 4000-pixel-wide
        ' photo shown 800 wide maps a click at x=100 to pixel 500. Missing inputs or a point at
        ' the origin return (0,0).
        If controlPos <> Nothing AndAlso picBox IsNot Nothing AndAlso image IsNot Nothing Then
            Dim xp As Double = image.Width / picBox.ActualWidth * controlPos.X
            Dim yp As Double = image.Height / picBox.ActualHeight * controlPos.Y

            Return New Point(Math.Round(xp), Math.Round(yp))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' converts pixel postion of image to point pos on control coordinate
    ''' </summary>
    ''' <param name="imgPos"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PosToImage(ByVal imgPos As Point, ByVal picBox As System.Windows.Controls.Image, image As Drawing.Image) As Point
        ' Inverse of PixelFromImage without rounding: pixel 500 in a 4000-wide photo shown 800
        ' wide maps back to 100.
        If imgPos <> Nothing AndAlso picBox IsNot Nothing AndAlso image IsNot Nothing Then
            Dim xp As Double = picBox.ActualWidth * imgPos.X / image.Width
            Dim yp As Double = picBox.ActualHeight * imgPos.Y / image.Height

            Return New Point(xp, yp)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' the HBIT-Handle of a image
    ''' </summary>
    ''' <vhbitmapalue></vhbitmapalue>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Dim m_Hbitmap As IntPtr


    ''' <summary>
    ''' converts a System.Drawing.Image to System.Windows.Media.ImageSource
    ''' </summary>
    ''' <param name="image"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ImageToImageSource(image As Drawing.Bitmap) As System.Windows.Media.ImageSource
        ' The previous HBITMAP is deleted before a new one is created, so the control holds at
        ' most one GDI bitmap; the new handle stays alive until the next call.
        If image IsNot Nothing Then
            'Image freischalten
            GDI.DeleteObject(m_Hbitmap)
            m_Hbitmap = Nothing

            'Pointer zum picturehandler übergeben aus der Image-Klasse
            m_Hbitmap = image.GetHbitmap

            'Neue ImageSource erstellen
            Return Interop.Imaging.CreateBitmapSourceFromHBitmap(m_Hbitmap,
                                                                 IntPtr.Zero,
                                                                 Int32Rect.Empty,
                                                                 BitmapSizeOptions.FromEmptyOptions())
        Else
            ' With no image, no source is built and any earlier HBITMAP is kept.
            Return Nothing
        End If
    End Function

End Class
