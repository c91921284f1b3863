''' <summary>
''' Wraps folders and files found on disk and matches them against component, subcomponent, package,
''' theme and additional-table definitions. Each successful Matches call marks the entry Processed
''' and stores its base name and parsed name parameters, so the filter methods of MyDirs and MyFiles
''' skip entries that an earlier definition already claimed. Parent folders must be matched before
''' their children, because prefix checks read the parent's parsed prefix. The file also sorts
''' matched entries by base name and numeric parts, builds DBF table wrappers for additional tables,
''' groups integer IDs by class into filter strings, and resolves theme border links.
''' </summary>
Friend Class AddTableDir
    Public TbDef As ModelAddTable
    Public TbNmb As Integer
    Public dbfFile As MyFile
    Public Errors As MyErrors

    Public MyLevel As Level

    Public Sub New(_dbfFile As MyFile, _TbDef As ModelAddTable, _TbNmb As Integer, par As BackGroundParameter)
        Errors = New MyErrors(par)
        TbDef = _TbDef
        TbNmb = _TbNmb
        dbfFile = _dbfFile
    End Sub

    ''' <summary>
    ''' Delegates to the shared error collection, so errors added through a table built by
    ''' Convert2AddDbfTable also count here.
    ''' </summary>
    Friend Function MaxErrLevel() As myError.MyErrLevel
        Return Errors.MaxErrLevel()
    End Function

    ''' <summary>
    ''' Both additional-table kinds share the "(D)" prefix, and any unlisted table type gets "(?)";
    ''' TabTypeName below follows the same case split.
    ''' </summary>
    Friend Function TabTypePrefix() As String
        Select Case TbDef.TabType
            Case ModelDef.TbType.CompTB
                Return "(C)"
            Case ModelDef.TbType.AggrTB
                Return "(A)"
            Case ModelDef.TbType.AddTB_WithNotUniqueID, ModelDef.TbType.AddTB_WithUniqueID
                Return "(D)"
            Case ModelDef.TbType.MT
                Return "(M)"
            Case Else
                Return "(?)"
        End Select
    End Function

    Friend Function TabTypeName() As String
        Select Case TbDef.TabType
            Case ModelDef.TbType.CompTB
                Return "таблица компонент"
            Case ModelDef.TbType.AggrTB
                Return "таблица составных объектов"
            Case ModelDef.TbType.AddTB_WithNotUniqueID, ModelDef.TbType.AddTB_WithUniqueID
                Return "таблица доп. атрибутики"
            Case ModelDef.TbType.MT
                Return "таблица металлотектов"
            Case Else
                Return "?????????????"
        End Select
    End Function

    ''' <summary>
    ''' Builds an AddDbfTable for this file. Each attribute definition of TbDef is translated in
    ''' order into an AttrProcessingClass, and the resulting list, the EBZ and the legend are passed
    ''' to the dbfTable constructor with the file path and flags from par.
    ''' </summary>
    Friend Function Convert2AddDbfTable(par As BackGroundParameter, MyEBZ As EBZ, MyLegend As LegendTable, Optional ByVal FlagSetDos As Boolean = False) As AddDbfTable
        Dim adt As AddDbfTable
        Dim FlagDos As Boolean
        Dim tempLprocAttrs As List(Of AttrProcessingClass)
        adt = New AddDbfTable(TbDef, Nothing)
        ' Assigns the same MyErrors object rather than a new one, so errors reported through adt
        ' land in this directory's collection and affect MaxErrLevel.
        adt.Errors = Errors
        FlagDos = par.FlagDOSLegend
        ' The DOS-legend setting from par is used only when the caller opts in. For example, with
        ' par.FlagDOSLegend True and FlagSetDos omitted, FlagDos ends up False.
        If Not FlagSetDos Then FlagDos = False
        tempLprocAttrs = New List(Of AttrProcessingClass)
        Dim j As Integer
        Dim tempAttrProcessingClass As AttrProcessingClass
        Dim AttrDef As ModelAttrDef
        For j = 0 To TbDef.Attributes.Count - 1
            AttrDef = TbDef.Attributes.Item(j)
            tempAttrProcessingClass = AttrProcessingClass.Translate2AttrProcessingClass(AttrDef, MyEBZ, MyLegend, False)
            tempLprocAttrs.Add(tempAttrProcessingClass)
        Next
        adt.TB = New dbfTable(dbfFile.MyPath, FlagDos, True, par.FlagRigorousTypeCheck, TbDef.TabType, tempLprocAttrs, MyEBZ, MyLegend, Nothing)
        Return adt
    End Function

