' Runs the NAND programming flows: a single-site read into the buffer, one automatic program run,
' and a repeating mass-production loop. Each flow builds a site bitmask in mRep.Md, where bit L is
' socket L, and clears the bits of disabled sites. AutoRun then chains ID check, blank, bad-block
' scan, erase, program, verify and OTP steps, and each step runs only while the previous ones
' succeeded. MassProgram repeats AutoRun and StopProgram, then calls CheckUnTouch to wait for the
' parts to be removed. It stops on cancel, a communication error or an adapter error. CheckTouch
' and CheckUnTouch poll clsDll for contact bitmasks and update per-site status codes and LEDs; in
' auto mode they wait for the StartByAuto, RetryByAuto and VerifyByAuto request fields instead.
Option Strict Off
Option Explicit On
Imports UP2013Module.ModuleDLL
Imports UP2013DLL.ClassDll
Imports GALNEVIA.ModuleApp

Partial Friend Class ClassFlash

    ''' <summary>
    ''' Returns True once the sites in MdCheck report contact, and leaves the last contact bitmask
    ''' in touchok. In non-mass mode, a full reading counts only after 500 ms have passed since
    ''' entry; a partial reading falls through to the general polling loop further down. In mass
    ''' mode with StartByAuto, it waits for an auto request instead of polling for contact. A True
    ''' result narrows mRep.Md to the sites that have contact, so later steps skip empty sockets.
    ''' </summary>
    Private Function CheckTouch(ByRef touchok As Integer, Optional ByVal checkTouchMaster As Boolean = False) As Boolean
        Dim L As Integer, iTouchOkLast As Integer, mdAll As Integer
        Dim NoWaitMask As Integer

        Dim addr As String = CalcAdNo(mRep.Md, False)
        If checkTouchMaster Then addr = CalcAdNo(mRep.Md + &H100, False)
        ReportStart(Lang("检查接触", "Check Touch"), Lang("检查接触, 正在等待器件放入", "Checking device be put in socket ") + addr + " …")
        mRep.Oper = "CheckTouch"
        Dim t = My.Computer.Clock.TickCount
        Dim tLast As Integer
        Dim tMa As Integer = My.Computer.Clock.TickCount
        Dim errCode As gRes
        Dim cErrorDetail As String = ""
        Dim MdCheck As Integer = mRep.Md
        ' Bit 8 stands for the master card, which must also report contact when checkTouchMaster
        ' is set. For example, Md=&H0F gives MdCheck=&H10F.
        If checkTouchMaster Then
            MdCheck = MdCheck Or &H100
        End If
        Try
            If mRep.MassMode = False Then
not1:
                ' Polls again after every full reading until 500 ms have passed since entry, so
                ' the fast path never returns early. Any failure clears mRep.Md, which drops every
                ' site.
                errCode = clsDll.CheckTouch(cErrorDetail, touchok, NoWaitMask)
                If isCancel(errCode, "ECM005") Then Return False
                If errCode <> gRes.OK Then
                    mRep.Md = 0
                    ReportError(Lang("检查错误", "Check Error"), Lang("检查器件接触错误", "Check device error") + "(ETT001)")
                    Return False
                End If
                ' A missing required bit only sends a "ShowTouch" report, then leaves this block
                ' and continues into the general wait loop below.
                If (touchok And MdCheck) <> MdCheck Then
                    mRep.Oper = "ShowTouch"
                    mRep.TipAll = Lang("检查接触", "Check Touch")
                    mRep.ProgText = mRep.TipAll
                    Report()
                Else
                    If My.Computer.Clock.TickCount - t > 500 Then
                        mRep.Md = touchok And mRep.Md
                        ResAllByMd(gRes.PassedBySkip)
                        ReportSuccess(Lang("检查接触", "Check Touch"), Lang("检查完成, 器件接触良好 ", "Checked all device be put In sockets ") + addr)
                        ResAll(gRes.Content)
                        Return True
                    End If
                    GoTo not1
                End If
            End If
            mRep.Oper = "CheckTouch"
            NoWaitMask = 0
            ' Auto mode polls every 300 ms until any of the three request fields is nonzero. It
            ' does not wait for contact first.
            If mOpt.StartByAuto And mRep.MassMode Then
aaa:
                If mRep.StartByAuto > 0 Or mRep.RetryByAuto > 0 Or mRep.VerifyByAuto > 0 Then
                    ReportAlarm(Lang("自动机通知启动烧录", "AUTO Start Mass-program") + "(" + Hex(mRep.StartByAuto) + "/" + Hex(mRep.RetryByAuto) + "/" + Hex(mRep.VerifyByAuto) + ")...", False)
                    GoTo ok1
                End If
                ' On cancel, all auto request fields are cleared so a stale request cannot start
                ' the next run.
                If mCancel Then
                    mRep.StartByAuto = 0
                    mRep.RetryByAuto = 0
                    mRep.VerifyByAuto = 0
                    mRep.StopByAuto = False
                    Return False
                End If
                Threading.Thread.Sleep(300)
                GoTo aaa
ok1:
                errCode = clsDll.CheckTouch(cErrorDetail, touchok, NoWaitMask)
                If isCancel(errCode, "ECM006") Then
                    If mCancel = False Then
                        mRep.Md = 0
                        ReportError(Lang("检查错误", "Check Error"), Lang("检查器件接触错误", "Check device error") + "(ETT002)")
                    End If
                    Return False
                End If
                If errCode <> gRes.OK Then
                    mRep.Md = 0
                    ReportError(Lang("检查错误", "Check Error"), Lang("检查器件接触错误", "Check device error") + "(ETT003)")
                    Return False
                End If

                ' Copies the requests into the RunBy* fields and clears the request fields, so the
                ' next CheckTouch waits for a new request. CheckUnTouch leaves these fields
                ' unchanged.
                mRep.RunByStart = mRep.StartByAuto
                mRep.RunByRetry = mRep.RetryByAuto
                mRep.RunByVerify = mRep.VerifyByAuto
                mRep.StartByAuto = 0
                mRep.RetryByAuto = 0
                mRep.VerifyByAuto = 0
                mRep.StopByAuto = False
                Dim mdReady As Integer = 0
                ' A start mask from the auto side limits the run to the requested sites, and
                ' mdReady holds the bits that differ. For example, Md=&H0F and RunByStart=&H03
                ' give mdReady=&H0C and Md=&H03.
                If mRep.RunByStart > 0 Then
                    mdReady = mRep.Md Xor mRep.RunByStart
                    mRep.Md = mRep.Md And mRep.RunByStart
                    mRep.MdStart = mRep.Md
                End If
                ' Sets one status per site: 254 for bits in MdNc, 10 for sites that are touched or
                ' in mdReady, and 11 for all others.
                For L = 0 To mDev.Md - 1
                    If (mRep.MdNc And (2 ^ L)) Then
                        mRep.Res(L) = 254
                    ElseIf (touchok And (2 ^ L)) > 0 Or (mdReady And (2 ^ L)) > 0 Then
                        mRep.Res(L) = 10
                    Else
                        mRep.Res(L) = 11
                    End If
                Next
                mRep.Oper = "CheckTouch"
                mRep.Ts = ""
                Report()
                clsDll.LedOff(1)
                If checkTouchMaster = True Then clsDll.LedMasterCard(False, False)
                Return True
            End If
            If mRep.MassMode And mOpt.StartByWait Then
                mRep.Info = Lang("正在读取器件接触，按【量产模式自动忽略接触不良，等待时间" + mOpt.StartByWaitTimes.ToString + "秒】...", "Device contact is being read, press [Auto-ignore NG Touch, Waiting time " + mOpt.StartByWaitTimes.ToString + "s]...")
                ReportAlarm(mRep.Info, False)
            End If
            ' mdAll has one bit per site; for example, 8 sites give &HFF. The LED mask covers
            ' sites that are neither touched nor disabled. For example, touchok=&H0F and MdNc=&H80
            ' give &HF0 And &H7F = &H70.
            mdAll = 2 ^ (mDev.Md) - 1
            clsDll.LedOn(0, (mdAll - touchok) And (mdAll - mRep.MdNc), 2)
            If checkTouchMaster = True Then
                If (touchok And &H100) = 0 Then
                    clsDll.LedMasterCard(True, True)
                Else
                    clsDll.LedMasterCard(False, False)
                End If
            End If
            ' Cleared here so that only a set made while the loop runs counts as the user ignoring
            ' bad contact.
            mOk = False

            ' 100 000 ms, the interval for repeating the "still not all placed" alarm in wait
            ' mode.
            Dim cMsgByMassMode As Integer = 1000 * 100
            t = My.Computer.Clock.TickCount
            Do While True
                If mOk Then
                    ReportAlarm(Lang("用户操作忽略接触不良， 继续下一步操作...", "User ignore device of NG touch, continues To the Next Step..."), False)
                    mOk = False
                    Exit Do
                End If

                tLast = My.Computer.Clock.TickCount
                errCode = clsDll.CheckTouch(cErrorDetail, touchok, NoWaitMask)
                If isCancel(errCode, "ECM007") Then
                    If mCancel = False Then
                        mRep.Md = 0
                        ReportError(Lang("检查错误", "Check Error"), Lang("检查器件接触错误", "Check device error") + "(ETT004)")
                    End If
                    Return False
                End If
                If errCode <> gRes.OK Then
                    mRep.Md = 0
                    ReportError(Lang("检查错误", "Check Error"), Lang("检查器件接触错误", "Check device error") + "(ETT005)")
                    Return False
                End If
                ' Statuses and LEDs are rebuilt only when the contact mask changes. The report
                ' below is still sent on every poll, together with the detail text.
                If touchok <> iTouchOkLast Then
                    iTouchOkLast = touchok
                    For L = 0 To mDev.Md - 1
                        If (mRep.MdNc And (2 ^ L)) <> 0 Then
                            mRep.Res(L) = 254
                        ElseIf (touchok And (2 ^ L)) <> 0 Then
                            mRep.Res(L) = 10
                        Else
                            mRep.Res(L) = 11
                        End If
                    Next
                    clsDll.LedOn(0, (mdAll - touchok) And (mdAll - mRep.MdNc), 2)
                    If checkTouchMaster = True Then
                        If (touchok And &H100) = 0 Then
                            clsDll.LedMasterCard(True, True)
                        Else
                            clsDll.LedMasterCard(False, False)
                        End If
                    End If
                End If
                mRep.Oper = "CheckTouch"
                mRep.Ts = cErrorDetail
                Report()

                ' Outside wait mode, each partial reading resets t, so full contact must hold for
                ' more than 1000 ms in a row. In wait mode, t is not reset on partial contact, so
                ' a full reading after a long partial phase exits at once.
                If (touchok And MdCheck) = MdCheck Then
                    If My.Computer.Clock.TickCount - t > 1000 Then
                        mRep.Oper = "CheckTouch"
                        mRep.Ts = Mid(cErrorDetail, 1, 36) + "FFFF"
                        mRep.Md = touchok And mRep.Md
                        Report()
                        Exit Do
                    End If
                Else
                    ' Wait mode exits with partial contact after StartByWaitTimes seconds. If no
                    ' enabled site has contact at all, the timer keeps restarting. If only sites
                    ' outside MdCheck have contact, the alarm repeats every 100 s.
                    If mRep.MassMode And mOpt.StartByWait Then
                        If (touchok And MdCheck) > 0 Then
                            If My.Computer.Clock.TickCount - t > mOpt.StartByWaitTimes * 1000 Then
                                ReportAlarm("量产模式自动忽略接触不良(" + Hex(touchok) + ")，已等待超时" + mOpt.StartByWaitTimes.ToString + "秒", False)
                                Exit Do
                            End If
                        Else
                            If (touchok And (mdAll - mRep.MdNc)) = 0 Then
                                t = My.Computer.Clock.TickCount
                            ElseIf My.Computer.Clock.TickCount - t > cMsgByMassMode Then
                                mRep.Info = Lang("编程器主机" + (mRep.AppId + 1).ToString + " 仍未放好全部芯片(" + Hex(touchok) + ")！已超时100s，重新计时...", "Programmer" + (mRep.AppId + 1).ToString + " still hasn't put all device in sockets(" + Hex(touchok) + ")! Timed out 100s, retiming...")
                                ReportAlarm(mRep.Info, True)
                                t = My.Computer.Clock.TickCount
                            End If
                        End If
                    Else
                        t = My.Computer.Clock.TickCount
                    End If
                End If
            Loop
            ' Narrows the run to the sites that have contact. For example, Md=&H0F and
            ' touchok=&H07 give Md=&H07.
            mRep.Md = touchok And mRep.Md
            mRep.Oper = "CheckTouch"
            mRep.Ts = ""
            Report()
            If mRep.MassMode Then
                mRep.Info = Lang("检查器件接触完成", "Already puted device device in sockets. ") + CalcAdNo(touchok, False) + "et." + Format((My.Computer.Clock.TickCount - tMa) / 1000, "#0.00") + "s"
                ReportAlarm(mRep.Info, False)
            End If
            clsDll.LedOff(1)
            If checkTouchMaster = True Then
                clsDll.LedMasterCard(False, False)
            End If

            Return True
        Catch ex As Exception
            mRep.Md = 0
            ReportAlarm(ex.ToString, False)
            mRep.Info = Lang("检查器件接触错误(ETT0FF)!", "Check device touch error(ETT0FF)!") + gcAppName + " (V3.2.08.24) : " + (My.Computer.Clock.TickCount - t).ToString + "/" + (My.Computer.Clock.TickCount - tMa).ToString
            ReportError(Lang("检查错误", "Check Error"), mRep.Info)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True once the parts are gone. In auto mode it returns as soon as an auto request or
    ''' stop arrives, and it resets all statuses to 11. The request fields stay set, so the next
    ''' CheckTouch sees them at once and proceeds.
    ''' </summary>
    Friend Function CheckUnTouch() As Boolean
        Dim cErrorDetail As String
        Dim touchok As Integer, NoWaitMask As Integer
        Dim addr As String = CalcAdNo(mRep.Md, False)
        ReportStart(Lang("等待取走", "Check Device"), Lang("烧录完成, 正在等待器件取走", "Program completed, waiting for device be pick up") + addr + "…")
        mRep.Oper = "CheckUnTouch"
        Dim t = My.Computer.Clock.TickCount
        Dim tLast As Integer = My.Computer.Clock.TickCount
        Dim tMa As Integer = My.Computer.Clock.TickCount
        Dim errCode As gRes
        Try
            If mOpt.StartByAuto Then
