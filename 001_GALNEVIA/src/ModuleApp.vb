' Holds application-wide constants and saves and loads the app's settings record to and from an
' INI-style text file. WriteAppIni turns an AppIniStructure into section headers and key=value
' lines. ReadAppIni parses those lines back through GetS. It fills in defaults when the file is
' absent, when init is requested, or when a key yields "0", and then derives more defaults from
' the device record. Many branches test substrings of the executing assembly's name, so one code
' base behaves as several build variants. ReadAppIni must run on a fresh record before
' WriteAppIni, because ReadAppIni allocates the array fields that writing iterates.
Imports System.IO
Imports UP2013Module.ModuleDLL

Module ModuleApp

    ''' <summary>
    ''' Release string that WriteAppIni writes as AppRelease; ReadAppIni also uses it as the
    ''' AppRelease default when none is stored.
    ''' </summary>
    Friend Const gcAppVersion = "V3.2.08.24"

    ''' <summary>
    ''' Nine labels indexed by area number: the first five are non-empty and each starts with a
    ''' space, and the last four are empty strings.
    ''' </summary>
    Friend gAreaName() As String = {" USER", " CE1", " CE2", " CE3", " PART", "", "", "", ""}

    ''' <summary>
    ''' Read from the built assembly, so renaming the output assembly changes which variant branches
    ''' apply in GetAppAbout and ReadAppIni. Most of those checks are case-sensitive InStr tests;
    ''' only the erase-last test lowercases the name first.
    ''' </summary>
    Friend gcAppName As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
    ''' <summary>
    ''' Written as AppInfo by WriteAppIni and copied into the record by ReadAppIni on init.
    ''' </summary>
    Friend gcAppInfo As String = "Support Write/Verify/Protect OTP Region and Setting Secure Data. Already initialized APP settings."

    ''' <summary>
    ''' Builds the about text from the three parts that GetAppAboutSub returns for the given
    ''' language, joined in index order. Only when the middle part comes back empty is it filled
    ''' with a built-in release log chosen by assembly name. The ElseIf order matters: the OTP
    ''' variant's name also contains the substring NAND_UID, so its test must stay ahead of the
    ''' NAND_UID branch or it would get that log instead.
    ''' </summary>
    Friend Function GetAppAbout(Optional ByVal language As String = "Chinese") As String
        Dim a(2) As String
        a = GetAppAboutSub(language)
        If a(1) = "" Then
            ' Lowercased before the test, so this branch matches the erase-last variant whatever
            ' the casing of its name.
            If InStr(LCase(gcAppName), "eraselast") > 0 Then
                a(1) &= "  20210805+ 支持更多厂商读取芯片ID与Status Register。" & vbCrLf
                a(1) &= "  20210310+ Initial Released。固定功能项值：编程后【最后擦除】，默认1次，可选多次。" & vbCrLf
            ElseIf InStr(gcAppName, "SpiNAND_UID_KEY_OTP_PRT_XTX") > 0 Then
                a(1) &= "  20220824+ Support XT26G01C/W25N01GV；增加选项【Access Flash Memory】，默认勾选，可不勾选就不读写Memory Area。(Demo)" & vbCrLf
                a(1) &= "  20220805+ Initial Released。Support Read Device UID, Write/Verify/Protect OTP Region and Setting Secure Data。" & vbCrLf
                a(1) &= "  特别注意：1）该定制算法匹配自动机量产不适用【NG重试】功能；" & vbCrLf
                a(1) &= "  2）该定制算法测试版仅支持以下芯片烧录：[XTX] XT26G01C，仅限测试少量芯片烧录验证方案，不可用于批量生产！" & vbCrLf
            ElseIf InStr(gcAppName, "NAND_SMT") > 0 Then
                a(1) &= "  20220727+ Initial Released。Based on SpiNAND_ECC_S64, Support Write Spare Area, Not Verify Spare Area for Chip Internal ECC Code, Just support SMT Image." & vbCrLf
            ElseIf InStr(gcAppName, "NAND_ECC_SNA") > 0 Then
                a(1) &= "  20220715+ Initial Released。Based on SpiNAND_ECC_S64, Support Write Spare Area, Not Verify Spare Area for Chip Internal ECC Code." & vbCrLf
            ElseIf InStr(gcAppName, "NAND_ECC_S64") > 0 Then
                a(1) &= "  20210720+ Initial Released。" & vbCrLf
            ElseIf InStr(gcAppName, "NAND_RTL8735B_AP2") > 0 Then
                a(1) &= "  特别注意：该定制算法测试版仅支持以下芯片烧录：GD5F1GQ5，选型后缀(2048+64)，仅限测试少量芯片烧录验证方案，不可用于批量生产！" & vbCrLf
                a(1) &= "  20220323+ Initial Released。" & vbCrLf
            ElseIf InStr(gcAppName, "NAND_UID") > 0 Then
                a(1) &= "  20220512+ 支持识别芯片型号自动选择器件UID的读取模式。" & vbCrLf
                a(1) &= "  20210827+ Initial Released。" & vbCrLf
            Else
                a(1) &= "  20220522+ Initial Released。" & vbCrLf
            End If
        End If
        Return a(0) & a(1) & a(2)
    End Function

    '*****************写入APP.ini****嵌入即用*****(新建APP.ini文件)
    Friend Function WriteAppIni(ByVal a As AppIniStructure, ByVal fn As String) As Boolean
        Try
            ' Fixed scratch buffer where i is normally the next free slot. The number of lines
            ' written stays well under the 8192 slots, and the array is trimmed to the used length
            ' before writing.
            Dim buff(8191) As String
            Dim i As Integer
            i = 0
            buff(i) = "[AppInfo]" : i += 1
            buff(i) = "AppName=" & gcAppName : i += 1
            buff(i) = "AppVersion=" & a.AppVersion : i += 1
            buff(i) = "AppRelease=" & gcAppVersion : i += 1
            buff(i) = "AppInfo=" & gcAppInfo : i += 1

            buff(i) = "[Auto]" : i += 1
            buff(i) = "AutoMode=" & a.AutoMode : i += 1
            buff(i) = "ProNo=" & a.ProNo : i += 1
            buff(i) = "AdNo=" & a.AdNo : i += 1
            buff(i) = "CheckId=" & a.CheckId : i += 1
            buff(i) = "CheckBadBlock=" & a.CheckBadBlock : i += 1
            buff(i) = "CheckBadBlockByOne=" & a.CheckBadBlockByOne : i += 1
            buff(i) = "Blank=" & a.Blank : i += 1
            buff(i) = "BlankBlocks=" & a.BlankBlocks : i += 1
            buff(i) = "BlankErase=" & a.BlankErase : i += 1
            buff(i) = "EraseAll=" & a.EraseAll : i += 1
            buff(i) = "EraseCount=" & a.EraseCount : i += 1
            buff(i) = "EraseCheckBadBlock=" & a.EraseCheckBadBlock : i += 1
            buff(i) = "EraseCheckBadBlockByOne=" & a.EraseCheckBadBlockByOne : i += 1
            buff(i) = "EraseBlank=" & a.EraseBlank : i += 1
            buff(i) = "EraseBlankBlocks=" & a.EraseBlankBlocks : i += 1
            buff(i) = "Program=" & a.Program : i += 1
            buff(i) = "ProgramVerify=" & a.ProgramVerify : i += 1
            buff(i) = "ProgramRetry=" & a.ProgramRetry : i += 1
            buff(i) = "ProgramRetryCount=" & a.ProgramRetryCount : i += 1
            buff(i) = "Verify=" & a.Verify : i += 1
            buff(i) = "VerifyFast=" & a.VerifyFast : i += 1
            buff(i) = "VerifyA=" & a.VerifyA : i += 1
            buff(i) = "EraseLast=" & a.EraseLast : i += 1
            buff(i) = "EraseLastCount=" & a.EraseLastCount : i += 1
            buff(i) = "BlankLast=" & a.BlankLast : i += 1
            buff(i) = "BlankLastBlocks=" & a.BlankLastBlocks : i += 1

            buff(i) = "[Once]" : i += 1
            buff(i) = "ProNoOnce=" & a.ProNoOnce : i += 1
            buff(i) = "AdNoOnce=" & a.AdNoOnce : i += 1
            buff(i) = "CheckIdOnce=" & a.CheckIdOnce : i += 1
            buff(i) = "CheckBadBlockOnce=" & a.CheckBadBlockOnce : i += 1
            buff(i) = "CheckBadBlockOnceByOne=" & a.CheckBadBlockOnceByOne : i += 1
            buff(i) = "EraseCountOnce=" & a.EraseCountOnce : i += 1
            buff(i) = "EraseCheckBadBlockOnce=" & a.EraseCheckBadBlockOnce : i += 1
            buff(i) = "EraseCheckBadBlockOnceByOne=" & a.EraseCheckBadBlockOnceByOne : i += 1
            buff(i) = "EraseBlankOnce=" & a.EraseBlankOnce : i += 1
            buff(i) = "EraseBlankBlocksOnce=" & a.EraseBlankBlocksOnce : i += 1
            buff(i) = "ProgramVerifyOnce=" & a.ProgramVerifyOnce : i += 1
            buff(i) = "ProgramRetryOnce=" & a.ProgramRetryOnce : i += 1
            buff(i) = "ProgramRetryCountOnce=" & a.ProgramRetryCountOnce : i += 1
            buff(i) = "VerifyOnce=" & a.VerifyOnce : i += 1
            buff(i) = "VerifyFastOnce=" & a.VerifyFastOnce : i += 1
            buff(i) = "EraseLastOnce=" & a.EraseLastOnce : i += 1
            buff(i) = "EraseLastCountOnce=" & a.EraseLastCountOnce : i += 1
            buff(i) = "BlankLastOnce=" & a.BlankLastOnce : i += 1
            buff(i) = "BlankLastBlocksOnce=" & a.BlankLastBlocksOnce : i += 1

            buff(i) = "[Option]" : i += 1
            buff(i) = "StopById=" & a.StopById : i += 1
            buff(i) = "StopIdm=" & a.StopIdm : i += 1
            buff(i) = "StopIdv=" & a.StopIdv : i += 1
            buff(i) = "StopByNgCont=" & a.StopByNgCont : i += 1
            buff(i) = "StopByNgContMax=" & a.StopByNgContMax : i += 1
            buff(i) = "StopByCid=" & a.StopByCid : i += 1
            buff(i) = "AccessMemory=" & a.AccessMemory : i += 1
            buff(i) = "AccessOtp=" & a.AccessOtp : i += 1
            buff(i) = "SaveOtp=" & a.SaveOtp : i += 1
            buff(i) = "StopByGoodBlocks=" & a.StopByGoodBlocks : i += 1
            buff(i) = "StopByBadBlockCount=" & a.StopByBadBlockCount : i += 1
            buff(i) = "StopBySwapBits=" & a.StopBySwapBits : i += 1
            buff(i) = "AccessUserBlocks=" & a.AccessUserBlocks : i += 1
            buff(i) = "WriteBlankBlock=" & a.WriteBlankBlock : i += 1
            buff(i) = "WriteBlankPage=" & a.WriteBlankPage : i += 1
            buff(i) = "SetBadBlockByWriteErr=" & a.SetBadBlockByWriteErr : i += 1
            buff(i) = "SetBadBlock=" & a.SetBadBlock : i += 1
            buff(i) = "SetBadBlockValue=" & a.SetBadBlockValue : i += 1
            buff(i) = "BlockNumHex=" & a.BlockNumHex : i += 1

            buff(i) = "[Setting]" : i += 1
            buff(i) = "SkipBadBlockMode=" & a.SkipBadBlockMode : i += 1
            buff(i) = "SpareChipEnable=" & a.SpareChipEnable : i += 1
            buff(i) = "SpareEnableSize=" & a.SpareEnableSize : i += 1
            buff(i) = "SpareFileEnable=" & a.SpareFileEnable : i += 1
            buff(i) = "UserBlockStart=" & a.UserBlockStart : i += 1
            buff(i) = "UserBlockEnd=" & a.UserBlockEnd : i += 1
            ' No increment follows this line. Each loop below increments before writing, so after
            ' the loops i sits on the last entry written. With ReadAppIni's eight-entry arrays
            ' this emits GoodBlockStart0..7, then GoodBlockEnd0..7. A record whose arrays were
            ' never allocated fails on Length and ends in the catch.
            buff(i) = "GoodBlockGroups=" & a.GoodBlockGroups
            For j = 0 To a.GoodBlockStart.Length - 1
                i += 1 : buff(i) = "GoodBlockStart" & j.ToString & "=" & a.GoodBlockStart(j) '保留8组，与GUI结构同步
            Next
            For j = 0 To a.GoodBlockEnd.Length - 1
                i += 1 : buff(i) = "GoodBlockEnd" & j.ToString & "=" & a.GoodBlockEnd(j) '保留8组，与GUI结构同步
            Next
            ' Increments first to step past the last loop entry, then resumes the
            ' write-then-increment pattern.
            i += 1 : buff(i) = "BadBlockMarkAddr=" & a.BadBlockMarkAddr : i += 1
            buff(i) = "BadBlockMarkValue=" & a.BadBlockMarkValue : i += 1
            'Add For SD
            buff(i) = "BadBlockMaxCound=" & a.BadBlockMaxCound : i += 1
            buff(i) = "SwBit=" & a.SwBit : i += 1 '支持主区BIT交换，通常用于ESMT与MICRON的BIT翻转
            buff(i) = "SwByte=" & a.SwByte : i += 1 '支持交换页面的指定BYTE区域

            buff(i) = "IntEccEnable=" & a.IntEccEnable : i += 1 '支持芯片内置ECC使能的器件完成后，需要校验时的编程功能
            buff(i) = "IntEccMode=" & a.IntEccMode : i += 1 '支持芯片内置ECC输出模式，仅支持ESMT与WINBOND在位保护功能时可用
            'Add For Part
            buff(i) = "[PartFile]" : i += 1
            buff(i) = "DataFileType=" & a.DataFileType : i += 1
            ' Same pre-increment pattern as the good-block groups; with ReadAppIni's sizing, each
            ' of the two per-part arrays emits 64 keys numbered 0..63.
            buff(i) = "BadBlockMaxByPart=" & a.BadBlockMaxByPart
            For j = 0 To a.BadBlockMaxCoundByPart.Length - 1
                i += 1 : buff(i) = "BadBlockMaxCoundByPart" & j & "=" & a.BadBlockMaxCoundByPart(j)
            Next
            i += 1 : buff(i) = "SwBitByPart=" & a.SwBitByPart
            For j = 0 To a.SwBitValByPart.Length - 1
                i += 1 : buff(i) = "SwBitValByPart" & j & "=" & a.SwBitValByPart(j)
            Next

            '芯片特性---------------------------------
            i += 1 : buff(i) = "[ReadBack]" : i += 1
            '支持多片完成后，自动(编程后/擦除后)启动读进行校验
            buff(i) = "ReadBackForVerify=" & a.ReadBackForVerify : i += 1
            buff(i) = "ReadBackChipSpareSize=" & a.ReadBackChipSpareSize : i += 1
            buff(i) = "ReadBackBuffSpareSize=" & a.ReadBackBuffSpareSize : i += 1
            buff(i) = "ReadBackBuffPath=" & a.ReadBackBuffPath : i += 1

            buff(i) = "[SetOtp]" : i += 1
            buff(i) = "SetOtpLock=" & a.SetOtpLock : i += 1
            buff(i) = "SetOtpMode=" & a.SetOtpMode : i += 1
            ' SetOtpKey is Nothing for every app but the OTP one; it is then written empty. Hex
            ' gives no leading zero, so &H0A is stored as "A", which ReadAppIni still accepts.
            buff(i) = "SetOtpKey=" & String.Join(",", If(a.SetOtpKey, New Byte() {}).Select(Function(b1) Hex(b1))) : i += 1
            buff(i) = "SetOtpAddr=" & a.SetOtpAddr : i += 1
            buff(i) = "SetOtpSize=" & a.SetOtpSize : i += 1

            ' Written last with no increment, so i is this line's index and the ReDim below keeps
            ' slots 0..i. The timestamp uses the current culture's format, and ReadAppIni does not
            ' look it up.
            buff(i) = "Eof=" & Now.ToString
            ' Trimming drops the trailing unused slots, and WriteAllLines creates fn or overwrites
            ' it.
            ReDim Preserve buff(i) : File.WriteAllLines(fn, buff)
            Return True
        Catch ex As Exception
            ' The file is written only at the very end, so any failure before that leaves an
            ' existing fn untouched; the exception text is shown and False returned.
            MsgBox(ex.ToString) : Return False
        End Try
    End Function
    '*****************读取APP.ini****嵌入即用
    Friend Function ReadAppIni(ByVal init As Boolean, ByRef a As AppIniStructure, ByVal dev As gDeviceStructure, ByRef opt As gOptionStructure, ByVal fn As String) As Boolean
        Try
            Dim Buff(0) As String  '读取整个INI文件内容
            If File.Exists(fn) Then
                Buff = File.ReadAllLines(fn)
            Else
                ' init is passed ByVal, so forcing it here affects this call only.
                init = True
            End If
            If init Then
                ' This also discards a file that was read successfully when the caller asked for
                ' init.
                ReDim Buff(0) '若设置初始化，Buff缓冲区在执行GetS时，都会返回空值，所以都返回初始化值
            End If

            ' Sized on every call, with eight good-block groups and 64 per-part entries; this
            ' fixes how many keys WriteAppIni later emits. ReDim without Preserve clears any
            ' earlier contents.
            a.GoodBlockGroups = 8
            ReDim a.GoodBlockStart(7), a.GoodBlockEnd(7)
            ReDim a.BadBlockMaxCoundByPart(63), a.SwBitValByPart(63)

            '升级兼容
            Dim ss As String = GetS("AppVersion", Buff)
            ' AppVersion defaults to 100. A stored value that is not an integer makes CInt throw,
            ' which ends the load in the catch.
            If init Or ss = "0" Then a.AppVersion = 100 Else a.AppVersion = CInt(ss)
            ss = GetS("AppRelease", Buff)
            If init Or ss = "0" Then a.AppRelease = gcAppVersion Else a.AppRelease = ss

            a.AppName = GetS("AppName", Buff)
            ' Read first, then forced to 0 on init; ProNo and AdNo below have no init override.
            a.AutoMode = CInt(GetS("AutoMode", Buff)) : If init Then a.AutoMode = 0
            a.ProNo = CInt(GetS("ProNo", Buff))
            a.AdNo = CInt(GetS("AdNo", Buff))
            ' Unlike the ss = "0" keys, a stored "0" here goes through CBool and means False; only
            ' init forces True.
            a.CheckId = CBool(GetS("CheckId", Buff)) : If init Then a.CheckId = True
            a.CheckBadBlock = CBool(GetS("CheckBadBlock", Buff)) : If init Then a.CheckBadBlock = True
            ss = GetS("CheckBadBlockByOne", Buff)
            ' Example of the common pattern: CheckBadBlockByOne stored as "0" reloads as True,
            ' while a stored "False" reloads as False, because WriteAppIni writes Booleans as
            ' words.
            If init Or ss = "0" Then a.CheckBadBlockByOne = True Else a.CheckBadBlockByOne = CBool(ss)
            ss = GetS("Blank", Buff)
            If init Or ss = "0" Then a.Blank = True Else a.Blank = CBool(ss)
            ss = GetS("BlankBlocks", Buff)
            If init Or ss = "0" Then a.BlankBlocks = 0 Else a.BlankBlocks = CInt(ss)
            ss = GetS("BlankErase", Buff)
            If init Or ss = "0" Then a.BlankErase = False Else a.BlankErase = CBool(ss)
            ss = GetS("EraseAll", Buff)
            If init Or ss = "0" Then a.EraseAll = False Else a.EraseAll = CBool(ss)
            ss = GetS("EraseCount", Buff)
            If init Or ss = "0" Then a.EraseCount = 0 Else a.EraseCount = CInt(ss)
            ss = GetS("EraseCheckBadBlock", Buff)
            If init Or ss = "0" Then a.EraseCheckBadBlock = True Else a.EraseCheckBadBlock = CBool(ss)
            ss = GetS("EraseCheckBadBlockByOne", Buff)
            If init Or ss = "0" Then a.EraseCheckBadBlockByOne = True Else a.EraseCheckBadBlockByOne = CBool(ss)
            ss = GetS("EraseBlank", Buff)
            If init Or ss = "0" Then a.EraseBlank = False Else a.EraseBlank = CBool(ss)
            ss = GetS("EraseBlankBlocks", Buff)
            If init Or ss = "0" Then a.EraseBlankBlocks = 0 Else a.EraseBlankBlocks = CInt(ss)

            ss = GetS("Program", Buff)
            If init Or ss = "0" Then a.Program = True Else a.Program = CBool(ss)
            ss = GetS("ProgramVerify", Buff)
            If init Or ss = "0" Then a.ProgramVerify = True Else a.ProgramVerify = CBool(ss)
            ss = GetS("ProgramRetry", Buff)
            If init Or ss = "0" Then a.ProgramRetry = False Else a.ProgramRetry = CBool(ss)
            ss = GetS("ProgramRetryCount", Buff)
            If init Or ss = "0" Then a.ProgramRetryCount = 0 Else a.ProgramRetryCount = CInt(ss)
            ss = GetS("Verify", Buff)
            If init Or ss = "0" Then a.Verify = True Else a.Verify = CBool(ss)
            ss = GetS("VerifyFast", Buff)
            If init Or ss = "0" Then a.VerifyFast = False Else a.VerifyFast = CBool(ss)
            ss = GetS("VerifyA", Buff)
            If init Or ss = "0" Then a.VerifyA = True Else a.VerifyA = CBool(ss)
            ss = GetS("EraseLast", Buff)
            If init Or ss = "0" Then a.EraseLast = False Else a.EraseLast = CBool(ss)
            ss = GetS("EraseLastCount", Buff)
            If init Or ss = "0" Then a.EraseLastCount = 0 Else a.EraseLastCount = CInt(ss)
            ss = GetS("BlankLast", Buff)
            If init Or ss = "0" Then a.BlankLast = False Else a.BlankLast = CBool(ss)
            ss = GetS("BlankLastBlocks", Buff)
            If init Or ss = "0" Then a.BlankLastBlocks = 0 Else a.BlankLastBlocks = CInt(ss)

            a.ProNoOnce = CInt(GetS("ProNoOnce", Buff))
            a.AdNoOnce = CInt(GetS("AdNoOnce", Buff))

            ss = GetS("CheckIdOnce", Buff)
            If init Or ss = "0" Then a.CheckIdOnce = True Else a.CheckIdOnce = CBool(ss)
            ss = GetS("CheckBadBlockOnce", Buff)
            If init Or ss = "0" Then a.CheckBadBlockOnce = True Else a.CheckBadBlockOnce = CBool(ss)
            ss = GetS("CheckBadBlockOnceByOne", Buff)
            If init Or ss = "0" Then a.CheckBadBlockOnceByOne = True Else a.CheckBadBlockOnceByOne = CBool(ss)
            ss = GetS("EraseCountOnce", Buff)
            If init Or ss = "0" Then a.EraseCountOnce = 0 Else a.EraseCountOnce = CInt(ss)
            ss = GetS("EraseCheckBadBlockOnce", Buff)
            If init Or ss = "0" Then a.EraseCheckBadBlockOnce = True Else a.EraseCheckBadBlockOnce = CBool(ss)
            ss = GetS("EraseCheckBadBlockOnceByOne", Buff)
            If init Or ss = "0" Then a.EraseCheckBadBlockOnceByOne = True Else a.EraseCheckBadBlockOnceByOne = CBool(ss)
            ss = GetS("EraseBlankOnce", Buff)
            If init Or ss = "0" Then a.EraseBlankOnce = False Else a.EraseBlankOnce = CBool(ss)
            ss = GetS("EraseBlankBlocksOnce", Buff)
            If init Or ss = "0" Then a.EraseBlankBlocksOnce = 0 Else a.EraseBlankBlocksOnce = CInt(ss)

            ss = GetS("ProgramVerifyOnce", Buff)
            If init Or ss = "0" Then a.ProgramVerifyOnce = True Else a.ProgramVerifyOnce = CBool(ss)
            ss = GetS("ProgramRetryOnce", Buff)
            If init Or ss = "0" Then a.ProgramRetryOnce = False Else a.ProgramRetryOnce = CBool(ss)
            ss = GetS("ProgramRetryCountOnce", Buff)
            If init Or ss = "0" Then a.ProgramRetryCountOnce = 0 Else a.ProgramRetryCountOnce = CInt(ss)
            ss = GetS("VerifyOnce", Buff)
            If init Or ss = "0" Then a.VerifyOnce = True Else a.VerifyOnce = CBool(ss)
            ss = GetS("VerifyFastOnce", Buff)
            If init Or ss = "0" Then a.VerifyFastOnce = False Else a.VerifyFastOnce = CBool(ss)
            ss = GetS("EraseLastOnce", Buff)
            If init Or ss = "0" Then a.EraseLastOnce = False Else a.EraseLastOnce = CBool(ss)
            ss = GetS("EraseLastCountOnce", Buff)
            If init Or ss = "0" Then a.EraseLastCountOnce = 0 Else a.EraseLastCountOnce = CInt(ss)
            ss = GetS("BlankLastOnce", Buff)
            If init Or ss = "0" Then a.BlankLastOnce = False Else a.BlankLastOnce = CBool(ss)
            ss = GetS("BlankLastBlocksOnce", Buff)
            If init Or ss = "0" Then a.BlankLastBlocksOnce = 0 Else a.BlankLastBlocksOnce = CInt(ss)

            ss = GetS("StopById", Buff)
            If init Or ss = "0" Then a.StopById = False Else a.StopById = CBool(ss)
            ss = GetS("StopIdm", Buff)
            ' StopIdm and StopIdv are kept as text and default to FF.
            If init Or ss = "0" Then a.StopIdm = "FF" Else a.StopIdm = ss
            ss = GetS("StopIdv", Buff)
            If init Or ss = "0" Then a.StopIdv = "FF" Else a.StopIdv = ss
            If init Then
                ' Single-line If: everything after Else on this line, including both ID
                ' assignments, runs only when the manufacturer is not one of the three generic
                ' names. Generic devices keep StopById False and the FF IDs.
                If UCase(dev.Manu) = "GENERAL" Or UCase(dev.Manu) = "NAND" Or UCase(dev.Manu) = "SPINAND" Then a.StopById = False Else a.StopById = True : a.StopIdm = dev.IdManuNand : a.StopIdv = dev.IdDevNand
            End If

            ss = GetS("StopByNgCont", Buff)
            If init Or ss = "0" Then a.StopByNgCont = False Else a.StopByNgCont = CBool(ss)
            ss = GetS("StopByNgContMax", Buff)
            If init Or ss = "0" Then a.StopByNgContMax = 5 Else a.StopByNgContMax = CInt(ss)

            ss = GetS("StopByCid", Buff)
            If init Or ss = "0" Then a.StopByCid = True Else a.StopByCid = CBool(ss)
            ss = GetS("AccessMemory", Buff)
            If init Or ss = "0" Then a.AccessMemory = True Else a.AccessMemory = CBool(ss)
            ss = GetS("AccessOtp", Buff)
            If init Or ss = "0" Then a.AccessOtp = True Else a.AccessOtp = CBool(ss)
            ss = GetS("SaveOtp", Buff)
            If init Or ss = "0" Then a.SaveOtp = False Else a.SaveOtp = CBool(ss)

            ss = GetS("StopByGoodBlocks", Buff)
            If init Or ss = "0" Then a.StopByGoodBlocks = True Else a.StopByGoodBlocks = CBool(ss)
            ss = GetS("StopByBadBlockCount", Buff)
            If init Or ss = "0" Then a.StopByBadBlockCount = True Else a.StopByBadBlockCount = CBool(ss)
            ss = GetS("StopBySwapBits", Buff)
            If init Or ss = "0" Then a.StopBySwapBits = False Else a.StopBySwapBits = CBool(ss)
            ss = GetS("AccessUserBlocks", Buff)
            If init Or ss = "0" Then a.AccessUserBlocks = False Else a.AccessUserBlocks = CBool(ss)
            ss = GetS("WriteBlankBlock", Buff)
            If init Or ss = "0" Then a.WriteBlankBlock = False Else a.WriteBlankBlock = CBool(ss)
            ss = GetS("WriteBlankPage", Buff)
            If init Or ss = "0" Then a.WriteBlankPage = False Else a.WriteBlankPage = CBool(ss)
            ss = GetS("SetBadBlockByWriteErr", Buff)
            If init Or ss = "0" Then a.SetBadBlockByWriteErr = False Else a.SetBadBlockByWriteErr = CBool(ss)
            ss = GetS("SetBadBlock", Buff)
            If init Or ss = "0" Then a.SetBadBlock = False Else a.SetBadBlock = CBool(ss)
            ss = GetS("SetBadBlockValue", Buff)
            If init Or ss = "0" Then a.SetBadBlockValue = "" Else a.SetBadBlockValue = ss
            ss = GetS("BlockNumHex", Buff)
            If init Or ss = "0" Then a.BlockNumHex = False Else a.BlockNumHex = CBool(ss)

            ss = GetS("SkipBadBlockMode", Buff)
            If init Or ss = "0" Then a.SkipBadBlockMode = 0 Else a.SkipBadBlockMode = CInt(ss)
            ss = GetS("SpareChipEnable", Buff)
            If init Or ss = "0" Then a.SpareChipEnable = False Else a.SpareChipEnable = CBool(ss)
            ss = GetS("SpareEnableSize", Buff)
            If init Or ss = "0" Then a.SpareEnableSize = 64 Else a.SpareEnableSize = CInt(ss)
            ss = GetS("SpareFileEnable", Buff)
            If init Or ss = "0" Then a.SpareFileEnable = False Else a.SpareFileEnable = CBool(ss)
            ' On init, a device whose first spare-size entry is non-zero turns SpareFileEnable on,
            ' overriding the False set just above.
            If init And dev.SizeNandSpare(0) > 0 Then a.SpareFileEnable = True
            ss = GetS("UserBlockStart", Buff)
            If init Or ss = "0" Then a.UserBlockStart = 0 Else a.UserBlockStart = CInt(ss)
            ss = GetS("UserBlockEnd", Buff)
            ' Defaults to the last block index and is then clamped to it. For a 1024-block device
            ' the default is 1023, and a stored 2000 also becomes 1023. UserBlockStart gets no
            ' such clamp.
            If init Or ss = "0" Then a.UserBlockEnd = dev.SizeNandBlockSum(0) - 1 Else a.UserBlockEnd = CInt(ss)
            If a.UserBlockEnd > dev.SizeNandBlockSum(0) - 1 Then a.UserBlockEnd = dev.SizeNandBlockSum(0) - 1

            ' The stored group count still goes through CInt, so non-numeric text throws, but the
            ' result is then replaced by 8.
            a.GoodBlockGroups = CInt(GetS("GoodBlockGroups", Buff)) : a.GoodBlockGroups = 8 '保留8组，与GUI结构同步
            For j = 0 To a.GoodBlockStart.Length - 1
                a.GoodBlockStart(j) = 0 : a.GoodBlockEnd(j) = 0 '初始化全部
            Next
            If init Then
                ' On init only group 0 is set, to blocks 0 through 1. The jump skips the per-group
                ' reads, so groups 1 to 7 stay at the zero from the loop above.
                a.GoodBlockStart(0) = 0 : a.GoodBlockEnd(0) = 1 : GoTo a1
            End If
            For j = 0 To a.GoodBlockGroups - 1
                ss = GetS("GoodBlockStart" & j, Buff)
                If init Or ss = "0" Then a.GoodBlockStart(j) = 0 Else a.GoodBlockStart(j) = CInt(ss)
                ss = GetS("GoodBlockEnd" & j, Buff)
                If init Or ss = "0" Then a.GoodBlockEnd(j) = 0 Else a.GoodBlockEnd(j) = CInt(ss)
                ' Each group's end is clamped like UserBlockEnd; starts are not compared with
                ' ends.
                If a.GoodBlockEnd(j) > dev.SizeNandBlockSum(0) - 1 Then a.GoodBlockEnd(j) = dev.SizeNandBlockSum(0) - 1
            Next
            'Add For SD
a1:
            ss = GetS("BadBlockMarkAddr", Buff)
            ' The default offset equals the device's main page size, e.g. 2048 for a 2048-byte
            ' main area.
            If init Or ss = "0" Then a.BadBlockMarkAddr = dev.SizeNandMain(0) Else a.BadBlockMarkAddr = CInt(ss)
            ss = GetS("BadBlockMarkValue", Buff)
            If init Or ss = "0" Then a.BadBlockMarkValue = 0 Else a.BadBlockMarkValue = CInt(ss)
            ss = GetS("BadBlockMaxCound", Buff)
            ' On init the limit is the block count divided by 20 with integer division, so 1024
            ' blocks give 51. Otherwise the stored text is converted as is, so a stored 0 stays 0
            ' for this key.
            If init Then a.BadBlockMaxCound = dev.SizeNandBlockSum(0) \ 20 Else a.BadBlockMaxCound = CInt(ss)
            a.SwBit = CInt(GetS("SwBit", Buff))
            a.SwByte = CInt(GetS("SwByte", Buff))
            If init Then
                ' On init, device geometry and block format are passed to GetInitSwbit together
                ' with SwBit, SwByte and BadBlockMaxCound. The SPI NAND checks that follow use
                ' whatever SwBit holds after that call.
                GetInitSwbit(dev.SizeNand(0), dev.SizeNandPage(0), dev.SizeNandBlockSum(0), dev.BlockFormat, a.SwBit, a.SwByte, a.BadBlockMaxCound)
                ' Must come before the ECC block below, which tests SwBit to decide internal ECC.
                If UCase(dev.types) = "SPINAND" And dev.SizeNandSpare(0) = 0 Then a.SwBit = 0 '不翻转
            End If

            ss = GetS("IntEccEnable", Buff)
            If init Or ss = "0" Then a.IntEccEnable = False Else a.IntEccEnable = CBool(ss)
            ss = GetS("IntEccMode", Buff)
            If init Or ss = "0" Then a.IntEccMode = 0 Else a.IntEccMode = CInt(ss)
            ' On init, internal ECC is enabled for SPI NAND when the device has no spare area or
            ' SwBit ended at 0, and disabled for every other type. StopBySwapBits then copies
            ' IntEccEnable, replacing its earlier default.
            If init Then
                If UCase(dev.types) = "SPINAND" Then
                    If dev.SizeNandSpare(0) = 0 Then a.IntEccEnable = True Else a.IntEccEnable = False
                    If a.SwBit = 0 Then a.IntEccEnable = True
                Else
                    a.IntEccEnable = False
                End If
                a.StopBySwapBits = a.IntEccEnable
            End If

            'Add For Part
            a.DataFileType = CInt(GetS("DataFileType", Buff))
            a.BadBlockMaxByPart = CBool(GetS("BadBlockMaxByPart", Buff))
            For j = 0 To a.BadBlockMaxCoundByPart.Length - 1
                a.BadBlockMaxCoundByPart(j) = CInt(GetS("BadBlockMaxCoundByPart" & j, Buff))
            Next
            a.SwBitByPart = CBool(GetS("SwBitByPart", Buff))
            For j = 0 To a.SwBitValByPart.Length - 1
                a.SwBitValByPart(j) = CInt(GetS("SwBitValByPart" & j, Buff))
            Next

            ss = GetS("ReadBackForVerify", Buff)
            If init Or ss = "0" Then a.ReadBackForVerify = False Else a.ReadBackForVerify = CBool(ss)
            ss = GetS("ReadBackChipSpareSize", Buff)
            ' Both spare sizes default to the device's spare size, so a device without spare gets
            ' 0.
            If init Or ss = "0" Then a.ReadBackChipSpareSize = dev.SizeNandSpare(0) Else a.ReadBackChipSpareSize = CInt(ss)
            ss = GetS("ReadBackBuffSpareSize", Buff)
            If init Or ss = "0" Then a.ReadBackBuffSpareSize = dev.SizeNandSpare(0) Else a.ReadBackBuffSpareSize = CInt(ss)
            ss = GetS("ReadBackBuffPath", Buff)
            If init Or ss = "0" Then a.ReadBackBuffPath = "" Else a.ReadBackBuffPath = ss

            If init Then '初始化值
                ' DataFileType 1 or 2, or a device name containing PART, selects mode 1. Otherwise
                ' a name containing HARD selects 2, and anything else selects 0. The file-type
                ' test comes first, so type 2 wins over a HARD device name.
                If a.DataFileType = 2 Or a.DataFileType = 1 Or InStr(UCase(dev.Device), "PART") > 0 Then
                    a.SkipBadBlockMode = 1
                ElseIf InStr(UCase(dev.Device), "HARD") > 0 Then
                    a.SkipBadBlockMode = 2
                Else
                    a.SkipBadBlockMode = 0
                End If
                ' The per-part limits stay enabled only when DataFileType is 2.
                If a.DataFileType <> 2 Then
                    a.BadBlockMaxByPart = False : a.SwBitByPart = False
                End If
                If InStr(LCase(gcAppName), "eraselast") > 0 Then
                    ' Erase-last variant: final erase is on for both run kinds with count 0, and
                    ' WriteBlankBlock is on.
                    a.EraseLast = True : a.EraseLastCount = 0 : a.EraseLastOnce = True : a.EraseLastCountOnce = 0 : a.WriteBlankBlock = True
                ElseIf InStr(gcAppName, "NAND_UID") > 0 Then
                    a.CheckIdOnce = True
                ElseIf InStr(gcAppName, "NAND_RTL8735B_AP2") > 0 Then
                    ' This variant fixes partition-style skipping, internal ECC in mode 0 and a
                    ' fixed mark offset on init.
                    a.SkipBadBlockMode = 1 : a.IntEccEnable = True : a.IntEccMode = 0 : a.BadBlockMarkAddr = &H803 '增强校验
                End If
                a.AppInfo = gcAppInfo
            End If

            ' Outside the init block: these name rules override the stored SkipBadBlockMode on
            ' every load, so a value saved in the file has no effect for these variants.
            If InStr(gcAppName, "NAND_Partition") > 0 Then
                a.SkipBadBlockMode = 1
            ElseIf InStr(gcAppName, "NAND_Hard_Copy") > 0 Then
                a.SkipBadBlockMode = 2
            ElseIf InStr(gcAppName, "NAND_Skip") > 0 Then
                a.SkipBadBlockMode = 0
            End If
            '固定需要设置的参数
            If InStr(gcAppName, "NAND_Skip_MstMx30") > 0 Then
                ' Program verify and retry are forced on for this variant on every load.
                a.ProgramVerify = True : a.ProgramRetry = True
                ' ProgramRetryCount is read again so this variant gets its own default of 2
                ' instead of the general 0.
                ss = GetS("ProgramRetryCount", Buff)
                If init Or ss = "0" Then a.ProgramRetryCount = 2 Else a.ProgramRetryCount = CInt(ss)
                ' Nested single-line If that keeps the count within 1..5: 0 or less becomes 1, 9
                ' becomes 5, and 3 is kept.
                If a.ProgramRetryCount <= 0 Then a.ProgramRetryCount = 1 Else If a.ProgramRetryCount > 5 Then a.ProgramRetryCount = 5
                ' Blank check is turned off only on init, so a True saved later survives reloads.
                If init Then a.Blank = False
            End If

            ' For these two variants, spare access is off, SwByte is 512, and swap-bit stop and
            ' internal ECC are on, on every load.
            If InStr(gcAppName, "NAND_ECC_SNA") > 0 Or InStr(gcAppName, "NAND_SMT") > 0 Then
                a.SpareChipEnable = False : a.SpareEnableSize = 0
                a.SwByte = 512
                a.StopBySwapBits = True : a.IntEccEnable = True
            End If
            ' The SMT variant also forces skip mode 1, after the checks above.
            If InStr(gcAppName, "NAND_SMT") > 0 Then
                a.SkipBadBlockMode = 1
            End If

            ' Every app reads the key, since AccessOtp is on by default for all of them.
            ss = GetS("SetOtpKey", Buff)
            ' A value that is missing, "0" or empty falls back to a fixed eight-byte array.
            If init Or ss = "0" Or ss.Length = 0 Then
                Dim bk() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
                a.SetOtpKey = bk
            Else
                ' Each comma-separated token is read as hex by prefixing &H, so "A,1F" gives bytes
                ' 10 and 31. A token that is not hex or is above FF throws and ends the load in
                ' the catch.
                a.SetOtpKey = ss.Split(",").Select(Function(c) CByte("&H" & c)).ToArray
            End If
            If InStr(gcAppName, "SpiNAND_UID_KEY_OTP_PRT_XTX") > 0 Then
                ' Read with the usual rule, but Mode, Addr and Size are overwritten just below.
                ' Only SetOtpLock can keep its stored value, and only when the directory check
                ' below does not force it.
                ss = GetS("SetOtpLock", Buff) : If init Or ss = "0" Then a.SetOtpLock = True Else a.SetOtpLock = CBool(ss)
                ss = GetS("SetOtpMode", Buff) : If init Or ss = "0" Then a.SetOtpMode = 0 Else a.SetOtpMode = CInt(ss)
                ss = GetS("SetOtpAddr", Buff) : If init Or ss = "0" Then a.SetOtpAddr = 0 Else a.SetOtpAddr = CInt(ss)
                ss = GetS("SetOtpSize", Buff) : If init Or ss = "0" Then a.SetOtpSize = 0 Else a.SetOtpSize = CInt(ss)
                ' OTP access, address 0 and a size of 32 are fixed for this variant on every load.
                a.AccessOtp = True : a.SetOtpMode = 0 : a.SetOtpAddr = 0 : a.SetOtpSize = 32
                ' InStr returns 0 when the uppercased application directory does not contain the
                ' given path text; in that case the lock is forced on. Only runs from that
                ' location keep the stored lock setting.
                If InStr(UCase(My.Application.Info.DirectoryPath), "E:\UP848PRO\VB\") = 0 Then
                    a.SetOtpLock = True
                End If
                ' Mode 1 when the device name contains the given part prefix, mode 0 otherwise;
                ' this InStr test is case-sensitive.
                If InStr(dev.Device, "W25N0") > 0 Then
                    a.SetOtpMode = 1
                Else
                    a.SetOtpMode = 0
                End If
                ' Bit swapping is off and internal ECC is on for this variant, after all earlier
                ' settings.
                a.SwBit = 0 : a.IntEccEnable = True
            End If
            ' Any conversion failure above jumps to the catch. Because a is ByRef, fields assigned
            ' before the failure keep their new values.
            Return True
        Catch er As Exception : MsgBox(er.ToString) : Return False
        End Try
    End Function

    ''' <summary>
    ''' Marked Serializable. As a structure it is copied on assignment, but its array fields are
    ''' references, so copies share the same arrays until ReadAppIni reallocates them.
    ''' </summary>
    <Serializable()>
    Friend Structure AppIniStructure
        ''' <summary>
        ''' Read back from the file, but WriteAppIni always writes gcAppName instead of this field.
        ''' </summary>
        Public AppName As String
        ''' <summary>
        ''' Defaults to 100 when absent or "0".
        ''' </summary>
        Public AppVersion As Integer
        ''' <summary>
        ''' WriteAppIni writes gcAppVersion for this key, not this field.
        ''' </summary>
        Public AppRelease As String
        ''' <summary>
        ''' Set to gcAppInfo on init; WriteAppIni writes gcAppInfo rather than this field.
        ''' </summary>
        Public AppInfo As String

        Public AutoMode As Integer '自动运行类型
        Public ProNo As Integer
        Public AdNo As Integer
        Public CheckId As Boolean
        Public CheckBadBlock As Boolean
        Public CheckBadBlockByOne As Boolean
        Public Blank As Boolean
        Public BlankBlocks As Integer
        Public BlankErase As Boolean
        Public EraseAll As Boolean
        Public EraseCount As Integer
        Public EraseCheckBadBlock As Boolean
        Public EraseCheckBadBlockByOne As Boolean
        Public EraseBlank As Boolean
        Public EraseBlankBlocks As Integer
        Public Program As Boolean
        Public ProgramVerify As Boolean
        Public ProgramRetry As Boolean
        ''' <summary>
        ''' Clamped to 1..5 only for the variant handled in ReadAppIni's retry block.
        ''' </summary>
        Public ProgramRetryCount As Integer
        Public Verify As Boolean
        Public VerifyFast As Boolean '对校验失败的块或者扇区进行复校验
        Public VerifyA As Boolean
        Public EraseLast As Boolean
        Public EraseLastCount As Integer
        Public BlankLast As Boolean
        Public BlankLastBlocks As Integer
        Public ProNoOnce As Integer '默认保留的功能，不可设置为全部脱机           '20121020
        Public AdNoOnce As Integer
        Public CheckIdOnce As Boolean
        Public CheckBadBlockOnce As Boolean
        Public CheckBadBlockOnceByOne As Boolean
        Public EraseCountOnce As Integer
        Public EraseCheckBadBlockOnce As Boolean
        Public EraseCheckBadBlockOnceByOne As Boolean
        Public EraseBlankOnce As Boolean
        Public EraseBlankBlocksOnce As Integer
        Public ProgramVerifyOnce As Boolean
        Public ProgramRetryOnce As Boolean
        Public ProgramRetryCountOnce As Integer
        Public VerifyOnce As Boolean
        Public VerifyFastOnce As Boolean
        Public EraseLastOnce As Boolean
        Public EraseLastCountOnce As Integer
        Public BlankLastOnce As Boolean
        Public BlankLastBlocksOnce As Integer

        Public StopById As Boolean
        ''' <summary>
        ''' Manufacturer and device IDs kept as text; both default to FF and are copied from the
        ''' device record on init for non-generic manufacturers.
        ''' </summary>
        Public StopIdm As String
        Public StopIdv As String
        Public StopByNgCont As Boolean
        ''' <summary>
        ''' Defaults to 5; a stored 0 reloads as 5.
        ''' </summary>
        Public StopByNgContMax As Integer
        Public StopByCid As Boolean
        Public AccessMemory As Boolean
        Public AccessOtp As Boolean
        Public SaveOtp As Boolean
        Public StopByGoodBlocks As Boolean
        Public StopByBadBlockCount As Boolean
        Public StopBySwapBits As Boolean
        Public AccessUserBlocks As Boolean '读取全部User Data对应的块
        '******写入空数据*************
        Public WriteBlankBlock As Boolean '禁止写入空数据，如果两片中间数据块，则可以跳过，保留数据
        Public WriteBlankPage As Boolean '禁止写入空数据
        '******写入不良块的处理修正*************
        Public SetBadBlockByWriteErr As Boolean
        Public SetBadBlock As Boolean
        Public SetBadBlockValue As String  'IP表设置坏块输入方式选择 HEX [AA BB CC DD]合并表示，ASCII [AABBCCDD]合并表示
        Public BlockNumHex As Boolean '设置不良块值时，改变块地址中高低字节位置

        Public SkipBadBlockMode As Integer '四个模式：强制跳块，智能跳片，完成跳片，丢弃跳片
        Public SpareChipEnable As Boolean  '是否使能片内spare，仅用于读写，可以无限大，默认为 mainsize/64，即1K对应==》16Byte
        Public SpareEnableSize As Integer      '让数据总线为 32bit 有效，即使511K Flash，可以使用 16bit或32bit操作
        Public SpareFileEnable As Boolean '是否使能编程SPARE数据              '20121020
        Public UserBlockStart As Integer      '配置用户区范围所有块True
        ''' <summary>
        ''' Clamped on load to the last block index of the device.
        ''' </summary>
        Public UserBlockEnd As Integer
        ''' <summary>
        ''' Always 8 after ReadAppIni, whatever the file holds.
        ''' </summary>
        Public GoodBlockGroups As Integer
        ''' <summary>
        ''' Eight entries, allocated and cleared by ReadAppIni; on init only group 0 is set.
        ''' </summary>
        Public GoodBlockStart() As Integer
        Public GoodBlockEnd() As Integer
        Public BadBlockMarkAddr As Integer    '标记坏块的偏移地址，大部分为第一页的前两个字节（小页为 main size）
        Public BadBlockMarkValue As Integer  '标记坏块的值，通常为 0，默认，>0 更新为 0，=0 为正常
        ''' <summary>
        ''' On init, the block count divided by 20 with integer division.
        ''' </summary>
        Public BadBlockMaxCound As Integer
        '******主区BIT交换，通常用于ESMT与MICRON的BIT翻转*************                                                                   '20121010+
        Public SwBit As Integer
        ''' <summary>
        ''' Forced to 512 for the two ECC variants.
        ''' </summary>
        Public SwByte As Integer
        '******支持芯片内置ECC使能的器件完成后，需要校验时的编程功能*************
        Public IntEccEnable As Boolean
        ''' <summary>
        ''' Defaults to 0; IntEccEnable is decided separately from device type and SwBit.
        ''' </summary>
        Public IntEccMode As Integer
        'Add For Part
        Public DataFileType As Integer '[0 None no Part] [1 编程时对User区全/分片校验 Page 1K] [2 编程时对User区全/分片校验 Page 2K] [3 编程时仅对分片进行校验 Page 2K]
        Public BadBlockMaxByPart As Boolean  '默认按整片检查坏块，若按分片，则一个Part使用个被设置为坏块，会导致整个Part不可用
        ''' <summary>
        ''' 64 entries allocated by ReadAppIni and read without the "0" default rule.
        ''' </summary>
        Public BadBlockMaxCoundByPart() As Integer '对最大坏块数进行设置，
        Public SwBitByPart As Boolean  '默认按整片检查坏块，若按分片，则一个Part使用个被设置为坏块，会导致整个Part不可用
        ''' <summary>
        ''' 64 entries, same allocation and read rule as the per-part bad-block limits.
        ''' </summary>
        Public SwBitValByPart() As Integer  '对最大坏块数进行设置，
        '******多片后进行读数据校验*************
        Public ReadBackForVerify As Boolean    '数据读出校验，读入到BUFF指定路径（默认为空，保存至内存指定地址为BUFF数据），存储为Spare文件，与原文件进行比较
        Public ReadBackChipSpareSize As Integer
        Public ReadBackBuffSpareSize As Integer
        Public ReadBackBuffPath As String '如果指定路径则认为存储读取出的SPARE，那么比较时采用文件操作，否则认为是比较内存BUFF数据

        Public SetOtpLock As Boolean
        ''' <summary>
        ''' For the OTP variant, 1 or 0 depending on the device name.
        ''' </summary>
        Public SetOtpMode As Integer
        ''' <summary>
        ''' Saved as comma-separated hex bytes and parsed back with the &amp;H prefix.
        ''' </summary>
        Public SetOtpKey() As Byte
        Public SetOtpAddr As Integer
        ''' <summary>
        ''' Fixed at 32 for the OTP variant.
        ''' </summary>
        Public SetOtpSize As Integer
    End Structure

End Module
