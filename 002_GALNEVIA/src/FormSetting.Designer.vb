Partial Class FormSetting
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormSetting))
        Me.TabControlAlgo = New System.Windows.Forms.TabControl()
        Me.TabPageAuto = New System.Windows.Forms.TabPage()
        Me.GroupBoxFlow = New System.Windows.Forms.GroupBox()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.PanelCheckId = New System.Windows.Forms.Panel()
        Me.LabelProNo = New System.Windows.Forms.Label()
        Me.CheckBoxCheckId = New System.Windows.Forms.CheckBox()
        Me.ComboBoxProNo = New System.Windows.Forms.ComboBox()
        Me.ComboBoxAdNo = New System.Windows.Forms.ComboBox()
        Me.LabelAdNo = New System.Windows.Forms.Label()
        Me.PanelCheckBadBlock = New System.Windows.Forms.Panel()
        Me.CheckBoxCheckBadBlockByOne = New System.Windows.Forms.CheckBox()
        Me.CheckBoxCheckBadBlock = New System.Windows.Forms.CheckBox()
        Me.PanelBlank = New System.Windows.Forms.Panel()
        Me.CheckBoxBlank = New System.Windows.Forms.CheckBox()
        Me.ComboBoxBlankBlocks = New System.Windows.Forms.ComboBox()
        Me.RadioButtonBlankStop = New System.Windows.Forms.RadioButton()
        Me.RadioButtonBlankErase = New System.Windows.Forms.RadioButton()
        Me.PanelErase = New System.Windows.Forms.Panel()
        Me.CheckBoxEraseCheckBadBlockByOne = New System.Windows.Forms.CheckBox()
        Me.CheckBoxEraseBlank = New System.Windows.Forms.CheckBox()
        Me.CheckBoxEraseCheckBadBlock = New System.Windows.Forms.CheckBox()
        Me.CheckBoxErase = New System.Windows.Forms.CheckBox()
        Me.PanelProgram = New System.Windows.Forms.Panel()
        Me.CheckBoxProgramVerify = New System.Windows.Forms.CheckBox()
        Me.CheckBoxProgram = New System.Windows.Forms.CheckBox()
        Me.PanelVerify = New System.Windows.Forms.Panel()
        Me.CheckBoxVerify = New System.Windows.Forms.CheckBox()
        Me.PanelEraseLast = New System.Windows.Forms.Panel()
        Me.CheckBoxEraseLast = New System.Windows.Forms.CheckBox()
        Me.LabelMass = New System.Windows.Forms.Label()
        Me.GroupBoxSetting = New System.Windows.Forms.GroupBox()
        Me.PanelSkipBadBlockMode = New System.Windows.Forms.Panel()
        Me.LabelSkipBadBlockMode = New System.Windows.Forms.Label()
        Me.ComboBoxSkipBadBlockMode = New System.Windows.Forms.ComboBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.LabelUserBlock = New System.Windows.Forms.Label()
        Me.LabelGoodBlocks = New System.Windows.Forms.Label()
        Me.LabelBadBlockMarkAddr = New System.Windows.Forms.Label()
        Me.LabelBadBlockMarkValue = New System.Windows.Forms.Label()
        Me.ComboUserBlockStart = New System.Windows.Forms.ComboBox()
        Me.ComboUserBlockEnd = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ComboBadBlockMarkValue = New System.Windows.Forms.ComboBox()
        Me.ComboGoodBlockStart = New System.Windows.Forms.ComboBox()
        Me.ComboBadBlockMarkAddr = New System.Windows.Forms.ComboBox()
        Me.ComboGoodBlockEnd = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.LabelSelectSector = New System.Windows.Forms.Label()
        Me.PanelIntEcc = New System.Windows.Forms.Panel()
        Me.CheckBoxIntEccEnable = New System.Windows.Forms.CheckBox()
        Me.ComboBoxIntEccMode = New System.Windows.Forms.ComboBox()
        Me.PanelSwBit = New System.Windows.Forms.Panel()
        Me.CheckBoxSwBitByPart = New System.Windows.Forms.CheckBox()
        Me.ButtonSwBitBySetting = New System.Windows.Forms.Button()
        Me.LabelSw = New System.Windows.Forms.Label()
        Me.ComboSwByte = New System.Windows.Forms.ComboBox()
        Me.ComboSwBit = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.PanelBadBlockMax = New System.Windows.Forms.Panel()
        Me.CheckBoxBadBlockMaxByPart = New System.Windows.Forms.CheckBox()
        Me.LabelBadBlockMaxCound = New System.Windows.Forms.Label()
        Me.ComboBadBlockMaxCound = New System.Windows.Forms.ComboBox()
        Me.GroupBoxOptions = New System.Windows.Forms.GroupBox()
        Me.FlowLayoutPanel2 = New System.Windows.Forms.FlowLayoutPanel()
        Me.PanelOptionStop = New System.Windows.Forms.Panel()
        Me.CheckBoxAccessUserBlocks = New System.Windows.Forms.CheckBox()
        Me.CheckBoxStopBySwapBits = New System.Windows.Forms.CheckBox()
        Me.CheckBoxStopByGoodBlocks = New System.Windows.Forms.CheckBox()
        Me.CheckBoxStopByBadBlockCount = New System.Windows.Forms.CheckBox()
        Me.PanelOptionBlankWrite = New System.Windows.Forms.Panel()
        Me.CheckBoxWriteBlankBlock = New System.Windows.Forms.CheckBox()
        Me.CheckBoxWriteBlankPage = New System.Windows.Forms.CheckBox()
        Me.TabPageAbout = New System.Windows.Forms.TabPage()
        Me.GroupBoxAbout = New System.Windows.Forms.GroupBox()
        Me.txtAbout = New System.Windows.Forms.RichTextBox()
        Me.LabelAbout = New System.Windows.Forms.Label()
        Me.ButtonReProgramSetting = New System.Windows.Forms.Button()
        Me.LabelReadMode = New System.Windows.Forms.Label()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.ButtonDefault = New System.Windows.Forms.Button()
        Me.ButtonOk = New System.Windows.Forms.Button()
        Me.ErrorProvider1 = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.ButtonQcVerifySetting = New System.Windows.Forms.Button()
        Me.ButtonNewProgramSetting = New System.Windows.Forms.Button()
        Me.TabControlAlgo.SuspendLayout()
        Me.TabPageAuto.SuspendLayout()
        Me.GroupBoxFlow.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.PanelCheckId.SuspendLayout()
        Me.PanelCheckBadBlock.SuspendLayout()
        Me.PanelBlank.SuspendLayout()
        Me.PanelErase.SuspendLayout()
        Me.PanelProgram.SuspendLayout()
        Me.PanelVerify.SuspendLayout()
        Me.PanelEraseLast.SuspendLayout()
        Me.GroupBoxSetting.SuspendLayout()
        Me.PanelSkipBadBlockMode.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.PanelIntEcc.SuspendLayout()
        Me.PanelSwBit.SuspendLayout()
        Me.PanelBadBlockMax.SuspendLayout()
        Me.GroupBoxOptions.SuspendLayout()
        Me.FlowLayoutPanel2.SuspendLayout()
        Me.PanelOptionStop.SuspendLayout()
        Me.PanelOptionBlankWrite.SuspendLayout()
        Me.TabPageAbout.SuspendLayout()
        Me.GroupBoxAbout.SuspendLayout()
        CType(Me.ErrorProvider1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TabControlAlgo
        '
        Me.TabControlAlgo.Controls.Add(Me.TabPageAuto)
        Me.TabControlAlgo.Controls.Add(Me.TabPageAbout)
        Me.TabControlAlgo.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.TabControlAlgo.HotTrack = True
        Me.TabControlAlgo.ItemSize = New System.Drawing.Size(40, 22)
        Me.TabControlAlgo.Location = New System.Drawing.Point(8, 8)
        Me.TabControlAlgo.Margin = New System.Windows.Forms.Padding(0)
        Me.TabControlAlgo.Multiline = True
        Me.TabControlAlgo.Name = "TabControlAlgo"
        Me.TabControlAlgo.SelectedIndex = 0
        Me.TabControlAlgo.Size = New System.Drawing.Size(612, 576)
        Me.TabControlAlgo.TabIndex = 11
        '
        'TabPageAuto
        '
        Me.TabPageAuto.Controls.Add(Me.GroupBoxFlow)
        Me.TabPageAuto.Controls.Add(Me.LabelMass)
        Me.TabPageAuto.Controls.Add(Me.GroupBoxSetting)
        Me.TabPageAuto.Controls.Add(Me.GroupBoxOptions)
        Me.TabPageAuto.Location = New System.Drawing.Point(4, 26)
        Me.TabPageAuto.Margin = New System.Windows.Forms.Padding(2)
        Me.TabPageAuto.Name = "TabPageAuto"
        Me.TabPageAuto.Padding = New System.Windows.Forms.Padding(2)
        Me.TabPageAuto.Size = New System.Drawing.Size(604, 546)
        Me.TabPageAuto.TabIndex = 0
        Me.TabPageAuto.Text = "烧录流程及选项"
        Me.TabPageAuto.UseVisualStyleBackColor = True
        '
        'GroupBoxFlow
        '
        Me.GroupBoxFlow.Controls.Add(Me.FlowLayoutPanel1)
        Me.GroupBoxFlow.Location = New System.Drawing.Point(8, 36)
        Me.GroupBoxFlow.Margin = New System.Windows.Forms.Padding(0)
        Me.GroupBoxFlow.Name = "GroupBoxFlow"
        Me.GroupBoxFlow.Padding = New System.Windows.Forms.Padding(8)
        Me.GroupBoxFlow.Size = New System.Drawing.Size(288, 340)
        Me.GroupBoxFlow.TabIndex = 119
        Me.GroupBoxFlow.TabStop = False
        Me.GroupBoxFlow.Text = "烧录流程"
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.PanelCheckId)
        Me.FlowLayoutPanel1.Controls.Add(Me.PanelCheckBadBlock)
        Me.FlowLayoutPanel1.Controls.Add(Me.PanelBlank)
        Me.FlowLayoutPanel1.Controls.Add(Me.PanelErase)
        Me.FlowLayoutPanel1.Controls.Add(Me.PanelProgram)
        Me.FlowLayoutPanel1.Controls.Add(Me.PanelVerify)
        Me.FlowLayoutPanel1.Controls.Add(Me.PanelEraseLast)
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(8, 22)
        Me.FlowLayoutPanel1.Margin = New System.Windows.Forms.Padding(0)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(272, 316)
        Me.FlowLayoutPanel1.TabIndex = 0
        '
        'PanelCheckId
        '
        Me.PanelCheckId.Controls.Add(Me.LabelProNo)
        Me.PanelCheckId.Controls.Add(Me.CheckBoxCheckId)
        Me.PanelCheckId.Controls.Add(Me.ComboBoxProNo)
        Me.PanelCheckId.Controls.Add(Me.ComboBoxAdNo)
        Me.PanelCheckId.Controls.Add(Me.LabelAdNo)
        Me.PanelCheckId.Location = New System.Drawing.Point(0, 0)
        Me.PanelCheckId.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelCheckId.Name = "PanelCheckId"
        Me.PanelCheckId.Size = New System.Drawing.Size(272, 72)
        Me.PanelCheckId.TabIndex = 0
        '
        'LabelProNo
        '
        Me.LabelProNo.AutoSize = True
        Me.LabelProNo.Location = New System.Drawing.Point(8, 4)
        Me.LabelProNo.Name = "LabelProNo"
        Me.LabelProNo.Size = New System.Drawing.Size(65, 12)
        Me.LabelProNo.TabIndex = 118
        Me.LabelProNo.Text = "指定编程器"
        '
        'CheckBoxCheckId
        '
        Me.CheckBoxCheckId.AutoSize = True
        Me.CheckBoxCheckId.Checked = True
        Me.CheckBoxCheckId.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxCheckId.Location = New System.Drawing.Point(8, 52)
        Me.CheckBoxCheckId.Name = "CheckBoxCheckId"
        Me.CheckBoxCheckId.Size = New System.Drawing.Size(174, 16)
        Me.CheckBoxCheckId.TabIndex = 14
        Me.CheckBoxCheckId.Text = "检查器件 (ID不符终止操作)"
        Me.CheckBoxCheckId.UseVisualStyleBackColor = True
        '
        'ComboBoxProNo
        '
        Me.ComboBoxProNo.FormattingEnabled = True
        Me.ComboBoxProNo.Items.AddRange(New Object() {"自动识别", "1", "2", "3", "4", "5", "6", "7", "8", "9", "10", "11", "12"})
        Me.ComboBoxProNo.Location = New System.Drawing.Point(8, 24)
        Me.ComboBoxProNo.MaxDropDownItems = 32
        Me.ComboBoxProNo.MaxLength = 8
        Me.ComboBoxProNo.Name = "ComboBoxProNo"
        Me.ComboBoxProNo.Size = New System.Drawing.Size(108, 20)
        Me.ComboBoxProNo.TabIndex = 120
        Me.ComboBoxProNo.Text = "自动识别"
        '
        'ComboBoxAdNo
        '
        Me.ComboBoxAdNo.FormattingEnabled = True
        Me.ComboBoxAdNo.Items.AddRange(New Object() {"全部", "1", "2", "3", "4"})
        Me.ComboBoxAdNo.Location = New System.Drawing.Point(156, 24)
        Me.ComboBoxAdNo.MaxDropDownItems = 32
        Me.ComboBoxAdNo.MaxLength = 8
        Me.ComboBoxAdNo.Name = "ComboBoxAdNo"
        Me.ComboBoxAdNo.Size = New System.Drawing.Size(108, 20)
        Me.ComboBoxAdNo.TabIndex = 119
        Me.ComboBoxAdNo.Text = "全部"
        '
        'LabelAdNo
        '
        Me.LabelAdNo.AutoSize = True
        Me.LabelAdNo.Location = New System.Drawing.Point(156, 4)
        Me.LabelAdNo.Name = "LabelAdNo"
        Me.LabelAdNo.Size = New System.Drawing.Size(65, 12)
        Me.LabelAdNo.TabIndex = 121
        Me.LabelAdNo.Text = "指定适配器"
        '
        'PanelCheckBadBlock
        '
        Me.PanelCheckBadBlock.Controls.Add(Me.CheckBoxCheckBadBlockByOne)
        Me.PanelCheckBadBlock.Controls.Add(Me.CheckBoxCheckBadBlock)
        Me.PanelCheckBadBlock.Location = New System.Drawing.Point(0, 72)
        Me.PanelCheckBadBlock.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelCheckBadBlock.Name = "PanelCheckBadBlock"
        Me.PanelCheckBadBlock.Size = New System.Drawing.Size(272, 26)
        Me.PanelCheckBadBlock.TabIndex = 6
        '
        'CheckBoxCheckBadBlockByOne
        '
        Me.CheckBoxCheckBadBlockByOne.AutoSize = True
        Me.CheckBoxCheckBadBlockByOne.Location = New System.Drawing.Point(156, 4)
        Me.CheckBoxCheckBadBlockByOne.Name = "CheckBoxCheckBadBlockByOne"
        Me.CheckBoxCheckBadBlockByOne.Size = New System.Drawing.Size(72, 16)
        Me.CheckBoxCheckBadBlockByOne.TabIndex = 123
        Me.CheckBoxCheckBadBlockByOne.Text = "逐个检测"
        Me.CheckBoxCheckBadBlockByOne.UseVisualStyleBackColor = True
        '
        'CheckBoxCheckBadBlock
        '
        Me.CheckBoxCheckBadBlock.AutoSize = True
        Me.CheckBoxCheckBadBlock.Checked = True
        Me.CheckBoxCheckBadBlock.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxCheckBadBlock.Location = New System.Drawing.Point(8, 4)
        Me.CheckBoxCheckBadBlock.Name = "CheckBoxCheckBadBlock"
        Me.CheckBoxCheckBadBlock.Size = New System.Drawing.Size(150, 16)
        Me.CheckBoxCheckBadBlock.TabIndex = 0
        Me.CheckBoxCheckBadBlock.Text = "检测坏块 (新料须勾选)"
        Me.CheckBoxCheckBadBlock.UseVisualStyleBackColor = True
        '
        'PanelBlank
        '
        Me.PanelBlank.Controls.Add(Me.CheckBoxBlank)
        Me.PanelBlank.Controls.Add(Me.ComboBoxBlankBlocks)
        Me.PanelBlank.Controls.Add(Me.RadioButtonBlankStop)
        Me.PanelBlank.Controls.Add(Me.RadioButtonBlankErase)
        Me.PanelBlank.Location = New System.Drawing.Point(0, 98)
        Me.PanelBlank.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelBlank.Name = "PanelBlank"
        Me.PanelBlank.Size = New System.Drawing.Size(272, 48)
        Me.PanelBlank.TabIndex = 1
        '
        'CheckBoxBlank
        '
        Me.CheckBoxBlank.AutoSize = True
        Me.CheckBoxBlank.Location = New System.Drawing.Point(8, 4)
        Me.CheckBoxBlank.Name = "CheckBoxBlank"
        Me.CheckBoxBlank.Size = New System.Drawing.Size(48, 16)
        Me.CheckBoxBlank.TabIndex = 2
        Me.CheckBoxBlank.Text = "查空"
        Me.CheckBoxBlank.UseVisualStyleBackColor = True
        '
        'ComboBoxBlankBlocks
        '
        Me.ComboBoxBlankBlocks.FormattingEnabled = True
        Me.ComboBoxBlankBlocks.Items.AddRange(New Object() {"整个芯片", "前面1Block", "前面8Blocks"})
        Me.ComboBoxBlankBlocks.Location = New System.Drawing.Point(156, 2)
        Me.ComboBoxBlankBlocks.MaxDropDownItems = 32
        Me.ComboBoxBlankBlocks.MaxLength = 8
        Me.ComboBoxBlankBlocks.Name = "ComboBoxBlankBlocks"
        Me.ComboBoxBlankBlocks.Size = New System.Drawing.Size(108, 20)
        Me.ComboBoxBlankBlocks.TabIndex = 39
        Me.ComboBoxBlankBlocks.Text = "前面1Block"
        Me.ToolTip1.SetToolTip(Me.ComboBoxBlankBlocks, "查空芯片Block 0")
        Me.ComboBoxBlankBlocks.Visible = False
        '
        'RadioButtonBlankStop
        '
        Me.RadioButtonBlankStop.AutoSize = True
        Me.RadioButtonBlankStop.Checked = True
        Me.RadioButtonBlankStop.Enabled = False
        Me.RadioButtonBlankStop.Location = New System.Drawing.Point(24, 26)
        Me.RadioButtonBlankStop.Name = "RadioButtonBlankStop"
        Me.RadioButtonBlankStop.Size = New System.Drawing.Size(83, 16)
        Me.RadioButtonBlankStop.TabIndex = 13
        Me.RadioButtonBlankStop.TabStop = True
        Me.RadioButtonBlankStop.Text = "非空后终止"
        Me.RadioButtonBlankStop.UseVisualStyleBackColor = True
        '
        'RadioButtonBlankErase
        '
        Me.RadioButtonBlankErase.AutoSize = True
        Me.RadioButtonBlankErase.Enabled = False
        Me.RadioButtonBlankErase.Location = New System.Drawing.Point(158, 26)
        Me.RadioButtonBlankErase.Name = "RadioButtonBlankErase"
        Me.RadioButtonBlankErase.Size = New System.Drawing.Size(83, 16)
        Me.RadioButtonBlankErase.TabIndex = 13
        Me.RadioButtonBlankErase.Text = "非空后擦除"
        Me.RadioButtonBlankErase.UseVisualStyleBackColor = True
        '
        'PanelErase
        '
        Me.PanelErase.Controls.Add(Me.CheckBoxEraseCheckBadBlockByOne)
        Me.PanelErase.Controls.Add(Me.CheckBoxEraseBlank)
        Me.PanelErase.Controls.Add(Me.CheckBoxEraseCheckBadBlock)
        Me.PanelErase.Controls.Add(Me.CheckBoxErase)
        Me.PanelErase.Location = New System.Drawing.Point(0, 146)
        Me.PanelErase.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelErase.Name = "PanelErase"
        Me.PanelErase.Size = New System.Drawing.Size(272, 70)
        Me.PanelErase.TabIndex = 2
        '
        'CheckBoxEraseCheckBadBlockByOne
        '
        Me.CheckBoxEraseCheckBadBlockByOne.AutoSize = True
        Me.CheckBoxEraseCheckBadBlockByOne.Location = New System.Drawing.Point(156, 26)
        Me.CheckBoxEraseCheckBadBlockByOne.Name = "CheckBoxEraseCheckBadBlockByOne"
        Me.CheckBoxEraseCheckBadBlockByOne.Size = New System.Drawing.Size(72, 16)
        Me.CheckBoxEraseCheckBadBlockByOne.TabIndex = 123
        Me.CheckBoxEraseCheckBadBlockByOne.Text = "逐个检测"
        Me.CheckBoxEraseCheckBadBlockByOne.UseVisualStyleBackColor = True
        '
        'CheckBoxEraseBlank
        '
        Me.CheckBoxEraseBlank.AutoSize = True
        Me.CheckBoxEraseBlank.Location = New System.Drawing.Point(24, 48)
        Me.CheckBoxEraseBlank.Name = "CheckBoxEraseBlank"
        Me.CheckBoxEraseBlank.Size = New System.Drawing.Size(84, 16)
        Me.CheckBoxEraseBlank.TabIndex = 2
        Me.CheckBoxEraseBlank.Text = "擦除后查空"
        Me.CheckBoxEraseBlank.UseVisualStyleBackColor = True
        '
        'CheckBoxEraseCheckBadBlock
        '
        Me.CheckBoxEraseCheckBadBlock.AutoSize = True
        Me.CheckBoxEraseCheckBadBlock.Location = New System.Drawing.Point(24, 26)
        Me.CheckBoxEraseCheckBadBlock.Name = "CheckBoxEraseCheckBadBlock"
        Me.CheckBoxEraseCheckBadBlock.Size = New System.Drawing.Size(108, 16)
        Me.CheckBoxEraseCheckBadBlock.TabIndex = 2
        Me.CheckBoxEraseCheckBadBlock.Text = "擦除后检测坏块"
        Me.CheckBoxEraseCheckBadBlock.UseVisualStyleBackColor = True
        '
        'CheckBoxErase
        '
        Me.CheckBoxErase.AutoSize = True
        Me.CheckBoxErase.Checked = True
        Me.CheckBoxErase.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxErase.Location = New System.Drawing.Point(8, 4)
        Me.CheckBoxErase.Name = "CheckBoxErase"
        Me.CheckBoxErase.Size = New System.Drawing.Size(48, 16)
        Me.CheckBoxErase.TabIndex = 1
        Me.CheckBoxErase.Text = "擦除"
        Me.CheckBoxErase.UseVisualStyleBackColor = True
        '
        'PanelProgram
        '
        Me.PanelProgram.Controls.Add(Me.CheckBoxProgramVerify)
        Me.PanelProgram.Controls.Add(Me.CheckBoxProgram)
        Me.PanelProgram.Location = New System.Drawing.Point(0, 216)
        Me.PanelProgram.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelProgram.Name = "PanelProgram"
        Me.PanelProgram.Size = New System.Drawing.Size(272, 48)
        Me.PanelProgram.TabIndex = 3
        '
        'CheckBoxProgramVerify
        '
        Me.CheckBoxProgramVerify.AutoSize = True
        Me.CheckBoxProgramVerify.Checked = True
        Me.CheckBoxProgramVerify.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxProgramVerify.Enabled = False
        Me.CheckBoxProgramVerify.Location = New System.Drawing.Point(24, 26)
        Me.CheckBoxProgramVerify.Name = "CheckBoxProgramVerify"
        Me.CheckBoxProgramVerify.Size = New System.Drawing.Size(72, 16)
        Me.CheckBoxProgramVerify.TabIndex = 115
        Me.CheckBoxProgramVerify.Text = "逐块校验"
        Me.CheckBoxProgramVerify.UseVisualStyleBackColor = True
        '
        'CheckBoxProgram
        '
        Me.CheckBoxProgram.AutoSize = True
        Me.CheckBoxProgram.Checked = True
        Me.CheckBoxProgram.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxProgram.Location = New System.Drawing.Point(8, 4)
        Me.CheckBoxProgram.Name = "CheckBoxProgram"
        Me.CheckBoxProgram.Size = New System.Drawing.Size(48, 16)
        Me.CheckBoxProgram.TabIndex = 9
        Me.CheckBoxProgram.Text = "编程"
        Me.CheckBoxProgram.UseVisualStyleBackColor = True
        '
        'PanelVerify
        '
        Me.PanelVerify.Controls.Add(Me.CheckBoxVerify)
        Me.PanelVerify.Location = New System.Drawing.Point(0, 264)
        Me.PanelVerify.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelVerify.Name = "PanelVerify"
        Me.PanelVerify.Size = New System.Drawing.Size(272, 26)
        Me.PanelVerify.TabIndex = 4
        '
        'CheckBoxVerify
        '
        Me.CheckBoxVerify.AutoSize = True
        Me.CheckBoxVerify.Checked = True
        Me.CheckBoxVerify.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxVerify.Location = New System.Drawing.Point(8, 4)
        Me.CheckBoxVerify.Name = "CheckBoxVerify"
        Me.CheckBoxVerify.Size = New System.Drawing.Size(72, 16)
        Me.CheckBoxVerify.TabIndex = 5
        Me.CheckBoxVerify.Text = "整片校验"
        Me.CheckBoxVerify.UseVisualStyleBackColor = True
        '
        'PanelEraseLast
        '
        Me.PanelEraseLast.Controls.Add(Me.CheckBoxEraseLast)
        Me.PanelEraseLast.Location = New System.Drawing.Point(0, 290)
        Me.PanelEraseLast.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelEraseLast.Name = "PanelEraseLast"
        Me.PanelEraseLast.Size = New System.Drawing.Size(272, 26)
        Me.PanelEraseLast.TabIndex = 4
        '
        'CheckBoxEraseLast
        '
        Me.CheckBoxEraseLast.AutoSize = True
        Me.CheckBoxEraseLast.Location = New System.Drawing.Point(8, 4)
        Me.CheckBoxEraseLast.Name = "CheckBoxEraseLast"
        Me.CheckBoxEraseLast.Size = New System.Drawing.Size(72, 16)
        Me.CheckBoxEraseLast.TabIndex = 5
        Me.CheckBoxEraseLast.Text = "最后擦除"
        Me.CheckBoxEraseLast.UseVisualStyleBackColor = True
        '
        'LabelMass
        '
        Me.LabelMass.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.LabelMass.Location = New System.Drawing.Point(12, 12)
        Me.LabelMass.Name = "LabelMass"
        Me.LabelMass.Size = New System.Drawing.Size(524, 24)
        Me.LabelMass.TabIndex = 33
        Me.LabelMass.Text = "该页选项参数为烧录专用，请根据操作要求选择相应的操作流程与选项参数。"
        '
        'GroupBoxSetting
        '
        Me.GroupBoxSetting.Controls.Add(Me.PanelSkipBadBlockMode)
        Me.GroupBoxSetting.Controls.Add(Me.Panel1)
        Me.GroupBoxSetting.Controls.Add(Me.LabelSelectSector)
        Me.GroupBoxSetting.Controls.Add(Me.PanelIntEcc)
        Me.GroupBoxSetting.Controls.Add(Me.PanelSwBit)
        Me.GroupBoxSetting.Controls.Add(Me.PanelBadBlockMax)
        Me.GroupBoxSetting.Enabled = False
        Me.GroupBoxSetting.Location = New System.Drawing.Point(308, 36)
        Me.GroupBoxSetting.Name = "GroupBoxSetting"
        Me.GroupBoxSetting.Padding = New System.Windows.Forms.Padding(8)
        Me.GroupBoxSetting.Size = New System.Drawing.Size(288, 504)
        Me.GroupBoxSetting.TabIndex = 29
        Me.GroupBoxSetting.TabStop = False
        Me.GroupBoxSetting.Text = "烧录设置"
        '
        'PanelSkipBadBlockMode
        '
        Me.PanelSkipBadBlockMode.Controls.Add(Me.LabelSkipBadBlockMode)
        Me.PanelSkipBadBlockMode.Controls.Add(Me.ComboBoxSkipBadBlockMode)
        Me.PanelSkipBadBlockMode.Location = New System.Drawing.Point(8, 22)
        Me.PanelSkipBadBlockMode.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelSkipBadBlockMode.Name = "PanelSkipBadBlockMode"
        Me.PanelSkipBadBlockMode.Size = New System.Drawing.Size(272, 44)
        Me.PanelSkipBadBlockMode.TabIndex = 13
        '
        'LabelSkipBadBlockMode
        '
        Me.LabelSkipBadBlockMode.AutoSize = True
        Me.LabelSkipBadBlockMode.Location = New System.Drawing.Point(12, 4)
        Me.LabelSkipBadBlockMode.Name = "LabelSkipBadBlockMode"
        Me.LabelSkipBadBlockMode.Size = New System.Drawing.Size(77, 12)
        Me.LabelSkipBadBlockMode.TabIndex = 9
        Me.LabelSkipBadBlockMode.Text = "坏块管理模式"
        '
        'ComboBoxSkipBadBlockMode
        '
        Me.ComboBoxSkipBadBlockMode.FormattingEnabled = True
        Me.ComboBoxSkipBadBlockMode.Items.AddRange(New Object() {"Skip Bad Block (跳过坏块)", "Partition (分区内跳过坏块)", "Hard Copy (硬拷贝)"})
        Me.ComboBoxSkipBadBlockMode.Location = New System.Drawing.Point(11, 19)
        Me.ComboBoxSkipBadBlockMode.MaxLength = 6
        Me.ComboBoxSkipBadBlockMode.Name = "ComboBoxSkipBadBlockMode"
        Me.ComboBoxSkipBadBlockMode.Size = New System.Drawing.Size(252, 20)
        Me.ComboBoxSkipBadBlockMode.TabIndex = 21
        Me.ComboBoxSkipBadBlockMode.Text = "Skip Bad Block (跳过坏块)"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.LabelUserBlock)
        Me.Panel1.Controls.Add(Me.LabelGoodBlocks)
        Me.Panel1.Controls.Add(Me.LabelBadBlockMarkAddr)
        Me.Panel1.Controls.Add(Me.LabelBadBlockMarkValue)
        Me.Panel1.Controls.Add(Me.ComboUserBlockStart)
        Me.Panel1.Controls.Add(Me.ComboUserBlockEnd)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.ComboBadBlockMarkValue)
        Me.Panel1.Controls.Add(Me.ComboGoodBlockStart)
        Me.Panel1.Controls.Add(Me.ComboBadBlockMarkAddr)
        Me.Panel1.Controls.Add(Me.ComboGoodBlockEnd)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Location = New System.Drawing.Point(8, 66)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(272, 192)
        Me.Panel1.TabIndex = 13
        '
        'LabelUserBlock
        '
        Me.LabelUserBlock.AutoSize = True
        Me.LabelUserBlock.Location = New System.Drawing.Point(15, 6)
        Me.LabelUserBlock.Name = "LabelUserBlock"
        Me.LabelUserBlock.Size = New System.Drawing.Size(119, 12)
        Me.LabelUserBlock.TabIndex = 5
        Me.LabelUserBlock.Text = "用户数据块区域(Dec)"
        '
        'LabelGoodBlocks
        '
        Me.LabelGoodBlocks.AutoSize = True
        Me.LabelGoodBlocks.Location = New System.Drawing.Point(15, 54)
        Me.LabelGoodBlocks.Name = "LabelGoodBlocks"
        Me.LabelGoodBlocks.Size = New System.Drawing.Size(119, 12)
        Me.LabelGoodBlocks.TabIndex = 7
        Me.LabelGoodBlocks.Text = "确保好块的区域(Dec)"
        '
        'LabelBadBlockMarkAddr
        '
        Me.LabelBadBlockMarkAddr.AutoSize = True
        Me.LabelBadBlockMarkAddr.Location = New System.Drawing.Point(15, 104)
        Me.LabelBadBlockMarkAddr.Name = "LabelBadBlockMarkAddr"
        Me.LabelBadBlockMarkAddr.Size = New System.Drawing.Size(143, 12)
        Me.LabelBadBlockMarkAddr.TabIndex = 9
        Me.LabelBadBlockMarkAddr.Text = "自定义坏块标志地址(Dec)"
        '
        'LabelBadBlockMarkValue
        '
        Me.LabelBadBlockMarkValue.AutoSize = True
        Me.LabelBadBlockMarkValue.Location = New System.Drawing.Point(15, 148)
        Me.LabelBadBlockMarkValue.Name = "LabelBadBlockMarkValue"
        Me.LabelBadBlockMarkValue.Size = New System.Drawing.Size(143, 12)
        Me.LabelBadBlockMarkValue.TabIndex = 9
        Me.LabelBadBlockMarkValue.Text = "自定义坏块标志数值(Hex)"
        '
        'ComboUserBlockStart
        '
        Me.ComboUserBlockStart.Enabled = False
        Me.ComboUserBlockStart.FormattingEnabled = True
        Me.ComboUserBlockStart.Items.AddRange(New Object() {"0", "8", "64", "128", "256", "512"})
        Me.ComboUserBlockStart.Location = New System.Drawing.Point(11, 22)
        Me.ComboUserBlockStart.Name = "ComboUserBlockStart"
        Me.ComboUserBlockStart.Size = New System.Drawing.Size(108, 20)
        Me.ComboUserBlockStart.TabIndex = 14
        Me.ComboUserBlockStart.Text = "0"
        '
        'ComboUserBlockEnd
        '
        Me.ComboUserBlockEnd.FormattingEnabled = True
        Me.ComboUserBlockEnd.Items.AddRange(New Object() {"0", "7", "63", "127", "255", "511", "1023", "2047", "4095", "8191"})
        Me.ComboUserBlockEnd.Location = New System.Drawing.Point(155, 22)
        Me.ComboUserBlockEnd.Name = "ComboUserBlockEnd"
        Me.ComboUserBlockEnd.Size = New System.Drawing.Size(108, 20)
        Me.ComboUserBlockEnd.TabIndex = 15
        Me.ComboUserBlockEnd.Text = "1023"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(129, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(11, 12)
        Me.Label1.TabIndex = 16
        Me.Label1.Text = "-"
        '
        'ComboBadBlockMarkValue
        '
        Me.ComboBadBlockMarkValue.FormattingEnabled = True
        Me.ComboBadBlockMarkValue.Items.AddRange(New Object() {"Non-FF", "00"})
        Me.ComboBadBlockMarkValue.Location = New System.Drawing.Point(11, 164)
        Me.ComboBadBlockMarkValue.MaxLength = 6
        Me.ComboBadBlockMarkValue.Name = "ComboBadBlockMarkValue"
        Me.ComboBadBlockMarkValue.Size = New System.Drawing.Size(108, 20)
        Me.ComboBadBlockMarkValue.TabIndex = 21
        Me.ComboBadBlockMarkValue.Text = "00"
        '
        'ComboGoodBlockStart
        '
        Me.ComboGoodBlockStart.FormattingEnabled = True
        Me.ComboGoodBlockStart.Items.AddRange(New Object() {"0"})
        Me.ComboGoodBlockStart.Location = New System.Drawing.Point(11, 70)
        Me.ComboGoodBlockStart.Name = "ComboGoodBlockStart"
        Me.ComboGoodBlockStart.Size = New System.Drawing.Size(108, 20)
        Me.ComboGoodBlockStart.TabIndex = 17
        Me.ComboGoodBlockStart.Text = "0"
        '
        'ComboBadBlockMarkAddr
        '
        Me.ComboBadBlockMarkAddr.FormattingEnabled = True
        Me.ComboBadBlockMarkAddr.Items.AddRange(New Object() {"517", "1024", "2048", "4096", "8192", "16384"})
        Me.ComboBadBlockMarkAddr.Location = New System.Drawing.Point(11, 120)
        Me.ComboBadBlockMarkAddr.Name = "ComboBadBlockMarkAddr"
        Me.ComboBadBlockMarkAddr.Size = New System.Drawing.Size(108, 20)
        Me.ComboBadBlockMarkAddr.TabIndex = 20
        Me.ComboBadBlockMarkAddr.Text = "0"
        '
        'ComboGoodBlockEnd
        '
        Me.ComboGoodBlockEnd.FormattingEnabled = True
        Me.ComboGoodBlockEnd.Items.AddRange(New Object() {"0", "1", "7", "255", "511"})
        Me.ComboGoodBlockEnd.Location = New System.Drawing.Point(155, 70)
        Me.ComboGoodBlockEnd.Name = "ComboGoodBlockEnd"
        Me.ComboGoodBlockEnd.Size = New System.Drawing.Size(108, 20)
        Me.ComboGoodBlockEnd.TabIndex = 18
        Me.ComboGoodBlockEnd.Text = "0"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(129, 72)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(11, 12)
        Me.Label2.TabIndex = 19
        Me.Label2.Text = "-"
        '
        'LabelSelectSector
        '
        Me.LabelSelectSector.AutoSize = True
        Me.LabelSelectSector.Location = New System.Drawing.Point(16, 24)
        Me.LabelSelectSector.Name = "LabelSelectSector"
        Me.LabelSelectSector.Size = New System.Drawing.Size(0, 12)
        Me.LabelSelectSector.TabIndex = 23
        '
        'PanelIntEcc
        '
        Me.PanelIntEcc.Controls.Add(Me.CheckBoxIntEccEnable)
        Me.PanelIntEcc.Controls.Add(Me.ComboBoxIntEccMode)
        Me.PanelIntEcc.Location = New System.Drawing.Point(8, 381)
        Me.PanelIntEcc.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelIntEcc.Name = "PanelIntEcc"
        Me.PanelIntEcc.Size = New System.Drawing.Size(272, 30)
        Me.PanelIntEcc.TabIndex = 7
        '
        'CheckBoxIntEccEnable
        '
        Me.CheckBoxIntEccEnable.AutoSize = True
        Me.CheckBoxIntEccEnable.Location = New System.Drawing.Point(8, 5)
        Me.CheckBoxIntEccEnable.Name = "CheckBoxIntEccEnable"
        Me.CheckBoxIntEccEnable.Size = New System.Drawing.Size(138, 16)
        Me.CheckBoxIntEccEnable.TabIndex = 0
        Me.CheckBoxIntEccEnable.Text = "Internal ECC Enable"
        Me.CheckBoxIntEccEnable.UseVisualStyleBackColor = True
        '
        'ComboBoxIntEccMode
        '
        Me.ComboBoxIntEccMode.FormattingEnabled = True
        Me.ComboBoxIntEccMode.Items.AddRange(New Object() {"Mode1", "Mode2", "Mode3"})
        Me.ComboBoxIntEccMode.Location = New System.Drawing.Point(152, 3)
        Me.ComboBoxIntEccMode.Name = "ComboBoxIntEccMode"
        Me.ComboBoxIntEccMode.Size = New System.Drawing.Size(108, 20)
        Me.ComboBoxIntEccMode.TabIndex = 12
        Me.ComboBoxIntEccMode.Text = "Mode1"
        Me.ComboBoxIntEccMode.Visible = False
        '
        'PanelSwBit
        '
        Me.PanelSwBit.Controls.Add(Me.CheckBoxSwBitByPart)
        Me.PanelSwBit.Controls.Add(Me.ButtonSwBitBySetting)
        Me.PanelSwBit.Controls.Add(Me.LabelSw)
        Me.PanelSwBit.Controls.Add(Me.ComboSwByte)
        Me.PanelSwBit.Controls.Add(Me.ComboSwBit)
        Me.PanelSwBit.Controls.Add(Me.Label5)
        Me.PanelSwBit.Location = New System.Drawing.Point(8, 307)
        Me.PanelSwBit.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelSwBit.Name = "PanelSwBit"
        Me.PanelSwBit.Size = New System.Drawing.Size(272, 74)
        Me.PanelSwBit.TabIndex = 7
        '
        'CheckBoxSwBitByPart
        '
        Me.CheckBoxSwBitByPart.AutoSize = True
        Me.CheckBoxSwBitByPart.Enabled = False
        Me.CheckBoxSwBitByPart.Location = New System.Drawing.Point(152, 49)
        Me.CheckBoxSwBitByPart.Name = "CheckBoxSwBitByPart"
        Me.CheckBoxSwBitByPart.Size = New System.Drawing.Size(90, 16)
        Me.CheckBoxSwBitByPart.TabIndex = 0
        Me.CheckBoxSwBitByPart.Text = "按SMT设定值"
        Me.ToolTip1.SetToolTip(Me.CheckBoxSwBitByPart, "打开SMT文件后按分区数据设定值")
        Me.CheckBoxSwBitByPart.UseVisualStyleBackColor = True
        Me.CheckBoxSwBitByPart.Visible = False
        '
        'ButtonSwBitBySetting
        '
        Me.ButtonSwBitBySetting.Location = New System.Drawing.Point(8, 44)
        Me.ButtonSwBitBySetting.Margin = New System.Windows.Forms.Padding(2)
        Me.ButtonSwBitBySetting.Name = "ButtonSwBitBySetting"
        Me.ButtonSwBitBySetting.Size = New System.Drawing.Size(110, 24)
        Me.ButtonSwBitBySetting.TabIndex = 12
        Me.ButtonSwBitBySetting.Text = "按 0bit 设置"
        Me.ButtonSwBitBySetting.UseVisualStyleBackColor = True
        '
        'LabelSw
        '
        Me.LabelSw.AutoSize = True
        Me.LabelSw.Location = New System.Drawing.Point(12, 3)
        Me.LabelSw.Name = "LabelSw"
        Me.LabelSw.Size = New System.Drawing.Size(173, 12)
        Me.LabelSw.TabIndex = 11
        Me.LabelSw.Text = "比特反转容错率(bits / bytes)"
        '
        'ComboSwByte
        '
        Me.ComboSwByte.FormattingEnabled = True
        Me.ComboSwByte.Items.AddRange(New Object() {"512", "528", "540", "544", "1024", "2048", "2112"})
        Me.ComboSwByte.Location = New System.Drawing.Point(152, 19)
        Me.ComboSwByte.Name = "ComboSwByte"
        Me.ComboSwByte.Size = New System.Drawing.Size(108, 20)
        Me.ComboSwByte.TabIndex = 12
        Me.ComboSwByte.Text = "528"
        '
        'ComboSwBit
        '
        Me.ComboSwBit.FormattingEnabled = True
        Me.ComboSwBit.Items.AddRange(New Object() {"0", "1", "2", "3", "4", "8", "16", "20", "40"})
        Me.ComboSwBit.Location = New System.Drawing.Point(8, 19)
        Me.ComboSwBit.Name = "ComboSwBit"
        Me.ComboSwBit.Size = New System.Drawing.Size(108, 20)
        Me.ComboSwBit.TabIndex = 10
        Me.ComboSwBit.Text = "0"
        Me.ToolTip1.SetToolTip(Me.ComboSwBit, "比特反转容量率需要根据器件与方案要求设置，默认是0bit")
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(130, 23)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(11, 12)
        Me.Label5.TabIndex = 19
        Me.Label5.Text = "/"
        '
        'PanelBadBlockMax
        '
        Me.PanelBadBlockMax.Controls.Add(Me.CheckBoxBadBlockMaxByPart)
        Me.PanelBadBlockMax.Controls.Add(Me.LabelBadBlockMaxCound)
        Me.PanelBadBlockMax.Controls.Add(Me.ComboBadBlockMaxCound)
        Me.PanelBadBlockMax.Location = New System.Drawing.Point(8, 258)
        Me.PanelBadBlockMax.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelBadBlockMax.Name = "PanelBadBlockMax"
        Me.PanelBadBlockMax.Size = New System.Drawing.Size(272, 49)
        Me.PanelBadBlockMax.TabIndex = 6
        '
        'CheckBoxBadBlockMaxByPart
        '
        Me.CheckBoxBadBlockMaxByPart.AutoSize = True
        Me.CheckBoxBadBlockMaxByPart.Enabled = False
        Me.CheckBoxBadBlockMaxByPart.Location = New System.Drawing.Point(152, 22)
        Me.CheckBoxBadBlockMaxByPart.Name = "CheckBoxBadBlockMaxByPart"
        Me.CheckBoxBadBlockMaxByPart.Size = New System.Drawing.Size(90, 16)
        Me.CheckBoxBadBlockMaxByPart.TabIndex = 0
        Me.CheckBoxBadBlockMaxByPart.Text = "按SMT设定值"
        Me.ToolTip1.SetToolTip(Me.CheckBoxBadBlockMaxByPart, "打开SMT文件后按分区数据设定值")
        Me.CheckBoxBadBlockMaxByPart.UseVisualStyleBackColor = True
        '
        'LabelBadBlockMaxCound
        '
        Me.LabelBadBlockMaxCound.AutoSize = True
        Me.LabelBadBlockMaxCound.Location = New System.Drawing.Point(12, 4)
        Me.LabelBadBlockMaxCound.Name = "LabelBadBlockMaxCound"
        Me.LabelBadBlockMaxCound.Size = New System.Drawing.Size(143, 12)
        Me.LabelBadBlockMaxCound.TabIndex = 3
        Me.LabelBadBlockMaxCound.Text = "允许的坏块最大数目(Dec)"
        '
        'ComboBadBlockMaxCound
        '
        Me.ComboBadBlockMaxCound.FormattingEnabled = True
        Me.ComboBadBlockMaxCound.Items.AddRange(New Object() {"0", "10", "20", "40", "80"})
        Me.ComboBadBlockMaxCound.Location = New System.Drawing.Point(8, 20)
        Me.ComboBadBlockMaxCound.Name = "ComboBadBlockMaxCound"
        Me.ComboBadBlockMaxCound.Size = New System.Drawing.Size(108, 20)
        Me.ComboBadBlockMaxCound.TabIndex = 2
        Me.ComboBadBlockMaxCound.Text = "48"
        '
        'GroupBoxOptions
        '
        Me.GroupBoxOptions.Controls.Add(Me.FlowLayoutPanel2)
        Me.GroupBoxOptions.Location = New System.Drawing.Point(8, 384)
        Me.GroupBoxOptions.Name = "GroupBoxOptions"
        Me.GroupBoxOptions.Padding = New System.Windows.Forms.Padding(8)
        Me.GroupBoxOptions.Size = New System.Drawing.Size(288, 156)
        Me.GroupBoxOptions.TabIndex = 29
        Me.GroupBoxOptions.TabStop = False
        Me.GroupBoxOptions.Text = "烧录选项"
        '
        'FlowLayoutPanel2
        '
        Me.FlowLayoutPanel2.Controls.Add(Me.PanelOptionStop)
        Me.FlowLayoutPanel2.Controls.Add(Me.PanelOptionBlankWrite)
        Me.FlowLayoutPanel2.Location = New System.Drawing.Point(8, 22)
        Me.FlowLayoutPanel2.Name = "FlowLayoutPanel2"
        Me.FlowLayoutPanel2.Size = New System.Drawing.Size(272, 124)
        Me.FlowLayoutPanel2.TabIndex = 1
        '
        'PanelOptionStop
        '
        Me.PanelOptionStop.Controls.Add(Me.CheckBoxAccessUserBlocks)
        Me.PanelOptionStop.Controls.Add(Me.CheckBoxStopBySwapBits)
        Me.PanelOptionStop.Controls.Add(Me.CheckBoxStopByGoodBlocks)
        Me.PanelOptionStop.Controls.Add(Me.CheckBoxStopByBadBlockCount)
        Me.PanelOptionStop.Location = New System.Drawing.Point(0, 0)
        Me.PanelOptionStop.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelOptionStop.Name = "PanelOptionStop"
        Me.PanelOptionStop.Size = New System.Drawing.Size(272, 92)
        Me.PanelOptionStop.TabIndex = 6
        '
        'CheckBoxAccessUserBlocks
        '
        Me.CheckBoxAccessUserBlocks.AutoSize = True
        Me.CheckBoxAccessUserBlocks.Checked = True
        Me.CheckBoxAccessUserBlocks.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxAccessUserBlocks.Location = New System.Drawing.Point(8, 74)
        Me.CheckBoxAccessUserBlocks.Name = "CheckBoxAccessUserBlocks"
        Me.CheckBoxAccessUserBlocks.Size = New System.Drawing.Size(132, 16)
        Me.CheckBoxAccessUserBlocks.TabIndex = 0
        Me.CheckBoxAccessUserBlocks.Text = "访问用户数据块区域"
        Me.CheckBoxAccessUserBlocks.UseVisualStyleBackColor = True
        '
        'CheckBoxStopBySwapBits
        '
        Me.CheckBoxStopBySwapBits.AutoSize = True
        Me.CheckBoxStopBySwapBits.Location = New System.Drawing.Point(8, 52)
        Me.CheckBoxStopBySwapBits.Name = "CheckBoxStopBySwapBits"
        Me.CheckBoxStopBySwapBits.Size = New System.Drawing.Size(96, 16)
        Me.CheckBoxStopBySwapBits.TabIndex = 14
        Me.CheckBoxStopBySwapBits.Text = "禁用比特反转"
        Me.CheckBoxStopBySwapBits.UseVisualStyleBackColor = True
        '
        'CheckBoxStopByGoodBlocks
        '
        Me.CheckBoxStopByGoodBlocks.AutoSize = True
        Me.CheckBoxStopByGoodBlocks.Checked = True
        Me.CheckBoxStopByGoodBlocks.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxStopByGoodBlocks.Location = New System.Drawing.Point(8, 4)
        Me.CheckBoxStopByGoodBlocks.Name = "CheckBoxStopByGoodBlocks"
        Me.CheckBoxStopByGoodBlocks.Size = New System.Drawing.Size(120, 16)
        Me.CheckBoxStopByGoodBlocks.TabIndex = 0
        Me.CheckBoxStopByGoodBlocks.Text = "确保好块区域正常"
        Me.CheckBoxStopByGoodBlocks.UseVisualStyleBackColor = True
        '
        'CheckBoxStopByBadBlockCount
        '
        Me.CheckBoxStopByBadBlockCount.AutoSize = True
        Me.CheckBoxStopByBadBlockCount.Checked = True
        Me.CheckBoxStopByBadBlockCount.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxStopByBadBlockCount.Location = New System.Drawing.Point(8, 28)
        Me.CheckBoxStopByBadBlockCount.Name = "CheckBoxStopByBadBlockCount"
        Me.CheckBoxStopByBadBlockCount.Size = New System.Drawing.Size(120, 16)
        Me.CheckBoxStopByBadBlockCount.TabIndex = 0
        Me.CheckBoxStopByBadBlockCount.Text = "限制坏块最大数目"
        Me.CheckBoxStopByBadBlockCount.UseVisualStyleBackColor = True
        '
        'PanelOptionBlankWrite
        '
        Me.PanelOptionBlankWrite.Controls.Add(Me.CheckBoxWriteBlankBlock)
        Me.PanelOptionBlankWrite.Controls.Add(Me.CheckBoxWriteBlankPage)
        Me.PanelOptionBlankWrite.Location = New System.Drawing.Point(0, 92)
        Me.PanelOptionBlankWrite.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelOptionBlankWrite.Name = "PanelOptionBlankWrite"
        Me.PanelOptionBlankWrite.Size = New System.Drawing.Size(272, 32)
        Me.PanelOptionBlankWrite.TabIndex = 6
        '
        'CheckBoxWriteBlankBlock
        '
        Me.CheckBoxWriteBlankBlock.AutoSize = True
        Me.CheckBoxWriteBlankBlock.Location = New System.Drawing.Point(8, 4)
        Me.CheckBoxWriteBlankBlock.Name = "CheckBoxWriteBlankBlock"
        Me.CheckBoxWriteBlankBlock.Size = New System.Drawing.Size(84, 16)
        Me.CheckBoxWriteBlankBlock.TabIndex = 1
        Me.CheckBoxWriteBlankBlock.Text = "空块写操作"
        Me.CheckBoxWriteBlankBlock.UseVisualStyleBackColor = True
        '
        'CheckBoxWriteBlankPage
        '
        Me.CheckBoxWriteBlankPage.AutoSize = True
        Me.CheckBoxWriteBlankPage.Location = New System.Drawing.Point(156, 4)
        Me.CheckBoxWriteBlankPage.Name = "CheckBoxWriteBlankPage"
        Me.CheckBoxWriteBlankPage.Size = New System.Drawing.Size(84, 16)
        Me.CheckBoxWriteBlankPage.TabIndex = 1
        Me.CheckBoxWriteBlankPage.Text = "空页写操作"
        Me.CheckBoxWriteBlankPage.UseVisualStyleBackColor = True
        Me.CheckBoxWriteBlankPage.Visible = False
        '
        'TabPageAbout
        '
        Me.TabPageAbout.Controls.Add(Me.GroupBoxAbout)
        Me.TabPageAbout.Controls.Add(Me.LabelAbout)
        Me.TabPageAbout.Location = New System.Drawing.Point(4, 26)
        Me.TabPageAbout.Name = "TabPageAbout"
        Me.TabPageAbout.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageAbout.Size = New System.Drawing.Size(604, 546)
        Me.TabPageAbout.TabIndex = 3
        Me.TabPageAbout.Text = "关于"
        Me.TabPageAbout.UseVisualStyleBackColor = True
        '
        'GroupBoxAbout
        '
        Me.GroupBoxAbout.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBoxAbout.Controls.Add(Me.txtAbout)
        Me.GroupBoxAbout.Location = New System.Drawing.Point(8, 36)
        Me.GroupBoxAbout.Name = "GroupBoxAbout"
        Me.GroupBoxAbout.Padding = New System.Windows.Forms.Padding(8)
        Me.GroupBoxAbout.Size = New System.Drawing.Size(588, 504)
        Me.GroupBoxAbout.TabIndex = 37
        Me.GroupBoxAbout.TabStop = False
        Me.GroupBoxAbout.Text = "版权和责任声明"
        '
        'txtAbout
        '
        Me.txtAbout.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtAbout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtAbout.Location = New System.Drawing.Point(8, 22)
        Me.txtAbout.Name = "txtAbout"
        Me.txtAbout.ReadOnly = True
        Me.txtAbout.Size = New System.Drawing.Size(572, 474)
        Me.txtAbout.TabIndex = 1
        Me.txtAbout.Text = resources.GetString("txtAbout.Text")
        '
        'LabelAbout
        '
        Me.LabelAbout.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelAbout.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.LabelAbout.Location = New System.Drawing.Point(12, 12)
        Me.LabelAbout.Name = "LabelAbout"
        Me.LabelAbout.Size = New System.Drawing.Size(580, 24)
        Me.LabelAbout.TabIndex = 36
        Me.LabelAbout.Text = "下文为重要版权和责任声明，使用本算法前请务必清楚阅读。"
        '
        'ButtonReProgramSetting
        '
        Me.ButtonReProgramSetting.Location = New System.Drawing.Point(100, 590)
        Me.ButtonReProgramSetting.Margin = New System.Windows.Forms.Padding(2)
        Me.ButtonReProgramSetting.Name = "ButtonReProgramSetting"
        Me.ButtonReProgramSetting.Size = New System.Drawing.Size(78, 24)
        Me.ButtonReProgramSetting.TabIndex = 12
        Me.ButtonReProgramSetting.Text = "重烧设置"
        Me.ButtonReProgramSetting.UseVisualStyleBackColor = True
        '
        'LabelReadMode
        '
        Me.LabelReadMode.AutoSize = True
        Me.LabelReadMode.Location = New System.Drawing.Point(72, 564)
        Me.LabelReadMode.Name = "LabelReadMode"
        Me.LabelReadMode.Size = New System.Drawing.Size(101, 12)
        Me.LabelReadMode.TabIndex = 11
        Me.LabelReadMode.Text = "器件数据读取模式"
        '
        'ButtonCancel
        '
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Location = New System.Drawing.Point(510, 590)
        Me.ButtonCancel.Margin = New System.Windows.Forms.Padding(2)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(108, 24)
        Me.ButtonCancel.TabIndex = 2
        Me.ButtonCancel.Text = "退出(&X)"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'ButtonDefault
        '
        Me.ButtonDefault.Location = New System.Drawing.Point(394, 590)
        Me.ButtonDefault.Margin = New System.Windows.Forms.Padding(2)
        Me.ButtonDefault.Name = "ButtonDefault"
        Me.ButtonDefault.Size = New System.Drawing.Size(108, 24)
        Me.ButtonDefault.TabIndex = 1
        Me.ButtonDefault.Text = "默认(&D)"
        Me.ButtonDefault.UseVisualStyleBackColor = True
        '
        'ButtonOk
        '
        Me.ButtonOk.Location = New System.Drawing.Point(278, 590)
        Me.ButtonOk.Margin = New System.Windows.Forms.Padding(2)
        Me.ButtonOk.Name = "ButtonOk"
        Me.ButtonOk.Size = New System.Drawing.Size(108, 24)
        Me.ButtonOk.TabIndex = 0
        Me.ButtonOk.Text = "确定(&O)"
        Me.ButtonOk.UseVisualStyleBackColor = True
        '
        'ErrorProvider1
        '
        Me.ErrorProvider1.ContainerControl = Me
        '
        'ButtonQcVerifySetting
        '
        Me.ButtonQcVerifySetting.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonQcVerifySetting.Location = New System.Drawing.Point(188, 590)
        Me.ButtonQcVerifySetting.Margin = New System.Windows.Forms.Padding(2)
        Me.ButtonQcVerifySetting.Name = "ButtonQcVerifySetting"
        Me.ButtonQcVerifySetting.Size = New System.Drawing.Size(78, 24)
        Me.ButtonQcVerifySetting.TabIndex = 16
        Me.ButtonQcVerifySetting.Text = "校验设置"
        Me.ToolTip1.SetToolTip(Me.ButtonQcVerifySetting, "按校验已烧录芯片进行烧录流程的设置")
        Me.ButtonQcVerifySetting.UseVisualStyleBackColor = True
        '
        'ButtonNewProgramSetting
        '
        Me.ButtonNewProgramSetting.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonNewProgramSetting.Location = New System.Drawing.Point(12, 590)
        Me.ButtonNewProgramSetting.Margin = New System.Windows.Forms.Padding(2)
        Me.ButtonNewProgramSetting.Name = "ButtonNewProgramSetting"
        Me.ButtonNewProgramSetting.Size = New System.Drawing.Size(78, 24)
        Me.ButtonNewProgramSetting.TabIndex = 15
        Me.ButtonNewProgramSetting.Text = "烧录设置"
        Me.ToolTip1.SetToolTip(Me.ButtonNewProgramSetting, "按烧录全新芯片进行烧录流程的设置")
        Me.ButtonNewProgramSetting.UseVisualStyleBackColor = True
        '
        'FormSetting
        '
        Me.AcceptButton = Me.ButtonOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(624, 621)
        Me.Controls.Add(Me.ButtonQcVerifySetting)
        Me.Controls.Add(Me.ButtonNewProgramSetting)
        Me.Controls.Add(Me.ButtonReProgramSetting)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.ButtonDefault)
        Me.Controls.Add(Me.ButtonOk)
        Me.Controls.Add(Me.TabControlAlgo)
        Me.Controls.Add(Me.LabelReadMode)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimizeBox = False
        Me.Name = "FormSetting"
        Me.Padding = New System.Windows.Forms.Padding(8, 8, 8, 36)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Setting"
        Me.TabControlAlgo.ResumeLayout(False)
        Me.TabPageAuto.ResumeLayout(False)
        Me.GroupBoxFlow.ResumeLayout(False)
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.PanelCheckId.ResumeLayout(False)
        Me.PanelCheckId.PerformLayout()
        Me.PanelCheckBadBlock.ResumeLayout(False)
        Me.PanelCheckBadBlock.PerformLayout()
        Me.PanelBlank.ResumeLayout(False)
        Me.PanelBlank.PerformLayout()
        Me.PanelErase.ResumeLayout(False)
        Me.PanelErase.PerformLayout()
        Me.PanelProgram.ResumeLayout(False)
        Me.PanelProgram.PerformLayout()
        Me.PanelVerify.ResumeLayout(False)
        Me.PanelVerify.PerformLayout()
        Me.PanelEraseLast.ResumeLayout(False)
        Me.PanelEraseLast.PerformLayout()
        Me.GroupBoxSetting.ResumeLayout(False)
        Me.GroupBoxSetting.PerformLayout()
        Me.PanelSkipBadBlockMode.ResumeLayout(False)
        Me.PanelSkipBadBlockMode.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.PanelIntEcc.ResumeLayout(False)
        Me.PanelIntEcc.PerformLayout()
        Me.PanelSwBit.ResumeLayout(False)
        Me.PanelSwBit.PerformLayout()
        Me.PanelBadBlockMax.ResumeLayout(False)
        Me.PanelBadBlockMax.PerformLayout()
        Me.GroupBoxOptions.ResumeLayout(False)
        Me.FlowLayoutPanel2.ResumeLayout(False)
        Me.PanelOptionStop.ResumeLayout(False)
        Me.PanelOptionStop.PerformLayout()
        Me.PanelOptionBlankWrite.ResumeLayout(False)
        Me.PanelOptionBlankWrite.PerformLayout()
        Me.TabPageAbout.ResumeLayout(False)
        Me.GroupBoxAbout.ResumeLayout(False)
        CType(Me.ErrorProvider1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
