' Handles the algorithm-flow and OTP options of the settings form. Each checkbox or radio handler
' explains the consequence in a message box, then lets the user confirm or revert, or forces a
' fixed value, and finally updates which dependent controls are enabled. The three flow radio
' buttons feed SetAutoModeToFlow, which loads a preset of operation checkboxes (0 new chips, 1
' reprogram, 2 QC verify). GetAutoModeByFlow maps the current checkboxes back to that number. All
' handlers share the mBusy flag and return at once while it is set, so Checked changes they make
' to other controls do not open nested dialogs.
Imports System.Threading
Imports Module848Pro
Imports Module848Pro.UsbModule848Pro
Imports UP2013Module.ModuleDLL
Imports UP2013Module.UsbErrorCodeDLL
Imports UP2013Module.UsbIoControlCodeDLL
Imports UP2013Module.USBDescriptorDLL
Imports UP2013Module.UsbVendorRequestCodeDLL
Imports UP2013Module.Win32UsbDLL
Imports UP2013Module.Win32ErrorCodeDLL

Partial Public Class FormSetting
    Inherits System.Windows.Forms.Form

    Public Delegate Sub ReportAppEventHandler(ByVal rep As String)

#Region "Algorithm Flow Page"

#Region "Auto Page"
    '勾选/不勾选了【访问用户数据块】
    Private Sub CheckBoxAccessUserBlocks_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxAccessUserBlocks.CheckedChanged
        ' mBusy guards re-entry. The revert after a declined confirmation sets Checked again,
        ' which raises this event once more; with the flag set, that nested call returns
        ' immediately instead of showing a second dialog.
        If mBusy Then Exit Sub
        mBusy = True

        Dim MsgPop As String = ""
        ' Checked already holds the new value here, so declining a prompt writes back the opposite
        ' value to undo the user's click.
        If CheckBoxAccessUserBlocks.Checked = True Then
            ' The message quotes the range from the two combo texts as they stand now; for
            ' example, start 0 and end 1023 gives "label = 0-1023".
            MsgPop = "勾选了【" & CheckBoxAccessUserBlocks.Text & "】，后续的量产烧录操作将按【" & Me.LabelUserBlock.Text & " = " & ComboUserBlockStart.Text & "-" & ComboUserBlockEnd.Text & "】，"
            MsgPop &= "不访问超出此区域的数据块！该项值用于测试。请慎重选择与核对确认。"
            Beep()
            If Msg(MsgPop, "【确定】勾选该项值吗？") = False Then CheckBoxAccessUserBlocks.Checked = False
        Else
            MsgPop = "不勾选【" & CheckBoxAccessUserBlocks.Text & "】，后续的量产烧录操作将按整个芯片访问所有数据块。请慎重选择与核对确认。"
            Beep()
            If Msg(MsgPop, "【确定】不勾选该项值吗？") = False Then CheckBoxAccessUserBlocks.Checked = True
        End If

        ' Only the end-of-range combo follows the final checkbox state; the start combo is left as
        ' it is.
        Me.ComboUserBlockEnd.Enabled = CheckBoxAccessUserBlocks.Checked
        mBusy = False
    End Sub
#End Region

#Region "Manual Page"
    Private Sub CheckBoxEraseLast_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxEraseLast.CheckedChanged
        If mBusy Then Exit Sub
        mBusy = True

        Dim MsgPop As String = ""
        ' InStr returns a 1-based position or 0. Any application name containing "eraselast" in
        ' any letter case, such as "X_EraseLast", takes the locked branch, where the box can only
        ' end up checked.
        If InStr(LCase(gcAppName), "eraselast") > 0 Then
            ' In the locked branch, checking passes silently. Only unchecking is answered, with a
            ' notice and an unconditional re-check.
            If CheckBoxEraseLast.Checked = False Then
                MsgPop = "不勾选【" & CheckBoxEraseLast.Text & "】，后续的量产烧录操作最后不执行擦除器件！该算法固定选择【" & CheckBoxEraseLast.Text & "】。"
                MsgOk(MsgPop & vbCrLf & "【确定】后继续选择该项值。", "")
                CheckBoxEraseLast.Checked = True
            End If
        Else
            If CheckBoxEraseLast.Checked = True Then
                MsgPop = "勾选了【" & CheckBoxEraseLast.Text & "】，后续的量产烧录操作最后执行擦除器件！擦除后芯片数据为空值。请慎重选择与核对确认。"
                Beep()
                If Msg(MsgPop, "【确定】勾选该项值吗？") = False Then CheckBoxEraseLast.Checked = False
            Else
                MsgPop = "不勾选【" & CheckBoxEraseLast.Text & "】，后续的量产烧录操作最后不执行擦除器件。请慎重选择与核对确认。"
                Beep()
                If Msg(MsgPop, "【确定】不勾选该项值吗？") = False Then CheckBoxEraseLast.Checked = True
            End If
        End If

        ' The count combo is enabled from the final state, after any revert above.
        ComboBoxEraseLastCount.Enabled = CheckBoxEraseLast.Checked
        mBusy = False
    End Sub
