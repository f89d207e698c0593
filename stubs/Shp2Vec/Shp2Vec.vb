' STAND-IN: not the SDK's shp2vec. It reads the polygon shapefiles in a folder, each shape's points
' as (longitude, latitude, altitude in metres) and its "Guid" attribute as the terrain type (a ring
' of no area, such as a triangle of three points in line, covers nothing and is left out), and
' writes them into that folder as CVX<name>.bgl, in this layout (little-endian):
'   4 bytes     01 02 92 19 (the start of an FSX .bgl file)
'   Int32       number of polygons; then for each polygon:
'   16 bytes    terrain Guid (Guid.ToByteArray)
'   Int32       number of points n, the closing point not repeated
'   n x 3 Double  latitude, longitude, altitude (m)
' The CvxExtractor stand-in reads this layout back.
'   shp2vec.exe <folder> <name>

Imports System.IO
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.IO.Esri

Module Shp2Vec

    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("Usage: shp2vec <folder> <name>")
            Return 1
        End If
        Dim listPolys As New List(Of Tuple(Of Guid, Coordinate()))
        For Each sFile As String In Directory.GetFiles(args(0), "*.shp")
            For Each feature In Shapefile.ReadAllFeatures(sFile, New Shapefiles.Readers.ShapefileReaderOptions With {.GeometryBuilderMode = Shapefiles.Readers.GeometryBuilderMode.QuickFixInvalidShapes})
                Dim guidTerrain As Guid = Guid.Parse(CStr(feature.Attributes("Guid")))
                For i As Integer = 0 To feature.Geometry.NumGeometries - 1
                    Dim ring As Coordinate() = CType(feature.Geometry.GetGeometryN(i), Polygon).ExteriorRing.Coordinates
                    listPolys.Add(Tuple.Create(guidTerrain, ring.Take(ring.Length - 1).ToArray))
                Next
            Next
        Next
        Using w As New BinaryWriter(File.Create(Path.Combine(args(0), "CVX" & args(1) & ".bgl")))
            w.Write(New Byte() {1, 2, &H92, &H19})
            w.Write(listPolys.Count)
            For Each poly In listPolys
                w.Write(poly.Item1.ToByteArray)
                w.Write(poly.Item2.Length)
                For Each c As Coordinate In poly.Item2
                    w.Write(c.Y)
                    w.Write(c.X)
                    w.Write(If(Double.IsNaN(c.Z), 0.0, c.Z))
                Next
            Next
        End Using
        Console.WriteLine(listPolys.Count & " polygons written")
        Return 0
    End Function

End Module
