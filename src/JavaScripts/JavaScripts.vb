' Holds JavaScript call templates, grouped by viewer, whose numbered composite-format placeholders
' are filled to build script text. Each placeholder is spliced in as raw script, so numbers appear
' as literals. Any text argument must carry its own quotes to become a script string.
Namespace JavaScripts
''' <summary>
''' Every template here calls a method on the page object PoViewerInterface. Templates with no
''' placeholder, such as removeAllRooms, are already complete statements.
''' </summary>
Public Class PointCloud
    Public Const setHorizontalSchnitt As String = "PoViewerInterface.setHorizontalSchnitt({0},{1},{2});"
    Public Const setHorizontalSchnittbox As String = "PoViewerInterface.setHorizontalSchnittbox({0},{1});"
    ''' <summary>
    ''' Takes seven values, which are inserted strictly in the order of the format arguments.
    ''' </summary>
    Public Const setSchnittbox As String = "PoViewerInterface.setSchnittbox({0},{1},{2},{3},{4},{5},{6});"
    Public Const setRoomsVisible As String = "PoViewerInterface.setRoomsVisible({0});"
    Public Const loadRoom As String = "PoViewerInterface.loadRoom({0},{1},{2},{3},{4});"
    Public Const removeAllRooms As String = "PoViewerInterface.removeAllRooms();"
    Public Const addAnnotations As String = "PoViewerInterface.addAnnotations({0});"
    Public Const removeAllAnnotations As String = "PoViewerInterface.removeAllAnnotations();"
    Public Const addObjektAnnotations As String = "PoViewerInterface.addObjektAnnotations({0});"
    Public Const removeObjektAnnotations As String = "PoViewerInterface.removeObjektAnnotations();"
    Public Const setQuality As String = "PoViewerInterface.setQuality({0});"
    Public Const startDistanceMeasurement As String = "PoViewerInterface.startDistanceMeasurement();"
    Public Const deleteMeasurements As String = "PoViewerInterface.deleteMeasurements();"
    Public Const setViewAngles As String = "PoViewerInterface.setViewAngles({0},{1});" 'Heading, Pitch
    ''' <summary>
    ''' Example: formatting with 2, 255, 0, 0, 0.5 gives
    ''' PoViewerInterface.setGeometryColor(2,255,0,0,0.5);. Formatting the alpha under a culture
    ''' with a comma decimal separator would split it into two script arguments.
    ''' </summary>
    Public Const setGeometryColor As String = "PoViewerInterface.setGeometryColor({0},{1},{2},{3},{4});" 'PO Geometry Type #,R,G,B,Alpha
    Public Const loadPointCloud As String = "PoViewerInterface.loadPointCloud({0});"
    Public Const unloadPointCloud As String = "PoViewerInterface.unloadPointCloud({0});"
    Public Const loadGeometry As String = "PoViewerInterface.loadGeometry({0});"
    Public Const unloadGeometry As String = "PoViewerInterface.unloadGeometry({0});"
    Public Const setViewPosition As String = "PoViewerInterface.setViewPosition({0},{1},{2});"
    Public Const startObjectPlacement As String = "PoViewerInterface.startObjectPlacement({0});" 'ModelAlias
    Public Const placeObjectAt As String = "PoViewerInterface.placeObjectAt({0},{1},{2},{3},{4});" 'ModelAlias, X, Y, Z, Rotation rad
    Public Const stopObjectPlacement As String = "PoViewerInterface.stopObjectPlacement();"
    Public Const updateGeometryZ As String = "PoViewerInterface.updateGeometryZ({0},{1});" 'Objekt ID, Z to add to Geometry
    Public Const removeGeometry As String = "PoViewerInterface.removeGeometry({0});" 'Objekt ID
    Public Const removeObjects As String = "PoViewerInterface.removeObjects();" 'Geometry types
End Class
''' <summary>
''' Unlike PointCloud, these templates call global page functions without an object prefix.
''' </summary>
Public Class Pannellum360
    Public Const setViewAngles As String = "setViewAngles({0},{1});" 'Heading, Pitch
    Public Const openFoto As String = "openFoto({0},{1},{2});" 'Foto.ID, Heading, Pitch
    Public Const addHotspot As String = "addHotspot({0},{1},{2},{3},{4},{5},{6});" 'Title, Heading, Pitch, PlanTitle, Plan.ID, px-Heading, Picture.ID
    Public Const removeHotspots As String = "removeHotspots();"
    Public Const addElementStyles As String = "addElementStyles({0},{1});" 'LO.ID, Color.ID

End Class
''' <summary>
''' Templates for a drawing page: exportSVG takes no arguments, and each brush setter takes exactly
''' one value.
''' </summary>
Public Class PictureMarker
    Public Const exportSVG As String = "exportSVG();"
    Public Const setBrushColor As String = "setBrushColor({0});"
    Public Const setBrushWidth As String = "setBrushWidth({0});"
End Class
End Namespace