#End Region

#Region "Algorithm Flow Setting"
    Private Sub rbtFlowNewProgram_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbtFlowNewProgram.CheckedChanged
        If mBusy Then Return
        mBusy = True

        Dim txt As String = ""
        ' CheckedChanged fires both for the radio being selected and for the one being deselected.
        ' The Checked test limits the message and preset to the selected one.
        If rbtFlowNewProgram.Checked Then
            txt = "选择了【" & rbtFlowNewProgram.Text & "】，后续的烧录将按照全新芯片烧录设置进行："
            txt &= "自动机通知启动烧录默认选择〖" & Me.CheckBoxBlank.Text & "〗操作。注意：如果需要烧录已写入数据芯片(旧料)，请选择【" & rbtFlowReProgram.Text & "】！"
            MsgOk(txt, "")
            ' This runs while mBusy is set, so the checkbox changes made by the preset do not
            ' trigger their own confirmation handlers.
            SetAutoModeToFlow(0)
        End If

        mBusy = False
    End Sub
    Private Sub rbtFlowNewProgram_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbtFlowNewProgram.Click
        If mBusy Then Return
        mBusy = True

        ' Clicking a radio that is already selected raises no CheckedChanged, so this handler
        ' reapplies the preset silently. After a fresh selection it runs after CheckedChanged and
        ' sets the same values again.
        SetAutoModeToFlow(0)

        mBusy = False
    End Sub

    Private Sub rbtFlowReProgram_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbtFlowReProgram.CheckedChanged
        If mBusy Then Return
        mBusy = True

        Dim txt As String = ""
        If rbtFlowReProgram.Checked Then
            txt = "选择了【" & rbtFlowReProgram.Text & "】，后续的烧录将按照已写入数据芯片(旧料)重新烧录设置进行："
            txt &= "默认选择〖" & Me.CheckBoxEraseAll.Text & "〗操作。注意：如果需要烧录全空芯片(新料)，请选择【" & rbtFlowNewProgram.Text & "】！"
            MsgOk(txt, "")
            SetAutoModeToFlow(1)
        End If

        mBusy = False
    End Sub
    Private Sub rbtFlowReProgram_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbtFlowReProgram.Click
        If mBusy Then Return
        mBusy = True

        SetAutoModeToFlow(1)

        mBusy = False
    End Sub


    Private Sub rbtFlowQcVerify_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbtFlowQcVerify.CheckedChanged
        If mBusy Then Return
        mBusy = True

        Dim txt As String = ""
        If rbtFlowQcVerify.Checked Then
            txt = "选择了【" & rbtFlowQcVerify.Text & "】，后续的烧录将按照已写入数据芯片的校验(QC)设置进行："
            txt &= "默认选择〖" & Me.CheckBoxVerify.Text & "〗操作。"
            MsgOk(txt, "")
            SetAutoModeToFlow(2)
        End If

        mBusy = False
    End Sub
    Private Sub rbtFlowQcVerify_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbtFlowQcVerify.Click
        If mBusy Then Return
        mBusy = True

        SetAutoModeToFlow(2)

        mBusy = False
    End Sub

    ''' <summary>
    ''' Modes 1 and 2 are the reprogram and QC-verify presets. Any other value, including 0, falls
    ''' to the new-chip preset. Every branch ends by selecting the Auto tab.
    ''' </summary>
    Private Sub SetAutoModeToFlow(ByVal mode As Integer)
        ' Reprogram preset: skip the blank check, erase the whole chip with a bad-block check,
        ' then program and verify.
        If mode = 1 Then
            CheckBoxCheckId.Checked = True
            CheckBoxCheckBadBlock.Checked = True
            CheckBoxBlank.Checked = False

            CheckBoxEraseAll.Checked = True
            CheckBoxEraseCheckBadBlock.Checked = True
            CheckBoxEraseBlank.Checked = False

            CheckBoxProgram.Checked = True
            CheckBoxVerify.Checked = True

            ' Erase-last follows the application name in every preset, the same rule the EraseLast
            ' handler enforces.
            CheckBoxEraseLast.Checked = InStr(LCase(gcAppName), "eraselast") > 0

            TabControlAlgo.SelectTab(TabPageAuto)
        ElseIf mode = 2 Then
            CheckBoxCheckId.Checked = True
            CheckBoxCheckBadBlock.Checked = True
            CheckBoxBlank.Checked = False

            CheckBoxEraseAll.Checked = False

            CheckBoxProgram.Checked = False
            CheckBoxVerify.Checked = True

            CheckBoxEraseLast.Checked = InStr(LCase(gcAppName), "eraselast") > 0

            TabControlAlgo.SelectTab(TabPageAuto)
        Else
            CheckBoxCheckId.Checked = True
            CheckBoxCheckBadBlock.Checked = True
            CheckBoxBlank.Checked = True
            RadioButtonBlankStop.Checked = True

            CheckBoxEraseAll.Checked = False

            CheckBoxProgram.Checked = True
            CheckBoxVerify.Checked = True

            CheckBoxEraseLast.Checked = InStr(LCase(gcAppName), "eraselast") > 0

            TabControlAlgo.SelectTab(TabPageAuto)
        End If

        ' isMod1 is true if mShowType contains "Mass", if mOpt.LockImage is set, or if the flow
        ' group box is disabled. Any of these keeps every dependent sub-option below disabled. VB
        ' Or evaluates all three terms.
        Dim isMod1 As Boolean = InStr(mShowType, "Mass") > 0 Or mOpt.LockImage Or Not Me.GroupBoxFlow.Enabled
        ' Each sub-option is enabled only when its parent box is both enabled and checked, so the
        ' preset just applied decides what the user can touch. For example, mode 2 leaves EraseAll
        ' unchecked, which disables the three erase sub-options.
        CheckBoxCheckBadBlockByOne.Enabled = CheckBoxCheckId.Enabled And CheckBoxCheckId.Checked And Not isMod1

        RadioButtonBlankStop.Enabled = CheckBoxBlank.Enabled And CheckBoxBlank.Checked And Not isMod1

        CheckBoxEraseCheckBadBlock.Enabled = CheckBoxEraseAll.Enabled And CheckBoxEraseAll.Checked And Not isMod1
        CheckBoxEraseBlank.Enabled = CheckBoxEraseCheckBadBlock.Enabled
        CheckBoxEraseCheckBadBlockByOne.Enabled = CheckBoxEraseCheckBadBlock.Enabled

        ' Program-verify is disabled here whatever the mode.
        CheckBoxProgramVerify.Enabled = False

        ComboBoxEraseLastCount.Enabled = PanelEraseLast.Visible And CheckBoxEraseLast.Enabled And CheckBoxEraseLast.Checked And Not isMod1

        ' The OTP controls also need the OTP panel to be visible.
        GroupBoxOtp.Enabled = PanelAccessOtp.Visible And CheckBoxAccessOtp.Checked And Not isMod1
        CheckBoxAccessMemory.Enabled = PanelAccessOtp.Visible And CheckBoxAccessOtp.Checked And Not isMod1

    End Sub

    ''' <summary>
    ''' Reads the flow mode from the checkboxes alone. CheckId on, Blank off, EraseAll on and
    ''' Program on gives 1 whatever Verify is. CheckId on, Blank off, EraseAll off, Program off and
    ''' Verify on gives 2. The mode-0 preset has Blank on and gives 0, as does any hand-made
    ''' combination such as CheckId off.
    ''' </summary>
    Private Function GetAutoModeByFlow() As Integer
        Dim Mode As Integer = 0
        If CheckBoxCheckId.Checked = True And CheckBoxBlank.Checked = False And CheckBoxEraseAll.Checked = True And CheckBoxProgram.Checked = True Then
            Mode = 1
        ElseIf CheckBoxCheckId.Checked = True And CheckBoxBlank.Checked = False And CheckBoxEraseAll.Checked = False And CheckBoxProgram.Checked = False And CheckBoxVerify.Checked = True Then
            Mode = 2
        Else
            Mode = 0
        End If
        Return Mode
    End Function

