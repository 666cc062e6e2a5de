' Runs the NAND jobs of a multi-socket programmer: waiting for devices to be seated and removed,
' one-shot read, blank and erase jobs, single automatic runs, and the repeating mass-production
' loop. Sockets are tracked as bit masks in mRep. Md holds the sites still in play, MdStart the
' sites at job start, and MdNc the disabled sites. Jobs first reset the cancel, OK and busy flags
' and the site masks, then call StartProgram and run their stages in order, each stage gated on
' isOk, and end in StopProgram. MassProgram repeats AutoRun, StopProgram and CheckUnTouch.
' CheckTouch passes automation start masks to AutoRun through RunByStart.
Option Compare Text

Imports System.Threading
Imports UP2013Module.ModuleDLL
Imports UP2013DLL.ClassDll
Imports UP2013Port.ClassPort
Imports System.Runtime.InteropServices

Partial Class ClassFlash


    ''' <summary>
    ''' “检查接触”
    ''' </summary>
    ''' <param name="touchok">already touched</param>
    Private Function CheckTouch(ByRef touchok As Integer, Optional ByVal checkTouchMaster As Boolean = False) As Boolean 'Check Touch
        ' t0 marks the start of the current stability or timeout window and is reset often, while
        ' tStart stays at the entry time for the elapsed figures. touchLast starts at 0, so the
        ' first non-zero touch reading rebuilds results and LEDs.
        Dim t0, t1, mdTouch As Integer
        Dim tStart, touchLast As Integer
        Dim res As gRes
        Dim iAd As String = CalcAdNo(mRep.Md, False)
        ' With checkTouchMaster, bit &H100 is added to the label, and the same bit is tested in
        ' touchok for the master card.
        If checkTouchMaster Then iAd = CalcAdNo(mRep.Md + &H100, False)
        Call ReportStart(Lang("检查接触", "Check Touch"), Lang("检查接触, 正在等待器件放入", "Checking device be put in socket ") & iAd & " …")
        mRep.Oper = "CheckTouch"
        t0 = My.Computer.Clock.TickCount
        tStart = t0
        Dim s As String
        s = ""
        ' mdAll is the set of bits that must all read as touched. For example, Md = &H0F with
        ' checkTouchMaster gives &H10F.
        Dim mdAll As Integer = mRep.Md
        If checkTouchMaster Then mdAll = mdAll Or &H100
        Try
            ' In manual mode, this loop returns True only while every wanted site stays touched
            ' for more than 500 ms. The first reading with a site missing leaves the loop for the
            ' long polling loop below.
            If Not mRep.MassMode Then     'Button Press
                Do
                    res = clsDll.CheckTouch(s, touchok, mdTouch)
                    'Check cancel
                    If isCancel(res, "ECM005") Then Return False
                    'Check error
                    If res <> gRes.eRpOk Then
                        mRep.Md = 0
                        Call ReportError(Lang("检查错误", "Check Error"), Lang("检查器件接触错误", "Check device error") & "(ETT001)")
                        Return False
                    End If
                    ' Fails if even one required bit is missing. For example, mdAll = &H0F with
                    ' touchok = &H0B fails because bit 4 is clear.
                    If (touchok And mdAll) <> mdAll Then    'Not all
                        mRep.Oper = "ShowTouch"
                        mRep.TipAll = Lang("检查接触", "Check Touch")
                        mRep.ProgText = mRep.TipAll
                        Call Report()
                        Exit Do
                    Else
                        t1 = My.Computer.Clock.TickCount
                        If t1 - t0 > 500 Then   'All been touched
                            ' Md is intersected with touchok so only seated sites continue.
                            ' ResAllByMd marks just those sites before every result is set to
                            ' ready.
                            mRep.Md = (touchok And mRep.Md)
                            Call ResAllByMd(gRes.eRpTouchOk)
                            Call ReportSuccess(Lang("检查接触", "Check Touch"), Lang("检查完成, 器件接触良好 ", "Checked all device be put In sockets ") & iAd)
                            Call ResAll(gRes.eRpReady)
                            Return True
                        End If
                    End If
                Loop
            End If
            mRep.Oper = "CheckTouch"
            mdTouch = 0
            ' In automation mode, this polls every 300 ms until the handler posts a start, retry
            ' or verify mask, or until cancel is set. On cancel the pending masks are cleared so a
            ' stale request cannot start the next run.
            If mOpt.StartByAuto And mRep.MassMode Then   'Auto
                Do
                    If mRep.StartByAuto > 0 Or mRep.RetryByAuto > 0 Or mRep.VerifyByAuto > 0 Then
                        Call ReportAlarm(Lang("自动机通知启动烧录", "AUTO Start Mass-program") & "(" & Hex(mRep.StartByAuto) & "/" & Hex(mRep.RetryByAuto) & "/" & Hex(mRep.VerifyByAuto) & ")...", False)
                        Exit Do
                    ElseIf mCancel Then
                        mRep.StartByAuto = 0
                        mRep.RetryByAuto = 0
                        mRep.VerifyByAuto = 0
                        mRep.StopByAuto = False
                        Return False
                    Else
                        Thread.Sleep(300)
                    End If
                Loop
                ' Only one touch read is made here, with no stability wait, because the handler
                ' has already signalled that devices are in place.
                res = clsDll.CheckTouch(s, touchok, mdTouch)
                ' An error is reported only when mCancel is not set, so a user cancel returns
                ' False quietly.
                If isCancel(res, "ECM006") Then
                    If Not mCancel Then
                        mRep.Md = 0
                        Call ReportError(Lang("检查错误", "Check Error"), Lang("检查器件接触错误", "Check device error") & "(ETT002)")
                    End If
                    Return False
                ElseIf res <> gRes.eRpOk Then
                    mRep.Md = 0
                    Call ReportError(Lang("检查错误", "Check Error"), Lang("检查器件接触错误", "Check device error") & "(ETT003)")
                    Return False
                Else
                    ' The posted masks move into the RunBy fields and the request fields are
                    ' cleared, so the next wait starts from zero. AutoRun reads RunByStart later.
                    mRep.RunByStart = mRep.StartByAuto
                    mRep.RunByRetry = mRep.RetryByAuto
                    mRep.RunByVerify = mRep.VerifyByAuto
                    mRep.StartByAuto = 0
                    mRep.RetryByAuto = 0
                    mRep.VerifyByAuto = 0
                    mRep.StopByAuto = False
                    Dim touchOkStart As Integer = 0
                    ' A start mask shrinks Md and MdStart to it, and the dropped sites are kept in
                    ' touchOkStart. For example, Md = &H0F with RunByStart = &H03 gives
                    ' touchOkStart = &H0C and Md = &H03, and the dropped sites still show as
                    ' touched below.
                    If mRep.RunByStart > 0 Then
                        touchOkStart = mRep.Md Xor mRep.RunByStart
                        mRep.Md = (mRep.Md And mRep.RunByStart)
                        mRep.MdStart = mRep.Md
                    End If
                    ' Disabled sites become Ignore, touched or held-back sites become TouchOk, and
                    ' all others wait as Future.
                    For i As Integer = 0 To mDev.Md - 1
                        If (mRep.MdNc And 2 ^ i) Then
                            mRep.Res(i) = gRes.eRpIgnore
                        ElseIf (touchok And 2 ^ i) > 0 Or (touchOkStart And 2 ^ i) > 0 Then
                            mRep.Res(i) = gRes.eRpTouchOk
                        Else
                            mRep.Res(i) = gRes.eRpFuture
                        End If
                    Next
                    mRep.Oper = "CheckTouch"
                    mRep.Ts = ""
                    Call Report()
                    ' Both True exits switch the site LEDs off, and also the master-card LED when
                    ' it was watched.
                    Call clsDll.LedOff(1)
                    If checkTouchMaster Then Call clsDll.LedMasterCard(False, False)
                    Return True
                End If
            ElseIf mRep.MassMode And mOpt.StartByWait Then
                mRep.Info = Lang("正在读取器件接触，按【量产模式自动忽略接触不良，等待时间" & mOpt.StartByWaitTimes.ToString & "秒】...", "Device contact is being read, press [Auto-ignore NG Touch, Waiting time " & mOpt.StartByWaitTimes.ToString & "s]...")
                Call ReportAlarm(mRep.Info, False)
            End If

            ' mdAllSite has one bit per site, so 4 sites give 15.
            Dim mdAllSite As Integer = 2 ^ mDev.Md - 1
            ' Subtraction binds tighter than And, so the mask is (mdAllSite - touchok) And
            ' (mdAllSite - MdNc): the sites neither touched nor disabled. With mdAllSite = 15,
            ' touchok = 5 and MdNc = 8 it is 10 And 7 = 2, which lights only site 1.
            Call clsDll.LedOn(0, mdAllSite - touchok And mdAllSite - mRep.MdNc, 2)

            If checkTouchMaster Then
                ' The master-card LED stays lit while bit &H100 is absent from touchok.
                If (touchok And &H100) = 0 Then
                    Call clsDll.LedMasterCard(True, True)
                Else
                    Call clsDll.LedMasterCard(False, False)
                End If
            End If

            ' mOk is cleared so that only a press made during this loop lets the user skip sites
            ' with bad contact.
            mOk = False
            ' 100000 ms is the 100 s interval between repeated alarms about devices not all being
            ' placed.
            Dim tsTickStartNg As Integer = 100000
            t0 = My.Computer.Clock.TickCount
            Do
                ' Leaving on mOk does not narrow Md, so untouched sites stay in Md for the
                ' following steps.
                If mOk Then
                    Call ReportAlarm(Lang("用户操作忽略接触不良， 继续下一步操作...", "User ignore device of NG touch, continues To the Next Step..."), False)
                    mOk = False
                    Exit Do
                End If
                t1 = My.Computer.Clock.TickCount
                res = clsDll.CheckTouch(s, touchok, mdTouch)
                'Check cancel
                If isCancel(res, "ECM007") Then
                    If Not mCancel Then
                        mRep.Md = 0
                        Call ReportError(Lang("检查错误", "Check Error"), Lang("检查器件接触错误", "Check device error") & "(ETT004)")
                    End If
                    Return False
                End If
                'Check error
                If res <> gRes.eRpOk Then
                    mRep.Md = 0
                    Call ReportError(Lang("检查错误", "Check Error"), Lang("检查器件接触错误", "Check device error") & "(ETT005)")
                    Return False
                End If
                'Touch changed
                If touchok <> touchLast Then
                    touchLast = touchok
                    For i As Integer = 0 To mDev.Md - 1
                        If (mRep.MdNc And 2 ^ i) Then
                            mRep.Res(i) = gRes.eRpIgnore
                        ElseIf (touchok And 2 ^ i) Then
                            mRep.Res(i) = gRes.eRpTouchOk
                        Else
                            mRep.Res(i) = gRes.eRpFuture
                        End If
                    Next
                    Call clsDll.LedOn(0, mdAllSite - touchok And mdAllSite - mRep.MdNc, 2)
                    If checkTouchMaster Then
                        If (touchok And &H100) = 0 Then
                            Call clsDll.LedMasterCard(True, True)
                        Else
                            Call clsDll.LedMasterCard(False, False)
                        End If
                    End If
                End If
                mRep.Oper = "CheckTouch"
                mRep.Ts = s
                Call Report()
                ' All required bits must stay set for more than 1 s counted from t0. Outside wait
                ' mode, any reading that breaks this resets t0, so the 1 s window restarts.
                If (touchok And mdAll) = mdAll Then 'Check touch all ok
                    If My.Computer.Clock.TickCount - t0 > 1000 Then '1s
                        mRep.Oper = "CheckTouch"
                        ' The final report uses the first 36 characters of s followed by "FFFF",
                        ' and Md is narrowed to the touched sites.
                        mRep.Ts = Mid(s, 1, 36) & "FFFF"
                        mRep.Md = (touchok And mRep.Md)
                        Call Report()
                        Exit Do
                    End If
                Else
                    ' In wait mode, t0 is not reset while some required site is touched. After
                    ' StartByWaitTimes seconds the loop continues with only the seated sites. For
                    ' example, 5 s with touchok = &H07 out of Md = &H0F continues with Md = &H07.
                    If mRep.MassMode And mOpt.StartByWait Then '量产-忽略接触不良
                        ' This branch means at least one wanted socket is touched. After
                        ' StartByWaitTimes seconds it exits with only those sockets, and Md is
                        ' narrowed to them here.
                        If touchok And mdAll Then
                            If My.Computer.Clock.TickCount - t0 > mOpt.StartByWaitTimes * 1000 Then
                                Call ReportAlarm("量产模式自动忽略接触不良(" & Hex(touchok) & ")，已等待超时" & mOpt.StartByWaitTimes.ToString & "秒", False)
                                mRep.Md = (touchok And mRep.Md)
                                Exit Do
                            End If
                        Else
                            ' No required site is touched here. If no enabled site is touched at
                            ' all, t0 keeps restarting. If only enabled sites outside mdAll are
                            ' touched, an alarm is raised every 100 s.
                            If (touchok And mdAllSite - mRep.MdNc) = 0 Then
                                t0 = My.Computer.Clock.TickCount
                            ElseIf My.Computer.Clock.TickCount - t0 > tsTickStartNg Then
                                mRep.Info = Lang("编程器主机" & (mRep.AppId + 1).ToString & " 仍未放好全部芯片(" & Hex(touchok) & ")！已超时100s，重新计时...", "Programmer" & (mRep.AppId + 1).ToString & " still hasn't put all device in sockets(" & Hex(touchok) & ")! Timed out 100s, retiming...")
                                Call ReportAlarm(mRep.Info, True)
                                t0 = My.Computer.Clock.TickCount
                            End If
                        End If
                    Else
                        ' Outside wait mode, a partial touch restarts the window, so the loop
                        ' waits until all sites are seated, OK is pressed, or the job is
                        ' cancelled.
                        t0 = My.Computer.Clock.TickCount
                    End If
                End If
            Loop
            mRep.Oper = "CheckTouch"
            mRep.Ts = ""
            Call Report()
            If mRep.MassMode Then
                ' The site list comes from the final touchok, and the time is counted from entry.
                ' For example, 2340 ms shows as "2.34".
                mRep.Info = Lang("检查器件接触完成", "Already puted device device in sockets. ") & CalcAdNo(touchok, False) & "et." & Format((My.Computer.Clock.TickCount - tStart) / 1000.0, "#0.00") & "s"
                Call ReportAlarm(mRep.Info, False)
            End If
            Call clsDll.LedOff(1)
            If checkTouchMaster Then Call clsDll.LedMasterCard(False, False)
            Return True
        Catch ex As Exception
            ' Any exception clears Md so that no site goes on. The message gives milliseconds
            ' since the last t0 reset and since entry.
            mRep.Md = 0
            Call ReportAlarm(ex.ToString, False)
            mRep.Info = Lang("检查器件接触错误(ETT0FF)!", "Check device touch error(ETT0FF)!") & gcAppName & " (V3.2.11.10) : " & (My.Computer.Clock.TickCount - t0).ToString & "/" & (My.Computer.Clock.TickCount - tStart).ToString
            Call ReportError(Lang("检查错误", "Check Error"), mRep.Info)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' “等待取走”
    ''' </summary>
    Friend Function CheckUnTouch() As Boolean 'Check Untouch
        ' tSpace marks the last poll at which any start site was still touched.
        Dim t0, ti, tSpace As Integer
        Dim touchok, mdUnTouch As Integer
        Dim res As gRes
        Dim iAd As String = CalcAdNo(mRep.Md, False)
        Call ReportStart(Lang("等待取走", "Check Device"), Lang("烧录完成, 正在等待器件取走", "Program completed, waiting for device be pick up") & iAd & "…")
        mRep.Oper = "CheckUnTouch"
        t0 = My.Computer.Clock.TickCount
        ti = My.Computer.Clock.TickCount
        tSpace = My.Computer.Clock.TickCount
        Try
            ' Automation mode never reads the sockets. It waits for a stop signal or a new posted
            ' mask, resets results to Future and returns True, leaving the posted masks for
            ' CheckTouch to consume.
            If mOpt.StartByAuto Then   'Auto
                Do
                    Thread.Sleep(300)
                    If mCancel Then
                        Return False
                    ElseIf mRep.StopByAuto Or mRep.StartByAuto > 0 Or mRep.RetryByAuto > 0 Or mRep.VerifyByAuto > 0 Then
                        Call ReportAlarm(Lang("自动机已经取走芯片", "Already picked up device by AUTO ") & "(" & Hex(mRep.StartByAuto) & "/" & Hex(mRep.RetryByAuto) & "/" & Hex(mRep.VerifyByAuto) & ")...", False)
                        mRep.Oper = "CheckTouch"
                        Call ResAll(gRes.eRpFuture)
                        mRep.Ts = ""
                        Call Report()
                        Return True
                    End If
                Loop
            End If
            ' With wait mode and a zero wait time, no removal polling is done. It returns True if
            ' mCancel is set; otherwise it clears Md and returns False.
            If mOpt.StartByWait And mOpt.StartByWaitTimes = 0 Then
                If Not mCancel Then
                    mRep.Md = 0
                    Return False
                Else
                    Return True
                End If
            End If
            Dim ts As String = ""
            Do
                Thread.Sleep(100)
                ti = My.Computer.Clock.TickCount
                ' Polls every 100 ms, with the same cancel-versus-error split as in CheckTouch.
                res = clsDll.CheckUnTouch(ts, touchok, mdUnTouch)
                'Check cancel
                If isCancel(res, "ECM008") Then
                    If Not mCancel Then
                        mRep.Md = 0
                        Call ReportError(Lang("检查错误", "Check Error"), Lang("检查器件取走错误", "Check device error") & "(ETU022)")
                    End If
                    Return False
                End If
                'Check error
                If res <> gRes.eRpOk Then
                    mRep.Md = 0
                    Call ReportError(Lang("检查错误", "Check Error"), Lang("检查器件取走错误", "Check device pick up error") & "(ETU023)")
                    Return False
                End If
                ' Removal is checked against MdStart rather than Md, so sockets that dropped out
                ' during the run must be emptied too. Every socket must read empty for at least 1
                ' s, because any touch resets tSpace.
                If (touchok And mRep.MdStart) = 0 Then  'Pick all
                    If My.Computer.Clock.TickCount - tSpace >= 1000 Then  '1s
                        Exit Do
                    End If
                Else
                    tSpace = My.Computer.Clock.TickCount
                End If
            Loop
            mRep.TipAll = Lang("已取器件", "Picked up deivce")
            mRep.Info = Lang("已取走器件。", "Already picked up device. ") & "et." & Format((My.Computer.Clock.TickCount - t0) / 1000.0, "#0.00") & "s   (" & Now.ToString & ")"
            Call ReportAlarm(mRep.Info, False)
            Return True
        Catch ex As Exception
            mRep.Md = 0
            Call ReportAlarm(ex.ToString, False)
            mRep.Info = Lang("检查器件接触错误(ETU0FF)！", "Check device touch error(ETU0FF)!") & gcAppName & " (V3.2.11.10) : " & (My.Computer.Clock.TickCount - tSpace).ToString & "/" & (My.Computer.Clock.TickCount - t0).ToString
            Call ReportError(Lang("检查错误", "Check Error"), mRep.Info)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Prepares a one-shot blank or erase job: clears the cancel and OK flags here and in the DLL
    ''' wrapper, marks the class busy and leaves mass mode.
    ''' </summary>
    Private Function OnceStart() As Boolean
        mCancel = False
        clsDll.Cancel = False
        mOk = False
        mBusy = True
        mRep.MassMode = False
        ' AdNoOnce = 0 selects every site; otherwise it is a 1-based site number, so 3 gives Md =
        ' 4. The next line then removes disabled sites, so Md = 15 with MdNc = 2 gives 15 And 253
        ' = 13.
        If mAppIni.AdNoOnce = 0 Then mRep.Md = 2 ^ mDev.Md - 1 Else mRep.Md = 2 ^ (mAppIni.AdNoOnce - 1)
        mRep.Md = (mRep.Md And &HFF - mOpt.MdNc(mRep.AppId))
        ' MdStart records the job's site set before later steps narrow Md.
        mRep.MdStart = mRep.Md
        Call InitReport()
        ' The bad-block table is reset per job, with eight entries per block of the first area.
        ReDim mBBT(mDev.SizeNandBlockSum(0) * 8 - 1)
        Return True
    End Function

    ''' <summary>
    ''' Does the same setup as OnceStart, but uses AdNo, always takes every site in mass mode, keeps
    ''' the caller's MassMode, and returns the result of CalcPar for the selected area.
    ''' </summary>
    Private Function AutoStart() As Boolean
        mCancel = False
        clsDll.Cancel = False
        mOk = False
        mBusy = True
        If mAppIni.AdNo = 0 Or mRep.MassMode Then mRep.Md = 2 ^ mDev.Md - 1 Else mRep.Md = 2 ^ (mAppIni.AdNo - 1)
        mRep.Md = (mRep.Md And &HFF - mOpt.MdNc(mRep.AppId))
        mRep.MdStart = mRep.Md
        Call InitReport()
        ReDim mBBT(mDev.SizeNandBlockSum(0) * 8 - 1)
        Dim isOk As Boolean = True
        If isOk Then isOk = CalcPar(mPar, mOpt.SelectArea)
        Return isOk
    End Function

    ''' <summary>
    ''' Makes one automatic pass over Md. Its stages run in a fixed order, each only while isOk
    ''' holds: ID check, bad-block scan, block 0 blank check, erase with an optional re-scan and
    ''' blank check, program, verify, and an optional final erase.
    ''' </summary>
    Private Function AutoRun() As Boolean
        Dim mdStart, tmpMd As Integer
        Dim res As gRes
        Dim Info(4) As Byte
        Dim startPS1P As Boolean = False
        Dim isOk As Boolean = True
        ' mdStart is captured before StartProgram. If RunByStart is set, mdStart Xor RunByStart
        ' keeps the held-back sites, for example &H0F Xor &H03 = &H0C.
        mdStart = mRep.Md
        isOk = StartProgram(0, startPS1P)
        If mRep.RunByStart > 0 Then
            mdStart = mdStart Xor mRep.RunByStart
            ' A start mask that leaves no site in Md skips every device stage.
            If mRep.Md = 0 Then isOk = False
        End If
        ReDim mBBT(mDev.SizeNandBlockSum(0) * 8 - 1)
        ReDim mBadBlocks(7)

        If isOk And mAppIni.CheckId Then   'Check ID
            isOk = CheckIdNand(mAppIni.StopById)
            If isOk And mRep.Md > 0 Then res = clsDll.PowerOnOneByOne(mRep.Md, startPS1P, tmpMd, Info)
        End If

        If isOk And mAppIni.CheckBadBlock Then  'Check Bad Block
            ' Inside a stage isOk is reassigned by each call, so the stage's outcome is that of
            ' its last call.
            isOk = SpiSet1P()
            isOk = SpiNandUnlock(mRep.Md, False)
            If mAppIni.CheckBadBlockByOne Then
                isOk = CheckNandBadBlock()
            Else
                isOk = CheckNandBadBlockMd()
            End If
        End If

        'Blank Block0
        If isOk And mAppIni.Blank Then
            ' Each stage unlocks the Md sites again before accessing them. Bad-block scans pass
            ' False, while data stages pass IntEccEnable.
            isOk = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
            isOk = BlankNandBlock0()
        End If

        'Erase all
        If isOk And mAppIni.EraseAll Then
            isOk = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
            isOk = EraseNand(Not mAppIni.CheckBadBlock, Not mAppIni.EraseCheckBadBlock)
            If isOk And mAppIni.EraseCheckBadBlock Then
                isOk = SpiSet1P()
                isOk = SpiNandUnlock(mRep.Md, False)
                If mAppIni.EraseCheckBadBlockByOne Then
                    isOk = CheckNandBadBlock()
                Else
                    isOk = CheckNandBadBlockMd()
                End If
            End If
            If isOk And mAppIni.EraseBlank Then
                isOk = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
                isOk = BlankNand()
            End If
        End If
        'Program
        If isOk And mAppIni.Program Then
            isOk = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
            isOk = WriteNand_MHF(mAppIni.ProgramVerify, mAppIni.AccessUserBlocks)
            If isOk Then
                ' SkipBadBlockMode 2 skips the bad-block write after programming; in ReadFlash,
                ' the same mode reads every block.
                If Not mAppIni.SkipBadBlockMode = 2 Then isOk = WriteNandAllBadBlock()
            End If
        End If
        'Verify NAND
        If isOk And mAppIni.Verify Then
            isOk = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
            isOk = VerifyNand(mAppIni.AccessUserBlocks)
        End If
        ' The final erase runs only when the application name contains "eraselast", compared after
        ' LCase.
        If InStr(LCase(gcAppName), "eraselast") > 0 Then
            If isOk And mAppIni.EraseLast Then
                isOk = EraseNand(False, True)
            End If
        End If

        ' After a partial automation start, the held-back sites are merged back into Md and the
        ' pass reports success whatever the stages returned. RunByStart is cleared so the next
        ' pass is not limited.
        If mRep.RunByStart > 0 Then
            mRep.Md = mdStart Or mRep.Md
            mRep.RunByStart = 0
            isOk = True
        End If
        Return isOk
    End Function

    ''' <summary>
    ''' Makes one automatic run outside mass mode. The partition table is loaded only for program or
    ''' verify, and StopProgram always receives the final result.
    ''' </summary>
    Friend Sub AutoProgram()
        Dim isOk As Boolean
        mRep.MassMode = False
        isOk = AutoStart()
        If isOk And (mAppIni.Program Or mAppIni.Verify) Then isOk = LoadPartTable()
        If isOk Then isOk = AutoRun()
        Call StopProgram(isOk)
    End Sub

    ''' <summary>
    ''' Resets the automation handshake, sets the site masks and prepares once. It then repeats run,
    ''' stop and wait-for-removal until cancel or a communication or adapter error.
    ''' </summary>
    Friend Sub MassProgram()
        Dim isOk As Boolean
        Try
            mRep.MassMode = True
            mRep.StartByAuto = 0
            mRep.StopByAuto = False
            mRep.RetryByAuto = 0
            mRep.RunByRetry = 0
            mRep.VerifyByAuto = 0
            ' MassMode was just set to True, so this always selects every site.
            If mAppIni.AdNo = 0 Or mRep.MassMode Then mRep.Md = 2 ^ mDev.Md - 1 Else mRep.Md = 2 ^ (mAppIni.AdNo - 1)
            mRep.Md = (mRep.Md And &HFF - mRep.MdNc)
            mRep.MdStart = mRep.Md
            isOk = AutoStart()
            If isOk And (mAppIni.Program Or mAppIni.Verify) Then isOk = LoadPartTable()
            ' If setup fails, StopProgram is called only when cancel caused the failure.
            If Not isOk Then
                If mCancel Then Call StopProgram(isOk)
                Exit Sub
            End If
            mRep.Oper = "CheckTouch"
            ResAllByMd(gRes.eRpFuture)
            mRep.Ts = ""
            Call Report()
            Call InitReport()
            ' CID history and per-site NG counters for all eight sites are cleared once per
            ' session, not per cycle.
            For i As Integer = 0 To 7
                mCid(i) = ""
                mCidOld(i) = ""
            Next
            ReDim mMdStopByNgCont(7)
            mErrorByAdapter = False
            mMassNum = 0
            Call ReportStartMass(Lang("开始量产", "Mass Start"), Lang("开始量产烧录 ", "Start Mass Program ") & mDev.Device & ", " & gcAppName & " …   (" & Now.ToString & ")")
            Do
                If mMassNum > 0 Then Call ReportStartMass(Lang("开始量产", "Mass Start"), Lang("正在量产烧录 ", "Start Mass Program ") & mDev.Device & ", " & mMassNum.ToString & " …   (" & Now.ToString & ")")
                '避免全部站点手动或者I2C获取,从CheckTouch得到mMode, 恢复到全部站点有效
                If mAppIni.AdNo = 0 Or mRep.MassMode Then mRep.Md = 2 ^ mDev.Md - 1 Else mRep.Md = 2 ^ (mAppIni.AdNo - 1)
                ' Md is restored at each cycle start because the previous cycle's touch check or
                ' failures narrowed it.
                mRep.Md = (mRep.Md And &HFF - mOpt.MdNc(mRep.AppId))
                mRep.MdStart = mRep.Md
                '重置通用CID(OTP)错误，Blank错误
                mMdErrorByCid = 0
                ' These per-cycle error masks are reset before AutoRun and read by
                ' ErrorByCidOptBlank right after it.
                mMdErrorByOtp = 0
                mMdErrorByBlank = 0

                '烧录
                isOk = AutoRun()
                Call ErrorByCidOptBlank() '量产解释CID(OTP)错误，Blank错误
                ' mMassNum counts finished cycles for the start and stop messages.
                mMassNum += 1
                Call StopProgram(isOk)
                ' The exit checks follow StopProgram so each cycle is closed out first. Removal is
                ' awaited only when no cancel and no error occurred.
                If mCancel Then Exit Do
                If mRep.CommError Or mErrorByAdapter Then
                    Call ReportAlarm("Stop Mass Program(EMP001): " & Hex(mRep.Md) & "/" & mCancel.ToString & "/" & mRep.CommError.ToString & "/" & mErrorByAdapter.ToString & " …   (" & Now.ToString & ")", False)
                    Exit Do
                End If
                isOk = CheckUnTouch()
                ' A cancel during the removal wait calls StopProgram again, with the removal
                ' result.
                If mCancel Then
                    Call StopProgram(isOk)
                    Exit Do
                End If
                If mRep.CommError Then
                    Call ReportAlarm("Stop Mass Program(EMP002): " & Hex(mRep.Md) & "/" & mCancel.ToString & "/" & mRep.CommError.ToString & "/" & mErrorByAdapter.ToString & " …   (" & Now.ToString & ")", False)
                    Exit Do
                End If
            Loop
            ' The session ends in StopMass on a normal exit and also from the exception handler.
            Call StopMass()
            Call ReportStartMass(Lang("停止量产", "Mass Stop"), Lang("停止量产烧录 ", "Stop Mass Program") & mDev.Device & ", " & mMassNum.ToString & " …   (" & Now.ToString & ")")
        Catch ex As Exception
            mRep.Md = 0
            Call StopMass()
            Call ReportAlarm(ex.ToString, False)
            Call ReportError(Lang("量产错误", "Mass Error"), Lang("量产烧录错误(EMP000)：", "Mass Program Error(EMP000)："))
        End Try
    End Sub

    ''' <summary>
    ''' Resets every site's result to None and reports white after a mass session.
    ''' </summary>
    Private Sub StopMass()
        mRep.Oper = "StopMass"
        Call ResAll(gRes.eRpNone)
        mRep.Color = gColor.eColorWhite
        Call Report()
    End Sub

    ''' <summary>
    ''' Reads one device into the buffer. The site comes from AdNoOnce, where 0 and 1 both give Md =
    ''' 1, and disabled sites are refused. ID check, buffer clear, partition table, an optional scan
    ''' and unlock all come before the read.
    ''' </summary>
    Friend Sub ReadFlash()
        Dim isOk As Boolean, mOdM As Integer
        ReDim mBBT(mDev.SizeNandBlockSum(0) * 8 - 1)
        mCancel = False
        clsDll.Cancel = False
        mOk = False
        mBusy = True
        mRep.MassMode = False
        mOdM = mAppIni.AdNoOnce - 1
        If mOdM < 0 Then mOdM = 0
        mRep.Md = 2 ^ (mOdM)
        mRep.MdStart = mRep.Md
        ' A disabled site exits before StartProgram, so StopProgram is not called on this path.
        If mRep.Md And mOpt.MdNc(mRep.AppId) Then
            Call ReportAlarm(mOdM, Lang("已禁用, 不能读取", "Disabled, can't be read."), False)
            Exit Sub
        End If

        isOk = StartProgram(0, False)

        If isOk And mAppIni.CheckIdOnce Then   'Check ID
            isOk = CheckIdNand(mAppIni.StopByIdOnce)
        End If
        'Clear Buffer
        If isOk Then isOk = ClearBuffer(255)
        If isOk Then isOk = LoadPartTable()

        If isOk And mAppIni.CheckBadBlockOnce Then  'Check Bad Block
            isOk = SpiSet1P()
            isOk = SpiNandUnlock(mRep.Md, False)
            If mAppIni.CheckBadBlockOnceByOne Then
                isOk = CheckNandBadBlock()
            Else
                isOk = CheckNandBadBlockMd()
            End If
        End If
        'SpiNandUnlock
        If isOk Then
            isOk = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
        End If

        If isOk Then
            ' Project, image and checksum settings are cleared and the file name replaced, and
            ' GetOptFromApp tells the UI that the buffer now holds device data.
            mOpt.ProjectName = ""
            mOpt.ImageName = ""
            mOpt.NoneBuffer = False
            mOpt.ChecksumValue = Nothing
            ReDim mOpt.FileName(UBound(mDev.SizeNand))
            mOpt.FileName(0) = Lang("正被读入数据代替...", "Reading device...")
            mRep.Oper = "GetOptFromApp"
            Call Report()
            ReDim mOpt.ChecksumValue(8)
            If mAppIni.SkipBadBlockMode = 2 Then
                isOk = ReadNandAllBlocks(True)
            Else
                isOk = ReadNandSkipBadBlock()
            End If
            If isOk Then
                ReDim mOpt.FileName(UBound(mDev.SizeNand))
                mOpt.FileName(0) = Lang("已被读入数据代替", "Replaced by device data")
                mRep.Oper = "GetOptFromApp"
                Call Report()
            Else
                ' After a failed read the checksums are dropped, and the name says only part of
                ' the capacity was replaced.
                mOpt.ChecksumValue = Nothing
                ReDim mOpt.FileName(UBound(mDev.SizeNand))
                mOpt.FileName(0) = Lang("已被读入数据代替(部分容量)", "Partial capacity replaced by device data")
                mRep.Oper = "GetOptFromApp"
                Call Report()
            End If
            ' Verification runs only after a complete read, and SkipBadBlockMode picks the same
            ' variant as the read.
            If isOk And mAppIni.VerifyOnce Then
                If isOk Then isOk = CheckTouchLast(True)
                If isOk Then Call clsDll.dlOne(0)
                If isOk And mAppIni.SkipBadBlockMode = 2 Then
                    isOk = VerifyNandAllBlocks(mAppIni.StopBySwapBits)
                ElseIf isOk Then
                    isOk = VerifyNandAfterRead()
                End If
            End If
        End If
        ' Oper is set so that StopProgram's final report names this job.
        mRep.Oper = "ReadFlash"
        Call StopProgram(isOk)
    End Sub

    ''' <summary>
    ''' Runs a one-shot blank check over the sites chosen by OnceStart.
    ''' </summary>
    Friend Sub BlankFlash()
        Dim isOk As Boolean
        isOk = OnceStart()
        If isOk Then isOk = StartProgram(0, False)

        If isOk And mAppIni.CheckIdOnce Then   'Check ID
            isOk = CheckIdNand(mAppIni.StopByIdOnce)
            ' Sites still in Md are powered on again with PowerOn after the ID check, and its
            ' result is not checked.
            If isOk And mRep.Md Then
                Dim iC As Integer, ID(4) As Byte, res As gRes
                res = clsDll.PowerOn(mRep.Md, False, iC, ID)
            End If
        End If
        'Check Bad Block
        If isOk And mAppIni.CheckBadBlockOnce Then
            isOk = SpiSet1P()
            isOk = SpiNandUnlock(mRep.Md, False)
            If mAppIni.CheckBadBlockOnceByOne Then
                isOk = CheckNandBadBlock()
            Else
                isOk = CheckNandBadBlockMd()
            End If
        End If
        'SpiNandUnlock
        If isOk Then
            isOk = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
        End If
        'Blank
        If isOk Then
            isOk = BlankNand()
        End If
        Call StopProgram(isOk)
    End Sub

    ''' <summary>
    ''' Runs a one-shot erase. Unlike BlankFlash, it passes True to StartProgram and powers sites on
    ''' one by one after the ID check.
    ''' </summary>
    Friend Sub EraseFlash()
        Dim isOk As Boolean
        Dim iC As Integer, ID(4) As Byte, res As gRes
        isOk = OnceStart()
        If isOk Then isOk = StartProgram(0, True)

        If isOk And mAppIni.CheckIdOnce Then   'Check ID
            isOk = CheckIdNand(mAppIni.StopByIdOnce)
            If isOk And mRep.Md Then
                res = clsDll.PowerOnOneByOne(mRep.Md, True, iC, ID)
            End If
        End If
        'Check Bad Block
        If isOk And mAppIni.CheckBadBlockOnce Then
            isOk = SpiSet1P()
            isOk = SpiNandUnlock(mRep.Md, False)
            If mAppIni.CheckBadBlockOnceByOne Then
                isOk = CheckNandBadBlock()
            Else
                isOk = CheckNandBadBlockMd()
            End If
        End If
        ' EraseNand receives the negations of the pre-erase and post-erase scan options, as
        ' AutoRun does with its own options.
        If isOk Then
            'SpiNandUnlock
            isOk = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
            'ERASE NAND
            If isOk Then isOk = EraseNand(Not mAppIni.CheckBadBlockOnce, Not mAppIni.EraseCheckBadBlockOnce)
        End If
        'Check Bad Block
        If isOk And mAppIni.EraseCheckBadBlockOnce Then
            ' The post-erase scan repeats SpiSet1P and the unlock with False, as the pre-erase
            ' scan does.
            isOk = SpiSet1P()
            isOk = SpiNandUnlock(mRep.Md, False)
            If mAppIni.EraseCheckBadBlockOnceByOne Then
                isOk = CheckNandBadBlock()
            Else
                isOk = CheckNandBadBlockMd()
            End If
        End If
        'Blank
        If isOk And mAppIni.EraseBlankOnce Then
            isOk = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
            isOk = BlankNand()
        End If
        Call StopProgram(isOk)
    End Sub

End Class
