' Stand-in for shptools.dll, a native Windows library that is not to be had: the functions
' ThemeDir calls, with the names and signatures of their Declare lines, doing the work with
' NetTopologySuite and NetTopologySuite.IO.Esri.Shapefile.
' FilterField "OID" means the 0-based record number; FilterList is "" for all records, else
' record numbers joined by ",". Every output is a shapefile (.SHP, .SHX, .DBF) with an integer
' field OID: the record number in the original theme, taken from the input's OID field when the
' input is an earlier output. The Integer functions give <0 on failure, 0 when nothing is found
' (no file is written) and otherwise the number of records written.
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.IO.Esri

Module ShpTools
    Private OpenedFiles As New Dictionary(Of Integer, List(Of KeyValuePair(Of Integer, Geometry)))
    Private LastHandle As Integer = 0

    Public Function shtGetGeometryType(ByVal TestFileName As String) As Short
        Try
            Dim tp As ShapeType = Shapefile.GetShapeType(TestFileName)
            If tp.IsPoint Then Return 1
            If tp.IsPolyLine Then Return 2
            If tp.IsPolygon Then Return 3
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Public Function shtOpenShapeFile(ByVal TestFileName As String) As Integer
        Try
            Dim Shapes = ReadShapes(TestFileName, "OID", "")
            LastHandle += 1
            OpenedFiles.Add(LastHandle, Shapes)
            Return LastHandle
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>1 when the record has no geometry or is past the last one, 0 when it has one.</summary>
    Public Function shtIsShapeEmpty(ByVal handle As Integer, ByVal Index As Integer) As Short
        If Not OpenedFiles.ContainsKey(handle) Then Return -1
        Dim Shapes = OpenedFiles(handle)
        If Index < 0 OrElse Index >= Shapes.Count Then Return 1
        Dim g As Geometry = Shapes(Index).Value
        Return If(g Is Nothing OrElse g.IsEmpty, 1S, 0S)
    End Function

    Public Sub shtCloseShapeFile(ByVal handle As Integer)
        OpenedFiles.Remove(handle)
    End Sub

    ''' <summary>Writes each selected polygon that is not valid, with the kind, text and place of its fault.</summary>
    Public Function shtTopologyValidation(ByVal TestFileName As String, ByVal ErrFileName As String, ByVal ErrorTypeAtr As String, ByVal MessageAtr As String, ByVal XAtr As String, ByVal YAtr As String, ByVal FilterField As String, ByVal FilterList As String) As Integer
        Try
            Dim Options As New Shapefiles.Writers.ShapefileWriterOptions(ShapeType.Polygon)
            Options.AddNumericInt32Field("OID")
            Options.AddNumericInt32Field(DbfName(ErrorTypeAtr))
            Options.AddCharacterField(DbfName(MessageAtr), 254)
            Options.AddNumericDoubleField(DbfName(XAtr))
            Options.AddNumericDoubleField(DbfName(YAtr))
            Dim Res As New List(Of Object())
            For Each Shape In NonEmptyShapes(TestFileName, FilterField, FilterList)
                Dim Err = New NetTopologySuite.Operation.Valid.IsValidOp(Shape.Value).ValidationError
                If Err IsNot Nothing Then
                    Dim At As Coordinate = If(Err.Coordinate, Shape.Value.Coordinate)
                    Res.Add({Shape.Value, Shape.Key, CInt(Err.ErrorType), Err.Message, At.X, At.Y})
                End If
            Next
            Return WriteShapes(ErrFileName, Options, Res)
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Writes, for each selected polygon that has parts narrower than twice Buffer, what it loses
    ''' under an inward then outward buffer (mitred, so corners come back); a polygon that
    ''' vanishes is written whole.
    ''' </summary>
    Public Function shtBufferValidation(ByVal TestFileName As String, ByVal ErrFileName As String, ByVal Buffer As Double, ByVal FilterField As String, ByVal FilterList As String) As Integer
        Try
            Dim Options As New Shapefiles.Writers.ShapefileWriterOptions(ShapeType.Polygon)
            Options.AddNumericInt32Field("OID")
            Dim Mitre As New NetTopologySuite.Operation.Buffer.BufferParameters With {
                .JoinStyle = NetTopologySuite.Operation.Buffer.JoinStyle.Mitre, .MitreLimit = 1000}
            Dim Res As New List(Of Object())
            For Each Shape In NonEmptyShapes(TestFileName, FilterField, FilterList)
                Dim g As Geometry = Shape.Value
                Dim Opened As Geometry = g.Buffer(-Buffer, Mitre).Buffer(Buffer, Mitre)
                Dim Lost As Geometry = If(Opened.IsEmpty, g, g.Difference(Opened))
                If Lost.Area > Buffer * Buffer * 0.000001 Then Res.Add({Polygons(Lost), Shape.Key})
            Next
            Return WriteShapes(ErrFileName, Options, Res)
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Writes the overlap of each pair of selected polygons that overlap wider than Buffer, with
    ''' the record numbers of both.
    ''' </summary>
    Public Function shtIntersectPolys(ByVal TestFileName As String, ByVal ErrFileName As String, ByVal Buffer As Double, ByVal IdField As String, ByVal FilterField As String, ByVal FilterList As String) As Integer
        Try
            Dim Options As New Shapefiles.Writers.ShapefileWriterOptions(ShapeType.Polygon)
            Options.AddNumericInt32Field(DbfName(IdField))
            Options.AddNumericInt32Field(DbfName(IdField + "2"))
            Dim Shapes = NonEmptyShapes(TestFileName, FilterField, FilterList)
            Dim Res As New List(Of Object())
            For i = 0 To Shapes.Count - 1
                For j = i + 1 To Shapes.Count - 1
                    If Not Shapes(i).Value.EnvelopeInternal.Intersects(Shapes(j).Value.EnvelopeInternal) Then Continue For
                    Dim Overlap As MultiPolygon = Polygons(Shapes(i).Value.Intersection(Shapes(j).Value))
                    If Not Overlap.Buffer(-Buffer / 2).IsEmpty Then Res.Add({Overlap, Shapes(i).Key, Shapes(j).Key})
                Next
            Next
            Return WriteShapes(ErrFileName, Options, Res)
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Writes the pieces of each selected test object's linework (lines, or polygon outlines)
    ''' that lie farther than Buffer from the selected master linework; pieces shorter than Buffer
    ''' are ignored. Without a master every selected test object is written whole.
    ''' </summary>
    Public Function shtTestBoundaries(ByVal MasterFileName As String, ByVal TestFileName As String, ByVal ErrFileName As String, ByVal Buffer As Double, ByVal MasterFilterField As String, ByVal MasterFilterList As String, ByVal TestFilterField As String, ByVal TestFilterList As String) As Integer
        Try
            Dim Options As New Shapefiles.Writers.ShapefileWriterOptions(ShapeType.PolyLine)
            Options.AddNumericInt32Field("OID")
            Dim Zone As Geometry = Nothing
            If MasterFileName <> "" Then
                Dim MasterLines As New List(Of Geometry)
                For Each Shape In NonEmptyShapes(MasterFileName, MasterFilterField, MasterFilterList)
                    MasterLines.Add(Lines(Shape.Value))
                Next
                Zone = NetTopologySuite.Operation.Union.UnaryUnionOp.Union(MasterLines).Buffer(Buffer)
            End If
            Dim Res As New List(Of Object())
            For Each Shape In NonEmptyShapes(TestFileName, TestFilterField, TestFilterList)
                Dim Uncovered As Geometry = Lines(Shape.Value)
                If Zone IsNot Nothing Then
                    Dim Pieces = Lines(Uncovered.Difference(Zone)).Geometries.Where(Function(p) p.Length >= Buffer)
                    Uncovered = Shape.Value.Factory.CreateMultiLineString(Pieces.Cast(Of LineString).ToArray)
                End If
                If Not Uncovered.IsEmpty Then Res.Add({Uncovered, Shape.Key})
            Next
            Return WriteShapes(ErrFileName, Options, Res)
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>The selected records, each as its OID and its geometry (Nothing for a null shape).</summary>
    Private Function ReadShapes(ByVal FileName As String, ByVal FilterField As String, ByVal FilterList As String) As List(Of KeyValuePair(Of Integer, Geometry))
        Dim Selected As New HashSet(Of Integer)
        For Each s In FilterList.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            Selected.Add(CInt(s))
        Next
        Dim Res As New List(Of KeyValuePair(Of Integer, Geometry))
        Dim ReadOptions As New Shapefiles.Readers.ShapefileReaderOptions With {
            .GeometryBuilderMode = Shapefiles.Readers.GeometryBuilderMode.IgnoreInvalidShapes}
        Using Shp As IO.Stream = IO.File.OpenRead(Sidecar(FileName, ".SHP")), Dbf As IO.Stream = IO.File.OpenRead(Sidecar(FileName, ".DBF")),
              Reader = Shapefile.OpenRead(Shp, Dbf, ReadOptions)
            Dim HasOID As Boolean = False
            For i = 0 To Reader.Fields.Count - 1
                HasOID = HasOID OrElse Reader.Fields(i).Name.ToUpper = "OID"
            Next
            Dim Deleted As Boolean
            Dim RecNmb As Integer = 0
            While Reader.Read(Deleted)
                If Selected.Count = 0 OrElse Selected.Contains(RecNmb) Then
                    Dim OID As Integer = If(HasOID, CInt(Reader.Fields("OID").Value), RecNmb)
                    Res.Add(New KeyValuePair(Of Integer, Geometry)(OID, If(Deleted, Nothing, Reader.Geometry)))
                End If
                RecNmb += 1
            End While
        End Using
        Return Res
    End Function

    Private Function NonEmptyShapes(ByVal FileName As String, ByVal FilterField As String, ByVal FilterList As String) As List(Of KeyValuePair(Of Integer, Geometry))
        Return ReadShapes(FileName, FilterField, FilterList).FindAll(Function(s) s.Value IsNot Nothing AndAlso Not s.Value.IsEmpty)
    End Function

    ''' <summary>Each record is its geometry followed by the values of the fields in order.</summary>
    Private Function WriteShapes(ByVal FileName As String, ByVal Options As Shapefiles.Writers.ShapefileWriterOptions, ByVal Records As List(Of Object())) As Integer
        If Records.Count = 0 Then Return 0
        Using Shp As IO.Stream = IO.File.Create(FileName), Shx As IO.Stream = IO.File.Create(IO.Path.ChangeExtension(FileName, ".SHX")),
              Dbf As IO.Stream = IO.File.Create(IO.Path.ChangeExtension(FileName, ".DBF")),
              Writer = Shapefile.OpenWrite(Shp, Shx, Dbf, Nothing, Options)
            For Each Rec In Records
                Writer.Geometry = Rec(0)
                For k = 1 To Rec.Length - 1
                    Writer.Fields(k - 1).Value = Rec(k)
                Next
                Writer.Write()
            Next
        End Using
        Return Records.Count
    End Function

    Private Function Sidecar(ByVal FileName As String, ByVal Ext As String) As String
        Dim Upper As String = IO.Path.ChangeExtension(FileName, Ext)
        If IO.File.Exists(Upper) Then Return Upper
        Return IO.Path.ChangeExtension(FileName, Ext.ToLower)
    End Function

    Private Function DbfName(ByVal Name As String) As String
        Return If(Name.Length > 10, Name.Substring(0, 10), Name)
    End Function

    Private Function Polygons(ByVal g As Geometry) As MultiPolygon
        Return g.Factory.CreateMultiPolygon(NetTopologySuite.Geometries.Utilities.PolygonExtracter.GetPolygons(g).Cast(Of Polygon).ToArray)
    End Function

    ''' <summary>Lines as they are, polygons as their outlines with holes.</summary>
    Private Function Lines(ByVal g As Geometry) As MultiLineString
        If g.Dimension = Dimension.Surface Then g = g.Boundary
        Return g.Factory.CreateMultiLineString(NetTopologySuite.Geometries.Utilities.LineStringExtracter.GetLines(g).Cast(Of LineString).ToArray)
    End Function
End Module
