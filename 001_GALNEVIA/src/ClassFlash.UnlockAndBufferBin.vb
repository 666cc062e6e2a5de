' Handles SPI NAND work for several programmer sites at once, each selected by one bit of a site
' mask. It reads and unlocks the chip's status registers, scans for bad blocks, turns the raw
' buffer file into a main-area-only image with a checksum, and writes a keyed SHA-256 value into
' the OTP page. The register bytes cached by SpiNandReadSreg are used again as the B0 value in the
' OTP write. Each routine works only on sites whose bit is set in mRep.Md, and a site that fails
' has its bit cleared so the others can go on.
Imports ModuleCommon
Imports ModuleApp
Imports ModuleOption
Imports UP2013DLL.ClassDll
Imports ModuleDeviceFactory
Imports ModuleBuffer
Imports ModuleBufferFactory
Imports Module848Pro.ModuleCh341a
Imports Module848Pro.ModuleFtdi
Imports UP2013Module.ModuleDLL
Imports UP2013Module.ModuleDLL.gRes
Imports System.IO
Imports System.Threading

Partial Friend Class ClassFlash

    'Spi变量

#Region "设置参数"

    ''' <summary>
    ''' Reads feature registers A0h, B0h and C0h of site d into mSpiReg at 16*d, 16*d+1 and 16*d+2.
    ''' Each read is framed by its own chip-enable low/high pair. It returns True in every case.
    ''' </summary>
    Private Function SpiNandReadSreg(ByVal d As Integer) As Boolean

        clsDll.op(gOperationCode.CEHigh, 1)
        ' SetMd takes a bit mask, so site d is selected with 2^d (site 2 gives mask 4).
        clsDll.op(gOperationCode.SetMd, 2 ^ d)

        ' The read-register opcode is 05h by default and 0Fh for one manufacturer value.
        Dim cmd As Byte = &H5 '
        If mDev.Manu = "DOSILICON" Then
            cmd = &HF
        End If

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, cmd)

        clsDll.op(gOperationCode.WriteAddress, &HA0)
        mSpiReg(16 * d) = clsDll.Ip(gOperationCode.ReadData) And 255 '读取寄存器
        clsDll.op(gOperationCode.CEHigh, 1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, cmd)
        clsDll.op(gOperationCode.WriteAddress, &HB0)
        mSpiReg(16 * d + 1) = clsDll.Ip(gOperationCode.ReadData) And 255 '读取寄存器
        clsDll.op(gOperationCode.CEHigh, 1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, cmd)
        clsDll.op(gOperationCode.WriteAddress, &HC0)
        mSpiReg(16 * d + 2) = clsDll.Ip(gOperationCode.ReadData) And 255 '读取寄存器
        clsDll.op(gOperationCode.CEHigh, 1)

        Return True

    End Function

    '解锁 B0H 19/09
    '解锁 90H 10/11
    '从机SMD, 返回是否Success
    Friend Function SpiNandUnlock_A0B0(ByVal smd As Integer, _
                                       ByVal B0Addr As Integer, _
                                       ByVal B0Val As Byte) As Boolean

        ' Raise chip enable first so that no earlier command is still framed before the site mask
        ' changes. Unlike SpiNandReadSreg, smd here is already a mask.
        clsDll.op(gOperationCode.CEHigh, 1)     '设置脱离编程状态

        clsDll.op(gOperationCode.SetMd, smd)
        clsDll.op(gOperationCode.CEHigh, 0)
        ' Issue the FFh reset on its own before any register writes.
        clsDll.op(gOperationCode.WriteCommand, &HFF)     'Sreset

        clsDll.op(gOperationCode.CEHigh, 1)
        ' This is 10 milliseconds, which gives the reset time to finish before write enable is
        ' sent.
        Thread.Sleep(10) '注意ms与us的区别
        clsDll.op(gOperationCode.CEHigh, 0)
        ' Write enable (06h) must come before each set-feature (1Fh). That is why it is sent again
        ' before the second register write.
        clsDll.op(gOperationCode.WriteCommand, &H6)     'WEL

        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.CEHigh, 0)
        ' Set-feature 1Fh to register A0h with value 00h clears the block-protect bits. A 20 ms
        ' wait follows.
        clsDll.op(gOperationCode.WriteCommand, &H1F)     '
        clsDll.op(gOperationCode.WriteCommand, &HA0)     'Cmd: Set REG
        clsDll.op(gOperationCode.WriteAddress, &H0)     '取消保护 
        clsDll.op(gOperationCode.CEHigh, 1)
        Thread.Sleep(20)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H6)     'WEN
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H1F)     '
        ' Second set-feature to the caller's register, for example B0h with 19h when ECC is
        ' wanted. The function returns True without reading anything back.
        clsDll.op(gOperationCode.WriteCommand, B0Addr)     'Cmd: Set REG
        clsDll.op(gOperationCode.WriteAddress, B0Val)     '取消保护 
        clsDll.op(gOperationCode.CEHigh, 1)

        Return True

    End Function

    ''' <summary>
    ''' Picks an unlock routine from substrings of the application name. Any device type other than
    ''' SPINAND returns True without touching the chip.
    ''' </summary>
    Private Function SpiNandUnlock(ByVal smd As Integer, _
                                   ByVal eccEnable As Boolean) As Boolean

        Dim ok As Boolean = True
        If UCase(mDev.types) = "SPINAND" Then '*** SpiNand ***

            ' The specific SPINAND_ECC names must be tested before the plain SPINAND branch,
            ' because "SPINAND" is contained in every one of them.
            If InStr(UCase(gcAppName), "SPINAND_ECC90") > 0 Then  '判断A0B0SPINAND

                ok = clsSpi.Unlock_ECC9010(smd, eccEnable)

            ElseIf InStr(UCase(gcAppName), "SPINAND_ECCB001") > 0 Then

                ok = clsSpi.Unlock_ECCB001(smd, eccEnable)

            ElseIf InStr(UCase(gcAppName), "SPINAND_ECCB011") > 0 Then

                ok = clsSpi.Unlock_ECCB011(smd, eccEnable)

            ElseIf InStr(UCase(gcAppName), "SPINAND_ECCB008") > 0 Then

                ok = clsSpi.Unlock_ECCB018(smd, eccEnable)

            ElseIf InStr(UCase(gcAppName), "SPINAND") > 0 Then  '判断A0B0SPINAND

                ' In the general branch, IdDevNor describes one or two registers as
                ' "<addr>H<eccOn>/<eccOff>". An empty value or "X" keeps the default, which is B0h
                ' with 19h when ECC is on and 09h when it is off.
                Dim ADDR() As String = {"X", "B0H19/09", "B0H18/08", "B0H11/10", "B0H01/01", "90H10/00", "B0H19/09+D0H01/00"}
                Dim ADVAL(1) As Integer
                Dim DTVAL(1) As Byte

                If UCase(mDev.IdDevNor) = "X" Or UCase(mDev.IdDevNor) = "" Then '为兼容旧算法
                    ADVAL(0) = &HB0
                    If eccEnable Then
                        DTVAL(0) = &H19
                    Else
                        DTVAL(0) = &H9
                    End If
                Else
                    'B0h19/09/或90h10/00
                    Dim ss() As String = Split(Split(UCase(mDev.IdDevNor), "+")(0), "H")
                    ' For "B0H19/09", splitting on "H" gives "B0" and "19/09". The address becomes
                    ' B0h, and the value is 19h or 09h depending on eccEnable.
                    ADVAL(0) = CInt("&h" & ss(0))
                    If eccEnable Then
                        DTVAL(0) = CByte("&h" & Split(ss(1), "/")(0))
                    Else
                        DTVAL(0) = CByte("&h" & Split(ss(1), "/")(1))
                    End If
                    ' A second register follows a plus sign, as in "B0H19/09+D0H01/00".
                    If InStr(mDev.IdDevNor, "+") > 0 Then
                        ' For "B0H19/09+D0H01/00", the second part gives address D0h with value
                        ' 01h or 00h.
                        ss = Split(Split(UCase(mDev.IdDevNor), "+")(1), "H")
                        ADVAL(1) = CInt("&h" & ss(0))
                        If eccEnable Then DTVAL(1) = CByte("&h" & Split(ss(1), "/")(0)) Else DTVAL(1) = CByte("&h" & Split(ss(1), "/")(1))
                    End If
                End If

                ok = SpiNandUnlock_A0B0(smd, ADVAL(0), DTVAL(0))
                ' ADVAL(1) stays 0 unless a second register was parsed. The second write runs only
                ' when that is so and the first write succeeded.
                If ok And ADVAL(1) <> 0 Then ok = SpiNandUnlock_A0B0(smd, ADVAL(1), DTVAL(1))

            End If

        Else

            ok = True

        End If

        Return ok

    End Function