#End Region

    Private Sub ComboBoxEraseLastCount_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxEraseLastCount.SelectedIndexChanged

    End Sub

#End Region

#Region "Algorithm BadBlock Page"

    Private Sub ComboBoxProgramRetryCount_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxProgramRetryCount.SelectedIndexChanged

    End Sub
    Private Sub ComboBoxProgramRetryCount_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ComboBoxProgramRetryCount.KeyPress

    End Sub

    Private Sub CheckBoxBadBlockMaxByPart_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxBadBlockMaxByPart.CheckedChanged

    End Sub

#End Region

#Region "Algorithm Otp Page"

#Region "Lock Group"

#Region "TextBoxSetOtpKey"
    Private Sub TextBoxSetOtpKey_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxSetOtpKey.TextChanged

    End Sub
    Private Sub TextBoxSetOtpKey_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBoxSetOtpKey.KeyPress
        ' ModuleCommon's filter replaces the typed character before the box sees it, so what this
        ' field accepts is decided there.
        e.KeyChar = ModuleCommon.GetKeyCharHex90AF(e.KeyChar)
    End Sub
#End Region

#Region "TTextBoxSetOtpAddr"
    Private Sub TextBoxSetOtpAddr_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBoxSetOtpAddr.KeyPress
        ' The keystroke is replaced by the result of ModuleCommon.GetKeyCharHex before it reaches
        ' the box.
        e.KeyChar = ModuleCommon.GetKeyCharHex(e.KeyChar)
    End Sub
