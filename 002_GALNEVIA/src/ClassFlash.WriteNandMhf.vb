Option Compare Text

Imports System.IO
Imports UP2013Module.ModuleDLL

Partial Friend Class ClassFlash

#Region "Pub-Vars"


#End Region

#Region " 写芯片 "


    Private Function WriteNand_MHF(ByVal verifyByBlock As Boolean, ByVal AccessUserBlocks As Boolean) As Boolean
        Dim AddrsPageB As Long
        Dim i, j, k, m As Integer
        Dim SwBit, SwByte As Integer
        Dim id As Integer = 0
        Dim bw As Integer = mDev.BwNand(id)
        Dim SizeMain As Integer = mDev.SizeNandMain(id)
        Dim SizeSpare As Integer = mDev.SizeNandSpare(id)
        Dim SizePage As Integer = mDev.SizeNandPage(id)
        Dim SizeBlock As Integer = mDev.SizeNandBlock(id)
        Dim SizeBlockSum As Integer = mDev.SizeNandBlockSum(id)
        Dim PageInBlock As Integer = SizeBlock \ SizePage
        Dim BlockBytes As Integer = SizeBlock
        Dim bdz(SizeBlock - 1), bdz1(SizePage - 1) As Byte
        Dim SpareLen, PageLen, BlockLen, pih As Integer
        Dim AddrBlocks(mDev.Md - 1) As Long, AddrBytes(mDev.Md - 1) As Long, AddrPages(mDev.Md - 1) As Long
        Dim BlockPatternsUsed As Integer
        Dim BadFound(mDev.Md - 1) As Integer, ior1 As gRes
        Dim CurrentOne, CurrentPercent As Integer
        Dim MdChk As Integer, IsVerify As Boolean, MdVerify1 As Integer, MdVerify2 As Integer, MdByte As Integer
        Dim MdMark As Integer, BlockBad As Integer
        Dim strMmm As String

        SwByte = mAppIni.SwByte  'The value 1 only mean one byte, 2 means word and so on. 
        SwBit = mAppIni.SwBit    'The value 0 means bit[7:0] and so on. 255 mean bit[15:0] in word mode. 
        'PC14(变压板) PC13(转接板) 的芯片RN, 只需要交换一个字节, 而研究所最小系统带缓存的只需要交换字, 不需要字节.
        'ECC校验与逐块校验没有冲突.
        If mAppIni.StopBySwapBits Then SwBit = 0

        SpareLen = SizeSpare
        PageLen = SizePage
        BlockLen = SizeBlock

        strMmm = ""
        If verifyByBlock Then
            strMmm &= ", 内含逐块校验"
        End If
        ReportStart(Lang("正在编程", "Programing"), "正在编程器件" & CalcAdNo(mRep.Md, False) & strMmm & "," & SwBit.ToString & "/" & SwByte.ToString & " ...")

        ' Example: PulseNand=10 and block size 135168 give 1351680 \ 20000 = 67, plus 3000, which
        ' is 3067.
        Dim ptimesec As Integer = mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000  'second
        ior1 = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, ptimesec)
        ior1 = clsDll.SetMd(mRep.Md)
        If UCase(mDev.types) = "NAND" Then ior1 = clsDll.SelectCeNand(0)

        MdVerify1 = 0

        ' Every return path in this function closes this stream before leaving.
        Dim fsBuf As New FileStream(mOpt.BufferPath & "\Buffer0.buf", FileMode.Open, FileAccess.Read, FileShare.Read)

        Try
            Dim bufh As String = ""
            Dim badx(mDev.Md - 1) As ArrayList
            Dim amarky(mDev.Md - 1) As ArrayList
            Dim BlankBlocks As New ArrayList
            Dim DataReported As String()

            For k = 0 To mDev.Md - 1
                badx(k) = New ArrayList
                amarky(k) = New ArrayList
            Next

            ' mPart holds six integers per partition: first block, end block, data-block count, an
            ' unused field, the bad-block limit and the starting buffer block.
            For m = 0 To (mPart.Length \ 6) - 1
                Dim jqh As Integer = mPart(m * 6)          'first block
                Dim jhh As Integer = mPart(m * 6 + 1)      'end block
                Dim nqh2 As Integer = mPart(m * 6 + 2)     'n = total blocks for Userblocks
                Dim bqh As Integer = mPart(m * 6 + 3)
                Dim bmax As Integer = mPart(m * 6 + 4)     'A bad block large than MaxBad is a programming fail. default as 20.
                pih = mPart(m * 6 + 5)                     'current buffer block
                ' The per-partition limit from the ini replaces the value stored in mPart.
                If mAppIni.BadBlockMaxByPart Then bmax = mAppIni.BadBlockMaxCoundByPart(m)
                ' A partition with zero data blocks is skipped, and pih and the adapter addresses
                ' are left as they are.
                If nqh2 = 0 Then
                    ReportAlarm("Skip blank partition #" & AddPre00((m + 1).ToString) & ", block " & jqh.ToString & " - " & jhh.ToString & ", none data block.", False)
                    GoTo L4
                End If

                BlockPatternsUsed = 0
                For k = 0 To mDev.Md - 1
                    BadFound(k) = 0 : AddrBlocks(k) = jqh
                    AddrBytes(k) = CLng(jqh) * CLng(SizeBlock)
                    AddrPages(k) = CLng(jqh) * CLng(SizeBlock)
                Next
                IsVerify = True

                Do
                    ' Progress is the buffer block index as a share of all blocks in the chip.
                    ' Report runs only when the whole percent changes.
                    CurrentPercent = CInt(pih * 100 / SizeBlockSum)
                    If CurrentOne <> CurrentPercent Then
                        CurrentOne = CurrentPercent : mRep.Prog = CurrentPercent : Report()
                    End If

                    ' MdChk is reset to every live adapter only after a completed block. After a
                    ' new bad-block mark, IsVerify is False and MdChk holds just the adapters that
                    ' were marked, so only they take the same buffer block again at their next
                    ' block.
                    If IsVerify Then MdChk = mRep.Md

                    Select Case mAppIni.SkipBadBlockMode
                        Case 2 '----------------------------------
                            ' In mode 2 a bad block is not skipped. The adapter just sits out this
                            ' buffer block and stays at the same chip position, so data keeps its
                            ' one-to-one block placement.
                            For k = 0 To mDev.Md - 1
                                ' Each adapter is one bit (2^k) of the masks. 255 - i clears that
                                ' bit, so the masks stay within the low eight bits.
                                i = (2 ^ k) : If (MdChk And i) = 0 Then GoTo L2
                                j = AddrBlocks(k) : AddrBytes(k) = CLng(j) * SizeBlock : AddrPages(k) = CLng(j) * BlockLen
                                If mBBT(k * SizeBlockSum + j) > 0 Then
                                    MdChk = MdChk And (255 - i)
                                    BadFound(k) += 1 : badx(k).Add(Hex(j))
                                    If mRep.MassMode Then
                                        SaveLogSite(mRep.AppId, "适配器#" & (k + 1).ToString & ": 忽略坏块, 在块 " & j & "(" & Hex(j) & "h)", mOpt.LogPath)
                                    Else
                                        SaveLogNormal("适配器#" & (k + 1).ToString & ": 忽略坏块, 在块 " & j & "(" & Hex(j) & "h)", mOpt.LogPath)
                                    End If
                                    ' The alarm is raised once, when the third bad block is
                                    ' recorded. Later ones are only logged.
                                    If badx(k).Count = 3 Then ReportAlarm("适配器#" & (k + 1).ToString & ": 忽略坏块, 在块 " & badx(k)(0).ToString & "h," & badx(k)(1).ToString & "h," & badx(k)(2).ToString & "h...", False)
                                End If
                                ' BadFound is reset for each partition while badx keeps growing
                                ' across partitions. This is why the message shows both counts.
                                If BadFound(k) > bmax Then 'A bad block large than MaxBad is a programming fail. default as 20.
                                    MdChk = MdChk And (255 - i) : mRep.Md = mRep.Md And (255 - i)
                                    ReportError(k, "编程错误", "适配器#" & (k + 1).ToString & ": 编程错误(EWP43), 在块 " & j.ToString & "(" & Hex(j) & "h), 坏块超限(" & BadFound(k) & "/" & badx(k).Count & ">" & bmax.ToString & ")!")
                                    If mRep.Md = 0 Then ReportError("编程失败", "编程器件失败(EWP14)") : fsBuf.Close() : Return False
                                    Exit For
                                End If
