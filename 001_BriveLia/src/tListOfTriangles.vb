''' <summary>
''' A list of triangles (declared by processPolygons, not yet used).
''' </summary>
Public Class tListOfTriangles
    Inherits List(Of clsTriangle)
End Class
