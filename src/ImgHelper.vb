Imports System.Drawing.Imaging
Imports System.Runtime.Serialization
Imports System.Text

Public Class ImgHelper

    ''' <summary>
    ''' Die GetImageDate Methode die ein wenig an die .NET GetPropertyItemValue
    ''' Methode erinnern soll, ermöglicht es die Eigenschaft 306 des Bildes
    ''' abzurufen. Wird diese Eigenschaft nicht gefunden, so wird kein Wert
    ''' zurückgegeben, ansonsten wird das Datum geliefert.
    ''' </summary>
    Public Shared Function GetImageDate(ByVal Image As Image) As DateTime?
        ' Tag 306 (&H132) is the one SetImageDate writes. A missing tag, a non-Bitmap image or a
        ' read error all come back as an empty string, so Nothing is returned.
        Dim ImageDate = GetImagePropertyItemValue(Image, 306)
        GetImageDate = Nothing
        If Not ImageDate = String.Empty Then
            ' The fixed offsets expect "yyyy?MM?dd?HH?mm?ss" and skip the separator characters, so
            ' both ":" and the "." form from SetImageDate parse. A string shorter than 19
            ' characters makes Substring throw here.
            GetImageDate = New DateTime(CInt(ImageDate.Substring(0, 4)), CInt(ImageDate.Substring(5, 2)),
                                        CInt(ImageDate.Substring(8, 2)), CInt(ImageDate.Substring(11, 2)),
                                        CInt(ImageDate.Substring(14, 2)), CInt(ImageDate.Substring(17, 2)))
        End If
    End Function

    ''' <summary>
    ''' Die Funktion "GetImagePropertyItemValue" greift auf die
    ''' "Image.GetPropertyItem(id)" Methode zu, ermöglicht eine
    ''' Datenzuweisung, die .NET seltsamer Weise nicht konvertiert.
    ''' </summary>
    Public Shared Function GetImagePropertyItemValue(ByVal Image As Image, ByVal PropertyID As Integer) As String
        Try
            If TypeOf Image Is Bitmap Then
                If DirectCast(Image, Bitmap).PropertyIdList.Contains(PropertyID) Then
                    Return New ASCIIEncoding().GetString(Image.GetPropertyItem(PropertyID).Value)
                End If
            End If
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

    Public Shared Sub SetImageDate(ByVal image As Bitmap, ByVal dateVal As DateTime)
        ' PropertyItem has no public constructor, so an instance is created without running one.
        Dim photoDateTime As PropertyItem = FormatterServices.GetUninitializedObject(GetType(PropertyItem))
        photoDateTime.Id = &H132 '132 = Aufnahmezeitpunkt, 36867 = Aufnahme Datum
        photoDateTime.Type = 2 ' ASCII
        ' This gives 19 characters at exactly the offsets GetImageDate reads back.
        photoDateTime.Value = New ASCIIEncoding().GetBytes(dateVal.ToString("yyyy.MM.dd HH:mm:ss"))
        photoDateTime.Len = photoDateTime.Value.Length
        image.SetPropertyItem(photoDateTime)
    End Sub

    ''' <summary>
    ''' Die CopyPropertyItem Methode kopiert alle Property Items von einer
    ''' Kopie in ein neues Bild.
    ''' </summary>
    Public Shared Sub CopyPropertyItem(ByVal Original As Image, ByVal Copy As Image)
        For Each item As PropertyItem In Original.PropertyItems
            Copy.SetPropertyItem(item)
        Next
    End Sub

    Public Shared Function GetResizedImage(ByVal FileName As String, ByVal LargerSide As Integer) As Image
        Dim Original = Image.FromFile(FileName)
        'Wenn das Bild nicht aus dem TORTERIOEngine stammt, und bereits als Bild mit kleinerer 
        'Auflösung (Thumbnail) vorliegt.
        If Not (FileName.Contains("ISHTHUMB")) Then
            ' Names that contain ISHTHUMB are returned unscaled. TrySaveImage puts that marker in
            ' every thumbnail name, so a thumbnail is never scaled again.
            Dim New_file = ResizeImage(LargerSide, Original)
            ' The resized Bitmap carries no metadata, so the original's items, including the
            ' capture date, are copied over before saving.
            CopyPropertyItem(Original, New_file)
            TrySaveImage(FileName, New_file, Original.RawFormat)
            Original.Dispose()
            Original = New_file
        End If
        Return Original
    End Function
    Public Shared Sub TrySaveImage(OriginalPath As String, Image As Image, Format As ImageFormat)
        Try
            Dim directoryName As String = System.IO.Path.GetDirectoryName(OriginalPath)
            Dim fileName As String = System.IO.Path.GetFileNameWithoutExtension(OriginalPath)
            Dim extension As String = System.IO.Path.GetExtension(OriginalPath)
            ' For example, photo.jpg scaled to 800x600 is saved beside it as
            ' photo.ISHTHUMB_800_600.jpg. Save errors are swallowed, and the caller still gets the
            ' scaled image.
            Image.Save(System.IO.Path.Combine(directoryName, String.Concat(fileName, ".ISHTHUMB_", Image.Width, "_", Image.Height, extension)), Format)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Die ResizeImage Methode ermöglicht es ein Bild in der Auflösung
    ''' auf die längste Seite zu skalieren. Das zurückgegebene Bild
    ''' enthält keine metatechnischen Informationen mehr.
    ''' </summary>
    Public Shared Function ResizeImage(ByVal LargerSide As Double, ByVal Original As Image) As Image
        Dim ratio As Double
        ' The longer side becomes LargerSide and the other side keeps the aspect ratio. 4000x3000
        ' with LargerSide 1000 gives ratio 4 and 1000x750. A LargerSide above the longer side
        ' enlarges the image.
        If (Original.Width >= Original.Height) Then
            ratio = Original.Width / LargerSide
        Else
            ratio = Original.Height / LargerSide
        End If
        Return New Bitmap(Original, CInt(Original.Width / ratio), CInt(Original.Height / ratio))
    End Function

End Class
