' Erases, blank-checks and verifies NAND devices on several sockets, and keeps the bad-block table
' mBBT in step with what the hardware reports. mBBT is one flat array with socket x's blocks
' starting at x * SizeNandBlockSum(0), and a nonzero entry marks a bad block. mRep.Md is the
' bitmask of active sockets, where bit x equals 2^x. Every routine here drops a socket's bit when
' that socket fails, and stops once the mask reaches zero. Each hardware pass first calls
' SetTimeout and SetMd, and for NAND also SelectCeNand(0). EraseNand rebuilds mBBT and then hands
' its lists to CheckNandBadBlockOverrunByMd, while CheckNandBadBlockLast compares the device's
' markers against the mBBT already held.
Imports UP2013Module
Imports UP2013Module.ModuleDLL
Imports UP2013Module.ModuleFunc
Imports UP2013Module.ModuleReg
Imports UP2013DLL
Imports PrjFunc = GALNEVIA.modPrj.PrjFunc

Partial Class ClassFlash



#Region "Nand检测坏块"

    ''' <summary>
    ''' 检测Nand坏块 ECB
    ''' </summary>
    ''' <returns></returns>
    Private Function CheckNandBadBlockLast() As Boolean

        ' Holds the last percentage sent to Report, so the display refreshes only when the
        ' whole-number percentage changes.
        Dim PrgOld As Integer

        Try

            ReportStart(Lang("校验器件", "Verify device"), Lang("正在校验芯片备用区域", "Check the device spare") & CalcAdNo(mRep.Md, False) & " ....")

            ' The timeout grows with socket 0's block size and adds a fixed margin.
            Dim ovtTime As Integer = mOpt.PulseNand * mDev.SizeNandBlock(0) / 20000 + 3000
            Dim res As gRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, ovtTime)                                  '设置编程和等待时间
            res = clsDll.SetMd(mRep.Md)

            If UCase(mDev.types) = "NAND" Then                                                                              '选择芯片
                res = clsDll.SelectCeNand(0)
            End If

            Dim x1, x2, xa, xb, x3, md As Integer
            ' Sized for up to eight sockets, but lists are created only for the first mDev.Md
            ' sockets.
            Dim badNum() As Long = New Long(7) {}
            Dim BufferLast(63) As Byte
            Dim bbList(7) As ArrayList

            For x1 = 0 To mDev.Md - 1
                bbList(x1) = New ArrayList
            Next

            ' Passed to the DLL as the position of the bad-block marker inside each block.
            Dim addr As Integer = mAppIni.BadBlockMarkAddr

            xa = 0
            Dim bw As Integer = mDev.BwNand(xa)                                                                             '获取芯片参数
            Dim sizeMain As Integer = mDev.SizeNandPage(xa)
            Dim sizeBlock As Integer = mDev.SizeNandBlock(xa)
            Dim sizeBlockSum As Integer = mDev.SizeNandBlockSum(xa)
            ' The page count is taken before the small-page correction, so the corrected block
            ' keeps it. For example, 512-byte pages in a 16384-byte block give 32 pages; with no
            ' spare area the page becomes 576 and the block becomes 576 * 32 = 18432.
            Dim blockPage As Integer = sizeBlock / sizeMain                                                                 '计算每个块包含的页数
            If mDev.SizeNandSpare(xa) = 0 Then                                                                              '旧式小页器件校正
                sizeMain += 64
                sizeBlock = sizeMain * blockPage
            End If

            ' Uses the same layout as mBBT and records which blocks the device itself reports as
            ' bad.
            Dim tmpData(mDev.SizeNandBlockSum(0) * 8 - 1) As Byte
            For x1 = 0 To mDev.Md - 1
                ' md is this socket's bit, and SetMd(md) limits the DLL call to this one socket.
                md = 2 ^ x1
                If (mRep.Md And md) = 0 Then Continue For
                res = clsDll.SetMd(md)

                ' The scan asks for 64 blocks per call, to match the 64-byte BufferLast, which
                ' gets one result byte per block.
                x3 = 64
                Dim max As Integer = sizeBlockSum - 1
                For x2 = 0 To max Step x3

                    ' Progress counts the end of the current chunk. With 1000 blocks, the first
                    ' chunk reports (0 + 64) * 100 \ 1000 = 6.
                    xa = (x2 + x3) * 100 \ sizeBlockSum
                    If PrgOld <> xa Then
                        PrgOld = xa
                        mRep.Prog = xa
                        Report()
                    End If

                    ' Shortens the final chunk so it stops at the last block. With max = 999 and
                    ' x2 = 960, x3 becomes 999 - 960 + 1 = 40.
                    If x2 + x3 > max Then x3 = max - x2 + 1
                    BufferLast = New Byte(63) {}
                    res = clsDll.CheckNandBadBlock(x2, x3, bw, sizeBlock, sizeMain, addr, md, BufferLast)
                    ' A cancel ends the check at once; any other result that is not OK clears
                    ' every socket and fails.
                    If isCancel(res, "ECV015") Then Return False
                    If res <> gRes.OK Then
                        mRep.Md = 0
                        ReportError(Lang("操作停止", "Opreation stop"), Lang("校验芯片失败", "Verify chip fails") & AddError(ErrorStruct.ECV))
                        Return False
                    End If


                    For xb = 0 To x3 - 1
                        badNum(x1) = x2 + xb
                        ' A block counts as bad when this socket's bit is clear in its result
                        ' byte.
                        If (BufferLast(xb) And md) = 0 Then
                            tmpData(x1 * sizeBlockSum + badNum(x1)) = 1
                            bbList(x1).Add(Hex(badNum(x1)))
                        End If

                    Next

                Next

                ' Cross-checks in both directions. A block marked in mBBT that the device reports
                ' as good gives ECV04, and a block the device reports as bad that mBBT lacks gives
                ' ECV06.
                For x2 = 0 To sizeBlockSum - 1
                    If mBBT(x1 * sizeBlockSum + x2) > 0 Then
                        If tmpData(x1 * sizeBlockSum + x2) = 0 Then
                            ' 255 - md clears only this socket's bit. For example, Md = 7 with md
                            ' = 2 gives 7 And 253 = 5. The other sockets keep running.
                            mRep.Md = mRep.Md And (255 - md)
                            mRep.Info = "        适配器#" & (x1 + 1).ToString & ": 操作停止(ECV04)! 检测到数据异常, 在块 " & x2 & "(" & Hex(x2) & "h)"
                            mRep.Log = mRep.Info
                            mRep.Tip(x1) = mRep.Info
                            mRep.Res(x1) = gRes.BadFact
                            mRep.Color = gColor.ColorBad
                            Report()
                            If mRep.Md = 0 Then
                                ReportError(Lang("操作停止", "Opreation stop"), Lang("校验坏块失败", "Verify chip fails") & AddError(ErrorStruct.ECV))
                                Return False
                            End If
                        End If
                    Else
                        If tmpData(x1 * sizeBlockSum + x2) > 0 Then
                            mRep.Md = mRep.Md And (255 - md)
                            mRep.Info = "        适配器#" & (x1 + 1).ToString & ": 操作停止(ECV06)! 检测到数据异常, 在块 " & x2 & "(" & Hex(x2) & "h)"
                            mRep.Log = mRep.Info
                            mRep.Tip(x1) = mRep.Info
                            mRep.Res(x1) = gRes.BadFact
                            mRep.Color = gColor.ColorBad
                            Report()
                            If mRep.Md = 0 Then
                                ReportError(Lang("操作停止", "Opreation stop"), Lang("校验芯片失败 ", "Verify chip fails") & AddError(ErrorStruct.ECV))
                                Return False
                            End If
                        End If
                    End If


                Next


            Next

            ' Reached once every socket has been scanned, even if some sockets were dropped along
            ' the way.
            ReportSuccess(Lang("校验完成", "Verify Success"), Lang("校验芯片完成", "Verify device success"))
            Return True

        Catch ex As Exception
            ' Any exception clears all sockets before the error is reported.
            mRep.Md = 0
            ReportError(Lang("校验失败", "Verify Fail"), Lang("校验芯片失败", "Verify chip fails") & AddError(ErrorStruct.ECV, False) & vbCrLf & ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' 空片检测第一页
    ''' </summary>
    ''' <returns></returns>
    Private Function CheckNandBadBlockMdByPage0() As Boolean


        ReportStart(Lang("检测坏块", "Detect bad blocks"), Lang("正在检测坏块", "Be detecting bad blocks") & CalcAdNo(mRep.Md, False) & " ......")

        Dim ovtTime As Integer = mOpt.PulseNand * mDev.SizeNandBlock(0) / 20000 + 3000
        Dim res As gRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, ovtTime)                                  '设置编程和等待时间
        res = clsDll.SetMd(mRep.Md)

        If UCase(mDev.types) = "NAND" Then                                                                              '选择芯片
            res = clsDll.SelectCeNand(0)
        End If

        Dim AddTmp, xa, x2, x3, md As Integer
        Dim PrgT, PrgOld, xs As Integer
        Dim AddSB As Long
        ' Both arrays have one entry per socket and always hold the same block. AddSize keeps the
        ' block number for messages, and AddBase keeps its byte address.
        Dim AddSize(mDev.Md - 1), AddBase(mDev.Md - 1) As Long                                                          '更新过程的基地址和大小
        Dim dat As Integer

        Dim bbList(mDev.Md - 1) As ArrayList
        Dim badList As New ArrayList
        For x2 = 0 To mDev.Md - 1
            bbList(x2) = New ArrayList
        Next

        Try
            ' xa is still 0 here, so the geometry of socket 0 is used for every socket.
            Dim bw = mDev.BwNand(xa)                                                                                    '获取芯片参数
            Dim sizeMain = mDev.SizeNandMain(xa)
            Dim sizeSpare = mDev.SizeNandSpare(xa)
            Dim sizePage = mDev.SizeNandPage(xa)
            Dim sizeBlock = mDev.SizeNandBlock(xa)
            Dim sizeBlockSum = mDev.SizeNandBlockSum(xa)

            dat = 0
            AddTmp = 0
            ' Starts at a value that differs from the first computed percentage of 0, so the first
            ' pass reports whenever the device has more than one block.
            PrgT = sizeBlockSum - 1

            AddSB = 0
            For x2 = 0 To mDev.Md - 1
                AddSize(x2) = AddTmp
                AddBase(x2) = AddTmp * sizeBlock                                                                            '起始地址
            Next

            Do

                ' The / division is floating point and the result is rounded into the Integer.
                PrgOld = AddSB * 100 / sizeBlockSum                                                                         '计算芯片进度
                If PrgT <> PrgOld Then
                    PrgT = PrgOld
                    mRep.Prog = PrgOld
                    Report()
                End If

                ' xs is a copy of the active mask. After BlankNand, a socket in xs whose bit is
                ' missing from mRep.Rmd is treated as failing the blank check.
                xs = mRep.Md
                Dim swapBits = mAppIni.SwBit
                ' With StopBySwapBits set, zero is sent as the swap-bit count.
                If mAppIni.StopBySwapBits Then swapBits = 0
                res = clsDll.BlankNand(AddBase, sizeBlock, sizePage, xs, mRep.Rmd, swapBits, mAppIni.SwByte)             '空片检查
                If isCancel(res, "ECM019") Then Return False
                If res <> gRes.OK Then
                    ' The address divides the byte offset by the bus width in bytes. For example,
                    ' block 3 with 131072-byte blocks on a x16 part gives 393216 \ 2 = 196608.
                    ReportError(Lang("查空失败", "Blank-check Failed"), Lang("查空失败(EBC05)", "Blank-check fails(EBC05)") & ", " & Lang("在缓冲区块 ", "in buffer block ") & AddSB.ToString & "(" & Hex(AddSB) & "h), " & Lang("地址 ", "address ") & Hex(AddSB * sizeBlock \ (bw \ 8)) & "h(x" & bw.ToString & ").")
                    Return False
                End If

                For x2 = 0 To mDev.Md - 1

                    xa = 2 ^ x2
                    If (xs And xa) = 0 Then Continue For

                    If (mRep.Rmd And xa) > 0 Then Continue For

                    ' Drops only the failing socket; the routine ends only when no socket remains.
                    mRep.Md = mRep.Md And (255 - xa)
                    ReportError(x2, Lang("查空错误", "Blank-check Error"), Lang("适配器#", "Socket #") & (x2 + 1).ToString & ": " & Lang("查空错误(EBC06)", "Blank-check error(EBC06)") & ", " & Lang("在块 ", "in block ") & AddSize(x2).ToString & "(" & Hex(AddSize(x2)) & "h)" & Lang(", 地址", ", address ") & Hex(AddSize(x2) * sizeBlock \ (bw \ 8)) & "h(x" & bw.ToString & ")")
                    If mRep.Md = 0 Then
                        ReportError(Lang("查空失败", "Blank-check Failed"), Lang("查空失败(EBC07)", "Blank-check fails(EBC07)"))
                        Return False
                    End If

                Next

                ' dat and AddSB both count checked blocks, so the loop ends after block
                ' sizeBlockSum - 1.
                dat += 1

                If dat = sizeBlockSum Then Exit Do

                AddSB += 1
                If AddSB = sizeBlockSum Then Exit Do

                ' Moves every socket to the next block, for example block 5 with 131072-byte
                ' blocks gives address 655360.
                For x2 = 0 To mDev.Md - 1
                    AddSize(x2) = AddSB
                    AddBase(x2) = AddSB * sizeBlock
                Next

            Loop

            For x2 = 0 To mDev.Md - 1
                ' Only sockets that are still active get a bad-block summary.
                If (mRep.Md And (2 ^ x2)) = 0 Then Continue For
                If bbList(x2) Is Nothing Then Continue For
                If bbList(x2).Count > 0 Then

                    Dim sID(bbList(x2).Count - 1) As String
                    For x1 = 0 To bbList(x2).Count - 1
                        sID(x1) = bbList(x2)(x1).ToString + "h"
                    Next

                    Dim ss As String
                    ' Long lists keep the first BadBlockMaxCound entries and then the last one.
                    ' With a maximum of 3 and entries 1,2,3,5,7, the text is "1h,2h,3h...7h.".
                    If bbList(x2).Count > mAppIni.BadBlockMaxCound Then
                        ss = String.Join(",", sID, 0, mAppIni.BadBlockMaxCound) & "..." & bbList(x2)(bbList(x2).Count - 1).ToString & "h."
                    Else
                        ss = String.Join(",", sID) & "."
                    End If

                    ReportAlarm(Lang("适配器#", "Socket #") & (x2 + 1).ToString & ": " & Lang("跳过芯片坏块数目共 ", "Total bad blocks skipped: ") & bbList(x2).Count.ToString & Lang("块: ", ": ") & ss, False)
                End If
            Next

            ReportSuccess(Lang("查空成功", "Blank-check Success"), Lang("查空整片器件成功", "Blank-check device success."))
            Return True

        Catch ex As Exception
            ' Reports the exception, then returns False with every socket cleared.
            mRep.Md = 0
            ReportError(Lang("查空失败", "Blank-check Failed"), Lang("查空失败", "Blank-check fails") & vbCrLf & ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns True when the option is off or socket d has no marked block in the guaranteed-good
    ''' range. Otherwise it returns False with bbNum holding a hex list. bbNum is left untouched
    ''' when the option is off.
    ''' </summary>
    Private Function CheckGoodBlockOn(ByVal d As Integer, ByRef bbNum As String) As Boolean

        If Not mAppIni.StopByGoodBlocks Then Return True

        bbNum = ""
        Dim x2, bbn As Integer
        bbn = 0
        ' The range always comes from index 0 of GoodBlockStart and GoodBlockEnd, whatever the
        ' socket.
        For x2 = mAppIni.GoodBlockStart(0) To mAppIni.GoodBlockEnd(0)
            If mBBT(d * mDev.SizeNandBlockSum(0) + x2) > 0 Then
                bbNum &= Hex(x2) & ","
                bbn += 1
                ' Stops collecting once the count passes BadBlockMaxCound, so the list holds at
                ' most that many plus one entries.
                If bbn > mAppIni.BadBlockMaxCound Then
                    Exit For
                End If
            End If
        Next

        If bbn > 0 Then
            ' Swaps the trailing comma for a period, so "1A,3F," becomes "1A,3F.".
            bbNum = Left(bbNum, bbNum.Length - 1) & "."
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' smd selects the sockets to examine. bbCheck chooses between reporting all bad blocks and
    ''' reporting blocks newly bad after erase. bbAll holds each socket's hex block list.
    ''' </summary>
    Private Function CheckNandBadBlockOverrunByMd(ByVal smd As Integer, ByVal bbCheck As Boolean, ByVal bbAll() As ArrayList) As Boolean

        Try


            Dim sshow = ""
            Dim bbN As Integer

            Dim s As String, smds() As String, x2, xi, xs As Integer
            Dim bb2Num As Integer = 0
            For xs = 0 To mDev.Md - 1
                xi = 2 ^ xs
                If (smd And xi) = 0 Then Continue For

                ' When reporting all bad blocks, sockets with an empty list are gathered into one
                ' combined "no bad blocks" message.
                If bbCheck Then
                    If bbAll(xs).Count = 0 Then
                        sshow &= "#" & (xs + 1).ToString & ", "
                        Continue For
                    End If
                    bbN = bbAll(xs).Count - 1
                    ReDim smds(bbN)                                                                                         '组合坏块提示
                    For x2 = 0 To bbN
                        smds(x2) = bbAll(xs)(x2).ToString + "h"
                    Next
                    If bbAll(xs).Count > mAppIni.BadBlockMaxCound Then
                        ' Unlike the blank-check summary, the truncated text ends with "..." only,
                        ' without the last entry.
                        s = String.Join(",", smds, 0, mAppIni.BadBlockMaxCound) & "..."
                    Else
                        s = String.Join(",", smds) & "."
                    End If
                    ReportAlarm(xs, Lang("检测到芯片坏块数目共 " & bbAll(xs).Count.ToString & "块: ", "Total " & bbAll(xs).Count.ToString & " bad blocks detected, and in the block: ") & s, False)
                Else
                    If bbAll(xs).Count > 0 Then
                        bbN = bbAll(xs).Count - 1
                        ReDim smds(bbN)                                                                                     '组合坏块提示
                        For x2 = 0 To bbN
                            smds(x2) = bbAll(xs)(x2).ToString + "h"
                        Next
                        If bbAll(xs).Count > mAppIni.BadBlockMaxCound Then
                            s = String.Join(",", smds, 0, mAppIni.BadBlockMaxCound) & "..."
                        Else
                            s = String.Join(",", smds) & "."
                        End If
                        ReportAlarm(xs, Lang("擦除后新坏块数目共 " & bbAll(xs).Count.ToString & "块: ", "Total " & bbAll(xs).Count.ToString & " new bad blocks after erasure, and in the block: ") & s, False)
                    End If
                End If
                '计算坏块总数 判断是否超过阀值
                bb2Num = 0
                ' The total comes from mBBT, not from the list, so it covers every block marked
                ' for this socket.
                For x2 = 0 To mDev.SizeNandBlockSum(0) - 1
                    If mBBT(xs * mDev.SizeNandBlockSum(0) + x2) > 0 Then bb2Num += 1
                Next
                ' Exceeding the limit drops the socket, and the routine fails only when the last
                ' active socket is gone.
                If mAppIni.StopByBadBlockCount And bb2Num > mAppIni.BadBlockMaxCound Then
                    mRep.Info = Lang("操作停止(ECB002)! 检测到芯片坏块数目已超过[允许的坏块最大数目]: ", "Operation stopped(ECB002)! The number of bad blocks on the chip has exceeded [Maximum number of bad blocks allowed]: ") & mAppIni.BadBlockMaxCound.ToString
                    ReportError(xs, Lang("检查错误", "Check Error"), mRep.Info)
                    mRep.Md = mRep.Md And (255 - xi)
                    If mRep.Md = 0 Then
                        ReportError(Lang("操作停止", "Check Failed"), Lang("检测坏块失败(ECB004)", "Failure to detect bad blocks(ECB004)"))
                        Return False
                    End If
                Else
                    If mAppIni.StopByGoodBlocks Then
                        ' Sized to the whole range so that every marked block fits. Start 0 and
                        ' end 9 give 10 slots, which ReDim Preserve later trims to the count
                        ' found.
                        Dim sID(mAppIni.GoodBlockEnd(0) - mAppIni.GoodBlockStart(0)) As String
                        Dim bbi As Integer = 0
                        For x2 = mAppIni.GoodBlockStart(0) To mAppIni.GoodBlockEnd(0)
                            If mBBT(xs * mDev.SizeNandBlockSum(0) + x2) > 0 Then
                                sID(bbi) = Hex(x2) & "h"
                                bbi += 1
                            End If
                        Next
                        If bbi > 0 Then
                            ReDim Preserve sID(bbi - 1)
                            mRep.Md = mRep.Md And (255 - CInt(Math.Pow(2, xs)))
                            ' The message shows at most the first eight blocks.
                            If bbi > 8 Then
                                s = String.Join(",", sID, 0, 8) & "..."
                            Else
                                s = String.Join(",", sID) & "."
                            End If
                            mRep.Info = Lang("操作停止(ECB003)! 检测到芯片[必须保证好块的区域]含有坏块, 在块: ", "Operation stopped(ECB003)! Bad blocks are detected in the chip [area where good blocks must be guaranteed], and in the block: ") & s
                            ReportError(xs, Lang("检查错误", "Check Error"), mRep.Info)
                            mRep.Md = mRep.Md And (255 - xi)
                            If mRep.Md = 0 Then
                                ReportError(Lang("操作停止", "Check Failed"), Lang("检测坏块失败(ECB005)", "Failure to detect bad blocks(ECB005)"))
                                Return False
                            End If
                        End If
                    End If
                End If
            Next

            If sshow <> "" Then
                ' Removes the trailing ", " left by the last socket entry.
                sshow = Left(sshow, sshow.Length - 2)
                ReportAlarm("适配器" & sshow & ": 芯片没有坏块", False)
            End If

            Return True

        Catch ex As Exception
            mRep.Md = 0
            ReportAlarm("Systerm error: " & ex.ToString, False)
            Return False
        End Try

    End Function

#End Region

#Region "擦除Nand芯片"

    ''' <summary>
    ''' 擦除芯片
    ''' </summary>
    ''' <param name="forceErase">强制擦除</param>
    ''' <param name="displayBb">显示坏块信息</param>
    ''' <returns></returns>
    Private Function EraseNand(ByVal forceErase As Boolean, ByVal displayBb As Boolean) As Boolean

        Dim PrgOld As Integer

        Try

            ' forceErase erases every block; otherwise blocks already marked bad are skipped.
            If forceErase Then
                ReportStart(Lang("正在擦除", "Erasing"), Lang("正在擦除整个器件", "Be erasing device") & CalcAdNo(mRep.Md, False) & ", " & Lang("擦除所有块 ", "Erasing all blocks"))
            Else
                ReportStart(Lang("正在擦除", "Erasing"), Lang("正在擦除整个器件", "Be erasing device") & CalcAdNo(mRep.Md, False) & ", " & Lang("跳过坏块 ", "Skipping bad block"))
            End If

            ' Erasing uses its own timeout. The block-sized timeout is set again before the write
            ' pass.
            Dim ovtTime As Integer = mOpt.TimeEraseNand
            Dim res As gRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, ovtTime)                                  '设置编程和等待时间
            res = clsDll.SetMd(mRep.Md)

            If UCase(mDev.types) = "NAND" Then res = clsDll.SelectCeNand(0)

            ' Clearing mBBT means no block is skipped, and the table is rebuilt only from this
            ' erase's results.
            If forceErase Then
                ReDim mBBT(mDev.SizeNandBlockSum(0) * 8 - 1)                                                                '重新装载缓冲区标记
            End If

            Dim x1, x2, xb, x3, md As Integer
            Dim badNum() As Long = New Long(7) {}
            Dim BufferAll(63) As Byte
            Dim BufferFF(63) As Byte
            Dim bbList(7), mbbList(7) As ArrayList

            For x1 = 0 To mDev.Md - 1
                bbList(x1) = New ArrayList
                mbbList(x1) = New ArrayList
            Next

            Dim mainSize = mDev.SizeNandMain(0)
            Dim sizeBlock = mDev.SizeNandBlock(0)
            Dim sizeBlockSum = mDev.SizeNandBlockSum(0)

            x3 = 64
            For x2 = 0 To sizeBlockSum - 1 Step x3

                xb = (x2 + x3) * 100 \ sizeBlockSum
                If PrgOld <> xb Then
                    PrgOld = xb
                    mRep.Prog = xb
                    Report()
                End If

                ' Trims the last chunk in the same way as the verify scan.
                If x2 + x3 > sizeBlockSum - 1 Then x3 = sizeBlockSum - 1 - x2 + 1
                For x1 = 0 To x3 - 1
                    ' Each byte starts with all socket bits set, meaning "erase". A known bad
                    ' block clears its socket's bit; for example, a bad block on socket 1 gives
                    ' 255 Xor 2 = 253.
                    BufferFF(x1) = 255
                    For x = 0 To mDev.Md - 1
                        md = 2 ^ x
                        If (mRep.Md And md) = 0 Then Continue For
                        If mBBT(x * sizeBlockSum + x2 + x1) > 0 Then
                            BufferFF(x1) = BufferFF(x1) Xor md
                            ' Known bad blocks go into bbList so the final report includes them.
                            bbList(x).Add(Hex(x2 + x1))
                        End If
                    Next
                Next
                BufferAll = New Byte(63) {}
                ' BufferAll comes back with one byte per block, and a socket's bit is clear where
                ' that block failed to erase.
                res = clsDll.EraseNandBlock(x2, x3, sizeBlock, mainSize, mRep.Md, BufferFF, BufferAll)
                If isCancel(res, "ECM017") Then Return False
                If res <> gRes.OK Then
                    mRep.Md = 0
                    ReportError(Lang("擦除失败", "Erase Failed"), Lang("擦除器件失败", "Erase device failed") & AddError(ErrorStruct.EED))
                    Return False
                End If

                For x1 = 0 To x3 - 1
                    For xb = 0 To mDev.Md - 1                                                                               '检索所有坏块
                        md = 2 ^ xb
                        If (mRep.Md And md) = 0 Then Continue For
                        badNum(xb) = x2 + x1
                        ' A failed block goes into mbbList for the write pass below and into
                        ' bbList for the report. It is marked in mBBT if it was not marked
                        ' already.
                        If (BufferAll(x1) And md) = 0 Then
                            If mBBT(xb * sizeBlockSum + badNum(xb)) > 0 Then
                                mbbList(xb).Add(Hex(badNum(xb)))
                                bbList(xb).Add(Hex(badNum(xb)))
                            Else
                                mBBT(xb * sizeBlockSum + badNum(xb)) = 1
                                mbbList(xb).Add(Hex(badNum(xb)))
                                bbList(xb).Add(Hex(badNum(xb)))
                            End If
                        End If
                    Next
                Next

            Next

            Dim bbNum() As Long = New Long(7) {}
            ' Pages per block, followed by the same small-page correction used when verifying.
            Dim nand_BlockNumber As Integer = sizeBlock / mainSize
            Dim page_SizeMain, page_SizeData As Integer
            If mDev.SizeNandSpare(0) = 0 Then                                                                               '旧式小页器件校正
                page_SizeMain = mainSize + 64
                page_SizeData = page_SizeMain * nand_BlockNumber
            Else
                page_SizeMain = mainSize
                page_SizeData = sizeBlock
            End If
            ' A new Byte array is all zeros, so each listed block is written with zero bytes.
            Dim Dat_In(page_SizeData - 1) As Byte                                                                           '创建数据快

            ovtTime = mOpt.PulseNand * mDev.SizeNandBlock(0) / 20000 + 3000
            res = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, ovtTime)                                  '设置编程和等待时间
            res = clsDll.SetMd(mRep.Md)                                                                              '设置编程位数

            If UCase(mDev.types) = "NAND" Then                                                                              '选择芯片
                res = clsDll.SelectCeNand(0)
            End If

            For x1 = 0 To mDev.Md - 1

                md = 2 ^ x1
                If (mRep.Md And md) = 0 Then Continue For
                If mbbList(x1).Count = 0 Then Continue For

                ' Turns the stored hex text back into numbers, so "1F" read as "&H1F" becomes 31.
                Dim BlockBad(mbbList(x1).Count - 1) As Integer
                For x2 = 0 To BlockBad.Length - 1
                    BlockBad(x2) = CInt("&H" & (mbbList(x1)(x2).ToString))
                Next

                ' Limits the writes to this socket alone.
                clsDll.SetMd(md)                                                                                      '单个位数编程

                For Each Badi In BlockBad

                    ' The byte address is the block number times the corrected block size; other
                    ' sockets' entries stay as they are.
                    bbNum(x1) = CLng(Badi) * page_SizeData                                                                  '写入地址

                    res = clsDll.WriteNand(Dat_In, bbNum, page_SizeData, page_SizeMain, md, mRep.Rmd)
                    If isCancel(res, "ECM000") Then Return False
                Next

            Next

            ' Reports the lists and applies the bad-block limits, failing if those checks drop
            ' every socket.
            If Not CheckNandBadBlockOverrunByMd(mRep.Md, displayBb, bbList) Then Return False
            ReportSuccess(Lang("擦除完成", "Erase success"), Lang("擦除器件完成", "Erase device success."))
            Return True

        Catch ex As Exception
            ' Any exception clears all sockets, logs the exception text, then reports EED0FF.
            mRep.Md = 0
            ReportAlarm(ex.ToString, False)
            ReportError(Lang("擦除错误", "Erase Error"), Lang("擦除器件错误(EED0FF)", "Erase device error(EED0FF)"))
            Return False
        End Try

    End Function


#End Region

End Class