#End Region

#Region "TextBoxSetOtpSize"
    Private Sub TextBoxSetOtpSize_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBoxSetOtpSize.KeyPress
        ' The keystroke is replaced by the result of ModuleCommon.GetKeyCharNumeral before it
        ' reaches the box.
        e.KeyChar = ModuleCommon.GetKeyCharNumeral(e.KeyChar)
    End Sub
#End Region

#Region "CheckBoxStopByCId"
    Private Sub CheckBoxStopByCId_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxStopByCId.CheckedChanged
        If mBusy Then Exit Sub
        mBusy = True

        Dim MsgPop As String = ""
        If CheckBoxStopByCId.Checked = True Then
            MsgPop = "勾选了【" & CheckBoxStopByCId.Text & "】，后续的量产烧录操作将读取器件UID，烧录成功后将比较上一个器件UID，如果相同就终止量产。请慎重选择与核对确认。"
            ' The confirmation appears only when the upper-cased application directory contains
            ' the hard-coded path. Elsewhere no question is asked, and the block at the end
            ' applies instead.
            If InStr(UCase(My.Application.Info.DirectoryPath), "E:\UP848PRO\VB\") > 0 Then
                If Msg(MsgPop, "【确定】勾选该项值吗？(测试模式)") = False Then CheckBoxStopByCId.Checked = False
            End If
        Else
            MsgPop = "不勾选【" & CheckBoxStopByCId.Text & "】，后续的量产烧录操作将读取器件UID，但烧录成功后不比较上一个器件UID，即使相同也不终止量产！请慎重选择与核对确认。"
            If InStr(UCase(My.Application.Info.DirectoryPath), "E:\UP848PRO\VB\") > 0 Then
                If Msg(MsgPop, "【确定】不勾选该项值吗？(测试模式)") = False Then CheckBoxStopByCId.Checked = True
            End If
        End If
        ' Outside that path, the message gets a fixed-choice note and the box is forced checked
        ' whatever the user clicked, so the option cannot be turned off there.
        If InStr(UCase(My.Application.Info.DirectoryPath), "E:\UP848PRO\VB\") = 0 Then
            MsgPop &= "该算法固定选择【" & CheckBoxStopByCId.Text & "】。"
            MsgOk(MsgPop & vbCrLf & "【确定】后继续选择该项值。", "")
            CheckBoxStopByCId.Checked = True
        End If

        mBusy = False
    End Sub
#End Region

#Region "CheckBoxSetOtpLock"
    Private Sub CheckBoxAccessOtp_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxAccessOtp.CheckedChanged
        If mBusy Then Exit Sub
        mBusy = True

        Dim MsgPop As String = ""
        If CheckBoxAccessOtp.Checked = True Then
            MsgPop = "勾选了【" & CheckBoxAccessOtp.Text & "】，后续的烧录操作将按〖" & Me.GroupBoxOtp.Text & "〗读写访问芯片 OTP Region(一次性写入可锁定区域)。请慎重选择与核对确认。"
        Else
            MsgPop = "不勾选【" & CheckBoxAccessOtp.Text & "】，后续的烧录操作将不读写访问芯片 OTP Region(一次性写入可锁定区域)！请慎重选择与核对确认。"
        End If
        ' The chosen branch only changes the wording. The box is then forced checked
        ' unconditionally, so the OTP option cannot be cleared.
        MsgPop &= "该算法固定选择【" & CheckBoxAccessOtp.Text & "】。"
        MsgOk(MsgPop & vbCrLf & "【确定】后继续选择该项值。", "")
        CheckBoxAccessOtp.Checked = True

        ' This uses the same isMod1 condition as SetAutoModeToFlow. Since the box is always
        ' checked at this point, the OTP group ends up enabled exactly when isMod1 is false.
        Dim isMod1 As Boolean = InStr(mShowType, "Mass") > 0 Or mOpt.LockImage Or Not Me.GroupBoxFlow.Enabled
        Dim isOtpReadWrite As Boolean = CheckBoxAccessOtp.Checked And Not isMod1
        GroupBoxOtp.Enabled = isOtpReadWrite

        mBusy = False
    End Sub

    ' 【访问存储器数组】烧录时访问存储区(查空/编程/校验)，然后访问OTP区域(锁存器)。
    Private Sub CheckBoxAccessMemory_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxAccessMemory.CheckedChanged
        If mBusy Then Exit Sub
        mBusy = True

        Dim MsgPop As String = ""
        If CheckBoxAccessMemory.Checked = True Then
            MsgPop = "勾选了【" & CheckBoxAccessMemory.Text & "】，烧录操作将先访问 Memory Area (查空/编程/校验)，再根据是否勾选〖" & CheckBoxAccessOtp.Text & "〗而读写访问芯片 OTP Region。请慎重选择与核对确认。"
            ' Unlike the OTP handlers, this choice stays with the user: declining reverts, and
            ' accepting keeps the new state.
            If Msg(MsgPop, "【确定】勾选该项值吗？") = False Then CheckBoxAccessMemory.Checked = False
        Else
            MsgPop = "不勾选【" & CheckBoxAccessMemory.Text & "】，烧录操作将只读写访问芯片 OTP Region，不读写访问 Memory Area (查空/编程/校验)，但如勾选〖" & CheckBoxEraseAll.Text & "〗将会擦除 Memory Area；如果需要烧录文件数据到芯片Memory，必须勾选此项值。请慎重选择与核对确认。"
            If Msg(MsgPop, "【确定】不勾选该项值吗？") = False Then CheckBoxAccessMemory.Checked = True
        End If

        Dim isMod1 As Boolean = InStr(mShowType, "Mass") > 0 Or mOpt.LockImage Or Not Me.GroupBoxFlow.Enabled
        ' Memory access drives both the stop-option panel and the settings group. Unchecking it,
        ' or isMod1 being true, disables both.
        Dim isMemoryReadWrite As Boolean = CheckBoxAccessMemory.Checked And Not isMod1
        PanelOptionStop.Enabled = isMemoryReadWrite
        GroupBoxSetting.Enabled = isMemoryReadWrite

        mBusy = False
    End Sub

    Private Sub CheckBoxSetOtpLock_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxSetOtpLock.CheckedChanged
        If mBusy Then Exit Sub
        mBusy = True

        Dim MsgPop As String = ""
        If CheckBoxSetOtpLock.Checked = True Then
            ' The message quotes TextBoxSetOtpLock before it is rewritten below, so it shows the
            ' previous value.
            MsgPop = "勾选了【" & CheckBoxSetOtpLock.Text & "】，后续的烧录操作将按值〖" & TextBoxSetOtpLock.Text & "〗写指定寄存器。请慎重选择与核对确认。"
            If InStr(UCase(My.Application.Info.DirectoryPath), "E:\UP848PRO\VB\") > 0 Then
                If Msg(MsgPop, "【确定】勾选该项值吗？(测试模式)") = False Then CheckBoxSetOtpLock.Checked = False
            End If
        Else
            MsgPop = "不勾选【" & CheckBoxSetOtpLock.Text & "】，后续的烧录操作将不按值〖" & TextBoxSetOtpLock.Text & "〗写指定寄存器！请慎重选择与核对确认。"
            If InStr(UCase(My.Application.Info.DirectoryPath), "E:\UP848PRO\VB\") > 0 Then
                If Msg(MsgPop, "【确定】不勾选该项值吗？(测试模式)") = False Then CheckBoxSetOtpLock.Checked = True
            End If
        End If
        If InStr(UCase(My.Application.Info.DirectoryPath), "E:\UP848PRO\VB\") = 0 Then
            MsgPop &= "该算法固定选择【" & CheckBoxSetOtpLock.Text & "】。"
            MsgOk(MsgPop & vbCrLf & "【确定】后继续选择该项值。", "")
            CheckBoxSetOtpLock.Checked = True
        End If

        ' The text box always mirrors the final state: OTP_PRT=1 when checked and OTP_PRT=0
        ' otherwise. Outside the path tested above, it is therefore always OTP_PRT=1.
        If CheckBoxSetOtpLock.Checked Then
            TextBoxSetOtpLock.Text = "OTP_PRT=1"
        Else
            TextBoxSetOtpLock.Text = "OTP_PRT=0"
        End If

        mBusy = False
    End Sub
#End Region

#End Region

#End Region

End Class
