' Handles the algorithm part of the settings form. It builds a readable summary of the programming
' flow and parameters, fills the About tab, and guards the option controls with confirmation
' prompts. Most handlers share the mBusy flag: each returns at once while it is True and holds it
' True during its own changes, so controls changed inside a handler or a preset button do not
' prompt again. The mode string mShowType is matched by substring; it picks the Read-only
' restrictions and where the summary is sent. Under Option Compare Text, every InStr and = string
' test here ignores case.
Option Compare Text
Option Explicit On

Imports ModuleApp
Imports ModuleCommon
Imports UP2013Module.ModuleDLL
Imports ModuleOption

Partial Public Class FormSetting
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Device description. Its Manu text, first
    ''' SizeNand/SizeNandPage/SizeNandBlockSum/SizeNandSpare entries and BlockFormat drive the Check
    ''' ID, internal ECC and swap-bit checks.
    ''' </summary>
    Private mDev As gDeviceStructure
    ''' <summary>
    ''' Option block. Only its MbVer field is read here, to choose the Check ID confirmation rules.
    ''' </summary>
    Private mOpt As gOptionStructure
    ''' <summary>
    ''' Report record. Info, Oper, Log and Color are filled in before each Report call, so fields
    ''' set by an earlier call stay unless overwritten.
    ''' </summary>
    Private mRep As gReportStructure
    ''' <summary>
    ''' Mode text searched with InStr for "Setting", "Auto", "Mass", "CheckId" and "Read". Several
    ''' modes can match at once.
    ''' </summary>
    Private mShowType As String
    ''' <summary>
    ''' Re-entrancy guard. Setting a control's Checked or SelectedIndex inside a handler raises that
    ''' control's event again, and the guarded handlers return at once while this is True, so a
    ''' revert never prompts a second time. It starts True, so they also stay quiet while
    ''' InitializeComponent sets the controls; FormSetting_Load clears it.
    ''' </summary>
    Private mBusy As Boolean = True
    ''' <summary>
    ''' Saved settings that ReportSetting prints for the flow, block ranges, bad-block marks and
    ''' swap-bit values.
    ''' </summary>
    Private mAppIni As AppIniStructure

    Friend WithEvents CheckBoxProgram As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxVerify As System.Windows.Forms.CheckBox
    Friend WithEvents PanelOptionBlankWrite As System.Windows.Forms.Panel
    Friend WithEvents CheckBoxEraseBlank As System.Windows.Forms.CheckBox
    Friend WithEvents ComboBoxSkipBadBlockMode As System.Windows.Forms.ComboBox
    Friend WithEvents LabelSkipBadBlockMode As System.Windows.Forms.Label
    Friend WithEvents CheckBoxBadBlockMaxByPart As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxSwBitByPart As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxIntEccEnable As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxStopBySwapBits As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxStopByGoodBlocks As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxStopByBadBlockCount As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxEraseLast As Windows.Forms.CheckBox
    Friend WithEvents CheckBoxWriteBlankBlock As Windows.Forms.CheckBox
    Friend WithEvents ButtonQcVerifySetting As Windows.Forms.Button
    Friend WithEvents ButtonNewProgramSetting As Windows.Forms.Button
    Friend WithEvents CheckBoxCheckBadBlockByOne As Windows.Forms.CheckBox
    Friend WithEvents CheckBoxEraseCheckBadBlockByOne As Windows.Forms.CheckBox

    ''' <summary>
    ''' Concatenates one line per setting, each ending in vbCrLf, and indents sub-options deeper
    ''' under their parent. It then drops the final line break and sends the text to one of three
    ''' destinations, chosen by mShowType.
    ''' </summary>
    Sub ReportSetting()
        Dim isCheckSelf As Boolean = True
        Dim tFlow As String = ""

        ' For other modes tFlow stays empty, so the flow header line ends with nothing after the
        ' colon.
        If InStr(mShowType, "Setting") > 0 Or InStr(mShowType, "Auto") > 0 Or InStr(mShowType, "Mass") > 0 Then
            tFlow = GetAppFlow(mAppIni)
        End If

        ' When IsOemUserName is true, the bare flow text is reported first as a separate "Flow"
        ' entry, before the full summary.
        If IsOemUserName(gUserName.ElraVex) Then
            mRep.Info = tFlow
            mRep.Oper = "Flow"
            Report()
        End If

        Dim tmpStr = gcAppName & " (V3.2.11.10) 算法量产烧录流程与设置参数如下：" & vbCrLf
        tmpStr &= GroupBoxFlow.Text & "：" & tFlow & vbCrLf
        tmpStr &= "    " & LabelProNo.Text & " = " & ComboBoxProNo.Text & vbCrLf
        ' An AdNo of zero is printed as the word for "all" rather than as a number.
        If mAppIni.AdNo = 0 Then
            tmpStr &= "    " & LabelAdNo.Text & " = 全部" & vbCrLf
        Else
            tmpStr &= "    " & LabelAdNo.Text & "  = " & mAppIni.AdNo.ToString() & vbCrLf
        End If

        tmpStr &= "    " & CheckBoxCheckId.Text & " = " & mAppIni.CheckId & vbCrLf
        tmpStr &= "    " & CheckBoxCheckBadBlock.Text & " = " & mAppIni.CheckBadBlock & ", " & CheckBoxCheckBadBlockByOne.Text & " = " & mAppIni.CheckBadBlockByOne & vbCrLf

        tmpStr &= "    " & CheckBoxBlank.Text & " = " & mAppIni.Blank & vbCrLf
        ' The two radio buttons are printed as complementary True/False values derived from the
        ' single BlankErase flag, not read from the radio controls.
        If mAppIni.BlankErase Then
            tmpStr &= "        " & RadioButtonBlankStop.Text & " = False" & vbCrLf
            tmpStr &= "        " & RadioButtonBlankErase.Text & " = True" & vbCrLf
        Else
            tmpStr &= "        " & RadioButtonBlankStop.Text & " = True" & vbCrLf
            tmpStr &= "        " & RadioButtonBlankErase.Text & " = False" & vbCrLf
        End If
        tmpStr &= "    " & CheckBoxErase.Text & " = " & mAppIni.EraseAll & vbCrLf
        tmpStr &= "        " & CheckBoxEraseCheckBadBlock.Text & " = " & mAppIni.EraseCheckBadBlock & ", " & CheckBoxEraseCheckBadBlockByOne.Text & " = " & mAppIni.EraseCheckBadBlockByOne & vbCrLf
        tmpStr &= "        " & CheckBoxEraseBlank.Text & " = " & mAppIni.EraseBlank & vbCrLf

        tmpStr &= "    " & CheckBoxProgram.Text & " = " & mAppIni.Program & vbCrLf
        tmpStr &= "        " & CheckBoxProgramVerify.Text & " = " & mAppIni.ProgramVerify & vbCrLf
        tmpStr &= "    " & CheckBoxVerify.Text & " = " & mAppIni.Verify & vbCrLf
        ' InStr already ignores case here, so an app name with "EraseLast" in any casing adds the
        ' Erase Last line.
        If InStr(LCase(gcAppName), "eraselast") > 0 Then
            tmpStr &= "    " & CheckBoxEraseLast.Text & " = " & mAppIni.EraseLast & vbCrLf
        End If

        ' Unlike the flow section, these option values are read from the check boxes' current
        ' state, not from mAppIni.
        tmpStr &= GroupBoxOptions.Text & "：" & vbCrLf
        tmpStr &= "    " & CheckBoxStopByGoodBlocks.Text & " = " & CheckBoxStopByGoodBlocks.Checked & vbCrLf
        tmpStr &= "    " & CheckBoxStopByBadBlockCount.Text & " = " & CheckBoxStopByBadBlockCount.Checked & vbCrLf
        tmpStr &= "    " & CheckBoxStopBySwapBits.Text & " = " & CheckBoxStopBySwapBits.Checked & vbCrLf
        tmpStr &= "    " & CheckBoxAccessUserBlocks.Text & " = " & CheckBoxAccessUserBlocks.Checked & vbCrLf
        ' The blank-block write option is listed only while its panel is visible.
        If PanelOptionBlankWrite.Visible Then
            tmpStr &= "    " & CheckBoxWriteBlankBlock.Text & " = " & CheckBoxWriteBlankBlock.Checked & vbCrLf
        End If

        tmpStr &= GroupBoxSetting.Text & "：" & vbCrLf
        tmpStr &= "    " & LabelSkipBadBlockMode.Text & " = " & ComboBoxSkipBadBlockMode.Text & vbCrLf
        tmpStr &= "    " & LabelUserBlock.Text & " = " & mAppIni.UserBlockStart.ToString() & " - " & mAppIni.UserBlockEnd.ToString() & vbCrLf
        ' Only the first good-block range, index 0, is printed.
        tmpStr &= "    " & LabelGoodBlocks.Text & " = " & mAppIni.GoodBlockStart(0).ToString() & " - " & mAppIni.GoodBlockEnd(0).ToString() & vbCrLf

        ' A mark address of -1 means no fixed value, so the combo box's text is printed instead.
        If mAppIni.BadBlockMarkAddr = -1 Then
            tmpStr &= "    " & LabelBadBlockMarkAddr.Text & " = " & ComboBadBlockMarkAddr.Text & vbCrLf
        Else
            tmpStr &= "    " & LabelBadBlockMarkAddr.Text & " = " & mAppIni.BadBlockMarkAddr.ToString() & vbCrLf
        End If
        If mAppIni.BadBlockMarkValue = -1 Then
            tmpStr &= "    " & LabelBadBlockMarkValue.Text & " = " & ComboBadBlockMarkValue.Text & vbCrLf
        Else
            ' CByte needs a value from 0 to 255, otherwise it raises an overflow. For example, 255
            ' is formatted by Hex00 as a two-digit hex byte.
            tmpStr &= "    " & LabelBadBlockMarkValue.Text & " = " & Hex00(CByte(mAppIni.BadBlockMarkValue)) & vbCrLf
        End If
        tmpStr &= "    " & LabelBadBlockMaxCound.Text & " = " & mAppIni.BadBlockMaxCound.ToString() & vbCrLf
        ' The per-partition sub-options appear only when their check box is both visible and
        ' enabled.
        If CheckBoxBadBlockMaxByPart.Visible And CheckBoxBadBlockMaxByPart.Enabled Then
            tmpStr &= "        " & CheckBoxBadBlockMaxByPart.Text & " = " & mAppIni.BadBlockMaxByPart.ToString() & vbCrLf
        End If
        tmpStr &= "    " & LabelSw.Text & " = " & mAppIni.SwBit.ToString() & " / " & mAppIni.SwByte.ToString() & vbCrLf
        If CheckBoxSwBitByPart.Visible And CheckBoxSwBitByPart.Enabled Then
            tmpStr &= "        " & CheckBoxSwBitByPart.Text & " = " & mAppIni.SwBitByPart.ToString() & vbCrLf
        End If
        ' App names containing "Partition_Ecc0bitP1" get an extra note: the first partition is
        ' verified with zero bit tolerance and the other partitions use the set value.
        If InStr(gcAppName, "Partition_Ecc0bitP1") > 0 Then
            tmpStr &= "        *比特容错率特别算法设置：首个分区按0bit容错率校验，其它分区按设置值。" & vbCrLf
        End If
        tmpStr &= "    " & CheckBoxIntEccEnable.Text & " = " & mAppIni.IntEccEnable.ToString() & vbCrLf

        tmpStr &= gcAppName & " (V3.2.11.10) " & TabPageAuto.Text & Lang("等参数如上，请慎重核对确认。", "Please check carefully to confirm that the parameters are as above.") & vbCrLf
        ' Removes the two characters of the last vbCrLf, so the text does not end with an empty
        ' line.
        tmpStr = Strings.Left(tmpStr, tmpStr.Length - 2)
        ' "Mass" is tested before "CheckId", so a mode containing both follows the Mass branch.
        ' Mass saves the log and reports in green, CheckId only saves the log with different
        ' flags, and every other mode only reports.
        If InStr(mShowType, "Mass") > 0 Then
            ReportSaveLog(tmpStr, False, True)
            mRep.Info = tmpStr
            mRep.Log = tmpStr
            mRep.Color = gColor.LimeGreen
            Report()
        ElseIf InStr(mShowType, "CheckId") > 0 Then
            ReportSaveLog(tmpStr, True, False)
        Else
            mRep.Info = tmpStr
            mRep.Color = gColor.LimeGreen
            Report()
        End If
    End Sub
    ''' <summary>
    ''' Builds the About text by appending numbered lines through the function's return variable.
    ''' The EraseLast line is added only when the app name contains that word, and the last line has
    ''' no trailing line break.
    ''' </summary>
    Private Function GetAppAbout() As String
        GetAppAbout = gcAppName & " (V3.2.11.10): " & vbCrLf
        If InStr(gcAppName, "EraseLast") > 0 Then
            GetAppAbout += "  20190820: 支持可选烧录选项功能[空块写操作]。" & vbCrLf
        End If

        GetAppAbout += "  20190615: Initial release。" & vbCrLf

        GetAppAbout += "  1）本算法为免费算法, 用户须在使用合法资料前提下烧录芯片。" & vbCrLf
        GetAppAbout += "  2）本算法为NAND Flash通用算法, 适用简单跳过坏块管理的方案; 支持同步烧录最多4颗芯片。" & vbCrLf
        GetAppAbout += "  3）支持打开二进制格式文件、打开本软件保存的镜像文件等不同数据来源。" & vbCrLf
        GetAppAbout += "  4）无论什么方式打开待烧录文件, 务必检查文件名、校验码等确保数据正确导入, 务必核对算法设置值正确无误后再烧录操作。" & vbCrLf
        GetAppAbout += "  5）新增或更新算法, 务必测试烧录, 如有问题请即反馈, 根据反馈与需求再行优化与升级。" & vbCrLf
        GetAppAbout += "  6）每次批量生产烧录, 务必先行试产与验证(100PCS料件), 制定完善的编程器、自动化与生产环节的安全标准生产流程, 确保烧录成功。" & vbCrLf
        GetAppAbout += "  7）软件厂商对没有经过试产就批量生产所产生的损失与风险不承担责任。" & vbCrLf
        GetAppAbout += "  8）本算法及其拷贝均为本公司的产品, 其知识产权归本公司所有。" & vbCrLf
        GetAppAbout += "  9）您明确了解并且同意:您因为使用本算法所造成之任何损失和风险将由您独自承担, 在相关法律所允许最大范围内, 生产厂商及其经销商不承担任何瑕疵担保责任, 不论其为明示或默示者, 其中包括但不限于适合某特定用途以及不侵害他人权益之默示担保责任。" & vbCrLf
        GetAppAbout += "  10）生产厂商不能保证本算法的功能完全符合您的需要, 亦不能保证其没有错误或缺陷, 或者这种错误和缺陷能被及时纠正。生产厂商不保证本算法在任何情况下在任何计算机上均有效。" & vbCrLf
        GetAppAbout += "  11）本算法的软件升级是义务而非责任, 因软件升级或者延迟升级所造成的直接或间接损失, 生产厂商不承担任何责任。" & vbCrLf
        GetAppAbout += "  12）在相关法律所允许之最大范围内, 生产厂商或其经销商对于您因使用或不能使用本算法而遭受之特别、衍生性、直接或间接损害（包括但不限于营业利益之损失、营业中断、业务信息、文档、数据丢失或其他有限或无形损失）不负责任何损害赔偿责任。此项规定不因您事先告知生产厂商或其经销商该损害发生之可能性而有所不同。" & vbCrLf
        GetAppAbout += "  13）更多信息请参看《THE END USER'S PERMISSION AGREEMENT》。"
    End Function
    ''' <summary>
    ''' Sets the About tab captions through Lang, which takes a Chinese and an English string, and
    ''' loads the text from GetAppAbout. It has no failure path and returns True.
    ''' </summary>
    Private Function DisplayAppControl() As Boolean
        Me.TabPageAbout.Text = Lang("关于", "About")
        Me.LabelAbout.Text = Lang("下文为算法信息、软件版权和责任声明, 使用本算法前请务必清楚阅读, 点击【确定】按钮即表示你已同意, 并可继续查看或设置算法选项。", "Please be sure to read this algorithm's information, the copyright and declaration of responsibility. If you Click ""Ok"" to indicate that you have agreed.")
        Me.GroupBoxAbout.Text = Lang("算法信息、软件版权和责任声明", "Information, Copyright and declaration of responsibility ")
        Me.txtAbout.Text = GetAppAbout()
        Return True
    End Function

    ''' <summary>
    ''' Has no Handles clause, so it runs only if wired up elsewhere. When it runs, it puts the
    ''' check mark straight back whenever it is cleared.
    ''' </summary>
    Private Sub CheckBoxCheckId_CheckedChanged(sender As Object, e As EventArgs)
        If Not CheckBoxCheckId.Checked Then
            CheckBoxCheckId.Checked = True
        End If
    End Sub
    Private Sub ComboBoxCheckAdNo_KeyPress(sender As Object, e As Windows.Forms.KeyPressEventArgs) Handles ComboBoxAdNo.KeyPress
        e.KeyChar = ""
    End Sub
    Private Sub ComboBoxAdNo_KeyPress(sender As Object, e As Windows.Forms.KeyPressEventArgs) Handles ComboBoxAdNo.KeyPress
        e.KeyChar = ""
    End Sub
    Private Sub ComboBoxBlankBlocks_KeyPress(sender As Object, e As Windows.Forms.KeyPressEventArgs) Handles ComboBoxBlankBlocks.KeyPress
        e.KeyChar = ""
    End Sub
    ''' <summary>
    ''' Asks for confirmation in both directions. Checking explains the blank-check action chosen by
    ''' the radio buttons, and unchecking warns that the same device may be programmed twice.
    ''' Declining restores the previous state, and the dependent controls are then enabled to match
    ''' the final state.
    ''' </summary>
    Private Sub CheckBoxBlank_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxBlank.CheckedChanged
        If mBusy Then Exit Sub
        mBusy = True

        Dim tStr As String
        If CheckBoxBlank.Checked Then
            tStr = "勾选了【" & CheckBoxBlank.Text & "】，后续的自动机量产烧录操作将先查空芯片，如果芯片【"
            If RadioButtonBlankStop.Checked Then
                tStr &= RadioButtonBlankStop.Text
            Else
                tStr &= RadioButtonBlankErase.Text
            End If
            tStr &= "】。请慎重选择与核对确认。"
            Beep()
            If Not Msg(tStr, "【确定】勾选该项值吗？") Then
                ' mBusy is still True, so the CheckedChanged raised by this revert returns at once
                ' instead of prompting again.
                CheckBoxBlank.Checked = False
            End If
        Else
            tStr = "不勾选【" & CheckBoxBlank.Text & "】，后续的自动机量产烧录操作将可能重复烧录同一个器件!这个查空操作是自动机量产烧录新料(空片)的必选项，用于防呆叠料!请慎重选择与核对确认。"
            Beep()
            If Not Msg(tStr, "【确定】不勾选该项值吗？") Then
                CheckBoxBlank.Checked = True
            Else
                CheckBoxBlank.Checked = False
            End If
        End If

        ' Runs after any revert, so the count box and both radio buttons follow the value the user
        ' finally kept.
        ComboBoxBlankBlocks.Enabled = CheckBoxBlank.Checked
        RadioButtonBlankStop.Enabled = CheckBoxBlank.Checked
        RadioButtonBlankErase.Enabled = CheckBoxBlank.Checked
        mBusy = False
    End Sub
    ''' <summary>
    ''' Has no mBusy guard. Checking Erase also checks the bad-block check under it, whose own
    ''' handler then updates the one-by-one box unless mBusy is set. Unchecking only disables the
    ''' sub-options and keeps their check state.
    ''' </summary>
    Private Sub CheckBoxErase_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxErase.CheckedChanged
        If CheckBoxErase.Checked Then
            CheckBoxEraseCheckBadBlock.Checked = True
            CheckBoxEraseCheckBadBlock.Enabled = True
            CheckBoxEraseBlank.Enabled = True
        Else
            CheckBoxEraseCheckBadBlock.Enabled = False
            CheckBoxEraseBlank.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Has no mBusy guard. In Read mode index 0 is not allowed and is moved to 1; the event raised
    ''' by that change sees index 1 and does nothing.
    ''' </summary>
    Private Sub ComboBoxAdNo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxAdNo.SelectedIndexChanged
        If InStr(mShowType, "Read") > 0 Then
            If ComboBoxAdNo.SelectedIndex = 0 Then
                ComboBoxAdNo.SelectedIndex = 1
            End If
        End If
    End Sub
    ''' <summary>
    ''' Index 2 switches off verify during programming, and in Read mode also switches off the
    ''' bad-block check; any other index switches them back on. mBusy is held, so these changes do
    ''' not bring up the bad-block warning or update the one-by-one box.
    ''' </summary>
    Private Sub ComboBoxSkipBadBlockMode_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxSkipBadBlockMode.SelectedIndexChanged
        If mBusy Then Exit Sub
        mBusy = True

        If InStr(mShowType, "Read") > 0 Then '识别读操作
            If Me.ComboBoxSkipBadBlockMode.SelectedIndex = 2 Then
                CheckBoxCheckBadBlock.Checked = False
                CheckBoxProgramVerify.Checked = False
            Else
                CheckBoxCheckBadBlock.Checked = True

                CheckBoxProgramVerify.Checked = True '随烧录的校验操作
            End If
        Else
            If Me.ComboBoxSkipBadBlockMode.SelectedIndex = 2 Then '不启用坏块管理功能
                CheckBoxProgramVerify.Checked = False
            Else
                CheckBoxProgramVerify.Checked = True '随烧录的校验操作
            End If
        End If

        mBusy = False
    End Sub
    Private Sub ComboBoxIntEccMode_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxIntEccMode.SelectedIndexChanged
    End Sub

    Private Sub GroupBoxFlow_Enter(sender As Object, e As EventArgs) Handles GroupBoxFlow.Enter

    End Sub

    Private Sub ComboBoxProNo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxProNo.SelectedIndexChanged
    End Sub
    ''' <summary>
    ''' After confirmation, applies the preset for new (blank) chips: ID and bad-block checks on,
    ''' blank check stopping on non-blank, erase off, program and verify on, then shows the Auto
    ''' tab. Declining changes nothing.
    ''' </summary>
    Private Sub ButtonNewProgramSetting_Click(sender As Object, e As EventArgs) Handles ButtonNewProgramSetting.Click
        If mBusy Then Exit Sub
        mBusy = True

        Dim tStr As String = "选择【" & ButtonNewProgramSetting.Text & "】，后续的烧录将按照全新芯片烧录设置进行：选择了〖查空>非空后停止〗操作。" & vbCrLf
        tStr &= "    注意：如果需要烧录已有数据芯片(旧料)，请选择【" & ButtonReProgramSetting.Text & "】！"
        Beep()
        If Msg(tStr, "是否【确定】继续选择？") Then
            ReportAlarm(tStr)

            CheckBoxCheckId.Checked = True
            CheckBoxCheckBadBlock.Checked = True
            CheckBoxBlank.Checked = True
            RadioButtonBlankStop.Checked = True
            ' The Blank handler is held off by mBusy, so its enabling work is repeated here.
            ComboBoxBlankBlocks.Enabled = CheckBoxBlank.Checked
            RadioButtonBlankStop.Enabled = CheckBoxBlank.Checked
            RadioButtonBlankErase.Enabled = CheckBoxBlank.Checked
            CheckBoxErase.Checked = False

            CheckBoxProgram.Checked = True
            If CheckBoxVerify.Checked = False Then CheckBoxVerify.Checked = True

            TabControlAlgo.SelectTab(TabPageAuto)
        End If
        mBusy = False
    End Sub
    ''' <summary>
    ''' After confirmation, applies the preset for verifying already programmed chips: blank check,
    ''' erase and program off, and ID check, bad-block check and verify on. mBusy keeps each
    ''' control's own prompts from firing.
    ''' </summary>
    Private Sub ButtonQcVerifySetting_Click(sender As Object, e As EventArgs) Handles ButtonQcVerifySetting.Click
        If mBusy Then Exit Sub
        mBusy = True

        Dim tStr As String = "选择【" & ButtonQcVerifySetting.Text & "】，后续烧录将按照已烧录芯片的校验设置进行：选择了〖整片校验〗操作。"
        Beep()
        If Msg(tStr, "是否【确定】继续选择？") Then
            ReportAlarm(tStr)

            CheckBoxCheckId.Checked = True
            CheckBoxCheckBadBlock.Checked = True
            CheckBoxBlank.Checked = False
            ComboBoxBlankBlocks.Enabled = CheckBoxBlank.Checked
            RadioButtonBlankStop.Enabled = CheckBoxBlank.Checked
            RadioButtonBlankErase.Enabled = CheckBoxBlank.Checked
            CheckBoxErase.Checked = False

            CheckBoxProgram.Checked = False
            CheckBoxVerify.Checked = True

            TabControlAlgo.SelectTab(TabPageAuto)
        End If
        mBusy = False
    End Sub

    ''' <summary>
    ''' Enables the one-by-one option only while the erase bad-block check is checked.
    ''' </summary>
    Private Sub CheckBoxEraseCheckBadBlock_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxEraseCheckBadBlock.CheckedChanged
        If mBusy Then Exit Sub
        mBusy = True

        CheckBoxEraseCheckBadBlockByOne.Enabled = CheckBoxEraseCheckBadBlock.Checked
        mBusy = False
    End Sub

    ''' <summary>
    ''' Warns only when the box is cleared while Erase or Program is checked, because those steps
    ''' could erase the chip's bad-block marks. Declining re-checks it, and the one-by-one box then
    ''' follows the final state.
    ''' </summary>
    Private Sub CheckBoxCheckBadBlock_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxCheckBadBlock.CheckedChanged
        If mBusy Then Exit Sub
        mBusy = True

        If CheckBoxCheckBadBlock.Checked = False And (CheckBoxErase.Checked Or CheckBoxProgram.Checked) Then
            Dim tStr As String = "不勾选【" & CheckBoxCheckBadBlock.Text & "】，后续的擦除/编程操作将可能把芯片的坏块标志擦掉，请慎重选择与确认。"
            Beep()
            If Not Msg(tStr, "【确定】不勾选该项吗？") Then
                CheckBoxCheckBadBlock.Checked = True
            End If
        End If

        CheckBoxCheckBadBlockByOne.Enabled = CheckBoxCheckBadBlock.Checked
        mBusy = False
    End Sub
    ''' <summary>
    ''' Three cases. MbVer "E" asks to confirm clearing and only informs on checking. For a
    ''' manufacturer text containing "NAND", only clearing is confirmed. For any other device, the
    ''' message is shown and the box is forced back on, so it cannot be cleared there.
    ''' </summary>
    Private Sub CheckBoxCheckId_CheckedChanged_1(sender As Object, e As EventArgs) Handles CheckBoxCheckId.CheckedChanged
        If mBusy Then Exit Sub
        mBusy = True

        Dim tStr As String
        If mOpt.MbVer = "E" Then  '专用版
            If Not CheckBoxCheckId.Checked Then
                tStr = "不勾选【" & CheckBoxCheckId.Text & "】，不识别该选型芯片！这个操作用于料件防呆，请慎重选择与确认。"
                If Not Msg(tStr, "【确定】不勾选该项值吗？") Then
                    CheckBoxCheckId.Checked = True
                End If
            Else
                tStr = "勾选了【" & CheckBoxCheckId.Text & "】，将识别该选型芯片。这个操作用于料件防呆，【确定】后勾选该项值。"
                MsgOk(tStr, "")
            End If
        Else
            If InStr(UCase(mDev.Manu), "NAND") > 0 Then
                If Not CheckBoxCheckId.Checked Then
                    tStr = "不勾选【" & CheckBoxCheckId.Text & "】，不识别该选型芯片！请慎重选择与确认。"
                    If Not Msg(tStr, "【确定】不勾选该项值吗？") Then
                        CheckBoxCheckId.Checked = True
                    End If
                End If
            Else
                If CheckBoxCheckId.Checked Then
                    tStr = "勾选了【" & CheckBoxCheckId.Text & "】，将识别该选型芯片。"
                Else
                    tStr = "不勾选【" & CheckBoxCheckId.Text & "】，不识别该选型芯片！"
                End If
                tStr &= "这个操作是烧录必选项值，用于料件防呆。【确定】后继续勾选该项值。"
                MsgOk(tStr, "")
                CheckBoxCheckId.Checked = True
            End If
        End If

        mBusy = False
    End Sub
    ''' <summary>
    ''' Prompts in two cases: clearing internal ECC when the device's first spare size is zero, or
    ''' checking it when the spare size is above zero. Any other combination changes silently; a
    ''' declined prompt restores the previous state.
    ''' </summary>
    Private Sub CheckBoxIntEccEnable_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxIntEccEnable.CheckedChanged
        If mBusy Then Exit Sub
        mBusy = True

        Dim tStr As String
        If (Not CheckBoxIntEccEnable.Checked) And mDev.SizeNandSpare(0) = 0 Then
            tStr = "不勾选【" & CheckBoxIntEccEnable.Text & "】，后续的编程操作将不启用芯片内部ECC功能，请慎重选择与确认。"
            Beep()
            If Not Msg(tStr, "【确定】不勾选该项值吗？") Then
                CheckBoxIntEccEnable.Checked = True
            End If
        ElseIf CheckBoxIntEccEnable.Checked And mDev.SizeNandSpare(0) > 0 Then
            tStr = "勾选了【" & CheckBoxIntEccEnable.Text & "】，后续的编程操作将启用芯片内部ECC功能，校验操作将忽略 Internal ECC Code，这可能与所选器件/文件数据包含OOB有冲突，请慎重选择与确认。"
            Beep()
            If Not Msg(tStr, "【确定】勾选该项值吗？") Then
                CheckBoxIntEccEnable.Checked = False
            End If
        End If

        mBusy = False
    End Sub
    ''' <summary>
    ''' While Program is checked, Verify cannot be cleared. The warning's answer is ignored and the
    ''' box is always re-checked.
    ''' </summary>
    Private Sub CheckBoxVerify_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxVerify.CheckedChanged
        If mBusy Then Exit Sub
        mBusy = True

        If CheckBoxProgram.Checked And CheckBoxVerify.Checked = False Then
            Dim tStr As String = "烧录需要强制勾选【" & CheckBoxVerify.Text & "】。"
            Beep()
            Msg(tStr, "警告！")
            CheckBoxVerify.Checked = True
        End If

        mBusy = False
    End Sub

    ''' <summary>
    ''' Compares the selected byte count with the default from GetInitSwbit. If that call returns
    ''' False, nothing is checked. The combo text must be numeric for CInt to succeed. For example,
    ''' if the default is 512 and 1024 is chosen, a prompt appears, and declining sets the text back
    ''' to "512".
    ''' </summary>
    Private Sub ComboSwByte_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboSwByte.SelectedIndexChanged
        If mBusy Then Exit Sub
        mBusy = True

        Dim tdSwBit As Integer, tdSwByte As Integer, tdBlockSum As Integer
        If GetInitSwbit(mDev.SizeNand(0), mDev.SizeNandPage(0), mDev.SizeNandBlockSum(0), mDev.BlockFormat, tdSwBit, tdSwByte, tdBlockSum) Then
            If CInt(ComboSwByte.Text) <> tdSwByte Then
                Dim tStr As String = "选择【" & LabelSw.Text & " = " & ComboSwBit.Text & "/" & ComboSwByte.Text & "】，与芯片规格书默认值可能不匹配，请慎重选择与确认。"
                Beep()
                If Not Msg(tStr, "【确定】勾选该项值吗？") Then
                    ComboSwByte.Text = tdSwByte.ToString
                End If
            End If
        End If

        mBusy = False
    End Sub
    ''' <summary>
    ''' Same check as the byte handler, but for the bit count only. Each handler tests its own value
    ''' against the default, and a declined prompt restores the default bit count as text.
    ''' </summary>
    Private Sub ComboSwBit_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboSwBit.SelectedIndexChanged
        If mBusy Then Exit Sub
        mBusy = True

        Dim tdSwBit As Integer, tdSwByte As Integer, tdBlockSum As Integer
        If GetInitSwbit(mDev.SizeNand(0), mDev.SizeNandPage(0), mDev.SizeNandBlockSum(0), mDev.BlockFormat, tdSwBit, tdSwByte, tdBlockSum) Then
            If CInt(ComboSwBit.Text) <> tdSwBit Then
                Dim tStr As String = "选择【" & LabelSw.Text & " = " & ComboSwBit.Text & "/" & ComboSwByte.Text & "】，与芯片规格书默认值可能不匹配，请慎重选择与确认。"
                Beep()
                If Not Msg(tStr, "【确定】勾选该项值吗？") Then
                    ComboSwBit.Text = tdSwBit.ToString
                End If
            End If
        End If

        mBusy = False
    End Sub
    ''' <summary>
    ''' Delegate type for a handler that receives a single report string.
    ''' </summary>
    Public Delegate Sub ReportAppEventHandler(ByVal rep As String)
End Class
