' Erases and blank-checks NAND flash on up to eight sockets at once. Each socket is one bit of the
' active mask mRep.Md. The shared bad-block table mBBT has one entry per block per socket, at
' socket*blockSum+block. Erasing fills mBBT with newly failed blocks, and both blank-check
' routines skip the blocks it marks. BlankNandBlock0 checks the first 31 blocks through
' BlankBlockRange and may call EraseNand for sockets that are not blank, while BlankNand checks
' every block.
Imports System.ComponentModel    '<-----用于CANCEL线程
Imports System.Threading         '<-----用于SLEEP线程
Imports UP2013Module.ModuleDLL
Imports UP2013DLL

Partial Class ClassFlash

    ''******************************************************************************
    ''●初始化变量


    ''******************************************************************************
    '' EraseNand被EraseNand(ByVal forceErase As Boolean)调用
    Private Function EraseNand_NG(ByVal forceErase As Boolean, ByVal displayBb As Boolean) As Boolean

        ' Erases every block on each active socket in chunks and records failures in mBBT. With
        ' forceErase, the table is cleared first so blocks marked earlier are erased too;
        ' otherwise those blocks are left out of each erase mask. Driver failure or an exception
        ' also clears mRep.Md.
        Try


            '-------------------------------
            '● 开始：正在擦除
            If forceErase = True Then
                ReportStart("正在擦除", "正在擦除整个器件" + CalcAdNo(mRep.Md, False) + ", 擦除所有块 ...")
            Else
                ReportStart("正在擦除", "正在擦除整个器件" + CalcAdNo(mRep.Md, False) + ", 跳过坏块 ...")
            End If
            '---------------------------------
            Dim rres As gRes
            '+++++++++++++++++++++++++++++++++++++++++++++++++
            '○●[1]：芯片初始化
            Dim waitTime As Integer
            waitTime = mOpt.TimeEraseNand
            rres = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, waitTime)
            rres = clsDll.SetMd(mRep.Md)
            If UCase(mDev.types) = "NAND" Then
                rres = clsDll.SelectCeNand(0)
            End If
            '
            '+++++++++++++++++++++++++++++++++++++++++++++++++
            '○●[2]全部强行擦除
            If forceErase = True Then
                ' ReDim resets every entry to zero and leaves room for eight sockets of
                ' sizeNandBlockSum blocks each.
                ReDim mBBT(mDev.SizeNandBlockSum(0) * 8 - 1)     'BBT清零
            End If
            '
            Dim i As Integer, j As Integer, k As Integer, l As Integer
            Dim m As Integer, n As Integer, q As Integer
            Dim ceRow As Long(), bwNand As Integer, bsNand As Integer
            '
            ' longBuffer可以存储8x 每行64位的8位芯片的数据
            ' ●ceRow(j) 存储对应片选j的行号(页号)
            Dim page As Integer
            ReDim ceRow(7)
            Dim longBuffer(63) As Byte, byteBuffer(63) As Byte
            '
            '建立list
            Dim dimBList As Integer
            Dim dimBBC As Integer
            ' list gathers every bad block per socket, old and new, as hex text for the overrun
            ' check. listBad holds only the new ones, which are overwritten at the end.
            Dim list(7) As ArrayList
            Dim listBad(7) As ArrayList
            k = 0
            Do While k <= mDev.Md - 1
                list(k) = New ArrayList
                listBad(k) = New ArrayList
                k += 1
            Loop
            ' 操作的寄存器设置

            '设置超时
            waitTime = mOpt.TimeEraseNand
            rres = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, waitTime)
            rres = clsDll.SetMd(mRep.Md)
            clsDll.SetMd(mRep.Md)
            clsDll.SelectCeNand(0)

            bwNand = mDev.BwNand(0)
            Dim sizeNandPage As Integer
            Dim sizeNandBlock As Integer
            Dim sizeNandBlockSum As Integer

            sizeNandPage = mDev.SizeNandPage(0)
            sizeNandBlock = mDev.SizeNandBlock(0)
            sizeNandBlockSum = mDev.SizeNandBlockSum(0)
            '■
            page = 64
            ' page is the chunk size: up to 64 blocks per driver call, one byte per block in
            ' byteBuffer and longBuffer.
            Dim nLength As Long = sizeNandBlockSum - 1
            Dim percent As Integer, oldPercent As Integer
            i = 0

            '■■循环擦除全部块
            Do While i <= nLength
                '○计算百分比
                percent = (i + page) * 100 / sizeNandBlockSum
                ' Progress is taken at the end of the chunk: 1024 blocks with i=0 give
                ' (0+64)*100/1024 = 6.25, stored as 6. A report is sent only when the value
                ' changes.
                If oldPercent <> percent Then
                    oldPercent = percent
                    mRep.Prog = percent
                    Report()
                End If
                '
                '○设定每次循环擦除的块数

                If (i + page) > nLength Then
                    ' The last chunk is shortened to end at the final block: with nLength 999 and
                    ' i=960, page becomes 999-960+1 = 40.
                    page = nLength - i + 1
                End If
                '
                For j = 0 To page - 1

                    '若当前为所有芯片都必须为坏块才当做坏块处理， 若大于0个芯片有该块则为可选开始菜单写入非坏块
                    byteBuffer(j) = &HFF
                    ' byteBuffer(j) starts with every socket bit set. Each active socket whose
                    ' mBBT entry is already bad has its bit cleared, so the driver skips that
                    ' block there; for example, a bad block on socket 2 gives &HFF Xor 4 = &HFB.
                    For k = 0 To mDev.Md - 1
                        'q=Bit(对应的位运算码) 
                        q = 2 ^ k
                        If (mRep.Md And q) = 0 Then Continue For
                        If mBBT(k * sizeNandBlockSum + i + j) > 0 Then
                            byteBuffer(j) = byteBuffer(j) Xor q
                            list(k).Add(Hex(i + j))
                        End If
                    Next
                Next
                '●擦除
                ' 设置缓冲区全部0值，以便写入数据全部FF
                ReDim longBuffer(63)
                ' The driver returns one result byte per block in longBuffer, one bit per socket.
                ' Reallocating it to zero first keeps bits from the previous chunk out of the
                ' check.
                rres = clsDll.EraseNandBlock(i, page, sizeNandBlock, sizeNandPage, mRep.Md, byteBuffer, longBuffer)
                ' isCancel handles cancellation with code ECM017; any other non-success result
                ' aborts the whole erase.
                If isCancel(rres, "ECM017") Then Return False
                If rres <> gRes.success Then
                    mRep.Md = 0
                    ReportError(Lang("擦除失败", "Erase Failed"), Lang("擦除器件失败", "Erase device failed") + "(EED002)")
                    Return False
                End If

                '○检测错误块, 建立位图
                For l = 0 To page - 1
                    For k = 0 To mDev.Md - 1
                        '片选 
                        q = 2 ^ k
                        If (mRep.Md And q) = 0 Then Continue For
                        '建立错误页
                        ceRow(k) = i + l
                        ' A clear bit means the block failed on that socket. It is recorded only
                        ' if mBBT did not already mark it, so blocks kept from an earlier table
                        ' are not listed twice.
                        If (longBuffer(l) And q) = 0 Then
                            If mBBT(k * sizeNandBlockSum + ceRow(k)) = 0 Then
                                mBBT(k * sizeNandBlockSum + ceRow(k)) = 1
                                listBad(k).Add(Hex(ceRow(k)))
                                list(k).Add(Hex(ceRow(k)))
                            End If
                        End If
                    Next
                Next
                i += page
            Loop
            ' All sockets' bad-block lists are checked before anything is written; a False result
            ' ends the erase with no success report.
            If CheckNandBadBlockOverrunByMd(mRep.Md, displayBb, list) = False Then Return False
            '
            '○在坏块处写入全部FF填充
            Dim ceColumn(mDev.Md - 1) As Long
            Dim sizeBlank As Integer, blockLength As Integer, blockLengthInPages As Integer
            Dim bufferBlank() As Byte

            ' Without a spare area the write still covers 64 extra bytes per page. A 2048-byte
            ' page with 64 pages per block gives sizeBlank 2112 and blockLength 135168.
            blockLengthInPages = sizeNandBlock \ sizeNandPage
            If mDev.SizeNandSpare(0) = 0 Then
                sizeBlank = sizeNandPage + 64
                blockLength = sizeBlank * blockLengthInPages
            Else
                sizeBlank = sizeNandPage
                blockLength = sizeNandBlock
            End If
            ReDim bufferBlank(blockLength - 1)  'initial vallue is 0
            '【 设置超时
            waitTime = mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000
            ' The timeout scales with block size: PulseNand 100 and a 131072-byte block give
            ' 13107200\20000 + 3000 = 3655.
            clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, waitTime)
            '
            For k = 0 To mDev.Md - 1
                q = 2 ^ k
                If (mRep.Md And q) = 0 Then Continue For
                ' Only blocks found bad during this erase are written; blocks already in mBBT
                ' beforehand are not.
                If listBad(k).Count = 0 Then Continue For
                Dim bbBuffer(listBad(k).Count - 1) As Integer
                i = 0
                Do While i <= listBad(k).Count - 1
                    ' Prefixing &H lets the implicit conversion read the stored hex text, so "1F"
                    ' becomes 31.
                    bbBuffer(i) = "&H" + listBad(k)(i).ToString
                    i += 1
                Loop
                ' Writes go to one socket at a time, so only socket k is selected and only
                ' ceColumn(k) changes per block.
                clsDll.SetMd(q)
                For Each l In bbBuffer
                    ' The start address is the block number times blockLength, which includes any
                    ' added spare bytes.
                    ceColumn(k) = CLng(l) * blockLength
                    rres = clsDll.WriteNand(bufferBlank, ceColumn, blockLength, sizeBlank, q, mRep.Rmd)
                    ReportAlarm(k, "坏块 " + l.ToString + " (" + Hex(l) + "h), Addr=" + Hex(ceColumn(k)) + "h", False)
                    ' Only cancellation ends this loop early, and each block's alarm is sent
                    ' before that check.
                    If isCancel(rres, "ECM000") Then Return False
                Next
            Next
            '--------------------------------------
            ReportSuccess(Lang("擦除完成", "Erase success"), Lang("擦除器件完成", "Erase device success."))

            Return True

        Catch ex As Exception
            mRep.Md = 0
            ReportAlarm(ex.ToString, False)
            ReportError(Lang("擦除错误", "Erase Error"), Lang("擦除器件错误(EED0FF)", "Erase device error(EED0FF)"))

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Blank-checks blocks blockStart to blockEnd inclusive on the sockets in smd, one block per
    ''' driver call, with no progress report. rmd starts as mRep.Md and loses the bit of each socket
    ''' with a non-blank block. blockErr needs mDev.Md entries. Returns False only on cancel or
    ''' driver failure.
    ''' </summary>
    Private Function BlankBlockRange(ByVal blockStart As Integer, ByVal blockEnd As Integer, ByVal smd As Integer, ByRef rmd As Integer, ByRef blockErr As String()) As Boolean
        '○查空某个芯片的块范围
        ' 说明 @该过程无报告处理
        ' 参数 @blockStart, blockEnd 块范围
        '      @smd, rmd 选择的，返回的 片选
        '      @blockErr 每个片选的非空块号
        ' 返回   True  查空成功
        '        False 查空失败

        '【 设置超时
        Dim waitTime As Integer
        waitTime = mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000
        Dim rres As gRes
        rres = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, waitTime)

        clsDll.SetMd(mRep.Md)
        If UCase(mDev.types) = "NAND" Then
            rres = clsDll.SelectCeNand(0)
        End If
        '主要数据
        Dim j As Integer, q As Integer, rq As Integer
        Dim m As Integer, n As Integer
        Dim list As Integer, byteBuffer As Integer
        Dim ceRow(mDev.Md - 1) As Long, ceColumn(mDev.Md - 1) As Long
        Dim blkErr(0) As String
        Dim mv As String
        Dim mdBlankList(mDev.Md - 1) As ArrayList
        Dim mdBadList(mDev.Md - 1) As ArrayList

        Dim swapByte As Integer, swapBit As Integer
        Dim i As Integer
        For i = 0 To mDev.Md - 1          '建立list
            mdBlankList(i) = New ArrayList
            mdBadList(i) = New ArrayList
        Next
        '
        swapByte = mAppIni.SwByte
        swapBit = mAppIni.SwBit
        ' Bit swapping is passed as 0 when StopBySwapBits is set; byte swapping always passes
        ' through.
        If mAppIni.StopBySwapBits = True Then swapBit = 0

        Dim ceNo As Integer, bwNand As Integer, main As Integer
        Dim spare As Integer, page As Integer, block As Integer
        Dim blockSum As Integer, row As Integer, check As Integer

        ceNo = 0
        bwNand = mDev.BwNand(ceNo)
        main = mDev.SizeNandMain(ceNo)
        spare = mDev.SizeNandSpare(ceNo)
        page = mDev.SizeNandPage(ceNo)
        block = mDev.SizeNandBlock(ceNo)
        blockSum = mDev.SizeNandBlockSum(ceNo)
        '
        '执行检查并返回结果
        For j = 0 To mDev.Md - 1
            blockErr(j) = ""
            ceColumn(j) = 0
            ceRow(j) = 0
        Next
        rmd = mRep.Md
        For i = blockStart To blockEnd
            list = smd
            For j = 0 To mDev.Md - 1    'J是片选值
                q = 2 ^ j
                If (list And q) = 0 Then Continue For
                ' A block marked in mBBT is skipped for that socket by clearing its bit from this
                ' block's mask. 255 - q clears bit q in a byte, so 255 - 4 = 251.
                If mBBT(j * blockSum + i) = 0 Then
                    ceRow(j) = i
                    ceColumn(j) = CLng(i) * block
                Else
                    list = list And (255 - q)
                    mdBlankList(j).Add(Hex(i))
                    ReportAlarm(j, "跳过坏块, 在块 " & i & "(" + Hex(i) + "h).", False)
                End If
            Next
            If list > 0 Then
                ' All remaining sockets are checked in one call, each at its own ceColumn.
                ' mRep.Rmd comes back with a set bit for each socket whose block is blank.
                rres = clsDll.BlankNand(ceColumn, block, page, list, mRep.Rmd, swapBit, swapByte)
                If isCancel(rres, "ECM039") Then Return False
                If rres <> gRes.success Then
                    mRep.Md = 0
                    ' The address is given in bus words: on a x16 part, block 5 of 131072 bytes
                    ' gives 655360 \ 2 = 50000h.
                    ReportError(Lang("查空错误", "Blank-check Failed"), Lang("查空器件失败", "Blank-check device failed") + "(EBC005), Block " & i.ToString & "(" & Hex(i) & "h)" + ", Address " & Hex(CLng(i) * block \ (bwNand \ 8)) & "h" + "(x" + bwNand.ToString + ").")
                    Return False
                End If

                For j = 0 To mDev.Md - 1
                    q = 2 ^ j
                    If ((list And q) = 0) Or ((mRep.Rmd And q) > 0) Then Continue For
                    rmd = rmd And (255 - q)
                    mdBadList(j).Add(Hex(i))
                    ' Only the first three non-blank blocks are kept as text, but rmd loses the
                    ' socket's bit on every one.
                    If mdBadList(j).Count <= 3 Then
                        blockErr(j) &= i.ToString + ","
                    End If
                Next
            End If
        Next
        For j = 0 To mDev.Md - 1
            q = 2 ^ j
            If blockErr(j) <> "" Then
                ' Drops the trailing comma and marks the list as partial: "3,7,9," becomes
                ' "3,7,9..." and "3," becomes "3...".
                blockErr(j) = Left(blockErr(j), blockErr(j).Length - 1) + "..."
            End If
        Next
        Return True
        '
    End Function

    ''' <summary>
    ''' Checks blocks 0 to 30 only. Depending on mAppIni.BlankErase, sockets that are not blank are
    ''' erased or dropped. Returns True with no report when every active socket is blank.
    ''' </summary>
    Private Function BlankNandBlock0() As Boolean
        ReportStart(Lang("正在查空", "Blank-check"), Lang("正在查空器件", "Blank-check device") + " Flash Memory" + CalcAdNo(mRep.Md, False) + " ...")

        '【 1 查空块（从第0块到第30块，均查空）
        Dim result, j As Integer, q As Integer
        Dim rmd As Integer, blkErr(mDev.Md - 1) As String
        Dim status As Boolean
        status = BlankBlockRange(0, 30, mRep.Md, rmd, blkErr)
        If status = False Then
            ' The error report and the clearing of mRep.Md are skipped when mCancel is set.
            If mCancel = False Then
                mRep.Md = 0
                ReportError(Lang("查空失败", "Blank-check Failed"), Lang("查空器件失败", "Blank-check device failed") + "(EBC001)")
            End If
            Return False
        End If
        If rmd <> mRep.Md Then
            '【 2 非空位图处理
            If mAppIni.BlankErase = True Then
                '非空需要擦除
                result = mRep.Md And rmd
                ' rmd only loses bits of mRep.Md, so Md Xor rmd leaves exactly the non-blank
                ' sockets, and only those are erased. For example, Md 1111b and rmd 1011b erase
                ' socket 2 and then OR 1011b back in.
                mRep.Md = mRep.Md Xor rmd
                If mRep.Md > 0 Then
                    status = EraseNand(Not mAppIni.CheckBadBlock, True)
                End If
                mRep.Md = mRep.Md Or result
            Else
                '非空不需要擦除
                Dim twoPower As Integer, afterCheck As Integer
                Dim resultSkip As Integer, resultDo As Integer
                resultSkip = 0
                For j = 0 To mDev.Md - 1
                    twoPower = 2 ^ j
                    ' Sockets in RunByRetry are not failed here; the retry branch below erases
                    ' them instead.
                    If (mRep.RunByRetry And twoPower) > 0 Then Continue For

                    If ((mRep.Md And twoPower) > 0) And ((rmd And twoPower) = 0) Then
                        ReportError(j, Lang("查空错误", "Blank-check Error"), Lang("查空器件错误", "Blank-check device error") + "(EBC002)" + ", Block " + blkErr(j) + "！请查看是否重复烧录或者叠料...")
                        resultSkip = resultSkip Or twoPower
                        mMdErrorByBlank = mMdErrorByBlank Or twoPower
                    End If
                Next
                mRep.Md = mRep.Md Xor resultSkip
                If mRep.RunByRetry > 0 Then
                    ' Md 1111b, RunByRetry 0011b and rmd 1001b leave Md 1011b after socket 2 is
                    ' dropped. afterCheck = (1011b Xor 0011b) And 1001b = 1000b, resultDo = 0001b,
                    ' and Md = 1011b And 0010b, so only socket 1 is erased. Afterwards 0001b and
                    ' 1000b are added back.
                    afterCheck = (mRep.Md Xor mRep.RunByRetry) And rmd
                    resultDo = mRep.RunByRetry And rmd
                    mRep.Md = mRep.Md And (mRep.RunByRetry Xor resultDo)
                    If mRep.Md > 0 Then
                        status = EraseNand(Not mAppIni.CheckBadBlock, True)
                    End If
                    mRep.Md = mRep.Md Or resultDo Or afterCheck
                End If
            End If
            '
            '芯片查空失败，关闭
            If mRep.Md = 0 Then
                ReportError(Lang("查空失败", "Blank-check Failed"), Lang("查空器件失败", "Blank-check device failed") + "(EBC008)")
                Return False
            Else
                ReportSuccess(Lang("查空成功", "Blank-check Success"), Lang("查空器件完成", "Blank-check device success."))
                Return True
            End If
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Blank-checks every block on all active sockets, one block per driver call, skipping blocks
    ''' marked in mBBT. A socket with a non-blank block is dropped from mRep.Md at once, so its
    ''' later blocks are not checked. The routine fails once no socket remains.
    ''' </summary>
    Private Function BlankNand() As Boolean

        Dim i As Integer, l As Integer, m As Integer
        Dim j As Integer, q As Integer
        Dim percent As Integer, oldPercent As Integer, br As Integer
        Dim nLength As Integer, bufferLen As Long
        Dim byteBuffer() As Integer, bytePdl As Integer
        Dim mv As String
        ' ceNo is never assigned, so geometry always comes from the first chip entry.
        Dim ceNo As Integer




        ReportStart(Lang("正在查空", "Blank-check"), Lang("正在查空整片器件", "Blank-check device") + CalcAdNo(mRep.Md, False) + " ....")

        '【 设置超时
        Dim waitTime As Integer
        waitTime = mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000
        Dim rres As gRes
        rres = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, waitTime)
        rres = clsDll.SetMd(mRep.Md)
        If UCase(mDev.types) = "NAND" Then
            rres = clsDll.SelectCeNand(0)
        End If
        Dim bwNand As Integer, main As Integer
        Dim spare As Integer, page As Integer, block As Integer
        Dim blockSum As Integer, row As Integer, check As Integer
        Dim ceRow(mDev.Md - 1) As Long, ceColumn(mDev.Md - 1) As Long
        Dim list(0) As String
        Dim mdBadList(mDev.Md - 1) As ArrayList
        Dim mdList As New ArrayList
        For i = 0 To mDev.Md - 1
            mdBadList(i) = New ArrayList
        Next

        Try

            bwNand = mDev.BwNand(ceNo)
            main = mDev.SizeNandMain(ceNo)
            spare = mDev.SizeNandSpare(ceNo)
            page = mDev.SizeNandPage(ceNo)
            block = mDev.SizeNandBlock(ceNo)
            blockSum = mDev.SizeNandBlockSum(ceNo)
            '
            check = 0
            row = 0
            nLength = blockSum - 1
            bufferLen = 0
            For i = 0 To mDev.Md - 1
                ceRow(i) = row
                ceColumn(i) = CLng(row) * block
            Next
            mv = ""

            '■■ 开始查空
            Do While True

                '○计算百分比并发送报告报告
                percent = (bufferLen * 100) / blockSum '[Get percent]
                ' Progress uses the current block index: block 512 of 1024 gives 50.
                If oldPercent <> percent Then
                    oldPercent = percent
                    mRep.Prog = percent
                    Report()
                End If

                '○当前可选开始查空的芯片为 md,分离量md为li
                ' md 的每一个位应被编码进入 li
                l = mRep.Md
                ' l starts as the active mask for each block and loses the bit of every socket
                ' where mBBT marks this block bad.
                For j = 0 To mDev.Md - 1   '例如检查片选1-6的6个位
                    q = 2 ^ j
                    If (l And q) = 0 Then Continue For
                    If mBBT(j * blockSum + bufferLen) = 0 Then
                        ceRow(j) = bufferLen
                        ceColumn(j) = bufferLen * block
                    Else
                        br = bufferLen
                        mdBadList(j).Add(Hex(br))
                        If mRep.MassMode = True Then
                            ModuleOption.SaveLogSite(mRep.AppId, "适配器#" & (j + 1).ToString & ": 跳过坏块, 在块 " & br & "(" + Hex(br) + "h/0x" + Hex(br * mDev.SizeNandBlock(ceNo)) + ").", mOpt.LogPath)
                        Else
                            ModuleOption.SaveLogNormal("适配器#" & (j + 1).ToString & ": 跳过坏块, 在块 " & br & "(" + Hex(br) + "h/0x" + Hex(br * mDev.SizeNandBlock(ceNo)) + ").", mOpt.LogPath)
                        End If
                        ' The on-screen alarm fires once per socket, at its third bad block, and
                        ' lists those three.
                        If mdBadList(j).Count = 3 Then
                            ReportAlarm(j, "跳过坏块, 在块 " + mdBadList(j)(0).ToString + "h," + mdBadList(j)(1).ToString + "h," + mdBadList(j)(2).ToString + "h...", False)
                        End If
                        l = l And (255 - q)
                    End If
                Next


                '○开始从地址ceColumn(i)芯片i查空一个数据包 (block,page),结果写入到 mRep.Rmd
                If l > 0 Then
                    Dim famaSwapByte As Integer
                    Dim famaSwapBit As Integer
                    famaSwapBit = mAppIni.SwBit
                    If mAppIni.StopBySwapBits = True Then famaSwapBit = 0
                    rres = clsDll.BlankNand(ceColumn, block, page, l, mRep.Rmd, famaSwapBit, mAppIni.SwByte)
                    If isCancel(rres, "ECM019") Then Return False
                    '○　查空失败，关闭
                    If rres <> gRes.success Then
                        mRep.Md = 0
                        ReportError(Lang("查空失败", "Blank-check Failed"), Lang("查空器件失败", "Blank-check device failed") + "(EBC005), Buffer block " & bufferLen.ToString & "(" & Hex(bufferLen) & "h), Address " & Hex(bufferLen * block \ (bwNand \ 8)) & "h" + "(x" + bwNand.ToString + ").")
                        Return False
                    End If

                    '○检测出错位
                    For j = 0 To mDev.Md - 1
                        q = 2 ^ j
                        If ((l And q) = 0) Then Continue For

                        If (mRep.Rmd And q) > 0 Then Continue For
                        ' The socket leaves the mask for good, so its later blocks are neither
                        ' checked nor counted.
                        mRep.Md = mRep.Md And (255 - q)
                        ReportError(j, Lang("查空错误", "Blank-check Error"), Lang("查空器件错误", "Blank-check device error") + "(EBC006), Block " & ceRow(j).ToString & "(" & Hex(ceRow(j)) & "h)")
                        '○　查空失败，关闭
                        If mRep.Md = 0 Then
                            mRep.Md = 0
                            ReportError(Lang("查空失败", "Blank-check Failed"), Lang("查空器件失败", "Blank-check device failed") + "(EBC007)")
                            Return False
                        End If
                    Next
                End If

                ' Both counters step once per block, so the loop ends right after block blockSum -
                ' 1.
                check += 1
                If check = blockSum Then Exit Do
                bufferLen += 1
                If bufferLen = blockSum Then Exit Do
            Loop
            For j = 0 To mDev.Md - 1
                q = 2 ^ j
                If ((mRep.Md And q) = 0) Then Continue For
                If mdBadList(j) Is Nothing Then Continue For

                If mdBadList(j).Count > 0 Then
                    ReDim list(mdBadList(j).Count - 1)
                    For i = 0 To mdBadList(j).Count - 1
                        list(i) = mdBadList(j)(i).ToString + "h"
                    Next
                    Dim strOneLine As String
                    ' Long lists show the first BadBlockMaxCound entries and then the last: five
                    ' bad blocks with a limit of 3 give "10h,11h,20h...5Ah.".
                    If mdBadList(j).Count > mAppIni.BadBlockMaxCound Then
                        strOneLine = String.Join(",", list, 0, mAppIni.BadBlockMaxCound) + "..." & mdBadList(j)(mdBadList(j).Count - 1).ToString + "h."
                    Else
                        strOneLine = Join(list, ",") + "."
                    End If
                    ReportAlarm(j, "跳过芯片坏块数目共 " & mdBadList(j).Count.ToString & "块: " + strOneLine, False)
                End If
            Next
            '○芯片查空成功
            ReportSuccess(Lang("查空成功", "Blank-check Success"), Lang("查空整片器件成功", "Blank-check device success."))

            Return True

        Catch ex As Exception
            mRep.Md = 0
            ReportAlarm(ex.ToString, False)
            ReportError(Lang("查空错误", "Blank-check Error"), Lang("查空器件错误", "Blank-check device error") + "(EBC0FF)!")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets blkChecked to 1 for each listed block and 0 elsewhere, using an array the caller has
    ''' sized. "0,5-7,9-" selects blocks 0, 5, 6, 7 and 9. Non-numeric text or an index outside the
    ''' array goes to the Catch, which clears mRep.Md and leaves the array partly filled.
    ''' </summary>
    Friend Function DecodeBlockToArray(ByVal blkStr As String, ByRef blkChecked() As Byte) As Boolean
        Try
            Dim i As Integer, j As Integer, cs As String()
            ' 
            If blkStr = "" Or blkStr = "NONE" Then
                For i = 0 To UBound(blkChecked)
                    blkChecked(i) = 0
                Next
                Return True
            ElseIf blkStr = "ALL" Then
                '---------------
                '○块全部选中
                For i = 0 To UBound(blkChecked)
                    blkChecked(i) = 1
                Next
                Return True
            End If

            For i = 0 To UBound(blkChecked)
                blkChecked(i) = 0
            Next
            If blkStr <> "" Then
                cs = Split(blkStr, ",")
                For i = 0 To cs.Length - 1
                    If cs(i).Trim <> "" Then
                        If InStr(cs(i), "-") > 0 Then
                            Dim css() As String
                            css = Split(cs(i), "-")
                            ' A range with no start is ignored; one with no end selects only its
                            ' start.
                            If css(0).Trim = "" Then Continue For
                            If css(1).Trim = "" Then
                                blkChecked(CInt(css(0).Trim)) = 1
                            Else
                                ' A reversed range such as "8-3" selects only block 8.
                                If CInt(css(0).Trim) > CInt(css(1).Trim) Then
                                    blkChecked(CInt(css(0).Trim)) = 1
                                ElseIf CInt(css(0).Trim) <= CInt(css(1).Trim) Then
                                    For j = CInt(css(0).Trim) To CInt(css(1).Trim)
                                        blkChecked(j) = 1
                                    Next
                                End If
                            End If
                        Else
                            blkChecked(CInt(cs(i).Trim)) = 1
                        End If
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            mRep.Md = 0
            Return False
        End Try
    End Function

End Class
