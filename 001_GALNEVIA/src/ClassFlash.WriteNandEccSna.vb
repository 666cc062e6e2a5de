' Programs a buffer image into NAND chips on several sockets at once, one block at a time, and
' handles bad blocks along the way. Each partition from mPart is walked by buffer block number
' (plSum). Each socket in the active mask gets its own physical block (addr), chosen from the mBBT
' table either by skipping bad blocks or by ignoring them. One clsDll.WriteNand call then writes
' the packed pages to all selected sockets. Write failures and the optional per-block verify can
' mark new bad blocks through WriteNandBadBlockMark and retry the same buffer block on the failing
' sockets. Sockets that break a stop rule are cleared from mRep.Md, and the run fails once that
' mask is empty; otherwise it ends with a report of skipped, marked and blank blocks.
#Region "Imports"

Imports System.IO
Imports UP2013Module

#End Region

Partial Class ClassFlash

#Region "NAND"

#Region "Common"

    ''' <summary>
    ''' Returns False on cancel, on a failed device call, on any exception, or once every socket has
    ''' been dropped from mRep.Md; on True, mRep.Md holds the sockets that passed. When
    ''' verifyByBlock is set, each block is verified right after it is written, and write errors may
    ''' be turned into new bad-block marks.
    ''' </summary>
    Private Function WriteNAND_ECC_SNA(ByVal verifyByBlock As Boolean, ByVal AccessUserBlocks As Boolean) As Boolean
        Dim prog As Integer
        Dim value As Integer
        Dim vEr As Integer
        ' Counts buffer blocks handled in the current partition, blank ones included, and is
        ' compared against the partition's block count to end the partition.
        Dim opPageCount As Integer          '已写块数
        Dim validBlockCount As Integer      '写入有效数据块数
        Dim pass As Integer, comment As String

        ' The mode name is looked up in gBbmName by SkipBadBlockMode, so the mode value must be a
        ' valid index there.
        comment = ", " & gBbmName(mAppIni.SkipBadBlockMode)

        If verifyByBlock Then
            comment += Lang(", 逐块校验", ", Verify Block-by-block")
        End If
        If mAppIni.StopBySwapBits Then
            comment += Lang(", 禁用比特反转", ", Disable Bit Inversion")
        End If

        ReportStart("正在编程", "正在编程器件" & CalcAdNo(mRep.Md, False) & comment & ", SNA ...")

        ' Block timeout grows with pulse count and block size; for example a pulse value of 100
        ' and a 135168-byte block give 13516800 \ 20000 + 3000 = 3675.
        Dim d As Integer = CInt(mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000& + 3000&)                          '采用默认脉冲数
        Dim res As gRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, d)

        res = clsDll.SetMd(mRep.Md)
        '按CE号
        If UCase(mDev.types) = "NAND" Then
            ' Only devices whose type reads "NAND", in any letter case, get chip enable 0
            ' selected.
            res = clsDll.SelectCeNand(0)
        End If

        Dim i As Integer
        Dim WriteChip As Integer
        Dim chipBit As Integer
        Dim iBad As Integer
        Dim verify As Integer
        Dim mdWriteOK As Integer
        Dim BufIdx As Integer
        Dim busWidth As Integer
        Dim pageMain As Integer
        Dim pageSpare As Integer
        Dim pageSize As Integer
        Dim blockSize As Integer
        Dim plCount As Integer
        Dim blockVolume As Integer
        Dim logicBlock As Integer
        Dim plSum As Integer
        Dim page As Integer

        ' Per-socket arrays: addr is the physical block a socket will write next, addrHost is that
        ' block as shown in messages, and addrNand is its device address, block times plMax.
        Dim addr(mDev.Md - 1) As Long
        Dim addrHost(mDev.Md - 1) As Long
        Dim addrNand(mDev.Md - 1) As Long
        Dim addrFlash As Long
        Dim blockPagesSize As Integer
        Dim str As String = ""
        ' BBCount keeps counting across all partitions, while BBCount2 is reset at each partition
        ' start. BBList records the bad blocks met, and BBList2 is handed to
        ' WriteNandBadBlockMark.
        Dim BBCount(mDev.Md - 1) As Integer
        Dim BBCount2(mDev.Md - 1) As Integer
        Dim BBList(mDev.Md - 1) As ArrayList
        Dim BBList2(mDev.Md - 1) As ArrayList

        ' Collects the buffer block numbers skipped as blank, for the final report.
        Dim table As New ArrayList
        Dim isWrited As Boolean
        Dim d1 As Integer, d2 As Integer
        Dim sw As Integer
        Dim plMax As Integer
        Dim vData() As Byte
        Dim p() As Byte
        Dim fsBuf As FileStream

        ' BBCount2 is not cleared here because each partition resets it before use.
        For WriteChip = 0 To mDev.Md - 1
            BBCount(WriteChip) = 0
            BBList(WriteChip) = New ArrayList
            BBList2(WriteChip) = New ArrayList
        Next

        mdWriteOK = 0
        BufIdx = 0
        ' All geometry is taken from buffer index 0, so a single buffer layout is assumed for
        ' every partition.
        busWidth = mDev.BwNand(BufIdx)
        pageMain = mDev.SizeNandMain(BufIdx)
        pageSpare = mDev.SizeNandSpare(0)
        pageSize = mDev.SizeNandPage(BufIdx)
        blockSize = mDev.SizeNandBlock(BufIdx)
        blockVolume = mDev.SizeNandBlockSum(BufIdx)
        ' For example, a 135168-byte block of 2112-byte pages gives 64 pages.
        plCount = blockSize \ pageSize                                                                              '每块页数.
        blockPagesSize = blockSize                                                                                  '每块大小, 字节.

        ' d1 and d2 are only passed on to VerifyNand; d2 is forced to 0 when bit inversion is
        ' disabled.
        d1 = mAppIni.SwByte
        d2 = mAppIni.SwBit
        If mAppIni.StopBySwapBits Then '禁用比特反转.
            d2 = 0
        End If
        ' Bytes taken per page are the main area plus 64 spare bytes, but only when the spare area
        ' exceeds 64. A 2048+128 page gives 2112, while a 2048+64 page gives 2048 with no spare
        ' bytes at all.
        sw = pageMain
        If pageSpare > 64 Then
            sw = sw + 64
        End If
        ' Size of one packed block as sent to the device; 2112 bytes times 64 pages gives 135168.
        ' This can be smaller than blockSize, because any spare bytes beyond the first 64 are left
        ' out.
        plMax = sw * plCount                                                                                        '每块大小
        ReDim vData(plMax - 1)
        ReDim p(sw - 1)

        Try
            ' The whole image is read from one buffer file, laid out with full page sizes, so
            ' offsets into it use pageSize and blockSize rather than sw and plMax.
            fsBuf = New FileStream(mOpt.BufferPath & "\Buffer0.buf", FileMode.Open, FileAccess.Read, FileShare.Read)

            ' mPart holds six integers per partition, so a length of 12 gives two partitions; any
            ' leftover entries are ignored by the integer division.
            For part As Integer = 0 To mPart.Length \ 6 - 1
                Dim partStartBlock As Integer
                Dim partEndBlock As Integer
                Dim partBlockCount As Integer
                Dim partGoodBlock As Integer
                Dim partDBT As Integer

                ' The sixth entry of each group of six is not read here.
                partStartBlock = mPart(6 * part)                               '起始块号
                partEndBlock = mPart(1 + 6 * part)                             '结束块号
                partBlockCount = mPart(2 + 6 * part)                           '除去坏块需编程的好块总数.
                partGoodBlock = mPart(3 + 6 * part)
                partDBT = mPart(4 + 6 * part)

                ' A per-partition limit from the settings replaces the bad-block allowance stored
                ' in mPart.
                If mAppIni.BadBlockMaxByPart Then
                    partDBT = mAppIni.BadBlockMaxCoundByPart(part)
                End If

                ' A partition with no data blocks is reported and passed over without touching the
                ' device.
                If partBlockCount = 0 Then
                    ReportAlarm("Skip blank partition #" & AddPre00((part + 1).ToString) & ", block " & partStartBlock.ToString & " - " & partEndBlock.ToString & ", none data block.", False)
                    GoTo Part_Continue
                End If

                ' Every socket starts the partition at its first block, so buffer block and
                ' physical block line up until bad blocks push a socket ahead.
                For WriteChip = 0 To mDev.Md - 1
                    BBCount2(WriteChip) = 0
                    addr(WriteChip) = partStartBlock
                    addrNand(WriteChip) = CLng(partStartBlock) * plMax
                Next

                ' plSum is the buffer block being written; it runs from the partition start and
                ' only advances after a block is finished.
                plSum = partStartBlock
                opPageCount = 0
                validBlockCount = 0
                isWrited = True
