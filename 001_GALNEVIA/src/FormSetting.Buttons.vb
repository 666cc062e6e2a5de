' Runs the settings dialog from opening to closing. Load reads the app ini into mAppIni, then
' hides, shows, enables or disables panels and controls by matching substrings of mShowType and
' the locked-image option, and only then calls DisplayAppIni and DisplayAppControl. Shown logs the
' opening, runs CheckAppRmi and locks editing when it returns a nonzero code. The mShowAbout flag
' keeps the user on the About tab until a notice is accepted, and mBusy turns that gate off while
' Load and Shown select tabs themselves. OK copies the controls back, validates, writes the ini
' and closes with mOk set True, while Msg and MsgOk show the shared frmMsg dialog and log the
' answer.
Imports Module848Pro.ModuleDLL
Imports Module848Pro.ModuleFileBuffer848Pro
Imports Module848Pro.ModuleFileDevice848Pro
Imports Module848Pro.ModuleFile
Imports Module848Pro.ModuleIniFile
Imports Module848Pro.ModuleRegister
Imports Edit848Pro.ModuleBinary
Imports Flash848Pro.ModuleFeatureDevice
Imports Flash848Pro.ModuleFlash
Imports Flash848Pro.ModuleFlash.ModuleSwBit
Imports Flash848Pro.ModuleOption

Imports UP2013Module
Imports UP2013Module.ModuleDLL

