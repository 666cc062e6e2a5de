' Copies the setting form's controls into mAppIni and checks them before they are kept. SaveAppIni
' writes either the persistent fields or their "Once" variants, chosen by substrings of mShowType,
' then writes a shared tail of options in both cases. CheckAppIni validates the controls against
' the chip in mDev and the options in mOpt. It also reads mAppIni.SkipBadBlockMode and
' mAppIni.AutoMode, so those two reflect the latest SaveAppIni call. Errors or warnings go into
' one FormInfo dialog, and the user's choice is logged. The key-press handlers limit what can be
' typed into the combos whose text is parsed later.
Imports UP2013Module
Imports DeviceStructure = UP2013Module.ModuleDLL.gDeviceStructure
Imports OptionStructure = UP2013Module.ModuleDLL.gOptionStructure

Partial Public Class FormSetting
    Inherits System.Windows.Forms.Form

    Private Sub SaveAppIni()
        ' InStr gives the 1-based position of the substring, or 0 when it is absent, so a show
        ' type such as "xxSettingyy" also takes this persistent branch.
        If InStr(mShowType, "MassProgram") > 0 Or InStr(mShowType, "AutoProgram") > 0 Or InStr(mShowType, "Setting") > 0 Then
            mAppIni.ProNo = ComboBoxProNo.SelectedIndex
            mAppIni.AdNo = ComboBoxAdNo.SelectedIndex
            ' mProNo follows whichever ProNo field was just written, in both branches.
            mProNo = mAppIni.ProNo

            mAppIni.CheckId = CheckBoxCheckId.Checked
            mAppIni.CheckBadBlock = CheckBoxCheckBadBlock.Checked
            mAppIni.CheckBadBlockByOne = CheckBoxCheckBadBlockByOne.Checked
            mAppIni.Blank = CheckBoxBlank.Checked
            ' Index 0 gives 0 and index 1 gives 1. Any other index, including -1 when nothing is
            ' selected, gives 8.
            If ComboBoxBlankBlocks.SelectedIndex = 0 Then
                mAppIni.BlankBlocks = 0
            ElseIf ComboBoxBlankBlocks.SelectedIndex = 1 Then
                mAppIni.BlankBlocks = 1
            Else
                mAppIni.BlankBlocks = 8
            End If
            If RadioButtonBlankErase.Checked Then mAppIni.BlankErase = True Else mAppIni.BlankErase = False
            mAppIni.EraseAll = CheckBoxEraseAll.Checked
            mAppIni.EraseCheckBadBlock = CheckBoxEraseCheckBadBlock.Checked
            mAppIni.EraseCheckBadBlockByOne = CheckBoxEraseCheckBadBlockByOne.Checked
            mAppIni.EraseBlank = CheckBoxEraseBlank.Checked
            mAppIni.Program = CheckBoxProgram.Checked
            mAppIni.ProgramVerify = CheckBoxProgramVerify.Checked
            mAppIni.Verify = CheckBoxVerify.Checked
            ' The EraseLast fields are written only when the application name contains "eraselast"
            ' in any case. Otherwise the values already in mAppIni are kept.
            If InStr(LCase(gcAppName), "eraselast") > 0 Then
                mAppIni.EraseLast = CheckBoxEraseLast.Checked
                ' The list index is stored here, not the count text shown in the combo.
                mAppIni.EraseLastCount = ComboBoxEraseLastCount.SelectedIndex
            End If
        Else
            ' The other show types write only the Once fields. The persistent ones keep their
            ' stored values, and there are no Once counterparts for Blank, EraseAll or Program.
            mAppIni.ProNoOnce = ComboBoxProNo.SelectedIndex
            mAppIni.AdNoOnce = ComboBoxAdNo.SelectedIndex
            ' For Read show types an AdNo index of 0 is stored as 1, so AdNoOnce is never 0 there.
            If InStr(mShowType, "Read") > 0 Then If mAppIni.AdNoOnce = 0 Then mAppIni.AdNoOnce = 1
            mProNo = mAppIni.ProNoOnce

            mAppIni.CheckIdOnce = CheckBoxCheckId.Checked
            mAppIni.CheckBadBlockOnce = CheckBoxCheckBadBlock.Checked
            mAppIni.CheckBadBlockOnceByOne = CheckBoxCheckBadBlockByOne.Checked
            mAppIni.EraseCheckBadBlockOnce = CheckBoxEraseCheckBadBlock.Checked
            mAppIni.EraseCheckBadBlockOnceByOne = CheckBoxEraseCheckBadBlockByOne.Checked
            mAppIni.EraseBlankOnce = CheckBoxEraseBlank.Checked
            mAppIni.ProgramVerifyOnce = CheckBoxProgramVerify.Checked
            ' VerifyOnce changes only for show types containing "Program" or "Read". Any other
            ' show type leaves it as stored.
            If InStr(mShowType, "Program") > 0 Or InStr(mShowType, "Read") > 0 Then mAppIni.VerifyOnce = CheckBoxVerify.Checked
            If InStr(LCase(gcAppName), "eraselast") > 0 Then
                mAppIni.EraseLastOnce = CheckBoxEraseLast.Checked
                mAppIni.EraseLastCountOnce = ComboBoxEraseLastCount.SelectedIndex
            End If
        End If
        ' AutoMode is 1 for re-program and 2 for QC verify, and 0 otherwise. CheckAppIni gives its
        ' bad-block and erase-last warnings only for modes 0 and 1.
        If rbtFlowReProgram.Checked Then
            mAppIni.AutoMode = 1
        ElseIf rbtFlowQcVerify.Checked Then
            mAppIni.AutoMode = 2
        Else
            mAppIni.AutoMode = 0
        End If
        ' Options on a hidden panel are not copied, so their stored values survive this save
        ' unchanged.
        If PanelOptionStopByCId.Visible Then mAppIni.StopByCid = CheckBoxStopByCId.Checked
        If PanelOptionStopByNgCont.Visible Then
            mAppIni.StopByNgCont = CheckBoxStopByNgCont.Checked
            mAppIni.StopByNgContMax = ComboBoxStopByNgContMax.SelectedIndex
        End If
        mAppIni.AccessMemory = CheckBoxAccessMemory.Checked
        mAppIni.AccessOtp = CheckBoxAccessOtp.Checked
        ' The index is stored. When it is 2, CheckAppIni no longer requires bad-block detection
        ' before Program or Verify.
        mAppIni.SkipBadBlockMode = ComboBoxSkipBadBlockMode.SelectedIndex
        If PanelOptionStop.Visible Then
            mAppIni.StopByGoodBlocks = CheckBoxStopByGoodBlocks.Checked
            mAppIni.StopByBadBlockCount = CheckBoxStopByBadBlockCount.Checked
            mAppIni.StopBySwapBits = CheckBoxStopBySwapBits.Checked
            mAppIni.AccessUserBlocks = CheckBoxAccessUserBlocks.Checked

        End If
        If PanelOptionBlankWrite.Visible Then
            mAppIni.WriteBlankBlock = CheckBoxWriteBlankBlock.Checked
            mAppIni.WriteBlankPage = CheckBoxWriteBlankPage.Checked
        End If

        ' These texts are parsed with Val, so an empty entry gives 0 here instead of throwing.
        ' CheckAppIni refuses an empty good-block range, user-block end, mark or count.
        mAppIni.UserBlockStart = Val(ComboUserBlockStart.Text)
        mAppIni.UserBlockEnd = Val(ComboUserBlockEnd.Text)
        mAppIni.GoodBlockStart(0) = Val(ComboGoodBlockStart.Text)
        mAppIni.GoodBlockEnd(0) = Val(ComboGoodBlockEnd.Text)
        ' -1 is the stored marker for "Each byte" and for "Non-FF". Any other text is read as a
        ' number, the mark value as hex.
        If ComboBadBlockMarkAddr.Text = "Each byte" Then mAppIni.BadBlockMarkAddr = -1 Else mAppIni.BadBlockMarkAddr = Val(ComboBadBlockMarkAddr.Text)
        ' The value text is read as hex. For example, "7F" becomes Val("&H7F") = 127, and "Non-FF"
        ' becomes -1.
        If ComboBadBlockMarkValue.Text = "Non-FF" Then mAppIni.BadBlockMarkValue = -1 Else mAppIni.BadBlockMarkValue = Val("&H" & ComboBadBlockMarkValue.Text)
        mAppIni.BadBlockMaxCound = Val(ComboBadBlockMaxCound.Text)
        mAppIni.BadBlockMaxByPart = CheckBoxBadBlockMaxByPart.Checked
        mAppIni.SwBit = Val(TextBoxSwBit.Text)
        mAppIni.SwByte = Val(TextBoxSwByte.Text)
        mAppIni.IntEccEnable = CheckBoxIntEccEnable.Checked
        mAppIni.IntEccMode = ComboBoxIntEccMode.SelectedIndex

        'Add for MX30_MAN_PRG_VRY_3_RETRY
        If InStr(gcAppName, "NAND_Skip_MstMx30") > 0 Then
            mAppIni.ProgramVerify = True
            mAppIni.ProgramVerifyOnce = True
            mAppIni.ProgramRetry = True
            mAppIni.ProgramRetryCount = ComboBoxProgramRetryCount.SelectedIndex + 1
        End If
        ' The OTP settings are stored only for application names containing this exact substring.
        ' Otherwise the stored values are kept.
        If InStr(gcAppName, "SpiNAND_UID_KEY_OTP_PRT_LANSATIA") > 0 Then
            mAppIni.AccessOtp = CheckBoxAccessOtp.Checked
            mAppIni.SetOtpMode = ComboBoxSetOtpMode.SelectedIndex
            ' The OTP key and address texts are parsed as hex, as they are shown; the size as decimal.
            mAppIni.SetOtpKey = ArrByteFromStrHex(TextBoxSetOtpKey.Text, "", 0, 0, False)
            mAppIni.SetOtpAddr = Val("&H" & TextBoxSetOtpAddr.Text)
            mAppIni.SetOtpSize = Val(TextBoxSetOtpSize.Text)
            mAppIni.SetOtpLock = CheckBoxSetOtpLock.Checked
        End If

    End Sub
    ''' <summary>
    ''' Returns True when nothing is reported, or when the user accepts a warning. Error checks run
    ''' one after another while tStr is empty, so the first failing one alone is shown, with no OK
    ''' button, and the result is False. Warnings can pile up and set tOkVisible so the user may
    ''' confirm. mAutoSave covers the show types saved persistently, plus any show type containing
    ''' "Mass" or "Auto". mOnceSave is False only for CheckId show types without bad-block
    ''' detection.
    ''' </summary>
    Private Function CheckAppIni() As Boolean
        Dim mAutoSave As Boolean = InStr(mShowType, "Setting") > 0 Or InStr(mShowType, "Mass") > 0 Or InStr(mShowType, "Auto") > 0
        Dim mOnceSave As Boolean = True
        If InStr(mShowType, "CheckId") > 0 And CheckBoxCheckBadBlock.Checked = False Then mOnceSave = False
        Dim tStr As String = ""
        Dim tOkVisible As Boolean = False
        If tStr = "" And mAutoSave Then
            ' At least one of the seven flow checkboxes must be ticked. Otherwise the no-flow
            ' error is reported.
            If CheckBoxCheckId.Checked = False And CheckBoxCheckBadBlock.Checked = False And CheckBoxBlank.Checked = False And CheckBoxEraseAll.Checked = False And CheckBoxProgram.Checked = False And CheckBoxVerify.Checked = False And CheckBoxEraseLast.Checked = False Then
                tStr = "没有选择烧录流程！ " & vbCrLf & "请重新选择有效值与核对确认..."
            End If
        End If
        If tStr = "" And mAutoSave Then
            ' And binds tighter than Or, so the erase part reads: EraseAll off, or EraseAll on
            ' without EraseCheckBadBlock. For example, Program on, CheckBadBlock off, EraseAll on
            ' and EraseCheckBadBlock on gives no error.
            If CheckBoxProgram.Checked = True And mAppIni.SkipBadBlockMode <> 2 Then
                If CheckBoxCheckBadBlock.Checked = False And (CheckBoxEraseAll.Checked = False Or CheckBoxEraseAll.Checked = True And CheckBoxEraseCheckBadBlock.Checked = False) Then
                    tStr = "设置错误在 [" & CheckBoxProgram.Text & "]！" & vbCrLf & "没有选择【检测坏块】！" & vbCrLf & "请重新选择..."
                End If
            ElseIf CheckBoxVerify.Checked = True And CheckBoxEraseAll.Checked = True Then
                tStr = "设置错误在 [" & CheckBoxVerify.Text & "]！" & vbCrLf & "与选择 [" & CheckBoxEraseAll.Text & "]有冲突！" & vbCrLf & "请重新选择..."
            ElseIf CheckBoxVerify.Checked = True And mAppIni.SkipBadBlockMode <> 2 Then
                If CheckBoxCheckBadBlock.Checked = False Then
                    tStr = "设置错误在 [" & CheckBoxVerify.Text & "]！" & vbCrLf & "没有选择【检测坏块】！" & vbCrLf & "请重新选择..."
                End If
            End If
        End If
        If tStr = "" And mOnceSave Then
            ' An empty mark or count field is refused, not saved as 0.
            If (ComboBadBlockMarkAddr.Text <> "Each byte" And Not IsNumeric(ComboBadBlockMarkAddr.Text)) Or (ComboBadBlockMarkValue.Text <> "Non-FF" And Not IsNumeric("&H" & ComboBadBlockMarkValue.Text)) Then tStr = "设置错误在【" & LabelBadBlockMark.Text & "】！" & vbCrLf & "请重新输入有效值与核对确认..."
            ' This runs after the mark test, so when both fail the count message replaces the mark
            ' message.
            If Not IsNumeric(ComboBadBlockMaxCound.Text) Then tStr = "设置错误在【" & LabelBadBlockMaxCound.Text & "】！" & vbCrLf & "请重新输入有效值与核对确认..."
        End If
        If tStr = "" And mOnceSave Then
            If CheckBoxStopByGoodBlocks.Checked Then
                ' OrElse keeps CInt from running on non-numeric text. The start must be 0 or less.
                ' The end may be at most one below the block count, so 1024 blocks allow an end of
                ' up to 1023.
                If Not IsNumeric(ComboGoodBlockStart.Text) OrElse Not IsNumeric(ComboGoodBlockEnd.Text) OrElse (CInt(ComboGoodBlockStart.Text) > 0 Or CInt(ComboGoodBlockEnd.Text) > CInt(mDev.SizeNandBlockSum(0) - 1)) Then
                    tStr = "设置错误在【" & LabelGoodBlocks.Text & "】！" & vbCrLf & "请重新输入有效值与核对确认..."
                End If
            End If
        End If
        If tStr = "" And mOnceSave Then
            If CheckBoxStopByBadBlockCount.Checked Then
                ' The limit is half the block count, using integer division, so 1024 blocks allow
                ' at most 512. CInt is reached only after the numeric test above passed, because a
                ' failure there leaves tStr non-empty.
                If CInt(ComboBadBlockMaxCound.Text) > CInt(mDev.SizeNandBlockSum(0) \ 2) Then
                    tStr = "设置错误在【" & LabelBadBlockMaxCound.Text & "】！" & vbCrLf & "请重新输入有效值与核对确认..."
                End If
            End If
        End If
        If tStr = "" And mOnceSave Then
            If CheckBoxStopByBadBlockCount.Checked Then
                If CInt(ComboBadBlockMaxCound.Text) > CInt(mDev.SizeNandBlockSum(0) \ 2) Then
                    tStr = "设置错误在【" & LabelBadBlockMaxCound.Text & "】！" & vbCrLf & "请重新输入有效值与核对确认..."
                End If
            End If
        End If
        If tStr = "" And mOnceSave Then
            ' This is checked whether or not AccessUserBlocks is ticked. The message offers the
            ' range 1 to block count minus 1.
            If Not IsNumeric(ComboUserBlockEnd.Text) OrElse CInt(ComboUserBlockEnd.Text) > CInt(mDev.SizeNandBlockSum(0) - 1) Then
                tStr = "选择【" & LabelUserBlock.Text & " 末块序号 = " & ComboUserBlockEnd.Text & "】，已经超出器件选型的块数目！" & vbCrLf & "请重新选择有效块序号: 1 - " & CStr(CInt(mDev.SizeNandBlockSum(0) - 1))
            End If
        End If
        ' Program without Blank gives a confirmable warning for Setting and Mass show types, with
        ' an extra line when the option StartByAuto is set. A warning here leaves tStr non-empty,
        ' so the larger warning block below is skipped.
        If tStr = "" And (InStr(mShowType, "Setting") > 0 Or InStr(mShowType, "Mass") > 0) Then
            If mOpt.StartByAuto Then
                If CheckBoxBlank.Checked = False And CheckBoxProgram.Checked Then
                    tStr = tStr & "不勾选【" & CheckBoxBlank.Text & "】，后续的自动机量产烧录操作将可能重复烧录同一个器件！" & vbCrLf
                    tStr = tStr & "【" & CheckBoxBlank.Text & "】操作是自动机量产烧录新料(空片)的必选项，用于防呆叠料。"
                    tOkVisible = True ' Ok Reprogram
                End If
            Else
                If CheckBoxBlank.Checked = False And CheckBoxProgram.Checked Then
                    tStr = tStr & "不勾选【" & CheckBoxBlank.Text & "】，后续的自动机量产烧录操作将可能重复烧录同一个器件！" & vbCrLf
                    tOkVisible = True ' Ok Reprogram
                End If
            End If
            ' The closing question is appended only when a warning was built, and it turns the
            ' text into a yes-or-no prompt.
            If tStr <> "" Then tStr = tStr & "请慎重选择与核对以上项值。按【确定】继续设置以上项值吗？"
        End If
        ' From here, every applicable warning is appended rather than stopping at the first one.
        If tStr = "" And (mAutoSave Or mOnceSave) Then
            If mAutoSave Then
                If CheckBoxCheckId.Checked = False Then
                    tStr = tStr & "不勾选【" & CheckBoxCheckId.Text & "】，将不能识别该选型芯片！" & vbCrLf
                    tOkVisible = True ' Ok Reprogram
                End If
                If CheckBoxReadUid.Visible = True Then
                    If CheckBoxReadUid.Checked = False And CheckBoxCheckId.Checked = True Then
                        tStr = tStr & "不勾选【" & CheckBoxReadUid.Text & "】，后续的量产烧录操作不读取器件UID与判断器件UID是否重复！"
                        ' The note about UID support is added only when IsUidSupport accepts the
                        ' chosen device.
                        If IsUidSupport(mDev.Device, "", 0) Then tStr = tStr & "检测到当前选型支持读取器件UID (Unique ID in OTP Region)"
                        tStr = tStr & vbCrLf
                        tOkVisible = True ' Ok Reprogram
                    End If
                End If

                If (mAppIni.AutoMode = 0 Or mAppIni.AutoMode = 1) And CheckBoxCheckBadBlock.Checked = False And (CheckBoxEraseAll.Checked = True Or CheckBoxProgram.Checked = True) Then
                    tStr = tStr & "不勾选【" & CheckBoxCheckBadBlock.Text & "】，后续的擦除与编程操作将可能把芯片的坏块标志擦掉！" & vbCrLf
                    tOkVisible = True ' Ok Reprogram
                End If

                If mOpt.StartByAuto Then
                    If mAppIni.AutoMode = 0 And CheckBoxBlank.Checked = False And CheckBoxProgram.Checked = True And (InStr(mShowType, "Setting") > 0 Or InStr(mShowType, "Mass") > 0) Then
                        tStr = tStr & "不勾选【" & CheckBoxBlank.Text & "】，后续的自动机量产烧录操作将可能重复烧录同一个器件！" & vbCrLf
                        tOkVisible = True ' Ok Reprogram
                    End If
                Else
                    If mAppIni.AutoMode = 0 And CheckBoxBlank.Checked = False And CheckBoxProgram.Checked = True And (InStr(mShowType, "Setting") > 0 Or InStr(mShowType, "Mass") > 0) Then
                        tStr = tStr & "不勾选【" & CheckBoxBlank.Text & "】，后续的自动机量产烧录操作将可能重复烧录同一个器件！" & vbCrLf
                        tOkVisible = True ' Ok Reprogram
                    End If
                End If

                If (mAppIni.AutoMode = 0 Or mAppIni.AutoMode = 1) And InStr(LCase(gcAppName), "eraselast") > 0 Then
                    If CheckBoxEraseLast.Checked = False And CheckBoxProgram.Checked = True Then
                        tStr = tStr & "不勾选【" & CheckBoxEraseLast.Text & "】，后续的烧录操作最后不执行擦除器件！" & vbCrLf
                        tOkVisible = True ' Ok Reprogram
                    End If
                End If

            End If

            ' Read show types skip the device-geometry checks and the warnings about stop and
            ' access options.
            If mOnceSave And InStr(mShowType, "Read") = 0 Then
                Dim tSwBit As Integer
                Dim tSwByte As Integer
                Dim tSwShift As Integer
                ' Default swap-bit and swap-byte values come from the page, block and size data of
                ' mDev. They are compared only when GetInitSwbit returns True.
                If GetInitSwbit(mDev.SizeNand(0), mDev.SizeNandPage(0), mDev.SizeNandBlockSum(0), mDev.BlockFormat, tSwBit, tSwByte, tSwShift) Then
                    If Val(TextBoxSwBit.Text) <> tSwBit Or Val(TextBoxSwByte.Text) <> tSwByte Then
                        tStr = tStr & "输入【" & LabelSw.Text & " = " & TextBoxSwBit.Text & "/" & TextBoxSwByte.Text & "】，与芯片规格书默认值可能不匹配！" & vbCrLf
                        tOkVisible = True ' Ok Reprogram
                    End If
                End If
                If CheckBoxIntEccEnable.Enabled Then
                    ' Internal ECC is warned about when off with no spare area, or when on while
                    ' the device has a spare area, because verify then ignores the ECC bytes that
                    ' OOB data may hold.
                    If CheckBoxIntEccEnable.Checked = False And mDev.SizeNandSpare(0) = 0 Then
                        tStr = tStr & "不勾选【" & CheckBoxIntEccEnable.Text & "】，后续的编程操作将不启用芯片内部ECC功能！" & vbCrLf
                        tOkVisible = True ' Ok Reprogram
                    ElseIf CheckBoxIntEccEnable.Checked = True And mDev.SizeNandSpare(0) > 0 Then
                        tStr = tStr & "勾选了【" & CheckBoxIntEccEnable.Text & "】，后续的编程操作将启用芯片内部ECC功能，校验操作将忽略 Internal ECC Code，这可能与所选器件/文件数据包含OOB有冲突！" & vbCrLf
                        tOkVisible = True ' Ok Reprogram
                    End If

                End If

                ' These four warnings depend only on the checkbox states. Leaving either stop
                ' option unticked, or ticking swap bits or user blocks, always adds a line to
                ' confirm.
                If CheckBoxStopByGoodBlocks.Checked = False Then
                    tStr = tStr & "不勾选【" & CheckBoxStopByGoodBlocks.Text & "】，后续的量产烧录操作不判断芯片坏块是否在此区域【" & LabelGoodBlocks.Text & " = " & ComboGoodBlockStart.Text & "-" & ComboGoodBlockEnd.Text & "】！" & vbCrLf
                    tOkVisible = True ' Ok Reprogram
                End If
                If CheckBoxStopByBadBlockCount.Checked = False Then
                    tStr = tStr & "不勾选【" & CheckBoxStopByBadBlockCount.Text & "】，后续的量产烧录操作不判断芯片坏块是否超限！" & vbCrLf
                    tOkVisible = True ' Ok Reprogram
                End If
                If CheckBoxStopBySwapBits.Checked Then
                    tStr = tStr & "勾选了【" & CheckBoxStopBySwapBits.Text & "】，校验操作将按【" & LabelSw.Text & " = 0/" & TextBoxSwByte.Text & "】！" & vbCrLf
                    tOkVisible = True ' Ok Reprogram
                End If
                If CheckBoxAccessUserBlocks.Checked Then
                    tStr = tStr & "勾选了【" & CheckBoxAccessUserBlocks.Text & "】，后续的量产烧录操作将按【" & LabelUserBlock.Text & " = " & ComboUserBlockStart.Text & "-" & ComboUserBlockEnd.Text & "】，不访问超出此区域的数据块！该项值用于测试。" & vbCrLf
                    tOkVisible = True ' Ok Reprogram
                End If
            End If
            If tStr <> "" Then tStr = tStr & "请慎重选择与核对以上项值。按【确定】继续设置以上项值吗？"
        End If

        ' The dialog is locked with its list hidden. The OK button shows only for warnings, so an
        ' error can end only in the Cancel path and a False result.
        If tStr <> "" Then
            Dim tSetting As New FormInfo
            tSetting.Text = Lang("算法设置警告！", "APP Setting Warning!")
            tSetting.Info = tStr
            tSetting.Lock = True
            tSetting.ListVisible = False
            tSetting.OkVisible = tOkVisible
            tSetting.ShowDialog()
            ' Both outcomes are logged with the full message text. Lang chooses between the
            ' Chinese and English wording.
            If tOkVisible And tSetting.Ok Then
                ReportSaveLog(Lang("算法设置警告", "APP Setting Warning") & ": " & vbCrLf & tStr & Lang(" (用户选择了【确定】操作", ", User selected [Ok]"), True, False)
            Else
                ReportSaveLog(Lang("算法设置警告", "APP Setting Warning") & ": " & vbCrLf & tStr & Lang(" (用户选择了【取消】操作", ", User selected [Cancel]"), True, False)
                ' Returning False stops the caller from treating the settings as accepted.
                Return False
            End If
        End If

        Return True
    End Function

    Private Sub ComboSpareAreaUsage_KeyPress(sender As Object, e As KeyPressEventArgs)
        ' Replacing the key with Chr(0) drops every typed character, so the combo text can change
        ' only through list selection.
        e.KeyChar = Chr(0)
    End Sub

    Private Sub ComboBadBlockMaxCound_KeyPress(sender As Object, e As KeyPressEventArgs) Handles ComboBadBlockMaxCound.KeyPress
        ' Each typed character is replaced by what GetKeyCharNumeral returns for it.
        e.KeyChar = GetKeyCharNumeral(e.KeyChar)
    End Sub
    ''' <summary>
    ''' The block-range and mark combos share one key filter, because their text is later parsed
    ''' as a number.
    ''' </summary>
    Private Sub ComboBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles ComboBadBlockMarkValue.KeyPress, ComboBadBlockMarkAddr.KeyPress, ComboGoodBlockEnd.KeyPress, ComboGoodBlockStart.KeyPress, ComboUserBlockEnd.KeyPress, ComboUserBlockStart.KeyPress
        e.KeyChar = GetKeyCharNumeral(e.KeyChar)
    End Sub

    Private Sub ComboBoxSkipBadBlockMode_KeyPress(sender As Object, e As KeyPressEventArgs) Handles ComboBoxSkipBadBlockMode.KeyPress, ComboBoxIntEccMode.KeyPress
        ' Typing is blocked in both combos, so SelectedIndex always comes from a list entry, as
        ' SaveAppIni expects.
        e.KeyChar = Chr(0)
    End Sub

    Private Sub ComboBadBlockMarkAddr_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBadBlockMarkAddr.SelectedIndexChanged
        ' With "Each byte" selected, the mark value is set to "00" and locked. SaveAppIni then
        ' stores an address of -1 and a value of 0.
        If ComboBadBlockMarkAddr.Text = "Each byte" Then
            ComboBadBlockMarkValue.Text = "00"
            ComboBadBlockMarkValue.Enabled = False
        Else
            ComboBadBlockMarkValue.Enabled = True
        End If
    End Sub


End Class
