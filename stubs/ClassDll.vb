' Stand-in of the host program's class UP2013DLL.ClassDll, the driver of the programmer device
' (neither the host nor the device can be had). It simulates the programmer: its sockets each hold
' a SPI NAND chip kept in memory, reached through raw SPI cycles (op/Ip) and through the block
' calls. What a caller reads back is what was written or erased.
Imports UP2013Module.ModuleDLL

Namespace UP2013DLL

    ''' <summary>A simulated SPI NAND chip: pages of main+spare bytes, feature registers, OTP pages, UID.</summary>
    Public Class SpiNandChip
        Public PageSize As Integer, PagesPerBlock As Integer, Blocks As Integer
        Public Id() As Byte
        Public Uid(15) As Byte
        Public A0 As Byte = &H7C, B0 As Byte = &H18, C0 As Byte
        Public OtpLocked As Boolean
        Public Otp As New Dictionary(Of Integer, Byte())
        Public Cache() As Byte
        ''' <summary>Blocks not yet written stay Nothing and read as erased (FF).</summary>
        Public Data()() As Byte
        Private Shared ReadOnly rnd As New Random()

        Public Sub New(pageSize As Integer, pagesPerBlock As Integer, blocks As Integer, id() As Byte)
            Me.PageSize = pageSize : Me.PagesPerBlock = pagesPerBlock : Me.Blocks = blocks : Me.Id = id
            ReDim Data(blocks - 1)
            Cache = Enumerable.Repeat(CByte(&HFF), pageSize).ToArray()
            SyncLock rnd
                rnd.NextBytes(Uid)
            End SyncLock
            ' The unique ID sits on OTP page 6 as 16 copies of itself and its complement; the
            ' other OTP pages are blank.
            Dim uidPage() As Byte = Enumerable.Repeat(CByte(&HFF), PageSize).ToArray()
            For slot As Integer = 0 To 15
                For k As Integer = 0 To 15
                    uidPage(slot * 32 + k) = Uid(k)
                    uidPage(slot * 32 + 16 + k) = CByte(Uid(k) Xor &HFF)
                Next
            Next
            Otp(6) = uidPage
        End Sub

        Public ReadOnly Property OtpMode As Boolean
            Get
                Return (B0 And &H40) <> 0
            End Get
        End Property

        ''' <summary>Returns the page (main+spare) to read or write; an OTP page while B0 has OTP access set.</summary>
        Public Function Page(pageNo As Long, forWrite As Boolean) As Byte()
            If OtpMode Then
                If Not Otp.ContainsKey(CInt(pageNo)) Then Otp(CInt(pageNo)) = Enumerable.Repeat(CByte(&HFF), PageSize).ToArray()
                Return Otp(CInt(pageNo))
            End If
            ' Address bits above the chip's size are not decoded: the address wraps around.
            Dim blk As Integer = CInt((pageNo \ PagesPerBlock) Mod Blocks)
            If blk < 0 Then Return Nothing
            If Data(blk) Is Nothing Then
                If Not forWrite Then Return Enumerable.Repeat(CByte(&HFF), PageSize).ToArray()
                Data(blk) = Enumerable.Repeat(CByte(&HFF), PageSize * PagesPerBlock).ToArray()
            End If
            Dim p(PageSize - 1) As Byte
            Array.Copy(Data(blk), CInt(pageNo Mod PagesPerBlock) * PageSize, p, 0, PageSize)
            Return p
        End Function

        ''' <summary>Programs a page: bits only go from 1 to 0, as in NAND. False when the page can't be programmed.</summary>
        Public Function Program(pageNo As Long, dat() As Byte, col As Integer) As Boolean
            If OtpMode AndAlso OtpLocked Then Return False
            Dim p() As Byte = Page(pageNo, True)
            If p Is Nothing Then Return False
            For i As Integer = 0 To dat.Length - 1
                If col + i >= PageSize Then Exit For
                p(col + i) = p(col + i) And dat(i)
            Next
            If Not OtpMode Then Array.Copy(p, 0, Data(CInt((pageNo \ PagesPerBlock) Mod Blocks)), CInt(pageNo Mod PagesPerBlock) * PageSize, PageSize)
            Return True
        End Function

        Public Function EraseBlock(blk As Long) As Boolean
            If blk < 0 Then Return False
            Data(CInt(blk Mod Blocks)) = Nothing
            Return True
        End Function

        ''' <summary>Marks a block bad as the factory does: a non-FF byte at the start of the spare area of its first page.</summary>
        Public Sub MarkBad(blk As Integer, markAddr As Integer)
            Program(CLng(blk) * PagesPerBlock, New Byte() {0}, markAddr)
        End Sub
    End Class

    Public Class ClassDll
        Public Event ReportDll(ByVal rep As String)

        ''' <summary>The chips in the programmer's sockets, shared by every ClassDll as one device is. A test may replace or change them.</summary>
        Public Shared Sockets() As SpiNandChip
        ''' <summary>Sockets that hold no chip (a bit per socket); set only by tests.</summary>
        Public Shared EmptyMask As Integer

        ''' <summary>A touch check takes as long as a round trip to the programmer.</summary>
        Private Const TouchPollMs As Integer = 20

        Private mDev As gDeviceStructure, mOpt As gOptionStructure
        Private mMd As Integer = 1
        Private mFrame As New List(Of Byte), mReads As Integer, mInFrame As Boolean

        Public Property Cancel As Boolean

        Public Property Dev As gDeviceStructure
            Get
                Return mDev
            End Get
            Set(value As gDeviceStructure)
                mDev = value
                InsertChips(False)
            End Set
        End Property

        Public Property Opt As gOptionStructure
            Get
                Return mOpt
            End Get
            Set(value As gOptionStructure)
                mOpt = value
            End Set
        End Property

        Public Function GetDev() As Boolean
            Return mDev.Md > 0
        End Function

        Public Function GetOpt() As Boolean
            Return mOpt.AppName IsNot Nothing
        End Function

        Public Function GetDat() As Boolean
            Return Sockets IsNot Nothing
        End Function

        ''' <summary>Reconnects to the programmer: a command frame in progress is dropped.</summary>
        Public Sub rc()
            mFrame.Clear() : mInFrame = False
        End Sub

        Private Function IdBytes() As Byte()
            Dim s As String = mDev.IdManuNand & mDev.IdDevNand
            Dim b As New List(Of Byte)
            For i As Integer = 0 To s.Length - 2 Step 2
                b.Add(Convert.ToByte(s.Substring(i, 2), 16))
            Next
            Return b.ToArray()
        End Function

        ''' <summary>Puts chips of the selected device into the sockets (fresh ones where renew is set or the geometry changed).</summary>
        Private Sub InsertChips(renew As Boolean)
            If mDev.SizeNandPage Is Nothing OrElse mDev.Md <= 0 Then Return
            Dim pageSize As Integer = mDev.SizeNandPage(0)
            Dim ppb As Integer = mDev.SizeNandBlock(0) \ pageSize
            Dim blocks As Integer = mDev.SizeNandBlockSum(0)
            Dim id() As Byte = IdBytes()
            If Sockets Is Nothing OrElse Sockets.Length <> mDev.Md Then ReDim Preserve Sockets(mDev.Md - 1)
            For i As Integer = 0 To mDev.Md - 1
                Dim c As SpiNandChip = Sockets(i)
                If renew OrElse c Is Nothing OrElse c.PageSize <> pageSize OrElse c.PagesPerBlock <> ppb OrElse c.Blocks <> blocks Then
                    Sockets(i) = New SpiNandChip(pageSize, ppb, blocks, id)
                End If
            Next
        End Sub

        Private Iterator Function Chips(md As Integer) As IEnumerable(Of Integer)
            If Sockets Is Nothing Then Return
            For i As Integer = 0 To Sockets.Length - 1
                If (md And (1 << i)) <> 0 AndAlso (EmptyMask And (1 << i)) = 0 AndAlso Sockets(i) IsNot Nothing Then Yield i
            Next
        End Function

        Private Function Present(md As Integer) As Integer
            Dim m As Integer = 0
            For Each i In Chips(md)
                m = m Or (1 << i)
            Next
            Return m
        End Function

