''' <summary>
''' Everything one check run needs: the settings taken from the window, the paths, the current
''' model with its report and temp folders, the error counters and the progress shown by Form1.
''' Form1 hands the same instance to the background worker.
''' </summary>
Class BackGroundParameter
    Public TestPath As String
    Public ResPath As String
    Public EBZFilePath As String
    Public EBZPath As String
    Public MapInspectorCnfPath As String
    Public TestModels As List(Of TestModelStatus)
    Public kTestModel As Integer

    Public ModelPath As String
    Public ComplectName As String
    Public ResComplectPath As String
    Public ReportDocPath As String
    Public MyModelDir As ModelDir
    Public MyReport As Report
    Public MyTmpShapes As TmpShapes
    Public OKInit As Boolean
    ' Both count the errors of the current model only; InitModel resets them.
    Public kErrors As Integer
    Public kServErrors As Integer

    Public FlagTestGeometry As Boolean
    Public GeometryPrecision As Double
    Public GeometryToe As Double
    Public FlagDOSLegend As Boolean
    Public FlagRigorousTypeCheck As Boolean
    ' Legends are read with Russian numbering like every other table.
    Public FlagRusNumLegend As Boolean = True

    Public ProgramStatus As Form1.pStatus
    Public ProgressRetCode As Integer
    Public fPhaseName As String = ""
    Public fComponentName As String = ""
    Public fSubComponentName As String = ""
    Public fPackName As String = ""
    Public fThemeName As String = ""
    Public ComponentPercentageReached As Integer
    Public PackPercentageReached As Integer
    Public ThemePercentageReached As Integer

    Public Sub New(_FlagTestGeometry As Boolean, _GeometryPrecision As Double, _FlagDOSLegend As Boolean, _FlagRigorousTypeCheck As Boolean)
        FlagTestGeometry = _FlagTestGeometry
        GeometryPrecision = _GeometryPrecision
        FlagDOSLegend = _FlagDOSLegend
        FlagRigorousTypeCheck = _FlagRigorousTypeCheck
        TestPath = ""
        ResPath = ""
        EBZFilePath = ""
        EBZPath = ""
        MapInspectorCnfPath = ""
        ModelPath = ""
        TestModels = New List(Of TestModelStatus)
    End Sub

    ''' <summary>
    ''' Loads the rules and builds the folder tree of ModelPath. A rules file that cannot be read
    ''' is reported to the user and gives False.
    ''' </summary>
    Public Function InitModel() As Boolean
        Dim Model As ModelDef
        Try
            Model = New ModelDef(MapInspectorCnfPath)
        Catch ex As Exception
            MsgBox("Ошибка чтения правил верификации " + MapInspectorCnfPath + vbCrLf + ex.Message, MsgBoxStyle.Critical)
            Return False
        End Try
        If Model.ErrTxt <> "" Then
            MsgBox("Ошибка в правилах верификации " + MapInspectorCnfPath + vbCrLf + Model.ErrTxt, MsgBoxStyle.Critical)
            Return False
        End If
        kErrors = 0
        kServErrors = 0
        MyModelDir = New ModelDir(ModelPath, Model, Me)
        MyModelDir.SetStartErrors()
        Return True
    End Function
End Class
