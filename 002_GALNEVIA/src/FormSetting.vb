' Loads the programming settings held in mAppIni into this form's controls, writes them back, and
' validates them before they are kept. DisplayAppIni and SaveAppIni make the same split on
' mShowType: the mass, auto and setting modes use the persistent fields (ProNo, CheckId, EraseAll
' …), and every other mode uses the matching "Once" fields, so a one-off operation leaves the
' production settings alone. Both methods take their limits from mDev (block count, page and main
' sizes, block format, device type) and switch features by substrings of gcAppName. CheckAppIni
' reads the controls directly but takes SkipBadBlockMode from mAppIni, so its result depends on
' whether SaveAppIni has already stored the combo's value. Option Compare Text makes the plain
' string comparisons below, such as "Each byte" and "Non-FF", case-insensitive.
Option Compare Text
Imports Flash848Pro.ModuleMemory
Imports System
Imports System.Runtime.InteropServices
Imports GALNEVIA.ModuleApp
Imports GALNEVIA.ModuleCommon
Partial Public Class FormSetting
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Clamps out-of-range stored values, then shows them, so mAppIni itself is corrected and not
    ''' just the display. The mode branch fills the flow options, and the part after it fills the
    ''' block, bad-block, bit-flip and ECC options shared by all modes.
    ''' </summary>
    Private Sub DisplayAppIni()
        ' InStr with CompareMethod.Text is a case-insensitive substring test, so any mShowType
        ' containing one of the three words, such as "AutoProgramEx", selects the persistent
        ' fields.
        If InStr(mShowType, "MassProgram", CompareMethod.Text) > 0 Or InStr(mShowType, "AutoProgram", CompareMethod.Text) > 0 Or InStr(mShowType, "Setting", CompareMethod.Text) > 0 Then
            LabelMass.Text = "该页用于烧录和量产, 请根据操作要求选择相应的操作流程与选项参数。(V3.2.11.10)"
            CheckBoxCheckBadBlock.Text = "检测坏块(新料须勾选)"

            ' The stored indexes become SelectedIndex values, and a ComboBox throws
            ' ArgumentOutOfRangeException for an index outside its items, so bad values fall back
            ' to 0 first; AdNo is bounded by mDev.Md.
            If mAppIni.ProNo < 0 Or mAppIni.ProNo > 16 Then mAppIni.ProNo = 0
            If mAppIni.AdNo < 0 Or mAppIni.AdNo > mDev.Md Then mAppIni.AdNo = 0
            ComboBoxProNo.SelectedIndex = mAppIni.ProNo
            ComboBoxAdNo.SelectedIndex = mAppIni.AdNo

            CheckBoxCheckId.Checked = mAppIni.CheckId
            CheckBoxCheckBadBlock.Checked = mAppIni.CheckBadBlock
            CheckBoxCheckBadBlockByOne.Checked = mAppIni.CheckBadBlockByOne
            CheckBoxCheckBadBlockByOne.Enabled = CheckBoxCheckBadBlock.Checked
            CheckBoxBlank.Checked = mAppIni.Blank
            ' SaveAppIni stores the three choices as 0, 1 and 8, so every value other than 0 or 1,
            ' including 8, maps to the third item.
            If mAppIni.BlankBlocks = 0 Then
                ComboBoxBlankBlocks.SelectedIndex = 0
            ElseIf mAppIni.BlankBlocks = 1 Then
                ComboBoxBlankBlocks.SelectedIndex = 1
            Else
                ComboBoxBlankBlocks.SelectedIndex = 2
            End If
            ' The stop/erase radios follow the blank check, while the block-count combo stays
            ' disabled in both cases.
            If CheckBoxBlank.Checked Then
                ComboBoxBlankBlocks.Enabled = False
                RadioButtonBlankStop.Enabled = True
                RadioButtonBlankErase.Enabled = True
            Else
                ComboBoxBlankBlocks.Enabled = False
                RadioButtonBlankStop.Enabled = False
                RadioButtonBlankErase.Enabled = False
            End If
            If mAppIni.BlankErase Then
                RadioButtonBlankErase.Checked = True
            Else
                RadioButtonBlankStop.Checked = True
            End If
            CheckBoxErase.Checked = mAppIni.EraseAll
            CheckBoxEraseCheckBadBlock.Checked = mAppIni.EraseCheckBadBlock
            CheckBoxEraseCheckBadBlockByOne.Checked = mAppIni.EraseCheckBadBlockByOne
            CheckBoxEraseCheckBadBlockByOne.Enabled = CheckBoxEraseCheckBadBlock.Checked
            CheckBoxEraseBlank.Checked = mAppIni.EraseBlank
            If CheckBoxErase.Checked Then
                CheckBoxEraseCheckBadBlock.Enabled = True
                CheckBoxEraseBlank.Enabled = True
            Else
                CheckBoxEraseCheckBadBlock.Enabled = False
                CheckBoxEraseBlank.Enabled = False
            End If
            CheckBoxProgram.Checked = mAppIni.Program
            CheckBoxVerify.Checked = mAppIni.Verify
            ' EraseLast is only honoured when gcAppName contains "eraselast" in any case;
            ' otherwise the box is cleared. The same test decides at the end whether the box is
            ' visible at all.
            If InStr(LCase(gcAppName), "eraselast") > 0 Then
                CheckBoxEraseLast.Checked = mAppIni.EraseLast
            Else
                CheckBoxEraseLast.Checked = False
            End If

            ' The stored mode is not clamped here. A name containing Partition_Ecc0bitP1 forces
            ' index 1, and because SaveAppIni reads the combo, saving stores that 1.
            ComboBoxSkipBadBlockMode.SelectedIndex = mAppIni.SkipBadBlockMode
            If InStr(gcAppName, "Partition_Ecc0bitP1") > 0 Then ComboBoxSkipBadBlockMode.SelectedIndex = 1
            CheckBoxProgram.Text = "编程"
            CheckBoxProgramVerify.Text = "逐块校验"
            ' In this branch the stored ProgramVerify is not loaded; the box is derived from the
            ' mode, and mode 2 clears it.
            If mAppIni.SkipBadBlockMode = 2 Then
                CheckBoxProgramVerify.Checked = False
            Else
                CheckBoxProgramVerify.Checked = True
            End If
            If InStr(LCase(gcAppName), "eraselast") > 0 Then
                CheckBoxEraseLast.Checked = mAppIni.EraseLast
            End If

        Else
            ' One-off modes (anything else, such as read or single program) work on the Once
            ' fields.
            LabelMass.Text = "该页的参数改动, 不影响烧录和量产。"
            CheckBoxCheckBadBlock.Text = "检测坏块"

            If mAppIni.ProNoOnce < 0 Or mAppIni.ProNoOnce > 16 Then mAppIni.ProNoOnce = 0
            ' The valid range here is 0..4. A read mode falls back to 1 and others to 0, matching
            ' SaveAppIni, which turns a read mode's 0 into 1.
            If mAppIni.AdNoOnce < 0 Or mAppIni.AdNoOnce > 4 Then
                If InStr(mShowType, "Read", CompareMethod.Text) > 0 Then
                    mAppIni.AdNoOnce = 1
                Else
                    mAppIni.AdNoOnce = 0
                End If
            End If
            ComboBoxProNo.SelectedIndex = mAppIni.ProNoOnce
            ComboBoxAdNo.SelectedIndex = mAppIni.AdNoOnce

            ' These four boxes get fixed defaults in one-off modes rather than stored values.
            CheckBoxBlank.Checked = True
            RadioButtonBlankStop.Checked = True
            CheckBoxErase.Checked = True
            CheckBoxProgram.Checked = True
            If InStr(mShowType, "CheckId", CompareMethod.Text) > 0 Then
                CheckBoxCheckId.Text = "检查器件 ID"
            Else
                CheckBoxCheckId.Text = "检查器件 (ID不符终止操作)"
            End If
            CheckBoxCheckId.Checked = mAppIni.CheckIdOnce
            CheckBoxCheckBadBlock.Checked = mAppIni.CheckBadBlockOnce
            CheckBoxCheckBadBlockByOne.Checked = mAppIni.CheckBadBlockOnceByOne
            CheckBoxCheckBadBlockByOne.Enabled = CheckBoxCheckBadBlock.Checked
            If InStr(mShowType, "Read", CompareMethod.Text) > 0 Then
                CheckBoxProgram.Text = "读取"
                CheckBoxProgramVerify.Text = "跳过坏块"
                CheckBoxProgram.Checked = True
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
                If InStr(LCase(gcAppName), "eraselast") > 0 Then
                    CheckBoxEraseLast.Checked = mAppIni.EraseLastOnce
                End If
            End If

            ' BlankBlocksOnce uses the same 0/1/other mapping as BlankBlocks.
            If mAppIni.BlankBlocksOnce = 0 Then
                ComboBoxBlankBlocks.SelectedIndex = 0
            ElseIf mAppIni.BlankBlocksOnce = 1 Then
                ComboBoxBlankBlocks.SelectedIndex = 1
            Else
                ComboBoxBlankBlocks.SelectedIndex = 2
            End If
            If mAppIni.BlankBlocksOnce = 0 Then
                ComboBoxBlankBlocks.SelectedIndex = 0
            ElseIf mAppIni.BlankBlocksOnce = 1 Then
                ComboBoxBlankBlocks.SelectedIndex = 1
            Else
                ComboBoxBlankBlocks.SelectedIndex = 2
            End If
            ' In one-off modes the blank options are always locked, with "stop" selected.
            ComboBoxBlankBlocks.Enabled = False
            RadioButtonBlankStop.Enabled = False
            RadioButtonBlankErase.Enabled = False
            RadioButtonBlankStop.Checked = True
            CheckBoxEraseCheckBadBlock.Checked = mAppIni.EraseCheckBadBlockOnce
            CheckBoxEraseCheckBadBlockByOne.Checked = mAppIni.EraseCheckBadBlockOnceByOne
            CheckBoxEraseCheckBadBlockByOne.Enabled = CheckBoxEraseCheckBadBlock.Checked
            CheckBoxEraseBlank.Checked = mAppIni.EraseBlankOnce
            CheckBoxEraseCheckBadBlock.Enabled = True
            CheckBoxEraseBlank.Enabled = True
            CheckBoxVerify.Checked = mAppIni.VerifyOnce

            ComboBoxSkipBadBlockMode.SelectedIndex = mAppIni.SkipBadBlockMode
            If InStr(gcAppName, "Partition_Ecc0bitP1") > 0 Then ComboBoxSkipBadBlockMode.SelectedIndex = 1
            If InStr(LCase(gcAppName), "eraselast") > 0 Then
                CheckBoxEraseLast.Checked = mAppIni.EraseLastOnce
            Else
                CheckBoxEraseLast.Checked = False
            End If

        End If
        ' From here on both modes load the same fields.
        CheckBoxStopByGoodBlocks.Checked = mAppIni.StopByGoodBlocks
        CheckBoxStopByBadBlockCount.Checked = mAppIni.StopByBadBlockCount
        CheckBoxStopBySwapBits.Checked = mAppIni.StopBySwapBits
        CheckBoxAccessUserBlocks.Checked = mAppIni.AccessUserBlocks
        CheckBoxWriteBlankBlock.Checked = mAppIni.WriteBlankBlock
        CheckBoxWriteBlankPage.Checked = mAppIni.WriteBlankPage

        Dim mStr = ""
        Dim ValuesTemp() As String
        ValuesTemp = {"0", "8", "64", "128", "256", "512"}
        ' Each numeric combo gets a fixed list of preset values together with the stored value as
        ' text.
        SetComboBoxItems(ComboUserBlockStart, ValuesTemp, mAppIni.UserBlockStart.ToString)
        ValuesTemp = {"0", "7", "63", "127", "255", "511", "1023"}
        SetComboBoxItems(ComboUserBlockEnd, ValuesTemp, mAppIni.UserBlockEnd.ToString)
        ValuesTemp = {"0"}
        SetComboBoxItems(ComboGoodBlockStart, ValuesTemp, mAppIni.GoodBlockStart(0).ToString)
        ValuesTemp = {"0", "1", "6", "9", "255"}
        SetComboBoxItems(ComboGoodBlockEnd, ValuesTemp, mAppIni.GoodBlockEnd(0).ToString)
        ValuesTemp = {"517", "1024", "2048", "4096", "8192", "16384"}
        SetComboBoxItems(ComboBadBlockMarkAddr, ValuesTemp, mAppIni.BadBlockMarkAddr.ToString)
        ' The maximum bad-block count must be below the first device's block total; otherwise it
        ' becomes 20. With 1024 blocks, a stored 2000 becomes 20.
        If mAppIni.BadBlockMaxCound < 0 Or mAppIni.BadBlockMaxCound >= CInt(mDev.SizeNandBlockSum(0)) Then mAppIni.BadBlockMaxCound = 20
        ValuesTemp = {"0", "10", "20", "30", "41", "82"}
        SetComboBoxItems(ComboBadBlockMaxCound, ValuesTemp, mAppIni.BadBlockMaxCound.ToString)
        ValuesTemp = {"0", "1", "2", "3", "4", "8"}
        SetComboBoxItems(ComboSwBit, ValuesTemp, mAppIni.SwBit.ToString)
        ValuesTemp = {"512", "528", "540", "544", "1024", "2048", "2112"}
        SetComboBoxItems(ComboSwByte, ValuesTemp, mAppIni.SwByte.ToString)

        ' These clamps run after the combos were filled with the unclamped values, so the Text
        ' assignments that follow are what the user finally sees. With 1024 blocks, a UserBlockEnd
        ' of 5000 becomes 1023.
        If mAppIni.UserBlockStart < 0 Or mAppIni.UserBlockStart >= CInt(mDev.SizeNandBlockSum(0)) Then mAppIni.UserBlockStart = 0
        If mAppIni.UserBlockEnd < 0 Or mAppIni.UserBlockEnd >= CInt(mDev.SizeNandBlockSum(0)) Then mAppIni.UserBlockEnd = CInt(mDev.SizeNandBlockSum(0) - 1)
        ComboUserBlockStart.Text = mAppIni.UserBlockStart.ToString
        ComboUserBlockEnd.Text = mAppIni.UserBlockEnd.ToString
        If mAppIni.GoodBlockStart(0) < 0 Or mAppIni.GoodBlockStart(0) >= CInt(mDev.SizeNandBlockSum(0)) Then mAppIni.GoodBlockStart(0) = 0
        If mAppIni.GoodBlockEnd(0) < 0 Or mAppIni.GoodBlockEnd(0) >= CInt(mDev.SizeNandBlockSum(0)) Then mAppIni.GoodBlockEnd(0) = 0
        ComboGoodBlockStart.Text = mAppIni.GoodBlockStart(0).ToString
        ComboGoodBlockEnd.Text = mAppIni.GoodBlockEnd(0).ToString
        ' The mark offset must be at least 512 and inside the page; otherwise it becomes the
        ' main-area size. For a 2112-byte page with 2048 main bytes, 100 becomes 2048. A stored -1
        ' ("Each byte") also falls below 512 and is replaced the same way.
        If mAppIni.BadBlockMarkAddr < 512 Or mAppIni.BadBlockMarkAddr >= CInt(mDev.SizeNandPage(0)) Then mAppIni.BadBlockMarkAddr = CInt(mDev.SizeNandMain(0))
        ComboBadBlockMarkAddr.Text = mAppIni.BadBlockMarkAddr.ToString
        ' A value of -1 is shown as "Non-FF" and 0..255 as two hex digits through Hex00; anything
        ' else resets to 0.
        If mAppIni.BadBlockMarkValue < -1 Or mAppIni.BadBlockMarkValue >= 256 Then mAppIni.BadBlockMarkValue = 0
        If mAppIni.BadBlockMarkValue = -1 Then
            ComboBadBlockMarkValue.Text = "Non-FF"
        Else
            ComboBadBlockMarkValue.Text = Hex00(CByte(mAppIni.BadBlockMarkValue))
        End If
        ComboBadBlockMaxCound.Text = mAppIni.BadBlockMaxCound.ToString
        CheckBoxBadBlockMaxByPart.Checked = mAppIni.BadBlockMaxByPart
        ' Per-part maximums are only offered when the first file name ends in .SMT. A Nothing name
        ' array or any other extension disables the option and clears it.
        If mOpt.FileName Is Nothing = False Then
            If UCase(Strings.Right(mOpt.FileName(0), 4)) = ".SMT" Then
                CheckBoxBadBlockMaxByPart.Enabled = True
            Else
                CheckBoxBadBlockMaxByPart.Enabled = False
            End If
        Else
            CheckBoxBadBlockMaxByPart.Enabled = False
        End If
        If CheckBoxBadBlockMaxByPart.Enabled = False Then
            CheckBoxBadBlockMaxByPart.Checked = False
        End If
        ComboSwBit.Text = mAppIni.SwBit.ToString
        ComboSwByte.Text = mAppIni.SwByte.ToString

        Dim mTemp() As String, mT() As String
        ' BlockFormat is either "X" or "bits/bytes" with an optional "+maxbad". For "4/512+20", mT
        ' is {"4","512+20"} and mTemp is {"512","20"}; a caret is added to a label when the shown
        ' value equals that device default.
        If mDev.BlockFormat <> "X" Then
            mT = Split(mDev.BlockFormat, "/")
            If UBound(mT) >= 1 Then
                mTemp = Split(mT(1), "+")
                If UBound(mTemp) >= 1 Then
                    If CInt(mTemp(1)) = mAppIni.BadBlockMaxCound Then LabelBadBlockMaxCound.Text = "允许的坏块最大数目(Dec)^"
                    If mT(0) = ComboSwBit.Text And mTemp(0) = ComboSwByte.Text Then LabelSw.Text = "比特反转容错率(bits / bytes)^"
                Else
                    If mT(0) = ComboSwBit.Text And mT(1) = ComboSwByte.Text Then LabelSw.Text = "比特反转容错率(bits / bytes)^"
                End If
            End If
        End If


        ' A name containing ECCB001 turns internal ECC off. Otherwise the panel is enabled only
        ' for SPI NAND types or device names containing INTECC, and only then are the stored
        ' values loaded.
        If InStr(UCase(gcAppName), "ECCB001") > 0 Then
            PanelIntEcc.Enabled = False
            CheckBoxIntEccEnable.Checked = False
            ComboBoxIntEccMode.SelectedIndex = 0
        Else
            If UCase(mDev.types) = "SPINAND" Or InStr(UCase(mDev.Device), "INTECC") > 0 Then
                PanelIntEcc.Enabled = True
                CheckBoxIntEccEnable.Checked = mAppIni.IntEccEnable
                ComboBoxIntEccMode.SelectedIndex = mAppIni.IntEccMode
            Else
                PanelIntEcc.Enabled = False
                CheckBoxIntEccEnable.Checked = False
                ComboBoxIntEccMode.SelectedIndex = 0
            End If
        End If

        If InStr(LCase(gcAppName), "eraselast") > 0 Then
            PanelEraseLast.Visible = True
            CheckBoxEraseLast.Visible = True
        Else
            PanelEraseLast.Visible = False
            CheckBoxEraseLast.Visible = False
        End If

        ' The blank-write panel is always hidden, so SaveAppIni skips its two fields and their
        ' stored values stay as they are.
        PanelOptionBlankWrite.Visible = False
    End Sub

    ''' <summary>
    ''' Writes the controls back to mAppIni using the same mode split as DisplayAppIni, and sets
    ''' mProNo to the chosen index. The numeric combo texts are read with Val, so an empty one gives 0
    ''' here; CheckAppIni then refuses it.
    ''' </summary>
    Private Sub SaveAppIni()
        If InStr(mShowType, "MassProgram", CompareMethod.Text) > 0 Or InStr(mShowType, "AutoProgram", CompareMethod.Text) > 0 Or InStr(mShowType, "Setting", CompareMethod.Text) > 0 Then
            mAppIni.ProNo = ComboBoxProNo.SelectedIndex
            mAppIni.AdNo = ComboBoxAdNo.SelectedIndex
            mProNo = mAppIni.ProNo
            mAppIni.CheckId = CheckBoxCheckId.Checked
            mAppIni.CheckBadBlock = CheckBoxCheckBadBlock.Checked
            mAppIni.CheckBadBlockByOne = CheckBoxCheckBadBlockByOne.Checked
            mAppIni.Blank = CheckBoxBlank.Checked
            ' Index 2 is stored as 8, which DisplayAppIni maps back to index 2.
            If ComboBoxBlankBlocks.SelectedIndex = 0 Then
                mAppIni.BlankBlocks = 0
            ElseIf ComboBoxBlankBlocks.SelectedIndex = 1 Then
                mAppIni.BlankBlocks = 1
            Else
                mAppIni.BlankBlocks = 8
            End If
            If RadioButtonBlankErase.Checked Then
                mAppIni.BlankErase = True
            Else
                mAppIni.BlankErase = False
            End If

            mAppIni.EraseAll = CheckBoxErase.Checked
            mAppIni.EraseCheckBadBlock = CheckBoxEraseCheckBadBlock.Checked
            mAppIni.EraseCheckBadBlockByOne = CheckBoxEraseCheckBadBlockByOne.Checked
            mAppIni.EraseBlank = CheckBoxEraseBlank.Checked
            mAppIni.Program = CheckBoxProgram.Checked
            mAppIni.ProgramVerify = CheckBoxProgramVerify.Checked
            mAppIni.Verify = CheckBoxVerify.Checked
            If InStr(LCase(gcAppName), "eraselast") > 0 Then
                mAppIni.EraseLast = CheckBoxEraseLast.Checked
            End If

        Else
            mAppIni.ProNoOnce = ComboBoxProNo.SelectedIndex
            mAppIni.AdNoOnce = ComboBoxAdNo.SelectedIndex
            ' A read needs a nonzero AdNoOnce, so 0 is raised to 1, mirroring the fallback in
            ' DisplayAppIni.
            If InStr(mShowType, "Read", CompareMethod.Text) > 0 Then
                If mAppIni.AdNoOnce = 0 Then mAppIni.AdNoOnce = 1
            End If
            mProNo = mAppIni.ProNoOnce

            mAppIni.CheckIdOnce = CheckBoxCheckId.Checked
            mAppIni.CheckBadBlockOnce = CheckBoxCheckBadBlock.Checked
            mAppIni.CheckBadBlockOnceByOne = CheckBoxCheckBadBlockByOne.Checked
            mAppIni.BlankOnce = CheckBoxBlank.Checked
            If ComboBoxBlankBlocks.SelectedIndex = 0 Then
                mAppIni.BlankBlocksOnce = 0
            ElseIf ComboBoxBlankBlocks.SelectedIndex = 1 Then
                mAppIni.BlankBlocksOnce = 1
            Else
                mAppIni.BlankBlocksOnce = 8
            End If
            mAppIni.EraseCheckBadBlockOnce = CheckBoxEraseCheckBadBlock.Checked
            mAppIni.EraseCheckBadBlockOnceByOne = CheckBoxEraseCheckBadBlockByOne.Checked
            mAppIni.EraseBlankOnce = CheckBoxEraseBlank.Checked
            mAppIni.ProgramVerifyOnce = CheckBoxProgramVerify.Checked
            ' VerifyOnce is only updated for modes containing Program or Read, and other one-off
            ' modes keep the stored value.
            If InStr(mShowType, "Program", CompareMethod.Text) > 0 Or InStr(mShowType, "Read", CompareMethod.Text) > 0 Then
                mAppIni.VerifyOnce = CheckBoxVerify.Checked
            End If
            If InStr(LCase(gcAppName), "eraselast") > 0 Then
                mAppIni.EraseLastOnce = CheckBoxEraseLast.Checked
            End If
        End If

        ' The skip mode is shared by all modes. CheckAppIni reads it from mAppIni, so this store
        ' affects later validation.
        mAppIni.SkipBadBlockMode = ComboBoxSkipBadBlockMode.SelectedIndex
        ' Options on a hidden panel are not read, so their stored values survive.
        If PanelOptionStop.Visible = True Then
            mAppIni.StopByGoodBlocks = CheckBoxStopByGoodBlocks.Checked
            mAppIni.StopByBadBlockCount = CheckBoxStopByBadBlockCount.Checked
            mAppIni.StopBySwapBits = CheckBoxStopBySwapBits.Checked
            mAppIni.AccessUserBlocks = CheckBoxAccessUserBlocks.Checked
        End If
        If PanelOptionBlankWrite.Visible = True Then
            mAppIni.WriteBlankBlock = CheckBoxWriteBlankBlock.Checked
            mAppIni.WriteBlankPage = CheckBoxWriteBlankPage.Checked
        End If
        ' Val parses leading digits only, so "12ab" gives 12 and "" gives 0.
        mAppIni.UserBlockStart = Val(ComboUserBlockStart.Text)
        mAppIni.UserBlockEnd = Val(ComboUserBlockEnd.Text)
        mAppIni.GoodBlockStart(0) = Val(ComboGoodBlockStart.Text)
        mAppIni.GoodBlockEnd(0) = Val(ComboGoodBlockEnd.Text)
        ' "Each byte" is stored as address -1. For the value, "&H" is prefixed so "A5" gives 165,
        ' and "Non-FF" is stored as -1.
        If ComboBadBlockMarkAddr.Text = "Each byte" Then
            mAppIni.BadBlockMarkAddr = -1
        Else
            mAppIni.BadBlockMarkAddr = Val(ComboBadBlockMarkAddr.Text)
        End If
        If ComboBadBlockMarkValue.Text = "Non-FF" Then
            mAppIni.BadBlockMarkValue = -1
        Else
            mAppIni.BadBlockMarkValue = Val("&H" & ComboBadBlockMarkValue.Text)
        End If
        mAppIni.BadBlockMaxCound = Val(ComboBadBlockMaxCound.Text)
        mAppIni.BadBlockMaxByPart = CheckBoxBadBlockMaxByPart.Checked
        mAppIni.SwBit = Val(ComboSwBit.Text)
        mAppIni.SwByte = Val(ComboSwByte.Text)

        mAppIni.IntEccEnable = CheckBoxIntEccEnable.Checked
        mAppIni.IntEccMode = ComboBoxIntEccMode.SelectedIndex

    End Sub

    ''' <summary>
    ''' Returns False after showing a warning for the first rule that fails, and True otherwise.
    ''' Each group only runs while mErr is empty. Within the numeric group every check runs, so the
    ''' last failing field's message is the one shown.
    ''' </summary>
    Private Function CheckAppIni() As Boolean
        Dim mForm As New FormInfo(), mErr As String = ""
        mForm.Text = "警告"

        Dim mClickYesOrOk As Boolean = False
        If mErr = "" Then
            ' These substrings ("Mass", "Auto") are broader than DisplayAppIni's, so a mode that
            ' contains "Mass" without "MassProgram" is checked here while its values go to the
            ' Once fields.
            If InStr(mShowType, "Setting", CompareMethod.Text) > 0 Or InStr(mShowType, "Mass", CompareMethod.Text) > 0 Or InStr(mShowType, "Auto", CompareMethod.Text) > 0 Then
                ' At least one of the five flow steps must be chosen.
                If CheckBoxCheckId.Checked = False And CheckBoxCheckBadBlock.Checked = False _
                    And CheckBoxErase.Checked = False And CheckBoxProgram.Checked = False And CheckBoxVerify.Checked = False Then
                    mErr = "没有选择烧录流程！ " & vbCrLf & "请重新选择..."
                End If
            End If
        End If
        If mErr = "" Then
            If InStr(mShowType, "Setting", CompareMethod.Text) > 0 Or InStr(mShowType, "Mass", CompareMethod.Text) > 0 Or InStr(mShowType, "Auto", CompareMethod.Text) > 0 Then
                If CheckBoxCheckId.Checked = False And CheckBoxCheckBadBlock.Checked = False _
                    And CheckBoxErase.Checked = False And CheckBoxProgram.Checked = False And CheckBoxVerify.Checked = False Then
                    mErr = "没有选择烧录流程！" & vbCrLf & "请重新选择..."
                End If
            End If
        End If
        If mErr = "" Then
            ' Each numeric field must hold a number; an empty one is refused, not saved as 0.
            If Not IsNumeric(ComboUserBlockStart.Text) Or Not IsNumeric(ComboUserBlockEnd.Text) Then mErr = "设置错误在 [" & LabelUserBlock.Text & "]！" & vbCrLf & "请重新输入有效值..."
            If Not IsNumeric(ComboGoodBlockStart.Text) Or Not IsNumeric(ComboGoodBlockEnd.Text) Then mErr = "设置错误在 [" & LabelGoodBlocks.Text & "]！" & vbCrLf & "请重新输入有效值..."
            ' The special texts "Each byte" and "Non-FF" are exempt. The mark value is tested as
            ' hex, so "A5" passes as "&HA5".
            If ComboBadBlockMarkAddr.Text <> "Each byte" And Not IsNumeric(ComboBadBlockMarkAddr.Text) Then mErr = "设置错误在 [" & LabelBadBlockMarkAddr.Text & "]！" & vbCrLf & "请重新输入有效值..."
            If ComboBadBlockMarkValue.Text <> "Non-FF" And Not IsNumeric("&H" & ComboBadBlockMarkValue.Text) Then mErr = "设置错误在 [" & LabelBadBlockMarkValue.Text & "]！" & vbCrLf & "请重新输入有效值..."
            If Not IsNumeric(ComboBadBlockMaxCound.Text) Then mErr = "设置错误在 [" & LabelBadBlockMaxCound.Text & "]！" & vbCrLf & "请重新输入有效值..."
            If Not IsNumeric(ComboSwBit.Text) Or Not IsNumeric(ComboSwByte.Text) Then mErr = "设置错误在 [" & LabelSw.Text & "]！" & vbCrLf & "请重新输入有效值..."
        End If
        If mErr = "" Then
            ' When stopping by good blocks, the range must start at block 0 and end no later than
            ' the last block. With 1024 blocks, an end of 1023 passes and 1024 is refused.
            If CheckBoxStopByGoodBlocks.Checked Then
                If CInt(ComboGoodBlockStart.Text) > 0 Or CInt(ComboGoodBlockEnd.Text) > CInt(mDev.SizeNandBlockSum(0) - 1) Then
                    mErr = "设置错误在 [" & LabelGoodBlocks.Text & "]！" & vbCrLf & "请重新输入有效值..."
                End If
            End If
        End If
        If mErr = "" Then
            ' The maximum count may be at most half the blocks, using integer division: with 1024
            ' blocks, 512 passes and 513 is refused.
            If CheckBoxStopByBadBlockCount.Checked Then
                If CInt(ComboBadBlockMaxCound.Text) > CInt(mDev.SizeNandBlockSum(0) \ 2) Then
                    mErr = "设置错误在 [" & LabelBadBlockMaxCound.Text & "]！" & vbCrLf & "请重新输入有效值..."
                End If
            End If
        End If

        If mErr = "" Then
            If InStr(mShowType, "Setting", CompareMethod.Text) > 0 Or InStr(mShowType, "Mass", CompareMethod.Text) > 0 Or InStr(mShowType, "Auto", CompareMethod.Text) > 0 Then
                ' Programming with a skip mode other than 2 needs bad blocks to be found first,
                ' either by the check step or by erase with its own bad-block check.
                If CheckBoxProgram.Checked And mAppIni.SkipBadBlockMode <> 2 Then

                    If CheckBoxCheckBadBlock.Checked = False And (CheckBoxErase.Checked = False Or (CheckBoxErase.Checked = True _
                     And CheckBoxEraseCheckBadBlock.Checked = False)) Then
                        mErr = "设置错误在 [" & CheckBoxProgram.Text & "]！" & vbCrLf & "没有选择【检测坏块】！" & vbCrLf & "请重新选择..."
                    End If

                ElseIf CheckBoxVerify.Checked And CheckBoxErase.Checked Then
                    mErr = "设置错误在 [" & CheckBoxVerify.Text & "]！" & vbCrLf & "与选择 [" & CheckBoxErase.Text & "]有冲突！" & vbCrLf & "请重新选择..."
                ElseIf CheckBoxVerify.Checked And mAppIni.SkipBadBlockMode <> 2 Then
                    If CheckBoxCheckBadBlock.Checked = False Then
                        mErr = "设置错误在 [" & CheckBoxVerify.Text & "]！" & vbCrLf & "没有选择【检测坏块】！" & vbCrLf & "请重新选择..."
                    End If
                End If

            End If
        End If
        ' The message box is modal and locked with its list hidden. Because mClickYesOrOk is False
        ' here, any error returns False whatever the user clicks.
        If mErr <> "" Then
            mForm.Info = mErr
            mForm.Lock = True
            mForm.ListVisible = False
            mForm.ShowDialog()

            If mClickYesOrOk Then
                If mForm.Yes Or mForm.Ok Then
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End If

        Dim mUserBlock As String = ""
        Return True
    End Function

    ''' <summary>
    ''' Replacing KeyChar with the null character discards the typed key.
    ''' </summary>
    Private Sub ComboSpareAreaUsage_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs)
        e.KeyChar = vbNullChar
    End Sub
    Private Sub ComboBadBlockMaxCound_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles ComboBadBlockMaxCound.KeyPress
        e.KeyChar = GetKeyCharNumeral(e.KeyChar)
    End Sub

    ''' <summary>
    ''' All numeric combos share this filter, and the bad-block maximum has its own handler with the
    ''' same body. Each typed key is replaced by GetKeyCharNumeral's result.
    ''' </summary>
    Private Sub ComboBox_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles ComboSwByte.KeyPress, ComboSwBit.KeyPress, ComboBadBlockMarkValue.KeyPress, ComboBadBlockMarkAddr.KeyPress, ComboGoodBlockEnd.KeyPress, ComboGoodBlockStart.KeyPress, ComboUserBlockEnd.KeyPress, ComboUserBlockStart.KeyPress
        e.KeyChar = GetKeyCharNumeral(e.KeyChar)
    End Sub

    ''' <summary>
    ''' These two combos accept no typing, so only list picks change them and SelectedIndex stays
    ''' valid for SaveAppIni.
    ''' </summary>
    Private Sub ComboBoxSkipBadBlockMode_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles ComboBoxSkipBadBlockMode.KeyPress, ComboBoxIntEccMode.KeyPress
        e.KeyChar = vbNullChar
    End Sub

    ''' <summary>
    ''' "Each byte" fixes the mark value to "00" and locks it. SaveAppIni then stores address -1
    ''' with value 0, because Val("&amp;H00") is 0.
    ''' </summary>
    Private Sub ComboBadBlockMarkAddr_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBadBlockMarkAddr.SelectedIndexChanged
        If ComboBadBlockMarkAddr.Text = "Each byte" Then
            ComboBadBlockMarkValue.Text = "00"
            ComboBadBlockMarkValue.Enabled = False
        Else
            ComboBadBlockMarkValue.Enabled = True
        End If
    End Sub

End Class
