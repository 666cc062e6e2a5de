' Builds and sends progress and result reports for a programmer with up to eight sockets, and
' loads the partition tables that drive per-area work. Reporting runs through the shared mRep
' record: the Report* helpers fill its fields, then Report flattens it into one delimited string,
' raises ReportFlash, and clears the one-shot fields. Setting Opt must come before the first
' report, because it sizes mRep.Res and mRep.Tip to 16 entries and sets the language used by Lang.
' CalcPar reads one BufferN.par file per selected area into mPar and mParCountArea, and stops on
' the first format or checksum error.
Option Compare Text
Imports System.IO
Partial Friend Class ClassFlash
    Private mSpiReg(63) As Byte
    Private mIdm(7), mIdv(7), mPsn(7) As String
    Private mBBT() As Byte
    Private mBadBlocks(7) As Integer
    ''' <summary>
    ''' One code per partition, filled by CalcPar: 0 when the stored checksum is zero, &amp;HFF when
    ''' it equals size times &amp;HFF, and 1 otherwise.
    ''' </summary>
    Private mParData00FF01(0) As Integer
    Private mPar As UP2013Module.ModuleDLL.gPartStructure
    ''' <summary>
    ''' Number of partitions per area (indices 0 to 4); CalcPar sets an area with only a header line
    ''' to 1.
    ''' </summary>
    Private mParCountArea(4) As Integer
    Private mCid(7), mCidOld(7) As String
    Private mMdErrorByCid, mMdErrorByOtp, mMdErrorByBlank As Integer
    Private mMdStopByNgCont(7) As Integer
    Private mErrorByAdapter As Boolean = False
    ''' <summary>
    ''' Events raised by this object are forwarded through ReportDll, so both its own reports and
    ''' its forwarded reports reach listeners as ReportFlash.
    ''' </summary>
    Private WithEvents clsDll As New UP2013DLL.ClassDll
    Public Event ReportFlash(ByVal rep As String)
    ''' <summary>
    ''' Label for the current operation. It is computed when the object is created, before Opt sets
    ''' mLanguage, so it starts in English until Oper is set.
    ''' </summary>
    Private mOperByUpMain As String = Lang("操作", "Operate")
    Private mOk As Boolean
    Friend mCancel As Boolean = False
    Private mBusy As Boolean = False
    Private mShowTouch As Boolean
    Private mLanguage As String
    Private mErrorMassCount(7) As Integer
    Private mAdSn As String = ""
    Private mMassNum As Integer = 0
    Private mPart() As Integer
    Private mPartLen As Integer = 6
    Private mPartCount As Integer = 1
    Private mDBT_FF(0) As Integer
    Private mDBT_Count As Integer
    Friend Property Dev() As UP2013Module.ModuleDLL.gDeviceStructure
        Get
            Return mDev
        End Get
        Set(ByVal value As UP2013Module.ModuleDLL.gDeviceStructure)
            mDev = value
            clsDll.Dev = value
            ' Area labels follow the number of NAND sizes: one size gives USER plus PART, two give
            ' CE0, CE1 and PART, and any other count gives CE0 to CE3 plus PART. The rest of the
            ' nine slots are left empty.
            If mDev.SizeNand.Length = 1 Then
                ModuleApp.gAreaName = {" USER", " PART", "", "", "", "", "", "", ""}
            ElseIf mDev.SizeNand.Length = 2 Then
                ModuleApp.gAreaName = {" CE0", " CE1", " PART", "", "", "", "", "", ""}
            Else
                ModuleApp.gAreaName = {" CE0", " CE1", " CE2", " CE3", " PART", "", "", "", ""}
            End If
        End Set
    End Property
    Friend Property Opt() As UP2013Module.ModuleDLL.gOptionStructure
        Get
            Return mOpt
        End Get
        Set(ByVal value As UP2013Module.ModuleDLL.gOptionStructure)
            mOpt = value
            clsDll.Opt = value
            ' Lang reads mLanguage, so any text built after this point follows the new language.
            mLanguage = mOpt.Language
            mRep.AppId = mOpt.AppId
            ' MdNc is picked per programmer site by AppId; ResAll and ResAllByMd then mark every
            ' socket whose bit is set in it as 254.
            mRep.MdNc = mOpt.MdNc(mRep.AppId)
            ' Resets the per-socket result and tip arrays to 16 entries and the partition arrays
            ' to five areas with one partition each, dropping any earlier contents.
            ReDim mRep.Res(15), mRep.Tip(15)
            ReDim mPar.ParAddrFile(4, 0), mPar.ParAddrCard(4, 0), mPar.ParAddrChip(4, 0), mPar.ParSize(4, 0), mPar.ParCheckSum(4, 0)
            ReDim mPar.DataSize(4), mPar.AreaCheckSum(4), mParCountArea(4)
            ModuleOption.gcUser = ModuleOption.GetOemUserName()
        End Set
    End Property
    Friend WriteOnly Property AppIni() As ModuleApp.AppIniStructure
        Set(ByVal value As ModuleApp.AppIniStructure)
            mAppIni = value
        End Set
    End Property
    Public WriteOnly Property Oper() As String
        Set(ByVal value As String)
            mRep.OperByUpMain = value
            ' The raw operation name is kept in mRep, and only its display label is translated;
            ' unknown names fall back to the generic "Operate" label.
            Select Case value
                Case "MassProgram", "AutoProgram"
                    mOperByUpMain = Lang("烧录", "Program")
                Case "CheckId"
                    mOperByUpMain = Lang("检查", "Check")
                Case "ReadFlash"
                    mOperByUpMain = Lang("读取", "Read")
                Case "EraseFlash"
                    mOperByUpMain = Lang("擦除", "Erase")
                Case "BlankFlash"
                    mOperByUpMain = Lang("查空", "Blank Check")
                Case "ProgramFlash"
                    mOperByUpMain = Lang("编程", "Program")
                Case "VerifyFlash"
                    mOperByUpMain = Lang("校验", "Verify")
                Case Else
                    mOperByUpMain = Lang("操作", "Operate")
            End Select
        End Set
    End Property
    Friend Property Ok() As Boolean
        Get
            Return mOk
        End Get
        Set(ByVal value As Boolean)
            mOk = value
        End Set
    End Property
    Friend Property Cancel() As Boolean
        Get
            Return mCancel
        End Get
        Set(ByVal value As Boolean)
            ' The flag is passed to the DLL object so that work in progress there sees it too. Any
            ' setting also clears mBusy.
            clsDll.Cancel = value
            mCancel = value
            mBusy = False
        End Set
    End Property
    Friend Property StartByAuto() As Integer
        Get
            Return mRep.StartByAuto
        End Get
        Set(ByVal value As Integer)
            mRep.StartByAuto = value
        End Set
    End Property
    Friend Property RetryByAuto() As Integer
        Get
            Return mRep.RetryByAuto
        End Get
        Set(ByVal value As Integer)
            mRep.RetryByAuto = value
        End Set
    End Property
    Friend Property RetryStartByAuto() As Integer
        Get
            ' The getter returns RetryByAuto, while the setter writes the same value to both
            ' RetryByAuto and StartByAuto.
            Return mRep.RetryByAuto
        End Get
        Set(ByVal value As Integer)
            mRep.RetryByAuto = value
            mRep.StartByAuto = value
        End Set
    End Property
    Friend Property VerifyByAuto() As Integer
        Get
            Return mRep.VerifyByAuto
        End Get
        Set(ByVal value As Integer)
            mRep.VerifyByAuto = value
        End Set
    End Property
    Friend Property StopByAuto() As Boolean
        Get
            Return mRep.StopByAuto
        End Get
        Set(ByVal value As Boolean)
            mRep.StopByAuto = value
        End Set
    End Property
    Friend WriteOnly Property ShowTouch() As Boolean
        Set(ByVal value As Boolean)
            mShowTouch = value
        End Set
    End Property
    Friend WriteOnly Property ReConnect() As Boolean
        Set(ByVal value As Boolean)
            If value Then clsDll.rc()
        End Set
    End Property
    Friend Function GetDev() As Boolean
        Dim result As Boolean
        result = clsDll.GetDev
        ' mDev is only overwritten when the DLL call succeeds, so a failed read keeps the last
        ' good device data.
        If result Then mDev = clsDll.Dev
        Return result
    End Function
    Friend Function GetOpt() As Boolean
        Dim result As Boolean
        result = clsDll.GetOpt
        If result Then mOpt = clsDll.Opt
        Return result
    End Function
    Friend Function GetDat() As Boolean
        Return clsDll.GetDat
    End Function
    Friend Function Lang(chi As String, eng As String) As String
        ' Only the exact text "Chinese" selects the first argument; with Option Compare Text the
        ' match ignores case. An unset or other language gives English.
        If mLanguage = "Chinese" Then
            Return chi
        Else
            Return eng
        End If
    End Function
    Private Sub ReportDll(ByVal rep As String) Handles clsDll.ReportDll
        RaiseEvent ReportFlash(rep)
    End Sub
    ''' <summary>
    ''' Flattens mRep into
    ''' "AppId//Oper//Res0++…++Res7++ResAll//Tip0++…++Tip7//Info//Log//Color//Prog//ProgText//Times//Ts".
    ''' Only sockets 0 to 7 are sent, even though the arrays hold 16. After raising the event, it
    ''' clears the one-shot text fields.
    ''' </summary>
    Friend Sub Report()
        Dim sp, tp, rep As String, i As Integer
        sp = ""
        tp = ""
        For i = 0 To 6
            sp &= mRep.Res(i) & "++"
            tp &= mRep.Tip(i) & "++"
        Next
        sp &= mRep.Res(7)
        tp &= mRep.Tip(7)
        ' Clamps progress into 0 to 100 before sending, so 120 is sent as 100 and -5 as 0.
        If mRep.Prog > 100.0 Then mRep.Prog = 100
        If mRep.Prog < 0 Then mRep.Prog = 0
        rep = mRep.AppId & "//" & mRep.Oper & "//" & sp & "++" & mRep.ResAll & "//" & tp & "//" & mRep.Info & "//" & mRep.Log & "//" & mRep.Color & "//" & mRep.Prog & "//" & mRep.ProgText & "//" & Format(mRep.Times, "#0.00") & "//" & mRep.Ts
        RaiseEvent ReportFlash(rep)
        ' Color goes back to 7, the value the normal-start paths use, so a later report that does
        ' not set a color shows as normal.
        mRep.Color = 7
        mRep.Info = ""
        mRep.Log = ""
        mRep.TipAll = ""
        mRep.ProgText = ""
        For i = 0 To 7
            ' Result codes 0 to 3 stay for the next report. Any other value, such as 128 for busy
            ' or 254 for not connected, is reset to 8.
            If mRep.Res(i) = 1 Or mRep.Res(i) = 0 Or mRep.Res(i) = 2 Or mRep.Res(i) = 3 Then
            Else
                mRep.Res(i) = 8
            End If
            mRep.Tip(i) = ""
        Next
    End Sub
    Friend Sub InitReport()
        ' Times is set to the tick count here and then cleared to 0 below, so elapsed time is
        ' measured from the tick stored by ReportStart or ReportStartMass.
        mRep.Times = My.Computer.Clock.TickCount
        mRep.Oper = "StartProgram"
        ReDim mRep.Res(15), mRep.Tip(15)
        Dim i As Integer
        For i = 0 To 15
            mRep.Res(i) = 8
            mRep.Tip(i) = ""
        Next
        mRep.ResAll = 8
        mRep.Info = ""
        mRep.Log = ""
        mRep.Prog = 0
        mRep.ProgText = ""
        mRep.Times = 0
        mRep.Ts = ""
    End Sub
    Friend Sub ResAllByMd(ByVal res As UP2013Module.ModuleDLL.gRes)
        Dim i As Integer
        For i = 0 To 7
            ' Sockets flagged in MdNc are always marked 254. Otherwise only sockets in mRep.Md get
            ' the new result. For example, MdNc=&H80 and Md=&H05 set socket 7 to 254, sockets 0
            ' and 2 to res, and leave the rest unchanged.
            If mRep.MdNc And 2 ^ i Then
                mRep.Res(i) = 254
            Else
                If mRep.Md And 2 ^ i Then mRep.Res(i) = res
            End If
        Next
    End Sub
    Friend Sub ResAll(ByVal res As UP2013Module.ModuleDLL.gRes)
        Dim i As Integer
        For i = 0 To 7
            ' Same as ResAllByMd, except that every socket not flagged in MdNc gets res, whether
            ' or not it is in Md.
            If mRep.MdNc And 2 ^ i Then
                mRep.Res(i) = 254
            Else
                mRep.Res(i) = res
            End If
        Next
    End Sub
    ''' <summary>
    ''' On empty info it only resets the start tick and progress, and returns without reporting;
    ''' Oper is then left as "DisplayInfo".
    ''' </summary>
    Friend Sub ReportStartMass(ByVal progtext As String, ByVal info As String)
        mRep.Times = My.Computer.Clock.TickCount
        mRep.Oper = "DisplayInfo"
        mRep.Prog = 0.0
        If info = "" Then Exit Sub
        mRep.ProgText = progtext
        mRep.Info = "    " & info
        ' Site numbers in the log are one-based, so AppId 0 shows as 1.
        mRep.Log = "    " & Lang("编程器主机", "Programmer ") & (mRep.AppId + 1).ToString & " " & info
        mRep.Color = 7
        Dim i As Integer
        For i = 0 To 7
            ' Only sockets that are running (1) or idle (8) get the progress text; finished or
            ' failed sockets keep their tips.
            If mRep.Res(i) = 1 Or mRep.Res(i) = 8 Then mRep.Tip(i) = progtext
        Next
        Report()
        mRep.Oper = "Programming"
    End Sub
    Friend Sub ReportStart(ByVal progtext As String, ByVal info As String)
        mRep.Times = My.Computer.Clock.TickCount
        mRep.Oper = "DisplayInfo"
        mRep.Prog = 0.0
        ' Unlike ReportStartMass, this writes no log line and also resets ResAll to 8 before
        ' reporting.
        If info = "" Then Exit Sub
        mRep.ProgText = progtext
        mRep.Info = "    " & info
        mRep.Color = 7
        mRep.ResAll = 8
        Dim i As Integer
        For i = 0 To 7
            If mRep.Res(i) = 1 Or mRep.Res(i) = 8 Then mRep.Tip(i) = progtext
        Next
        Report()
        mRep.Oper = "Programming"
    End Sub
    ''' <summary>
    ''' Marks a single-socket run as busy by setting both ResAll and Res(0) to 128. isCancel later
    ''' turns that 128 back into 8 on cancel.
    ''' </summary>
    Private Sub ReportOnceStart(Optional ByVal info As String = "", Optional ByVal progText As String = "")
        mRep.Oper = "DisplayInfo"
        mRep.ResAll = 128
        mRep.Res(0) = 128
        mRep.Prog = 0.0
        ' When both texts are given, the line is shown as a normal start in color 7. When only
        ' info is given, it gets a deeper indent and color 1, like ReportAlarm.
        If progText <> "" And info <> "" Then
            mRep.ProgText = progText
            mRep.Info = "    " & info
            mRep.Color = 7
        ElseIf info <> "" Then
            mRep.Info = "        " & info
            mRep.Color = 1
        Else
            mRep.Info = ""
        End If
        Report()
        mRep.Oper = "Programming"
    End Sub
    Private Sub ReportOnceEnd(Optional ByVal info As String = "")
        mRep.ResAll = 1
        mRep.Prog = 100.0
        If info <> "" Then
            mRep.Info = "        " & info
            mRep.Color = 1
        End If
        Report()
        mRep.Oper = "Programming"
    End Sub
    Friend Sub ReportAlarmSdk(ByVal info As String)
        ' The alarm is only shown when the application runs from one fixed folder; everywhere else
        ' the call does nothing.
        If InStr(UCase(My.Application.Info.DirectoryPath), "E:\UP848PRO\VB\", CompareMethod.Text) > 0 Then ReportAlarm(":: " & info, False)
    End Sub
    Friend Sub ReportAlarm(ByVal info As String, Optional ByVal mass As Boolean = False)
        mRep.Oper = "DisplayInfo"
        mRep.Info = "        " & info
        ' The log line is written only when mass is True; otherwise only the display line is set.
        If mass Then mRep.Log = "        " & info
        mRep.Color = 1
        Report()
        mRep.Oper = "Programming"
    End Sub
    Friend Sub ReportAlarm(ByVal d As Integer, ByVal info As String, Optional ByVal mass As Boolean = False)
        mRep.Oper = "DisplayInfo"
        ' d is a zero-based socket index, so d=2 is shown as "#3: ".
        info = "#" & (d + 1).ToString & ": " & info
        mRep.Info = "        " & info
        If mass Then mRep.Log = "        " & Lang("编程器主机", "Programmer ") & (mRep.AppId + 1).ToString & " " & info
        mRep.Color = 1
        Report()
        mRep.Oper = "Programming"
    End Sub
    Friend Sub ReportWarn(ByVal info As String)
        mRep.Oper = "DisplayInfo"
        mRep.Info = "        " & info
        mRep.Color = 5
        Report()
        mRep.Oper = "Programming"
    End Sub
    Friend Sub ReportRunning(ByVal d As Integer, ByVal info As String)
        ' Marks socket d as running (1), so a following ReportSuccess puts its progress text on
        ' that socket.
        mRep.Res(d) = 1
        info = Lang("适配器", "Socket") & "#" & (d + 1).ToString & ": " & info
        mRep.Info = "        " & info
        mRep.Log = "        " & Lang("编程器主机", "Programmer ") & (mRep.AppId + 1).ToString & " " & info
        mRep.Color = 7
        Report()
        mRep.Oper = "Programming"
    End Sub
    Friend Sub ReportSuccess(ByVal progtext As String, ByVal info As String)
        mRep.Prog = 100
        If info = "" Then Exit Sub
        mRep.ProgText = progtext
        ' Elapsed time is measured from the tick stored by the start helpers. For example, a start
        ' at 1000 ms and a call at 3500 ms give "2.50s".
        info &= Lang(", 耗时 ", ", Elapsed Time ") & Format((My.Computer.Clock.TickCount - mRep.Times) / 1000, "#0.00") & "s   (" & Now.ToString & ")"
        mRep.Info = "        " & info
        mRep.Color = 6
        mRep.ResAll = 1
        Dim i As Integer
        For i = 0 To 7
            If mRep.Res(i) = 1 Then mRep.Tip(i) = progtext
        Next
        Report()
        mRep.Oper = "Programming"
    End Sub
    ''' <summary>
    ''' This overload takes the elapsed milliseconds from the caller instead of working them out
    ''' from mRep.Times.
    ''' </summary>
    Friend Sub ReportSuccess(ByVal progtext As String, ByVal info As String, ByVal Times As Single)
        mRep.Prog = 100
        If info = "" Then Exit Sub
        mRep.ProgText = progtext
        mRep.Info = "        " & info & Lang(", 耗时 ", ", Elapsed Time ") & Format(Times / 1000, "#0.00") & "s   (" & Now.ToString & ")"
        mRep.Color = 6
        mRep.ResAll = 1
        Dim i As Integer
        For i = 0 To 7
            If mRep.Res(i) = 1 Then mRep.Tip(i) = progtext
        Next
        Report()
        mRep.Oper = "Programming"
    End Sub
    Friend Sub ReportError(ByVal progtext As String, ByVal info As String)
        ' Fails every socket at once: ResAll(0) sets all sockets to 0 except those flagged in
        ' MdNc, which become 254.
        mRep.ResAll = 0
        ResAll(0)
        mRep.ProgText = progtext
        info &= "   (" & Now.ToString & ")"
        mRep.Info = "        " & info
        mRep.Log = "        " & Lang("编程器主机", "Programmer Site") & (mRep.AppId + 1).ToString & " " & info
        mRep.Color = 5
        Report()
    End Sub
    Friend Sub ReportError(ByVal d As Integer, ByVal progtext As String, ByVal info As String)
        ' Only socket d is marked failed; the overall result and other sockets are left unchanged.
        mRep.Res(d) = 0
        mRep.ProgText = progtext
        info = Lang("适配器", "Socket") & "#" & (d + 1).ToString & ": " & info
        mRep.Info = "        " & info
        mRep.Log = "        " & Lang("编程器主机", "Programmer Site") & (mRep.AppId + 1).ToString & " " & info
        mRep.Color = 5
        Report()
    End Sub
    ''' <summary>
    ''' Returns True when the caller should stop. A result of 3 is treated as a communication
    ''' failure, and otherwise the mCancel flag decides. Clearing mRep.Md in both stop paths leaves
    ''' no socket selected.
    ''' </summary>
    Friend Function isCancel(ByVal res As UP2013Module.ModuleDLL.gRes, Optional ByVal errcode As String = "ECM000") As Boolean
        If res = 3 Then
            mRep.CommError = True
            mRep.Md = 0
            For i As Integer = 0 To 7
                mRep.Tip(i) = Lang("通信错误", "Comm Error")
            Next
            mRep.TipAll = Lang("通信错误", "Comm Error")
            mRep.ResAll = 3
            ResAll(3)
            mRep.ProgText = mRep.TipAll
            ' The message includes the current Oper and the given error code, so the log shows
            ' which step failed.
            mRep.Info = Lang("数据通信错误(" & errcode & ")! 请重新启动设备...", "Comm Error(" & errcode & ")! Please reboot the programmer.") & " @" & mRep.Oper & " (" & Now.ToString & ")"
            mRep.Log = "        " & Lang("编程器主机", "Programmer Site") & (mRep.AppId + 1).ToString & " " & mRep.Info
            mRep.Info = "        " & mRep.Info
            mRep.Color = 5
            Report()
            ' Short pause after the failure report before returning.
            Threading.Thread.Sleep(50)
            Return True
        Else
            If mCancel Then
                ' A busy state of 128 set by ReportOnceStart is replaced by idle (8) and sent
                ' once, so the display does not stay busy after a cancel.
                If mRep.ResAll = 128 Then
                    mRep.ResAll = 8 : Report()
                End If
                mRep.Md = 0
                Return True
            Else
                Return False
            End If
        End If
    End Function
    Private Sub ReportSaveLog(ByVal info As String, Optional ByVal normal As Boolean = True, Optional ByVal mass As Boolean = False)
        If normal Then mRep.Info = info
        If mass Then mRep.Log = info
        ' Oper is left as "SaveLogNormalMass" after this call, unlike the other helpers, which
        ' reset it to "Programming".
        mRep.Oper = "SaveLogNormalMass"
        Report()
    End Sub
    Private Sub CreateNewPar(ByVal area As Integer)
        Dim f As String
        f = mOpt.BufferPath & "\Buffer" & area.ToString & ".par"
        If File.Exists(f) Then File.Delete(f)
        Dim buf() As String
        ReDim buf(0)
        ' Writes a header line only, "Manu,Device,NewPar,0,0". CalcPar therefore sees zero
        ' partition lines and treats the area as one empty partition.
        buf(0) = mDev.Manu & "," & mDev.Device & ",NewPar,0,0"
        File.WriteAllLines(f, buf)
    End Sub
    ''' <summary>
    ''' The ByRef parameter hides the field of the same name, so results go into whatever structure
    ''' the caller passes; mParCountArea and mParData00FF01 are still the fields. Areas that are not
    ''' selected, or that have no BufferN.par file, are skipped and keep their reset values.
    ''' </summary>
    Friend Function CalcPar(ByRef mPar As UP2013Module.ModuleDLL.gPartStructure, ByVal SelectArea As Boolean()) As Boolean
        Dim maxPar As Integer = 0
        Try
            ReDim mPar.ParAddrFile(4, 0), mPar.ParAddrCard(4, 0), mPar.ParAddrChip(4, 0), mPar.ParSize(4, 0), mPar.ParCheckSum(4, 0)
            ReDim mPar.DataSize(4), mPar.AreaCheckSum(4), mParCountArea(4)
            ' Sized by the block count of the first NAND only, and indexed by partition number,
            ' not by area.
            ReDim mParData00FF01(mDev.SizeNandBlockSum(0) - 1)
            Dim max As Integer = 0
            For ar As Integer = 0 To UBound(mDev.SizeNand)
                If SelectArea(ar) = False Then
                    Continue For
                End If
                Dim f As String = mOpt.BufferPath & "\Buffer" & ar.ToString & ".par"
                If File.Exists(f) = False Then Continue For
                Dim buf() As String = File.ReadAllLines(f)
                If buf.Length = 0 Then
                    ReportError("分区表错误", "分区表格式错误" & ar & "!") : Return False
                End If
                Dim d() As String = Split(buf(0), ",")
                ' The first line is the header, so max is the number of partition lines. A file
                ' with one header and three rows gives max=3.
                max = buf.Length - 1
                If max > maxPar Then
                    ' The second dimension only grows to the largest partition count seen so far;
                    ' Preserve keeps the areas already parsed.
                    ReDim Preserve mPar.ParAddrFile(4, max), mPar.ParAddrCard(4, max), mPar.ParAddrChip(4, max), mPar.ParSize(4, max), mPar.ParCheckSum(4, max)
                    maxPar = max
                End If
                If max = 0 Then
                    mPar.ParAddrFile(ar, 0) = 0
                    mPar.ParAddrCard(ar, 0) = 0
                    mPar.ParAddrChip(ar, 0) = 0
                    mPar.ParSize(ar, 0) = 0
                    mPar.DataSize(ar) = 0
                    mPar.ParCheckSum(ar, 0) = 0
                    mParData00FF01(0) = 0
                    mParCountArea(ar) = 1
                Else '计算BufferX.par
                    mPar.DataSize(ar) = 0
                    mParCountArea(ar) = max
                    For i As Integer = 0 To max - 1
                        d = Split(buf(i + 1), ",")
                        ' Each row must have exactly five hexadecimal fields: file address, card
                        ' address, chip address, size and checksum. Rows with another field count
                        ' are skipped, but still count in max.
                        If d.Length = 5 Then
                            mPar.ParAddrFile(ar, i) = CLng("&h" & d(0))
                            mPar.ParAddrCard(ar, i) = CLng("&h" & d(1))
                            mPar.ParAddrChip(ar, i) = CLng("&h" & d(2))
                            mPar.ParSize(ar, i) = CLng("&h" & d(3))
                            mPar.DataSize(ar) += mPar.ParSize(ar, i)
                            mPar.ParCheckSum(ar, i) = CLng("&h" & d(4))
                            If mPar.ParCheckSum(ar, i) = 0 Then
                                mParData00FF01(i) = 0
                            ElseIf mPar.ParCheckSum(ar, i) = mPar.ParSize(ar, i) * &HFF Then
                                mParData00FF01(i) = &HFF
                            Else
                                mParData00FF01(i) = 1
                            End If
                        End If
                    Next
                    ' An area with partition lines but zero total size is rejected, and parsing of
                    ' all areas stops here.
                    If mPar.DataSize(ar) = 0 Then
                        ReportError("分区表错误", "解析分区表" & ar.ToString & "错误[ECP3]! max=" & max.ToString) : Return False
                    End If
                    d = Split(buf(0), ",")
                    If d.Length = 5 Then
                        ' The fifth header field must equal the sum of all partition checksums.
                        ' For example, rows with checksums &H100 and &H200 need a header value of
                        ' 300 in hex.
                        Dim sum As Long = CLng("&H" & d(4)), sum2 As Long = 0
                        For i As Integer = 0 To max - 1
                            sum2 += mPar.ParCheckSum(ar, i)
                        Next
                        If sum2 = sum Then
                            mPar.AreaCheckSum(ar) = sum
                            ' The third header field, when not empty, sets the partition type; the
                            ' last area parsed wins.
                            If d(2) <> "" Then mPar.ParType = d(2)
                        Else
                            ReportError("分区表错误", "解析分区表" & ar & "错误[ECP01]! Area=" & ar.ToString) : Return False
                        End If
                    Else
                        ReportError("分区表错误", "解析分区表" & ar & "错误[ECP02]!") : Return False
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            ' Any parse exception, for example a field that is not hex, cancels the whole
            ' operation and clears the socket selection before reporting.
            mCancel = True : mRep.Md = 0
            ReportError("", "分区表错误(ex): " & ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists the one-based numbers of sockets set in both MdStart and smd. For example,
    ''' MdStart=&amp;H0F and smd=&amp;H05 give " (#1, #3)", or " #1, #3" when NoneKuohao is True.
    ''' </summary>
    Friend Function CalcAdNo(ByVal smd As Integer, Optional ByVal NoneKuohao As Boolean = False) As String
        Dim s As String = " ("
        Dim s2, count As Integer
        For i As Integer = 0 To 7
            s2 = 2 ^ i
            If mRep.MdStart And s2 Then
                If smd And s2 Then s &= "#" & (i + 1).ToString & ", " : count += 1
            End If
        Next
        ' A length of 2 means only the opening " (" was written, so no socket matched and " #NULL"
        ' is returned.
        If s.Length > 2 Then
            If NoneKuohao Then
                s = " " & Mid(s, 3, s.Length - 4)
            Else
                s = Mid(s, 1, s.Length - 2) & ")"
            End If

        Else
            s = " #NULL"
        End If
        Return s
    End Function
End Class