Partial Public Class FormSetting
    Inherits System.Windows.Forms.Form

    Private Sub FormSetting_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' mBusy stays True until the end of FormSetting_Shown, so the SelectTab calls made during
        ' Load skip the About-tab gate in TabControlAlgo_Selecting.
        mBusy = True
        InitReport()
        If mOpt.LockImage Then Me.Text = gcAppName & Lang(" (已锁定镜像, 只能查看算法设置)", ", Only view by Locked Image") Else Me.Text = gcAppName
        ' mAppIni is cleared before ReadAppIni is called with False; ButtonDefault_Click passes
        ' True when it restores defaults.
        mAppIni = Nothing

        'Read AppIniFile and Check in Form by Process Situation(CheckId,CheckBadBlock,BlankCheck,Erase,Program,Verify)
        'Read AppIniFile with Control.Text display
        ReadAppIni(False, mAppIni, mDev, mOpt, mAppIniFileName)

        'display design mode
        If InStr(mShowType, "Setting") > 0 Or InStr(mShowType, "Mass") > 0 Then
            ' The branches are tested in order and InStr matches substrings, so the first word
            ' found wins; for example "MassProgram" takes the "Mass" branch and never reaches
            ' "Program".
            TabPageAuto.Text = Lang("量产流程及选项", "Mass-program FLOW n OPTION")
        ElseIf InStr(mShowType, "Auto") > 0 Then
            TabPageAuto.Text = Lang("烧录流程及选项", "Program FLOW n OPTION")
        ElseIf InStr(mShowType, "CheckId") > 0 Then
            TabPageAuto.Text = Lang("检查器件选项", "Check Device OPTION")
        ElseIf InStr(mShowType, "Read") > 0 Then
            TabPageAuto.Text = Lang("读取选项", "Read Device OPTION")
        ElseIf InStr(mShowType, "Blank") > 0 Then
            TabPageAuto.Text = Lang("查空选项", "Blank Check Device OPTION")
        ElseIf InStr(mShowType, "Erase") > 0 Then
            TabPageAuto.Text = Lang("擦除选项", "Erase Device OPTION")
        ElseIf InStr(mShowType, "Program") > 0 Then
            TabPageAuto.Text = Lang("编程选项", "Program Device OPTION")
        ElseIf InStr(mShowType, "Verify") > 0 Then
            TabPageAuto.Text = Lang("校验选项", "Verify Device OPTION")
        ElseIf InStr(mShowType, "GetAppInfo") > 0 Then
            ' Close is called from inside Load, but the rest of this handler still runs after
            ' Close returns.
            mOk = True : mFormCloseType = "GetAppInfo" : Me.Close()
        End If
        '更新id no
        ComboBoxAdNo.Items.Clear()
        ' The list always starts with "All", followed by one entry per position for Md values of
        ' 1, 2, 4 or 8; for example Md = 4 gives five items. Any other Md value leaves the list
        ' empty.
        If mDev.Md = 8 Then
            ComboBoxAdNo.Items.AddRange(New Object() {Lang("全部", "All"), "1", "2", "3", "4", "5", "6", "7", "8"})
        ElseIf mDev.Md = 4 Then
            ComboBoxAdNo.Items.AddRange(New Object() {Lang("全部", "All"), "1", "2", "3", "4"})
        ElseIf mDev.Md = 2 Then
            ComboBoxAdNo.Items.AddRange(New Object() {Lang("全部", "All"), "1", "2"})
        ElseIf mDev.Md = 1 Then
            ComboBoxAdNo.Items.AddRange(New Object() {Lang("全部", "All"), "1"})
        End If
        CheckBoxCheckBadBlock.Enabled = True

        'Display Control
        '窗口显示
        If InStr(mShowType, "Mass") > 0 Or mOpt.LockImage Then
            ' In Mass mode or with a locked image, the flow, option and setting groups are
            ' disabled, so the values can be viewed but not edited.
            GroupBoxFlow.Enabled = False : GroupBoxOption.Enabled = False : GroupBoxSetting.Enabled = False
            ButtonDefault.Enabled = False
        Else
            GroupBoxFlow.Enabled = True : GroupBoxOption.Enabled = True : GroupBoxSetting.Enabled = True
            ButtonDefault.Enabled = True
        End If
        ' The three full-flow types show all six step panels and enable their checkboxes. Every
        ' other type shows only the CheckId and bad-block panels here and disables the step
        ' checkboxes except Verify. The single-operation blocks below are separate Ifs, not
        ' ElseIf, so when a type matches several of them the last match sets the final visibility.
        If InStr(mShowType, "Mass") > 0 Or InStr(mShowType, "Auto") > 0 Or InStr(mShowType, "Setting") > 0 Then
            PanelCheckId.Visible = True : PanelCheckBadBlock.Visible = True : PanelBlank.Visible = True
            PanelErase.Visible = True : PanelProgram.Visible = True : PanelVerify.Visible = True

            CheckBoxBlank.Enabled = True : ComboBoxBlankBlocks.Enabled = True
            RadioButtonBlankStop.Enabled = True : RadioButtonBlankErase.Enabled = True
            CheckBoxEraseAll.Enabled = True : CheckBoxEraseCheckBadBlock.Enabled = True
            CheckBoxEraseBlank.Enabled = True : CheckBoxEraseCheckBadBlockByOne.Enabled = True
            CheckBoxProgram.Enabled = True : CheckBoxVerify.Enabled = True
        Else
            PanelCheckId.Visible = True : PanelCheckBadBlock.Visible = True

            CheckBoxBlank.Enabled = False : ComboBoxBlankBlocks.Enabled = False
            RadioButtonBlankStop.Enabled = False : RadioButtonBlankErase.Enabled = False
            CheckBoxEraseAll.Enabled = False : CheckBoxEraseCheckBadBlock.Enabled = False
            CheckBoxEraseBlank.Enabled = False : CheckBoxEraseCheckBadBlockByOne.Enabled = False
            CheckBoxProgram.Enabled = False : CheckBoxVerify.Enabled = True
        End If
        If InStr(mShowType, "CheckId") > 0 Then
            PanelBlank.Visible = False : PanelErase.Visible = False : PanelProgram.Visible = False : PanelVerify.Visible = False
            GroupBoxOption.Enabled = False
        End If
        If InStr(mShowType, "Read") > 0 Then
            ' Read needs AdNoOnce to be at least 1, so a stored 0 is raised to 1;
            ' ButtonDefault_Click applies the same rule.
            If mAppIni.AdNoOnce = 0 Then mAppIni.AdNoOnce = 1
            PanelBlank.Visible = False : PanelErase.Visible = False : PanelProgram.Visible = True : PanelVerify.Visible = True
            CheckBoxProgram.Enabled = False
            ' Only an app name containing this string keeps the bad-block check enabled in Read
            ' mode; the per-block variant is disabled either way.
            If InStr(gcAppName, "NAND_RTL8735B_AP2") > 0 Then
                CheckBoxCheckBadBlock.Enabled = True
                CheckBoxCheckBadBlockByOne.Enabled = False
            Else
                CheckBoxCheckBadBlock.Enabled = False
                CheckBoxCheckBadBlockByOne.Enabled = False
            End If

        End If
        If InStr(mShowType, "Blank") > 0 Then
            PanelBlank.Visible = True : PanelErase.Visible = False : PanelProgram.Visible = False : PanelVerify.Visible = False
            CheckBoxBlank.Enabled = False : ComboBoxBlankBlocks.Enabled = False
            RadioButtonBlankStop.Enabled = False : RadioButtonBlankErase.Enabled = False
            GroupBoxOption.Enabled = True
        End If
        If InStr(mShowType, "Erase") > 0 Then
            PanelBlank.Visible = False : PanelErase.Visible = True : PanelProgram.Visible = False : PanelVerify.Visible = False
            GroupBoxOption.Enabled = False
            CheckBoxEraseAll.Enabled = True : CheckBoxEraseCheckBadBlock.Enabled = True
            CheckBoxEraseBlank.Enabled = True : CheckBoxEraseCheckBadBlockByOne.Enabled = True
        End If
        ' This test looks for "ProgramFlash", so "MassProgram" and "AutoProgram" do not match it,
        ' even though they match "Program" in the title chain above.
        If InStr(mShowType, "ProgramFlash") > 0 Then
            PanelBlank.Visible = False : PanelErase.Visible = False : PanelProgram.Visible = True : PanelVerify.Visible = True
            CheckBoxProgram.Enabled = True : CheckBoxVerify.Enabled = True
        End If
        If InStr(mShowType, "Verify") > 0 Then
            PanelBlank.Visible = False : PanelErase.Visible = False : PanelProgram.Visible = False : PanelVerify.Visible = True
            CheckBoxVerify.Enabled = True
        End If
        ' LCase makes this match ignore case.
        If InStr(LCase(gcAppName), "eraselast") > 0 Then
            PanelEraseLast.Visible = True
            PanelOptionBlankWrite.Visible = True
        Else
            PanelEraseLast.Visible = False
            PanelOptionBlankWrite.Visible = False
        End If
        ' Both display calls run after all the visibility and enable choices above are made.
        DisplayAppIni()
        DisplayAppControl()
        '窗体关联显示
        If InStr(mShowType, "Mass") > 0 Or InStr(mShowType, "Setting") > 0 Or mOpt.LockImage Then
            ' These types open on the About tab with mShowAbout set. The SelectTab here is not
            ' intercepted because mBusy is still True.
            mShowAbout = True : TabControlAlgo.SelectTab(TabPageAbout) : ButtonDefault.Enabled = False
        Else
            mShowAbout = False : TabControlAlgo.SelectTab(0) : ButtonDefault.Enabled = True
        End If

        ' The panel is shown for all three flow types but enabled only for Auto. The About gate
        ' and ButtonOk later enable it for Setting and Mass too, if authentication returned 0.
        PanelAutoMode.Visible = (InStr(mShowType, "Mass") > 0 Or InStr(mShowType, "Auto") > 0 Or InStr(mShowType, "Setting") > 0)
        PanelAutoMode.Enabled = (InStr(mShowType, "Auto") > 0)
    End Sub

    Private Sub FormSetting_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Text already holds the caption that Load chose.
        Dim s1 As String = Lang("打开窗口 [" & Text & "] ", "Open Window [" & Text & "] ")
        'ShowType
        If InStr(mShowType, "Setting") > 0 Then
            s1 = s1 & Lang("(通过按[设置算法])", "By Press[Setting APP]")
        ElseIf InStr(mShowType, "Mass") > 0 Then
            s1 = s1 & Lang("(通过按[启动编程器])", "By Press[Start Program]")
        ElseIf InStr(mShowType, "Auto") > 0 Then
            s1 = s1 & Lang("(通过按[烧录])", "By Press[Program Devcie]")
        ElseIf InStr(mShowType, "CheckId") > 0 Then
            s1 = s1 & Lang("(通过按[检查器件])", "By Press[Check Device]")
        ElseIf InStr(mShowType, "Read") > 0 Then
            s1 = s1 & Lang("(通过按[读取])", "By Press[Read]")
        ElseIf InStr(mShowType, "Blank") > 0 Then
            s1 = s1 & Lang("(通过按[查空])", "By Press[Blank]")
        ElseIf InStr(mShowType, "Erase") > 0 Then
            s1 = s1 & Lang("(通过按[擦除])", "By Press[Erase]")
        ElseIf InStr(mShowType, "Program") > 0 Then
            s1 = s1 & Lang("(通过按[编程])", "By Press[Program]")
        ElseIf InStr(mShowType, "Verify") > 0 Then
            s1 = s1 & Lang("(通过按[校验])", "By Press[Verify]")
        ElseIf InStr(mShowType, "ScanMaster") > 0 Then
            s1 = s1 & Lang("(通过按[分析母片])", "By Press[Scan Master]")
        End If
        mRep.Info = s1 & "   (" & Now.ToString & ")" : mRep.Color = gColor.Black : Report()

        Dim mInfo As String = ""
        ' A result of 0 passes. A value above zero is shown as "ERM00" followed by the number (3
        ' gives "ERM003"), and it disables editing, OK, Default and the auto-mode panel.
        mCheckAppRmi = CheckAppRmi(mDev, mOpt, mInfo)
        If mCheckAppRmi > 0 Then
            MsgOk(Lang("算法认证错误[ERM00" & mCheckAppRmi & "]! 如有疑问请联系经销商...", "Failure Authentication [ERM00" & mCheckAppRmi & "]! Please contact the dealer...") & If(mInfo = "", mInfo, vbCrLf & mInfo), "")
            Me.Text &= Lang(" [认证错误: ERM00" & mCheckAppRmi & "]", "[ERM00" & mCheckAppRmi & "]")
            GroupBoxFlow.Enabled = False : GroupBoxOption.Enabled = False : GroupBoxSetting.Enabled = False
            ButtonOk.Enabled = False : ButtonDefault.Enabled = False : PanelAutoMode.Enabled = False
        Else
            ButtonOk.Enabled = True
        End If
        ' The version tag is appended after any authentication error tag.
        Me.Text &= "(V3.2.08.24)"

        ' mOk is reset so the form reports no confirmation unless ButtonOk later sets it.
        ButtonOk.Focus() : mOk = False

        mBusy = False
    End Sub

    Private Sub TabControlAlgo_Selecting(sender As Object, e As TabControlCancelEventArgs) Handles TabControlAlgo.Selecting
        If mBusy Then Exit Sub

        ' SelectedTab is compared to the About page while mShowAbout is set. Accepting the notice
        ' clears the flag and recalculates ButtonDefault and PanelAutoMode from mCheckAppRmi and
        ' the show type; declining selects About again.
        If mShowAbout And TabControlAlgo.SelectedTab IsNot TabPageAbout Then
            If Msg("使用本算法前请务必清楚阅读算法信息、软件版权和责任声明。" & vbCrLf & "点击【确定】按钮即表示你已同意, 并可继续查看或设置算法选项。") Then
                ' Default stays off for Mass or a locked image, and both controls stay off
                ' whenever authentication failed.
                mShowAbout = False : ButtonDefault.Enabled = (mCheckAppRmi = 0 And Not (InStr(mShowType, "Mass") > 0 Or mOpt.LockImage)) : PanelAutoMode.Enabled = (mCheckAppRmi = 0 And (InStr(mShowType, "Setting") > 0 Or InStr(mShowType, "Mass") > 0 Or InStr(mShowType, "Auto") > 0))
            Else
                TabControlAlgo.SelectTab(TabPageAbout)
            End If

        End If

    End Sub


    Private Sub ButtonOk_Click(sender As Object, e As EventArgs) Handles ButtonOk.Click
        If mShowAbout Then
            ' While the About gate is active, the first OK press counts as accepting the notice.
            ' mShowAbout is cleared before SelectTab(0), so the Selecting handler does not prompt
            ' again.
            mShowAbout = False : TabControlAlgo.SelectTab(0) : ButtonDefault.Enabled = (mCheckAppRmi = 0 And Not (InStr(mShowType, "Mass") > 0 Or mOpt.LockImage)) : PanelAutoMode.Enabled = (mCheckAppRmi = 0 And (InStr(mShowType, "Setting") > 0 Or InStr(mShowType, "Mass") > 0 Or InStr(mShowType, "Auto") > 0))
            Exit Sub
        Else

            ' SaveAppIni runs before CheckAppIni is consulted. If CheckAppIni returns False, the
            ' form stays open and WriteAppIni, ReportSetting and Close are not reached.
            SaveAppIni()

            If CheckAppIni() = False Then Exit Sub

            ' The file is written only after validation passes; Cancel never writes it.
            WriteAppIni(mAppIni, mAppIniFileName)

            ReportSetting()
            mOk = True
            mFormCloseType = "Ok"
            Me.Close()
        End If
    End Sub

    Private Sub ButtonDefault_Click(sender As Object, e As EventArgs) Handles ButtonDefault.Click
        Dim mInfo() As String = {"如果需要烧录全新芯片, 请选择默认设置。", "如果选择默认设置, 部分已经设置的参数将更新为初始值, 请根据烧录方案确认更改所需值。", ""}
        ' FileName is an array and only its first entry is checked. The check ignores case, so
        ' "image.smt" gives ".SMT" and adds the third warning line.
        If mOpt.FileName IsNot Nothing Then
            If UCase(Strings.Right(mOpt.FileName(0), 4)) = ".SMT" Then mInfo(2) = "检测到打开了SMT格式文件, 如果默认设置将清除SMT文件的设置指定值。"
        End If
        Beep()
        ' When no SMT file is open, the third line is empty and leaves a blank line in the
        ' message.
        If Msg(mInfo(0) & vbCrLf & mInfo(1) & vbCrLf & mInfo(2), "按【确定】继续默认设置操作吗？") = False Then Exit Sub
        ' The full-flow types reload the whole ini with defaults. Single-operation types only
        ' reset the per-run "Once" fields and the block range.
        If InStr(mShowType, "MassProgram") > 0 Or InStr(mShowType, "AutoProgram") > 0 Or InStr(mShowType, "Setting") > 0 Then
            ReadAppIni(True, mAppIni, mDev, mOpt, mAppIniFileName)
        Else
            mAppIni.ProNoOnce = 0 : If InStr(mShowType, "Read") > 0 Then mAppIni.AdNoOnce = 1 Else mAppIni.AdNoOnce = 0
            mAppIni.CheckIdOnce = True : mAppIni.CheckBadBlockOnce = True : mAppIni.EraseCheckBadBlockOnce = True : mAppIni.EraseBlankOnce = False : mAppIni.ProgramVerifyOnce = True : mAppIni.VerifyOnce = True
            ' The range covers every block; for example 1024 blocks gives 0 to 1023.
            mAppIni.UserBlockStart = 0 : mAppIni.UserBlockEnd = CInt(mDev.SizeNandBlockSum(0) - 1)

            ' The mode is 1 if the device name contains "PART" in any case or DataFileType is 1 or
            ' 2, otherwise 0.
            If InStr(UCase(mDev.Device), "PART") > 0 Or mAppIni.DataFileType = 1 Or mAppIni.DataFileType = 2 Then mAppIni.SkipBadBlockMode = 1 Else mAppIni.SkipBadBlockMode = 0


            ' These values are set after the generic rule, so for this app name they always win.
            If InStr(gcAppName, "NAND_RTL8735B_AP2") > 0 Then
                mAppIni.SkipBadBlockMode = 1
                mAppIni.IntEccEnable = True
                mAppIni.IntEccMode = 0
                mAppIni.BadBlockMarkAddr = 2051
            End If

        End If
        '默认设置由器件确定
        If mOpt.FileName IsNot Nothing Then
            ' This applies to both branches above. If FileName is Nothing, BadBlockMaxByPart keeps
            ' its current value.
            If UCase(Strings.Right(mOpt.FileName(0), 4)) = ".SMT" Then mAppIni.BadBlockMaxByPart = True Else mAppIni.BadBlockMaxByPart = False
        End If
        ' The device geometry and block format are passed together with the SwBit, SwByte and
        ' BadBlockMaxCound fields. Afterwards SwBit is replaced by the first SwBitValByPart entry
        ' when SwBitByPart is set.
        GetInitSwbit(mDev.SizeNand(0), mDev.SizeNandPage(0), mDev.SizeNandBlockSum(0), mDev.BlockFormat, mAppIni.SwBit, mAppIni.SwByte, mAppIni.BadBlockMaxCound)
        If mAppIni.SwBitByPart Then mAppIni.SwBit = mAppIni.SwBitValByPart(0)
        DisplayAppIni()
    End Sub

    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles ButtonCancel.Click
        ' Closes without saving or writing anything, and mOk stays False.
        mOk = False : mFormCloseType = "Cancel" : Me.Close()
    End Sub

    Private Sub ButtonReSetSwByDatasheet_Click(sender As Object, e As EventArgs) Handles ButtonSwBitBySetting.Click
        Dim mInfo() As String = {"选择了【" & ButtonSwBitBySetting.Text & "】, 将更新ECC容错为0bit的默认设置值。", "注意如果烧录方案有指定需求, 请输入该指定值设置烧录！"}
        Beep()
        ' Only the text box changes here; nothing reaches the file until OK runs WriteAppIni.
        If Msg(mInfo(0) & vbCrLf & mInfo(1), "【确定】继续设置ECC容错为0bit吗？") Then
            ' The alarm is logged before the value is changed.
            ReportAlarm(mInfo(0) & mInfo(1))
            TextBoxSwBit.Text = "0"
        End If
    End Sub

    '选择OK
    Private Function MsgOk(ByVal info As String, Optional ByVal title As String = "") As Boolean
        ' frmMsg is a shared dialog, so Title, Info and CancelVisible are set on every call. The
        ' title argument is appended directly to the warning caption.
        frmMsg.Title = Lang("算法警告", "APP Warning") & title : frmMsg.Info = info
        frmMsg.CancelVisible = False
        frmMsg.ShowDialog() : MsgOk = frmMsg.Ok
        '不管是确定按钮,还是关闭按钮,都会记录确认信息
        Dim mStr As String = Lang("【确定】", "[Ok]")
        ' The log always records [Ok], even if the dialog was closed, while the return value still
        ' comes from frmMsg.Ok.
        ReportSaveLog(Lang("算法警告信息：", "APP Warning: ") & info & Lang(" (用户选择了", ", User selected") & mStr & Lang("操作)", ""), True, False)
    End Function

    Private Function Msg(ByVal info As String) As Boolean
        frmMsg.Title = Lang("算法警告", "APP Warning") : frmMsg.Info = info
        frmMsg.CancelVisible = True
        frmMsg.ShowDialog() : Msg = frmMsg.Ok
        '不管是确定按钮,还是关闭按钮,都会记录确认信息
        Dim mStr As String = Lang("【取消】", "[Cancel]")
        ' The logged label follows frmMsg.Ok, so closing the dialog is logged as Cancel.
        If Msg = True Then
            mStr = Lang("【确定】", "[Ok]")
        End If
        ReportSaveLog(Lang("算法警告信息：", "APP Warning: ") & info & Lang(" (用户选择了", ", User selected") & mStr & Lang("操作)", ""), True, False)
    End Function

    '选择操作
    Private Function Msg(ByVal info As String, ByVal question As String) As Boolean
        ' Joins the question onto the message with a line break and calls the one-argument Msg, so
        ' logging and the return value are the same.
        Msg = Msg(info & vbCrLf & question)
    End Function

End Class
