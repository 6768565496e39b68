''' <summary>
''' Typen/Arten für Multimediaflächen.
''' </summary>
Public Enum ViewerType
    ''' <summary>
    ''' NONE is 0, so an unset ViewerType reads as NONE.
    ''' </summary>
    NONE = 0
    Foto = 1
    Foto360 = 2
    PointCloud = 3
End Enum