' Retry entry: after new bad blocks are marked, control comes back here with plSum unchanged, so
' the same buffer block is written again.
last_goodBlock:
                Do
                    ' Progress is a percentage of the whole device; for example block 512 of 2048
                    ' gives 25. A report is only sent when the value changes.
                    pass = CInt(plSum * 100 / blockVolume)
                    If prog <> pass Then
                        prog = pass
                        mRep.Prog = pass
                        Report()
                    End If
                    ' The socket mask is refilled from mRep.Md only for a fresh block; on a retry,
                    ' value keeps the mask of sockets that must rewrite.
                    If isWrited Then
                        value = mRep.Md
                    End If

                    ' Byte offset of this block in the buffer file; it is also used in the
                    ' bad-block messages.
                    addrFlash = CLng(plSum) * blockSize

                    Select Case mAppIni.SkipBadBlockMode
                        ' Ignore mode: each socket writes the block with the same number as its
                        ' addr and simply leaves out any socket whose block is bad.
                        Case 2
                            '忽略坏块.
                            For WriteChip = 0 To mDev.Md - 1
                                ' One bit per socket; clearing is done against 255, so the masks
                                ' hold eight sockets.
                                chipBit = CInt(2 ^ WriteChip)
                                If (value And chipBit) <> 0 Then
                                    ' Nothing advances addr past a bad block in this mode, so it
                                    ' stays at the block counted for this socket.
                                    logicBlock = addr(WriteChip)                                                    '逻辑块号
                                    addrHost(WriteChip) = logicBlock
                                    addrNand(WriteChip) = CLng(logicBlock) * plMax

                                    '检查坏块和非法块.
                                    If mBBT(WriteChip * blockVolume + logicBlock) > 0 Then

                                        ' Only the current block is dropped for this socket;
                                        ' mRep.Md still holds it, so it takes part again on the
                                        ' next block.
                                        value = value And (255 - chipBit)
                                        BBCount(WriteChip) += 1
                                        BBCount2(WriteChip) += 1
                                        BBList(WriteChip).Add(logicBlock.ToString)

                                        comment = "Block " & logicBlock & "(" & Hex(logicBlock) & "h), Address 0x" & Hex(addrFlash) & "."
                                        ' The first nine bad blocks raise visible alarms. Later
                                        ' ones only go to the log, and the tenth adds one summary
                                        ' alarm listing the first two and the ninth and tenth.
                                        If BBList(WriteChip).Count <= 9 Then
                                            ReportAlarm(WriteChip, Lang("忽略坏块, ", "Ignore bad block, ") & comment, False)
                                        Else
                                            ReportSaveLog(Lang("适配器", "Socket") & "#" & (WriteChip + 1).ToString & ": " & Lang("忽略坏块, ", "Ignore bad block, ") & comment, True, False)
                                            If BBList(WriteChip).Count = 10 Then
                                                ReportAlarm(WriteChip, Lang("忽略更多坏块, ", "Ignore more bad block, ") & CStr(BBList(WriteChip)(0)) & ", " & CStr(BBList(WriteChip)(1)) & " ... " & CStr(BBList(WriteChip)(8)) & ", " & CStr(BBList(WriteChip)(9)) & " ...", False)
                                            End If
                                        End If

                                        ' A bad block inside the configured must-be-good range
                                        ' removes the socket for the rest of the run.
                                        If mAppIni.StopByGoodBlocks And logicBlock >= mAppIni.GoodBlockStart(0) And logicBlock <= mAppIni.GoodBlockEnd(0) Then
                                            value = value And (255 - chipBit)
                                            mRep.Md = mRep.Md And (255 - chipBit)
                                            ' The block detail is kept in the error text only
                                            ' after more than three bad blocks; otherwise it is
                                            ' blanked.
                                            If BBCount(WriteChip) > 3 Then
                                                comment = ", " & comment
                                            Else
                                                comment = ""
                                            End If
                                            ReportError(WriteChip, Lang("编程错误", "Program Error"), Lang("编程器件错误", "Program device error") & "(EWNB006)！芯片坏块(" & Hex(logicBlock) & "h) 位于 [必须保证好块的区域]!" & comment)

                                            ' With no sockets left, the buffer file is closed and
                                            ' the whole run fails.
                                            If mRep.Md = 0 Then
                                                ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWNB007)")
                                                fsBuf.Close()
                                                Return False
                                            End If

                                            GoTo sns_next_logic_block

                                        ElseIf mAppIni.StopByBadBlockCount And BBCount(WriteChip) > mAppIni.BadBlockMaxCound Then
                                            value = value And (255 - chipBit)
                                            mRep.Md = mRep.Md And (255 - chipBit)
                                            If BBCount(WriteChip) > 3 Then
                                                comment = ", " & comment
                                            Else
                                                comment = ""
                                            End If
                                            ReportError(WriteChip, Lang("编程错误", "Program Error"), Lang("编程器件错误", "Program device error") & "(EWNB006)！芯片坏块数目(" & BBCount(WriteChip) & ") 已超过 [允许的坏块最大数目](" & mAppIni.BadBlockMaxCound & ")" & comment)
                                            If mRep.Md = 0 Then
                                                ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWNB007)")
                                                fsBuf.Close()
                                                Return False
                                            End If

                                            GoTo sns_next_logic_block
                                        End If
                                    End If
                                End If
                                '扫描到下个逻辑块.
