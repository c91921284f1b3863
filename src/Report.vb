Imports System.IO
Imports System.Windows.Forms
Imports Aspose.Words


Class Report
    ''' <summary>
    ''' Target file for aDoc. Only Close uses it, so nothing is written to disk before then.
    ''' </summary>
    Dim ReportPath As String
    ''' <summary>
    ''' The document being built. The builder below appends to it at its cursor, and any font or
    ''' paragraph settings made on the builder stay in effect for later text until they are cleared.
    ''' </summary>
    Dim aDoc As Document
    Dim b As DocumentBuilder
    ''' <summary>
    ''' Extra left indent per nesting level, in millimetres. Through pnt, each level shifts text by
    ''' 10 / 25.4 * 72 ≈ 28.35 points.
    ''' </summary>
    Const StructIndentStep As Integer = 10
    ''' <summary>
    ''' Running outline number shared by the recursive writers. The structure pass advances it and
    ''' saves clones into each node's MyLevel, and the error pass overwrites it from those clones.
    ''' </summary>
    Dim tLevel As Level

    ''' <summary>
    ''' Creates an empty document and sets justified 12-point black Normal text as the builder's
    ''' starting format. The path is only stored here.
    ''' </summary>
    Public Sub New(_Path As String)
        ReportPath = _Path

        aDoc = New Document()
        b = New DocumentBuilder(aDoc)

        tLevel = Nothing

        b.ParagraphFormat.ClearFormatting()
        b.Font.ClearFormatting()
        b.ParagraphFormat.StyleName = "Normal"
        b.ParagraphFormat.Alignment = ParagraphAlignment.Justify
        b.Font.Color = Drawing.Color.Black
        b.Font.Size = 12
    End Sub

    ''' <summary>
    ''' Writes a left-aligned timestamp, then the centred bold title with the model's file name,
    ''' then one indented "name: value" line for each verification option taken from par.
    ''' </summary>
    Public Sub WriteBegHeader(par As BackGroundParameter)
        b.ParagraphFormat.ClearFormatting()
        b.Font.ClearFormatting()
        b.ParagraphFormat.StyleName = "Normal"
        b.ParagraphFormat.Alignment = ParagraphAlignment.Left
        b.Font.Color = Drawing.Color.Black
        b.Font.Size = 12
        b.Font.Bold = False
        ' The "G" format gives the current culture's short date followed by the long time.
        b.Writeln(Format(Now, "G"))
        b.Writeln()

        b.ParagraphFormat.Alignment = ParagraphAlignment.Center
        b.Font.Color = Drawing.Color.Black
        b.Font.Size = 12
        b.Font.Bold = True
        b.Writeln("П Р О Т О К О Л   В Е Р И Ф И К А Ц И И   Ц М   Г О С Г Е О Л К А Р Т Ы")
        b.Writeln(Path.GetFileName(par.ModelPath))
        b.Writeln()

        ' Only the rules file's base name is shown, without its folder or extension.
        WriteParameter("Правила верификации", Path.GetFileNameWithoutExtension(par.EBZFilePath))
        WriteParameter("Задана DOS-кодировка легенд", YesNo(par.FlagDOSLegend))
        WriteParameter("Задана строгая проверка типов атрибутов", YesNo(par.FlagRigorousTypeCheck))
        WriteParameter("Задана проверка геометрических свойств", YesNo(par.FlagTestGeometry))
        ' The two tolerance lines appear only when geometry checking is switched on.
        If par.FlagTestGeometry Then
            ' Str always uses a period as the decimal separator and puts a leading space before
            ' non-negative numbers, which Trim removes.
            WriteParameter("Максимальная величина невязки геометрии (мм)", Trim(Str(par.GeometryPrecision)))
            ' The printed value is twice GeometryToe. For example, a stored 0.25 is reported as
            ' 0.5 mm.
            WriteParameter("Минимальная величина схождения (мм)", Trim(Str(par.GeometryToe * 2)))
        End If
        b.Writeln()

    End Sub

    ''' <summary>
    ''' Writes the composition section: a numbered entry for each component via WriteComponentDir,
    ''' followed by the model-level folders not marked Processed, which are labelled as belonging to
    ''' "ЦМ".
    ''' </summary>
    Public Sub WriteModelStruct(par As BackGroundParameter)
        b.ParagraphFormat.ClearFormatting()
        b.Font.ClearFormatting()
        b.ParagraphFormat.StyleName = "Normal"
        b.ParagraphFormat.Alignment = ParagraphAlignment.Center
        b.Font.Color = Drawing.Color.Black
        b.Font.Size = 12
        b.Font.Bold = True
        b.Writeln("СОСТАВ ЦИФРОВОЙ МОДЕЛИ")
        b.Writeln()

        ' A fresh counter is created on every call, so numbering starts over each time the
        ' structure is written.
        tLevel = New Level(Nothing)
        Dim CompIndent As Double = 0
        For k = 0 To par.MyModelDir.ComponentDirs.Count - 1
            Dim CompDir As ComponentDir = par.MyModelDir.ComponentDirs(k)
            ' Stores this component's number before the recursion. WriteComponentDir restores
            ' tLevel to this value on return, so PlusLastLevel then moves on to the next sibling.
            CompDir.MyLevel = tLevel.Clone
            WriteComponentDir(CompDir, CompIndent)
            tLevel.PlusLastLevel()
        Next

        ' These folders are listed without a number at indent 0. Any folder that was not marked
        ' Processed earlier shows up here.
        For i = 0 To par.MyModelDir.AllDirs.dirs.Count - 1
            Dim d As MyDir = par.MyModelDir.AllDirs.dirs(i)
            If Not d.Processed Then
                WriteFreeFolderName(d.MyName, CompIndent, "ЦМ")
            End If
        Next


    End Sub

    ''' <summary>
    ''' Writes the component heading, then the legend and metallotect-table lines when their names
    ''' are non-empty, then the subcomponents one level deeper, then the unprocessed folders.
    ''' Finally it restores tLevel, so the descent does not disturb the caller's sibling counting.
    ''' </summary>
    Private Sub WriteComponentDir(CompDir As ComponentDir, CompIndent As Double)
        CompDir.MyLevel = tLevel.Clone
        ' This snapshot is restored at the end. Without it, the nested PlusNewLevel and
        ' PlusLastLevel calls would leave tLevel changed for the caller.
        Dim SaveLevel As Level = tLevel.Clone

        b.ParagraphFormat.ClearFormatting()
        b.Font.ClearFormatting()
        b.ParagraphFormat.StyleName = "Normal"
        b.ParagraphFormat.Alignment = ParagraphAlignment.Left
        b.ParagraphFormat.LeftIndent = pnt(CompIndent)
        b.Font.Color = Drawing.Color.Gray
        b.Font.Size = 10
        b.Font.Bold = True
        ' Every heading in the report follows the same pattern: a gray 10-point number, a blue
        ' name (italic here), then a green type label and sometimes an owner text.
        b.Write(tLevel.ToStr(""))
        b.Write(" ")
        b.Font.Color = Drawing.Color.Blue
        b.Font.Size = 14
        b.Font.Bold = True
        b.Italic = True
        b.Write(CompDir.Directory.MyName)
        b.Font.Color = Drawing.Color.Green
        b.Font.Size = 12
        b.Font.Bold = True
        ' Italic is turned off before the label. Otherwise the label and all following text would
        ' stay italic.
        b.Italic = False
        b.Write(" : Компонента ЦМ")
        b.Writeln()

        ' Children sit one StructIndentStep (10 mm) to the right of the component heading.
        Dim SubIndent As Double = CompIndent + StructIndentStep
        Dim OwnerTxt = "компоненты " + CompDir.Directory.MyName
        ' The legend and metallotect lines reuse the component's number, with "(L)" or "(M)"
        ' passed to ToStr, and do not advance tLevel.
        If CompDir.LegName <> "" Then
            b.ParagraphFormat.LeftIndent = pnt(SubIndent)
            b.Font.Color = Drawing.Color.Gray
            b.Font.Size = 10
            b.Font.Bold = True
            b.Write(tLevel.ToStr("(L)"))
            b.Write(" ")
            b.Font.Color = Drawing.Color.Blue
            b.Font.Size = 12
            b.Font.Bold = True
            b.Write(CompDir.LegName)
            b.Font.Color = Drawing.Color.Green
            b.Font.Size = 12
            b.Font.Bold = True
            b.Write(" : легенда")
            b.Font.Color = Drawing.Color.Green
            b.Font.Size = 12
            b.Font.Bold = False
            b.Write(" " + OwnerTxt)
            b.Writeln()
        End If

        If CompDir.MTName <> "" Then
            b.ParagraphFormat.LeftIndent = pnt(SubIndent)
            b.Font.Color = Drawing.Color.Gray
            b.Font.Size = 10
            b.Font.Bold = True
            b.Write(tLevel.ToStr("(M)"))
            b.Write(" ")
            b.Font.Color = Drawing.Color.Blue
            b.Font.Size = 12
            b.Font.Bold = True
            b.Write(CompDir.MTName)
            b.Font.Color = Drawing.Color.Green
            b.Font.Size = 12
            b.Font.Bold = False
            b.Write(" : таблица металлотектов")
            b.Font.Color = Drawing.Color.Green
            b.Font.Size = 12
            b.Font.Bold = False
            b.Write(" " + OwnerTxt)
            b.Writeln()
        End If

        ' Descends one level for the subcomponent entries. The MinusNewLevel call after the loops
        ' undoes this.
        tLevel.PlusNewLevel()
        ' Nameless subcomponents (empty BaseName) come first and print no heading of their own.
        ' Their packages appear directly under the component and take numbers from this same
        ' sequence, because WriteSubComponentDir advances tLevel after each package and leaves it
        ' advanced.
        For k = 0 To CompDir.SubComponentDirs.Count - 1
            Dim SubCompDir As SubComponentDir = CompDir.SubComponentDirs(k)
            If SubCompDir.SubCompDef.BaseName = "" Then
                WriteSubComponentDir(SubCompDir, SubIndent, OwnerTxt)
            End If
        Next
        ' Named subcomponents follow and continue that sequence. For example, after two packages
        ' from a nameless subcomponent, the first named subcomponent takes the third number at
        ' this level.
        For k = 0 To CompDir.SubComponentDirs.Count - 1
            Dim SubCompDir As SubComponentDir = CompDir.SubComponentDirs(k)
            If SubCompDir.SubCompDef.BaseName <> "" Then
                WriteSubComponentDir(SubCompDir, SubIndent, OwnerTxt)
                ' The counter advances only after named subcomponents, since nameless ones already
                ' advanced it once per package.
                tLevel.PlusLastLevel()
            End If
        Next
        tLevel.MinusNewLevel()

        ' Component folders not marked Processed are listed at the children's indent, with the
        ' component named as owner.
        For i = 0 To CompDir.AllDirs.dirs.Count - 1
            Dim d As MyDir = CompDir.AllDirs.dirs(i)
            If Not d.Processed Then
                WriteFreeFolderName(d.MyName, SubIndent, OwnerTxt)
            End If
        Next

        tLevel = SaveLevel.Clone()
    End Sub

    ''' <summary>
    ''' Writes one subcomponent. With an empty BaseName it emits no heading, keeps the caller's
    ''' owner text and indent, and numbers its packages at the current level. Otherwise it writes a
    ''' heading, indents and descends one level for its packages, and lists its own unprocessed
    ''' folders.
    ''' </summary>
    Private Sub WriteSubComponentDir(SubCompDir As SubComponentDir, SubCompIndent As Double, Optional SubCompOwner As String = "")
        ' The number is stored even for a nameless subcomponent, because WriteSubComponentDirErr
        ' reloads it later.
        SubCompDir.MyLevel = tLevel.Clone

        b.ParagraphFormat.ClearFormatting()
        b.Font.ClearFormatting()
        b.ParagraphFormat.StyleName = "Normal"

        Dim OwnerTxt As String
        If SubCompDir.SubCompDef.BaseName = "" Then
            OwnerTxt = SubCompOwner
        Else
            OwnerTxt = "субкомпоненты " + SubCompDir.Directory.MyName
            b.ParagraphFormat.Alignment = ParagraphAlignment.Left
            b.ParagraphFormat.LeftIndent = pnt(SubCompIndent)
            b.Font.Color = Drawing.Color.Gray
            b.Font.Size = 10
            b.Font.Bold = True
            b.Write(tLevel.ToStr(""))
            b.Write(" ")
            b.Font.Color = Drawing.Color.Blue
            b.Font.Size = 14
            b.Font.Bold = True
            b.Italic = True
            b.Write(SubCompDir.Directory.MyName)
            b.Font.Color = Drawing.Color.Green
            b.Font.Size = 12
            b.Font.Bold = True
            b.Italic = False
            b.Write(" : cубкомпонента")
            If SubCompOwner <> "" Then
                b.Font.Color = Drawing.Color.Green
                b.Font.Size = 12
                b.Font.Bold = False
                b.Write(" " + SubCompOwner)
            End If
            b.Writeln()
            ' The indent is a ByVal parameter, so this increase affects only this subcomponent's
            ' packages.
            SubCompIndent += StructIndentStep
        End If

        If SubCompDir.SubCompDef.BaseName <> "" Then
            tLevel.PlusNewLevel()
        End If
        ' Each package advances tLevel. For a nameless subcomponent these increments persist in
        ' the caller, which is how its packages share the component's numbering.
        For k = 0 To SubCompDir.PackageDirs.Count - 1
            Dim PackageDir As PackageDir = SubCompDir.PackageDirs(k)
            WritePackageDir(PackageDir, SubCompIndent, OwnerTxt)
            tLevel.PlusLastLevel()
        Next
        If SubCompDir.SubCompDef.BaseName <> "" Then
            tLevel.MinusNewLevel()
        End If

        ' Folders of a nameless subcomponent are never listed here.
        If SubCompDir.SubCompDef.BaseName <> "" Then
            For i = 0 To SubCompDir.AllDirs.dirs.Count - 1
                Dim d As MyDir = SubCompDir.AllDirs.dirs(i)
                If Not d.Processed Then
                    WriteFreeFolderName(d.MyName, SubCompIndent, "субкомпоненты " + SubCompDir.Directory.MyName)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Writes a package heading, then its additional tables at the package's own number, then its
    ''' themes one level deeper, then its shape files not marked Processed. On exit it restores
    ''' tLevel, as WriteComponentDir does.
    ''' </summary>
    Private Sub WritePackageDir(PackDir As PackageDir, PackIndent As Double, Optional Owner As String = "")
        PackDir.MyLevel = tLevel.Clone
        Dim SaveLevel As Level = tLevel.Clone

        b.ParagraphFormat.ClearFormatting()
        b.Font.ClearFormatting()
        b.ParagraphFormat.StyleName = "Normal"
        b.ParagraphFormat.Alignment = ParagraphAlignment.Left
        b.ParagraphFormat.LeftIndent = pnt(PackIndent)
        b.Font.Color = Drawing.Color.Gray
        b.Font.Size = 10
        b.Font.Bold = True
        b.Write(tLevel.ToStr(""))
        b.Write(" ")
        b.Font.Color = Drawing.Color.Blue
        b.Font.Size = 13
        b.Font.Bold = True
        b.Italic = True
        b.Write(PackDir.Directory.MyName)
        b.Font.Color = Drawing.Color.Green
        b.Font.Size = 12
        b.Font.Bold = True
        b.Italic = False
        b.Write(" : пакет")
        If Owner <> "" Then
            b.Font.Color = Drawing.Color.Green
            b.Font.Size = 12
            b.Font.Bold = False
            b.Write(" " + Owner)
        End If
        b.Writeln()

        Dim OwnerTxt = "пакета " + PackDir.Directory.MyName
        Dim PackIndent0 = PackIndent + StructIndentStep

        ' Tables are written before PlusNewLevel, so they carry the package's number plus the
        ' prefix from TabTypePrefix and do not use up numbers.
        For k = 0 To PackDir.AddTbDirs.Els.Count - 1
            Dim AddTable As AddTableDir = PackDir.AddTbDirs.Els(k)
            WriteTableDir(AddTable, PackIndent0, OwnerTxt)
        Next

        ' Themes are the numbered children of the package. Each one advances the counter after it
        ' is written.
        tLevel.PlusNewLevel()
        For k = 0 To PackDir.ThemeDirs.Count - 1
            Dim ThemeDir As ThemeDir = PackDir.ThemeDirs(k)
            WriteThemeDir(ThemeDir, PackIndent0, OwnerTxt)
            tLevel.PlusLastLevel()
        Next
        tLevel.MinusNewLevel()

        ' Shape files not marked Processed are listed without numbers at the children's indent.
        For i = 0 To PackDir.AllShapes.files.Count - 1
            Dim d As MyFile = PackDir.AllShapes.files(i)
            If Not d.Processed Then
                WriteFreeShapeName(d.MyName, PackIndent0, OwnerTxt)
            End If
        Next

        tLevel = SaveLevel.Clone()
    End Sub

    ''' <summary>
    ''' Writes one additional-table line. Its stored level is the package's number, and the prefix
    ''' and type label come from the table itself.
    ''' </summary>
    Private Sub WriteTableDir(AddTable As AddTableDir, TableIndent As Double, Optional Owner As String = "")
        AddTable.MyLevel = tLevel.Clone

        b.ParagraphFormat.ClearFormatting()
        b.Font.ClearFormatting()
        b.ParagraphFormat.StyleName = "Normal"
        b.ParagraphFormat.Alignment = ParagraphAlignment.Left
        b.ParagraphFormat.LeftIndent = pnt(TableIndent)
        b.Font.Color = Drawing.Color.Gray
        b.Font.Size = 10
        b.Font.Bold = True
        b.Write(tLevel.ToStr(AddTable.TabTypePrefix()))
        b.Write(" ")
        b.Font.Color = Drawing.Color.Blue
        b.Font.Size = 12
        b.Font.Bold = True
        b.Write(AddTable.dbfFile.MyName)
        b.Font.Color = Drawing.Color.Green
        b.Font.Size = 12
        b.Font.Bold = True
        b.Write(" : " + AddTable.TabTypeName())
        If Owner <> "" Then
            b.Font.Color = Drawing.Color.Green
            b.Font.Size = 12
            b.Font.Bold = False
            b.Write(" " + Owner)
        End If
        b.Writeln()

    End Sub

    ''' <summary>
    ''' Writes one theme line named after its shape file and stores the current number. The caller
    ''' advances tLevel afterwards.
    ''' </summary>
    Private Sub WriteThemeDir(ThmDir As ThemeDir, ThemeIndent As Double, Optional Owner As String = "")
        ThmDir.MyLevel = tLevel.Clone

        b.ParagraphFormat.ClearFormatting()
        b.Font.ClearFormatting()
        b.ParagraphFormat.StyleName = "Normal"
        b.ParagraphFormat.Alignment = ParagraphAlignment.Left
        b.ParagraphFormat.LeftIndent = pnt(ThemeIndent)
        b.Font.Color = Drawing.Color.Gray
        b.Font.Size = 10
        b.Font.Bold = True
        b.Write(tLevel.ToStr(""))
        b.Write(" ")
        b.Font.Color = Drawing.Color.Blue
        b.Font.Size = 12
        b.Font.Bold = True
        b.Write(ThmDir.ShapeFile.MyName)
        b.Font.Color = Drawing.Color.Green
        b.Font.Size = 12
        b.Font.Bold = True
        b.Write(" : тема")
        If Owner <> "" Then
            b.Font.Color = Drawing.Color.Green
            b.Font.Size = 12
            b.Font.Bold = False
            b.Write(" " + Owner)
        End If
        b.Writeln()

    End Sub

    ''' <summary>
    ''' Lists a shape file not marked Processed, without a number. The owner text is trimmed and
    ''' left out when it is blank.
    ''' </summary>
    Private Sub WriteFreeShapeName(ShapeName As String, Indent As Double, Optional OwnerTxt As String = "")
        b.ParagraphFormat.ClearFormatting()
        b.Font.ClearFormatting()
        b.ParagraphFormat.StyleName = "Normal"
        b.ParagraphFormat.Alignment = ParagraphAlignment.Left
        b.ParagraphFormat.LeftIndent = pnt(Indent)
        b.Font.Color = Drawing.Color.Gray
        b.Font.Size = 12
        b.Font.Bold = True
        b.Write(ShapeName)
        b.Font.Color = Drawing.Color.Green
        b.Font.Size = 12
        b.Font.Bold = False
        b.Write(" : необработанный Shape-файл")
        If Trim(OwnerTxt) <> "" Then
            b.Write(" " + Trim(OwnerTxt))
        End If
        b.Writeln()
    End Sub

    ''' <summary>
    ''' Lists a folder not marked Processed, using the same layout as WriteFreeShapeName.
    ''' </summary>
    Private Sub WriteFreeFolderName(FolderName As String, Indent As Double, Optional OwnerTxt As String = "")
        b.ParagraphFormat.ClearFormatting()
        b.Font.ClearFormatting()
        b.ParagraphFormat.StyleName = "Normal"
        b.ParagraphFormat.Alignment = ParagraphAlignment.Left
        b.ParagraphFormat.LeftIndent = pnt(Indent)
        b.Font.Color = Drawing.Color.Gray
        b.Font.Size = 12
        b.Font.Bold = True
        b.Write(FolderName)
        b.Font.Color = Drawing.Color.Green
        b.Font.Size = 12
        b.Font.Bold = False
        b.Write(" : необработанная папка")
        If Trim(OwnerTxt) <> "" Then
            b.Write(" " + Trim(OwnerTxt))
        End If
        b.Writeln()
    End Sub

    ''' <summary>
    ''' Writes one header parameter as a bold name with a colon and a plain value, indented 20 mm
    ''' (about 56.7 points).
    ''' </summary>
    Private Sub WriteParameter(ParameterName As String, ParameterValue As String)
        b.ParagraphFormat.ClearFormatting()
        b.Font.ClearFormatting()
        b.ParagraphFormat.StyleName = "Normal"
        b.ParagraphFormat.Alignment = ParagraphAlignment.Left
        b.ParagraphFormat.LeftIndent = pnt(20)
        b.Font.Color = Drawing.Color.Black
        b.Font.Size = 12
        b.Font.Bold = True
        b.Write(ParameterName + ":")
        b.Font.Color = Drawing.Color.Black
        b.Font.Size = 12
        b.Font.Bold = False
        b.Write(" " + ParameterValue)
        b.Writeln()
    End Sub

    Public Sub Write(txt As String, clr As Drawing.Color)
        b.ParagraphFormat.ClearFormatting()
        b.Font.ClearFormatting()
        b.ParagraphFormat.StyleName = "Normal"
        b.ParagraphFormat.Alignment = ParagraphAlignment.Justify
        b.Font.Color = clr
        b.Font.Size = 12

        b.ParagraphFormat.FirstLineIndent = 100
        b.Writeln(txt)

        b.ParagraphFormat.FirstLineIndent = -200
        b.ParagraphFormat.LeftIndent = 200
        b.Font.Bold = True
        b.Font.Color = Drawing.Color.Green
        b.Write("QWERTY ")
        b.Font.Bold = False
        b.Font.Color = clr
        b.Write(txt)
        b.Writeln()

        b.Writeln(txt)
    End Sub

    ''' <summary>
    ''' Writes the error section. When par.kErrors is zero it prints only the "no errors found"
    ''' line. Otherwise it prints the totals from kErrors and kServErrors, a heading, the
    ''' model-level errors, and each component's errors. WriteModelStruct must have run first,
    ''' because the component writers clone each node's MyLevel.
    ''' </summary>
    Public Sub WriteModelErrors(par As BackGroundParameter)
        b.ParagraphFormat.ClearFormatting()
        b.Font.ClearFormatting()
        b.ParagraphFormat.StyleName = "Normal"
        b.Writeln()

        ' Only the kErrors count decides this branch. The error lists are not inspected when it is
        ' zero.
        If par.kErrors = 0 Then
            b.ParagraphFormat.Alignment = ParagraphAlignment.Left
            b.ParagraphFormat.LeftIndent = pnt(20)
            b.Font.Color = Drawing.Color.Red
            b.Font.Size = 12
            b.Font.Bold = True
            b.Writeln("Ошибок не обнаружено")
        Else
            b.ParagraphFormat.Alignment = ParagraphAlignment.Left
            b.ParagraphFormat.LeftIndent = pnt(20)
            b.Font.Color = Drawing.Color.Red
            b.Font.Size = 12
            b.Font.Bold = True
            b.Write("Общее число обнаруженных ошибок:")
            b.Font.Color = Drawing.Color.Red
            b.Font.Size = 12
            b.Font.Bold = False
            b.Write(" " & Trim(Str(par.kErrors)))
            b.Writeln()
            b.Font.Color = Drawing.Color.Red
            b.Font.Size = 12
            b.Font.Bold = True
            b.Write("Из них серьезных:")
            b.Font.Color = Drawing.Color.Red
            b.Font.Size = 12
            b.Font.Bold = False
            b.Write(" " & Trim(Str(par.kServErrors)))
            b.Writeln()
            b.Writeln()


            b.ParagraphFormat.ClearFormatting()
            b.Font.ClearFormatting()
            b.ParagraphFormat.StyleName = "Normal"
            b.ParagraphFormat.Alignment = ParagraphAlignment.Center
            b.Font.Color = Drawing.Color.Black
            b.Font.Size = 12
            b.Font.Bold = True
            b.Writeln("ОШИБКИ ЦИФРОВОЙ МОДЕЛИ")
            b.Writeln()

            ' Model-level errors come before any component and have no heading.
            For i = 0 To par.MyModelDir.Errors.Errors.Count - 1
                WriteErr(par.MyModelDir.Errors.Errors(i))
            Next

            For k = 0 To par.MyModelDir.ComponentDirs.Count - 1
                Dim CompDir As ComponentDir = par.MyModelDir.ComponentDirs(k)
                WriteComponentDirErr(CompDir)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes one component's errors. The heading appears only when the component or its first
    ''' nameless subcomponent has errors. Metallotect-table errors, legend errors and the
    ''' subcomponents follow.
    ''' </summary>
    Private Sub WriteComponentDirErr(CompDir As ComponentDir)
        ' Reloads the number saved by WriteComponentDir, so the headings here match the
        ' composition section.
        tLevel = CompDir.MyLevel.Clone

        Dim OwnerTxt = "компоненты " + CompDir.Directory.MyName

        b.ParagraphFormat.ClearFormatting()
        b.Font.ClearFormatting()
        b.ParagraphFormat.StyleName = "Normal"
        b.ParagraphFormat.Alignment = ParagraphAlignment.Left

        Dim SubCompDir As SubComponentDir = Nothing
        ' Only the first subcomponent with an empty BaseName is picked. Its errors are printed
        ' under the component heading.
        For k = 0 To CompDir.SubComponentDirs.Count - 1
            Dim SCD As SubComponentDir = CompDir.SubComponentDirs(k)
            If SCD.SubCompDef.BaseName = "" Then
                SubCompDir = SCD
                Exit For
            End If
        Next
        If CompDir.Errors.Errors.Count > 0 OrElse (SubCompDir IsNot Nothing AndAlso SubCompDir.Errors.Errors.Count > 0) Then

            b.Font.Color = Drawing.Color.Gray
            b.Font.Size = 10
            b.Font.Bold = True
            b.Write(tLevel.ToStr(""))
            b.Write(" ")
            b.Font.Color = Drawing.Color.Blue
            b.Font.Size = 14
            b.Font.Bold = True
            b.Italic = True
            b.Write(CompDir.Directory.MyName)
            b.Font.Color = Drawing.Color.Green
            b.Font.Size = 12
            b.Font.Bold = True
            b.Italic = False
            b.Write(" : Компонента ЦМ")
            b.Writeln()

            If SubCompDir IsNot Nothing Then
                ' The nameless subcomponent's errors are printed before the component's own.
                For i = 0 To SubCompDir.Errors.Errors.Count - 1
                    WriteErr(SubCompDir.Errors.Errors(i))
                Next
            End If

            For i = 0 To CompDir.Errors.Errors.Count - 1
                WriteErr(CompDir.Errors.Errors(i))
            Next

            b.Writeln()
        End If

        ' Only the first element of MtTableDir is checked, and an empty collection skips this
        ' block.
        If CompDir.MtTableDir.Els.Count > 0 AndAlso CompDir.MtTableDir.Els(0).Errors.Errors.Count > 0 Then

            b.Font.Color = Drawing.Color.Gray
            b.Font.Size = 10
            b.Font.Bold = True
            b.Write(tLevel.ToStr("(M)"))
            b.Write(" ")
            b.Font.Color = Drawing.Color.Blue
            b.Font.Size = 12
            b.Font.Bold = True
            b.Write(CompDir.MTName)
            b.Font.Color = Drawing.Color.Green
            b.Font.Size = 12
            b.Font.Bold = False
            b.Write(" : таблица металлотектов")
            b.Font.Color = Drawing.Color.Green
            b.Font.Size = 12
            b.Font.Bold = False
            b.Write(" " + OwnerTxt)
            b.Writeln()

            For i = 0 To CompDir.MtTableDir.Els(0).Errors.Errors.Count - 1
                WriteErr(CompDir.MtTableDir.Els(0).Errors.Errors(i))
            Next

            b.Writeln()
        End If

        ' Legend errors are held on the component itself, so the legend line uses the component's
        ' number with "(L)".
        If CompDir.LegErrors.Errors.Count > 0 Then
            b.Font.Color = Drawing.Color.Gray
            b.Font.Size = 10
            b.Font.Bold = True
            b.Write(tLevel.ToStr("(L)"))
            b.Write(" ")
            b.Font.Color = Drawing.Color.Blue
            b.Font.Size = 12
            b.Font.Bold = True
            b.Write(CompDir.LegName)
            b.Font.Color = Drawing.Color.Green
            b.Font.Size = 12
            b.Font.Bold = True
            b.Write(" : легенда")
            b.Font.Color = Drawing.Color.Green
            b.Font.Size = 12
            b.Font.Bold = False
            b.Write(" " + OwnerTxt)
            b.Writeln()

            For i = 0 To CompDir.LegErrors.Errors.Count - 1
                WriteErr(CompDir.LegErrors.Errors(i))
            Next

            b.Writeln()
        End If

        ' Passing True tells WriteSubComponentDirErr not to print these errors again, only to walk
        ' the packages with the component as owner.
        If SubCompDir IsNot Nothing Then
            WriteSubComponentDirErr(SubCompDir, OwnerTxt, True)
        End If

        For k = 0 To CompDir.SubComponentDirs.Count - 1
            Dim SCD As SubComponentDir = CompDir.SubComponentDirs(k)
            If SCD.SubCompDef.BaseName <> "" Then
                WriteSubComponentDirErr(SCD, OwnerTxt, False)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Writes a subcomponent's errors, then those of its packages. When FlagFictSubcomponent is
    ''' set, it prints no heading or errors here, since WriteComponentDirErr already did. Otherwise
    ''' the heading and errors appear only when the list is non-empty.
    ''' </summary>
    Private Sub WriteSubComponentDirErr(SubCompDir As SubComponentDir, SubCompOwner As String, FlagFictSubcomponent As Boolean)
        tLevel = SubCompDir.MyLevel.Clone

        b.ParagraphFormat.ClearFormatting()
        b.Font.ClearFormatting()
        b.ParagraphFormat.StyleName = "Normal"

        Dim OwnerTxt As String
        If FlagFictSubcomponent Then
            OwnerTxt = SubCompOwner
        Else
            OwnerTxt = "субкомпоненты " + SubCompDir.Directory.MyName

            If SubCompDir.Errors.Errors.Count > 0 Then
                b.ParagraphFormat.Alignment = ParagraphAlignment.Left
                b.Font.Color = Drawing.Color.Gray
                b.Font.Size = 10
                b.Font.Bold = True
                b.Write(tLevel.ToStr(""))
                b.Write(" ")
                b.Font.Color = Drawing.Color.Blue
                b.Font.Size = 14
                b.Font.Bold = True
                b.Italic = True
                b.Write(SubCompDir.Directory.MyName)
                b.Font.Color = Drawing.Color.Green
                b.Font.Size = 12
                b.Font.Bold = True
                b.Italic = False
                b.Write(" : cубкомпонента")
                b.Font.Color = Drawing.Color.Green
                b.Font.Size = 12
                b.Font.Bold = False
                b.Write(" " + SubCompOwner)
                b.Writeln()

                For i = 0 To SubCompDir.Errors.Errors.Count - 1
                    WriteErr(SubCompDir.Errors.Errors(i))
                Next
            End If
        End If

        ' Each package reloads its own saved number in WritePackageDirErr.
        For k = 0 To SubCompDir.PackageDirs.Count - 1
            Dim PackageDir As PackageDir = SubCompDir.PackageDirs(k)
            WritePackageDirErr(PackageDir, OwnerTxt)
            tLevel.PlusLastLevel()
        Next

    End Sub

    ''' <summary>
    ''' Prints the package heading and errors only when the package has errors. Its tables and
    ''' themes are always visited, and each prints only when it has errors, so a table's errors can
    ''' appear without its package's heading.
    ''' </summary>
    Private Sub WritePackageDirErr(PackDir As PackageDir, PackOwner As String)
        tLevel = PackDir.MyLevel.Clone

        b.ParagraphFormat.ClearFormatting()
        b.Font.ClearFormatting()
        b.ParagraphFormat.StyleName = "Normal"
        If PackDir.Errors.Errors.Count > 0 Then
            b.ParagraphFormat.Alignment = ParagraphAlignment.Left
            b.Font.Color = Drawing.Color.Gray
            b.Font.Size = 10
            b.Font.Bold = True
            b.Write(tLevel.ToStr(""))
            b.Write(" ")
            b.Font.Color = Drawing.Color.Blue
            b.Font.Size = 13
            b.Font.Bold = True
            b.Italic = True
            b.Write(PackDir.Directory.MyName)
            b.Font.Color = Drawing.Color.Green
            b.Font.Size = 12
            b.Font.Bold = True
            b.Italic = False
            b.Write(" : пакет")
            b.Font.Color = Drawing.Color.Green
            b.Font.Size = 12
            b.Font.Bold = False
            b.Write(" " + PackOwner)
            b.Writeln()

            For i = 0 To PackDir.Errors.Errors.Count - 1
                WriteErr(PackDir.Errors.Errors(i))
            Next
        End If

        ' The package is named as owner for its children.
        Dim OwnerTxt = "пакета " + PackDir.Directory.MyName

        For k = 0 To PackDir.AddTbDirs.Els.Count - 1
            Dim AddTable As AddTableDir = PackDir.AddTbDirs.Els(k)
            WriteTableDirErr(AddTable, OwnerTxt)
        Next

        For k = 0 To PackDir.ThemeDirs.Count - 1
            Dim ThemeDir As ThemeDir = PackDir.ThemeDirs(k)
            WriteThemeDirErr(ThemeDir, OwnerTxt)
        Next

    End Sub

    ''' <summary>
    ''' Table errors use the saved number with the table's prefix. The label here is the generic
    ''' "таблица" rather than TabTypeName.
    ''' </summary>
    Private Sub WriteTableDirErr(AddTable As AddTableDir, Owner As String)
        tLevel = AddTable.MyLevel.Clone

        b.ParagraphFormat.ClearFormatting()
        b.Font.ClearFormatting()
        b.ParagraphFormat.StyleName = "Normal"
        If AddTable.Errors.Errors.Count > 0 Then
            b.ParagraphFormat.Alignment = ParagraphAlignment.Left
            b.Font.Color = Drawing.Color.Gray
            b.Font.Size = 10
            b.Font.Bold = True
            b.Write(tLevel.ToStr(AddTable.TabTypePrefix()))
            b.Write(" ")
            b.Font.Color = Drawing.Color.Blue
            b.Font.Size = 12
            b.Font.Bold = True
            b.Write(AddTable.dbfFile.MyName)
            b.Font.Color = Drawing.Color.Green
            b.Font.Size = 12
            b.Font.Bold = True
            b.Write(" : таблица")
            b.Font.Color = Drawing.Color.Green
            b.Font.Size = 12
            b.Font.Bold = False
            b.Write(" " + Owner)
            b.Writeln()
            For i = 0 To AddTable.Errors.Errors.Count - 1
                WriteErr(AddTable.Errors.Errors(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Prints theme errors in the same pattern, leaving out the owner when it is empty.
    ''' </summary>
    Private Sub WriteThemeDirErr(ThmDir As ThemeDir, Owner As String)
        tLevel = ThmDir.MyLevel.Clone

        b.ParagraphFormat.ClearFormatting()
        b.Font.ClearFormatting()
        b.ParagraphFormat.StyleName = "Normal"

        If ThmDir.Errors.Errors.Count > 0 Then
            b.ParagraphFormat.Alignment = ParagraphAlignment.Left
            b.Font.Color = Drawing.Color.Gray
            b.Font.Size = 10
            b.Font.Bold = True
            b.Write(tLevel.ToStr(""))
            b.Write(" ")
            b.Font.Color = Drawing.Color.Blue
            b.Font.Size = 12
            b.Font.Bold = True
            b.Write(ThmDir.ShapeFile.MyName)
            b.Font.Color = Drawing.Color.Green
            b.Font.Size = 12
            b.Font.Bold = True
            b.Write(" : тема")
            If Owner <> "" Then
                b.Font.Color = Drawing.Color.Green
                b.Font.Size = 12
                b.Font.Bold = False
                b.Write(" " + Owner)
            End If
            b.Writeln()

            For i = 0 To ThmDir.Errors.Errors.Count - 1
                WriteErr(ThmDir.Errors.Errors(i))
            Next
        End If
    End Sub

    Private Sub WriteErr(Err As myError)
        b.ParagraphFormat.ClearFormatting()
        b.Font.ClearFormatting()
        b.ParagraphFormat.StyleName = "Normal"
        b.ParagraphFormat.Alignment = ParagraphAlignment.Justify
        b.Font.Size = 12
        b.ParagraphFormat.FirstLineIndent = pnt(-5)
        b.ParagraphFormat.LeftIndent = pnt(10)

        Dim clr As Drawing.Color
        ' Colour follows severity: FatalError is red, ServeError dark red, Warning dark orange,
        ' and any other level dark gray.
        Select Case Err.ErrLevel
            Case myError.MyErrLevel.FatalError
                clr = Drawing.Color.Red
            Case myError.MyErrLevel.ServeError
                clr = Drawing.Color.DarkRed
            Case myError.MyErrLevel.Warning
                clr = Drawing.Color.DarkOrange
            Case Else
                clr = Drawing.Color.DarkGray
        End Select
        b.Font.Bold = True
        b.Font.Color = clr
        b.Write(Err.ErrTypeText())

        ' The error's name is appended only when it is non-empty.
        If Err.Name <> "" Then
            b.Font.Bold = True
            b.Font.Color = clr
            b.Write(" " + Err.Name)
        End If

        ' For an intError, the text from nstrs.ToStr is appended in black after "строки:"
        ' ("lines:").
        If TypeOf Err Is intError Then
            Dim _Err As intError = Err
            b.Font.Bold = False
            b.Font.Color = Drawing.Color.Black
            b.Write(" строки: " + _Err.nstrs.ToStr())
        End If

        b.Writeln()
    End Sub

    ''' <summary>
    ''' Writes the closing line, in red "interrupted by user" when FlagNormal is False and otherwise
    ''' in black "completed", then saves aDoc to ReportPath.
    ''' </summary>
    Public Sub Close(FlagNormal As Boolean)
        b.ParagraphFormat.ClearFormatting()
        b.Font.ClearFormatting()
        b.ParagraphFormat.StyleName = "Normal"
        b.ParagraphFormat.Alignment = ParagraphAlignment.Center
        b.Font.Bold = True
        b.Font.Italic = True
        b.Font.Underline = Underline.Single
        b.Font.Color = Drawing.Color.Black
        b.Font.Size = 12
        b.Writeln()
        If FlagNormal = False Then
            b.Font.Color = Drawing.Color.Red
            b.Writeln("Формирование отчета прервано пользователем")
        Else
            b.Font.Color = Drawing.Color.Black
            b.Writeln("Формирование протокола завершено")
        End If

        Try
            ' Aspose.Words chooses the output format from the path's extension.
            aDoc.Save(ReportPath)
        Catch ex As Exception
            ' A save failure is shown in a message box and not rethrown, so the caller gets no
            ' signal of it.
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the Russian "Да"/"Нет" ("yes"/"no") text used for the header parameters.
    ''' </summary>
    Private Function YesNo(Val As Boolean) As String
        If Val Then
            Return "Да"
        Else
            Return "Нет"
        End If
    End Function

    ''' <summary>
    ''' Converts millimetres to points, using one inch = 25.4 mm = 72 points. For example, pnt(10) =
    ''' 10 / 25.4 * 72 ≈ 28.35.
    ''' </summary>
    Private Function pnt(mm As Double) As Double
        Return mm / 25.4 * 72
    End Function

End Class
