Imports NetTopologySuite.Geometries
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf
Imports NetTopologySuite.IO.Esri.Dbf.Fields

' Windows Forms under Mono takes one form at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Writes small models and their rules into a temp folder and runs a check as Form1 runs it.
''' The model: component Geol (legend leg_Geol.dbf, one sub component in its own folder, not
''' geo-referenced, in mm) with package Pack holding the given themes. Lcode 1 is an area class,
''' 2 a line class.
''' </summary>
Module TestModel
    ''' <summary>
    ''' Builds throwaway models on disk for the tests and runs the program's check on them.
    ''' WriteModel must come first, because it saves the rules and creates the folders and the
    ''' legend table. WriteShapes and WriteDbf then fill the package folder that PackPath names, and
    ''' a WriteDbf on a theme's .DBF replaces the one-column table WriteShapes wrote. RunCheck
    ''' drives Form1.DoTest synchronously, and AllErrors flattens the error lists of every level of
    ''' the result. Win1251 is the code page of every table written here unless another is given.
    ''' </summary>
    Friend ReadOnly Win1251 As Text.Encoding = Text.Encoding.GetEncoding(1251)

    Function NewFolder() As String
        ' Each call makes its own folder under the temp path, named by a GUID without hyphens, so
        ' tests never share files; nothing here deletes the folder.
        Dim d As String = Path.Combine(Path.GetTempPath, "mi2test", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    Sub WriteDbf(FileName As String, Fields As DbfField(), Rows As Object()(), Optional Enc As Text.Encoding = Nothing)
        ' Using disposes the writer before the stream it writes to. Without Enc, the text is
        ' encoded in code page 1251.
        Using s As Stream = File.Create(FileName), w As New DbfWriter(s, Fields, If(Enc, Win1251))
            For Each r In Rows
                For k = 0 To r.Length - 1
                    ' Values go to fields by position, so each row must list them in the order of
                    ' Fields.
                    w.Fields(k).Value = r(k)
                Next
                w.Write()
            Next
        End Using
    End Sub

    ''' <summary>Writes Name.SHP, .SHX and .DBF (one integer field L_CODE) from WKT shapes.</summary>
    Sub WriteShapes(Folder As String, Name As String, LCode As Integer, ParamArray Wkt As String())
        Dim Reader As New NetTopologySuite.IO.WKTReader
        Dim Shapes = Wkt.Select(Function(w) Reader.Read(w)).ToList
        ' The first shape decides the shape type for the whole file, so the WKT given must be all
        ' polygons or all lines. A mix fails at the CType below, and an empty list fails here.
        Dim Polygonal As Boolean = TypeOf Shapes(0) Is Polygon
        Dim Options As New Shapefiles.Writers.ShapefileWriterOptions(If(Polygonal, ShapeType.Polygon, ShapeType.PolyLine), New DbfNumericInt32Field("L_CODE"))
        Dim Base As String = Path.Combine(Folder, Name)
        ' Extensions are upper case, which is how ShapeOIDs opens them.
        Using Shp As Stream = File.Create(Base + ".SHP"), Shx As Stream = File.Create(Base + ".SHX"), Dbf As Stream = File.Create(Base + ".DBF"),
              w = Shapefile.OpenWrite(Shp, Shx, Dbf, Nothing, Options)
            For Each g In Shapes
                If Polygonal Then
                    w.Geometry = g.Factory.CreateMultiPolygon({CType(g, Polygon)})
                Else
                    w.Geometry = g.Factory.CreateMultiLineString({CType(g, LineString)})
                End If
                ' Every record gets the same L_CODE, so a whole theme falls in one legend class.
                w.Fields(0).Value = LCode
                w.Write()
            Next
        End Using
    End Sub

    Function ThemeXml(Id As Integer, BaseName As String, GeomType As String, Optional Borders As XElement = Nothing, Optional Attributes As XElement() = Nothing) As XElement
        ' Borders and Attributes left as Nothing add no elements to the theme. Every theme has the
        ' classifying L_CODE field first.
        Return <theme><id><%= Id %></id><mandatoryFlag>true</mandatoryFlag><baseName><%= BaseName %></baseName>
                   <geometryType><%= GeomType %></geometryType><role>GeoObjects</role><serviceObjectsFlag>false</serviceObjectsFlag>
                   <attributes><LcodeRefField><name>L_CODE</name><multiField>false</multiField><type>LcodeRefField</type><role>classifying</role></LcodeRefField>
                       <%= Attributes %></attributes>
                   <%= Borders %></theme>
    End Function

    ''' <summary>Writes the rules and the model folders; returns the model path.</summary>
    Function WriteModel(Root As String, Themes As XElement(), Optional ExtraComponents As XElement() = Nothing) As String
        ' The two bcodes match the legend rows written below: L_code 1 maps to B_code 100, an area
        ' code of class 1, and L_code 2 maps to 200, a line code of class 2.
        Dim Rules = <model><comment>Тестовая модель</comment><scale>200</scale>
                        <myEBZ>
                            <bcodeClasses>
                                <bcodeClass><id>1</id><geomType>Area</geomType><comment>Площадные</comment></bcodeClass>
                                <bcodeClass><id>2</id><geomType>Line</geomType><comment>Линейные</comment></bcodeClass>
                            </bcodeClasses>
                            <bcodeGroups/>
                            <bcodes>
                                <bcodeDef><bcode>100</bcode><geomType>Area</geomType><classId>1</classId></bcodeDef>
                                <bcodeDef><bcode>200</bcode><geomType>Line</geomType><classId>2</classId></bcodeDef>
                            </bcodes>
                        </myEBZ>
                        <components>
                            <component><scale>0</scale><mandatoryFlag>true</mandatoryFlag><topoFlag>false</topoFlag><baseName>Geol</baseName>
                                <legendType>LegendWithoutAddFields</legendType>
                                <subComponents><subComponent><id>1</id><scale>0</scale><mandatoryFlag>true</mandatoryFlag><vrezFlag>false</vrezFlag>
                                    <geoReferencedFlag>false</geoReferencedFlag><units>mm</units><packagesSrc>Base</packagesSrc><baseName></baseName></subComponent></subComponents>
                                <basePackages><package><id>1</id><mandatoryFlag>true</mandatoryFlag><baseName>Pack</baseName>
                                    <themes><%= Themes %></themes><addTables/></package></basePackages>
                            </component>
                            <%= ExtraComponents %>
                        </components>
                    </model>
        ' This file name must match MapInspectorCnfPath in RunCheck.
        Rules.Save(Path.Combine(Root, "Test Rules.xml"))
        ' The model folder N37 also names the report and result folders that other tests look for.
        Dim ModelPath As String = Path.Combine(Root, "N37")
        ' Pack sits straight under Geol, which is where PackPath points.
        Directory.CreateDirectory(Path.Combine(ModelPath, "Geol", "Pack"))
        WriteDbf(Path.Combine(ModelPath, "Geol", "leg_Geol.dbf"),
                 {New DbfNumericInt32Field("L_code"), New DbfNumericInt32Field("B_code"), New DbfCharacterField("Text1", 50)},
                 {New Object() {1, 100, "Осадочные породы"}, New Object() {2, 200, "Разломы"}})
        Return ModelPath
    End Function

    Function PackPath(ModelPath As String) As String
        Return Path.Combine(ModelPath, "Geol", "Pack")
    End Function

    ''' <summary>Runs DoTest on one model as the background worker of Form1 does.</summary>
    Function RunCheck(Root As String, ModelPath As String, Optional FlagTestGeometry As Boolean = False, Optional FlagRigorousTypeCheck As Boolean = False) As BackGroundParameter
        Dim Form As New Form1
        Dim Par As New BackGroundParameter(FlagTestGeometry, 0.01, False, FlagRigorousTypeCheck)
        Par.EBZFilePath = Path.Combine(Root, "Test.vdl")
        Par.EBZPath = Root
        Par.MapInspectorCnfPath = Path.Combine(Root, "Test Rules.xml")
        Par.ResPath = Path.Combine(Root, "Res")
        ' The result folder exists before the check runs; CheckTests reads its report from under
        ' it.
        Directory.CreateDirectory(Par.ResPath)
        Par.GeometryPrecision = 0.01
        Par.GeometryToe = 0.5
        Par.TestModels.Add(New TestModelStatus(ModelPath))
        Form.Parameters = Par
        ' ReportProgress on a BackgroundWorker throws unless WorkerReportsProgress is True, so the
        ' worker is set to allow it. The worker is never started: DoTest runs on the test thread,
        ' and Par holds every result once it returns.
        Dim Worker As New ComponentModel.BackgroundWorker With {.WorkerReportsProgress = True}
        Form.DoTest(Par, Worker, New ComponentModel.DoWorkEventArgs(Par))
        Return Par
    End Function

    ''' <summary>Every error of the model, at every level, as "ErrType Name".</summary>
    Function AllErrors(Par As BackGroundParameter) As List(Of String)
        Dim Res As New List(Of String)
        ' Each error becomes its ErrType and Name joined by a space, so an empty Name leaves a
        ' trailing space.
        Dim Add = Sub(Errs As MyErrors) Res.AddRange(Errs.Errors.Select(Function(e) e.ErrType.ToString + " " + e.Name))
        ' The order is model, then for each component its own errors and its legend errors, then
        ' sub components, packages and themes. Tests that compare whole sequences depend on this
        ' order.
        Add(Par.MyModelDir.Errors)
        For Each Comp In Par.MyModelDir.ComponentDirs
            Add(Comp.Errors)
            Add(Comp.LegErrors)
            For Each SubComp In Comp.SubComponentDirs
                Add(SubComp.Errors)
                For Each Pack In SubComp.PackageDirs
                    Add(Pack.Errors)
                    For Each Theme In Pack.ThemeDirs
                        Add(Theme.Errors)
                    Next
                Next
            Next
        Next
        Return Res
    End Function
End Module