sns_next_logic_block:
                            Next

                        ' Skip modes: each active socket scans forward from its addr to the first
                        ' good block within the partition, and the scan counts every bad block it
                        ' passes.
                        Case Else
                            '跳过坏块.
                            For WriteChip = 0 To mDev.Md - 1
                                chipBit = CInt(2 ^ WriteChip)
                                ' Sockets already left out of this block are not scanned.
                                If (value And chipBit) = 0 Then
                                    Continue For
                                End If
                                ' When the scan ends without finding a good block, the VB For loop
                                ' leaves logicBlock at partEndBlock + 1, which the check after the
                                ' loop relies on.
                                For logicBlock = CInt(addr(WriteChip)) To partEndBlock
                                    ' The first good block found becomes the socket's write
                                    ' target, and the scan stops.
                                    If mBBT(WriteChip * blockVolume + logicBlock) = 0 Then
                                        addr(WriteChip) = logicBlock
                                        addrHost(WriteChip) = logicBlock
                                        addrNand(WriteChip) = CLng(logicBlock) * plMax
                                        Exit For
                                    End If

                                    BBCount(WriteChip) += 1
                                    BBCount2(WriteChip) += 1
                                    BBList(WriteChip).Add(logicBlock.ToString)
                                    ' The address in this message is the buffer offset of the data
                                    ' block, not the device address of the bad block.
                                    comment = "Block " & logicBlock & "(" & Hex(logicBlock) & "h), Address 0x" & Hex(addrFlash) & "."
                                    If BBList(WriteChip).Count <= 9 Then
                                        ReportAlarm(WriteChip, Lang("跳过坏块, ", "Skip bad block, ") & comment, False)
                                    Else
                                        ReportSaveLog(Lang("适配器", "Socket") & "#" & (WriteChip + 1).ToString & ": " & Lang("跳过坏块, ", "Ignore bad block, ") & comment, True, False)
                                        If BBList(WriteChip).Count = 10 Then
                                            ReportAlarm(WriteChip, Lang("跳过更多坏块, ", "Skip more bad block, ") & CStr(BBList(WriteChip)(0)) & ", " & CStr(BBList(WriteChip)(1)) & " ... " & CStr(BBList(WriteChip)(8)) & ", " & CStr(BBList(WriteChip)(9)) & " ...", False)
                                        End If
                                    End If

                                    ' These stop rules are checked on every bad block passed. Each
                                    ' one removes the socket for good and ends its scan.
                                    If mAppIni.StopByGoodBlocks And logicBlock >= mAppIni.GoodBlockStart(0) And logicBlock <= mAppIni.GoodBlockEnd(0) Then
                                        value = value And (255 - chipBit)
                                        mRep.Md = mRep.Md And (255 - chipBit)
                                        If BBCount(WriteChip) > 3 Then
                                            comment = ", " & comment
                                        Else
                                            comment = ""
                                        End If
                                        ReportError(WriteChip, Lang("编程错误", "Program Error"), Lang("编程器件错误", "Program device error") & "(EWNB006)！芯片坏块(" & Hex(logicBlock) & "h) 位于 [必须保证好块的区域]!" & comment)

                                        If mRep.Md = 0 Then
                                            ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWNB007)")
                                            fsBuf.Close()
                                            Return False
                                        End If

                                        Exit For
                                    ElseIf mAppIni.StopByBadBlockCount And BBCount(WriteChip) > mAppIni.BadBlockMaxCound Then
                                        value = value And (255 - chipBit)
                                        mRep.Md = mRep.Md And (255 - chipBit)
                                        If BBCount(WriteChip) > 3 Then
                                            comment = ", " & comment
                                        Else
                                            comment = ""
                                        End If
                                        ReportError(WriteChip, Lang("编程错误", "Program Error"), Lang("编程器件错误", "Program device error") & "(EWNB006)！芯片坏块数目(" & BBCount(WriteChip) & ") 已超过 [允许的坏块最大数目](" & mAppIni.BadBlockMaxCound & ")" & comment)
                                        If mRep.Md = 0 Then
                                            ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWNB007)")
                                            fsBuf.Close()
                                            Return False
                                        End If

                                        Exit For

                                    ElseIf BBCount2(WriteChip) > partDBT Then
                                        value = value And (255 - chipBit)
                                        mRep.Md = mRep.Md And (255 - chipBit)
                                        ReportError(WriteChip, "编程错误", "编程错误(EWP103), 在块 " & logicBlock.ToString & "(" & Hex(logicBlock) & "h), " & "芯片所在分区" & (part + 1).ToString & " 坏块超限(" & BBCount(WriteChip) & "/" & BBList(WriteChip).Count & ">" & partDBT.ToString & ")!")

                                        If mRep.Md = 0 Then
                                            ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP104)")
                                            fsBuf.Close()
                                            Return False
                                        End If

                                        Exit For

                                    ElseIf logicBlock = partEndBlock Then '末块为坏块.
                                        ' Mode 1 treats a bad last block as fatal for the socket.
                                        If mAppIni.SkipBadBlockMode = 1 Then
                                            value = value And (255 - chipBit)
                                            mRep.Md = mRep.Md And (255 - chipBit)
                                            ReportError(WriteChip, "编程错误", "编程错误(EWP113), 在块 " & logicBlock.ToString & "(" & Hex(logicBlock) & "h), " & "芯片所在分区" & (part + 1).ToString & " 末块(" & Hex(logicBlock) & "h)为坏块, 已没空闲块写入数据块(" & Hex(plSum) & "h)!")
                                            If mRep.Md = 0 Then
                                                ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP114)")
                                                fsBuf.Close()
                                                Return False
                                            End If
                                            Exit For
                                        End If

                                        ' Mode 0 drops the socket only when data blocks plus bad
                                        ' blocks exceed mDBT_Count; for example 100 + 5 > 104
                                        ' drops it, while 100 + 4 does not.
                                        If mAppIni.SkipBadBlockMode = 0 Then
                                            '0-跳过坏块.
                                            If partBlockCount + BBCount(WriteChip) > mDBT_Count Then
                                                value = value And (255 - chipBit)
                                                mRep.Md = mRep.Md And (255 - chipBit)
                                                ReportError(WriteChip, "编程错误", "编程错误(EWNB00006), 芯片坏块(" & Hex(logicBlock) & "h)为末块，并且坏块数目共 " & BBCount(WriteChip) & "块, 已没空闲块写入有效数据块(共 " & mDBT_Count & "块)" & comment)
                                                If mRep.Md = 0 Then
                                                    ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP124)")
                                                    fsBuf.Close()
                                                    Return False
                                                End If
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next

                                ' The socket ran off the partition end: it is left out of this
                                ' block, and when no socket remains on a normal pass, the
                                ' partition ends.
                                If logicBlock > partEndBlock Then
                                    value = value And (255 - chipBit)
                                    ' During a retry (isWrited False) the partition does not end
                                    ' here, so the code still reaches the blank check and the
                                    ' write step below.
                                    If value = 0 And isWrited Then
                                        Exit Do
                                    End If
                                End If
                            Next

                    End Select

                    ' From here on the block counts as handled, so the steps after the skip label
                    ' always advance to the next block.
                    isWrited = True

                    ' A buffer block flagged 255 is taken as blank and not written, unless blank
                    ' blocks must be written. Sockets still consumed their bad blocks above, and
                    ' their addr advances as usual.
                    If (Not mAppIni.WriteBlankBlock) And (mParData00FF01(plSum) = 255) Then
                        '数据全为空.
                        table.Add(plSum.ToString)
                        GoTo sns_skip_blank_block
                    End If

                    ' Every socket has been left out of this block, so only the buffer position
                    ' moves on.
                    If value = 0 Then
                        GoTo sns_skip_blank_block
                    End If

                    ' Fresh zeroed arrays for each block, so no bytes from the previous block are
                    ' carried over.
                    ReDim vData(plMax - 1)
                    ReDim p(sw - 1)

                    ' Packs the first sw bytes of each page side by side; for example page 3 is
                    ' read at addrFlash + 3 * 2112 and stored at 3 * sw.
                    For i = 0 To plCount - 1                                                                            '每页大小 ~ 一次写.
                        fsBuf.Seek(addrFlash + pageSize * i, SeekOrigin.Begin)
                        fsBuf.Read(p, 0, sw)
                        Array.Copy(p, 0, vData, sw * i, sw)
                    Next

                    ' One write call serves all sockets in value, each at its own addrNand, so
                    ' sockets can sit on different physical blocks.
                    res = clsDll.SetMd(value)
                    ' After the call, mRep.Rmd is read as the per-socket result mask, where a set
                    ' bit means that socket wrote correctly.
                    res = clsDll.WriteNand(vData, addrNand, plMax, sw, value, mRep.Rmd)
                    ' A warning result is accepted as a successful write.
                    If res = gRes.warning Then
                        res = gRes.ok
                    End If

                    ' A cancel closes the buffer and returns at once.
                    If isCancel(res, "ECM022") Then
                        fsBuf.Close()
                        Return False
                    End If
                    ' A failed call, as opposed to a failed socket, stops every socket and fails
                    ' the run.
                    If res <> gRes.ok Then
                        ' The address is shown in bus-width units; for example block 3 of 135168
                        ' bytes on an x16 bus gives 405504 \ 2.
                        ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP105), " & "Buffer block " & plSum.ToString & "(" & Hex(plSum) & "h), Address " & Hex(plSum * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) & "h(x" & mDev.BwNand(0) & ").")
                        fsBuf.Close()
                        mRep.Md = 0
                        Return False
                    End If

                    '编程错误处理.
                    mdWriteOK = 0
                    ' Checks each socket that was written but did not report success in mRep.Rmd.
                    For WriteChip = 0 To mDev.Md - 1
                        chipBit = CInt(2 ^ WriteChip)
                        If (value And chipBit) = 0 Then
                            Continue For
                        End If
                        If (mRep.Rmd And chipBit) > 0 Then
                            Continue For
                        End If

                        ' With marking enabled and per-block verify on, a write error is kept for
                        ' bad-block marking instead of dropping the socket.
                        If mAppIni.SetBadBlockByWriteErr And verifyByBlock Then
                            ReportAlarm(WriteChip, "Will be mark new bad block " & addrHost(WriteChip).ToString & "(" & Hex(addrHost(WriteChip)) & "h)", False)
                            mdWriteOK = mdWriteOK Or chipBit
                        Else
                            value = value And (255 - chipBit)
                            mRep.Md = mRep.Md And (255 - chipBit)
                            ReportError(WriteChip, Lang("编程错误", "Program Error"), Lang("编程器件错误", "Program Error") & "(EWP106), " & "Buffer block " & plSum.ToString & "(" & Hex(plSum) & "h), Address " & Hex(plSum * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) & "h(x" & mDev.BwNand(0) & ").")
                            If mRep.Md = 0 Then
                                ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP107)！")
                                fsBuf.Close()
                                Return False
                            End If
                        End If
                    Next

                    ' Without per-block verify, the block is finished here, even if some sockets
                    ' had write errors.
                    If Not verifyByBlock Then
                        GoTo sns_skip_blank_block
                    End If

                    ' The sockets that wrote without error; for example value 0111 and mdWriteOK
                    ' 0010 give 0101. mdWriteOK bits are always inside value, so the XOR removes
                    ' them.
                    verify = value Xor mdWriteOK
                    If verify > 0 Then
                        ' vEr comes back from the verify call and is compared with verify just
                        ' below.
                        res = clsDll.VerifyNand(vData, addrNand, plMax, sw, verify, vEr, d2, d1)

                        If isCancel(res, "ECM023") Then
                            fsBuf.Close()
                            Return False
                        End If
                        If res <> gRes.ok Then
                            ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP109), " & "Buffer block " & plSum.ToString & "(" & Hex(plSum) & "h), Address " & Hex(plSum * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) & "h(x" & mDev.BwNand(0) & ")")
                            fsBuf.Close()
                            mRep.Md = 0
                            Return False
                        End If
                    End If

                    ' Marking runs when verify did not return the same mask as was verified, or
                    ' when any socket had a write error.
                    If (vEr <> verify) Or (mdWriteOK > 0) Then
                        iBad = 0
                        ' iBad is zeroed before the call and read back afterwards as the mask of
                        ' sockets that must rewrite this block; a False return stops every socket.
                        If Not WriteNandBadBlockMark(BufIdx, addr, value, vEr, iBad, BBList2) Then
                            fsBuf.Close()
                            mRep.Md = 0
                            Return False
                        End If

                        ' Only the sockets in iBad retry the same buffer block. The scan starts
                        ' again from addr, so a socket only moves to another physical block if
                        ' that block now shows as bad in mBBT.
                        If iBad > 0 Then
                            '要跳过该块.
                            value = iBad
                            isWrited = False
                            GoTo last_goodBlock
                        End If
                    End If
