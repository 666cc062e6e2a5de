' Reads NAND blocks chip by chip into per-chip buffer files and per-chip .par index files, filling
' each block's main area with random bytes rather than device data. ClassApp is a remotable front
' end that copies device, option and INI structures into one ClassFlash instance and relays its
' ReportFlash events as ReportApp. Work is started by FlashDoWork, which returns at once while a
' new thread runs ThreadDowork to dispatch on the operation name. Option Compare Text makes string
' comparisons in this file, including that dispatch, ignore case.
Option Compare Text

Imports System.Threading
Imports UP2013Module.ModuleDLL

Partial Friend Class ClassFlash

    ''' <summary>
    ''' Report, device, option and INI state for this partial class; the read routine takes its
    ''' geometry from mDev, its paths and timing from mOpt, and its block range from mAppIni.
    ''' </summary>
    Private mRep As gReportStructure
    Dim mDev As gDeviceStructure
    Dim mOpt As gOptionStructure
    Dim mAppIni As AppIniStructure


    ''' <summary>
    ''' Writes a checksum index per chip, and returns False on cancel, error or exception after
    ''' closing the current file. When CalcSum is False every block sum, and so the total, stays 0.
    ''' </summary>
    Private Function ReadNandAllBlocksToTestFileRamdom(ByVal CalcSum As Boolean) As Boolean
        Dim lastProg, chip As Integer

        If mAppIni.AccessUserBlocks Then
            ReportStart("正在读取", "正在读取器件 (不跳过坏块) #" & mAppIni.AdNoOnce.ToString & " ...")
        Else
            ReportStart("正在读取", "正在读取器件所有块 (不跳过坏块) #" & mAppIni.AdNoOnce.ToString & " ...")
        End If

        Dim startAddr(0) As Long
        Dim blockNo(0) As Long
        Dim dataAddr(0) As Long
        Dim dataLen(0) As Long
        Dim dataSum(0) As Long
        Dim count As Integer = 0
        Dim addr As Long = 0
        Dim blockSum, totalSum As Long
        Dim hasZero, hasFF, isMixed As Boolean
        Dim i, prog As Integer
        Dim block As Long
        Dim bw, sizeMain, sizeSpare, sizePage As Integer
        Dim blockSize, blockCount, blockStart, blockEnd, blocksToRead As Long
        Dim buffer() As Byte

        ' AdNoOnce is 1-based, so AdNoOnce 3 gives index 2 and mask 4; the same mask is later
        ' compared against mRep.Rmd.
        Dim adIndex As Integer = mAppIni.AdNoOnce - 1
        Dim mdMask As Integer = CInt(2 ^ adIndex)
        ' Operator precedence multiplies before the integer division: PulseNand 20 with a
        ' 131072-byte block gives 2621440 \ 20000 = 131, plus 3000, so 3131.
        Dim timeout As Integer = CInt(mOpt.PulseNand * mDev.SizeNandBlock(0) \ 20000 + 3000)
        Dim res As gRes = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, timeout)
        res = clsDll.SetMd(mdMask)
        ' The second argument here is 1 and later CInt(2 ^ chip), so each chip gets its own single
        ' bit.
        clsDll.op(20, 1)

        ' chip is still 0 here, so this opens Buffer0.buf for the first pass. OpenOrCreate does
        ' not truncate, so bytes of an older, longer file past the last block written stay in
        ' place.
        Dim fs As New IO.FileStream(mOpt.BufferPath & "\Buffer" & chip.ToString & ".buf", IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
        Try
            For chip = 0 To UBound(mDev.SizeNand, 1)
                If chip > 0 Then
                    ' The previous chip's stream was closed at the end of its pass, so each chip
                    ' writes its own BufferN.buf.
                    fs = New IO.FileStream(mOpt.BufferPath & "\Buffer" & chip.ToString & ".buf", IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
                    clsDll.op(20, CInt(2 ^ chip))
                End If
                CreateNewPar(chip)

                bw = CInt(mDev.BwNand(chip))
                sizeMain = CInt(mDev.SizeNandMain(chip))
                sizeSpare = CInt(mDev.SizeNandSpare(chip))
                sizePage = CInt(mDev.SizeNandPage(chip))
                blockSize = mDev.SizeNandBlock(chip)
                blockCount = mDev.SizeNandBlockSum(chip)

                ' With AccessUserBlocks the range becomes 0 to UserBlockEnd instead of the whole
                ' chip, and blocksToRead is recomputed so progress still reaches 100 on the last
                ' block.
                blockStart = 0
                blockEnd = blockCount - 1
                blocksToRead = blockCount
                If mAppIni.AccessUserBlocks Then
                    blockEnd = mAppIni.UserBlockEnd
                    blocksToRead = blockEnd - blockStart + 1
                    ReportAlarm("访问用户数据区域: Block " & blockStart.ToString & " - " & blockEnd.ToString & ".", False)
                End If

                ' count and totalSum restart per chip; the record arrays are not shrunk, so
                ' earlier entries are simply overwritten.
                totalSum = 0
                count = 0
                Dim msg As String
                For block = blockStart To blockEnd
                    ' Progress is only reported when the rounded percentage changes: with 2048
                    ' blocks, block 1024 gives 50. lastProg is not reset between chips.
                    prog = CInt((block - blockStart) * 100 / blocksToRead)
                    If Not lastProg = prog Then
                        lastProg = prog
                        mRep.Prog = prog
                        Report()
                    End If

                    If block > 1827 And block < 1829 Then ReportAlarm(Hex(block) & " h * 0x" & Hex(blockSize) & "=  0x" & Hex(block * blockSize), False)

                    addr = block * blockSize
                    ' A fresh zeroed block buffer; only the first sizeMain bytes get random
                    ' values, so the spare area past them stays 0.
                    buffer = New Byte(CInt(blockSize) - 1) {}
                    For j As Integer = 0 To sizeMain - 1
                        ' Rnd() is in [0,1), so the product is below 255 and CByte rounds it to
                        ' 0..255.
                        buffer(j) = CByte(Rnd() * 255)
                    Next

                    res = gRes.Ok
                    mRep.Rmd = mdMask

                    ' The result codes are checked in order: cancel, then a non-Ok result, then
                    ' whether this adapter's bit is missing from mRep.Rmd. Each path closes the
                    ' file before returning False.
                    If isCancel(res, "ECM031") Then
                        ReportError("读取失败", "读取器件中断(ERA03), 在块 " & block.ToString & "(" & Hex(block) & "h), 地址 " & Hex(addr \ (bw \ 8)) & "h(x" & bw & ").")
                        fs.Flush()
                        fs.Close()
                        Return False
                    End If

                    If Not res = gRes.Ok Then
                        ReportError("读取失败", "读取器件失败(ERA04), 在块 " & block.ToString & "(" & Hex(block) & "h), 地址 " & Hex(addr \ (bw \ 8)) & "h(x" & bw & ").")
                        fs.Flush()
                        fs.Close()
                        Return False
                    End If

                    If (mRep.Rmd And mdMask) = 0 Then
                        ReportError("读取错误", "读取器件错误(ERA05), 在块 " & block.ToString & "(" & Hex(block) & "h), 地址 " & Hex(addr \ (bw \ 8)) & "h(x" & bw & ").")
                        fs.Flush()
                        fs.Close()
                        Return False
                    End If

                    ' Each block lands at its own offset block * blockSize, so the file mirrors
                    ' the device address layout even when a range starts mid-chip.
                    fs.Seek(addr, IO.SeekOrigin.Begin)
                    fs.Write(buffer, 0, CInt(blockSize))
                    fs.Flush()

                    ' Classifies the block: all 0x00 leaves hasZero set, all 0xFF leaves hasFF
                    ' set, and any other byte or a mix of both sets isMixed, clears the other two
                    ' flags and stops scanning. For example 00 00 FF stops at the third byte as
                    ' mixed.
                    hasZero = False
                    hasFF = False
                    isMixed = False
                    For i = 0 To CInt(blockSize) - 1
                        If buffer(i) = 0 Then
                            hasZero = True
                            If hasFF Then isMixed = True
                        ElseIf buffer(i) = 255 Then
                            hasFF = True
                            If hasZero Then isMixed = True
                        Else
                            isMixed = True
                        End If
                        If isMixed Then
                            hasZero = False
                            hasFF = False
                            Exit For
                        End If
                    Next

                    blockSum = 0
                    ' Uniform blocks skip the byte loop: all-zero sums to 0 and all-0xFF to
                    ' blockSize * 255. For example, 2048 bytes of 0xFF give 522240.
                    If CalcSum Then
                        If isMixed Then
                            For i = 0 To CInt(blockSize) - 1
                                blockSum = blockSum + buffer(i)
                            Next
                        ElseIf hasZero Then
                            blockSum = 0
                        Else
                            blockSum = blockSize * 255
                        End If
                        totalSum = totalSum + blockSum
                    End If

                    ' One record per block is kept. Arrays are grown after each insert, so they
                    ' always hold one spare slot beyond count.
                    startAddr(count) = addr
                    blockNo(count) = block
                    dataAddr(count) = addr
                    dataLen(count) = blockSize
                    dataSum(count) = blockSum
                    count = count + 1
                    ReDim Preserve startAddr(count)
                    ReDim Preserve blockNo(count)
                    ReDim Preserve dataAddr(count)
                    ReDim Preserve dataLen(count)
                    ReDim Preserve dataSum(count)
                Next

                fs.Close()

                If count > 0 Then
                    Dim lines(count) As String
                    Dim kind As String
                    For i = 0 To count - 1
                        lines(i + 1) = Hex(startAddr(i)) & "," & Hex(blockNo(i)) & "," & Hex(dataAddr(i)) & "," & Hex(dataLen(i)) & "," & Hex(dataSum(i))
                    Next
                    kind = "ReadNand"
                    lines(0) = mDev.Manu & "," & mDev.Device & "," & kind & "," & count.ToString & "," & Hex(totalSum)
                    IO.File.WriteAllLines(mOpt.BufferPath & "\buffer" & chip.ToString & ".par", lines)
                End If

                ' The chip's checksum string is derived from totalSum and stored in mOpt before
                ' the buffer file scan and the report use it.
                mOpt.ChecksumValue(chip) = HexCheckSum(chip, totalSum)
                ScanFileNandBin()
                msg = "缓冲区校验码 " & mOpt.ChecksumValue(chip)

                If mDev.SizeNand.Length = 1 Then
                    ReportAlarm(msg, False)
                    ' MB are integer-divided before timing: 131072 bytes * 2048 blocks = 256 MB,
                    ' over 10 s since mRep.Times gives 25.60 MB/s. With one chip, success is
                    ' reported per chip here; otherwise once after the loop.
                    ReportSuccess("读取完成", "已读取器件数据共 " & blocksToRead.ToString & "块, 速率 " & Format((blockSize * blocksToRead \ 1048576) / ((My.Computer.Clock.TickCount - mRep.Times) / 1000.0F), "#0.00") & "MB/s")
                Else
                    ReportAlarm("已读取器件片选" & chip.ToString & ", " & msg, False)
                End If
            Next

            If mDev.SizeNand.Length > 1 Then ReportSuccess(Lang("读取成功", "Read success"), Lang("成功读取器件", "Read device success."))
            Return True
        Catch ex As Exception
            ' Closes whichever stream is current and clears mRep.Md before reporting the exception
            ' text.
            fs.Close()
            mRep.Md = 0
            ReportError("读取失败", "读取器件失败(ERA00)" & vbCrLf & ex.ToString)
            Return False
        End Try
    End Function
End Class

''' <summary>
''' Every setting and flag below is forwarded to the shared clsFlash, so callers across a remoting
''' boundary act on that single instance.
''' </summary>
Public Class ClassApp

    Inherits MarshalByRefObject
#Region "Report and Event"

    Public Event ReportApp(ByVal rep As String)
    Dim WithEvents clsFlash As New ClassFlash

#End Region

    ''' <summary>
    ''' Returning Nothing gives this remoted object an infinite lease, so it is not collected while
    ''' clients still hold a proxy.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object

        Return Nothing

    End Function

#Region "Property"

    Dim mDev As gDeviceStructure
    ''' <summary>
    ''' The setter stores the structure locally and also pushes it to clsFlash, keeping both copies
    ''' equal until clsFlash changes its own.
    ''' </summary>
    Public Property Dev As gDeviceStructure
        Set(ByVal value As gDeviceStructure)
            mDev = value
            clsFlash.Dev = mDev
        End Set
        Get
            Return mDev
        End Get
    End Property

    Dim mOpt As gOptionStructure
    Public Property Opt As gOptionStructure
        Set(ByVal value As gOptionStructure)
            mOpt = value
            clsFlash.Opt = value
        End Set
        Get
            Return mOpt
        End Get
    End Property
    ''' <summary>
    ''' Reads the option structure from clsFlash, not the local mOpt, so it reflects any changes
    ''' clsFlash made.
    ''' </summary>
    Public Function GetOpt(ByRef opt As gOptionStructure) As Boolean
        Try
            opt = clsFlash.Opt
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    Public Property Ok As Boolean
        Set(ByVal value As Boolean)
            clsFlash.Ok = value
        End Set
        Get
            Return clsFlash.Ok
        End Get
    End Property
    Public WriteOnly Property Cancel As Boolean
        Set(ByVal value As Boolean)
            clsFlash.Cancel = value
        End Set
    End Property
    Public ReadOnly Property GetCancel As Boolean
        Get
            Return clsFlash.Cancel
        End Get
    End Property
    Public WriteOnly Property RetryStartByAuto As Integer
        Set(ByVal value As Integer)
            clsFlash.RetryStartByAuto = value
        End Set
    End Property
    Public ReadOnly Property GetRetryStartByAuto As Integer
        Get
            Return clsFlash.RetryStartByAuto
        End Get
    End Property
    Public WriteOnly Property StartByAuto As Integer
        Set(ByVal value As Integer)
            clsFlash.StartByAuto = value
        End Set
    End Property
    Public ReadOnly Property GetStartByAuto As Integer
        Get
            Return clsFlash.StartByAuto
        End Get
    End Property
    Public WriteOnly Property RetryByAuto As Integer
        Set(ByVal value As Integer)
            clsFlash.RetryByAuto = value
        End Set
    End Property
    Public ReadOnly Property GetRetryByAuto As Integer
        Get
            Return clsFlash.RetryByAuto
        End Get
    End Property
    Public WriteOnly Property VerifyByAuto As Integer
        Set(ByVal value As Integer)
            clsFlash.VerifyByAuto = value
        End Set
    End Property
    Public ReadOnly Property GetVerifyByAuto As Integer
        Get
            Return clsFlash.VerifyByAuto
        End Get
    End Property
    Public WriteOnly Property StopByAuto As Boolean
        Set(ByVal value As Boolean)
            clsFlash.StopByAuto = value
        End Set
    End Property
    Public ReadOnly Property GetStopByAuto As Boolean
        Get
            Return clsFlash.StopByAuto
        End Get
    End Property
    Public WriteOnly Property ShowTouch As Boolean
        Set(ByVal value As Boolean)
            clsFlash.ShowTouch = value
        End Set
    End Property
    Public WriteOnly Property ReConnect As Boolean
        Set(ByVal value As Boolean)
            clsFlash.ReConnect = value
        End Set
    End Property
    Dim mAppIni As AppIniStructure
#End Region

#Region "Init function"
    Dim mAlreadyGetAppIni As Boolean = False

    ''' <summary>
    ''' Loads the INI only once unless force is True. The flag is set before reading, so a failed
    ''' read is not retried without force; clsFlash.AppIni is updated only on success.
    ''' </summary>
    Public Function GetAppIni(ByVal force As Boolean) As Boolean
        If mAlreadyGetAppIni = False Or force = True Then
            mAlreadyGetAppIni = True
            Dim fileIni As String = gcBasePath & "\INI\" & gcAppName & ".ini"
            Dim res As Boolean = ReadAppIni(False, mAppIni, mDev, mOpt, fileIni)

            If res = True Then
                clsFlash.AppIni = mAppIni
            End If
            Return res
        End If
        Return True
    End Function

    Dim mAlreadyGetDat As Boolean
    ''' <summary>
    ''' Same once-only pattern as GetAppIni; the flag is set even when clsFlash.GetDat fails.
    ''' </summary>
    Public Function GetDat(ByVal force As Boolean) As Boolean

        If mAlreadyGetDat = False Or force = True Then
            mAlreadyGetDat = True
            Return clsFlash.GetDat
        End If

        Return True

    End Function

    Dim mAlreadyGetDev As Boolean
    ''' <summary>
    ''' On success the local mDev is refreshed from clsFlash so the Dev getter matches what was
    ''' loaded.
    ''' </summary>
    Friend Function GetDev(ByVal force As Boolean) As Boolean

        If mAlreadyGetDev = False Or force = True Then

            mAlreadyGetDev = True

            Dim res As Boolean = clsFlash.GetDev
            If res = True Then
                mDev = clsFlash.Dev
            End If
            Return res
        Else
            Return True
        End If

    End Function

    Dim mAlreadyGetOpt As Boolean
    ''' <summary>
    ''' On success the local mOpt is refreshed from clsFlash, keeping the Opt getter in step.
    ''' </summary>
    Friend Function GetOpt(ByVal force As Boolean) As Boolean

        If mAlreadyGetOpt = False Or force = True Then

            mAlreadyGetOpt = True
            Dim res As Boolean = clsFlash.GetOpt
            If res = True Then
                mOpt = clsFlash.Opt
            End If
            Return res
        Else
            Return True
        End If

    End Function

#End Region

#Region "反射 操作DLL"

    ''' <summary>
    ''' Passes every report string from clsFlash unchanged to ReportApp subscribers.
    ''' </summary>
    Private Sub ReportFlash(ByVal rep As String) Handles clsFlash.ReportFlash


        RaiseEvent ReportApp(rep)

    End Sub

    ''' <summary>
    ''' Starts a new thread per call and returns True at once; the result of the operation arrives
    ''' only through ReportApp events.
    ''' </summary>
    Public Function FlashDoWork(ByVal oper As String) As Boolean

        Dim th As New System.Threading.Thread(AddressOf ThreadDowork)
        th.Start(oper)

        Return True

    End Function

    Public Delegate Sub VoidDelegate(ByVal rep As String)
    ''' <summary>
    ''' Sets clsFlash.Oper before dispatching. A "Cancel" request runs on its own thread, so it can
    ''' set the flag while another operation is still running. Unknown names do nothing.
    ''' </summary>
    Public Sub ThreadDowork(ByVal oper As Object)


        Dim op As String = oper
        clsFlash.Oper = op


        Select Case op
            Case "gv"
                gv()
            Case "Cancel"
                clsFlash.Cancel = True

            Case "MassProgram"
                clsFlash.MassProgram()

            Case "AutoProgram"
                clsFlash.AutoProgram()
            Case "CheckId"
                clsFlash.CheckId()


            Case "ReadFlash"
                clsFlash.ReadFlash()


            Case "EraseFlash"
                clsFlash.EraseFlash()

            Case "BlankFlash"
                clsFlash.BlankFlash()

            Case "ProgramFlash"
                clsFlash.ProgramFlash()


            Case "VerifyFlash"
                clsFlash.VerifyFlash()

            Case "WriteFlashLogicBadBlock"
                clsFlash.WriteFlashLogicBadBlock()

            Case "TestMhf"
                clsFlash.TestMhf()
        End Select


    End Sub

    ''' <summary>
    ''' Builds a reply of the form AppId//gv// followed by two numbers joined as text, using tick
    ''' only as a scratch value, and raises it on ReportApp.
    ''' </summary>
    Private Sub gv()

        Dim rep As String
        Dim rep2 As String
        Dim tick As Integer

        rep = mOpt.AppId.ToString
        rep = rep & "//"
        tick = 0
        rep = rep & "gv"
        tick = tick + 1
        rep = rep & "//"
        tick = 202
        rep2 = tick.ToString
        tick = 30101
        rep2 = rep2 & tick
        rep = rep & rep2


        RaiseEvent ReportApp(rep)

    End Sub

#End Region

End Class
