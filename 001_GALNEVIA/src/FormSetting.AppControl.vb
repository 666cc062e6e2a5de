' Builds a text summary of the current burn flow and setting parameters, and handles the option
' controls on the settings form so that risky changes must be confirmed or are forced back. Nearly
' every handler uses the shared mBusy flag as a re-entry guard: while one handler sets a checkbox
' or combo value in code, the change events that this raises return at once instead of running
' their own prompts. A Msg result of False always reverts the control to its state before the
' click, while MsgOk only informs before the code applies a fixed value. ReportSetting reads the
' saved values in mAppIni, mixed with live control text, and mShowType decides where the finished
' summary is sent.
Imports System
Imports System.IO.Ports
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Flash848Pro.ModuleDLL
Imports QUARERO.ModuleCommon
Imports QUARERO.ModuleOption
Imports GALNEVIA.ModuleApp
Imports GALNEVIA.ModuleFunCommon
Imports GALNEVIA.ModuleOptionFunc
Imports UP2013Module.ModuleDLL
Imports Edit848Pro.ModuleEdtDll

Partial Public Class FormSetting
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Composes a multi-line summary from the form's labels and values, trims the final line break,
    ''' and then routes it by mShowType: "Mass" both saves it to the log and reports it in green,
    ''' "Program", "Verify" or "Setting" only reports it in green, and any other show type only
    ''' saves it through ReportSaveLog. Groups appear in a fixed order: flow, option, setting and,
    ''' for one application, OTP.
    ''' </summary>
    Sub ReportSetting()
        Dim mIsReport As Boolean = True

        ' The flow text stays empty unless mShowType contains "Setting", "Auto" or "Mass", so the
        ' flow lines written later show only the group caption in the other modes.
        Dim TextFlowType As String = ""
        If InStr(mShowType, "Setting") > 0 Or InStr(mShowType, "Auto") > 0 Or InStr(mShowType, "Mass") > 0 Then
            TextFlowType = GetAppFlow(mAppIni)
        End If

        ' For an OEM user name, the flow text is also reported on its own with Oper "Flow" before
        ' the summary is built, and that report carries no color of its own.
        If IsOemUserName(gUserName.ElraVex) Then
            '非标软件专用，涉及客户信息！
            mRep.Info = TextFlowType
            mRep.Oper = "Flow"
            Report()
        End If
        ' The same version-tagged name begins and ends the summary, so both lines change together
        ' if it is edited.
        Dim v0324 As String = gcAppName & " (V3.2.08.24)"

        Dim InfoSetting As String = v0324 & " 算法量产烧录流程与设置参数如下：" & vbCrLf
        InfoSetting += GroupBoxFlow.Text & "：" & TextFlowType & vbCrLf

        InfoSetting += "    " & LabelProNo.Text & " = " & ComboBoxProNo.Text & vbCrLf
        ' An AdNo of 0 is shown as the "all" text instead of a number.
        If mAppIni.AdNo = 0 Then
            InfoSetting += "    " & LabelAdNo.Text & " = " & Lang("全部", "ALL") & vbCrLf
        Else
            InfoSetting += "    " & LabelAdNo.Text & "  = " & mAppIni.AdNo.ToString & vbCrLf
        End If
        InfoSetting += "    " & CheckBoxCheckId.Text & " = " & mAppIni.CheckId.ToString & vbCrLf
        InfoSetting += "        " & CheckBoxReadUid.Text & " = " & CheckBoxReadUid.Checked.ToString & vbCrLf
        InfoSetting += "    " & CheckBoxCheckBadBlock.Text & " = " & mAppIni.CheckBadBlock & ", " & CheckBoxCheckBadBlockByOne.Text & " = " & mAppIni.CheckBadBlockByOne & vbCrLf
        InfoSetting += "    " & CheckBoxBlank.Text & " = " & mAppIni.Blank & vbCrLf
        ' BlankStop and BlankErase are written as opposite values taken from the single BlankErase
        ' flag, not read from the radio buttons themselves.
        If mAppIni.BlankErase = True Then
            InfoSetting += "        " & RadioButtonBlankStop.Text & " = False" & vbCrLf
            InfoSetting += "        " & RadioButtonBlankErase.Text & " = True" & vbCrLf
        Else
            InfoSetting += "        " & RadioButtonBlankStop.Text & " = True" & vbCrLf
            InfoSetting += "        " & RadioButtonBlankErase.Text & " = False" & vbCrLf
        End If
        InfoSetting += "    " & CheckBoxEraseAll.Text & " = " & mAppIni.EraseAll & vbCrLf
        InfoSetting += "        " & CheckBoxEraseCheckBadBlock.Text & " = " & mAppIni.EraseCheckBadBlock & ", " & CheckBoxEraseCheckBadBlockByOne.Text & " = " & mAppIni.EraseCheckBadBlockByOne & vbCrLf
        InfoSetting += "        " & CheckBoxEraseBlank.Text & " = " & mAppIni.EraseBlank & vbCrLf
        InfoSetting += "    " & CheckBoxProgram.Text & " = " & mAppIni.Program & vbCrLf
        InfoSetting += "        " & CheckBoxProgramVerify.Text & " = " & mAppIni.ProgramVerify & vbCrLf
        ' Lines inside panels are written only while those panels are visible, so the summary
        ' lists only the options the form actually shows.
        If (PanelProgramRetry.Visible) Then
            InfoSetting += "        " & CheckBoxProgramRetry.Text & " = " & mAppIni.ProgramRetry & Lang("，重写次数", "Retry Times") & " = " & ComboBoxProgramRetryCount.Text & vbCrLf
        End If
        InfoSetting += "    " & CheckBoxVerify.Text & " = " & mAppIni.Verify & vbCrLf
        ' The EraseLast line is added only when the application name contains "eraselast", in any
        ' letter case.
        If InStr(LCase(gcAppName), "eraselast") > 0 Then
            InfoSetting += "    " & CheckBoxEraseLast.Text & " = " & mAppIni.EraseLast & Lang("，擦除次数", ", Erase Times") & " = " & ComboBoxEraseLastCount.Text & vbCrLf
        End If

        InfoSetting += GroupBoxOption.Text & "：" & vbCrLf
        If (PanelOptionStopByCId.Visible = True) Then
            InfoSetting += "    " & CheckBoxStopByCId.Text & " = " & CheckBoxStopByCId.Checked.ToString & vbCrLf
        End If
        If (PanelAccessOtp.Visible = True) Then
            InfoSetting += "    " & CheckBoxAccessOtp.Text & " = " & CheckBoxAccessOtp.Checked.ToString & vbCrLf
        End If
        If (PanelAccessMemory.Visible = True) Then
            InfoSetting += "    " & CheckBoxAccessMemory.Text & " = " & CheckBoxAccessMemory.Checked.ToString & vbCrLf
        End If
        ' These four option lines come from the checkboxes' live Checked state, not from mAppIni.
        InfoSetting += "    " & CheckBoxStopByGoodBlocks.Text & " = " & CheckBoxStopByGoodBlocks.Checked & vbCrLf
        InfoSetting += "    " & CheckBoxStopByBadBlockCount.Text & " = " & CheckBoxStopByBadBlockCount.Checked & vbCrLf
        InfoSetting += "    " & CheckBoxStopBySwapBits.Text & " = " & CheckBoxStopBySwapBits.Checked & vbCrLf
        InfoSetting += "    " & CheckBoxAccessUserBlocks.Text & " = " & CheckBoxAccessUserBlocks.Checked & vbCrLf
        If (PanelOptionStopByNgCont.Visible) Then
            InfoSetting += "    " & CheckBoxStopByNgCont.Text & " = " & CheckBoxStopByNgCont.Checked.ToString & vbCrLf
            InfoSetting += "        " & Lang("超过指定次数 = ", "More than Times = ") & ComboBoxStopByNgContMax.Text & vbCrLf
        End If
        If (PanelOptionBlankWrite.Visible) Then
            InfoSetting += "    " & CheckBoxWriteBlankBlock.Text & " = " & CheckBoxWriteBlankBlock.Checked & vbCrLf
            InfoSetting += "    " & CheckBoxWriteBlankPage.Text & " = " & CheckBoxWriteBlankPage.Checked & vbCrLf
        End If

        InfoSetting += GroupBoxSetting.Text & "：" & vbCrLf
        InfoSetting += "    " & LabelSkipBadBlockMode.Text & " = " & ComboBoxSkipBadBlockMode.Text & vbCrLf
        InfoSetting += "    " & LabelUserBlock.Text & " = " & mAppIni.UserBlockStart.ToString & " - " & mAppIni.UserBlockEnd.ToString & vbCrLf

        ' Only the first good-block range, index 0, is reported.
        InfoSetting += "    " & LabelGoodBlocks.Text & " = " & mAppIni.GoodBlockStart(0).ToString & " - " & mAppIni.GoodBlockEnd(0).ToString & vbCrLf
        ' A value of -1 in mAppIni for the mark address or the mark value means the combo box text
        ' is shown for that part; otherwise the stored number is shown, with the value in Hex00
        ' format. For example, address 0 and value 255 give "0 - " followed by the Hex00 text of
        ' 255.
        If (mAppIni.BadBlockMarkAddr = -1) Then
            If (mAppIni.BadBlockMarkValue = -1) Then
                InfoSetting += "    " & LabelBadBlockMark.Text & " = " & ComboBadBlockMarkAddr.Text & " - " & ComboBadBlockMarkValue.Text & vbCrLf
            Else
                InfoSetting += "    " & LabelBadBlockMark.Text & " = " & ComboBadBlockMarkAddr.Text & " -  - " & Hex00(mAppIni.BadBlockMarkValue) & vbCrLf
            End If
        Else
            If (mAppIni.BadBlockMarkValue = -1) Then
                InfoSetting += "    " & LabelBadBlockMark.Text & " = " & mAppIni.BadBlockMarkAddr.ToString & " - " & ComboBadBlockMarkValue.Text & vbCrLf
            Else
                InfoSetting += "    " & LabelBadBlockMark.Text & " = " & mAppIni.BadBlockMarkAddr.ToString & " - " & Hex00(mAppIni.BadBlockMarkValue) & vbCrLf
            End If
        End If
        InfoSetting += "    " & LabelBadBlockMaxCound.Text & " = " & mAppIni.BadBlockMaxCound.ToString & vbCrLf
        ' The per-part lines appear only when their checkbox is both visible and enabled.
        If (CheckBoxBadBlockMaxByPart.Visible And CheckBoxBadBlockMaxByPart.Enabled) Then
            InfoSetting += "        " & CheckBoxBadBlockMaxByPart.Text & " = " & mAppIni.BadBlockMaxByPart.ToString & vbCrLf
        End If
        InfoSetting += "    " & LabelSw.Text & " = " & mAppIni.SwBit.ToString & " / " & mAppIni.SwByte.ToString & vbCrLf
        If (CheckBoxSwBitByPart.Visible And CheckBoxSwBitByPart.Enabled) Then
            InfoSetting += "        " & CheckBoxSwBitByPart.Text & " = " & mAppIni.SwBitByPart.ToString & vbCrLf
        End If
        InfoSetting += "    " & CheckBoxIntEccEnable.Text & " = " & mAppIni.IntEccEnable.ToString
        ' The note is added only when internal ECC is checked, either verify option is checked,
        ' and the device has a spare area. For example, a spare size of 64 with Verify checked
        ' adds the note, while a spare size of 0 never does.
        If (CheckBoxIntEccEnable.Checked And (CheckBoxVerify.Checked Or CheckBoxProgramVerify.Checked) And mDev.SizeNandSpare(0) > 0) Then
            InfoSetting += " (Ignored Internal ECC in Verify)"
        End If
        ' Ends the ECC line here because the note above may extend it.
        InfoSetting += vbCrLf

        ' The OTP group is written only for the one application whose name contains this exact
        ' text. Its values are taken straight from the text boxes.
        If InStr(gcAppName, "SpiNAND_UID_KEY_OTP_PRT_XTX") > 0 Then
            InfoSetting += GroupBoxOtp.Text & "：" & vbCrLf
            InfoSetting += "    " & LabelSetOtpKey.Text & " = " & TextBoxSetOtpKey.Text & vbCrLf
            InfoSetting += "    " & LabelSetOtpAddr.Text & " = " & TextBoxSetOtpAddr.Text & vbCrLf
            InfoSetting += "    " & LabelSetOtpSize.Text & " = " & TextBoxSetOtpSize.Text & vbCrLf
            InfoSetting += "    " & LabelSetOtpMode.Text & " = " & ComboBoxSetOtpMode.Text & vbCrLf
            InfoSetting += "    " & CheckBoxSetOtpLock.Text & " = " & CheckBoxSetOtpLock.Checked.ToString & " (" & TextBoxSetOtpLock.Text & ")" & vbCrLf
        End If

        InfoSetting += GroupBoxFlow.Text & "：" & TextFlowType & vbCrLf
        InfoSetting += v0324 & " " & TabPageAuto.Text & Lang("等参数如上，请慎重核对确认。", "Please check carefully to confirm that the parameters are as above.") & vbCrLf

        ' Removes the last two characters, the vbCrLf pair that ends the closing line, so the
        ' summary does not end in a blank line.
        InfoSetting = Strings.Left(InfoSetting, InfoSetting.Length - 2)

        ' "Mass" is tested first, so a show type containing both "Mass" and "Setting" takes the
        ' save-and-report path.
        If InStr(mShowType, "Mass") > 0 Then
            ReportSaveLog(InfoSetting, False, True)
            mRep.Info = InfoSetting
            mRep.Log = InfoSetting
            mRep.Color = gColor.ColorGreen
            Report()
        ElseIf InStr(mShowType, "Program") > 0 Or InStr(mShowType, "Verify") > 0 Or InStr(mShowType, "Setting") > 0 Then
            mRep.Info = InfoSetting
            mRep.Color = gColor.ColorGreen
            Report()
        Else
            ReportSaveLog(InfoSetting, True, False)
        End If
    End Sub
    ''' <summary>
    ''' Fills the About tab's captions and the about text for the current mLanguage. It always
    ''' returns True.
    ''' </summary>
    Private Function DisplayAppControl() As Boolean
        TabPageAbout.Text = Lang("关于", "About")
        LabelAbout.Text = Lang("下文为算法信息、软件版权和责任声明, 使用本算法前请务必清楚阅读, 点击【确定】按钮即表示你已同意, 并可继续查看或设置算法选项。", "Please be sure to read this algorithm's information, the copyright and declaration of responsibility. If you Click ""Ok"" to indicate that you have agreed.")
        GroupBoxAbout.Text = Lang("算法信息、软件版权和责任声明", "Information, Copyright and declaration of responsibility ")
        txtAbout.Text = GetAppAbout(mLanguage)
        Return True
    End Function

    ''' <summary>
    ''' Both this handler and the next one handle ComboBoxAdNo.KeyPress. Each replaces the typed
    ''' character with Chr(0), so keystrokes add no text to the box and values can only be picked
    ''' from the list.
    ''' </summary>
    Private Sub ComboBoxCheckAdNo_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ComboBoxAdNo.KeyPress
        e.KeyChar = Chr(0)
    End Sub
    Private Sub ComboBoxAdNo_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ComboBoxAdNo.KeyPress
        e.KeyChar = Chr(0)
        Exit Sub
    End Sub
    ''' <summary>
    ''' Shared by three count combos, so their values can be picked but not typed.
    ''' </summary>
    Private Sub ComboBoxBlankBlocks_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ComboBoxBlankBlocks.KeyPress, ComboBoxEraseLastCount.KeyPress, ComboBoxProgramRetryCount.KeyPress
        e.KeyChar = Chr(0)
        Exit Sub
    End Sub
    ''' <summary>
    ''' Every change to the blank-check option goes through a confirm dialog, and refusing it flips
    ''' the box back. mBusy stops that programmatic flip from prompting again.
    ''' </summary>
    Private Sub CheckBoxBlank_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxBlank.CheckedChanged
        If mBusy Then Exit Sub
        mBusy = True
        Dim TextMsg As String = ""
        If CheckBoxBlank.Checked = True Then
            ' The message names whichever blank action radio button is currently selected, stop or
            ' erase, so the user sees what will happen to a chip that is not blank.
            TextMsg = "勾选了【" & CheckBoxBlank.Text & "】，后续的自动机量产烧录操作将先查空芯片，如果芯片【"
            If RadioButtonBlankStop.Checked Then
                TextMsg += RadioButtonBlankStop.Text
            Else
                TextMsg += RadioButtonBlankErase.Text
            End If
            TextMsg += "】。请慎重选择与核对确认。"
            Beep()
            If Not Msg(TextMsg, "【确定】勾选该项值吗？") Then
                CheckBoxBlank.Checked = False
            End If
        Else
            TextMsg = "不勾选【" & CheckBoxBlank.Text & "】，后续的自动机量产烧录操作将可能重复烧录同一个器件!这个查空操作是自动机量产烧录新料(空片)的必选项，用于防呆叠料!请慎重选择与核对确认。"
            Beep()
            If Not Msg(TextMsg, "【确定】不勾选该项值吗？") Then
                CheckBoxBlank.Checked = True
            Else
                CheckBoxBlank.Checked = False
            End If
        End If
        ' The block-count combo and both radio buttons follow the final checked state, whatever
        ' the dialog result was.
        ComboBoxBlankBlocks.Enabled = CheckBoxBlank.Checked
        RadioButtonBlankStop.Enabled = CheckBoxBlank.Checked
        RadioButtonBlankErase.Enabled = CheckBoxBlank.Checked
        mBusy = False
    End Sub
    ''' <summary>
    ''' Has no mBusy guard, so it also runs when other handlers change EraseAll in code. The ByOne
    ''' box is enabled only when both EraseAll and EraseCheckBadBlock are checked.
    ''' </summary>
    Private Sub CheckBoxErase_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxEraseAll.CheckedChanged
        If CheckBoxEraseAll.Checked Then
            CheckBoxEraseCheckBadBlock.Enabled = True
            CheckBoxEraseBlank.Enabled = True
            CheckBoxEraseCheckBadBlockByOne.Enabled = CheckBoxEraseCheckBadBlock.Checked
        Else
            CheckBoxEraseCheckBadBlock.Enabled = False
            CheckBoxEraseBlank.Enabled = False
            CheckBoxEraseCheckBadBlockByOne.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' In a "Read" show type the first entry cannot stay selected; choosing index 0 moves the
    ''' selection to index 1.
    ''' </summary>
    Private Sub ComboBoxAdNo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxAdNo.SelectedIndexChanged
        If InStr(mShowType, "Read") > 0 Then
            If ComboBoxAdNo.SelectedIndex = 0 Then
                ComboBoxAdNo.SelectedIndex = 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Some applications, found by substrings of gcAppName, fix the skip-bad-block mode:
    ''' "NAND_Partition" to index 1, "NAND_Hard_Copy" to 2, and "NAND_Skip" to 0. The first matching
    ''' name wins. A different choice raises a notice and the index is forced back to the fixed one.
    ''' After that the chosen mode drives the verify options.
    ''' </summary>
    Private Sub ComboBoxSkipBadBlockMode_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxSkipBadBlockMode.SelectedIndexChanged
        If mBusy Then Exit Sub
        mBusy = True
        Dim mMsg As String = ""
        '-------------------------------------------------------
        If InStr(gcAppName, "NAND_Partition") > 0 Then
            If (Not (ComboBoxSkipBadBlockMode.SelectedIndex = 1)) Then
                mMsg = "该算法固定选择【" & LabelSkipBadBlockMode.Text & " = " & gBbmName(1) & "】。"
                MsgOk(mMsg + vbCrLf + "【确定】后继续选择该项值。", "")
            End If
            ' The index is set even when it already matches. mBusy keeps this assignment from
            ' running the handler again.
            ComboBoxSkipBadBlockMode.SelectedIndex = 1
            '-------------------------------------------------------
        ElseIf InStr(gcAppName, "NAND_Hard_Copy") > 0 Then
            If (Not (ComboBoxSkipBadBlockMode.SelectedIndex = 2)) Then
                mMsg = "该算法固定选择【" & LabelSkipBadBlockMode.Text & " = " & gBbmName(2) & "】。"
                MsgOk(mMsg + vbCrLf + "【确定】后继续选择该项值。", "")
            End If
            ComboBoxSkipBadBlockMode.SelectedIndex = 2
            '-------------------------------------------------------
        ElseIf InStr(gcAppName, "NAND_Skip") > 0 Then
            '只有 gBbm(0)Skip Bad Block  
            If (Not (ComboBoxSkipBadBlockMode.SelectedIndex = 0)) Then
                mMsg = "该算法固定选择【" & LabelSkipBadBlockMode.Text & " = " & gBbmName(0) & "】。"
                MsgOk(mMsg + vbCrLf + "【确定】后继续选择该项值。", "")
            End If
            ComboBoxSkipBadBlockMode.SelectedIndex = 0
        End If
        '------------------------------------
        If InStr(mShowType, "Read") > 0 Then
            If (ComboBoxSkipBadBlockMode.SelectedIndex = 2) Then
                CheckBoxCheckBadBlock.Checked = False
                CheckBoxProgramVerify.Checked = False
            Else
                CheckBoxCheckBadBlock.Checked = True
                CheckBoxProgramVerify.Checked = True
            End If
        Else
            If (ComboBoxSkipBadBlockMode.SelectedIndex = 2) Then
                CheckBoxProgramVerify.Checked = False
            Else
                CheckBoxProgramVerify.Checked = True
            End If
        End If
        mBusy = False
    End Sub

    Private Sub ComboBoxIntEccMode_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxIntEccMode.SelectedIndexChanged

    End Sub

    Private Sub GroupBoxFlow_Enter(sender As Object, e As EventArgs) Handles GroupBoxFlow.Enter

    End Sub

    Private Sub ComboBoxProNo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxProNo.SelectedIndexChanged

    End Sub
    ''' <summary>
    ''' The ByOne option is usable only while erase-time bad-block checking is checked.
    ''' </summary>
    Private Sub CheckBoxEraseCheckBadBlock_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxEraseCheckBadBlock.CheckedChanged
        If mBusy Then Exit Sub
        mBusy = True
        CheckBoxEraseCheckBadBlockByOne.Enabled = CheckBoxEraseCheckBadBlock.Checked
        mBusy = False
    End Sub
    ''' <summary>
    ''' The confirmation is asked only when unchecking while erase or program is also checked. In
    ''' that case erasing or programming can wipe the chip's bad-block marks. Refusing the dialog
    ''' re-checks the box.
    ''' </summary>
    Private Sub CheckBoxCheckBadBlock_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxCheckBadBlock.CheckedChanged
        If mBusy Then Exit Sub
        mBusy = True
        If CheckBoxCheckBadBlock.Checked = False And (CheckBoxEraseAll.Checked = True Or CheckBoxProgram.Checked = True) Then
            Dim TextMsg As String = ""
            TextMsg = "不勾选【" & CheckBoxCheckBadBlock.Text & "】，后续的擦除与编程操作将可能把芯片的坏块标志擦掉！请慎重选择与核对确认。"
            Beep()
            If Not Msg(TextMsg, "【确定】不勾选该项值吗？") Then
                CheckBoxCheckBadBlock.Checked = True
            End If
        End If
        ' Runs after any revert, so the ByOne box always follows the final state.
        CheckBoxCheckBadBlockByOne.Enabled = CheckBoxCheckBadBlock.Checked
        mBusy = False
    End Sub
    ''' <summary>
    ''' Confirm dialogs appear only when the application runs from one specific directory. Anywhere
    ''' else the code shows a fixed-choice notice and always sets the box to checked, so ID checking
    ''' cannot be turned off there.
    ''' </summary>
    Private Sub CheckBoxCheckId_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxCheckId.CheckedChanged
        If mBusy Then Exit Sub
        mBusy = True
        Dim TextMsg As String = ""
        If CheckBoxCheckId.Checked = True Then
            TextMsg = "勾选了【" & CheckBoxCheckId.Text & "】，烧录操作将先读取器件ID识别该选型芯片，如果不符数据库/指定值就终止操作。请慎重选择与核对确认。"
            If InStr(UCase(My.Application.Info.DirectoryPath), "E:\UP848PRO\VB\") > 0 Then
                If Not Msg(TextMsg, "【确定】勾选该项值吗？(测试模式)") Then
                    CheckBoxCheckId.Checked = False
                End If
            End If
        Else
            TextMsg = "不勾选【" & CheckBoxCheckId.Text & "】，烧录操作将不读取器件ID，即使芯片值不符数据库/指定值也继续操作！请慎重选择与核对确认。"
            If InStr(UCase(My.Application.Info.DirectoryPath), "E:\UP848PRO\VB\") > 0 Then
                If Not Msg(TextMsg, "【确定】不勾选该项值吗？(测试模式)") Then
                    CheckBoxCheckId.Checked = True
                End If
            End If
        End If
        ' The directory test is upper-cased on both sides, so the match ignores letter case. The
        ' notice is appended to the checked or unchecked message built above.
        If InStr(UCase(My.Application.Info.DirectoryPath), "E:\UP848PRO\VB\") = 0 Then
            TextMsg = TextMsg + "该算法固定选择【" & CheckBoxCheckId.Text & "】。"
            MsgOk(TextMsg + vbCrLf + "【确定】后继续选择该项值。", "")
            CheckBoxCheckId.Checked = True
        End If
        ' ReadUid and StopByCId stay usable only while ID checking is on and none of these hold: a
        ' "Mass" show type, mOpt.LockImage, or a disabled flow group box.
        Dim IsTrue As Boolean = CheckBoxCheckId.Checked And (Not ((InStr(mShowType, "Mass") > 0) Or mOpt.LockImage Or (GroupBoxFlow.Enabled = False)))
        CheckBoxReadUid.Enabled = IsTrue
        CheckBoxStopByCId.Enabled = IsTrue
        mBusy = False
    End Sub
    ''' <summary>
    ''' Warns in two cases: unchecking internal ECC when the device has no spare area
    ''' (SizeNandSpare(0) = 0), and checking it when the device has one, where verify ignores the
    ''' internal ECC code. Other combinations change the box with no prompt. Refusing either dialog
    ''' restores the earlier state.
    ''' </summary>
    Private Sub CheckBoxIntEccEnable_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxIntEccEnable.CheckedChanged
        If mBusy Then Exit Sub
        mBusy = True
        Dim TextMsg As String = ""
        If CheckBoxIntEccEnable.Checked = False And mDev.SizeNandSpare(0) = 0 Then
            TextMsg = "不勾选【" & CheckBoxIntEccEnable.Text & "】，后续的编程操作将不启用芯片内部ECC功能！请慎重选择与核对确认。"
            Beep()
            If Not Msg(TextMsg, "【确定】不勾选该项值吗？") Then
                CheckBoxIntEccEnable.Checked = True
            End If
        ElseIf CheckBoxIntEccEnable.Checked = True And mDev.SizeNandSpare(0) > 0 Then
            TextMsg = "勾选了【" & CheckBoxIntEccEnable.Text & "】，后续的编程操作将启用芯片内部ECC功能，校验操作将忽略 Internal ECC Code，这可能与所选器件/文件数据包含OOB有冲突。请慎重选择与核对确认。"
            Beep()
            If Not Msg(TextMsg, "【确定】勾选该项值吗？") Then
                CheckBoxIntEccEnable.Checked = False
            End If
        End If
        mBusy = False
    End Sub
    Private Sub TextBoxSwByte_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBoxSwByte.KeyUp
        If mBusy Then Exit Sub
        mBusy = True
        mBusy = False
    End Sub

    Private Sub TextBoxSwBit_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBoxSwBit.KeyUp
        If mBusy Then Exit Sub
        mBusy = True
        mBusy = False
    End Sub

    ''' <summary>
    ''' Clamps the last user block to the device's highest block index, which is SizeNandBlockSum(0)
    ''' - 1. For example, with 1024 blocks an entry of 1024 shows the notice and resets the text to
    ''' "1023". The text is passed to CInt here without a numeric test first.
    ''' </summary>
    Private Sub ComboUserBlockEnd_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboUserBlockEnd.SelectedIndexChanged
        If mBusy Then Exit Sub
        mBusy = True
        Dim TextMsg As String = ""
        If CInt(ComboUserBlockEnd.Text) > CInt(mDev.SizeNandBlockSum(0) - 1) Then
            Beep()
            TextMsg = "选择【" & LabelUserBlock.Text & " 末块序号 = " & ComboUserBlockEnd.Text & "】，已经超出器件选型的块数目！请选择有效块序号。关闭弹窗后将自动恢复为默认数据库值: " & CInt(mDev.SizeNandBlockSum(0) - 1).ToString
            MsgOk(TextMsg, "")
            ComboUserBlockEnd.Text = CInt(mDev.SizeNandBlockSum(0) - 1).ToString
        End If
        mBusy = False
    End Sub

    ''' <summary>
    ''' Same clamp as the selection handler, but runs on each key release, and the IsNumeric test
    ''' comes first so that partial or non-numeric input is left alone.
    ''' </summary>
    Private Sub ComboUserBlockEnd_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ComboUserBlockEnd.KeyUp
        If mBusy Then Exit Sub
        mBusy = True
        Dim TextMsg As String = ""
        If IsNumeric(ComboUserBlockEnd.Text) AndAlso CInt(ComboUserBlockEnd.Text) > CInt(mDev.SizeNandBlockSum(0) - 1) Then
            Beep()
            TextMsg = "输入【" & LabelUserBlock.Text & " 末块序号 = " & ComboUserBlockEnd.Text & "】，已经超出器件选型的块数目！请输入有效块序号。关闭弹窗后将自动恢复为默认数据库值: " & CInt(mDev.SizeNandBlockSum(0) - 1).ToString
            MsgOk(TextMsg, "")
            ComboUserBlockEnd.Text = CInt(mDev.SizeNandBlockSum(0) - 1).ToString
        End If
        mBusy = False
    End Sub

    Private Sub ComboUserBlockEnd_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboUserBlockEnd.TextChanged
        If mBusy Then Exit Sub
        mBusy = True
        mBusy = False
    End Sub

    ''' <summary>
    ''' For applications whose name contains "NAND_UID", ReadUid cannot be turned off; unchecking it
    ''' shows a notice and re-checks it. For other applications both directions need confirmation.
    ''' The message gains an extra sentence when IsUidSupport reports UID support for the selected
    ''' device.
    ''' </summary>
    Private Sub CheckBoxReadUid_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxReadUid.CheckedChanged
        If mBusy Then Exit Sub
        mBusy = True
        Dim TextMsg As String = ""
        If InStr(gcAppName, "NAND_UID") > 0 Then
            If Not CheckBoxReadUid.Checked Then
                TextMsg = "不勾选【" & CheckBoxReadUid.Text & "】，后续的检查器件操作不读取器件UID！该算法固定选择【" & CheckBoxReadUid.Text & "】。"
                MsgOk(TextMsg + vbCrLf + "【确定】后继续选择该项值。", "")
                CheckBoxReadUid.Checked = True
            End If
        Else
            If CheckBoxReadUid.Checked Then
                TextMsg = "勾选了【" & CheckBoxReadUid.Text & "】，后续的检查器件操作将读取器件UID；如果确定所选器件有UID，可选此项值。请慎重选择与核对确认。"
                If IsUidSupport(mDev.Device, "", 0) Then
                    TextMsg += "检测到当前选型支持读取器件UID (Unique ID in OTP Region)"
                End If
                If Not Msg(TextMsg, "【确定】勾选该项值吗？") Then
                    CheckBoxReadUid.Checked = False
                End If
            Else
                TextMsg = "不勾选【" & CheckBoxReadUid.Text & "】，后续的检查器件操作不读取器件UID，量产烧录操作不能判断器件UID是否重复！请慎重选择与核对确认。"
                If IsUidSupport(mDev.Device, "", 0) Then
                    TextMsg += "检测到当前选型支持读取器件UID (Unique ID in OTP Region)"
                End If
                If Not Msg(TextMsg, "【确定】不勾选该项值吗？") Then
                    CheckBoxReadUid.Checked = True
                End If
            End If
        End If
        ' StopByCId is enabled only while both CheckId and ReadUid are checked. Checking ReadUid
        ' also checks StopByCId; because mBusy is set, this does not run any prompt for that box.
        CheckBoxStopByCId.Enabled = CheckBoxCheckId.Checked And CheckBoxReadUid.Checked
        If CheckBoxReadUid.Checked Then CheckBoxStopByCId.Checked = True
        mBusy = False
    End Sub
    ''' <summary>
    ''' When checked, the confirm text shows the swap-bit limit as 0 over the byte value. When
    ''' unchecked, it shows the bit and byte text boxes. The swap-bit panel can be edited only while
    ''' this box is unchecked.
    ''' </summary>
    Private Sub CheckBoxStopBySwapBits_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxStopBySwapBits.CheckedChanged
        If mBusy Then Exit Sub
        mBusy = True
        Dim TextMsg As String = ""

        If CheckBoxStopBySwapBits.Checked Then
            TextMsg = "勾选了【" & CheckBoxStopBySwapBits.Text & "】，校验操作将按【" & LabelSw.Text & " = 0/" & TextBoxSwByte.Text & "】！请慎重选择与核对确认。"
            Beep()
            If Not Msg(TextMsg, "【确定】勾选该项值吗？") Then
                CheckBoxStopBySwapBits.Checked = False
            End If
        Else
            TextMsg = "不勾选【" & CheckBoxStopBySwapBits.Text & "】，校验操作将按【" & LabelSw.Text & " = " & TextBoxSwBit.Text & "/" & TextBoxSwByte.Text & "】。请慎重选择与核对确认。"
            Beep()
            If Not Msg(TextMsg, "【确定】不勾选该项值吗？") Then
                CheckBoxStopBySwapBits.Checked = True
            End If
        End If
        PanelSwBit.Enabled = (Not CheckBoxStopBySwapBits.Checked)
        mBusy = False
    End Sub
    ''' <summary>
    ''' The confirm text quotes the current maximum bad-block count. The maximum panel follows the
    ''' final checked state, so it stays disabled after a refused check.
    ''' </summary>
    Private Sub CheckBoxStopByBadBlockCount_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxStopByBadBlockCount.CheckedChanged
        If mBusy Then Exit Sub
        mBusy = True
        Dim TextMsg As String = ""

        If CheckBoxStopByBadBlockCount.Checked Then
            TextMsg = "勾选了【" & CheckBoxStopByBadBlockCount.Text & "】，后续的量产烧录操作将按【" & LabelBadBlockMaxCound.Text & " = " & ComboBadBlockMaxCound.Text & "】，超出就终止烧录操作。请慎重选择与核对确认。"
            Beep()
            If Not Msg(TextMsg, "【确定】勾选该项值吗？") Then
                CheckBoxStopByBadBlockCount.Checked = False
            End If
        Else
            TextMsg = "不勾选【" & CheckBoxStopByBadBlockCount.Text & "】，后续的量产烧录操作不判断芯片坏块是否超限！请慎重选择与核对确认。"
            Beep()
            If Not Msg(TextMsg, "【确定】不勾选该项值吗？") Then
                CheckBoxStopByBadBlockCount.Checked = True
            End If
        End If
        PanelBadBlockMax.Enabled = CheckBoxStopByBadBlockCount.Checked
        mBusy = False
    End Sub
    ''' <summary>
    ''' The confirm text quotes the current good-block start and end combos. Both combos can be
    ''' edited only while the option is checked, after any revert.
    ''' </summary>
    Private Sub CheckBoxStopByGoodBlocks_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxStopByGoodBlocks.CheckedChanged
        If mBusy Then Exit Sub
        mBusy = True
        Dim TextMsg As String = ""

        If CheckBoxStopByGoodBlocks.Checked Then
            TextMsg = "勾选了【" & CheckBoxStopByGoodBlocks.Text & "】，后续的量产烧录操作将按【" & LabelGoodBlocks.Text & " = " & ComboGoodBlockStart.Text & "-" & ComboGoodBlockEnd.Text & "】，如果芯片坏块在此区域就终止烧录操作。请慎重选择与核对确认。"
            Beep()
            If Not Msg(TextMsg, "【确定】勾选该项值吗？") Then
                CheckBoxStopByGoodBlocks.Checked = False
            End If
        Else
            TextMsg = "不勾选【" & CheckBoxStopByGoodBlocks.Text & "】，后续的量产烧录操作不判断芯片坏块是否在此区域【" & LabelGoodBlocks.Text & " = " & ComboGoodBlockStart.Text & "-" & ComboGoodBlockEnd.Text & "】！请慎重选择与核对确认。"
            Beep()
            If Not Msg(TextMsg, "【确定】不勾选该项值吗？") Then
                CheckBoxStopByGoodBlocks.Checked = True
            End If
        End If
        ComboGoodBlockStart.Enabled = CheckBoxStopByGoodBlocks.Checked
        ComboGoodBlockEnd.Enabled = CheckBoxStopByGoodBlocks.Checked
        mBusy = False
    End Sub


End Class
