Imports NetTopologySuite.IO.Esri.Dbf.Fields

''' <summary>
''' Gives theme Geo three numeric attributes with a maximum each, writes two rows that break two of
''' those limits, and runs the check with rigorous type checking. Only MARK and VAL are expected to
''' be reported as invalid.
''' </summary>
Public Class RulesTests
    ''' <summary>A numeric attribute of the theme with one default condition: values up to Max.</summary>
    Private Function NumAttr(Tag As String, Name As String, MaxType As String, Max As String) As XElement
        ' The element name comes from Tag through <<%= Tag %>>, closed by </>, and Tag is repeated
        ' as the type. The single numCondition with id 0 allows values up to Max.
        Return <<%= Tag %>><name><%= Name %></name><multiField>false</multiField><type><%= Tag %></type><role>ordinary</role>
                   <conditions><numCondition><id>0</id><fieldObligate>OptionalField</fieldObligate><parameter><numberRestriction>
                       <maxValueType><%= MaxType %></maxValueType><maxValue><%= Max %></maxValue>
                   </numberRestriction></parameter></numCondition></conditions></>
    End Function

    <Fact>
    Sub NumericAttributesAreTypeCheckedAndHeldToTheirLimits()
        Dim Root As String = NewFolder()
        Dim ModelPath As String = WriteModel(Root, {ThemeXml(1, "Geo", "Area", Nothing,
            {NumAttr("MarkerField", "MARK", "int", "5"), NumAttr("DblField", "VAL", "dbl", "2.5"), NumAttr("IntField", "CNT", "int", "9")})})
        WriteShapes(PackPath(ModelPath), "Geo", 1, "POLYGON((0 0, 100 0, 100 100, 0 100, 0 0))", "POLYGON((0 200, 100 200, 100 300, 0 300, 0 200))")
        ' This overwrites the Geo.DBF that WriteShapes just made, one row per polygon. Row 0 has
        ' MARK 7, over 5, and row 1 has VAL 3.0, over 2.5. CNT 3 and 4 stay under 9, and every
        ' other value is within its limit, so one InvalidValue is due for MARK and one for VAL.
        WriteDbf(Path.Combine(PackPath(ModelPath), "Geo.DBF"),
                 {New DbfNumericInt32Field("L_CODE", 2), New DbfNumericInt32Field("MARK", 2), New DbfNumericDoubleField("VAL", 8, 2), New DbfNumericInt32Field("CNT", 2)},
                 {New Object() {1, 7, 2.0, 3}, New Object() {1, 3, 3.0, 4}})

        ' Numbers in the rules are read alike whatever the culture.
        Dim Culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Dim Par As BackGroundParameter
        Try
            Par = RunCheck(Root, ModelPath, False, True)
        Finally
            ' Restored in Finally so that a failing check does not leave the thread in the
            ' invariant culture for later tests.
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try

        ' Only errors starting with Invalid are compared, so other reports about this model do not
        ' matter here.
        Assert.Equal({"InvalidValue MARK", "InvalidValue VAL"}, AllErrors(Par).Where(Function(e) e.StartsWith("Invalid")))
    End Sub
End Class

''' <summary>
''' Checks parts of the program outside a full run: a WKT with AXIS entries, a binary write and read
''' back, and the test of an empty ModelDef.
''' </summary>
Public Class StructureTests
    <Fact>
    Sub ProjectionWithAxesIsRead()
        Dim Wkt As New GeoWKT("GEOGCS[""GCS_Pulkovo_1942"",DATUM[""D_Pulkovo_1942"",SPHEROID[""Krasovsky_1940"",6378245.0,298.3]]," +
                              "PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433],AXIS[""Lat"", NORTH],AXIS[""Long"",EAST]]")
        Assert.False(Wkt.wktWithErrors)
        ' Twin_axes2 holds the second AXIS entry, EAST.
        Assert.Equal("EAST", DirectCast(Wkt.ResPar, GEOGCS).Twin_axes2.Spec)
    End Sub

    <Fact>
    Sub BinaryFormReadsBackEveryAttributeKindAndSkipsUnlistedGroups()
        Dim Listed As New BcodeGroup(Nothing, 1, "Listed")
        Dim Stream As New MemoryStream
        Dim F As New PutGet(Stream)
        ' Only Listed is passed as the list of known groups, both when writing and when reading.
        ' The object read back holds only that group, so the unlisted one is left out.
        EBZel.fPut(F, New EBZel(100, EBZel.GeometryType.Area, 1, New List(Of BcodeGroup) From {New BcodeGroup(Nothing, 2, "Unlisted"), Listed}), {Listed}.ToList)
        ModelAttrDef.fPut(F, New ModelLegTextFieldDef())
        ModelAttrDef.fPut(F, New ModelAttrIdObjFieldDef("OBJ"))
        ' Reads start from the beginning and must follow the order of the writes: the EBZel, then
        ' the two attribute definitions.
        Stream.Position = 0
        Assert.Equal({Listed}, EBZel.fGet(F, {Listed}.ToList).BcodeGroups)
        Assert.IsType(Of ModelLegTextFieldDef)(ModelAttrDef.fGet(F))
        Assert.Equal("OBJ", Assert.IsType(Of ModelAttrIdObjFieldDef)(ModelAttrDef.fGet(F)).Name)
    End Sub

    <Fact>
    Sub ModelWithoutEbzPassesItsTest()
        Assert.True(New ModelDef().Test())
    End Sub
End Class
