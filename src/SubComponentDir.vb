' Holds one subcomponent: it picks the package definitions that apply according to PackagesSrc,
' matches them against the folders it was given and builds a PackageDir for each match. Its scale
' and buffer depend on FlagGeoReferenced. Georeferenced subcomponents inherit scale from the
' component and model, while the others get -1 and work in data units. FindTopoSubComponent links
' a non-topo subcomponent to the matching subcomponent of the model's first topo component.
Imports MapTools

Class SubComponentDir
    Public CompDir As ComponentDir
    Public SubCompDef As SubComponentDef
    Public SubCompNmb As Integer
    Public Directory As MyDir
    Public SubCompScale As Integer
    Public AllDirs As MyDirs
    Public PackageDirs As List(Of PackageDir)
    Public MissingPackages As List(Of PackageDef)
    Public Errors As MyErrors
    Public MyLevel As Level
    ''' <summary>
    ''' _sDirs is the set of folders searched for packages, which for an unnamed subcomponent
    ''' differs from Directory; _SubCompScale defaults to 0 and is stored as passed.
    ''' </summary>
    Public Sub New(_Directory As MyDir, _CompDir As ComponentDir, _sDirs As MyDirs, _SubCompDef As SubComponentDef, _SubCompNmb As Integer, Optional _SubCompScale As Integer = 0)
        Errors = New MyErrors(_CompDir.Model.refParameters)
        CompDir = _CompDir
        SubCompDef = _SubCompDef
        SubCompNmb = _SubCompNmb
        SubCompScale = _SubCompScale
        Directory = _Directory
        AllDirs = _sDirs
        PackageDirs = New List(Of PackageDir)
        MissingPackages = New List(Of PackageDef)
        Dim PackDefs As List(Of PackageDef) = New List(Of PackageDef)
        Select Case SubCompDef.PackagesSrc
            Case SubComponentDef.PackagesSrcType.Base
                If CompDir.CompDef.BasePackageDefs IsNot Nothing Then
                    PackDefs = CompDir.CompDef.BasePackageDefs
                End If
            ' BasePlus builds a fresh list with base definitions first and own ones after, so base
            ' packages get the lower numbers i; Base and OnlyOwn take the definition's list as is,
            ' and a missing list leaves PackDefs empty.
            Case SubComponentDef.PackagesSrcType.BasePlus
                If CompDir.CompDef.BasePackageDefs IsNot Nothing Then
                    For Each packDef In CompDir.CompDef.BasePackageDefs
                        PackDefs.Add(packDef)
                    Next
                End If
                If SubCompDef.PackageDefs IsNot Nothing Then
                    For Each packDef In SubCompDef.PackageDefs
                        PackDefs.Add(packDef)
                    Next
                End If
            Case SubComponentDef.PackagesSrcType.OnlyOwn
                If SubCompDef.PackageDefs IsNot Nothing Then
                    PackDefs = SubCompDef.PackageDefs
                End If
        End Select
        For i = 0 To PackDefs.Count - 1
            Dim PackDef As PackageDef = PackDefs(i)
            Dim ps As MyDirs = AllDirs.FoldersByPackDef(PackDef, Me)
            ' For a subcomponent with VrezFlag set, an empty match falls into the Else branch,
            ' where the loop adds nothing, so its missing packages are never recorded.
            If ps.dirs.Count = 0 And Not SubCompDef.VrezFlag Then
                If PackDef.MandatoryFlag Then
                    MissingPackages.Add(PackDef)
                End If
            Else
                ps.SortByBaseNameAndNN()
                For j = 0 To ps.dirs.Count - 1
                    ' PackNmb is the definition's position in PackDefs, not j, so all folders of one
                    ' definition share it.
                    PackageDirs.Add(New PackageDir(ps.dirs.Item(j), Me, PackDef, i))
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Example: georeferenced with Scale 0, component Scale 0 and model Scale 100 gives 100; a
    ''' subcomponent that is not georeferenced gives -1, and rScale then returns 1 rather than
    ''' -1000.
    ''' </summary>
    Public ReadOnly Property iScale() As Integer
        Get
            If SubCompDef.FlagGeoReferenced Then
                If SubCompDef.Scale = 0 Then
                    Return CompDir.iScale
                Else
                    Return SubCompDef.Scale
                End If
            Else
                Return -1
            End If
        End Get
    End Property
    Public ReadOnly Property rScale() As Double
        Get
            If SubCompDef.FlagGeoReferenced Then
                Return CDbl(iScale) * 1000
            Else
                Return 1
            End If
        End Get
    End Property
    Default Public ReadOnly Property rBuffer(ByVal GeometryPrecision As Double) As Double
        Get
            ' Worked example: rScale 100000 and precision 0.1 give
            ' 0.1*100000*360/(π*6371*1000000)/2, about 0.00009.
            If SubCompDef.FlagGeoReferenced Then
                Dim rMile As Double = rScale()
                Dim rRad As Double = 6371 'радиус Земли в км
                Dim rPI As Double = Math.PI
                Return (GeometryPrecision * rMile * 360) / (rPI * rRad * 1000000) / 2
            End If
            ' m is the divisor chosen by DataUnits: precision 0.5 with DataUnits m gives 0.5/1000
            ' = 0.0005, and a value not listed keeps m at 1.
            Dim m As Double = 1
            Select Case SubCompDef.DataUnits
                Case SubComponentDef.DataUnitsType.km
                    m = 1000 * 1000
                Case SubComponentDef.DataUnitsType.m
                    m = 1000
                Case SubComponentDef.DataUnitsType.inch
                    m = 25.4
                Case SubComponentDef.DataUnitsType.sm
                    m = 10
                Case SubComponentDef.DataUnitsType.mm
                    m = 1
            End Select
            Return GeometryPrecision / m
        End Get
    End Property
    ''' <summary>
    ''' Rolls up only each package's own Errors list, not the additional-table errors that
    ''' PackageDir.MaxErrLevel adds.
    ''' </summary>
    Friend Function MaxErrLevel() As myError.MyErrLevel
        Dim MaxErr As myError.MyErrLevel = Errors.MaxErrLevel()
        For Each el In PackageDirs
            MaxErr = Math.Max(MaxErr, el.Errors.MaxErrLevel())
        Next
        Return MaxErr
    End Function
    Public Sub SetStartErrors()
        Dim ErrName As String
        For i = 0 To MissingPackages.Count - 1
            ErrName = MissingPackages(i).BaseName
            Errors.AddError(New myError(myError.MyTestLevel.Package, myError.MyErrLevel.ServeError, myError.MyErrType.MissingPackage, ErrName))
        Next

    End Sub
    ''' <summary>
    ''' Returns Nothing for subcomponents of a topo component, for ones that are not georeferenced
    ''' and when the model has no topo component; only the first component with TopoFlag is
    ''' searched.
    ''' </summary>
    Friend Function FindTopoSubComponent() As SubComponentDir
        If CompDir.CompDef.TopoFlag Then
            Return Nothing
        End If
        If Not SubCompDef.FlagGeoReferenced Then
            Return Nothing
        End If
        Dim TComp As ComponentDir = Nothing
        For Each el In CompDir.Model.ComponentDirs
            If el.CompDef.TopoFlag Then
                TComp = el
                Exit For
            End If
        Next
        If TComp Is Nothing Then
            Return Nothing
        End If
        If SubCompDef.VrezFlag Then
            ' Example: subcomponent folder a1 under component folder c2 looks for a Vrez
            ' subcomponent folder named a1_c2 in the topo component.
            Dim tn As String = Directory.MyName + "_" + CompDir.Directory.MyName
            For Each el In TComp.SubComponentDirs
                If el.SubCompDef.VrezFlag Then
                    If el.Directory.MyName = tn Then
                        Return el
                    End If
                End If
            Next
        Else
            ' Otherwise the first non-Vrez topo subcomponent whose iScale equals this one's wins.
            Dim ts As Integer = iScale
            For Each el In TComp.SubComponentDirs
                If Not el.SubCompDef.VrezFlag Then
                    If el.iScale = ts Then
                        Return el
                    End If
                End If
            Next
        End If
        Return Nothing
    End Function
End Class
