Option Compare Text
Option Explicit On

Imports ModuleApp
Imports UP2013Module.ModuleDLL
Imports ModuleOption

''' <summary>
''' What the host sets and reads on the settings dialog, the reports it raises, its message boxes,
''' and the form's Load and button handlers (as part 001's FormSetting has them).
''' </summary>
Partial Public Class FormSetting

    ''' <summary>
    ''' Report raises this with one string, and the example host attaches a handler that takes a
    ''' single String by reflection, so the delegate must accept one String argument.
    ''' </summary>
    Public Event ReportApp As ReportAppEventHandler

    ''' <summary>
    ''' mOk stays False until ButtonOk_Click gets past CheckAppIni and writes the INI file. Load and
    ''' Cancel both set it back to False.
    ''' </summary>
    Private mOk As Boolean, mProNo As Integer, mMaster As Boolean
    Private mLanguage As String = "Chinese"
    Private mAppIniFileName As String
    ''' <summary>
    ''' Set to "Ok" or "Cancel" by the two buttons. It stays "" when the form closes any other way.
    ''' </summary>
    Private mFormCloseType As String = ""
    ''' <summary>
    ''' Msg and MsgOk share this one message box. Both overwrite Title, Info and CancelVisible
    ''' before each ShowDialog.
    ''' </summary>
    Private frmMsg As New FormMsgBox

    Public ReadOnly Property AppName() As String
        Get
            Return gcAppName
        End Get
    End Property

    Public WriteOnly Property Dev() As gDeviceStructure
        Set(ByVal value As gDeviceStructure)
            mDev = value
        End Set
    End Property

    Public WriteOnly Property Master() As Boolean
        Set(ByVal value As Boolean)
            mMaster = value
        End Set
    End Property

    Public WriteOnly Property Opt() As gOptionStructure
        Set(ByVal value As gOptionStructure)
            ' Load reads mAppIniFileName and the report arrays, so Opt must be set before the form
            ' is shown, as the example host does.
            mOpt = value
            ' A later Language set replaces this value. The example host sets Language after Opt.
            mLanguage = mOpt.Language
            mAppIniFileName = gcBasePath & "\INI\" & gcAppName & ".ini"
            mRep.AppId = mOpt.AppId
            mRep.MdNc = mOpt.MdNc(mRep.AppId)
            ' Each ReDim gives 16 entries, indexes 0 to 15, but InitReport and Report use only 0
            ' to 7.
            ReDim mRep.Res(15)
            ReDim mRep.Tip(15)
            InitReport()
        End Set
    End Property

    ReadOnly Property Ok() As Boolean
        Get
            Return mOk
        End Get
    End Property

    ReadOnly Property ProNo() As Integer
        Get
            Return mProNo
        End Get
    End Property

    WriteOnly Property Language() As String
        Set(ByVal value As String)
            mLanguage = value
        End Set
    End Property

    WriteOnly Property ShowType() As String
        Set(ByVal value As String)
            mShowType = value
        End Set
    End Property

    ''' <summary>English text when the form's language is "English", else the Chinese.</summary>
    Function Lang(ByVal chi As String, ByVal eng As String) As String
        ' Option Compare Text makes this test ignore case, so "english" also gives the English
        ' text. Any other value, including "", gives the Chinese.
        Return ModuleOption.Lang(chi, eng, If(mLanguage = "English", "English", "Chinese"))
    End Function

    Private Sub Report()
        Dim rs As String = ""
        For k = 0 To 6
            ' Builds the eight results joined by "++". After InitReport this gives
            ' "8++8++8++8++8++8++8++8".
            rs = rs & CStr(CInt(mRep.Res(k))) & "++"
        Next
        rs = rs & CStr(CInt(mRep.Res(7)))
        ' Fields are joined by "//" in this order: AppId, Oper, results ++ ResAll, TipAll, Info,
        ' Log, Color, Prog, ProgText, Times, Ts. Times is formatted "#0.00", so 0 is sent as
        ' "0.00".
        RaiseEvent ReportApp(CStr(mRep.AppId) & "//" & mRep.Oper & "//" & rs & "++" & CStr(CInt(mRep.ResAll)) & "//" & mRep.TipAll &
              "//" & mRep.Info & "//" & mRep.Log & "//" & CStr(CInt(mRep.Color)) & "//" & CStr(mRep.Prog) &
              "//" & mRep.ProgText & "//" & Format(mRep.Times, "#0.00") & "//" & mRep.Ts)
        ' Only Oper, Color and the text fields are reset, so the next report does not repeat them.
        ' Res, ResAll, Prog, Times and Ts carry over.
        mRep.Oper = "Nornal"
        mRep.Color = gColor.Black
        mRep.Info = "" : mRep.Log = "" : mRep.TipAll = "" : mRep.ProgText = ""
    End Sub

    Private Sub InitReport()
        mRep.Oper = "Nornal"
        For k = 0 To 7
            ' Every one of the eight result slots starts at 8.
            mRep.Res(k) = 8
        Next
        mRep.TipAll = "" : mRep.Info = "" : mRep.Log = "" : mRep.ProgText = "" : mRep.Ts = ""
        mRep.Color = gColor.Black
        mRep.Prog = 0 : mRep.Times = 0
    End Sub

    Private Sub ReportAlarm(ByVal info As String)
        ' The alarm text is indented by eight spaces and shown in red. Report resets the colour to
        ' black afterwards.
        mRep.Info = "        " & info
        mRep.Color = gColor.Red
        Report()
    End Sub

    ''' <summary>normal puts info on screen, mass into the mass-production log.</summary>
    Private Sub ReportSaveLog(ByVal info As String, ByVal normal As Boolean, ByVal mass As Boolean)
        ' Either flag or both may be set. A field whose flag is False is sent as the last Report
        ' left it, which is empty.
        If normal Then mRep.Info = info
        If mass Then mRep.Log = info
        ' This Oper marks the report as a log request. Report returns it to "Nornal" once the
        ' report is raised.
        mRep.Oper = "SaveLogNormalMass"
        Report()
    End Sub

    Private Function MsgOk(ByVal info As String, Optional ByVal title As String = "") As Boolean
        frmMsg.Title = Lang("算法警告", "APP Warning") & title : frmMsg.Info = info
        frmMsg.CancelVisible = False
        ' The result is frmMsg.Ok, but the log line below always records [Ok].
        frmMsg.ShowDialog() : MsgOk = frmMsg.Ok
        ReportSaveLog(Lang("算法警告信息：", "APP Warning: ") & info & Lang(" (用户选择了【确定】操作)", ", User selected [Ok]"), True, False)
    End Function

    Private Function Msg(ByVal info As String) As Boolean
        frmMsg.Title = Lang("算法警告", "APP Warning") : frmMsg.Info = info
        frmMsg.CancelVisible = True
        frmMsg.ShowDialog() : Msg = frmMsg.Ok
        Dim mStr As String = If(Msg, Lang("【确定】", "[Ok]"), Lang("【取消】", "[Cancel]"))
        ' The user's choice is written into the log line as [Ok] or [Cancel].
        ReportSaveLog(Lang("算法警告信息：", "APP Warning: ") & info & Lang(" (用户选择了", ", User selected") & mStr & Lang("操作)", ""), True, False)
    End Function

    Private Function Msg(ByVal info As String, ByVal question As String) As Boolean
        ' The question is shown on its own line below the message.
        Msg = Msg(info & vbCrLf & question)
    End Function

    Private Sub FormSetting_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' mBusy stays set until the end of Load, so handlers that test it, such as
        ' ButtonReProgramSetting_Click, do nothing while the controls are being filled.
        mBusy = True
        InitReport()
        Me.Text = gcAppName
        ' Passes False here. ButtonDefault_Click makes the same call with True to load the device
        ' defaults.
        ReadAppIni(False, mAppIni, mDev, mOpt, mAppIniFileName)

        ComboBoxAdNo.Items.Clear()
        ' Item 0 is "All" and items 1 to Md are socket numbers, so an item's index equals its
        ' socket number. With Md 0 only "All" is listed.
        ComboBoxAdNo.Items.Add(Lang("全部", "All"))
        For i As Integer = 1 To mDev.Md
            ComboBoxAdNo.Items.Add(i.ToString)
        Next
        ' One-off jobs other than the flows edit only the options; Mass shows the flow read-only.
        Dim isFlow As Boolean = InStr(mShowType, "Mass") > 0 Or InStr(mShowType, "Auto") > 0 Or InStr(mShowType, "Setting") > 0
        GroupBoxFlow.Enabled = Not (InStr(mShowType, "Mass") > 0 Or mOpt.LockImage)
        ' The Default button follows the flow group, so defaults cannot change a read-only flow.
        ButtonDefault.Enabled = GroupBoxFlow.Enabled
        CheckBoxBlank.Enabled = isFlow : CheckBoxErase.Enabled = isFlow : CheckBoxProgram.Enabled = isFlow
        ButtonNewProgramSetting.Enabled = isFlow : ButtonReProgramSetting.Enabled = isFlow : ButtonQcVerifySetting.Enabled = isFlow

        DisplayAppIni()
        DisplayAppControl()
        TabControlAlgo.SelectTab(TabPageAuto)
        mOk = False
        mBusy = False
    End Sub

    Private Sub ButtonOk_Click(sender As Object, e As EventArgs) Handles ButtonOk.Click
        ' A refused value keeps the form open and the INI file unchanged.
        SaveAppIni()
        ' SaveAppIni must run before CheckAppIni, and WriteAppIni only after the check passes.
        If CheckAppIni() = False Then Exit Sub
        WriteAppIni(mAppIni, mAppIniFileName)
        ReportSetting()
        mOk = True
        mFormCloseType = "Ok"
        Me.Close()
    End Sub

    Private Sub ButtonDefault_Click(sender As Object, e As EventArgs) Handles ButtonDefault.Click
        Beep()
        ' Declining leaves both the controls and mAppIni unchanged.
        If Not Msg(Lang("如果选择默认设置, 已经设置的参数将更新为初始值, 请根据烧录方案确认更改所需值。", "Default settings replace the values set so far by the device's initial values."), Lang("按【确定】继续默认设置操作吗？", "Continue with the default settings?")) Then Exit Sub
        ' Defaults come from the device and reach only the controls; the file is written on Ok.
        ReadAppIni(True, mAppIni, mDev, mOpt, mAppIniFileName)
        ' mBusy is held while DisplayAppIni fills the controls, as in Load.
        mBusy = True
        DisplayAppIni()
        mBusy = False
    End Sub

    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles ButtonCancel.Click
        ' Closing without WriteAppIni leaves the INI file as it was.
        mOk = False : mFormCloseType = "Cancel" : Me.Close()
    End Sub

    ''' <summary>
    ''' Preset for chips that already hold data: ID and bad-block check, no blank check, erase with
    ''' its bad-block check, then program and verify.
    ''' </summary>
    Private Sub ButtonReProgramSetting_Click(sender As Object, e As EventArgs) Handles ButtonReProgramSetting.Click
        ' Returns while Load, Default or another handler holds mBusy.
        If mBusy Then Exit Sub
        mBusy = True

        ' This text does not go through Lang, so it appears in Chinese even when the form is in
        ' English.
        Dim tStr As String = "选择【" & ButtonReProgramSetting.Text & "】，后续的烧录将按照已有数据芯片(旧料)重新烧录设置进行：选择了〖擦除〗操作。" & vbCrLf
        tStr &= "    注意：如果需要烧录全新芯片，请选择【" & ButtonNewProgramSetting.Text & "】！"
        Beep()
        If Msg(tStr, "是否【确定】继续选择？") Then
            ' The confirmed text is also sent to the host as a red alarm report.
            ReportAlarm(tStr)

            CheckBoxCheckId.Checked = True
            CheckBoxCheckBadBlock.Checked = True
            CheckBoxBlank.Checked = False
            ' These enable states are set directly to match the cleared blank-check box, because
            ' mBusy is held during the change.
            ComboBoxBlankBlocks.Enabled = CheckBoxBlank.Checked
            RadioButtonBlankStop.Enabled = CheckBoxBlank.Checked
            RadioButtonBlankErase.Enabled = CheckBoxBlank.Checked
            CheckBoxErase.Checked = True
            CheckBoxEraseCheckBadBlock.Checked = True
            CheckBoxEraseBlank.Checked = False

            CheckBoxProgram.Checked = True
            CheckBoxVerify.Checked = True

            ' Switches to the Auto tab so the user sees the preset that was just applied.
            TabControlAlgo.SelectTab(TabPageAuto)
        End If
        ' Released on both paths, whether the user confirmed or declined.
        mBusy = False
    End Sub

End Class