End Class

''' <summary>
''' Describes one folder: its full path, its last path segment and its parent path, plus the match
''' state that is filled in by the first Matches overload that succeeds.
''' </summary>
Friend Class MyDir
    Public MyPath As String
    Public MyName As String
    Public MyParent As String

    Public Processed As Boolean
    Public BaseName As String
    Public NamePars As TmpltParameters


    Public Sub New(_MyPath As String)
        MyPath = _MyPath
        MyName = IO.Path.GetFileName(MyPath)
        MyParent = IO.Path.GetDirectoryName(MyPath)
        Processed = False
        BaseName = ""
        NamePars = Nothing
    End Sub

    ''' <summary>
    ''' Component folders are checked only against the name template, with no prefix rule. A failed
    ''' parse leaves Processed, BaseName and NamePars unchanged.
    ''' </summary>
    Public Function Matches(CompDef As ComponentDef) As Boolean
        Dim TmPars As New TmpltParameters(Nothing, 0, "", "")
        If CompDef.NameTmpl.NameParse(MyName, CompDef.BaseName, TmPars) Then
            Processed = True
            BaseName = CompDef.BaseName
            NamePars = TmPars
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' After the template parse, the prefix rule decides acceptance. None and FreePfx always pass,
    ''' and CompPfx needs the parent component folder's parsed prefix. Any other prefix type is
    ''' rejected at this level, even though the name parsed.
    ''' </summary>
    Public Function Matches(SubCompDef As SubComponentDef, ParentComp As ComponentDir) As Boolean
        Dim TmPars As New TmpltParameters(Nothing, 0, "", "")
        If SubCompDef.NameTmpl.NameParse(MyName, SubCompDef.BaseName, TmPars) Then
            Dim FlagPrefixOk As Boolean
            Select Case SubCompDef.NameTmpl.PrefixTp
                Case NameTemplate.PrefixType.None
                    FlagPrefixOk = True
                Case NameTemplate.PrefixType.FreePfx
                    FlagPrefixOk = True
                Case NameTemplate.PrefixType.CompPfx
                    ' Case-insensitive comparison, so a parent prefix "ab" accepts "AB". The
                    ' parent folder must already have matched, or its NamePars is Nothing.
                    FlagPrefixOk = (ParentComp.Directory.NamePars.Prefix.ToUpper() = TmPars.Prefix.ToUpper())
                Case Else
                    FlagPrefixOk = False
            End Select
            If FlagPrefixOk Then
                Processed = True
                BaseName = SubCompDef.BaseName
                NamePars = TmPars
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' The package version adds SubCompPfx, which compares against the parent subcomponent's
    ''' prefix. CompPfx reaches the component through the subcomponent's CompDir.
    ''' </summary>
    Public Function Matches(PackDef As PackageDef, ParentSubcomp As SubComponentDir) As Boolean
        Dim TmPars As New TmpltParameters(Nothing, 0, "", "")
        If PackDef.NameTmpl.NameParse(MyName, PackDef.BaseName, TmPars) Then
            Dim FlagPrefixOk As Boolean
            Select Case PackDef.NameTmpl.PrefixTp
                Case NameTemplate.PrefixType.None
                    FlagPrefixOk = True
                Case NameTemplate.PrefixType.FreePfx
                    FlagPrefixOk = True
                Case NameTemplate.PrefixType.CompPfx
                    FlagPrefixOk = (ParentSubcomp.CompDir.Directory.NamePars.Prefix.ToUpper() = TmPars.Prefix.ToUpper())
                Case NameTemplate.PrefixType.SubCompPfx
                    FlagPrefixOk = (ParentSubcomp.Directory.NamePars.Prefix.ToUpper() = TmPars.Prefix.ToUpper())
                Case Else
                    FlagPrefixOk = False
            End Select
            If FlagPrefixOk Then
                Processed = True
                BaseName = PackDef.BaseName
                NamePars = TmPars
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Lists only the files directly inside this folder, using "*.*" when no pattern is given.
    ''' Entries carrying the Directory attribute are filtered out, and each file becomes a fresh,
    ''' unprocessed MyFile.
    ''' </summary>
    Public Function FindFiles(Optional searchPattern As String = "") As MyFiles
        Dim myFiles As New MyFiles
        Dim SearchString As String
        SearchString = "*.*"
        If (searchPattern <> "") Then SearchString = searchPattern
        Dim di As New IO.DirectoryInfo(MyPath)
        Dim aryFi As IO.FileInfo() = di.GetFiles(SearchString)
        Dim fi As IO.FileInfo
        For Each fi In aryFi
            If (fi.Attributes And IO.FileAttributes.Directory) = 0 Then myFiles.files.Add(New MyFile(fi.FullName))
        Next
        Return myFiles
    End Function

