<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormSetting
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer
    Friend WithEvents PanelCheckBadBlock As Panel
    Friend WithEvents PanelVerify As Panel
    Friend WithEvents PanelEraseLast As Panel
    Friend WithEvents PanelSkipBadBlockMode As Panel
    Friend WithEvents Panel1 As Panel
    Friend WithEvents PanelIntEcc As Panel
    Friend WithEvents ComboBoxIntEccMode As ComboBox
    Friend WithEvents PanelSwBit As Panel
    Friend WithEvents ButtonSwBitBySetting As Button
    Friend WithEvents Label5 As Label
    Friend WithEvents PanelBadBlockMax As Panel
    Friend WithEvents FlowLayoutPanel2 As FlowLayoutPanel
    Friend WithEvents PanelOptionStop As Panel

    Friend WithEvents TabControlAlgo As TabControl
    Friend WithEvents TabPageAuto As TabPage
    Friend WithEvents ButtonCancel As Button
    Friend WithEvents ButtonDefault As Button
    Friend WithEvents ButtonOk As Button
    Friend WithEvents TabPageAbout As TabPage
    Friend WithEvents GroupBoxSetting As GroupBox
    Friend WithEvents CheckBoxCheckBadBlock As CheckBox
    Friend WithEvents LabelAbout As Label
    Friend WithEvents GroupBoxAbout As GroupBox
    Friend WithEvents txtAbout As RichTextBox
    Friend WithEvents ComboSwByte As ComboBox
    Friend WithEvents LabelSw As Label
    Friend WithEvents ComboSwBit As ComboBox
    Friend WithEvents LabelBadBlockMarkAddr As Label
    Friend WithEvents LabelGoodBlocks As Label
    Friend WithEvents LabelUserBlock As Label
    Friend WithEvents LabelBadBlockMaxCound As Label
    Friend WithEvents ComboBadBlockMaxCound As ComboBox
    Friend WithEvents ComboBadBlockMarkValue As ComboBox
    Friend WithEvents ComboBadBlockMarkAddr As ComboBox
    Friend WithEvents Label2 As Label
    Friend WithEvents ComboGoodBlockEnd As ComboBox
    Friend WithEvents ComboGoodBlockStart As ComboBox
    Friend WithEvents ComboUserBlockEnd As ComboBox
    Friend WithEvents ComboUserBlockStart As ComboBox
    Friend WithEvents LabelSelectSector As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents LabelReadMode As Label
    Friend WithEvents ErrorProvider1 As ErrorProvider
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents LabelMass As Label
    Friend WithEvents GroupBoxOptions As GroupBox
    Friend WithEvents CheckBoxWriteBlankPage As CheckBox
    Friend WithEvents CheckBoxAccessUserBlocks As CheckBox
    Friend WithEvents LabelBadBlockMarkValue As Label
    Friend WithEvents ButtonReProgramSetting As Button
    Friend WithEvents GroupBoxFlow As GroupBox
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents PanelCheckId As Panel
    Friend WithEvents LabelProNo As Label
    Friend WithEvents CheckBoxCheckId As CheckBox
    Friend WithEvents ComboBoxProNo As ComboBox
    Friend WithEvents ComboBoxAdNo As ComboBox
    Friend WithEvents LabelAdNo As Label
    Friend WithEvents PanelBlank As Panel
    Friend WithEvents CheckBoxBlank As CheckBox
    Friend WithEvents ComboBoxBlankBlocks As ComboBox
    Friend WithEvents RadioButtonBlankStop As RadioButton
    Friend WithEvents RadioButtonBlankErase As RadioButton
    Friend WithEvents PanelErase As Panel
    Friend WithEvents CheckBoxEraseCheckBadBlock As CheckBox
    Friend WithEvents CheckBoxErase As CheckBox
    Friend WithEvents PanelProgram As Panel
    Friend WithEvents CheckBoxProgramVerify As CheckBox
End Class
