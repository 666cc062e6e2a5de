' Runs the programming, verification and ID-check flows for NAND devices on several adapter sites,
' each one a bit of the mask mRep.Md. Each entry point chains Boolean steps so that a step runs
' only while mRes is still True, and every flow ends in StopProgram(mRes). CheckIdNand and the
' bad-block scans clear the bit of any site that fails, so later steps and power calls only reach
' the sites still selected. The scans record bad blocks in the shared table mBBT, indexed by site
' times block count plus block.
Option Compare Text
Option Explicit On

Partial Friend Class ClassFlash
#Region "ClassFlash!!! 定义变量,初始化操作,其它杂项"
#End Region

#Region "ClassFlash!!! 烧录函数"
    ''' <summary>
    ''' mBBT holds one entry per block for each of 8 site slots. For example, 1024 blocks gives 8192
    ''' entries, and block 0x10 on site 3 is entry 3*1024+16=3088. Only this flow resizes the table.
    ''' </summary>
    Friend Sub ProgramFlash()
        'Begin
        ReDim mBBT(mDev.SizeNandBlockSum(0) * 8 - 1)
        Dim mRes As Boolean = OnceStart()
        If mRes Then mRes = StartProgram(0, True)
        If mRes Then mRes = LoadPartTable()
        If mRes Then mRes = CalcPar(mPar, mOpt.SelectArea)
        Dim mBusyAtInit As Integer
        If mRes Then
            If mRes And mAppIni.CheckIdOnce Then
                mRes = CheckIdNand(mAppIni.StopByIdOnce)
                ' Powers on again using the mask CheckIdNand may have just reduced, so only sites
                ' that passed the ID check are driven. The returned status does not change mRes.
                If mRes And mRep.Md <> 0 Then Dim mBufTmp(4) As Byte, mRT As UP2013Module.ModuleDLL.gRes = clsDll.PowerOn(mRep.Md, True, mBusyAtInit, mBufTmp)
            End If
            If mRes And mAppIni.CheckBadBlockOnce Then
                ' The scan on the next line runs whatever these two calls return, and only its own
                ' result becomes mRes.
                mRes = SpiSet1P() : mRes = SpiNandUnlock(mRep.Md, False)
                ' The ByOne setting selects a scan that queries one site per DLL call. Otherwise
                ' one call per batch covers all selected sites.
                If mAppIni.CheckBadBlockOnceByOne Then mRes = CheckNandBadBlock() Else mRes = CheckNandBadBlockMd()
            End If
            ' Unlocks again with the configured ECC setting, because the scan path above unlocked
            ' with ECC off.
            If mRes Then mRes = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
            If mRes Then mRes = WriteNand_MHF(mAppIni.ProgramVerifyOnce, mAppIni.AccessUserBlocks)
            ' The separate verify pass unlocks once more before reading back.
            If mRes And mAppIni.VerifyOnce Then
                If mRes Then mRes = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
                If mRes Then mRes = VerifyNand(mAppIni.AccessUserBlocks)
            End If
        End If
        'End
        StopProgram(mRes)
    End Sub
#End Region

#Region "ClassFlash!!! 校验函数"
    ''' <summary>
    ''' Same sequence as ProgramFlash without the write step. mBBT is not resized here, so the scans
    ''' fill whatever table is already allocated.
    ''' </summary>
    Friend Sub VerifyFlash()
        'Begin
        Dim mRes As Boolean = OnceStart()
        If mRes Then mRes = StartProgram(0, False)
        If mRes Then mRes = LoadPartTable()
        If mRes Then mRes = CalcPar(mPar, mOpt.SelectArea)
        Dim mBusyAtInit As Integer
        If mRes And mAppIni.CheckIdOnce Then
            mRes = CheckIdNand(mAppIni.StopByIdOnce)
            If mRes And mRep.Md <> 0 Then Dim mBufTmp(4) As Byte, mRT As UP2013Module.ModuleDLL.gRes = clsDll.PowerOn(mRep.Md, False, mBusyAtInit, mBufTmp)
        End If
        If mRes And mAppIni.CheckBadBlockOnce Then
            mRes = SpiSet1P() : mRes = SpiNandUnlock(mRep.Md, False)
            If mAppIni.CheckBadBlockOnceByOne Then mRes = CheckNandBadBlock() Else mRes = CheckNandBadBlockMd()
        End If
        If mRes Then mRes = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
        If mRes Then mRes = VerifyNand(mAppIni.AccessUserBlocks)
        'End
        StopProgram(mRes)
    End Sub