#End Region

#Region "读器件"


#End Region

#Region "SPINAND芯片"

    '检测坏块
    Private Function CheckDataBadBlock() As Boolean

        ' Scans every block of each active site in batches of 64 and records newly found bad
        ' blocks in mBBT. Any failing call to the bad-block check stops the whole scan and clears
        ' the site mask.
        Try

            ReportStart("检测坏块", "正在检测坏块...")

            Dim BitData(64 - 1) As Byte

            ' Each array has one slot per site (mDev.Md entries). lisByte(d) collects the hex
            ' numbers of blocks newly marked bad on site d.
            Dim dvNo(mDev.Md - 1) As Long
            Dim lisByte(mDev.Md - 1) As ArrayList

            Dim x, z, i, Pg, lg, d, blk As Integer

            Dim Md As Integer
            Dim ok As Boolean

            For d = 0 To mDev.Md - 1
                lisByte(d) = New ArrayList
            Next
            ' BadBlockMarkAddr is the byte offset inside a page where the bad-block mark is read.
            Dim ADDR_BB As Integer = mAppIni.BadBlockMarkAddr
            For d = 0 To mDev.Md - 1

                ' Md is this site's bit. Sites that are not set in mRep.Md are skipped.
                Md = 2 ^ d '从机检测位
                If (mRep.Md And Md) = 0 Then Continue For

                Dim ADNO As Integer = 0 '取消空间设定

                Dim BPAGE As Integer = mDev.BwNand(ADNO)
                Dim PAGESIZE As Integer = mDev.SizeNandPage(ADNO)
                Dim BLOCKSIZE As Integer = mDev.SizeNandBlock(ADNO)
                Dim BLOCKnBLOCKSUM As Integer = mDev.SizeNandBlockSum(ADNO)

                Dim APAGE As Integer = BLOCKSIZE \ PAGESIZE

                ' When the device reports no spare size, 64 spare bytes are added to each page and
                ' the block size is recomputed. For example, 2048-byte pages with 64 pages per
                ' block become 2112 bytes per page and 135168 bytes per block.
                If mDev.SizeNandSpare(ADNO) = 0 Then '无Spare的二区
                    PAGESIZE += 64
                    BLOCKSIZE = PAGESIZE * APAGE
                End If

                ' Pg and lg count blocks, not pages. Each batch covers i = 64 blocks.
                i = 64 '64 Page
                lg = BLOCKnBLOCKSUM - 1
                For Pg = 0 To lg Step i

                    ' Progress is the percent of blocks done, rounded into an Integer. With 1024
                    ' blocks, the first batch gives 64*100/1024 = 6.25, so 6. The report is sent
                    ' only when the value changes.
                    x = (Pg + i) * 100 / BLOCKnBLOCKSUM
                    If blk <> x Then
                        blk = x
                        mRep.Prog = x
                        Report()
                    End If
                    ' The last batch is trimmed to fit. With 1000 blocks (lg = 999) and Pg = 960,
                    ' i becomes 40. The loop step stays 64 because it was fixed at loop entry.
                    If Pg + i > lg Then i = lg - Pg + 1


                    ' BitData is cleared before each call, so no flags from the previous batch
                    ' remain.
                    ReDim BitData(64 - 1)
                    ok = (clsDll.CheckNandBadBlock(Pg, i, BPAGE, BLOCKSIZE, PAGESIZE, ADDR_BB, Md, BitData) = gRes.gResOK)
                    If Not ok Then
                        mRep.Md = 0
                        ReportError("操作停止", "检测坏块失败(EC02)") : Return False
                    End If
                    For z = 0 To i - 1
                        dvNo(d) = Pg + z
                        ' A block is bad when this site's bit is clear in its flag byte. mBBT
                        ' holds one byte per block per site at d*blocks + block, and blocks
                        ' already marked are not added to the list again.
                        If ((BitData(z) And Md) = 0 And mBBT((d * BLOCKnBLOCKSUM) + dvNo(d)) = 0) Then
                            mBBT((d * BLOCKnBLOCKSUM) + dvNo(d)) = 1 '保存坏块
                            lisByte(d).Add(Hex(dvNo(d)))
                        End If
                    Next
                Next
            Next
            ' The per-site lists go to the overrun check. A False result aborts without a success
            ' report.
            If Not CheckNandBadBlockOverrunByMd(mRep.Md, True, lisByte) Then Return False
            ReportSuccess("检测完成", "检测坏块完成")
            Return True

        Catch ex As Exception

            mRep.Md = 0
            ReportError("检测失败", "检测坏块失败" & ex.ToString) : Return False

        End Try

    End Function

    ''' <summary>
    ''' Same scan as CheckDataBadBlock, but the result of the hardware check is not tested, so the
    ''' scan always runs through every batch. ADNO has no assigned value and so is 0, as in the
    ''' other routine.
    ''' </summary>
    Private Function CheckBinDataBadBlock() As Boolean

        Try

            ReportStart("检测坏块", "正在检测芯片数据坏块 ...")

            Dim BitData(64 - 1) As Byte

            Dim dvNo(mDev.Md - 1) As Long
            Dim lisByte(mDev.Md - 1) As ArrayList

            Dim x, z, i, Pg, lg, d, blk As Integer

            Dim Md As Integer

            For d = 0 To mDev.Md - 1
                lisByte(d) = New ArrayList
            Next
            Dim ADDR_BB As Integer = mAppIni.BadBlockMarkAddr
            For d = 0 To mDev.Md - 1

                Md = 2 ^ d '从机检测位
                If (mRep.Md And Md) = 0 Then Continue For

                Dim ADNO As Integer  '取消空间设定

                Dim BPAGE As Integer = mDev.BwNand(ADNO)
                Dim PAGESIZE As Integer = mDev.SizeNandPage(ADNO)
                Dim BLOCKSIZE As Integer = mDev.SizeNandBlock(ADNO)
                Dim BLOCKnBLOCKSUM As Integer = mDev.SizeNandBlockSum(ADNO)

                Dim APAGE As Integer = BLOCKSIZE \ PAGESIZE

                If mDev.SizeNandSpare(ADNO) = 0 Then '无Spare的二区
                    PAGESIZE += 64
                    BLOCKSIZE = PAGESIZE * APAGE
                End If

                i = 64 '64 Page
                lg = BLOCKnBLOCKSUM - 1
                For Pg = 0 To lg Step i

                    x = (Pg + i) * 100 / BLOCKnBLOCKSUM
                    If blk <> x Then
                        blk = x
                        mRep.Prog = x
                        Report()
                    End If
                    If Pg + i > lg Then i = lg - Pg + 1


                    ReDim BitData(64 - 1)
                    ' Whatever BitData holds after this call is read as the flag bytes below.
                    clsDll.CheckNandBadBlock(Pg, i, BPAGE, BLOCKSIZE, PAGESIZE, ADDR_BB, Md, BitData)
                    For z = 0 To i - 1
                        dvNo(d) = Pg + z
                        If ((BitData(z) And Md) = 0 And mBBT((d * BLOCKnBLOCKSUM) + dvNo(d)) = 0) Then
                            mBBT((d * BLOCKnBLOCKSUM) + dvNo(d)) = 1 '保存坏块
                            lisByte(d).Add(Hex(dvNo(d)))
                        End If
                    Next
                Next
            Next
            If Not CheckNandBadBlockOverrunByMd(mRep.Md, True, lisByte) Then Return False
            ReportSuccess("检测完成", "检测坏块完成")
            Return True

        Catch ex As Exception

            mRep.Md = 0
            ReportError("检测失败", "检测坏块失败" & ex.ToString) : Return False

        End Try

    End Function

#End Region

#Region "主程序"

    ''' <summary>
    ''' Appends one timestamped line to a daily log for site no. The file name uses no+1, so site 0
    ''' writes to Site1. The date part has no zero padding on month or day.
    ''' </summary>
    Private Sub SaveLogSite(ByVal no As Integer, ByVal logtext As String)

        Dim ds As String = Now.Year.ToString & "-" & Now.Month.ToString & "-" & Now.Day.ToString
        Dim f As String, txt As String = mOpt.LogPath
        If Right(txt, 1) <> "\" Then txt += "\"
        If Not Directory.Exists(txt) Then Directory.CreateDirectory(txt)

        ' A trailing backslash is added to the log path first, so the file name is joined
        ' correctly.
        f = txt & "Up848ProLog Site" & (no + 1).ToString & " " & ds & ".log"
        My.Computer.FileSystem.WriteAllText(f, Now.ToString & ", " & logtext & vbCrLf, True)

    End Sub

    ''' <summary>
    ''' Same as SaveLogSite, but writes to one shared daily Normal log.
    ''' </summary>
    Private Sub SaveLogNormal(ByVal logtext As String)

        Dim ds As String = Now.Year.ToString & "-" & Now.Month.ToString & "-" & Now.Day.ToString
        Dim f As String, txt As String = mOpt.LogPath
        If Right(txt, 1) <> "\" Then txt += "\"
        If Not Directory.Exists(txt) Then Directory.CreateDirectory(txt)

        f = txt & "Up848ProLog Normal " & ds & ".log"

        My.Computer.FileSystem.WriteAllText(f, Now.ToString & ", " & logtext & vbCrLf, True)

    End Sub

