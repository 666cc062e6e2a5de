' Marks NAND blocks as bad on each adapter and checks NAND contents against the buffer files, with
' one bit per adapter in mask values such as mRep.Md. WriteFlashLogicBadBlock resets the run
' state, picks the adapter mask, adds fixed block indices to the bad-block table mBBT, and then
' calls WriteNandAllBadBlock. That function erases, zero-writes and reads back each flagged block.
' VerifyNand reads Buffer<n>.buf for each chip and walks the partition table, mapping buffer
' blocks onto good physical blocks. On either path, an adapter that fails has its bit cleared from
' mRep.Md, and the whole operation fails only when that mask reaches 0.
Option Compare Text

Imports System.IO
Imports UP2013Module
Imports UP2013DLL
Imports UP2013Module.ModuleDLL
Imports ModuleApp

Partial Class ClassFlash

#Region "NandFlash"


    ''' <summary>Write data to all Bad block </summary>
    Private Function WriteNandAllBadBlock() As Boolean
        Dim cIDN As Integer = 0                 'Ref Chip 0
        Dim mDeviceBw As Integer = mDev.BwNand(cIDN)         'Device Bus width (the chip select 0)
        Dim mSizeBlock As Long = mDev.SizeNandBlock(cIDN)    'Chip 0  Block Size (Byte)
        Dim mSizePage As Integer = mDev.SizeNandPage(cIDN)   'Chip 0  Page Size (Byte)
        Dim mSizeMain As Integer = mDev.SizeNandMain(cIDN)   'Chip 0  Main Size (Byte)

        ' With a 131072-byte block and 2048-byte pages, this gives 64 pages per block.
        Dim mPageOfBlock As Integer = mSizeBlock \ mSizePage     'Calc Page of Block
        Dim mMaxBlock As Long = mDev.SizeNandBlockSum(cIDN)
        ' With no spare size, each page grows by 64 bytes and the block size is recomputed, so a
        ' 2048-byte page with 64 pages becomes 2112 and 135168 bytes. Only in this case is
        ' SpiNandUnlock called, for the adapters in mRep.Md.
        If mDev.SizeNandSpare(cIDN) = 0 Then       '扩展映象Spare数据
            mSizePage += 64 : mSizeBlock = mSizePage * mPageOfBlock
            SpiNandUnlock(mRep.Md, False)   'Unlock Chip 
        End If

        ' Holds one byte address per adapter. Only the entry of the adapter selected by cb is set
        ' before each write and read.
        Dim mAddCmdList(mDev.Md - 1) As Long    'Write Base Address (Byte) 
        Dim cb As Integer               'Chip Base Address
        Dim mIDN As Integer                             'Chip IDN 

        Dim mErr As Integer = 0
        ' The first pass changes no hardware. It counts flagged blocks per adapter into mBadBlocks
        ' and ORs each affected adapter bit into mErr. mBBT is laid out as mIDN * mMaxBlock + bn,
        ' so with 1024 blocks, block 5 of adapter index 2 is entry 2053.
        For bn As Long = 0 To mMaxBlock - 1     'All chips page's loops

            For mIDN = 0 To mDev.Md - 1         '适配器ID指针
                ' The adapter bit is derived from its index, so index 2 gives 4, and the And test
                ' picks the adapters present in mRep.Md.
                cb = 2 ^ mIDN              '定位地址线
                If mRep.Md And cb Then      '如果适配器有, 初始化适配器-----
                    If mBBT(mIDN * mMaxBlock + bn) > 0 Then
                        mBadBlocks(mIDN) += 1
                        mErr = mErr Or (cb)
                    End If
                End If
            Next
        Next
        ' Returning here skips the progress report, the timeout setup and the power check.
        If mErr = 0 Then Return True    '无坏块块, 成功退出---------------

        ReportStart(Lang("正在校验", "Programing"), "正在检测器件坏块" & CalcAdNo(mRep.Md, False) & " ...")

        ' The product is taken before the integer divide. For example, PulseNand 20 with a
        ' 131072-byte block gives 2621440 \ 20000 = 131, plus 3000, for a timeout of 3131.
        Dim tout As Integer = mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000  '计算超时 20us/Byte   + 3.0s
        Dim res As gRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, tout)
        ' SetMd runs only if the timeout was accepted, so either failure ends with the same error.
        If res = gRes.ResOk Then res = clsDll.SetMd(mRep.Md) 'Check PowerOn   If fails again exit---        
        If res <> gRes.ResOk Then ReportError("编程失败", "编程器件失败") : Return False
        clsDll.op(20, 1)         'Set Buffer channel 0 ....

        Dim aEfh(64 - 1) As Byte                    'Sts,ID data
        Dim aSts(64 - 1) As Byte                    'Sts,ID data
        ' bufMain is never filled, so each block write programs all-zero bytes, which is what the
        ' marker check after the read-back expects.
        Dim bufMain(mSizeBlock - 1) As Byte     'Write buffer
        Dim bufRead(mSizeBlock - 1) As Byte     'Read buffer
        ' The second pass handles one block at a time, and within it each adapter whose table
        ' entry is flagged, through erase, write, read-back and marker check.
        For bn As Long = 0 To mMaxBlock - 1

            mErr = 0
            For mIDN = 0 To mDev.Md - 1         'cIDN = Chip Select array bits 
                cb = 2 ^ mIDN              '定位地址线           
                If mRep.Md And cb Then      '如果适配器有, 初始化适配器-----
                    If mBBT(mIDN * mMaxBlock + bn) > 0 Then     'Is BadBlock?
                        mErr = mErr Or (cb)    '写坏块

                        ' This is the byte address of the block, using the spare-extended block
                        ' size when the spare was 0.
                        mAddCmdList(mIDN) = bn * mSizeBlock
                        ' The reported address is in bus words: the byte address is divided by the
                        ' bus width in bytes, so an x16 part halves it.
                        ReportAlarm("适配器#" & (mIDN + 1).ToString & ": 检测/标志坏块 " & Hex(bn) & "h, " _
                                            & "地址 " & Hex(bn * mSizeBlock \ (mDeviceBw \ 8)) & "h(x" & mDeviceBw.ToString & ")", False)

                        'Erase Block --
                        clsDll.SetMd(cb)            'use MD manual proccess
                        clsDll.op(20, 2 ^ cIDN)    '20 Define cache 
                        ' Only the adapter in cb is erased, because SetMd was just narrowed to
                        ' that single bit.
                        res = clsDll.EraseNandBlock(bn, 1, mSizeBlock, mSizePage, cb, aSts, aEfh) 'bn = BlockNO ... 
                        If isCancel(res, "ECM014") Then Return False

                        'Write Block -----------
                        res = clsDll.WriteNand(bufMain, mAddCmdList, mSizeBlock, mSizePage, cb, mRep.Rmd)
                        If isCancel(res, "ECM015") Then Return False

                        'Read and verify 
                        ReDim bufRead(mSizeBlock - 1)
                        res = clsDll.ReadNand(bufRead, mAddCmdList(mIDN), mSizeBlock, mSizePage, cb, mRep.Rmd)
                        If isCancel(res, "ECM016") Then Return False
                        If res <> gRes.ResOk Then
                            ' Subtracting cb from &HFF clears only that adapter's bit; for cb = 4
                            ' the mask is &HFB. The other adapters continue.
                            mRep.Md = mRep.Md And (&HFF - cb)
                            ReportError(mIDN, "", "检测/标志坏块错误(EBB03), 在块 " & Hex(bn) & "h, " _
                                        & "地址 " & Hex(bn * mSizeBlock \ (mDeviceBw \ 8)) & "h(x" & mDeviceBw.ToString & ")")
                            If mRep.Md = 0 Then ReportError("编程失败", "编程器件失败(EBB04)") : Return 0 'No PowerOn return 
                        End If

                        ' The first spare byte of the first page and of the last page must read 0.
                        ' With 2112-byte pages, 2048 bytes main and 64 pages, these are offsets
                        ' 2048 and 2048 + 2112 * 63 = 135104.
                        If bufRead(mSizeMain) = 0 And bufRead(mSizeMain + mSizePage * (mPageOfBlock - 1)) = 0 Then
                            ' On success, the first 16 bytes of page 1 and of its spare area are
                            ' logged through ReportAlarmSdk for diagnosis.
                            ReportAlarmSdk("badblock " & bn.ToString & ": page1=" & HexALL(bufRead, mSizePage, 16, "") & " ... spae=" & HexALL(bufRead, mSizePage + mSizeMain, 16, ""))
                            ReportAlarmSdk("badblock " & bn.ToString & ": page63=" & HexALL(bufRead, mSizePage * (mPageOfBlock - 1), 16, "") & " ... spae=" & HexALL(bufRead, mSizeMain + mSizePage * (mPageOfBlock - 1), 16, ""))
                            'Ok
                        Else
                            ' If the marker check fails, the adapter is dropped just as on a read
                            ' error, and the run ends only when no adapter is left.
                            mRep.Md = mRep.Md And (&HFF - cb)
                            ReportError(mIDN, "", "标志坏块错误(EBB05), 在块 " & Hex(bn) & "h, " _
                                    & "地址 " & Hex(bn * mSizeBlock \ (mDeviceBw \ 8)) & "h(x" & mDeviceBw.ToString & ")")
                            If mRep.Md = 0 Then ReportError("编程失败", "编程器件失败(EBB06)") : Return False 'No PowerOn return 
                        End If
                    End If
                End If
            Next

        Next

        Return True

    End Function

    ''' <summary>Write logic BadBlock </summary>
    Friend Sub WriteFlashLogicBadBlock()
        ' The table has room for eight adapters of chip 0's block count. This matches the mIDN *
        ' mMaxBlock + bn indexing and the 8-bit &HFF masks used throughout.
        ReDim mBBT(mDev.SizeNandBlockSum(0) * 8 - 1)
        mCancel = False : clsDll.Cancel = False : mOk = False : mBusy = True        '控制变量
        mRep.MassMode = False   'Disable Buffer Multi-Cache, Always set this in programming 'merge style Off
        If (mAppIni.AdNoOnce = 0) Then
            ' With every adapter at once, the mask has one bit per adapter, so mDev.Md = 4 gives
            ' 15. In one-by-one mode, AdNoOnce = 3 gives 4, which selects only the third adapter.
            mRep.Md = 2 ^ (mDev.Md) - 1 ' jobs select chips (maxID)
        Else
            mRep.Md = 2 ^ (mAppIni.AdNoOnce - 1)  'one by one
        End If
        ' Adapters listed in mOpt.MdNc for the current AppId are removed. MdStart then keeps the
        ' starting mask.
        mRep.Md = mRep.Md And (&HFF - mOpt.MdNc(mRep.AppId))
        mRep.MdStart = mRep.Md

        Dim ok As Boolean = StartProgram(0, True)
        ' The ID check runs only when enabled in mAppIni, and its result gates whether any blocks
        ' are marked.
        If ok And mAppIni.CheckIdOnce Then
            ok = CheckIdNand(mAppIni.StopByIdOnce)
            If ok And (mRep.Md <> 0) Then       'check FlashID Code ....
                Dim Id(4) As Byte, Oke As Integer
                Dim res As gRes = clsDll.PowerOn(mRep.Md, True, Oke, Id)
            End If
        End If
        ' These values are used directly as mBBT indices. With mMaxBlock above 771 they are all
        ' block numbers of adapter index 0; with fewer blocks per chip, they fall into later
        ' adapters' ranges.
        Dim am As Integer() = {172, 192, 200, 400, 401, 771}
        If ok Then
            For i As Integer = 0 To am.Length - 1
                mBBT(am(i)) = 1
            Next
            ok = WriteNandAllBadBlock()      '-----A------- Write Nand Flash
        End If
        ' StopProgram is reached on every path and receives the final outcome.
        StopProgram(ok)             '等待编程线程完成-------------------------------------------------------|
    End Sub

    ''' <summary> Nand Flash 校验器件 </summary>
    Private Function VerifyNand(ByVal AccessUserBlocks As Boolean) As Boolean
        Dim mProgLast As Integer, cb As Integer
        ReportStart(Lang("正在校验", "Verifying"), "正在校验器件" & CalcAdNo(mRep.Md, False) & " ...")

        ' This uses the same timeout formula as bad-block writing, based on chip 0's block size.
        Dim tout As Integer = mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000  '计算超时 20us/Byte   + 3.0s
        Dim res As gRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, tout)
        If res = gRes.ResOk Then res = clsDll.SetMd(mRep.Md)
        If res <> gRes.ResOk Then ReportError("校验失败", "校验器件失败") : Return False

        Dim mProg As Integer, mIDN As Integer, mdAct As Integer, cIDN As Integer
        Dim mDeviceBw As Integer, mSizeMain As Integer, mSizeSpare As Integer, mSizePage As Integer, mPageOfBlock As Integer
        Dim mSizeBlock As Long, mMaxBlock As Long
        Dim bn As Integer
        Dim bufBlock As Long                    'Buffer block number
        ' mBlockNo tracks each adapter's current physical block, which can run ahead of the buffer
        ' block once bad blocks are skipped.
        Dim mBlockNo(mDev.Md - 1) As Long       'Chip block number
        Dim mAddCmdList(mDev.Md - 1) As Long    'Chip Base Address (Byte)
        Dim mBlockCount As Integer
        Dim mBadCount(mDev.Md - 1) As Integer
        Dim aList(0) As String
        ' The per-adapter bad-block lists are created once, so they build up across all chips and
        ' partitions of this call.
        Dim mBadList(mDev.Md - 1) As ArrayList
        Dim mSwByte As Integer, mSwBit As Integer
        Dim fs As FileStream

        For mIDN = 0 To mDev.Md - 1
            mBadList(mIDN) = New ArrayList
        Next
        mSwByte = mAppIni.SwByte
        mSwBit = mAppIni.SwBit
        ' When StopBySwapBits is set, the swap-bit value passed to clsDll.VerifyNand is forced to
        ' 0.
        If mAppIni.StopBySwapBits Then mSwBit = 0

        cIDN = 0
        ' The file for chip 0 is opened before the Try, and chip 0 does not reopen it inside the
        ' loop.
        fs = New FileStream(mOpt.BufferPath & "\Buffer" & cIDN.ToString & ".buf", FileMode.Open, FileAccess.Read, FileShare.Read)
        clsDll.op(20, 2 ^ cIDN)
        Try
            ' Each chip index has its own geometry and its own Buffer<n>.buf. The same mPart
            ' partition table is walked for every chip.
            For cIDN = 0 To UBound(mDev.SizeNand)
                If cIDN > 0 Then
                    fs = New FileStream(mOpt.BufferPath & "\Buffer" & cIDN.ToString & ".buf", FileMode.Open, FileAccess.Read, FileShare.Read)
                    clsDll.op(20, 2 ^ cIDN)
                End If
                mDeviceBw = mDev.BwNand(cIDN)
                mSizeMain = mDev.SizeNandMain(cIDN)
                mSizeSpare = mDev.SizeNandSpare(cIDN)
                mSizePage = mDev.SizeNandPage(cIDN)
                mSizeBlock = mDev.SizeNandBlock(cIDN)
                mMaxBlock = mDev.SizeNandBlockSum(cIDN)
                mPageOfBlock = mSizeBlock \ mSizePage

                Dim info As String = ""
                Dim pStart As Integer, pEnd As Integer, pBlocks As Integer, pReserved As Integer, pMaxBad As Integer, pn As Integer
                ' mPart holds six integers per partition: start block, end block, block count,
                ' reserved, maximum bad blocks and first buffer block. Any leftover entries beyond
                ' a multiple of six are ignored.
                For pn = 0 To mPart.Length \ 6 - 1
                    pStart = mPart(6 * pn)
                    pEnd = mPart(1 + 6 * pn)
                    pBlocks = mPart(2 + 6 * pn)
                    pReserved = mPart(3 + 6 * pn)
                    pMaxBad = mPart(4 + 6 * pn)
                    bufBlock = mPart(5 + 6 * pn)
                    ' When enabled, a per-partition limit from mAppIni replaces the table's
                    ' maximum bad-block count.
                    If mAppIni.BadBlockMaxByPart Then pMaxBad = mAppIni.BadBlockMaxCoundByPart(pn)
                    If pBlocks = 0 Then
                        ReportAlarm("Skip blank partition " & pn.ToString, False)
                    Else
                        ' For partition 0 only, when the application name contains that text, the
                        ' swap-bit value is forced to 0. Every other partition reloads it from
                        ' mAppIni.
                        If InStr(gcAppName, "Partition_Ecc0bitP1") > 0 And pn = 0 Then
                            mSwBit = 0
                        Else
                            mSwBit = mAppIni.SwBit
                            If mAppIni.StopBySwapBits Then mSwBit = 0
                        End If
                        ' Every adapter starts the partition at pStart, with its bad-block count
                        ' reset to 0.
                        mBlockCount = 0
                        For mIDN = 0 To mDev.Md - 1
                            mBadCount(mIDN) = 0
                            mBlockNo(mIDN) = pStart
                            mAddCmdList(mIDN) = pStart * mSizeBlock
                        Next
                        Do
                            ' The division gives a fraction that is rounded into the Integer, so
                            ' buffer block 512 of 1024 reports 50. Report runs only when the
                            ' percentage changes.
                            mProg = bufBlock * 100 / mMaxBlock
                            If mProgLast <> mProg Then
                                mProgLast = mProg
                                mRep.Prog = mProg
                                Report()
                            End If
                            mdAct = mRep.Md
                            ' In mode 2, physical blocks advance in step with buffer blocks. A bad
                            ' block, or one past the chip end, drops that adapter from this round
                            ' only, so that buffer block's data is never checked on it.
                            If mAppIni.SkipBadBlockMode = 2 Then
                                For mIDN = 0 To mDev.Md - 1
                                    cb = 2 ^ mIDN
                                    If (mdAct And cb) = 0 Then Continue For
                                    bn = mBlockNo(mIDN)
                                    If bn >= mMaxBlock Then mdAct = mdAct And (&HFF - cb) : Continue For
                                    If mBBT(mIDN * mMaxBlock + bn) > 0 Then
                                        mdAct = mdAct And (&HFF - cb)
                                        mBadCount(mIDN) += 1
                                        mBadList(mIDN).Add(Hex(bn))
                                    Else
                                        mAddCmdList(mIDN) = mBlockNo(mIDN) * mSizeBlock
                                    End If
                                Next
                            Else
                                ' In other modes, each adapter scans forward from its current
                                ' block to pEnd for the next block not flagged in mBBT, and its
                                ' address follows that block.
                                For mIDN = 0 To mDev.Md - 1
                                    cb = 2 ^ mIDN
                                    If (mdAct And cb) = 0 Then Continue For
                                    For bn = mBlockNo(mIDN) To pEnd
                                        If mBBT(mIDN * mMaxBlock + bn) = 0 Then
                                            mBlockNo(mIDN) = bn
                                            mAddCmdList(mIDN) = bn * mSizeBlock
                                            Exit For
                                        End If
                                        ' When CheckGoodBlockOn returns False for a bad block, the
                                        ' adapter is removed for good with error EVP01, and the
                                        ' verify fails only if no adapter remains.
                                        If Not CheckGoodBlockOn(mIDN, info) Then
                                            mdAct = mdAct And (&HFF - cb)
                                            mRep.Md = mRep.Md And (&HFF - cb)
                                            ReportError(mIDN, "", "编程错误(EVP01), 检测到芯片 [必须保证好块的区域] 含有坏块, 在块 " & info)
                                            mRep.Log = mRep.Info
                                            mRep.Tip(mIDN) = mRep.Info
                                            mRep.Res(mIDN) = gRes.ResError
                                            mRep.Color = gColor.Red
                                            Report()
                                            If mRep.Md = 0 Then
                                                ReportError("编程失败", "编程器件失败(EVP02)")
                                                fs.Close()
                                                Return False
                                            End If
                                            Exit For
                                        End If
                                        mBadCount(mIDN) += 1
                                        mBadList(mIDN).Add(Hex(bn))
                                        If mBadList(mIDN).Count < 5 Then
                                            ReportAlarm("适配器#" & (mIDN + 1).ToString & ": 跳过坏块, 在块 " & bn & "(" & Hex(bn) & "h).", False)
                                        ElseIf mBadList(mIDN).Count = 5 Then
                                            ReportAlarm("适配器#" & (mIDN + 1).ToString & ": 跳过坏块 ...", False)
                                        End If
                                        ' Exceeding the partition's allowed bad-block count
                                        ' removes the adapter. A limit of 2 fails on the third bad
                                        ' block found in that partition.
                                        If mBadCount(mIDN) > pMaxBad Then
                                            mdAct = mdAct And (&HFF - cb)
                                            mRep.Md = mRep.Md And (&HFF - cb)
                                            ReportError(mIDN, "", "校验错误(EVP03), 在块 " & bn.ToString & "(" & Hex(bn) & "h), 所在分区" & pn.ToString & " 坏块超限(" & mBadCount(mIDN).ToString & ">" & pMaxBad.ToString & ")!")
                                            If mRep.Md = 0 Then
                                                ReportError("校验失败", "校验器件失败(EVP04)")
                                                fs.Close()
                                                Return False
                                            End If
                                            Exit For
                                        End If
                                        ' In mode 1, a bad block at pEnd leaves no spare block for
                                        ' the current buffer block, so the adapter is removed.
                                        If mAppIni.SkipBadBlockMode = 1 And bn = pEnd Then
                                            mdAct = mdAct And (&HFF - cb)
                                            mRep.Md = mRep.Md And (&HFF - cb)
                                            ReportError(mIDN, "", "校验错误(EVP13), 在块 " & bn.ToString & "(" & Hex(bn) & "h), 芯片所在分区" & pn.ToString & " 末块(" & Hex(bn) & "h)为坏块, 已没空闲块校验数据块(" & Hex(bufBlock) & "h)!")
                                            If mRep.Md = 0 Then
                                                ReportError("校验失败", "校验器件失败(EVP014)")
                                                fs.Close()
                                                Return False
                                            End If
                                        End If
                                    Next
                                    ' If the scan ran past pEnd without finding a good block, or
                                    ' started there, the adapter sits out this buffer block. The
                                    ' partition loop stops scanning other adapters once none are
                                    ' active.
                                    If bn > pEnd Then
                                        mdAct = mdAct And (&HFF - cb)
                                        If mdAct = 0 Then Exit For
                                    End If
                                Next
                            End If

                            If mdAct > 0 Then
                                ' The file offset comes from the buffer block, while each
                                ' adapter's device address comes from mAddCmdList. Only adapters
                                ' in mdAct are compared.
                                res = clsDll.VerifyNand(fs, bufBlock * mSizeBlock, mAddCmdList, mSizeBlock, mSizePage, mdAct, mRep.Rmd, mSwBit, mSwByte)
                                If isCancel(res, "ECM030") Then
                                    fs.Close()
                                    Return False
                                End If
                                ' A call-level failure ends the whole verify at once and reports
                                ' addresses using chip 0's geometry.
                                If res <> gRes.ResOk Then
                                    fs.Close()
                                    ReportError("校验失败", "校验失败(EVP05), 在缓冲区块 " & bufBlock.ToString & "(" & Hex(bufBlock) & "h), 地址 " _
                                                & Hex(bufBlock * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) & "h(x" & mDev.BwNand(0) & ").   (" & Now.ToString & ")")
                                    Return False
                                End If
                                ' Adapters that were active but are missing from the returned Rmd
                                ' mask failed the compare and are removed one by one.
                                For mIDN = 0 To mDev.Md - 1
                                    cb = 2 ^ mIDN
                                    If (mdAct And cb) = 0 Then Continue For
                                    If (mRep.Rmd And cb) > 0 Then Continue For
                                    mRep.Md = mRep.Md And (&HFF - cb)
                                    ReportError(mIDN, "校验错误", "校验错误(EVP06), 在块 " & mBlockNo(mIDN).ToString & "(" & Hex(mBlockNo(mIDN)) & "h), 地址" _
                                                & Hex(mBlockNo(mIDN) * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) & "h(x" & mDev.BwNand(0) & "). bufferblock=" _
                                                & Hex(bufBlock) & "h 0x" & Hex(bufBlock * mDev.SizeNandBlock(0)) & ", " & mSwBit.ToString & "/" & mSwByte.ToString)
                                    If mRep.Md = 0 Then
                                        ReportError("校验失败", "校验器件失败(EVP07)")
                                        fs.Close()
                                        Return False
                                    End If
                                Next
                            End If

                            ' The loop ends after pBlocks buffer blocks, counting those skipped on
                            ' every adapter.
                            mBlockCount += 1
                            If mBlockCount = pBlocks Then Exit Do
                            bufBlock += 1
                            For mIDN = 0 To mDev.Md - 1
                                cb = 2 ^ mIDN
                                ' Only adapters still in mRep.Md advance to their next physical
                                ' block. In mode 1, running off the chip end fails the whole
                                ' verify.
                                If (mRep.Md And CInt(2 ^ mIDN)) = 0 Then Continue For
                                mBlockNo(mIDN) += 1
                                If mBlockNo(mIDN) >= mMaxBlock Then
                                    If mAppIni.SkipBadBlockMode = 1 Then
                                        ReportError("校验失败", "校验器件失败(EVP08)")
                                        fs.Close()
                                        Return False
                                    End If
                                    mdAct = mdAct And (&HFF - cb)
                                    If mdAct = 0 Then Exit Do
                                End If
                            Next
                        Loop
                    End If
                Next
                ' After all partitions of a chip are done, its buffer file is closed and the
                ' bad-block summaries are reported.
                fs.Close()

                Dim sList As String
                Dim n As Integer
                For mIDN = 0 To mDev.Md - 1
                    If (mRep.Md And CInt(2 ^ mIDN)) = 0 Then Continue For
                    If mBadList(mIDN) Is Nothing Then Continue For
                    If mBadList(mIDN).Count > 0 Then
                        n = mBadList(mIDN).Count - 1
                        ReDim aList(n)
                        For bn = 0 To n
                            aList(bn) = mBadList(mIDN)(bn).ToString & "h"
                        Next
                        ' Long lists are shortened to the first eight entries, then "...", then
                        ' the last one. For 12 bad blocks, entries 1 to 8 and entry 12 are shown.
                        If mBadList(mIDN).Count > 10 Then
                            sList = String.Join(",", aList, 0, 8) & "..." & mBadList(mIDN)(mBadList(mIDN).Count - 1).ToString & "h."
                        Else
                            sList = String.Join(",", aList) & "."
                        End If
                        ' The wording reflects the mode: in mode 2 bad blocks were ignored in
                        ' place, while the other modes skipped over them.
                        If mAppIni.SkipBadBlockMode = 2 Then
                            ReportAlarm("适配器#" & (mIDN + 1).ToString & ": 忽略芯片坏块数目共 " & mBadList(mIDN).Count.ToString & "块: " & sList, False)
                        Else
                            ReportAlarm("适配器#" & (mIDN + 1).ToString & ": 跳过芯片坏块数目共 " & mBadList(mIDN).Count.ToString & "块: " & sList, False)
                        End If
                    End If
                Next
            Next
            ' Success is reported only after every chip index has been processed with at least one
            ' adapter still in mRep.Md.
            ReportSuccess(Lang("校验成功", "Verify success"), Lang("校验器件成功", "Verify device success."))
            Return True
        Catch ex As Exception
            If fs IsNot Nothing Then fs.Close()
            ' Any exception clears the whole adapter mask, so every adapter ends as failed.
            mRep.Md = 0
            ReportError(Lang("校验错误", "Verify Error"), Lang("校验器件错误(EVPFF)", "Verify device error(EVPFF).") & vbCrLf & ex.ToString)
            Return False
        End Try
    End Function

#End Region

End Class