#End Region

#Region "ClassFlash!!! 检查Id函数"
    ''' <summary>
    ''' Checks the ID and can also scan for bad blocks, always one site at a time and without an
    ''' unlock call. After StopProgram, a successful run is reported again with Oper set to
    ''' "GetOptFromApp".
    ''' </summary>
    Friend Sub CheckId()
        'Begin
        Dim mRes As Boolean = OnceStart()
        If mRes Then mRes = StartProgram(0, False)
        If mRes Then mRes = CheckIdNand(mAppIni.StopByIdOnce)
        If mRes And mAppIni.CheckBadBlockOnce Then
            mRes = SpiSet1P()
            mRes = CheckNandBadBlock()
        End If
        'End
        StopProgram(mRes)
        If mRes Then mRep.Oper = "GetOptFromApp" : Report()
    End Sub
#End Region

#Region "ClassFlash!!! 标记坏块"
    ''' <summary>
    ''' Writes a marker block image to fixed block lists on single sites, reads each block back, and
    ''' raises alarms for failed writes, reads or checks without stopping. Only cancellation ends it
    ''' early with False.
    ''' </summary>
    Private Function TestMarkBadBlock() As Boolean
        ReportStart("检测坏块", "正在标志指定新坏块" & CalcAdNo(mRep.Md, False) & " ...")
        ' The multiply runs before the integer divide. For example, PulseNand 10 and block size
        ' 135168 give 1351680\20000=67, plus 3000, so 3067.
        Dim mTimeOutPulse As Integer = mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000, mRes As UP2013Module.ModuleDLL.gRes
        mRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, mTimeOutPulse)
        mRes = clsDll.SetMd(mRep.Md)
        clsDll.op(20, 1) 'set op=20
        Dim l As Integer = 0, BW As Integer = mDev.BwNand(l), SizeBlock As Integer = mDev.SizeNandBlock(l) 'L=eeprom index
        Dim sizePage As Integer = mDev.SizeNandPage(l), sizeMain As Integer = mDev.SizeNandMain(l)
        Dim k As Integer = SizeBlock \ sizePage
        ' With no spare size configured, each page is padded by 64 bytes and the block is rebuilt
        ' from the page count. For example, 2048-byte pages in a 131072-byte block give k=64, then
        ' pages of 2112 bytes and a block of 135168.
        If mDev.SizeNandSpare(l) = 0 Then
            sizePage = sizePage + 64
            SizeBlock = sizePage * k
        End If
        Dim WBuffer(SizeBlock - 1) As Byte, RBuffer(SizeBlock - 1) As Byte
        Dim NewBadBlock() As Byte = {&H0, &H0, &H55, &H50, &H4E, &H45, &H57, &H42}
        ' The marker starts at the third page of the buffer. Every other byte stays zero,
        ' including the spare areas of pages 0 and 1.
        Array.Copy(NewBadBlock, 0, WBuffer, sizePage * 2, NewBadBlock.Length)
        clsDll.op(20, 1)
        Dim i As Integer, j As Integer, k2 As Integer, RBlock(mDev.Md - 1) As Long, Ra(mDev.Md - 1) As Long
        Dim rRetry(mDev.Md - 1) As ArrayList
        For i = 0 To mDev.Md - 1
            RBlock(i) = &H3FF
            rRetry(i) = New ArrayList()
        Next
        Dim ss As String = ""
        Dim RV As Integer() = {&H81, &H9A, &H190, &H1A7, &H200, &H201, &H3FF}
        For j = 0 To RV.Length - 1
            For i = 0 To mDev.Md - 1
                RBlock(i) = RV(j)
                ' Done in Long so that block number times block size cannot overflow Integer
                ' arithmetic.
                Ra(i) = CLng(RV(j)) * SizeBlock
            Next
            i = 0
            ' i=0 makes k2=1, so only the first site is selected for this list.
            k2 = 2 ^ i
            clsDll.SetMd(k2)
            clsDll.op(20, 2 ^ l)
            ' Success means status 1 and a returned site mask equal to k2.
            mRes = clsDll.WriteNand(WBuffer, Ra, SizeBlock, sizePage, k2, mRep.Rmd)
            If isCancel(mRes, "ECM009") Then Return False
            If mRes <> 1 Or mRep.Rmd <> k2 Then ReportAlarm("   适配器#" & (i + 1).ToString & " 标志新坏块失败EW在块 " & RV(j).ToString & "(" & Hex(RV(j)) & "), res=" & mRes.ToString & ", mRep.Rmd=" & Hex(mRep.Rmd), False)
            ' The read uses only this site's address Ra(i) rather than the whole array.
            mRes = clsDll.ReadNand(RBuffer, Ra(i), SizeBlock, sizePage, k2, mRep.Rmd)
            If isCancel(mRes, "ECM010") Then Return False
            If mRes <> 1 Or mRep.Rmd <> k2 Then ReportAlarm("   适配器#" & (i + 1).ToString & " 标志新坏块失败ER在块 " & RV(j).ToString & "(" & Hex(RV(j)) & "), res=" & mRes.ToString & ", mRep.Rmd=" & Hex(mRep.Rmd), False)
            ' The first spare byte of pages 0 and 1 must read back as zero, matching the zeros
            ' written there.
            If RBuffer(sizeMain) <> 0 Or RBuffer(sizeMain + sizePage) <> 0 Then ReportAlarm("   适配器#" & (i + 1).ToString & " 标志新坏块失败EV在块 " & RV(j).ToString & "(" & Hex(RV(j)) & "), res=" & mRes.ToString & ", mRep.Rmd=" & Hex(mRep.Rmd), False)
            ss = ss & Hex(RV(j)) & ","
        Next
        ' Left drops the trailing comma of the hex list. This summary is issued whatever alarms
        ' the loop raised.
        ReportAlarm("适配器#" & (i + 1).ToString & " 成功标志新坏块共" & RV.Length.ToString & "块: 0x" & Left(ss, ss.Length - 1), False)

        ss = ""
        Dim RV2 As Integer() = {&H10A, &H200, &H201, &H3FF}
        For j = 0 To RV2.Length - 1
            For i = 0 To mDev.Md - 1
                RBlock(i) = RV2(j)
                Ra(i) = CLng(RV2(j)) * SizeBlock
            Next
            ' The second list goes only to the fourth site: i=3 gives mask 8.
            i = 3
            k2 = 2 ^ i
            clsDll.SetMd(k2)
            clsDll.op(20, 2 ^ l)
            mRes = clsDll.WriteNand(WBuffer, Ra, SizeBlock, sizePage, k2, mRep.Rmd)
            If isCancel(mRes, "ECM011") Then Return False
            If mRes <> 1 Or mRep.Rmd <> k2 Then ReportAlarm("   适配器#" & (i + 1).ToString & " 标志新坏块失败在块 " & RV2(j).ToString & "(" & Hex(RV2(j)) & "), res=" & mRes.ToString & ", mRep.Rmd=" & Hex(mRep.Rmd), False)
            mRes = clsDll.ReadNand(RBuffer, Ra(i), SizeBlock, sizePage, k2, mRep.Rmd)
            If isCancel(mRes, "ECM012") Then Return False
            If mRes <> 1 Or mRep.Rmd <> k2 Then ReportAlarm("   适配器#" & (i + 1).ToString & " 标志新坏块失败ER在块 " & RV2(j).ToString & "(" & Hex(RV2(j)) & "), res=" & mRes.ToString & ", mRep.Rmd=" & Hex(mRep.Rmd), False)
            If RBuffer(sizeMain) <> 0 Or RBuffer(sizeMain + sizePage) <> 0 Then ReportAlarm("   适配器#" & (i + 1).ToString & " 标志新坏块失败EV在块 " & RV2(j).ToString & "(" & Hex(RV2(j)) & "), res=" & mRes.ToString & ", mRep.Rmd=" & Hex(mRep.Rmd), False)
            ss = ss & Hex(RV2(j)) & ","
        Next
        ReportAlarm("   适配器#" & (i + 1).ToString & " 成功标志新坏块共" & RV2.Length.ToString & "块: 0x" & Left(ss, ss.Length - 1), False)

        ss = ""
        Dim RV3 As Integer() = {&H3, &H10, &H2B, &H80, &H90, &H91, &H92, &H100, &H11C, &H12E, &H166, &H176, &H181, &H191, &H19D, &H208, &H2C9, &H2F9, &H388, &H390, &H3FF}
        For j = 0 To RV3.Length - 1
            For i = 0 To mDev.Md - 1
                RBlock(i) = RV3(j)
                Ra(i) = CLng(RV3(j)) * SizeBlock
            Next
            ' The third list goes only to the fifth site: i=4 gives mask 16.
            i = 4
            k2 = 2 ^ i
            clsDll.SetMd(k2)
            clsDll.op(20, 2 ^ l)
            mRes = clsDll.WriteNand(WBuffer, Ra, SizeBlock, sizePage, k2, mRep.Rmd)
            If isCancel(mRes, "ECM013") Then Return False
            If mRes <> 1 Or mRep.Rmd <> k2 Then ReportAlarm("   适配器#" & (i + 1).ToString & " 标志新坏块失败在块 " & RV3(j).ToString & "(" & Hex(RV3(j)) & "), res=" & mRes.ToString & ", mRep.Rmd=" & Hex(mRep.Rmd), False)
            mRes = clsDll.ReadNand(RBuffer, Ra(i), SizeBlock, sizePage, k2, mRep.Rmd)
            If isCancel(mRes, "ECM014") Then Return False
            If mRes <> 1 Or mRep.Rmd <> k2 Then ReportAlarm("   适配器#" & (i + 1).ToString & " 标志新坏块失败ER在块 " & RV3(j).ToString & "(" & Hex(RV3(j)) & "), res=" & mRes.ToString & ", mRep.Rmd=" & Hex(mRep.Rmd), False)
            If RBuffer(sizeMain) <> 0 Or RBuffer(sizeMain + sizePage) <> 0 Then ReportAlarm("   适配器#" & (i + 1).ToString & " 标志新坏块失败EV在块 " & RV3(j).ToString & "(" & Hex(RV3(j)) & "), res=" & mRes.ToString & ", mRep.Rmd=" & Hex(mRep.Rmd), False)
            ss = ss & Hex(RV3(j)) & ","
        Next
        ReportAlarm("   适配器#" & (i + 1).ToString & " 成功标志新坏块共" & RV3.Length.ToString & "块: 0x" & Left(ss, ss.Length - 1), False)

        ReportSuccess("检测完成", "标志新坏块完成")
        Return True
    End Function
