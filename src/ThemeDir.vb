''' <summary>
''' Validates one shapefile theme of a package in three stages and collects every finding in its own
''' Errors list. SetStartErrors must run first: it checks the shape type against the theme
''' definition, checks the .PRJ file against the sub-component's georeferencing flag, then processes
''' the .dbf attribute table and fills OIDs, which the later stages use to build object filters.
''' SetErrorsPhase2 runs geometry checks on area and coverage themes. SetErrorsPhase3 tests border
''' links against other themes' ThemeDir objects, found through FindThemeRef-style references. Each
''' check writes result shapes into a temporary folder, and they are moved to a result directory
''' that mirrors the package path; once NotForGeomTest is set, later stages skip the theme.
''' AddTableDirs holds a package's additional table folders, converts them into dbf tables and
''' orders them by table type and number.
''' </summary>
Friend Class ThemeDir
    Public Package As PackageDir

    Public TmDef As ThemeDef

    Public ThemeNmb As Integer

    Public ShapeFile As MyFile

    Public AttrTable As dbfTable

    Public Errors As MyErrors

    Public OIDs As OIDsClassification

    ''' <summary>
    ''' Any stage that meets a blocking problem sets this flag. Both later stages return at once
    ''' when it is True, and SetErrorsPhase3ForSrcGr of other themes skips a referenced theme that
    ''' has it set.
    ''' </summary>
    Public NotForGeomTest As Boolean = False

    Public MyLevel As Level

    ''' <summary>
    ''' Delegates to the package's default indexer with the given precision or tolerance value;
    ''' phases 2 and 3 get PrecBuf and Buf through it.
    ''' </summary>
    Default Public ReadOnly Property rBuffer(GeometryPrecision As Double) As Double
        Get
            Return Package(GeometryPrecision)
        End Get
    End Property

    Friend Function MaxErrLevel() As myError.MyErrLevel
        Return Errors.MaxErrLevel
    End Function

    Public Sub New(_ShapeFile As MyFile, _Package As PackageDir, _TmDef As ThemeDef, _ThemeNmb As Integer)

        ' Errors is built from the model parameters reached through the argument, so _Package must
        ' already be linked to its SubComp, CompDir and Model.
        Errors = New MyErrors(_Package.SubComp.CompDir.Model.refParameters)
        Package = _Package
        TmDef = _TmDef
        ThemeNmb = _ThemeNmb
        ShapeFile = _ShapeFile
    End Sub

    ''' <summary>
    ''' Resolves a theme reference to each ThemeDir in the target sub-component whose package
    ''' definition ID and theme definition ID both match. With FlagTopo set, the target is the topo
    ''' sub-component found from this one; otherwise it is this theme's own sub-component.
    ''' </summary>
    Friend Function FindThemeRef(TagThemeRef As ThemeRef) As List(Of ThemeDir)
        Dim SubC As SubComponentDir = Package.SubComp
        Dim SubC1 As SubComponentDir = Nothing

        If TagThemeRef.FlagTopo Then
            SubC1 = SubC.FindTopoSubComponent
        Else
            SubC1 = SubC
        End If
        If SubC1 Is Nothing Then Return Nothing
        Dim res1 As New List(Of ThemeDir)()
        Dim PM = SubC1.PackageDirs

        For Each PCurr In PM
            If PCurr.PackDef.ID = TagThemeRef.PackageDefID Then
                For Each tmdCur In PCurr.ThemeDirs
                    If tmdCur.TmDef.ID = TagThemeRef.ThemeDefID Then
                        res1.Add(tmdCur)
                    End If
                Next
            End If
        Next
        ' Callers get Nothing, never an empty list, both when the target sub-component is missing
        ' and when no theme matches.
        If res1.Count = 0 Then Return Nothing
        Return res1
    End Function
    ''' <summary>Формирует ошибки первого этапа тестирования</summary>
    Public Sub SetStartErrors()
        ' First stage. It must run before the other two because it fills OIDs and sets
        ' NotForGeomTest, which they depend on.
        Dim ShpType As Short
        Dim TestTypes As List(Of AttrProcessingClass)

        Try
            ShpType = shtGetGeometryType(ShapeFile.MyPath)
            ' Only codes 1, 2 and 3 are matched to a theme type below. Any other code ends the
            ' stage before the attribute table is read, which leaves OIDs unset, so NotForGeomTest
            ' must be set here.
            If ShpType < 1 Or ShpType > 3 Then
                Errors.AddError(New myError(myError.MyTestLevel.Package, myError.MyErrLevel.ServeError, myError.MyErrType.ErrorThemeGeomType, ""))
                NotForGeomTest = True
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox("shtGetGeometryType:" + ex.Message)
            ' After a failed call, -99 matches no case below, so the theme gets
            ' IncorrectThemeGeomType.
            ShpType = -99
        End Try
        Dim flag = False
        Select Case TmDef.GeomType
            Case ThemeDef.ThemeGeomType.Area, ThemeDef.ThemeGeomType.Coverage
                ' Example: a Coverage theme whose shapefile reports type 2 leaves flag False and
                ' gets IncorrectThemeGeomType. A GeomType outside these cases also leaves flag
                ' False.
                flag = ShpType = 3
            Case ThemeDef.ThemeGeomType.Line
                flag = ShpType = 2
            Case ThemeDef.ThemeGeomType.Point
                flag = ShpType = 1
        End Select
        If Not flag Then
            Errors.AddError(New myError(myError.MyTestLevel.Package, myError.MyErrLevel.ServeError, myError.MyErrType.IncorrectThemeGeomType, ""))
            NotForGeomTest = True
            Exit Sub
        End If

        Dim PrjPath = ShapeFile.MyParent + "\" + ShapeFile.MyName + ".PRJ"
        Dim flag1 As Boolean = System.IO.File.Exists(PrjPath)

        'Set OshF0
        If Package.SubComp.SubCompDef.FlagGeoReferenced Then
            ' A georeferenced sub-component needs a readable, geographic (not projected) .PRJ
            ' whose angular unit is named "Degree". Each failure adds a theme error and disables
            ' the geometry stages, but the attribute table is still processed afterwards.
            If Not flag1 Then
                Errors.AddError(New myError(myError.MyTestLevel.Theme, myError.MyErrLevel.ServeError, myError.MyErrType.PrjFileNotExist, ""))
                NotForGeomTest = True
            Else
                Dim sn = New IO.StreamReader(PrjPath)
                Dim wt As String = sn.ReadToEnd
                sn.Close()
                Dim WKT As New GeoWKT(wt)
                If WKT.wktType = GeoWKT.PRJType.ErrorType Then
                    Errors.AddError(New myError(myError.MyTestLevel.Theme, myError.MyErrLevel.ServeError, myError.MyErrType.PrjErrorType, ""))
                    NotForGeomTest = True
                ElseIf WKT.wktWithErrors Then
                    Errors.AddError(New myError(myError.MyTestLevel.Theme, myError.MyErrLevel.ServeError, myError.MyErrType.PrjWithErrors, ""))
                    NotForGeomTest = True
                Else
                    Select Case WKT.wktType
                        Case GeoWKT.PRJType.Projected
                            Errors.AddError(New myError(myError.MyTestLevel.Theme, myError.MyErrLevel.ServeError, myError.MyErrType.PrjProjectedType, ""))
                            NotForGeomTest = True
                        Case GeoWKT.PRJType.NotProjected
                            Dim GeoCS As GEOGCS = WKT.ResPar
                            If GeoCS.Angular_unit Is Nothing OrElse GeoCS.Angular_unit.Name Is Nothing OrElse GeoCS.Angular_unit.Name.Name <> "Degree" Then
                                Errors.AddError(New myError(myError.MyTestLevel.Theme, myError.MyErrLevel.ServeError, myError.MyErrType.PrjWithErrorUnits, ""))
                                NotForGeomTest = True
                            End If
                    End Select
                End If
            End If
        Else
            ' Without georeferencing, the mere presence of a .PRJ is an error.
            If flag1 Then
                Errors.AddError(New myError(myError.MyTestLevel.Theme, myError.MyErrLevel.ServeError, myError.MyErrType.PrjFileExist, ""))
                NotForGeomTest = True
            End If
        End If

        'Set Aoptr
        Dim MyEBZ As EBZ = Package.SubComp.CompDir.Model.Model.MyEBZ
        Dim MyLegend As LegendTable = Nothing
        Dim CompD As ComponentDir = Package.SubComp.CompDir
        ' A legend is passed on only when the component names one and its table was found;
        ' otherwise Nothing goes into every attribute translation and into the dbfTable.
        If CompD.LegName <> "" AndAlso CompD.CompLegend IsNot Nothing AndAlso CompD.CompLegend.TabStatus <> dbfTable.TabStatusType.NotFound Then
            MyLegend = CompD.CompLegend
        End If
        TestTypes = New List(Of AttrProcessingClass)()
        ' Builds one processing entry per attribute definition, in definition order.
        For k1 = 0 To TmDef.Attributes.Count - 1
            TestTypes.Add(AttrProcessingClass.Translate2AttrProcessingClass(TmDef.Attributes(k1), MyEBZ, MyLegend, TmDef.FlagServiceObjects))
        Next
        Dim AttrFile As String
        ' The attribute table is the .dbf beside the shapefile, with the same base name.
        AttrFile = System.IO.Path.GetDirectoryName(ShapeFile.MyPath) + "\" + System.IO.Path.GetFileNameWithoutExtension(ShapeFile.MyPath) + ".dbf"

        AttrTable = New dbfTable(AttrFile, False, True, Package.SubComp.CompDir.Model.refParameters.FlagRigorousTypeCheck, ModelDef.TbType.AttrTB, TestTypes, Package.SubComp.CompDir.Model.Model.MyEBZ, MyLegend, Package.AddTbTables.Els)
        AttrTable.Process(Errors, myError.MyTestLevel.Theme, Package.SubComp.CompDir.Model.refParameters.FlagRigorousTypeCheck)
        OIDs = AttrTable.SetOIDs()
        ' An attribute table that yields no object IDs leaves the geometry stages nothing to
        ' filter on, so they are disabled.
        NotForGeomTest = NotForGeomTest Or OIDs.Els.Count = 0
        ' Only OIDs is kept for the later stages; the table reference is dropped and a collection
        ' is forced.
        AttrTable = Nothing
        GC.Collect()
    End Sub

    ''' <summary>Формирует ошибки второго этапа тестирования</summary>
    Public Sub SetErrorsPhase2(testPar As BackGroundParameter)
        'Set geometry errors 
        If NotForGeomTest Then
            Exit Sub
        End If
        ' Only area and coverage themes get geometry checks here.
        If TmDef.GeomType <> ThemeDef.ThemeGeomType.Area And TmDef.GeomType <> ThemeDef.ThemeGeomType.Coverage Then
            Exit Sub
        End If

        Dim ErrName1, ErrName2 As String
        Dim SrcPrj As String
        Dim IdFieldName = OIDs.AttrName
        ' FilterList covers all objects. The literal "Nothing" returned by OIDs ends the stage
        ' with no errors.
        Dim FilterList = OIDs(Nothing)
        If FilterList = "Nothing" Then Exit Sub

        Dim ResPath As String
        ' PrecBuf comes from GeometryPrecision and is used only in the coverage overlap check; Buf
        ' comes from GeometryToe and gates the buffer check.
        Dim PrecBuf = rBuffer(testPar.GeometryPrecision)
        Dim Buf = rBuffer(testPar.GeometryToe)
        Dim MyTmpShapes As TmpShapes = testPar.MyTmpShapes
        Dim TmpDir = MyTmpShapes.GetActiveTmpPath
        ResPath = ResDir(testPar)
        Dim SrcShape As String = ShapeFile.MyParent + "\" + ShapeFile.MyName + ".SHP"
        SrcPrj = ShapeFile.MyParent + "\" + ShapeFile.MyName + ".PRJ"
        ' An empty SrcPrj tells MoveTmpShape2Resdir not to copy a projection file.
        If Not IO.File.Exists(SrcPrj) Then
            SrcPrj = ""
        End If

        'Find empty geometry
        Dim handle As Integer
        Dim flag As Boolean
        Dim res As Integer = 0
        ErrName1 = ""
        res = 0
        handle = shtOpenShapeFile(SrcShape)
        If handle = 0 Then
            MsgBox("Ошибка в программе shtOpenShapeFile", MsgBoxStyle.Critical)
            Exit Sub
        End If
        flag = False
        ' Records are tested by index from 0 to kRecs-1. A negative result closes the handle and
        ' aborts the stage. A positive one records NullGeometry with that index, so every empty
        ' shape is reported, and any of them blocks the remaining checks.
        For i = 0 To OIDs.kRecs - 1
            res = shtIsShapeEmpty(handle, i)
            If res < 0 Then
                ' если возникла ошибка
                MsgBox("Ошибка в программе shtIsShapeEmpty", MsgBoxStyle.Critical)
                shtCloseShapeFile(handle)
                Exit Sub
            ElseIf res > 0 Then
                flag = True
                Errors.AddError(New sError(myError.MyTestLevel.Theme, myError.MyErrLevel.ServeError, myError.MyErrType.NullGeometry, "", i))
            End If
        Next
        shtCloseShapeFile(handle)
        If flag Then
            NotForGeomTest = True
            Exit Sub
        End If

        'проверка на ошибки топологии
        ErrName1 = "_err1"
        ' The output is named MyName + "_err1" + ".SHP", the same postfix FixGeomError uses for
        ' the path it records and the .PRJ it copies.
        ErrName2 = TmpDir + "\" + ShapeFile.MyName + ErrName1 + ".SHP"
        ' The sign of res drives the outcome: negative aborts without recording anything, positive
        ' records the error and moves the output, and zero moves on to the next check.
        res = shtTopologyValidation(SrcShape, ErrName2, "_ErrorType", "_ErrMessage", "_ErrX", "_ErrY", IdFieldName, FilterList)
        If res < 0 Then
            ' если возникла ошибка
            MsgBox("Ошибка в программе shtTopologyValidation", MsgBoxStyle.Critical)
            Exit Sub
        ElseIf res > 0 Then
            'ошибка топологии
            FixGeomError(myError.MyErrType.ErrGeometry, myError.MyErrLevel.ServeError, SrcPrj, ResPath, ErrName1, testPar)
            NotForGeomTest = True
            Exit Sub
        End If

        ' A Buf of zero or less skips the buffer check.
        If Buf > 0 Then
            ErrName1 = "_err2"
            ErrName2 = TmpDir + "\" + ShapeFile.MyName + ErrName1 + ".SHP"
            'проверка на ошибки буфера
            res = shtBufferValidation(SrcShape, ErrName2, Buf, IdFieldName, FilterList)
            If res < 0 Then
                ' если возникла ошибка
                MsgBox("Ошибка в программе shtBufferValidation", MsgBoxStyle.Critical)
                Exit Sub
            ElseIf res > 0 Then
                'не выполняется условие буфера
                FixGeomError(myError.MyErrType.NotBufferValidGeometry, myError.MyErrLevel.Warning, SrcPrj, ResPath, ErrName1, testPar)
            End If
        End If

        ' The overlap check applies to coverage themes only.
        If TmDef.GeomType <> ThemeDef.ThemeGeomType.Coverage Then Exit Sub
        ErrName1 = "_err3"
        ErrName2 = TmpDir + "\" + ShapeFile.MyName + ErrName1 + ".SHP"
        'проверка на пересечение полигонов
        res = shtIntersectPolys(SrcShape, ErrName2, PrecBuf, "OID", IdFieldName, FilterList)
        If res < 0 Then
            ' если возникла ошибка
            MsgBox("Ошибка в программе shtIntersectPolys", MsgBoxStyle.Critical)
            Exit Sub
        ElseIf res > 0 Then
            ' пересекающиеся полигоны
            FixGeomError(myError.MyErrType.IntersectPolys, myError.MyErrLevel.ServeError, SrcPrj, ResPath, ErrName1, testPar)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Records the error itself plus a NoError GeomResInfo entry that carries the result
    ''' shapefile's path in the result directory, then moves the temporary output there.
    ''' </summary>
    Private Sub FixGeomError(ErrType As myError.MyErrType, ErrLevel As myError.MyErrLevel, PrjSrcPath As String, ErrResDir As String, ErrPostFix As String, testPar As BackGroundParameter)

        Errors.AddError(New myError(myError.MyTestLevel.Theme, ErrLevel, ErrType, ""))
        Errors.AddError(New myError(myError.MyTestLevel.Theme, myError.MyErrLevel.NoError, myError.MyErrType.GeomResInfo, ErrResDir + "\" + ShapeFile.MyName + ErrPostFix + ".SHP"))
        MoveTmpShape2Resdir(PrjSrcPath, ErrResDir, ErrPostFix, testPar)
    End Sub

    ''' <summary>
    ''' Creates the result directory if needed and moves the temporary shapes store into it. The
    ''' source .PRJ is copied under the result's base name, so postfix "_err1" gives
    ''' MyName_err1.PRJ; File.Copy without overwrite throws if that file already exists.
    ''' </summary>
    Private Sub MoveTmpShape2Resdir(PrjSrcPath As String, ErrResDir As String, ErrPostFix As String, testPar As BackGroundParameter)

        CreateResDir(testPar)
        testPar.MyTmpShapes.MoveFilesTo(ErrResDir)
        If PrjSrcPath <> "" Then
            Dim PrjDscPath = ErrResDir + "\" + ShapeFile.MyName + ErrPostFix + ".PRJ"
            IO.File.Copy(PrjSrcPath, PrjDscPath)
        End If
    End Sub

    ''' <summary>Формирует ошибки третьего этапа тестирования</summary>
    Public Sub SetErrorsPhase3(testPar As BackGroundParameter)
        'Граничные линии
        If NotForGeomTest Then
            ' Third stage: border-line links. It needs the first stage's OIDs and is skipped for
            ' disabled themes.
            Exit Sub
        End If
        ' Point themes stop here, and so does a theme with no border references or no links.
        If TmDef.GeomType = ThemeDef.ThemeGeomType.Point Then
            Exit Sub
        End If
        If TmDef.BorderRefs Is Nothing Then Exit Sub
        If TmDef.BorderRefs.ObjLinks.Count = 0 Then
            Exit Sub
        End If

        ' ActualLinks.ObjLinks(i) is used in parallel with TmDef.BorderRefs.ObjLinks(i) below, so
        ' both must list the links in the same order.
        Dim ActualLinks As New ThemeAllLinks(Me)

        'Определяем файлы результатов тестирования
        Dim ErrFileNames As New List(Of String)

        For i = 0 To TmDef.BorderRefs.ObjLinks.Count - 1
            Dim ObjLink As ThemeObjLink = TmDef.BorderRefs.ObjLinks(i)
            Dim ObjFilter = ObjLink.MyObjFilter
            Dim srcGrs As List(Of ThemeRefObjects) = ObjLink.LinkedObjects
            Dim SrcFilterAttrName = OIDs.AttrName
            Dim SrcGrFilter As String
            ' An empty object filter lets all of this theme's objects take part in the link.
            If ObjFilter.Count = 0 Then
                SrcGrFilter = OIDs(Nothing)
            Else
                SrcGrFilter = OIDs(ObjFilter)
            End If
            If SrcGrFilter <> "Nothing" Then
                ' Each call that produces output appends one result path to ErrFileNames, and the
                ' list's count numbers the next output file.
                SetErrorsPhase3ForSrcGr(testPar, SrcFilterAttrName, SrcGrFilter, ErrFileNames, srcGrs, ActualLinks.ObjLinks(i).LinkedObjects)
            End If
        Next
        ' All outputs share one error entry, followed by one GeomResInfo entry per result file.
        If ErrFileNames.Count > 0 Then
            Dim ErrType As myError.MyErrType
            Dim ErrLevel As myError.MyErrLevel

            ' Both cases use ServeError. Line themes report Polygon2BorderNotFind; area and
            ' coverage themes report Border2PolygonNotFind.
            If TmDef.GeomType = ThemeDef.ThemeGeomType.Line Then
                ErrType = myError.MyErrType.Polygon2BorderNotFind
                ErrLevel = myError.MyErrLevel.ServeError
            Else
                ErrType = myError.MyErrType.Border2PolygonNotFind
                ErrLevel = myError.MyErrLevel.ServeError
            End If
            Errors.AddError(New myError(myError.MyTestLevel.Theme, ErrLevel, ErrType, ""))
            For j = 0 To ErrFileNames.Count - 1
                Errors.AddError(New myError(myError.MyTestLevel.Theme, myError.MyErrLevel.NoError, myError.MyErrType.GeomResInfo, ErrFileNames(j)))
            Next
        End If

    End Sub
    ''' <summary>
    ''' Tests one filtered group of this theme's objects against each resolved theme of each linked
    ''' group. The calls are chained so that each test reads the previous test's output, and
    ''' GrLinks(i) must correspond to ActualThemeRefs(i).
    ''' </summary>
    Private Sub SetErrorsPhase3ForSrcGr(testPar As BackGroundParameter, SrcFilterAttrName As String, SrcGrFilter As String, ErrFileNames As List(Of String), GrLinks As List(Of ThemeRefObjects), ActualThemeRefs As List(Of List(Of ThemeDir)))
        'Граничные линии
        Dim ErrName1, ErrName2, ErrName3 As String

        If SrcGrFilter = "Nothing" Then Exit Sub

        Dim ResDirectory As String
        Dim Buf = rBuffer(testPar.GeometryPrecision)
        Dim MyTmpShapes As TmpShapes = testPar.MyTmpShapes
        Dim TmpDir = MyTmpShapes.GetActiveTmpPath
        ResDirectory = ResDir(testPar)
        Dim SrcPrj As String
        SrcPrj = ShapeFile.MyParent + "\" + ShapeFile.MyName + ".PRJ"
        If Not IO.File.Exists(SrcPrj) Then
            SrcPrj = ""
        End If

        Dim DstDir As String
        If TmDef.GeomType = ThemeDef.ThemeGeomType.Line Then
            DstDir = "err4"
        Else
            DstDir = "err5"
        End If

        ' Example: a line theme with two result files already listed gets the postfix "_err4_3".
        ' Trim strips the leading space that Str puts before positive numbers.
        ErrName3 = "_" + DstDir + "_" + Trim(Str(ErrFileNames.Count + 1))

        'проверка на наличие пересечений
        Dim res As Integer = 0
        ' Stays True until the first test returns a positive result.
        Dim FlagNoNotIntersect As Boolean = True
        TmpDir = MyTmpShapes.GetActiveTmpPath
        ErrName1 = TmpDir + "\" + ShapeFile.MyName + ErrName3 + ".SHP"
        'Проверка по связям
        For i = 0 To GrLinks.Count - 1
            Dim linkElement As ThemeRefObjects = GrLinks(i)
            Dim ActThemeRefs As List(Of ThemeDir) = ActualThemeRefs(i)
            If ActThemeRefs IsNot Nothing Then
                For j = 0 To ActThemeRefs.Count - 1

                    Dim ActTheme As ThemeDir = ActThemeRefs(j)
                    ' Missing themes and themes disabled by their own earlier stages are skipped
                    ' without breaking the chain.
                    If ActTheme Is Nothing OrElse ActTheme.NotForGeomTest Then Continue For
                    Dim TmpRefFilter = linkElement.BcodeClassIds
                    Dim TmpRefFilterAttrName = ActTheme.OIDs.AttrName
                    Dim TmpRefFilterList As String
                    Dim ErrName21, ErrName22 As String
                    If TmpRefFilter.Count = 0 Then
                        TmpRefFilterList = ActTheme.OIDs(Nothing)
                    Else
                        TmpRefFilterList = ActTheme.OIDs(TmpRefFilter)
                    End If
                    If TmpRefFilterList <> "Nothing" Then
                        ErrName21 = ActTheme.ShapeFile.MyParent + "\" + ActTheme.ShapeFile.MyName + ".SHP"
                        Dim TstFilterAttrName As String
                        Dim SrcGrFilterX As String
                        ' The first productive test reads the source shapefile filtered by
                        ' SrcGrFilter. Later tests read the previous output through its "OID"
                        ' field with no filter.
                        If FlagNoNotIntersect Then
                            ErrName22 = ShapeFile.MyParent + "\" + ShapeFile.MyName + ".SHP"
                            TstFilterAttrName = SrcFilterAttrName
                            SrcGrFilterX = SrcGrFilter
                        Else
                            ErrName22 = ErrName1
                            TstFilterAttrName = "OID"
                            SrcGrFilterX = ""
                            ' Input and new output share a base name, so switching the temporary
                            ' folder before writing keeps them in different folders.
                            MyTmpShapes.ChangeActiveTmp()
                            TmpDir = MyTmpShapes.GetActiveTmpPath
                            ErrName1 = TmpDir + "\" + IO.Path.GetFileName(ErrName22)
                        End If
                        res = shtTestBoundaries(ErrName21, ErrName22, ErrName1, Buf, TmpRefFilterAttrName, TmpRefFilterList, TstFilterAttrName, SrcGrFilterX)
                        If res < 0 Then
                            MsgBox("Ошибка в программе shtTestBoundaries", MsgBoxStyle.Critical)
                            Exit Sub
                        ElseIf res > 0 Then
                            ' A positive result keeps the output for the next test. A zero result
                            ' ends the method with nothing moved or listed.
                            FlagNoNotIntersect = False
                        Else
                            Exit Sub
                        End If
                    End If
                Next
            End If
        Next
        ' When no link test ran because every theme was skipped or filtered out, the source group
        ' is tested with an empty reference path, and its output is still moved and listed.
        If FlagNoNotIntersect Then
            ErrName2 = ShapeFile.MyParent + "\" + ShapeFile.MyName + ".SHP"
            res = shtTestBoundaries("", ErrName2, ErrName1, Buf, "OID", "", SrcFilterAttrName, SrcGrFilter)
            If res < 0 Then
                MsgBox("Ошибка в программе shtTestBoundaries", MsgBoxStyle.Critical)
                Exit Sub
            End If
        End If
        ' ErrName1 always keeps MyName plus ErrName3, so the moved file matches the path added to
        ' ErrFileNames.
        MoveTmpShape2Resdir(SrcPrj, ResDirectory, ErrName3, testPar)
        ErrFileNames.Add(ResDirectory + "\" + ShapeFile.MyName + ErrName3 + ".SHP")
    End Sub

    Public Function ResDir(par As BackGroundParameter) As String
        Dim res As String = Me.Package.Directory.MyPath
        ' Example: Directory.MyPath "D:\Models\P1\Pack" with ModelPath "D:\Models\P1\model.xml"
        ' cuts the prefix "D:\Models\P1" and appends "\Pack" to ResComplectPath. Package folders
        ' must lie under the model file's folder for this cut to work.
        res = par.ResComplectPath + res.Substring(IO.Path.GetDirectoryName(par.ModelPath).Length)
        Return res
    End Function

    Public Function CreateResDir(par As BackGroundParameter) As String
        Dim resDirect As String
        resDirect = Me.ResDir(par)
        ' Called from MoveTmpShape2Resdir, so a result folder is created only when a check
        ' actually moves output.
        If Not IO.Directory.Exists(resDirect) Then IO.Directory.CreateDirectory(resDirect)
        Return resDirect
    End Function

End Class

Friend Class AddTableDirs
    Public Els As New List(Of AddTableDir)

    Public Sub [add](newEl As AddTableDir)
        Els.Add(newEl)
    End Sub
    Friend Function MaxErrLevel() As myError.MyErrLevel
        Dim res = myError.MyErrLevel.NoError
        For Each el In Els
            ' The level starts at NoError, so an empty list reports NoError; otherwise the highest
            ' level of any element is returned.
            res = Math.Max(res, el.Errors.MaxErrLevel)
        Next
        Return res
    End Function
    Public Function Convert2AddDbfTables(par As BackGroundParameter, MyEBZ As EBZ, MyLegend As LegendTable, Optional FlagSetDos As Boolean = False) As AddDbfTables
        Dim res As New AddDbfTables()

        ' The first pass adds every converted entry so that the second pass can hand the complete
        ' res.Els to each new dbfTable. Entries are paired by index j, which relies on res.Els
        ' keeping the order of Els.
        For j = 0 To Els.Count - 1
            res.Add(Els(j).Convert2AddDbfTable(par, MyEBZ, MyLegend, FlagSetDos))
        Next


        ' The DOS legend setting applies only when both FlagSetDos and par.FlagDOSLegend are set.
        Dim FlagDos = par.FlagDOSLegend
        If Not FlagSetDos Then FlagDos = False
        For j = 0 To Els.Count - 1
            Dim ListAtrProc As New List(Of AttrProcessingClass)()
            For k1 = 0 To Els(j).TbDef.Attributes.Count - 1
                ' The service-object flag is always False for additional tables, unlike theme
                ' attribute tables.
                ListAtrProc.Add(AttrProcessingClass.Translate2AttrProcessingClass(Els(j).TbDef.Attributes(k1), MyEBZ, MyLegend, False))
            Next
            res.Els(j).TB = New dbfTable(Els(j).dbfFile.MyPath, FlagDos, True, par.FlagRigorousTypeCheck, res.Els(j).TabType, ListAtrProc, MyEBZ, MyLegend, res.Els)
        Next

        Return res
    End Function

    Public Sub sort()
        Els.Sort(AddressOf CompareAddtableDir)
    End Sub

    ''' <summary>
    ''' Orders by table type, then by TbNmb, reducing the difference to its sign. Example: types 2
    ''' and 1 give 1, and equal types with numbers 3 and 5 give -1.
    ''' </summary>
    Private Shared Function CompareAddtableDir(x As AddTableDir, y As AddTableDir) As Integer
        Dim k1 = CInt(x.TbDef.TabType) - CInt(y.TbDef.TabType)
        If k1 = 0 Then k1 = x.TbNmb - y.TbNmb
        If k1 = 0 Then Return 0
        If k1 > 0 Then Return 1
        Return -1
    End Function
End Class
