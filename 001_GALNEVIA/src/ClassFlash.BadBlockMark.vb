' Marks NAND blocks as bad on a group of programmer adapters by erasing each block and programming
' it with all-zero bytes, so that its spare marker bytes read back as zero. Each adapter owns one
' bit in every adapter mask. WriteNandBadBlockMark handles one block per adapter after a verify
' failure. It records each marked block in the caller's list, in the returned mask rrmd and in the
' shared table mBBT. WriteNandAllBadBlock walks mBBT and re-marks every flagged block, checking
' the marker bytes again. Both functions clear an adapter's bit in mRep.Md when that adapter
' fails, and both unlock the device with ECC off before writing.
Imports System.Threading
Imports Microsoft.VisualBasic.ControlChars
Imports UP2013DLL.ClassDll
Imports UP2013Module.ModuleDLL

Partial Class ClassFlash

    ''' <summary>
    ''' Expects addrBlock and bbNew to have an entry for each adapter index, with each bbNew list
    ''' already created. Any exception, such as a missing list, lands in the Catch. rrmd is reset
    ''' here and comes back holding the bits of the adapters whose block was marked.
    ''' </summary>
    Private Function WriteNandBadBlockMark(ce As Integer, addrBlock() As Long, smd As Integer, vmd As Integer, ByRef rrmd As Integer, ByRef bbNew() As ArrayList) As Boolean
        Try
            Dim bw As Integer = mDev.BwNand(ce)
            Dim pageSize As Integer = mDev.SizeNandPage(ce)
            Dim blockSize As Integer = mDev.SizeNandBlock(ce)
            Dim blockSumSize As Integer = mDev.SizeNandBlockSum(ce)
            Dim mainSize As Integer = mDev.SizeNandMain(ce)
            Dim spareSize As Integer = mDev.SizeNandSpare(ce)

            'block size
            Dim pageNum As Integer = blockSize \ pageSize

            'Page size
            If spareSize = 0 Then 'spare size=0
                ' Example: a 2048-byte main area with no spare gets 64 spare bytes, so pageSize
                ' becomes 2112. pageNum was taken from the unpadded sizes, so a 64-page block
                ' grows to 2112*64 = 135168 bytes.
                If mainSize < &H1000 Then
                    spareSize = &H40
                Else
                    spareSize = &H80
                End If
                pageSize = mainSize + spareSize

                blockSize = pageSize * pageNum
            End If

            'Bufmain
            Dim BufMain(blockSize - 1) As Byte
            Dim BufMain1(blockSize - 1) As Byte

            'Bufspare
            Dim BufSpare(63) As Byte
            Dim BufSpare1(63) As Byte

            'address
            Dim addr(mDev.Md - 1) As Long

            ' Only adapters whose bit is set in exactly one of smd and vmd are processed. For
            ' example, smd=&H7 and vmd=&H5 give md=&H2, which selects adapter 1 only.
            Dim md As Integer = smd Xor vmd

            'UnlockAll
            SpiNandUnlock(md, False)

            'set rrmd
            rrmd = 0

            'Erase before write
            Dim res As gRes
            For ii = 0 To mDev.Md - 1
                ' Adapter ii owns bit 2^ii in md, mRep.Md and rrmd.
                Dim dd As Integer = 2 ^ ii
                If (md And dd) = 0 Then GoTo next5

                'Report Alarm
                ReportAlarm(ii, Lang("逐块校验错误, 标志新坏块 ", "Verify error block-by-block, mark new bad block ") & addrBlock(ii).ToString & "(" & Hex(addrBlock(ii)) & "h), 地址 " & Hex((addrBlock(ii) * blockSize) \ (bw \ 8)) & "h(x" & bw.ToString & ")...", False)

                'Select ce (For sandisk dual ce)
                clsDll.SetMd(dd)
                clsDll.SelectCeNand(0)

                'Erase
                addr(ii) = addrBlock(ii) * blockSize
                ' The erase happens before the block-0 test below, so block 0 is erased even
                ' though it is then rejected.
                res = clsDll.EraseNandBlock(addrBlock(ii), 1, blockSize, pageSize, dd, BufSpare1, BufSpare)
                If IsCancel(res, "ECM024") Then Return False

                'first block no mark
                If addrBlock(ii) = 0 Then
                    ' Block 0 is never marked, and the adapter is dropped with an error instead.
                    ' 255 - dd clears this adapter's bit within the low eight bits of both masks.
                    md = md And (255 - dd)
                    mRep.Md = mRep.Md And (255 - dd)
                    ReportError(ii, Lang("编程错误", "Program Error"), Lang("编程错误", "Program Error") & "(EWB120), Block " & addrBlock(ii).ToString & "(" & Hex(addrBlock(ii)) & "h), Addr " & Hex((addrBlock(ii) * blockSize) \ (bw \ 8)) & "h(x" & bw.ToString & ")")
                    GoTo next5
                End If

                'check bad block info
                res = clsDll.WriteNand(BufMain, addr, blockSize, pageSize, dd, mRep.Rmd)
                If IsCancel(res, "ECM025") Then Return False
                ' A write counts only if it returns ResOK and the result mask Rmd equals exactly
                ' this adapter's bit.
                If Not (res = gRes.ResOK) Or Not mRep.Rmd = dd Then
                    md = md And (255 - dd)
                    mRep.Md = mRep.Md And (255 - dd)
                    ReportError(ii, Lang("编程错误", "Program Error"), Lang("编程错误", "Program Error") & "(EWB125), Block " & addrBlock(ii).ToString & "(" & Hex(addrBlock(ii)) & "h), Address " & Hex((addrBlock(ii) * blockSize) \ (bw \ 8)) & "h(x" & bw.ToString & ")")
                    GoTo next5
                End If

                ' Reallocating clears the read buffer, so bytes read for an earlier adapter cannot
                ' satisfy the marker check.
                ReDim BufMain1(blockSize - 1)
                res = clsDll.ReadNand(BufMain1, addr(ii), blockSize, pageSize, dd, mRep.Rmd)
                If IsCancel(res, "ECM026") Then Return False
                If Not (res = gRes.ResOK) Or Not mRep.Rmd = dd Then
                    md = md And (255 - dd)
                    mRep.Md = mRep.Md And (255 - dd)
                    ReportError(ii, Lang("编程错误", "Program Error"), Lang("编程错误", "Program Error") & "(EWB126), Block " & addrBlock(ii).ToString & "(" & Hex(addrBlock(ii)) & "h), Address " & Hex((addrBlock(ii) * blockSize) \ (bw \ 8)) & "h(x" & bw.ToString & ")")
                    GoTo next5
                End If

                ' Fails only when the first spare byte of page 0 (offset mainSize) and of page 1
                ' (mainSize + pageSize) are both non-zero. A single zero byte is enough to accept
                ' the mark.
                If (BufMain1(mainSize) <> 0) And (BufMain1(mainSize + pageSize) <> 0) Then
                    md = md And (255 - dd)
                    mRep.Md = mRep.Md And (255 - dd)
                    ReportError(ii, "", "编程错误(EWB128), 在块 " & addrBlock(ii).ToString & "(" & Hex(addrBlock(ii)) & "h), 地址 " & Hex((addrBlock(ii) * blockSize) \ (bw \ 8)) & "h(x" & bw.ToString & ")")
                    GoTo next5
                End If

                rrmd = rrmd Or dd
                bbNew(ii).Add(Hex(addrBlock(ii)))
                ' mBBT is one flat table with a row of blockSumSize entries per adapter. For
                ' example, adapter 2 and block 5 with 1024 blocks sets index 2053.
                mBBT(ii * blockSumSize + addrBlock(ii)) = 1
next5:
            Next ii

            ' Tests the overall mask, so the call fails only when every adapter has been dropped,
            ' whether in this loop or earlier.
            If mRep.Md = 0 Then
                ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device failed") & "(EWB129)")
                Return False
            End If

            'LockAll
            SpiNandUnlock(md, mAppIni.IntEccEnable)

            Return True
        Catch ex As Exception
            ' Any exception drops all adapters, so later steps treat the whole run as failed.
            mRep.Md = 0
            ReportAlarm(ex.ToString(), False)
            ReportError(Lang("编程错误", "Program Error"), Lang("编程器件错误(EWB100)", "Program device error(EWB100)"))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Re-marks every block flagged in mBBT using chip select 0's geometry. It returns False on
    ''' cancel or as soon as every adapter has been dropped.
    ''' </summary>
    Private Function WriteNandAllBadBlock() As Boolean
        Dim ce As Integer = 0
        Dim bw As Integer = mDev.BwNand(ce)
        Dim blockSize As Integer = mDev.SizeNandBlock(ce)
        Dim pageSize As Integer = mDev.SizeNandPage(ce)
        Dim mainSize As Integer = mDev.SizeNandMain(ce)
        Dim pageNum As Integer = blockSize \ pageSize
        Dim blockSum As Integer = mDev.SizeNandBlockSum(ce)

        If mDev.SizeNandSpare(ce) = 0 Then
            ' The spare is padded by 64 bytes per page below 4096 main bytes and 128 from there
            ' up, and the block is rebuilt from the page count taken before padding.
            If mainSize < &H1000 Then pageSize = mainSize + &H40 Else pageSize = mainSize + &H80
            blockSize = pageSize * pageNum
        End If

        'UnLockAll
        SpiNandUnlock(mRep.Md, False)

        'address
        Dim addr(mDev.Md - 1) As Long
        Dim dd As Integer

        'find bad block for each adapter
        Dim bbmd As Integer = 0
        ' The first pass adds each active adapter's flagged blocks to mBadBlocks without resetting
        ' it, and collects in bbmd the adapters that have any flagged block.
        For jj As Integer = 0 To blockSum - 1
            For ii = 0 To mDev.Md - 1
                dd = 2 ^ ii
                If (mRep.Md And dd) = 0 Then GoTo next6

                If (mBBT(ii * blockSum + jj) > 0) Then
                    mBadBlocks(ii) += 1
                    bbmd = bbmd Or dd
                End If
next6:
            Next ii
        Next jj

        ' With nothing to mark, only the ECC lock step runs.
        If bbmd = 0 Then
            If mAppIni.IntEccEnable Then SpiNandUnlock(mRep.Md, True)
            Return True
        End If

        ReportStart(Lang("正在校验", "Programing"), "正在检测器件坏块" & CalcAdNo(mRep.Md, False) & " ...")

        'convert "Long  Pulse" to ms
        Dim timeout As Integer
        ' The timeout in ms scales with the unpadded block size. For example, PulseNand 10 with a
        ' 131072-byte block gives 1310720 \ 20000 = 65, plus 3000 = 3065.
        timeout = mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000
        Dim res As gRes
        res = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, timeout)
        res = clsDll.SetMd(mRep.Md)

        'Buffer Main  Buffer spare
        Dim Bufspare(63) As Byte
        Dim Bufspare1(63) As Byte
        Dim BufMain(blockSize - 1) As Byte
        Dim BufMainTemp(blockSize - 1) As Byte

        Dim bbm As Integer = 0
        ' Blocks form the outer loop. An adapter dropped at one block is skipped for all later
        ' blocks because its mRep.Md bit is gone.
        For jj As Integer = 0 To blockSum - 1
            'Erase before write
            bbm = 0
            For ii = 0 To mDev.Md - 1
                dd = 2 ^ ii
                If (mRep.Md And dd) = 0 Then GoTo next7

                'Verify pass block
                If Not mBBT(ii * blockSum + jj) > 0 Then GoTo next7
                bbm = bbm Or dd

                'Report Alarm
                addr(ii) = CLng(jj) * blockSize
                ReportAlarm("适配器#" & (ii + 1).ToString & ": 检测/标志坏块 " & CStr(jj) & "(" & Hex(jj) & "h), 地址 " & Hex(jj * blockSize \ (bw \ 8)) & "h(x" & bw.ToString & ")", False)

                'Select ce (for sandisk)
                clsDll.SetMd(dd)

                'Erase
                res = clsDll.EraseNandBlock(jj, 1, blockSize, pageSize, dd, Bufspare1, Bufspare)
                ReportAlarmSdk("clsDll.EraseNandBlock(i=" & Hex(jj) & "h, 1, blockSize=" & Hex(blockSize) & ", pageSize=" & Hex(pageSize) & ", dd=" & Hex00(dd) & ", bbTable, bbState)")
                If IsCancel(res, "ECM014") Then Return False

                'Write Buf first spare byte = 0 for bbm
                res = clsDll.WriteNand(BufMain, addr, blockSize, pageSize, dd, mRep.Rmd)
                ReportAlarmSdk("clsDll.WriteNand(buf00=" & HexALL(BufMain, 0, 8, "") & "h-" & HexALL(BufMain, mainSize, 8, "") & "h, 1, addr=" & Hex(addr(ii)) & ", blockSize=" & Hex(blockSize) & ", pageSize=" & Hex(pageSize) & ", dd=" & Hex00(dd) & ", Rmd=" & Hex00(mRep.Rmd))
                If IsCancel(res, "ECM015") Then Return False

                'check bad block info
                res = clsDll.ReadNand(BufMainTemp, addr(ii), blockSize, pageSize, dd, mRep.Rmd)
                ReportAlarmSdk("clsDll.WriteNand(buf=" & HexALL(BufMainTemp, 0, 8, "") & "h-" & HexALL(BufMainTemp, mainSize, 8, "") & "h, 1, addr=" & Hex(addr(ii)) & ", blockSize=" & Hex(blockSize) & ", pageSize=" & Hex(pageSize) & ", dd=" & Hex00(dd) & ", Rmd=" & Hex00(mRep.Rmd))
                If IsCancel(res, "ECM016") Then Return False

                ' A read that is not ResOK drops this adapter, and the whole run ends if no
                ' adapter is left.
                If Not (res = gRes.ResOK) Then
                    mRep.Md = mRep.Md And (255 - dd)
                    ReportError(ii, "", "适配器#" & (ii + 1).ToString & ": 检测/标志坏块错误(EBB03), 在块 " & CStr(jj) & "(" & Hex(jj) & "h), 地址 " & Hex(jj * blockSize \ (bw \ 8)) & "h(x" & bw.ToString & ")")
                    If mRep.Md = 0 Then
                        ReportError("编程失败", "编程器件失败(EBB04)")
                        Return False
                    End If
                    GoTo next7
                End If

                Dim verifyPass As Boolean = False
                ' addr0 and buf0 keep the second checked offset and both marker bytes for the
                ' error text.
                Dim addr0 As Integer = mainSize
                Dim buf0(1) As Byte

                ' Dosilicon DS35 parts are checked at the first spare byte of pages 0 and 1, and
                ' all other parts at page 0 and the last page. Unlike WriteNandBadBlockMark, both
                ' bytes must be zero to pass. For example, 64 pages of 2112 bytes put the second
                ' byte at 2048 + 2112*63 = 135104.
                If UCase(mDev.Manu) = "DOSILICON" And InStr(mDev.Device, "DS35") > 0 Then
                    'DS35 check first
                    If (BufMainTemp(mainSize) = 0) And (BufMainTemp(mainSize + pageSize) = 0) Then verifyPass = True
                    buf0(0) = BufMainTemp(mainSize)
                    buf0(1) = BufMainTemp(mainSize + pageSize)
                    addr0 = mainSize + pageSize
                Else
                    'Default check last block
                    If (BufMainTemp(mainSize) = 0) And (BufMainTemp(mainSize + pageSize * (pageNum - 1)) = 0) Then verifyPass = True
                    buf0(0) = BufMainTemp(mainSize)
                    buf0(1) = BufMainTemp(mainSize + pageSize * (pageNum - 1))
                    addr0 = mainSize + pageSize * (pageNum - 1)
                End If

                If verifyPass Then
                Else
                    ' A failed mark drops only this adapter, and the run continues with the rest
                    ' unless none remain.
                    mRep.Md = mRep.Md And (255 - dd)
                    ReportError(ii, "", "适配器#" & (ii + 1).ToString & ": 标志坏块错误(EBB05), 在块 " & CStr(jj) & "(" & Hex(jj) & "h), 地址 " & Hex(jj * blockSize \ (bw \ 8)) & "h(x" & bw.ToString & "), 0x" & Hex(addr0) & "=" & HexALL(buf0, 0, 2, "") & "h.")
                    If mRep.Md = 0 Then
                        ReportError("编程失败", "编程器件失败(EBB06)")
                        Return False
                    End If
                End If
next7:
            Next ii
        Next jj

        'LockAll
        If mAppIni.IntEccEnable Then SpiNandUnlock(mRep.Md, True)

        ' Reaching here means mRep.Md is non-zero, though some adapters may have been dropped
        ' along the way.
        Return True
    End Function


End Class