#End Region

#Region "ClassFlash!!! 检测ID,错误器件"
    ''' <summary>
    ''' Reads each selected site's ID, drops sites that are blank or, when StopById is set,
    ''' mismatched, and returns True while any site remains.
    ''' </summary>
    Private Function CheckIdNand(ByVal StopById As Boolean) As Boolean
        ReportStart("检查器件", "正在检查器件" & CalcAdNo(mRep.Md, False) & " ...")
        Dim mRes As UP2013Module.ModuleDLL.gRes
        mRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, 1000)
        mRes = clsDll.SetMd(mRep.Md)
        clsDll.op(20, 1)

        Dim mRet As Boolean
        Dim mOperSave As String = mRep.Oper, mIdmT As String = "", mIdvT As String = "", mIdmx As String = "", mIdvx As String = ""
        Dim mi As Integer = 0
        For m = 0 To mDev.Md - 1
            Dim k As Integer = 2 ^ m
            If (mRep.Md And k) = 0 Then
            Else
                'read ID
                mRet = NandReadId(m, mIdmT, mIdvT)
                mIdm(m) = mIdmT
                mIdv(m) = mIdvT
                ' And binds tighter than Or, so this tests for both IDs being "X" or both being
                ' "FF". For such devices only a blank reading is rejected, and any other ID is
                ' just logged.
                If mDev.IdManuNand = "X" And mDev.IdDevNand = "X" Or mDev.IdManuNand = "FF" And mDev.IdDevNand = "FF" Then
                    If mIdm(m) = "00" And Left(mIdv(m), 4) = "0000" Or mIdm(m) = "FF" And Left(mIdv(m), 4) = "FFFF" Then
                        ' 255-k clears this site's bit. For example, Md=&B1011 with m=1 gives 11
                        ' And 253 = 9.
                        mRep.Md = mRep.Md And (255 - k) : ReportError(m, "ID错误", "未放器件或者器件类型不符(ED02: " & mIdm(m) & "h, " & mIdv(m) & "h)") : mRet = False
                    Else
                        ReportAlarm("适配器#" & (m + 1).ToString & ": 检测到器件 MID=" & mIdm(m) & "h, DID=" & mIdv(m) & "h.", False)
                    End If
                Else
                    ' Only as many characters as the expected IDs have are compared, so a longer
                    ' device ID read back still matches by prefix. Option Compare Text makes the
                    ' comparison case-insensitive.
                    mIdmx = Left(mIdmT, mDev.IdManuNand.Length)
                    mIdvx = Left(mIdvT, mDev.IdDevNand.Length)
                    If mIdm(m) = "00" And Left(mIdv(m), 4) = "0000" Or mIdm(m) = "FF" And Left(mIdv(m), 4) = "FFFF" Then
                        mRep.Md = mRep.Md And (255 - k) : ReportError(m, "ID错误", "未放器件或者器件类型不符(ED03: " & mIdm(m) & "h, " & mIdv(m) & "h)") : mRet = False
                    ElseIf mIdmx <> mDev.IdManuNand Or mIdvx <> mDev.IdDevNand Then
                        ' Without StopById, a mismatched site is only logged green with Res=1 and
                        ' stays selected.
                        If StopById Then
                            mRep.Md = mRep.Md And (255 - k) : ReportError(m, "ID错误", "器件ID不匹配 MID=" & mIdmT & "h, DID=" & mIdvT & "h.") : mRet = False
                        Else
                            mOperSave = mRep.Oper
                            ' Oper is switched to "Running" only for this per-site report and then
                            ' restored.
                            mRep.Oper = "Running" : mRep.Info = "        适配器#" & (m + 1).ToString & ": 器件ID不匹配 MID=" & mIdmT & "h, DID=" & mIdvT & "h." : mRep.Log = mRep.Info : mRep.Res(m) = 1 : mRep.Color = UP2013Module.ModuleDLL.gColor.Green : Report()
                            mRep.Oper = mOperSave
                        End If
                    Else
                        mOperSave = mRep.Oper
                        mRep.Oper = "Running" : mRep.Info = "        适配器#" & (m + 1).ToString & ": 器件ID正确, MID=" & mIdmT & "h, DID=" & mIdvT & "h." : mRep.ProgText = "ID正确" : mRep.Res(m) = 1 : mRep.Color = UP2013Module.ModuleDLL.gColor.Green : Report()
                        mRep.Oper = mOperSave
                    End If
                End If
                ' mRet holds NandReadId's result unless a rejection set it False. If it is False,
                ' the sites still in the mask are powered through PowerOn0Ms, provided any remain.
                If mRet = False Then
                    If mRep.Md > 0 Then
                        Dim mBufTmp(4) As Byte, mBusy As Integer
                        mRes = clsDll.PowerOn0Ms(mRep.Md, False, mBusy, mBufTmp)
                    End If
                End If
            End If
        Next
        ' The summary report is only sent in mass mode or when the main program asked for CheckId.
        If mOpt.MassMode Or mRep.OperByUpMain = "CheckId" Then
            If mRep.Md = 0 Then ReportError("检查失败", "检查器件失败") Else ReportSuccess("检查完成", "检查器件完成")
        End If
        If mRep.Md = 0 Then Return False Else Return True
    End Function
