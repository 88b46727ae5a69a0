''' <summary>
''' The shape type codes of the shapefile format.
''' </summary>
Public Enum eShapeType
    shpNull = 0
    shpPoint = 1
    shpPolyLine = 3
    shpPolygon = 5
    shpMultiPoint = 8
    shpPointZ = 11
    shpPolyLineZ = 13
    shpPolygonZ = 15
    shpMultiPointZ = 18
    shpPointM = 21
    shpPolyLineM = 23
    shpPolygonM = 25
    shpMultiPointM = 28
    shpMultiPatch = 31
End Enum

Public Enum eDirection
    Clockwise
    ANTICLOCKWISE
End Enum

Public Enum eReadMode
    NormalRead = 0
    FastRead
End Enum

''' <summary>
''' The dBase language driver byte, header byte 29.
''' </summary>
Public Enum eLanguage As Byte
    NoLanguage = 0
End Enum

Public Delegate Sub ShapePackedEventHandler()
