' Runs a batch check of model folders and shows its progress. The user picks a source folder, a
' results folder and a .vdl file that must have a matching " Rules.xml" beside it. The source
' folder is turned into a list of TestModelStatus entries. Start checks the numeric inputs and
' hands the shared Parameters object to a BackgroundWorker, which runs DoTest: phase 1 for every
' model and, if geometry checking is on, phases 2 and 3, each over the
' component/subcomponent/package/theme tree. The worker writes progress into Parameters and only
' signals the UI thread, which redraws from those fields; on completion the report is finalized,
' error totals are shown and Parameters is rebuilt for the next run.
Imports System.IO
Imports MapTools

Public Class Form1
    ''' <summary>
    ''' State shared by the UI thread and the worker for a whole run. RunWorkerCompleted replaces it
    ''' with a fresh instance after each run, so nothing from one run carries over except what is
    ''' copied back from the text boxes.
    ''' </summary>
    Friend Parameters As BackGroundParameter

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below attach to the instance created in the
    ''' constructor.
    ''' </summary>
    Private WithEvents backgroundWorker1 As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' UI-side copy of the run state. The progress handler compares it with
    ''' Parameters.ProgramStatus to decide when the controls need redrawing.
    ''' </summary>
    Public ProgramStatus As pStatus

    ''' <summary>
    ''' Start means idle and editable. Test1 and Test2 lock the controls in exactly the same way and
    ''' differ only in value.
    ''' </summary>
    Public Enum pStatus
        Start
        Test1
        Test2
    End Enum

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Both flags must be set before use: ReportProgress throws when WorkerReportsProgress is
        ' False, and CancelAsync throws when WorkerSupportsCancellation is False.
        backgroundWorker1 = New System.ComponentModel.BackgroundWorker
        backgroundWorker1.WorkerReportsProgress = True
        backgroundWorker1.WorkerSupportsCancellation = True

        ' Add any initialization after the InitializeComponent() call.
        StartWindowStatus()

    End Sub

    Private Sub StartWindowStatus()

        ' CDbl parses with the current culture, so the precision text box's initial text must
        ' parse as a number there, or construction of the form fails.
        Parameters = New BackGroundParameter(TestGeometryCheckBox.Checked, CDbl(GeometryPrecisionTextBox.Text), _
                                              FlagDOSLegendCheckBox.Checked, FlagRigorousTypeCheckBox.Checked)
        ProgramStatus = pStatus.Start
        ResetWindow()

    End Sub

    ''' <summary>
    ''' Sets which controls are enabled and visible in two steps: first a readiness gate, then the
    ''' current ProgramStatus. Every handler that changes paths or state ends by calling it.
    ''' </summary>
    Private Sub ResetWindow()

        SrcPathTextBox.Text = Parameters.TestPath
        ksrcModelsLabel.Text = Trim(Str(Parameters.TestModels.Count))
        ResPathTextBox.Text = Parameters.ResPath
        EBZPathTextBox.Text = Parameters.EBZFilePath

        ' If there are no models, no results folder or no EBZ folder, everything stays editable
        ' and Start stays disabled, whatever ProgramStatus is. Example: after a rules file is
        ' rejected, EBZPath is "", so Start cannot be pressed.
        If ((Parameters.TestModels.Count = 0) OrElse (Parameters.ResPath = "") OrElse (Parameters.EBZPath = "")) Then
            FindSrcButton.Enabled = True
            FindResButton.Enabled = True
            FindEBZButton.Enabled = True
            TestGeometryCheckBox.Enabled = True
            MassTestCheckBox.Enabled = True
            GeometryPrecisionTextBox.Enabled = True
            MinToeTextBox.Enabled = True
            FlagDOSLegendCheckBox.Enabled = True
            FlagRigorousTypeCheckBox.Enabled = True
            StartTestButton.Enabled = False
            CancelTestButton.Enabled = False
            SetDoProcessVisible(False)
            Exit Sub
        End If

        ' Reached only when all three inputs are present. Start enables the Start button; both
        ' test states lock the inputs and leave only Cancel active.
        Select Case ProgramStatus

            Case pStatus.Start
                FindSrcButton.Enabled = True
                FindResButton.Enabled = True
                FindEBZButton.Enabled = True
                TestGeometryCheckBox.Enabled = True
                MassTestCheckBox.Enabled = True
                GeometryPrecisionTextBox.Enabled = True
                MinToeTextBox.Enabled = True
                FlagDOSLegendCheckBox.Enabled = True
                FlagRigorousTypeCheckBox.Enabled = True
                StartTestButton.Enabled = True
                CancelTestButton.Enabled = False
                SetDoProcessVisible(False)
            Case pStatus.Test1
                FindSrcButton.Enabled = False
                FindResButton.Enabled = False
                FindEBZButton.Enabled = False
                TestGeometryCheckBox.Enabled = False
                MassTestCheckBox.Enabled = False
                GeometryPrecisionTextBox.Enabled = False
                MinToeTextBox.Enabled = False
                FlagDOSLegendCheckBox.Enabled = False
                FlagRigorousTypeCheckBox.Enabled = False
                StartTestButton.Enabled = False
                CancelTestButton.Enabled = True
                SetDoProcessVisible(True)
            Case pStatus.Test2
                FindSrcButton.Enabled = False
                FindResButton.Enabled = False
                FindEBZButton.Enabled = False
                TestGeometryCheckBox.Enabled = False
                MassTestCheckBox.Enabled = False
                GeometryPrecisionTextBox.Enabled = False
                MinToeTextBox.Enabled = False
                FlagDOSLegendCheckBox.Enabled = False
                FlagRigorousTypeCheckBox.Enabled = False
                StartTestButton.Enabled = False
                CancelTestButton.Enabled = True
                SetDoProcessVisible(True)
        End Select

    End Sub

    ''' <summary>
    ''' Shows or hides the progress panel. It also blanks the phase, component, pack and theme
    ''' labels on every call, so each ResetWindow during a run clears them until the next 0-coded
    ''' progress report fills them in again.
    ''' </summary>
    Private Sub SetDoProcessVisible(ByVal vStatus As Boolean)

        ModelPathLabel.Visible = vStatus
        ModelPathTextBox.Visible = vStatus

        ComponentProgressBar.Visible = vStatus
        ComponentLabel.Visible = vStatus

        PackProgressBar.Visible = vStatus
        PackLabel.Visible = vStatus

        ThemeProgressBar.Visible = vStatus
        ThemeLabel.Visible = vStatus

        kErrLabel.Visible = vStatus
        kErrTextBox.Visible = vStatus

        kServErrLabel.Visible = vStatus
        kServErrTextBox.Visible = vStatus

        ProcessPhaseLabel.Text = ""
        ProcessPhaseLabel.Visible = vStatus

        ComponentTestLabel.Text = ""
        ' Each _0 label is shown and hidden together with the value label next to it.
        ComponentTestLabel_0.Visible = vStatus
        ComponentTestLabel.Visible = vStatus

        PackTestLabel.Text = ""
        PackTestLabel_0.Visible = vStatus
        PackTestLabel.Visible = vStatus

        ThemeTestLabel.Text = ""
        ThemeTestLabel_0.Visible = vStatus
        ThemeTestLabel.Visible = vStatus

    End Sub

    ''' <summary>
    ''' Switching between single and mass mode rebuilds the model list from the path already chosen,
    ''' so the user does not have to pick the folder again.
    ''' </summary>
    Private Sub MassTestCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles MassTestCheckBox.CheckedChanged

        BuildNewTestModels()

    End Sub

    Private Sub FindSrcButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FindSrcButton.Click

        FolderBrowserDialog1.Description = "Указать папку, содержащую исходные данные"
        FolderBrowserDialog1.ShowNewFolderButton = False

        If (FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK) Then

            ' The trimmed path is stored before the list is rebuilt, because BuildNewTestModels
            ' reads Parameters.TestPath.
            Parameters.TestPath = Trim(FolderBrowserDialog1.SelectedPath)
            SrcPathTextBox.Text = Parameters.TestPath
            BuildNewTestModels()

        End If

    End Sub

    ''' <summary>
    ''' Always starts from an empty list, so an empty path or a rejected folder leaves zero models
    ''' and ResetWindow keeps Start disabled.
    ''' </summary>
    Private Sub BuildNewTestModels()

        Parameters.TestModels = New List(Of TestModelStatus)

        If (Parameters.TestPath <> "") Then

            Dim ModelPath As String = ""
            Dim TPS As Integer

            ' Called in both modes. Besides classifying the folder, PathType may recolor
            ' SrcPathTextBox.
            TPS = PathType(Parameters.TestPath, ModelPath)

            If (MassTestCheckBox.Checked) Then
                ' In mass mode the chosen folder's own type is ignored and only its immediate
                ' subfolders are examined.
                Parameters.TestModels = Daughters(Parameters.TestPath)
            Else
                ' In single mode only types 1 and 2 are accepted; type 0 jumps straight to the
                ' redraw with an empty list.
                If (TPS <> 1) And (TPS <> 2) Then
                    GoTo WTM00
                End If

                ' For type 1, ModelPath comes back empty when the expected inner subfolder does
                ' not exist, so nothing is added.
                If ModelPath <> "" Then
                    Parameters.TestModels.Add(New TestModelStatus(ModelPath))
                End If
            End If

        End If

