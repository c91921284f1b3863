' Represents one package folder inside a subcomponent: the constructor matches its .SHP files to
' the package's theme definitions and its .DBF files to its additional-table definitions. It
' builds ThemeDir and AddTableDir entries and lists the missing mandatory ones. SetStartErrors
' converts and processes the additional tables, against the component's legend when one is
' available, and turns the missing lists into errors. SetEndErrors and DestroyAddTables act only
' once AddTbTables exists, and the geometry buffer is taken from the owning subcomponent.
Imports MapTools

Class PackageDir
    Public SubComp As SubComponentDir
    Public PackDef As PackageDef
    Public PackNmb As Integer
    Public Directory As MyDir
    Public AllShapes As MyFiles
    Public ThemeDirs As List(Of ThemeDir)
    Public MissingThemes As List(Of ThemeDef)
    Public AddTbDirs As AddTableDirs
    Public AddTbTables As AddDbfTables
    Public MissingAddTables As List(Of ModelAddTable)
    Public Errors As MyErrors
    Public MyLevel As Level

    Public Sub New(_Directory As MyDir, _SubComp As SubComponentDir, _PackDef As PackageDef, _PackNmb As Integer)
        Errors = New MyErrors(_SubComp.CompDir.Model.refParameters)
        SubComp = _SubComp
        PackDef = _PackDef
        PackNmb = _PackNmb
        Directory = _Directory
        AllShapes = Directory.FindFiles("*.SHP")
        ThemeDirs = New List(Of ThemeDir)
        MissingThemes = New List(Of ThemeDef)
        For i = 0 To PackDef.Themes.Count - 1
            Dim ThemeDef As ThemeDef = PackDef.Themes(i)
            Dim al As MyFiles = AllShapes.ShapesByThemeDef(ThemeDef, Me)
            If al.files.Count = 0 Then
                If ThemeDef.MandatoryFlag Then
                    MissingThemes.Add(ThemeDef)
                End If
            Else
                al.SortByBaseNameAndNN()
                For j = 0 To al.files.Count - 1
                    ThemeDirs.Add(New ThemeDir(al.files.Item(j), Me, ThemeDef, j))
                Next
            End If
        Next
        Dim AllDbfs As MyFiles = Directory.FindFiles("*.DBF")
        AddTbDirs = New AddTableDirs
        MissingAddTables = New List(Of ModelAddTable)
        For i = 0 To PackDef.AddTables.Count - 1
            Dim AddTable As ModelAddTable = PackDef.AddTables(i)
            Dim al As MyFiles = AllDbfs.DBFsByModelAddTable(AddTable, Directory.MyName)
            If al.files.Count = 0 Then
                If AddTable.MandatoryFlag Then
                    MissingAddTables.Add(AddTable)
                End If
            Else
                al.SortByBaseNameAndNN()
                For j = 0 To al.files.Count - 1
                    AddTbDirs.add(New AddTableDir(al.files.Item(j), AddTable, j, SubComp.CompDir.Model.refParameters))
                Next
            End If
        Next
    ' Sorts once, after the tables of every definition were added, so the order in AddTbDirs can
    ' differ from definition order.
    AddTbDirs.sort()
    End Sub

    Default Public ReadOnly Property rBuffer(ByVal GeometryPrecision As Double) As Double
        Get
            ' Uses SubComponentDir's default property, so the buffer depends on the subcomponent's
            ' georeferencing, scale and data units, not on anything in the package.
            Return SubComp(GeometryPrecision)
        End Get
    End Property
    ''' <summary>
    ''' Unlike the subcomponent's roll-up, this includes each additional table's own errors besides
    ''' the package's list.
    ''' </summary>
    Friend Function MaxErrLevel() As myError.MyErrLevel
        Dim MaxErr As myError.MyErrLevel = Errors.MaxErrLevel()
        For Each el In AddTbDirs.Els
            MaxErr = Math.Max(MaxErr, el.Errors.MaxErrLevel())
        Next
        Return MaxErr
    End Function

    Public Sub SetStartErrors()
        Dim Legend As LegendTable = Nothing
        Dim CompDir As ComponentDir = SubComp.CompDir
        ' The legend is passed only when the component found a legend file, has already built
        ' CompLegend (its SetStartErrors must have run) and the table status is not NotFound;
        ' otherwise conversion gets Nothing.
        If CompDir.LegName <> "" Then
            If CompDir.CompLegend IsNot Nothing Then
                If CompDir.CompLegend.TabStatus <> dbfTable.TabStatusType.NotFound Then
                    Legend = CompDir.CompLegend
                End If
            End If
        End If
        AddTbTables = AddTbDirs.Convert2AddDbfTables(SubComp.CompDir.Model.refParameters, SubComp.CompDir.Model.Model.MyEBZ, Legend, False)
        AddTbTables.Process(myError.MyTestLevel.Package)

        For i = 0 To MissingAddTables.Count - 1
            ' A missing table's reported name is derived from the package BaseName given as
            ' argument.
            Dim ErrName As String = MissingAddTables(i).BaseName(PackDef.BaseName)
            Errors.AddError(New myError(myError.MyTestLevel.Package, myError.MyErrLevel.ServeError, myError.MyErrType.MissingAddTable, ErrName))
        Next
        For i = 0 To MissingThemes.Count - 1
            Dim ErrName As String = MissingThemes(i).BaseName
            Errors.AddError(New myError(myError.MyTestLevel.Package, myError.MyErrLevel.ServeError, myError.MyErrType.MissingTheme, ErrName))
        Next
    End Sub


    Friend Sub SetEndErrors()
        If AddTbTables Is Nothing Then Return
        AddTbTables.NotRefErrors(myError.MyTestLevel.Package)
    End Sub

    ''' <summary>
    ''' Calls CleanTB and forces a collection; AddTbTables stays assigned, so the Nothing checks
    ''' here and in SetEndErrors still see it.
    ''' </summary>
    Public Sub DestroyAddTables()
        If AddTbTables Is Nothing Then Return
        AddTbTables.CleanTB()
        GC.Collect()
    End Sub
End Class