End Class

''' <summary>
''' A list of folders, filled with the direct subfolders of a path or with a filtered subset
''' returned by the Folders methods.
''' </summary>
Friend Class MyDirs
    Public dirs As List(Of MyDir)
    Public Sub New()
        dirs = New List(Of MyDir)
    End Sub
    ''' <summary>
    ''' Reads immediate subdirectories only, without recursion, in the order GetDirectories returns
    ''' them.
    ''' </summary>
    Public Sub New(ParentDir As String)
        dirs = New List(Of MyDir)
        Dim di As New IO.DirectoryInfo(ParentDir)
        Dim diArr As IO.DirectoryInfo() = di.GetDirectories()
        Dim dri As IO.DirectoryInfo
        For Each dri In diArr
            dirs.Add(New MyDir(dri.FullName))
        Next
    End Sub

    ''' <summary>
    ''' Returns a new MyDirs holding the same MyDir objects. Because Matches sets Processed on each
    ''' hit, a folder claimed by one definition is skipped by every later call on this list, so the
    ''' order of calls decides which definition wins a folder whose name fits several.
    ''' </summary>
    Public Function FoldersByCompDef(CompDef As ComponentDef) As MyDirs
        Dim tempDirsList As List(Of MyDir)
        tempDirsList = New List(Of MyDir)
        For Each curDir As MyDir In dirs
            If curDir.Processed Then
                'do nothing
            ElseIf curDir.Matches(CompDef) Then
                tempDirsList.Add(curDir)
            Else
                'do nothing
            End If
        Next

        Dim TempMyDirs As New MyDirs
        TempMyDirs.dirs = tempDirsList
        Return TempMyDirs
    End Function

    ''' <summary>
    ''' Same claim-once filtering as FoldersByCompDef, with the prefix rule checked against
    ''' ParentComp.
    ''' </summary>
    Public Function FoldersBySubCompDef(SubComp As SubComponentDef, ParentComp As ComponentDir) As MyDirs
        Dim tempDirsList As List(Of MyDir)
        tempDirsList = New List(Of MyDir)
        For Each curDir As MyDir In dirs
            If curDir.Processed Then
                'do nothing
            ElseIf curDir.Matches(SubComp, ParentComp) Then
                tempDirsList.Add(curDir)
            Else
                'do nothing
            End If
        Next

        Dim TempMyDirs As New MyDirs
        TempMyDirs.dirs = tempDirsList
        Return TempMyDirs
    End Function

    ''' <summary>
    ''' Same claim-once filtering, with prefix rules that can reach both the parent subcomponent and
    ''' its component.
    ''' </summary>
    Public Function FoldersByPackDef(Pack As PackageDef, ParentSubcomp As SubComponentDir) As MyDirs
        Dim tempDirsList As List(Of MyDir)
        tempDirsList = New List(Of MyDir)
        For Each curDir As MyDir In dirs
            If curDir.Processed Then
                'do nothing
            ElseIf curDir.Matches(Pack, ParentSubcomp) Then
                tempDirsList.Add(curDir)
            Else
                'do nothing
            End If
        Next

        Dim TempMyDirs As New MyDirs
        TempMyDirs.dirs = tempDirsList
        Return TempMyDirs
    End Function

    ''' <summary>
    ''' Sorts in place, so later iteration over dirs follows base name and then the numeric parts of
    ''' the name.
    ''' </summary>
    Public Sub SortByBaseNameAndNN()
        dirs.Sort(AddressOf CompareDirsBaseNameAndNN)
    End Sub

    ''' <summary>
    ''' When both folders have a base name and parsed parameters, the base names are compared first,
    ''' and on a tie the NN values are compared numerically in order. The loop runs over x's NN
    ''' count and indexes y's NN at the same positions. For example, NN (1,10) against (1,2) gives 0
    ''' and then 8, so the first sorts after, unlike the string order of "10" and "2". Without both
    ''' base names and parameters, the plain folder names are compared instead.
    ''' </summary>
    Private Shared Function CompareDirsBaseNameAndNN(x As MyDir, y As MyDir) As Integer
        Dim rv As Integer
        If x.BaseName <> "" And y.BaseName <> "" And x.NamePars IsNot Nothing And y.NamePars IsNot Nothing Then
            rv = [String].Compare(x.BaseName, y.BaseName)
            If rv = 0 Then
                For k As Integer = 0 To x.NamePars.NN.Count - 1
                    rv = x.NamePars.NN(k) - y.NamePars.NN(k)
                    If rv <> 0 Then Exit For
                Next
            End If
        Else
            rv = [String].Compare(x.MyName, y.MyName)
        End If

        ' Reduces the raw difference or string comparison to -1, 0 or 1.
        If rv = 0 Then Return 0
        If rv > 0 Then
            Return 1
        Else
            Return -1
        End If
    End Function

