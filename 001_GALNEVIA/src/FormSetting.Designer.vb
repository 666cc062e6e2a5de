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
        Me.RadioButtonBlankStop = New System.Windows.Forms.RadioButton()
        Me.PanelErase = New System.Windows.Forms.Panel()
        Me.CheckBoxEraseCheckBadBlockByOne = New System.Windows.Forms.CheckBox()
        Me.CheckBoxEraseBlank = New System.Windows.Forms.CheckBox()
        Me.CheckBoxEraseCheckBadBlock = New System.Windows.Forms.CheckBox()
        Me.CheckBoxEraseAll = New System.Windows.Forms.CheckBox()
        Me.PanelProgram = New System.Windows.Forms.Panel()
        Me.CheckBoxProgramVerify = New System.Windows.Forms.CheckBox()
        Me.CheckBoxProgram = New System.Windows.Forms.CheckBox()
        Me.PanelVerify = New System.Windows.Forms.Panel()
        Me.CheckBoxVerify = New System.Windows.Forms.CheckBox()
        Me.PanelEraseLast = New System.Windows.Forms.Panel()
        Me.CheckBoxEraseLast = New System.Windows.Forms.CheckBox()
        Me.ComboBoxEraseLastCount = New System.Windows.Forms.ComboBox()
        Me.LabelMass = New System.Windows.Forms.Label()
        Me.GroupBoxSetting = New System.Windows.Forms.GroupBox()
        Me.FlowLayoutPanel3 = New System.Windows.Forms.FlowLayoutPanel()
        Me.PanelBBM = New System.Windows.Forms.Panel()
        Me.LabelSkipBadBlockMode = New System.Windows.Forms.Label()
        Me.ComboBoxSkipBadBlockMode = New System.Windows.Forms.ComboBox()
        Me.PanelBlocks = New System.Windows.Forms.Panel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.LabelUserBlock = New System.Windows.Forms.Label()
        Me.LabelGoodBlocks = New System.Windows.Forms.Label()
        Me.LabelBadBlockMark = New System.Windows.Forms.Label()
        Me.ComboUserBlockStart = New System.Windows.Forms.ComboBox()
        Me.ComboUserBlockEnd = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ComboBadBlockMarkValue = New System.Windows.Forms.ComboBox()
        Me.ComboGoodBlockStart = New System.Windows.Forms.ComboBox()
        Me.ComboBadBlockMarkAddr = New System.Windows.Forms.ComboBox()
        Me.ComboGoodBlockEnd = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.PanelBadBlockMax = New System.Windows.Forms.Panel()
        Me.CheckBoxBadBlockMaxByPart = New System.Windows.Forms.CheckBox()
        Me.LabelBadBlockMaxCound = New System.Windows.Forms.Label()
        Me.ComboBadBlockMaxCound = New System.Windows.Forms.ComboBox()
        Me.PanelSwBit = New System.Windows.Forms.Panel()
        Me.TextBoxSwByte = New System.Windows.Forms.TextBox()
        Me.TextBoxSwBit = New System.Windows.Forms.TextBox()
        Me.CheckBoxSwBitByPart = New System.Windows.Forms.CheckBox()
        Me.ButtonSwBitBySetting = New System.Windows.Forms.Button()
        Me.LabelSw = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.PanelIntEcc = New System.Windows.Forms.Panel()
        Me.CheckBoxIntEccEnable = New System.Windows.Forms.CheckBox()
        Me.ComboBoxIntEccMode = New System.Windows.Forms.ComboBox()
        Me.LabelSelectSector = New System.Windows.Forms.Label()
        Me.GroupBoxOtp = New System.Windows.Forms.GroupBox()
        Me.FlowLayoutPanel4 = New System.Windows.Forms.FlowLayoutPanel()
        Me.PanelSetOtp = New System.Windows.Forms.Panel()
        Me.ComboBoxSetOtpMode = New System.Windows.Forms.ComboBox()
        Me.TextBoxSetOtpKey = New System.Windows.Forms.TextBox()
        Me.TextBoxSetOtpSize = New System.Windows.Forms.TextBox()
        Me.TextBoxSetOtpAddr = New System.Windows.Forms.TextBox()
        Me.LabelSetOtpMode = New System.Windows.Forms.Label()
        Me.LabelSetOtpSize = New System.Windows.Forms.Label()
        Me.LabelSetOtpAddr = New System.Windows.Forms.Label()
        Me.LabelSetOtpKey = New System.Windows.Forms.Label()
        Me.PanelLockOtp = New System.Windows.Forms.Panel()
        Me.TextBoxSetOtpLock = New System.Windows.Forms.TextBox()
        Me.CheckBoxSetOtpLock = New System.Windows.Forms.CheckBox()
        Me.GroupBoxOption = New System.Windows.Forms.GroupBox()
        Me.FlowLayoutPanel2 = New System.Windows.Forms.FlowLayoutPanel()
        Me.PanelOptionStopByCId = New System.Windows.Forms.Panel()
        Me.ComboBoxReadUidLength = New System.Windows.Forms.ComboBox()
        Me.CheckBoxStopByCId = New System.Windows.Forms.CheckBox()
        Me.PanelAccessOtp = New System.Windows.Forms.Panel()
        Me.CheckBoxAccessOtp = New System.Windows.Forms.CheckBox()
        Me.PanelAccessMemory = New System.Windows.Forms.Panel()
        Me.CheckBoxAccessMemory = New System.Windows.Forms.CheckBox()
        Me.PanelOptionStop = New System.Windows.Forms.Panel()
        Me.CheckBoxAccessUserBlocks = New System.Windows.Forms.CheckBox()
        Me.CheckBoxStopBySwapBits = New System.Windows.Forms.CheckBox()
        Me.CheckBoxStopByGoodBlocks = New System.Windows.Forms.CheckBox()
        Me.CheckBoxStopByBadBlockCount = New System.Windows.Forms.CheckBox()
        Me.TabPageAbout = New System.Windows.Forms.TabPage()
        Me.GroupBoxAbout = New System.Windows.Forms.GroupBox()
        Me.txtAbout = New System.Windows.Forms.RichTextBox()
        Me.LabelAbout = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.CheckBoxReadUid = New System.Windows.Forms.CheckBox()
        Me.ComboBoxBlankBlocks = New System.Windows.Forms.ComboBox()
        Me.RadioButtonBlankErase = New System.Windows.Forms.RadioButton()
        Me.PanelOptionBlankWrite = New System.Windows.Forms.Panel()
        Me.CheckBoxWriteBlankBlock = New System.Windows.Forms.CheckBox()
        Me.CheckBoxWriteBlankPage = New System.Windows.Forms.CheckBox()
        Me.PanelProgramRetry = New System.Windows.Forms.Panel()
        Me.CheckBoxProgramRetry = New System.Windows.Forms.CheckBox()
        Me.ComboBoxProgramRetryCount = New System.Windows.Forms.ComboBox()
        Me.PanelOptionStopByNgCont = New System.Windows.Forms.Panel()
        Me.ComboBoxStopByNgContMax = New System.Windows.Forms.ComboBox()
        Me.CheckBoxStopByNgCont = New System.Windows.Forms.CheckBox()
        Me.LabelReadMode = New System.Windows.Forms.Label()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.ButtonDefault = New System.Windows.Forms.Button()
        Me.ButtonOk = New System.Windows.Forms.Button()
        Me.ErrorProvider1 = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.PanelAutoMode = New System.Windows.Forms.Panel()
        Me.rbtFlowNewProgram = New System.Windows.Forms.RadioButton()
        Me.rbtFlowQcVerify = New System.Windows.Forms.RadioButton()
        Me.rbtFlowReProgram = New System.Windows.Forms.RadioButton()
        Me.Panel2 = New System.Windows.Forms.Panel()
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
        Me.FlowLayoutPanel3.SuspendLayout()
        Me.PanelBBM.SuspendLayout()
        Me.PanelBlocks.SuspendLayout()
        Me.PanelBadBlockMax.SuspendLayout()
        Me.PanelSwBit.SuspendLayout()
        Me.PanelIntEcc.SuspendLayout()
        Me.GroupBoxOtp.SuspendLayout()
        Me.FlowLayoutPanel4.SuspendLayout()
        Me.PanelSetOtp.SuspendLayout()
        Me.PanelLockOtp.SuspendLayout()
        Me.GroupBoxOption.SuspendLayout()
        Me.FlowLayoutPanel2.SuspendLayout()
        Me.PanelOptionStopByCId.SuspendLayout()
        Me.PanelAccessOtp.SuspendLayout()
        Me.PanelAccessMemory.SuspendLayout()
        Me.PanelOptionStop.SuspendLayout()
        Me.TabPageAbout.SuspendLayout()
        Me.GroupBoxAbout.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.PanelOptionBlankWrite.SuspendLayout()
        Me.PanelProgramRetry.SuspendLayout()
        Me.PanelOptionStopByNgCont.SuspendLayout()
        CType(Me.ErrorProvider1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelAutoMode.SuspendLayout()
        Me.Panel2.SuspendLayout()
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
        Me.TabControlAlgo.Size = New System.Drawing.Size(688, 606)
        Me.TabControlAlgo.TabIndex = 11
        '
        'TabPageAuto
        '
        Me.TabPageAuto.Controls.Add(Me.GroupBoxFlow)
        Me.TabPageAuto.Controls.Add(Me.LabelMass)
        Me.TabPageAuto.Controls.Add(Me.GroupBoxSetting)
        Me.TabPageAuto.Controls.Add(Me.GroupBoxOtp)
        Me.TabPageAuto.Controls.Add(Me.GroupBoxOption)
        Me.TabPageAuto.Location = New System.Drawing.Point(4, 26)
        Me.TabPageAuto.Margin = New System.Windows.Forms.Padding(2)
        Me.TabPageAuto.Name = "TabPageAuto"
        Me.TabPageAuto.Padding = New System.Windows.Forms.Padding(2)
        Me.TabPageAuto.Size = New System.Drawing.Size(680, 576)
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
        Me.GroupBoxFlow.Padding = New System.Windows.Forms.Padding(8, 4, 8, 4)
        Me.GroupBoxFlow.Size = New System.Drawing.Size(322, 296)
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
        Me.FlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(8, 18)
        Me.FlowLayoutPanel1.Margin = New System.Windows.Forms.Padding(0)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(306, 274)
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
        Me.PanelCheckId.Size = New System.Drawing.Size(306, 68)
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
        Me.CheckBoxCheckId.Location = New System.Drawing.Point(8, 48)
        Me.CheckBoxCheckId.Name = "CheckBoxCheckId"
        Me.CheckBoxCheckId.Size = New System.Drawing.Size(72, 16)
        Me.CheckBoxCheckId.TabIndex = 14
        Me.CheckBoxCheckId.Text = "检查器件"
        Me.ToolTip1.SetToolTip(Me.CheckBoxCheckId, "检查器件，读取器件ID不符终止操作")
        Me.CheckBoxCheckId.UseVisualStyleBackColor = True
        '
        'ComboBoxProNo
        '
        Me.ComboBoxProNo.FormattingEnabled = True
        Me.ComboBoxProNo.Items.AddRange(New Object() {"自动识别", "1", "2", "3", "4", "5", "6", "7", "8", "9", "10", "11", "12"})
        Me.ComboBoxProNo.Location = New System.Drawing.Point(8, 20)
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
        Me.ComboBoxAdNo.Location = New System.Drawing.Point(190, 20)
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
        Me.LabelAdNo.Location = New System.Drawing.Point(190, 4)
        Me.LabelAdNo.Name = "LabelAdNo"
        Me.LabelAdNo.Size = New System.Drawing.Size(65, 12)
        Me.LabelAdNo.TabIndex = 121
        Me.LabelAdNo.Text = "指定适配器"
        '
        'PanelCheckBadBlock
        '
        Me.PanelCheckBadBlock.Controls.Add(Me.CheckBoxCheckBadBlockByOne)
        Me.PanelCheckBadBlock.Controls.Add(Me.CheckBoxCheckBadBlock)
        Me.PanelCheckBadBlock.Location = New System.Drawing.Point(0, 68)
        Me.PanelCheckBadBlock.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelCheckBadBlock.Name = "PanelCheckBadBlock"
        Me.PanelCheckBadBlock.Size = New System.Drawing.Size(306, 26)
        Me.PanelCheckBadBlock.TabIndex = 6
        '
        'CheckBoxCheckBadBlockByOne
        '
        Me.CheckBoxCheckBadBlockByOne.AutoSize = True
        Me.CheckBoxCheckBadBlockByOne.Location = New System.Drawing.Point(190, 4)
        Me.CheckBoxCheckBadBlockByOne.Name = "CheckBoxCheckBadBlockByOne"
        Me.CheckBoxCheckBadBlockByOne.Size = New System.Drawing.Size(96, 16)
        Me.CheckBoxCheckBadBlockByOne.TabIndex = 123
        Me.CheckBoxCheckBadBlockByOne.Text = "逐个器件检测"
        Me.CheckBoxCheckBadBlockByOne.UseVisualStyleBackColor = True
        Me.CheckBoxCheckBadBlockByOne.Visible = False
        '
        'CheckBoxCheckBadBlock
        '
        Me.CheckBoxCheckBadBlock.AutoSize = True
        Me.CheckBoxCheckBadBlock.Checked = True
        Me.CheckBoxCheckBadBlock.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxCheckBadBlock.Location = New System.Drawing.Point(8, 4)
        Me.CheckBoxCheckBadBlock.Name = "CheckBoxCheckBadBlock"
        Me.CheckBoxCheckBadBlock.Size = New System.Drawing.Size(72, 16)
        Me.CheckBoxCheckBadBlock.TabIndex = 0
        Me.CheckBoxCheckBadBlock.Text = "检测坏块"
        Me.ToolTip1.SetToolTip(Me.CheckBoxCheckBadBlock, "检测坏块，新料须勾选")
        Me.CheckBoxCheckBadBlock.UseVisualStyleBackColor = True
        '
        'PanelBlank
        '
        Me.PanelBlank.Controls.Add(Me.CheckBoxBlank)
        Me.PanelBlank.Controls.Add(Me.RadioButtonBlankStop)
        Me.PanelBlank.Location = New System.Drawing.Point(0, 94)
        Me.PanelBlank.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelBlank.Name = "PanelBlank"
        Me.PanelBlank.Size = New System.Drawing.Size(306, 26)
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
        'RadioButtonBlankStop
        '
        Me.RadioButtonBlankStop.AutoSize = True
        Me.RadioButtonBlankStop.Checked = True
        Me.RadioButtonBlankStop.Enabled = False
        Me.RadioButtonBlankStop.Location = New System.Drawing.Point(190, 4)
        Me.RadioButtonBlankStop.Name = "RadioButtonBlankStop"
        Me.RadioButtonBlankStop.Size = New System.Drawing.Size(83, 16)
        Me.RadioButtonBlankStop.TabIndex = 13
        Me.RadioButtonBlankStop.TabStop = True
        Me.RadioButtonBlankStop.Text = "非空后终止"
        Me.RadioButtonBlankStop.UseVisualStyleBackColor = True
        '
        'PanelErase
        '
        Me.PanelErase.Controls.Add(Me.CheckBoxEraseCheckBadBlockByOne)
        Me.PanelErase.Controls.Add(Me.CheckBoxEraseBlank)
        Me.PanelErase.Controls.Add(Me.CheckBoxEraseCheckBadBlock)
        Me.PanelErase.Controls.Add(Me.CheckBoxEraseAll)
        Me.PanelErase.Location = New System.Drawing.Point(0, 120)
        Me.PanelErase.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelErase.Name = "PanelErase"
        Me.PanelErase.Size = New System.Drawing.Size(306, 68)
        Me.PanelErase.TabIndex = 2
        '
        'CheckBoxEraseCheckBadBlockByOne
        '
        Me.CheckBoxEraseCheckBadBlockByOne.AutoSize = True
        Me.CheckBoxEraseCheckBadBlockByOne.Location = New System.Drawing.Point(190, 26)
        Me.CheckBoxEraseCheckBadBlockByOne.Name = "CheckBoxEraseCheckBadBlockByOne"
        Me.CheckBoxEraseCheckBadBlockByOne.Size = New System.Drawing.Size(96, 16)
        Me.CheckBoxEraseCheckBadBlockByOne.TabIndex = 123
        Me.CheckBoxEraseCheckBadBlockByOne.Text = "逐个器件检测"
        Me.CheckBoxEraseCheckBadBlockByOne.UseVisualStyleBackColor = True
        Me.CheckBoxEraseCheckBadBlockByOne.Visible = False
        '
        'CheckBoxEraseBlank
        '
        Me.CheckBoxEraseBlank.AutoSize = True
        Me.CheckBoxEraseBlank.Location = New System.Drawing.Point(24, 48)
        Me.CheckBoxEraseBlank.Name = "CheckBoxEraseBlank"
        Me.CheckBoxEraseBlank.Size = New System.Drawing.Size(108, 16)
        Me.CheckBoxEraseBlank.TabIndex = 2
        Me.CheckBoxEraseBlank.Text = "擦除后整片查空"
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
        'CheckBoxEraseAll
        '
        Me.CheckBoxEraseAll.AutoSize = True
        Me.CheckBoxEraseAll.Checked = True
        Me.CheckBoxEraseAll.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxEraseAll.Location = New System.Drawing.Point(8, 4)
        Me.CheckBoxEraseAll.Name = "CheckBoxEraseAll"
        Me.CheckBoxEraseAll.Size = New System.Drawing.Size(48, 16)
        Me.CheckBoxEraseAll.TabIndex = 1
        Me.CheckBoxEraseAll.Text = "擦除"
        Me.CheckBoxEraseAll.UseVisualStyleBackColor = True
        '
        'PanelProgram
        '
        Me.PanelProgram.Controls.Add(Me.CheckBoxProgramVerify)
        Me.PanelProgram.Controls.Add(Me.CheckBoxProgram)
        Me.PanelProgram.Location = New System.Drawing.Point(0, 188)
        Me.PanelProgram.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelProgram.Name = "PanelProgram"
        Me.PanelProgram.Size = New System.Drawing.Size(306, 26)
        Me.PanelProgram.TabIndex = 3
        '
        'CheckBoxProgramVerify
        '
        Me.CheckBoxProgramVerify.AutoSize = True
        Me.CheckBoxProgramVerify.Checked = True
        Me.CheckBoxProgramVerify.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxProgramVerify.Enabled = False
        Me.CheckBoxProgramVerify.Location = New System.Drawing.Point(190, 4)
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
        Me.PanelVerify.Location = New System.Drawing.Point(0, 214)
        Me.PanelVerify.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelVerify.Name = "PanelVerify"
        Me.PanelVerify.Size = New System.Drawing.Size(306, 26)
        Me.PanelVerify.TabIndex = 4
        '
        'CheckBoxVerify
        '
        Me.CheckBoxVerify.AutoSize = True
        Me.CheckBoxVerify.Checked = True
        Me.CheckBoxVerify.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxVerify.Location = New System.Drawing.Point(8, 4)
        Me.CheckBoxVerify.Name = "CheckBoxVerify"
        Me.CheckBoxVerify.Size = New System.Drawing.Size(48, 16)
        Me.CheckBoxVerify.TabIndex = 5
        Me.CheckBoxVerify.Text = "校验"
        Me.CheckBoxVerify.UseVisualStyleBackColor = True
        '
        'PanelEraseLast
        '
        Me.PanelEraseLast.Controls.Add(Me.CheckBoxEraseLast)
        Me.PanelEraseLast.Controls.Add(Me.ComboBoxEraseLastCount)
        Me.PanelEraseLast.Location = New System.Drawing.Point(0, 240)
        Me.PanelEraseLast.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelEraseLast.Name = "PanelEraseLast"
        Me.PanelEraseLast.Size = New System.Drawing.Size(306, 26)
        Me.PanelEraseLast.TabIndex = 4
        Me.PanelEraseLast.Visible = False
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
        'ComboBoxEraseLastCount
        '
        Me.ComboBoxEraseLastCount.FormattingEnabled = True
        Me.ComboBoxEraseLastCount.Items.AddRange(New Object() {"1次", "2次", "3次"})
        Me.ComboBoxEraseLastCount.Location = New System.Drawing.Point(190, 2)
        Me.ComboBoxEraseLastCount.MaxDropDownItems = 32
        Me.ComboBoxEraseLastCount.MaxLength = 8
        Me.ComboBoxEraseLastCount.Name = "ComboBoxEraseLastCount"
        Me.ComboBoxEraseLastCount.Size = New System.Drawing.Size(108, 20)
        Me.ComboBoxEraseLastCount.TabIndex = 39
        Me.ComboBoxEraseLastCount.Text = "1次"
        Me.ComboBoxEraseLastCount.Visible = False
        '
        'LabelMass
        '
        Me.LabelMass.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.LabelMass.Location = New System.Drawing.Point(12, 12)
        Me.LabelMass.Name = "LabelMass"
        Me.LabelMass.Size = New System.Drawing.Size(648, 24)
        Me.LabelMass.TabIndex = 33
        Me.LabelMass.Text = "该页选项参数为烧录专用，请根据操作要求选择相应的操作流程与选项参数。"
        '
        'GroupBoxSetting
        '
        Me.GroupBoxSetting.Controls.Add(Me.FlowLayoutPanel3)
        Me.GroupBoxSetting.Controls.Add(Me.LabelSelectSector)
        Me.GroupBoxSetting.Enabled = False
        Me.GroupBoxSetting.Location = New System.Drawing.Point(346, 36)
        Me.GroupBoxSetting.Name = "GroupBoxSetting"
        Me.GroupBoxSetting.Padding = New System.Windows.Forms.Padding(8, 4, 8, 4)
        Me.GroupBoxSetting.Size = New System.Drawing.Size(322, 356)
        Me.GroupBoxSetting.TabIndex = 29
        Me.GroupBoxSetting.TabStop = False
        Me.GroupBoxSetting.Text = "烧录设置"
        '
        'FlowLayoutPanel3
        '
        Me.FlowLayoutPanel3.Controls.Add(Me.PanelBBM)
        Me.FlowLayoutPanel3.Controls.Add(Me.PanelBlocks)
        Me.FlowLayoutPanel3.Controls.Add(Me.PanelBadBlockMax)
        Me.FlowLayoutPanel3.Controls.Add(Me.PanelSwBit)
        Me.FlowLayoutPanel3.Controls.Add(Me.PanelIntEcc)
        Me.FlowLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel3.Location = New System.Drawing.Point(8, 18)
        Me.FlowLayoutPanel3.Margin = New System.Windows.Forms.Padding(0)
        Me.FlowLayoutPanel3.Name = "FlowLayoutPanel3"
        Me.FlowLayoutPanel3.Size = New System.Drawing.Size(306, 334)
        Me.FlowLayoutPanel3.TabIndex = 24
        '
        'PanelBBM
        '
        Me.PanelBBM.Controls.Add(Me.LabelSkipBadBlockMode)
        Me.PanelBBM.Controls.Add(Me.ComboBoxSkipBadBlockMode)
        Me.PanelBBM.Location = New System.Drawing.Point(0, 0)
        Me.PanelBBM.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelBBM.Name = "PanelBBM"
        Me.PanelBBM.Size = New System.Drawing.Size(306, 46)
        Me.PanelBBM.TabIndex = 13
        '
        'LabelSkipBadBlockMode
        '
        Me.LabelSkipBadBlockMode.AutoSize = True
        Me.LabelSkipBadBlockMode.Location = New System.Drawing.Point(8, 4)
        Me.LabelSkipBadBlockMode.Name = "LabelSkipBadBlockMode"
        Me.LabelSkipBadBlockMode.Size = New System.Drawing.Size(113, 12)
        Me.LabelSkipBadBlockMode.TabIndex = 9
        Me.LabelSkipBadBlockMode.Text = "坏块管理模式 (BBM)"
        '
        'ComboBoxSkipBadBlockMode
        '
        Me.ComboBoxSkipBadBlockMode.FormattingEnabled = True
        Me.ComboBoxSkipBadBlockMode.Items.AddRange(New Object() {"Skip Bad Block (跳过坏块)", "Partition (分区内跳过坏块)", "Hard Copy (硬拷贝)"})
        Me.ComboBoxSkipBadBlockMode.Location = New System.Drawing.Point(8, 20)
        Me.ComboBoxSkipBadBlockMode.MaxLength = 6
        Me.ComboBoxSkipBadBlockMode.Name = "ComboBoxSkipBadBlockMode"
        Me.ComboBoxSkipBadBlockMode.Size = New System.Drawing.Size(290, 20)
        Me.ComboBoxSkipBadBlockMode.TabIndex = 21
        Me.ComboBoxSkipBadBlockMode.Text = "Skip Bad Block (跳过坏块)"
        '
        'PanelBlocks
        '
        Me.PanelBlocks.Controls.Add(Me.Label3)
        Me.PanelBlocks.Controls.Add(Me.LabelUserBlock)
        Me.PanelBlocks.Controls.Add(Me.LabelGoodBlocks)
        Me.PanelBlocks.Controls.Add(Me.LabelBadBlockMark)
        Me.PanelBlocks.Controls.Add(Me.ComboUserBlockStart)
        Me.PanelBlocks.Controls.Add(Me.ComboUserBlockEnd)
        Me.PanelBlocks.Controls.Add(Me.Label1)
        Me.PanelBlocks.Controls.Add(Me.ComboBadBlockMarkValue)
        Me.PanelBlocks.Controls.Add(Me.ComboGoodBlockStart)
        Me.PanelBlocks.Controls.Add(Me.ComboBadBlockMarkAddr)
        Me.PanelBlocks.Controls.Add(Me.ComboGoodBlockEnd)
        Me.PanelBlocks.Controls.Add(Me.Label2)
        Me.PanelBlocks.Location = New System.Drawing.Point(0, 46)
        Me.PanelBlocks.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelBlocks.Name = "PanelBlocks"
        Me.PanelBlocks.Size = New System.Drawing.Size(306, 134)
        Me.PanelBlocks.TabIndex = 13
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(148, 112)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(11, 12)
        Me.Label3.TabIndex = 22
        Me.Label3.Text = "-"
        '
        'LabelUserBlock
        '
        Me.LabelUserBlock.AutoSize = True
        Me.LabelUserBlock.Location = New System.Drawing.Point(8, 4)
        Me.LabelUserBlock.Name = "LabelUserBlock"
        Me.LabelUserBlock.Size = New System.Drawing.Size(227, 12)
        Me.LabelUserBlock.TabIndex = 5
        Me.LabelUserBlock.Text = "用户数据块区域：起始块 - 结束块 (Dec)"
        '
        'LabelGoodBlocks
        '
        Me.LabelGoodBlocks.AutoSize = True
        Me.LabelGoodBlocks.Location = New System.Drawing.Point(8, 48)
        Me.LabelGoodBlocks.Name = "LabelGoodBlocks"
        Me.LabelGoodBlocks.Size = New System.Drawing.Size(227, 12)
        Me.LabelGoodBlocks.TabIndex = 7
        Me.LabelGoodBlocks.Text = "确保好块的区域：起始块 - 结束块 (Dec)"
        '
        'LabelBadBlockMark
        '
        Me.LabelBadBlockMark.AutoSize = True
        Me.LabelBadBlockMark.Location = New System.Drawing.Point(8, 92)
        Me.LabelBadBlockMark.Name = "LabelBadBlockMark"
        Me.LabelBadBlockMark.Size = New System.Drawing.Size(251, 12)
        Me.LabelBadBlockMark.TabIndex = 9
        Me.LabelBadBlockMark.Text = "检测坏块标志：偏移地址 - 标志值 (Dec/Hex)"
        '
        'ComboUserBlockStart
        '
        Me.ComboUserBlockStart.Enabled = False
        Me.ComboUserBlockStart.FormattingEnabled = True
        Me.ComboUserBlockStart.Items.AddRange(New Object() {"0", "8", "64", "128", "256", "512"})
        Me.ComboUserBlockStart.Location = New System.Drawing.Point(8, 20)
        Me.ComboUserBlockStart.Name = "ComboUserBlockStart"
        Me.ComboUserBlockStart.Size = New System.Drawing.Size(108, 20)
        Me.ComboUserBlockStart.TabIndex = 14
        Me.ComboUserBlockStart.Text = "0"
        '
        'ComboUserBlockEnd
        '
        Me.ComboUserBlockEnd.FormattingEnabled = True
        Me.ComboUserBlockEnd.Items.AddRange(New Object() {"0", "7", "63", "127", "255", "511", "1023", "2047", "4095", "8191"})
        Me.ComboUserBlockEnd.Location = New System.Drawing.Point(190, 20)
        Me.ComboUserBlockEnd.Name = "ComboUserBlockEnd"
        Me.ComboUserBlockEnd.Size = New System.Drawing.Size(108, 20)
        Me.ComboUserBlockEnd.TabIndex = 15
        Me.ComboUserBlockEnd.Text = "1023"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(148, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(11, 12)
        Me.Label1.TabIndex = 16
        Me.Label1.Text = "-"
        '
        'ComboBadBlockMarkValue
        '
        Me.ComboBadBlockMarkValue.FormattingEnabled = True
        Me.ComboBadBlockMarkValue.Items.AddRange(New Object() {"Non-FF", "00"})
        Me.ComboBadBlockMarkValue.Location = New System.Drawing.Point(190, 108)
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
        Me.ComboGoodBlockStart.Location = New System.Drawing.Point(8, 64)
        Me.ComboGoodBlockStart.Name = "ComboGoodBlockStart"
        Me.ComboGoodBlockStart.Size = New System.Drawing.Size(108, 20)
        Me.ComboGoodBlockStart.TabIndex = 17
        Me.ComboGoodBlockStart.Text = "0"
        '
        'ComboBadBlockMarkAddr
        '
        Me.ComboBadBlockMarkAddr.FormattingEnabled = True
        Me.ComboBadBlockMarkAddr.Items.AddRange(New Object() {"517", "1024", "2048", "4096", "8192", "16384"})
        Me.ComboBadBlockMarkAddr.Location = New System.Drawing.Point(8, 108)
        Me.ComboBadBlockMarkAddr.Name = "ComboBadBlockMarkAddr"
        Me.ComboBadBlockMarkAddr.Size = New System.Drawing.Size(108, 20)
        Me.ComboBadBlockMarkAddr.TabIndex = 20
        Me.ComboBadBlockMarkAddr.Text = "0"
        '
        'ComboGoodBlockEnd
        '
        Me.ComboGoodBlockEnd.FormattingEnabled = True
        Me.ComboGoodBlockEnd.Items.AddRange(New Object() {"0", "1", "7", "255", "511"})
        Me.ComboGoodBlockEnd.Location = New System.Drawing.Point(190, 64)
        Me.ComboGoodBlockEnd.Name = "ComboGoodBlockEnd"
        Me.ComboGoodBlockEnd.Size = New System.Drawing.Size(108, 20)
        Me.ComboGoodBlockEnd.TabIndex = 18
        Me.ComboGoodBlockEnd.Text = "0"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(148, 68)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(11, 12)
        Me.Label2.TabIndex = 19
        Me.Label2.Text = "-"
        '
        'PanelBadBlockMax
        '
        Me.PanelBadBlockMax.Controls.Add(Me.CheckBoxBadBlockMaxByPart)
        Me.PanelBadBlockMax.Controls.Add(Me.LabelBadBlockMaxCound)
        Me.PanelBadBlockMax.Controls.Add(Me.ComboBadBlockMaxCound)
        Me.PanelBadBlockMax.Location = New System.Drawing.Point(0, 180)
        Me.PanelBadBlockMax.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelBadBlockMax.Name = "PanelBadBlockMax"
        Me.PanelBadBlockMax.Size = New System.Drawing.Size(306, 46)
        Me.PanelBadBlockMax.TabIndex = 6
        '
        'CheckBoxBadBlockMaxByPart
        '
        Me.CheckBoxBadBlockMaxByPart.AutoSize = True
        Me.CheckBoxBadBlockMaxByPart.Enabled = False
        Me.CheckBoxBadBlockMaxByPart.Location = New System.Drawing.Point(190, 22)
        Me.CheckBoxBadBlockMaxByPart.Name = "CheckBoxBadBlockMaxByPart"
        Me.CheckBoxBadBlockMaxByPart.Size = New System.Drawing.Size(90, 16)
        Me.CheckBoxBadBlockMaxByPart.TabIndex = 0
        Me.CheckBoxBadBlockMaxByPart.Text = "按SMT设定值"
        Me.ToolTip1.SetToolTip(Me.CheckBoxBadBlockMaxByPart, "打开SMT文件后按分区数据设定值")
        Me.CheckBoxBadBlockMaxByPart.UseVisualStyleBackColor = True
        Me.CheckBoxBadBlockMaxByPart.Visible = False
        '
        'LabelBadBlockMaxCound
        '
        Me.LabelBadBlockMaxCound.AutoSize = True
        Me.LabelBadBlockMaxCound.Location = New System.Drawing.Point(8, 4)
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
        'PanelSwBit
        '
        Me.PanelSwBit.Controls.Add(Me.TextBoxSwByte)
        Me.PanelSwBit.Controls.Add(Me.TextBoxSwBit)
        Me.PanelSwBit.Controls.Add(Me.CheckBoxSwBitByPart)
        Me.PanelSwBit.Controls.Add(Me.ButtonSwBitBySetting)
        Me.PanelSwBit.Controls.Add(Me.LabelSw)
        Me.PanelSwBit.Controls.Add(Me.Label5)
        Me.PanelSwBit.Location = New System.Drawing.Point(0, 226)
        Me.PanelSwBit.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelSwBit.Name = "PanelSwBit"
        Me.PanelSwBit.Size = New System.Drawing.Size(306, 72)
        Me.PanelSwBit.TabIndex = 7
        '
        'TextBoxSwByte
        '
        Me.TextBoxSwByte.Location = New System.Drawing.Point(190, 20)
        Me.TextBoxSwByte.Name = "TextBoxSwByte"
        Me.TextBoxSwByte.Size = New System.Drawing.Size(108, 21)
        Me.TextBoxSwByte.TabIndex = 25
        Me.TextBoxSwByte.Text = "1152"
        '
        'TextBoxSwBit
        '
        Me.TextBoxSwBit.Location = New System.Drawing.Point(8, 20)
        Me.TextBoxSwBit.Name = "TextBoxSwBit"
        Me.TextBoxSwBit.Size = New System.Drawing.Size(108, 21)
        Me.TextBoxSwBit.TabIndex = 26
        Me.TextBoxSwBit.Text = "24"
        '
        'CheckBoxSwBitByPart
        '
        Me.CheckBoxSwBitByPart.AutoSize = True
        Me.CheckBoxSwBitByPart.Enabled = False
        Me.CheckBoxSwBitByPart.Location = New System.Drawing.Point(190, 48)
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
        Me.ButtonSwBitBySetting.Size = New System.Drawing.Size(108, 24)
        Me.ButtonSwBitBySetting.TabIndex = 12
        Me.ButtonSwBitBySetting.Text = "按 0bit 设置"
        Me.ButtonSwBitBySetting.UseVisualStyleBackColor = True
        '
        'LabelSw
        '
        Me.LabelSw.AutoSize = True
        Me.LabelSw.Location = New System.Drawing.Point(8, 3)
        Me.LabelSw.Name = "LabelSw"
        Me.LabelSw.Size = New System.Drawing.Size(155, 12)
        Me.LabelSw.TabIndex = 11
        Me.LabelSw.Text = "比特反转容错率 (bit/Byte)"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(148, 24)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(11, 12)
        Me.Label5.TabIndex = 19
        Me.Label5.Text = "/"
        '
        'PanelIntEcc
        '
        Me.PanelIntEcc.Controls.Add(Me.CheckBoxIntEccEnable)
        Me.PanelIntEcc.Controls.Add(Me.ComboBoxIntEccMode)
        Me.PanelIntEcc.Location = New System.Drawing.Point(0, 298)
        Me.PanelIntEcc.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelIntEcc.Name = "PanelIntEcc"
        Me.PanelIntEcc.Size = New System.Drawing.Size(306, 26)
        Me.PanelIntEcc.TabIndex = 7
        '
        'CheckBoxIntEccEnable
        '
        Me.CheckBoxIntEccEnable.AutoSize = True
        Me.CheckBoxIntEccEnable.Location = New System.Drawing.Point(8, 4)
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
        Me.ComboBoxIntEccMode.Location = New System.Drawing.Point(190, 2)
        Me.ComboBoxIntEccMode.Name = "ComboBoxIntEccMode"
        Me.ComboBoxIntEccMode.Size = New System.Drawing.Size(108, 20)
        Me.ComboBoxIntEccMode.TabIndex = 12
        Me.ComboBoxIntEccMode.Text = "Mode1"
        Me.ComboBoxIntEccMode.Visible = False
        '
        'LabelSelectSector
        '
        Me.LabelSelectSector.AutoSize = True
        Me.LabelSelectSector.Location = New System.Drawing.Point(16, 20)
        Me.LabelSelectSector.Name = "LabelSelectSector"
        Me.LabelSelectSector.Size = New System.Drawing.Size(0, 12)
        Me.LabelSelectSector.TabIndex = 23
        '
        'GroupBoxOtp
        '
        Me.GroupBoxOtp.Controls.Add(Me.FlowLayoutPanel4)
        Me.GroupBoxOtp.Location = New System.Drawing.Point(346, 400)
        Me.GroupBoxOtp.Name = "GroupBoxOtp"
        Me.GroupBoxOtp.Padding = New System.Windows.Forms.Padding(8, 4, 8, 4)
        Me.GroupBoxOtp.Size = New System.Drawing.Size(322, 168)
        Me.GroupBoxOtp.TabIndex = 29
        Me.GroupBoxOtp.TabStop = False
        Me.GroupBoxOtp.Text = "OTP Setting"
        '
        'FlowLayoutPanel4
        '
        Me.FlowLayoutPanel4.Controls.Add(Me.PanelSetOtp)
        Me.FlowLayoutPanel4.Controls.Add(Me.PanelLockOtp)
        Me.FlowLayoutPanel4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel4.Location = New System.Drawing.Point(8, 18)
        Me.FlowLayoutPanel4.Name = "FlowLayoutPanel4"
        Me.FlowLayoutPanel4.Size = New System.Drawing.Size(306, 146)
        Me.FlowLayoutPanel4.TabIndex = 1
        '
        'PanelSetOtp
        '
        Me.PanelSetOtp.Controls.Add(Me.ComboBoxSetOtpMode)
        Me.PanelSetOtp.Controls.Add(Me.TextBoxSetOtpKey)
        Me.PanelSetOtp.Controls.Add(Me.TextBoxSetOtpSize)
        Me.PanelSetOtp.Controls.Add(Me.TextBoxSetOtpAddr)
        Me.PanelSetOtp.Controls.Add(Me.LabelSetOtpMode)
        Me.PanelSetOtp.Controls.Add(Me.LabelSetOtpSize)
        Me.PanelSetOtp.Controls.Add(Me.LabelSetOtpAddr)
        Me.PanelSetOtp.Controls.Add(Me.LabelSetOtpKey)
        Me.PanelSetOtp.Location = New System.Drawing.Point(0, 0)
        Me.PanelSetOtp.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelSetOtp.Name = "PanelSetOtp"
        Me.PanelSetOtp.Size = New System.Drawing.Size(306, 100)
        Me.PanelSetOtp.TabIndex = 6
        '
        'ComboBoxSetOtpMode
        '
        Me.ComboBoxSetOtpMode.Enabled = False
        Me.ComboBoxSetOtpMode.FormattingEnabled = True
        Me.ComboBoxSetOtpMode.Items.AddRange(New Object() {"Mode1", "Mode2", "Mode3"})
        Me.ComboBoxSetOtpMode.Location = New System.Drawing.Point(190, 74)
        Me.ComboBoxSetOtpMode.MaxDropDownItems = 32
        Me.ComboBoxSetOtpMode.MaxLength = 8
        Me.ComboBoxSetOtpMode.Name = "ComboBoxSetOtpMode"
        Me.ComboBoxSetOtpMode.Size = New System.Drawing.Size(108, 20)
        Me.ComboBoxSetOtpMode.TabIndex = 68
        Me.ComboBoxSetOtpMode.Text = "Mode1"
        '
        'TextBoxSetOtpKey
        '
        Me.TextBoxSetOtpKey.Location = New System.Drawing.Point(190, 2)
        Me.TextBoxSetOtpKey.MaxLength = 16
        Me.TextBoxSetOtpKey.Name = "TextBoxSetOtpKey"
        Me.TextBoxSetOtpKey.Size = New System.Drawing.Size(108, 21)
        Me.TextBoxSetOtpKey.TabIndex = 67
        Me.TextBoxSetOtpKey.Text = "1234567890ABCDEF"
        '
        'TextBoxSetOtpSize
        '
        Me.TextBoxSetOtpSize.Enabled = False
        Me.TextBoxSetOtpSize.Location = New System.Drawing.Point(190, 50)
        Me.TextBoxSetOtpSize.MaxLength = 2
        Me.TextBoxSetOtpSize.Name = "TextBoxSetOtpSize"
        Me.TextBoxSetOtpSize.ReadOnly = True
        Me.TextBoxSetOtpSize.Size = New System.Drawing.Size(108, 21)
        Me.TextBoxSetOtpSize.TabIndex = 63
        Me.TextBoxSetOtpSize.Text = "32"
        '
        'TextBoxSetOtpAddr
        '
        Me.TextBoxSetOtpAddr.Enabled = False
        Me.TextBoxSetOtpAddr.Location = New System.Drawing.Point(190, 26)
        Me.TextBoxSetOtpAddr.MaxLength = 8
        Me.TextBoxSetOtpAddr.Name = "TextBoxSetOtpAddr"
        Me.TextBoxSetOtpAddr.Size = New System.Drawing.Size(108, 21)
        Me.TextBoxSetOtpAddr.TabIndex = 64
        Me.TextBoxSetOtpAddr.Text = "0"
        '
        'LabelSetOtpMode
        '
        Me.LabelSetOtpMode.AutoSize = True
        Me.LabelSetOtpMode.Location = New System.Drawing.Point(8, 78)
        Me.LabelSetOtpMode.Name = "LabelSetOtpMode"
        Me.LabelSetOtpMode.Size = New System.Drawing.Size(59, 12)
        Me.LabelSetOtpMode.TabIndex = 65
        Me.LabelSetOtpMode.Text = "Read Mode"
        '
        'LabelSetOtpSize
        '
        Me.LabelSetOtpSize.AutoSize = True
        Me.LabelSetOtpSize.Location = New System.Drawing.Point(8, 54)
        Me.LabelSetOtpSize.Name = "LabelSetOtpSize"
        Me.LabelSetOtpSize.Size = New System.Drawing.Size(131, 12)
        Me.LabelSetOtpSize.TabIndex = 65
        Me.LabelSetOtpSize.Text = "Data Size (Dec/Bytes)"
        '
        'LabelSetOtpAddr
        '
        Me.LabelSetOtpAddr.AutoSize = True
        Me.LabelSetOtpAddr.Location = New System.Drawing.Point(8, 30)
        Me.LabelSetOtpAddr.Name = "LabelSetOtpAddr"
        Me.LabelSetOtpAddr.Size = New System.Drawing.Size(101, 12)
        Me.LabelSetOtpAddr.TabIndex = 66
        Me.LabelSetOtpAddr.Text = "Start Addr (Hex)"
        Me.ToolTip1.SetToolTip(Me.LabelSetOtpAddr, "加密区域地址(Hex),可手动输入指定值")
        '
        'LabelSetOtpKey
        '
        Me.LabelSetOtpKey.AutoSize = True
        Me.LabelSetOtpKey.Location = New System.Drawing.Point(8, 6)
        Me.LabelSetOtpKey.Name = "LabelSetOtpKey"
        Me.LabelSetOtpKey.Size = New System.Drawing.Size(113, 12)
        Me.LabelSetOtpKey.TabIndex = 62
        Me.LabelSetOtpKey.Text = "Key Value (Hex/LE)"
        Me.ToolTip1.SetToolTip(Me.LabelSetOtpKey, "PCID initial value.")
        '
        'PanelLockOtp
        '
        Me.PanelLockOtp.Controls.Add(Me.TextBoxSetOtpLock)
        Me.PanelLockOtp.Controls.Add(Me.CheckBoxSetOtpLock)
        Me.PanelLockOtp.Location = New System.Drawing.Point(0, 100)
        Me.PanelLockOtp.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelLockOtp.Name = "PanelLockOtp"
        Me.PanelLockOtp.Size = New System.Drawing.Size(306, 26)
        Me.PanelLockOtp.TabIndex = 8
        '
        'TextBoxSetOtpLock
        '
        Me.TextBoxSetOtpLock.Enabled = False
        Me.TextBoxSetOtpLock.Location = New System.Drawing.Point(190, 0)
        Me.TextBoxSetOtpLock.MaxLength = 8
        Me.TextBoxSetOtpLock.Name = "TextBoxSetOtpLock"
        Me.TextBoxSetOtpLock.ReadOnly = True
        Me.TextBoxSetOtpLock.Size = New System.Drawing.Size(108, 21)
        Me.TextBoxSetOtpLock.TabIndex = 65
        Me.TextBoxSetOtpLock.Text = "OTP_PRT=1"
        '
        'CheckBoxSetOtpLock
        '
        Me.CheckBoxSetOtpLock.AutoSize = True
        Me.CheckBoxSetOtpLock.Checked = True
        Me.CheckBoxSetOtpLock.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxSetOtpLock.Location = New System.Drawing.Point(8, 2)
        Me.CheckBoxSetOtpLock.Name = "CheckBoxSetOtpLock"
        Me.CheckBoxSetOtpLock.Size = New System.Drawing.Size(72, 16)
        Me.CheckBoxSetOtpLock.TabIndex = 61
        Me.CheckBoxSetOtpLock.Text = "Lock OTP"
        Me.ToolTip1.SetToolTip(Me.CheckBoxSetOtpLock, "Set OTP_PRT to 1 ")
        Me.CheckBoxSetOtpLock.UseVisualStyleBackColor = True
        '
        'GroupBoxOption
        '
        Me.GroupBoxOption.Controls.Add(Me.FlowLayoutPanel2)
        Me.GroupBoxOption.Location = New System.Drawing.Point(8, 340)
        Me.GroupBoxOption.Name = "GroupBoxOption"
        Me.GroupBoxOption.Padding = New System.Windows.Forms.Padding(8, 4, 8, 4)
        Me.GroupBoxOption.Size = New System.Drawing.Size(322, 228)
        Me.GroupBoxOption.TabIndex = 29
        Me.GroupBoxOption.TabStop = False
        Me.GroupBoxOption.Text = "烧录选项"
        '
        'FlowLayoutPanel2
        '
        Me.FlowLayoutPanel2.Controls.Add(Me.PanelOptionStopByCId)
        Me.FlowLayoutPanel2.Controls.Add(Me.PanelAccessOtp)
        Me.FlowLayoutPanel2.Controls.Add(Me.PanelAccessMemory)
        Me.FlowLayoutPanel2.Controls.Add(Me.PanelOptionStop)
        Me.FlowLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel2.Location = New System.Drawing.Point(8, 18)
        Me.FlowLayoutPanel2.Name = "FlowLayoutPanel2"
        Me.FlowLayoutPanel2.Size = New System.Drawing.Size(306, 206)
        Me.FlowLayoutPanel2.TabIndex = 1
        '
        'PanelOptionStopByCId
        '
        Me.PanelOptionStopByCId.Controls.Add(Me.ComboBoxReadUidLength)
        Me.PanelOptionStopByCId.Controls.Add(Me.CheckBoxStopByCId)
        Me.PanelOptionStopByCId.Location = New System.Drawing.Point(0, 0)
        Me.PanelOptionStopByCId.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelOptionStopByCId.Name = "PanelOptionStopByCId"
        Me.PanelOptionStopByCId.Size = New System.Drawing.Size(306, 26)
        Me.PanelOptionStopByCId.TabIndex = 7
        '
        'ComboBoxReadUidLength
        '
        Me.ComboBoxReadUidLength.FormattingEnabled = True
        Me.ComboBoxReadUidLength.Items.AddRange(New Object() {"64-Bit", "96-Bit", "128-Bit"})
        Me.ComboBoxReadUidLength.Location = New System.Drawing.Point(190, 2)
        Me.ComboBoxReadUidLength.MaxDropDownItems = 32
        Me.ComboBoxReadUidLength.MaxLength = 8
        Me.ComboBoxReadUidLength.Name = "ComboBoxReadUidLength"
        Me.ComboBoxReadUidLength.Size = New System.Drawing.Size(108, 20)
        Me.ComboBoxReadUidLength.TabIndex = 128
        Me.ComboBoxReadUidLength.Text = "128-Bit"
        Me.ToolTip1.SetToolTip(Me.ComboBoxReadUidLength, "读取器件UID的长度")
        Me.ComboBoxReadUidLength.Visible = False
        '
        'CheckBoxStopByCId
        '
        Me.CheckBoxStopByCId.AutoSize = True
        Me.CheckBoxStopByCId.Checked = True
        Me.CheckBoxStopByCId.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxStopByCId.Location = New System.Drawing.Point(8, 4)
        Me.CheckBoxStopByCId.Name = "CheckBoxStopByCId"
        Me.CheckBoxStopByCId.Size = New System.Drawing.Size(180, 16)
        Me.CheckBoxStopByCId.TabIndex = 124
        Me.CheckBoxStopByCId.Text = "读取器件UID (重复终止量产)"
        Me.ToolTip1.SetToolTip(Me.CheckBoxStopByCId, "量产烧录时如果芯片UID与上一个芯片UID相同就终止操作")
        Me.CheckBoxStopByCId.UseVisualStyleBackColor = True
        '
        'PanelAccessOtp
        '
        Me.PanelAccessOtp.Controls.Add(Me.CheckBoxAccessOtp)
        Me.PanelAccessOtp.Location = New System.Drawing.Point(0, 26)
        Me.PanelAccessOtp.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelAccessOtp.Name = "PanelAccessOtp"
        Me.PanelAccessOtp.Size = New System.Drawing.Size(306, 26)
        Me.PanelAccessOtp.TabIndex = 7
        '
        'CheckBoxAccessOtp
        '
        Me.CheckBoxAccessOtp.AutoSize = True
        Me.CheckBoxAccessOtp.Checked = True
        Me.CheckBoxAccessOtp.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxAccessOtp.Location = New System.Drawing.Point(8, 4)
        Me.CheckBoxAccessOtp.Name = "CheckBoxAccessOtp"
        Me.CheckBoxAccessOtp.Size = New System.Drawing.Size(126, 16)
        Me.CheckBoxAccessOtp.TabIndex = 0
        Me.CheckBoxAccessOtp.Text = "Access OTP Region"
        Me.ToolTip1.SetToolTip(Me.CheckBoxAccessOtp, "读写访问芯片的OTP Region")
        Me.CheckBoxAccessOtp.UseVisualStyleBackColor = True
        '
        'PanelAccessMemory
        '
        Me.PanelAccessMemory.Controls.Add(Me.CheckBoxAccessMemory)
        Me.PanelAccessMemory.Location = New System.Drawing.Point(0, 52)
        Me.PanelAccessMemory.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelAccessMemory.Name = "PanelAccessMemory"
        Me.PanelAccessMemory.Size = New System.Drawing.Size(306, 26)
        Me.PanelAccessMemory.TabIndex = 18
        '
        'CheckBoxAccessMemory
        '
        Me.CheckBoxAccessMemory.AutoSize = True
        Me.CheckBoxAccessMemory.Checked = True
        Me.CheckBoxAccessMemory.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxAccessMemory.Location = New System.Drawing.Point(8, 4)
        Me.CheckBoxAccessMemory.Name = "CheckBoxAccessMemory"
        Me.CheckBoxAccessMemory.Size = New System.Drawing.Size(138, 16)
        Me.CheckBoxAccessMemory.TabIndex = 124
        Me.CheckBoxAccessMemory.Text = "Access Flash Memory"
        Me.ToolTip1.SetToolTip(Me.CheckBoxAccessMemory, "查空、擦除、编程、校验芯片的Memory Area")
        Me.CheckBoxAccessMemory.UseVisualStyleBackColor = True
        '
        'PanelOptionStop
        '
        Me.PanelOptionStop.Controls.Add(Me.CheckBoxAccessUserBlocks)
        Me.PanelOptionStop.Controls.Add(Me.CheckBoxStopBySwapBits)
        Me.PanelOptionStop.Controls.Add(Me.CheckBoxStopByGoodBlocks)
        Me.PanelOptionStop.Controls.Add(Me.CheckBoxStopByBadBlockCount)
        Me.PanelOptionStop.Location = New System.Drawing.Point(0, 78)
        Me.PanelOptionStop.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelOptionStop.Name = "PanelOptionStop"
        Me.PanelOptionStop.Size = New System.Drawing.Size(306, 90)
        Me.PanelOptionStop.TabIndex = 6
        '
        'CheckBoxAccessUserBlocks
        '
        Me.CheckBoxAccessUserBlocks.AutoSize = True
        Me.CheckBoxAccessUserBlocks.Location = New System.Drawing.Point(8, 70)
        Me.CheckBoxAccessUserBlocks.Name = "CheckBoxAccessUserBlocks"
        Me.CheckBoxAccessUserBlocks.Size = New System.Drawing.Size(132, 16)
        Me.CheckBoxAccessUserBlocks.TabIndex = 0
        Me.CheckBoxAccessUserBlocks.Text = "访问用户数据块区域"
        Me.CheckBoxAccessUserBlocks.UseVisualStyleBackColor = True
        '
        'CheckBoxStopBySwapBits
        '
        Me.CheckBoxStopBySwapBits.AutoSize = True
        Me.CheckBoxStopBySwapBits.Location = New System.Drawing.Point(8, 48)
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
        Me.CheckBoxStopByBadBlockCount.Location = New System.Drawing.Point(8, 26)
        Me.CheckBoxStopByBadBlockCount.Name = "CheckBoxStopByBadBlockCount"
        Me.CheckBoxStopByBadBlockCount.Size = New System.Drawing.Size(120, 16)
        Me.CheckBoxStopByBadBlockCount.TabIndex = 0
        Me.CheckBoxStopByBadBlockCount.Text = "限制坏块最大数目"
        Me.CheckBoxStopByBadBlockCount.UseVisualStyleBackColor = True
        '
        'TabPageAbout
        '
        Me.TabPageAbout.Controls.Add(Me.GroupBoxAbout)
        Me.TabPageAbout.Controls.Add(Me.LabelAbout)
        Me.TabPageAbout.Location = New System.Drawing.Point(4, 26)
        Me.TabPageAbout.Name = "TabPageAbout"
        Me.TabPageAbout.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageAbout.Size = New System.Drawing.Size(680, 576)
        Me.TabPageAbout.TabIndex = 3
        Me.TabPageAbout.Text = "关于"
        Me.TabPageAbout.UseVisualStyleBackColor = True
        '
        'GroupBoxAbout
        '
        Me.GroupBoxAbout.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.GroupBoxAbout.Controls.Add(Me.txtAbout)
        Me.GroupBoxAbout.Location = New System.Drawing.Point(8, 36)
        Me.GroupBoxAbout.Name = "GroupBoxAbout"
        Me.GroupBoxAbout.Padding = New System.Windows.Forms.Padding(8)
        Me.GroupBoxAbout.Size = New System.Drawing.Size(660, 532)
        Me.GroupBoxAbout.TabIndex = 37
        Me.GroupBoxAbout.TabStop = False
        Me.GroupBoxAbout.Text = "版权和责任声明 660, 532"
        '
        'txtAbout
        '
        Me.txtAbout.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtAbout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtAbout.Location = New System.Drawing.Point(8, 22)
        Me.txtAbout.Name = "txtAbout"
        Me.txtAbout.ReadOnly = True
        Me.txtAbout.Size = New System.Drawing.Size(644, 502)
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
        Me.LabelAbout.Size = New System.Drawing.Size(648, 24)
        Me.LabelAbout.TabIndex = 36
        Me.LabelAbout.Text = "下文为重要版权和责任声明，使用本算法前请务必清楚阅读。"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.CheckBoxReadUid)
        Me.Panel1.Location = New System.Drawing.Point(855, 560)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(306, 26)
        Me.Panel1.TabIndex = 17
        '
        'CheckBoxReadUid
        '
        Me.CheckBoxReadUid.AutoSize = True
        Me.CheckBoxReadUid.Checked = True
        Me.CheckBoxReadUid.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxReadUid.Location = New System.Drawing.Point(8, 4)
        Me.CheckBoxReadUid.Name = "CheckBoxReadUid"
        Me.CheckBoxReadUid.Size = New System.Drawing.Size(90, 16)
        Me.CheckBoxReadUid.TabIndex = 123
        Me.CheckBoxReadUid.Text = "读取器件UID"
        Me.ToolTip1.SetToolTip(Me.CheckBoxReadUid, "Read Unique ID, This value can be selected if you are sure that the selected devi" & _
        "ce has a UID.")
        Me.CheckBoxReadUid.UseVisualStyleBackColor = True
        '
        'ComboBoxBlankBlocks
        '
        Me.ComboBoxBlankBlocks.FormattingEnabled = True
        Me.ComboBoxBlankBlocks.Items.AddRange(New Object() {"整个芯片", "前面1Block", "前面8Blocks"})
        Me.ComboBoxBlankBlocks.Location = New System.Drawing.Point(8, 1)
        Me.ComboBoxBlankBlocks.MaxDropDownItems = 32
        Me.ComboBoxBlankBlocks.MaxLength = 8
        Me.ComboBoxBlankBlocks.Name = "ComboBoxBlankBlocks"
        Me.ComboBoxBlankBlocks.Size = New System.Drawing.Size(108, 20)
        Me.ComboBoxBlankBlocks.TabIndex = 39
        Me.ComboBoxBlankBlocks.Text = "前面1Block"
        Me.ToolTip1.SetToolTip(Me.ComboBoxBlankBlocks, "查空芯片Block 0")
        Me.ComboBoxBlankBlocks.Visible = False
        '
        'RadioButtonBlankErase
        '
        Me.RadioButtonBlankErase.AutoSize = True
        Me.RadioButtonBlankErase.Enabled = False
        Me.RadioButtonBlankErase.Location = New System.Drawing.Point(190, 2)
        Me.RadioButtonBlankErase.Name = "RadioButtonBlankErase"
        Me.RadioButtonBlankErase.Size = New System.Drawing.Size(83, 16)
        Me.RadioButtonBlankErase.TabIndex = 13
        Me.RadioButtonBlankErase.Text = "非空后擦除"
        Me.RadioButtonBlankErase.UseVisualStyleBackColor = True
        Me.RadioButtonBlankErase.Visible = False
        '
        'PanelOptionBlankWrite
        '
        Me.PanelOptionBlankWrite.Controls.Add(Me.CheckBoxWriteBlankBlock)
        Me.PanelOptionBlankWrite.Controls.Add(Me.CheckBoxWriteBlankPage)
        Me.PanelOptionBlankWrite.Location = New System.Drawing.Point(896, 449)
        Me.PanelOptionBlankWrite.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelOptionBlankWrite.Name = "PanelOptionBlankWrite"
        Me.PanelOptionBlankWrite.Size = New System.Drawing.Size(306, 26)
        Me.PanelOptionBlankWrite.TabIndex = 6
        Me.PanelOptionBlankWrite.Visible = False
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
        Me.CheckBoxWriteBlankPage.Location = New System.Drawing.Point(190, 4)
        Me.CheckBoxWriteBlankPage.Name = "CheckBoxWriteBlankPage"
        Me.CheckBoxWriteBlankPage.Size = New System.Drawing.Size(84, 16)
        Me.CheckBoxWriteBlankPage.TabIndex = 1
        Me.CheckBoxWriteBlankPage.Text = "空页写操作"
        Me.CheckBoxWriteBlankPage.UseVisualStyleBackColor = True
        Me.CheckBoxWriteBlankPage.Visible = False
        '
        'PanelProgramRetry
        '
        Me.PanelProgramRetry.Controls.Add(Me.CheckBoxProgramRetry)
        Me.PanelProgramRetry.Controls.Add(Me.ComboBoxProgramRetryCount)
        Me.PanelProgramRetry.Location = New System.Drawing.Point(884, 512)
        Me.PanelProgramRetry.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelProgramRetry.Name = "PanelProgramRetry"
        Me.PanelProgramRetry.Size = New System.Drawing.Size(306, 26)
        Me.PanelProgramRetry.TabIndex = 14
        Me.PanelProgramRetry.Visible = False
        '
        'CheckBoxProgramRetry
        '
        Me.CheckBoxProgramRetry.AutoSize = True
        Me.CheckBoxProgramRetry.Location = New System.Drawing.Point(24, 4)
        Me.CheckBoxProgramRetry.Name = "CheckBoxProgramRetry"
        Me.CheckBoxProgramRetry.Size = New System.Drawing.Size(108, 16)
        Me.CheckBoxProgramRetry.TabIndex = 5
        Me.CheckBoxProgramRetry.Text = "校验错误后重写"
        Me.CheckBoxProgramRetry.UseVisualStyleBackColor = True
        '
        'ComboBoxProgramRetryCount
        '
        Me.ComboBoxProgramRetryCount.FormattingEnabled = True
        Me.ComboBoxProgramRetryCount.Items.AddRange(New Object() {"1次", "2次", "3次", "4次", "5次"})
        Me.ComboBoxProgramRetryCount.Location = New System.Drawing.Point(190, 2)
        Me.ComboBoxProgramRetryCount.MaxDropDownItems = 32
        Me.ComboBoxProgramRetryCount.MaxLength = 8
        Me.ComboBoxProgramRetryCount.Name = "ComboBoxProgramRetryCount"
        Me.ComboBoxProgramRetryCount.Size = New System.Drawing.Size(108, 20)
        Me.ComboBoxProgramRetryCount.TabIndex = 39
        Me.ComboBoxProgramRetryCount.Text = "1次"
        '
        'PanelOptionStopByNgCont
        '
        Me.PanelOptionStopByNgCont.Controls.Add(Me.ComboBoxStopByNgContMax)
        Me.PanelOptionStopByNgCont.Controls.Add(Me.CheckBoxStopByNgCont)
        Me.PanelOptionStopByNgCont.Location = New System.Drawing.Point(831, 380)
        Me.PanelOptionStopByNgCont.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelOptionStopByNgCont.Name = "PanelOptionStopByNgCont"
        Me.PanelOptionStopByNgCont.Size = New System.Drawing.Size(306, 26)
        Me.PanelOptionStopByNgCont.TabIndex = 14
        Me.PanelOptionStopByNgCont.Visible = False
        '
        'ComboBoxStopByNgContMax
        '
        Me.ComboBoxStopByNgContMax.DisplayMember = "连续NG抛料指定次数后终止量产"
        Me.ComboBoxStopByNgContMax.FormattingEnabled = True
        Me.ComboBoxStopByNgContMax.Items.AddRange(New Object() {"1次", "2次", "3次", "4次", "5次", "6次", "7次", "8次", "9次", "10次"})
        Me.ComboBoxStopByNgContMax.Location = New System.Drawing.Point(190, 2)
        Me.ComboBoxStopByNgContMax.MaxDropDownItems = 32
        Me.ComboBoxStopByNgContMax.MaxLength = 8
        Me.ComboBoxStopByNgContMax.Name = "ComboBoxStopByNgContMax"
        Me.ComboBoxStopByNgContMax.Size = New System.Drawing.Size(108, 20)
        Me.ComboBoxStopByNgContMax.TabIndex = 125
        Me.ComboBoxStopByNgContMax.Text = "1次"
        Me.ComboBoxStopByNgContMax.ValueMember = "连续NG抛料指定次数后终止量产"
        Me.ComboBoxStopByNgContMax.Visible = False
        '
        'CheckBoxStopByNgCont
        '
        Me.CheckBoxStopByNgCont.AutoSize = True
        Me.CheckBoxStopByNgCont.Checked = True
        Me.CheckBoxStopByNgCont.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxStopByNgCont.Location = New System.Drawing.Point(8, 4)
        Me.CheckBoxStopByNgCont.Name = "CheckBoxStopByNgCont"
        Me.CheckBoxStopByNgCont.Size = New System.Drawing.Size(132, 16)
        Me.CheckBoxStopByNgCont.TabIndex = 126
        Me.CheckBoxStopByNgCont.Text = "连续NG抛料终止量产"
        Me.ToolTip1.SetToolTip(Me.CheckBoxStopByNgCont, "连续NG抛料指定次数后终止量产")
        Me.CheckBoxStopByNgCont.UseVisualStyleBackColor = True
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
        Me.ButtonCancel.Location = New System.Drawing.Point(588, 622)
        Me.ButtonCancel.Margin = New System.Windows.Forms.Padding(2)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(108, 28)
        Me.ButtonCancel.TabIndex = 2
        Me.ButtonCancel.Text = "退出(&X)"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'ButtonDefault
        '
        Me.ButtonDefault.Location = New System.Drawing.Point(472, 622)
        Me.ButtonDefault.Margin = New System.Windows.Forms.Padding(2)
        Me.ButtonDefault.Name = "ButtonDefault"
        Me.ButtonDefault.Size = New System.Drawing.Size(108, 28)
        Me.ButtonDefault.TabIndex = 1
        Me.ButtonDefault.Text = "默认(&D)"
        Me.ButtonDefault.UseVisualStyleBackColor = True
        '
        'ButtonOk
        '
        Me.ButtonOk.Location = New System.Drawing.Point(356, 622)
        Me.ButtonOk.Margin = New System.Windows.Forms.Padding(2)
        Me.ButtonOk.Name = "ButtonOk"
        Me.ButtonOk.Size = New System.Drawing.Size(108, 28)
        Me.ButtonOk.TabIndex = 0
        Me.ButtonOk.Text = "确定(&O)"
        Me.ButtonOk.UseVisualStyleBackColor = True
        '
        'ErrorProvider1
        '
        Me.ErrorProvider1.ContainerControl = Me
        '
        'PanelAutoMode
        '
        Me.PanelAutoMode.Controls.Add(Me.rbtFlowNewProgram)
        Me.PanelAutoMode.Controls.Add(Me.rbtFlowQcVerify)
        Me.PanelAutoMode.Controls.Add(Me.rbtFlowReProgram)
        Me.PanelAutoMode.Enabled = False
        Me.PanelAutoMode.Location = New System.Drawing.Point(30, 622)
        Me.PanelAutoMode.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelAutoMode.Name = "PanelAutoMode"
        Me.PanelAutoMode.Size = New System.Drawing.Size(302, 28)
        Me.PanelAutoMode.TabIndex = 17
        '
        'rbtFlowNewProgram
        '
        Me.rbtFlowNewProgram.AutoSize = True
        Me.rbtFlowNewProgram.Checked = True
        Me.rbtFlowNewProgram.Location = New System.Drawing.Point(4, 6)
        Me.rbtFlowNewProgram.Name = "rbtFlowNewProgram"
        Me.rbtFlowNewProgram.Size = New System.Drawing.Size(71, 16)
        Me.rbtFlowNewProgram.TabIndex = 13
        Me.rbtFlowNewProgram.TabStop = True
        Me.rbtFlowNewProgram.Text = "烧录设置"
        Me.rbtFlowNewProgram.UseVisualStyleBackColor = True
        '
        'rbtFlowQcVerify
        '
        Me.rbtFlowQcVerify.AutoSize = True
        Me.rbtFlowQcVerify.Location = New System.Drawing.Point(186, 6)
        Me.rbtFlowQcVerify.Name = "rbtFlowQcVerify"
        Me.rbtFlowQcVerify.Size = New System.Drawing.Size(71, 16)
        Me.rbtFlowQcVerify.TabIndex = 13
        Me.rbtFlowQcVerify.Text = "校验设置"
        Me.rbtFlowQcVerify.UseVisualStyleBackColor = True
        '
        'rbtFlowReProgram
        '
        Me.rbtFlowReProgram.AutoSize = True
        Me.rbtFlowReProgram.Location = New System.Drawing.Point(94, 6)
        Me.rbtFlowReProgram.Name = "rbtFlowReProgram"
        Me.rbtFlowReProgram.Size = New System.Drawing.Size(71, 16)
        Me.rbtFlowReProgram.TabIndex = 13
        Me.rbtFlowReProgram.Text = "重烧设置"
        Me.rbtFlowReProgram.UseVisualStyleBackColor = True
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.RadioButtonBlankErase)
        Me.Panel2.Controls.Add(Me.ComboBoxBlankBlocks)
        Me.Panel2.Location = New System.Drawing.Point(831, 222)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(306, 26)
        Me.Panel2.TabIndex = 14
        '
        'FormSetting
        '
        Me.AcceptButton = Me.ButtonOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(704, 659)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.PanelAutoMode)
        Me.Controls.Add(Me.PanelProgramRetry)
        Me.Controls.Add(Me.PanelOptionBlankWrite)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.PanelOptionStopByNgCont)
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
        Me.Text = "Setting size=720, 698"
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
        Me.FlowLayoutPanel3.ResumeLayout(False)
        Me.PanelBBM.ResumeLayout(False)
        Me.PanelBBM.PerformLayout()
        Me.PanelBlocks.ResumeLayout(False)
        Me.PanelBlocks.PerformLayout()
        Me.PanelBadBlockMax.ResumeLayout(False)
        Me.PanelBadBlockMax.PerformLayout()
        Me.PanelSwBit.ResumeLayout(False)
        Me.PanelSwBit.PerformLayout()
        Me.PanelIntEcc.ResumeLayout(False)
        Me.PanelIntEcc.PerformLayout()
        Me.GroupBoxOtp.ResumeLayout(False)
        Me.FlowLayoutPanel4.ResumeLayout(False)
        Me.PanelSetOtp.ResumeLayout(False)
        Me.PanelSetOtp.PerformLayout()
        Me.PanelLockOtp.ResumeLayout(False)
        Me.PanelLockOtp.PerformLayout()
        Me.GroupBoxOption.ResumeLayout(False)
        Me.FlowLayoutPanel2.ResumeLayout(False)
        Me.PanelOptionStopByCId.ResumeLayout(False)
        Me.PanelOptionStopByCId.PerformLayout()
        Me.PanelAccessOtp.ResumeLayout(False)
        Me.PanelAccessOtp.PerformLayout()
        Me.PanelAccessMemory.ResumeLayout(False)
        Me.PanelAccessMemory.PerformLayout()
        Me.PanelOptionStop.ResumeLayout(False)
        Me.PanelOptionStop.PerformLayout()
        Me.TabPageAbout.ResumeLayout(False)
        Me.GroupBoxAbout.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.PanelOptionBlankWrite.ResumeLayout(False)
        Me.PanelOptionBlankWrite.PerformLayout()
        Me.PanelProgramRetry.ResumeLayout(False)
        Me.PanelProgramRetry.PerformLayout()
        Me.PanelOptionStopByNgCont.ResumeLayout(False)
        Me.PanelOptionStopByNgCont.PerformLayout()
        CType(Me.ErrorProvider1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelAutoMode.ResumeLayout(False)
        Me.PanelAutoMode.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
