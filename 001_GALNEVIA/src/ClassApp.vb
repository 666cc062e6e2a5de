' Contains the OTP (one-time-programmable) region operations of ClassFlash, plus ClassApp, a
' remotable facade that passes settings and commands through to one private ClassFlash instance.
' Each OTP routine sets the timeout and the site mask, then loops over the sites whose bit is set
' in mRep.Md. It reads each site's OTP cache or pages through clsSpi and compares the data with an
' expected pattern. A site that fails has its bit cleared, and the routine fails only when no site
' is left. ClassApp loads the INI settings lazily, relays ClassFlash's ReportFlash event as
' ReportApp, and runs each named operation on a new thread.
Imports UP2013Module
Imports UP2013DLL

Partial Class ClassFlash
    ''' <summary>
    ''' Bitmask of sites that BlankNandOtp found not blank or already locked; that method only ORs
    ''' bits into it and never clears them.
    ''' </summary>
    Private mMdErrorByBlank As Integer
    ''' <summary>
    ''' mRep.Md is the live site bitmask (bit j means site j is active); every routine here clears
    ''' bits of failed sites, so later steps act only on the sites that survived.
    ''' </summary>
    Private mRep As ModuleDLL.gReportStructure, mDev As ModuleDLL.gDeviceStructure, mOpt As ModuleDLL.gOptionStructure
    Private mAppIni As ModuleApp.AppIniStructure


