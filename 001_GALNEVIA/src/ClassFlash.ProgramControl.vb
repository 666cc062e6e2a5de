' Runs one programming pass of a multi-socket flash programmer: CalcPar loads per-area partition
' tables into a gPartStructure, StartProgram checks adapter contact, loads the library and powers
' up, and StopProgram turns the remaining sockets into per-socket results, LEDs, beeps and log
' text. Every step reads and narrows the shared bitmask mRep.Md, where bit i stands for socket
' #(i+1). Helpers such as DisplayOver, CheckForTouchSub and StopMassByNgCont clear the bits of
' failing sockets and report through ReportError and Report. StopProgram measures elapsed time
' from mRep.TotalTimes, which StartProgram sets, and CalcAdNo and CalcAdStatus format socket masks
' into message text.
Imports UP2013Module.ModuleDLL
Imports UP2013DLL

Partial Friend Class ClassFlash

    Friend Function CalcPar(ByRef mPar As gPartStructure, SelectArea() As Boolean) As Boolean
        ' Holds the largest partition index sized so far, so the arrays only grow through ReDim
        ' Preserve. It starts at 0 to match the initial bounds of (4, 0).
        Dim maxCount As Integer
        Try
            ' Resets every array to five areas (0 to 4) with one entry each, dropping values left
            ' from an earlier call.
            ReDim mPar.ParAddrFile(4, 0)
            ReDim mPar.ParAddrCard(4, 0)
            ReDim mPar.ParAddrChip(4, 0)
            ReDim mPar.ParSize(4, 0)
            ReDim mPar.ParCheckSum(4, 0)
            ReDim mPar.DataSize(4)
            ReDim mPar.AreaCheckSum(4)
            ReDim mParCountArea(4)
            ' Has one entry per block of NAND area 0, but is indexed below by partition number
            ' without the area. An area parsed later therefore writes over the indices used by
            ' earlier areas.
            ReDim mParData00FF01(CInt(mDev.SizeNandBlockSum(0) - 1))
            ' The loop bound comes from mDev.SizeNand, while the arrays are sized for five areas.
            ' An index past either bound, or past SelectArea, raises an exception that the Catch
            ' turns into False.
            For area As Integer = 0 To UBound(mDev.SizeNand, 1)
                If Not SelectArea(area) Then Continue For
                Dim fileName As String = mOpt.BufferPath & "\Buffer" & area.ToString() & ".par"
                If Not IO.File.Exists(fileName) Then Continue For
                Dim lines() As String = IO.File.ReadAllLines(fileName)
                If lines.Length = 0 Then
                    ReportError("分区表错误", "分区表格式错误" & CStr(area) & "!")
                    Return False
                End If
                Dim items() As String = Split(lines(0), ",")
                ' Counts partitions, excluding the header. Example: a header plus 3 lines gives
                ' maxIndex 3, so partitions 0 to 2 are filled and index 3 stays spare.
                Dim maxIndex As Integer = lines.Length - 1
                Dim sum, checkSum As Long
                If maxIndex > maxCount Then
                    ReDim Preserve mPar.ParAddrFile(4, maxIndex)
                    ReDim Preserve mPar.ParAddrCard(4, maxIndex)
                    ReDim Preserve mPar.ParAddrChip(4, maxIndex)
                    ReDim Preserve mPar.ParSize(4, maxIndex)
                    ReDim Preserve mPar.ParCheckSum(4, maxIndex)
                    maxCount = maxIndex
                End If
                ' A file with only a header counts as one empty partition, so mParCountArea is 1
                ' and all values are zero.
                If maxIndex = 0 Then
                    mPar.ParAddrFile(area, 0) = 0
                    mPar.ParAddrCard(area, 0) = 0
                    mPar.ParAddrChip(area, 0) = 0
                    mPar.ParSize(area, 0) = 0
                    mPar.DataSize(area) = 0
                    mPar.ParCheckSum(area, 0) = 0
                    mParData00FF01(0) = 0
                    mParCountArea(area) = 1
                Else
                    mPar.DataSize(area) = 0
                    mParCountArea(area) = maxIndex
                    For i As Integer = 0 To maxIndex - 1
                        items = Split(lines(i + 1), ",")
                        ' Lines without exactly five fields are skipped without an error. Their
                        ' slots keep earlier values but still count in mParCountArea.
                        If items.Length = 5 Then
                            ' Fields are hex without a prefix, so "&h" is prepended for CLng. Text
                            ' that is not hex throws, and the Catch below handles it.
                            mPar.ParAddrFile(area, i) = CLng("&h" & items(0))
                            mPar.ParAddrCard(area, i) = CLng("&h" & items(1))
                            mPar.ParAddrChip(area, i) = CLng("&h" & items(2))
                            mPar.ParSize(area, i) = CLng("&h" & items(3))
                            mPar.DataSize(area) += mPar.ParSize(area, i)
                            mPar.ParCheckSum(area, i) = CLng("&h" & items(4))
                            ' Sorts each partition by checksum into three classes. A checksum of 0
                            ' maps to 0. A checksum equal to size*255, which is what a partition
                            ' of all FFh bytes sums to, maps to 255. Anything else maps to 1.
                            ' Example: size &h200 = 512 with checksum 130560 gives 255.
                            If mPar.ParCheckSum(area, i) = 0 Then
                                mParData00FF01(i) = 0
                            ElseIf mPar.ParCheckSum(area, i) = mPar.ParSize(area, i) * 255 Then
                                mParData00FF01(i) = 255
                            Else
                                mParData00FF01(i) = 1
                            End If
                        End If
                    Next
                    If mPar.DataSize(area) = 0 Then
                        ReportError("分区表错误", "解析分区表" & area.ToString() & "错误[ECP3]! max=" & maxIndex.ToString())
                        Return False
                    End If
                    ' The header must hold exactly five fields, and its fifth field must equal the
                    ' sum of the partition checksums. Example: partition checksums 10 and 20
                    ' require a header value of 1E. A non-empty third field sets the single
                    ' mPar.ParType, so the last selected area that has a type wins.
                    items = Split(lines(0), ",")
                    If items.Length = 5 Then
                        checkSum = CLng("&H" & items(4))
                        sum = 0
                        For j As Integer = 0 To maxIndex - 1
                            sum += mPar.ParCheckSum(area, j)
                        Next
                        If sum <> checkSum Then
                            ReportError("分区表错误", "解析分区表" & CStr(area) & "错误[ECP01]! Area=" & area.ToString())
                            Return False
                        End If
                        mPar.AreaCheckSum(area) = checkSum
                        If items(2) <> "" Then mPar.ParType = items(2)
                    Else
                        ReportError("分区表错误", "解析分区表" & CStr(area) & "错误[ECP02]!")
                        Return False
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            ' Any parse or I/O exception cancels the run and drops every socket.
            mCancel = True
            mRep.Md = 0
            ReportError("", "分区表错误(ex): " & ex.ToString())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the 1-based numbers of sockets whose bit is set in both smd and mRep.MdStart, checking
    ''' bits 0 to 7 only. Example: MdStart &amp;hFF and smd 5 give " (#1, #3)", or " #1, #3" when
    ''' NoneKuohao is set. When no socket matches, the result is " #NULL".
    ''' </summary>
    Friend Function CalcAdNo(smd As Integer, Optional NoneKuohao As Boolean = False) As String
        Dim result As String = " ("
        Dim bit As Integer
        For i As Integer = 0 To 7
            bit = CInt(2 ^ i)
            If (mRep.MdStart And bit) <> 0 Then
                If (smd And bit) <> 0 Then
                    result = result & "#" & (i + 1).ToString() & ", "
                End If
            End If
        Next
        ' The result starts as " (" (length 2), so a longer string means at least one socket was
        ' appended.
        If result.Length > 2 Then
            If NoneKuohao Then
                ' Mid from position 3 with length minus 4 removes both the leading " (" and the
                ' trailing ", ". Example: " (#1, #3, " becomes "#1, #3".
                result = " " & Mid(result, 3, result.Length - 4)
            Else
                ' Drops the trailing ", " and closes the bracket.
                result = Mid(result, 1, result.Length - 2) & ")"
            End If
        Else
            result = " #NULL"
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the index of the first mParData00FF01 entry that is not 255, meaning the first
    ''' partition not classified as all FFh. It returns -1 when every entry is 255. The outer loop
    ''' runs exactly once.
    ''' </summary>
    Private Function GetParDataBlock0() As Integer
        Dim result As Integer = -1
        For pass As Integer = 0 To 0
            Dim upper As Integer = UBound(mParData00FF01, 1)
            For i As Integer = 0 To upper
                If mParData00FF01(i) <> 255 Then
                    result = i
                    Exit For
                End If
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Prepares a run in a fixed order: it stamps the start tick, marks sockets as Start, clears
    ''' the cancel and communication flags, and turns the LEDs off. It then checks contact,
    ''' optionally runs the detailed touch check, loads library libNo through clsDll.dlOne, and
    ''' powers on. If no socket remains after dlOne, power-up is skipped and True is still returned.
    ''' </summary>
    Friend Function StartProgram(Optional libNo As Integer = 0, Optional checkTouchMaster As Boolean = False) As Boolean
        mRep.TotalTimes = My.Computer.Clock.TickCount
        mRep.Oper = "StartProgram"
        ResAllByMd(gRes.Start)
        Report()
        mOk = False
        mCancel = False
        mRep.CommError = False
        clsDll.Cancel = False
        InitReport()
        clsDll.LedOff(1)
        mRep.Oper = "CheckAd"
        ' CheckForTouchSub rewrites mRep.Md with the sockets the hardware reports, and clears it
        ' on failure.
        If Not CheckForTouchSub(mRep.Md) Then
            mRep.Md = 0
            ResAll(gRes.NoTouch)
            Report()
            Return False
        Else
            Dim res As gRes
            If mOpt.CheckTouch Or mRep.MassMode Then
                If Not CheckTouch(mRep.TouchOk, checkTouchMaster) Then
                    mRep.Md = 0
                    Return False
                End If
                ' Subtracting TouchOk from 511 (nine bits set) gives the selected sockets that
                ' failed contact. Example: Md &b0111 with TouchOk &b0101 gives &b0010, reported as
                ' " (#2)", and Md narrows to &b0101. The run continues with the remaining sockets
                ' unless none are left.
                If (mRep.Md And mRep.TouchOk) <> mRep.Md Then
                    Dim adNo As String = CalcAdNo(mRep.Md And (511 - mRep.TouchOk), False)
                    mRep.Info = Lang("适配器接触不良", "Adapter NoTouch ") & adNo & "   (" & Now.ToString() & ")"
                    mRep.Log = "        " & Lang("编程器主机", "Programmer Site") & (mRep.AppId + 1).ToString() & " " & mRep.Info
                    mRep.Info = "        " & mRep.Info
                    mRep.Color = gColor.Red
                    Report()
                    mRep.Oper = "Programming"
                    mRep.Md = mRep.Md And mRep.TouchOk
                    If mRep.Md = 0 Then Return False
                End If
            Else
                ' When the touch check is not run, every current socket counts as touching.
                ' CalcAdStatus then reports none of them as NT.
                mRep.TouchOk = mRep.Md
            End If
            ' Restarts the timer after the contact checks, so the elapsed time in StopProgram does
            ' not include them.
            mRep.TotalTimes = My.Computer.Clock.TickCount
            mRep.Oper = "StartProgram"
            res = clsDll.dlOne(libNo)
            ' When isCancel reports cancellation for dlOne's result, the run stops before any
            ' power is applied.
            If isCancel(res, "ECM001") Then
                Return False
            Else
                If mRep.Md <> 0 Then
                    If Not PowerOn(False) Then Return False
                End If
                mRep.Oper = "Programming"
                ResAllByMd(gRes.Programming)
                Report()
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Powers the sockets in mRep.Md one by one and receives an overcurrent mask plus voltage
    ''' status bytes. DisplayOver then drops the failing sockets, and the hardware is reset. Any
    ''' reset result other than OK, once cancellation is ruled out, clears every socket.
    ''' </summary>
    Friend Function PowerOn(Optional vpp As Boolean = False) As Boolean
        Dim mdOver As Integer
        ' Holds indices 0 to 4. DisplayOver reads bytes 1 to 4.
        Dim over(4) As Byte
        Dim smd As Integer = mRep.Md
        Dim res As gRes = clsDll.PowerOnOneByOne(smd, vpp, mdOver, over)
        If isCancel(res, "ECM002") Then
            Return False
        ElseIf Not DisplayOver(mdOver, over) Then
            Return False
        Else
            res = clsDll.ResetHard()
            If isCancel(res, "ECM003") Then
                Return False
            ElseIf res <> gRes.OK Then
                ReportError("PowerOn Error", Lang("复位硬件错误", "Reset hardware error."))
                mRep.Md = 0
                Return False
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' First clears the socket bits flagged in mdover. Then, for each socket index i below
    ''' mDev.Md\2, it checks the voltage bytes: bytes 1, 2 and 3 cover VCC, VCCQ and VPP, with the
    ''' high nibble meaning too high and the low nibble too low. Byte 4 flags are only reported and
    ''' never remove a socket. The function returns False once no socket is left.
    ''' </summary>
    Friend Function DisplayOver(mdover As Integer, over() As Byte) As Boolean
        mRep.Info = ""
        Dim i, bit As Integer
        For i = 0 To mDev.Md - 1
            bit = CInt(2 ^ i)
            If (mRep.Md And bit) = 0 Then Continue For
            If (mdover And bit) > 0 Then
                ReportError(i, "供电过流", Lang("供电过流(EMA001)!", "Current overload(EMA001)!"))
                ' 255 - bit keeps only the other low eight bits, so bit 8 (value 256) is cleared
                ' too if it was set.
                mRep.Md = mRep.Md And (255 - bit)
            End If
        Next
        For i = 0 To mDev.Md \ 2 - 1
            bit = CInt(2 ^ i)
            If (mRep.Md And bit) = 0 Then Continue For
            ' Example: over(1) = &h21 means the high nibble 2 flags index 1 as VCC too high, and
            ' the low nibble 1 flags index 0 as VCC too low.
            If ((over(1) >> 4) And bit) > 0 Then
                mRep.Md = mRep.Md And (255 - bit)
                ReportError(i, "", Lang("VCC电压太高", "VCC too hight"))
            End If
            If (over(1) And bit) > 0 Then
                mRep.Md = mRep.Md And (255 - bit)
                ReportError(i, "", Lang("VCC电压太低", "VCC too low"))
            End If
            If ((over(2) >> 4) And bit) > 0 Then
                mRep.Md = mRep.Md And (255 - bit)
                ReportError(i, "", Lang("VCCQ电压太高", "VCCQ too hight"))
            End If
            If (over(2) And bit) > 0 Then
                mRep.Md = mRep.Md And (255 - bit)
                ReportError(i, "", Lang("VCCQ电压太低", "VCCQ too low"))
            End If
            If ((over(3) >> 4) And bit) > 0 Then
                mRep.Md = mRep.Md And (255 - bit)
                ReportError(i, "", Lang("VPP电压太高", "VPP too hight"))
            End If
            If (over(3) And bit) > 0 Then
                mRep.Md = mRep.Md And (255 - bit)
                ReportError(i, "", Lang("VPP电压太低", "VPP too low"))
            End If
        Next
        If (over(4) And 1) > 0 Then ReportError("", Lang("适配器#9（母片座）供电过流", "Socket #9 MASTER is current overload."))
        If (over(4) And 4) > 0 Then ReportError("", Lang("VCCE电压太低", "VCCE voltage is too low."))
        If (over(4) And 8) > 0 Then ReportError("", Lang("VCCE电压太高", "VCCE voltage is too high."))
        If (over(4) And 16) > 0 Then ReportError("", Lang("VCCQE电压太低", "VCCQE voltage is too low."))
        If (over(4) And 32) > 0 Then ReportError("", Lang("VCCQE电压太高", "VCCQE voltage is too high."))
        If (over(4) And 64) > 0 Then ReportError("", Lang("VCCIO电压太低", "VCCIO voltage is too low."))
        If (over(4) And 128) > 0 Then ReportError("", Lang("VCCIO电压太高", "VCCIO voltage is too high."))
        If mRep.Md = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Overload used when only an overcurrent mask is available. It clears the flagged sockets with
    ''' code EMA002. Bit 8 of mdover reports socket #9 without changing mRep.Md.
    ''' </summary>
    Friend Sub DisplayOver(mdover As Integer)
        mRep.Info = ""
        Dim i, bit As Integer
        For i = 0 To mDev.Md - 1
            bit = CInt(2 ^ i)
            If (mRep.Md And bit) = 0 Then Continue For
            If (mdover And bit) > 0 Then
                mRep.Md = mRep.Md And (255 - bit)
                ReportError(i, "供电过流", Lang("供电过流(EMA002)!", "Current overload(EMA002)!"))
            End If
        Next
        If (mdover And 256) > 0 Then ReportError("", Lang("适配器#9（母片座）供电过流", "Socket #9 MASTER is current overload."))
    End Sub

    ''' <summary>
    ''' Builds text such as " (#1=OK, #2=NT, #3=DS)" for each started socket. DS means disabled
    ''' through MdNc, and NT means missing from TouchOk. Otherwise it shows OK or NG from mRep.Res,
    ''' with a "re" prefix when the socket ran by retry. An MdStart of exactly 256 means socket #9
    ''' alone.
    ''' </summary>
    Friend Function CalcAdStatus() As String
        Dim i, bit, first, last As Integer
        Dim result As String = " ("
        If mRep.MdStart = 256 Then
            first = 8
            last = 8
        Else
            first = 0
            last = mDev.Md - 1
        End If
        For i = first To last
            bit = CInt(2 ^ i)
            If (mRep.MdStart And bit) = 0 Then Continue For
            result = result & "#" & (i + 1).ToString() & "="
            If (mRep.MdNc And bit) > 0 Then
                result &= "DS"
            ElseIf (mRep.TouchOk And bit) = 0 Then
                result &= "NT"
            Else
                If (mRep.RunByRetry And bit) > 0 Then
                    If mRep.Res(i) = gRes.OK Then
                        result &= "reOK"
                    Else
                        result &= "reNG"
                    End If
                Else
                    If mRep.Res(i) = gRes.OK Then
                        result &= "OK"
                    Else
                        result &= "NG"
                    End If
                End If
            End If
            result &= ", "
        Next
        ' With no started socket, nothing is appended and the result becomes " (*".
        If result.Length > 2 Then
            result = Mid(result, 1, result.Length - 2) & ")"
        Else
            result &= "*"
        End If
        Return result
    End Function

    ''' <summary>
    ''' For each nonzero CID, OTP and blank error mask, marks every enabled socket NG if its bit is
    ''' set and OK otherwise, then reports under a matching Oper name. The saved results are
    ''' restored at the end so these interim reports do not replace the real outcome.
    ''' </summary>
    Private Sub ErrorByCidOptBlank()
        Dim saved(7) As gRes
        Dim i As Integer
        For i = 0 To 7
            saved(i) = mRep.Res(i)
        Next
        Dim bit As Integer
        If mMdErrorByCid > 0 Then
            For i = 0 To 7
                bit = CInt(2 ^ i)
                If (mRep.MdNc And bit) = 0 Then
                    If (mMdErrorByCid And bit) > 0 Then
                        mRep.Res(i) = gRes.NG
                    Else
                        mRep.Res(i) = gRes.OK
                    End If
                End If
            Next
            mRep.Oper = "ErrorByCid"
            Report()
        End If
        If mMdErrorByOtp > 0 Then
            For i = 0 To 7
                bit = CInt(2 ^ i)
                If (mRep.MdNc And bit) = 0 Then
                    If (mMdErrorByOtp And bit) > 0 Then
                        mRep.Res(i) = gRes.NG
                    Else
                        mRep.Res(i) = gRes.OK
                    End If
                End If
            Next
            mRep.Oper = "ErrorByOtp"
            Report()
        End If
        If mMdErrorByBlank > 0 Then
            For i = 0 To 7
                bit = CInt(2 ^ i)
                If (mRep.MdNc And bit) = 0 Then
                    If (mMdErrorByBlank And bit) > 0 Then
                        mRep.Res(i) = gRes.NG
                    Else
                        mRep.Res(i) = gRes.OK
                    End If
                End If
            Next
            mRep.Oper = "ErrorByBlank"
            Report()
        End If
        For i = 0 To 7
            mRep.Res(i) = saved(i)
        Next
    End Sub

    ''' <summary>
    ''' Counts consecutive runs in which each started, enabled socket dropped out of mRep.Md. A
    ''' socket that passes resets its count. Example: with the default of 5, a socket that fails
    ''' five runs in a row is added to MdNc and removed from Md on the fifth. The final mask 2 ^
    ''' mDev.Md - 1 evaluates as (2^Md)-1 because ^ binds tighter than minus.
    ''' </summary>
    Private Function StopMassByNgCont(Optional ngContMax As Integer = 5) As Boolean
        Dim message As String = ""
        Dim i, bit As Integer
        For i = 0 To mDev.Md - 1
            bit = CInt(2 ^ i)
            If (mRep.MdStart And bit) = 0 Then Continue For
            If (mRep.MdNc And bit) > 0 Then Continue For
            If (mRep.Md And bit) > 0 Then
                mMdStopByNgCont(i) = 0
            Else
                mMdStopByNgCont(i) += 1
                If mMdStopByNgCont(i) >= ngContMax Then
                    mRep.MdNc = mRep.MdNc Or bit
                    mRep.Md = mRep.Md And (255 - bit)
                    message = Lang("连续NG抛料超过指定次数: " & CStr(ngContMax) & " (ENG008)！自动禁用适配器Socket#" & CStr(i + 1), "Continuous NG more than the specified number of times """ & CStr(ngContMax) & """ (ENG008)！Automatically disable adapter Socket#" & CStr(i + 1))
                    ReportError(i, Lang("禁用座头", "Error Mass"), message)
                End If
            End If
        Next
        ' Returns False once every started socket is disabled.
        If (mRep.MdStart And CInt(2 ^ mDev.Md - 1) And Not mRep.MdNc) = 0 Then
            ReportError("", Lang("已经禁用所有适配器，将停止量产烧录", "All adapters have been disabled and will stop mass program."))
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Joins the per-socket CID strings with "|" and trims the final separator. Example: {"A", "X"}
    ''' gives "A|X". The result goes to Report under Oper "SaveLogCid".
    ''' </summary>
    Private Sub ReportMainSaveLogCid(cidVal() As String)
        Dim text As String = ""
        For i As Integer = 0 To cidVal.Length - 1
            text = text & cidVal(i) & "|"
        Next
        If Right(text, 1) = "|" Then text = Left(text, text.Length - 1)
        mRep.Oper = "SaveLogCid"
        mRep.Info = text
        Report()
    End Sub

    Private Function CheckMassCidOk(cidVal As String) As Boolean
        If cidVal = "" Then Return False Else Return True
    End Function

    ''' <summary>
    ''' Ends a run along one of three paths: a communication error (all Cancel, red), a user cancel
    ''' (orange, Cancel tips), or normal completion. Each path powers off and resets RunByRetry.
    ''' Passing ok = False clears Md first, so every started socket ends NG. The function returns
    ''' True only on the normal path without an exception.
    ''' </summary>
    Friend Function StopProgram(ok As Boolean) As Boolean
        mRep.Oper = "StopProgram"
        If Not ok Then mRep.Md = 0
        Dim result As Boolean
        If mRep.CommError Then
            mRep.Md = 0
            ResAll(gRes.Cancel)
            mRep.Color = gColor.Red
            Report()
            clsDll.PowerOff()
            If mRep.RunByRetry > 0 Then mRep.RunByRetry = 0
            result = False
        Else
            Dim allMask As Integer
            If mCancel Then
                mRep.Md = 0
                For i As Integer = 0 To 7
                    mRep.Tip(i) = "用户取消"
                Next
                mRep.TipAll = Lang("用户取消", "User Cancel")
                mRep.ProgText = mRep.TipAll
                mRep.Info = Lang("用户取消", "User Cancel") & "   (" & Now.ToString() & ")"
                mRep.Log = Lang("编程器主机", "Programmer") & (mRep.AppId + 1).ToString() & " " & mRep.Info
                ResAll(gRes.Cancel)
                mRep.Color = gColor.Orange
                Report()
                clsDll.PowerOff()
                If mRep.RunByRetry > 0 Then mRep.RunByRetry = 0
                result = False
            Else
                ' Builds a mask of all sockets, for example 255 when mDev.Md is 8. LedOn receives
                ' the passing sockets and the started sockets that failed. Example: Md &b0101 and
                ' MdStart &b0111 give a failing mask of &b0010.
                allMask = CInt(2 ^ mDev.Md) - 1
                clsDll.LedOn(mRep.Md, mRep.MdStart And (allMask - mRep.Md), 2)
                If mOpt.Beep Then
                    If mRep.Md = 0 Then
                        Beep()
                        clsDll.BeepError()
                    Else
                        clsDll.BeepGood()
                    End If
                End If
                Try
                    Dim cidVal(mDev.Md - 1) As String
                    Dim i, bit As Integer
                    Dim text As String
                    ' Moves each enabled socket's mCid into mCidOld and clears it; disabled
                    ' sockets clear both. Only started sockets still in Md contribute their CID,
                    ' and the others show "X". The list is reported only when a socket passed
                    ' during a mass or auto program run.
                    If mAppIni.CheckId And mAppIni.StopByCid Then
                        For i = 0 To mDev.Md - 1
                            bit = CInt(2 ^ i)
                            cidVal(i) = "X"
                            mCidOld(i) = ""
                            If (mRep.MdNc And bit) > 0 Then
                                mCid(i) = ""
                            Else
                                mCidOld(i) = mCid(i)
                                If (mRep.Md And mRep.MdStart And bit) > 0 Then cidVal(i) = mCid(i)
                                mCid(i) = ""
                            End If
                        Next
                        If mRep.Md > 0 And (mRep.OperByUpMain = "MassProgram" Or mRep.OperByUpMain = "AutoProgram") Then ReportMainSaveLogCid(cidVal)
                    End If
                    ' Derives results from the masks alone: Disabled for MdNc, OK for sockets in
                    ' both Md and MdStart, and NG otherwise.
                    For i = 0 To mDev.Md - 1
                        bit = CInt(2 ^ i)
                        If (mRep.MdNc And bit) > 0 Then
                            mRep.Res(i) = gRes.Disabled
                        Else
                            If (mRep.Md And mRep.MdStart And bit) > 0 Then
                                mRep.Res(i) = gRes.OK
                            Else
                                mRep.Res(i) = gRes.NG
                            End If
                        End If
                    Next
                    ' Converts the tick difference in milliseconds to seconds. Example: 12340 ms
                    ' gives 12.34, shown later as "12.34s".
                    mRep.Times = CSng((My.Computer.Clock.TickCount - mRep.TotalTimes) / 1000)
                    mRep.Oper = "StopProgram"
                    Report()
                    text = mOperByUpMain
                    If mRep.Md > 0 Then
                        text &= Lang("完成", "Complete")
                    Else
                        text &= Lang("失败", "Failed")
                    End If
                    mRep.TipAll = text
                    mRep.ProgText = mRep.TipAll
                    ' Recomputed after the first Report, so the displayed time also covers that
                    ' report.
                    mRep.Times = CSng((My.Computer.Clock.TickCount - mRep.TotalTimes) / 1000)
                    mRep.Info = text & CalcAdStatus() & Lang(", 总耗时 ", ", Elapsed Time ") & Format(mRep.Times, "#0.00") & "s   (" & Now.ToString() & ")"
                    If mRep.MassMode Then mRep.Log = Lang("编程器主机", "Programmer") & (mRep.AppId + 1).ToString() & " " & mRep.Info
                    mRep.Color = gColor.Blue
                    If mRep.Md <> 0 Then mRep.Prog = 100
                    mRep.Oper = "DisplayInfo"
                    Report()
                    If mRep.RunByRetry > 0 Then mRep.RunByRetry = 0
                    clsDll.PowerOff()
                    clsDll.CheckForUnTouch(0)
                    result = True
                Catch ex As Exception
                    mRep.Md = 0
                    ReportError(Lang("操作错误", "Oper Error"), mOperByUpMain & " Error[ESP000]：" & vbCrLf & ex.ToString())
                    result = False
                End Try
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Powers on again without VPP. A failure clears all sockets and reports ETL004.
    ''' </summary>
    Friend Function CheckTouchLast(power As Boolean) As Boolean
        If Not PowerOn(False) Then
            mRep.Md = 0
            ReportError(Lang("检查错误", "Check Error"), Lang("检查器件接触错误(ETL004)", "Check device error(ETL004)"))
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Polls clsDll.CheckForTouch up to four times, 100 ms apart, and copies smd into mRep.Md after
    ''' each attempt. In mass mode a persistent failure sets mErrorByAdapter; otherwise the user is
    ''' asked to change the device or adapter. Both failure paths clear mRep.Md.
    ''' </summary>
    Friend Function CheckForTouchSub(smd As Integer) As Boolean
        mRep.Oper = "CheckAd"
        Dim res As gRes
        Dim startMd As Integer = smd
        Dim retry As Integer
        For retry = 0 To 3
            res = clsDll.CheckForTouch(0, smd)
            mRep.Md = smd
            If res <> gRes.OK Then
                Threading.Thread.Sleep(100)
            Else
                Exit For
            End If
        Next
        ' Exit For leaves retry at the index of the successful attempt. Only four failures let the
        ' loop finish with retry at 4.
        If retry > 3 Then
            If mRep.MassMode Then
                mRep.Oper = "ErrorByAdapter"
                ReportError(Lang("操作终止", "Oper Stop"), Lang("检测到适配器错误(ECF001), MD=" & Hex(startMd) & "/" & Hex(smd) & "/" & res.ToString() & ", 将禁用编程器...", "Adapter error detected(ECF001)"))
                mRep.Oper = "Programming"
                mErrorByAdapter = True
            Else
                ReportError(Lang("操作终止", "Oper Stop"), Lang("检测到适配器错误(ECF002), MD=" & Hex(startMd) & "/" & Hex(smd) & "/" & res.ToString() & ", 请重新选择器件型号或者更换有效适配器...", "Adapter error detected(ECF002)"))
            End If
            mRep.Md = 0
            Return False
        Else
            Return True
        End If
    End Function

End Class
