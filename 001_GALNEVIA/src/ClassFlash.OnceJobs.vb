' Runs the one-shot operations on NAND and SPI NAND devices across several adapter sockets: blank
' check, erase, program, verify, ID check, and a bad-block marking test. mRep.Md is a socket
' bitmask in which bit i stands for adapter i+1, and failing steps clear bits from it. Each
' operation calls OnceStart and StartProgram, then optional ID and bad-block checks chosen by
' mAppIni flags, then the main work. Every path ends in StopProgram(ok). Steps are chained through
' ok, so a failed step skips the steps that test ok after it.
Option Strict Off
Option Explicit On

Imports UP2013BLL.ModuleBLL
Imports UP2013DLL.ClassDll
Imports UP2013Module.ModuleDLL
Imports GalneVia.ClassDeviceApp
Imports ModuleApp.ModuleApp
Imports UP2013Module.ClassGlobe
Imports Utility.ModuleUtility
Imports Flash848Pro.ClassFlash848Pro
Imports UP2013Module

Partial Friend Class ClassFlash

    '----------------------------------------------------------------------
    '功能：空片操作流程
    '----------------------------------------------------------------------
    'NAND/OTP/KEY
    Friend Sub BlankFlash()
        ' j only receives an output from PowerOnOneByOne and is not read afterwards; the five-byte
        ' buffer passed there is a fresh, zero-filled scratch array.
        Dim ok As Boolean, j As Integer
        ok = OnceStart()
        If ok Then ok = StartProgram(0, False)
        ' CheckDevice clears the socket bits that fail, so PowerOnOneByOne runs only when at least
        ' one socket is still in the mask.
        If ok And mAppIni.CheckIdOnce Then
            ok = CheckDevice(True)
            If ok And mRep.Md > 0 Then Call clsDll.PowerOnOneByOne(mRep.Md, False, j, New Byte(4) {})
        End If

        If ok And mAppIni.AccessMemory Then
            ' The optional bad-block scan runs with ECC off (SpiNandUnlock False). ECC is restored
            ' to mAppIni.IntEccEnable only after the scan succeeds. CheckBadBlockOnceByOne selects
            ' CheckNandBadBlock over the mask-wide CheckNandBadBlockMd.
            If ok And mAppIni.CheckBadBlockOnce Then
                ok = SpiNandUnlock(mRep.Md, False)
                If mAppIni.CheckBadBlockOnceByOne Then
                    ok = CheckNandBadBlock()
                Else
                    ok = CheckNandBadBlockMd()
                End If
                If ok Then ok = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
            End If

            If ok Then
                ok = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
                ok = BlankNand()
            End If
        End If

        ' OTP and key areas are blank-checked after the NAND array and only while ok still holds.
        If ok And mAppIni.AccessOtp Then ok = BlankOtpKeyAndCheckLock()

        Call StopProgram(ok)
    End Sub

    Friend Sub EraseFlash()
        ' mBBT is reallocated at 8 entries per block before each run, so no state is left over
        ' from a previous run. For example, 1024 blocks give indices 0 to 8191.
        ReDim mBBT(mDev.SizeNandBlockSum(0) * 8 - 1)

        Dim ok As Boolean, j As Integer, Res As gRes
        ok = OnceStart()
        If ok Then ok = StartProgram(0, False)
        If ok And mAppIni.CheckIdOnce Then
            ok = CheckDevice(True)
            If ok And mRep.Md > 0 Then Call clsDll.PowerOnOneByOne(mRep.Md, False, j, New Byte(4) {})
        End If
        ' In erase, the pre-scan ignores mAppIni.AccessMemory and goes only by CheckBadBlockOnce.
        If ok And mAppIni.CheckBadBlockOnce Then
            ok = SpiNandUnlock(mRep.Md, False)
            If mAppIni.CheckBadBlockOnceByOne Then
                ok = CheckNandBadBlock()
            Else
                ok = CheckNandBadBlockMd()
            End If
        End If


        If ok Then
            ok = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
            ' The two flags tell EraseNand whether a bad-block scan has already been done before
            ' the erase and whether one is still to come after it. With CheckBadBlockOnce True and
            ' EraseCheckBadBlockOnce False, it receives False and True.
            ok = EraseNand(Not mAppIni.CheckBadBlockOnce, Not mAppIni.EraseCheckBadBlockOnce)
            ' After erasing a SPI NAND device, the remaining sockets are powered up again one by
            ' one before the next stage.
            If ok And mRep.Md > 0 And UCase(mDev.types) = "SPINAND" Then Call clsDll.PowerOnOneByOne(mRep.Md, False, j, New Byte(4) {})
        End If

        ' The optional post-erase bad-block scan follows the same pattern as the pre-scan: ECC off
        ' while scanning, then ECC restored if the scan succeeds.
        If ok And mAppIni.EraseCheckBadBlockOnce Then
            If ok And mRep.Md > 0 And UCase(mDev.types) = "SPINAND" Then Call clsDll.PowerOnOneByOne(mRep.Md, False, j, New Byte(4) {})
            ok = SpiNandUnlock(mRep.Md, False)
            If mAppIni.EraseCheckBadBlockOnceByOne Then
                ok = CheckNandBadBlock()
            Else
                ok = CheckNandBadBlockMd()
            End If
            If ok Then ok = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
        End If

        ' The blank check after erase is optional and runs with the configured ECC setting.
        If ok And mAppIni.EraseBlankOnce Then
            ok = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
            ok = BlankNand()
        End If

        Call StopProgram(ok)
    End Sub
    Friend Sub ProgramFlash()
        ReDim mBBT(mDev.SizeNandBlockSum(0) * 8 - 1)

        Dim ok As Boolean
        ok = OnceStart()
        If ok Then ok = StartProgram(0, False)
        ' The partition table is loaded and mPar is calculated for the selected area before the
        ' device is touched. A failure there skips every later step through to StopProgram.
        If ok Then ok = LoadPartTable()
        If ok Then ok = CalcPar(mPar, mOpt.SelectArea)
        Dim j As Integer
        If ok And mAppIni.CheckIdOnce Then
            ok = CheckDevice(True)
            If ok And mRep.Md > 0 Then Call clsDll.PowerOnOneByOne(mRep.Md, False, j, New Byte(4) {})
        End If

        If ok And mAppIni.CheckBadBlockOnce Then
            ok = SpiNandUnlock(mRep.Md, False)
            If mAppIni.CheckBadBlockOnceByOne Then
                ok = CheckNandBadBlock()
            Else
                ok = CheckNandBadBlockMd()
            End If
        End If

        If ok Then
            ok = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
            ' The writer is chosen by substrings of gcAppName. "NAND_Skip_MstMx30" is tested first
            ' and uses mAppIni.ProgramVerify. "NAND_ECC_SNA" or "NAND_SMT" selects
            ' WriteNAND_ECC_SNA, and anything else uses WriteNand. The last two pass
            ' ProgramVerifyOnce.
            If InStr(gcAppName, "NAND_Skip_MstMx30") > 0 Then
                ok = WriteNand_MstMx30_ReWrite(mAppIni.ProgramVerify, mAppIni.AccessUserBlocks)
            ElseIf InStr(gcAppName, "NAND_ECC_SNA") > 0 Or InStr(gcAppName, "NAND_SMT") > 0 Then
                ok = WriteNAND_ECC_SNA(mAppIni.ProgramVerifyOnce, mAppIni.AccessUserBlocks)
            Else
                ok = WriteNand(mAppIni.ProgramVerifyOnce, mAppIni.AccessUserBlocks)
            End If
        End If
        ' The separate verify pass uses the same gcAppName test as the writer to pick the matching
        ' verify routine.
        If ok And mAppIni.VerifyOnce Then
            ok = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
            If InStr(gcAppName, "NAND_ECC_SNA") > 0 Or InStr(gcAppName, "NAND_SMT") > 0 Then
                ok = VerifyNAND_ECC_SNA(mAppIni.AccessUserBlocks, True)
            Else
                ok = VerifyNand(mAppIni.AccessUserBlocks, True)
            End If
        End If

        If ok Then
            ' Runs only when internal ECC is enabled and the device has a spare area. ECC is
            ' switched off before CheckNandBadBlockLast unless gcAppName contains "NAND_ECC_S64".
            If mAppIni.IntEccEnable And mDev.SizeNandSpare(0) > 0 Then
                '对最后一块的spare的数据做检查
                If InStr(gcAppName, "NAND_ECC_S64") = 0 Then
                    ok = SpiNandUnlock(mRep.Md, False)
                End If
                ok = CheckNandBadBlockLast()
            End If
        End If

        Call StopProgram(ok)
    End Sub
    Friend Sub VerifyFlash()
        ReDim mBBT(mDev.SizeNandBlockSum(0) * 8 - 1)

        Dim ok As Boolean
        ok = OnceStart()
        If ok Then ok = StartProgram(0, False)
        Dim j As Integer
        If ok And mAppIni.CheckIdOnce Then
            ok = CheckDevice(True)
            If ok And mRep.Md > 0 Then Call clsDll.PowerOnOneByOne(mRep.Md, False, j, New Byte(4) {})
        End If

        ' Partition loading, the bad-block scan and the array verify are all inside AccessMemory.
        ' The scan here uses the CheckBadBlockByOne flag rather than the Once variants, and it is
        ' not conditional on CheckBadBlockOnce.
        If ok And mAppIni.AccessMemory Then
            ok = LoadPartTable()
            If ok Then ok = CalcPar(mPar, mOpt.SelectArea)
            If ok Then
                ok = SpiNandUnlock(mRep.Md, False)
                If mAppIni.CheckBadBlockByOne Then
                    ok = CheckNandBadBlock()
                Else
                    ok = CheckNandBadBlockMd()
                End If
                If ok Then ok = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
            End If

            If ok Then
                ' The ECC_SNA/SMT verify runs with ECC turned off and restores the configured ECC
                ' afterwards. The plain VerifyNand runs with the configured ECC.
                If InStr(gcAppName, "NAND_ECC_SNA") > 0 Or InStr(gcAppName, "NAND_SMT") > 0 Then
                    ok = SpiNandUnlock(mRep.Md, False)
                    ok = VerifyNAND_ECC_SNA(mAppIni.AccessUserBlocks, True)
                    ok = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
                Else
                    ok = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
                    ok = VerifyNand(mAppIni.AccessUserBlocks, True)
                End If
            End If
        End If


        'OTP和KEY校验及锁定检查
        If ok And mAppIni.AccessOtp Then ok = VerifyOtpKeyAndCheckLock()
        Call StopProgram(ok)
    End Sub
    Friend Sub CheckId()
        ReDim mBBT(mDev.SizeNandBlockSum(0) * 8 - 1)

        Dim ok As Boolean
        ok = OnceStart()
        If ok Then ok = StartProgram(0, False)
        ' In this path the ID check runs regardless of CheckIdOnce.
        If ok Then ok = CheckDevice(True)
        If ok And mAppIni.CheckBadBlockOnce Then
            ok = SpiNandUnlock(mRep.Md, False)
            ok = CheckNandBadBlock()
            If ok Then ok = SpiNandUnlock(mRep.Md, mAppIni.IntEccEnable)
        End If
        Call StopProgram(ok)
        ' Only after StopProgram, and only on success, does it set mRep.Oper to "GetOptFromApp"
        ' and call Report.
        If ok Then
            mRep.Oper = "GetOptFromApp"
            Call Report()
        End If
    End Sub

    '----------------------------------------------------------------------
    '功能：检测坏块
    '----------------------------------------------------------------------
    Private Function TestMarkBadBlock() As Boolean
        '告诉界面标志坏块中！
        ReportStart("检测坏块", "正在标志指定新坏块" & CalcAdNo(mRep.Md, False) & " ...")
        ' Timeout in integer milliseconds: * binds before \, so the product is divided by 20000
        ' with the remainder dropped, and 3000 is added. For example, PulseNand 10 with a
        ' 131072-byte block gives 1310720 \ 20000 = 65, so Tim = 3065.
        Dim Tim As Integer = mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000
        Dim Res As gRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, Tim)
        Res = clsDll.SetMd(mRep.Md)
        If UCase(mDev.types) = "NAND" Then Res = clsDll.SelectCeNand(0)
        '保证只检查第1个器件
        Dim di As Integer = 0
        ' Only geometry index 0 is used, so every socket is treated as having the first device's
        ' layout.
        Dim Bw As Integer = mDev.BwNand(di)
        Dim nBlockByte As Integer = mDev.SizeNandBlock(di)
        Dim nPageByte As Integer = mDev.SizeNandPage(di)
        Dim nMainByte As Integer = mDev.SizeNandMain(di)
        Dim nBlockPage As Integer = nBlockByte \ nPageByte
        ' When the database lists no spare area, 64 bytes are added to each page and the block
        ' size is recomputed. For example, 2048-byte pages and 131072-byte blocks (64 pages)
        ' become 2112 and 135168.
        If mDev.SizeNandSpare(di) = 0 Then
            nPageByte += 64
            nBlockByte = nPageByte * nBlockPage
        End If

        ' New VB byte arrays are zero-filled, so apart from the copied marker the written block is
        ' all zeros. Dat1 receives the read-back.
        Dim Dat(nBlockByte - 1) As Byte
        Dim Dat1(nBlockByte - 1) As Byte

        '第2页起始写入0,0和"UPNEWB"字符,标志坏块
        Dim sBad() As Byte = {0, 0, Asc("U"), Asc("P"), Asc("N"), Asc("E"), Asc("W"), Asc("B")}
        ' The 8-byte marker is placed at offset 2 * nPageByte, the start of page index 2 in the
        ' block buffer.
        Array.Copy(sBad, 0, Dat, nPageByte * 2, sBad.Length)

        Dim i As Integer, j As Integer, Md As Integer
        Dim Ad(mDev.Md - 1) As Long
        Dim BkBT(mDev.Md - 1) As Long
        Dim BB(mDev.Md - 1) As ArrayList
        Dim s As String
        Dim sList() As Integer
        For i = 0 To mDev.Md - 1
            Ad(i) = 1023
            BB(i) = New ArrayList
        Next

        s = ""
        sList = {&H81, &H9A, &H190, &H1A7, &H200, &H201, &H3FF}
        For j = 0 To sList.Length - 1
            For i = 0 To mDev.Md - 1
                Ad(i) = sList(j)
                ' BkBT holds a byte address per socket: block number times nBlockByte. With
                ' 135168-byte blocks, block &H200 (512) maps to 69206016.
                BkBT(i) = CLng(sList(j)) * nBlockByte
            Next
            ' Each pass targets one socket. i is fixed after the address loop and Md = 2^i, so
            ' this pass uses i=0 (mask 1, adapter 1). The later passes use i=3 (mask 8) and i=4
            ' (mask 16). SetMd and SelectCeNand are repeated for every block.
            i = 0
            Md = 2 ^ i
            Call clsDll.SetMd(Md)
            Call clsDll.SelectCeNand(0)
            Res = clsDll.WriteNand(Dat, BkBT, nBlockByte, nPageByte, Md, mRep.Rmd)
            ' Only a cancel stops the function early and returns False. Write, read and check
            ' failures are reported as alarms, and the loop continues.
            If isCancel(Res, "ECM009") Then Return False
            If Res <> gRes.Ok Or mRep.Rmd <> Md Then
                ReportAlarm("   适配器#" & CStr(i + 1) & " 标志新坏块失败EW在块 " & CStr(sList(j)) & "(" & Hex(sList(j)) & "), res=" & Res.ToString() & ", mRep.Rmd=" & Hex(mRep.Rmd), False)
            End If
            Res = clsDll.ReadNand(Dat1, BkBT(i), nBlockByte, nPageByte, Md, mRep.Rmd)
            If isCancel(Res, "ECM010") Then Return False
            If Res <> gRes.Ok Or mRep.Rmd <> Md Then
                ReportAlarm("   适配器#" & CStr(i + 1) & " 标志新坏块失败ER在块 " & CStr(sList(j)) & "(" & Hex(sList(j)) & "), res=" & Res.ToString() & ", mRep.Rmd=" & Hex(mRep.Rmd), False)
            End If
            ' The check passes when the first spare byte of page 0 (offset nMainByte) and of page
            ' 1 (offset nMainByte + nPageByte) read back as 0, which is what the zero-filled
            ' buffer wrote there.
            If Not (Dat1(nMainByte) = 0 And Dat1(nMainByte + nPageByte) = 0) Then
                ReportAlarm("   适配器#" & CStr(i + 1) & " 标志新坏块失败EV在块 " & CStr(sList(j)) & "(" & Hex(sList(j)) & "), res=" & Res.ToString() & ", mRep.Rmd=" & Hex(mRep.Rmd), False)
            End If
            ' s collects the hex block numbers with a trailing comma. Left(s, s.Length - 1) in the
            ' summary strips that last comma.
            s = s & Hex(sList(j)) & ","
        Next
        ReportAlarm("适配器#" & CStr(i + 1) & " 成功标志新坏块共" & sList.Length.ToString() & "块: 0x" & Left(s, s.Length - 1), False)

        '使用md=8标志块
        s = ""
        sList = {&H10A, &H200, &H201, &H3FF}
        For j = 0 To sList.Length - 1
            For i = 0 To mDev.Md - 1
                Ad(i) = sList(j)
                BkBT(i) = CLng(sList(j)) * nBlockByte
            Next
            i = 3
            Md = 2 ^ i
            Call clsDll.SetMd(Md)
            Call clsDll.SelectCeNand(0)
            Res = clsDll.WriteNand(Dat, BkBT, nBlockByte, nPageByte, Md, mRep.Rmd)
            If isCancel(Res, "ECM011") Then Return False
            If Res <> gRes.Ok Or mRep.Rmd <> Md Then
                ReportAlarm("   适配器#" & CStr(i + 1) & " 标志新坏块失败在块 " & CStr(sList(j)) & "(" & Hex(sList(j)) & "), res=" & Res.ToString() & ", mRep.Rmd=" & Hex(mRep.Rmd), False)
            End If
            Res = clsDll.ReadNand(Dat1, BkBT(i), nBlockByte, nPageByte, Md, mRep.Rmd)
            If isCancel(Res, "ECM012") Then Return False
            If Res <> gRes.Ok Or mRep.Rmd <> Md Then
                ReportAlarm("   适配器#" & CStr(i + 1) & " 标志新坏块失败ER在块 " & CStr(sList(j)) & "(" & Hex(sList(j)) & "), res=" & Res.ToString() & ", mRep.Rmd=" & Hex(mRep.Rmd), False)
            End If
            If Not (Dat1(nMainByte) = 0 And Dat1(nMainByte + nPageByte) = 0) Then
                ReportAlarm("   适配器#" & CStr(i + 1) & " 标志新坏块失败EV在块 " & CStr(sList(j)) & "(" & Hex(sList(j)) & "), res=" & Res.ToString() & ", mRep.Rmd=" & Hex(mRep.Rmd), False)
            End If
            s = s & Hex(sList(j)) & ","
        Next
        ReportAlarm("   适配器#" & CStr(i + 1) & " 成功标志新坏块共" & sList.Length.ToString() & "块: 0x" & Left(s, s.Length - 1), False)


        s = ""
        sList = {&H3, &H10, &H2B, &H80, &H90, &H91, &H92, &H100, &H11C, &H12E, &H166, &H176, &H181, &H191, &H19D, &H208, &H2C9, &H2F9, &H388, &H390, &H3FF}
        For j = 0 To sList.Length - 1
            For i = 0 To mDev.Md - 1
                Ad(i) = sList(j)
                BkBT(i) = CLng(sList(j)) * nBlockByte
            Next
            i = 4
            Md = 2 ^ i
            Call clsDll.SetMd(Md)
            Call clsDll.SelectCeNand(0)
            Res = clsDll.WriteNand(Dat, BkBT, nBlockByte, nPageByte, Md, mRep.Rmd)
            If isCancel(Res, "ECM013") Then Return False
            If Res <> gRes.Ok Or mRep.Rmd <> Md Then
                ReportAlarm("   适配器#" & CStr(i + 1) & " 标志新坏块失败在块 " & CStr(sList(j)) & "(" & Hex(sList(j)) & "), res=" & Res.ToString() & ", mRep.Rmd=" & Hex(mRep.Rmd), False)
            End If
            Res = clsDll.ReadNand(Dat1, BkBT(i), nBlockByte, nPageByte, Md, mRep.Rmd)
            If isCancel(Res, "ECM014") Then Return False
            If Res <> gRes.Ok Or mRep.Rmd <> Md Then
                ReportAlarm("   适配器#" & CStr(i + 1) & " 标志新坏块失败ER在块 " & CStr(sList(j)) & "(" & Hex(sList(j)) & "), res=" & Res.ToString() & ", mRep.Rmd=" & Hex(mRep.Rmd), False)
            End If
            If Not (Dat1(nMainByte) = 0 And Dat1(nMainByte + nPageByte) = 0) Then
                ReportAlarm("   适配器#" & CStr(i + 1) & " 标志新坏块失败EV在块 " & CStr(sList(j)) & "(" & Hex(sList(j)) & "), res=" & Res.ToString() & ", mRep.Rmd=" & Hex(mRep.Rmd), False)
            End If
            s = s & Hex(sList(j)) & ","
        Next
        ReportAlarm("   适配器#" & CStr(i + 1) & " 成功标志新坏块共" & sList.Length.ToString() & "块: 0x" & Left(s, s.Length - 1), False)

        ' Reaching this point means no cancel occurred, so the result is True even if individual
        ' blocks raised alarms.
        ReportSuccess("检测完成", "标志新坏块完成")
        Return True
    End Function

    Private Function CheckDevice(ByVal StopById As Boolean) As Boolean
        ' Dispatch is by device type string, compared without regard to case. Anything that is not
        ' "SPINAND" goes to the parallel NAND routine.
        If UCase(mDev.types) = "SPINAND" Then
            Return CheckDevice_SpiNAND(StopById)
        Else
            Return CheckDevice_NAND(StopById)
        End If

    End Function
    Private Function CheckDevice_NAND(ByVal StopById As Boolean) As Boolean
        '告诉界面检查器件中！
        ReportStart("检查器件", "正在检查器件" & CalcAdNo(mRep.Md, False) & " ...")

        ' The ID read uses a fixed 1000 ms timeout and ignores block size.
        Dim Res As gRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, 1000) '固定1000毫秒超时
        Res = clsDll.SetMd(mRep.Md)
        If UCase(mDev.types) = "NAND" Then Res = clsDll.SelectCeNand(0)

        Call clsDll.op(20, 1)

        Dim ok As Boolean, Msg As String
        Dim Dat(2) As Byte, Dat1(15) As Byte
        Dim mid As String, did As String
        Dim s As String = ""
        Dim ss As String = ""
        Dim iMd As Integer, Md As Integer
        For iMd = 0 To mDev.Md - 1
            Md = 2 ^ iMd
            ' Sockets whose bit is already clear in mRep.Md are skipped, so earlier failures are
            ' not checked again.
            If (mRep.Md And Md) = 0 Then Continue For

            Msg = ""
            mid = ""
            did = ""
            ok = NandReadId(iMd, mid, did)
            ' VB's And binds tighter than Or, so this tests for both database IDs being "X" or
            ' both being "FF". In that case any ID is accepted except a reading of "00"/"0000" or
            ' "FF"/"FFFF", which indicates no device or a blank read.
            If mDev.IdManuNand = "X" And mDev.IdDevNand = "X" Or mDev.IdManuNand = "FF" And mDev.IdDevNand = "FF" Then
                If (mid = "00" And Left(did, 4) = "0000") Or (mid = "FF" And Left(did, 4) = "FFFF") Then
                    ' Subtracting the bit from 255 clears only that socket. For example, Md=4
                    ' gives mask 251. Only the low 8 bits are kept.
                    mRep.Md = mRep.Md And (255 - Md)
                    ReportError(iMd, "ID错误", "检查器件错误[ERD002]！无效器件ID值 (MID=" & mid & "h, DID=" & did & "h)，请重放有效器件...")
                    ok = False
                Else
                    ReportAlarm(iMd, Lang("读取到器件", "Readed Device") & " MID=" & mid & ", DID=" & did & "h", False)
                End If
            Else
                If (mid = "00" And Left(did, 4) = "0000") Or (mid = "FF" And Left(did, 4) = "FFFF") Then
                    mRep.Md = mRep.Md And (255 - Md)
                    ReportError(iMd, "ID错误", "检查器件错误[ERD003]！器件ID不匹配 (MID=" & mid & "h, DID=" & did & "h)，请重放有效器件...")
                    ok = False
                Else
                    ' The comparison uses only as many leading characters as the database ID has.
                    ' For example, database DID "DA" with a read DID of "DA9015" compares "DA" to
                    ' "DA" and matches.
                    s = Left(mid, mDev.IdManuNand.Length)
                    ss = Left(did, mDev.IdDevNand.Length)
                    If s <> mDev.IdManuNand OrElse ss <> mDev.IdDevNand Then '字符串的比较
                        ' With StopById False, a mismatch keeps the socket and is only shown as a
                        ' running message.
                        If StopById Then
                            mRep.Md = mRep.Md And (255 - Md)
                            ReportError(iMd, "ID错误", "检查器件错误[ERD004]！器件ID不匹配数据库 (MID=" & mid & "h, DID=" & did & "h)")
                            ok = False
                        Else
                            Msg = "读取到器件ID不匹配数据库 (MID=" & mid & "h, DID=" & did & "h)，忽略ID不符继续操作"
                        End If
                    Else
                        Msg = Lang("读取器件正确标识", "Readed correct device") & " MID=" & mid & "h, DID=" & did & "h"
                    End If
                End If
            End If

            If Not ok Then
                ' After a failed socket, the remaining sockets in the mask are passed to
                ' PowerOn0Ms. This happens inside the loop, once per failure.
                If mRep.Md > 0 Then
                    Dim res1 As gRes = clsDll.PowerOn0Ms(mRep.Md, False, 0, New Byte(4) {})
                End If
            Else
                Call ReportRunning(iMd, Msg)
                'UID与上次记录的UID相同，说明是同一片器件，终止操作
                If mAppIni.StopByCid And mRep.MassMode Then
                    ' The duplicate-UID check is skipped for sockets in the retry mask, and for
                    ' sockets outside RunByStart when a start mask is set.
                    If (mRep.RunByRetry And Md) > 0 Or (mRep.RunByStart > 0 And (mRep.RunByStart And Md) = 0) Then
                    Else

                        ' Both the current and the stored UID must be non-empty and equal. The
                        ' socket is then dropped and its bit is recorded in mMdErrorByCid, while
                        ' ok stays True.
                        If mCid(iMd) <> "" And mCidOld(iMd) <> "" AndAlso mCid(iMd) = mCidOld(iMd) Then    ' 每个插槽bin保存相同的UID要多加判断。
                            mRep.Md = mRep.Md And (255 - Md)
                            ReportError(iMd, "ID错误", "检查器件错误[ERD011], 终止操作, 器件UID重复(" & mCidOld(iMd) & ")！请查看是否重复烧录或者叠料...")
                            mMdErrorByCid = mMdErrorByCid Or Md
                        End If
                    End If
                End If
            End If
        Next

        ' The summary message appears only in mass mode or when the main program requested
        ' CheckId.
        If mOpt.MassMode Or mRep.OperByUpMain = "CheckId" Then
            If mRep.Md = 0 Then
                ReportError("检查失败", "检查器件失败[ERD0FF]")
            Else
                ReportSuccess("检查完成", "检查器件完成")
            End If
        End If

        ' Succeeds when at least one socket remains in mRep.Md after all checks.
        If mRep.Md = 0 Then Return False Else Return True
    End Function

End Class