#Region "App Operation"
    ''' <summary>
    ''' Checks that each active site's OTP cache starts with a SHA-256 of that site's UID and the
    ''' configured OTP key, and, when SetOtpLock is on, that the lock bit is set. The expected
    ''' buffer is 0x880 bytes of FF with the 32-byte hash written over its start, but only those
    ''' first 32 bytes are compared.
    ''' </summary>
    Private Function VerifyOtpKeyAndCheckLock() As Boolean
        ReportStart(Lang("正在校验", "Setting"), "Verify OTP Region" & CalcAdNo(mRep.Md, False) & " ....")
        Dim ok As Boolean
        Dim i As Integer, j As Integer, md As Integer
        Dim timeout As Integer = 10000
        ' Sets the operation timeout and selects the active sites before any SPI access; the later
        ' clsSpi calls take a site index j and rely on this setup.
        Dim rs As ModuleDLL.gRes = clsDll.SetTimeout(mOpt.PulseNor, mOpt.TimeOutNor, timeout)
        clsDll.op(gOperationCode.SetMd, mRep.Md)
        clsSpi.Unlock_ECCB011(mRep.Md, mAppIni.IntEccEnable)

        Dim pageSizeDefault As Integer = &H840
        Dim bufSizeDefault As Integer = &H880
        Dim pageSize As Integer = &H200
        Dim rdCount As Integer
        Dim reg3F As Byte, reg(2) As Byte
        Dim buf(&H200 - 1) As Byte, bufRp(&H200 - 1) As Byte
        Dim uid(23) As Byte, uidPart(15) As Byte, setOtpKey(7) As Byte, uidEncrypted(31) As Byte


        Dim sha256 As String = ""

        Try
            ' Site j maps to mask bit 2^j, so with mRep.Md = 5 only sites 0 and 2 are visited.
            For j = 0 To mDev.Md - 1
                md = CInt(2 ^ j)
                If (mRep.Md And md) = 0 Then Continue For
                ' Index 1 of site j's 16-byte slot in mSpiReg is passed to ReadOtpCache as the
                ' register value for this site.
                reg3F = mSpiReg(16 * j + 1)
                '设置原始的ByteCache-88H
                ReDim buf(bufSizeDefault - 1)
                buf = Enumerable.Repeat(Of Byte)(&HFF, bufSizeDefault).ToArray
                ReDim uidPart(15)
                ' The hash input is 24 bytes: site j's 16-byte UID slot from mSpiUid, followed by
                ' the first 8 bytes of the configured OTP key.
                Array.Copy(mSpiUid, j * 16, uidPart, 0, 16)
                ReDim setOtpKey(7)
                Array.Copy(mAppIni.SetOtpKey, setOtpKey, 8)
                ReDim uid(23)
                Array.Copy(uidPart, 0, uid, 0, 16)
                Array.Copy(setOtpKey, 0, uid, 16, 8)
                sha256 = CalcSHA256(uid, uidEncrypted)
                ' An empty result from CalcSHA256 is treated as a hashing failure. Clearing the
                ' bit with And (255 - md) works like this: Md = 5 and site 2 failing gives 5 And
                ' 251 = 1.
                If sha256 = "" Then
                    mRep.Md = mRep.Md And (255 - md)
                    ReportError(j, "Verify Failed", "Verify OTP Region Failed(EVTP003), DATA: " & HexALL(uid, 0, 4, " ") & "..." & HexALL(uid, uid.Length - 4, 4, " "))
                    If mRep.Md = 0 Then
                        ReportError(Lang("校验失败", "Verify Failed"), Lang("校验器件失败", "Verify device Failed") & "(EVTP004)")
                        Return False
                    Else
                        Continue For
                    End If
                Else
                    ReportAlarm(j, "Verify Encrypted Data: " & UCase(HexALL(uidEncrypted, 0, 0, "")), False)
                    Array.Copy(uidEncrypted, 0, buf, 0, uidEncrypted.Length)
                End If
                'Lock
                If mAppIni.SetOtpLock Then
                    ReDim reg(7)
                    'Read Register Verify B0H
                    clsSpi.ReadRegister(j, reg, 2)
                    If (reg(1) And &H80) = 0 Then
                        mRep.Md = mRep.Md And (255 - md)
                        ReportError(j, "Verify Failed", "Verify OTP Region Failed(EVTP009), REG: " & HexALL(reg, 0, 0, " "))
                        If mRep.Md = 0 Then
                            ReportError(Lang("校验失败", "Verify Failed"), Lang("校验器件失败", "Verify device Failed") & "(EVTP010)")
                            Return False
                        Else
                            Continue For
                        End If
                    Else
                        ReportAlarmSdk(j, "Verify Register, REG: " & HexALL(reg, 0, 0, ""))
                    End If
                End If


                ReDim bufRp(bufSizeDefault - 1)
                ok = clsSpi.ReadOtpCache(j, reg3F, bufRp, bufSizeDefault)
                ReportAlarmSdk(j, "Verify ReadOtpCache(" & Hex(bufSizeDefault) & "h)=" & HexALL(bufRp, 0, 16, "") & "... B0Val=" & Hex00(reg3F))
                ' The raw readback is dumped to a file only when the upper-cased application
                ' directory contains the fixed path literal.
                If InStr(UCase(My.Application.Info.DirectoryPath), "E:\UP848PRO\VB\") > 0 Then
                    My.Computer.FileSystem.WriteAllBytes(gcBasePath & "\BUF\OTPV1_" & j.ToString & ".tmp", bufRp, False)
                End If
                ' Exit For here leaves only the byte comparison, so the outer loop goes on to the
                ' next site; the method returns False only when the last active site has failed.
                For i = 0 To uidEncrypted.Length - 1
                    If bufRp(i) = buf(i) Then
                    Else
                        mRep.Md = mRep.Md And (255 - md)
                        ReportError(j, "Verify Failed", "Verify OTP Region Failed(EVTP011), OTP Region: " & HexALL(bufRp, 0, 32, ""))
                        If mRep.Md = 0 Then
                            ReportError(Lang("校验失败", "Verify Failed"), Lang("校验器件失败", "Verify device Failed") & "(EVTP012)")
                            Return False
                        Else
                            Exit For
                        End If
                    End If
                Next
            Next


            ReportSuccess("Set Success", "Verify Success at OTP Region" & CalcAdNo(mRep.Md, False) & "")
            Return True
        Catch ex As Exception
            ' Any exception drops every site at once, because the mask is set to zero before the
            ' error is reported.
            mRep.Md = 0
            ReportError(Lang("编程失败", "Program Failed"), Lang("编程器件失败", "Program device Failed") & "(EWTP0FF)!" & vbCrLf & ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Blank check for the OTP cache: each active site's first 32 bytes must all read as FF.
    ''' Failing sites are dropped from the mask, and the method fails only when no site is left.
    ''' </summary>
    Private Function BlankOtpKeyAndCheckLock() As Boolean
        ReportStart(Lang("正在查空", "Blank-check"), "Blank-check OTP Region" & CalcAdNo(mRep.Md, False) & " ....")
        Dim ok As Boolean
        Dim i As Integer, j As Integer, md As Integer
        Dim timeout As Integer = 10000
        Dim rs As ModuleDLL.gRes = clsDll.SetTimeout(mOpt.PulseNor, mOpt.TimeOutNor, timeout)
        clsDll.op(gOperationCode.SetMd, mRep.Md)
        clsSpi.Unlock_ECCB011(mRep.Md, mAppIni.IntEccEnable)

        Dim pageSizeDefault As Integer = &H840
        Dim bufSizeDefault As Integer = &H880
        Dim pageSize As Integer = &H200
        Dim rdCount As Integer
        Dim reg3F As Byte, reg(2) As Byte
        Dim buf(&H200 - 1) As Byte, bufRp(&H200 - 1) As Byte
        Dim uid(23) As Byte, uidPart(15) As Byte, setOtpKey(7) As Byte, uidEncrypted(31) As Byte


        Dim sha256 As String = ""

        Try
            For j = 0 To mDev.Md - 1
                md = CInt(2 ^ j)
                If (mRep.Md And md) = 0 Then Continue For
                reg3F = mSpiReg(16 * j + 1)
                '设置原始的ByteCache-88H
                ReDim buf(bufSizeDefault - 1)
                buf = Enumerable.Repeat(Of Byte)(&HFF, bufSizeDefault).ToArray

                ReDim bufRp(bufSizeDefault - 1)
                ok = clsSpi.ReadOtpCache(j, reg3F, bufRp, bufSizeDefault)
                ' The loop bound comes from the 32-byte hash buffer, so only the region where
                ' Verify writes the hash is checked; bytes past 32 are read but ignored.
                For i = 0 To uidEncrypted.Length - 1
                    If bufRp(i) = buf(i) Then
                    Else
                        mRep.Md = mRep.Md And (255 - md)
                        ReportError(j, "Blank-check Failed", "Blank-check OTP Region Failed(EBTP011), OTP Region: " & HexALL(bufRp, 0, 32, ""))
                        If mRep.Md = 0 Then
                            ReportError(Lang("查空失败", "Blank-check Failed"), Lang("查空器件失败", "Blank-check device Failed") & "(EBTP012)")
                            Return False
                        Else
                            Exit For
                        End If
                    End If
                Next
            Next
            ReportSuccess("Blank-check Success", "Blank-check Device Success" & CalcAdNo(mRep.Md, False) & "")
            Return True
        Catch ex As Exception
            mRep.Md = 0
            ReportError(Lang("查空失败", "Blank-check Failed"), Lang("查空器件失败", "Blank-check device Failed") & "(EBTP0FF)!" & vbCrLf & ex.ToString)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Reads the OTP data of each active site and saves a register snapshot per site. A site whose
    ''' read fails is dropped from the mask, and the method fails only when none is left.
    ''' </summary>
    Private Function ReadOtpKeyAndCheckLock() As Boolean
        ReportStart(Lang("正在读取", "Setting"), "Read OTP Region" & CalcAdNo(mRep.Md, False) & " ....")
        Dim ok As Boolean
        Dim i As Integer, j As Integer, md As Integer
        Dim plane As Integer = 0, pageSize As Integer = mDev.BwNor(plane), rdCount As Integer
        Dim timeout As Integer = 10000
        Dim rs As ModuleDLL.gRes = clsDll.SetTimeout(mOpt.PulseNor, mOpt.TimeOutNor, timeout)
        clsDll.op(gOperationCode.SetMd, mRep.Md)

        ' The cache read size is four default pages: 0x840 × 4 = 0x2100 bytes, or 0x880 × 4 =
        ' 0x2200 bytes when the device name contains XT26G01C.
        Dim pageSizeDefault As Integer = &H840, bufSizeDefault As Integer = pageSizeDefault * 4
        If InStr(mDev.Device, "XT26G01C") > 0 Then
            pageSizeDefault = &H880
            bufSizeDefault = pageSizeDefault * 4
        End If
        Dim bufSizeOne As Integer = &H880    'ByteCache
        Dim pageAlign As Integer = &H200
        Dim reg(2) As Byte
        Dim bufSr(127) As Byte
        Dim buf(&H200 - 1) As Byte, bufRc(&H200 - 1) As Byte
        ' bufSr holds 128 bytes, 16 per site (room for sites 0 to 7). It starts as FF, so the slot
        ' of a site whose register read fails stays FF in REG.BUF.
        bufSr = Enumerable.Repeat(Of Byte)(&HFF, 128).ToArray
        Dim uid(23) As Byte, uidPart(15) As Byte, setOtpKey(7) As Byte, uidEncrypted(31) As Byte

        Dim reg3F As Byte

        Dim sha256 As String = ""

        Try
            For j = 0 To mDev.Md - 1
                md = CInt(2 ^ j)
                If (mRep.Md And md) = 0 Then Continue For
                'Read Register always to save REG.BUF
                ReDim reg(7)
                ok = clsSpi.ReadRegister(j, reg, 4)
                ' Only the 8 register bytes of a read that succeeded are copied into the site's
                ' slot at offset 16 × j.
                If ok Then Array.Copy(reg, 0, bufSr, 16 * j, reg.Length)
                If InStr(UCase(My.Application.Info.DirectoryPath), "E:\UP848PRO\VB\") > 0 Then
                    My.Computer.FileSystem.WriteAllBytes(gcBasePath & "\BUF\SR123." & Microsoft.VisualBasic.Left(mDev.Device, 8) & ".bin", bufSr, False)
                    My.Computer.FileSystem.WriteAllBytes(gcBasePath & "\BUF\SR123." & Microsoft.VisualBasic.Left(mDev.Device, 8) & ".buf", mSpiReg, False)
                End If
                reg3F = mSpiReg(16 * j + 1)
                '设置原始的ByteCache-88H
                ReDim buf(bufSizeDefault - 1)
                buf = Enumerable.Repeat(Of Byte)(&HFF, bufSizeDefault).ToArray
                ReDim bufRc(bufSizeDefault - 1)
                bufRc = Enumerable.Repeat(Of Byte)(&HFF, bufSizeDefault).ToArray
                ' SetOtpMode 1 reads individual OTP pages; any other value reads the whole cache
                ' in one call.
                If mAppIni.SetOtpMode = 1 Then
                    'swap mode
                    i = 0
                    ' The do-while always reads page 0, then goes on to pages 1 and 2 only while
                    ' each read succeeds, so it makes at most three calls.
                    Do
                        ok = clsSpi.ReadOtpPage(j, bufRc, i, pageSizeDefault, reg3F)
                        ReportAlarmSdk(j, "ReadOtpPage(" & Hex(pageSizeDefault) & "h,B0=" & Hex00(reg3F) & "h)=" & HexALL(bufRc, 0, 16, "") & "...800=" & HexALL(bufRc, &H800, 16, ""))
                        If InStr(UCase(My.Application.Info.DirectoryPath), "E:\UP848PRO\VB\") > 0 Then
                            My.Computer.FileSystem.WriteAllBytes(gcBasePath & "\BUF\OTP_RP_" & Hex00(i) & "_" & j.ToString & ".bin", bufRc, False)
                        End If
                        i += 1
                    Loop While ok AndAlso i <= 2

                Else
                    ok = clsSpi.ReadOtpCache(j, reg3F, bufRc, bufSizeDefault)
                    ReportAlarmSdk(j, "ReadOtpCache(" & Hex(pageSizeDefault) & "h)=" & HexALL(bufRc, 0, 16, "") & "...840=" & HexALL(bufRc, &H840, 16, ""))
                    If InStr(UCase(My.Application.Info.DirectoryPath), "E:\UP848PRO\VB\") > 0 Then
                        My.Computer.FileSystem.WriteAllBytes(gcBasePath & "\BUF\OTP_RC_" & j.ToString & ".bin", bufRc, False)
                    End If
                End If
                ' A failed read clears the site's bit, but no Continue is needed because nothing
                ' else follows in the loop body.
                If Not ok Then
                    mRep.Md = mRep.Md And (255 - md)
                    ReportError(j, "Read Failed", "Read OTP Region Failed")
                    If mRep.Md = 0 Then
                        ReportError(Lang("读取失败", "Read Failed"), Lang("读取器件失败", "Read device Failed"))
                        Return False
                    End If
                End If
            Next
            ' REG.BUF is written once after all sites, so it holds the register snapshots of every
            ' site in one file.
            If mAppIni.SaveOtp Then My.Computer.FileSystem.WriteAllBytes(gcBasePath & "\BUF\REG.BUF", bufSr, False)
            ReportSuccess("Read Success", "Read OTP Region Success" & CalcAdNo(mRep.Md, False) & "")
            Return True
        Catch ex As Exception
            mRep.Md = 0
            ReportError(Lang("读取失败", "Read Failed"), Lang("读取器件失败", "Read device Failed") & "(ERTP0FF)!" & vbCrLf & ex.ToString)
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Checks before programming that each active site's OTP region is still unused: the lock bit
    ''' must be clear (when SetOtpLock is on) and the first 32 cache bytes must be FF. It has no
    ''' exception handler, and it reports every failing site before deciding the overall result.
    ''' </summary>
    Private Function BlankNandOtp() As Boolean
        ReportStart(Lang("正在查空", "Blank-check"), "Blank-check OTP Region" & CalcAdNo(mRep.Md, False) & " ...")
        Dim rdOk As Boolean
        Dim i As Integer, j As Integer, md As Integer
        Dim timeout As Integer = 10000
        Dim rs As ModuleDLL.gRes = clsDll.SetTimeout(mOpt.PulseNor, mOpt.TimeOutNor, timeout)
        clsDll.op(gOperationCode.SetMd, mRep.Md)

        ' One hash string is allocated per site, with array size equal to mDev.Md.
        Dim sha256(mDev.Md - 1) As String

        Dim pageSizeDefault As Integer = &H840
        Dim bufSizeDefault As Integer = &H880
        Dim pageSize As Integer = &H200
        Dim rdCount As Integer
        Dim reg3F As Byte, reg(2) As Byte
        Dim buf(&H200 - 1) As Byte, bufRp(&H200 - 1) As Byte
        Dim uid(23) As Byte, uidPart(15) As Byte, setOtpKey(7) As Byte, uidEncrypted(31) As Byte


        Dim sha256Rd As String = ""
        Dim bNum As Integer = 0
        For j = 0 To mDev.Md - 1
            md = CInt(2 ^ j)
            If (mRep.Md And md) = 0 Then Continue For
            reg3F = mSpiReg(16 * j + 1)
            ' bNum counts the reasons site j is not blank: one for a lock bit already set, one for
            ' a non-FF byte; any count above zero rejects the site.
            bNum = 0
            '设置原始的ByteCache-88H
            ReDim buf(bufSizeDefault - 1)
            buf = Enumerable.Repeat(Of Byte)(&HFF, bufSizeDefault).ToArray
            If mAppIni.SetOtpLock Then
                ReDim reg(7)
                'Read Register Verify B0H
                clsSpi.ReadRegister(j, reg, 2)
                ' This is the inverse of the Verify test: here a set bit 7 in the second byte
                ' means the region is already locked, so the site is not blank.
                If (reg(1) And &H80) <> 0 Then bNum += 1
                ReportAlarmSdk(j, "Verify Register,, REG: " & HexALL(reg, 0, 0, " "))
            End If


            ReDim bufRp(bufSizeDefault - 1)
            rdOk = clsSpi.ReadOtpCache(j, reg3F, bufRp, bufSizeDefault)
            ReportAlarmSdk(j, "Verify ReadOtpCache(" & Hex(bufSizeDefault) & "h)=" & HexALL(bufRp, 0, 16, "") & "... B0Val=" & Hex00(reg3F))
            For i = 0 To uidEncrypted.Length - 1
                If bufRp(i) = buf(i) Then
                Else
                    bNum += 1
                    Exit For
                End If
            Next

            If bNum > 0 Then
                mRep.Md = mRep.Md And (255 - md)
                ' When SetOtpLock is off, reg still has its original 3 zero bytes, so the error
                ' text then shows zeros for the register.
                ReportError(j, Lang("查空错误", "Blank-check Error"), "Blank-check OTP Region error(EBTP002), " & "Reger:" & HexALL(reg, 0, 3, "") & ", Cache:" & HexALL(bufRp, 0, 0, "") & "！请查看是否重复烧录或者叠料...")
                ' Besides dropping the site from the mask, its bit is kept in mMdErrorByBlank. For
                ' example, with sites 0 and 1 active and site 1 dirty, Md becomes 1 and bit 2 is
                ' ORed in.
                mMdErrorByBlank = mMdErrorByBlank Or md
            End If
        Next
        ' The overall result is decided only after every site has been checked, so one run reports
        ' all non-blank sites.
        If mRep.Md = 0 Then
            ReportError(Lang("查空失败", "Blank-check Failed"), "Blank-check device failed(EBTP008)")
            Return False
        Else
            ReportSuccess(Lang("查空成功", "Blank-check Success"), "Blank-check OTP Region success" & CalcAdNo(mRep.Md, False) & "")
            Return True
        End If
    End Function


#End Region

End Class

''' <summary>
''' Facade over a single ClassFlash instance. It derives from MarshalByRefObject so callers can use
''' it by reference across application domain boundaries.
''' </summary>
Public Class ClassApp
    Inherits System.MarshalByRefObject

    Public Delegate Sub VoidDelegate(ByVal rep As String)

    ''' <summary>
    ''' In .NET remoting, returning Nothing gives the object an infinite lease, so it is never
    ''' collected while remote references exist.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        'By returning Nothing we are saying 
        '  that this object should exist forever.
        Return Nothing
    End Function

    Public Event ReportApp(ByVal rep As String)

    Private mDev As ModuleDLL.gDeviceStructure
    Private mOpt As ModuleDLL.gOptionStructure
    ''' <summary>
    ''' Setting Dev also pushes the structure into clsFlash, so both objects see the same device
    ''' settings; the getter returns only the local copy.
    ''' </summary>
    Public Property Dev() As ModuleDLL.gDeviceStructure
        Get
            Return mDev
        End Get
        Set(ByVal value As ModuleDLL.gDeviceStructure)
            mDev = value
            clsFlash.Dev = mDev
        End Set
    End Property
    Public Property Opt() As ModuleDLL.gOptionStructure
        Get
            Return mOpt
        End Get
        Set(ByVal value As ModuleDLL.gOptionStructure)
            mOpt = value
            clsFlash.Opt = value
        End Set
    End Property
    ''' <summary>
    ''' Overload taking a ByRef structure: it copies clsFlash's current options to the caller, and
    ''' returns False only if reading them throws.
    ''' </summary>
    Public Function GetOpt(ByRef opt As ModuleDLL.gOptionStructure) As Boolean
        Try
            opt = clsFlash.Opt
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ok, Cancel and the auto-run properties hold no state of their own; each one reads or writes
    ''' the matching member of clsFlash directly.
    ''' </summary>
    Public Property Ok() As Boolean
        Get
            Return clsFlash.Ok
        End Get
        Set(ByVal value As Boolean)
            clsFlash.Ok = value
        End Set
    End Property
    Public WriteOnly Property Cancel() As Boolean
        Set(ByVal value As Boolean)
            clsFlash.Cancel = value
        End Set
    End Property
    Public ReadOnly Property GetCancel() As Boolean
        Get
            Return clsFlash.Cancel
        End Get
    End Property
    Public WriteOnly Property RetryStartByAuto() As Integer
        Set(ByVal value As Integer)
            clsFlash.RetryStartByAuto = value
        End Set
    End Property
    Public ReadOnly Property GetRetryStartByAuto() As Integer
        Get
            Return clsFlash.RetryStartByAuto
        End Get
    End Property
    Public WriteOnly Property StartByAuto() As Integer
        Set(ByVal value As Integer)
            clsFlash.StartByAuto = value
        End Set
    End Property
    Public ReadOnly Property GetStartByAuto() As Integer
        Get
            Return clsFlash.StartByAuto
        End Get
    End Property
    Public WriteOnly Property RetryByAuto() As Integer
        Set(ByVal value As Integer)
            clsFlash.RetryByAuto = value
        End Set
    End Property
    Public ReadOnly Property GetRetryByAuto() As Integer
        Get
            Return clsFlash.RetryByAuto
        End Get
    End Property
    Public WriteOnly Property VerifyByAuto() As Integer
        Set(ByVal value As Integer)
            clsFlash.VerifyByAuto = value
        End Set
    End Property
    Public ReadOnly Property GetVerifyByAuto() As Integer
        Get
            Return clsFlash.VerifyByAuto
        End Get
    End Property
    Public WriteOnly Property StopByAuto() As Boolean
        Set(ByVal value As Boolean)
            clsFlash.StopByAuto = value
        End Set
    End Property
    Public ReadOnly Property GetStopByAuto() As Boolean
        Get
            Return clsFlash.StopByAuto
        End Get
    End Property
    Public WriteOnly Property ShowTouch() As Boolean
        Set(ByVal value As Boolean)
            clsFlash.ShowTouch = value
        End Set
    End Property
    Public WriteOnly Property ReConnect() As Boolean
        Set(ByVal value As Boolean)
            clsFlash.ReConnect = value
        End Set
    End Property
    Private WithEvents clsFlash As New ClassFlash
    Private mAppIni As ModuleApp.AppIniStructure
    ''' <summary>
    ''' Load-once flags for GetAppIni, GetDat, GetDev and GetOpt; passing force = True reloads even
    ''' after the first load.
    ''' </summary>
    Private mAlreadyGetAppIni As Boolean = False, mAlreadyGetDat As Boolean, mAlreadyGetDev As Boolean, mAlreadyGetOpt As Boolean
    ''' <summary>
    ''' The flag is set before the INI read, so a failed read is not retried unless force is passed.
    ''' ReadAppIni also fills mDev and mOpt, but only mAppIni is pushed to clsFlash, and only on
    ''' success.
    ''' </summary>
    Public Function GetAppIni(ByVal force As Boolean) As Boolean
        If Not mAlreadyGetAppIni Or force Then
            mAlreadyGetAppIni = True
            Dim iniFile As String = ModuleDLL.gcBasePath & "\INI\" & ModuleApp.gcAppName & ".ini"
            Dim ok As Boolean = ModuleApp.ReadAppIni(False, mAppIni, mDev, mOpt, iniFile)
            If ok Then clsFlash.AppIni = mAppIni
            Return ok
        Else
            Return True
        End If
    End Function

    Public Function GetDat(ByVal force As Boolean) As Boolean
        If Not mAlreadyGetDat Or force Then
            mAlreadyGetDat = True
            Return clsFlash.GetDat()
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' On success this copies the device structure back from clsFlash, so the local mDev matches
    ''' what clsFlash loaded.
    ''' </summary>
    Friend Function GetDev(ByVal force As Boolean) As Boolean
        If Not mAlreadyGetDev Or force Then
            mAlreadyGetDev = True
            Dim ok As Boolean = clsFlash.GetDev
            If ok Then mDev = clsFlash.Dev
            Return ok
        Else
            Return True
        End If
    End Function

    Friend Function GetOpt(ByVal force As Boolean) As Boolean
        If Not mAlreadyGetOpt Or force Then
            mAlreadyGetOpt = True
            Dim ok As Boolean = clsFlash.GetOpt
            If ok Then mOpt = clsFlash.Opt
            Return ok
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Relays every ReportFlash message unchanged to ReportApp listeners, on whatever thread
    ''' clsFlash raised it.
    ''' </summary>
    Private Sub ReportFlash(ByVal rep As String) Handles clsFlash.ReportFlash
        RaiseEvent ReportApp(rep)
    End Sub

    ''' <summary>
    ''' Starts a new thread per call and returns True at once; the operation's own outcome reaches
    ''' the caller only through ReportApp messages and the Ok property.
    ''' </summary>
    Public Function FlashDoWork(ByVal oper As String) As Boolean
        Dim thd As New Threading.Thread(AddressOf ThreadDowork)
        thd.Start(oper)
        Return True
    End Function

    ''' <summary>
    ''' Oper is assigned before the dispatch, even for "Cancel", so a Cancel request overwrites Oper
    ''' while another operation may still be running on its own thread. Unknown names only set Oper
    ''' and return.
    ''' </summary>
    Public Sub ThreadDowork(ByVal oper As Object)
        Dim thisOper As String = CType(oper, String)
        clsFlash.Oper = thisOper
        Select Case thisOper
            ' Cancel only sets the shared flag on clsFlash; no locking or other synchronization
            ' with the thread that is running is shown.
            Case "Cancel" : clsFlash.Cancel = True : Return
            Case "MassProgram" : clsFlash.MassProgram() : Return
            Case "AutoProgram" : clsFlash.AutoProgram() : Return
            Case "CheckId" : clsFlash.CheckId() : Return
            Case "ReadFlash" : clsFlash.ReadFlash() : Return
            Case "EraseFlash" : clsFlash.EraseFlash() : Return
            Case "BlankFlash" : clsFlash.BlankFlash() : Return
            Case "ProgramFlash" : clsFlash.ProgramFlash() : Return
            Case "VerifyFlash" : clsFlash.VerifyFlash() : Return
            Case Else : Return
        End Select
    End Sub
End Class
