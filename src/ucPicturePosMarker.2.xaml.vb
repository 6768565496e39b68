Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Baudokumentation.Mangelverwaltung.Model
Imports CloudServices
Imports TORTERIO
Imports TORTERIO.TORTERIO2DEngine.Win32
Imports GarlaRen.PictureMarker

Partial Public Class ucPicturePosMarker
    Inherits System.Windows.Controls.UserControl


    Public Event PosChanged(ByVal position As Point)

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
            m_Foto = value
            iFoto.Source = Nothing
            m_WpfFoto = Nothing
            ' The Bitmap handle from the previous photo is freed inside ImageToImageSource before
            ' a new one is taken.
            m_WpfFoto = ImageToImageSource(m_Foto)
            iFoto.Source = m_WpfFoto
            ' Raises PosChanged with (0,0) and redraws with no cross.
            CurrentMarker = Nothing
            ' Setting a photo discards all markers, so callers must assign Markers after Foto, not
            ' before.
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
            If m_CurrentMarker IsNot Nothing Then
                ' Detach before replacing, so position changes on the old marker no longer update
                ' this control.
                RemoveHandler CType(m_CurrentMarker, PictureMarker).PositionChanged, AddressOf CurrentMarkerChanged
            End If

            m_CurrentMarker = value

            If m_CurrentMarker IsNot Nothing Then
                AddHandler m_CurrentMarker.PositionChanged, AddressOf CurrentMarkerChanged
                ' Refresh the label, drawing and PosChanged at once for the new marker.
                CurrentMarkerChanged(CType(m_CurrentMarker, PictureMarker).Position)
            Else
                CurrentMarkerChanged(Nothing)
            End If
        End Set

    End Property

    Dim m_CurrentMarker As New PictureMarker

    Public Property Markers As List(Of PictureMarker) = New List(Of PictureMarker)


    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub


    Public Sub New(foto As Drawing.Image, Optional startPositioning As Boolean = True)
        MyClass.New()

        Me.Foto = foto
        ' Sets the checkbox directly, so the hint and position labels keep their visibility.
        cbAllowPos.IsChecked = startPositioning
    End Sub

    ''' <summary>
    ''' Places the position marker from a right-click, but only while the checkbox is checked and a
    ''' photo is loaded.
    ''' </summary>
    Private Sub iFoto_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        '-------------- Sender MouseRightButtonDown -----------
        Try
            'zur doppelten Sicherheit Position nochmal abfragen
            Dim currPos As Point = e.GetPosition(iFoto)
            Dim allowed As Boolean? = If(e.ChangedButton = MouseButton.Right, cbAllowPos.IsChecked, False)
            ' Point is a structure, so comparing with Nothing tests for (0,0): a click exactly at
            ' the top-left corner counts as no position. An unchecked or indeterminate checkbox
            ' makes this False or Nothing, and the If treats both as not set.
            Dim bPosFestgelegt As Boolean? = allowed AndAlso currPos <> Nothing

            If bPosFestgelegt Then
                If Me.Foto Is Nothing Then Exit Sub

                If bPosFestgelegt Then
                    If CurrentMarker Is Nothing Then
                        ' The marker is created on first use in PosMangelColor; later clicks only
                        ' move it.
                        CurrentMarker = New PictureMarker(PosMangelColor)
                    End If
                    ' The marker stores image pixels, not control coordinates, so it stays put
                    ' when the control is resized. The label and redraw rely on the
                    ' PositionChanged handler attached in CurrentMarker.
                    CurrentMarker.Position = PixelFromImage(currPos, iFoto, Foto)
                End If

            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(ucPicturePosMarker), "Fehler beim Positionieren des Mangels!", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The argument is not used; the position is read from m_CurrentMarker, and is (0,0) when there
    ''' is none.
    ''' </summary>
    Private Sub CurrentMarkerChanged(pos As Point)
        Dim posX As Double = 0
        Dim posY As Double = 0
        Dim position As New Point

        If m_CurrentMarker IsNot Nothing Then
            posX = CType(m_CurrentMarker, PictureMarker).Position.X
            posY = CType(m_CurrentMarker, PictureMarker).Position.Y

            position = CType(m_CurrentMarker, PictureMarker).Position
        End If

        lPosition.Content = "X: " & posX & " Y: " & posY

        DrawMarkers()
        RaiseEvent PosChanged(position)

    End Sub
    Private Sub cFotoPos_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles cFotoPos.SizeChanged
        Try
            ' The canvas takes the rendered image size, so every marker's control position must be
            ' recomputed after a resize.
            DrawMarkers()
        Catch ex As Exception
            LogHandler.ShowError(GetType(ucPicturePosMarker), "Fehler beim Zeichnen Positionen!", ex)
        End Try
    End Sub
    Public Sub Clear()
        Foto = Nothing
    End Sub


    ''' <summary>
    ''' Full redraw: the canvas is emptied first, so every change to markers must end here. The
    ''' current cross is drawn first, and the list markers then paint over it.
    ''' </summary>
    Public Sub DrawMarkers()
        '---------- Draw Marker ----------
        cFotoPos.Children.Clear()

        'Cross
        If CurrentMarker IsNot Nothing Then
            ' A marker at pixel (0,0) counts as unset and is not drawn.
            If CurrentMarker.Position <> Nothing Then
                DrawMarker(CurrentMarker)
            End If
        End If

        If Markers IsNot Nothing AndAlso Markers.Count > 0 Then
            For Each marker In Markers
                ' Matched by the text form of PosUID. A match is always drawn in orange, whatever
                ' PosMangelColor is.
                If marker.PosUID.ToString = HighlightMarker Then
                    DrawMarker(marker, Windows.Media.Colors.Orange)
                Else
                    DrawMarker(marker)
                End If

            Next

        End If

    End Sub

    Private Sub DrawMarker(marker As PictureMarker, Optional color As Color? = Nothing)
        marker.DrawMarker(cFotoPos, iFoto, Foto, m_CrossLength, m_CrossLength, color)
    End Sub

    ''' <summary>
    ''' converts point on controlcoordinates to pixelkoordinates of image
    ''' </summary>
    ''' <param name="controlPos"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PixelFromImage(ByVal controlPos As Point, ByVal picBox As System.Windows.Controls.Image, image As Drawing.Image) As Point
        ' Scales by the image-to-control ratio and rounds to whole pixels. A 4000x3000 photo shown
        ' at 800x600, clicked at (100,50), gives (500,250). Missing input returns (0,0).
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
        ' Inverse of PixelFromImage without rounding: (500,250) maps back to (100,50). The result
        ' is a canvas position because the canvas is bound to the image's actual size.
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
            Return Nothing
        End If
    End Function

End Class
