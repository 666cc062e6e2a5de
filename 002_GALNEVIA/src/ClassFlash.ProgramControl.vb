' Runs one programming pass over a set of sockets and tracks their state as bit masks in mRep,
' where bit i stands for socket #i+1 (bit 8 is socket #9). StartProgram checks contact with
' CheckForTouchSub and, when enabled, CheckTouch, drops failing bits from mRep.Md, calls
' clsDll.dlOne and then PowerOn, which uses DisplayOver to clear the bits of sockets reporting
' overload or bad voltage. StopProgram closes the pass: it sets LEDs, beeps and per-socket results
' from the mask that is left, builds the summary through CalcAdStatus, and powers off. The mass
' helpers keep per-socket failure counters across passes and can disable a socket by setting its
' bit in mRep.MdNc. Option Compare Text makes string comparisons here case-insensitive, including
' the adapter name check.
Option Compare Text

Imports UP2013Module.ModuleDLL
Imports UP2013DLL

Partial Class ClassFlash

    ''' <summary>
    ''' Lists block(j) in hex for each bit set in both mRep.MdStart and smd, so block needs at least
    ''' eight entries. Example: MdStart=3, smd=2, block(1)=255 gives " (" then "#2=FFh, ", trimmed
    ''' to " (#2=FFh)".
    ''' </summary>
    Friend Function CalcAdNoBlock(ByVal smd As Integer, ByVal block() As Long) As String

        CalcAdNoBlock = " ("
        Dim j As Integer
        For j = 0 To 7
            Dim i As Integer = 2 ^ j
            If (mRep.MdStart And i) = 0 Then Continue For        'Skip
            If (smd And i) = 0 Then Continue For                 'Show next
            CalcAdNoBlock &= "#" & CStr(j + 1) & "=" & Hex(block(j)) & "h, "
        Next

        ' With no matching bit the text is still just " (" (length 2), which is reported as "
        ' #NULL" instead of empty brackets.
        If CalcAdNoBlock.Length > 2 Then
            CalcAdNoBlock = Mid(CalcAdNoBlock, 1, CalcAdNoBlock.Length - 2) & ")"
        Else
            CalcAdNoBlock = " #NULL"
        End If

    End Function


    ''' <summary>
    ''' Returns False when contact checks leave no socket, on cancel, or when power-on fails; on
    ''' True, mRep.Md holds the sockets that will be programmed.
    ''' </summary>
    Friend Function StartProgram(Optional ByVal libNo As Int32 = 0, Optional ByVal vpp As Boolean = False) As Boolean
        ' The start tick is taken again once the socket checks are done, and StopProgram measures
        ' elapsed time from that later value.
        mRep.TotalTimes = My.Computer.Clock.TickCount
        mRep.Oper = "StartProgram"
        ResAllByMd(gRes.ResStartProcess)

        Report()
        mOk = False
        mCancel = False
        mRep.CommError = False
        clsDll.Cancel = False

        InitReport()
        clsDll.LedOff(1)       'All Led Off
        mRep.Oper = "CheckAd"
        ' CheckForTouchSub retries and sets mRep.Md itself; a failure clears every socket and puts
        ' all results back to ready.
        If CheckForTouchSub(mRep.Md) = False Then
            mRep.Md = 0
            ResAll(gRes.ResReady)   '2011-12-10
            Report()
            Return False
        End If

        '-----------------Work in each adapter   '2012-1-3 整合应用到MainRap
        If mOpt.CheckTouch = True Or mRep.MassMode = True Then
            ' Runs when the touch option is set or in mass mode; a False result ends the start
            ' with no socket left.
            If CheckTouch(mRep.TouchOk, False) = False Then
                mRep.Md = 0
                Return False
            End If

            ' Example: Md=&H0F, TouchOk=&H0B; Md And TouchOk=&H0B differs, and Md And
            ' (511-&H0B)=&H04, so socket #3 is named in the message and Md becomes &H0B.
            If (mRep.Md And mRep.TouchOk) <> mRep.Md Then
                Dim s As String = CalcAdNo(mRep.Md And (511 - mRep.TouchOk), False)
                mRep.Info = Lang("适配器接触不良", "Adapter NoTouch ") & s & "   (" & Now.ToString & ")"    'Display Adapter 
                mRep.Log = "        " & Lang("编程器主机", "Programmer Site") & CStr(mRep.AppId + 1).ToString & " " & mRep.Info
                mRep.Info = "        " & mRep.Info

                mRep.Color = gColor.RedDark
                Report()
                mRep.Oper = "Programming"
                mRep.Md = mRep.Md And mRep.TouchOk
                If mRep.Md = 0 Then Return False
            End If
        Else
            ' Without a touch check every selected socket counts as touched, so CalcAdStatus will
            ' not mark any of them NT.
            mRep.TouchOk = mRep.Md
        End If
        '-----------------ENDork in each adapter


        mRep.TotalTimes = My.Computer.Clock.TickCount
        mRep.Oper = "StartProgram"

        ' isCancel receives each clsDll result with its own error code, so a cancel or failure can
        ' be traced to the step that raised it.
        Dim res As gRes = clsDll.dlOne(libNo)
        If isCancel(res, "ECM001") Then Return False
        ' Power is applied only when at least one socket is still selected.
        If mRep.Md <> 0 Then
            If Not PowerOn(vpp) Then Return False
        End If

        mRep.Oper = "Programming"
        ResAllByMd(gRes.ResRun)

        Report()

        Return True

    End Function

    ''' <summary>
    ''' overByte has five entries (0 to 4) because VB array bounds are inclusive, and DisplayOver
    ''' reads entries 1 to 4 of it.
    ''' </summary>
    Friend Function PowerOn(ByVal vpp As Boolean) As Boolean
        Dim mdOver As Integer
        Dim overByte(4) As Byte

        Dim mdTemp As Integer = mRep.Md
        Dim res As gRes = clsDll.PowerOnOneByOne(mdTemp, vpp, mdOver, overByte)
        If isCancel(res, "ECM002") Then Return False
        If DisplayOver(mdOver, overByte) = False Then Return False

        res = clsDll.ResetHard()
        If isCancel(res, "ECM003") Then Return False
        ' Any result other than 1 that isCancel lets through is treated as a reset failure and
        ' clears every socket.
        If res <> 1 Then
            ReportError("PowerOn Error", Lang("复位硬件错误", "Reset hardware error."))
            mRep.Md = 0
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Clears the bit of each selected socket that reports a fault and returns False only when no
    ''' socket is left. Example for the voltage bytes: over(1)=&amp;H21 sets low-nibble bit 0, so
    ''' socket #1 reports VCC too low, and high-nibble bit 1, so socket #2 reports VCC too high.
    ''' </summary>
    Friend Function DisplayOver(ByVal mdover As Integer, ByVal over() As Byte) As Boolean
        mRep.Info = ""
        Dim i, j As Integer

        For i = 0 To mDev.Md - 1
            j = 2 ^ i
            If (mRep.Md And j) = 0 Then Continue For    'Off
            If (mdover And j) > 0 Then
                ReportError(i, "供电过流", Lang("供电过流(EMA001)!", "Current overload(EMA001)!"))
                ' 255 - j keeps only the low eight bits without bit j, so any bit above 7 in
                ' mRep.Md is cleared as well.
                mRep.Md = mRep.Md And (255 - j)
            End If
        Next

        ' Only the first half of the sockets are checked here; for each of over(1) to over(3) the
        ' high nibble flags too high and the low nibble too low, and j never exceeds 8, so both
        ' tests stay inside one nibble.
        For i = 0 To mDev.Md \ 2 - 1
            j = 2 ^ i
            If (mRep.Md And j) = 0 Then Continue For            'Off
            If ((over(1) >> 4) And j) > 0 Then
                mRep.Md = mRep.Md And (255 - j)                 'Disable device socket
                ReportError(i, "", Lang("VCC电压太高", "VCC too hight"))
            End If
            If (over(1) And j) > 0 Then
                mRep.Md = mRep.Md And (255 - j)                 'Disable device socket
                ReportError(i, "", Lang("VCC电压太低", "VCC too low"))
            End If
            If ((over(2) >> 4) And j) > 0 Then
                mRep.Md = mRep.Md And (255 - j)                 'Disable device socket
                ReportError(i, "", Lang("VCCQ电压太高", "VCCQ too hight"))
            End If
            If (over(2) And j) > 0 Then
                mRep.Md = mRep.Md And (255 - j)                 'Disable device socket
                ReportError(i, "", Lang("VCCQ电压太低", "VCCQ too low"))
            End If
            If ((over(3) >> 4) And j) > 0 Then
                mRep.Md = mRep.Md And (255 - j)                 'Disable device socket
                ReportError(i, "", Lang("VPP电压太高", "VPP too hight"))
            End If
            If (over(3) And j) > 0 Then
                mRep.Md = mRep.Md And (255 - j)                 'Disable device socket
                ReportError(i, "", Lang("VPP电压太低", "VPP too low"))
            End If
        Next

        ' over(4) holds device-wide flags (bit 0 and bits 2 to 7); they are only reported and do
        ' not change mRep.Md.
        If (over(4) And &H1) > 0 Then
            ReportError("", Lang("适配器#9（母片座）供电过流", "Socket #9 MASTER is current overload."))
        End If
        If ((over(4) >> 2) And &H1) > 0 Then
            ReportError("", Lang("VCCE电压太低", "VCCE voltage is too low."))
        End If
        If ((over(4) >> 3) And &H1) > 0 Then
            ReportError("", Lang("VCCE电压太高", "VCCE voltage is too high."))
        End If
        If ((over(4) >> 4) And &H1) > 0 Then
            ReportError("", Lang("VCCQE电压太低", "VCCQE voltage is too low."))
        End If
        If ((over(4) >> 5) And &H1) > 0 Then
            ReportError("", Lang("VCCQE电压太高", "VCCQE voltage is too high."))
        End If
        If ((over(4) >> 6) And &H1) > 0 Then
            ReportError("", Lang("VCCIP电压太低", "VCCIO voltage is too low."))
        End If
        If ((over(4) >> 7) And &H1) > 0 Then
            ReportError("", Lang("VCCIO电压太高", "VCCIO voltage is too high."))
        End If
        If mRep.Md = 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Handles an overload mask with no voltage bytes; bit 8 (&amp;H100) reports master socket #9
    ''' without removing any socket.
    ''' </summary>
    Friend Sub DisplayOver(ByVal mdover As Integer)
        mRep.Info = ""
        Dim i, j As Integer

        For i = 0 To mDev.Md - 1
            j = 2 ^ i
            If (mRep.Md And j) = 0 Then Continue For    'Off
            If (mdover And j) > 0 Then
                mRep.Md = mRep.Md And (255 - j)
                ReportError(i, "供电过流", Lang("供电过流(EMA002)!", "Current overload(EMA002)!"))
            End If
        Next

        If (mdover And &H100) > 0 Then
            ReportError("", Lang("适配器#9（母片座）供电过流", "Socket #9 MASTER is current overload."))
        End If

    End Sub

    ''' <summary>
    ''' Builds the per-socket summary shown after a pass, one tag per started socket. Tags are
    ''' tested in priority order: DS for disabled, NT for no contact, reOK/reNG for sockets run by
    ''' retry, and otherwise OK/NG from mRep.Res. Example: MdStart=3, TouchOk=1, Res(0)=ResOK gives
    ''' "#1=OK, #2=NT".
    ''' </summary>
    Friend Function CalcAdStatus() As String
        Dim s As String = ""
        Dim i, jStart, jStop As Integer
        ' MdStart equal to 256 means only master socket #9 was started, so only index 8 is
        ' examined and mRep.Res(8) must exist.
        If mRep.MdStart = 256 Then
            jStart = 8
            jStop = 8
        Else
            jStart = 0
            jStop = mDev.Md - 1
        End If

        For i = jStart To jStop
            Dim j As Integer = 2 ^ i
            If (mRep.MdStart And j) = 0 Then Continue For        'Skip
            s &= "#" & CStr(i + 1).ToString & "="
            If (mRep.MdNc And j) > 0 Then
                s &= "DS"
            ElseIf (mRep.TouchOk And j) = 0 Then
                s &= "NT"
            ElseIf (mRep.RunByRetry And j) > 0 Then
                If mRep.Res(i) = gRes.ResOK Then
                    s &= "reOK"
                Else
                    s &= "reNG"
                End If
            Else
                If mRep.Res(i) = gRes.ResOK Then
                    s &= "OK"
                Else
                    s &= "NG"
                End If
            End If
            s &= ", "

        Next
        If s.Length > 2 Then
            CalcAdStatus = Mid(s, 1, s.Length - 2)     'skip end char
        Else
            ' With no started socket the result is a single "*" rather than an empty string.
            CalcAdStatus = s & "*"
        End If

    End Function

    'Recalc MassCount to zero if ok
    Private Sub ErrorByMassCount(ByVal maxcount As Integer)
        ' Counts consecutive failed passes per socket and reports every socket at or above
        ' maxcount; sockets not started or disabled keep their count unchanged.
        Dim Start As Boolean
        Dim mno As Integer
        Dim m As Integer
        Dim s As String
        'Recalc current mErrorMassCount if ok

        For m = 0 To mDev.Md - 1
            ' A socket still in mRep.Md passed, so its count restarts from zero; otherwise the
            ' count grows by one.
            mno = 2 ^ m
            If (mRep.MdStart And mno) = 0 Then Continue For         'Skip
            If (mRep.MdNc And mno) > 0 Then Continue For            'Skip
            If (mRep.Md And mno) > 0 Then
                mErrorMassCount(m) = 0
            Else
                mErrorMassCount(m) += 1
            End If
        Next
        '结果检查
        Start = False
        s = ""
        For m = 0 To mDev.Md - 1
            If mErrorMassCount(m) >= maxcount Then
                s &= "#" & CStr(m + 1).ToString & "=" & mErrorMassCount(m).ToString   '如果是芯片座头
                ' A "*" marks counts that are exact multiples of maxcount. Example with
                ' maxcount=3: count 3 gives "#1=3*", count 4 gives "#1=4".
                If mErrorMassCount(m) Mod maxcount = 0 Then
                    Start = True
                    s &= "*"
                End If
                s &= ","
            End If
        Next
        If s <> "" Then
            s = "连续操作失败超过次数(EOT05)！适配器 " & Left(s, s.Length - 1) & "，请检查\禁用\更换适配器或芯片..."
            ReportError("", s)
        End If
    End Sub

    ''' <summary>
    ''' Publishes up to three separate result views, one each for the Cid, Otp and Blank error
    ''' masks, then restores mRep.Res to what it held on entry.
    ''' </summary>
    Private Sub ErrorByCidOptBlank()
        Dim resTemp(7) As gRes
        Dim i As Integer
        For i = 0 To 7
            resTemp(i) = mRep.Res(i)
        Next

        ' Each view marks the bits of its own mask as errors and all other enabled sockets as OK;
        ' disabled sockets keep their previous result.
        If mMdErrorByCid > 0 Then
            For i = 0 To 7
                Dim j As Integer = 2 ^ i
                If (mRep.MdNc And j) > 0 Then Continue For            'OFF
                If (mMdErrorByCid And j) > 0 Then
                    mRep.Res(i) = gRes.ResError
                Else
                    mRep.Res(i) = gRes.ResOK
                End If
            Next
            mRep.Oper = "ErrorByCid"
            Report()
        End If

        If mMdErrorByOtp > 0 Then
            For i = 0 To 7
                Dim j As Integer = 2 ^ i
                If (mRep.MdNc And j) > 0 Then Continue For            'OFF
                If (mMdErrorByOtp And j) > 0 Then
                    mRep.Res(i) = gRes.ResError
                Else
                    mRep.Res(i) = gRes.ResOK
                End If
            Next
            mRep.Oper = "ErrorByOtp"
            Report()
        End If

        If mMdErrorByBlank > 0 Then
            For i = 0 To 7
                Dim j As Integer = 2 ^ i
                If (mRep.MdNc And j) > 0 Then Continue For            'OFF
                If (mMdErrorByBlank And j) > 0 Then
                    mRep.Res(i) = gRes.ResError
                Else
                    mRep.Res(i) = gRes.ResOK
                End If
            Next
            mRep.Oper = "ErrorByBlank"
            Report()
        End If

        ' Restoring the saved results leaves mRep.Res unchanged once the three reports have been
        ' sent.
        For i = 0 To 7
            mRep.Res(i) = resTemp(i)
        Next

    End Sub

    ''' <summary>
    ''' Disables a socket once it fails ngContMax passes in a row and returns False when every
    ''' started socket is disabled. Example with the default 5: the fifth consecutive failure sets
    ''' the socket's MdNc bit and clears it from Md.
    ''' </summary>
    Private Function StopMassByNgCont(Optional ByVal ngContMax As Integer = 5) As Boolean
        Dim mStr As String = ""
        Dim m, j As Integer
        For m = 0 To mDev.Md - 1
            j = 2 ^ m
            If (mRep.MdStart And j) = 0 Then Continue For        'Skip
            If (mRep.MdNc And j) > 0 Then Continue For           'Skip
            If (mRep.Md And j) > 0 Then
                ' Any pass resets the count; disabled sockets are skipped afterwards, so their
                ' count stays where it stopped.
                mMdStopByNgCont(m) = 0
            Else
                mMdStopByNgCont(m) += 1
                If mMdStopByNgCont(m) >= ngContMax Then
                    mRep.MdNc = mRep.MdNc Or j
                    mRep.Md = mRep.Md And (255 - j)
                    mStr = Lang("连续NG抛料超过指定次数: " & ngContMax & " (ENG008)！自动禁用适配器Socket#" & m + 1, "Continuous NG more than the specified number of times """ & ngContMax & """ (ENG008)！Automatically disable adapter Socket#" & m + 1)
                    ReportError(m, Lang("禁用座头", "Error Mass"), mStr)
                End If
            End If
        Next
        ' 2 ^ mDev.Md - 1 covers all sockets (4 sockets give &HF); the masked value is the started
        ' sockets that are not disabled.
        If (mRep.MdStart And CInt(2 ^ mDev.Md - 1) And Not mRep.MdNc) = 0 Then
            ReportError("", Lang("已经禁用所有适配器，将停止量产烧录", "All adapters have been disabled and will stop mass program."))
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Joins the values with "|" and drops the trailing separator; an empty array gives an empty
    ''' Info.
    ''' </summary>
    Private Sub ReportMainSaveLogCid(ByVal cidVal() As String)
        Dim s As String = ""
        For i As Integer = 0 To cidVal.Length - 1
            s &= cidVal(i) + "|"
        Next
        If Right(s, 1) = "|" Then s = Left(s, s.Length - 1)
        mRep.Oper = "SaveLogCid"
        mRep.Info = s
        Report()

    End Sub

    ''' <summary>
    ''' The only test is that the value is not empty.
    ''' </summary>
    Private Function CheckMassCidOk(ByVal cidVal As String) As Boolean
        If cidVal = "" Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Passing ok=False fails every socket; a comm error or user cancel returns False early after
    ''' powering off, and otherwise the summary is published and True is returned.
    ''' </summary>
    Friend Function StopProgram(ByVal ok As Boolean) As Boolean    '控制端整合
        mRep.Oper = "StopProgram"
        If ok = False Then mRep.Md = 0
        If (mRep.CommError) Then '2011-8-4
            mRep.Md = 0
            ResAll(gRes.ResNoTouch)
            mRep.Color = gColor.RedDark
            Report()
            clsDll.PowerOff()
            If mRep.RunByRetry > 0 Then mRep.RunByRetry = 0
            Return False
        End If

        ' Each cancel path also clears RunByRetry so the next pass does not show retry tags.
        If mCancel Then                                 '2011-3-13  用户取消
            mRep.Md = 0
            Dim i As Integer
            For i = 0 To 7
                mRep.Tip(i) = "用户取消"
            Next
            mRep.TipAll = Lang("用户取消", "User Cancel")
            mRep.ProgText = mRep.TipAll
            mRep.Info = Lang("用户取消", "User Cancel") & "   (" & Now.ToString & ")"    'Display Adapter 
            mRep.Log = Lang("编程器主机", "Programmer") & CStr(mRep.AppId + 1).ToString & " " & mRep.Info
            ResAll(gRes.ResNoTouch)
            mRep.Color = gColor.Gray
            Report()
            clsDll.PowerOff()
            If mRep.RunByRetry > 0 Then mRep.RunByRetry = 0
            Return False
        End If

        ' The second LED argument is the started sockets minus the passing ones. Example: four
        ' sockets, MdStart=&HF, Md=&H5 gives &HF-&H5=&HA.
        Dim iMdLedOn As Integer = 2 ^ mDev.Md - 1
        'Handle single Md led state
        clsDll.LedOn(mRep.Md, (mRep.MdStart And (iMdLedOn - mRep.Md)), 2)

        If mOpt.Beep Then
            If mRep.Md = 0 Then
                Beep()
                clsDll.BeepError()
            Else
                clsDll.BeepGood()
            End If
        End If

        Try '2012-4-12
            Dim i, j As Integer
            ' Disabled sockets get ResButtonNo, started sockets that passed get ResOK, and all
            ' others 0.
            For i = 0 To mDev.Md - 1 '2012-2-8
                j = 2 ^ i
                If (mRep.MdNc And j) > 0 Then                   '20130128
                    mRep.Res(i) = gRes.ResButtonNo
                Else
                    If (mRep.Md And mRep.MdStart And j) > 0 Then
                        mRep.Res(i) = gRes.ResOK
                    Else
                        mRep.Res(i) = 0
                    End If
                End If
            Next

            ' TickCount is in milliseconds, so dividing by 1000 gives seconds since the restarted
            ' start tick.
            mRep.Times = (My.Computer.Clock.TickCount - mRep.TotalTimes) / 1000
            mRep.Oper = "StopProgram"
            Report()

            Dim s As String = mOperByUpMain
            If mRep.Md > 0 Then
                s &= Lang("完成", "Complete")
            Else
                s &= Lang("失败", "Failed")
            End If
            mRep.TipAll = s
            mRep.ProgText = mRep.TipAll
            mRep.Times = (My.Computer.Clock.TickCount - mRep.TotalTimes) / 1000
            ' The summary joins the outcome word, CalcAdStatus, the adapter serials gathered by
            ' CheckForTouchSub, and the elapsed time.
            mRep.Info = s & ": " & CalcAdStatus() & mAdSn & Lang(", 总耗时 ", ", Elapsed Time ") & Format(mRep.Times, "#0.00") & "s   (" & Now.ToString & ")"    'Display Adapter 
            If mRep.MassMode Then mRep.Log = Lang("编程器主机", "Programmer") & CStr(mRep.AppId + 1).ToString & " " & mRep.Info
            mRep.Color = gColor.GreenDark
            If mRep.Md <> 0 Then
                mRep.Prog = 100 '100%
            End If
            mRep.Oper = "DisplayInfo"
            Report()
            If mRep.RunByRetry > 0 Then mRep.RunByRetry = 0
            clsDll.PowerOff()
            clsDll.CheckForUnTouch(0)       'nInit
            Return True
        Catch ex As Exception
            mRep.Md = 0
            ReportError(Lang("操作错误", "Oper Error"), mOperByUpMain & " Error[ESP000]：" & vbCrLf & ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies power with vpp set and fails every socket, reporting ETL004, when that does not
    ''' succeed.
    ''' </summary>
    Friend Function CheckTouchLast(ByVal power As Boolean) As Boolean
        If PowerOn(True) = False Then '2012-8-2
            mRep.Md = 0
            ReportError(Lang("检查错误", "Check Error"), Lang("检查器件接触错误(ETL004)", "Check device error(ETL004)"))
            Return False
        End If
        Return True
    End Function


    'Func: 检查外部适配器是否接触
    Friend Function CheckForTouchSub(ByVal smd As Integer) As Boolean
        ' Tries the contact check up to four times with a 100 ms pause after each failure; mRep.Md
        ' is reset to smd on every attempt.
        mRep.Oper = "CheckAd"
        Dim Md As Integer = smd
        Dim res As gRes
        Dim i As Integer
        For i = 0 To 3
            res = clsDll.CheckForTouch(0, smd)
            mRep.Md = smd
            If res = gRes.ResOK Then
                Exit For
            Else
                Threading.Thread.Sleep(100)
            End If
        Next
        ' The loop only ends with i at 4 when no attempt returned ResOK.
        If i > 3 Then  'cfgram or wController Error
            ' In mass mode the failure also sets mErrorByAdapter; outside mass mode only the
            ' message is reported.
            If mRep.MassMode Then
                mRep.Oper = "ErrorByAdapter"
                ReportError(Lang("操作终止", "Oper Stop"), Lang("检测到适配器错误(ECF001), MD=" & Hex(Md) & "/" & Hex(smd) & "/" & res.ToString & ", 将禁用编程器...", "Adapter error detected(ECF001)"))     'ECF001: Check Adapter Error
                mRep.Oper = "Programming"
                mErrorByAdapter = True              '2012-6-6
            Else
                ReportError(Lang("操作终止", "Oper Stop"), Lang("检测到适配器错误(ECF002), MD=" & Hex(Md) & "/" & Hex(smd) & "/" & res.ToString & ", 请重新选择器件型号或者更换有效适配器...", "Adapter error detected(ECF002)"))     'ECF002: Check Adapter Error
            End If
            mRep.Md = 0
            Return False                            '2012-4-28
        Else
            'Add adapter SN
            mAdSn = ""
            ' In mass mode the names and serials of two adapter slots are read and logged; a slot
            ' with an empty name is skipped.
            If mRep.MassMode Then
                Dim cfgName(2) As String
                Dim adSn(2) As String
                Dim pcDate(2) As Date
                Dim dlSn(2) As Integer
                Dim dlTimes(2) As Integer
                clsDll.gad(cfgName, adSn, pcDate, dlSn, dlTimes)
                For i = 0 To 1
                    If cfgName(i) <> "" Then
                        mRep.Info = "Programmer" & mRep.AppId + 1 & " Socket(" & CalcAdNum(i) & "): " & cfgName(i) & ", " & adSn(i) & ", " & pcDate(i).ToShortDateString
                        ' A name that differs from mDev.Adapter is logged as "NOT Match" and its
                        ' serial gets a "-n" suffix.
                        If cfgName(i) <> mDev.Adapter Then       'Check adapter error by SN
                            mRep.Info &= " (NOT Match)"
                            mAdSn &= adSn(i) & "-n/"
                        Else
                            mAdSn &= adSn(i) & "/"
                        End If
                        ReportAlarm(mRep.Info, False)
                    End If
                Next
                ' Example: serial A1 matching and B2 not gives "A1/B2-n/", stored as ",
                ' Ad:A1/B2-n".
                If mAdSn <> "" Then mAdSn = ", Ad:" & Left(mAdSn, mAdSn.Length - 1) & ""
            End If
            'End add
            Return True
        End If
    End Function

    ''' <summary>
    ''' Maps adapter slot 0 or 1 to the socket labels it covers for the current socket count.
    ''' Example: eight sockets and slot 1 give "#3 #4 #7 #8"; a count with no listed case gives an
    ''' empty string.
    ''' </summary>
    Private Function CalcAdNum(ByVal no As Integer) As String
        CalcAdNum = ""
        Select Case no
            Case 0
                Select Case mDev.Md
                    Case 1, 2
                        CalcAdNum = "#1"
                    Case 4
                        CalcAdNum = "#1 #2"
                    Case 8
                        CalcAdNum = "#1 #2 #5 #6"
                End Select
            Case Else
                Select Case mDev.Md
                    Case 2
                        CalcAdNum = "#2"
                    Case 4
                        CalcAdNum = "#3 #4"
                    Case 8
                        CalcAdNum = "#3 #4 #7 #8"
                End Select
        End Select
    End Function

End Class
