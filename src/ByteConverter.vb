' Reads numbers stored low byte first, and ASCII text, from a stream at absolute byte offsets, for
' pulling fields out of LAS files and in-memory copies of them. The public readers position the
' stream, fill a small buffer and convert it, which leaves the stream just past the value, so
' fields read in order follow one another without another seek.
Imports System.IO

Public Class ByteConverter
    Private Shared Function ReadBytes(fs As Stream, offset As Integer, count As Integer) As Byte()
        Dim b(count - 1) As Byte
        fs.Read(b, offset, count)
        Return b
    End Function

    Public Shared Function ReadByte(fs As Stream, offset As Integer) As Byte
        Dim b(0) As Byte
        ' Seeks only when needed, so reading adjacent fields in order leaves the position
        ' untouched.
        If (fs.Position <> offset) Then
            fs.Position = offset
        End If
        fs.Read(b, 0, 1)
        Return b(0)
    End Function

    Public Shared Function ReadUShort(fs As Stream, offset As Integer) As UShort
        Dim b(1) As Byte
        If (fs.Position <> offset) Then
            fs.Position = offset
        End If
        fs.Read(b, 0, 2)
        ' Low byte first: bytes 0x34 then 0x12 give 0x1234.
        Return b(0) Or (CUShort(b(1)) << 8)
    End Function
    Public Shared Function ReadUInt32(fs As Stream, offset As Integer) As UInt32
        Dim b(4) As Byte
        fs.Position = offset
        fs.Read(b, 0, 4)
        ' BitConverter follows the machine's byte order, which is low byte first on the usual
        ' Windows platforms.
        Return BitConverter.ToUInt32(b, 0)
    End Function
    Public Shared Function ReadUInt64(fs As Stream, offset As Integer) As UInt64
        Dim b(8) As Byte
        fs.Position = offset
        fs.Read(b, 0, 8)
        Return BitConverter.ToUInt64(b, 0)
    End Function
    Public Shared Function ReadInt32(fs As Stream, offset As Integer) As Integer
        Dim b(3) As Byte
        If (fs.Position <> offset) Then
            fs.Position = offset
        End If
        fs.Read(b, 0, 4)
        ' Assembled low byte first, so bytes 0x10 0x27 0x00 0x00 give 0x2710, which is 10000.
        Return b(0) Or (CInt(b(1)) << 8) Or (CInt(b(2)) << 2 * 8) Or (CInt(b(3)) << 3 * 8)
    End Function
    Public Shared Function ReadDouble(fs As Stream, offset As Integer) As Double
        Dim b(7) As Byte
        If (fs.Position <> offset) Then
            fs.Position = offset
        End If
        fs.Read(b, 0, 8)
        Return BitConverter.ToDouble(b, 0)
    End Function
    Public Shared Function ReadString(fs As Stream, offset As Integer, count As Integer) As String
        Dim b(count - 1) As Byte
        fs.Position = offset
        fs.Read(b, 0, count)
        Return Text.Encoding.ASCII.GetString(b)
    End Function
End Class
