' Dumps NAND blocks from the programmer into per-chip-select buffer files, verifies those files
' against the device, reads the NAND ID bytes and builds the partition table that controls later
' block handling. The read and verify passes loop over each chip select in mDev.SizeNand. They
' open Buffer{ib}.buf, select the chip with clsDll.op(20, mask) and handle one whole block per DLL
' call. Reading also writes buffer{ib}.par with one line per block and stores a formatted checksum
' in mOpt.ChecksumValue(ib). The partition table lands in mPart as fixed-stride groups of six
' values, either from INI settings or from the table file that GetPartTableByNormal parses.
Option Compare Text

Imports System.Threading
Imports UP2013DLL
Imports UP2013Module
Imports UP2013Module.ModuleDLL
Imports UP2013Module.UP848ProDLL
Imports UP2013Module.ModuleApp
Imports UP2013Module.ModuleCommon

Partial Friend Class ClassFlash

    ''' <summary>
    ''' Reads each block raw, keeping bad blocks, and writes it to the buffer file at the same byte
    ''' offset it has in the device. When CalcSum is False every block sum and the total stay 0.
    ''' Returns False on cancel, DLL failure, a missing result bit or any exception.
    ''' </summary>
    Private Function ReadNandAllBlocks(ByVal CalcSum As Boolean) As Boolean
        If mDev.SizeNand.Length = 1 Then
            If mAppIni.AccessUserBlocks Then
                ReportStart("正在读取", "正在读取器件指定块 (不跳过坏块) #" & mAppIni.AdNoOnce.ToString & " ...")
            Else
                ReportStart("正在读取", "正在读取器件所有块 (不跳过坏块) #" & mAppIni.AdNoOnce.ToString & " ...")
            End If
        Else
            If mAppIni.AccessUserBlocks Then
                ReportStart("正在读取", "正在读取器件(片选CE0)指定块 (不跳过坏块) #" & mAppIni.AdNoOnce.ToString & " ...")
            Else
                ReportStart("正在读取", "正在读取器件(片选CE0)所有块 (不跳过坏块) #" & mAppIni.AdNoOnce.ToString & " ...")
            End If
        End If

        Dim Re As Boolean
        Dim n, ia, ib, adno As Integer
        Dim Address(0) As Long
        Dim Index(0) As Long
        Dim fileAddress(0) As Long
        Dim fileLen(0) As Long
        Dim Sum(0) As Long
        Dim adc As Integer = 0
        Dim addr As Long = 0
        Dim blockSum As Long = 0
        Dim sumValue As Long = 0
        Dim id As Long
        Dim IsFF, Is00, IsDb As Boolean
        Dim p As Integer
        Dim bw, bs, bm, pgs As Integer
        Dim bl, bo As Long

        Dim blockStart, blockCount As Long
        Dim BlockEnd, BlockTotal As Long
        Dim fs As System.IO.FileStream
        Dim buffer() As Byte
        ' AdNoOnce is 1-based, so md is a one-bit mask for that position: AdNoOnce 3 gives adno 2
        ' and md 4. The read result must have that bit set in mRep.Rmd.
        adno = mAppIni.AdNoOnce - 1
        Dim md As Integer = 2 ^ adno
        ' Multiplication binds before integer division, so PulseNand 10 with a 135168-byte block
        ' gives 1351680 \ 20000 = 67, plus 3000 = 3067.
        Dim p1 As Integer = mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000
        Dim r As gRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, p1)
        r = clsDll.SetMd(md)
        ' Selects the first chip select (mask 1) before the loop; later chip selects use 2 ^ ib,
        ' so ib 2 passes 4.
        clsDll.op(20, 1)
        ' ib is still 0 here, so the first pass writes Buffer0.buf. OpenOrCreate does not
        ' truncate, so bytes past the last block written keep any older contents.
        fs = New System.IO.FileStream(mOpt.BufferPath & "\Buffer" & ib.ToString & ".buf", System.IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
        Try
            For ib = 0 To UBound(mDev.SizeNand)
                If ib > 0 Then
                    fs = New System.IO.FileStream(mOpt.BufferPath & "\Buffer" & ib.ToString & ".buf", System.IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
                    r = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, p1)
                    r = clsDll.SetMd(md)
                    clsDll.op(20, 2 ^ ib)
                    If mAppIni.AccessUserBlocks Then
                        ReportStart("正在读取", "正在读取器件(片选CE" & ib.ToString & ")指定块 (不跳过坏块) #" & mAppIni.AdNoOnce.ToString & " ...")
                    Else
                        ReportStart("正在读取", "正在读取器件(片选CE" & ib.ToString & ")所有块 (不跳过坏块) #" & mAppIni.AdNoOnce.ToString & " ...")
                    End If
                End If
                Call CreateNewPar(ib)

                bw = mDev.BwNand(ib) 'bit width
                bs = mDev.SizeNandMain(ib) 'byte length per page
                bm = mDev.SizeNandSpare(ib) 'byte length per spare
                pgs = mDev.SizeNandPage(ib)  'page size
                bl = mDev.SizeNandBlock(ib)
                bo = mDev.SizeNandBlockSum(ib)

                ' The range always begins at block 0. With AccessUserBlocks it ends at
                ' UserBlockEnd instead of the last block, so UserBlockEnd 99 gives 100 blocks.
                blockStart = 0
                BlockEnd = bo - 1
                BlockTotal = bo
                If mAppIni.AccessUserBlocks Then
                    BlockEnd = mAppIni.UserBlockEnd
                    BlockTotal = BlockEnd - blockStart + 1
                    ReportAlarm("访问用户数据区域: Block " & blockStart.ToString & " - " & BlockEnd.ToString & ".", False)
                End If
                sumValue = 0
                adc = 0

                For blockCount = blockStart To BlockEnd
                    ' Floating division rounded into an Integer: block 5 of 1024 gives 0.49, which
                    ' rounds to 0. Report fires only when the percentage changes. ia is not reset
                    ' per chip select, so the next chip's 0% may be skipped.
                    n = (blockCount - blockStart) * 100 / BlockTotal
                    If ia <> n Then
                        ia = n
                        mRep.Prog = n
                        Report()
                    End If

                    addr = blockCount * bl
                    ReDim buffer(CInt(bl) - 1)
                    ' buffer is re-sized to exactly one block before each call, and ReadNand fills
                    ' it from byte address addr.
                    r = clsDll.ReadNand(buffer, addr, CInt(bl), pgs, md, mRep.Rmd)
                    ' Cancel is tested first, then any result other than 1, then whether this
                    ' position's bit is set in Rmd. Each case closes the file and aborts the whole
                    ' read.
                    If isCancel(r, "ECM031") Then ' cancel
                        ' Divides the byte address by bytes per word (bw \ 8), so on an x16 device
                        ' byte 0x40000 is shown as word 0x20000.
                        Call ReportError("读取失败", "读取器件中断(ERA03), 在块 " & blockCount.ToString & "(" & Hex(blockCount) & "h), 地址 " & Hex(addr \ (bw \ 8)) & "h(x" & bw & ").")
                        fs.Flush()
                        fs.Close()
                        Return False
                    ElseIf r <> 1 Then
                        Call ReportError("读取失败", "读取器件失败(ERA04), 在块 " & blockCount.ToString & "(" & Hex(blockCount) & "h), 地址 " & Hex(addr \ (bw \ 8)) & "h(x" & bw & ").")
                        fs.Flush()
                        fs.Close()
                        Return False
                    ElseIf (mRep.Rmd And md) = 0 Then
                        Call ReportError("读取错误", "读取器件错误(ERA05), 在块 " & blockCount.ToString & "(" & Hex(blockCount) & "h), 地址 " & Hex(addr \ (bw \ 8)) & "h(x" & bw & ").")
                        fs.Flush()
                        fs.Close()
                        Return False
                    End If
                    ' Seeking to addr rather than appending keeps file offset equal to device byte
                    ' offset, which the verify pass relies on when it reads the file at the same
                    ' address.
                    fs.Seek(addr, IO.SeekOrigin.Begin)
                    fs.Write(buffer, 0, CInt(bl))
                    fs.Flush()

                    ' After the scan, IsDb means the block mixes values, IsFF means every byte was
                    ' 0 and Is00 means every byte was 255. The scan stops at the first byte that
                    ' proves the block mixed.
                    IsFF = False
                    Is00 = False
                    IsDb = False

                    For p = 0 To CInt(bl) - 1
                        If buffer(p) = 0 Then
                            IsFF = True
                            If Is00 Then IsDb = True
                        ElseIf buffer(p) = 255 Then
                            Is00 = True
                            If IsFF Then IsDb = True
                        Else
                            IsDb = True
                        End If
                        If IsDb Then
                            IsFF = False
                            Is00 = False
                            Exit For
                        End If
                    Next

                    id = 0
                    ' Uniform blocks skip the byte loop, since their sum is known: all zero gives
                    ' 0, and all 255 gives bl * 255, e.g. 135168 * 255 = 34467840.
                    If CalcSum Then
                        If IsDb Then
                            For p = 0 To CInt(bl) - 1
                                id = id + buffer(p)
                            Next
                        ElseIf IsFF Then
                            id = 0
                        Else
                            id = bl * 255
                        End If
                        sumValue = sumValue + id
                    End If
                    ' Each record stores the block's address twice, its index, length and sum.
                    ' ReDim Preserve keeps one spare slot, so adc equals the number of filled
                    ' records.
                    Address(adc) = addr
                    Index(adc) = blockCount
                    fileAddress(adc) = addr
                    fileLen(adc) = bl
                    Sum(adc) = id
                    adc = adc + 1
                    ReDim Preserve Address(adc), Index(adc), fileAddress(adc), fileLen(adc), Sum(adc)
                Next
                fs.Close()
                If adc > 0 Then
                    Dim ibuf(adc) As String
                    Dim ts As String
                    For p = 0 To adc - 1
                        ibuf(p + 1) = Hex(Address(p)) & "," & Hex(Index(p)) & "," & Hex(fileAddress(p)) & "," & Hex(fileLen(p)) & "," & Hex(Sum(p))
                    Next
                    ts = "ReadNand"
                    ibuf(0) = mDev.Manu & "," & mDev.Device & "," & ts & "," & adc.ToString & "," & Hex(sumValue)
                    System.IO.File.WriteAllLines(mOpt.BufferPath & "\buffer" & ib.ToString & ".par", ibuf)
                End If
                ' The total is formatted per chip select. ScanFileNandBin runs after each chip's
                ' files are closed.
                mOpt.ChecksumValue(ib) = HexCheckSum(ib, sumValue)
                ScanFileNandBin()
                Dim ts0 As String = "缓冲区校验码 " & mOpt.ChecksumValue(ib)
                If mDev.SizeNand.Length = 1 Then
                    ReportAlarm(ts0, False)
                    ' The rate is whole megabytes read, using integer division, divided by seconds
                    ' elapsed since mRep.Times.
                    ReportSuccess("读取完成", "已读取器件数据共 " & BlockTotal.ToString & "块, 速率 " & Format((bl * BlockTotal \ (1024 * 1024)) / ((My.Computer.Clock.TickCount - mRep.Times) / 1000.0F), "#0.00") & "MB/s")
                Else
                    ReportAlarm("已读取器件(片选CE" & ib.ToString & "), " & ts0, False)
                End If
            Next
            If mDev.SizeNand.Length > 1 Then
                ReportSuccess(Lang("读取成功", "Read success"), Lang("成功读取器件", "Read device success."))
            End If
            Re = True
        Catch ex As Exception
            ' mRep.Md is cleared and addr reports the block being handled when the exception
            ' occurred.
            fs.Close()
            mRep.Md = 0
            Call ReportError("读取失败", "读取器件失败(ERA00), addr=" & Hex(addr) & vbCrLf & ex.ToString)
            Re = False
        End Try
        Return Re
    End Function

    ''' <summary>
    ''' Builds a display line: the area name space-padded to at least 8 characters, then ": ", then
    ''' the sum in hex. CheckSum32 shows only the low 8 hex digits, e.g. "00001A2B". Other
    ''' algorithms show 16 digits split into two 8-digit groups, e.g. "00000000 00001A2B".
    ''' </summary>
    Private Function HexCheckSum(ByVal area As Integer, ByVal sum As Long) As String
        Dim ts As String = gAreaName(area)
        Dim n As Integer
        ' Runs 8 - length times, so a 3-character name gains 5 spaces. A name of 8 or more
        ' characters is left unchanged.
        For n = 0 To 7 - ts.Length
            ts = ts & " "
        Next
        ts = ts & ": "
        Dim ts0 As String = Hex(sum)
        If mOpt.ChecksumAlgo = "CheckSum32" Then
            For n = 0 To 7 - ts0.Length
                ts0 = "0" & ts0
            Next
            ' Right keeps the low 32 bits when the hex text is longer than 8 digits, such as for a
            ' large or negative Long.
            ts0 = Right(ts0, 8)
        Else
            For n = 0 To 15 - ts0.Length
                ts0 = "0" & ts0
            Next
            ts0 = Mid(ts0, 1, 8) & " " & Mid(ts0, 9, 8)
        End If
        Return ts & ts0
    End Function

    ''' <summary>
    ''' Compares each block on the device with the same offset in the buffer file written by the
    ''' read pass, chip select by chip select. Any cancel, failure or missing result bit aborts with
    ''' False.
    ''' </summary>
    Private Function VerifyNandAllBlocks(ByVal SwapBitsOff As Boolean) As Boolean
        If mAppIni.AccessUserBlocks Then
            ReportStart("正在校验", "正在校验器件指定块 (不跳过坏块) #" & mAppIni.AdNoOnce.ToString & " ...")
        Else
            ReportStart("正在校验", "正在校验器件所有块 (不跳过坏块) #" & mAppIni.AdNoOnce.ToString & " ...")
        End If

        Dim Re As Boolean
        Dim adc As Integer
        Dim n As Integer
        Dim ib As Integer
        ' Both arrays are sized by mDev.Md, but only the slot at adno is filled before each
        ' VerifyNand call.
        Dim idx() As Long = New Long(mDev.Md - 1) {}
        Dim idxAddress() As Long = New Long(mDev.Md - 1) {}
        Dim address As Long
        Dim adno As Integer = mAppIni.AdNoOnce - 1
        Dim md As Integer = 2 ^ adno
        Dim p1 As Integer = mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000
        Dim r As gRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, p1)
        r = clsDll.SetMd(md)
        clsDll.op(20, 1)
        ' tsb and tsy are the bit and byte settings passed to VerifyNand. StopBySwapBits forces
        ' the bit value to 0.
        Dim tsb As Integer = mAppIni.SwBit
        Dim tsy As Integer = mAppIni.SwByte
        If mAppIni.StopBySwapBits Then tsb = 0
        ' The file opens with FileMode.Open, so a missing Buffer0.buf throws inside Try's caller
        ' scope before the loop, not into the Catch below.
        Dim fs As New System.IO.FileStream(mOpt.BufferPath & "\Buffer" & ib.ToString & ".buf", System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
        Try
            For ib = 0 To UBound(mDev.SizeNand)
                If ib > 0 Then
                    fs = New System.IO.FileStream(mOpt.BufferPath & "\Buffer" & ib.ToString & ".buf", System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
                    clsDll.op(20, 2 ^ ib)
                End If

                Dim bw As Integer = mDev.BwNand(ib) 'bit width
                Dim bs As Integer = mDev.SizeNandMain(ib) 'byte length per page
                Dim bm As Integer = mDev.SizeNandSpare(ib) 'byte length per spare
                Dim pgs As Integer = mDev.SizeNandPage(ib)  'page size
                Dim bl As Long = mDev.SizeNandBlock(ib)
                Dim bo As Long = mDev.SizeNandBlockSum(ib)
                Dim blockStart As Long = 0
                Dim BlockEnd As Long = bo - 1
                Dim BlockTotal As Long = bo
                If mAppIni.AccessUserBlocks Then
                    BlockEnd = mAppIni.UserBlockEnd
                    BlockTotal = BlockEnd - blockStart + 1
                    ReportAlarm("访问用户数据区域: Block " & blockStart.ToString & " - " & BlockEnd.ToString & ".", False)
                End If
                Dim blockCount As Long
                For blockCount = blockStart To BlockEnd
                    ' Same percentage rounding as the read pass, tracked here in adc. Report runs
                    ' only when the value changes.
                    n = CInt((blockCount - blockStart) * 100 / BlockTotal)
                    If adc <> n Then
                        adc = n
                        mRep.Prog = n
                        Report()
                    End If
                    ' When the application name contains "Partition_Ecc0bitP1", blocks 0 through
                    ' 15 are verified with a bit value of 0. All other blocks re-read the INI
                    ' setting each time.
                    If InStr(gcAppName, "Partition_Ecc0bitP1") > 0 And blockCount >= 0 And blockCount <= 15 Then
                        tsb = 0
                    Else
                        tsb = mAppIni.SwBit
                        If mAppIni.StopBySwapBits Then tsb = 0
                    End If

                    idx(adno) = blockCount
                    address = blockCount * bl
                    idxAddress(adno) = address

                    ' The stream and the byte address are passed together; the device block is
                    ' checked against the file data at that same offset.
                    r = clsDll.VerifyNand(fs, address, idxAddress, CInt(bl), pgs, md, mRep.Rmd, tsb, tsy)
                    If isCancel(r, "ECM032") Then ' cancel
                        ' The address shown comes from idxAddress(adno), converted to words the
                        ' same way as in the read pass.
                        Call ReportError("校验失败", "校验器件中断(EVA13), 在块 " & blockCount.ToString & "(" & Hex(blockCount) & "h), 地址 " & Hex(idxAddress(adno) \ (bw \ 8)) & "h(x" & bw & ").")
                        fs.Close()
                        Return False
                    ElseIf r <> 1 Then
                        fs.Close()
                        Call ReportError("校验失败", "校验失败(EVA14), 在块 " & blockCount.ToString & "(" & Hex(blockCount) & "h), 地址 " & Hex(idxAddress(adno) \ (bw \ 8)) & "h(x" & bw & ").")
                        Return False
                    ElseIf (mRep.Rmd And md) = 0 Then
                        Call ReportError("校验错误", "校验器件错误(EVA15), 在块 " & blockCount.ToString & "(" & Hex(blockCount) & "h), 地址 " & Hex(idxAddress(adno) \ (bw \ 8)) & "h(x" & bw & ").")
                        fs.Close()
                        Return False
                    End If
                Next
                fs.Close()
                Dim ts As String = ""
                If mDev.SizeNand.Length = 1 Then
                    ' Rate as in the read pass, but the integer megabyte count is converted with
                    ' CInt before the division.
                    ReportSuccess("校验完成", "已校验器件数据共 " & BlockTotal.ToString & "块, 速率 " & Format(CInt(bl * BlockTotal \ (1024 * 1024)) / ((My.Computer.Clock.TickCount - mRep.Times) / 1000.0F), "#0.00") & "MB/s")
                Else
                    ReportAlarm("已校验器件片选" & ib.ToString & ", " & ts, False)
                End If
            Next
            If mDev.SizeNand.Length > 1 Then
                ReportSuccess(Lang("校验成功", "Verify success"), Lang("成功校验器件", "Verify device success."))
            End If
            Re = True
        Catch ex As Exception
            fs.Close()
            mRep.Md = 0
            Call ReportError("校验失败", "校验器件失败(EVA00)" & vbCrLf & ex.ToString)
            Re = False
        End Try
        Return Re
    End Function

    ''' <summary>
    ''' Resets the chip selected by bit adno, issues Read ID and collects five bytes. idm gets the
    ''' first byte as two hex digits, and idv gets the next four concatenated, for eight hex digits.
    ''' It always returns True.
    ''' </summary>
    Private Function NandReadId(ByVal adno As Integer, ByRef idm As String, ByRef idv As String) As Boolean
        clsDll.op(20, 1)
        clsDll.op(gOp.CMD_WORD, 2 ^ adno)
        ' FFh is the standard NAND reset command. The 10 ms sleep gives the chip time to finish
        ' before the next command.
        clsDll.op(gOp.CMD_CYCLE, &HFF)
        Thread.Sleep(10)
        ' 90h is the standard Read ID command, followed by a 00h cycle. Each DATA32_READ is masked
        ' to its low byte.
        clsDll.op(gOp.CMD_CYCLE, &H90)
        clsDll.op(gOp.DATA_CYCLE, &H0)
        idm = Hex00(CByte(clsDll.Ip(gOp.DATA32_READ) And &HFF))
        idv = Hex00(CByte(clsDll.Ip(gOp.DATA32_READ) And &HFF))
        idv = idv & Hex00(CByte(clsDll.Ip(gOp.DATA32_READ) And &HFF))
        idv = idv & Hex00(CByte(clsDll.Ip(gOp.DATA32_READ) And &HFF))
        idv = idv & Hex00(CByte(clsDll.Ip(gOp.DATA32_READ) And &HFF))
        ' Resets the chip again after the ID bytes are read.
        clsDll.op(gOp.CMD_CYCLE, &HFF)
        Thread.Sleep(10)
        Return True
    End Function

    ''' <summary>
    ''' Fills mPart and mDBT_FF according to SkipBadBlockMode. Modes 0 and 2 use the INI user range;
    ''' mode 0 also scans the buffer unless the current operation is a read. Any other mode parses
    ''' the partition table file.
    ''' </summary>
    Private Function LoadPartTable() As Boolean
        ' Group layout: start block, end block, blocks to process, range length, spare blocks,
        ' current block (initially the start). From INI, fields 2 and 3 are both the range length,
        ' so 100..199 gives 100 and 100, and spare blocks come from BadBlockMaxCound.
        mPart = New Integer(mPartCount * 6 - 1) {}
        mPart(0) = mAppIni.UserBlockStart
        mPart(1) = mAppIni.UserBlockEnd
        mPart(2) = mAppIni.UserBlockEnd - mAppIni.UserBlockStart + 1
        mPart(3) = mPart(1) - mPart(0) + 1
        mPart(4) = mAppIni.BadBlockMaxCound
        mPart(5) = mPart(0)
        Dim ts, ts0 As String
        Dim Re As Boolean
        ts = "" : ts0 = ""
        Re = False
        mDBT_Count = 0
        ' One entry per block of the first chip select, so a 1024-block chip gives indexes 0 to
        ' 1023.
        ReDim mDBT_FF(CInt(mDev.SizeNandBlockSum(0)) - 1)
        If mAppIni.SkipBadBlockMode = 0 And InStr(mRep.OperByUpMain, "Read") <= 0 Then
            ts = Lang("扫描缓冲区", "Scan Buffer")
            ReportStart(ts, "已选择[坏块管理模式=Skip Bad Block (跳过坏块)], 扫描缓冲区数据...")
            ' mDBT_FF and mPart are passed to the scan, which may fill them. A failure returns
            ' False without reporting here.
            Re = GetUbaInfoByScanBuffer(mDBT_FF, mPart)
            If Not Re Then
                Return False
            End If
        End If
        If mAppIni.SkipBadBlockMode = 2 Or mAppIni.SkipBadBlockMode = 0 Then
            ' And binds tighter than Or, so the list prints for a read only when AccessUserBlocks
            ' is set, and always for any other operation.
            Re = mAppIni.AccessUserBlocks And InStr(mRep.OperByUpMain, "Read") > 0 Or InStr(mRep.OperByUpMain, "Read") <= 0
            If Re Then
                For n As Integer = 0 To mPartCount - 1
                    If n = 0 Then
                        mRep.Info = "        Partition Num: Start Block -End Block *Process Blocks #Spare Blocks. (Dec)"
                        If mRep.MassMode Then mRep.Log = mRep.Info Else mRep.Log = ""
                        mRep.Color = gColor.Blue
                        Call Report()
                    End If
                    ' Prints start, end, process and spare counts in decimal using the mPartLen
                    ' stride. The table-file path prints the same fields in hex.
                    mRep.Info = "        Partition #" & AddPre00((n + 1).ToString) & ": " _
                        & mPart(n * mPartLen) & " -" & mPart(1 + n * mPartLen) & " *" & mPart(2 + n * mPartLen) & " " _
                        & "#" & mPart(4 + n * mPartLen) & "."
                    If mRep.MassMode Then mRep.Log = mRep.Info Else mRep.Log = ""
                    mRep.Color = gColor.Blue
                    Call Report()
                Next
            End If
            Return True
        Else
            ' Mode values other than 0 and 2 take this path. A parse failure clears mRep.Md and
            ' shows the message GetPartTableByNormal returned in ts0.
            ts = Lang("解析分区表", "Load Part")
            ReportStart(ts, Lang("已选择[坏块管理模式=Partition], 解析分区表信息...", "Load Partition Table information. "))

            Re = GetPartTableByNormal(ts0, mPart)
            If Not Re Then
                mRep.Md = 0
                Call ReportError(Lang("解析错误", "Load failure"), ts0)
                Return False
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Parses 16-byte partition records into part using the same six-field layout as LoadPartTable.
    ''' On failure reStr carries the error text, and part is changed only when at least one valid
    ''' record was found.
    ''' </summary>
    Friend Function GetPartTableByNormal(ByRef reStr As String, ByRef part() As Integer) As Boolean
        Try
            ' The file index equals the number of chip selects, one past the last per-chip buffer:
            ' one chip select reads buffer1.buf.
            Dim path As String = mOpt.BufferPath & "\buffer" & mDev.SizeNand.Length.ToString & ".buf"
            If Not System.IO.File.Exists(path) Then
                reStr = Lang("文件不存在(EPT01)! 请打开有效的分区表文件... ", "The file does not exist(EPT01). Please open a valid Partition Table file. ")
                Return False
            End If

            Dim fi As New System.IO.FileInfo(path)
            Dim lenth As Long = fi.Length
            ' Only 16 to 2048 bytes are accepted, i.e. 1 to 128 records.
            If lenth < 16 OrElse lenth > 2048 Then
                reStr = Lang("文件大小不正确(EPT02)! 请打开有效的分区表文件... ", "The file size is not correct(EPT02). Please open a valid Partition Table file. ")
                Return False
            End If
            Dim buf() As Byte = New Byte(0) {}
            buf = My.Computer.FileSystem.ReadAllBytes(path)
            Dim Sblock, Eblock, Stype, Lblack, Rblack As Long
            Dim lSblock As New ArrayList
            Dim lEblock As New ArrayList
            Dim lStype As New ArrayList
            Dim lLblack As New ArrayList
            Dim lRblack As New ArrayList
            Dim lBblock As New ArrayList
            Dim lf, i, b1st As Integer
            b1st = mDev.SizeNandBlockSum(0) - 1
            ' Steps one record at a time; trailing bytes shorter than 16 are ignored. Parsing
            ' stops at a record whose first 12 bytes are all FFh or whose 16 bytes are all 00h.
            For i = 0 To buf.Length - 16 Step 16
                For lf = 0 To 11
                    If buf(i + lf) <> 255 Then Exit For
                Next
                If lf > 11 Then Exit For
                For lf = 0 To 15
                    If buf(i + lf) <> 0 Then Exit For
                Next
                If lf > 15 Then Exit For

                ' Start, end and process count are 32-bit integers in the machine's byte order at
                ' offsets 0, 4 and 8. Bytes 12 to 15 are only checked by the all-zero test.
                Sblock = System.BitConverter.ToInt32(buf, i)
                Eblock = System.BitConverter.ToInt32(buf, i + 4)
                Stype = System.BitConverter.ToInt32(buf, i + 8)
                ' Length is inclusive and spare is length minus process: 10h to 3Fh gives 30h
                ' blocks, and with process 28h that leaves 8 spare.
                Lblack = Eblock - Sblock + 1
                Rblack = Lblack - Stype
                ' Rejects a start after the end, a process count larger than the range, or any
                ' block past the first chip select's last block.
                If Sblock > Eblock Or Stype > Lblack Or Eblock > b1st Or Sblock > b1st Then
                    reStr = Lang("分区表数据格式不正确(EPT03)! 请打开有效的分区表文件... ", "The Partition Table data format is not correct(EPT03). Please open a valid Partition Table file. ")
                    reStr = reStr + vbCrLf & "  (" & Hex(Sblock) & " - " & Hex(Eblock) & " = " & Hex(Lblack) & " * " & Hex(Stype) & " # " & Hex(b1st) & ")"
                    Return False
                End If
                lSblock.Add(Sblock)
                lEblock.Add(Eblock)
                lStype.Add(Stype)
                lLblack.Add(Lblack)
                lRblack.Add(Rblack)
            Next
            If lSblock.Count = 0 Then
                reStr = Lang("分区表数据格式不正确(EPT04)! 请打开有效的分区表文件... ", "The Partition Table data format is not correct(EPT04). Please open a valid Partition Table file. ")
                Return False
            End If

            Dim pc As Integer = lSblock.Count

            ' part is replaced by a new array holding only the parsed partitions, pc groups of
            ' mPartLen.
            ReDim part(pc * mPartLen - 1)
            For i = 0 To lSblock.Count - 1
                part(i * mPartLen) = CInt(lSblock(i))
                part(1 + i * mPartLen) = CInt(lEblock(i))
                part(2 + i * mPartLen) = CInt(lStype(i))
                part(3 + i * mPartLen) = CInt(lLblack(i))
                part(4 + i * mPartLen) = CInt(lRblack(i))
                part(5 + i * mPartLen) = CInt(lSblock(i))
                If i = 0 Then
                    mRep.Info = "        Partition Num: Start Block -End Block *Process Blocks #Spare Blocks. (Hex)"
                    If mRep.MassMode Then mRep.Log = mRep.Info Else mRep.Log = ""
                    mRep.Color = gColor.Blue
                    Call Report()
                End If

                mRep.Info = "        Partition #" & AddPre00((i + 1).ToString) & ": " _
                    & Hex(part(i * mPartLen)) & " -" & Hex(part(1 + i * mPartLen)) & " *" & Hex(part(2 + i * mPartLen)) & " " _
                    & "#" & Hex(part(4 + i * mPartLen)) & "."
                If mRep.MassMode Then mRep.Log = mRep.Info Else mRep.Log = ""
                mRep.Color = gColor.Blue
                Call Report()
            Next

            Return True

        Catch ex As Exception
            ' Any I/O or conversion exception clears mRep.Md and returns the generic EPT00 text.
            mRep.Md = 0
            reStr = Lang("打开分区表文件错误(EPT00)!  ", "Load the Partition Table file error(EPT00). ")
            Return False
        End Try
    End Function

End Class