End Class

''' <summary>
''' Describes one file. MyName excludes the extension, which is kept separately in MyExt with its
''' leading dot, so template matching sees only the bare name.
''' </summary>
Friend Class MyFile
    Public MyPath As String
    Public MyName As String
    Public MyExt As String
    Public MyParent As String

    Public Processed As Boolean
    Public BaseName As String
    Public NamePars As TmpltParameters


    Public Sub New(_MyPath As String)
        MyPath = _MyPath
        MyName = IO.Path.GetFileNameWithoutExtension(MyPath)
        MyExt = IO.Path.GetExtension(MyPath)
        MyParent = IO.Path.GetDirectoryName(MyPath)
        Processed = False
        BaseName = ""
        NamePars = Nothing
    End Sub

    ''' <summary>
    ''' Themes allow one more prefix level than packages. PackPfx compares against the package
    ''' folder, while SubCompPfx and CompPfx walk up through ParentPack.SubComp and its CompDir.
    ''' </summary>
    Public Function Matches(TmDef As ThemeDef, ParentPack As PackageDir) As Boolean
        Dim TmPars As New TmpltParameters(Nothing, 0, "", "")
        If TmDef.NameTmpl.NameParse(MyName, TmDef.BaseName, TmPars) Then
            Dim FlagPrefixOk As Boolean
            Select Case TmDef.NameTmpl.PrefixTp
                Case NameTemplate.PrefixType.None
                    FlagPrefixOk = True
                Case NameTemplate.PrefixType.FreePfx
                    FlagPrefixOk = True
                Case NameTemplate.PrefixType.CompPfx
                    FlagPrefixOk = (ParentPack.SubComp.CompDir.Directory.NamePars.Prefix.ToUpper() = TmPars.Prefix.ToUpper())
                Case NameTemplate.PrefixType.SubCompPfx
                    FlagPrefixOk = (ParentPack.SubComp.Directory.NamePars.Prefix.ToUpper() = TmPars.Prefix.ToUpper())
                Case NameTemplate.PrefixType.PackPfx
                    FlagPrefixOk = (ParentPack.Directory.NamePars.Prefix.ToUpper() = TmPars.Prefix.ToUpper())
                Case Else
                    FlagPrefixOk = False
            End Select
            If FlagPrefixOk Then
                Processed = True
                BaseName = TmDef.BaseName
                NamePars = TmPars
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Table files are matched without a template, by case-insensitive equality of the bare name
    ''' with the table's base name for the given parent. For example, "ABC.dbf" matches a base name
    ''' "abc". On success the file's own name becomes its BaseName.
    ''' </summary>
    Public Function Matches(TbDef As ModelAddTable, ParentName As String) As Boolean
        If MyName.ToUpper() = TbDef.BaseName(ParentName).ToUpper() Then
            Processed = True
            BaseName = MyName
            NamePars = New TmpltParameters(Nothing, 0, MyName, "")
            Return True
        Else
            Return False
        End If
    End Function

End Class

''' <summary>
''' A list of files with filters that mirror MyDirs: each filter returns a new list of the same
''' MyFile objects and claims them through Processed.
''' </summary>
Friend Class MyFiles
    Public files As List(Of MyFile)
    Public Sub New()
        files = New List(Of MyFile)
    End Sub

    ''' <summary>
    ''' Files already claimed by an earlier theme or table definition are skipped, so one file is
    ''' returned for at most one definition.
    ''' </summary>
    Public Function ShapesByThemeDef(Theme As ThemeDef, ParentPack As PackageDir) As MyFiles
        Dim tempFilesList As List(Of MyFile)
        tempFilesList = New List(Of MyFile)
        For Each curFile As MyFile In files
            If curFile.Processed Then
                'do nothing
            ElseIf curFile.Matches(Theme, ParentPack) Then
                tempFilesList.Add(curFile)
            Else
                'do nothing
            End If
        Next

        Dim TempMyFiles As New MyFiles
        TempMyFiles.files = tempFilesList
        Return TempMyFiles
    End Function

    ''' <summary>
    ''' Same claim-once filtering for additional-table files, matched by exact name rather than by
    ''' template.
    ''' </summary>
    Public Function DBFsByModelAddTable(TbDef As ModelAddTable, ParentName As String) As MyFiles
        Dim tempFilesList As List(Of MyFile)
        tempFilesList = New List(Of MyFile)
        For Each curFile As MyFile In files
            If curFile.Processed Then
                'do nothing
            ElseIf curFile.Matches(TbDef, ParentName) Then
                tempFilesList.Add(curFile)
            Else
                'do nothing
            End If
        Next

        Dim TempMyFiles As New MyFiles
        TempMyFiles.files = tempFilesList
        Return TempMyFiles
    End Function


    ''' <summary>
    ''' Uses the same ordering rule as MyDirs, applied to file names without extensions.
    ''' </summary>
    Public Sub SortByBaseNameAndNN()
        files.Sort(AddressOf CompareFilesBaseNameAndNN)
    End Sub

    ''' <summary>
    ''' Same comparison as the folder version: base name, then NN values in order, with a fallback
    ''' to the bare file name, reduced to -1, 0 or 1.
    ''' </summary>
    Private Shared Function CompareFilesBaseNameAndNN(x As MyFile, y As MyFile) As Integer
        Dim rv As Integer
        If x.BaseName <> "" And y.BaseName <> "" And x.NamePars IsNot Nothing And y.NamePars IsNot Nothing Then
            rv = [String].Compare(x.BaseName, y.BaseName)
            If rv = 0 Then
                For k As Integer = 0 To x.NamePars.NN.Count - 1
                    rv = x.NamePars.NN(k) - y.NamePars.NN(k)
                    If rv <> 0 Then Exit For
                Next
            End If
        Else
            rv = [String].Compare(x.MyName, y.MyName)
        End If

        If rv = 0 Then Return 0
        If rv > 0 Then
            Return 1
        Else
            Return -1
        End If
    End Function


