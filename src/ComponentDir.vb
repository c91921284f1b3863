' Builds one component of a model folder tree: it locates the component's leg_ legend table and,
' for legend type LegendWithIndexAndIDF, its mt_ table, then splits its subfolders into
' SubComponentDir objects by the definition's subcomponents. Construction only discovers files and
' records missing mandatory subcomponents. Tables are opened later by SetStartErrors, which must
' run before SetEndErrors and before packages look up CompLegend. Error levels roll up through
' MaxErrLevel from the component's own lists, the mt_ table and every subcomponent, and scale
' falls back to the model's when the definition gives zero.
Imports MapTools

Class ComponentDir
    Public Model As ModelDir
    Public CompDef As ComponentDef
    Public CompNmb As Integer
    Public Directory As MyDir
    Public LegName As String
    Public LegPath As String
    Public MTName As String
    Public MTPath As String
    Public AllDirs As MyDirs
    Public SubComponentDirs As List(Of SubComponentDir)
    Public MissingSubComponents As List(Of SubComponentDef)
    Public CompLegend As LegendTable
    Public MtTableDir As AddTableDirs
    Public MTTbTables As AddDbfTables
    Public MyLevel As Level
    Public Errors As MyErrors
    Public LegErrors As MyErrors
    Public Sub New(_Directory As MyDir, _Model As ModelDir, _CompDef As ComponentDef, _CompNmb As Integer)
        Errors = New MyErrors(_Model.refParameters)
        LegErrors = New MyErrors(_Model.refParameters)
        Model = _Model
        CompDef = _CompDef
        CompNmb = _CompNmb
        Directory = _Directory
        LegName = "leg_" + Directory.MyName
        LegPath = Directory.MyPath + "\" + LegName + ".dbf"
        ' LegPath is kept even when the file is absent, so SetStartErrors can still name the
        ' missing file; an empty LegName is the only marker of absence.
        If Not IO.File.Exists(LegPath) Then
            LegName = ""
        End If
        CompLegend = Nothing
        '--Legend
        MtTableDir = New AddTableDirs
        '-----mt_
        MTTbTables = New AddDbfTables
        If CompDef.LegendType = ModelDef.TbType.LegendWithIndexAndIDF Then
            MTName = "mt_" + Directory.MyName
            MTPath = Directory.MyPath + "\" + MTName + ".dbf"
            If Not IO.File.Exists(MTPath) Then
                MTName = ""
            Else
                ' The mt_ table is registered as a non-mandatory additional table with Id 0,
                ' number 0 and the attributes from LegendTable.MTModelAttrs, so it goes through
                ' the same AddTableDirs conversion as package tables.
                Dim rModelAddTable As New ModelAddTable
                rModelAddTable.Id = 0
                rModelAddTable.MandatoryFlag = False
                rModelAddTable.NameSuffix = ""
                rModelAddTable.TabType = ModelDef.TbType.MT
                rModelAddTable.Attributes = LegendTable.MTModelAttrs()
                MtTableDir.add(New AddTableDir(New MyFile(MTPath), rModelAddTable, 0, Model.refParameters))
            End If
        Else
            MTName = ""
            MTPath = ""
        End If

        AllDirs = New MyDirs(Directory.MyPath)
        SubComponentDirs = New List(Of SubComponentDir)
        MissingSubComponents = New List(Of SubComponentDef)

        Dim i As Integer
        Dim SubDef As SubComponentDef
        Dim cs As MyDirs
        Dim j As Integer

        If CompDef.SubComponents IsNot Nothing Then

            ' Named subcomponents come first: each definition with a BaseName gets one
            ' SubComponentDir per matching folder, numbered 0, 1, ... in sorted order, and a
            ' mandatory definition with no folder is only listed here and reported in
            ' SetStartErrors.
            For i = 0 To CompDef.SubComponents.Count - 1
                SubDef = CompDef.SubComponents(i)
                If SubDef.BaseName <> "" Then
                    cs = AllDirs.FoldersBySubCompDef(SubDef, Me)
                    If cs.dirs.Count = 0 Then
                        If SubDef.MandatoryFlag Then
                            MissingSubComponents.Add(SubDef)
                        End If
                    Else
                        cs.SortByBaseNameAndNN()
                        For j = 0 To cs.dirs.Count - 1
                            Dim cSub As New MyDirs(cs.dirs(j).MyPath)
                            SubComponentDirs.Add(New SubComponentDir(cs.dirs(j), Me, cSub, SubDef, j))
                        Next
                    End If
                End If
            Next

            ' Runs after the named pass and gathers only folders whose Processed flag is still
            ' false, wrapping them in a SubComponentDir over the component's own directory;
            ' Insert(0) puts it ahead of named ones, and with several unnamed definitions the last
            ' one ends up first.
            For i = 0 To CompDef.SubComponents.Count - 1
                SubDef = CompDef.SubComponents(i)
                If SubDef.BaseName = "" Then
                    Dim cs1 As New MyDirs
                    For Each rdir In AllDirs.dirs
                        If Not rdir.Processed Then
                            cs1.dirs.Add(rdir)
                        End If
                    Next
                    SubComponentDirs.Insert(0, New SubComponentDir(Directory, Me, cs1, SubDef, 0))
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Example: CompDef.Scale 0 and model Scale 50 give 50, while CompDef.Scale 25 gives 25
    ''' whatever the model says; rScale then turns 50 into 50000.0.
    ''' </summary>
    Public ReadOnly Property iScale() As Integer
        Get
            If CompDef.Scale = 0 Then
                Return Model.iScale
            Else
                Return CompDef.Scale
            End If
        End Get
    End Property
    Public ReadOnly Property rScale() As Double
        Get
            Return CDbl(iScale()) * 1000
        End Get
    End Property
    ''' <summary>
    ''' Enum values are compared numerically, so the result is the highest level among the
    ''' component's own errors, legend errors, the mt_ table directory and each subcomponent.
    ''' </summary>
    Friend Function MaxErrLevel() As myError.MyErrLevel
        Dim MaxErr As myError.MyErrLevel = Errors.MaxErrLevel()
        MaxErr = Math.Max(MaxErr, LegErrors.MaxErrLevel())
        MaxErr = Math.Max(MaxErr, MtTableDir.MaxErrLevel())
        For Each el In SubComponentDirs
            MaxErr = Math.Max(MaxErr, el.MaxErrLevel())
        Next
        Return MaxErr
    End Function

    Friend Sub SetStartErrors()
        If LegName = "" Then
            Errors.AddError(New myError(myError.MyTestLevel.Component, myError.MyErrLevel.FatalError, myError.MyErrType.MissingLegendFile, IO.Path.GetFileName(LegPath)))
            CompLegend = Nothing
        Else
            ' The mt_ tables are converted and processed before the legend is built because their
            ' Els are handed to the LegendTable constructor; without an mt_ file MtTableDir is
            ' empty.
            MTTbTables = MtTableDir.Convert2AddDbfTables(Model.refParameters, Model.Model.MyEBZ, Nothing, True)
            MTTbTables.Process(myError.MyTestLevel.Component)
            CompLegend = New LegendTable(LegPath, Model.refParameters.FlagDOSLegend, Model.refParameters.FlagRusNumLegend, Model.refParameters.FlagRigorousTypeCheck, Model.Model.MyEBZ, CompDef.LegendType, CompDef.LegendBcodeRestriction, CompDef.LegendIndexConditions, MTTbTables.Els)
            CompLegend.Process(LegErrors, myError.MyTestLevel.Component, Model.refParameters.FlagRigorousTypeCheck)
        End If
        Dim ErrName As String
        For i = 0 To MissingSubComponents.Count - 1
            ErrName = MissingSubComponents(i).BaseName
            Errors.AddError(New myError(myError.MyTestLevel.Component, myError.MyErrLevel.ServeError, myError.MyErrType.MissingSubComponent, ErrName))
        Next
    End Sub
    Friend Sub SetEndErrors()
        ' Does nothing unless SetStartErrors built a legend, and this early exit also skips the
        ' mt_ check.
        If CompLegend Is Nothing Then Exit Sub
        CompLegend.NotRefErrors(LegErrors, myError.MyTestLevel.Component)
        If MTTbTables Is Nothing Then Exit Sub
        MTTbTables.NotRefErrors(myError.MyTestLevel.Component)
    End Sub

End Class
