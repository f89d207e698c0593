' STAND-IN: not the CVX extractor. It reads a .bgl file in the layout the shp2vec stand-in writes
' (see Shp2Vec.vb) and writes its polygons as XML into the output folder, in a file named after the
' .bgl: a VectorType named "AirportBounds" holding one Vector per polygon with its TextureGuid, and
' the polygon's points four levels below the Vector (Vector/Shape/Ring/Points/Point) with Latitude,
' Longitude and Altitude, the first point repeated at the end.
'   CvxExtractor.exe -i <bgl> -t XML -o <folder> [-f FLX]

Imports System.Globalization
Imports System.IO
Imports System.Xml

Module CvxExtractor

    Function Main(args As String()) As Integer
        Dim sIn As String = "", sOut As String = ""
        For i As Integer = 0 To args.Length - 2
            If args(i) = "-i" Then sIn = args(i + 1)
            If args(i) = "-o" Then sOut = args(i + 1)
        Next
        If sIn = "" Or sOut = "" Then
            Console.Error.WriteLine("Usage: CvxExtractor -i <bgl> -t XML -o <folder> [-f FLX]")
            Return 1
        End If

        Dim doc As New XmlDocument
        Dim xRoot As XmlElement = doc.AppendChild(doc.CreateElement("CvxExtract"))
        Dim xType As XmlElement = xRoot.AppendChild(doc.CreateElement("VectorType"))
        xType.SetAttribute("name", "AirportBounds")
        Using r As New BinaryReader(File.OpenRead(sIn))
            If Not r.ReadBytes(4).SequenceEqual(New Byte() {1, 2, &H92, &H19}) Then
                Console.Error.WriteLine(sIn & " is not a CVX file")
                Return 2
            End If
            For iPoly As Integer = 1 To r.ReadInt32
                Dim xVector As XmlElement = xType.AppendChild(doc.CreateElement("Vector"))
                xVector.SetAttribute("TextureGuid", New Guid(r.ReadBytes(16)).ToString("B").ToUpperInvariant)
                Dim xPoints As XmlNode = xVector.AppendChild(doc.CreateElement("Shape")).AppendChild(doc.CreateElement("Ring")).AppendChild(doc.CreateElement("Points"))
                Dim nPoints As Integer = r.ReadInt32
                For iPoint As Integer = 1 To nPoints
                    Dim xPoint As XmlElement = xPoints.AppendChild(doc.CreateElement("Point"))
                    xPoint.SetAttribute("Latitude", r.ReadDouble.ToString("R", CultureInfo.InvariantCulture))
                    xPoint.SetAttribute("Longitude", r.ReadDouble.ToString("R", CultureInfo.InvariantCulture))
                    xPoint.SetAttribute("Altitude", r.ReadDouble.ToString("R", CultureInfo.InvariantCulture))
                Next
                If nPoints > 0 Then xPoints.AppendChild(xPoints.FirstChild.CloneNode(True))
            Next
        End Using
        Directory.CreateDirectory(sOut)
        doc.Save(Path.Combine(sOut, Path.GetFileNameWithoutExtension(sIn) & ".xml"))
        Return 0
    End Function

End Module