End Class

''' <summary>
''' Collects the IDs recorded for one class ID. kObjects goes up on every Add, so it equals the
''' number of Add calls whatever nstrList does with repeated IDs.
''' </summary>
Friend Class BcodeOIDs
    Public BcodeClassID As Integer
    Public kObjects As Integer
    Public OIDs As nstrList

    Public Sub New(_BcodeClassID As Integer)
        BcodeClassID = _BcodeClassID
        kObjects = 0
        OIDs = New nstrList
    End Sub

    Public Sub Add(ByVal strID As Integer)
        kObjects = kObjects + 1
        OIDs.Add(strID)
    End Sub
End Class


''' <summary>
''' Groups IDs by class. kRecs is the total record count that the Filter property compares against,
''' and AttrName defaults to "OID".
''' </summary>
Friend Class OIDsClassification
    Public kRecs As Integer
    Public AttrName As String
    Public Els As List(Of BcodeOIDs)
    Public Sub New(Optional ByVal _kRrecs As Integer = 0, Optional _AttrName As String = "OID")
        kRecs = _kRrecs
        AttrName = _AttrName
        Els = New List(Of BcodeOIDs)
    End Sub

    ''' <summary>
    ''' Gathers IDs from every class when BcodesClassIds is Nothing, or only from the listed
    ''' classes. It returns the text "Nothing" when none were gathered and "" when the gathered
    ''' count equals kRecs. Otherwise it returns the IDs sorted ascending and comma-joined. For
    ''' example, with class 1 holding 5 and 3, class 2 holding 9, kRecs 10 and a request for [1],
    ''' the result is "3,5".
    ''' </summary>
    Default Public ReadOnly Property Filter(BcodesClassIds As List(Of Integer)) As String
        Get
            Dim TempSL As List(Of Integer)
            TempSL = New List(Of Integer)
            Dim kTemp As Integer
            kTemp = 0
            If BcodesClassIds Is Nothing Then
                For Each obb In Els
                    kTemp = kTemp + obb.kObjects
                    Dim LL As List(Of Integer)
                    LL = obb.OIDs.SimpleList
                    For j = 0 To LL.Count - 1
                        TempSL.Add(LL.Item(j))
                    Next
                Next
            Else
                For Each ObbCls In Els
                    For Each BcCls As Integer In BcodesClassIds
                        If ObbCls.BcodeClassID = BcCls Then
                            kTemp = kTemp + ObbCls.kObjects
                            Dim LL As List(Of Integer)
                            LL = ObbCls.OIDs.SimpleList
                            For j = 0 To LL.Count - 1
                                TempSL.Add(LL.Item(j))
                            Next
                            ' Stops after the first requested ID that fits, so a class listed
                            ' twice in BcodesClassIds is not added twice.
                            Exit For
                        End If
                    Next
                Next
            End If
            ' The empty check comes first, so with kRecs 0 and nothing gathered the result is
            ' "Nothing" rather than "".
            If TempSL.Count = 0 Then Return "Nothing"
            If kTemp = kRecs Then Return ""
            TempSL.Sort()
            Dim ss As String
            ss = ""
            For j = 0 To TempSL.Count - 1
                If ss <> "" Then ss = ss + ","
                ' Str puts a leading space before non-negative numbers, and Trim removes it so the
                ' list has no spaces.
                ss = ss + Trim(Str(TempSL.Item(j)))
            Next
            Return ss
        End Get
    End Property

    ''' <summary>
    ''' Finds the class entry by a linear search and creates it on first use, so Els keeps classes
    ''' in first-seen order with one entry per class ID.
    ''' </summary>
    Public Sub Add(ByVal BcodeClassID As Integer, ByVal strID As Integer)
        Dim bcl As BcodeOIDs
        bcl = Nothing
        For j = 0 To Els.Count - 1
            If Els.Item(j).BcodeClassID = BcodeClassID Then
                bcl = Els.Item(j)
                Exit For
            End If
        Next
        If bcl Is Nothing Then
            bcl = New BcodeOIDs(BcodeClassID)
            Els.Add(bcl)
        End If
        bcl.Add(strID)
    End Sub

End Class

''' <summary>
''' Each inner list holds the ThemeDir results that FindThemeRef returned for one linked object of a
''' border link.
''' </summary>
Friend Class ThemeLink
    Public LinkedObjects As List(Of List(Of ThemeDir))

    Public Sub New()
        LinkedObjects = New List(Of List(Of ThemeDir))
    End Sub
End Class

Friend Class ThemeAllLinks
    Public ObjLinks As List(Of ThemeLink)

    ''' <summary>
    ''' Builds one ThemeLink per border link in the theme definition and leaves ObjLinks empty when
    ''' the definition has no BorderRefs. Each lookup result is added as returned, including
    ''' Nothing, which IsSkip tolerates.
    ''' </summary>
    Public Sub New(fThemeDir As ThemeDir)
        ObjLinks = New List(Of ThemeLink)
        Dim ThLnk As ThemeLink
        Dim BorderObjLink As ThemeObjLink

        If fThemeDir.TmDef.BorderRefs Is Nothing Then
            Exit Sub
        Else
            For k = 0 To fThemeDir.TmDef.BorderRefs.ObjLinks.Count - 1
                BorderObjLink = fThemeDir.TmDef.BorderRefs.ObjLinks.Item(k)
                ThLnk = New ThemeLink
                For KK = 0 To BorderObjLink.LinkedObjects.Count - 1
                    Dim LinkedObjectDir = fThemeDir.FindThemeRef(BorderObjLink.LinkedObjects.Item(KK).TREF)
                    ThLnk.LinkedObjects.Add(LinkedObjectDir)
                Next
                ObjLinks.Add(ThLnk)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns False as soon as any resolved ThemeDir is found. It returns True when ObjLinks is
    ''' Nothing, empty, or holds only Nothing entries at every level.
    ''' </summary>
    Function IsSkip() As Boolean
        If ObjLinks Is Nothing Then Return True
        For Each thLnk In ObjLinks
            If thLnk IsNot Nothing AndAlso thLnk.LinkedObjects IsNot Nothing Then
                For Each tdirs In thLnk.LinkedObjects
                    If tdirs IsNot Nothing Then
                        For Each Tdir In tdirs
                            If Tdir IsNot Nothing Then Return False
                        Next
                    End If
                Next
            End If
        Next
        Return True

    End Function


End Class
