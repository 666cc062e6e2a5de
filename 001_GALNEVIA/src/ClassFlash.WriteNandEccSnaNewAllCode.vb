Imports System.IO
Imports UP2013Module
Imports UP2013DLL

Partial Friend Class ClassFlash
    '
    '
    '

    ''' <summary>
    ''' Programs Buffer0.buf into the sockets set in mRep.Md, partition by partition and one logical
    ''' block at a time, with each socket at its own physical block. A socket that fails is cleared
    ''' from mRep.Md and the run goes on. The result is False once no socket is left, and also on
    ''' cancel, on a failed DLL call or on any exception.
    ''' </summary>
    Private Function WriteNAND_ECC_SNA_NewAllCode_20220608(ByVal verifyByBlock As Boolean, ByVal AccessUserBlocks As Boolean) As Boolean
        '
        Dim blockRate As Integer, DeviceMd As Integer, readSta As Integer, DataBlocks As Integer
        Dim reportStr As String = ", " & ModuleOption.gBbmName(mAppIni.SkipBadBlockMode)
        If verifyByBlock Then reportStr &= Lang(", 逐块校验", ", Verify Block-by-block")
        If mAppIni.StopBySwapBits Then reportStr &= Lang(", 禁用比特反转", ", Disable Bit Inversion")
        ' Report Start
        ReportStart("正在编程", "正在编程器件" & CalcAdNo(mRep.Md, False) & reportStr & " ...")
        ReportStart(Lang("正在编程", "Programing"), Lang("正在编程器件", "Programing device") & CalcAdNo(mRep.Md, False) & reportStr & ", SNA ...")

        '=================================================================================
        ' SET BLOCK TIME OUT AND SET DEVICE
        Dim blockTimeout As Integer = CInt(mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000)
        Dim mRes As ModuleDLL.gRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, blockTimeout)
        mRes = clsDll.SetMd(mRep.Md)
        '
        ' Check Device Supports
        If UCase(mDev.Types) = "NAND" Then mRes = clsDll.SelectCeNand(0)
        '
        Dim i As Integer, blockRaten1 As Integer, md As Integer, pageMdByBlk As Integer
        Dim keepMd As Integer, verifyMd As Integer, newBadBlockForOnePass As Integer, cePass As Integer
        Dim pageBitwidth As Integer, pageBytesMain As Integer, pageBytesSpare As Integer, pageBytes As Integer
        Dim blockPages As Integer, blockPagesEach As Integer, blocksum As Integer, mdCeStart As Integer, blockLogic As Integer
        '
        '=================================================================================
        ' DEFINE ARRAY VARIABLES and SET THEM
        Dim mdPos(mDev.Md - 1) As Long         ' block start md
        Dim mdPose(mDev.Md - 1) As Long        ' chip actual md start
        Dim chipMdPos(mDev.Md - 1) As Long     ' data page start md
        Dim chipAdr As Long
        Dim blockLength As Integer
        Dim alarmStr As String = ""
        Dim badBlockCount(mDev.Md - 1) As Integer
        Dim newBadBlockMds(mDev.Md - 1) As Integer
        ' newBadBlockAdrs holds the blocks that were skipped or ignored. newBadBlockAdrAll is
        ' handed to WriteNandBadBlockMark and feeds the marking summary.
        Dim newBadBlockAdrs(mDev.Md - 1) As ArrayList, newBadBlockAdrAll(mDev.Md - 1) As ArrayList
        Dim ff00Blocks As New ArrayList                          ' block value array
        Dim mBadAddressFlag As Boolean
        Dim skipBadBlockNewSway As Integer, swapb1 As Integer, blockBytesByOnce As Integer, blockBytes As Integer
        Dim datBufRead() As Byte, datBufVerify() As Byte
        Dim BufferFile As FileStream
        '
        For md = 0 To mDev.Md - 1
            badBlockCount(md) = 0
            newBadBlockAdrs(md) = New ArrayList ' block value array : unequal amount
            newBadBlockAdrAll(md) = New ArrayList ' block value array : unequal amount
        Next

        ' PARAMETERS : NAND FLASH
        newBadBlockForOnePass = 0
        cePass = 0
        pageBitwidth = mDev.BwNand(cePass)
        pageBytesMain = mDev.SizeNandMain(cePass)
        pageBytesSpare = mDev.SizeNandSpare(0)
        pageBytes = mDev.SizeNandPage(cePass)
        blockPages = mDev.SizeNandBlock(cePass)
        blocksum = mDev.SizeNandBlockSum(cePass)
        ' SizeNandBlock holds bytes per block including spare, so this gives pages per block, e.g.
        ' 135168 \ 2112 = 64.
        blockPagesEach = blockPages \ pageBytes        ' pages in block
        blockLength = blockPages
        '
        skipBadBlockNewSway = mAppIni.SwByte
        swapb1 = mAppIni.SwBit
        ' With StopBySwapBits set, VerifyNand gets 0 in place of SwBit.
        If mAppIni.StopBySwapBits Then swapb1 = 0
        blockBytesByOnce = pageBytesMain
        ' Only main-area bytes are sent to the chip, e.g. 2048 * 64 = 131072 per block. Spare
        ' bytes in the buffer file are never written.
        blockBytes = pageBytesMain * blockPagesEach
        datBufRead = New Byte(blockBytes - 1) {}             ' write out
        datBufVerify = New Byte(blockBytesByOnce - 1) {}      ' one page from buffer
        '
        Dim PartStartBlock As Integer, PartEndBlock As Integer, PartValidBlock As Integer
        Dim needExchange As Integer, badBlockMaxCound As Integer, mdCurrent As Integer
        Dim eccCount As Integer
        Dim ff00Block0() As String
        Try
            ' read and verify and program by block
            BufferFile = New FileStream(mOpt.BufferPath & "\Buffer0.buf", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            ' A trailing group of fewer than six integers is ignored.
            For mdCurrent = 0 To mPart.Length \ 6 - 1
                PartStartBlock = mPart(6 * mdCurrent)
                PartEndBlock = mPart(1 + 6 * mdCurrent)
                PartValidBlock = mPart(2 + 6 * mdCurrent)
                '
                needExchange = mPart(3 + 6 * mdCurrent)
                badBlockMaxCound = mPart(4 + 6 * mdCurrent)
                ' The per-partition setting replaces the limit taken from mPart. Only the skip
                ' modes compare against it.
                If mAppIni.BadBlockMaxByPart Then badBlockMaxCound = mAppIni.BadBlockMaxCoundByPart(mdCurrent)
                ' A partition with no valid blocks is skipped without moving any socket position.
                If PartValidBlock = 0 Then
                    ReportAlarm("Skip blank partition #" & AddPre00((1 + mdCurrent).ToString) & ", block " & PartStartBlock.ToString & " - " & PartEndBlock.ToString & ", none data block.", False)
                    Continue For
                End If
                '
                ' initial value for each partition
                For md = 0 To mDev.Md - 1
                    newBadBlockMds(md) = 0
                    ' Every socket restarts at the partition start, so skipped bad blocks never
                    ' push data into the next partition.
                    mdPos(md) = PartStartBlock ' at each block program address & page address
                    chipMdPos(md) = CLng(PartStartBlock) * blockBytes ' for partition bad block reallocated look for
                Next
                blockLogic = PartStartBlock
                ' DataBlocks is counted per partition and includes blank blocks that were left
                ' out.
                DataBlocks = 0
                mBadAddressFlag = True
                ' Loop program until data end or device end
                Do
                    ' Progress is measured against the whole device, not the partition. For
                    ' example, logical block 512 of 2048 gives 25. Report runs only when the
                    ' percentage changes.
                    blockRaten1 = CInt(blockLogic * 100 / blocksum)
                    If blockRate <> blockRaten1 Then
                        blockRate = blockRaten1
                        mRep.Prog = blockRate
                        Report()
                    End If
                    ' A fresh logical block starts from every socket still alive. During a retry
                    ' after new bad block marking, DeviceMd keeps only the sockets that must
                    ' rewrite.
                    If mBadAddressFlag Then DeviceMd = mRep.Md
                    ' Byte offset of the logical block in the buffer file, which holds full pages
                    ' including spare.
                    chipAdr = CLng(blockLogic) * blockPages
                    '
                    Select Case mAppIni.SkipBadBlockMode
                        Case 2 ' Ignore Bad Block
                            For md = 0 To mDev.Md - 1
                                ' Bit md of DeviceMd, mRep.Md and mRep.Rmd stands for socket md.
                                ' Clearing a bit with &HFF minus the bit keeps only bits 0 to 7.
                                pageMdByBlk = 2 ^ md
                                If (DeviceMd And pageMdByBlk) = 0 Then Continue For
                                mdCeStart = CInt(mdPos(md))
                                mdPose(md) = mdCeStart
                                chipMdPos(md) = CLng(mdCeStart) * blockBytes
                                ' Ignore mode writes no replacement block. A socket whose block at
                                ' this position is bad leaves DeviceMd for this block only and
                                ' stays in mRep.Md.
                                If mBBT(md * blocksum + mdCeStart) > 0 Then
                                    DeviceMd = DeviceMd And (&HFF - pageMdByBlk)
                                    newBadBlockMds(md) += 1
                                    badBlockCount(md) += 1
                                    ' add bad address
                                    newBadBlockAdrs(md).Add(mdCeStart.ToString)
                                    reportStr = "Block " & mdCeStart & "(" & Hex(mdCeStart) & "h), Address 0x" & Hex(chipAdr) & "."
                                    ' The first nine bad blocks each raise an alarm. Later ones go
                                    ' only to the log, and the tenth adds one summary alarm
                                    ' listing entries 1, 2, 9 and 10.
                                    If newBadBlockAdrs(md).Count <= 9 Then
                                        ReportAlarm(md, Lang("忽略坏块, ", "Ignore bad block, ") & reportStr, False)
                                    Else
                                        ReportSaveLog(Lang("适配器", "Socket") + "#" + (md + 1).ToString + ": " + Lang("忽略坏块, ", "Ignore bad block, ") & reportStr, True, False)
                                        If newBadBlockAdrs(md).Count = 10 Then ReportAlarm(md, Lang("忽略更多坏块, ", "Ignore more bad block, ") & newBadBlockAdrs(md)(0).ToString & ", " & newBadBlockAdrs(md)(1).ToString & " ... " & newBadBlockAdrs(md)(8).ToString & ", " & newBadBlockAdrs(md)(9).ToString & " ...", False)
                                    End If
                                End If
                                ' A bad block inside GoodBlockStart(0) to GoodBlockEnd(0) fails
                                ' the socket for the whole run.
                                If mAppIni.StopByGoodBlocks And mBBT(md * blocksum + mdCeStart) > 0 And mdCeStart >= mAppIni.GoodBlockStart(0) And mdCeStart <= mAppIni.GoodBlockEnd(0) Then
                                    DeviceMd = DeviceMd And (&HFF - pageMdByBlk)
                                    mRep.Md = mRep.Md And (&HFF - pageMdByBlk)
                                    ' Block detail is added to the error only once the socket has
                                    ' more than three bad blocks.
                                    If badBlockCount(md) <= 3 Then
                                        reportStr = ""
                                    Else
                                        reportStr = ", " & reportStr
                                    End If
                                    ReportError(md, Lang("编程错误", "Program Error"), Lang("编程器件错误", "Program device error") & "(EWNB006)！芯片坏块(" & Hex(mdCeStart) & "h) 位于 [必须保证好块的区域]!" & reportStr)
                                    ' When this was the last live socket, the whole run fails.
                                    If mRep.Md = 0 Then
                                        ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWNB007)")
                                        BufferFile.Close()
                                        Return False
                                    End If
                                    Exit For
                                End If
                                '
                                ' stop while bad block number greater than required MAximum
                                If mAppIni.StopByBadBlockCount And badBlockCount(md) > mAppIni.BadBlockMaxCound Then
                                    DeviceMd = DeviceMd And (&HFF - pageMdByBlk)
                                    mRep.Md = mRep.Md And (&HFF - pageMdByBlk)
                                    If badBlockCount(md) <= 3 Then
                                        reportStr = ""
                                    Else
                                        reportStr = ", " & reportStr
                                    End If
                                    ReportError(md, Lang("编程错误", "Program Error"), Lang("编程器件错误", "Program device error") & "(EWNB006)！芯片坏块数目(" & badBlockCount(md) & ") 已超过 [允许的坏块最大数目](" & mAppIni.BadBlockMaxCound & ")" & reportStr)
                                    If mRep.Md = 0 Then
                                        ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "EWNB007)")
                                        BufferFile.Close()
                                        Return False
                                    End If
                                    Exit For
                                End If
                            Next

                        Case Else ' skip bad block
                            For md = 0 To mDev.Md - 1
                                pageMdByBlk = 2 ^ md
                                If (DeviceMd And pageMdByBlk) = 0 Then Continue For
                                ' Scans forward from the current position to the first good block
                                ' in the partition. Every bad block passed on the way is counted
                                ' and reported.
                                For mdCeStart = CInt(mdPos(md)) To PartEndBlock
                                    ' skip all bad blocks in this device and reset all for new program block
                                    If mBBT(md * blocksum + mdCeStart) = 0 Then
                                        mdPos(md) = mdCeStart
                                        mdPose(md) = mdCeStart
                                        chipMdPos(md) = CLng(mdCeStart) * blockBytes
                                        Exit For
                                    End If
                                    ' this is a bad block
                                    newBadBlockMds(md) += 1
                                    badBlockCount(md) += 1
                                    ' add bad address
                                    newBadBlockAdrs(md).Add(mdCeStart.ToString)
                                    reportStr = "Block " & mdCeStart & "(" & Hex(mdCeStart) & "h), Address 0x" & Hex(chipAdr) & "."
                                    If newBadBlockAdrs(md).Count <= 9 Then
                                        ReportAlarm(md, Lang("跳过坏块, ", "Skip bad block, ") & reportStr, False)
                                    Else
                                        ReportSaveLog(Lang("适配器", "Socket") + "#" + (md + 1).ToString + ": " + Lang("跳过坏块, ", "Ignore bad block, ") & reportStr, True, False)
                                        If newBadBlockAdrs(md).Count = 10 Then ReportAlarm(md, Lang("跳过更多坏块, ", "Skip more bad block, ") & newBadBlockAdrs(md)(0).ToString & ", " & newBadBlockAdrs(md)(1).ToString & " ... " & newBadBlockAdrs(md)(8).ToString & ", " & newBadBlockAdrs(md)(9).ToString & " ...", False)
                                    End If
                                    If mAppIni.StopByGoodBlocks And mdCeStart >= mAppIni.GoodBlockStart(0) And mdCeStart <= mAppIni.GoodBlockEnd(0) Then
                                        DeviceMd = DeviceMd And (&HFF - pageMdByBlk)
                                        mRep.Md = mRep.Md And (&HFF - pageMdByBlk)
                                        If badBlockCount(md) <= 3 Then
                                            reportStr = ""
                                        Else
                                            reportStr = ", " & reportStr
                                        End If
                                        ReportError(md, Lang("编程错误", "Program Error"), Lang("编程器件错误", "Program device error") & "(EWNB006)！芯片坏块(" & Hex(mdCeStart) & "h) 位于 [必须保证好块的区域]!" & reportStr)
                                        If mRep.Md = 0 Then
                                            ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWNB007)")
                                            BufferFile.Close()
                                            Return False
                                        End If
                                        ' Exit For leaves only this socket's block scan, and the
                                        ' socket loop goes on with the next socket.
                                        Exit For
                                    End If
                                    '
                                    ' stop while bad block number greater than required MAximum
                                    If mAppIni.StopByBadBlockCount And badBlockCount(md) > mAppIni.BadBlockMaxCound Then
                                        DeviceMd = DeviceMd And (&HFF - pageMdByBlk)
                                        mRep.Md = mRep.Md And (&HFF - pageMdByBlk)
                                        If badBlockCount(md) <= 3 Then
                                            reportStr = ""
                                        Else
                                            reportStr = ", " & reportStr
                                        End If
                                        ReportError(md, Lang("编程错误", "Program Error"), Lang("编程器件错误", "Program device error") & "(EWNB006)！芯片坏块数目(" & badBlockCount(md) & ") 已超过 [允许的坏块最大数目](" & mAppIni.BadBlockMaxCound & ")" & reportStr)
                                        If mRep.Md = 0 Then
                                            ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "EWNB007)")
                                            BufferFile.Close()
                                            Return False
                                        End If
                                        Exit For
                                    End If
                                    ' Compares the count for this partition, reset at each
                                    ' partition, against the partition's own limit.
                                    If newBadBlockMds(md) > badBlockMaxCound Then
                                        DeviceMd = DeviceMd And (&HFF - pageMdByBlk)
                                        mRep.Md = mRep.Md And (&HFF - pageMdByBlk)
                                        ReportError(md, "编程错误", "编程错误(EWP103), 在块 " & mdCeStart.ToString & "(" & Hex(mdCeStart) & "h), 芯片所在分区" & (mdCurrent + 1).ToString & " 坏块超限(" & badBlockCount(md) & "/" & newBadBlockAdrs(md).Count & ">" & badBlockMaxCound.ToString & ")!")
                                        If mRep.Md = 0 Then
                                            ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP104)")
                                            BufferFile.Close()
                                            Return False
                                        End If
                                        Exit For
                                    End If
                                    If mdCeStart = PartEndBlock Then ' partition last block bad
                                        ' Mode 1 fails the socket outright when the last block of
                                        ' the partition is bad. Mode 0 fails it only when valid
                                        ' blocks plus all bad blocks so far exceed mDBT_Count.
                                        If mAppIni.SkipBadBlockMode = 1 Then
                                            DeviceMd = DeviceMd And (&HFF - pageMdByBlk)
                                            mRep.Md = mRep.Md And (&HFF - pageMdByBlk)
                                            ReportError(md, "编程错误", "编程错误(EWP113), 在块 " & mdCeStart.ToString & "(" & Hex(mdCeStart) & "h), 芯片所在分区" & (mdCurrent + 1).ToString & " 末块(" & Hex(mdCeStart) & "h)为坏块, 已没空闲块写入数据块(" & Hex(blockLogic) & "h)!")
                                            If mRep.Md = 0 Then
                                                ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP114)")
                                                BufferFile.Close()
                                                Return False
                                            End If
                                            Exit For
                                        ElseIf mAppIni.SkipBadBlockMode = 0 Then
                                            If PartValidBlock + badBlockCount(md) > mDBT_Count Then
                                                DeviceMd = DeviceMd And (&HFF - pageMdByBlk)
                                                mRep.Md = mRep.Md And (&HFF - pageMdByBlk)
                                                ReportError(md, "编程错误", "编程错误(EWNB00006), 芯片坏块(" & Hex(mdCeStart) & "h)为末块，并且坏块数目共 " & badBlockCount(md) & "块, 已没空闲块写入有效数据块(共 " & mDBT_Count & "块)" & reportStr)
                                                If mRep.Md = 0 Then
                                                    ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP124)")
                                                    BufferFile.Close()
                                                    Return False
                                                End If
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next
                                ' A completed For leaves mdCeStart at PartEndBlock + 1, and so
                                ' does a start that is already past the end. Every Exit For above
                                ' leaves it within range.
                                If mdCeStart > PartEndBlock Then
                                    ' at end of this partition for this chip, no more good block, set chip failed.
                                    DeviceMd = DeviceMd And (&HFF - pageMdByBlk)
                                    ' The partition ends early only on a fresh block, not during a
                                    ' retry. mRep.Md is not cleared here, so these sockets are not
                                    ' failed.
                                    If DeviceMd = 0 And mBadAddressFlag Then Exit Do
                                End If
                            Next
                    End Select
                    ' next block for the first try to program every chip
                    If Not mAppIni.WriteBlankBlock Then
                        ' A blank block is counted and recorded for the summary, and each live
                        ' socket moves on one physical block, but nothing is written or verified.
                        If mParData00FF01(blockLogic) = &HFF Then
                            ff00Blocks.Add(blockLogic.ToString)
                            DataBlocks += 1
                            ' Reaching exactly PartValidBlock blocks, blank ones included, ends
                            ' the partition.
                            If DataBlocks = PartValidBlock Then
                                ReportAlarm("Writed data blocks more than Specified Value: " & PartValidBlock & "(" & Hex(PartValidBlock) & "h).", False)
                                Exit Do
                            End If
                            blockLogic += 1
                            ' Stops at the end of the device or the end of the partition,
                            ' whichever comes first.
                            If blockLogic = blocksum Then
                                ReportAlarm("Ignored blank block at last Logic Block " & (blockLogic - 1) & "(" & Hex(blockLogic - 1) & "h).", False)
                                Exit Do
                            End If
                            If blockLogic > PartEndBlock Then
                                ReportAlarm("Ignored blank block at end Logic Block " & (blockLogic - 1) & "(" & Hex(blockLogic - 1) & "h).", False)
                                Exit Do
                            End If
                            For md = 0 To mDev.Md - 1
                                pageMdByBlk = 2 ^ md
                                If (DeviceMd And pageMdByBlk) = 0 Then Continue For
                                ' Only sockets that are live both for this block and for the run
                                ' move on.
                                If (mRep.Md And CInt(2 ^ md)) = 0 Then Continue For
                                mdPos(md) += 1
                                If mdPos(md) >= blocksum Then
                                    ' at end of device, set chip failed.
                                    If mAppIni.SkipBadBlockMode = 1 Then
                                        ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP109)")
                                        BufferFile.Close()
                                        mRep.Md = 0
                                        Return False
                                    Else
                                        DeviceMd = DeviceMd And (&HFF - pageMdByBlk)
                                        If DeviceMd = 0 Then
                                            ReportAlarm("All chips are already the last block...", False)
                                            Exit Do
                                        End If
                                    End If
                                End If
                            Next
                            Continue Do
                        End If
                    End If
                    mBadAddressFlag = True

                    ' With no socket left, nothing is written, but the block is still counted and
                    ' passed below.
                    If DeviceMd = 0 Then
                    Else
                        ' Fresh zeroed buffers are made for each block, so bytes beyond a short
                        ' read stay zero.
                        ReDim datBufRead(blockBytes - 1)
                        ReDim datBufVerify(blockBytesByOnce - 1)
                        For i = 0 To blockPagesEach - 1
                            ' Page i is read from chipAdr + pageBytes * i and packed at
                            ' blockBytesByOnce * i, which drops the spare area. With 2112-byte
                            ' pages, the second page comes from offset 2112 and lands at 2048.
                            BufferFile.Seek(chipAdr + pageBytes * i, SeekOrigin.Begin)
                            BufferFile.Read(datBufVerify, 0, blockBytesByOnce)
                            Array.Copy(datBufVerify, 0, datBufRead, blockBytesByOnce * i, blockBytesByOnce)
                        Next
                        '
                        ' Program new block
                        mRes = clsDll.SetMd(DeviceMd)
                        ' Each socket writes to its own address in chipMdPos. A socket whose bit
                        ' in mRep.Rmd comes back clear is treated below as a failed write.
                        mRes = clsDll.WriteNand(datBufRead, chipMdPos, blockBytes, blockBytesByOnce, DeviceMd, mRep.Rmd)
                        ' A result of 2 is accepted as success.
                        If mRes = 2 Then
                            mRes = ModuleDLL.gRes.OK
                        End If
                        '
                        If isCancel(mRes, "ECM022") Then
                            BufferFile.Close()
                            Return False
                        End If
                        ' A failed call fails every socket, not just one.
                        If mRes <> 1 Then
                            ' The address is given in bus-width units. Block 100 of 135168 bytes
                            ' gives CE4000h at x8 and 672000h at x16.
                            ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP105), Buffer block " & blockLogic.ToString & "(" & Hex(blockLogic) &
                                        "h), Address " & Hex(blockLogic * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) & "h(x" & mDev.BwNand(0) & ").")
                            BufferFile.Close()
                            mRep.Md = 0
                            Return False
                        End If
                        ' 
                        ' manage result report bad block
                        newBadBlockForOnePass = 0
                        For md = 0 To mDev.Md - 1
                            pageMdByBlk = 2 ^ md
                            If (DeviceMd And pageMdByBlk) = 0 Then Continue For
                            If (mRep.Rmd And pageMdByBlk) > 0 Then Continue For
                            ' A write failure becomes a new bad block only when block verification
                            ' follows. Otherwise the socket fails.
                            If mAppIni.SetBadBlockByWriteErr And verifyByBlock Then
                                ReportAlarm(md, "Will be mark new bad block " & mdPose(md).ToString & "(" & Hex(mdPose(md)) & "h)", False)
                                newBadBlockForOnePass = newBadBlockForOnePass Or pageMdByBlk
                            Else
                                DeviceMd = DeviceMd And (&HFF - pageMdByBlk)
                                mRep.Md = mRep.Md And (&HFF - pageMdByBlk)
                                ReportError(md, Lang("编程错误", "Program Error"), Lang("编程器件错误", "Program Error") & "(EWP106), " & "Buffer block " & blockLogic.ToString & "(" & Hex(blockLogic) &
                                                "h), Address " & Hex(blockLogic * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) & "h(x" & mDev.BwNand(0) & ").")
                                If mRep.Md = 0 Then
                                    ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP107)！")
                                    BufferFile.Close()
                                    Return False
                                End If
                            End If
                        Next
                        '
                        ' Write without block verification
                        '
                        If Not verifyByBlock Then
                            DataBlocks += 1
                            If DataBlocks = PartValidBlock Then
                                ReportAlarm("Writed data blocks more than Specified Value: " & PartValidBlock & "(" & Hex(PartValidBlock) & "h).", False)
                                Exit Do
                            End If
                            blockLogic += 1
                            If blockLogic = blocksum Then
                                ReportAlarm("Ignored blank block at last Logic Block " & (blockLogic - 1) & "(" & Hex(blockLogic - 1) & "h).", False)
                                Exit Do
                            End If
                            If blockLogic > PartEndBlock Then
                                ReportAlarm("Ignored blank block at end Logic Block " & (blockLogic - 1) & "(" & Hex(blockLogic - 1) & "h).", False)
                                Exit Do
                            End If
                            For md = 0 To mDev.Md - 1
                                pageMdByBlk = 2 ^ md
                                If (DeviceMd And pageMdByBlk) = 0 Then Continue For
                                If (mRep.Md And CInt(2 ^ md)) = 0 Then Continue For
                                mdPos(md) += 1
                                If mdPos(md) >= blocksum Then
                                    ' at end of device, set chip failed.
                                    If mAppIni.SkipBadBlockMode = 1 Then
                                        ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP109)")
                                        BufferFile.Close()
                                        mRep.Md = 0
                                        Return False
                                    Else
                                        DeviceMd = DeviceMd And (&HFF - pageMdByBlk)
                                        If DeviceMd = 0 Then
                                            ReportAlarm("All chips are already the last block...", False)
                                            Exit Do
                                        End If
                                    End If
                                End If
                            Next
                            Continue Do
                        End If
                        '
                        ' verify write result, skip chips marked as new bad block
                        verifyMd = DeviceMd Xor newBadBlockForOnePass
                        ' When every socket is queued for marking, VerifyNand is not called and
                        ' mRes still holds the write result.
                        If verifyMd > 0 Then
                            mRes = clsDll.SetMd(verifyMd)
                            mRes = clsDll.VerifyNand(datBufRead, chipMdPos, blockBytes, blockBytesByOnce, verifyMd, readSta, swapb1, skipBadBlockNewSway)
                        End If
                        If isCancel(mRes, "ECM023") Then
                            BufferFile.Close()
                            Return False
                        End If
                        If mRes <> 1 Then
                            ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP109), Buffer block " & blockLogic.ToString & "(" & Hex(blockLogic) &
                                        "h), Address " & Hex(blockLogic * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) & "h(x" & mDev.BwNand(0) & ")")
                            BufferFile.Close()
                            mRep.Md = 0
                            Return False
                        End If
                        ' Any socket whose bit differs between readSta and verifyMd, or any socket
                        ' queued above, goes to bad block marking.
                        If readSta <> verifyMd Or newBadBlockForOnePass > 0 Then
                            keepMd = 0
                            If Not WriteNandBadBlockMark(cePass, mdPos, DeviceMd, readSta, keepMd, newBadBlockAdrAll) Then
                                BufferFile.Close()
                                mRep.Md = 0
                                Return False
                            End If
                            ' keepMd holds the sockets that must write this logical block again.
                            ' Clearing mBadAddressFlag keeps DeviceMd at keepMd on the next pass
                            ' and leaves blockLogic and DataBlocks unchanged.
                            If keepMd > 0 Then
                                DeviceMd = keepMd
                                mBadAddressFlag = False
                                Continue Do
                            End If
                        End If
                    End If
                    ' successful block, get new chip address
                    If mBadAddressFlag Then
                        ' add only one valid data block for writing
                        DataBlocks += 1
                        If DataBlocks = PartValidBlock Then
                            ReportAlarm("Writed data blocks more than Specified Value: " & PartValidBlock & "(" & Hex(PartValidBlock) & "h).", False)
                            Exit Do
                        End If
                        blockLogic += 1
                        If blockLogic = blocksum Then
                            ReportAlarm("Writed data block at last Logic Block " & (blockLogic - 1) & "(" & Hex(blockLogic - 1) & "h).", False)
                            Exit Do
                        End If
                        If blockLogic > PartEndBlock Then
                            ReportAlarm("Writed data block at end Logic Block " & (blockLogic - 1) & "(" & Hex(blockLogic - 1) & "h).", False)
                            Exit Do
                        End If
                        For md = 0 To mDev.Md - 1
                            pageMdByBlk = 2 ^ md
                            If (DeviceMd And pageMdByBlk) = 0 Then Continue For
                            If (mRep.Md And CInt(2 ^ md)) = 0 Then Continue For
                            mdPos(md) += 1
                            If mdPos(md) >= blocksum Then
                                If mAppIni.SkipBadBlockMode = 1 Then
                                    ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWP110)!")
                                    BufferFile.Close()
                                    mRep.Md = 0
                                    Return False
                                Else
                                    DeviceMd = DeviceMd And (&HFF - pageMdByBlk)
                                    If DeviceMd = 0 Then
                                        ReportAlarm("All chips are already the last block.", False)
                                        Exit Do
                                    End If
                                End If
                            End If
                        Next
                    End If
                Loop
            Next
            BufferFile.Close()
            '
            ReDim ff00Block0(0)
            ' Only sockets that are still live are summarised.
            For md = 0 To mDev.Md - 1
                pageMdByBlk = 2 ^ md
                If (mRep.Md And pageMdByBlk) = 0 Then Continue For
                If newBadBlockAdrs(md) Is Nothing Then Continue For
                If newBadBlockAdrs(md).Count = 0 Then Continue For
                eccCount = newBadBlockAdrs(md).Count - 1
                ReDim ff00Block0(eccCount)
                If mAppIni.BlockNumHex Then
                    For mdCeStart = 0 To eccCount
                        ff00Block0(mdCeStart) = Hex(CInt(newBadBlockAdrs(md)(mdCeStart)))
                    Next
                Else
                    For mdCeStart = 0 To eccCount
                        ff00Block0(mdCeStart) = newBadBlockAdrs(md)(mdCeStart).ToString
                    Next
                End If
                ' Above 22 entries, the list shows the first 20 and then the last. For example, 30
                ' blocks show entries 1 to 20 and 30.
                If newBadBlockAdrs(md).Count > 22 Then
                    alarmStr = String.Join(",", ff00Block0, 0, 20) & "..." & newBadBlockAdrs(md)(newBadBlockAdrs(md).Count - 1).ToString & "."
                Else
                    alarmStr = String.Join(",", ff00Block0) & "."
                End If
                If mAppIni.SkipBadBlockMode = 2 Then
                    reportStr = Lang("忽略芯片坏块数目共 ", "Ignore chip bad block total ")
                Else
                    reportStr = Lang("跳过芯片坏块数目共 ", "Skip chip bad block total ")
                End If
                ReportAlarm(md, reportStr & newBadBlockAdrs(md).Count.ToString & ": " & alarmStr, False)
            Next

            ' Ignore mode marks no new bad blocks, so the marking summary appears only in the skip
            ' modes.
            If mAppIni.SkipBadBlockMode <> 2 Then
                For md = 0 To mDev.Md - 1
                    pageMdByBlk = 2 ^ md
                    If (mRep.Md And pageMdByBlk) = 0 Then Continue For
                    If newBadBlockAdrAll(md) Is Nothing Then Continue For
                    If newBadBlockAdrAll(md).Count = 0 Then Continue For
                    eccCount = newBadBlockAdrAll(md).Count - 1
                    ReDim ff00Block0(eccCount)
                    If mAppIni.BlockNumHex Then
                        For mdCeStart = 0 To eccCount
                            ff00Block0(mdCeStart) = Hex(CInt(newBadBlockAdrAll(md)(mdCeStart)))
                        Next
                    Else
                        For mdCeStart = 0 To eccCount
                            ff00Block0(mdCeStart) = newBadBlockAdrAll(md)(mdCeStart).ToString
                        Next
                    End If
                    If newBadBlockAdrAll(md).Count > 22 Then
                        alarmStr = String.Join(",", ff00Block0, 0, 20) & "..." & newBadBlockAdrAll(md)(newBadBlockAdrAll(md).Count - 1).ToString & "."
                    Else
                        alarmStr = String.Join(",", ff00Block0) & "."
                    End If
                    reportStr = Lang("标志芯片新坏块数目共 ", "Mark new bad block total ")
                    ReportAlarm(md, reportStr & newBadBlockAdrAll(md).Count.ToString & ": " & alarmStr, False)
                Next
            End If

            If Not ff00Blocks Is Nothing Then
                If ff00Blocks.Count > 0 Then
                    eccCount = ff00Blocks.Count - 1
                    ReDim ff00Block0(eccCount)
                    If mAppIni.BlockNumHex Then
                        For mdCeStart = 0 To eccCount
                            ff00Block0(mdCeStart) = Hex(CInt(ff00Blocks(mdCeStart)))
                        Next
                    Else
                        For mdCeStart = 0 To eccCount
                            ff00Block0(mdCeStart) = ff00Blocks(mdCeStart).ToString
                        Next
                    End If
                    ' Above 10 blank blocks, the list shows the first 8 and then the last.
                    If ff00Blocks.Count > 10 Then
                        alarmStr = String.Join(",", ff00Block0, 0, 8) & "..." & ff00Blocks(ff00Blocks.Count - 1).ToString & "."
                    Else
                        alarmStr = String.Join(",", ff00Block0) & "."
                    End If
                    reportStr = Lang("忽略空白块数目共 ", "Ignore blank block total ")
                    ReportAlarm(md, reportStr & ff00Blocks.Count.ToString & ": " & alarmStr, False)
                End If
            End If

            ' DataBlocks is reset for each partition, so this is the count for the last partition
            ' that ran.
            alarmStr = Lang(", 写入有效数据块数目共 ", "Valid data blocks total ") & DataBlocks.ToString
            ReportSuccess(Lang("编程成功", "Program success"), Lang("编程器件成功", "Program device success.") & alarmStr)
            Return True
        Catch ex As System.Exception
            ' Any exception fails every socket.
            mRep.Md = 0
            ReportAlarm(ex.ToString, False)
            ReportError(Lang("编程错误", "Program Error"), Lang("编程器件错误", "Program device error") & "(EWP1FF)!")
            Return False
        End Try

    End Function
End Class
