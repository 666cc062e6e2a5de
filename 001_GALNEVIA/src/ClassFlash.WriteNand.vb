Imports UP2013Module

Partial Friend Class ClassFlash

    '****************************************************************************
    '函 数 名:WriteNand
    '功能说明:将缓存中的数据编程到NAND芯片相应的页、块地址中
    '参数说明:verifybyblock=逐块校验, accessuserblocks空闲空间
    '返 回 值:返回是否成功
    '****************************************************************************
    Private Function WriteNand(verifyByBlock As Boolean, AccessUserBlocks As Boolean) As Boolean

        ' Per-adapter state lives in arrays indexed 0 to mDev.Md - 1. Masks such as mRep.Md,
        ' Flag_Write_Byte, Rmd and BetRmd hold one bit per adapter, with bit value 2^AdNo, so
        ' adapter 2 is bit value 4.
        Dim rp, BitsOfChip, AdNo, ix, mGProg As Integer
        Dim AddrAddr As Long
        Dim xRes As ModuleDLL.gRes
        Dim Ad As Integer
        Dim SizeNand As Integer
        Dim SizeNandMain As Integer
        Dim SizeNandSpare As Integer
        Dim SizeNandPage As Integer
        Dim SizeNandBlock As Integer
        Dim SizeNandBlockSum As Integer
        Dim SizeNandBlockPerPage As Integer
        Dim BetRmd As Integer
        Dim x As Integer
        Dim BadBlockMark() As Integer
        Dim OldMd As Integer
        Dim SwByte, SwBit As Integer
        Dim AddrPage() As Long, AddrTotal() As Long, RamAddrTotal() As Long
        Dim SpareLen, PageLen, BlockLen, MyBlock2 As Integer
        Dim Flag_Write_Byte, BadBlockMax As Integer
        Dim WriteBlankBlock As Boolean
        Dim ptrBadBlock() As ArrayList
        Dim Flag_Write_Blank As ArrayList
        Dim VerifyStr As String
        Dim BytesInOnePage() As Byte
        Dim PagesErase() As Byte


        '\\读取器件参数
        Ad = 0
        ' All sizes come from device index 0 (Ad). The buffer file Buffer0.buf is picked from the
        ' same index, so one stream feeds every adapter.
        SizeNand = mDev.BwNand(Ad)
        SizeNandMain = mDev.SizeNandMain(Ad)
        SizeNandSpare = mDev.SizeNandSpare(Ad)
        SizeNandPage = mDev.SizeNandPage(Ad)
        SizeNandBlock = mDev.SizeNandBlock(Ad)
        SizeNandBlockSum = mDev.SizeNandBlockSum(Ad)
        ' Integer division: a 131072-byte block with 2048-byte pages gives 64.
        SizeNandBlockPerPage = SizeNandBlock \ SizeNandPage

        ' Flag_Write_Byte becomes the mask of adapters that write the current block. The value set
        ' here is replaced at ReStart on the first pass, because WriteBlankBlock is True by then.
        Flag_Write_Byte = SizeNandBlock
        ReDim BytesInOnePage(SizeNandBlock - 1)
        ReDim PagesErase(SizeNandPage - 1)

        ReDim BadBlockMark(mDev.Md - 1), AddrPage(mDev.Md - 1), AddrTotal(mDev.Md - 1), RamAddrTotal(mDev.Md - 1)

        SwByte = mAppIni.SwByte
        SwBit = mAppIni.SwBit
        ' When StopBySwapBits is set, SwBit is forced to 0 before it appears in the start message
        ' and is passed to VerifyNand. SwByte is passed unchanged.
        If mAppIni.StopBySwapBits = True Then SwBit = 0
        SpareLen = SizeNandSpare
        PageLen = SizeNandPage
        BlockLen = SizeNandBlock
        VerifyStr = ""
        If verifyByBlock Then
            VerifyStr &= Lang(", 逐块校验", ", Verify block-by-block")
        End If
        ReportStart(Lang("正在编程", "Programing"), Lang("正在编程器件", "Programing device") & CalcAdNo(mRep.Md, False) & VerifyStr & "," & SwBit.ToString & "/" & SwByte.ToString & " ...")
        Dim settimeout2 As Integer
        ' The timeout grows with block size. With PulseNand 100 and a 131072-byte block, 13107200
        ' \ 20000 = 655, and adding 3000 gives 3655.
        settimeout2 = (mOpt.PulseNand * mDev.SizeNandBlock(0)) \ 20000 + 3000
        xRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, settimeout2)

        ' The active-adapter mask is sent to the programmer before any partition is processed. For
        ' NAND-type devices, chip enable 0 is selected next.
        xRes = clsDll.SetMd(mRep.Md)
        '20110115, 增加单NAND选通
        If UCase(mDev.types) = "NAND" Then xRes = clsDll.SelectCeNand(0)
        ' BadBlockMax is reused below as the mask of adapters whose block write failed. It is
        ' cleared again before each post-write check.
        BadBlockMax = 0

        '\\打开缓存
        Dim FsBin As New IO.FileStream(mOpt.BufferPath & "\Buffer" & Ad.ToString & ".buf", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        ' The buffer stream is opened before this Try, so a failure to open it is not handled by
        ' the Catch below. Each early exit inside closes the stream itself.
        Try
            Dim NandStr As String = ""
            Dim prog, PartNo, PartIndex, BytesInLeft, BlockStart, BlockEnd, UserBlock, SpareBlock, BlockBadMax As Integer
            Dim strlist() As String
            Dim w() As ArrayList
            ' ptrBadBlock(AdNo) collects hex numbers of known-bad chip blocks that were skipped or
            ' ignored. w(AdNo) is passed to WriteNandBadBlockMark and later reported as newly
            ' marked blocks. Flag_Write_Blank collects blank buffer blocks; all three are
            ' summarized after the last partition.
            ReDim ptrBadBlock(mDev.Md - 1), w(mDev.Md - 1)
            Flag_Write_Blank = New ArrayList
            For AdNo = 0 To mDev.Md - 1
                ptrBadBlock(AdNo) = New ArrayList
                w(AdNo) = New ArrayList
            Next
            ' mPart is a flat table of six integers per partition: first chip block, last chip
            ' block, user block count, spare count, bad-block limit and the buffer block to start
            ' from. A trailing incomplete group is dropped by the integer division.
            PartNo = mPart.Length \ 6 - 1
            For PartIndex = 0 To PartNo
                BlockStart = mPart(0 + 6 * PartIndex)
                BlockEnd = mPart(1 + 6 * PartIndex)
                UserBlock = mPart(2 + 6 * PartIndex)
                SpareBlock = mPart(3 + 6 * PartIndex)
                BlockBadMax = mPart(4 + 6 * PartIndex)
                MyBlock2 = mPart(5 + 6 * PartIndex)
                ' With BadBlockMaxByPart set, the limit from the partition table is replaced by a
                ' per-partition value from the settings, indexed by partition number.
                If mAppIni.BadBlockMaxByPart Then BlockBadMax = mAppIni.BadBlockMaxCoundByPart(PartIndex)
                ' A partition with no user blocks writes nothing and only raises an alarm.
                If UserBlock = 0 Then
                    ReportAlarm("Skip blank partition #" & ModuleCommon.AddPre00((PartIndex + 1).ToString) & ", block " & BlockStart.ToString & " - " & BlockEnd.ToString & ", none data block.", False)
                    GoTo nextpart
                End If
                ' BytesInLeft counts buffer blocks consumed in this partition, whether written or
                ' skipped as blank. Reaching UserBlock ends the partition.
                BytesInLeft = 0
                ' Every adapter starts at the partition's first chip block with a fresh bad-block
                ' count. AddrTotal is the chip byte address handed to the DLL.
                For ix = 0 To mDev.Md - 1
                    BadBlockMark(ix) = 0
                    AddrPage(ix) = BlockStart

                    AddrTotal(ix) = CLng(BlockStart) * SizeNandBlock
                    RamAddrTotal(ix) = CLng(BlockStart) * BlockLen
                Next
                ' WriteBlankBlock True means a normal pass. It is False only while re-running a
                ' block for the adapters returned in OldMd by WriteNandBadBlockMark.
                WriteBlankBlock = True
ReStart:
                ' Progress is the current buffer block as a percentage of the chip's block count,
                ' so block 512 of 2048 gives 25. It is reported only when the value changes.
                prog = CInt(MyBlock2 * 100 / SizeNandBlockSum)
                If mGProg <> prog Then mGProg = prog : mRep.Prog = prog : Report()
                ' On a normal pass every adapter still in mRep.Md may write this block. On a
                ' retry, the mask taken from OldMd is kept.
                If WriteBlankBlock Then Flag_Write_Byte = mRep.Md
                ' Mode 2 keeps the data on the same chip block and just leaves a bad block
                ' unwritten on that adapter. Modes 0 and 1 move the adapter forward to its next
                ' good block, which shifts all its later data.
                Select Case mAppIni.SkipBadBlockMode
                    Case 2
                        For AdNo = 0 To mDev.Md - 1

                            BitsOfChip = 2 ^ AdNo
                            If (Flag_Write_Byte And BitsOfChip) = 0 Then Continue For
                            rp = AddrPage(AdNo)

                            AddrTotal(AdNo) = CLng(rp) * SizeNandBlock
                            RamAddrTotal(AdNo) = CLng(rp) * BlockLen

                            ' mBBT holds SizeNandBlockSum entries per adapter, one table after
                            ' another. Adapter 1, block 5 of a 2048-block chip is entry 2053; a
                            ' nonzero entry means bad.
                            If mBBT(AdNo * SizeNandBlockSum + rp) > 0 Then
                                ' Only this block's write mask loses the bit; mRep.Md keeps it, so
                                ' the adapter takes part again from the next block.
                                Flag_Write_Byte = Flag_Write_Byte And (&HFF - BitsOfChip)
                                BadBlockMark(AdNo) += 1
                                ptrBadBlock(AdNo).Add(Hex(rp))
                                If mRep.MassMode = True Then
                                    SaveLogSite(mRep.AppId, "适配器#" & (AdNo + 1).ToString & ": 忽略坏块, 在块 " & rp & "(" & Hex(rp) & "h).")
                                Else
                                    SaveLogNormal("适配器#" & (AdNo + 1).ToString & ": 忽略坏块, 在块 " & rp & "(" & Hex(rp) & "h).")
                                End If
                                ' The summary alarm fires once, when the third bad block is
                                ' recorded; later ones only go to the log.
                                If ptrBadBlock(AdNo).Count = 3 Then ReportAlarm(AdNo, "忽略坏块, 在块 " & ptrBadBlock(AdNo)(0).ToString & "h," & ptrBadBlock(AdNo)(1).ToString & "h," & ptrBadBlock(AdNo)(2).ToString & "h...", False)
                                '20110127 增加使能坏块计数与不计数
                            End If
                            ' Exceeding the limit removes the adapter from mRep.Md for the rest of
                            ' the run. When no adapter remains, the whole function fails.
                            If BadBlockMark(AdNo) > BlockBadMax Then
                                Flag_Write_Byte = Flag_Write_Byte And (&HFF - BitsOfChip)
                                mRep.Md = mRep.Md And (&HFF - BitsOfChip)
                                ReportError(AdNo, "编程错误", "编程错误(EWP043), 在块 " & rp.ToString & "(" & Hex(rp) & "h), 坏块超限(" & BadBlockMark(AdNo) & "/" & ptrBadBlock(AdNo).Count & ">" & BlockBadMax.ToString & ")!")
                                If mRep.Md = 0 Then
                                    FsBin.Close()
                                    mRep.Md = 0
                                    ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP044)")
                                    WriteNand = False : Exit Function
                                End If
                                Exit For
                            End If
                        Next
                        '20110127不跳过坏块，遇到坏块就报警
                    Case Else '1 0
                        For AdNo = 0 To mDev.Md - 1
                            BitsOfChip = 2 ^ AdNo
                            If (Flag_Write_Byte And BitsOfChip) = 0 Then Continue For
                            rp = AddrPage(AdNo)
                            ' Scans forward from the adapter's current chip block to the partition
                            ' end. The first good block becomes its target and ends the scan, and
                            ' every bad block passed on the way counts against the limit.
                            For rp = rp To BlockEnd
                                If mBBT(AdNo * SizeNandBlockSum + rp) = 0 Then AddrPage(AdNo) = rp : AddrTotal(AdNo) = CLng(rp) * SizeNandBlock : RamAddrTotal(AdNo) = CLng(rp) * BlockLen : Exit For
                                BadBlockMark(AdNo) += 1
                                ptrBadBlock(AdNo).Add(Hex(rp))
                                If mRep.MassMode = True Then
                                    SaveLogSite(mRep.AppId, "适配器#" & (AdNo + 1).ToString & ": 跳过坏块, 在块 " & rp & "(" & Hex(rp) & "h/0x" & Hex(rp * mDev.SizeNandBlock(Ad)) & ").")
                                Else
                                    SaveLogNormal("适配器#" & (AdNo + 1).ToString & ": 跳过坏块, 在块 " & rp & "(" & Hex(rp) & "h/0x" & Hex(rp * mDev.SizeNandBlock(Ad)) & ").")
                                End If
                                If ptrBadBlock(AdNo).Count = 3 Then ReportAlarm(AdNo, "跳过坏块, 在块 " & ptrBadBlock(AdNo)(0).ToString & "h," & ptrBadBlock(AdNo)(1).ToString & "h," & ptrBadBlock(AdNo)(2).ToString & "h...", False)
                                If BadBlockMark(AdNo) > BlockBadMax Then
                                    Flag_Write_Byte = Flag_Write_Byte And (&HFF - BitsOfChip)
                                    mRep.Md = mRep.Md And (&HFF - BitsOfChip)
                                    ReportError(AdNo, "编程错误", "编程错误(EWP003), 在块 " & rp.ToString & "(" & Hex(rp) & "h), 所在分区" & (PartIndex + 1).ToString & " 坏块超限(" & BadBlockMark(AdNo) & "/" & ptrBadBlock(AdNo).Count & ">" & BlockBadMax.ToString & ")!")
                                    If mRep.Md = 0 Then
                                        FsBin.Close()
                                        mRep.Md = 0
                                        ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP004)")
                                        WriteNand = False : Exit Function
                                    End If
                                    Exit For
                                End If
                                ' The partition's last block is bad. Mode 1 drops the adapter.
                                ' Mode 0 drops it only when user blocks plus bad blocks exceed
                                ' mDBT_Count; otherwise the scan runs out and is handled after the
                                ' loop.
                                If rp = BlockEnd Then
                                    If mAppIni.SkipBadBlockMode = 1 Then
                                        Flag_Write_Byte = Flag_Write_Byte And (&HFF - BitsOfChip)
                                        mRep.Md = mRep.Md And (&HFF - BitsOfChip)
                                        ReportError(AdNo, "编程错误", "编程错误(EWP013), 在块 " & rp.ToString & "(" & Hex(rp) & "h), 芯片所在分区" & (PartIndex + 1).ToString & " 末块(" & Hex(rp) & "h)为坏块, 已没空闲块写入数据块(" & Hex(MyBlock2) & "h)!")
                                        If mRep.Md = 0 Then
                                            FsBin.Close()
                                            mRep.Md = 0
                                            ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP014)")
                                            WriteNand = False : Exit Function
                                        End If
                                        Exit For
                                    End If
                                    If mAppIni.SkipBadBlockMode = 0 Then
                                        If UserBlock + BadBlockMark(AdNo) > mDBT_Count Then
                                            Flag_Write_Byte = Flag_Write_Byte And (&HFF - BitsOfChip)
                                            mRep.Md = mRep.Md And (&HFF - BitsOfChip)
                                            ReportError(AdNo, Lang("编程错误", "Program Error"), "编程错误(EWP023), 在块 " & rp.ToString & "(" & Hex(rp) & "h), 末块(" & Hex(rp) & "h)为坏块，并且坏块数目共 " & ptrBadBlock(AdNo).Count.ToString & "块, 已没空闲块写入有效数据块(共 " & mDBT_Count.ToString & "块)!")
                                            If mRep.Md = 0 Then
                                                FsBin.Close()
                                                mRep.Md = 0
                                                ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP024)")
                                                WriteNand = False : Exit Function
                                            End If
                                            Exit For
                                        End If
                                    End If
                                End If

                                '\\存在好块必须保证烧录的功能
                                If mAppIni.StopByGoodBlocks And (rp >= mAppIni.GoodBlockStart(0) And rp <= mAppIni.GoodBlockEnd(0)) Then
                                    ' With StopByGoodBlocks set, a bad block inside
                                    ' GoodBlockStart(0) to GoodBlockEnd(0) drops the adapter even
                                    ' when the bad-block limit has not been reached.
                                    Flag_Write_Byte = Flag_Write_Byte And (&HFF - BitsOfChip)
                                    mRep.Md = mRep.Md And (&HFF - BitsOfChip)
                                    ReportError(AdNo, Lang("编程错误", "Program Error"), "适配器#" & (AdNo + 1).ToString & ": 编程错误(EWP001), 在块 " & rp.ToString & "(" & Hex(rp) & "h), 位于 [必须保证好块的区域]!")
                                    If mRep.Md = 0 Then
                                        FsBin.Close()
                                        mRep.Md = 0
                                        ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP002)")
                                        WriteNand = False : Exit Function
                                    End If
                                    Exit For
                                End If
                            Next
                            ' rp ends above BlockEnd only when the scan found no good block, so
                            ' this adapter writes nothing more for this block. On a normal pass,
                            ' once no adapter is left, the partition is abandoned. NextBlock and
                            ' nextpart mark the same place.
                            If rp > BlockEnd Then
                                Flag_Write_Byte = Flag_Write_Byte And (&HFF - BitsOfChip)
                                If Flag_Write_Byte = 0 And WriteBlankBlock Then GoTo NextBlock
                            End If
                        Next

                End Select
                ' When blank blocks are not to be written, a buffer block whose mParData00FF01
                ' entry is 255 is recorded and counted as consumed. The buffer index and every
                ' active adapter's chip block then advance by one without programming.
                If mAppIni.WriteBlankBlock = False Then
                    If mParData00FF01(MyBlock2) = 255 Then
                        Flag_Write_Blank.Add(Hex(MyBlock2))
                        BytesInLeft += 1
                        If BytesInLeft = UserBlock Then GoTo nextpart
                        MyBlock2 += 1
                        ' Stops the partition once the buffer index reaches the chip's block
                        ' count.
                        If MyBlock2 = SizeNandBlockSum Then ReportAlarm("Ignore blank block in last block " & MyBlock2.ToString & "(" & Hex(MyBlock2) & "h).", False) : GoTo nextpart
                        For AdNo = 0 To mDev.Md - 1
                            If (mRep.Md And CInt(2 ^ AdNo)) = 0 Then Continue For
                            AddrPage(AdNo) += 1
                            If AddrPage(AdNo) >= SizeNandBlockSum Then
                                ' Running past the chip's last block is fatal in mode 1. In the
                                ' other modes, the bit held in BitsOfChip is cleared from the
                                ' write mask, and the partition ends when the mask is empty.
                                If mAppIni.SkipBadBlockMode = 1 Then FsBin.Close() : mRep.Md = 0 : ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP009)") : WriteNand = False : Exit Function
                                Flag_Write_Byte = Flag_Write_Byte And (&HFF - BitsOfChip)
                                If Flag_Write_Byte = 0 Then GoTo nextpart
                            End If
                        Next
                        GoTo ReStart
                    End If
                End If

                WriteBlankBlock = True
                If Flag_Write_Byte > 0 Then
                    ' Programs one block from buffer offset MyBlock2 * SizeNandBlock into each
                    ' masked adapter at its own AddrTotal address. Afterwards mRep.Rmd is read as
                    ' a mask in which a set bit means that adapter's write succeeded.
                    xRes = clsDll.WriteNand(FsBin, CLng(MyBlock2) * SizeNandBlock, AddrTotal, SizeNandBlock, SizeNandPage, Flag_Write_Byte, mRep.Rmd)
                    If isCancel(xRes, "ECM022") Then
                        FsBin.Close()
                        WriteNand = False : Exit Function
                    End If
                    ' A result of 2 is accepted the same as 1. Any other result aborts the whole
                    ' run, not just one adapter.
                    If xRes = 2 Then xRes = 1
                    If xRes <> 1 Then
                        FsBin.Close()
                        mRep.Md = 0
                        ReportError(AdNo, Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program Failed") & "(EWP005), Buffer block " & MyBlock2.ToString & "(" & Hex(MyBlock2) & "h), Address " & Hex(MyBlock2 * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) & "h(x" & mDev.BwNand(0) & ").")
                        WriteNand = False : Exit Function
                    End If
                    ' With block verification, each masked adapter whose Rmd bit is clear is
                    ' collected into BadBlockMax so its block can be marked. Without verification
                    ' such failures are not acted on here.
                    BadBlockMax = 0
                    For AdNo = 0 To mDev.Md - 1
                        BitsOfChip = 2 ^ AdNo
                        If (Flag_Write_Byte And BitsOfChip) = 0 Then Continue For
                        If (mRep.Rmd And BitsOfChip) > 0 Then Continue For
                        If verifyByBlock Then
                            ReportAlarm(AdNo, "Will be mark new bad block " & AddrPage(AdNo).ToString & "(" & Hex(AddrPage(AdNo)) & "h)", False) : BadBlockMax = BadBlockMax Or BitsOfChip
                        End If
                    Next
                    ' Without verification the block is done, so the buffer index and every active
                    ' adapter advance by one and the loop restarts.
                    If verifyByBlock = False Then
                        BytesInLeft += 1
                        If BytesInLeft = UserBlock Then GoTo nextpart
                        MyBlock2 += 1
                        For AdNo = 0 To mDev.Md - 1
                            If (mRep.Md And CInt(2 ^ AdNo)) = 0 Then Continue For
                            AddrPage(AdNo) += 1
                            If AddrPage(AdNo) >= SizeNandBlockSum Then
                                If mAppIni.SkipBadBlockMode = 1 Then FsBin.Close() : mRep.Md = 0 : ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP008)") : WriteNand = False : Exit Function
                                Flag_Write_Byte = Flag_Write_Byte And (&HFF - BitsOfChip)
                                If Flag_Write_Byte = 0 Then GoTo nextpart
                            End If
                        Next
                        GoTo ReStart
                    End If
                    AddrAddr = CLng(MyBlock2) * SizeNandBlock

                    ' Reads back the same block from each masked adapter at the same addresses,
                    ' passing the swap settings. BetRmd is then compared as the mask of adapters
                    ' that passed.
                    xRes = clsDll.VerifyNand(FsBin, AddrAddr, AddrTotal, SizeNandBlock, SizeNandPage, Flag_Write_Byte, BetRmd, SwBit, SwByte)
                    If isCancel(xRes, "ECM023") Then
                        FsBin.Close()
                        mRep.Md = 0
                        WriteNand = False : Exit Function
                    End If
                    If xRes <> 1 Then
                        FsBin.Close()
                        mRep.Md = 0
                        ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP009), Buffer block " & MyBlock2.ToString & "(" & Hex(MyBlock2) & "h), Address " & Hex(MyBlock2 * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) & "h(x" & mDev.BwNand(0) & ")")
                        WriteNand = False : Exit Function
                    End If
                    ' The expected pass mask is the write mask minus write failures. For example,
                    ' mask 7 with adapter 1 failing (BadBlockMax 2) expects BetRmd 5. Any
                    ' mismatch, or any write failure, hands the block to WriteNandBadBlockMark.
                    If BetRmd <> (Flag_Write_Byte Xor BadBlockMax) Or BadBlockMax > 0 Then
                        OldMd = 0
                        ' WriteNandBadBlockMark receives the adapters' chip blocks, the write
                        ' mask, the verify result and the list array w. A False return aborts the
                        ' whole run.
                        If WriteNandBadBlockMark(Ad, AddrPage, Flag_Write_Byte, BetRmd, OldMd, w) = False Then mRep.Md = 0 : FsBin.Close() : WriteNand = False : Exit Function
                        ' A nonzero OldMd names the adapters that must write this same buffer
                        ' block again. MyBlock2 is not advanced, and WriteBlankBlock False keeps
                        ' that mask at ReStart.
                        If OldMd > 0 Then Flag_Write_Byte = OldMd : WriteBlankBlock = False : GoTo ReStart
                    End If
                End If
                ' Reached after a clean verify, or when no adapter was eligible to write. Either
                ' way the block counts as consumed and all positions advance.
                If WriteBlankBlock Then
                    BytesInLeft += 1
                    If BytesInLeft = UserBlock Then GoTo nextpart
                    MyBlock2 += 1
                    For AdNo = 0 To mDev.Md - 1
                        If (mRep.Md And CInt(2 ^ AdNo)) = 0 Then Continue For
                        AddrPage(AdNo) += 1
                        If AddrPage(AdNo) >= SizeNandBlockSum Then
                            If mAppIni.SkipBadBlockMode = 1 Then FsBin.Close() : mRep.Md = 0 : ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP010)") : WriteNand = False : Exit Function
                            Flag_Write_Byte = Flag_Write_Byte And (&HFF - BitsOfChip)
                            If Flag_Write_Byte = 0 Then GoTo nextpart
                        End If
                    Next
                End If
                ' Each pass through ReStart handles one buffer block. The partition ends only
                ' through a jump to nextpart or NextBlock.
                GoTo ReStart

