Option Strict Off
Option Explicit On

Partial Friend Class ClassFlash

#Region "Define"


#End Region

#Region "Verify"

    ''' <summary>
    ''' Compares each partition's blocks on all selected sockets against the buffer image. Mode 2
    ''' ignores bad blocks in step with the buffer; modes 1 and 0 skip them and differ on a bad last
    ''' block. Failing sockets are cleared from mRep.Md, so on True it holds the sockets that
    ''' passed.
    ''' </summary>
    Private Function VerifyNand(ByVal AccessUserBlocks As Boolean, ByVal SpareDataWithEcc As Boolean) As Boolean '[通用]

        Dim PrevProg As Integer
        Dim P As Integer, PrevAd As Integer
        Dim TimeoutValue As Integer
        Dim Res As UP2013Module.ModuleDLL.gRes

        '------------以下参数必须根据客户自己的实际情况定义------------------------------------------------
        TimeoutValue = mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000
        Res = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, TimeoutValue)
        Res = clsDll.SetMd(mRep.Md)
        '--------------------------------------------------------
        If UCase(mDev.Types) = "NAND" Then Res = clsDll.SelectCeNand(0)
        '-------------------------------------------------------------------------------------
        Dim Ad As Integer
        Dim Prog As Integer
        Dim BufferBlock As Integer, CheckBlock As Integer, CheckBlockRA As Integer
        Dim BlockAddress(mDev.Md - 1) As Long
        Dim BlockAddressRA(mDev.Md - 1) As Long
        Dim BlockBadCount(mDev.Md - 1) As Long
        Dim BlockCount(mDev.Md - 1) As Integer

        Dim sBlockAddressError(0) As String
        Dim alBlockAdBad(mDev.Md - 1) As ArrayList
        Dim alBlockAdBadAlarm As ArrayList
        Dim SwByte As Integer, SwBit As Integer
        Dim ReadStream As System.IO.FileStream

        alBlockAdBadAlarm = New ArrayList
        For Ad = 0 To mDev.Md - 1
            alBlockAdBad(Ad) = New ArrayList
        Next

        SwByte = mAppIni.SwByte
        SwBit = mAppIni.SwBit
        ' StopBySwapBits forces SwBit to 0; SwByte is passed unchanged.
        If mAppIni.StopBySwapBits Then SwBit = 0

        Dim DeviceNo As Integer = 0, i As Integer, j As Integer
        Dim SizeNandPage As Integer
        Dim SizeNandMain As Integer
        Dim SizeNandSpare As Integer
        Dim SizeNandBlock As Integer
        Dim SizeNandBlockSum As Integer
        Dim LimitAddress As Long
        Dim BufferBlockSum As Integer
        Dim BufferSize As Integer
        Dim BwNand As Integer

        ' Geometry comes from device 0 and is used for every socket. Only Buffer0.buf is read, so
        ' all sockets are compared against one image.
        DeviceNo = 0
        BwNand = mDev.BwNand(DeviceNo)
        SizeNandMain = mDev.SizeNandMain(DeviceNo)
        SizeNandSpare = mDev.SizeNandSpare(DeviceNo)
        SizeNandPage = mDev.SizeNandPage(DeviceNo)
        SizeNandBlock = mDev.SizeNandBlock(DeviceNo)
        SizeNandBlockSum = mDev.SizeNandBlockSum(DeviceNo)
        BufferBlockSum = SizeNandBlock \ SizeNandPage
        BufferSize = SizeNandBlock
        '---------------------------------------------------------------
        ReportStart(Lang("正在校验", "Verifying"), Lang("正在校验器件", "Verifying device") & CalcAdNo(mRep.Md, False) & "," & SwBit.ToString & "/" & SwByte.ToString & " ...")
        '------------------------------------------------------------------------------------------
        ReadStream = New System.IO.FileStream(mOpt.BufferPath & "\Buffer" & DeviceNo.ToString & ".buf", System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
        ' The file is opened before the Try, so a failure to open it reaches the caller rather
        ' than the handler below.
        Try
            Dim TempString As String = ""
            Dim StartBlockAddress As Integer, EndBlockAddress As Integer, CheckBlockSum As Integer
            Dim PartType As Integer
            Dim ErrAllowBadBlocks As Integer
            Dim PartCount As Integer

            '------------------------------------------------------------------------------------------
            PartCount = mPart.Length \ 6
            For i = 0 To PartCount - 1
                StartBlockAddress = mPart(6 * i + 0)
                EndBlockAddress = mPart(6 * i + 1)
                CheckBlockSum = mPart(6 * i + 2)
                PartType = mPart(6 * i + 3)
                ErrAllowBadBlocks = mPart(6 * i + 4)

                ' When BadBlockMaxByPart is set, the ini value for this partition replaces the
                ' limit from mPart.
                If mAppIni.BadBlockMaxByPart Then ErrAllowBadBlocks = mAppIni.BadBlockMaxCoundByPart(i)

                BufferBlock = mPart(6 * i + 5)

                '校验应该校验 通过 跳过坏块 后的实际好块数(需检验实际好块数)

                If CheckBlockSum = 0 Then
                    ReportAlarm("Skip blank partition " & (i + 1).ToString, False)
                    Continue For
                End If

                P = 0
                ' Bad-block counts reset for each partition, so ErrAllowBadBlocks is a
                ' per-partition limit. alBlockAdBad is never reset, so it collects every
                ' partition's bad blocks. The error text shows both counts, and the Count = 3
                ' alarm fires once per run.
                For Ad = 0 To mDev.Md - 1
                    BlockCount(Ad) = 0
                    BlockAddress(Ad) = StartBlockAddress
                    ' CLng keeps the byte offset from overflowing Integer. Block 16384 × 135168
                    ' bytes is about 2.2e9, which is above 2^31.
                    BlockAddressRA(Ad) = CLng(StartBlockAddress) * SizeNandBlock
                Next

                Do
                    ' Progress is the buffer position over the chip's block count, capped at 100.
                    ' Buffer block 512 of 2048 shows 25.
                    Prog = CInt(BufferBlock * 100 / SizeNandBlockSum)
                    If Prog > 100 Then Prog = 100
                    If PrevProg <> Prog Then
                        PrevProg = Prog
                        mRep.Prog = Prog
                        Report()
                    End If

                    ' Ad is rebuilt from mRep.Md every round. Clearing a bit in Ad only leaves the
                    ' socket out of this round's compare. Clearing it in mRep.Md drops the socket
                    ' for the rest of the run.
                    Ad = mRep.Md
                    If mAppIni.SkipBadBlockMode = 2 Then '忽略坏块
                        For DeviceNo = 0 To mDev.Md - 1   '针对所有选中的Address
                            PrevAd = 2 ^ DeviceNo
                            If (Ad And PrevAd) <> 0 Then
                                If BlockAddress(DeviceNo) >= SizeNandBlockSum Then
                                    Ad = Ad And (255 - PrevAd)
                                    Continue For
                                End If
                                CheckBlockRA = BlockAddress(DeviceNo)    '检查到的块号
                                BlockAddressRA(DeviceNo) = CLng(CheckBlockRA) * SizeNandBlock
                                ' mBBT holds one row of SizeNandBlockSum entries per socket, where
                                ' nonzero means bad. For socket 2 with 2048 blocks, block 5 reads
                                ' entry 4101.
                                If mBBT(DeviceNo * SizeNandBlockSum + CheckBlockRA) > 0 Then   '是坏块
                                    ' VB binds And tighter than Xor, so this is (Ad And &HFF) Xor
                                    ' PrevAd. The enclosing If guarantees the bit is set, so the
                                    ' Xor clears it. That drops the socket from this round only;
                                    ' mRep.Md still keeps it.
                                    Ad = Ad And &HFF Xor PrevAd
                                    BlockCount(DeviceNo) += 1
                                    alBlockAdBad(DeviceNo).Add(Hex(CheckBlockRA))
                                    If mRep.MassMode Then
                                        SaveLogSite(mRep.AppId, "适配器#" & (DeviceNo + 1).ToString & ": " & "忽略坏块, 在块 " & CheckBlockRA & "(" & Hex(CheckBlockRA) & "h).")
                                    Else
                                        SaveLogNormal("适配器#" & (DeviceNo + 1).ToString & ": " & "忽略坏块, 在块 " & CheckBlockRA & "(" & Hex(CheckBlockRA) & "h).")
                                    End If
                                    If alBlockAdBad(DeviceNo).Count = 3 Then ReportAlarm(DeviceNo, "忽略坏块, 在块 " & alBlockAdBad(DeviceNo)(0).ToString & "h," & alBlockAdBad(DeviceNo)(1).ToString & "h," & alBlockAdBad(DeviceNo)(2).ToString & "h...", False)
                                End If

                                If BlockCount(DeviceNo) > ErrAllowBadBlocks Then     '超过约定的坏块数目
                                    Ad = Ad And (255 - PrevAd)
                                    ' The masks use 255, so only sockets 0 to 7 fit. And (255 -
                                    ' PrevAd) clears the bit whether or not it is already clear.
                                    mRep.Md = mRep.Md And (255 - PrevAd)
                                    ReportError(DeviceNo, "校验错误", "校验错误(EVP043), 在块 " & CheckBlockRA.ToString & "(" & Hex(CheckBlockRA) & "h), 坏块超限" & "(" & BlockCount(DeviceNo) & "/" & alBlockAdBad(DeviceNo).Count & ">" & ErrAllowBadBlocks.ToString & ")!")
                                    ' If this was the last socket, close the buffer file and fail
                                    ' the whole verify. The same pattern follows every drop below.
                                    If mRep.Md = 0 Then
                                        ReadStream.Close()
                                        mRep.Md = 0
                                        ReportError(Lang("校验失败", "Verify Failed"), Lang("校验器件失败", "Verify device failed") & "(EVP044)")
                                        Return False
                                    End If
                                    Continue For
                                End If
                            End If
                        Next
                    Else '跳过坏块
                        For DeviceNo = 0 To mDev.Md - 1
                            PrevAd = 2 ^ DeviceNo
                            If (Ad And PrevAd) <> 0 Then
                                ' Skip mode searches forward from the current chip block to the
                                ' partition end for the first good block. Every bad block passed
                                ' counts against the limit. The chip block then runs ahead of
                                ' BufferBlock by the number skipped.
                                For CheckBlock = BlockAddress(DeviceNo) To EndBlockAddress
                                    If mBBT(DeviceNo * SizeNandBlockSum + CheckBlock) = 0 Then
                                        BlockAddress(DeviceNo) = CheckBlock
                                        BlockAddressRA(DeviceNo) = CLng(CheckBlock) * SizeNandBlock
                                        Exit For
                                    Else
                                        BlockCount(DeviceNo) += 1
                                        alBlockAdBad(DeviceNo).Add(Hex(CheckBlock))
                                        If mRep.MassMode Then
                                            SaveLogSite(mRep.AppId, "适配器#" & (DeviceNo + 1).ToString & ": " & "跳过坏块, 在块 " & CheckBlock & "(" & Hex(CheckBlock) & "h/0x" & Hex(CheckBlock * mDev.SizeNandBlock(0)) & ")." & "")
                                        Else
                                            SaveLogNormal("适配器#" & (DeviceNo + 1).ToString & ": " & "跳过坏块, 在块 " & CheckBlock & "(" & Hex(CheckBlock) & "h/0x" & Hex(CheckBlock * mDev.SizeNandBlock(0)) & ")." & "")
                                        End If

                                        If alBlockAdBad(DeviceNo).Count = 3 Then ReportAlarm(DeviceNo, "跳过坏块, 在块 " & alBlockAdBad(DeviceNo)(0).ToString & "h," & alBlockAdBad(DeviceNo)(1).ToString & "h," & alBlockAdBad(DeviceNo)(2).ToString & "h...", False)

                                        If BlockCount(DeviceNo) > ErrAllowBadBlocks Then   '超过约定的坏块数目
                                            Ad = Ad And &HFF Xor PrevAd
                                            mRep.Md = mRep.Md And (255 - PrevAd)
                                            ReportError(DeviceNo, "校验错误", "校验错误(EVP003), 在块 " & CheckBlock.ToString & "(" & Hex(CheckBlock) & "h), 所在分区" & (i + 1).ToString & " 坏块超限" & "(" & BlockCount(DeviceNo) & "/" & alBlockAdBad(DeviceNo).Count & ">" & ErrAllowBadBlocks.ToString & ")!")
                                            If mRep.Md = 0 Then
                                                ReadStream.Close()
                                                mRep.Md = 0
                                                ReportError(Lang("校验失败", "Verify Failed"), Lang("校验器件失败", "Verify device failed") & "(EVP004)")
                                                Return False
                                            End If
                                            Exit For

                                        End If

                                        '末块是坏块时，可继续切换到,此块继续测试
                                        If CheckBlock = EndBlockAddress Then
                                            If mAppIni.SkipBadBlockMode = 1 Then '不切换
                                                Ad = Ad And &HFF Xor PrevAd
                                                mRep.Md = mRep.Md And (255 - PrevAd)
                                                ReportError(DeviceNo, "校验错误", "校验错误(EVP013), 在块 " & CheckBlock.ToString & "(" & Hex(CheckBlock) & "h), 芯片所在分区" & (i + 1).ToString & " 末块(" & Hex(CheckBlock) & "h)为坏块, 已没空闲块校验数据块(" & Hex(BufferBlock) & "h)!")
                                                If mRep.Md = 0 Then
                                                    ReadStream.Close()
                                                    mRep.Md = 0
                                                    ReportError(Lang("校验失败", "Verify Failed"), Lang("校验器件失败", "Verify device failed") & "(EVP044)")
                                                    Return False
                                                End If
                                                Exit For
                                            ElseIf mAppIni.SkipBadBlockMode = 0 Then '进入实际坏块的保留区(末尾)
                                                ' Mode 0 keeps the socket only while the partition's
                                                ' good-block count plus the bad blocks met so far
                                                ' fit in mDBT_Count. For example, 100 + 3 > 102
                                                ' fails it.
                                                If CheckBlockSum + BlockCount(DeviceNo) > mDBT_Count Then
                                                    Ad = Ad And &HFF Xor PrevAd
                                                    mRep.Md = mRep.Md And (255 - PrevAd)
                                                    ReportError(DeviceNo, "校验错误", "校验错误(EVP023), " &
                                                                "在块 " & CheckBlock.ToString & "(" & Hex(CheckBlock) & "h), " &
                                                                "末块(" & Hex(CheckBlock) & "h)为坏块，并且坏块数目共 " & alBlockAdBad(DeviceNo).Count.ToString & "块, " &
                                                                "已没空闲块校验有效数据块(共 " & mDBT_Count.ToString & "块)" & "!")
                                                    If mRep.Md = 0 Then
                                                        ReadStream.Close()
                                                        mRep.Md = 0
                                                        ReportError(Lang("校验失败", "Verify Failed"), Lang("校验器件失败", "Verify device failed") & "(EVP024)")
                                                        Return False
                                                    End If
                                                End If
                                                Ad = Ad And (255 - PrevAd)
                                            End If
                                            Exit For '跳过检查下一块 

                                        Else '不是最终末块,是分区的待下一块
                                            ' When StopByGoodBlocks is set, a bad block inside
                                            ' GoodBlockStart(0)..GoodBlockEnd(0) fails the socket.
                                            ' A bad last block is handled in the branch above
                                            ' instead.
                                            If mAppIni.StopByGoodBlocks And (CheckBlock >= (mAppIni.GoodBlockStart(0)) And CheckBlock <= (mAppIni.GoodBlockEnd(0))) Then
                                                Ad = Ad And &HFF Xor PrevAd
                                                mRep.Md = mRep.Md And (255 - PrevAd)
                                                ReportError(DeviceNo, "校验错误", "校验错误(EVP001), 在块 " & CheckBlock.ToString & "(" & Hex(CheckBlock) & "h), 位于 [必须保证好块的区域]!")
                                                If mRep.Md = 0 Then
                                                    ReadStream.Close()
                                                    mRep.Md = 0
                                                    ReportError(Lang("校验失败", "Verify Failed"), Lang("校验器件失败", "Verify device failed") & "(EVP002)")
                                                    Return False
                                                End If
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next
                                ' The loop runs past its end only when the socket's position was
                                ' already beyond EndBlockAddress. The socket then sits out this
                                ' round without failing.
                                If CheckBlock > EndBlockAddress Then
                                    Ad = Ad And &HFF Xor PrevAd
                                    If Ad = 0 Then Exit For
                                End If
                            End If
                        Next
                    End If

                    If Ad > 0 Then
                        ' This is the byte offset of the block in the buffer file. The same image
                        ' offset is compared on every selected socket, each at its own chip
                        ' address in BlockAddressRA.
                        LimitAddress = CLng(BufferBlock) * SizeNandBlock
                        Res = clsDll.VerifyNand(ReadStream, LimitAddress, BlockAddressRA, SizeNandBlock, SizeNandPage, Ad, mRep.Rmd, SwBit, SwByte)
                        If IsCancel(Res, "ECM030") Then ReadStream.Close() : Return False
                        ' Any non-OK result other than a cancel fails every socket at once, unlike
                        ' a single socket's compare mismatch.
                        If Res <> UP2013Module.ModuleDLL.gRes.ResOK Then
                            ReadStream.Close()
                            mRep.Md = 0
                            ReportError(Lang("校验失败", "Verify Failed"), Lang("校验器件失败", "Verify device failed") & "(EWP005), " & "Buffer block " & BufferBlock.ToString & "(" & Hex(BufferBlock) & "h), Address " & Hex(BufferBlock * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) & "h" & "(x" & mDev.BwNand(0).ToString & ").")
                            Return False
                        End If

                        For DeviceNo = 0 To mDev.Md - 1
                            PrevAd = 2 ^ DeviceNo
                            If (Ad And PrevAd) <> 0 Then
                                ' Sockets whose bit comes back set in mRep.Rmd passed this block;
                                ' the rest are dropped.
                                If (mRep.Rmd And PrevAd) > 0 Then
                                Else
                                    mRep.Md = mRep.Md And (255 - PrevAd)
                                    ReportError(DeviceNo, "校验错误", "校验错误(EVP006), " & "在块 " & BlockAddress(DeviceNo).ToString & "(" & Hex(BlockAddress(DeviceNo)) & "h), " &
                                                "地址" & Hex(BlockAddress(DeviceNo) * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) & "h" & "(x" & mDev.BwNand(0).ToString & "). " & "bufferblock=" & Hex(BufferBlock) & "h 0x" & Hex(BufferBlock * mDev.SizeNandBlock(0)))
                                    If mRep.Md = 0 Then
                                        ReadStream.Close()
                                        mRep.Md = 0
                                        ReportError(Lang("校验失败", "Verify Failed"), Lang("校验器件失败", "Verify device failed") & "(EVP007)")
                                        Return False
                                    End If
                                End If
                            End If
                        Next
                    End If

                    P += 1
                    ' P counts rounds, not verified blocks. In ignore mode a bad block still uses
                    ' up a round, so the partition ends after CheckBlockSum rounds whether or not
                    ' every socket compared a block in each.
                    If P = CheckBlockSum Then Exit Do  '数量追踪 已校验完分区内有效块数量，退出
                    BufferBlock += 1  '缓冲的下一block
                    For DeviceNo = 0 To mDev.Md - 1
                        ' Sockets dropped from mRep.Md stop advancing. Sockets only cleared from
                        ' Ad this round, such as on an ignored bad block, still advance with the
                        ' others.
                        If (mRep.Md And 2 ^ DeviceNo) = 0 Then Continue For  '只有由于校验错误才会mRep.Md置0
                        '本device完成一个block,推进一个块的阶段指针⭐
                        BlockAddress(DeviceNo) += 1
                        PrevAd = 2 ^ DeviceNo
                        If BlockAddress(DeviceNo) >= SizeNandBlockSum Then
                            ' In mode 1, a socket moving past the chip's last block fails every
                            ' socket.
                            If mAppIni.SkipBadBlockMode = 1 Then
                                ReadStream.Close()
                                mRep.Md = 0
                                ReportError(Lang("校验失败", "Verify Failed"), Lang("校验器件失败", "Verify device failed") & "(EVP008)")
                                Return False
                            Else
                                Ad = Ad And (255 - PrevAd)
                                If Ad = 0 Then Exit Do
                            End If
                        End If
                    Next
                Loop
            Next
            ReadStream.Close()
            ' The summary covers only sockets still in mRep.Md, and each list spans all
            ' partitions.
            For DeviceNo = 0 To mDev.Md - 1
                If (mRep.Md And 2 ^ DeviceNo) = 0 Then Continue For
                If alBlockAdBad(DeviceNo) IsNot Nothing Then
                    If alBlockAdBad(DeviceNo).Count > 0 Then
                        ReDim sBlockAddressError(alBlockAdBad(DeviceNo).Count - 1)
                        For j = 0 To alBlockAdBad(DeviceNo).Count - 1
                            sBlockAddressError(j) = alBlockAdBad(DeviceNo)(j).ToString + "h"
                        Next
                        Dim tBadString As String
                        ' More than ten bad blocks are shortened to the first eight, "..." and the
                        ' last. Twelve bad blocks give eight entries, then the twelfth.
                        If alBlockAdBad(DeviceNo).Count > 10 Then
                            tBadString = String.Join(",", sBlockAddressError, 0, 8) & "..." & alBlockAdBad(DeviceNo)(alBlockAdBad(DeviceNo).Count - 1).ToString + "h."
                        Else
                            tBadString = String.Join(",", sBlockAddressError) & "."
                        End If
                        If mAppIni.SkipBadBlockMode = 2 Then
                            ReportAlarm("适配器#" & (DeviceNo + 1).ToString & ": " & "忽略芯片坏块数目共 " &
                                        alBlockAdBad(DeviceNo).Count.ToString & "块: " & tBadString, False)
                        Else
                            ReportAlarm("适配器#" & (DeviceNo + 1).ToString & ": " & "跳过芯片坏块数目共 " &
                                        alBlockAdBad(DeviceNo).Count.ToString & "块: " & tBadString, False)
                        End If
                    End If
                End If
            Next

            ReportSuccess(Lang("校验成功", "Verify success"), Lang("校验器件成功", "Verify device success."))
            Return True

        Catch ex As Exception
            If ReadStream IsNot Nothing Then ReadStream.Close()
            mRep.Md = 0
            ReportAlarm(ex.ToString, False)
            ReportError(Lang("校验错误", "Verify Error"), Lang("校验器件错误", "Verify device error") & "(EVP0FF)!")
            Return False
        End Try

    End Function

#End Region

End Class