L2:                         Next
                        Case Else '0=ignore. 1=unpass
                            For k = 0 To mDev.Md - 1
                                i = (2 ^ k) : If (MdChk And i) = 0 Then GoTo L3
                                ' This searches forward from the current chip block to the
                                ' partition end for the first good block, so the data shifts past
                                ' bad blocks. If no good block is found the loop runs out with j =
                                ' jhh + 1, and the check after the loop depends on that.
                                For j = AddrBlocks(k) To jhh
                                    If mBBT(k * SizeBlockSum + j) = 0 Then AddrBlocks(k) = j : AddrBytes(k) = j * SizeBlock : AddrPages(k) = j * BlockLen : Exit For
                                    BadFound(k) += 1 : badx(k).Add(Hex(j))
                                    If mRep.MassMode Then
                                        SaveLogSite(mRep.AppId, "适配器#" & (k + 1).ToString & ": 跳过坏块, 在块 " & j & "(" & Hex(j) & "h/0x" & Hex(j * mDev.SizeNandBlock(id)) & ")", mOpt.LogPath)
                                    Else
                                        SaveLogNormal("适配器#" & (k + 1).ToString & ": 跳过坏块, 在块 " & j & "(" & Hex(j) & "h/0x" & Hex(j * mDev.SizeNandBlock(id)) & ")", mOpt.LogPath)
                                    End If
                                    If badx(k).Count = 3 Then ReportAlarm("适配器#" & (k + 1).ToString & ": 跳过坏块, 在块 " & badx(k)(0).ToString & "h," & badx(k)(1).ToString & "h," & badx(k)(2).ToString & "h...", False)
                                    If BadFound(k) > bmax Then 'A bad block large than MaxBad is a programming fail. default as 20.
                                        MdChk = MdChk And (255 - i) : mRep.Md = mRep.Md And (255 - i)
                                        ReportError(k, "编程错误", "适配器#" & (k + 1).ToString & ": 编程错误(EWP03), 在块 " & j.ToString & "(" & Hex(j) & "h), 所在分区" & (m + 1).ToString & " 坏块超限(" & BadFound(k) & "/" & badx(k).Count & ">" & bmax.ToString & ")!")
                                        If mRep.Md = 0 Then ReportError("编程失败", "编程器件失败(EWP04)") : fsBuf.Close() : Return False
                                        Exit For
                                    End If
                                    If j = jhh Then '---------------ERR
                                        If mAppIni.SkipBadBlockMode = 1 Then
                                            MdChk = MdChk And (255 - i) : mRep.Md = mRep.Md And (255 - i)
                                            ReportError(k, "编程错误", "适配器#" & (k + 1).ToString & ": 编程错误(EWP05), 在块 " & j.ToString & "(" & Hex(j) & "h), 芯片所在分区" & (m + 1).ToString & " 末块(" & Hex(j) & "h)为坏块, 已没空闲块写入数据块(" & Hex(pih) & "h)!")
                                            If mRep.Md = 0 Then ReportError("编程失败", "编程器件失败(EWP06)") : fsBuf.Close() : Return False
                                            Exit For
                                        ElseIf mAppIni.SkipBadBlockMode = 0 Then
                                            ' In mode 0, a bad last block is only an error when
                                            ' the partition's data blocks plus bad blocks found
                                            ' exceed mDBT_Count.
                                            If nqh2 + BadFound(k) > mDBT_Count Then
                                                MdChk = MdChk And (255 - i) : mRep.Md = mRep.Md And (255 - i)
                                                ReportError(k, "", "适配器#" & (k + 1).ToString & ": 编程错误(EWP23), 在块 " & j.ToString & "(" & Hex(j) & "h), 末块(" & Hex(j) & "h)为坏块，并且坏块数目共 " & badx(k).Count.ToString & "块, 已没空闲块写入有效数据块(共 " & mDBT_Count.ToString & "块)!")
                                                If mRep.Md = 0 Then ReportError("编程失败", "编程器件失败(EWP024)") : fsBuf.Close() : Return False
                                                Exit For
                                            End If
                                        End If
                                    End If
                                    ' A bad block inside the GoodBlockStart(0)..GoodBlockEnd(0)
                                    ' range fails the adapter whatever the skip mode.
                                    If mAppIni.StopByGoodBlocks And (j >= mAppIni.GoodBlockStart(0) And j <= mAppIni.GoodBlockEnd(0)) Then
                                        MdChk = MdChk And (255 - i) : mRep.Md = mRep.Md And (255 - i)
                                        ReportError(k, "", "适配器#" & (k + 1).ToString & ": 编程错误(EWP14), 在块 " & j.ToString & "(" & Hex(j) & "h), 位于 [必须保证好块的区域]!")
                                        If mRep.Md = 0 Then ReportError("编程失败", "编程器件失败(EWP014)") : fsBuf.Close() : Return False
                                        Exit For
                                    End If
                                Next
                                ' The adapter has no good block left in this partition and is
                                ' dropped for this block. The partition is abandoned only when no
                                ' adapter remains and this is not a retry pass.
                                If j > jhh Then
                                    MdChk = MdChk And (255 - i) : If MdChk = 0 And IsVerify Then GoTo L4 '-------------BREAK OUT
                                End If
