' Is the root of the folder tree: the constructor matches the model's subfolders against each
' component definition and builds a ComponentDir for every match. Those constructors in turn
' discover subcomponents and packages, so one New scans the whole tree. Mandatory components with
' no folder are kept in MissingComponents and become errors only when SetStartErrors is called.
' MaxErrLevel and kSubComponents aggregate over the built components.
Imports MapTools

Class ModelDir
    Public Model As ModelDef
    Public MyPath As String
    Public refParameters As BackGroundParameter
    Public AllDirs As MyDirs
    Public ComponentDirs As List(Of ComponentDir)
    Public MissingComponents As List(Of ComponentDef)
    Public Errors As MyErrors
    Public Sub New(MyModelPath As String, _MyModelDef As ModelDef, _Parameters As BackGroundParameter)
        Errors = New MyErrors(_Parameters)
        Model = _MyModelDef
        MyPath = MyModelPath
        refParameters = _Parameters
        AllDirs = New MyDirs(MyPath)
        ComponentDirs = New List(Of ComponentDir)
        MissingComponents = New List(Of ComponentDef)
        For i = 0 To Model.ComponentDefs.Count - 1
            Dim CompDef As ComponentDef = Model.ComponentDefs(i)
            Dim cs As MyDirs = AllDirs.FoldersByCompDef(CompDef)
            If cs.dirs.Count = 0 Then
                If CompDef.MandatoryFlag Then
                    MissingComponents.Add(CompDef)
                End If
            Else
                cs.SortByBaseNameAndNN()
                ' Folders of one definition are sorted and numbered 0, 1, ... in that order, and
                ' that number becomes the component's CompNmb.
                For j = 0 To cs.dirs.Count - 1
                    ComponentDirs.Add(New ComponentDir(cs.dirs.Item(j), Me, CompDef, j))
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' The model's Scale is the last fallback for ComponentDir.iScale and SubComponentDir.iScale
    ''' when their definitions give zero.
    ''' </summary>
    Public ReadOnly Property iScale() As Integer
        Get
            Return Model.Scale
        End Get
    End Property
    Public ReadOnly Property rScale() As Double
        Get
            Return CDbl(iScale) * 1000
        End Get
    End Property

    Friend Function MaxErrLevel() As myError.MyErrLevel
        Dim MaxErr As myError.MyErrLevel = Errors.MaxErrLevel()
        For Each el In ComponentDirs
            MaxErr = Math.Max(MaxErr, el.MaxErrLevel())
        Next
        Return MaxErr
    End Function

    Friend Sub SetStartErrors()
        Dim ErrName As String
        For i = 0 To MissingComponents.Count - 1
            ErrName = MissingComponents(i).BaseName
            Errors.AddError(New myError(myError.MyTestLevel.Model, myError.MyErrLevel.ServeError, myError.MyErrType.MissingComponent, ErrName))
        Next
    End Sub
    Friend Function kSubComponents() As Integer
        Dim k As Integer = 0
        For Each el In ComponentDirs
            k += el.SubComponentDirs.Count
        Next
        Return k
    End Function
End Class