' Shared end of every block: written, blank, or left with no socket.
sns_skip_blank_block:

                    ' isWrited is always True by this point, because it is set just after the
                    ' block selection.
                    If isWrited Then

                        ' Blank blocks count toward opPageCount but not toward the valid-data
                        ' count.
                        If (Not mAppIni.WriteBlankBlock) And (mParData00FF01(plSum) = 255) Then
                            '数据全为空.
                        Else
                            '写成功.
                            validBlockCount += 1
                        End If
                        ' The partition ends once as many buffer blocks as partBlockCount have
                        ' been handled.
                        opPageCount += 1
                        If opPageCount = partBlockCount Then
                            ReportAlarm("Writed data blocks more than Specified Value: " & partBlockCount & "(" & Hex(partBlockCount) & "h).", False)
                            Exit Do
                        End If

                        ' Moves to the next buffer block and ends the partition at the device end
                        ' or the partition end.
                        plSum += 1
                        If (plSum = blockVolume) Then
                            ReportAlarm("Writed data block at last Logic Block " & (plSum - 1) & "(" & Hex(plSum - 1) & "h).", False)
                            Exit Do
                        End If

                        If plSum > partEndBlock Then
                            ReportAlarm("Writed data block at end Logic Block " & (plSum - 1) & "(" & Hex(plSum - 1) & "h).", False)
                            Exit Do
                        End If

                        ' Only sockets that took part in this block and are still active move to
                        ' their next physical block; the others keep their addr.
                        For WriteChip = 0 To mDev.Md - 1
                            chipBit = CInt(2 ^ WriteChip)
                            If (value And chipBit) = 0 Then Continue For
                            If (mRep.Md And CInt(2 ^ WriteChip)) = 0 Then Continue For

                            addr(WriteChip) += 1
                            ' Running past the device end is fatal for the whole run in mode 1; in
                            ' the other modes, only that socket is left out of later blocks.
                            If addr(WriteChip) >= blockVolume Then
                                If mAppIni.SkipBadBlockMode = 1 Then
                                    ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP110)!")
                                    fsBuf.Close()
                                    mRep.Md = 0
                                    Return False
                                Else
                                    value = value And (255 - chipBit)
                                    If value = 0 Then
                                        '不再写.
                                        ReportAlarm("All chips are already the last block.", False)
                                        Exit Do
                                    End If
                                End If
                            End If
                        Next

                    End If

                Loop

