Imports UP2013Module.ModuleDLL

Partial Friend Class ClassFlash

    ''' <summary>
    ''' Reads the good blocks of socket #AdNoOnce into Buffer0.buf one after the other, skipping
    ''' the blocks mBBT marks bad on that socket, writes buffer0.par (chip address, block, buffer
    ''' address, size and sum of each block) and the buffer checksum. Sibling of ReadNandAllBlocks.
    ''' </summary>
    Private Function ReadNandSkipBadBlock() As Boolean
        ReportStart(Lang("正在读取", "Reading"), Lang("正在读取器件有效块 #", "Reading the good blocks of device #") & mAppIni.AdNoOnce.ToString & " ...")
        ' AdNoOnce counts sites from 1, so addHigh is the zero-based site and MdFlash has only
        ' that site's bit set; AdNoOnce 3 gives addHigh 2 and MdFlash 4.
        Dim addHigh As Integer = mAppIni.AdNoOnce - 1, MdFlash As Integer = CInt(2 ^ addHigh)
        Dim SizeBlock As Integer = mDev.SizeNandBlock(0), SizePage As Integer = mDev.SizeNandPage(0), SizeBlockSum As Integer = mDev.SizeNandBlockSum(0)
        ' The third timeout grows with block size: with PulseNand 20 and 135168-byte blocks, 20 *
        ' 135168 / 20000 + 3000 = 3135.168, which CInt rounds to 3135.
        Dim res As gRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, CInt(mOpt.PulseNand * SizeBlock / 20000 + 3000))
        res = clsDll.SetMd(MdFlash)
        ' endBlock is inclusive, so the loop runs endBlock + 1 times.
        Dim endBlock As Integer = If(mAppIni.AccessUserBlocks, mAppIni.UserBlockEnd, SizeBlockSum - 1)
        Dim lines As New List(Of String), crcTotal As Long = 0, p As Integer = 0
        Dim BlockBuf(SizeBlock - 1) As Byte
        Try
            Using fw As New FileStream(mOpt.BufferPath & "\Buffer0.buf", FileMode.Create, FileAccess.Write)
                For block As Integer = 0 To endBlock
                    mRep.Prog = block * 100 \ (endBlock + 1) : Report()
                    ' mBBT is laid out as site * block count + block, and any nonzero entry means
                    ' the block is bad. When mBBT is Nothing, every block is read.
                    If mBBT IsNot Nothing AndAlso mBBT(addHigh * SizeBlockSum + block) > 0 Then Continue For
                    ' The device address uses the real block number, while the file position only
                    ' advances for good blocks.
                    res = clsDll.ReadNand(BlockBuf, CLng(block) * SizeBlock, SizeBlock, SizePage, MdFlash, mRep.Rmd)
                    If isCancel(res, "ECM031") Then Return False
                    ' A block fails if the call fails or if this site's bit is missing from the
                    ' returned mask.
                    If res <> gRes.ResSuccess Or (mRep.Rmd And MdFlash) = 0 Then
                        mRep.Md = 0
                        ReportError(Lang("读取失败", "Read Failed"), Lang("读取器件失败(ERA04), 在块 ", "Read device failed(ERA04), in block ") & block.ToString & "(" & Hex(block) & "h).")
                        Return False
                    End If
                    fw.Write(BlockBuf, 0, SizeBlock)
                    ' SC1 is a plain byte sum of this block. crcTotal adds these up over all good
                    ' blocks.
                    Dim SC1 As Long = 0
                    For Each b As Byte In BlockBuf
                        SC1 += b
                    Next
                    crcTotal += SC1
                    ' The third column is the buffer offset p * SizeBlock. When block 5 is bad,
                    ' block 6 is recorded with device address 6 * SizeBlock but buffer offset 5 *
                    ' SizeBlock.
                    lines.Add(Hex(CLng(block) * SizeBlock) & "," & Hex(block) & "," & Hex(CLng(p) * SizeBlock) & "," & Hex(SizeBlock) & "," & Hex(SC1))
                    p += 1
                Next
            End Using
            ' The header goes in at index 0 only after the loop, because the good-block count and
            ' the total sum are known only then.
            lines.Insert(0, mDev.Manu & "," & mDev.Device & ",ReadNand," & p.ToString & "," & Hex(crcTotal))
            File.WriteAllLines(mOpt.BufferPath & "\buffer0.par", lines)
            mOpt.ChecksumValue(0) = HexCheckSum(0, crcTotal)
            ReportAlarm(Lang("缓冲区校验码 ", "Buffer checksum ") & mOpt.ChecksumValue(0), False)
            ReportSuccess(Lang("读取完成", "Read done"), Lang("已读取器件有效块共:", "Good blocks read: ") & p.ToString)
        Catch ex As Exception
            ' Every site bit is cleared, not only this site's bit.
            mRep.Md = 0
            ReportAlarm(ex.ToString, False)
            ReportError(Lang("读取错误", "Read Error"), Lang("读取器件错误", "Read device error") & "(ERA00F)!")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Verifies socket #AdNoOnce against the buffer ReadNandSkipBadBlock wrote: the good blocks in
    ''' turn against the buffer's blocks in turn. Sibling of VerifyNandAllBlocks.
    ''' </summary>
    Private Function VerifyNandAfterRead() As Boolean
        ReportStart(Lang("正在校验", "Verifying"), Lang("正在校验器件有效块 #", "Verifying the good blocks of device #") & mAppIni.AdNoOnce.ToString & " ...")
        Dim addHigh As Integer = mAppIni.AdNoOnce - 1, MdFlash As Integer = CInt(2 ^ addHigh)
        Dim SizeBlock As Integer = mDev.SizeNandBlock(0), SizePage As Integer = mDev.SizeNandPage(0), SizeBlockSum As Integer = mDev.SizeNandBlockSum(0)
        Dim res As gRes = clsDll.SetMd(MdFlash)
        ' With StopBySwapBits set, 0 is passed in place of SwBit.
        Dim swapBUsed As Integer = If(mAppIni.StopBySwapBits, 0, mAppIni.SwBit)
        Dim endBlock As Integer = If(mAppIni.AccessUserBlocks, mAppIni.UserBlockEnd, SizeBlockSum - 1)
        ' RA is sized by mDev.Md, so AdNoOnce must not exceed mDev.Md. Only the entry for this
        ' site is filled in.
        Dim RA(mDev.Md - 1) As Long, p As Integer = 0
        Try
            Using fr As New FileStream(mOpt.BufferPath & "\Buffer0.buf", FileMode.Open, FileAccess.Read, FileShare.Read)
                For block As Integer = 0 To endBlock
                    mRep.Prog = block * 100 \ (endBlock + 1) : Report()
                    ' Blocks must be skipped exactly as in ReadNandSkipBadBlock, with the same
                    ' mBBT and endBlock. Otherwise device blocks are paired with the wrong buffer
                    ' blocks.
                    If mBBT IsNot Nothing AndAlso mBBT(addHigh * SizeBlockSum + block) > 0 Then Continue For
                    RA(addHigh) = CLng(block) * SizeBlock
                    ' The buffer offset comes from p, the running count of good blocks, and the
                    ' device address comes from RA.
                    res = clsDll.VerifyNand(fr, CLng(p) * SizeBlock, RA, SizeBlock, SizePage, MdFlash, mRep.Rmd, swapBUsed, mAppIni.SwByte)
                    If isCancel(res, "ECM032") Then Return False
                    ' A Warning result counts as a pass.
                    If res = gRes.Warning Then res = gRes.ResSuccess
                    If res <> gRes.ResSuccess Or (mRep.Rmd And MdFlash) = 0 Then
                        mRep.Md = 0
                        ReportError(Lang("校验失败", "Verify Failed"), Lang("校验器件失败(EVD014), 在块 ", "Verify device failed(EVD014), in block ") & block.ToString & "(" & Hex(block) & "h).")
                        Return False
                    End If
                    p += 1
                Next
            End Using
            ' p is the number of good blocks that were verified.
            ReportSuccess(Lang("校验成功", "Verify success"), Lang("校验器件成功, 有效块共:", "Verify device success, good blocks: ") & p.ToString)
        Catch ex As Exception
            mRep.Md = 0
            ReportAlarm(ex.ToString, False)
            ReportError(Lang("校验错误", "Verify Error"), Lang("校验器件错误", "Verify device error") & "(EVA00F)!")
            Return False
        End Try
        Return True
    End Function

End Class