#End Region

#Region "CheckNandBadBlock 检测坏块"
    ''' <summary>
    ''' Scans every block of each selected site in turn, 64 blocks per DLL call. In each returned
    ''' byte, a clear bit for the site's mask means the block is bad.
    ''' </summary>
    Private Function CheckNandBadBlock() As Boolean
        ReportStart(Lang("检测坏块", "Checking"), Lang("正在检测坏块", "Check Device Bad Block") & CalcAdNo(mRep.Md, False) & " ....")
        Dim mTimeOutPulse As Integer = mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000
        Dim mRes As UP2013Module.ModuleDLL.gRes
        mRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, 1000)
        mRes = clsDll.SetMd(mRep.Md)

        Dim mBlock1 As Integer
        Dim mBlock2 As Integer
        Dim mBlockPrev As Integer
        Dim mCount As Integer
        Dim mBufferLen As Integer
        Dim mi As Integer, mj As Integer, mk As Integer
        Dim RA(7) As Long
        Dim mBufRd1(63) As Byte
        Dim mBLock(7) As ArrayList
        Dim mCurrentProgress As Integer
        For mi = 0 To mDev.Md - 1
            mBLock(mi) = New ArrayList()
        Next

        Dim SA = mAppIni.BadBlockMarkAddr
        Dim L As Integer = 0, BW As Integer = mDev.BwNand(L), SizePage As Integer = mDev.SizeNandPage(L), SizeMain As Integer = mDev.SizeNandMain(L), SizeSpare As Integer = mDev.SizeNandSpare(0), SizeBlock As Integer = mDev.SizeNandBlock(L), SizeChip As Integer = mDev.SizeNandBlockSum(L) 'L=eeprom index
        Dim k As Integer = SizeBlock \ SizePage
        ' In this scan the padded page is the main size plus 64 bytes.
        If SizeSpare = 0 Then SizePage = SizeMain + 64 : SizeBlock = SizePage * k
        Dim mBuf(63) As Byte
        Try
            For mj = 0 To mDev.Md - 1
                mk = 2 ^ mj
                ' Sites whose bit is clear in mRep.Md are skipped.
                If (mRep.Md And mk) = 0 Then Continue For
                mRes = clsDll.SetMd(mk)
                If UCase(mDev.types) = "NAND" Then mRes = clsDll.SelectCeNand(0)

                ' The batch size matches the 64-byte result buffer, one byte per block. It is
                ' reset to 64 for each site.
                mBlock1 = 64  '每次读取的次数
                mBlock2 = SizeChip - 1  '检查的Block总数
                For mi = 0 To mBlock2 Step mBlock1
                    ' For example, with 1024 blocks this gives 6 after the first batch (6.25
                    ' rounded) and 100 after the batch at 960.
                    mCurrentProgress = (mi + mBlock1) * 100 / SizeChip  '计算检查的百分比
                    ' mBlockPrev starts at 0 and is not reset between sites, so a report is sent
                    ' only when the percentage changes.
                    If mCurrentProgress <> mBlockPrev Then
                        mBlockPrev = mCurrentProgress
                        mRep.Prog = mCurrentProgress : Report()
                    End If
                    ' The last batch is cut to the blocks that remain. For example, 1000 blocks
                    ' give mBlock2=999, and at mi=960 mBlock1 becomes 40.
                    If mi + mBlock1 > mBlock2 Then mBlock1 = mBlock2 - mi + 1
                    ReDim mBuf(63)
                    mRes = clsDll.CheckNandBadBlock(mi, mBlock1, BW, SizeBlock, SizePage, SA, mk, mBuf)  '检查的块大小,每次检查结果
                    If isCancel(mRes, "ECM015") Then Return False
                    ' Any status other than Success clears every site and ends the whole scan.
                    If mRes <> UP2013Module.ModuleDLL.gRes.Success Then
                        mRep.Md = 0
                        ReportError(Lang("检测失败", "Check Failed"), Lang("检测坏块失败", "Check Device Failed") & "(ECB001)")
                        Return False
                    End If

                    For mCount = 0 To mBlock1 - 1
                        RA(mj) = mi + mCount
                        If (mBuf(mCount) And mk) = 0 Then
                            ' A bad block is marked at site*SizeChip+block and added to that
                            ' site's hex list.
                            mBBT(mj * SizeChip + RA(mj)) = 1 : mBLock(mj).Add(Hex(RA(mj)))
                        End If
                    Next
                Next
            Next
            ' A False from the overrun check ends the scan before the mask is restored.
            If CheckNandBadBlockOverrunByMd(mRep.Md, True, mBLock) = False Then Return False

            ' Restores the full mask, since the loop left only the last site selected.
            clsDll.SetMd(mRep.Md)
            ReportSuccess(Lang("检测完成", "Check success"), Lang("检测坏块完成", "Check device success."))
            Return True
        Catch oException As Exception
            ' Any exception clears every site and fails the scan.
            mRep.Md = 0
            ReportError(Lang("检测错误", "Check Error"), Lang("检测器件错误", "Check device error") & "(ECB0FF)!")
            Return False
        End Try
    End Function
