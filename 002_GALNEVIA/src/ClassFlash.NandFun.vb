' Manages the programmer's on-disk buffer images and sends SPI NAND command sequences through
' clsDll. ClearBuffer and FillArea recreate and fill the buffer files. GetUbaInfoByScanBuffer and
' ScanFileNandBin scan them block by block for all-FFh content, and their results feed the
' partition table, the block counts and the checksum report. The SPI NAND helpers select adapters
' with a CMD_WORD bitmask, drive CE_B low and high around each command, read ID bytes and
' registers A0h/B0h/C0h into mSpiReg (8 slots per adapter), and write register values back.
' SpiNandLockReg rewrites values that an earlier read stored, so that read must come first.
' TestMhf chains clearing, partition loading and a full flash read into one run.
Option Compare Text
Imports System.Runtime.InteropServices
Imports UP2013Module.ModuleDLL
Imports GALNEVIA.ModuleApp
Imports GALNEVIA.ModuleCommon
Imports UP2013DLL

Partial Class ClassFlash

    ''' <summary>
    ''' 从拷贝到缓冲区的FF缓冲区文件，获取有效墙位置；
    ''' </summary>
    Friend Function GetUbaInfoByScanBuffer(ByRef dbt_ff As Integer(), ByRef partTable As Integer()) As Boolean
        ' Reads Buffer0.buf one block at a time and marks each block in dbt_ff: 1 when every byte
        ' is FFh, 0 otherwise. The non-blank blocks are counted into mDBT_Count. It then walks the
        ' user area from partTable(1) down to partTable(0) to find the last non-blank block, and
        ' stores the programmable block count in partTable(2). Returns False on cancel or any
        ' exception and True otherwise. partTable(2) is left unchanged when the whole area is
        ' blank.
        Dim mp As Integer
        Dim res As gRes = gRes.R1
        Dim fs As System.IO.FileStream
        fs = New System.IO.FileStream(mOpt.BufferPath & "\Buffer0.buf", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        Try
            Dim pageNo As Integer, i As Integer, blockNo As Integer
            Dim adr As Long, prog As Integer

            Dim smd As Integer = 0
            Dim bw As Integer = mDev.BwNand(smd)
            Dim pageSize As Integer = mDev.SizeNandPage(0)
            Dim blockSize As Integer = mDev.SizeNandBlock(smd)
            Dim blockSum As Integer = mDev.SizeNandBlockSum(smd)
            Dim bytesBlock(blockSize - 1) As Byte
            Array.Clear(bytesBlock, 0, blockSize)
            ReDim dbt_ff(blockSum - 1)
            Array.Clear(dbt_ff, 0, blockSum)
            Dim dbt_amount As Integer = 0
            Dim endBlock As Integer
            For blockNo = 0 To blockSum - 1
                ' Progress is the share of blocks visited; reporting only when the integer percent
                ' changes keeps Report from running once per block.
                prog = CInt(blockNo * 100 / blockSum)
                If prog > 100 Then prog = 100
                If mp <> prog Then
                    mp = prog
                    mRep.Prog = prog : Report()
                End If
                ' Cancellation is polled before each block read, so the file is closed and False
                ' returned without filling the rest of dbt_ff.
                If isCancel(CType(255, gRes), "ECM000") Then
                    fs.Close()
                    Return False
                End If
                ' CLng forces a 64-bit product; with Integer arithmetic a block index times the
                ' block size would overflow once the offset passes 2 GiB.
                adr = blockNo * CLng(blockSize)
                fs.Seek(adr, IO.SeekOrigin.Begin)
                fs.Read(bytesBlock, 0, blockSize)
                For i = 0 To blockSize - 1
                    If bytesBlock(i) <> &HFF Then
                        Exit For
                    End If
                Next
                ' Exit For leaves i at the first non-FFh byte, while a full pass leaves i equal to
                ' blockSize, so i < blockSize means the block holds data.
                If i < blockSize Then
                    dbt_ff(blockNo) = 0
                    dbt_amount += 1
                Else
                    dbt_ff(blockNo) = 1
                End If
            Next
            fs.Close()
            mDBT_Count = dbt_amount

            endBlock = -1
            ' Scans backward so the first non-blank block found is the last one in the area.
            ' Example: partTable(0)=10 and partTable(1)=99, with block 50 the last holding data,
            ' gives partTable(2)=50-10+1=41 and endBlock=10+41-1=50. If partTable(1) is below
            ' partTable(0), the loop body never runs.
            For blockNo = partTable(1) To partTable(0) Step -1
                If dbt_ff(blockNo) <> 1 Then
                    partTable(2) = blockNo - partTable(0) + 1 '获取最后有效可编程块数目
                    endBlock = partTable(0) + partTable(2) - 1 '获取最后可编程块位置
                    Exit For
                End If
            Next
            ' endBlock stays -1 only when every block in the range is all FFh; that case sets
            ' WriteBlankBlock so the whole area is programmed.
            If endBlock >= 0 Then
                ReportSuccess(Lang("扫描完成", "Scan success"), Lang("检测到 [用户数据块区域]有效数据块数目 " & dbt_amount & ", 末块为 ", "Scanned buffer success. The last actual data block of User Block Area is block ") & endBlock.ToString() & "(" & Hex(endBlock) & "h)")
            Else
                mAppIni.WriteBlankBlock = True
                ReportSuccess(Lang("扫描完成", "Scan success"), Lang("检测到 [用户数据块区域] 均为空白块, 默认编程所有块", "Scanned buffer success. All User Block Area are blank block. "))
            End If
            Return True
        Catch ex As Exception
            mRep.Md = 0
            ReportError(Lang("扫描错误", "Scan error"), Lang("扫描缓冲区错误(E301)!", "Scan buffer error."))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For each area in mDev.SizeNand, recreates buffer&lt;i&gt;.buf at exactly that area's size
    ''' and fills every byte with clearValue through FillArea in 8 MiB (&amp;H800000) chunks.
    ''' Returns False when a file cannot be sized (reported as insufficient disk space) or when
    ''' mCancel is set after an area is filled. Returns True once all areas are cleared.
    ''' </summary>
    Friend Function ClearBuffer(ByVal clearValue As Byte) As Boolean
        ReportOnceStart(Lang("清空缓冲区", "Clearing"), Lang("清空缓冲区...", "Clear buffer for empty."))
        mRep.Times = My.Computer.Clock.TickCount
        mCancel = False
        mCancel = False
        Dim t1 As Single = My.Computer.Clock.TickCount
        Dim errMsg As String = ""
        Dim fs As IO.FileStream
        Dim areaSize(mDev.SizeNand.Length - 1) As Long
        Dim i As Integer
        Dim checkSum As Long
        For i = 0 To mDev.SizeNand.Length - 1
            areaSize(i) = mDev.SizeNand(i)
            fs = New IO.FileStream(mOpt.BufferPath & "\buffer" & i.ToString() & ".buf", IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
            Try
                ' Truncating to zero first drops any old content past the new size; extending to
                ' the full size at once is where a full disk throws, before any filling starts.
                fs.SetLength(0)
                fs.SetLength(areaSize(i))
            Catch ex As Exception
                fs.Flush()
                fs.Close()
                errMsg = "清空错误在缓冲区 " & gAreaName(i) & ". [EF102] " & vbCrLf & Lang("检测到当前磁盘空间不足！ " & vbCrLf & "请先确认磁盘空间大于 ", "There is insufficient space on the disk." & vbCrLf & "Please confirm the disk space is greater than ") & CStr(areaSize(i)) & " Bytes.  "
                ReportError(("清空错误"), errMsg)
                mRep.Md = 0
                Return False
            End Try
            ' FillArea's return value is not used; a cancel inside it is seen through the mCancel
            ' test after the file is closed.
            FillArea(fs, &H800000, areaSize(i), 0, areaSize(i) - 1, clearValue, checkSum)
            fs.Flush()
            fs.Close()
            If mCancel Then Return False
        Next i
        ReportOnceEnd("")
        ReportSuccess(Lang("清空完成", "Cleared"), Lang("已清空缓冲区为 " & ModuleCommon.Hex00(clearValue) & "h", "Already cleared buffer to " & ModuleCommon.Hex00(clearValue) & "h for all area."))
        Return True
    End Function

    ''' <summary>
    ''' Writes fillByte over startAddr..endAddr of fw, both ends included, reusing one prefilled
    ''' chunk of blockSize bytes. checkSum is computed arithmetically rather than read back: 1024
    ''' bytes of FFh give 1024*255=261120. Returns False as soon as mCancel is set and True
    ''' otherwise.
    ''' </summary>
    Private Function FillArea(ByVal fw As IO.FileStream, ByVal blockSize As Integer, ByVal bufferSize As Long, ByVal startAddr As Long, ByVal endAddr As Long, ByVal fillByte As Integer, ByRef checkSum As Long) As Boolean
        Dim buf(blockSize - 1) As Byte
        Dim i As Integer
        For i = 0 To buf.Length - 1
            buf(i) = fillByte
        Next
        checkSum = (endAddr - startAddr + 1) * fillByte
        Dim prog As Integer, mp As Integer
        Dim pos As Long
        ' VB evaluates the Step once, so trimming blockSize below only shortens the write. Example
        ' with an 8 MiB chunk and endAddr=&H9FFFFF: pos 0 writes 8 MiB, then pos &H800000 is
        ' trimmed to &H9FFFFF-&H800000+1=&H200000 bytes and the loop ends.
        For pos = startAddr To endAddr Step blockSize
            If mCancel Then Return False
            If pos + blockSize > endAddr Then blockSize = endAddr - pos + 1
            fw.Seek(pos, IO.SeekOrigin.Begin)
            fw.Write(buf, 0, blockSize)
            ' Progress is measured against bufferSize, not the fill range, so a partial range
            ' reports a percentage of the whole buffer.
            prog = CInt(pos * 100 / bufferSize)
            If mp <> prog Then
                mp = prog
                mRep.Prog = prog : Report()
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Selects adapter adno by the bitmask 2^adno (adno 2 gives 4), sends FFh and waits 1 ms, then
    ''' sends 9Fh and reads the ID. The first byte read is discarded; the next becomes idm and the
    ''' following two are concatenated into idv. Each byte is masked to its low 8 bits and formatted
    ''' by Hex00. A closing FFh and a 10 ms wait end the sequence, and the result is always True.
    ''' </summary>
    Private Function SpiNandReadId_w9Fr00r3B(ByVal adno As Integer, ByRef idm As String, ByRef idv As String) As Boolean
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CMD_WORD, 2 ^ adno)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &HFF)
        clsDll.op(gOp.CE_B, 1)
        Threading.Thread.Sleep(1)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H9F)
        clsDll.Ip(gOp.DATA32_READ)
        idm = Hex00(clsDll.Ip(gOp.DATA32_READ) And &HFF)
        idv = Hex00(clsDll.Ip(gOp.DATA32_READ) And &HFF)
        idv &= Hex00(clsDll.Ip(gOp.DATA32_READ) And &HFF)
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CMD_CYCLE, &HFF)
        Threading.Thread.Sleep(10)
        Return True
    End Function

    ''' <summary>
    ''' Uses the same selection and reset as the variant above, but a data cycle of 00h follows 9Fh
    ''' instead of a discarded read, and three bytes give idm and idv. It then issues 05h with A0h,
    ''' B0h and C0h and stores each byte in mSpiReg at 8*adno, +1 and +2; SpiNandLockReg later
    ''' writes the first two back.
    ''' </summary>
    Private Function SpiNandReadId_w9Fw00r3B(ByVal adno As Integer, ByRef idm As String, ByRef idv As String) As Boolean
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CMD_WORD, 2 ^ adno)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &HFF)
        clsDll.op(gOp.CE_B, 1)
        Threading.Thread.Sleep(1)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H9F)
        clsDll.op(gOp.DATA_CYCLE, 0)
        idm = Hex00(clsDll.Ip(gOp.DATA32_READ) And &HFF)
        idv = Hex00(clsDll.Ip(gOp.DATA32_READ) And &HFF)
        idv &= Hex00(clsDll.Ip(gOp.DATA32_READ) And &HFF)

        '******** SPINAND读取状态寄存器A0B0
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H5)
        clsDll.op(gOp.DATA_CYCLE, &HA0)
        mSpiReg(8 * adno) = CByte(clsDll.Ip(gOp.DATA32_READ) And &HFF) '读取数据
        clsDll.op(gOp.CE_B, 1)

        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H5)
        clsDll.op(gOp.DATA_CYCLE, &HB0)
        mSpiReg(8 * adno + 1) = CByte(clsDll.Ip(gOp.DATA32_READ) And &HFF) '读取数据

        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H5)
        clsDll.op(gOp.DATA_CYCLE, &HC0)
        mSpiReg(8 * adno + 2) = CByte(clsDll.Ip(gOp.DATA32_READ) And &HFF) '读取数据

        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CMD_CYCLE, &HFF)
        Threading.Thread.Sleep(10)
        Return True
    End Function

    ''' <summary>
    ''' Sends 06h before 9Fh and reads four bytes with no dummy cycle: one into idm and three into
    ''' idv. Unlike the other variants, it ends without a trailing FFh or wait.
    ''' </summary>
    Private Function SpiNandReadId_w9Fr3B(ByVal adno As Integer, ByRef idm As String, ByRef idv As String) As Boolean
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CMD_WORD, 2 ^ adno)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &HFF)
        clsDll.op(gOp.CE_B, 1)
        Threading.Thread.Sleep(1)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H6)
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H9F)
        idm = Hex00(clsDll.Ip(gOp.DATA32_READ) And &HFF)
        idv = Hex00(clsDll.Ip(gOp.DATA32_READ) And &HFF)
        idv &= Hex00(clsDll.Ip(gOp.DATA32_READ) And &HFF)
        idv &= Hex00(clsDll.Ip(gOp.DATA32_READ) And &HFF)
        clsDll.op(gOp.CE_B, 1)
        Return True
    End Function

    ''' <summary>
    ''' Acts on each adapter whose bit 2^i is set in mRep.Md. It resets with FFh, then writes
    ''' registers A0h and B0h with the bytes saved in mSpiReg(8*i) and mSpiReg(8*i+1).
    ''' SpiNandReadSreg or SpiNandReadId_w9Fw00r3B fills those slots, so one of them must run first
    ''' for the same adapter. Each write is preceded by 06h, with 20 ms between the two writes.
    ''' </summary>
    Private Function SpiNandLockReg() As Boolean
        Dim errMsg As String = ""
        Dim smd As Integer, adno As Integer, pageNo As Integer, i As Integer, blockNo As Integer
        Dim adr As Long, prog As Integer
        Dim bw As Integer
        For i = 0 To mDev.Md - 1
            smd = 2 ^ i
            ' Adapters absent from the mRep.Md mask are skipped entirely.
            If (mRep.Md And smd) = 0 Then Continue For
            clsDll.op(gOp.CE_B, 1)
            clsDll.op(gOp.CMD_WORD, smd)
            clsDll.op(gOp.CE_B, 0)
            clsDll.op(gOp.CMD_CYCLE, &HFF)
            clsDll.op(gOp.CE_B, 1)
            Threading.Thread.Sleep(10)

            clsDll.op(gOp.CE_B, 0)
            clsDll.op(gOp.CMD_CYCLE, &H6)
            clsDll.op(gOp.CE_B, 1)
            clsDll.op(gOp.CE_B, 0)
            clsDll.op(gOp.CMD_CYCLE, &H1F)
            clsDll.op(gOp.CMD_CYCLE, &HA0)
            clsDll.op(gOp.CMD_CYCLE, mSpiReg(8 * i)) '永久锁定
            clsDll.op(gOp.CE_B, 1)
            Threading.Thread.Sleep(20)

            clsDll.op(gOp.CE_B, 0)
            clsDll.op(gOp.CMD_CYCLE, &H6)
            clsDll.op(gOp.CE_B, 1)
            clsDll.op(gOp.CE_B, 0)
            clsDll.op(gOp.CMD_CYCLE, &H1F)
            clsDll.op(gOp.CMD_CYCLE, &HB0)
            clsDll.op(gOp.CMD_CYCLE, mSpiReg(8 * i + 1)) '永久锁定
            clsDll.op(gOp.CE_B, 1)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Does nothing and returns True unless the device type is SPINAND. Otherwise it picks a
    ''' register sequence by substrings of gcAppName, or, in the generic branch, derives
    ''' register/value pairs from mDev.IdDevNor. Every helper reached here returns True, so the
    ''' result is True on each path.
    ''' </summary>
    Private Function SpiNandUnlock(ByVal smd As Integer, ByVal eccEnable As Boolean) As Boolean
        If UCase(mDev.types) <> "SPINAND" Then Return True
        Dim bUnlocked As Boolean = False
        ' gcAppName is tested with substrings from most to least specific. Every other name,
        ' "SPINAND" alone or none at all, takes the generic branch, which must stay last.
        If InStr(UCase(gcAppName), "SPINAND_ECC90") > 0 Then
            bUnlocked = SpiNandUnlock_ECC9010(smd, eccEnable)
        ElseIf InStr(UCase(gcAppName), "SPINAND_ECCB001") > 0 Then
            bUnlocked = SpiNandUnlock_ECCB001(smd, eccEnable)
        ElseIf InStr(UCase(gcAppName), "SPINAND_ECCB011") > 0 Then
            bUnlocked = SpiNandUnlock_ECCB011(smd, eccEnable)
        ElseIf InStr(UCase(gcAppName), "SPINAND_ECCB008") > 0 Then
            bUnlocked = SpiNandUnlock_ECCB008(smd, eccEnable)
        Else
            '-------------新的ECC/OPT设置，根据闪存IdDevNor的定义
            Dim spec As String() = {"X", "B0H19/09", "B0H18/08", "B0H11/10", "B0H01/01", "90H10/00", "B0H19/09+D0H01/00"}
            Dim sf As Integer() = New Integer(1) {}, val As Byte() = New Byte(1) {}, j As Integer
            '-------------新的ECC/OPT设置，根据闪存IdDevNor的定义
            If UCase(mDev.IdDevNor) = "X" Or UCase(mDev.IdDevNor) = "" Then
                sf(0) = &HB0
                If eccEnable Then val(0) = &H19 Else val(0) = 9
            Else
                '如果是严格按照X[,B0H[scdix]/[eccsize][01]][,90H[devcode1][devcode2]][,B0H[xx]...[dd]]格式的
                Dim mdev_spec As String() = Split(UCase(mDev.IdDevNor), "H")
                sf(0) = CInt("&h" & mdev_spec(0))
                If eccEnable Then val(0) = CByte("&h" & Split(Split(mdev_spec(1), "+")(0), "/")(0)) Else val(0) = CByte("&h" & Split(Split(mdev_spec(1), "+")(0), "/")(1))
                If mdev_spec.Length > 2 Then
                    sf(1) = CInt("&h" & Split(mdev_spec(1), "+")(1))
                    If eccEnable Then val(1) = CByte("&h" & Split(mdev_spec(2), "/")(0)) Else val(1) = CByte("&h" & Split(mdev_spec(2), "/")(1))
                End If
            End If
            bUnlocked = SpiNandUnlock_A0B0(smd, sf(0), val(0))
            ' A second register write happens only when the spec named one; sf(1)=0 means none was
            ' parsed.
            If bUnlocked And sf(1) <> 0 Then bUnlocked = SpiNandUnlock_A0B0(smd, sf(1), val(1))
            ' The log shows only the first register pair, even when a second one was written.
            ReportAlarmSdk(Hex(smd) & " SpiNandUnlock: 0xA0=00, 0x" & Hex(sf(0)) & "=" & Hex00(val(0)) & " (P[15NOR器件ID]=" & mDev.IdDevNor & ")")
        End If
        Return bUnlocked
    End Function

    ''' <summary>
    ''' Selects adapter d by the bitmask 2^d and reads registers A0h, B0h and C0h into mSpiReg(8*d),
    ''' +1 and +2. The read opcode is 05h, or 0Fh when mDev.Manu equals the one manufacturer string
    ''' tested. No FFh reset is sent before or after.
    ''' </summary>
    Private Function SpiNandReadSreg(ByVal d As Integer) As Boolean
        '********SPINAND读取状态寄存器A0B0
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CMD_WORD, 2 ^ d)
        Dim ff As Byte = &H5
        If mDev.Manu = "DOSILICON" Then ff = &HF
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, ff)

        clsDll.op(gOp.DATA_CYCLE, &HA0)
        mSpiReg(8 * d) = CByte(clsDll.Ip(gOp.DATA32_READ) And &HFF) '读取数据
        clsDll.op(gOp.CE_B, 1)

        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, ff)

        clsDll.op(gOp.DATA_CYCLE, &HB0)
        mSpiReg(8 * d + 1) = CByte(clsDll.Ip(gOp.DATA32_READ) And &HFF) '读取数据
        clsDll.op(gOp.CE_B, 1)

        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, ff)

        clsDll.op(gOp.DATA_CYCLE, &HC0)
        mSpiReg(8 * d + 2) = CByte(clsDll.Ip(gOp.DATA32_READ) And &HFF) '读取数据
        clsDll.op(gOp.CE_B, 1)
        Return True
    End Function

    ''' <summary>
    ''' Resets the adapters in mask smd with FFh, clears register A0h to 00h, then writes B0Val to
    ''' register B0Addr. Each write is preceded by 06h, with 20 ms between them. smd is a bitmask,
    ''' not an adapter index.
    ''' </summary>
    Friend Function SpiNandUnlock_A0B0(ByVal smd As Integer, ByVal B0Addr As Integer, ByVal B0Val As Byte) As Boolean
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CMD_WORD, smd)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &HFF)
        clsDll.op(gOp.CE_B, 1)
        Threading.Thread.Sleep(10)

        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H6)
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H1F)
        clsDll.op(gOp.CMD_CYCLE, &HA0)
        clsDll.op(gOp.DATA_CYCLE, &H0)
        clsDll.op(gOp.CE_B, 1)
        Threading.Thread.Sleep(20)

        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H6)
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H1F)
        clsDll.op(gOp.CMD_CYCLE, B0Addr)
        clsDll.op(gOp.DATA_CYCLE, CInt(B0Val))
        clsDll.op(gOp.CE_B, 1)
        Return True
    End Function

    ''' <summary>
    ''' Writes A0h=00h, then B0h=19h with ECC or 09h without; this is the same pair the generic
    ''' branch of SpiNandUnlock uses for an empty IdDevNor.
    ''' </summary>
    Private Function SpiNandUnlock_ECCB019(ByVal smd As Integer, ByVal eccEn As Boolean, Optional ByVal otp As Boolean = False) As Boolean
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CMD_WORD, smd)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &HFF)
        clsDll.op(gOp.CE_B, 1)
        Threading.Thread.Sleep(10)

        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H6)
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H1F)
        clsDll.op(gOp.CMD_CYCLE, &HA0)
        clsDll.op(gOp.CMD_CYCLE, &H0)
        clsDll.op(gOp.CE_B, 1)
        Threading.Thread.Sleep(20)

        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H6)
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H1F)
        clsDll.op(gOp.CMD_CYCLE, &HB0)
        If eccEn = True Then
            clsDll.op(gOp.CMD_CYCLE, &H19)
        Else
            clsDll.op(gOp.CMD_CYCLE, &H9) 'DEFAULT 打开 WUL
        End If

        clsDll.op(gOp.CE_B, 1)
        Return True
    End Function

    ''' <summary>
    ''' Uses the same reset and A0h=00h write, then B0h=18h with ECC or 08h without; across these
    ''' variants the ECC flag toggles bit 10h of the value written.
    ''' </summary>
    Private Function SpiNandUnlock_ECCB008(ByVal smd As Integer, ByVal eccEn As Boolean) As Boolean
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CMD_WORD, smd)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &HFF)
        clsDll.op(gOp.CE_B, 1)
        Threading.Thread.Sleep(10)

        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H6)
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H1F)
        clsDll.op(gOp.CMD_CYCLE, &HA0)
        clsDll.op(gOp.CMD_CYCLE, &H0)
        clsDll.op(gOp.CE_B, 1)
        Threading.Thread.Sleep(20)

        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H6)
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H1F)
        clsDll.op(gOp.CMD_CYCLE, &HB0)
        If eccEn = True Then
            clsDll.op(gOp.CMD_CYCLE, &H18)
        Else
            clsDll.op(gOp.CMD_CYCLE, &H8) 'DEFAULT 打开 WUL
        End If
        clsDll.op(gOp.CE_B, 1)
        Return True
    End Function

    ''' <summary>
    ''' Uses the same reset and A0h=00h write, then B0h=01h whatever eccEn is.
    ''' </summary>
    Private Function SpiNandUnlock_ECCB001(ByVal smd As Integer, ByVal eccEn As Boolean) As Boolean
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CMD_WORD, smd)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &HFF)
        clsDll.op(gOp.CE_B, 1)
        Threading.Thread.Sleep(10)

        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H6)
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H1F)
        clsDll.op(gOp.CMD_CYCLE, &HA0)
        clsDll.op(gOp.CMD_CYCLE, &H0)
        clsDll.op(gOp.CE_B, 1)
        Threading.Thread.Sleep(20)

        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H6)
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H1F)
        clsDll.op(gOp.CMD_CYCLE, &HB0)
        clsDll.op(gOp.CMD_CYCLE, &H1) 'DEFAULT 打开 WUL
        clsDll.op(gOp.CE_B, 1)
        Return True
    End Function

    ''' <summary>
    ''' After A0h=00h and B0h=01h, a third write sets register 90h to 10h with ECC or 00h without,
    ''' 20 ms after the B0h write.
    ''' </summary>
    Private Function SpiNandUnlock_ECC9010(ByVal smd As Integer, ByVal eccEn As Boolean) As Boolean
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CMD_WORD, smd)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &HFF)
        clsDll.op(gOp.CE_B, 1)
        Threading.Thread.Sleep(10)

        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H6)
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H1F)
        clsDll.op(gOp.CMD_CYCLE, &HA0)
        clsDll.op(gOp.CMD_CYCLE, &H0)
        clsDll.op(gOp.CE_B, 1)
        Threading.Thread.Sleep(20)

        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H6)
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H1F)
        clsDll.op(gOp.CMD_CYCLE, &HB0)
        clsDll.op(gOp.CMD_CYCLE, &H1) 'default wul =0
        clsDll.op(gOp.CE_B, 1)

        Threading.Thread.Sleep(20)

        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H6)
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H1F)
        clsDll.op(gOp.CMD_CYCLE, &H90)
        If eccEn = True Then
            clsDll.op(gOp.CMD_CYCLE, &H10) 'DEFAULT 打开 ECC enable
        Else
            clsDll.op(gOp.CMD_CYCLE, &H0)
        End If
        clsDll.op(gOp.CE_B, 1)

        Return True
    End Function

    ''' <summary>
    ''' Uses the same reset and A0h=00h write, then B0h=11h with ECC or 01h without.
    ''' </summary>
    Friend Function SpiNandUnlock_ECCB011(ByVal smd As Integer, ByVal eccEn As Boolean) As Boolean
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CMD_WORD, smd)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &HFF)
        clsDll.op(gOp.CE_B, 1)
        Threading.Thread.Sleep(10)

        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H6)
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H1F)
        clsDll.op(gOp.CMD_CYCLE, &HA0)
        clsDll.op(gOp.CMD_CYCLE, &H0)
        clsDll.op(gOp.CE_B, 1)
        Threading.Thread.Sleep(20)


        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H6)
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H1F)
        clsDll.op(gOp.CMD_CYCLE, &HB0)
        If eccEn = True Then
            clsDll.op(gOp.CMD_CYCLE, &H11)
        Else
            clsDll.op(gOp.CMD_CYCLE, &H1)
        End If
        clsDll.op(gOp.CE_B, 1)
        Return True
    End Function

    ''' <summary>
    ''' For SPINAND only, writes B0h=00h without sending any CMD_WORD selection of its own, then
    ''' sends FFh and waits 10 ms. Other device types return True with nothing sent.
    ''' </summary>
    Private Function SpiSet1P() As Boolean
        If UCase(mDev.types) <> "SPINAND" Then  'SpiNand ECC:2000
            Return True
        End If
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H6)
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H1F)
        clsDll.op(gOp.CMD_CYCLE, &HB0)
        clsDll.op(gOp.CMD_CYCLE, &H0)
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CMD_CYCLE, &HFF)
        Threading.Thread.Sleep(10)
        Return True
    End Function

    ''' <summary>
    ''' For SPINAND only, selects every adapter in the mRep.Md mask at once, writes dat to register
    ''' B0h and waits 20 ms.
    ''' </summary>
    Private Function SpiSet1P(ByVal dat As Byte) As Boolean
        If UCase(mDev.types) <> "SPINAND" Then  'SpiNand ECC:2000
            Return True
        End If
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CMD_WORD, mRep.Md)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H6)
        clsDll.op(gOp.CE_B, 1)
        clsDll.op(gOp.CE_B, 0)
        clsDll.op(gOp.CMD_CYCLE, &H1F)
        clsDll.op(gOp.CMD_CYCLE, &HB0)
        clsDll.op(gOp.CMD_CYCLE, CInt(dat))
        clsDll.op(gOp.CE_B, 1)
        Threading.Thread.Sleep(20)
        Return True
    End Function

    '检测并计算CheckSum
    Friend Function ScanFileNandBin() As Boolean
        ' Reads the area 0 buffer file block by block and sorts each block by its byte sum. A sum
        ' of blockLen*255 can only come from all-FFh bytes (blank). A sum of 0 can only come from
        ' all-00h bytes, which are reported as bad blocks. Anything else counts as data. The total
        ' over all bytes goes to HexCheckSum, and a summary of the three counts is reported.
        ' Returns False on cancel and True otherwise.
        ReportAlarm("正在检测缓冲区数据...", False)
        mCancel = False
        Dim prog As Integer, mp As Integer
        Dim t1 As Single = My.Computer.Clock.TickCount
        Dim fs As IO.FileStream
        Dim fileLen As Long, nandSize As Long
        Dim ok As Boolean
        Dim adr As Long, readSize As Long
        Dim blockLen As Integer
        Dim blockTotal As Long, sumLong As Long, sum As Long, sumS As Long, sumZero As Long
        Dim dbt_Amount As Integer, ubt_Ff_Amount As Integer, dbt_Ff_Amount As Integer
        Dim bytesBlock() As Byte
        Dim bytesFF() As Byte
        Dim l As Integer, n As Integer, index As Integer
        Dim verifyErr(0) As String
        Dim errMsg As String
        Dim resultStr(0) As String

        errMsg = ""
        For index = 0 To 0
            t1 = My.Computer.Clock.TickCount
            resultStr(index) = ""
            nandSize = mDev.SizeNand(index)
            blockLen = mDev.SizeNandBlock(index)

            ReDim bytesBlock(blockLen - 1)
            ReDim bytesFF(blockLen - 1)
            Dim blocksize3 As Integer
            Dim q As String
            For l = 0 To blockLen - 1
                bytesFF(l) = 255
            Next

            fs = New IO.FileStream(gcBasePath & "\BUF\Buffer" & index.ToString() & ".buf", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            fileLen = fs.Length
            If (fileLen Mod blockLen) > 0 Then
                blocksize3 = CInt(fileLen / blockLen) + 1
            Else
                blocksize3 = CInt(fileLen / blockLen)
            End If

            ok = False
            readSize = fileLen
            sumLong = 0
            sum = 0
            sumS = 0
            sumZero = 0
            n = 0
            ReDim Preserve verifyErr(n)

            ' Iterates over the device size rather than the file length, so nandSize decides how
            ' many blocks are counted.
            For adr = 0 To nandSize - 1 Step blockLen
                fs.Seek(adr, IO.SeekOrigin.Begin)
                fs.Read(bytesBlock, 0, blockLen)
                blockTotal = 0
                For l = 0 To blockLen - 1
                    blockTotal += bytesBlock(l)
                Next
                sumLong += blockTotal
                ' Example: with 131072-byte blocks, a blank block totals 131072*255=33423360.
                If blockTotal = blockLen * 255 Then
                    sumS += blockLen
                    dbt_Ff_Amount += 1
                Else
                    If blockTotal = 0 Then
                        sumZero += blockLen
                        ubt_Ff_Amount += 1
                    Else
                        sum += blockLen
                        dbt_Amount += 1
                    End If
                End If
                prog = CInt(adr * 100 / nandSize)
                If prog <> mp Then
                    mp = prog
                    mRep.Prog = prog
                    Report()
                End If
                If mCancel = True Then
                    fs.Close() : Return False
                End If
            Next
            fs.Close()
            resultStr(index) = HexCheckSum(index, sumLong)
            q = ""
            If dbt_Amount > 0 Then
                ' The size is the data blocks' bytes in MiB: 8 blocks of 131072 bytes show as
                ' 1.00MB.
                q &= "数据块共" & dbt_Amount.ToString() & "块(容量≈" & Format(sum / (1024 * 1024), "0.00") & "MB), "
            End If
            If ubt_Ff_Amount > 0 Then
                q &= "无效块共" & ubt_Ff_Amount.ToString() & "块(全00h表示坏块!), "
            End If
            If dbt_Ff_Amount > 0 Then
                q &= "空白块共" & dbt_Ff_Amount.ToString() & "块(全FFh), "
            End If
            ' Drops the trailing ", " left by the last part appended.
            q = Left(q, q.Length - 2)
            ReportAlarm("检测到" & q, False)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Runs a single-adapter read of the whole flash into the buffer. It picks the adapter from
    ''' AdNoOnce, refuses a disabled one, clears the buffer to FFh, loads the partition table, then
    ''' reads every block. The mOpt file names and checksums are rewritten to show the buffer as
    ''' read-in data, or as partial data when the read fails. StopProgram ends every path.
    ''' </summary>
    Friend Sub TestMhf()
        ' Holds 8 entries per block of area 0.
        ReDim mBBT(mDev.SizeNandBlockSum(0) * 8 - 1)
        mCancel = False : clsDll.Cancel = False : mOk = False : mBusy = True : mRep.MassMode = False

        ' AdNoOnce is 1-based: 3 gives md=2 and the mask mRep.Md=4, while values of 0 or less fall
        ' back to the first adapter.
        Dim md As Integer = mAppIni.AdNoOnce - 1 '指定使用的适配器
        If md < 0 Then md = 0
        mRep.Md = 2 ^ md
        mRep.MdStart = mRep.Md
        Dim ok As Boolean
        ' MdNc holds the disabled adapters as a bitmask for the current AppId.
        If (mRep.Md And mOpt.MdNc(mRep.AppId)) > 0 Then
            ReportAlarm("适配器#" + (md + 1).ToString + " 已禁用, 不能读取", False)
            StopProgram(False)
            Return
        End If
        ok = True
        mRep.TotalTimes = My.Computer.Clock.TickCount
        mRep.Oper = "StartProgram"
        ResAllByMd(gRes.R11)
        Report()

        mOk = False : mCancel = False : mRep.CommError = False : clsDll.Cancel = False
        InitReport()
        mRep.TouchOk = mRep.Md
        mRep.TotalTimes = My.Computer.Clock.TickCount
        mRep.Oper = "StartProgram"
        mRep.Oper = "Programming"

        ResAllByMd(gRes.R8)
        Report()

        ' Each step runs only if every earlier step succeeded.
        If ok Then ok = ClearBuffer(255)
        If ok Then ok = LoadPartTable()

        If ok Then
            mOpt.ProjectName = ""
            mOpt.ImageName = ""
            mOpt.NoneBuffer = False
            mOpt.ChecksumValue = Nothing
            ReDim mOpt.FileName(UBound(mDev.SizeNand))
            mOpt.FileName(0) = "正被读入数据代替..."
            mRep.Oper = "GetOptFromApp"
            Report()

            ReDim mOpt.ChecksumValue(8)

            ' Mode 2 passes True to the read routine; every other mode passes False.
            If mAppIni.SkipBadBlockMode = 2 Then
                If ok Then ok = ReadNandAllBlocksToTestFileRamdom(True)
            Else
                If ok Then ok = ReadNandAllBlocksToTestFileRamdom(False)
            End If
            If ok Then
                ReDim mOpt.FileName(UBound(mDev.SizeNand))
                mOpt.FileName(0) = "已被读入数据代替"
                mRep.Oper = "GetOptFromApp"
                Report()
            Else
                ' On a failed read, the checksum array is dropped and the label marks the buffer
                ' as only partly filled.
                mOpt.ChecksumValue = Nothing
                ReDim mOpt.FileName(UBound(mDev.SizeNand))
                mOpt.FileName(0) = "已被读入数据代替(部分容量)"
                mRep.Oper = "GetOptFromApp"
                Report()
            End If
        End If
        mRep.Oper = "ReadFlash"
        StopProgram(ok)

    End Sub

End Class