#Region "Raw SPI cycles"
        ''' <summary>op(10, 0/1) frames a command, op(23/24, b) sends a byte, op(35, mask) selects sockets, op(20, …) defines the cache.</summary>
        Public Sub op(ByVal code As Integer, ByVal value As Integer)
            Select Case code
                Case gOperationCode.CEHigh
                    ExecuteFrame()
                    mInFrame = (value = 0)
                Case gOperationCode.WriteCommand, gOperationCode.WriteAddress
                    ' Outside a CE frame (parallel NAND), a command byte ends the command before it.
                    If Not mInFrame AndAlso code = gOperationCode.WriteCommand Then ExecuteFrame()
                    mFrame.Add(CByte(value And &HFF))
                Case gOperationCode.SetMd
                    mMd = value
            End Select
        End Sub

        Private Sub ExecuteFrame()
            If mFrame.Count > 0 Then
                For Each i In Chips(mMd)
                    Execute(Sockets(i), mFrame)
                Next
            End If
            mFrame.Clear() : mReads = 0
        End Sub

        ''' <summary>Ip(22) returns the next byte the command in the frame answers (from the first selected chip).</summary>
        Public Function Ip(ByVal code As Integer) As Integer
            If code <> gOperationCode.ReadData OrElse mFrame.Count = 0 Then Return &HFF
            Dim k As Integer = mReads
            mReads += 1
            For Each i In Chips(mMd)
                Return Answer(Sockets(i), mFrame, k)
            Next
            Return &HFF
        End Function

        Private Shared Function Feature(c As SpiNandChip, reg As Integer) As Byte
            Select Case reg
                Case &HA0 : Return c.A0
                Case &HB0 : Return CByte(c.B0 Or If(c.OtpLocked, &H80, 0))
                Case &HC0 : Return c.C0
            End Select
            Return 0
        End Function

        Private Shared Function Answer(c As SpiNandChip, f As List(Of Byte), k As Integer) As Integer
            Select Case f(0)
                Case &HF, &H5
                    Return Feature(c, If(f.Count > 1, f(1), &HC0))
                Case &H9F
                    ' One dummy byte (written or read) comes before the manufacturer and device IDs.
                    Dim n As Integer = f.Count - 1 + k - 1
                    If n < 0 Then Return 0
                    Return If(n < c.Id.Length, c.Id(n), 0)
                Case &H90
                    Return If(k < c.Id.Length, c.Id(k), 0)
                Case &H3, &HB
                    Dim col As Integer = If(f.Count > 2, (f(1) << 8 Or f(2)) And &HFFF, 0)
                    Return c.Cache((col + k) Mod c.PageSize)
                Case &H4B
                    Return c.Uid(k Mod 16)
                Case &HA5
                    Return 0
            End Select
            Return &HFF
        End Function

        Private Shared Function PageAddress(f As List(Of Byte)) As Long
            If f.Count < 4 Then Return 0
            Return CLng(f(1)) << 16 Or CLng(f(2)) << 8 Or f(3)
        End Function

        Private Shared Sub Execute(c As SpiNandChip, f As List(Of Byte))
            Select Case f(0)
                Case &HFF
                    c.C0 = 0 : c.B0 = CByte(c.B0 And &H3F)
                Case &H6
                    c.C0 = CByte(c.C0 Or 2)
                Case &H4
                    c.C0 = CByte(c.C0 And Not 2)
                Case &H1F
                    If f.Count < 3 Then Return
                    If f(1) = &HA0 Then c.A0 = f(2)
                    If f(1) = &HB0 Then c.B0 = f(2)
                Case &H13
                    Dim p() As Byte = c.Page(PageAddress(f), False)
                    c.Cache = If(p Is Nothing, Enumerable.Repeat(CByte(&HFF), c.PageSize).ToArray(), p)
                    c.C0 = CByte(c.C0 And Not 1)
                Case &H2, &H84, &H32, &H34
                    If f(0) = &H2 OrElse f(0) = &H32 Then c.Cache = Enumerable.Repeat(CByte(&HFF), c.PageSize).ToArray()
                    Dim col As Integer = If(f.Count > 2, (f(1) << 8 Or f(2)) And &HFFF, 0)
                    For i As Integer = 3 To f.Count - 1
                        If col + i - 3 < c.PageSize Then c.Cache(col + i - 3) = f(i)
                    Next
                Case &H10
                    Dim ok As Boolean = (c.C0 And 2) <> 0
                    If ok AndAlso (c.B0 And &HC0) = &HC0 Then
                        c.OtpLocked = True
                    ElseIf ok Then
                        ok = c.Program(PageAddress(f), c.Cache, 0)
                    End If
                    c.C0 = CByte((c.C0 And Not 3) Or If(ok, 0, 8))
                Case &HD8
                    Dim ok As Boolean = (c.C0 And 2) <> 0 AndAlso c.EraseBlock(PageAddress(f) \ c.PagesPerBlock)
                    c.C0 = CByte((c.C0 And Not 3) Or If(ok, 0, 4))
            End Select
        End Sub
