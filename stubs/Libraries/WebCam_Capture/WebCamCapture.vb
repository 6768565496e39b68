' Stand-in for the WebCam_Capture library's webcam. It has no camera device: on a WinForms timer
' it draws a frame of its own (frame number and time on grey) and hands it out by ImageCaptured as a
' decoded JPEG, as a webcam sending JPEG (MJPEG) frames does; under Mono only such an image, not an
' in-memory bitmap, takes the EXIF property item Webcam sets.
Imports System.Drawing

Namespace WebCam_Capture

    Public Class WebcamEventArgs
        Inherits EventArgs
        Public Property WebCamImage As Image
    End Class

    Public Delegate Sub WebCamEventHandler(source As Object, e As WebcamEventArgs)

    Public Class WebCamCapture
        Private WithEvents m_Timer As New Windows.Forms.Timer

        Public Event ImageCaptured As WebCamEventHandler

        Public Property TimeToCapture_milliseconds As Integer = 100
        Public Property FrameNumber As ULong

        Public Sub Start(frameNum As ULong)
            FrameNumber = frameNum
            m_Timer.Interval = TimeToCapture_milliseconds
            m_Timer.Start()
        End Sub

        Public Sub [Stop]()
            m_Timer.Stop()
        End Sub

        Private Sub Capture(sender As Object, e As EventArgs) Handles m_Timer.Tick
            FrameNumber += 1UL
            Dim jpeg As New IO.MemoryStream
            Using frame As New Bitmap(320, 240)
                Using g = Graphics.FromImage(frame)
                    g.Clear(Color.Gray)
                    g.DrawString(FrameNumber & "  " & Now.ToString("HH:mm:ss.fff"), SystemFonts.DefaultFont, Brushes.White, 10, 10)
                End Using
                frame.Save(jpeg, Imaging.ImageFormat.Jpeg)
            End Using
            ' The image keeps reading its stream, so the stream is left open.
            RaiseEvent ImageCaptured(Me, New WebcamEventArgs With {.WebCamImage = Image.FromStream(jpeg)})
        End Sub
    End Class
End Namespace
