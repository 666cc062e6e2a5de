' Checks which programmer adapters hold a valid SPI NAND device and scans the devices that pass
' for bad blocks, using the adapter bit mask mRep.Md throughout. Adapter md owns bit 2^md. A check
' or scan that fails clears that adapter's bit so that later steps skip it. The ID checks try up
' to five read-ID command forms until the read ID matches the database IDs in mDev.
' CheckDevice_SpiNAND then reads the status register and, when enabled, the UID, storing them in
' mSpiReg, mSpiUid and mCid. The bad-block scans record newly found bad blocks in mBBT and hand
' per-adapter lists to CheckNandBadBlockOverrunByMd.
Imports Microsoft.VisualBasic.FileIO


Imports CyUSB

Imports UP2013DLL
Imports UP2013DLL.ClassMain
Imports UP2013Module
Imports UP2013Module.ModuleDLL
Imports UP2013Module.ModuleDLL.clsModuleType
Imports UP2013Module.ModuleCommon
Imports UP2013Module.ModuleDevice
Imports UP2013Module.ModuleOption

Partial Friend Class ClassFlash

#Region "SpiNand"
#Region "common"
    ''' <summary>
    ''' Returns True when at least one adapter bit is still set in mRep.Md after every selected
    ''' adapter has been checked.
    ''' </summary>
    Private Function CheckDevice_SpiNAND(ByVal StopById As Boolean) As Boolean
        ReportStart(Lang("检查器件", "Check"), Lang("正在检查器件", "Check Device") & CalcAdNo(mRep.Md, False) & " ...")
        Dim rc As gRes

        rc = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, 1000)
        rc = clsDll.SetMd(mRep.Md)
        If UCase(mDev.types) = "NAND" Then
            rc = clsDll.SelectCeNand(0)
        End If

        Dim bOK As Boolean
        Dim spare As Integer
        Dim ReadIdBuf(4) As Byte
        Dim RegBuf(2) As Byte

        Dim sSta As String, sErr As String, sCheck As String
        Dim sMID As String = "", sDID As String = ""
        mSpiReg = New Byte(128 - 1) {}
        ' mSpiReg holds 16 bytes per adapter (128 bytes for up to eight adapters), preset to FF so
        ' adapters that are never read keep FF.
        mSpiReg = Enumerable.Repeat(Of Byte)(CByte(&HFF), 128).ToArray()
        ' aReadIdCmd and aManuId run in parallel: index k of aManuId names the form that read-ID
        ' attempt k (case k below) uses.
        Dim aReadIdCmd() As String = {"(w9Fr00)", "(w9Fw00)", "(w9F)", "(w9Fw01)", "(w9Fw01r00)"}
        Dim aManuId() As String = {"X", "9F00", "9F", "9F01", "9F0100"}
        Dim thisMID As String = ""
        Dim thisDID As String = ""
        Dim md As Integer
        Dim rCmd, md1 As Integer
        ' md1 is this adapter's bit, so md = 3 gives md1 = 8, and adapters whose bit is clear in
        ' mRep.Md are skipped.
        For md = 0 To mDev.Md - 1
            md1 = CInt(2 ^ md)
            If (mRep.Md And md1) = 0 Then
                Continue For
            End If

            thisMID = ""
            thisDID = ""
            sSta = ""
            sErr = ""
            sCheck = ""

            bOK = False
            ' The first attempt uses the command form that matches mDev.IdManuNor. If that value
            ' is not in aManuId, IndexOf gives -1, the Case Else branch resets rCmd to 0 and the
            ' scan starts from the first form.
            rCmd = Array.IndexOf(aManuId, mDev.IdManuNor)
            Dim icmd As Integer = 0
            Do While rCmd < aReadIdCmd.Length
                sMID = ""
                sDID = ""
                Select Case rCmd
                    Case 0
                        bOK = clsSpi.ReadId_w9Fr00(md, sMID, sDID)
                    Case 1
                        bOK = clsSpi.ReadId_w9Fw00(md, sMID, sDID)
                    Case 2
                        bOK = clsSpi.ReadId_w9Fr3B(md, sMID, sDID)
                    Case 3
                        bOK = clsSpi.ReadId_w9Fw01(md, sMID, sDID)
                    Case 4
                        bOK = clsSpi.ReadId_w9Fw01r00(md, sMID, sDID)
                    Case Else
                        rCmd = 0
                        icmd += 1
                        Continue Do
                End Select

                ' A database ID of X/X or FF/FF acts as a wildcard, so whatever the first command
                ' reads, even all zeros, is accepted at once.
                If (mDev.IdManuNand = "X" And mDev.IdDevNand = "X") Or
                    (mDev.IdManuNand = "FF" And mDev.IdDevNand = "FF") Then
                    sCheck = Lang("读取到器件", "Readed Device") & " MID=" & sMID & ", DID=" & sDID
                    sCheck &= aReadIdCmd(rCmd)

                    bOK = True
                    Exit Do
                End If

                ' An all-00 or all-FF reply means the device did not answer this command form. The
                ' next form is tried until the last one (index 4), where the adapter is dropped.
                If (sMID = "00" And Left(sDID, 4) = "0000") Or (sMID = "FF" And Left(sDID, 4) = "FFFF") Then
                    If rCmd < UBound(aReadIdCmd) Then
                        ReportAlarm(md, "器件ID不匹配 (MID=" & sMID & "h, DID=" & sDID & "h), 切换指令读取.." & "", False)
                        GoTo L0
                    Else
                        ' 255 - md1 clears only this adapter's bit, e.g. mask 7 with md1 = 2
                        ' leaves 5.
                        mRep.Md = mRep.Md And (255 - md1)
                        ReportError(md, "ID错误", "检查器件错误[ERD0003]！器件ID不匹配 (MID=" & sMID & "h, DID=" & sDID & "h)，请重放有效器件...")
                        bOK = False
                        Exit Do
                    End If
                End If

                ' Only as many leading characters as the database IDs have are compared, so a
                ' database DID of "D1" matches a read DID of "D1C8".
                thisMID = Left(sMID, mDev.IdManuNand.Length)
                thisDID = Left(sDID, mDev.IdDevNand.Length)
                If thisMID <> mDev.IdManuNand Or thisDID <> mDev.IdDevNand Then
                    sSta &= sMID & "h/"
                    ' sSta and sErr collect every mismatching ID read across attempts for the
                    ' final error text, and a trailing "00" is trimmed from the DID shown, e.g.
                    ' "D100" becomes "D1".
                    If Right(sDID, 2) = "00" Then sDID = Left(sDID, sDID.Length - 2)
                    sErr &= sDID & "h/"
                    If rCmd < UBound(aReadIdCmd) Then
                        ReportAlarm(md, "器件ID不匹配 (MID=" & sMID & "h, DID=" & sDID & "h), 切换指令读取...", False)
                        GoTo L0
                    Else
                        mRep.Md = mRep.Md And (255 - md1)
                        ' Drops the trailing "/" left by the last append, e.g. "C8h/EFh/" becomes
                        ' "C8h/EFh".
                        sSta = Left(sSta, sSta.Length - 1)
                        sErr = Left(sErr, sErr.Length - 1)
                        ReportError(md, "ID错误", "检查器件错误[ERD0004]！读取到器件ID不匹配数据库, 可能值: MID=" & sSta & ", DID=" & sErr & ", 请联系厂商...")
                        bOK = False
                        Exit Do
                    End If
                Else
                    sCheck = Lang("读取器件正确标识", "Readed correct device") & " MID=" & thisMID & ", DID=" & thisDID
                    bOK = True
                    Exit Do
                End If
