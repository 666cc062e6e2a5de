' Copies whole NAND images between the programmer and buffer files on disk, checks the device
' against them, and builds the block tables that the bad-block modes use. ReadNandAllBlocks writes
' each block into Buffer0.buf at its device offset and writes a matching .par index of per-block
' sums. VerifyNandAllBlocks streams that same file back to clsDll.VerifyNand block by block.
' LoadPartTable fills the shared mPart and mDBT_* state, either by scanning Buffer0.buf for blocks
' that are not all FFh or by decoding a 16-byte-per-entry table from the buffer file numbered just
' after the last data area. ClearBuffer and FillArea size and fill each buffer file, while
' NandReadId and SpiNandLockReg send raw command sequences to one chip-enable line through
' clsDll.op.
Imports System.IO
Imports UP2013Module.ModuleDLL

Partial Friend Class ClassFlash

#Region "Global Variable"

#End Region

    ''' <summary>
    ''' Reads blocks 0 to the last device block, or 0 to UserBlockEnd when AccessUserBlocks is set,
    ''' one block per clsDll.ReadNand call. It stores each block in the buffer file and, when
    ''' CalcSum is set, adds up a byte sum per block; on any cancel, DLL failure or exception it
    ''' closes the file and returns False.
    ''' </summary>
    Private Function ReadNandAllBlocks(ByVal CalcSum As Boolean) As Boolean
        Dim i As Integer, txt As String, lastPercent As Integer = -1, res As gRes

        ReportStart("正在读取", "正在读取器件所有块 #" & mAppIni.AdNoOnce.ToString & " ...")
        Dim DA(0) As Long, RA(0) As Long, OA(0) As Long, AS_(0) As Long, SC(0) As Long
        Dim p As Integer = 0, addLow As Long = 0, crcTotal As Long = 0, SC1 As Long = 0
        Dim pageSize As Long, blockSize As Long, end_addr As Long, total_size As Long
        Dim oBlank As Boolean = False, oDirty As Boolean = False, isData As Boolean = False
        Dim bit1 As Integer, bit2 As Integer
        Dim SN As Integer, page As Integer, block As Integer, PageNo As Integer, BlockNo As Integer, bNum As Integer
        Dim BlockBuf() As Byte
        ' AdNoOnce is 1-based and MdFlash is a one-bit mask, so AdNoOnce 3 gives addHigh 2 and
        ' MdFlash 4; the same bit is checked in mRep.Rmd after every read.
        Dim addHigh As Integer = mAppIni.AdNoOnce - 1
        Dim MdFlash As Integer = Math.Pow(2, addHigh)
        ' The timeout grows with block size, for example PulseNand 10 and a 135168-byte block give
        ' 135168*10/20000 + 3000 = 3067.584, which CInt rounds to 3068.
        Dim timeout As Integer = CInt(mOpt.PulseNand * mDev.SizeNandBlock(0) / 20000 + 3000)

        res = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, timeout)
        res = clsDll.SetMd(MdFlash)
        ' UCase makes the type match case-insensitive, so chip enable 0 is selected for "nand" as
        ' well as "NAND".
        If UCase(mDev.types) = "NAND" Then res = clsDll.SelectCeNand(0)

        SN = 0
        Dim BW As Integer = mDev.BwNand(SN), SizeMain As Integer = mDev.SizeNandMain(SN), sizespare As Integer = mDev.SizeNandSpare(SN)
        Dim SizePage As Integer = mDev.SizeNandPage(SN), SizeBlock As Integer = mDev.SizeNandBlock(SN), SizeBlockSum As Integer = mDev.SizeNandBlockSum(SN)
        Dim ret As Boolean = SpiNandUnlock(mRep.Md, False)

        ' OpenOrCreate does not truncate, so bytes past the last block written here keep whatever
        ' an earlier run or ClearBuffer left in the file.
        Dim fw As New System.IO.FileStream(mOpt.BufferPath & "\Buffer" & SN.ToString & ".buf", _
                                           FileMode.OpenOrCreate, FileAccess.Write)
        Try
            Dim startBlock As Integer = 0, endBlock As Integer = SizeBlockSum - 1, totalBlock As Integer = SizeBlockSum

            ' Only the end block is user-controlled; startBlock stays 0, and totalBlock drives
            ' both the progress percentage and the speed figure.
            If mAppIni.AccessUserBlocks Then
                endBlock = mAppIni.UserBlockEnd
                totalBlock = endBlock - startBlock + 1
                ReportAlarm("访问用户数据块区域: Block " & startBlock.ToString & " - " & endBlock.ToString & "（用户指定）", False)
            End If

            crcTotal = 0

            For block = startBlock To endBlock
                ' Progress is reported only when the whole percentage changes, for example block
                ' 512 of 1024 gives 50, so Report is called at most about 101 times.
                i = CInt(((block - startBlock) * 100) / totalBlock)
                If Not lastPercent = i Then
                    lastPercent = i
                    mRep.Prog = i
                    Report()
                End If

                ' CLng is needed because the product overflows Integer on large parts, for example
                ' block 16384 * 135168 bytes is about 2.2e9.
                addLow = CLng(block) * SizeBlock
                '清空flash缓冲区
                ReDim BlockBuf(SizeBlock - 1)

                res = clsDll.ReadNand(BlockBuf, addLow, SizeBlock, SizePage, MdFlash, mRep.Rmd)
                If isCancel(res, "ECM031") Then
                    ' The address shown is in bus words, so a 16-bit bus (BW 16) divides the byte
                    ' offset by 2 and an 8-bit bus divides by 1.
                    ReportError("读取失败", "读取器件中断(ERA03), 在块 " & block.ToString & "(" & Hex(block) & "h), 地址 " & Hex(addLow \ (BW \ 8)) & "h(x" & BW & ").")
                    fw.Flush()
                    fw.Close()
                    Return False
                End If
                If Not res = gRes.ResSuccess Then
                    ReportError("读取失败", "读取器件失败(ERA04), 在块 " & block.ToString & "(" & Hex(block) & "h), 地址 " & Hex(addLow \ (BW \ 8)) & "h(x" & BW & ").")
                    fw.Flush()
                    fw.Close()
                    mRep.Md = 0
                    Return False
                End If
                ' A read can return success and still clear this CE's bit in the returned mask;
                ' that case is treated as a device error.
                If (mRep.Rmd And MdFlash) = 0 Then
                    ReportError("读取错误", "读取器件错误(ERA05), 在块 " & block.ToString & "(" & Hex(block) & "h), 地址 " & Hex(addLow \ (BW \ 8)) & "h(x" & BW & ").")
                    fw.Flush()
                    fw.Close()
                    mRep.Md = 0
                    Return False
                End If

                ' Seeking to block*SizeBlock makes the file offset equal the device byte address,
                ' which VerifyNandAllBlocks and GetUbaInfoByScanBuffer rely on.
                fw.Seek(addLow, SeekOrigin.Begin)
                fw.Write(BlockBuf, 0, SizeBlock)
                fw.Flush()

                oBlank = False
                oDirty = False
                isData = False
                ' The scan stops at the first byte showing mixed content: any byte other than
                ' 00h/FFh, or both 00h and FFh seen. On exit isData means mixed, oBlank alone
                ' means all 00h, and otherwise the block is all FFh.
                For bitp As Integer = 0 To SizeBlock - 1
                    If BlockBuf(bitp) = &H0 Then
                        oBlank = True
                        If oDirty Then isData = True
                    ElseIf BlockBuf(bitp) = &HFF Then
                        oDirty = True
                        If oBlank Then isData = True
                    Else
                        isData = True
                    End If
                    If isData Then
                        oBlank = False
                        oDirty = False
                        Exit For
                    End If

                Next

                ' In every branch SC1 is the block's byte sum: all-00h blocks sum to 0 and all-FFh
                ' blocks to SizeBlock*255 (135168 bytes gives 34467840), so only mixed blocks are
                ' summed byte by byte.
                SC1 = 0
                If CalcSum Then
                    If isData Then
                        For bitp As Integer = 0 To SizeBlock - 1
                            SC1 = SC1 + BlockBuf(bitp)
                        Next
                    ElseIf oBlank Then
                        SC1 = 0
                    Else
                        SC1 = SizeBlock * 255
                    End If
                    crcTotal = crcTotal + SC1
                End If
                ' Each block adds one entry to five parallel arrays: byte address, block number,
                ' address again, size and sum. p counts the entries.
                DA(p) = addLow

                RA(p) = block  'BlockNo
                OA(p) = addLow
                SC(p) = SizeBlock
                AS_(p) = SC1
                p = p + 1
                ' ReDim Preserve grows the arrays by one after each entry, so they always hold one
                ' unused slot at index p.
                ReDim Preserve DA(p), RA(p), OA(p), SC(p), AS_(p)

            Next block
            fw.Close()

            If p > 0 Then
                Dim lines(p) As String, sectionName As String
                For i = 0 To p - 1
                    lines(i + 1) = Hex(DA(i)) & "," & Hex(RA(i)) & "," & Hex(OA(i)) & "," & Hex(SC(i)) & "," & Hex(AS_(i))
                Next
                sectionName = "ReadNand"
                ' The header holds manufacturer, device, section name, record count and the hex
                ' total of all block sums. The record fields are hexadecimal without padding.
                lines(0) = mDev.Manu & "," & mDev.Device & "," & sectionName & "," & p.ToString & "," & Hex(crcTotal)
                IO.File.WriteAllLines(mOpt.BufferPath & "\buffer" & SN.ToString & ".par", lines)
            End If
            '输出校验值
            mOpt.ChecksumValue(SN) = HexCheckSum(SN, crcTotal, False)
            ' The shown checksum is the total of the block sums, formatted by HexCheckSum and kept
            ' in mOpt.ChecksumValue for area 0.
            txt = "缓冲区校验码 " & mOpt.ChecksumValue(SN)
            ReportAlarm(txt, False)

            ' Whole megabytes are computed with integer division before dividing by elapsed
            ' seconds since mRep.Times, so a read under 1 MiB reports 0.00.
            ReportSuccess("读取完成", "已读取器件数据共:" & totalBlock.ToString & _
                          "块, 速率:" & Format(CLng(SizeBlock) * totalBlock \ 1024 \ 1024 / ((My.Computer.Clock.TickCount - mRep.Times) / 1000), "#0.00") & "MB/s")

        Catch ex As Exception
            ' The stream may already be closed when the failure comes after the loop, so Flush
            ' runs only when the stream can still write.
            If Not fw Is Nothing Then
                If fw.CanWrite Then fw.Flush()
                fw.Close()
            End If
            mRep.Md = 0
            ReportAlarm(ex.ToString, False)
            ReportError(Lang("读取错误", "Read Error"), Lang("读取器件错误", "Read device error") & "(ERA00F)!")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Sends every block of Buffer0.buf to clsDll.VerifyNand, covering the same block range that
    ''' ReadNandAllBlocks uses. Each block is compared by the DLL against the device, and the first
    ''' cancel or mismatch ends the run with False.
    ''' </summary>
    Private Function VerifyNandAllBlocks(ByVal SwapBitsOff As Boolean) As Boolean
        Dim i As Integer, txt As String, lastPercent As Integer = -1, res As gRes

        ReportStart("正在校验", "正在校验器件所有块 #" & mAppIni.AdNoOnce.ToString & " ...")
        ' The arrays have one slot per CE (mDev.Md), but only slot SN = 0 is written below.
        Dim DA(mDev.Md - 1) As Long, RA(mDev.Md - 1) As Long, OA(mDev.Md - 1) As Long, AS_(mDev.Md - 1) As Long
        Dim p As Integer, addLow As Long = 0, crcTotal As Long = 0, SC1 As Long = 0
        Dim pageSize As Long, blockSize As Long, end_addr As Long, total_size As Long
        Dim SN As Integer, page As Integer, block As Integer, PageNo As Integer, BlockNo As Integer, bNum As Integer
        Dim timeout As Integer = CInt(mOpt.PulseNand * mDev.SizeNandBlock(0) / 20000 + 3000)

        res = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, timeout)
        ' The device mask comes from mRep.Md here, while the per-call mask passed to VerifyNand is
        ' still the single MdFlash bit.
        res = clsDll.SetMd(mRep.Md)
        If UCase(mDev.types) = "NAND" Then res = clsDll.SelectCeNand(0)
        Dim addHigh As Integer = mAppIni.AdNoOnce - 1
        Dim MdFlash As Integer = Math.Pow(2, addHigh)
        SN = 0
        Dim BW As Integer = mDev.BwNand(SN), SizeMain As Integer = mDev.SizeNandMain(SN), sizespare As Integer = mDev.SizeNandSpare(SN)
        Dim SizePage As Integer = mDev.SizeNandPage(SN), SizeBlock As Integer = mDev.SizeNandBlock(SN), SizeBlockSum As Integer = mDev.SizeNandBlockSum(SN)

        ' Bit and byte swap settings come from the ini and are passed to the DLL for each block.
        ' StopBySwapBits forces the bit swap setting to 0 while keeping the byte swap setting.
        Dim swapBUsed As Integer = mAppIni.SwBit
        Dim swapBYUsed As Integer = mAppIni.SwByte
        If mAppIni.StopBySwapBits Then swapBUsed = 0
        '打开待校验缓冲区文件
        Dim fr As New System.IO.FileStream(mOpt.BufferPath & "\Buffer0.buf", FileMode.Open, FileAccess.Read, FileShare.Read)

        Try
            Dim startBlock As Integer = 0, endBlock As Integer = SizeBlockSum - 1, totalBlock As Integer = SizeBlockSum

            If mAppIni.AccessUserBlocks Then
                endBlock = mAppIni.UserBlockEnd
                totalBlock = endBlock - startBlock + 1
                ReportAlarm("访问用户数据块区域: Block " & startBlock.ToString & " - " & endBlock.ToString & "（用户指定）", False)
            End If

            For block = startBlock To endBlock
                i = CInt(((block - startBlock) * 100) / totalBlock)
                If Not lastPercent = i Then
                    lastPercent = i
                    mRep.Prog = i
                    Report()
                End If

                ' RA(SN) and handNo1 both hold the block's byte offset, which is also its offset
                ' in Buffer0.buf, so the DLL reads the expected data from the stream at that
                ' position.
                DA(SN) = block
                RA(SN) = CLng(block) * SizeBlock
                Dim handNo1 As Long = CLng(block) * SizeBlock
                res = clsDll.VerifyNand(fr, handNo1, RA, SizeBlock, SizePage, MdFlash, mRep.Rmd, swapBUsed, swapBYUsed)

                ' A cancel only closes the file and leaves mRep.Md unchanged, whereas a verify
                ' failure also clears mRep.Md.
                If isCancel(res, "ECM032") Then
                    ReportError("校验失败", "校验器件中断(EVA013), 在块 " & block.ToString & "(" & Hex(block) & "h), 地址 " & Hex(RA(SN) \ (BW \ 8)) & "h(x" & BW & ").")
                    fr.Close()
                    Return False
                End If
                If Not res = gRes.ResSuccess Then
                    ReportError("校验失败", "校验器件失败(EVD014), 在块 " & block.ToString & "(" & Hex(block) & "h), 地址 " & Hex(handNo1 \ (BW \ 8)) & "h(x" & BW & ").")
                    fr.Close()
                    mRep.Md = 0
                    Return False
                End If

            Next block
            fr.Close()

            ' The speed uses the same whole-megabyte and elapsed-time calculation as the read.
            Dim txtblock As String = ", 有效数据共:" & totalBlock.ToString & "块, 速率:" & Format(CLng(SizeBlock) * totalBlock \ 1024 \ 1024 / ((My.Computer.Clock.TickCount - mRep.Times) / 1000), "#0.00") & "MB/s"

            ReportSuccess(Lang("校验成功", "Verify success"), Lang("校验器件成功", "Verify device success.") & txtblock)

        Catch ex As Exception
            If Not fr Is Nothing Then fr.Close()
            mRep.Md = 0
            ReportAlarm(ex.ToString, False)
            ReportError(Lang("校验错误", "Verify Error"), Lang("校验器件错误", "Verify device error") & "(EVA00F)!")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Reads the NAND ID of chip enable adno (0-based) into two hex strings. idm gets the first ID
    ''' byte and idv gets the next four bytes joined, so idv is always 8 hex digits.
    ''' </summary>
    Private Function NandReadId(ByVal adno As Integer, ByRef idm As String, ByRef idv As String) As Boolean
        Dim mode As Integer = Math.Pow(2, adno)
        clsDll.op(20, 1)
        clsDll.op(gOperationCode.SetMd, mode) 'Set CE Number
        ' 255 (FFh) is the standard NAND reset command, and the 10 ms pause gives the chip time to
        ' finish before the next command.
        clsDll.op(gOperationCode.WriteCommand, 255)
        Threading.Thread.Sleep(10)
        ' 90h followed by address 00h is the standard NAND Read ID sequence, and each following
        ' ReadData returns the next ID byte.
        clsDll.op(gOperationCode.WriteCommand, &H90)
        clsDll.op(gOperationCode.WriteAddress, &H0)
        ' Only the low byte of each read is kept, so a 16-bit bus value contributes its low 8
        ' bits.
        idm = Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)
        idv = Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)
        idv = idv & Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)
        idv = idv & Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)
        idv = idv & Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)
        ' The chip is reset again after the ID read. The function returns True whatever bytes were
        ' read.
        clsDll.op(gOperationCode.WriteCommand, 255)
        Threading.Thread.Sleep(10)
        Return True
    End Function

#Region "Partition Table"
    ''' <summary>
    ''' Prepares mPart and the mDBT_* fields for the selected SkipBadBlockMode. Mode 0 scans the
    ''' buffer unless the current operation name contains "Read". Mode 2, and mode 0 during a Read,
    ''' need no table, and any other mode decodes the partition table file.
    ''' </summary>
    Private Function LoadPartTable() As Boolean
        Dim loadMsg As String, res As Boolean, tmp As String
        ' The first six slots are seeded with the user block range from the ini: start, end, block
        ' count (twice), BadBlockMaxCound and start. The scan path may later overwrite slot 2.
        ReDim mPart(mPartCount * 6 - 1)
        mPart(0) = mAppIni.UserBlockStart
        mPart(1) = mAppIni.UserBlockEnd
        mPart(2) = mAppIni.UserBlockEnd - mAppIni.UserBlockStart + 1
        mPart(3) = mPart(1) - mPart(0) + 1
        mPart(4) = mAppIni.BadBlockMaxCound
        mPart(5) = mPart(0)
        loadMsg = ""
        tmp = ""
        res = False
        mDBT_Max = 0
        mDBT_Count = 0
        ' mDBT_FF gets one slot per device block; GetUbaInfoByScanBuffer resizes and fills it in
        ' the scan path.
        ReDim mDBT_FF(mDev.SizeNandBlockSum(0) - 1)
        ' InStr returns 0 when "Read" is absent, so the scan runs only for operations whose name
        ' does not contain "Read".
        If mAppIni.SkipBadBlockMode = 0 And InStr(mRep.OperByUpMain, "Read") <= 0 Then
            loadMsg = Lang("扫描缓冲区", "Scan Buffer")
            ReportStart(loadMsg, "已选择[坏块管理模式=Skip Bad Block (跳过坏块)], 扫描缓冲区数据...")
            res = GetUbaInfoByScanBuffer(mDBT_FF, mPart)
            Return res
        Else
            If mAppIni.SkipBadBlockMode = 2 Or mAppIni.SkipBadBlockMode = 0 Then
                Return True
            Else
                loadMsg = Lang("解析分区表", "Load Part")
                ReportStart(loadMsg, Lang("已选择[坏块管理模式=Partition (分区内跳过坏块)], 解析分区表信息...", "Load Partition Table information. "))
                ' On failure tmp holds the EPTxx message that GetPartTableByNormal set, and
                ' clearing mRep.Md stops further device work.
                res = GetPartTableByNormal(tmp, mPart)
                If res = False Then
                    mRep.Md = 0
                    ReportError(Lang("解析错误", "Load Failed"), tmp)
                    Return False
                Else
                    Return True
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Decodes the partition table file into part, six Integer slots per partition: start, end,
    ''' spare count, total count, usable count (total minus spare) and start again. Each partition
    ''' is also printed in hex, and an error code plus text is returned in reStr when the file is
    ''' missing, sized wrongly or inconsistent.
    ''' </summary>
    Friend Function GetPartTableByNormal(ByRef reStr As String, ByRef part() As Integer) As Boolean

        Try
            Dim lines() As String
            ' The table file is numbered after the data areas, for example two areas use
            ' buffer0.buf and buffer1.buf, so the table is buffer2.buf.
            Dim tableFile As String = mOpt.BufferPath & "\buffer" & mDev.SizeNand.Length.ToString & ".buf"
            '读取缓冲区
            If Not File.Exists(tableFile) Then
                reStr = Lang("文件不存在(EPT01)! 请打开有效的分区表文件... ", "The file does not exist(EPT01). Please open a valid Partition Table file. ")
                Return False
            End If
            Dim fi As FileInfo = New FileInfo(tableFile)
            Dim fileLength As Long = fi.Length
            ' With 16 bytes per entry, the allowed 16 to 2048 bytes hold 1 to 128 entries.
            If fileLength < 16 OrElse fileLength > 2048 Then
                reStr = Lang("文件大小不正确(EPT02)! 请打开有效的分区表文件... ", "The file size is not correct(EPT02). Please open a valid Partition Table file. ")
                Return False
            End If
            Dim tableBuffer(0) As Byte
            tableBuffer = My.Computer.FileSystem.ReadAllBytes(tableFile)

            Dim partStartBlock As Long, partEndBlock As Long, partBackBlock As Long, partBlock As Long
            Dim partCountBlock As Long
            Dim partStartArray As ArrayList = New ArrayList()
            Dim partEndArray As ArrayList = New ArrayList()
            Dim partBackArray As ArrayList = New ArrayList()
            Dim partBlockArray As ArrayList = New ArrayList()
            Dim OffsetTableArray As ArrayList = New ArrayList()
            Dim i, j As Integer
            '==== Decode Part Table
            Dim maxBlockNum As Integer = mDev.SizeNandBlockSum(0) - 1

            ' Entries are read in steps of 16. A short entry at the end of a file whose length is
            ' not a multiple of 16 is not read.
            For i = 0 To tableBuffer.Length - 16 Step 16
                ' A 16-byte entry whose first 12 bytes are all FF ends the table.
                For j = 0 To 11
                    If Not tableBuffer(i + j) = &HFF Then Exit For
                Next j
                If j > 11 Then Exit For

                ' A 16-byte entry whose bytes are all 00 ends the table.
                For j = 0 To 15
                    If Not tableBuffer(i + j) = &H0 Then Exit For
                Next j
                If j > 15 Then Exit For

                ' Each entry holds three 32-bit integers in the machine's byte order at offsets 0,
                ' 4 and 8; bytes 12 to 15 are not read.
                partStartBlock = BitConverter.ToInt32(tableBuffer, i)
                partEndBlock = BitConverter.ToInt32(tableBuffer, i + 4)
                partBackBlock = BitConverter.ToInt32(tableBuffer, i + 8)
                ' For example start 10h, end 4Fh and spare 8 give a count of 40h (64) and 56
                ' usable blocks.
                partCountBlock = partEndBlock - partStartBlock + 1
                partBlock = partCountBlock - partBackBlock

                ' An entry is rejected if start is after end, spare exceeds the count, or either
                ' bound is past the device's last block. The message shows start, end, count,
                ' spare and the maximum block in hex.
                If partStartBlock > partEndBlock Or partBackBlock > partCountBlock Or _
                        partEndBlock > maxBlockNum Or partStartBlock > maxBlockNum Then
                    reStr = Lang("分区表数据格式不正确(EPT03)! 请打开有效的分区表文件... ", "The Partition Table data format is not correct(EPT03). Please open a valid Partition Table file. ")
                    reStr = reStr & vbCrLf & "  (" & Hex(partStartBlock) & " - " & Hex(partEndBlock) & " = " & Hex(partCountBlock) & " * " & Hex(partBackBlock) & _
                              " # " & Hex(maxBlockNum) & ")"
                    Return False
                End If

                partStartArray.Add(partStartBlock)
                partEndArray.Add(partEndBlock)
                partBackArray.Add(partBackBlock)
                partBlockArray.Add(partCountBlock)
                OffsetTableArray.Add(partBlock)

            Next i
            ' A table whose first entry is already an end marker leaves the lists empty and is
            ' rejected.
            If partStartArray.Count = 0 Then
                reStr = Lang("分区表数据格式不正确(EPT04)! 请打开有效的分区表文件... ", "The Partition Table data format is not correct(EPT04). Please open a valid Partition Table file. ")
                Return False
            End If
            '将解析的分区表中的逻辑分区字符串保存到 part 向量组中
            Dim partCount As Integer = partStartArray.Count
            ' Slots 0 to 5 of each entry are written, so mPartLen must be at least 6 for the last
            ' entry to fit.
            ReDim part(partCount * mPartLen - 1)
            For i = 0 To partStartArray.Count - 1
                part(i * mPartLen) = partStartArray(i)
                part(1 + i * mPartLen) = partEndArray(i)
                part(2 + i * mPartLen) = partBackArray(i)
                part(3 + i * mPartLen) = partBlockArray(i)
                part(4 + i * mPartLen) = OffsetTableArray(i)
                part(5 + i * mPartLen) = partStartArray(i)
                ' The column header is printed once, before partition 1. In mass mode each line is
                ' also copied to the log, and otherwise the log text is cleared.
                If (i = 0) Then
                    mRep.Info = "        Partition Num: Start Block -End Block *Process Blocks #Spare Blocks. (Hex)"
                    If mRep.MassMode Then
                        mRep.Log = mRep.Info
                    Else
                        mRep.Log = ""
                    End If
                    mRep.Color = gColor.ColorGreen
                    Report()
                End If
                ' Each line shows start, end, slot 2 after "*" and slot 4 after "#", all in hex.
                mRep.Info = "        Partition #" & AddPre00((i + 1).ToString) & ": " & _
                        Hex(part(i * mPartLen)) & " -" & Hex(part(1 + i * mPartLen)) & _
                        " *" & Hex(part(2 + i * mPartLen)) & " #" & Hex(part(4 + i * mPartLen)) & "."
                If mRep.MassMode Then
                    mRep.Log = mRep.Info
                Else
                    mRep.Log = ""
                End If
                mRep.Color = gColor.ColorGreen
                Report()
            Next
            Return True

        Catch ex As Exception
            ' Any exception while reading or converting ends here with the general EPT00 message.
            mRep.Md = 0
            reStr = Lang("打开分区表文件错误(EPT00)!  ", "Load the Partition Table file error(EPT00). ")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Marks each block of Buffer0.buf in dbt_ff as 1 when it is all FFh and 0 otherwise, and
    ''' counts the 0 entries into mDBT_Count. It then finds the last non-blank block of the user
    ''' range given by partTable(0) and partTable(1), and sets partTable(2) and mDBT_Max from it.
    ''' </summary>
    Friend Function GetUbaInfoByScanBuffer(ByRef dbt_ff() As Integer, ByRef partTable() As Integer) As Boolean
        Dim i As Integer, txt As String, lastPercent As Integer, res As gRes = gRes.ResSuccess

        Dim fr As System.IO.FileStream = New FileStream(mOpt.BufferPath & "\Buffer0.buf", FileMode.Open, FileAccess.Read, FileShare.Read)

        Try
            Dim bitp As Integer, block As Integer, addLow As Long, pv As Integer
            Dim sn As Integer = 0
            Dim BW As Integer = mDev.BwNand(sn), pageSize As Integer = mDev.SizeNandPage(sn), blockSize As Integer = mDev.SizeNandBlock(sn), blockCount As Integer = mDev.SizeNandBlockSum(sn)
            Dim tmp0() As Byte

            ' The read buffer holds exactly one block and is reused for every block.
            ReDim tmp0(blockSize - 1)
            Array.Clear(tmp0, 0, blockSize)
            ReDim dbt_ff(blockCount - 1)
            Array.Clear(dbt_ff, 0, blockCount)

            Dim actualBadBlocks As Integer = 0
            ' Detecting
            For block = 0 To blockCount - 1
                ' The percentage is capped at 100, and Report runs only when it changes.
                pv = CInt(block * 100 / blockCount)
                If pv > 100 Then pv = 100
                If Not lastPercent = pv Then
                    lastPercent = pv
                    mRep.Prog = pv
                    Report()
                End If
                ' Cancel is polled once per block before that block is read.
                If isCancel(gRes.ResUnknow, "ECM000") Then
                    fr.Close()
                    Return False
                End If

                addLow = CLng(block) * blockSize
                fr.Seek(addLow, SeekOrigin.Begin)
                fr.Read(tmp0, 0, blockSize)

                ' The scan stops at the first byte that is not FFh; bitp then equals blockSize
                ' only for a block that is entirely FFh.
                For bitp = 0 To blockSize - 1
                    If Not tmp0(bitp) = &HFF Then Exit For
                Next

                ' actualBadBlocks counts blocks holding at least one byte other than FFh, and this
                ' count becomes mDBT_Count.
                If bitp < blockSize Then
                    dbt_ff(block) = 0
                    actualBadBlocks = actualBadBlocks + 1
                Else
                    dbt_ff(block) = 1
                End If

            Next block
            fr.Close()
            '输出结果
            mDBT_Count = actualBadBlocks
            Dim usableBlock As Integer = -1
            ' The search runs from the user end block down to the start block, so partTable(0) and
            ' partTable(1) must be valid block indexes for dbt_ff.
            For block = partTable(1) To partTable(0) Step -1
                If Not dbt_ff(block) = 1 Then
                    ' For example a user range of 0 to 1023 whose last non-blank block is 700
                    ' gives partTable(2) = 701 and usableBlock = 700.
                    partTable(2) = block - partTable(0) + 1
                    usableBlock = partTable(0) + partTable(2) - 1
                    Exit For
                End If
            Next
            If usableBlock >= 0 Then
                mDBT_Max = usableBlock
                ReportSuccess(Lang("扫描完成", "Scan success"), Lang("检测到 [用户数据块区域]有效数据块数目 " & mDBT_Count & ", 末块为 ", "Scanned buffer success. The last actual data block of User Block Area is block ") & usableBlock.ToString & "(" & Hex(usableBlock) & "h)")
                Return True
            Else
                ' When every block of the user range is all FFh, WriteBlankBlock is set and
                ' mRep.Md is cleared before the error is reported.
                mAppIni.WriteBlankBlock = True
                mRep.Md = 0
                ReportError(Lang("扫描错误", "Scan error"), Lang("扫描缓冲区错误(ESB001)！检测到 [用户数据块区域] 均为空白块，请先打开有效数据文件导入到缓冲区...", "Scan buffer error! Blank blocks are detected in the [user data block area]."))
                Return False
            End If

        Catch ex As Exception
            ' Any exception, including an out-of-range partTable index, closes the file and ends
            ' with ESB0FF.
            fr.Close()
            mRep.Md = 0
            ReportError(Lang("扫描错误", "Scan error"), Lang("扫描缓冲区错误(ESB0FF)!", "Scan buffer error."))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recreates buffer0..bufferN-1.buf, one file per entry of mDev.SizeNand, with each file
    ''' exactly that area's size and filled with clearValue. It stops with False on a sizing failure
    ''' or on cancel.
    ''' </summary>
    Friend Function ClearBuffer(ByVal clearValue As Byte) As Boolean
        Dim SN As Integer, fillPos As Long, lenBufferFile() As Long
        ReportOnceStart(Lang("清空缓冲区", "Clearing"), Lang("清空缓冲区...", "Clear buffer for empty."))
        mRep.Times = My.Computer.Clock.TickCount
        mCancel = False
        Dim fileName As String = "", fw As FileStream

        ' The file size for each area comes straight from mDev.SizeNand(SN).
        ReDim lenBufferFile(mDev.SizeNand.Length - 1) '记录 flashNo0-1 文件的实际大小
        For SN = 0 To mDev.SizeNand.Length - 1
            '创建 buffer 文件
            lenBufferFile(SN) = mDev.SizeNand(SN)
            fw = New FileStream(mOpt.BufferPath & "\buffer" & SN.ToString & ".buf", _
                                              FileMode.OpenOrCreate, FileAccess.Write)
            Try
                ' Truncating to 0 and then extending sets the exact area size. Any failure at this
                ' step is reported as insufficient disk space for that area.
                fw.SetLength(0)
                fw.SetLength(lenBufferFile(SN))
            Catch ex As Exception
                fw.Flush()
                fw.Close()
                fileName = "清空错误在缓冲区 " & gAreaName(SN) & ". [EF102] " & vbCrLf & _
                Lang("检测到当前磁盘空间不足！ " & vbCrLf & "请先确认磁盘空间大于 ", _
                     "There is insufficient space on the disk." & vbCrLf & "Please confirm the disk space is greater than ") & _
                      lenBufferFile(SN) & " Bytes.  "
                ReportError("清空错误", fileName)
                mRep.Md = 0
                Return False
            End Try
            ' 清空缓冲区
            FillArea(fw, 8 * 1024 * 1024, lenBufferFile(SN), 0, lenBufferFile(SN) - 1, clearValue, fillPos)
            fw.Flush()
            fw.Close()
            ' A cancel during FillArea leaves later areas untouched and skips both the end and
            ' success reports.
            If mCancel Then Return False

        Next
        ' fillPos receives FillArea's checksum but is not used in the success report.
        ReportOnceEnd("")
        ReportSuccess(Lang("清空完成", "Cleared"), Lang("已清空缓冲区为 " & Hex00(clearValue) & "h", "Already cleared buffer to " & Hex00(clearValue) & "h for all area."))
        Return True
    End Function

    ''' <summary>
    ''' Writes fillByte over startAddr..endAddr in chunks of blockSize bytes and returns the
    ''' region's byte sum in checkSum. It returns False only when mCancel is set before a chunk.
    ''' </summary>
    Private Function FillArea(ByVal fw As FileStream, ByVal blockSize As Integer, ByVal bufferSize As Long, ByVal startAddr As Long, ByVal endAddr As Long, _
                              ByVal fillByte As Integer, ByRef checkSum As Long) As Boolean
        Dim txt As String, PosAddr As Long, fillbuff() As Byte, lastProgress As Integer, prevProgress As Integer
        ReDim fillbuff(blockSize - 1)
        For j = 0 To fillbuff.Length - 1
            fillbuff(j) = fillByte
        Next
        ' The sum is computed directly as length times fillByte, for example 4194304 bytes of FFh
        ' give 1069547520.
        checkSum = (endAddr - startAddr + 1) * fillByte
        ' The For step is fixed when the loop starts, so trimming blockSize below only shortens
        ' the final write. For example 10 MiB in 8 MiB chunks writes 8 MiB and then 2 MiB.
        For PosAddr = startAddr To endAddr Step blockSize
            If mCancel Then Return False
            If (PosAddr + blockSize) > endAddr Then blockSize = endAddr - PosAddr + 1
            fw.Seek(PosAddr, SeekOrigin.Begin)
            fw.Write(fillbuff, 0, blockSize)
            ' Progress uses the chunk's start address, so the last value reported can be below 100
            ' (80 in the 10 MiB example).
            lastProgress = CInt(PosAddr * 100 / bufferSize)
            If lastProgress > 100 Then lastProgress = 100
            If Not prevProgress = lastProgress Then
                prevProgress = lastProgress
                mRep.Prog = lastProgress
                Report()
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Writes two saved register values back to each SPI NAND chip enable selected in mRep.Md.
    ''' mSpiReg holds 16 entries per CE: entry 0 goes to feature A0h and entry 1 to feature B0h. It
    ''' returns True without reading any status back.
    ''' </summary>
    Private Function SpiNandLockReg() As Boolean
        Dim lastErrorOrg As String = ""

        ' CE indexes run from 0 to mDev.Md - 1, and each index is tried as a single-bit mask
        ' against mRep.Md.
        For icem As Integer = 0 To mDev.Md - 1
            Dim MdFlash As Integer = Math.Pow(2, icem)
            '不选中此CE片
            If (mRep.Md And MdFlash) = 0 Then
                Continue For
            End If

            '打开此CE片
            clsDll.op(gOperationCode.CEHigh, 1)
            ' CE is driven high, the new mask is set, and CE is driven low again, so the 255 (FFh)
            ' reset goes only to the chip just selected.
            clsDll.op(gOperationCode.SetMd, MdFlash) 'Set CE Number
            clsDll.op(gOperationCode.CEHigh, 0)
            clsDll.op(gOperationCode.WriteCommand, 255)


            '写使能
            clsDll.op(gOperationCode.CEHigh, 1)
            ' Raising and lowering CE around 06h (Write Enable) frames it as a separate SPI
            ' command; each feature write below needs its own write enable.
            Threading.Thread.Sleep(10)
            clsDll.op(gOperationCode.CEHigh, 0)
            clsDll.op(gOperationCode.WriteCommand, &H6)
            clsDll.op(gOperationCode.CEHigh, 1)

            '写状态寄存器1保护
            clsDll.op(gOperationCode.CEHigh, 0)
            ' 31 (1Fh) is the SPI NAND Set Features command, followed by the feature address A0h
            ' and one data byte.
            clsDll.op(gOperationCode.WriteCommand, 31)
            clsDll.op(gOperationCode.WriteCommand, &HA0)
            ' The 20 ms pause after CE rises lets the first feature write complete before the next
            ' write enable.
            clsDll.op(gOperationCode.WriteCommand, CInt(mSpiReg(16 * icem)))
            clsDll.op(gOperationCode.CEHigh, 1)
            Threading.Thread.Sleep(20)
            clsDll.op(gOperationCode.CEHigh, 0)

            clsDll.op(gOperationCode.WriteCommand, &H6)
            clsDll.op(gOperationCode.CEHigh, 1)

            '写状态寄存器2保护
            clsDll.op(gOperationCode.CEHigh, 0)
            clsDll.op(gOperationCode.WriteCommand, 31)
            clsDll.op(gOperationCode.WriteCommand, &HB0)
            ' The second write uses feature address B0h and the CE's entry 1. CE is left high
            ' after it, and no pause follows.
            clsDll.op(gOperationCode.WriteCommand, CInt(mSpiReg(16 * icem + 1)))
            clsDll.op(gOperationCode.CEHigh, 1)

        Next

        Return True
    End Function
#End Region

End Class
