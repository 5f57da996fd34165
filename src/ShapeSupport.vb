''' <summary>
''' The shapefile type codes that ShapeFile handles.
''' </summary>
Public Module ShapeSupport

    Public Enum ShapeType
        Point = 1
        PolyLine = 3
        Polygon = 5
        PointZ = 11
        PolyLineZ = 13
        PolygonZ = 15
        PointM = 21
        PolyLineM = 23
        PolygonM = 25
    End Enum

    Public Function ShapeIntType(ByVal TypVal As Integer) As ShapeType
        Return CType(TypVal, ShapeType)
    End Function

End Module
