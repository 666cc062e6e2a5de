' Verifies NAND flash in every selected socket against the image in Buffer0.buf, one partition at
' a time. For each logical data block, it maps a physical block per socket, skipping or ignoring
' blocks marked in mBBT. The main-area bytes of each page of that block are gathered from the file
' into one buffer. This buffer is passed to clsDll.VerifyNand with each socket's physical offset,
' and sockets that fail are cleared from mRep.Md. Bad-block limits, the reserved good-block range
' and running out of blocks also clear sockets, and the run stops with failure once mRep.Md
' reaches zero; otherwise each surviving socket's bad-block list is reported at the end.
Imports UP2013DLL.ClassCyApi
Imports UP2013DLL.ClassDll
Imports UP2013Module.ModuleDLL
Imports UP2013Module.ModuleCommon
Imports UP2013Module.ModuleCheck
Imports UP2013Module.ModuleProgress
Imports UP2013Module.ModuleOption
Imports GALNEVIA.ModuleApp
Imports System.IO

Partial Friend Class ClassFlash
#Region "Define"

    'Callara Property -----------------------------------

    'Common

    'Report&Device&Option
    'The Values are setting by the application software.

    'Part Field

#End Region

#Region "Verify"

    ''' <summary>
    ''' Sockets are bits of mRep.Md; the result is True when every partition is walked with at least
    ''' one socket still set, and False on cancel, a failed device call, an exception, or when all
    ''' sockets have dropped out.
    ''' </summary>
    Private Function VerifyNAND_ECC_SNA(ByVal AccessUserBlocks As Boolean, ByVal SpareDataWithEcc As Boolean) As Boolean

        Dim mt, na, bt, ch, tc As Integer
        Dim vRes As gRes
        Dim pr, pg, pn As Integer
        Dim at As Integer
        Dim i, j, s, jc, ji, jj, h, l As Integer
        Dim ps, bz, ck, mb As Integer
        ' r starts as the start-message suffix naming the bad-block mode; it is later reused for
        ' per-block text and the final summary.
        Dim r As String = ", " & gBbmName(mAppIni.SkipBadBlockMode)
        If mAppIni.StopBySwapBits Then r = r & Lang(", 禁用比特反转", ", Disable Bit Inversion")
        ReportStart("正在校验", "正在校验器件" & CalcAdNo(mRep.Md, False) & r & ", SNA ...")
        ' The timeout grows with pulse and block size: (PulseNand * block size) \ 20000 + 3000.
        ' For example, pulse 10 and a 135168-byte block give 1351680 \ 20000 = 67, so 3067.
        Dim Tf As Integer = mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000
        vRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, Tf)
        vRes = clsDll.SetMd(mRep.Md)
        If UCase(mDev.types) = "NAND" Then
            vRes = clsDll.SelectCeNand(0)  '***8.42.17
        End If

        ' Per-socket state, indexed by socket number: bka is the current physical block, bkc its
        ' offset in main-area-only bytes (passed to VerifyNand), bkb its offset at full block
        ' size, and bkd a copy of the block number.
        Dim bka(mDev.Md - 1), bkb(mDev.Md - 1), bkc(mDev.Md - 1), bkd(mDev.Md - 1) As Long
        Dim jl As Long
        Dim Target As String = ""
        ' bdb counts bad blocks per socket over the whole run, while bdc is reset for each
        ' partition; ball keeps the bad block numbers for alarms and the final summary.
        Dim bdc(mDev.Md - 1), bdb(mDev.Md - 1) As Integer
        Dim ball(mDev.Md - 1), Bads(mDev.Md - 1) As ArrayList
        Dim bas As New ArrayList
        Dim Sp As Boolean
        Dim Dc, Ds As Integer
        Dim bw, bt1, bt2, dl As Integer
        Dim Buff(), Spar() As Byte
        Dim Ff As FileStream
        Dim Str() As String
        'For the device now operation data.
        For s = 0 To mDev.Md - 1
            bdb(s) = 0
            ball(s) = New ArrayList
            Bads(s) = New ArrayList
        Next s
        ch = 0
        bw = mDev.BwNand(ch)
        na = mDev.SizeNandMain(ch)
        bt = mDev.SizeNandSpare(0)
        ps = mDev.SizeNandPage(ch)
        bt1 = mDev.SizeNandBlock(ch)
        bt2 = mDev.SizeNandBlockSum(ch)
        ' pr is pages per block; ps is the page stride used for seeking in the file, while only
        ' the main bytes of each page are copied.
        pr = bt1 \ ps
        dl = bt1
        Dc = mAppIni.SwByte
        Ds = mAppIni.SwBit
        ' Ds is forced to zero when StopBySwapBits is set, matching the bit-inversion text added
        ' to the start message.
        If mAppIni.StopBySwapBits Then Ds = 0
        ' jc keeps the main-area size because na is reused as the socket bit mask inside the loop;
        ' the file reads and VerifyNand rely on jc.
        jc = na '***v8.21.12, v8.34.9
        ' bz is the main bytes of a whole block, e.g. 2048 main bytes x 64 pages = 131072; Buff
        ' holds one block and Spar one page.
        bz = na * pr
        ReDim Buff(bz - 1) : ReDim Spar(jc - 1)
        Try
            Ff = New FileStream(mOpt.BufferPath & "\Buffer0.buf", FileMode.Open, FileAccess.Read, FileShare.Read)
            ' mPart is flat, with six integers per partition; the first five read here are start
            ' block, end block, data block count, a fourth value, and the bad-block limit.
            For h = 0 To mPart.Length \ 6 - 1
                j = mPart(6 * h)
                ji = mPart(1 + 6 * h)
                jj = mPart(2 + 6 * h)
                ck = mPart(3 + 6 * h)
                mb = mPart(4 + 6 * h)
                ' BadBlockMaxByPart replaces the table's limit with the per-partition setting for
                ' partition h.
                If mAppIni.BadBlockMaxByPart Then mb = mAppIni.BadBlockMaxCoundByPart(h)
                ' A partition with no data blocks is skipped by jumping to the label at the end of
                ' the partition loop.
                If jj = 0 Then
                    ReportAlarm("Skip blank partition #" & AddPre00((h + 1).ToString) & ", block " & j.ToString & " - " & ji.ToString & ", none data block.", False)
                    GoTo ExitForPartitions
                End If
                ' Every socket restarts at the partition's first block, and bdc is reset so that
                ' mb limits each partition separately; bdb keeps accumulating.
                For s = 0 To mDev.Md - 1
                    bdc(s) = 0
                    bka(s) = j
                    bkc(s) = CLng(j) * bz
                    bkb(s) = CLng(j) * bt1
                Next s
                ' at is the logical block, which also positions the read in Buffer0.buf; ch counts
                ' data blocks stepped in this partition.
                at = j : ch = 0
                Sp = True
                Do
                    ' Progress is the logical block's share of all blocks and is reported only
                    ' when the integer percentage changes, e.g. block 512 of 2048 gives 25.
                    pn = CInt(at * 100 / bt2)  '2015.8.15
                    If pg = pn Then
                    Else
                        pg = pn : mRep.Prog = pn
                        Report()
                    End If
                    ' Sp is always True here, so each step restarts na from mRep.Md; a socket left
                    ' out of one step is considered again on the next.
                    If Sp Then na = mRep.Md
                    ' jl is the byte offset of the logical block in the buffer file at full block
                    ' size; it also appears in bad-block messages.
                    jl = CLng(at) * bt1
                    ' Mode 2 ignores bad blocks: the socket sits out this logical block and its
                    ' physical block still advances by one. Logical and physical blocks therefore
                    ' stay in step, and the data for that block is not checked on that socket.
                    Select Case mAppIni.SkipBadBlockMode
                        Case 2
                            For s = 0 To mDev.Md - 1
                                ' 2 ^ s gives the socket's bit, e.g. socket 3 gives 8; 255 - mt
                                ' then clears that bit within the 8-bit masks.
                                mt = 2 ^ s
                                If (na And mt) = 0 Then Continue For 'No test.
                                i = bka(s)
                                bkd(s) = i
                                bkc(s) = CLng(i) * bz
                                bkb(s) = CLng(i) * bt1
                                'for Bad block.
                                If mBBT(s * bt2 + i) > 0 Then
                                    na = na And (255 - mt)
                                    bka(s) += 1
                                    bdb(s) += 1
                                    bdc(s) += 1
                                    ball(s).Add(i.ToString)
                                    r = "Block " & i & "(" & Hex(i) & "h), Address 0x" & Hex(jl) & "."
                                    ' The first nine bad blocks raise alarms and later ones go
                                    ' only to the log; the tenth also raises one summary alarm
                                    ' quoting entries 1, 2, 9 and 10.
                                    If ball(s).Count <= 9 Then
                                        ReportAlarm(s, Lang("忽略坏块, ", "Ignore bad block, ") & r, False)
                                    Else
                                        ReportSaveLog(Lang("适配器", "Socket") & "#" & (s + 1).ToString & ": " & Lang("忽略坏块, ", "Ignore bad block, ") & r, True, False)
                                        If ball(s).Count = 10 Then ReportAlarm(s, Lang("忽略更多坏块, ", "Ignore more bad block, ") & CStr(ball(s)(0)) & ", " & CStr(ball(s)(1)) & " ... " & CStr(ball(s)(8)) & ", " & CStr(ball(s)(9)) & " ...", False)
                                    End If
                                End If
                                'Bad block in good block
                                If mAppIni.StopByGoodBlocks And mBBT(s * bt2 + i) > 0 And i >= mAppIni.GoodBlockStart(0) And i <= mAppIni.GoodBlockEnd(0) Then
                                    na = na And (255 - mt)
                                    mRep.Md = mRep.Md And (255 - mt)
                                    ' The block text is appended only once this socket has more
                                    ' than three bad blocks.
                                    If bdb(s) <= 3 Then r = "" Else r = ", " & r
                                    ReportError(s, Lang("校验错误", "Verify Error"), Lang("校验器件错误", "Verify device error") & "(EWNB006)！芯片坏块(" & Hex(i) & "h) 位于 [必须保证好块的区域]!" & r)
                                    If mRep.Md = 0 Then
                                        ReportError(Lang("校验失败", "Verify Failed"), Lang("校验器件失败", "Verify device failed") & "(EWNB007)")
                                        Ff.Close() 'v3.5
                                        Return False
                                    Else
                                        Continue For 'To next verify operation.
                                    End If
                                End If
                                'Bad block more by Set Value
                                If mAppIni.StopByBadBlockCount And bdb(s) > mAppIni.BadBlockMaxCound Then
                                    na = na And (255 - mt)
                                    mRep.Md = mRep.Md And (255 - mt)
                                    If bdb(s) <= 3 Then r = "" Else r = ", " & r
                                    ReportError(s, Lang("校验错误", "Verify Error"), Lang("校验器件错误", "Verify device error") & "(EWNB006)！芯片坏块数目(" & bdb(s) & ") 已超过 [允许的坏块最大数目](" & mAppIni.BadBlockMaxCound & ")" & r)
                                    If mRep.Md = 0 Then
                                        ReportError(Lang("校验失败", "Verify Failed"), Lang("校验器件失败", "Verify device failed") & "EWNB007)")
                                        Ff.Close() 'v3.5
                                        Return False
                                    Else
                                        Continue For 'To next verify operation.
                                    End If
                                End If
                            Next s
                        ' Modes 0 and 1 skip bad blocks: the socket scans forward to the partition
                        ' end and verifies the logical block at the first good block, so later
                        ' data shifts past each bad block.
                        Case Else ' 1
                            For s = 0 To mDev.Md - 1
                                mt = 2 ^ s
                                If (na And mt) = 0 Then Continue For 'No test.
                                ' bka(s) changes only when a good block is found; if none is found
                                ' it keeps its starting value.
                                For i = bka(s) To ji 'For skip bad block. '*** v3.4.4, v8.24.13
                                    If mBBT(s * bt2 + i) = 0 Then
                                        bka(s) = i
                                        bkd(s) = i
                                        bkc(s) = CLng(i) * bz
                                        bkb(s) = CLng(i) * bt1
                                        Exit For
                                    End If
                                    bdc(s) += 1
                                    bdb(s) += 1
                                    ball(s).Add(i.ToString)
                                    r = "Block " & i & "(" & Hex(i) & "h), Address 0x" & Hex(jl) & "."
                                    If ball(s).Count <= 9 Then
                                        ReportAlarm(s, Lang("跳过坏块, ", "Skip bad block, ") & r, False)
                                    Else
                                        ReportSaveLog(Lang("适配器", "Socket") & "#" & (s + 1).ToString & ": " & Lang("跳过坏块, ", "Ignore bad block, ") & r, True, False)
                                        If ball(s).Count = 10 Then ReportAlarm(s, Lang("跳过更多坏块, ", "Skip more bad block, ") & CStr(ball(s)(0)) & ", " & CStr(ball(s)(1)) & " ... " & CStr(ball(s)(8)) & ", " & CStr(ball(s)(9)) & " ...", False)
                                    End If
                                    'Bad block in good block
                                    If mAppIni.StopByGoodBlocks And i >= mAppIni.GoodBlockStart(0) And i <= mAppIni.GoodBlockEnd(0) Then
                                        na = na And (255 - mt)
                                        mRep.Md = mRep.Md And (255 - mt)
                                        If bdb(s) <= 3 Then r = "" Else r = ", " & r
                                        ReportError(s, Lang("校验错误", "Verify Error"), Lang("校验器件错误", "Verify device error") & "(EWNB006)！芯片坏块(" & Hex(i) & "h) 位于 [必须保证好块的区域]!" & r)
                                        If mRep.Md = 0 Then
                                            ReportError(Lang("校验失败", "Verify Failed"), Lang("校验器件失败", "Verify device failed") & "(EWNB007)")
                                            Ff.Close() 'v3.5
                                            Return False
                                        Else
                                            Exit For 'To next verify operation.
                                        End If
                                    End If
                                    If mAppIni.StopByBadBlockCount And bdb(s) > mAppIni.BadBlockMaxCound Then
                                        na = na And (255 - mt)
                                        mRep.Md = mRep.Md And (255 - mt)
                                        If bdb(s) <= 3 Then r = "" Else r = ", " & r
                                        ReportError(s, Lang("校验错误", "Verify Error"), Lang("校验器件错误", "Verify device error") & "(EWNB006)！芯片坏块数目(" & bdb(s) & ") 已超过 [允许的坏块最大数目](" & mAppIni.BadBlockMaxCound & ")" & r)
                                        If mRep.Md = 0 Then
                                            ReportError(Lang("校验失败", "Verify Failed"), Lang("校验器件失败", "Verify device failed") & "EWNB007)")
                                            Ff.Close() 'v3.5
                                            Return False
                                        Else
                                            Exit For 'To next verify operation.
                                        End If
                                    End If
                                    ' bdc is the per-partition count, compared with mb from the
                                    ' partition table or the per-partition setting.
                                    If bdc(s) > mb Then
                                        na = na And (255 - mt)
                                        mRep.Md = mRep.Md And (255 - mt)
                                        ReportError(s, "校验错误", "校验错误(EVP103), 在块 " & i.ToString & "(" & Hex(i) & "h), 芯片所在分区" & (h + 1).ToString & " 坏块超限(" & bdb(s) & "/" & ball(s).Count & ">" & mb.ToString & ")!")
                                        If mRep.Md = 0 Then
                                            ReportError(Lang("校验失败", "Verify Failed"), Lang("校验器件失败", "Verify device failed") & "(EVP104)")
                                            Ff.Close() 'v3.5
                                            Return False
                                        Else
                                            Exit For 'To next verify operation.
                                        End If
                                    End If
                                    ' The partition's last block is bad. Mode 1 fails the socket
                                    ' outright, while mode 0 fails it only when data blocks plus
                                    ' bad blocks exceed mDBT_Count.
                                    If i = ji Then
                                        If mAppIni.SkipBadBlockMode = 1 Then
                                            na = na And (255 - mt)
                                            mRep.Md = mRep.Md And (255 - mt)
                                            ReportError(s, "校验错误", "校验错误(EVP113), 在块 " & i.ToString & "(" & Hex(i) & "h), 芯片所在分区" & (h + 1).ToString & " 末块(" & Hex(i) & "h)为坏块, 已没空闲块写入数据块(" & Hex(at) & "h)!")
                                            If mRep.Md = 0 Then
                                                ReportError(Lang("校验失败", "Verify Failed"), Lang("校验器件失败", "Verify device failed") & "(EVP114)")
                                                Ff.Close() 'v3.5
                                                Return False
                                            Else
                                                Exit For 'To next verify operation.
                                            End If
                                        ElseIf mAppIni.SkipBadBlockMode = 0 Then
                                            If jj + bdb(s) > mDBT_Count Then
                                                na = na And (255 - mt)
                                                mRep.Md = mRep.Md And (255 - mt)
                                                ReportError(s, "校验错误", "校验错误(EWNB00006), 芯片坏块(" & Hex(i) & "h)为末块，并且坏块数目共 " & bdb(s) & "块, 已没空闲块写入有效数据块(共 " & mDBT_Count & "块)" & r)
                                                If mRep.Md = 0 Then
                                                    ReportError(Lang("校验失败", "Verify Failed"), Lang("校验器件失败", "Verify device failed") & "(EVP124)")
                                                    Ff.Close() 'v3.5
                                                    Return False
                                                Else
                                                    Exit For 'To next verify operation.
                                                End If
                                            End If
                                        End If
                                    End If
                                Next i
                                ' If the scan ends without Exit For, i finishes at ji + 1 and no
                                ' good block was found, so the socket sits out this step; if no
                                ' socket is left, the partition ends.
                                If i > ji Then
                                    na = na And (255 - mt)
                                    If na = 0 And Sp Then Exit Do
                                End If
                            Next s
                    End Select
                    ' Sp is set again here, so the step-advance block below always runs for this
                    ' logical block.
                    Sp = True
                    If na = 0 Then '2015.8.15
                    Else
                        ' ReDim gives fresh zero-filled arrays, so bytes left unfilled by a short
                        ' read are zero rather than data from the previous block.
                        ReDim Buff(bz - 1) : ReDim Spar(jc - 1)
                        ' Page l of the logical block starts at jl + ps * l; its first jc bytes go
                        ' into Buff at jc * l, placing the block's main areas back to back.
                        For l = 0 To pr - 1
                            Ff.Seek(jl + ps * l, SeekOrigin.Begin)
                            Ff.Read(Spar, 0, jc)
                            Array.Copy(Spar, 0, Buff, jc * l, jc)
                        Next l
                        ' Each socket in na is checked at its own bkc offset, and the sockets that
                        ' pass come back as bits in mRep.Rmd.
                        vRes = clsDll.VerifyNand(Buff, bkc, bz, jc, na, mRep.Rmd, Ds, Dc)
                        If isCancel(vRes, "ECM030") Then
                            Ff.Close() 'v3.5
                            Return False 'Exit Function
                        End If
                        ' A failed call fails every socket at once. The address shown is the
                        ' block's byte offset divided by the bus width in bytes, e.g. block 5 of
                        ' 135168 bytes on x16 gives 337920 = 52800h.
                        If vRes <> gRes.Succeed Then
                            ReportError(Lang("校验失败", "Verify Failed"), Lang("校验器件失败", "Verify device failed") & "(EVP109), Buffer block " & at.ToString & "(" & Hex(at) & "h), Address " & Hex(at * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) & "h(x" & mDev.BwNand(0) & ")")
                            Ff.Close() 'v3.5
                            mRep.Md = 0
                            Return False 'Exit Function
                        End If
                        ' A socket that was verified in this step but is missing from Rmd fails
                        ' for the rest of the run.
                        For s = 0 To mDev.Md - 1
                            mt = 2 ^ s
                            If (na And mt) = 0 Then Continue For
                            If (mRep.Rmd And mt) > 0 Then Continue For
                            na = na And (255 - mt)
                            mRep.Md = mRep.Md And (255 - mt)
                            ReportError(s, Lang("校验错误", "Verify Error"), Lang("校验器件错误", "Verify Error") & "(EVP106), Buffer block " & at.ToString & "(" & Hex(at) & "h), Address " & Hex(at * mDev.SizeNandBlock(0) \ (mDev.BwNand(0) \ 8)) & "h(x" & mDev.BwNand(0) & ").")
                            If mRep.Md = 0 Then
                                ReportError(Lang("校验失败", "Verify Failed"), Lang("校验器件失败", "Verify device failed") & "(EVP107)！")
                                Ff.Close() 'v3.5
                                Return False 'Exit Function
                            End If
                        Next s
                    End If
                    If Sp Then
                        ' The walk through a partition ends after jj data blocks, at the device's
                        ' last block, or past the partition's end block ji.
                        ch += 1 : tc += 1
                        If ch = jj Then ReportAlarm("Verify data blocks more than Specified Value: " & jj & "(" & Hex(jj) & "h).", False) : Exit Do
                        at += 1
                        If at = bt2 Then ReportAlarm("Verify data block at last Logic Block " & (at - 1) & "(" & Hex(at - 1) & "h).", False) : Exit Do
                        If at > ji Then ReportAlarm("Verify data block at end Logic Block " & (at - 1) & "(" & Hex(at - 1) & "h).", False) : Exit Do
                        ' Only sockets verified in this step advance one physical block. Sockets
                        ' that sat out do not advance here; in mode 2 the bad-block case already
                        ' advanced them.
                        For s = 0 To mDev.Md - 1
                            mt = 2 ^ s
                            If (na And mt) = 0 Then Continue For 'No test.
                            If (mRep.Md And CInt(2 ^ s)) = 0 Then Continue For 'Readed, do not finish.
                            'Read block.
                            bka(s) += 1
                            ' Passing the device's last block fails the whole verify in mode 1; in
                            ' other modes the socket sits out, and the partition ends when none
                            ' remain.
                            If bka(s) >= bt2 Then
                                If mAppIni.SkipBadBlockMode = 1 Then
                                    ReportError(Lang("校验失败", "Verify Failed"), Lang("校验器件失败", "Verify device failed") & "(EVP110)!")
                                    Ff.Close() 'v3.5
                                    mRep.Md = 0
                                    Return False
                                Else 'Skip.
                                    na = na And (255 - mt)
                                    If na = 0 Then ReportAlarm("All chips are already the last block.", False) : GoTo ExitForPartitions
                                End If
                            End If
                        Next s
                    End If
                Loop
' Reached after the normal end of a partition walk, for a blank partition, or when every socket
' has reached the last block.
ExitForPartitions:
            Next h
            Ff.Close() 'v3.5
            'v3.6
            ReDim Str(0)
            ' The summary covers only sockets still passing that have bad blocks, listed in hex or
            ' decimal according to BlockNumHex.
            For s = 0 To mDev.Md - 1
                mt = 2 ^ s
                If (mRep.Md And mt) = 0 Then Continue For 'No test.
                If ball(s) Is Nothing Then Continue For 'No test.
                If ball(s).Count = 0 Then Continue For 'No test.
                ReDim Str(ball(s).Count - 1)
                If mAppIni.BlockNumHex Then
                    For j = 0 To ball(s).Count - 1
                        Str(j) = Hex(CInt(ball(s)(j)))
                    Next j
                Else
                    For j = 0 To ball(s).Count - 1
                        Str(j) = ball(s)(j).ToString
                    Next j
                End If
                ' Lists of more than 22 entries are cut to the first 20 plus the last, e.g. 30
                ' blocks show 20 numbers, "..." and the 30th.
                If ball(s).Count > 22 Then r = String.Join(",", Str, 0, 20) & "..." & Str(ball(s).Count - 1) & "." Else r = String.Join(",", Str) & "."
                If mAppIni.SkipBadBlockMode = 2 Then
                    Target = Lang("忽略芯片坏块数目共 ", "Ignore chip bad block total ")
                Else
                    Target = Lang("跳过芯片坏块数目共 ", "Skip chip bad block total ")
                End If
                ReportAlarm(s, Target & ball(s).Count.ToString & ": " & r, False)
            Next s
            ' tc counts the data blocks stepped across all partitions, including steps where every
            ' socket sat out.
            r = Lang(", 比对数据块数目共 ", "Valid data blocks total ") & tc.ToString & ""
            ReportSuccess(Lang("校验成功", "Verify success"), Lang("校验器件成功", "Verify device success.") & r)
        Catch ex As Exception
            ' Any exception marks every socket failed and reports the exception text as an alarm
            ' before the error.
            mRep.Md = 0
            ReportAlarm(ex.ToString, False)
            ReportError(Lang("校验错误", "Verify Error"), Lang("校验器件错误", "Verify device error") & "(EVP1FF)!")
            Return False
        End Try
        Return True
    End Function

#End Region

End Class