#End Region

#Region "Block calls"
        ''' <summary>sizeBlock bytes from chip byte address addr, sizePage bytes of each page (main only, or main and spare).</summary>
        Public Function ReadNand(ByVal buf() As Byte, ByVal addr As Long, ByVal sizeBlock As Integer, ByVal sizePage As Integer, ByVal md As Integer, ByRef rmd As Integer) As gRes
            If Cancel Then Return gRes.Cancel
            rmd = 0
            For Each i In Chips(md)
                Dim c As SpiNandChip = Sockets(i)
                Dim first As Long = addr \ c.PageSize
                For n As Integer = 0 To (sizeBlock + sizePage - 1) \ sizePage - 1
                    Dim p() As Byte = c.Page(first + n, False)
                    If p Is Nothing Then Exit For
                    Dim len As Integer = Math.Min(Math.Min(sizePage, c.PageSize), Math.Min(sizeBlock - n * sizePage, buf.Length - n * sizePage))
                    If len > 0 Then Array.Copy(p, 0, buf, n * sizePage, len)
                Next
                rmd = rmd Or (1 << i)
                Exit For
            Next
            Return gRes.OK
        End Function

        Private Function WriteEach(ByVal data As Func(Of Integer, Byte()), ByVal addr() As Long, ByVal sizeBlock As Integer, ByVal sizePage As Integer, ByVal md As Integer, ByRef rmd As Integer) As gRes
            If Cancel Then Return gRes.Cancel
            rmd = 0
            For Each i In Chips(md)
                Dim c As SpiNandChip = Sockets(i)
                Dim ok As Boolean = True
                Dim first As Long = addr(Math.Min(i, addr.Length - 1)) \ c.PageSize
                For n As Integer = 0 To (sizeBlock + sizePage - 1) \ sizePage - 1
                    Dim d() As Byte = data(n)
                    If d Is Nothing Then Exit For
                    ok = ok And c.Program(first + n, d, 0)
                Next
                If ok Then rmd = rmd Or (1 << i)
            Next
            Return gRes.OK
        End Function

        Private Shared Function Slice(buf() As Byte, n As Integer, sizePage As Integer, sizeBlock As Integer) As Byte()
            Dim len As Integer = Math.Min(sizePage, Math.Min(sizeBlock, buf.Length) - n * sizePage)
            If len <= 0 Then Return Nothing
            Dim d(len - 1) As Byte
            Array.Copy(buf, n * sizePage, d, 0, len)
            Return d
        End Function

        Private Shared Function FromFile(fs As IO.Stream, offset As Long, sizeBlock As Integer) As Byte()
            Dim b() As Byte = Enumerable.Repeat(CByte(&HFF), sizeBlock).ToArray()
            fs.Seek(offset, IO.SeekOrigin.Begin)
            Dim got As Integer = 0
            Do While got < sizeBlock
                Dim r As Integer = fs.Read(b, got, sizeBlock - got)
                If r <= 0 Then Exit Do
                got += r
            Loop
            Return b
        End Function

        Public Function WriteNand(ByVal buf() As Byte, ByVal addr() As Long, ByVal sizeBlock As Integer, ByVal sizePage As Integer, ByVal md As Integer, ByRef rmd As Integer) As gRes
            Return WriteEach(Function(n) Slice(buf, n, sizePage, sizeBlock), addr, sizeBlock, sizePage, md, rmd)
        End Function

        Public Function WriteNand(ByVal fs As IO.FileStream, ByVal fileOffset As Long, ByVal addr() As Long, ByVal sizeBlock As Integer, ByVal sizePage As Integer, ByVal md As Integer, ByRef rmd As Integer) As gRes
            Return WriteNand(FromFile(fs, fileOffset, sizeBlock), addr, sizeBlock, sizePage, md, rmd)
        End Function

        ''' <summary>A socket passes when no sector of swByte bytes (the whole page when 0) has more than swBit flipped bits.</summary>
        Private Function Compare(ByVal expect() As Byte, ByVal addr() As Long, ByVal sizeBlock As Integer, ByVal sizePage As Integer, ByVal md As Integer, ByRef rmd As Integer, ByVal swBit As Integer, ByVal swByte As Integer) As gRes
            If Cancel Then Return gRes.Cancel
            rmd = 0
            Dim res As gRes = gRes.OK
            For Each i In Chips(md)
                Dim c As SpiNandChip = Sockets(i)
                Dim ok As Boolean = True
                Dim first As Long = addr(Math.Min(i, addr.Length - 1)) \ c.PageSize
                Dim sector As Integer = If(swByte > 0, swByte, sizePage)
                For n As Integer = 0 To (sizeBlock + sizePage - 1) \ sizePage - 1
                    If Not ok Then Exit For
                    Dim p() As Byte = c.Page(first + n, False)
                    If p Is Nothing Then ok = False : Exit For
                    Dim flips As Integer = 0
                    For k As Integer = 0 To Math.Min(sizePage, c.PageSize) - 1
                        Dim at As Integer = n * sizePage + k
                        If at >= sizeBlock OrElse at >= expect.Length Then Exit For
                        If k Mod sector = 0 Then flips = 0
                        Dim x As Integer = p(k) Xor expect(at)
                        Do While x <> 0
                            flips += x And 1 : x >>= 1
                        Loop
                        If flips > swBit Then ok = False : Exit For
                        If flips > 0 Then res = gRes.Warning
                    Next
                Next
                If ok Then rmd = rmd Or (1 << i)
            Next
            Return res
        End Function

        Public Function VerifyNand(ByVal buf() As Byte, ByVal addr() As Long, ByVal sizeBlock As Integer, ByVal sizePage As Integer, ByVal md As Integer, ByRef rmd As Integer, ByVal swBit As Integer, ByVal swByte As Integer) As gRes
            Return Compare(buf, addr, sizeBlock, sizePage, md, rmd, swBit, swByte)
        End Function

        Public Function VerifyNand(ByVal fs As IO.FileStream, ByVal fileOffset As Long, ByVal addr() As Long, ByVal sizeBlock As Integer, ByVal sizePage As Integer, ByVal md As Integer, ByRef rmd As Integer, ByVal swBit As Integer, ByVal swByte As Integer) As gRes
            Return Compare(FromFile(fs, fileOffset, sizeBlock), addr, sizeBlock, sizePage, md, rmd, swBit, swByte)
        End Function

        Public Function BlankNand(ByVal addr() As Long, ByVal sizeBlock As Integer, ByVal sizePage As Integer, ByVal md As Integer, ByRef rmd As Integer, ByVal swBit As Integer, ByVal swByte As Integer) As gRes
            Return Compare(Enumerable.Repeat(CByte(&HFF), sizeBlock).ToArray(), addr, sizeBlock, sizePage, md, rmd, swBit, swByte)
        End Function

        ''' <summary>Erases count blocks from block on the sockets in md; a cleared socket bit in skip(j) leaves block+j alone there. result(j) has a socket's bit set where the block was erased.</summary>
        Public Function EraseNandBlock(ByVal block As Long, ByVal count As Integer, ByVal sizeBlock As Integer, ByVal sizePage As Integer, ByVal md As Integer, ByVal skip() As Byte, ByVal result() As Byte) As gRes
            If Cancel Then Return gRes.Cancel
            For j As Integer = 0 To count - 1
                If j < result.Length Then result(j) = 0
                For Each i In Chips(md)
                    If skip IsNot Nothing AndAlso j < skip.Length AndAlso (skip(j) And (1 << i)) = 0 Then Continue For
                    If Sockets(i).EraseBlock(block + j) AndAlso j < result.Length Then result(j) = CByte(result(j) Or (1 << i))
                Next
            Next
            Return gRes.OK
        End Function

        ''' <summary>result(j) has the socket's bit set where block startBlock+j reads FF at markAddr of its first page.</summary>
        Public Function CheckNandBadBlock(ByVal startBlock As Integer, ByVal count As Integer, ByVal bw As Integer, ByVal sizeBlock As Integer, ByVal sizePage As Integer, ByVal markAddr As Integer, ByVal md As Integer, ByVal result() As Byte) As gRes
            If Cancel Then Return gRes.Cancel
            For j As Integer = 0 To Math.Min(count, result.Length) - 1
                result(j) = 0
                For Each i In Chips(md)
                    Dim c As SpiNandChip = Sockets(i)
                    Dim p() As Byte = c.Page(CLng(startBlock + j) * c.PagesPerBlock, False)
                    If p IsNot Nothing AndAlso p(Math.Min(markAddr, c.PageSize - 1)) = &HFF Then result(j) = CByte(result(j) Or (1 << i))
                Next
            Next
            Return gRes.OK
        End Function
