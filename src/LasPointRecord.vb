''' <summary>
''' One decoded LAS point: raw integer coordinates, attributes, colour, and where that colour lies
''' in the file.
''' </summary>
Public Class LasPointRecord

    Public X As Int32
    Public Y As Int32
    Public Z As Int32

    Public Intensity As UInt16

    Public ReturnNumber As BitArray
    Public NumberOfReturns As BitArray
    Public ScanDirectionFlag As BitArray
    Public EdgeOfFlightLine As BitArray

    Public Classification As String

    Public ScanAngleRank As String
    Public UserData As String
    Public PointSourceID As UInt16
    Public GPSTime As Double

    Public Red As UInt16
    Public Green As UInt16
    Public Blue As UInt16

    ''' <summary>
    ''' After ReadPoints this is the absolute file position of Red; Green and Blue follow at +2 and
    ''' +4.
    ''' </summary>
    Public ColorBytePos As Integer

    Public Distance As Double

    Public Sub New()

    End Sub

    Public Overrides Function ToString() As String
        Return X.ToString + ", " + Y.ToString + ", " + Z.ToString
    End Function

End Class