WTM00:

        ResetWindow()

    End Sub

    Private Sub FindResButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FindResButton.Click

        FolderBrowserDialog1.Description = "Указать папку для записи результатов проверки"
        ' Unlike the source dialog, this one lets the user create the results folder.
        FolderBrowserDialog1.ShowNewFolderButton = True

        If (FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK) Then
            Parameters.ResPath = Trim(FolderBrowserDialog1.SelectedPath)
            ResPathTextBox.Text = Parameters.ResPath
        End If

        ' Called whether or not the dialog was confirmed, so Start becomes available as soon as
        ' the last missing input is supplied.
        ResetWindow()

    End Sub

    Private Sub FindEBZButton_Click(sender As Object, e As EventArgs) Handles FindEBZButton.Click

        OpenFileDialog1.Title = "Найти файл ЭБЗ"
        OpenFileDialog1.FileName = ""
        OpenFileDialog1.Filter = "ЭБЗ|*.vdl"
        OpenFileDialog1.RestoreDirectory = True

        If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            Parameters.EBZFilePath = Trim(OpenFileDialog1.FileName)
            ' Both derived paths come from the chosen file. Example: C:\Base\Map.vdl gives EBZPath
            ' C:\Base and rules file C:\Base\Map Rules.xml.
            Parameters.EBZPath = Path.GetDirectoryName(Parameters.EBZFilePath)
            Parameters.MapInspectorCnfPath = Path.GetDirectoryName(Parameters.EBZFilePath) + "\" + Path.GetFileNameWithoutExtension(Parameters.EBZFilePath) + " Rules.xml"

            ' A .vdl file without its rules file is refused. All three paths are cleared so the
            ' readiness gate in ResetWindow disables Start.
            If Not File.Exists(Parameters.MapInspectorCnfPath) Then
                Parameters.EBZFilePath = ""
                Parameters.EBZPath = ""
                Parameters.MapInspectorCnfPath = ""
                MsgBox("Указанная ЭБЗ не содержит информации для MapInspector", MsgBoxStyle.Exclamation)
            End If

            EBZPathTextBox.Text = Parameters.EBZFilePath
        Else
            ' On cancel the previously chosen paths are left unchanged.
            MsgBox("Отказ от смены ЭБЗ", MsgBoxStyle.Exclamation)
        End If

        ResetWindow()

    End Sub

    Private Sub StartTestButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StartTestButton.Click

        ' These defaults (precision 0.01, toe 1.0) are the values passed on when geometry checking
        ' is off, because the text boxes are read only inside the If.
        Parameters.FlagTestGeometry = TestGeometryCheckBox.Checked
        Parameters.GeometryPrecision = 0.01
        Parameters.GeometryToe = 1.0#
        Parameters.FlagDOSLegend = FlagDOSLegendCheckBox.Checked
        Parameters.FlagRigorousTypeCheck = FlagRigorousTypeCheckBox.Checked

        If Parameters.FlagTestGeometry Then

            Try
                ' Text that does not parse sets -1, which then fails the range check below.
                Parameters.GeometryPrecision = CDbl(GeometryPrecisionTextBox.Text)
            Catch ex As Exception
                Parameters.GeometryPrecision = -1
            End Try

            ' The accepted precision range is 0.001 to 2 inclusive. On failure the text box is
            ' reset and the run is not started; the user has to press Start again.
            If ((Parameters.GeometryPrecision < 0.001) Or (Parameters.GeometryPrecision > 2)) Then
                MsgBox("Неверное значение максимальной величины невязки" + vbCrLf + "заменено на 0,1", MsgBoxStyle.Exclamation)
                GeometryPrecisionTextBox.Text = "0,1"
                Exit Sub
            End If

            Try
                ' The stored toe is half of the entered value. Example: "1,0" gives 0.5. Because
                ' the check below allows 0 to 10, entered values from 0 to 20 are accepted.
                Parameters.GeometryToe = CDbl(MinToeTextBox.Text) / 2.0#
            Catch ex As Exception
                Parameters.GeometryToe = -1
            End Try

            If ((Parameters.GeometryToe < 0) Or (Parameters.GeometryToe > 10)) Then
                MsgBox("Неверное значение максимальной величины схождения" + vbCrLf + "заменено на 1,0", MsgBoxStyle.Exclamation)
                MinToeTextBox.Text = "1,0"
                Exit Sub
            End If

        End If

        ' ProgramStatus is not changed here. The inputs are locked only when the worker's first -1
        ' report is handled on the UI thread.
        backgroundWorker1.RunWorkerAsync(Parameters)    ' Запускаем процедуру в таком виде параметры пополняются

    End Sub

    Private Sub CancelTestButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelTestButton.Click

        ' Only sets CancellationPending. DoTest checks it once before phase 1 and after each
        ' theme, so the stop takes effect at the next such point.
        backgroundWorker1.CancelAsync()

    End Sub

    ''' <summary>
    ''' Classifies a folder by its last name segment and returns 1, 2 or 0 as the comments below
    ''' describe. Example for 1: "K-37" gives ModelPath "...\K-37\K37". Example for 2: a folder
    ''' named "K37" or "K3712" is itself the model. It also colors SrcPathTextBox red or black when
    ''' type 1 matches, and it does this for Daughters' subfolders too.
    ''' </summary>
    Private Function PathType(ByVal Path As String, ByRef ModelPath As String) As Integer

        ' возвращает
        ' 0 если ни один из вариантов нe подходит
        ' 1 если это большая папка с ЦМ
        ' 2 если это папка непосредственно с геометрическим комплектом ЦМ

        ModelPath = ""      ' папка с ЦМ

        Dim FileName As String = Path
        ' Only the final segment is checked. A path that ends in a separator gives an empty name,
        ' which matches no pattern and returns 0.
        FileName = System.IO.Path.GetFileName(FileName)

        Dim NameError As Boolean = False
        Dim ModelNom As String = ""

        Dim vNameSplit() As String
        vNameSplit = FileName.Split(New String() {"-"}, StringSplitOptions.None)

        ' Two or three parts, i.e. one or two dashes. More or fewer dashes skip straight to the
        ' compact-name test below.
        If ((vNameSplit.Length <> 2) And (vNameSplit.Length <> 3)) Then             ' Допускается только один знак "-"
            NameError = True
        Else
            ModelNom = vNameSplit(0).ToUpper                                        ' Проверяем первую часть секции, что это допустимая буква
            ' The letter is upper-cased first, so "k-37" is accepted here; it must be one
            ' character from the given set.
            If ModelNom.Length = 1 AndAlso ("HIJKLMNOPQRSTU").Contains(ModelNom) Then
                Dim Nmb As Integer

                For k As Integer = 1 To vNameSplit.Length - 1
                    Dim s As String = Trim(vNameSplit(k))
                    Nmb = -1
                    ' Only parts exactly two characters long after trimming are parsed. "7" stays
                    ' -1 and fails the range check, while "07" passes.
                    If s.Length = 2 Then
                        Try
                            Nmb = CInt(s)
                        Catch ex As Exception
                            Nmb = -1
                        End Try
                    End If

                    Select Case k
                        Case 1
                            ' The first number must be 1..60 and the optional second one 1..36.
                            If (Nmb < 1) Or (Nmb > 60) Then NameError = True
                        Case 2
                            If (Nmb < 1) Or (Nmb > 36) Then NameError = True
                    End Select
                    If NameError Then Exit For
                    ' The trimmed digits are appended without the dash, building the inner folder
                    ' name. Example: K, 37, 12 becomes "K3712".
                    ModelNom = ModelNom + s
                Next
            Else                                                                    ' Первая часть секции не в диапазоне HIJKLMNOPQRSTU
                NameError = True
            End If
        End If

        ' Type 1 is returned even when the inner folder is missing. In that case ModelPath is
        ' empty and the text box turns red, and callers then add nothing.
        If Not NameError Then
            ModelPath = Path + "\" + ModelNom
            If Not Directory.Exists(ModelPath) Then
                ModelPath = ""
                Me.SrcPathTextBox.ForeColor = System.Drawing.Color.Red
            Else
                Me.SrcPathTextBox.ForeColor = System.Drawing.Color.Black
            End If
            Return 1
        End If


        ' b means reject. Only names of length 3 (letter plus two digits) or 5 (letter plus two
        ' two-digit numbers) are considered.
        Dim b As Boolean = Not ((FileName.Length = 3) Or (FileName.Length = 5))

        If Not b Then
            ' No upper-casing here, so a compact name must start with an upper-case letter from
            ' the set.
            If ("HIJKLMNOPQRSTU").Contains(FileName.Substring(0, 1)) Then
                Dim iNmb As Integer

                Try
                    ' Substring(1, 2) is passed to CInt; text that does not convert rejects the
                    ' name instead of throwing.
                    iNmb = CInt(FileName.Substring(1, 2))
                    b = ((iNmb < 1) Or (iNmb > 60))
                Catch ex As Exception
                    b = True
                End Try
                If Not b Then
                    If FileName.Length = 5 Then
                        Try
                            iNmb = CInt(FileName.Substring(3, 2))
                            b = ((iNmb < 1) Or (iNmb > 36))
                        Catch ex As Exception
                            b = True
                        End Try
                    End If

                    If Not b Then
                        ' For type 2 the folder itself is the model, so ModelPath is the path that
                        ' was passed in.
                        ModelPath = Path
                        Return 2
                    End If
                End If

            End If
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Builds the mass-mode list from the immediate subfolders, in the order GetDirectories returns
    ''' them. It keeps those classified as type 1 with an existing inner folder, or as type 2.
    ''' </summary>
    Private Function Daughters(ByVal Path As String) As List(Of TestModelStatus)

        Dim tModels As New List(Of TestModelStatus)
        Dim Dirs() As String = Directory.GetDirectories(Path)

        For Each Dir As String In Dirs

            Dim ModelPath As String = ""
            Dim i As Integer

            Select Case PathType(Dir, ModelPath)

                Case 1
                ' это большая папка -этот вариант рассматривается
                Case 2
                ' это папка, намекающая на то, что я вошел в папку геометрического комплекта  
                ' этот вариант  тоже рассматривается
                Case Else
                    ' Type 0 subfolders are skipped through the label at the end of the loop body.
                    GoTo nD
            End Select

            If (ModelPath <> "") Then
                Dim bFounded As Boolean = False
                ' Duplicates are detected by final folder name only. Example: subfolders "K-37"
                ' and "K37" both resolve to a folder named K37, so only the first one found is
                ' kept.
                For i = 0 To tModels.Count - 1
                    If System.IO.Path.GetFileName(tModels.Item(i).ModelPath) = System.IO.Path.GetFileName(ModelPath) Then
                        bFounded = True
                        Exit For
                    End If
                Next
                If Not bFounded Then
                    tModels.Add(New TestModelStatus(ModelPath))
                End If
            End If