Part_Continue:

            Next

            '关闭文件流
            fsBuf.Close()

            '分析坏块.
            Dim tBB(0) As String

            ' Summary of bad blocks met, for each socket still active, in hex or decimal depending
            ' on BlockNumHex.
            For WriteChip = 0 To mDev.Md - 1
                chipBit = CInt(2 ^ WriteChip)

                If (mRep.Md And chipBit) = 0 Then
                    Continue For
                End If

                If BBList(WriteChip) Is Nothing Then
                    Continue For
                ElseIf BBList(WriteChip).Count = 0 Then
                    Continue For
                End If

                ReDim tBB(BBList(WriteChip).Count - 1)
                If mAppIni.BlockNumHex = True Then
                    For page = 0 To BBList(WriteChip).Count - 1
                        tBB(page) = Hex(CInt(BBList(WriteChip)(page)))
                    Next
                Else
                    For page = 0 To BBList(WriteChip).Count - 1
                        tBB(page) = BBList(WriteChip)(page).ToString
                    Next
                End If
                ' Long lists are cut down; with 30 entries the text shows the first 20, then
                ' "...", then the last entry.
                If BBList(WriteChip).Count > 22 Then
                    str = String.Join(",", tBB, 0, 20) & "..." & BBList(WriteChip)(BBList(WriteChip).Count - 1).ToString & "."
                Else
                    str = String.Join(",", tBB) & "."
                End If

                If mAppIni.SkipBadBlockMode = 2 Then
                    comment = Lang("忽略芯片坏块数目共 ", "Ignore chip bad block total ")
                Else
                    comment = Lang("跳过芯片坏块数目共 ", "Skip chip bad block total ")
                End If

                ReportAlarm(WriteChip, comment & BBList(WriteChip).Count.ToString & ": " & str, False)
            Next

            ' New bad-block marks are reported only in the skip modes.
            If mAppIni.SkipBadBlockMode <> 2 Then

                For WriteChip = 0 To mDev.Md - 1
                    chipBit = CInt(2 ^ WriteChip)

                    If (mRep.Md And chipBit) = 0 Then
                        Continue For
                    End If

                    If BBList2(WriteChip) Is Nothing Then
                        Continue For
                    ElseIf BBList2(WriteChip).Count = 0 Then
                        Continue For
                    End If

                    ReDim tBB(BBList2(WriteChip).Count - 1)
                    If mAppIni.BlockNumHex = True Then
                        For page = 0 To BBList2(WriteChip).Count - 1
                            tBB(page) = Hex(CInt(BBList2(WriteChip)(page)))
                        Next
                    Else
                        For page = 0 To BBList2(WriteChip).Count - 1
                            tBB(page) = BBList2(WriteChip)(page).ToString
                        Next
                    End If
                    If BBList2(WriteChip).Count > 22 Then
                        str = String.Join(",", tBB, 0, 20) & "..." & BBList2(WriteChip)(BBList2(WriteChip).Count - 1).ToString & "."
                    Else
                        str = String.Join(",", tBB) & "."
                    End If

                    comment = Lang("标志芯片新坏块数目共 ", "Mark new bad block total ")

                    ReportAlarm(WriteChip, comment & BBList2(WriteChip).Count.ToString & ": " & str, False)
                Next

            End If

            ' Blank blocks are listed once for all sockets; over ten entries, only the first eight
            ' and the last are shown.
            If Not table Is Nothing Then
                If table.Count > 0 Then
                    ReDim tBB(table.Count - 1)
                    If mAppIni.BlockNumHex = True Then
                        For page = 0 To table.Count - 1
                            tBB(page) = Hex(CInt(table(page)))
                        Next
                    Else
                        For page = 0 To table.Count - 1
                            tBB(page) = table(page).ToString
                        Next
                    End If
                    If table.Count > 10 Then
                        str = String.Join(",", tBB, 0, 8) & "..." & table(table.Count - 1).ToString & "."
                    Else
                        str = String.Join(",", tBB) & "."
                    End If
                    comment = Lang("忽略空白块数目共 ", "Ignore blank block total ")
                    ReportAlarm(comment & table.Count.ToString & ": " & str, False)

                End If
            End If

            ' The success message gives the valid data blocks written and the total blocks
            ' handled, both from the last partition processed.
            comment = Lang(", 写入有效数据块数目共 ", "Valid data blocks ") & validBlockCount.ToString
            comment = comment & Lang(", 合计 ", ", total ") & opPageCount.ToString
            ReportSuccess(Lang("编程成功", "Program success"), Lang("编程器件成功", "Program device success.") & comment)
            Return True

        Catch ex As Exception
            ' Any exception drops every socket, logs the full exception text as an alarm, and
            ' fails the run.
            mRep.Md = 0
            ReportAlarm(ex.ToString, False)
            ReportError(Lang("编程错误", "Program Error"), Lang("编程器件错误", "Program device error") & "(EWP1FF)!")
            Return False
        End Try

    End Function

#End Region

#End Region

End Class