#End Region

#Region "Programmer"
        Public Function SetMd(ByVal md As Integer) As gRes
            mMd = md
            Return gRes.OK
        End Function

        Public Function SetTimeout(ByVal pulse As Integer, ByVal timeout As Integer, ByVal timeoutAll As Integer) As gRes
            Return gRes.OK
        End Function

        Public Function SelectCeNand(ByVal ce As Integer) As gRes
            Return gRes.OK
        End Function

        Public Function dlOne(ByVal libNo As Integer) As gRes
            Return gRes.OK
        End Function

        Public Function ResetHard() As gRes
            For Each i In Chips(&HFF)
                Sockets(i).C0 = 0
            Next
            Return gRes.OK
        End Function

        Public Function PowerOn(ByVal md As Integer, ByVal vpp As Boolean, ByRef mdOver As Integer, ByRef over() As Byte) As gRes
            mdOver = 0
            Return gRes.OK
        End Function

        Public Function PowerOnOneByOne(ByVal md As Integer, ByVal vpp As Boolean, ByRef mdOver As Integer, ByVal over() As Byte) As gRes
            mdOver = 0
            Return gRes.OK
        End Function

        Public Function PowerOn0Ms(ByVal md As Integer, ByVal vpp As Boolean, ByVal spare As Integer, ByVal buf() As Byte) As gRes
            Return gRes.OK
        End Function

        Public Sub PowerOff()
        End Sub

        Public Sub LedOn(ByVal md As Integer, ByVal mask As Integer, ByVal mode As Integer)
        End Sub

        Public Sub LedOff(ByVal x As Integer)
        End Sub

        Public Sub LedMasterCard(ByVal a As Boolean, ByVal b As Boolean)
        End Sub

        Public Sub BeepGood()
        End Sub

        Public Sub BeepError()
        End Sub

        ''' <summary>touchOk: the sockets that hold a chip.</summary>
        Public Function CheckTouch(ByRef errDetail As String, ByRef touchOk As Integer, ByVal noWaitMask As Integer) As gRes
            If Cancel Then Return gRes.Cancel
            Threading.Thread.Sleep(TouchPollMs)
            touchOk = Present(&HFF)
            Return gRes.OK
        End Function

        ''' <summary>The operator takes the chips out and puts fresh blank ones in for the next cycle: touchOk is 0.</summary>
        Public Function CheckUnTouch(ByRef errDetail As String, ByRef touchOk As Integer, ByRef noWaitMask As Integer) As gRes
            If Cancel Then Return gRes.Cancel
            Threading.Thread.Sleep(TouchPollMs)
            InsertChips(True)
            touchOk = 0
            Return gRes.OK
        End Function

        Public Function CheckForTouch(ByVal x As Integer, ByRef md As Integer) As gRes
            md = Present(md)
            Return If(md <> 0, gRes.OK, gRes.NoTouch)
        End Function

        Public Function CheckForUnTouch(ByVal x As Integer) As gRes
            Return gRes.OK
        End Function

        Public Sub gad(cfgName() As String, adSn() As String, pcDate() As Date, dlSn() As Integer, dlTimes() As Integer)
            For i As Integer = 0 To cfgName.Length - 1
                cfgName(i) = "" : adSn(i) = "" : pcDate(i) = Date.MinValue : dlSn(i) = 0 : dlTimes(i) = 0
            Next
        End Sub

        ''' <summary>No eMMC on a SPI NAND socket.</summary>
        Public Function EmmcWriteExtCsd(ByVal addr As Integer, ByVal value As Integer) As gRes
            Return gRes.Fail
        End Function
#End Region

    End Class

End Namespace