L0:
                ' After a first attempt that started past form 0, the scan restarts at form 0 and
                ' then steps up by one. With a start at form 2 the order is 2, 0, 1, 2, 3, 4, so
                ' form 2 is tried twice.
                If icmd = 0 And rCmd > 0 Then
                    rCmd = 0
                Else
                    rCmd += 1
                End If
                icmd += 1
            Loop

            ' On failure the power call is made with the mask of adapters still active, and
            ' skipped once none remain.
            If Not bOK Then
                If mRep.Md > 0 Then
                    rc = clsDll.PowerOn0Ms(mRep.Md, False, spare, ReadIdBuf)
                End If
            Else
                ' An 8-byte register read is copied to this adapter's 16-byte slot in mSpiReg, and
                ' byte 1 of that slot supplies the OTP/ECC bits used below.
                ReDim RegBuf(8 - 1)
                bOK = clsSpi.ReadRegister(md, RegBuf, 4)
                Array.Copy(RegBuf, 0, mSpiReg, 16 * md, RegBuf.Length)
                Dim nId As Integer = 0
                ' aId labels the UID method chosen by nId (0 cache OTP read, 1 page OTP read, 2
                ' the 4B command), and nc counts fallbacks from the cache read to the page read.
                Dim aId() As String = {"rC", "rP", "4B"}
                Dim nc As Integer = 0

                If bOK And mAppIni.StopByCid Then
                    Dim SpiUid(16 - 1) As Byte
                    Dim OtpPage(512 - 1) As Byte

                    ' IsUidSupport sets nId through its ByRef argument. nId stays 0 unless the
                    ' call changes it.
                    ModuleOption.IsUidSupport(mDev.Device, mDev.Manu, nId)

                    If nId = 2 Then
                        bOK = clsSpi.ReadUid_Comm4BH(md, SpiUid)
                    ElseIf nId = 1 Then
                        bOK = clsSpi.ReadUid_ReadOtpPage(md, SpiUid, OtpPage, mSpiReg(16 * md + 1))
                    Else
                        ' With the default method, a failed OTP cache read is retried once as an
                        ' OTP page read before the UID is judged bad.
                        bOK = clsSpi.ReadUid_ReadOtpCache(md, SpiUid, OtpPage, mSpiReg(16 * md + 1))
                        If Not bOK Then
                            bOK = clsSpi.ReadUid_ReadOtpPage(md, SpiUid, OtpPage, mSpiReg(16 * md + 1))
                            nc += 1
                        End If
                    End If

                    If Not bOK Then
                        ' During read operations a bad UID only raises an alarm and the adapter
                        ' stays active. The branch below drops it.
                        If InStr(UCase(mRep.OperByUpMain), "READ") > 0 Then
                            ReportAlarm(md, "读取器件UID数据不正确(" & HexALL(OtpPage, 0, 20, "") & ")！", False)
                        Else
                            ' If the OTP hex from offset 16 is 32 F characters or that from offset
                            ' 8 is 16 F characters, the area looks unprogrammed. The message then
                            ' suggests turning UID reading off, except in mass mode once mMassNum
                            ' has reached 9.
                            If HexALL(OtpPage, 2 * 8, 16, "") = "FFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFF" Or
                                HexALL(OtpPage, 1 * 8, 8, "") = "FFFFFFFFFFFFFFFF" Then
                                If mRep.MassMode Then
                                    If mMassNum < 9 Then
                                        ReportError(md, "ID错误", "检查器件错误[ERD006]，" & sCheck & "，器件UID数据不正确(" & HexALL(OtpPage, 0, 20, "") & ")！该芯片可能没有UID，请不勾选[读取器件UID]...")
                                    Else
                                        ReportError(md, "ID错误", "检查器件错误[ERD009]，" & sCheck & "，器件UID数据不正确(" & HexALL(OtpPage, 0, 20, "") & ")！")
                                    End If
                                Else
                                    ReportError(md, "ID错误", "检查器件错误[ERD007]，" & sCheck & "，器件UID数据不正确(" & HexALL(OtpPage, 0, 20, "") & ")！该芯片可能没有UID，请不勾选[读取器件UID]...")
                                End If
                            Else
                                ReportError(md, "ID错误", "检查器件错误[ERD008]，" & sCheck & "，器件UID数据不正确(" & HexALL(OtpPage, 0, 20, "") & ")！")
                            End If
                            mRep.Md = mRep.Md And (255 - md1)
                            ' Skips the register summary and duplicate-UID check for this dropped
                            ' adapter.
                            Continue For
                        End If
                    Else
                        ' The UID is kept twice: as hex text in mCid for comparisons and as raw
                        ' bytes in mSpiUid at offset md * 16.
                        mCid(md) = HexALL(SpiUid, 0, SpiUid.Length, "")
                        Array.Copy(SpiUid, 0, mSpiUid, CInt(md * 16), SpiUid.Length)
                    End If
                End If

                ' cM shows the start index chosen from IdManuNor, or -1 when that value is not in
                ' aManuId.
                sCheck &= ", cM" & Array.IndexOf(aManuId, mDev.IdManuNor).ToString
                sCheck &= ", Register=" & HexALL(mSpiReg, 16 * md, 3, "")
                sCheck &= "("

                ' Bit 80h of register byte 1 is reported as OTP_PRT and bit 10h as the ECC-E
                ' state.
                If (mSpiReg(16 * md + 1) And &H80) > 0 Then
                    sCheck &= "OTP_PRT, "
                End If
                If (mSpiReg(16 * md + 1) And &H10) > 0 Then
                    sCheck &= "ECC-E On)"
                Else
                    sCheck &= "ECC-E Off)"
                End If

                If mAppIni.StopByCid Then
                    sCheck &= ", UID=" & mCid(md) & ", " & aId(nId) & "/" & nc.ToString
                Else
                    sCheck &= ", UID=No-read"
                End If
                ReportRunning(md, sCheck)

                ' In mass mode the UID is compared with mCidOld(md) to reject a device already
                ' handled. Adapters set in RunByRetry, and adapters outside a nonzero RunByStart,
                ' are not compared.
                If mAppIni.StopByCid And mRep.MassMode Then
                    If (mRep.RunByRetry And md1) > 0 Or (mRep.RunByStart > 0 And (mRep.RunByStart And md1) = 0) Then
                        '不判断
                    ElseIf mCid(md) <> "" And mCidOld(md) <> "" And mCid(md) = mCidOld(md) Then
                        mRep.Md = mRep.Md And (255 - md1)
                        ReportError(md, "ID错误", "检查器件错误[ERD011], 终止操作, 器件UID重复(" & mCidOld(md) & ")！请查看是否重复烧录或者叠料...")
                        ' mMdErrorByCid collects the bits of adapters rejected for a repeated UID.
                        mMdErrorByCid = mMdErrorByCid Or md1
                    End If
                End If
            End If
        Next

        ' The summary message appears only in mass mode or when the top-level operation is
        ' CheckId. The return value below does not depend on it.
        If mOpt.MassMode Or mRep.OperByUpMain = "CheckId" Then
            If mRep.Md = 0 Then
                ReportError("检查失败", "检查器件失败[ERD0FF]")
            Else
                ReportSuccess("检查完成", "检查器件完成")
            End If
        End If

        If mRep.Md = 0 Then
            Return False
        Else
            Return True
        End If

    End Function


    ''' <summary>
    ''' Runs the same ID check as CheckDevice_SpiNAND without reading UIDs, with three differences.
    ''' The command forms are always tried in order 0 to 4. An all-00/all-FF reply is rejected
    ''' before the wildcard test. In mass mode alarms stop once mMassNum reaches 2.
    ''' </summary>
    Private Function CheckIdNand_20220511_OK_NOREADUID(ByVal StopById As Boolean) As Boolean
        ReportStart("检查器件", "正在检查器件" & CalcAdNo(mRep.Md, False) & " ...")
        Dim rc As gRes

        rc = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, 1000)
        rc = clsDll.SetMd(mRep.Md)
        If UCase(mDev.types) = "NAND" Then
            rc = clsDll.SelectCeNand(0)
        End If

        Dim bOK As Boolean
        Dim sOper As String = mRep.Oper
        Dim ReadIdBuf(2) As Byte
        Dim ReadSnBuf(16 - 1) As Byte
        Dim sMID As String, sDID As String
        Dim MID As String = ""
        Dim DID As String = ""
        Dim aReadIdCmd() As String = {"(w9Fr00)", "(w9Fw00)", "(w9F)", "(w9Fw01)", "(w9Fw01r00)"}
        Dim aManuId() As String = {"X", "9F00", "9F", "9F01", "9F0100"}
        Dim sMID_A As String
        Dim sDID_A As String
        Dim sR_AE As String
        Dim md As Integer
        Dim md1 As Integer
        Dim rCmd As Integer
        For md = 0 To mDev.Md - 1
            md1 = CInt(2 ^ md)
            If (mRep.Md And md1) = 0 Then
                Continue For
            End If

            MID = ""
            DID = ""
            sMID_A = ""
            sDID_A = ""
            sR_AE = ""
            bOK = False
            rCmd = 0
            Do
                sMID = ""
                sDID = ""
                Select Case rCmd
                    Case 0
                        bOK = clsSpi.ReadId_w9Fr00(md, sMID, sDID)
                    Case 1
                        bOK = clsSpi.ReadId_w9Fw00(md, sMID, sDID)
                    Case 2
                        bOK = clsSpi.ReadId_w9Fr3B(md, sMID, sDID)
                    Case 3
                        bOK = clsSpi.ReadId_w9Fw01(md, sMID, sDID)
                    Case 4
                        bOK = clsSpi.ReadId_w9Fw01r00(md, sMID, sDID)
                End Select
                ' rCmd < 4 means another form is left to try, while the last form turns a failure
                ' into an error that drops the adapter.
                If (sMID = "00" And Left(sDID, 4) = "0000") Or (sMID = "FF" And Left(sDID, 4) = "FFFF") Then
                    If rCmd < 4 Then
                        If Not mRep.MassMode Or (mRep.MassMode And mMassNum < 2) Then
                            ReportAlarm(md, "适配器 #" & (md + 1).ToString & ": 器件ID不匹配(MID=" & sMID & "h, DID=" & sDID & "h), 更换指令继续读取..", False)
                        End If
                        GoTo L0
                    Else
                        mRep.Md = mRep.Md And (255 - md1)
                        ReportError(md, "ID错误", "适配器#" & (md + 1).ToString & ": 检查器件错误(ERD03)，未放器件或者器件类型不符: " & "MID=" & sMID & "h, DID=" & sDID & "h ")
                        bOK = False
                        Exit Do
                    End If
                End If

                If (mDev.IdManuNand = "X" And mDev.IdDevNand = "X") Or
                    (mDev.IdManuNand = "FF" And mDev.IdDevNand = "FF") Then
                    sR_AE = "检查到器件 MID=" & sMID & "h, DID=" & sDID & "h"
                    bOK = True
                    Exit Do
                End If

                MID = Left(sMID, mDev.IdManuNand.Length)
                DID = Left(sDID, mDev.IdDevNand.Length)
                If MID <> mDev.IdManuNand Or DID <> mDev.IdDevNand Then
                    sMID_A &= sMID & "h/"
                    If Right(sDID, 2) = "00" Then sDID = Left(sDID, sDID.Length - 2)
                    sDID_A &= sDID & "h/"
                    If rCmd < 4 Then
                        If Not mRep.MassMode Or (mRep.MassMode And mMassNum < 2) Then
                            ReportAlarm("适配器 #" & (md + 1).ToString & ": 器件ID不匹配(MID=" & sMID & "h, DID=" & sDID & "h), 更换指令继续读取...", False)
                        End If
                        GoTo L0
                    Else
                        mRep.Md = mRep.Md And (255 - md1)
                        sMID_A = Left(sMID_A, sMID_A.Length - 1)
                        sDID_A = Left(sDID_A, sDID_A.Length - 1)
                        ReportError(md, "ID错误", "适配器#" & (md + 1).ToString & ": 检查器件错误(ERD04)，器件ID不匹配数据库, 可能值: MID=" & sMID_A & "h, DID=" & sDID_A & "")
                        bOK = False
                        Exit Do
                    End If
                Else
                    sR_AE = "器件ID正确, MID=" & MID & "h, DID=" & DID & "h"
                    bOK = True
                    Exit Do
                End If
L0:
                ' The Loop Until test guards the step past form 4, but the form-4 branches above
                ' already exit through Exit Do.
                rCmd += 1
            Loop Until rCmd > 4

            If Not bOK Then
                If mRep.Md > 0 Then
                    Dim spare As Integer
                    Dim sm(5 - 1) As Byte
                    rc = clsDll.PowerOn0Ms(mRep.Md, False, spare, sm)
                End If
            Else
                ReDim ReadIdBuf(8 - 1)
                ' ReadIdBuf is reused as an 8-byte register buffer for mSpiReg, and the summary
                ' shows its first three bytes.
                bOK = clsSpi.ReadRegister(md, ReadIdBuf, 2)
                Array.Copy(ReadIdBuf, 0, mSpiReg, 16 * md, ReadIdBuf.Length)
                Dim aId() As String = {"rPage", "rCach"}
                Dim nId As Integer = 0
                ' rCmd still indexes the command that succeeded, because Exit Do leaves before L0
                ' increments it.
                sR_AE &= aReadIdCmd(rCmd)
                sR_AE &= ", Status Register=" & HexALL(mSpiReg, 16 * md, 3, "") & "h"
                Dim sAppendB As String = "(Chip ECC "
                If (mSpiReg(16 * md + 1) And &H10) > 0 Then
                    sAppendB &= "On)"
                Else
                    sAppendB &= "Off)"
                End If
                sR_AE &= sAppendB
                ReportRunning(md, sR_AE)
            End If
        Next

        If mOpt.MassMode Or mRep.OperByUpMain = "CheckId" Then
            If mRep.Md = 0 Then
                ReportError("检查失败", "检查器件失败")
            Else
                ReportSuccess("检查完成", "检查器件完成")
            End If
        End If

        If mRep.Md = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
#End Region


#Region "Bad Block"
    ''' <summary>
    ''' Scans each active adapter separately, selecting only its bit with SetMd. Bad blocks are read
    ''' in batches of up to 64, and blocks not yet marked in mBBT are collected per adapter.
    ''' </summary>
    Private Function CheckNandBadBlock() As Boolean
        ReportStart("检测坏块", "正在检测器件坏块" & CalcAdNo(mRep.Md, False) & " ....")
        Dim rc As gRes
        Dim pulse As Integer = mOpt.PulseNand
        ' The timeout grows with block size: pulse 10 and a 135168-byte block give 1351680 \ 20000
        ' = 67, plus 3000, so 3067.
        Dim Time As Integer = pulse * mDev.SizeNandBlock(0) \ 20000 + 3000

        rc = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, Time)
        rc = clsDll.SetMd(mRep.Md)
        If UCase(mDev.types) = "NAND" Then
            rc = clsDll.SelectCeNand(0)
        End If

        Dim nb As Integer
        Dim na As Integer
        Dim bw As Integer
        Dim PagePerBlock As Integer
        Dim count As Integer
        Dim nBlBad(7) As Long
        Dim BadBuf(64 - 1) As Byte
        Dim BadList(7) As ArrayList
        Dim progold, prog As Integer
        Dim i As Integer
        Dim md As Integer
        Dim md1 As Integer
        Dim BlNumOneTime As Integer
        Dim LoopNum As Integer
        Dim SizeNandBlock As Integer
        Dim SizeNandPage As Integer
        Dim SizeNandMain As Integer
        Dim SizeNandSpare As Integer
        For md = 0 To mDev.Md - 1
            BadList(md) = New ArrayList()
        Next
        Dim BadMarkAddr As Integer = mAppIni.BadBlockMarkAddr
        Dim bOK As Boolean
        Try
            For md = 0 To mDev.Md - 1
                md1 = CInt(2 ^ md)
                If (mRep.Md And md1) = 0 Then
                    Continue For
                End If
                clsDll.SetMd(md1)
                ' na keeps its default of 0, so every geometry value comes from the first entry of
                ' each mDev array.
                bw = CInt(mDev.BwNand(na))
                SizeNandPage = CInt(mDev.SizeNandPage(na))
                SizeNandMain = CInt(mDev.SizeNandMain(na))
                SizeNandSpare = CInt(mDev.SizeNandSpare(na))
                SizeNandBlock = CInt(mDev.SizeNandBlock(na))
                BlNumOneTime = CInt(mDev.SizeNandBlockSum(na))
                PagePerBlock = SizeNandBlock \ SizeNandPage
                ' With no spare area recorded, a 64-byte spare is assumed. Main 2048, page 2048
                ' and block 131072 give 64 pages per block, so page 2112 and block 135168.
                If SizeNandSpare = 0 Then
                    SizeNandPage = SizeNandMain + 64
                    SizeNandBlock = SizeNandPage * PagePerBlock
                End If
                count = 64
                LoopNum = BlNumOneTime - 1
                For nb = 0 To LoopNum Step count
                    prog = CInt((nb + count) * 100 / BlNumOneTime)
                    If progold <> prog Then
                        progold = prog
                        mRep.Prog = prog
                        Report()
                    End If
                    ' The last batch is cut to the blocks that remain: 1000 blocks (LoopNum 999)
                    ' at nb = 960 gives count = 40.
                    If nb + count > LoopNum Then
                        count = LoopNum - nb + 1
                    End If
                    ReDim BadBuf(64 - 1)
                    rc = clsDll.CheckNandBadBlock(nb, count, bw, SizeNandBlock, SizeNandPage, BadMarkAddr, md1, BadBuf)
                    ' A cancelled operation returns False without clearing mRep.Md. Any other
                    ' failed result clears every adapter.
                    If isCancel(rc, "ECM015") Then
                        Return False
                    End If

                    If rc <> gRes.gResOK Then
                        mRep.Md = 0
                        ReportError("操作停止", "检测坏块失败(ECB002)")
                        Return False
                    End If

                    For i = 0 To count - 1
                        nBlBad(md) = nb + i

                        ' A clear adapter bit in BadBuf(i) marks block nb + i as bad. mBBT is one
                        ' flat table of BlNumOneTime entries per adapter, and only blocks not
                        ' already marked are marked and listed (as hex), so repeat scans add no
                        ' duplicates.
                        If (BadBuf(i) And md1) = 0 And mBBT(md * BlNumOneTime + nBlBad(md)) = 0 Then
                            mBBT(md * BlNumOneTime + nBlBad(md)) = 1
                            BadList(md).Add(Hex(nBlBad(md)))
                        End If
                    Next
                Next
            Next

            ' The per-adapter bad-block lists are passed on for a final judgement, and a False
            ' result ends the scan with failure.
            bOK = CheckNandBadBlockOverrunByMd(mRep.Md, True, BadList)
            If Not bOK Then
                Return False
            End If
            ' Restores the full adapter mask, since the loop left only the last scanned adapter
            ' selected.
            clsDll.SetMd(mRep.Md)
            ReportSuccess("检测完成", "检测坏块完成")
            Return True
        Catch ex As Exception
            mRep.Md = 0
            ' Any exception clears every adapter, and the message includes the batch start nb
            ' where it happened.
            ReportError("检测失败", "检测坏块失败[ECB0FF]" & nb & ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Scans all active adapters in one pass: each batch is read once with the whole mRep.Md mask,
    ''' and each BadBuf byte carries one bit per adapter.
    ''' </summary>
    Private Function CheckNandBadBlockMd() As Boolean
        Try
            ReportStart("检测坏块", "正在检测坏块" & CalcAdNo(mRep.Md, False) & " ...")
            Dim rc As gRes
            Dim pulse As Integer = mOpt.PulseNand
            Dim Time As Integer = pulse * mDev.SizeNandBlock(0) \ 20000 + 3000

            rc = clsDll.SetTimeout(mOpt.PulseNand, mOpt.TimeOutNand, Time)
            rc = clsDll.SetMd(mRep.Md)
            If UCase(mDev.types) = "NAND" Then
                rc = clsDll.SelectCeNand(0)
            End If

            Dim nb As Integer
            Dim na As Integer
            Dim bw As Integer
            Dim PagePerBlock As Integer
            Dim count As Integer
            Dim nBlBad(7) As Long
            Dim BadBuf(64 - 1) As Byte
            Dim BadList(7) As ArrayList
            Dim progold As Integer
            Dim prog As Integer
            Dim i As Integer
            Dim md As Integer
            Dim md1 As Integer
            Dim BlNumOneTime As Integer
            Dim LoopNum As Integer
            Dim SizeNandBlock As Integer
            Dim SizeNandPage As Integer
            For md = 0 To mDev.Md - 1
                BadList(md) = New ArrayList()
            Next
            Dim BadMarkAddr As Integer = mAppIni.BadBlockMarkAddr
            bw = CInt(mDev.BwNand(na))
            SizeNandPage = CInt(mDev.SizeNandPage(na))
            SizeNandBlock = CInt(mDev.SizeNandBlock(na))
            BlNumOneTime = CInt(mDev.SizeNandBlockSum(na))
            PagePerBlock = SizeNandBlock \ SizeNandPage
            ' With no spare area recorded, 64 is added to the page size and the block size is
            ' rebuilt from the pages per block.
            If mDev.SizeNandSpare(na) = 0 Then
                SizeNandPage += 64
                SizeNandBlock = SizeNandPage * PagePerBlock
            End If
            count = 64
            LoopNum = BlNumOneTime - 1
            For nb = 0 To LoopNum Step count
                prog = CInt((nb + count) * 100 / BlNumOneTime)
                If progold <> prog Then
                    progold = prog
                    mRep.Prog = prog
                    Report()
                End If
                If nb + count > LoopNum Then
                    count = LoopNum - nb + 1
                End If
                ReDim BadBuf(64 - 1)
                rc = clsDll.CheckNandBadBlock(nb, count, bw, SizeNandBlock, SizeNandPage, BadMarkAddr, mRep.Md, BadBuf)
                If isCancel(rc, "ECM016") Then
                    Return False
                End If

                If rc <> gRes.gResOK Then
                    mRep.Md = 0
                    ReportError("操作停止", "检测坏块失败(EC02)")
                    Return False
                End If

                For i = 0 To count - 1
                    For md = 0 To mDev.Md - 1
                        md1 = CInt(2 ^ md)
                        If (mRep.Md And md1) = 0 Then
                            Continue For
                        End If
                        nBlBad(md) = nb + i
                        ' Bit md1 of BadBuf(i) belongs to adapter md. Blocks already marked in
                        ' mBBT are not listed again.
                        If (BadBuf(i) And md1) = 0 And mBBT(md * BlNumOneTime + nBlBad(md)) = 0 Then
                            mBBT(md * BlNumOneTime + nBlBad(md)) = 1
                            BadList(md).Add(Hex(nBlBad(md)))
                        End If
                    Next
                Next
            Next
            Dim bOK As Boolean = CheckNandBadBlockOverrunByMd(mRep.Md, True, BadList)
            If Not bOK Then
                Return False
            End If
            ' Leaves the full active mask selected for the steps that follow the scan.
            clsDll.SetMd(mRep.Md)
            ReportSuccess("检测完成", "检测坏块完成")
            Return True
        Catch ex As Exception
            mRep.Md = 0
            ReportError("检测失败", "检测坏块失败" & ex.ToString)
            Return False
        End Try
    End Function
#End Region
#End Region
End Class
