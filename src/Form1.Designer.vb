<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.ComponentProgressBar = New System.Windows.Forms.ProgressBar()
        Me.ExecuteGroupBox = New System.Windows.Forms.GroupBox()
        Me.ModelPathTextBox = New System.Windows.Forms.TextBox()
        Me.ModelPathLabel = New System.Windows.Forms.Label()
        Me.kServErrTextBox = New System.Windows.Forms.TextBox()
        Me.kErrTextBox = New System.Windows.Forms.TextBox()
        Me.kServErrLabel = New System.Windows.Forms.Label()
        Me.kErrLabel = New System.Windows.Forms.Label()
        Me.ThemeLabel = New System.Windows.Forms.Label()
        Me.PackLabel = New System.Windows.Forms.Label()
        Me.ComponentLabel = New System.Windows.Forms.Label()
        Me.ThemeProgressBar = New System.Windows.Forms.ProgressBar()
        Me.PackProgressBar = New System.Windows.Forms.ProgressBar()
        Me.StartTestButton = New System.Windows.Forms.Button()
        Me.CancelTestButton = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.ksrcModelsLabel = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.FindSrcButton = New System.Windows.Forms.Button()
        Me.SrcPathTextBox = New System.Windows.Forms.TextBox()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.MassTestCheckBox = New System.Windows.Forms.CheckBox()
        Me.FlagRigorousTypeCheckBox = New System.Windows.Forms.CheckBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.MinToeTextBox = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.EBZPathTextBox = New System.Windows.Forms.TextBox()
        Me.FindEBZButton = New System.Windows.Forms.Button()
        Me.FlagDOSLegendCheckBox = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GeometryPrecisionTextBox = New System.Windows.Forms.TextBox()
        Me.TestGeometryCheckBox = New System.Windows.Forms.CheckBox()
        Me.FindResButton = New System.Windows.Forms.Button()
        Me.ResPathTextBox = New System.Windows.Forms.TextBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.ThemeTestLabel_0 = New System.Windows.Forms.Label()
        Me.ThemeTestLabel = New System.Windows.Forms.Label()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.PackTestLabel_0 = New System.Windows.Forms.Label()
        Me.PackTestLabel = New System.Windows.Forms.Label()
        Me.cPanel = New System.Windows.Forms.Panel()
        Me.ComponentTestLabel_0 = New System.Windows.Forms.Label()
        Me.ComponentTestLabel = New System.Windows.Forms.Label()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.ProcessPhaseLabel = New System.Windows.Forms.Label()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.ExecuteGroupBox.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.Panel5.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.cPanel.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.SuspendLayout()
        '
        'ComponentProgressBar
        '
        Me.ComponentProgressBar.Location = New System.Drawing.Point(87, 100)
        Me.ComponentProgressBar.Name = "ComponentProgressBar"
        Me.ComponentProgressBar.Size = New System.Drawing.Size(672, 13)
        Me.ComponentProgressBar.TabIndex = 0
        '
        'ExecuteGroupBox
        '
        Me.ExecuteGroupBox.Controls.Add(Me.ModelPathTextBox)
        Me.ExecuteGroupBox.Controls.Add(Me.ModelPathLabel)
        Me.ExecuteGroupBox.Controls.Add(Me.kServErrTextBox)
        Me.ExecuteGroupBox.Controls.Add(Me.kErrTextBox)
        Me.ExecuteGroupBox.Controls.Add(Me.kServErrLabel)
        Me.ExecuteGroupBox.Controls.Add(Me.kErrLabel)
        Me.ExecuteGroupBox.Controls.Add(Me.ThemeLabel)
        Me.ExecuteGroupBox.Controls.Add(Me.PackLabel)
        Me.ExecuteGroupBox.Controls.Add(Me.ComponentLabel)
        Me.ExecuteGroupBox.Controls.Add(Me.ThemeProgressBar)
        Me.ExecuteGroupBox.Controls.Add(Me.PackProgressBar)
        Me.ExecuteGroupBox.Controls.Add(Me.StartTestButton)
        Me.ExecuteGroupBox.Controls.Add(Me.CancelTestButton)
        Me.ExecuteGroupBox.Controls.Add(Me.ComponentProgressBar)
        Me.ExecuteGroupBox.Location = New System.Drawing.Point(12, 329)
        Me.ExecuteGroupBox.Name = "ExecuteGroupBox"
        Me.ExecuteGroupBox.Size = New System.Drawing.Size(777, 226)
        Me.ExecuteGroupBox.TabIndex = 1
        Me.ExecuteGroupBox.TabStop = False
        Me.ExecuteGroupBox.Text = "Выполнение проверки"
        '
        'ModelPathTextBox
        '
        Me.ModelPathTextBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.ModelPathTextBox.ForeColor = System.Drawing.SystemColors.WindowText
        Me.ModelPathTextBox.Location = New System.Drawing.Point(103, 68)
        Me.ModelPathTextBox.Name = "ModelPathTextBox"
        Me.ModelPathTextBox.ReadOnly = True
        Me.ModelPathTextBox.Size = New System.Drawing.Size(656, 20)
        Me.ModelPathTextBox.TabIndex = 12
        '
        'ModelPathLabel
        '
        Me.ModelPathLabel.AutoSize = True
        Me.ModelPathLabel.Location = New System.Drawing.Point(10, 71)
        Me.ModelPathLabel.Name = "ModelPathLabel"
        Me.ModelPathLabel.Size = New System.Drawing.Size(87, 13)
        Me.ModelPathLabel.TabIndex = 11
        Me.ModelPathLabel.Text = "ЦМ (999 из 999)"
        '
        'kServErrTextBox
        '
        Me.kServErrTextBox.Location = New System.Drawing.Point(663, 196)
        Me.kServErrTextBox.Name = "kServErrTextBox"
        Me.kServErrTextBox.ReadOnly = True
        Me.kServErrTextBox.Size = New System.Drawing.Size(91, 20)
        Me.kServErrTextBox.TabIndex = 10
        '
        'kErrTextBox
        '
        Me.kErrTextBox.Location = New System.Drawing.Point(663, 169)
        Me.kErrTextBox.Name = "kErrTextBox"
        Me.kErrTextBox.ReadOnly = True
        Me.kErrTextBox.Size = New System.Drawing.Size(91, 20)
        Me.kErrTextBox.TabIndex = 6
        '
        'kServErrLabel
        '
        Me.kServErrLabel.AutoSize = True
        Me.kServErrLabel.Location = New System.Drawing.Point(497, 199)
        Me.kServErrLabel.Name = "kServErrLabel"
        Me.kServErrLabel.Size = New System.Drawing.Size(110, 13)
        Me.kServErrLabel.TabIndex = 9
        Me.kServErrLabel.Text = "Из них критических:"
        '
        'kErrLabel
        '
        Me.kErrLabel.AutoSize = True
        Me.kErrLabel.Location = New System.Drawing.Point(497, 176)
        Me.kErrLabel.Name = "kErrLabel"
        Me.kErrLabel.Size = New System.Drawing.Size(160, 13)
        Me.kErrLabel.TabIndex = 8
        Me.kErrLabel.Text = "Число обнаруженных ошибок:"
        '
        'ThemeLabel
        '
        Me.ThemeLabel.AutoSize = True
        Me.ThemeLabel.Location = New System.Drawing.Point(41, 139)
        Me.ThemeLabel.Name = "ThemeLabel"
        Me.ThemeLabel.Size = New System.Drawing.Size(36, 13)
        Me.ThemeLabel.TabIndex = 7
        Me.ThemeLabel.Text = "Темы"
        '
        'PackLabel
        '
        Me.PackLabel.AutoSize = True
        Me.PackLabel.Location = New System.Drawing.Point(32, 121)
        Me.PackLabel.Name = "PackLabel"
        Me.PackLabel.Size = New System.Drawing.Size(46, 13)
        Me.PackLabel.TabIndex = 6
        Me.PackLabel.Text = "Пакеты"
        '
        'ComponentLabel
        '
        Me.ComponentLabel.AutoSize = True
        Me.ComponentLabel.Location = New System.Drawing.Point(10, 100)
        Me.ComponentLabel.Name = "ComponentLabel"
        Me.ComponentLabel.Size = New System.Drawing.Size(71, 13)
        Me.ComponentLabel.TabIndex = 5
        Me.ComponentLabel.Text = "Компоненты"
        '
        'ThemeProgressBar
        '
        Me.ThemeProgressBar.Location = New System.Drawing.Point(87, 138)
        Me.ThemeProgressBar.Name = "ThemeProgressBar"
        Me.ThemeProgressBar.Size = New System.Drawing.Size(672, 14)
        Me.ThemeProgressBar.TabIndex = 4
        '
        'PackProgressBar
        '
        Me.PackProgressBar.Location = New System.Drawing.Point(87, 119)
        Me.PackProgressBar.Name = "PackProgressBar"
        Me.PackProgressBar.Size = New System.Drawing.Size(672, 13)
        Me.PackProgressBar.TabIndex = 3
        '
        'StartTestButton
        '
        Me.StartTestButton.Location = New System.Drawing.Point(10, 23)
        Me.StartTestButton.Name = "StartTestButton"
        Me.StartTestButton.Size = New System.Drawing.Size(196, 23)
        Me.StartTestButton.TabIndex = 2
        Me.StartTestButton.Text = "Начать выполнение проверки"
        Me.StartTestButton.UseVisualStyleBackColor = True
        '
        'CancelTestButton
        '
        Me.CancelTestButton.Location = New System.Drawing.Point(212, 23)
        Me.CancelTestButton.Name = "CancelTestButton"
        Me.CancelTestButton.Size = New System.Drawing.Size(196, 23)
        Me.CancelTestButton.TabIndex = 1
        Me.CancelTestButton.Text = "Прекратить выполнение проверки"
        Me.CancelTestButton.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.ksrcModelsLabel)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.FindSrcButton)
        Me.GroupBox1.Controls.Add(Me.SrcPathTextBox)
        Me.GroupBox1.Location = New System.Drawing.Point(70, 240)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(658, 75)
        Me.GroupBox1.TabIndex = 2
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Папка исходных данных"
        '
        'ksrcModelsLabel
        '
        Me.ksrcModelsLabel.AutoSize = True
        Me.ksrcModelsLabel.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.ksrcModelsLabel.Location = New System.Drawing.Point(147, 52)
        Me.ksrcModelsLabel.Name = "ksrcModelsLabel"
        Me.ksrcModelsLabel.Size = New System.Drawing.Size(13, 13)
        Me.ksrcModelsLabel.TabIndex = 13
        Me.ksrcModelsLabel.Text = "0"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.Label4.Location = New System.Drawing.Point(7, 52)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(134, 13)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "Число проверяемых ЦМ:"
        '
        'FindSrcButton
        '
        Me.FindSrcButton.Image = CType(resources.GetObject("FindSrcButton.Image"), System.Drawing.Image)
        Me.FindSrcButton.Location = New System.Drawing.Point(614, 20)
        Me.FindSrcButton.Name = "FindSrcButton"
        Me.FindSrcButton.Size = New System.Drawing.Size(30, 23)
        Me.FindSrcButton.TabIndex = 1
        Me.FindSrcButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.FindSrcButton.UseVisualStyleBackColor = False
        '
        'SrcPathTextBox
        '
        Me.SrcPathTextBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.SrcPathTextBox.ForeColor = System.Drawing.SystemColors.WindowText
        Me.SrcPathTextBox.Location = New System.Drawing.Point(6, 20)
        Me.SrcPathTextBox.Name = "SrcPathTextBox"
        Me.SrcPathTextBox.ReadOnly = True
        Me.SrcPathTextBox.Size = New System.Drawing.Size(602, 20)
        Me.SrcPathTextBox.TabIndex = 0
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.MassTestCheckBox)
        Me.GroupBox2.Controls.Add(Me.FlagRigorousTypeCheckBox)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.MinToeTextBox)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.EBZPathTextBox)
        Me.GroupBox2.Controls.Add(Me.FindEBZButton)
        Me.GroupBox2.Controls.Add(Me.FlagDOSLegendCheckBox)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.GeometryPrecisionTextBox)
        Me.GroupBox2.Controls.Add(Me.TestGeometryCheckBox)
        Me.GroupBox2.Location = New System.Drawing.Point(71, 20)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(657, 147)
        Me.GroupBox2.TabIndex = 3
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Параметры верификации"
        '
        'MassTestCheckBox
        '
        Me.MassTestCheckBox.AutoSize = True
        Me.MassTestCheckBox.Location = New System.Drawing.Point(372, 117)
        Me.MassTestCheckBox.Name = "MassTestCheckBox"
        Me.MassTestCheckBox.Size = New System.Drawing.Size(229, 17)
        Me.MassTestCheckBox.TabIndex = 15
        Me.MassTestCheckBox.Text = "Массовая проверка цифровых моделей"
        Me.MassTestCheckBox.UseVisualStyleBackColor = True
        '
        'FlagRigorousTypeCheckBox
        '
        Me.FlagRigorousTypeCheckBox.AutoSize = True
        Me.FlagRigorousTypeCheckBox.Checked = True
        Me.FlagRigorousTypeCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.FlagRigorousTypeCheckBox.Location = New System.Drawing.Point(10, 117)
        Me.FlagRigorousTypeCheckBox.Name = "FlagRigorousTypeCheckBox"
        Me.FlagRigorousTypeCheckBox.Size = New System.Drawing.Size(204, 17)
        Me.FlagRigorousTypeCheckBox.TabIndex = 14
        Me.FlagRigorousTypeCheckBox.Text = "Строгая проверка типов атрибутов"
        Me.FlagRigorousTypeCheckBox.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(372, 93)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(211, 13)
        Me.Label3.TabIndex = 13
        Me.Label3.Text = "Минимальная величина схождения (мм)"
        '
        'MinToeTextBox
        '
        Me.MinToeTextBox.Location = New System.Drawing.Point(265, 89)
        Me.MinToeTextBox.Name = "MinToeTextBox"
        Me.MinToeTextBox.Size = New System.Drawing.Size(91, 20)
        Me.MinToeTextBox.TabIndex = 12
        Me.MinToeTextBox.Text = "0,5"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.Label2.Location = New System.Drawing.Point(317, 21)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(225, 13)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "Эталонная база изобразительных средств"
        '
        'EBZPathTextBox
        '
        Me.EBZPathTextBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.EBZPathTextBox.Location = New System.Drawing.Point(6, 39)
        Me.EBZPathTextBox.Name = "EBZPathTextBox"
        Me.EBZPathTextBox.ReadOnly = True
        Me.EBZPathTextBox.Size = New System.Drawing.Size(601, 20)
        Me.EBZPathTextBox.TabIndex = 2
        '
        'FindEBZButton
        '
        Me.FindEBZButton.Image = CType(resources.GetObject("FindEBZButton.Image"), System.Drawing.Image)
        Me.FindEBZButton.Location = New System.Drawing.Point(613, 37)
        Me.FindEBZButton.Name = "FindEBZButton"
        Me.FindEBZButton.Size = New System.Drawing.Size(30, 23)
        Me.FindEBZButton.TabIndex = 3
        Me.FindEBZButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.FindEBZButton.UseVisualStyleBackColor = False
        '
        'FlagDOSLegendCheckBox
        '
        Me.FlagDOSLegendCheckBox.AutoSize = True
        Me.FlagDOSLegendCheckBox.Location = New System.Drawing.Point(10, 92)
        Me.FlagDOSLegendCheckBox.Name = "FlagDOSLegendCheckBox"
        Me.FlagDOSLegendCheckBox.Size = New System.Drawing.Size(151, 17)
        Me.FlagDOSLegendCheckBox.TabIndex = 5
        Me.FlagDOSLegendCheckBox.Text = "Кодировка легенд - DOS"
        Me.FlagDOSLegendCheckBox.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(372, 71)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(204, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Максимальная величина невязки (мм)"
        '
        'GeometryPrecisionTextBox
        '
        Me.GeometryPrecisionTextBox.Location = New System.Drawing.Point(265, 67)
        Me.GeometryPrecisionTextBox.Name = "GeometryPrecisionTextBox"
        Me.GeometryPrecisionTextBox.Size = New System.Drawing.Size(91, 20)
        Me.GeometryPrecisionTextBox.TabIndex = 3
        Me.GeometryPrecisionTextBox.Text = "0,01"
        '
        'TestGeometryCheckBox
        '
        Me.TestGeometryCheckBox.AutoSize = True
        Me.TestGeometryCheckBox.Location = New System.Drawing.Point(10, 67)
        Me.TestGeometryCheckBox.Name = "TestGeometryCheckBox"
        Me.TestGeometryCheckBox.Size = New System.Drawing.Size(233, 17)
        Me.TestGeometryCheckBox.TabIndex = 2
        Me.TestGeometryCheckBox.Text = "Включить проверку геометрии объектов"
        Me.TestGeometryCheckBox.UseVisualStyleBackColor = True
        '
        'FindResButton
        '
        Me.FindResButton.Image = CType(resources.GetObject("FindResButton.Image"), System.Drawing.Image)
        Me.FindResButton.Location = New System.Drawing.Point(614, 17)
        Me.FindResButton.Name = "FindResButton"
        Me.FindResButton.Size = New System.Drawing.Size(30, 23)
        Me.FindResButton.TabIndex = 1
        Me.FindResButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.FindResButton.UseVisualStyleBackColor = False
        '
        'ResPathTextBox
        '
        Me.ResPathTextBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.ResPathTextBox.Location = New System.Drawing.Point(6, 19)
        Me.ResPathTextBox.Name = "ResPathTextBox"
        Me.ResPathTextBox.ReadOnly = True
        Me.ResPathTextBox.Size = New System.Drawing.Size(602, 20)
        Me.ResPathTextBox.TabIndex = 0
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.ResPathTextBox)
        Me.GroupBox3.Controls.Add(Me.FindResButton)
        Me.GroupBox3.Location = New System.Drawing.Point(70, 179)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(658, 48)
        Me.GroupBox3.TabIndex = 4
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Папка для записи результатов проверки"
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel1.Controls.Add(Me.Panel5)
        Me.Panel1.Controls.Add(Me.Panel4)
        Me.Panel1.Controls.Add(Me.cPanel)
        Me.Panel1.Controls.Add(Me.Panel3)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 569)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(801, 29)
        Me.Panel1.TabIndex = 5
        '
        'Panel5
        '
        Me.Panel5.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel5.Controls.Add(Me.ThemeTestLabel_0)
        Me.Panel5.Controls.Add(Me.ThemeTestLabel)
        Me.Panel5.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel5.Location = New System.Drawing.Point(461, 0)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(158, 25)
        Me.Panel5.TabIndex = 3
        '
        'ThemeTestLabel_0
        '
        Me.ThemeTestLabel_0.AutoSize = True
        Me.ThemeTestLabel_0.Location = New System.Drawing.Point(9, 5)
        Me.ThemeTestLabel_0.Name = "ThemeTestLabel_0"
        Me.ThemeTestLabel_0.Size = New System.Drawing.Size(37, 13)
        Me.ThemeTestLabel_0.TabIndex = 1
        Me.ThemeTestLabel_0.Text = "Тема:"
        '
        'ThemeTestLabel
        '
        Me.ThemeTestLabel.AutoSize = True
        Me.ThemeTestLabel.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.ThemeTestLabel.Location = New System.Drawing.Point(46, 6)
        Me.ThemeTestLabel.Name = "ThemeTestLabel"
        Me.ThemeTestLabel.Size = New System.Drawing.Size(66, 13)
        Me.ThemeTestLabel.TabIndex = 0
        Me.ThemeTestLabel.Text = " TOPO_З_Е"
        '
        'Panel4
        '
        Me.Panel4.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel4.Controls.Add(Me.PackTestLabel_0)
        Me.Panel4.Controls.Add(Me.PackTestLabel)
        Me.Panel4.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel4.Location = New System.Drawing.Point(619, 0)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(178, 25)
        Me.Panel4.TabIndex = 2
        '
        'PackTestLabel_0
        '
        Me.PackTestLabel_0.AutoSize = True
        Me.PackTestLabel_0.Location = New System.Drawing.Point(5, 6)
        Me.PackTestLabel_0.Name = "PackTestLabel_0"
        Me.PackTestLabel_0.Size = New System.Drawing.Size(44, 13)
        Me.PackTestLabel_0.TabIndex = 1
        Me.PackTestLabel_0.Text = "Пакет: "
        '
        'PackTestLabel
        '
        Me.PackTestLabel.AutoSize = True
        Me.PackTestLabel.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.PackTestLabel.Location = New System.Drawing.Point(45, 6)
        Me.PackTestLabel.Name = "PackTestLabel"
        Me.PackTestLabel.Size = New System.Drawing.Size(50, 13)
        Me.PackTestLabel.TabIndex = 0
        Me.PackTestLabel.Text = "TOPO_З"
        '
        'cPanel
        '
        Me.cPanel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.cPanel.Controls.Add(Me.ComponentTestLabel_0)
        Me.cPanel.Controls.Add(Me.ComponentTestLabel)
        Me.cPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cPanel.Location = New System.Drawing.Point(150, 0)
        Me.cPanel.Name = "cPanel"
        Me.cPanel.Size = New System.Drawing.Size(647, 25)
        Me.cPanel.TabIndex = 1
        '
        'ComponentTestLabel_0
        '
        Me.ComponentTestLabel_0.AutoSize = True
        Me.ComponentTestLabel_0.Location = New System.Drawing.Point(5, 5)
        Me.ComponentTestLabel_0.Name = "ComponentTestLabel_0"
        Me.ComponentTestLabel_0.Size = New System.Drawing.Size(40, 13)
        Me.ComponentTestLabel_0.TabIndex = 1
        Me.ComponentTestLabel_0.Text = "Комп.:"
        '
        'ComponentTestLabel
        '
        Me.ComponentTestLabel.AutoSize = True
        Me.ComponentTestLabel.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.ComponentTestLabel.Location = New System.Drawing.Point(45, 6)
        Me.ComponentTestLabel.Name = "ComponentTestLabel"
        Me.ComponentTestLabel.Size = New System.Drawing.Size(37, 13)
        Me.ComponentTestLabel.TabIndex = 0
        Me.ComponentTestLabel.Text = "TOPO"
        '
        'Panel3
        '
        Me.Panel3.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel3.Controls.Add(Me.ProcessPhaseLabel)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel3.Location = New System.Drawing.Point(0, 0)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(150, 25)
        Me.Panel3.TabIndex = 0
        '
        'ProcessPhaseLabel
        '
        Me.ProcessPhaseLabel.AutoSize = True
        Me.ProcessPhaseLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.ProcessPhaseLabel.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.ProcessPhaseLabel.Location = New System.Drawing.Point(4, 6)
        Me.ProcessPhaseLabel.Name = "ProcessPhaseLabel"
        Me.ProcessPhaseLabel.Size = New System.Drawing.Size(132, 13)
        Me.ProcessPhaseLabel.TabIndex = 0
        Me.ProcessPhaseLabel.Text = "Проверка геометрии"
        '
        'Panel2
        '
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.ForeColor = System.Drawing.Color.Red
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(801, 598)
        Me.Panel2.TabIndex = 6
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(801, 598)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.ExecuteGroupBox)
        Me.Controls.Add(Me.Panel2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "Верификация цифровых моделей Госгеолкарты  (версия 2.3 2024 год)"
        Me.ExecuteGroupBox.ResumeLayout(False)
        Me.ExecuteGroupBox.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel5.ResumeLayout(False)
        Me.Panel5.PerformLayout()
        Me.Panel4.ResumeLayout(False)
        Me.Panel4.PerformLayout()
        Me.cPanel.ResumeLayout(False)
        Me.cPanel.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ComponentProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents ExecuteGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents StartTestButton As System.Windows.Forms.Button
    Friend WithEvents CancelTestButton As System.Windows.Forms.Button
    Friend WithEvents PackProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents FindSrcButton As System.Windows.Forms.Button
    Friend WithEvents SrcPathTextBox As System.Windows.Forms.TextBox
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GeometryPrecisionTextBox As System.Windows.Forms.TextBox
    Friend WithEvents TestGeometryCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents FindResButton As System.Windows.Forms.Button
    Friend WithEvents ResPathTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents FlagDOSLegendCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents ThemeLabel As System.Windows.Forms.Label
    Friend WithEvents PackLabel As System.Windows.Forms.Label
    Friend WithEvents ComponentLabel As System.Windows.Forms.Label
    Friend WithEvents ThemeProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents kServErrTextBox As System.Windows.Forms.TextBox
    Friend WithEvents kErrTextBox As System.Windows.Forms.TextBox
    Friend WithEvents kServErrLabel As System.Windows.Forms.Label
    Friend WithEvents kErrLabel As System.Windows.Forms.Label
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents ProcessPhaseLabel As System.Windows.Forms.Label
    Friend WithEvents cPanel As System.Windows.Forms.Panel
    Friend WithEvents ComponentTestLabel As System.Windows.Forms.Label
    Friend WithEvents Panel5 As System.Windows.Forms.Panel
    Friend WithEvents ThemeTestLabel As System.Windows.Forms.Label
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents PackTestLabel As System.Windows.Forms.Label
    Friend WithEvents ThemeTestLabel_0 As System.Windows.Forms.Label
    Friend WithEvents PackTestLabel_0 As System.Windows.Forms.Label
    Friend WithEvents ComponentTestLabel_0 As System.Windows.Forms.Label
    Friend WithEvents EBZPathTextBox As System.Windows.Forms.TextBox
    Friend WithEvents FindEBZButton As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents MinToeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents FlagRigorousTypeCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents ModelPathLabel As System.Windows.Forms.Label
    Friend WithEvents ModelPathTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ksrcModelsLabel As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents MassTestCheckBox As System.Windows.Forms.CheckBox
End Class