NextBlock:
nextpart:
            Next
            ' The reports below run after every partition has been processed, and cover only
            ' adapters still in mRep.Md.
            FsBin.Close()

            ReDim strlist(0)
            For AdNo = 0 To mDev.Md - 1
                If mRep.Md And CInt(2 ^ AdNo) Then
                    If ptrBadBlock(AdNo) IsNot Nothing Then
                        If ptrBadBlock(AdNo).Count > 0 Then
                            Ad = ptrBadBlock(AdNo).Count - 1
                            ReDim strlist(Ad)
                            For x = 0 To Ad
                                strlist(x) = ptrBadBlock(AdNo)(x).ToString & "h"
                            Next
                            ' Long lists are cut to the first eight entries, an ellipsis and the
                            ' last entry. A list of 12 shows entries 1 to 8 and then 12.
                            If ptrBadBlock(AdNo).Count > 10 Then
                                NandStr = String.Join(",", strlist, 0, 8) & "..." & ptrBadBlock(AdNo)(ptrBadBlock(AdNo).Count - 1).ToString & "h."
                            Else
                                NandStr = String.Join(",", strlist) & "."
                            End If
                            ' The wording follows the mode: mode 2 ignored bad blocks in place,
                            ' while the other modes skipped past them.
                            If mAppIni.SkipBadBlockMode = 2 Then
                                ReportAlarm("适配器#" & (AdNo + 1).ToString & ": 忽略芯片坏块数目共 " & ptrBadBlock(AdNo).Count.ToString & "块: " & NandStr, False)
                            Else
                                ReportAlarm("适配器#" & (AdNo + 1).ToString & ": 跳过芯片坏块数目共 " & ptrBadBlock(AdNo).Count.ToString & "块: " & NandStr, False)
                            End If
                        End If
                    End If
                End If
            Next
            ' Same listing for the blocks collected in w during verification.
            For AdNo = 0 To mDev.Md - 1
                If mRep.Md And CInt(2 ^ AdNo) Then
                    If w(AdNo) IsNot Nothing Then
                        If w(AdNo).Count > 0 Then
                            Ad = w(AdNo).Count - 1
                            ReDim strlist(Ad)
                            For x = 0 To Ad
                                strlist(x) = w(AdNo)(x).ToString & "h"
                            Next
                            If w(AdNo).Count > 10 Then
                                NandStr = String.Join(",", strlist, 0, 8) & "..." & w(AdNo)(w(AdNo).Count - 1).ToString & "h."
                            Else
                                NandStr = String.Join(",", strlist) & "."
                            End If

                            ReportAlarm("适配器#" & (AdNo + 1).ToString & ": 标志芯片新坏块数目共 " & w(AdNo).Count.ToString & "块: " & NandStr, False)
                        End If
                    End If
                End If
            Next

            ' Blank buffer blocks are reported once for all adapters, since every adapter skipped
            ' them alike.
            If Flag_Write_Blank IsNot Nothing Then
                If Flag_Write_Blank.Count > 0 Then
                    Ad = Flag_Write_Blank.Count - 1
                    ReDim strlist(Ad)
                    For x = 0 To Ad
                        strlist(x) = Flag_Write_Blank(x).ToString & "h"
                    Next
                    If Flag_Write_Blank.Count > 10 Then
                        NandStr = String.Join(",", strlist, 0, 8) & "..." & Flag_Write_Blank(Flag_Write_Blank.Count - 1).ToString & "h."
                    Else
                        NandStr = String.Join(",", strlist) & "."
                    End If
                    ReportAlarm("忽略空白块数目共 " & Flag_Write_Blank.Count.ToString & "块: " & NandStr, False)

                End If
            End If


            ReportSuccess(Lang("编程成功", "Program success"), Lang("编程器件成功", "Program device success."))
            WriteNand = True
        Catch ex As Exception
            ' Any exception during programming fails every adapter. The exception text is raised
            ' as an alarm before the generic error.
            If FsBin IsNot Nothing Then FsBin.Close()
            mRep.Md = 0
            ReportAlarm(ex.ToString, False)
            ReportError(Lang("编程错误", "Program Error"), Lang("编程器件错误", "Program device error") & "(EWP0FF)!")
            WriteNand = False : Exit Function
        End Try

    End Function
End Class