L3:                         Next
                    End Select

                    If Not mAppIni.WriteBlankBlock Then
                        ' A buffer block marked 255 is recorded in BlankBlocks and is not written.
                        ' It still uses up one data block and one chip block on each live adapter.
                        If mParData00FF01(pih) = 255 Then
                            BlankBlocks.Add(Hex(pih))
                            BlockPatternsUsed += 1
                            If BlockPatternsUsed = nqh2 Then Exit Do
                            pih += 1
                            If pih = SizeBlockSum Then
                                ReportAlarm("Ignore blank block in last block " & pih.ToString & "(" & Hex(pih) & "h).", False)
                                Exit Do
                            End If
                            For k = 0 To mDev.Md - 1
                                If (mRep.Md And CInt(2 ^ k)) = 0 Then GoTo L5
                                AddrBlocks(k) += 1
                                If AddrBlocks(k) >= SizeBlockSum Then
                                    If mAppIni.SkipBadBlockMode = 1 Then
                                        mRep.Md = 0
                                        ReportError("编程失败", "编程器件失败(EWP013)")
                                        fsBuf.Close() : Return False
                                    Else
                                        MdChk = MdChk And (255 - i)
                                        If MdChk = 0 Then GoTo L4
                                    End If
                                End If
L5:                         Next
                            Continue Do
                        End If
                    End If

                    IsVerify = True
                    If MdChk > 0 Then
                        ' This is the byte offset of the block inside Buffer0.buf. Example: pih=3
                        ' with SizeBlock=135168 gives 405504.
                        AddrsPageB = pih * CLng(SizeBlock)
                        ior1 = clsDll.SetMd(MdChk) : ior1 = clsDll.WriteNand(fsBuf, AddrsPageB, AddrBytes, SizeBlock, SizePage, MdChk, mRep.Rmd)
                        If isCancel(ior1, "ECM022") Then fsBuf.Close() : Return False
                        ' With this result treated as success, the per-adapter pass or fail is
                        ' judged only from mRep.Rmd.
                        If ior1 = gRes.LIB_PROTOCOL_ERROR Then ior1 = gRes.NO_ERROR  'Protocol is error when program parts bad. 
                        If ior1 <> gRes.NO_ERROR Then
                            mRep.Md = 0 : fsBuf.Close()
                            ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program Device Failed") & "(EWP020), Buffer block " & pih.ToString & "(" & Hex(pih) & "h), Address " & Hex(AddrsPageB * SizeBlock) & "h, s/r=" & Hex(MdChk) & "/" & Hex(mRep.Rmd))
                            Return False
                        End If

                        If verifyByBlock Then
                            ' Adapters that were written but are missing from Rmd failed the
                            ' write. Example: MdChk=0111b, Rmd=0101b gives MdVerify1=0010b and
                            ' MdByte=0101b, so only adapters 1 and 3 are verified.
                            MdVerify1 = MdChk Xor mRep.Rmd
                            If MdVerify1 > 0 Then ReportAlarm("Will be mark new bad block" & CalcAdNoBlock(MdVerify1, AddrBlocks), False)
                            MdByte = MdChk Xor MdVerify1 : MdVerify2 = 0

                            If MdByte > 0 Then
                                ior1 = clsDll.VerifyNand(fsBuf, AddrsPageB, AddrBytes, SizeBlock, SizePage, MdByte, MdVerify2, SwBit, SwByte)
                                If isCancel(ior1, "ECM023") Then fsBuf.Close() : Return False
                                If ior1 <> gRes.NO_ERROR Then
                                    mRep.Md = 0 : fsBuf.Close()
                                    ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program Device Failed") & "(EWP021), Buffer block " & pih.ToString & "(" & Hex(pih) & "h), Address " & Hex(AddrsPageB * SizeBlock) & "h, s/r=" & Hex(MdByte) & "/" & Hex(MdVerify2))
                                    Return False
                                End If
                            End If

                            '将校验出新的坏块打坏块标志
                            MdMark = MdVerify1 Or (MdByte Xor MdVerify2) : BlockBad = 0
                            ' MdMark joins adapters whose write failed (MdVerify1) with those
                            ' whose write passed but whose verify did not (MdByte Xor MdVerify2).
                            ' Example: MdVerify1=0010b, MdByte=0101b, MdVerify2=0001b gives 0010b
                            ' Or 0100b = 0110b.
                            If MdMark > 0 Then
                                ' Any False from the marker aborts the whole write with mRep.Md
                                ' cleared.
                                If Not WriteNandBadBlockMark_MHF(AddrBlocks, MdMark, BlockBad, amarky) Then mRep.Md = 0 : fsBuf.Close() : Return False
                                If BlockBad > 0 Then
                                    MdChk = BlockBad : IsVerify = False
                                End If
                            End If
                        Else
                            ' Without block verify, any adapter missing from Rmd fails outright
                            ' and no bad-block mark is written.
                            For k = 0 To mDev.Md - 1
                                i = (2 ^ k) : If (MdChk And i) = 0 Then GoTo L6
                                If (mRep.Rmd And i) > 0 Then GoTo L6 'pass
                                'Unpass detect
                                MdChk = MdChk And (255 - i) : mRep.Md = mRep.Md And (255 - i)
                                ' The address is given in bus words. Example: block 3, SizeBlock
                                ' 135168, x16 gives 405504 \ 2 = 202752 = 31800h.
                                ReportError(k, Lang("编程错误", "Program Error"), Lang("编程器件错误", "Program Device Error") & "(EWB006), Block " & AddrBlocks(k).ToString & "(" & Hex(AddrBlocks(k)) & "h), Address " & Hex((AddrBlocks(k) * SizeBlock) \ (bw \ 8)) & "h(x" & bw.ToString & ")")
                                If mRep.Md = 0 Then fsBuf.Close() : ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program Device Failed") & "(EWB007)") : Return False