#End Region

#Region "CheckNandBadBlockMd 检测坏块Md"
    ''' <summary>
    ''' Scans every block of all selected sites at once. Each call passes the full mask, and each
    ''' result byte carries one bit per site.
    ''' </summary>
    Private Function CheckNandBadBlockMd() As Boolean
        ReportStart(Lang("检测坏块", "Checking"), Lang("正在检测坏块", "Check Device Bad Block") & CalcAdNo(mRep.Md, False) & " ...")
        Dim mTimeOutPulse As Integer = mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000

        Dim mRes As UP2013Module.ModuleDLL.gRes
        ' Unlike the per-site scan, this one uses the block-size-based timeout computed above.
        mRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, mTimeOutPulse)
        mRes = clsDll.SetMd(mRep.Md)
        If UCase(mDev.types) = "NAND" Then mRes = clsDll.SelectCeNand(0)
        Dim mBlock1 As Integer
        Dim mBlock2 As Integer
        Dim mBlockPrev As Integer
        Dim mCount As Integer
        Dim mBufferLen As Integer
        Dim mi As Integer, mj As Integer, mk As Integer
        Dim RA(7) As Long
        Dim mBufRd1(63) As Byte
        Dim mBLock(7) As ArrayList
        Dim mCurrentProgress As Integer
        For mi = 0 To mDev.Md - 1
            mBLock(mi) = New ArrayList()
        Next
        Dim SA = mAppIni.BadBlockMarkAddr

        Try
            Dim L As Integer = 0, BW As Integer = mDev.BwNand(L), SizePage As Integer = mDev.SizeNandPage(L), SizeMain As Integer = mDev.SizeNandMain(L), SizeSpare As Integer = mDev.SizeNandSpare(0), SizeBlock As Integer = mDev.SizeNandBlock(L), SizeChip As Integer = mDev.SizeNandBlockSum(L) 'L=eeprom index
            Dim k As Integer = SizeBlock \ SizePage
            If mDev.SizeNandSpare(L) = 0 Then SizePage = SizePage + 64 : SizeBlock = SizePage * k
            mBlock1 = 64 : mBlock2 = SizeChip - 1
            For mi = 0 To mBlock2 Step mBlock1
                mCurrentProgress = (mi + mBlock1) * 100 / SizeChip
                If mCurrentProgress <> mBlockPrev Then
                    mBlockPrev = mCurrentProgress
                    mRep.Prog = mCurrentProgress : Report()
                End If
                If mi + mBlock1 > mBlock2 Then mBlock1 = mBlock2 - mi + 1
                ReDim mBufRd1(63)
                ' A single call returns the status of mBlock1 blocks for every selected site.
                mRes = clsDll.CheckNandBadBlock(mi, mBlock1, BW, SizeBlock, SizePage, SA, mRep.Md, mBufRd1)
                If isCancel(mRes, "ECM416") Then Return False
                If mRes <> UP2013Module.ModuleDLL.gRes.Success Then
                    mRep.Md = 0
                    ReportError(Lang("检测失败", "Check Failed"), Lang("检测坏块失败", "Check Device Failed") & "(ECB011)")
                    Return False
                End If
                For mCount = 0 To mBlock1 - 1
                    For mj = 0 To mDev.Md - 1
                        mk = 2 ^ mj
                        If (mRep.Md And mk) = 0 Then Continue For
                        RA(mj) = mi + mCount
                        ' A clear bit for this site's mask marks the block bad for that site only,
                        ' in mBBT and in the site's list.
                        If (mBufRd1(mCount) And mk) = 0 Then
                            mBBT(mj * SizeChip + RA(mj)) = 1 : mBLock(mj).Add(Hex(RA(mj)))
                        End If
                    Next
                Next
            Next

            ' The per-site lists go to the overrun check, and a False from it fails the scan.
            If CheckNandBadBlockOverrunByMd(mRep.Md, True, mBLock) = False Then Return False

            clsDll.SetMd(mRep.Md)

            ReportSuccess(Lang("检测完成", "Check success"), Lang("检测坏块完成", "Check device success."))
            Return True
        Catch oException As Exception
            ' Any exception clears every site and fails the scan.
            mRep.Md = 0
            ReportError(Lang("检测错误", "Check Error"), Lang("检测器件错误", "Check device error") & "(ECB1FF)!")
            Return False
        End Try
    End Function
#End Region

End Class
