' Sits between the device library object clsDll and the SPI NAND helper clsSpi, and turns
' programming progress into status text for the caller. The Dev and Opt setters push the device
' and option settings into clsDll, and Oper later copies them, together with the ini settings and
' clsDll itself, into clsSpi. Oper should therefore be set last. The Report* methods fill fields
' of mRep. Report then joins those fields into one "//"-separated string, raises ReportFlash and
' clears the per-message fields. Messages from clsDll are forwarded unchanged through the same
' ReportFlash event, so a listener sees both kinds of text on one channel.
Imports System.IO
Partial Friend Class ClassFlash

    ''' <summary>
    ''' Gets its device, options, ini settings, cancel flag and library object only in the Oper
    ''' setter.
    ''' </summary>
    Private clsSpi As New ClassSpiNand
    Private mSpiUid(127) As Byte
    Private mSpiReg(127) As Byte

    Private mPsn(7) As String
    Private mBBT() As Byte
    Private mBadBlocks(7) As Integer

    Private mParData00FF01(0) As Integer

    Private mPar As UP2013Module.ModuleDLL.gPartStructure
    ''' <summary>
    ''' Five per-area counters, re-dimensioned in the Opt setter alongside the five-row partition
    ''' arrays of mPar.
    ''' </summary>
    Private mParCountArea(4) As Integer
    Private mCid(7) As String
    Private mCidOld(7) As String
    Private mMdErrorByCid As Integer
    Private mMdErrorByOtp As Integer
    Private mMdStopByNgCont(7) As Integer
    Private mErrorByAdapter As Boolean = False

    ''' <summary>
    ''' WithEvents is what lets ReportDll be wired to clsDll.ReportDll through its Handles clause.
    ''' </summary>
    Private WithEvents clsDll As New UP2013DLL.ClassDll
    Public Event ReportFlash(ByVal rep As String)

    ''' <summary>
    ''' When fields are initialised mLanguage is still Nothing, which is not "Chinese", so this
    ''' starts as "Operate" until Oper picks a label.
    ''' </summary>
    Private mOperByUpMain As String = Lang("操作", "Operate")
    Private mOk As Boolean
    Friend mCancel As Boolean = False
    Private mBusy As Boolean = False
    Private mShowTouch As Boolean
    Private mLanguage As String
    Private mMassNum As Integer = 0

    Private mPart() As Integer
    Private mPartLen As Integer = 6
    Private mPartCount As Integer = 1

    Private mDBT_Count As Integer
    Private mDBT_Max As Integer

    Private mDBT_FF(0) As Integer



    Friend Property Dev() As UP2013Module.ModuleDLL.gDeviceStructure
        Get
            Return mDev
        End Get
        Set(value As UP2013Module.ModuleDLL.gDeviceStructure)
            mDev = value
            clsDll.Dev = value
            ' The area label set follows the number of NAND sizes: one size gives USER and PART,
            ' two give CE0, CE1 and PART, and any other count, zero included, gives CE0 to CE3 and
            ' PART.
            If mDev.SizeNand.Length = 1 Then
                gAreaName = New String() {" USER", " PART", "", "", "", "", "", "", ""}
            ElseIf mDev.SizeNand.Length = 2 Then
                gAreaName = New String() {" CE0", " CE1", " PART", "", "", "", "", "", ""}
            Else
                gAreaName = New String() {" CE0", " CE1", " CE2", " CE3", " PART", "", "", "", ""}
            End If
        End Set
    End Property

    Friend Property Opt() As UP2013Module.ModuleDLL.gOptionStructure
        Get
            Return mOpt
        End Get
        Set(value As UP2013Module.ModuleDLL.gOptionStructure)
            ' Setting options discards any earlier results, tips and partition tables, leaving 16
            ' result and tip slots and 5 by 1 partition arrays.
            mOpt = value
            clsDll.Opt = value

            mLanguage = mOpt.Language
            mRep.AppId = mOpt.AppId
            ' MdNc is indexed by AppId, so AppId must lie within the bounds of the MdNc array.
            mRep.MdNc = mOpt.MdNc(mRep.AppId)
            ReDim mRep.Res(15)
            ReDim mRep.Tip(15)
            ReDim mPar.ParAddrFile(4, 0)
            ReDim mPar.ParAddrCard(4, 0)
            ReDim mPar.ParAddrChip(4, 0)
            ReDim mPar.ParSize(4, 0)
            ReDim mPar.ParCheckSum(4, 0)
            ReDim mPar.DataSize(4)
            ReDim mPar.AreaCheckSum(4)
            ReDim mParCountArea(4)

            gcUser = GetOemUserName()
        End Set
    End Property

    Friend WriteOnly Property AppIni() As ModuleApp.AppIniStructure
        Set(ini As ModuleApp.AppIniStructure)
            mAppIni = ini
        End Set
    End Property
    Public WriteOnly Property Oper() As String
        Set(ByVal value As String)
            mRep.OperByUpMain = value
            ' Device, options and ini are copied at this moment, so they must already be set; the
            ' SPI helper's cancel flag is cleared so each new operation starts uncancelled.
            clsSpi.Dev = mDev
            clsSpi.Opt = mOpt
            clsSpi.AppIni = mAppIni
            clsSpi.Cancel = False
            clsSpi.clsDll = clsDll

            ' Maps the operation keyword to a localised verb; any unlisted keyword falls back to
            ' "Operate".
            Select Case mRep.OperByUpMain
                Case "MassProgram", "AutoProgram"
                    mOperByUpMain = Lang("烧录", "Program")
                Case "CheckId"
                    mOperByUpMain = Lang("检查", "Check")
                Case "ReadFlash"
                    mOperByUpMain = Lang("读取", "Read")
                Case "EraseFlash"
                    mOperByUpMain = Lang("擦除", "Erase")
                Case "BlankFlash"
                    mOperByUpMain = Lang("查空", "Blank-check")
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
        Set(ByVal b As Boolean)
            mOk = b
        End Set
    End Property

    Friend Property Cancel() As Boolean
        Get
            Return mCancel
        End Get
        Set(ByVal b As Boolean)
            ' Cancelling is pushed into both helpers so that long loops in either can stop, and it
            ' also clears the busy flag.
            clsDll.Cancel = b
            clsSpi.Cancel = b
            mCancel = b : mBusy = False
        End Set
    End Property

    Friend Property StartByAuto() As Integer
        Get
            Return mRep.StartByAuto
        End Get
        Set(value As Integer)
            mRep.StartByAuto = value
        End Set
    End Property
    Friend Property RetryByAuto() As Integer
        Get
            Return mRep.RetryByAuto
        End Get
        Set(value As Integer)
            mRep.RetryByAuto = value
        End Set
    End Property
    Friend Property RetryStartByAuto() As Integer
        Get
            Return mRep.RetryByAuto
        End Get
        Set(value As Integer)
            ' The setter writes the same count to both retry and start, while the getter returns
            ' only the retry count.
            mRep.RetryByAuto = value
            mRep.StartByAuto = value
        End Set
    End Property
    Friend Property VerifyByAuto() As Integer
        Get
            Return mRep.VerifyByAuto
        End Get
        Set(value As Integer)
            mRep.VerifyByAuto = value
        End Set
    End Property
    Friend Property StopByAuto() As Boolean
        Get
            Return mRep.StopByAuto
        End Get
        Set(value As Boolean)
            mRep.StopByAuto = value
        End Set
    End Property
    Friend WriteOnly Property ShowTouch() As Boolean
        Set(b As Boolean)
            mShowTouch = b
        End Set
    End Property

    Friend WriteOnly Property ReConnect() As Boolean
        Set(b As Boolean)
            ' Only True triggers a reconnect; assigning False does nothing.
            If b Then
                clsDll.rc()
            End If
        End Set
    End Property

    Friend Function GetDev() As Boolean
        ' mDev is replaced only on success, so a failed query keeps the previous device. Because
        ' the field is written directly, the area labels and clsDll.Dev are not refreshed.
        Dim Bl As Boolean = clsDll.GetDev
        If Bl Then
            mDev = clsDll.Dev
        End If
        Return Bl
    End Function

    Friend Function GetOpt() As Boolean
        Dim Bl As Boolean = clsDll.GetOpt
        If Bl Then
            mOpt = clsDll.Opt
        End If
        Return Bl
    End Function
    Friend Function GetDat() As Boolean
        Return clsDll.GetDat
    End Function

    Friend Function Lang(ByVal chi As String, ByVal eng As String) As String
        ' Any language value other than exactly "Chinese", including an empty one, selects the
        ' English text.
        If mLanguage = "Chinese" Then
            Return chi
        Else
            Return eng
        End If
    End Function


    Private Sub ReportDll(ByVal rep As String) Handles clsDll.ReportDll
        RaiseEvent ReportFlash(rep)
    End Sub
    Friend Sub Report()
        Dim Results, Tips As String
        Results = ""
        Tips = ""
        ' Sockets 0 to 6 are written with a trailing "++" and socket 7 without one. ResAll is then
        ' appended after a further "++", so the results field carries nine values.
        For Index = 0 To 6
            Results = Results & CStr(CInt(mRep.Res(Index))) & "++"
            Tips = Tips & CStr(mRep.Tip(Index)) & "++"
        Next
        Results = Results & mRep.Res(7) : Tips = Tips & mRep.Tip(7)
        ' Clamps progress into 0 to 100 inside mRep itself, so a value of 105 is both sent and
        ' kept as 100.
        If mRep.Prog > 100 Then
            mRep.Prog = 100
        ElseIf mRep.Prog < 0 Then
            mRep.Prog = 0
        End If
        ' Field order is AppId, Oper, results, tips, Info, Log, Color, Prog, ProgText, Times and
        ' Ts; a listener splits on "//" and then on "++".
        Dim rr As String = mRep.AppId & "//" & mRep.Oper & "//" & Results & "++" _
                           & CInt(mRep.ResAll) & "//" & Tips & "//" _
                           & mRep.Info & "//" _
                           & mRep.Log & "//" _
                           & mRep.Color & "//" _
                           & mRep.Prog & "//" _
                           & mRep.ProgText & "//" _
                           & Format(mRep.Times, "#0.00") & "//" & mRep.Ts
        RaiseEvent ReportFlash(rr)
        ' Clears the message fields after sending so that the next report does not repeat this
        ' text.
        mRep.Color = UP2013Module.ModuleDLL.gColor.Black : mRep.Info = "" : mRep.Log = "" : mRep.TipAll = "" : mRep.ProgText = ""
        For Index = 0 To 7
            ' Only final states (Pass, Fail, Warning, CommErr) survive between reports; anything
            ' else, such as Running, drops back to Nops. Only sockets 0 to 7 are touched.
            If mRep.Res(Index) = UP2013Module.ModuleDLL.gRes.Pass Or mRep.Res(Index) = UP2013Module.ModuleDLL.gRes.Fail Or mRep.Res(Index) = UP2013Module.ModuleDLL.gRes.Warning Or mRep.Res(Index) = UP2013Module.ModuleDLL.gRes.CommErr Then
            Else : mRep.Res(Index) = UP2013Module.ModuleDLL.gRes.Nops
            End If
            mRep.Tip(Index) = ""
        Next
    End Sub

    Friend Sub InitReport()
        mRep.Times = My.Computer.Clock.TickCount
        mRep.Oper = "StartProgram"
        ReDim mRep.Res(15)
        ReDim mRep.Tip(15)
        For Index = 0 To 15
            mRep.Res(Index) = UP2013Module.ModuleDLL.gRes.Nops
            mRep.Tip(Index) = ""
        Next
        mRep.ResAll = UP2013Module.ModuleDLL.gRes.Nops
        mRep.Info = "" : mRep.Log = "" : mRep.Prog = 0.0 : mRep.ProgText = "" : mRep.Times = 0 : mRep.Ts = ""
    End Sub

    ''' <summary>
    ''' A socket whose bit is set in MdNc is always marked Ngmdnc. Otherwise it takes res only if
    ''' its bit is set in Md, and the rest are left as they are. For example, with MdNc=4 and Md=3,
    ''' sockets 0 and 1 get res, socket 2 gets Ngmdnc, and sockets 3 to 7 keep their values.
    ''' </summary>
    Friend Sub ResAllByMd(ByVal res As UP2013Module.ModuleDLL.gRes)
        For index = 0 To 7
            If (mRep.MdNc And CInt(Math.Pow(2, index))) Then
                mRep.Res(index) = UP2013Module.ModuleDLL.gRes.Ngmdnc
            Else : If (mRep.Md And CInt(Math.Pow(2, index))) Then
                    mRep.Res(index) = res
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Like ResAllByMd but ignores Md, so every socket not flagged in MdNc gets res.
    ''' </summary>
    Friend Sub ResAll(ByVal res As UP2013Module.ModuleDLL.gRes)
        For index = 0 To 7
            If (mRep.MdNc And CInt(Math.Pow(2, index))) Then
                mRep.Res(index) = UP2013Module.ModuleDLL.gRes.Ngmdnc
            Else
                mRep.Res(index) = res
            End If
        Next
    End Sub
    Friend Sub ReportStartMass(ByVal progtext As String, ByVal info As String)
        ' Stores the start tick that ReportSuccess later subtracts to show the elapsed time.
        mRep.Times = My.Computer.Clock.TickCount
        mRep.Oper = "DisplayInfo" : mRep.Prog = 0.0
        ' With empty info it returns without raising a report, and Oper stays "DisplayInfo" until
        ' the next report call changes it.
        If info = "" Then Exit Sub
        mRep.ProgText = progtext : mRep.Info = "    " & info : mRep.Log = "    " & Lang("编程器主机", "Programmer Site") & (mRep.AppId + 1).ToString & " " & info
        mRep.Color = UP2013Module.ModuleDLL.gColor.Black
        For Index = 0 To 7
            ' Failed or warned sockets keep an empty tip, so only sockets still passing or
            ' untouched show the step text.
            If mRep.Res(Index) = UP2013Module.ModuleDLL.gRes.Pass Or mRep.Res(Index) = UP2013Module.ModuleDLL.gRes.Nops Then mRep.Tip(Index) = progtext
        Next
        Report()
        ' Later progress reports go out under "Programming" rather than "DisplayInfo".
        mRep.Oper = "Programming"
    End Sub
    Friend Sub ReportStart(ByVal progtext As String, ByVal info As String)
        mRep.Times = My.Computer.Clock.TickCount
        mRep.Oper = "DisplayInfo" : mRep.Prog = 0.0
        If info = "" Then Exit Sub
        mRep.ProgText = progtext : mRep.Info = "    " & info
        mRep.Color = UP2013Module.ModuleDLL.gColor.Black
        ' Unlike the mass variant, this resets the overall result and writes no log line.
        mRep.ResAll = UP2013Module.ModuleDLL.gRes.Nops
        For Index = 0 To 7
            If mRep.Res(Index) = UP2013Module.ModuleDLL.gRes.Pass Or mRep.Res(Index) = UP2013Module.ModuleDLL.gRes.Nops Then mRep.Tip(Index) = progtext
        Next
        Report()
        mRep.Oper = "Programming"
    End Sub
    Private Sub ReportOnceStart(Optional ByVal info As String = "", Optional ByVal progText As String = "")
        ' Marks the whole run and socket 0 as running, which suits a single-socket operation.
        mRep.Oper = "DisplayInfo" : mRep.ResAll = UP2013Module.ModuleDLL.gRes.Running : mRep.Res(0) = UP2013Module.ModuleDLL.gRes.Running : mRep.Prog = 0
        ' Step text plus info gives black text with a four-space indent; info alone gives blue
        ' text with an eight-space indent.
        If progText <> "" And info <> "" Then
            mRep.ProgText = progText
            mRep.Info = "    " & info
            mRep.Color = UP2013Module.ModuleDLL.gColor.Black
        ElseIf info <> "" Then
            mRep.Info = "        " & info
            mRep.Color = UP2013Module.ModuleDLL.gColor.Blue
        Else
            mRep.Info = ""
        End If
        Report()
        mRep.Oper = "Programming"
    End Sub
    Private Sub ReportOnceEnd(Optional ByVal info As String = "")
        ' Forces progress to 100 and the overall result to Pass; the info text is replaced only
        ' when one is given.
        mRep.ResAll = UP2013Module.ModuleDLL.gRes.Pass : mRep.Prog = 100
        If info <> "" Then
            mRep.Info = "        " & info
            mRep.Color = UP2013Module.ModuleDLL.gColor.Blue
        End If
        Report()
        mRep.Oper = "Programming"
    End Sub
    Friend Sub ReportAlarmSdk(ByVal info As String)
        If InStr(UCase(My.Application.Info.DirectoryPath), "E:\UP848PRO\VB\") > 0 Then
        End If

        mRep.Oper = "Programming"
    End Sub
    Friend Sub ReportAlarmSdk(ByVal d As Integer, ByVal info As String)
        If InStr(UCase(My.Application.Info.DirectoryPath), "E:\UP848PRO\VB\") > 0 Then
        End If

        mRep.Oper = "Programming"
    End Sub
    Friend Sub ReportAlarm(ByVal info As String, Optional ByVal mass As Boolean = False)
        mRep.Oper = "DisplayInfo"
        ' The alarm goes to the log only when mass is True; otherwise it is shown but not logged.
        mRep.Info = "        " & info : If mass Then mRep.Log = "        " & info
        mRep.Color = UP2013Module.ModuleDLL.gColor.Blue
        Report()
        mRep.Oper = "Programming"
    End Sub

    Friend Sub ReportAlarm(ByVal d As Integer, ByVal info As String, Optional ByVal mass As Boolean = False)
        mRep.Oper = "DisplayInfo"
        ' d is a zero-based socket index shown one-based, so d=0 produces "#1: ".
        info = "#" & (d + 1).ToString & ": " & info
        mRep.Info = "        " & info : If mass Then mRep.Log = "        " & Lang("编程器主机", "Programmer Site") & (mRep.AppId + 1).ToString & " " & info
        mRep.Color = UP2013Module.ModuleDLL.gColor.Blue
        Report()
        mRep.Oper = "Programming"
    End Sub

    Friend Sub ReportWarn(ByVal info As String)
        mRep.Oper = "DisplayInfo"
        mRep.Info = "        " & info
        mRep.Color = UP2013Module.ModuleDLL.gColor.Orange
        Report()
        mRep.Oper = "Programming"
    End Sub

    Friend Sub ReportRunning(ByVal d As Integer, ByVal info As String)
        ' Marking the socket Pass lets its state survive the reset in Report, and the message is
        ' always logged with the site number.
        mRep.Res(d) = UP2013Module.ModuleDLL.gRes.Pass
        info = Lang("适配器", "Socket") & "#" & (d + 1).ToString & ": " & info
        mRep.Info = "        " & info : mRep.Log = "        " & Lang("编程器主机", "Programmer Site") & (mRep.AppId + 1).ToString & " " & info
        mRep.Color = UP2013Module.ModuleDLL.gColor.Black
        Report()
        mRep.Oper = "Programming"
    End Sub
    Friend Sub ReportSuccess(ByVal progtext As String, ByVal info As String)
        mRep.Prog = 100
        If info = "" Then Exit Sub
        mRep.ProgText = progtext
        ' Elapsed seconds are the current tick minus the tick stored by ReportStart or
        ' ReportStartMass, so one of those must have run first; 12340 ms shows as "12.34s".
        info &= Lang(", 耗时 ", ", Elapsed Time ") & Format((My.Computer.Clock.TickCount - mRep.Times) / 1000, "#0.00") & "s   (" & Now.ToString & ")"
        mRep.Info = "        " & info
        mRep.Color = UP2013Module.ModuleDLL.gColor.Green
        mRep.ResAll = UP2013Module.ModuleDLL.gRes.Pass
        For Index = 0 To 7
            ' Only passing sockets get the success text as their tip.
            If mRep.Res(Index) = UP2013Module.ModuleDLL.gRes.Pass Then mRep.Tip(Index) = progtext
        Next
        Report()
        mRep.Oper = "Programming"
    End Sub

    Friend Sub ReportSuccess(ByVal progtext As String, ByVal info As String, ByVal Times As Single)
        mRep.Prog = 100
        If info = "" Then Exit Sub
        mRep.ProgText = progtext
        ' This overload takes the elapsed milliseconds from the caller instead of from the stored
        ' start tick.
        mRep.Info = "        " & info & Lang(", 耗时 ", ", Elapsed Time ") & Format(Times / 1000, "#0.00") & "s   (" & Now.ToString & ")"
        mRep.Color = UP2013Module.ModuleDLL.gColor.Green
        mRep.ResAll = UP2013Module.ModuleDLL.gRes.Pass
        For Index = 0 To 7
            If mRep.Res(Index) = UP2013Module.ModuleDLL.gRes.Pass Then mRep.Tip(Index) = progtext
        Next
        Report()
        mRep.Oper = "Programming"
    End Sub
    Friend Sub ReportError(ByVal progtext As String, ByVal info As String)
        mRep.ResAll = UP2013Module.ModuleDLL.gRes.Fail
        ' Marks every connected socket as failed, not just one, and always writes a log line with
        ' the site number.
        ResAll(UP2013Module.ModuleDLL.gRes.Fail)
        mRep.ProgText = progtext : info &= "   (" & Now.ToString & ")" : mRep.Info = "        " & info : mRep.Log = "        " & Lang("编程器主机", "Programmer Site") & (mRep.AppId + 1).ToString & " " & info : mRep.Color = UP2013Module.ModuleDLL.gColor.Orange
        Report()
        mRep.Oper = "Programming"
    End Sub
    Friend Sub ReportError(ByVal d As Integer, ByVal progtext As String, ByVal info As String)
        ' Fails only socket d and leaves the overall result unchanged, so other sockets may still
        ' pass.
        mRep.Res(d) = UP2013Module.ModuleDLL.gRes.Fail
        mRep.ProgText = progtext
        info = Lang("适配器", "Socket") & "#" & (d + 1).ToString & ": " & info
        mRep.Info = "        " & info
        mRep.Log = "        " & Lang("编程器主机", "Programmer Site") & (mRep.AppId + 1).ToString & " " & info
        mRep.Color = UP2013Module.ModuleDLL.gColor.Orange
        Report()
        mRep.Oper = "Programming"
    End Sub

    Friend Function isCancel(ByVal res As UP2013Module.ModuleDLL.gRes, Optional ByVal errcode As String = "ECM000") As Boolean
        ' A communication error is checked before the cancel flag, so it is reported even during a
        ' cancel. It marks all sockets and the overall result CommErr, clears Md and pauses 50 ms
        ' after reporting.
        If res = UP2013Module.ModuleDLL.gRes.CommErr Then
            mRep.CommError = True
            mRep.Md = 0
            For Index = 0 To 7
                mRep.Tip(Index) = Lang("通信错误", "Comm Error")
            Next
            mRep.TipAll = Lang("通信错误", "Comm Error")
            mRep.ResAll = UP2013Module.ModuleDLL.gRes.CommErr
            ResAll(UP2013Module.ModuleDLL.gRes.CommErr)
            mRep.ProgText = mRep.TipAll
            ' The message includes errcode and the Oper value current at the time of the call,
            ' typically "Programming".
            mRep.Info = Lang("数据通信错误(" & errcode & ")! 请重新启动设备...", "Comm Error(" & errcode & ")! Please reboot the programmer.") & " @" & mRep.Oper & " (" & Now.ToString & ")"
            mRep.Log = "        " & Lang("编程器主机", "Programmer Site") & (mRep.AppId + 1).ToString & " " & mRep.Info
            mRep.Info = "        " & mRep.Info : mRep.Color = UP2013Module.ModuleDLL.gColor.Orange
            Report()
            Threading.Thread.Sleep(50)
            Return True
        End If
        If mCancel Then
            ' A report is raised only when the run was still marked running, which turns that
            ' state into Nops. Md is cleared in either case.
            If mRep.ResAll = UP2013Module.ModuleDLL.gRes.Running Then mRep.ResAll = UP2013Module.ModuleDLL.gRes.Nops : Report()
            mRep.Md = 0
            Return True
        Else
            Return False
        End If
    End Function


    Private Sub ReportSaveLog(ByVal info As String, Optional normal As Boolean = True, Optional mass As Boolean = False)
        ' The text is stored without indentation, and Oper is left as "SaveLogNormalMass" after
        ' the call.
        If normal Then mRep.Info = info
        If mass Then mRep.Log = info
        mRep.Oper = "SaveLogNormalMass"
        Report()
    End Sub

    Private Sub CreateNewPar(ByVal area As Integer)
        ' Area 2, for example, gives the file Buffer2.par in the buffer folder. Any existing file
        ' is deleted and replaced by the single line "Manu,Device,NewPar,0,0".
        Dim Path As String = mOpt.BufferPath & "\Buffer" & area.ToString & ".par"
        If File.Exists(Path) Then File.Delete(Path)
        Dim len(0) As String : len(0) = mDev.Manu & "," & mDev.Device & ",NewPar,0,0"
        File.WriteAllLines(Path, len)
    End Sub

End Class