L6:                         Next
                        End If
                    End If

                    ' pih and BlockPatternsUsed advance only when IsVerify is True, so a block
                    ' being retried after a new mark is not counted twice.
                    If IsVerify Then
                        BlockPatternsUsed += 1
                        ' The partition is complete once nqh2 buffer blocks are consumed, and that
                        ' count includes blank blocks that were not written.
                        If BlockPatternsUsed = nqh2 Then Exit Do
                        pih += 1
                        For k = 0 To mDev.Md - 1
                            If (mRep.Md And CInt(2 ^ k)) = 0 Then GoTo L7
                            AddrBlocks(k) += 1
                            ' In mode 1, running past the chip's last block fails every adapter.
                            ' Other modes only drop adapters from MdChk.
                            If AddrBlocks(k) >= SizeBlockSum Then
                                If mAppIni.SkipBadBlockMode = 1 Then
                                    mRep.Md = 0 : fsBuf.Close()
                                    ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program Device Failed") & "(EWP010)")
                                    Return False
                                Else
                                    MdChk = MdChk And (255 - i) : If MdChk = 0 Then GoTo L4
                                End If
                            End If
L7:                     Next
                    End If
                Loop

L4:             'no data for empty part
            Next
            fsBuf.Close()

            ReDim DataReported(0)
            For k = 0 To mDev.Md - 1
                If (mRep.Md And CInt(2 ^ k)) = 0 Then GoTo L8
                If badx(k) Is Nothing Then GoTo L8
                If badx(k).Count > 0 Then
                    ReDim DataReported(badx(k).Count - 1)
                    For j = 0 To badx(k).Count - 1
                        DataReported(j) = badx(k)(j).ToString & "h"
                    Next
                    ' Lists longer than ten show the first eight entries, then "..." and the last
                    ' one. Example: 12 entries show entries 1 to 8 and entry 12.
                    If badx(k).Count > 10 Then
                        bufh = String.Join(",", DataReported, 0, 8) & "..." & badx(k)(badx(k).Count - 1).ToString & "h."
                    Else
                        bufh = String.Join(",", DataReported) & "."
                    End If
                    If mAppIni.SkipBadBlockMode = 2 Then
                        ReportAlarm(k, "忽略芯片坏块数目共 " & badx(k).Count.ToString & "块: " & bufh, False)
                    Else
                        ReportAlarm(k, "跳过芯片坏块数目共 " & badx(k).Count.ToString & "块: " & bufh, False)
                    End If
                End If
