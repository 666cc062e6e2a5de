' Lets the host drive the settings form and hear back from it. Write-only properties take in the
' device, options, master flag and language, and read-only ones give back the app name, result,
' program number and "//"-joined name lists. Opt must be set before any report is sent, because it
' sizes mRep.Res, and before Dev, whose eMMC branch reads mOpt.AppName. UpdateAppDevOpt reads the
' app INI, derives NAND settings from the first chip entries of mDev, and writes the INI back.
' Every message goes through the shared mRep record: Report serializes it, raises it through
' ReportApp, then clears its one-shot fields.
Option Strict Off
Imports System.IO
Imports UP2013Module.ModuleDLL

Partial Public Class FormSetting
    Inherits System.Windows.Forms.Form

    Private WithEvents PanelOptionStopByNgCont As System.Windows.Forms.Panel

    Public Event ReportApp As ReportAppEventHandler
    '--------------------------

    Public ReadOnly Property AppName() As String
        Get
            Return gcAppName
        End Get
    End Property

    ''' <summary>
    ''' Picks the nine-entry gAreaName label table from the device type and its chip count, with
    ''' unused slots left empty so the length stays 9. An eMMC type gets only USER when the option
    ''' app name contains EMMC_SD. A NAND or other type gets per-CE labels when its size array has 2
    ''' or more entries. For example, a non-NAND type with SizeNor length 2 gives CE0, CE1, REG1 to
    ''' REG4, EXT1, EXT2, PART.
    ''' </summary>
    Public WriteOnly Property Dev() As UP2013Module.ModuleDLL.gDeviceStructure  '??????Flash???????UpDev(Pro_No).Device????
        Set(ByVal value As UP2013Module.ModuleDLL.gDeviceStructure)
            mDev = value
            If UCase(mDev.types) = "EMMC" Then 'GetSpare??sTypes??EMMC????
                If InStr(UCase(mOpt.AppName), "EMMC_SD") > 0 Then
                    gAreaName = New String() {" USER", "", "", "", "", "", "", "", ""}
                Else
                    gAreaName = New String() {" USER", " EXT_CSD", " BOOT1", " BOOT2", " RPMB", " GPP1", " GPP2", " GPP3", " GPP4"}
                End If
            Else 'GetSpare??sTypes??Nor,NAND,DDR??
                If InStr(UCase(mDev.types), "NAND") > 0 Then
                    If mDev.SizeNand.Length = 1 Then 'Nand??
                        gAreaName = New String() {" USER", " PART", "", "", "", "", "", "", ""}
                    ElseIf mDev.SizeNand.Length = 2 Then 'GetSpare??sTypes????????NandCE.ChipSum>1 and NorCE.ChipSum>1?
                        gAreaName = New String() {" CE0", " CE1", " PART", "", "", "", "", "", ""}
                    Else '??NandCE>=3?NandCE.ChipSum>=2 and NorCE.ChipSum=0?
                        gAreaName = New String() {" CE0", " CE1", " CE2", " CE3", " PART", "", "", "", ""}
                    End If
                Else
                    If mDev.SizeNor.Length = 1 Then 'Nor??
                        gAreaName = New String() {" USER", " REG1", " REG2", " REG3", " REG4", " EXT1", " EXT2", " EXT3", " PART"}
                    ElseIf mDev.SizeNor.Length = 2 Then 'GetSpare??sTypes????????NandCE.ChipSum>1 and NorCE.ChipSum>1?
                        gAreaName = New String() {" CE0", " CE1", " REG1", " REG2", " REG3", " REG4", " EXT1", " EXT2", " PART"}
                    Else '??NorCE>=3?NorrCE.ChipSum>=2 and NandCE.ChipSum=0?
                        gAreaName = New String() {" CE0", " CE1", " CE2", " CE3", " REG1", " REG2", " EXT1", " EXT2", " PART"}
                    End If
                End If
            End If
        End Set
    End Property

    Public WriteOnly Property Master() As Boolean
        Set(ByVal value As Boolean)
            mMaster = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the INI path under gcBasePath and copies AppId, then uses it as the index into MdNc.
    ''' It sizes Res and Tip to 16 slots (0 to 15) and resets the report. Report and InitReport
    ''' index Res(0..7), so they fail until this setter has run.
    ''' </summary>
    Public WriteOnly Property Opt() As UP2013Module.ModuleDLL.gOptionStructure
        Set(ByVal value As UP2013Module.ModuleDLL.gOptionStructure)
            mOpt = value
            mLanguage = mOpt.Language
            mAppIniFileName = UP2013Module.ModuleDLL.gcBasePath & "\INI\" & gcAppName & ".ini"
            mRep.AppId = mOpt.AppId
            mRep.MdNc = mOpt.MdNc(mRep.AppId) 'mNcModule: ? 0? 1?
            ReDim mRep.Res(15)
            ReDim mRep.Tip(15)
            gcUser = GetOemUserName() 'OEM??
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

    ''' <summary>
    ''' Returns eng only when the language is exactly "English"; any other value, including an unset
    ''' one, gives chi.
    ''' </summary>
    Function Lang(ByVal chi As String, ByVal eng As String) As String
        If (mLanguage = "English") Then    '????????Chinese or English????
            Return eng
        Else
            Return chi
        End If
    End Function

    Private Sub AppComm(ByVal OperType As String)         'ActiveMasterBySn  
        mRep.Oper = OperType
        Report()
    End Sub

    ''' <summary>
    ''' Joins fields with "//": AppId, Oper, Res(0..7) joined by "++" with ResAll appended, TipAll,
    ''' Info, Log, Color, Prog, ProgText, Times with two decimals, then Ts. For example, Times 3.456
    ''' becomes "3.46".
    ''' </summary>
    Private Sub Report()
        Dim str As String, rs As String = ""

        For k = 0 To 6
            rs = rs & CStr(mRep.Res(k)) & "++"
        Next
        rs = rs & CStr(mRep.Res(7))
        str = CStr(mRep.AppId) & "//" & mRep.Oper & "//" & rs & "++" & CStr(mRep.ResAll) & "//" & mRep.TipAll & _
              "//" & mRep.Info & "//" & mRep.Log & "//" & CStr(mRep.Color) & "//" & CStr(mRep.Prog) & _
              "//" & mRep.ProgText & "//" & Format(mRep.Times, "#0.00") & "//" & mRep.Ts
        RaiseEvent ReportApp(str)
        ' Oper, Color and the text fields apply to one report only and are reset here; Prog,
        ' Times, Ts and the results carry over to later reports.
        mRep.Oper = "Nornal" 'A01
        mRep.Color = gColor.Black
        mRep.Info = ""
        mRep.Log = ""
        mRep.TipAll = ""
        mRep.ProgText = ""
    End Sub

    ''' <summary>
    ''' Needs Res already dimensioned by Opt; it resets the eight reported results and clears text,
    ''' progress and timing.
    ''' </summary>
    Private Sub InitReport()
        mRep.Oper = "Nornal"
        For k = 0 To 7
            mRep.Res(k) = gRes.Unknow
        Next
        mRep.TipAll = ""
        mRep.Info = ""
        mRep.Log = ""
        mRep.Color = gColor.Black
        mRep.Prog = 0
        mRep.ProgText = ""
        mRep.Times = 0
        mRep.Ts = ""
    End Sub

    Private Sub ReportAlarm(ByVal info As String)
        ' The eight leading spaces indent the alarm text, and the red color lasts only for this
        ' report because Report restores black.
        mRep.Info = "        " & info
        mRep.Color = gColor.Red
        Report()
    End Sub

    ''' <summary>
    ''' A true normal puts the text in Info and a true mass puts it in Log; both may be set. With
    ''' neither set, only the operation name is sent.
    ''' </summary>
    Private Sub ReportSaveLog(ByVal info As String, ByVal normal As Boolean, ByVal mass As Boolean)
        If normal Then
            mRep.Info = info
        End If
        If mass Then
            mRep.Log = info
        End If

        mRep.Oper = "SaveLogNormalMass" 'A08
        Report()
    End Sub

    ''' <summary>
    ''' Any exception shows a message box tagged EUA01, and the INI is then not written back.
    ''' </summary>
    Public Sub UpdateAppDevOpt()
        Try
            ReadAppIni(False, mAppIni, mDev, mOpt, mAppIniFileName)
            With mAppIni
                If IsUidSupport(mDev.Device, "", 0) Then .StopByCid = True Else

                '-----------------------ini???
                .UserBlockEnd = mDev.SizeNandBlockSum(0) - 1

                Dim Jmain As Integer
                ' The bad-block mark offset equals the main page size, except for 512-byte pages:
                ' 2048 gives 2048, while 512 gives 517.
                Jmain = mDev.SizeNandMain(0)
                If Jmain = 512 Then
                    .BadBlockMarkAddr = Jmain + 5
                Else
                    .BadBlockMarkAddr = Jmain
                End If
                '------------------------
                Dim iSwBit As Integer, iSwByte As Integer, iBadBlockMax As Integer
                GetInitSwbit(mDev.SizeNand(0), mDev.SizeNandPage(0), mDev.SizeNandBlockSum(0), mDev.BlockFormat, iSwBit, iSwByte, iBadBlockMax)
                ' Keeps the SwBit read from the INI when SwBitByPart was set there; SwBitByPart is
                ' itself reassigned further down.
                If Not .SwBitByPart Then
                    .SwBit = iSwBit
                End If
                .SwByte = iSwByte
                .BadBlockMaxCound = iBadBlockMax
                ' Skip mode is 1 for data file types 1 or 2 or a device name containing PART, and
                ' 2 for HARD. Otherwise it is 0, unless a file exists at the FileName index equal
                ' to the SizeNand count. For example, with two CE entries and three file names, an
                ' existing FileName(2) gives mode 1.
                If .DataFileType = 1 Or .DataFileType = 2 Or InStr(UCase(mDev.Device), "PART") > 0 Then
                    .SkipBadBlockMode = 1
                ElseIf InStr(UCase(mDev.Device), "HARD") > 0 Then
                    .SkipBadBlockMode = 2
                Else
                    .SkipBadBlockMode = 0
                    If Not mOpt.FileName Is Nothing Then
                        If mOpt.FileName.Length > (mDev.SizeNand.Length) Then
                            If File.Exists(mOpt.FileName(mDev.SizeNand.Length)) Then
                                .SkipBadBlockMode = 1
                            End If
                        End If
                    End If
                End If
                If .DataFileType = 2 Then 'NandCE
                    .BadBlockMaxByPart = True
                    .SwBitByPart = True
                Else
                    .BadBlockMaxByPart = False
                    .SwBitByPart = False
                End If

                If InStr(UCase(gcAppName), "ECCB001") > 0 Then
                    .IntEccEnable = False
                Else
                    ' Recomputes SwBit, SwByte and the bad-block maximum straight into the INI
                    ' fields, replacing the values set above. SwBit is forced to 0 with no spare
                    ' area or a block format starting with "0", and a zero SwBit turns internal
                    ' ECC on.
                    GetInitSwbit(mDev.SizeNand(0), mDev.SizeNandPage(0), mDev.SizeNandBlockSum(0), mDev.BlockFormat, .SwBit, .SwByte, .BadBlockMaxCound)
                    If mDev.SizeNandSpare(0) = 0 Or Mid(mDev.BlockFormat, 1, 1) = "0" Then
                        .SwBit = 0
                    End If
                    If .SwBit = 0 Then
                        .IntEccEnable = True
                    Else
                        .IntEccEnable = False
                    End If
                End If
                .SpareFileEnable = True
                .SpareChipEnable = True

                If InStr(LCase(gcAppName), "eraselast") > 0 Then
                    .EraseLast = True
                    .EraseLastCount = 0
                Else
                    .EraseLast = False
                    .EraseLastCount = 0
                End If

                ' Sets its own skip mode, ECC settings and mark address 2051; the name checks
                ' after the description can still change the skip mode.
                If InStr(gcAppName, "NAND_RTL8735B_AP2") > 0 Then
                    .SkipBadBlockMode = 1
                    .IntEccEnable = True
                    .IntEccMode = 0
                    .BadBlockMarkAddr = 2051
                End If

                If InStr(LCase(gcAppName), "eraselast") > 0 Then
                    gcAppInfo = "Support read UID for specified device, Erase at the last step of Program Flow."
                ElseIf InStr(gcAppName, "NAND_ECC_SNA") > 0 Or InStr(gcAppName, "NAND_SMT") > 0 Then
                    gcAppInfo = "Support Not Access Spare Area for Chip Internal ECC Code."
                ElseIf InStr(gcAppName, "NAND_ECC_S64") > 0 Then
                    gcAppInfo = "Support read UID for specified device, No Verify spare data."
                ElseIf InStr(gcAppName, "NAND_RTL8735B_AP2") > 0 Then
                    gcAppInfo = "Support read UID for specified device, Write dynamic PRD by Custom solution, etc."
                ElseIf InStr(gcAppName, "NAND_UID") > 0 Then
                    gcAppInfo = "Support read UID for specified device."
                Else
                    gcAppInfo = ""
                End If
                ' Only the description chosen above is stored in the INI; the gcAppInfo values set
                ' in the next block change the global but not .AppInfo.
                .AppInfo = gcAppInfo 'A18
                If InStr(gcAppName, "NAND_Partition") > 0 Then
                    .SkipBadBlockMode = 1
                    gcAppInfo = "Support BBM of Skip Bad Block in Partition for NAND flash."
                ElseIf InStr(gcAppName, "NAND_Hard_Copy") > 0 Then
                    .SkipBadBlockMode = 2
                    gcAppInfo = "Support BBM of Hard Copy for NAND flash."
                ElseIf InStr(gcAppName, "NAND_Skip") > 0 Then
                    .SkipBadBlockMode = 0
                    gcAppInfo = "Support BBM of Skip Bad Block for NAND flash."
                End If
                WriteAppIni(mAppIni, mAppIniFileName)
            End With

        Catch ex As Exception
            MsgOk(gcAppName & " Error(EUA01)！" & vbCrLf & ex.ToString, "")
        End Try
    End Sub

    Public ReadOnly Property AddOper() As String
        Get
            AddOper = ""
        End Get
    End Property

    ''' <summary>
    ''' The result is one "//"-separated list of operation names; the empty assignment before it is
    ''' overwritten.
    ''' </summary>
    Public ReadOnly Property DecOper() As String
        Get
            DecOper = ""
            DecOper = "tsbScanMaster//tsbProgram//tsmProgramFlash"
        End Get
    End Property

    WriteOnly Property ShowType() As String
        Set(ByVal value As String)
            mShowType = value
        End Set
    End Property

    ReadOnly Property FormFileName() As String
        Get
            ' The first "//"-separated form name depends on the app name, and the other four are
            ' the same in every case.
            If InStr(gcAppName, "NAND_RTL8735B_AP2") > 0 Then
                FormFileName = "FileNand848ProRTL8735B//Option848Pro//Edit848Pro//Select848Pro//Touch848Pro"
            ElseIf InStr(gcAppName, "NAND_SMT") > 0 Then
                FormFileName = "FileNand848ProSmt//Option848Pro//Edit848Pro//Select848Pro//Touch848Pro"
            Else
                FormFileName = "FileNand848Pro//Option848Pro//Edit848Pro//Select848Pro//Touch848Pro"
            End If
        End Get
    End Property

    Private Sub FormSetting_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        ' Clearing the close type on each activation makes a later close without a button count as
        ' pressing X.
        mFormCloseType = "" 'A06
    End Sub

    Private Sub FormSetting_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        Dim info As String

        info = Lang("关闭窗口", "Closed window") & " [" & Me.Text & "] "
        ' A close through Ok with a Mass show type also sends the about text, in Chinese, to Log
        ' only.
        If mFormCloseType = "Ok" Then
            info = info & Lang("(通过按[确定])", "by press [Ok] button.")
            If InStr(mShowType, "Mass") > 0 Then
                ReportSaveLog("点击【确定】按钮即表示你已阅读并同意如下的算法信息、软件版权和责任声明：" & vbCrLf & GetAppAbout("Chinese"), False, True) 'A07
            End If
        ElseIf mFormCloseType = "Cancel" Then
            info = info & Lang("(通过按[退出])", "by press [Exit] button.")
        ElseIf mFormCloseType = "GetAppInfo" Then
            info = Lang("    已选择算法: ", "    Selected Algo, ") & gcAppName & " (V3.2.08.24)" 'B
            If InStr(gcAppName, "SpiNAND_BBT0_HM") > 0 Then 'B
                info = info & "，客户方案指定写入动态BBT"
            ElseIf InStr(gcAppName, "SpiNAND_RTL8735B_AP2") > 0 Then 'B
                info = info & "，客户方案指定写入动态PRD等"
            End If
            If mProNo = 1 Then
                info = info & "，已初始化算法设置"
            End If 'B
            mRep.Info = info & "..." : mRep.Color = gColor.Red : Report() 'Application Select 
            Exit Sub
        Else
            info = info & Lang("(通过按[X])", "by press [X].")
        End If

        info = info & "   (" & Now.ToString & ")"
        ' With a Mass show type the closing line is sent twice: first as a log entry, then as red
        ' info.
        If InStr(mShowType, "Mass") > 0 Then ReportSaveLog(info, False, True)
        mRep.Info = info : mRep.Color = gColor.Red : Report()
    End Sub

End Class
