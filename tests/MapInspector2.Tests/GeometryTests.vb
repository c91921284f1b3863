Imports NetTopologySuite.IO.Esri

''' <summary>
''' Runs the check with geometry tests on four themes, each drawn to break one rule. It then reads
''' the error shapefiles the check writes and compares their OIDs with the records that break the
''' rules.
''' </summary>
Public Class GeometryTests
    ''' <summary>The records of Name.SHP with its .DBF, each as its OID.</summary>
    Private Function ShapeOIDs(Folder As String, Name As String) As List(Of Integer)
        Dim Base As String = Path.Combine(Folder, Name)
        Using Shp As Stream = File.OpenRead(Base + ".SHP"), Dbf As Stream = File.OpenRead(Base + ".DBF"), Reader = Shapefile.OpenRead(Shp, Dbf, New Shapefiles.Readers.ShapefileReaderOptions With {.GeometryBuilderMode = Shapefiles.Readers.GeometryBuilderMode.IgnoreInvalidShapes})
            Assert.True(File.Exists(Base + ".SHX"))
            ' ToList reads every record before Using closes the streams; a lazy query returned
            ' from here would read from closed streams.
            Return Reader.Select(Function(f) CInt(f.Attributes("OID"))).ToList
        End Using
    End Function

    <Fact>
    Sub GeometryCheckWritesErrorShapes()
        Dim Root As String = NewFolder()
        ' Faults is linked to theme 3, Area. Its second line, at x 50 from y 20 to 80, runs inside
        ' the Area square rather than along its edge, and is the one reported.
        Dim Border = <borders><themeObjLink><linkedObjects><linkedObject>
                         <themeRef><topoFlag>false</topoFlag><packageId>1</packageId><themeId>3</themeId></themeRef>
                     </linkedObject></linkedObjects></themeObjLink></borders>
        Dim ModelPath As String = WriteModel(Root, {ThemeXml(1, "Topo", "Coverage"), ThemeXml(2, "Cover", "Coverage"), ThemeXml(3, "Area", "Area"), ThemeXml(4, "Faults", "Line", Border)})
        Dim Pack As String = PackPath(ModelPath)
        ' The edge from (50 100) down to (50 -20) crosses the first edge at (50 0), so this single
        ' outline crosses itself; it is record 0.
        WriteShapes(Pack, "Topo", 1, "POLYGON((0 0, 100 0, 100 100, 50 100, 50 -20, 0 -20, 0 0))")
        ' Records 1 and 2 overlap in the strip from x 150 to 200; record 0 touches neither.
        WriteShapes(Pack, "Cover", 1, "POLYGON((0 0, 60 0, 60 100, 0 100, 0 0))", "POLYGON((100 0, 200 0, 200 100, 100 100, 100 0))", "POLYGON((150 0, 300 0, 300 100, 150 100, 150 0))")
        ' Record 1 is a strip only 0.5 high, the one the buffer check is expected to report.
        WriteShapes(Pack, "Area", 1, "POLYGON((0 0, 100 0, 100 100, 0 100, 0 0))", "POLYGON((0 200, 100 200, 100 200.5, 0 200.5, 0 200))")
        WriteShapes(Pack, "Faults", 2, "LINESTRING(0 0, 100 0)", "LINESTRING(50 20, 50 80)")

        Dim Par = RunCheck(Root, ModelPath, True)

        Dim ResPack As String = Path.Combine(Par.ResComplectPath, "N37", "Geol", "Pack")
        Dim Errors = AllErrors(Par)
        Assert.Equal({"ErrGeometry ", "IntersectPolys ", "NotBufferValidGeometry ", "Polygon2BorderNotFind "}, Errors.Where(Function(e) Not e.StartsWith("GeomResInfo")))
        ' The program joins paths with \, which Path.GetFileName does not split on outside
        ' Windows, so it is swapped for / first.
        Assert.Equal({"Topo_err1.SHP", "Cover_err3.SHP", "Area_err2.SHP", "Faults_err4_1.SHP"}, Errors.Where(Function(e) e.StartsWith("GeomResInfo")).Select(Function(e) Path.GetFileName(e.Replace("\", "/"))))
        Assert.Equal({0}, ShapeOIDs(ResPack, "Topo_err1"))
        Assert.Equal({1}, ShapeOIDs(ResPack, "Cover_err3"))
        Assert.Equal({1}, ShapeOIDs(ResPack, "Area_err2"))
        Assert.Equal({1}, ShapeOIDs(ResPack, "Faults_err4_1"))
    End Sub
End Class
