Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports UP2013Module.ModuleDLL
Imports UP2013DLL.ClassDll
Partial Class ClassFlash

    '全局变量

    '*****************************编程器件*****************************
    Private Function WriteNand_MstMx30_ReWrite(verifyByBlock As Boolean, AccessUserBlocks As Boolean) As Boolean
        Dim r As gRes, ii As Integer
        Dim v As Integer
        Dim rmdNext As Integer
        Dim lastpro As Integer
        Dim prog As Integer
        Dim FN As System.IO.FileStream
        Dim str As String = ""
        Dim PartCount As Integer
        Dim PartNo As Integer
        Dim Part_StartBlock As Integer
        Dim Part_EndBlock As Integer
        Dim Part_BadBlockMax As Integer
        Dim Part_Numbers As Integer
        Dim Part_HideSec As Integer
        Dim blocknum As Long
        Dim block As Integer
        Dim blockIdx As Integer
        Dim r2 As Integer
        Dim ReTryCount As Integer
        Dim ReTryPass As Boolean
        Dim DBAD_Count() As Integer
        Dim tmp(0 To 63) As Byte
        Dim pd(0 To 63) As Byte
        Dim ceno As Integer
        Dim bw As Integer
        Dim zm As Integer, zs As Integer
        Dim zp As Integer
        Dim pgc As Integer
        Dim SizeNandBlock_zp As Long
        Dim SizeNandBlockSum_zp As Long
        Dim Block_BadAll() As ArrayList
        Dim Block_NewBad() As ArrayList
        Dim Block_Blank As ArrayList
        Dim BlockNos(0 To 0) As String
        Dim toUnitTime As Integer
        Dim Block_Offset() As Long, buff_Offset() As Long
        Dim reportString As String = ""

        If verifyByBlock = True Then reportString += Lang("(逐块校验)", ", Verify-by-block")

        ReportStart(Lang("正在编程", "Programing"), Lang("正在编程器件", "Programming the device") + CalcAdNo(mRep.Md, False) + reportString + Lang(" [重写最多次数=", "Retry Write Max.") + CStr(mAppIni.ProgramRetryCount) + "] ...")

        toUnitTime = mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000& + 3000
        r = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, toUnitTime)
        r = clsDll.SetMd(mRep.Md)
        If UCase(mDev.types) = "NAND" Then r = clsDll.SelectCeNand(0)

        ReDim Block_Offset(0 To mDev.Md - 1)
        ReDim buff_Offset(0 To mDev.Md - 1)
        ReDim DBAD_Count(0 To mDev.Md - 1)

        Dim rswapDataByte As Integer = mAppIni.SwByte
        Dim rswapDataBit As Integer = mAppIni.SwBit
        If mAppIni.StopBySwapBits = True Then
            rswapDataBit = 0
        End If

        '应该从缓冲区中读出数据块，再写入芯片
        ceno = 0
        FN = New System.IO.FileStream(mOpt.BufferPath & "\Buffer" & ceno.ToString + ".buf", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        Try
            bw = mDev.BwNand(ceno)
            zm = mDev.SizeNandMain(ceno)
            zs = mDev.SizeNandSpare(ceno)
            zp = mDev.SizeNandPage(ceno)
            SizeNandBlock_zp = mDev.SizeNandBlock(ceno)
            SizeNandBlockSum_zp = mDev.SizeNandBlockSum(ceno)
            pgc = SizeNandBlock_zp \ zp

            ReDim Block_BadAll(0 To mDev.Md - 1)
            ReDim Block_NewBad(0 To mDev.Md - 1)
            Block_Blank = New ArrayList
            For v = 0 To mDev.Md - 1
                Block_BadAll(v) = New ArrayList
                Block_NewBad(v) = New ArrayList
            Next
            PartCount = mPart.Length \ 6
            For PartNo = 0 To PartCount - 1
                Part_StartBlock = mPart(6 * PartNo + 0)
                Part_EndBlock = mPart(6 * PartNo + 1)
                Part_Numbers = mPart(6 * PartNo + 2)
                Part_HideSec = mPart(6 * PartNo + 3)
                Part_BadBlockMax = mPart(6 * PartNo + 4)
                blocknum = mPart(6 * PartNo + 5)

                If mAppIni.BadBlockMaxByPart = True Then
                    Part_BadBlockMax = mAppIni.BadBlockMaxCoundByPart(PartNo)
                End If

                If Part_Numbers = 0 Then
                    ReportAlarm("Skip blank partition " + CStr(PartNo) + ", block " + CStr(Part_StartBlock) + " - " + CStr(Part_EndBlock) + ".", False)
                    Continue For
                End If
                '从开始到最后
                blockIdx = 0
                For v = 0 To mDev.Md - 1
                    DBAD_Count(v) = 0
                    Block_Offset(v) = Part_StartBlock  '设置芯片地址偏移
                    buff_Offset(v) = Part_StartBlock * SizeNandBlock_zp   '设置缓冲区地址偏移
                Next
                Dim FirstTime As Boolean = True
                Do
                    prog = CInt(blocknum * 100 / SizeNandBlockSum_zp)
                    If lastpro <> prog Then
                        lastpro = prog
                        mRep.Prog = prog
                        Report()
                    End If
                    If FirstTime = True Then
                        v = mRep.Md
                    End If
                    Select Case mAppIni.SkipBadBlockMode  '坏块处理
                        Case 2  '忽略
                            For ii = 0 To mDev.Md - 1 '遍历所有适配器
                                r2 = 1 << ii
                                If (v And r2) = 0 Then
                                    Continue For '该座没有空间
                                End If
                                block = Block_Offset(ii)
                                buff_Offset(ii) = block * SizeNandBlock_zp
                                If mBBT(ii * SizeNandBlockSum_zp + block) > 0 Then
                                    v = v And (255 - r2)
                                    DBAD_Count(ii) += 1
                                    Block_BadAll(ii).Add(Hex(block))
                                    If Block_BadAll(ii).Count = 3 Then ReportAlarm(ii, Lang("忽略坏块, 在块 ",
                                        "Jump the bad block in ") + Block_BadAll(ii)(0).ToString + "h," + Block_BadAll(ii)(1).ToString + "h," + Block_BadAll(ii)(2).ToString + "h...", False)
                                End If
                            Next
                        Case Else '跳过
                            For ii = 0 To mDev.Md - 1 '遍历所有适配器
                                r2 = 1 << ii
                                If (v And r2) = 0 Then
                                    Continue For '该座没有空间
                                End If
                                For block = Block_Offset(ii) To Part_EndBlock
                                    If mBBT(ii * SizeNandBlockSum_zp + block) = 0 Then
                                        Block_Offset(ii) = block
                                        buff_Offset(ii) = block * SizeNandBlock_zp
                                        Exit For
                                    Else '是坏块
                                        DBAD_Count(ii) += 1
                                        Block_BadAll(ii).Add(Hex(block))
                                        If mRep.MassMode = True Then
                                            SaveLogSite(mRep.AppId, Lang("适配器#", "Site#") + (ii + 1).ToString + Lang(": 跳过坏块, 在块 ", ": Jump the bad block in ") + CStr(block) + "(" + Hex(block) + "h).")
                                        Else
                                            SaveLogNormal(Lang("适配器#", "Site#") + (ii + 1).ToString + Lang(": 跳过坏块, 在块 ", ": Jump the bad block in ") + CStr(block) + "(" + Hex(block) + "h).")
                                        End If
                                        If Block_BadAll(ii).Count = 3 Then ReportAlarm(ii, Lang("跳过坏块, 在块 ", "Jump the bad block in ") + Block_BadAll(ii)(0).ToString + "h," + Block_BadAll(ii)(1).ToString + "h," + Block_BadAll(ii)(2).ToString + "h...", False)
                                        If DBAD_Count(ii) > Part_BadBlockMax Then
                                            v = v And (255 - r2)
                                            mRep.Md = mRep.Md And (255 - r2)
                                            ReportError(ii, "", Lang("编程错误(EWP03), 在块 ", "PGM Error(EWP03), Block ") + CStr(block) + "(" + Hex(block) + "h), " + Lang("所在分区", "the address is in No.") + CStr(PartNo) + Lang(" 坏块超限", " partibon (Bad Block is More than Maximum) ") + "(" + DBAD_Count(ii).ToString + ">" + Part_BadBlockMax.ToString + ")!")
                                            If mRep.Md = 0 Then
                                                FN.Close()
                                                ReportError(Lang("编程失败", "Program Failure"), Lang("编程器件失败(EWP04)", "Program device fail.(EWP04)"))
                                                Return False
                                            End If
                                            Exit For
                                        End If
                                        If block = Part_EndBlock Then
                                            If mAppIni.SkipBadBlockMode = 1 Then
                                                v = v And (255 - r2)
                                                mRep.Md = mRep.Md And (255 - r2)
                                                ReportError(ii, "", Lang("编程错误(EWP05), 在块 ", "Program device error(EWP05), Block ") + CStr(block) + "(" + Hex(block) + "h), " + Lang("芯片所在分区" + CStr(PartNo) + "末块(" + Hex(block) + "h)为坏块, 已没空闲块写入数据块(" + Hex(blocknum) + "h)!", "The last block (" + Hex(Part_EndBlock) + "h) in Part " + PartNo.ToString + " is bad block, No more available block for writing the block data (count=" + Hex(blocknum) + "h)!"))

                                                If mRep.Md = 0 Then
                                                    FN.Close()
                                                    ReportError(Lang("编程失败", "Program Failure"), Lang("编程器件失败(EWP06)", "Program device fail.(EWP06)"))
                                                    Return False
                                                End If
                                                Exit For
                                            ElseIf mAppIni.SkipBadBlockMode = 0 Then
                                                If Part_Numbers + DBAD_Count(ii) > mDBT_Count Then
                                                    v = v And (255 - r2)
                                                    mRep.Md = mRep.Md And (255 - r2)
                                                    ReportError(ii, "", Lang("编程错误(EWP23), 在块 ", "Program device error(EWP23), Block ") + CStr(block) + "(" + Hex(block) + "h), " +
                                                        Lang("末块(" + Hex(block) + "h)为坏块，", "The last block (" + Hex(block) + "h) ") +
                                                        Lang("并且坏块数目共 " + Block_BadAll(ii).Count.ToString + "块, ", "Is a bad block, and bad block count=" + Block_BadAll(ii).Count.ToString + ", ") +
                                                        Lang("已没" + "空闲块写入有效数据块(共 " + mDBT_Count.ToString + "块)!", "No more available block for writing the valid block data (max count of valid block=" + mDBT_Count.ToString + ")!"))

                                                    If mRep.Md = 0 Then
                                                        FN.Close()
                                                        ReportError(Lang("编程失败", "Program Failure"), Lang("编程器件失败(EWP024)", "Program device fail.(EWP024)"))
                                                        Return False
                                                    End If
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                        If mAppIni.StopByGoodBlocks And (block >= mAppIni.GoodBlockStart(0) And block <= mAppIni.GoodBlockEnd(0)) Then
                                            '注意:这里是从物理地址进行检测的
                                            '必须保证后面的非坏块为空白，从<必须保证好块的区域>处开始的块无效
                                            v = v And (255 - r2)
                                            mRep.Md = mRep.Md And (255 - r2)
                                            ReportError(ii, "", Lang("编程错误(EWP14), 在块 ", "Program device error (EWP14), Block ") + CStr(block) + "(" + Hex(block) + "h), " + Lang("位于 [必须保证好块的区域]!", "Is in [Good block area]!"))
                                            If mRep.Md = 0 Then
                                                mRep.Md = 0
                                                FN.Close()
                                                ReportError(Lang("编程失败", "Program Failure"), Lang("编程器件失败(EWP014)", "Program device fail.(EWP014)"))
                                                Return False
                                            End If
                                            Exit For
                                        End If
                                    End If
                                Next
                                If block > Part_EndBlock Then
                                    v = v And (255 - r2)
                                    If v = 0 And FirstTime = True Then '全坏
                                        GoTo L1
                                    End If
                                End If
                            Next
                    End Select
                    If mAppIni.WriteBlankBlock = False Then
                        If mParData00FF01(blocknum) = &HFF Then
                            Block_Blank.Add(Hex(blocknum))
                            blockIdx += 1
                            If blockIdx = Part_Numbers Then Exit Do '填写完整
                            blocknum += 1
                            If blocknum = SizeNandBlockSum_zp Then
                                ReportAlarm("Ignore blank block in last block " + CStr(blocknum) + "(" + Hex(blocknum) + "h).", False)
                                Exit Do
                            End If
                            For ii = 0 To mDev.Md - 1
                                r2 = 1 << ii
                                If (mRep.Md And r2) <> 0 Then
                                    Block_Offset(ii) += 1
                                    If Block_Offset(ii) >= SizeNandBlockSum_zp Then
                                        If mAppIni.SkipBadBlockMode = 1 Then
                                            mRep.Md = 0
                                            FN.Close()
                                            ReportError(Lang("编程失败", "Program Failure"), Lang("编程器件失败(EWP013)", "Program device fail.(EWP013)"))
                                            Return False
                                        Else
                                            v = v And (255 - r2)
                                            If v = 0 Then
                                                GoTo L1
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                            Continue Do
                        End If
                    End If
                    FirstTime = True
                    If v > 0 Then
                        r = clsDll.SetMd(v)

                        r = clsDll.WriteNand(FN, blocknum * SizeNandBlock_zp, buff_Offset, CInt(SizeNandBlock_zp), zp, v, mRep.Rmd)
                        If isCancel(r, "ECM022") = True Then
                            FN.Close()
                            Return False
                        End If
                        If r = gRes.PassWithNoise Then r = gRes.Pass

                        If r <> gRes.Pass Then
                            mRep.Md = 0
                            ReportError(Lang("编程失败", "Program Failure"), _
                                        Lang("编程器件失败(EWB044), 在缓冲区块 ",
                                          "Program device error(EWB044), buffer block=") & CStr(blocknum) & "(" & Hex(blocknum) & "h), " & Lang("地址 ",
                                          "address=") & Hex(blocknum * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) & "h(x" & CStr(mDev.BwNand(0)) & "), rmd=" & Hex(mRep.Rmd) + ".")
                            FN.Close()
                            Return False
                        End If
                        '检察中断管脚
                        For ii = 0 To mDev.Md - 1
                            r2 = 1 << ii
                            If (v And r2) = 0 Then
                                Continue For '该座没有空间
                            End If
                            If (mRep.Rmd And r2) > 0 Then
                                Continue For '执行成功
                            End If
                            v = v And (255 - r2)
                            mRep.Md = mRep.Md And (255 - r2)
                            ReportError(ii, Lang("编程错误", "PGM Error"), Lang("编程错误(EWB006), 在块 ", "Program device error (EWB006), block ") + CStr(Block_Offset(ii)) + "(" + Hex(Block_Offset(ii)) + "h), " + Lang("地址", "Address") + Hex(Block_Offset(ii) * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) + "h(x" + CStr(mDev.BwNand(0)) + "). bufferblock=" + Hex(blocknum) + "h 0x" + Hex(blocknum * mDev.SizeNandBlock(0)))
                            If mRep.Md = 0 Then
                                mRep.Md = 0
                                FN.Close()
                                ReportError(Lang("编程失败", "Program Failure"), Lang("编程器件失败(EWP07)", "Program device fail.(EWP07)"))
                                Return False
                            End If
                        Next
                        '不校验
                        If verifyByBlock = False Then
                            blockIdx += 1
                            If blockIdx = Part_Numbers Then Exit Do '填写完整
                            blocknum += 1
                            '检测是否
                            For ii = 0 To mDev.Md - 1
                                r2 = 1 << ii
                                If (mRep.Md And r2) <> 0 Then
                                    Block_Offset(ii) += 1
                                    If Block_Offset(ii) >= SizeNandBlockSum_zp Then
                                        If mAppIni.SkipBadBlockMode = 1 Then
                                            mRep.Md = 0
                                            FN.Close()
                                            ReportError(Lang("编程失败", "Program Failure"), Lang("编程器件失败(EWP08)", "Program device fail.(EWP08)"))
                                            Return False
                                        Else
                                            v = v And (255 - r2)
                                            If v = 0 Then
                                                GoTo L1
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                            Continue Do
                        End If
                        r = clsDll.VerifyNand(FN, blocknum * SizeNandBlock_zp, buff_Offset, CInt(SizeNandBlock_zp), zp, v, rmdNext, rswapDataBit, rswapDataByte)
                        If isCancel(r, "ECM023") = True Then
                            FN.Close()
                            Return False
                        End If
                        '该子块已包含坏块，
                        If r <> gRes.Pass Then '校验失败
                            mRep.Md = 0
                            FN.Close()
                            ReportError(Lang("编程失败", "Program Failure"), Lang("编程时逐块校验失败(EWP09), 在缓冲区块 ", "Program device error (EWP09), in the verify-by-block progress, buffer block=") & CStr(blocknum) & "(" & Hex(blocknum) & "h), " & Lang("地址 ", "address=") & Hex(blocknum * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) & "h(x" & CStr(mDev.BwNand(0)) & ").")
                            Return False
                        End If
                        If rmdNext <> v Then
                            ReTryCount = 0
                            For ii = 0 To mDev.Md - 1
                                r2 = 1 << ii
                                If (v And r2) = 0 Then
                                    Continue For '该座没有空间
                                End If
                                If (rmdNext And r2) > 0 Then Continue For '执行成功
                                '执行重写及校验
                                ReTryCount = 0
                                ReTryPass = False
                                Do
                                    If ReTryCount = mAppIni.ProgramRetryCount Then Exit Do
                                    '擦除该块
                                    ReportAlarm(ii, Lang("逐块校验错误, 擦空芯片块", "Verify-by-block Error, Erase Block ") + Block_Offset(ii).ToString + "(" + Hex(Block_Offset(ii)) + Lang("h) 第 ", "h) Count ") + (ReTryCount + 1).ToString + Lang("次...", "..."), False)
                                    r = clsDll.SetMd(r2)
                                    tmp = New Byte(64 - 1) {}
                                    '擦除
                                    r = clsDll.EraseNandBlock(Block_Offset(ii), 1, CInt(SizeNandBlock_zp), zp, r2, pd, tmp)
                                    If isCancel(r, "ECM081") = True Then
                                        FN.Close()
                                        Return False
                                    End If
                                    If r <> gRes.Pass Then
                                        mRep.Md = 0
                                        ReportError(Lang("操作停止", "Operation stop"), Lang("编程器件失败(EEN082), 在块 ", "Program device error (Erase) (EEN082), block ") & CStr(blocknum) & "(" & Hex(blocknum) & "h), " & Lang("测试地址", "address=") & Hex(blocknum * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) & "h(x" & CStr(mDev.BwNand(0)) & ").")
                                        FN.Close()
                                        Return False
                                    End If
                                    '写入
                                    ReportAlarm(ii, Lang("擦除后重写芯片块", "Write erased block data to the block ") + Block_Offset(ii).ToString + "(" + Hex(Block_Offset(ii)) + Lang("h) 第 ", "h) Count ") + (ReTryCount + 1).ToString + Lang("次...", "..."), False)

                                    r = clsDll.WriteNand(FN, blocknum * SizeNandBlock_zp, buff_Offset, CInt(SizeNandBlock_zp), zp, r2, mRep.Rmd)
                                    If isCancel(r, "ECM083") = True Then
                                        FN.Close()
                                        Return False
                                    End If
                                    If r <> gRes.Pass Then
                                        mRep.Md = 0
                                        ReportError(Lang("操作停止", "Operation stop"), Lang("编程器件失败(EEN084), 在缓冲区块 ", "Program device error (Write) (EEN084), buffer block=") + CStr(blocknum) + "(" + Hex(blocknum) + "h), " + Lang("地址 ", "address=") + Hex(blocknum * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) & "h(x" & CStr(mDev.BwNand(0)) & "), " & Lang("芯片", "chip") & "rmd=" & Hex(mRep.Rmd) & ".")
                                        FN.Close()
                                        Return False
                                    End If
                                    '校验
                                    ReportAlarm(ii, Lang("重写后校验芯片块", "Verify the rewrited block ") + Block_Offset(ii).ToString + "(" + Hex(Block_Offset(ii)) + Lang("h) 第 ", "h) Count ") + (ReTryCount + 1).ToString + Lang("次...", "..."), False)

                                    r = clsDll.VerifyNand(FN, blocknum * SizeNandBlock_zp, buff_Offset, CInt(SizeNandBlock_zp), zp, r2, mRep.Rmd, rswapDataBit, rswapDataByte)
                                    If isCancel(r, "ECM085") = True Then
                                        FN.Close()
                                        Return False
                                    End If
                                    If r <> gRes.Pass Then
                                        mRep.Md = 0
                                        ReportError(Lang("操作停止", "Operation stop"), Lang("编程器件失败(EEN086), 在缓冲区块 ", "Program device error (Verify) (EEN086), buffer block=") + CStr(blocknum) + "(" + Hex(blocknum) + "h), " + Lang("地址 ", "address=") + Hex(blocknum * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) & "h(x" & CStr(mDev.BwNand(0)) & "), " & Lang("芯片", "chip") & "rmd=" & Hex(mRep.Rmd) & ".")
                                        FN.Close()
                                        Return False
                                    End If
                                    '命令成功
                                    ReTryCount += 1
                                    If mRep.Rmd = r2 Then '该座执行成功
                                        ReTryPass = True
                                        Exit Do
                                    End If
                                Loop
                                If ReTryPass = False Then
                                    v = v And (255 - r2)
                                    mRep.Md = mRep.Md And (255 - r2)
                                    ReportError(ii, Lang("编程错误", "PGM Error"), Lang("编程后校验错误(EWB006)，已重写", "Program device error (PGMVerifyAndRe) (EWB006), after rewrite ") + CStr(ReTryCount) + Lang("次, 在块 ", ", in block ") + CStr(Block_Offset(ii)) + Lang("(", "(") + Hex(Block_Offset(ii)) + Lang("h), 地址", "h)(blank verify by byte error)") + Hex(Block_Offset(ii) * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) + "h(x" + CStr(mDev.BwNand(0)) + "). bufferblock=" + Hex(blocknum) + "h " + Hex(blocknum * mDev.SizeNandBlock(0)) + "h")
                                    If mRep.Md = 0 Then
                                        mRep.Md = 0
                                        FN.Close()
                                        ReportError(Lang("编程失败", "Program Failure"), Lang("编程器件失败(EWP07)", "Program device fail.(EWP07)"))
                                        Return False
                                    End If
                                End If
                            Next
                            r = clsDll.SetMd(v)
                        End If
                    End If
                    If FirstTime = True Then
                        blockIdx += 1
                        If blockIdx = Part_Numbers Then Exit Do '填写完整
                        blocknum += 1
                        '检测是否
                        For ii = 0 To mDev.Md - 1
                            r2 = 1 << ii
                            If (mRep.Md And r2) <> 0 Then
                                Block_Offset(ii) += 1
                                If Block_Offset(ii) >= SizeNandBlockSum_zp Then
                                    If mAppIni.SkipBadBlockMode = 1 Then
                                        mRep.Md = 0
                                        FN.Close()
                                        ReportError(Lang("编程失败", "Program Failure"), Lang("编程器件失败(EWP10)", "Program device fail.(EWP10)"))
                                        Return False
                                    Else
                                        v = v And (255 - r2)
                                        If v = 0 Then
                                            GoTo L1
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Loop
L1:
            Next
            FN.Close()
            For ii = 0 To mDev.Md - 1
                If (mRep.Md And (1 << ii)) = 0 Then Continue For
                If Block_BadAll(ii) Is Nothing Then Continue For
                If Block_BadAll(ii).Count > 0 Then
                    ReDim BlockNos(0 To Block_BadAll(ii).Count - 1)
                    For block = 0 To Block_BadAll(ii).Count - 1
                        BlockNos(block) = Block_BadAll(ii)(block).ToString + "h"
                    Next
                    If Block_BadAll(ii).Count > 10 Then
                        str = String.Join(",", BlockNos, 0, 8) + "..." + Block_BadAll(ii)(Block_BadAll(ii).Count - 1).ToString + "h."
                    Else
                        str = Join(BlockNos, ",") + "."
                    End If
                    If mAppIni.SkipBadBlockMode = 2 Then
                        ReportAlarm(ii, Lang("忽略芯片坏块数目共 ", "Ignore bad block count=") + Block_BadAll(ii).Count.ToString + Lang("块: ", " : ") + str, False)
                    Else
                        ReportAlarm(ii, Lang("跳过芯片坏块数目共 ", "Jump bad block count=") + Block_BadAll(ii).Count.ToString + Lang("块: ", " : ") + str, False)
                    End If
                End If
            Next
            For v = 0 To mDev.Md - 1
                If (mRep.Md And (1 << v)) = 0 Then Continue For
                If Block_NewBad(v) Is Nothing Then Continue For
                If Block_NewBad(v).Count > 0 Then
                    ReDim BlockNos(0 To Block_NewBad(v).Count - 1)
                    For block = 0 To Block_NewBad(v).Count - 1
                        BlockNos(block) = Block_NewBad(v)(block).ToString + "h"
                    Next
                    If Block_NewBad(v).Count > 10 Then
                        str = String.Join(",", BlockNos, 0, 8) + "..." + Block_NewBad(v)(Block_NewBad(v).Count - 1).ToString + "h."
                    Else
                        str = Join(BlockNos, ",") + "."
                    End If
                    ReportAlarm(v, Lang("标志芯片新坏块数目共 ", "Flag the new bad block count=") + Block_BadAll(v).Count.ToString + Lang("块: ", " : ") + str, False)
                End If
            Next
            If mAppIni.WriteBlankBlock = False Then
                If Block_Blank IsNot Nothing Then
                    If Block_Blank.Count > 0 Then
                        ReDim BlockNos(0 To Block_Blank.Count - 1)
                        For block = 0 To Block_Blank.Count - 1
                            BlockNos(block) = Block_Blank(block).ToString + "h"
                        Next
                        If Block_Blank.Count > 10 Then
                            str = String.Join(",", BlockNos, 0, 8) + "..." + Block_Blank(Block_Blank.Count - 1).ToString + "h."
                        Else
                            str = Join(BlockNos, ",") + "."
                        End If
                        ReportAlarm(Lang("忽略空白块数目共 ", "Ignore Blank block count=") + Block_Blank.Count.ToString + Lang("块: ", " : ") + str, False)
                    End If
                End If
            End If
            ReportSuccess(Lang("编程成功", "Program success"), Lang("编程器件成功", "Program device success."))
            Return True
        Catch e As Exception
            If Not FN Is Nothing Then FN.Close()
            mRep.Md = 0
            ReportError(Lang("编程错误", "Program Error"), Lang("编程器件错误(EWPFF)", "Program device error(EWPFF).") + vbCrLf + e.ToString)
            Return False
        End Try
    End Function
    '**************************编程器件(END)************************************


    Private Function InitNandBadBlockData(ce As Integer, days As String, ByRef buf00() As Byte) As Boolean
        Dim bw As Integer
        Dim zp As Integer
        Dim blocksize As Integer
        Dim blocknum As Integer
        Dim zm As Integer, zs As Integer
        Dim pgc As Integer
        Dim buffer() As Byte
        bw = mDev.BwNand(ce)
        zp = mDev.SizeNandPage(ce)
        blocksize = mDev.SizeNandBlock(ce)
        blocknum = mDev.SizeNandBlockSum(ce)
        zm = mDev.SizeNandMain(ce)
        zs = mDev.SizeNandSpare(ce)
        pgc = blocksize \ zp
        If zs = 0 Then zs = 64 : zp += zs : blocksize = zp * pgc
        ReDim buf00(0 To blocksize - 1)
        buffer = System.Text.Encoding.Default.GetBytes(days)
        buf00(zp + 0) = &H55
        buf00(zp + 1) = &H50
        buf00(zp + 2) = &H42
        buf00(zp + 3) = &H42
        buf00(zp + 4) = &H56
        buf00(zp + 5) = &H33
        buf00(zp + 6) = &H4D
        buf00(zp + 7) = &H4B
        Array.Copy(buffer, 0, buf00, zp + 8, buffer.Length)
        Array.Copy(buf00, zp + 0, buf00, blocksize - zp, buffer.Length + 8)
        Return True
    End Function


End Class