#Region "测试"

    '测试,函数大多采用原Test
    Friend Sub TestFlash()

        ' mBBT gets one byte per block for up to eight sites, matching the d*blocks + block
        ' indexing used by the bad-block scans.
        ReDim Me.mBBT((mDev.SizeNandBlockSum(0) * 8) - 1)
        Me.mCancel = False                    '芯片操作中止标记
        Me.clsDll.Cancel = False

        Me.mOk = False
        Me.mBusy = True
        mRep.MassMode = False '测试不用群读

        ' AdNoOnce is one-based and is clamped to at least site 0. A value of 3 selects site 2 and
        ' mask 4.
        Dim d As Integer = mAppIni.AdNoOnce - 1
        If d < 0 Then d = 0
        mRep.Md = 2 ^ d '建立检测位
        mRep.MdStart = mRep.Md '检测启始值HEX

        ' Runs the buffer-to-image conversion with checksum enabled.
        Dim ok As Boolean = ReadBufferSaveBin(True)

    End Sub

    ''' <summary>
    ''' Copies Buffer0.buf block by block into a .bin file that keeps only the main area of each
    ''' page. It also totals a byte sum that HexCheckSum formats.
    ''' </summary>
    Private Function ReadBufferSaveBin(ByVal CalcSum As Boolean) As Boolean

        ReportStart("正在读取", "正在分析缓冲区数据...")

        Const gci_Chip1 As Integer = 0 '_17读芯片1

        Dim ok As Boolean
        'Buffer变量
        Dim bf As Integer
        Dim sr As Integer
        Dim bg As Integer
        Dim ADNO As Integer = gci_Chip1 '取消空间设定，用gci_Chip1
        Dim BPAGE As Integer = mDev.BwNand(ADNO)
        Dim PAGESIZE As Integer = mDev.SizeNandPage(ADNO)
        Dim BLOCKSIZE As Integer = mDev.SizeNandBlock(ADNO)
        Dim BLOCKSUM As Integer = mDev.SizeNandBlockSum(ADNO)
        Dim SizeMain As Integer = mDev.SizeNandMain(ADNO)
        Dim SizeSpare As Integer = mDev.SizeNandSpare(ADNO)

        Dim APAGE As Integer = BLOCKSIZE \ PAGESIZE
        bf = 0 '缓冲区启始
        sr = SizeMain '原始大小(无备用区)
        ' sr is the main bytes per page and bg is the main bytes per block. For example, 2112-byte
        ' pages with 2048 main bytes and 64 pages per block give a raw block of 135168 bytes and
        ' bg = 131072.
        bg = sr * APAGE '块大小
        Dim BitData(BLOCKSIZE - 1) As Byte '读文件缓冲区
        Dim BitDataM(bg - 1) As Byte '读文件缓冲区(生成文件)
        Dim d1 As Long = 0 '读写芯片与文件偏移
        Dim d2 As Long = 0
        Dim m As Long = 0
        Dim n, sum As Long
        Dim zeroOnly, ffOnly, mixData As Boolean
        Dim a, rp, j, rp0, lastPage, sumLoop As Integer

        ' This stream is opened before the Try block, so an exception here goes to the caller.
        Dim fb1 As New FileStream(mOpt.BufferPath & "\Buffer" & ADNO.ToString & ".buf", FileMode.Open, FileAccess.Read, FileShare.Read)
        '创建或改写文件
        Dim fs1 As FileStream = Nothing

        Try
            ' The output is named after the first word of mDev.Device plus "_1.bin".
            ' FileMode.Create overwrites any earlier image.
            fs1 = New FileStream(mOpt.BufferPath & "\" & Split(mDev.Device, " ")(0) & "_1.bin", FileMode.Create, FileAccess.Write)

            rp0 = 0
            lastPage = BLOCKSUM - 1
            sumLoop = BLOCKSUM
            ' With AccessUserBlocks set, only blocks 0 through UserBlockEnd are converted. sumLoop
            ' is then that count, so progress and the reported total match the range.
            If mAppIni.AccessUserBlocks Then
                lastPage = mAppIni.UserBlockEnd
                sumLoop = lastPage - rp0 + 1
                ReportAlarm("访问用户数据块区域: Block " & rp0.ToString & " - " & lastPage.ToString & "（用户指定）", False)
            End If
            sum = 0
            Dim ts As String
            For i As Integer = rp0 To lastPage

                rp = (i - rp0) * 100 / sumLoop
                If j <> rp Then
                    j = rp
                    mRep.Prog = rp
                    Report()
                End If

                ' The offsets are widened to Long because, for example, block 20000 times 135168
                ' is larger than the Integer maximum.
                d1 = CLng(i) * BLOCKSIZE
                d2 = CLng(i) * bg

                ReDim BitData(BLOCKSIZE - 1)
                fb1.Seek(d1, SeekOrigin.Begin)
                fb1.Read(BitData, 0, BLOCKSIZE)

                ' Copies the first sr bytes of each raw page into place, dropping the spare bytes
                ' that follow them.
                For a = 0 To APAGE - 1
                    Array.Copy(BitData, a * PAGESIZE, BitDataM, a * sr, sr)
                Next

                fs1.Seek(d2, SeekOrigin.Begin)
                fs1.Write(BitDataM, 0, bg)
                fs1.Flush()
                zeroOnly = False
                ffOnly = False
                mixData = False
                ' Classifies the block as all 00h, all FFh or mixed. The scan stops at the first
                ' byte that makes it mixed.
                For a = 0 To bg - 1
                    If BitDataM(a) = 0 Then
                        zeroOnly = True
                        If ffOnly Then mixData = True
                    ElseIf BitDataM(a) = 255 Then
                        ffOnly = True
                        If zeroOnly Then mixData = True
                    Else
                        mixData = True
                    End If
                    If mixData Then
                        zeroOnly = False
                        ffOnly = False
                        Exit For
                    End If
                Next
                n = 0
                ' Uniform blocks skip the byte loop. All-00h adds 0 and all-FFh adds bg*255, which
                ' is the same as summing them byte by byte.
                If CalcSum Then
                    If mixData Then
                        For a = 0 To bg - 1
                            n += BitDataM(a)
                        Next
                    ElseIf zeroOnly Then
                        n = 0
                    Else
                        n = bg * 255
                    End If
                    sum += n
                End If
            Next

            fb1.Close()
            fs1.Close()
            ' The sum is formatted by HexCheckSum before both files are closed and success is
            ' reported.
            ts = "校验码 " & HexCheckSum(ADNO, sum, False)
            ReportSuccess("读取完成", "已分析数据共:" & sumLoop.ToString & "块，" & ts & ", 保存到: " & Split(mDev.Device, " ")(0) & "_1.bin")
            ok = True

        Catch ex As Exception

            ' Both streams are closed here on failure, and the site mask is cleared so that no
            ' site is treated as done.
            If fb1 IsNot Nothing Then
                fb1.Flush()
                fb1.Close()
            End If
            If fs1 IsNot Nothing Then
                fs1.Flush()
                fs1.Close()
            End If
            mRep.Md = 0
            ReportError("读取失败", "读取器件失败(ERAAA)" & vbCrLf & ex.ToString)
            ok = False

        End Try

        Return ok

    End Function

#End Region

#End Region


    ''' <summary>
    ''' 设置 0F 40 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function WriteOtpKeyAndLockOtp() As Boolean
        ' For each active site, writes SHA-256(16 UID bytes + 8 key bytes) at the start of the OTP
        ' page, can lock the page, and then verifies it. A failing site is dropped from the mask,
        ' and the function fails only when no site is left.
        ReportStart(Lang("正在编程", "Setting"), "Write " & IIf(mAppIni.SetOtpLock, "& Protect ", "") & "OTP Region" & CalcAdNo(mRep.Md, False) & " ....")

        Dim ok As Boolean, q As Integer, i As Integer, b As Integer
        Dim lg As Integer = 10000
        Dim sp As gRes = clsDll.SetTimeout(mOpt.PulseNor, mOpt.TimeOutNor, lg)
        clsDll.op(gOperationCode.SetMd, mRep.Md)

        ' adno is the byte length written to the OTP page, adpg is the length read back, and nbpg
        ' is how many leading bytes are checked.
        Dim adno As Integer = 2112
        Dim adpg As Integer = 8704

        Dim nbpg As Integer = 512

        Dim rp(2) As Byte
        Dim pgData(512 - 1) As Byte '页数据
        Dim v(512 - 1) As Byte '校验临时数据

        Dim b24(24 - 1) As Byte
        Dim b16(16 - 1) As Byte
        Dim b8(8 - 1) As Byte
        Dim b32(32 - 1) As Byte
        Dim sha256 As String = ""

        Try
            Dim r0 As Byte
            For i = 0 To mDev.Md - 1

                b = 2 ^ i
                If (mRep.Md And b) = 0 Then Continue For

                '0Fh写地址40h-7fh 写 AEh sum(AAAA64+8bit_key)= sha256值 写入aaaa页a0h-ffh
                r0 = mSpiReg(16 * i + 1)

                ' r0 is the B0h register byte that SpiNandReadSreg cached for this site. It is
                ' passed to every OTP call below.
                pgData = New Byte(adpg - 1) {}
                ok = clsSpi.ReadOtpCache(i, r0, pgData, adpg)

                ' When the program runs from one particular directory, the page and registers are
                ' shown and dumped to BUF files, and the blank check is skipped.
                If InStr(UCase(My.Application.Info.DirectoryPath), "E:\UP848PRO\VB\") > 0 Then
                    ReportAlarmSdk(i, "Read otpPage(" & Hex(adpg) & "h)=" & HexALL(pgData, 0, 16, "") & "... REG=" & HexALL(mSpiReg, i * 16, 3, ""))
                    My.Computer.FileSystem.WriteAllBytes(gcBasePath & "\BUF\OTPR0_" & i.ToString & ".BIN", pgData, False)
                End If

                If InStr(UCase(My.Application.Info.DirectoryPath), "E:\UP848PRO\VB\") > 0 Then
                    GoTo addata
                End If

                '检查OTP空间
                For q = 0 To nbpg - 1
                    ' The OTP page must be blank (FFh) in its first 512 bytes before it is
                    ' written. Otherwise the site is failed with EWTP001.
                    If pgData(q) <> 255 Then Exit For
                Next

                If q < nbpg Then
                    ' 255 - b clears only this site's bit, for example 255 - 4 = 251 for site 2.
                    ' This works for sites 0 to 7.
                    mRep.Md = mRep.Md And (255 - b)
                    ReportError(i, "Program Failed", "Write OTP Region Failed" & "(EWTP001), OTP Region: " & HexALL(pgData, 0, 32, "") & "..." & HexALL(pgData, 480, 32, ""))
                    If mRep.Md = 0 Then ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device Failed") & "(EWTP002)") : Return False
                    Continue For
                End If
addata:

                ' Builds the 24-byte input: this site's UID bytes from mSpiUid at i*16, followed
                ' by the first 8 bytes of SetOtpKey.
                b16 = New Byte(16 - 1) {}
                Array.Copy(mSpiUid, i * 16, b16, 0, 16)  '位置
                b8 = New Byte(8 - 1) {}
                Array.Copy(mAppIni.SetOtpKey, b8, 8)  'KEY位置
                '长度
                b24 = New Byte(24 - 1) {}
                Array.Copy(b16, 0, b24, 0, 16)
                Array.Copy(b8, 0, b24, 16, 8)

                ' CalcSHA256 fills b32 and returns text. An empty string is treated as failure.
                sha256 = CalcSHA256(b24, b32)
                If sha256 = "" Then
                    mRep.Md = mRep.Md And (255 - b)
                    ReportError(i, "Program Failed", "Write OTP Region Failed" & "(EWTP003), DATA: " & HexALL(b24, 0, 0, ""))
                    If mRep.Md = 0 Then ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device Failed") & "(EWTP004)") : Return False
                    Continue For
                End If

                '写sha256校验数据（调用读写函数）
                ReportAlarm(i, "Write Encrypted Data: " & UCase(HexALL(b32, 0, 0, "")), False)


                pgData = New Byte(adno - 1) {} '页数据
                ' The page starts as 2112 bytes of FFh with the 32 hash bytes at its start, so all
                ' other bytes stay erased.
                pgData = Enumerable.Repeat(Of Byte)(255, adno).ToArray() '赋值255

                Array.Copy(b32, 0, pgData, 0, b32.Length)

                If InStr(UCase(My.Application.Info.DirectoryPath), "E:\UP848PRO\VB\") > 0 Then
                    ReportAlarmSdk(i, "Write otpPage(" & Hex(adpg) & "h)=" & HexALL(pgData, 0, 16, "") & "... REG=" & HexALL(mSpiReg, i * 16, 3, ""))
                    My.Computer.FileSystem.WriteAllBytes(gcBasePath & "\BUF\OTPW1_" & i.ToString & ".BIN", pgData, False)
                End If

                ' The page is written from offset 0 for adno bytes. A failure drops only this
                ' site.
                ok = clsSpi.WriteOptCache(i, pgData, 0, adno, r0)
                If Not ok Then
                    mRep.Md = mRep.Md And (255 - b)
                    ReportError(i, "Program Failed", "Write OTP Region Failed" & "(EWTP005), DATA: " & HexALL(b24, 0, 0, ""))
                    If mRep.Md = 0 Then ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device Failed") & "(EWTP006)") : Return False
                    Continue For
                End If

                ' Locking is optional and is attempted only after a successful write.
                If mAppIni.SetOtpLock Then
                    ok = clsSpi.LockOptPage(i, r0)
                    If Not ok Then
                        mRep.Md = mRep.Md And (255 - b)
                        ReportError(i, "Program Failed", "Write OTP Region Failed" & "(EWTP007), DATA: " & HexALL(b24, 0, 0, ""))
                        If mRep.Md = 0 Then ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device Failed") & "(EWTP008)") : Return False
                        Continue For
                    End If
                End If

                ' Waits 200 ms before the lock bit and the page are read back.
                Threading.Thread.Sleep(200)
                If mAppIni.SetOtpLock Then   '验证锁定OTP

                    rp = New Byte(7) {}
                    ok = clsSpi.ReadRegister(i, rp, 2)
                    ' The lock is accepted only when bit 7 (80h) of the second register byte read
                    ' back is set.
                    If (rp(1) And 128) = 0 Then
                        mRep.Md = mRep.Md And (255 - b)
                        ReportError(i, "Program Failed", "Write OTP Region Failed" & "(EWTP009), REG: " & HexALL(rp, 0, 0, ""))
                        If mRep.Md = 0 Then ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device Failed") & "(EWTP010)") : Return False
                        Continue For
                    End If

                End If

                ' Reads the page back. The first 512 bytes must match what was written.
                v = New Byte(adpg - 1) {}
                ok = clsSpi.ReadOtpCache(i, r0, v, adpg)
                If InStr(UCase(My.Application.Info.DirectoryPath), "E:\UP848PRO\VB\") > 0 Then
                    ReportAlarmSdk(i, "Verify otpPage(" & Hex(adpg) & "h) = 0x" & HexALL(v, 0, 16, "") & "... REG=" & HexALL(mSpiReg, i * 16, 3, ""))
                    My.Computer.FileSystem.WriteAllBytes(gcBasePath & "\BUF\OTPV2_" & i.ToString & ".BIN", v, False)
                End If

                For q = 0 To nbpg - 1
                    If v(q) <> pgData(q) Then
                        mRep.Md = mRep.Md And (255 - b)
                        ReportError(i, "Program Failed", "Write OTP Region Failed" & "(EWTP011), OTP Region: " & HexALL(pgData, 0, 32, ""))
                        If mRep.Md = 0 Then ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device Failed") & "(EWTP012)") : Return False
                        ' This exits only the compare loop. The outer loop then goes on to the
                        ' next site with this site already removed from the mask.
                        Exit For
                    End If
                Next

            Next

            ' CalcAdNo lists only the sites still set in mRep.Md, so sites dropped above are left
            ' out of the success message.
            ReportSuccess("Set Success", "Write Success at OTP Region" & CalcAdNo(mRep.Md, False) & "")
            Return True

        Catch ex As Exception

            ' Any exception fails every site at once by clearing the whole mask.
            mRep.Md = 0
            ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device Failed") & "(EWTP0FF)!" & vbCrLf & ex.ToString) : Return False

        End Try

    End Function
End Class
