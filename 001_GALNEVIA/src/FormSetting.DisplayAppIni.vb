' Loads the stored settings in mAppIni into the settings form's controls. mShowType picks the
' source: mass, auto and setting modes read the persistent fields, and every other mode reads the
' *Once fields with several options forced on. Stored values that fall outside the valid ranges
' for the device described by mDev are reset inside mAppIni before they are displayed. Substring
' checks on gcAppName then override enabled, visible and checked states. Those checks come last,
' so they win over the general logic above them.
Imports UP2013Module

Partial Public Class FormSetting
    Inherits System.Windows.Forms.Form

    Private Sub DisplayAppIni()
        ' InStr returns 0 when the text is absent. Any show type containing "MassProgram",
        ' "AutoProgram" or "Setting" takes this branch; every other type takes the one-off branch
        ' below.
        If InStr(mShowType, "MassProgram") > 0 Or InStr(mShowType, "AutoProgram") > 0 Or InStr(mShowType, "Setting") > 0 Then
            LabelMass.Text = "该页用于烧录和量产, 请根据操作要求选择相应的操作流程与选项参数。"
            CheckBoxCheckBadBlock.Text = "检测坏块(新料须勾选)"

            ' The value is reset inside mAppIni itself, not only on screen. SelectedIndex throws
            ' ArgumentOutOfRangeException for an index past the item list, which is why the reset
            ' happens before the assignment.
            If mAppIni.ProNo < 0 Or mAppIni.ProNo > 16 Then mAppIni.ProNo = 0
            If mAppIni.AdNo < 0 Or mAppIni.AdNo > mRep.Md Then mAppIni.AdNo = 0
            ComboBoxProNo.SelectedIndex = mAppIni.ProNo
            ComboBoxAdNo.SelectedIndex = mAppIni.AdNo

            CheckBoxCheckId.Checked = mAppIni.CheckId
            CheckBoxCheckBadBlock.Checked = mAppIni.CheckBadBlock
            CheckBoxCheckBadBlockByOne.Checked = mAppIni.CheckBadBlockByOne
            ' The by-one option can only be ticked while the parent bad-block check is ticked.
            CheckBoxCheckBadBlockByOne.Enabled = CheckBoxCheckBadBlock.Checked

            CheckBoxBlank.Checked = mAppIni.Blank
            ' Values map as 0 to item 0 and 1 to item 1. Any other value, including negatives or
            ' 5, maps to item 2.
            If mAppIni.BlankBlocks = 0 Then
                ComboBoxBlankBlocks.SelectedIndex = 0
            ElseIf mAppIni.BlankBlocks = 1 Then
                ComboBoxBlankBlocks.SelectedIndex = 1
            Else
                ComboBoxBlankBlocks.SelectedIndex = 2
            End If
            ' The block-count combo is disabled in both branches, so it is never editable here.
            ' Only the stop/erase choice follows the blank checkbox.
            If CheckBoxBlank.Checked Then
                ComboBoxBlankBlocks.Enabled = False
                RadioButtonBlankStop.Enabled = True
                RadioButtonBlankErase.Enabled = True
            Else
                ComboBoxBlankBlocks.Enabled = False
                RadioButtonBlankStop.Enabled = False
                RadioButtonBlankErase.Enabled = False
            End If
            ' When BlankErase is False, Stop is selected.
            If mAppIni.BlankErase Then
                RadioButtonBlankErase.Checked = True
            Else
                RadioButtonBlankStop.Checked = True
            End If

            CheckBoxEraseAll.Checked = mAppIni.EraseAll
            CheckBoxEraseCheckBadBlock.Checked = mAppIni.EraseCheckBadBlock
            CheckBoxEraseCheckBadBlockByOne.Checked = mAppIni.EraseCheckBadBlockByOne
            CheckBoxEraseCheckBadBlockByOne.Enabled = CheckBoxEraseCheckBadBlock.Checked
            CheckBoxEraseBlank.Checked = mAppIni.EraseBlank
            ' The erase sub-options are usable only under erase-all. This step replaces the by-one
            ' enable state set just above with one that also requires erase-all.
            If CheckBoxEraseAll.Checked Then
                CheckBoxEraseCheckBadBlock.Enabled = True
                CheckBoxEraseBlank.Enabled = True
                CheckBoxEraseCheckBadBlockByOne.Enabled = CheckBoxEraseCheckBadBlock.Checked
            Else
                CheckBoxEraseCheckBadBlock.Enabled = False
                CheckBoxEraseBlank.Enabled = False
                CheckBoxEraseCheckBadBlockByOne.Enabled = False
            End If

            CheckBoxProgram.Checked = mAppIni.Program
            CheckBoxVerify.Checked = mAppIni.Verify
            ' The check lower-cases the application name before matching. Without "eraselast" in
            ' the name, the option shows off with count index 0, but the stored EraseLast values
            ' are left unchanged.
            If InStr(LCase(gcAppName), "eraselast") > 0 Then
                CheckBoxEraseLast.Checked = mAppIni.EraseLast
                ComboBoxEraseLastCount.SelectedIndex = mAppIni.EraseLastCount
            Else
                CheckBoxEraseLast.Checked = False
                ComboBoxEraseLastCount.SelectedIndex = 0
            End If

            ComboBoxSkipBadBlockMode.SelectedIndex = mAppIni.SkipBadBlockMode

            CheckBoxProgram.Text = Lang("编程", "Program")
            CheckBoxProgramVerify.Text = "逐块校验"
            ' The per-block verify box is not read from storage. Skip mode 2 clears it, and any
            ' other mode ticks it.
            If mAppIni.SkipBadBlockMode = 2 Then
                CheckBoxProgramVerify.Checked = False
            Else
                CheckBoxProgramVerify.Checked = True
            End If
            ' With an image name set and VerifyA true, the verify box is ticked even though Verify
            ' is false. mAppIni.Verify itself stays false.
            If mOpt.ImageName <> "" And Not mAppIni.Verify And mAppIni.VerifyA Then
                CheckBoxVerify.Checked = True
            End If
        Else
            ' One-off operations such as read or verify. The label states that changes on this
            ' page do not affect programming or mass production.
            LabelMass.Text = "该页的【" + GroupBoxFlow.Text + "】参数改动, 不影响烧录和量产。"
            CheckBoxCheckBadBlock.Text = "检测坏块"

            If mAppIni.ProNoOnce < 0 Or mAppIni.ProNoOnce > 16 Then mAppIni.ProNoOnce = 0
            ' An out-of-range value defaults to 1 for read modes and to 0 otherwise.
            If mAppIni.AdNoOnce < 0 Or mAppIni.AdNoOnce > mRep.Md Then
                If InStr(mShowType, "Read") > 0 Then
                    mAppIni.AdNoOnce = 1
                Else
                    mAppIni.AdNoOnce = 0
                End If
            End If
            ComboBoxProNo.SelectedIndex = mAppIni.ProNoOnce
            ComboBoxAdNo.SelectedIndex = mAppIni.AdNoOnce

            CheckBoxCheckId.Checked = mAppIni.CheckIdOnce
            CheckBoxCheckBadBlock.Checked = mAppIni.CheckBadBlockOnce
            CheckBoxCheckBadBlockByOne.Checked = mAppIni.CheckBadBlockOnceByOne
            CheckBoxCheckBadBlockByOne.Enabled = CheckBoxCheckBadBlock.Checked

            ' Blank check, erase-all and program are forced on whatever was stored. Only the ID
            ' check, bad-block and erase sub-options come from the *Once fields.
            CheckBoxBlank.Checked = True
            RadioButtonBlankStop.Checked = True
            CheckBoxEraseAll.Checked = True
            CheckBoxProgram.Checked = True
            ' In read modes the same two checkboxes are relabelled, so the program-verify box
            ' stands for skipping bad blocks.
            If InStr(mShowType, "Read") > 0 Then ''读取
                CheckBoxProgram.Text = "读取"
                CheckBoxProgramVerify.Text = "跳过坏块"
                CheckBoxProgram.Checked = True
                ' Skip mode 2 overrides the CheckBadBlockOnce value loaded above. For example,
                ' mode 2 in a read clears the bad-block, by-one and skip boxes whatever was
                ' stored.
                If mAppIni.SkipBadBlockMode = 2 Then
                    CheckBoxCheckBadBlock.Checked = False
                    CheckBoxCheckBadBlockByOne.Enabled = False
                    CheckBoxProgramVerify.Checked = False
                Else
                    CheckBoxCheckBadBlock.Checked = mAppIni.CheckBadBlockOnce
                    CheckBoxCheckBadBlockByOne.Enabled = CheckBoxCheckBadBlock.Checked
                    CheckBoxProgramVerify.Checked = mAppIni.ProgramVerifyOnce
                End If
            Else
                CheckBoxProgram.Text = "编程"
                CheckBoxProgramVerify.Text = "逐块校验"
                If mAppIni.SkipBadBlockMode = 2 Then
                    CheckBoxCheckBadBlock.Checked = False
                    CheckBoxCheckBadBlockByOne.Enabled = False
                    CheckBoxProgramVerify.Checked = False
                Else
                    CheckBoxCheckBadBlock.Checked = mAppIni.CheckBadBlockOnce
                    CheckBoxCheckBadBlockByOne.Enabled = CheckBoxCheckBadBlock.Checked
                    CheckBoxProgramVerify.Checked = True
                End If
            End If

            ' The blank-check sub-options are locked here, with Stop selected, even though the
            ' blank checkbox itself is forced on.
            ComboBoxBlankBlocks.Enabled = False
            RadioButtonBlankStop.Enabled = False
            RadioButtonBlankErase.Enabled = False

            RadioButtonBlankStop.Checked = True
            CheckBoxEraseCheckBadBlock.Checked = mAppIni.EraseCheckBadBlockOnce
            CheckBoxEraseCheckBadBlockByOne.Checked = mAppIni.EraseCheckBadBlockOnceByOne
            CheckBoxEraseCheckBadBlockByOne.Enabled = CheckBoxEraseCheckBadBlock.Checked
            CheckBoxEraseBlank.Checked = mAppIni.EraseBlankOnce
            ' Both erase sub-options stay enabled because erase-all is always forced on in this
            ' branch.
            CheckBoxEraseCheckBadBlock.Enabled = True
            CheckBoxEraseBlank.Enabled = True

            CheckBoxVerify.Checked = mAppIni.VerifyOnce
            ComboBoxSkipBadBlockMode.SelectedIndex = mAppIni.SkipBadBlockMode

            ' Same name gate as in the mass branch, but here it reads the *Once values.
            If InStr(LCase(gcAppName), "eraselast") > 0 Then
                CheckBoxEraseLast.Checked = mAppIni.EraseLastOnce
                ComboBoxEraseLastCount.SelectedIndex = mAppIni.EraseLastCountOnce
            Else
                CheckBoxEraseLast.Checked = False
                ComboBoxEraseLastCount.SelectedIndex = 0
            End If
        End If

        ' AutoMode is recomputed from GetAutoModeByFlow and written back, replacing the stored
        ' value. Values 0, 1 and 2 each tick one radio; any other value ticks none.
        mAppIni.AutoMode = GetAutoModeByFlow()
        rbtFlowNewProgram.Checked = mAppIni.AutoMode = 0
        rbtFlowReProgram.Checked = mAppIni.AutoMode = 1
        rbtFlowQcVerify.Checked = mAppIni.AutoMode = 2

        CheckBoxStopByCId.Checked = mAppIni.StopByCid
        CheckBoxStopByNgCont.Checked = mAppIni.StopByNgCont
        ' Keeps the value in 0 to 9 before it is used as the combo index.
        If mAppIni.StopByNgContMax < 0 Then mAppIni.StopByNgContMax = 0
        If mAppIni.StopByNgContMax > 9 Then mAppIni.StopByNgContMax = 9
        ComboBoxStopByNgContMax.SelectedIndex = mAppIni.StopByNgContMax
        CheckBoxStopByGoodBlocks.Checked = mAppIni.StopByGoodBlocks
        CheckBoxStopByBadBlockCount.Checked = mAppIni.StopByBadBlockCount
        CheckBoxStopBySwapBits.Checked = mAppIni.StopBySwapBits


        CheckBoxAccessUserBlocks.Checked = mAppIni.AccessUserBlocks
        CheckBoxWriteBlankBlock.Checked = mAppIni.WriteBlankBlock
        CheckBoxWriteBlankPage.Checked = mAppIni.WriteBlankPage

        Dim iText As String = ""

        GroupBoxSetting.Text = Lang("烧录设置", "Settings")

        ' The preset lists are loaded with the value as stored. Each combo's Text is set again
        ' further down, after clamping, so the corrected value is what appears.
        Dim iList() As String = {"0", "8", "64", "128", "256", "512"}
        SetComboBoxItems(ComboUserBlockStart, iList, CStr(mAppIni.UserBlockStart))
        iList = {"0", "7", "63", "127", "255", "511", "1023"}
        SetComboBoxItems(ComboUserBlockEnd, iList, CStr(mAppIni.UserBlockEnd))

        iList = {"0"}
        SetComboBoxItems(ComboGoodBlockStart, iList, CStr(mAppIni.GoodBlockStart(0)))
        iList = {"0", "1", "6", "19", "255"}
        SetComboBoxItems(ComboGoodBlockEnd, iList, CStr(mAppIni.GoodBlockEnd(0)))
        iList = {"517", "1024", "2048", "4096", "8192", "16384"}
        SetComboBoxItems(ComboBadBlockMarkAddr, iList, CStr(mAppIni.BadBlockMarkAddr))
        ' A count outside [0, block count) becomes one twentieth of the blocks, using integer
        ' division. For example, 1024 blocks gives 51 and 2048 gives 102. This runs before its
        ' combo is filled, so that combo receives the corrected value.
        If mAppIni.BadBlockMaxCound < 0 Or mAppIni.BadBlockMaxCound >= CInt(mDev.SizeNandBlockSum(0)) Then
            mAppIni.BadBlockMaxCound = CInt(mDev.SizeNandBlockSum(0) \ 20)
        End If
        iList = {"0", "10", "20", "30", "41", "82"}
        SetComboBoxItems(ComboBadBlockMaxCound, iList, CStr(mAppIni.BadBlockMaxCound))

        ' A start outside the device resets to 0. A bad end resets to the last block, so 1024
        ' blocks gives 1023. A bad good-block end resets to 0, not to the last block.
        If mAppIni.UserBlockStart < 0 Or mAppIni.UserBlockStart >= CInt(mDev.SizeNandBlockSum(0)) Then mAppIni.UserBlockStart = 0
        If mAppIni.UserBlockEnd < 0 Or mAppIni.UserBlockEnd >= CInt(mDev.SizeNandBlockSum(0)) Then mAppIni.UserBlockEnd = CInt(mDev.SizeNandBlockSum(0) - 1)
        ComboUserBlockStart.Text = CStr(mAppIni.UserBlockStart)
        ComboUserBlockEnd.Text = CStr(mAppIni.UserBlockEnd)
        If mAppIni.GoodBlockStart(0) < 0 Or mAppIni.GoodBlockStart(0) >= CInt(mDev.SizeNandBlockSum(0)) Then mAppIni.GoodBlockStart(0) = 0
        If mAppIni.GoodBlockEnd(0) < 0 Or mAppIni.GoodBlockEnd(0) >= CInt(mDev.SizeNandBlockSum(0)) Then mAppIni.GoodBlockEnd(0) = 0
        ComboGoodBlockStart.Text = CStr(mAppIni.GoodBlockStart(0))
        ComboGoodBlockEnd.Text = CStr(mAppIni.GoodBlockEnd(0))

        ' The mark address must lie in [512, page size), otherwise it becomes the main-area size.
        ' For example, with a 2112-byte page and a 2048-byte main area, a stored 4096 becomes
        ' 2048.
        If mAppIni.BadBlockMarkAddr < 512 Or mAppIni.BadBlockMarkAddr >= CInt(mDev.SizeNandPage(0)) Then mAppIni.BadBlockMarkAddr = CInt(mDev.SizeNandMain(0))
        ComboBadBlockMarkAddr.Text = CStr(mAppIni.BadBlockMarkAddr)
        ' Valid values run from -1 to 255. -1 shows as "Non-FF", and every other value is passed
        ' through Hex00 as a byte.
        If mAppIni.BadBlockMarkValue < -1 Or mAppIni.BadBlockMarkValue >= 256 Then mAppIni.BadBlockMarkValue = 0
        If mAppIni.BadBlockMarkValue = -1 Then
            ComboBadBlockMarkValue.Text = "Non-FF"
        Else
            ComboBadBlockMarkValue.Text = Hex00(CByte(mAppIni.BadBlockMarkValue))
        End If
        ComboBadBlockMaxCound.Text = CStr(mAppIni.BadBlockMaxCound)
        CheckBoxBadBlockMaxByPart.Checked = mAppIni.BadBlockMaxByPart
        ' Per-part maximum is offered only when the first file name ends in ".SMT", compared
        ' case-insensitively. Otherwise it shows unchecked, though mAppIni.BadBlockMaxByPart is
        ' not changed.
        If mOpt.FileName IsNot Nothing Then
            If UCase(Strings.Right(mOpt.FileName(0), 4)) = ".SMT" Then
                CheckBoxBadBlockMaxByPart.Enabled = True
            Else
                CheckBoxBadBlockMaxByPart.Enabled = False
            End If
        Else
            CheckBoxBadBlockMaxByPart.Enabled = False
        End If
        If Not CheckBoxBadBlockMaxByPart.Enabled Then CheckBoxBadBlockMaxByPart.Checked = False

        TextBoxSwBit.Text = CStr(mAppIni.SwBit)
        TextBoxSwByte.Text = CStr(mAppIni.SwByte)
        ' "X" means there is no format to compare. For "4/512+20" the parts are "4" and "512+20",
        ' then "512" and "20". A maximum equal to 20 gets a caret on its label, and bits "4" with
        ' bytes "512" mark the swap label. For "4/512" the two parts are compared with the bit and
        ' byte boxes directly.
        If mDev.BlockFormat <> "X" Then
            Dim tList() As String, ParaArr() As String
            tList = Split(mDev.BlockFormat, "/")
            If tList.Length >= 2 Then
                ParaArr = Split(tList(1), "+")
                If ParaArr.Length >= 2 Then
                    If CInt(ParaArr(1)) = mAppIni.BadBlockMaxCound Then
                        LabelBadBlockMaxCound.Text = "允许的坏块最大数目(Dec)^"
                    End If
                    If tList(0) = TextBoxSwBit.Text And ParaArr(0) = TextBoxSwByte.Text Then
                        LabelSw.Text = "比特反转容错率(bits / bytes)^"
                    End If
                Else
                    If tList(0) = TextBoxSwBit.Text And tList(1) = TextBoxSwByte.Text Then
                        LabelSw.Text = "比特反转容错率(bits / bytes)^"
                    End If
                End If
            End If
        End If

        ' An "ECCB001" name in the upper-cased application name locks internal ECC off at mode 0
        ' on screen only. The stored IntEcc values stay as they were.
        If InStr(UCase(gcAppName), "ECCB001") > 0 Then
            PanelIntEcc.Enabled = False
            CheckBoxIntEccEnable.Checked = False
            ComboBoxIntEccMode.SelectedIndex = 0
        Else
            PanelIntEcc.Enabled = True
            CheckBoxIntEccEnable.Checked = mAppIni.IntEccEnable
            ComboBoxIntEccMode.SelectedIndex = mAppIni.IntEccMode
        End If

        If InStr(LCase(gcAppName), "eraselast") > 0 Then
            PanelEraseLast.Visible = True
            CheckBoxEraseLast.Visible = True
            ComboBoxEraseLastCount.Visible = True
        Else
            PanelEraseLast.Visible = False
            CheckBoxEraseLast.Visible = False
            ComboBoxEraseLastCount.Visible = False
        End If

        PanelOptionBlankWrite.Visible = False

        ' These enable rules run after every checkbox above is set, so they follow the final
        ' states. CheckBoxReadUid is not set here, so its state comes from elsewhere. The swap-bit
        ' panel is enabled only while its stop option is unticked.
        CheckBoxStopByCId.Enabled = CheckBoxCheckId.Checked And CheckBoxReadUid.Checked
        ComboUserBlockEnd.Enabled = CheckBoxAccessUserBlocks.Checked
        ComboGoodBlockStart.Enabled = CheckBoxStopByGoodBlocks.Checked
        ComboGoodBlockEnd.Enabled = CheckBoxStopByGoodBlocks.Checked
        PanelBadBlockMax.Enabled = CheckBoxStopByBadBlockCount.Checked
        PanelSwBit.Enabled = Not CheckBoxStopBySwapBits.Checked
        ' This name check is case-sensitive, unlike the eraselast one. It locks the setting groups
        ' and forces internal ECC on at mode 0. Read modes still get the bad-block check, but
        ' skipping bad blocks is cleared.
        If InStr(gcAppName, "NAND_RTL8735B_AP2") > 0 Then
            PanelBBM.Enabled = False
            PanelOptionStop.Enabled = False
            CheckBoxIntEccEnable.Enabled = False
            GroupBoxSetting.Enabled = False
            PanelIntEcc.Enabled = False
            CheckBoxIntEccEnable.Checked = True
            ComboBoxIntEccMode.SelectedIndex = 0
            If InStr(mShowType, "Read") > 0 Then
                CheckBoxCheckBadBlock.Checked = mAppIni.CheckBadBlockOnce
                CheckBoxCheckBadBlock.Enabled = True
                CheckBoxCheckBadBlockByOne.Enabled = CheckBoxCheckBadBlock.Checked
                CheckBoxProgramVerify.Checked = False
            End If
        End If

        PanelOptionStopByNgCont.Visible = False

        ' The three name checks are exclusive, so only the first match applies. Each one disables
        ' the ECC panel and hides the per-part maximum.
        If InStr(gcAppName, "NAND_Partition") > 0 Then
            PanelIntEcc.Enabled = False
            CheckBoxBadBlockMaxByPart.Visible = False
        ElseIf InStr(gcAppName, "NAND_Hard_Copy") > 0 Then
            PanelIntEcc.Enabled = False
            CheckBoxBadBlockMaxByPart.Visible = False
        ElseIf InStr(gcAppName, "NAND_Skip") > 0 Then
            PanelIntEcc.Enabled = False
            CheckBoxBadBlockMaxByPart.Visible = False
        End If
        ' Names containing "NAND_Skip_MstMx30" also contain "NAND_Skip", so the branch above
        ' applies as well. The retry count is stored starting at 1, so a count of 3 selects item
        ' 2, and a stored 0 gives -1, which clears the selection.
        If InStr(gcAppName, "NAND_Skip_MstMx30") > 0 Then
            CheckBoxProgramVerify.Checked = True
            CheckBoxProgramVerify.Enabled = False

            PanelProgramRetry.Visible = True
            CheckBoxProgramRetry.Checked = True
            CheckBoxProgramRetry.Enabled = False
            ComboBoxProgramRetryCount.SelectedIndex = mAppIni.ProgramRetryCount - 1
        End If

        ' This branch writes SpareChipEnable and SpareEnableSize into mAppIni, so showing the form
        ' changes those settings for these applications.
        If InStr(gcAppName, "NAND_ECC_SNA") > 0 Or InStr(gcAppName, "NAND_SMT") > 0 Then
            mAppIni.SpareChipEnable = False
            mAppIni.SpareEnableSize = 0
            CheckBoxStopBySwapBits.Enabled = False
            PanelSwBit.Enabled = False
            PanelIntEcc.Enabled = False
        End If
        If InStr(gcAppName, "NAND_SMT") > 0 Then
            GroupBoxSetting.Enabled = False
        End If

        ' "Mass" and "Auto" also match "MassProgram" and "AutoProgram". Reading may access memory
        ' but not OTP, and only mass, auto and setting may set or lock OTP. The key is shown
        ' through ArrByteToStrHex and the address through Hex, which adds no prefix.
        If InStr(gcAppName, "SpiNAND_UID_KEY_OTP_PRT_LANSATIA") > 0 Then
            PanelAccessOtp.Enabled = (InStr(mShowType, "Mass") > 0 Or InStr(mShowType, "Auto") > 0 Or InStr(mShowType, "Setting") > 0 Or InStr(mShowType, "Verify") > 0 Or InStr(mShowType, "Blank") > 0)
            PanelAccessMemory.Enabled = (InStr(mShowType, "Mass") > 0 Or InStr(mShowType, "Auto") > 0 Or InStr(mShowType, "Setting") > 0 Or InStr(mShowType, "Verify") > 0 Or InStr(mShowType, "Blank") > 0 Or InStr(mShowType, "Read") > 0)
            PanelSetOtp.Enabled = (InStr(mShowType, "Mass") > 0 Or InStr(mShowType, "Auto") > 0 Or InStr(mShowType, "Setting") > 0)
            PanelLockOtp.Enabled = PanelSetOtp.Enabled
            CheckBoxAccessOtp.Checked = mAppIni.AccessOtp
            CheckBoxSetOtpLock.Checked = mAppIni.SetOtpLock
            TextBoxSetOtpKey.Text = ArrByteToStrHex(mAppIni.SetOtpKey, "", 0, 0, True, False)
            ComboBoxSetOtpMode.SelectedIndex = mAppIni.SetOtpMode
            TextBoxSetOtpAddr.Text = Hex(mAppIni.SetOtpAddr)
            TextBoxSetOtpSize.Text = CStr(mAppIni.SetOtpSize)
        End If
    End Sub
End Class