nD:
        Next

        Return tModels

    End Function

    Private Sub backgroundWorker1_DoWork( _
        ByVal sender As Object, _
        ByVal e As System.ComponentModel.DoWorkEventArgs) _
        Handles backgroundWorker1.DoWork

        Dim worker As System.ComponentModel.BackgroundWorker = _
            CType(sender, System.ComponentModel.BackgroundWorker)

        ' DoTest runs on the worker thread and must not touch controls. All screen updates go
        ' through ReportProgress, and the progress handler reads Parameters for everything but the
        ' return code, so the worker must be given this same instance.
        e.Result = DoTest(CType(e.Argument, BackGroundParameter), worker, e)

    End Sub

    ''' <summary>
    ''' Raised on the UI thread. e.UserState carries the boxed code passed to ReportProgress; all
    ''' other data is read from Parameters when this handler runs.
    ''' </summary>
    Private Sub backgroundWorker1_ProgressChanged( _
        ByVal sender As Object, _
        ByVal e As System.ComponentModel.ProgressChangedEventArgs) _
        Handles backgroundWorker1.ProgressChanged

        Select Case e.UserState
            ' A new model has started: show its path and "n of total", then switch to Test1, which
            ' locks the inputs and shows the progress panel.
            Case -1
                ModelPathTextBox.Text = Parameters.ModelPath
                ModelPathLabel.Text = "ЦМ (" + Trim(Str(Parameters.kTestModel)) + " из " + Trim(Str(Parameters.TestModels.Count)) + ")"
                ProgramStatus = pStatus.Test1
                Parameters.ProgramStatus = pStatus.Test1
                ResetWindow()
            Case -2
                ' Refresh only, which also blanks the per-item labels through SetDoProcessVisible.
                ResetWindow()
            Case Else

                ' If the worker side changed the status, redraw once before filling the bars and
                ' labels.
                If (Parameters.ProgramStatus <> ProgramStatus) Then
                    ProgramStatus = Parameters.ProgramStatus
                    ResetWindow()
                End If

                ' The values come from Percent and so stay within 0..100 when the part does not
                ' exceed the total; a ProgressBar throws on values outside its range.
                ComponentProgressBar.Value = Parameters.ComponentPercentageReached
                PackProgressBar.Value = Parameters.PackPercentageReached
                ThemeProgressBar.Value = Parameters.ThemePercentageReached

                kErrTextBox.Text = Trim(Str(Parameters.kErrors))
                kServErrTextBox.Text = Trim(Str(Parameters.kServErrors))

                ProcessPhaseLabel.Text = Parameters.fPhaseName

                ' The subcomponent name is appended only when one is set, e.g. "Comp/Sub".
                If Parameters.fSubComponentName = "" Then
                    ComponentTestLabel.Text = Parameters.fComponentName
                Else
                    ComponentTestLabel.Text = Parameters.fComponentName + "/" + Parameters.fSubComponentName
                End If

                PackTestLabel.Text = Parameters.fPackName
                ThemeTestLabel.Text = Parameters.fThemeName

        End Select

    End Sub

    ''' <summary>
    ''' Runs on the UI thread after DoTest returns, throws or is cancelled. Every path ends by
    ''' rebuilding Parameters and returning to Start.
    ''' </summary>
    Private Sub backgroundWorker1_RunWorkerCompleted( _
        ByVal sender As Object, _
        ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) _
        Handles backgroundWorker1.RunWorkerCompleted

        If Not e.Error Is Nothing Then
            ' When DoTest threw, only the message is shown; the report and the temporary folders
            ' are not handled in this branch.
            MsgBox(e.Error.Message, MsgBoxStyle.Critical)
        Else

            ' DoTest closes and clears MyReport after each finished model, so this branch runs for
            ' a model that was interrupted. Close receives False when the run was cancelled.
            If Not Parameters.MyReport Is Nothing Then
                Parameters.MyReport.WriteModelErrors(Parameters)
                Parameters.MyReport.Close(Not e.Cancelled)
                Parameters.MyReport = Nothing
            End If

            If Not Parameters.MyTmpShapes Is Nothing Then
                Parameters.MyTmpShapes.DeleteTmpDirs()
            End If

            'стереть временные файлы

            Dim ModelsWithErrors As Integer = 0
            Dim ModelsWithServErrors As Integer = 0
            Dim tk As Integer

            ' On cancel the current model is incomplete, so it is left out of the tally. Example:
            ' cancelled during model 3 of 5 gives tk = 2, and only entries 0 and 1 are counted.
            If e.Cancelled Then
                tk = Math.Max(0, Parameters.kTestModel - 1)
            Else
                tk = Parameters.kTestModel
            End If

            For k As Integer = 0 To tk - 1
                If Parameters.TestModels(k).kErrors > 0 Then ModelsWithErrors += 1
                If Parameters.TestModels(k).kServErrors > 0 Then ModelsWithServErrors += 1
            Next

            If e.Cancelled Then
                ' The interrupted model is marked partially processed and given the error counters
                ' reached so far.
                Parameters.TestModels.Item(Parameters.kTestModel - 1).TestStatus = TestModelStatus.TstStatus.PartiallyProcessed
                Parameters.TestModels.Item(Parameters.kTestModel - 1).kErrors = Parameters.kErrors
                Parameters.TestModels.Item(Parameters.kTestModel - 1).kServErrors = Parameters.kServErrors

                MsgBox("Проверка прекращена по требованию пользователя" + vbCrLf + _
                       "  полностью проверено " + Trim(Str(tk)) + " ЦМ (из " + Trim(Str(Parameters.TestModels.Count)) + ")" + vbCrLf + _
                       " Обнаружено ЦМ с ошибками: " + Trim(Str(ModelsWithErrors)) + vbCrLf + _
                       " в том числе с серьезными: " + Trim(Str(ModelsWithServErrors)), MsgBoxStyle.Exclamation)
            Else
                MsgBox("Выполнение задания завершено" + vbCrLf + _
                       "  проверено " + Trim(Str(tk)) + " ЦМ (из " + Trim(Str(Parameters.TestModels.Count)) + ")" + vbCrLf + _
                       " Обнаружено ЦМ с ошибками: " + Trim(Str(ModelsWithErrors)) + vbCrLf + _
                       " в том числе с серьезными: " + Trim(Str(ModelsWithServErrors)), MsgBoxStyle.Information)
            End If

        End If

        ' Fresh parameters: the results folder and the EBZ paths are taken back from the text
        ' boxes, but the source path and the model list are cleared, so the user must choose a
        ' source again before the next run.
        Parameters = New BackGroundParameter(TestGeometryCheckBox.Checked, CDbl(GeometryPrecisionTextBox.Text), _
                                             FlagDOSLegendCheckBox.Checked, FlagRigorousTypeCheckBox.Checked)
        Parameters.ResPath = Trim(ResPathTextBox.Text)
        Parameters.EBZFilePath = EBZPathTextBox.Text
        Parameters.EBZPath = Path.GetDirectoryName(Parameters.EBZFilePath)
        Parameters.MapInspectorCnfPath = Path.GetDirectoryName(Parameters.EBZFilePath) + "\" + Path.GetFileNameWithoutExtension(Parameters.EBZFilePath) + " Rules.xml"
        Parameters.TestModels = New List(Of TestModelStatus)
        Parameters.TestPath = ""

        ProgramStatus = pStatus.Start
        ResetWindow()

    End Sub

    ''' <summary>
    ''' Runs on the worker thread. For each model it initializes, signals -2 then -1, recreates the
    ''' results folder, opens the report and temporary shapes, runs phase 1 and, when geometry
    ''' checking is on, phases 2 and 3, then stores the totals and closes the report. Returns 1 if
    ''' cancelled before phase 1, 8 if cancelled inside a theme loop, and 0 otherwise, including
    ''' when a model fails to initialize.
    ''' </summary>
    Friend Function DoTest(ByVal TestPar As BackGroundParameter, _
                           ByVal worker As System.ComponentModel.BackgroundWorker, _
                           ByVal e As System.ComponentModel.DoWorkEventArgs) As Integer

        Dim RetCode As Integer = 0
        ' One-based number of the model currently being processed; RunWorkerCompleted relies on
        ' this to tell finished models from the current one.
        TestPar.kTestModel = 0

        Dim nSubComponent As Integer
        Dim kAllSubComponents As Integer

        For km As Integer = 0 To TestPar.TestModels.Count - 1

            TestPar.kTestModel += 1
            TestPar.ModelPath = TestPar.TestModels(km).ModelPath
            TestPar.ComplectName = Path.GetFileName(TestPar.ModelPath)
            TestPar.OKInit = TestPar.InitModel()

            ' The -2 refresh is queued before the -1 switch to Test1 that shows the new model's
            ' path and number.
            ReportProgressAndSleep(worker, 10, -2)
            ReportProgressAndSleep(worker, 10, -1)

            If Not TestPar.OKInit Then
                Return 0
            End If

            TestPar.ResComplectPath = TestPar.ResPath + "\Результаты верификации ЦМ " + TestPar.ComplectName
            ' Any previous results for a folder of the same name are deleted recursively before
            ' the new run writes into it.
            If Directory.Exists(TestPar.ResComplectPath) Then
                Directory.Delete(TestPar.ResComplectPath, True)
            End If
            Directory.CreateDirectory(TestPar.ResComplectPath)

            TestPar.ReportDocPath = TestPar.ResComplectPath + "\Протокол верификации ЦМ " + TestPar.ComplectName + ".doc"
            TestPar.MyTmpShapes = New TmpShapes(TestPar.ResComplectPath)
            TestPar.MyReport = New Report(TestPar.ReportDocPath)
            TestPar.MyReport.WriteBegHeader(TestPar)
            TestPar.MyReport.WriteModelStruct(TestPar)

            ' Cancelling here leaves the report open and the temporary folders in place;
            ' RunWorkerCompleted writes, closes and deletes them.
            If worker.CancellationPending Then
                e.Cancel = True
                Return 1
            End If

            ' Фаза 1
            TestPar.fPhaseName = "Фаза 1"
            ' Total subcomponents across all components, used for the component bar in all three
            ' phases; nSubComponent is reset to 0 at the start of each phase.
            kAllSubComponents = TestPar.MyModelDir.kSubComponents()
            nSubComponent = 0

            For ic As Integer = 0 To TestPar.MyModelDir.ComponentDirs.Count - 1
                Dim Comp As ComponentDir = TestPar.MyModelDir.ComponentDirs(ic)
                TestPar.fComponentName = Comp.Directory.MyName
                ' Each level calls SetStartErrors before its children and SetEndErrors after them,
                ' in the order component, subcomponent, pack, theme.
                Comp.SetStartErrors()

                For isc As Integer = 0 To Comp.SubComponentDirs.Count - 1
                    Dim SubComp As SubComponentDir = Comp.SubComponentDirs(isc)
                    nSubComponent += 1
                    ' Example: subcomponent 3 of 8 gives 37.5, which rounds to 38.
                    TestPar.ComponentPercentageReached = Percent(nSubComponent, kAllSubComponents)
                    TestPar.fSubComponentName = SubComp.Directory.MyName
                    ReportProgressAndSleep(worker, 10, 0)
                    SubComp.SetStartErrors()

                    For ip As Integer = 0 To SubComp.PackageDirs.Count - 1
                        Dim Pack As PackageDir = SubComp.PackageDirs(ip)
                        TestPar.PackPercentageReached = Percent(ip + 1, SubComp.PackageDirs.Count)
                        TestPar.fPackName = Pack.Directory.MyName
                        ReportProgressAndSleep(worker, 10, 0)
                        Pack.SetStartErrors()

                        For it As Integer = 0 To Pack.ThemeDirs.Count - 1
                            Dim Theme As ThemeDir = Pack.ThemeDirs(it)
                            TestPar.ThemePercentageReached = Percent(it + 1, Pack.ThemeDirs.Count)
                            TestPar.fThemeName = Theme.ShapeFile.MyName
                            ReportProgressAndSleep(worker, 10, 0)
                            Theme.SetStartErrors()
                            ReportProgressAndSleep(worker, 10, 0)
                            If worker.CancellationPending Then
                                e.Cancel = True
                                Return 8
                            End If
                        Next

                        Pack.SetEndErrors()
                        ' A pack's additional tables are dropped only after all its themes are
                        ' done, and only in phase 1.
                        Pack.DestroyAddTables()
                        ReportProgressAndSleep(worker, 10, 0)
                    Next

                    ReportProgressAndSleep(worker, 10, 0)
                Next

                Comp.SetEndErrors()
                ' The component legend is closed and released once all its subcomponents have
                ' passed phase 1.
                If Comp.CompLegend IsNot Nothing Then
                    If Comp.CompLegend.IsOpened Then
                        Comp.CompLegend.Close()
                    End If
                    Comp.CompLegend = Nothing
                End If
                ' A full collection after each component in phase 1 only.
                GC.Collect()
                ReportProgressAndSleep(worker, 10, 0)
            Next

            ' Phases 2 and 3 walk the same tree again and only run when geometry checking is
            ' enabled.
            If TestPar.FlagTestGeometry Then

                ' Фаза 2
                TestPar.fPhaseName = "Фаза 2"
                nSubComponent = 0

                For ic As Integer = 0 To TestPar.MyModelDir.ComponentDirs.Count - 1
                    Dim Comp As ComponentDir = TestPar.MyModelDir.ComponentDirs(ic)
                    TestPar.fComponentName = Comp.Directory.MyName

                    For isc As Integer = 0 To Comp.SubComponentDirs.Count - 1
                        Dim SubComp As SubComponentDir = Comp.SubComponentDirs(isc)
                        nSubComponent += 1
                        TestPar.ComponentPercentageReached = Percent(nSubComponent, kAllSubComponents)
                        TestPar.fSubComponentName = SubComp.Directory.MyName
                        ReportProgressAndSleep(worker, 10, 0)

                        For ip As Integer = 0 To SubComp.PackageDirs.Count - 1
                            Dim Pack As PackageDir = SubComp.PackageDirs(ip)
                            TestPar.PackPercentageReached = Percent(ip + 1, SubComp.PackageDirs.Count)
                            TestPar.fPackName = Pack.Directory.MyName
                            ReportProgressAndSleep(worker, 10, 0)

                            For it As Integer = 0 To Pack.ThemeDirs.Count - 1
                                Dim Theme As ThemeDir = Pack.ThemeDirs(it)
                                TestPar.ThemePercentageReached = Percent(it + 1, Pack.ThemeDirs.Count)
                                TestPar.fThemeName = Theme.ShapeFile.MyName
                                ReportProgressAndSleep(worker, 10, 0)
                                ' Phase 2 receives TestPar, which gives it access to settings such
                                ' as precision and toe, and to the counters.
                                Theme.SetErrorsPhase2(TestPar)
                                ReportProgressAndSleep(worker, 10, 0)
                                If worker.CancellationPending Then
                                    e.Cancel = True
                                    Return 8
                                End If
                            Next

                            ReportProgressAndSleep(worker, 10, 0)
                        Next

                        ReportProgressAndSleep(worker, 10, 0)
                    Next

                    ReportProgressAndSleep(worker, 10, 0)
                Next

                ' Фаза 3
                TestPar.fPhaseName = "Фаза 3"
                nSubComponent = 0

                For ic As Integer = 0 To TestPar.MyModelDir.ComponentDirs.Count - 1
                    Dim Comp As ComponentDir = TestPar.MyModelDir.ComponentDirs(ic)
                    TestPar.fComponentName = Comp.Directory.MyName

                    For isc As Integer = 0 To Comp.SubComponentDirs.Count - 1
                        Dim SubComp As SubComponentDir = Comp.SubComponentDirs(isc)
                        nSubComponent += 1
                        TestPar.ComponentPercentageReached = Percent(nSubComponent, kAllSubComponents)
                        TestPar.fSubComponentName = SubComp.Directory.MyName
                        ReportProgressAndSleep(worker, 10, 0)

                        For ip As Integer = 0 To SubComp.PackageDirs.Count - 1
                            Dim Pack As PackageDir = SubComp.PackageDirs(ip)
                            TestPar.PackPercentageReached = Percent(ip + 1, SubComp.PackageDirs.Count)
                            TestPar.fPackName = Pack.Directory.MyName
                            ReportProgressAndSleep(worker, 10, 0)

                            For it As Integer = 0 To Pack.ThemeDirs.Count - 1
                                Dim Theme As ThemeDir = Pack.ThemeDirs(it)
                                TestPar.ThemePercentageReached = Percent(it + 1, Pack.ThemeDirs.Count)
                                TestPar.fThemeName = Theme.ShapeFile.MyName
                                ReportProgressAndSleep(worker, 10, 0)
                                ' Phase 3 runs only after phase 2 has gone through every theme of
                                ' the model.
                                Theme.SetErrorsPhase3(TestPar)
                                ReportProgressAndSleep(worker, 10, 0)
                                If worker.CancellationPending Then
                                    e.Cancel = True
                                    Return 8
                                End If
                            Next

                            ReportProgressAndSleep(worker, 10, 0)
                        Next

                        ReportProgressAndSleep(worker, 10, 0)
                    Next

                    ReportProgressAndSleep(worker, 10, 0)
                Next

            End If

            ' Marks the model finished and copies the running error counters into its list entry;
            ' RunWorkerCompleted counts these entries.
            TestPar.TestModels(km).TestStatus = TestModelStatus.TstStatus.FullyProcessed
            TestPar.TestModels(km).kErrors = TestPar.kErrors
            TestPar.TestModels(km).kServErrors = TestPar.kServErrors

            ' The report is closed here as complete and cleared, so RunWorkerCompleted does not
            ' close it a second time.
            If TestPar.MyReport IsNot Nothing Then
                TestPar.MyReport.WriteModelErrors(TestPar)
                TestPar.MyReport.Close(True)
                TestPar.MyReport = Nothing
            End If

            ' Temporary folders are removed after each model, not only at the end of the run.
            TestPar.MyTmpShapes.DeleteTmpDirs()

        Next

        ' Reached only after all models finish; RetCode is never changed, so this is 0.
        Return RetCode

    End Function

    ''' <summary>
    ''' The reported percentage is always 0. The real values travel in Parameters fields, and
    ''' RetCode, sent with the report itself so that a later call cannot overwrite it, picks the
    ''' handler branch: -1 starts a new model, -2 only refreshes, 0 updates bars and labels. Each
    ''' call blocks the worker for Milliseconds, so every report costs at least that long.
    ''' </summary>
    Private Sub ReportProgressAndSleep(ByVal worker As System.ComponentModel.BackgroundWorker, _
                                       Optional ByVal Milliseconds As Integer = 10, _
                                       Optional ByVal RetCode As Integer = 0)

        Parameters.ProgressRetCode = RetCode
        worker.ReportProgress(0, RetCode)
        System.Threading.Thread.Sleep(Milliseconds)

    End Sub

    ''' <summary>
    ''' Converts part/total to a whole percentage and returns 0 when the total is 0 or negative.
    ''' Math.Round rounds halves to even: 1 of 8 gives 12.5, which becomes 12, while 3 of 8 gives
    ''' 37.5, which becomes 38.
    ''' </summary>
    Private Function Percent(ByVal PartNmb As Integer, ByVal SumNmb As Integer) As Integer

        Dim dPart, dSum As Double
        Dim iPercent As Integer = 0

        dPart = PartNmb
        dSum = SumNmb

        If SumNmb > 0 Then
            iPercent = CInt(Math.Round(dPart / dSum * 100.0#))
        End If

        Return iPercent

    End Function
End Class