L8:         Next
            For k = 0 To mDev.Md - 1
                If (mRep.Md And CInt(2 ^ k)) = 0 Then GoTo L40
                If amarky(k) Is Nothing Then GoTo L40
                If amarky(k).Count > 0 Then
                    ReDim DataReported(amarky(k).Count - 1)
                    For j = 0 To amarky(k).Count - 1
                        DataReported(j) = amarky(k)(j).ToString & "h"
                    Next
                    If amarky(k).Count > 10 Then
                        bufh = String.Join(",", DataReported, 0, 8) & "..." & amarky(k)(amarky(k).Count - 1).ToString & "h."
                    Else
                        bufh = String.Join(",", DataReported) & "."
                    End If
                    ReportAlarm(k, "标志芯片新坏块数目共 " & amarky(k).Count.ToString & "块: " & bufh, False)
                End If
L40:        Next
            If Not BlankBlocks Is Nothing Then
                If BlankBlocks.Count > 0 Then
                    ReDim DataReported(BlankBlocks.Count - 1)
                    For j = 0 To BlankBlocks.Count - 1
                        DataReported(j) = BlankBlocks(j).ToString & "h"
                    Next
                    If BlankBlocks.Count > 10 Then
                        bufh = String.Join(",", DataReported, 0, 8) & "..." & BlankBlocks(BlankBlocks.Count - 1).ToString & "h."
                    Else
                        bufh = String.Join(",", DataReported) & "."
                    End If
                    ReportAlarm("忽略空白块数目共 " & BlankBlocks.Count.ToString & "块: " & bufh, False)
                End If
            End If
            ReportSuccess(Lang("编程成功", "Program success"), Lang("编程器件成功", "Program device success."))
            Return True

        Catch ex As Exception
            If Not fsBuf Is Nothing Then fsBuf.Close()
            mRep.Md = 0 : ReportAlarm(ex.ToString, False)
            ReportError(Lang("编程错误", "Program Error"), Lang("编程器件错误", "Program device error") & "(EWP0FF)!")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For each adapter in wbsmd this erases the block, writes a zero-filled block and reads it
    ''' back to confirm the bad-block bytes. It returns the adapters marked successfully in wbrmd.
    ''' An adapter fails instead when the block lies in the good-block range or any step fails.
    ''' </summary>
    Private Function WriteNandBadBlockMark_MHF(ByVal addrBlock() As Long, ByVal wbsmd As Integer, ByRef wbrmd As Integer, ByRef bbNew() As ArrayList) As Boolean
        Try
            Dim i, k As Integer
            Dim iorw As gRes
            Dim widSize As Integer = 0
            Dim bwNand As Integer = mDev.BwNand(widSize)
            Dim SizePage As Integer = mDev.SizeNandPage(widSize)
            Dim SizeBlock As Integer = mDev.SizeNandBlock(widSize)
            Dim SizeBlockSum As Integer = mDev.SizeNandBlockSum(widSize)
            Dim SizeMain As Integer = mDev.SizeNandMain(widSize)
            Dim SizeSpare As Integer = mDev.SizeNandSpare(widSize)
            Dim PageInBlock As Integer = SizeBlock \ SizePage
            ' With no spare size given, 64 bytes are assumed below a 4096-byte main area and 128
            ' bytes otherwise. Example: main 2048 gives a page of 2112 and, with 64 pages, a block
            ' of 135168.
            If SizeSpare = 0 Then '------------090619
                If SizeMain < 4096 Then SizeSpare = 64 Else SizeSpare = 128
                SizePage = SizeMain + SizeSpare
                SizeBlock = SizePage * PageInBlock
            End If
            Dim DBz(SizeBlock - 1), DBz1(SizeBlock - 1), SBz(63) As Byte, SBz1(63) As Byte '2012.09.30 Option Base 0
            Dim AdrNand(mDev.Md - 1) As Long
            Dim mdTmp As Integer

            mdTmp = wbsmd
            SpiNandUnlock(mdTmp, False)

            wbrmd = 0
            For k = 0 To mDev.Md - 1
                i = (2 ^ k)
                If (mdTmp And i) = 0 Then Continue For
                If CheckBlockInGoodBlockRange(addrBlock(k)) Then
                    mdTmp = mdTmp And (255 - i) : mRep.Md = mRep.Md And (255 - i)
                    ReportError(k, Lang("编程错误", "Program Error"), Lang("逐块校验错误(EWB120)，位于[确保好块的区域]", "Verify error block-by-block(EWB120), located in [Good Blocks Area]") & ", block " & addrBlock(k).ToString & "(" & Hex(addrBlock(k)) & "h)")
                Else
                    ReportAlarm(k, Lang("逐块校验错误, 标志新坏块 ", "Verify error block-by-block, mark new bad block ") & addrBlock(k).ToString & "(" & Hex(addrBlock(k)) & "h)...", False)

                    ' Marking runs one adapter at a time, so each step must report exactly that
                    ' adapter's bit in Rmd.
                    clsDll.SetMd(i) : AdrNand(k) = addrBlock(k) * SizeBlock
                    iorw = clsDll.EraseNandBlock(addrBlock(k), 1, SizeBlock, SizePage, i, SBz1, SBz)
                    If isCancel(iorw, "ECM024") Then Return False
                    iorw = clsDll.WriteNand(DBz, AdrNand, SizeBlock, SizePage, i, mRep.Rmd)
                    If isCancel(iorw, "ECM025") Then Return False
                    If iorw <> gRes.NO_ERROR Or mRep.Rmd <> i Then
                        mdTmp = mdTmp And (255 - i) : mRep.Md = mRep.Md And (255 - i)
                        ReportError(k, Lang("编程错误", "Program Error"), Lang("编程器件错误", "Program Device Error") & "(EWB125), Block " & addrBlock(k).ToString & "(" & Hex(addrBlock(k)) & "h), Address " & Hex((addrBlock(k) * SizeBlock) \ (bwNand \ 8)) & "h(x" & bwNand.ToString & ")")
                    Else
                        ReDim DBz1(SizeBlock - 1)
                        iorw = clsDll.ReadNand(DBz1, AdrNand(k), SizeBlock, SizePage, i, mRep.Rmd)
                        If isCancel(iorw, "ECM026") Then Return False
                        If iorw <> gRes.NO_ERROR Or mRep.Rmd <> i Then
                            mdTmp = mdTmp And (255 - i) : mRep.Md = mRep.Md And (255 - i)
                            ReportError(k, Lang("编程错误", "Program Error"), Lang("编程器件错误", "Program Device Error") & "(EWB126), Block " & addrBlock(k).ToString & "(" & Hex(addrBlock(k)) & "h), Address " & Hex((addrBlock(k) * SizeBlock) \ (bwNand \ 8)) & "h(x" & bwNand.ToString & ")")
                        Else
                            ' The check reads the first spare byte of pages 0 and 1 (offsets
                            ' SizeMain and SizeMain + SizePage). The adapter fails only when both
                            ' of those bytes are nonzero.
                            If DBz1(SizeMain) <> 0 And DBz1(SizeMain + SizePage) <> 0 Then '确认坏块标志都是全0
                                mdTmp = mdTmp And (255 - i) : mRep.Md = mRep.Md And (255 - i)
                                ReportError(k, Lang("编程错误", "Program Error"), Lang("编程器件错误", "Program Device Error") & "(EWB128), Block " & addrBlock(k).ToString & "(" & Hex(addrBlock(k)) & "h), Address " & Hex((addrBlock(k) * SizeBlock) \ (bwNand \ 8)) & "h(x" & bwNand.ToString & ")")
                            Else
                                wbrmd = wbrmd Or i : bbNew(k).Add(Hex(addrBlock(k)))
                                ' Setting this entry makes the retry pass's bad-block lookup treat
                                ' the block as bad, so modes 0 and 1 move on to the next block.
                                mBBT(k * SizeBlockSum + addrBlock(k)) = 1 '----------------------Only Used For Erase-By-Block.
                            End If
                        End If
                    End If
                End If
            Next

            ' The function fails only once no adapter is left. Single adapter failures have
            ' already been reported.
            If mRep.Md = 0 Then ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program Device Failed") & "(EWB129)") : Return False
            ' Only adapters that were marked are passed back with the ini ECC setting.
            If wbrmd > 0 Then SpiNandUnlock(wbrmd, mAppIni.IntEccEnable)
            Return True

        Catch ex As Exception
            mRep.Md = 0
            ReportAlarm(ex.ToString, False)
            ReportError(Lang("编程错误", "Program Error"), Lang("编程器件错误", "Program device error") & "(EWB100)")
            Return False
        End Try
    End Function

#End Region

End Class