aaa:
                Threading.Thread.Sleep(300)
                If mCancel Then Return False
                If mRep.StopByAuto Or mRep.StartByAuto > 0 Or mRep.RetryByAuto > 0 Or mRep.VerifyByAuto > 0 Then
                    ReportAlarm(Lang("自动机已经取走芯片", "Already picked up device by AUTO ") + "(" + Hex(mRep.StartByAuto) + "/" + Hex(mRep.RetryByAuto) + "/" + Hex(mRep.VerifyByAuto) + ")...", False)
                    mRep.Oper = "CheckTouch"
                    ResAll(11)
                    mRep.Ts = ""
                    Report()
                    Return True
                End If
                GoTo aaa
            End If
            ' With wait mode and a zero wait time, no removal check runs. The method returns True
            ' if cancelled, and otherwise returns False with mRep.Md cleared.
            If mOpt.StartByWait And mOpt.StartByWaitTimes = 0 Then
                If mCancel = False Then
                    mRep.Md = 0
                    Return False
                Else
                    Return True
                End If
            End If
            cErrorDetail = ""
' Polls every 100 ms. Any contact on a started site resets t, so the method returns only after
' 1000 ms with none of the MdStart sites touched. For example, if the last part is lifted at time
' T, it returns at the first poll after T+1000.
again:
            Threading.Thread.Sleep(100)
            tLast = My.Computer.Clock.TickCount
            errCode = clsDll.CheckUnTouch(cErrorDetail, touchok, NoWaitMask)
            If isCancel(errCode, "ECM008") Then
                If mCancel = False Then
                    mRep.Md = 0
                    ReportError(Lang("检查错误", "Check Error"), Lang("检查器件取走错误", "Check device error") + "(ETU022)")
                End If
                Return False
            End If
            If errCode <> gRes.OK Then
                mRep.Md = 0
                ReportError(Lang("检查错误", "Check Error"), Lang("检查器件取走错误", "Check device pick up error") + "(ETU023)")
                Return False
            End If

            If (touchok And mRep.MdStart) = 0 Then
                If My.Computer.Clock.TickCount - t < 1000 Then GoTo again
            Else
                t = My.Computer.Clock.TickCount
                GoTo again
            End If
            mRep.TipAll = Lang("已取器件", "Picked up deivce")
            mRep.Info = Lang("已取走器件。", "Already picked up device. ") + "et." + Format((My.Computer.Clock.TickCount - tMa) / 1000, "#0.00") + "s   (" + Now.ToString + ")"
            ReportAlarm(mRep.Info, False)
            Return True
        Catch ex As Exception
            mRep.Md = 0
            ReportAlarm(ex.ToString, False)

            mRep.Info = Lang("检查器件接触错误(ETU0FF)！", "Check device touch error(ETU0FF)!") + gcAppName + " (V3.2.08.24) : " + (My.Computer.Clock.TickCount - t).ToString + "/" + (My.Computer.Clock.TickCount - tMa).ToString
            ReportError(Lang("检查错误", "Check Error"), mRep.Info)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' AdNoOnce=0 selects all sites; any other value is a 1-based site number. For example,
    ''' AdNoOnce=3 gives Md=&amp;H04. Masking with &amp;HFF minus MdNc then removes the disabled
    ''' sites, so &amp;H04 with MdNc=&amp;H04 becomes 0.
    ''' </summary>
    Private Function OnceStart() As Boolean
        mCancel = False
        clsDll.Cancel = False
        mOk = False
        mBusy = True
        mRep.MassMode = False
        If mAppIni.AdNoOnce = 0 Then
            mRep.Md = 2 ^ (mDev.Md) - 1
        Else
            mRep.Md = 2 ^ (mAppIni.AdNoOnce - 1)
        End If
        mRep.Md = mRep.Md And (&HFF - mOpt.MdNc(mRep.AppId))
        mRep.MdStart = mRep.Md
        InitReport()
        ' ReDim without Preserve gives a fresh zero-filled table of SizeNandBlockSum(0)*8 entries
        ' for each run.
        ReDim mBBT(mDev.SizeNandBlockSum(0) * 8 - 1)
        Return True
    End Function
    ''' <summary>
    ''' Same setup as OnceStart, but it uses AdNo, and mass mode always selects all sites. The
    ''' result is whatever CalcPar returns for the selected area.
    ''' </summary>
    Private Function AutoStart() As Boolean
        mCancel = False
        clsDll.Cancel = False
        mOk = False
        mBusy = True
        If mAppIni.AdNo = 0 Or mRep.MassMode Then
            mRep.Md = 2 ^ (mDev.Md) - 1
        Else
            mRep.Md = 2 ^ (mAppIni.AdNo - 1)
        End If
        mRep.Md = mRep.Md And (&HFF - mOpt.MdNc(mRep.AppId))
        mRep.MdStart = mRep.Md
        InitReport()
        ReDim mBBT(mDev.SizeNandBlockSum(0) * 8 - 1)

        Dim blOk As Boolean = True
        If blOk Then
            blOk = CalcPar(mPar, mOpt.SelectArea)
        End If
        Return blOk
    End Function
    ''' <summary>
    ''' Runs the configured steps in a fixed order and skips the rest once a step fails. MdEx keeps
    ''' the site mask from before StartProgram.
    ''' </summary>
    Private Function AutoRun() As Boolean
        Dim errCode As gRes
        Dim pin7 As Integer, vccs(4) As Byte
        Dim bOk As Boolean = True
        Dim MdEx As Integer
        MdEx = mRep.Md
        bOk = StartProgram(0, False)

        ' In auto-started runs, MdEx becomes the sites outside the requested mask. If no site is
        ' left in Md, all later steps are skipped.
        If mRep.RunByStart > 0 Then
            MdEx = MdEx Xor mRep.RunByStart
            If mRep.Md = 0 Then
                bOk = False
            End If
        End If
        ReDim mBBT(mDev.SizeNandBlockSum(0) * 8 - 1)
        ReDim mBadBlocks(7)
        ' After a good ID check, power is applied again to the remaining sites before the
        ' following steps run.
        If bOk And mAppIni.CheckId Then
            bOk = CheckDevice(mAppIni.StopById)
            If bOk Then
                If (mRep.Md) > 0 Then
                    errCode = clsDll.PowerOnOneByOne(mRep.Md, False, pin7, vccs)
                End If
            End If
        End If
        If bOk And mAppIni.Blank And mAppIni.AccessOtp Then
            bOk = BlankNandOtp()
        End If
        ' The bad-block scan runs after unlocking with False as the second argument. On success,
        ' the sites are unlocked again with the configured IntEccEnable value.
        If bOk And mAppIni.CheckBadBlock Then
            bOk = SpiNandUnlock(mRep.Md, False)
            bOk = CheckNandBadBlock()
            If bOk Then
                bOk = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
            End If
        End If
        If bOk And mAppIni.Blank And mAppIni.AccessMemory Then
            bOk = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
            bOk = BlankNandBlock0()
        End If
        If bOk And mAppIni.EraseAll And mAppIni.AccessMemory Then
            bOk = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
            ' The optional rescan after erase first powers SPINAND parts up again on the remaining
            ' sites, then scans again in the same unlock sequence as above.
            bOk = EraseNand(Not mAppIni.CheckBadBlock, Not mAppIni.EraseCheckBadBlock)
            If bOk And mAppIni.EraseCheckBadBlock Then
                If bOk And mRep.Md > 0 And UCase(mDev.types) = "SPINAND" Then
                    errCode = clsDll.PowerOnOneByOne(mRep.Md, False, pin7, vccs)
                End If
                bOk = SpiNandUnlock(mRep.Md, False)
                bOk = CheckNandBadBlock()
                If bOk Then
                    bOk = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
                End If
            End If
            If bOk And mAppIni.EraseBlank Then
                bOk = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
                bOk = BlankNand()
            End If
        End If
        If bOk And mAppIni.Program And mAppIni.AccessMemory Then
            bOk = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
            ' The writer is chosen by substrings of gcAppName. For example, a name that contains
            ' "NAND_SMT" uses the ECC_SNA writer, and the verify below follows the same rule.
            If InStr(gcAppName, "NAND_Skip_MstMx30") > 0 Then
                bOk = WriteNand_MstMx30_ReWrite(mAppIni.ProgramVerify, mAppIni.AccessUserBlocks)
            ElseIf InStr(gcAppName, "NAND_ECC_SNA") > 0 Or InStr(gcAppName, "NAND_SMT") > 0 Then
                bOk = WriteNAND_ECC_SNA(mAppIni.ProgramVerify, mAppIni.AccessUserBlocks)
            Else
                bOk = WriteNand(mAppIni.ProgramVerify, mAppIni.AccessUserBlocks)
            End If
        End If

        If bOk And mAppIni.Verify And mAppIni.AccessMemory Then
            bOk = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
            If InStr(gcAppName, "NAND_ECC_SNA") > 0 Or InStr(gcAppName, "NAND_SMT") > 0 Then
                bOk = VerifyNAND_ECC_SNA(mAppIni.AccessUserBlocks, True)
            Else
                bOk = VerifyNand(mAppIni.AccessUserBlocks, True)
            End If
        End If
        ' With Program set, OTP is written and locked, then verified; with only Verify set, OTP is
        ' verified only.
        If bOk And mAppIni.AccessOtp Then
            If mAppIni.Program Then
                bOk = WriteOtpKeyAndLockOtp()
                If bOk Then bOk = VerifyOtpKeyAndCheckLock()
            ElseIf mAppIni.Verify Then
                bOk = VerifyOtpKeyAndCheckLock()
            End If
        End If

        ' Runs only for application names that contain "eraselast", in any case. The loop runs
        ' EraseLastCount+1 times; for example, a count of 2 gives 3 erases.
        If InStr(LCase(gcAppName), "eraselast") > 0 Then
            If bOk And mAppIni.EraseLast Then
                bOk = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
                For i = 0 To mAppIni.EraseLastCount
                    bOk = EraseNand(False, True)
                    If Not bOk Then Exit For
                Next
            End If
        End If
        ' Puts the sites outside the request back into Md, clears RunByStart, and forces success.
        ' For example, MdEx=&H0C with a remaining Md of &H01 gives &H0D.
        If mRep.RunByStart > 0 Then
            mRep.Md = MdEx Or mRep.Md
            mRep.RunByStart = 0
            bOk = True
        End If
        Return bOk
    End Function
    ''' <summary>
    ''' The part table is loaded only when Program or Verify is enabled. StopProgram always receives
    ''' the final outcome.
    ''' </summary>
    Friend Sub AutoProgram()
        Dim bOk As Boolean
        mRep.MassMode = False
        bOk = AutoStart()
        If bOk And (mAppIni.Program Or mAppIni.Verify) Then
            bOk = LoadPartTable()
        End If
        If bOk Then
            bOk = AutoRun()
        End If
        StopProgram(bOk)
    End Sub
    Friend Sub MassProgram()
        Try
            Dim bOk As Boolean

            mRep.MassMode = True
            mRep.StartByAuto = 0
            mRep.StopByAuto = False
            mRep.RetryByAuto = 0
            mRep.RunByRetry = 0
            mRep.VerifyByAuto = 0
            If mAppIni.AdNo = 0 Or mRep.MassMode Then
                mRep.Md = 2 ^ (mDev.Md) - 1
            Else
                mRep.Md = 2 ^ (mAppIni.AdNo - 1)
            End If
            mRep.Md = mRep.Md And (&HFF - mRep.MdNc)
            mRep.MdStart = mRep.Md


            bOk = AutoStart()
            If bOk And (mAppIni.Program Or mAppIni.Verify) Then bOk = LoadPartTable()
            ' If setup fails, StopProgram runs only when the failure came from a cancel; otherwise
            ' the method just exits.
            If bOk = False Then
                If mCancel = True Then StopProgram(bOk)
                Exit Sub
            End If

            mRep.Oper = "CheckTouch"
            ResAllByMd(11)
            mRep.Ts = ""
            Report()

            InitReport()

            ' Clears the per-site ID strings and counters for all eight sites before the first
            ' cycle.
            For i = 0 To 7
                mCid(i) = ""
                mCidOld(i) = ""
            Next
            ReDim mMdStopByNgCont(7)
            mErrorByAdapter = False
            mMassNum = 0
            ReportStartMass(Lang("开始量产", "Mass Start"), Lang("开始量产烧录 ", "Start Mass Program ") + mDev.Device + ", " + gcAppName + " …   (" + Now.ToString + ")")
' Each cycle rebuilds the site mask from all sites minus the disabled ones, because MassMode is
' True. It also clears the per-cycle error masks that ErrorByCidOptBlank uses after AutoRun.
begin:
            If mMassNum > 0 Then
                ReportStartMass(Lang("开始量产", "Mass Start"), Lang("正在量产烧录 ", "Start Mass Program ") + mDev.Device + ", " + mMassNum.ToString + " …   (" + Now.ToString + ")")
            End If
            If mAppIni.AdNo = 0 Or mRep.MassMode Then
                mRep.Md = 2 ^ (mDev.Md) - 1
            Else
                mRep.Md = 2 ^ (mAppIni.AdNo - 1)
            End If
            mRep.Md = mRep.Md And (&HFF - mOpt.MdNc(mRep.AppId))
            mRep.MdStart = mRep.Md
            mMdErrorByCid = 0
            mMdErrorByOtp = 0
            mMdErrorByBlank = 0

            bOk = AutoRun()
            ErrorByCidOptBlank()
            mMassNum += 1
            StopProgram(bOk)
            If mCancel Then
                GoTo ends
            End If
            If mRep.CommError Or mErrorByAdapter Then
                ReportAlarm("Stop Mass Program(EMP001): " + Hex(mRep.Md) + "/" + mCancel.ToString + "/" + mRep.CommError.ToString + "/" + mErrorByAdapter.ToString + " …   (" + Now.ToString + ")", False)
                GoTo ends
            End If
            ' Waits for the parts to be removed before the next cycle. Its result matters only on
            ' the cancel path.
            bOk = CheckUnTouch()

            If mCancel Then
                StopProgram(bOk)
                GoTo ends
            End If
            If mRep.CommError Then
                ReportAlarm("Stop Mass Program(EMP002): " + Hex(mRep.Md) + "/" + mCancel.ToString + "/" + mRep.CommError.ToString + "/" + mErrorByAdapter.ToString + " …   (" + Now.ToString + ")", False)
                GoTo ends
            End If
            GoTo begin
ends:
            StopMass()
            ReportStartMass(Lang("停止量产", "Mass Stop"), Lang("停止量产烧录 ", "Stop Mass Program") + mDev.Device + ", " + mMassNum.ToString + " …   (" + Now.ToString + ")")

        Catch ex As Exception
            mRep.Md = 0
            StopMass()
            ReportAlarm(ex.ToString, False)
            ReportError(Lang("量产错误", "Mass Error"), Lang("量产烧录错误(EMP000)：", "Mass Program Error(EMP000)："))
        End Try
    End Sub
    ''' <summary>
    ''' Sets every result to gRes.Master and reports the "StopMass" state with the NoError color.
    ''' </summary>
    Private Sub StopMass()
        mRep.Oper = "StopMass"
        ResAll(gRes.Master)
        mRep.Color = gColor.NoError
        Report()
    End Sub
    Friend Sub ReadFlash()
        Dim bOk As Boolean

        ReDim mBBT(mDev.SizeNandBlockSum(0) * 8 - 1)
        mCancel = False
        clsDll.Cancel = False
        mOk = False
        mBusy = True
        mRep.MassMode = False
        ' AdNoOnce is 1-based, and values below 1 select site 0. For example, AdNoOnce=0 gives
        ' index 0 and Md=1.
        Dim oneByOneAdNo As Integer = mAppIni.AdNoOnce - 1
        If oneByOneAdNo < 0 Then oneByOneAdNo = 0
        mRep.Md = 2 ^ oneByOneAdNo
        mRep.MdStart = mRep.Md
        ' A disabled site ends the read before StartProgram runs.
        If (mRep.Md And mOpt.MdNc(mRep.AppId)) > 0 Then
            ReportAlarm(oneByOneAdNo, Lang("已禁用, 不能读取", "Disabled, can't be read."), False)
            Exit Sub
        End If

        bOk = StartProgram(0, False)

        If bOk And mAppIni.CheckIdOnce Then
            bOk = CheckDevice(True)
        End If
        If bOk Then
            bOk = ClearBuffer(255)
        End If
        If bOk And mAppIni.AccessMemory Then
            bOk = LoadPartTable()
        End If
        If bOk And mAppIni.CheckBadBlockOnce Then
            bOk = SpiNandUnlock(mRep.Md, False)
            If mAppIni.CheckBadBlockOnceByOne Then
                bOk = CheckNandBadBlock()
            Else
                bOk = CheckNandBadBlockMd()
            End If
        End If
        If bOk Then
            bOk = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
        End If
        ' The buffer will hold device data, so the project, image, file and checksum details are
        ' cleared and the label shows that a read is in progress.
        If bOk And mAppIni.AccessMemory Then
            mOpt.ProjectName = ""
            mOpt.ImageName = ""
            mOpt.NoneBuffer = False
            mOpt.ChecksumValue = Nothing
            ReDim mOpt.FileName(UBound(mDev.SizeNand))
            mOpt.FileName(0) = Lang("正被读入数据代替...", "Reading device...")
            mRep.Oper = "GetOptFromApp"
            Report()
            ReDim mOpt.ChecksumValue(8)
            bOk = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
            ' SkipBadBlockMode 2 reads every block; any other value reads while skipping bad
            ' blocks. The verify below uses the same mode.
            If mAppIni.SkipBadBlockMode = 2 Then
                bOk = ReadNandAllBlocks(True)
            Else
                bOk = ReadNandSkipBadBlock()
            End If

            If bOk Then
                ReDim mOpt.FileName(UBound(mDev.SizeNor))
                mOpt.FileName(0) = Lang("已被读入数据代替", "Replaced by device data")
                mRep.Oper = "GetOptFromApp"
                Report()
            Else
                mOpt.ChecksumValue = Nothing
                ReDim mOpt.FileName(UBound(mDev.SizeNor))
                mOpt.FileName(0) = Lang("已被读入数据代替(部分容量)", "Partial capacity replaced by device data")
                mRep.Oper = "GetOptFromApp"
                Report()
            End If
            If bOk And mAppIni.VerifyOnce Then
                bOk = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
                If mAppIni.SkipBadBlockMode = 2 Then
                    bOk = VerifyNandAllBlocks(mAppIni.StopBySwapBits)
                Else
                    bOk = VerifyNandAfterRead()
                End If
            End If

            If bOk Then
                If UCase(mDev.types) = "SPINAND" Then
                    bOk = SpiNandLockReg()
                End If
            End If
        End If
        If bOk And mAppIni.AccessOtp Then
            bOk = ReadOtpKeyAndCheckLock()
        End If

        ' The operation name is set before StopProgram so that the final report is tagged as a
        ' read.
        mRep.Oper = "ReadFlash"
        StopProgram(bOk)
    End Sub
End Class
