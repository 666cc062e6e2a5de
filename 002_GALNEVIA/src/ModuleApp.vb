' Saves and restores the application's operation settings as a plain "Key=Value" INI text file.
' WriteAppIni flattens an AppIniStructure into section headers and key lines, and writes each
' array field as numbered keys. ReadAppIni parses those lines back through GetS. When asked to
' initialize, or when the file is missing, it overwrites many values with defaults derived from
' the device description and the executable's own name. Both functions report failure by returning
' False instead of throwing. The four array fields are allocated only by ReadAppIni, so it must
' run on a structure before WriteAppIni can succeed with it.
Option Compare Text
Option Strict Off
Option Explicit On
Module ModuleApp
    ''' <summary>
    ''' Nine entries indexed from 0. Each non-empty name begins with a space, and the last four
    ''' entries are empty strings.
    ''' </summary>
    Friend gAreaName() As String = {" USER", " CE1", " CE2", " CE3", " PART", "", "", "", ""}

#Region "APP"
    ''' <summary>
    ''' Taken from the running assembly's name. ReadAppIni tests substrings of it
    ''' (case-insensitively under Option Compare Text) to pick defaults, so renaming the built
    ''' executable changes which defaults apply.
    ''' </summary>
    Friend gcAppName As String = Reflection.Assembly.GetExecutingAssembly().GetName.Name
    ''' <summary>
    ''' Written out as AppRelease, and used as AppRelease whenever the file lacks that key or
    ''' defaults are forced.
    ''' </summary>
    Friend Const gcAppVersion As String = "V3.2.11.10"
    Friend gcAppInfo As String = "Support x4 device. Already initialized APP settings."

    ''' <summary>
    ''' Collects lines in a fixed 8192-slot buffer, where nRow always holds the index of the last
    ''' filled slot. Any exception, such as an unallocated array field, an I/O error or running past
    ''' the buffer, makes it return False. AppName, AppRelease and AppInfo come from the module
    ''' constants rather than the structure, so they always describe the running build.
    ''' </summary>
    Friend Function WriteAppIni(a As AppIniStructure, fn As String) As Boolean
        Try
            Dim n(8191) As String
            Dim nRow As Integer
            Dim iLoop As Integer

            '[APP-XX.INI]
            nRow = 0
            ' Section headers are written only for readability. GetS ignores them and searches the
            ' whole file flatly, so every key must be unique across sections.
            n(nRow) = "[AppInfo]"
            '版本信息
            nRow += 1 : n(nRow) = "AppName=" & gcAppName
            nRow += 1 : n(nRow) = "AppVersion=" & a.AppVersion
            nRow += 1 : n(nRow) = "AppInit=" & a.AppInit '是否初始化过
            ' Booleans are concatenated as "True"/"False" and integers as digits. As a result,
            ' only an integer field saved as 0 reads back exactly like a missing key in
            ' ReadAppIni.
            nRow += 1 : n(nRow) = "AppRelease=" & gcAppVersion
            nRow += 1 : n(nRow) = "AppInfo=" & gcAppInfo
            '[*]
            nRow += 1 : n(nRow) = "[Auto]"
            '每页操作选择
            nRow += 1 : n(nRow) = "AutoMode=" & a.AutoMode
            nRow += 1 : n(nRow) = "ProNo=" & a.ProNo
            nRow += 1 : n(nRow) = "AdNo=" & a.AdNo
            nRow += 1 : n(nRow) = "CheckId=" & a.CheckId
            nRow += 1 : n(nRow) = "CheckUid=" & a.CheckUid
            nRow += 1 : n(nRow) = "CheckBadBlock=" & a.CheckBadBlock
            nRow += 1 : n(nRow) = "CheckBadBlockByOne=" & a.CheckBadBlockByOne '单颗擦完自检
            nRow += 1 : n(nRow) = "Blank=" & a.Blank
            nRow += 1 : n(nRow) = "BlankBlocks=" & a.BlankBlocks
            nRow += 1 : n(nRow) = "BlankErase=" & a.BlankErase
            nRow += 1 : n(nRow) = "EraseAll=" & a.EraseAll
            nRow += 1 : n(nRow) = "EraseCheckBadBlock=" & a.EraseCheckBadBlock
            nRow += 1 : n(nRow) = "EraseCheckBadBlockByOne=" & a.EraseCheckBadBlockByOne '单颗自检
            nRow += 1 : n(nRow) = "EraseBlank=" & a.EraseBlank
            nRow += 1 : n(nRow) = "EraseBlankBlocks=" & a.EraseBlankBlocks
            nRow += 1 : n(nRow) = "Program=" & a.Program
            nRow += 1 : n(nRow) = "ProgramVerify=" & a.ProgramVerify
            nRow += 1 : n(nRow) = "Verify=" & a.Verify
            nRow += 1 : n(nRow) = "VerifyA=" & a.VerifyA
            nRow += 1 : n(nRow) = "EraseLast=" & a.EraseLast
            nRow += 1 : n(nRow) = "EraseLastCount=" & a.EraseLastCount
            '[*Once]
            nRow += 1 : n(nRow) = "[Once]"
            '单次操作选择
            nRow += 1 : n(nRow) = "ProNoOnce=" & a.ProNoOnce
            nRow += 1 : n(nRow) = "AdNoOnce=" & a.AdNoOnce
            nRow += 1 : n(nRow) = "CheckIdOnce=" & a.CheckIdOnce
            nRow += 1 : n(nRow) = "CheckBadBlockOnce=" & a.CheckBadBlockOnce
            nRow += 1 : n(nRow) = "CheckBadBlockOnceByOne=" & a.CheckBadBlockOnceByOne
            nRow += 1 : n(nRow) = "BlankOnce=" & a.BlankOnce
            nRow += 1 : n(nRow) = "BlankBlocksOnce=" & a.BlankBlocksOnce
            nRow += 1 : n(nRow) = "BlankEraseOnce=" & a.BlankEraseOnce
            nRow += 1 : n(nRow) = "EraseCheckBadBlockOnce=" & a.EraseCheckBadBlockOnce
            nRow += 1 : n(nRow) = "EraseCheckBadBlockOnceByOne=" & a.EraseCheckBadBlockOnceByOne
            nRow += 1 : n(nRow) = "EraseBlankOnce=" & a.EraseBlankOnce
            nRow += 1 : n(nRow) = "EraseBlankBlocksOnce=" & a.EraseBlankBlocksOnce
            nRow += 1 : n(nRow) = "ProgramVerifyOnce=" & a.ProgramVerifyOnce
            nRow += 1 : n(nRow) = "VerifyOnce=" & a.VerifyOnce
            nRow += 1 : n(nRow) = "EraseLastOnce=" & a.EraseLastOnce
            nRow += 1 : n(nRow) = "EraseLastCountOnce=" & a.EraseLastCountOnce
            '量产RecheckUid
            nRow += 1 : n(nRow) = "StopByIdOnce=" & a.StopByIdOnce
            '[*Setting]
            nRow += 1 : n(nRow) = "[Setting]"
            '开发模式参数设定
            nRow += 1 : n(nRow) = "StopById=" & a.StopById
            nRow += 1 : n(nRow) = "StopIdm=" & a.StopIdm
            nRow += 1 : n(nRow) = "StopIdv=" & a.StopIdv
            nRow += 1 : n(nRow) = "StopByCid=" & a.StopByCid
            nRow += 1 : n(nRow) = "StopByGoodBlocks=" & a.StopByGoodBlocks
            nRow += 1 : n(nRow) = "StopByBadBlockCount=" & a.StopByBadBlockCount
            nRow += 1 : n(nRow) = "StopBySwapBits=" & a.StopBySwapBits
            nRow += 1 : n(nRow) = "AccessUserBlocks=" & a.AccessUserBlocks
            nRow += 1 : n(nRow) = "WriteBlankBlock=" & a.WriteBlankBlock
            nRow += 1 : n(nRow) = "WriteBlankPage=" & a.WriteBlankPage
            nRow += 1 : n(nRow) = "SetBadBlock=" & a.SetBadBlock
            nRow += 1 : n(nRow) = "SetBadBlockValue=" & a.SetBadBlockValue
            '[*Option]
            nRow += 1 : n(nRow) = "[Option]"
            nRow += 1 : n(nRow) = "SkipBadBlockMode=" & a.SkipBadBlockMode
            nRow += 1 : n(nRow) = "SpareChipEnable=" & a.SpareChipEnable
            nRow += 1 : n(nRow) = "SpareEnableSize=" & a.SpareEnableSize
            nRow += 1 : n(nRow) = "SpareFileEnable=" & a.SpareFileEnable
            nRow += 1 : n(nRow) = "UserBlockStart=" & a.UserBlockStart
            nRow += 1 : n(nRow) = "UserBlockEnd=" & a.UserBlockEnd
            nRow += 1 : n(nRow) = "GoodBlockGroups=" & a.GoodBlockGroups
            ' Every element of each array is written (32 after ReadAppIni), whatever
            ' GoodBlockGroups holds. For example, the keys run GoodBlockStart0 through
            ' GoodBlockStart31.
            For iLoop = 0 To a.GoodBlockStart.Length - 1
                nRow += 1 : n(nRow) = "GoodBlockStart" & iLoop & "=" & a.GoodBlockStart(iLoop)
            Next
            For iLoop = 0 To a.GoodBlockEnd.Length - 1
                nRow += 1 : n(nRow) = "GoodBlockEnd" & iLoop & "=" & a.GoodBlockEnd(iLoop)
            Next
            nRow += 1 : n(nRow) = "BadBlockMarkAddr=" & a.BadBlockMarkAddr
            nRow += 1 : n(nRow) = "BadBlockMarkValue=" & a.BadBlockMarkValue
            nRow += 1 : n(nRow) = "BadBlockMaxCound=" & a.BadBlockMaxCound
            nRow += 1 : n(nRow) = "SwBit=" & a.SwBit
            nRow += 1 : n(nRow) = "SwByte=" & a.SwByte
            nRow += 1 : n(nRow) = "IntEccEnable=" & a.IntEccEnable
            nRow += 1 : n(nRow) = "IntEccMode=" & a.IntEccMode
            nRow += 1 : n(nRow) = "DataFileType=" & a.DataFileType
            nRow += 1 : n(nRow) = "BadBlockMaxByPart=" & a.BadBlockMaxByPart
            For iLoop = 0 To a.BadBlockMaxCoundByPart.Length - 1
                nRow += 1 : n(nRow) = "BadBlockMaxCoundByPart" & iLoop & "=" & a.BadBlockMaxCoundByPart(iLoop)
            Next
            nRow += 1 : n(nRow) = "SwBitByPart=" & a.SwBitByPart
            For iLoop = 0 To a.SwBitValByPart.Length - 1
                nRow += 1 : n(nRow) = "SwBitValByPart" & iLoop & "=" & a.SwBitValByPart(iLoop)
            Next
            ' Shrinks the buffer to slots 0..nRow so no empty trailing lines are written. With
            ' nRow = 100, exactly 101 lines reach the file.
            ReDim Preserve n(nRow)
            ' Replaces any existing file at fn entirely rather than merging keys.
            System.IO.File.WriteAllLines(fn, n)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Scans the lines in order and returns the text after "=" from the first line whose key
    ''' matches; the match ignores case because of Option Compare Text. A line must split into
    ''' exactly two parts, so "AutoMode=3" yields "3", while a value containing another "=" and
    ''' section headers never match. Nothing is trimmed, so spaces around the key prevent a match. A
    ''' missing key returns "0", which CBool turns into False and CInt into 0. Callers also test ts
    ''' = "0" to mean "absent".
    ''' </summary>
    Private Function GetS(key As String, s As String()) As String
        Dim iLoop As Integer, sp As String()
        For iLoop = 0 To s.Length - 1
            sp = Split(s(iLoop), "=")
            If sp.Length = 2 Then If key = sp(0) Then Return sp(1)
        Next
        Return "0"
    End Function

    ''' <summary>
    ''' Fills a from file fn, or from defaults when init is True; a is ByRef, so the caller's copy
    ''' is updated in place. dev supplies the device geometry and names used by the defaults. Any
    ''' exception shows a message box and returns False, leaving a partly updated.
    ''' </summary>
    Friend Function ReadAppIni(init As Boolean, ByRef a As AppIniStructure,
                               dev As UP2013Module.ModuleDLL.gDeviceStructure, ByRef opt As UP2013Module.ModuleDLL.gOptionStructure, fn As String) As Boolean
        Try
            Dim s(0) As String, ts As String
            ' A missing file forces init. When init is set, the lines are replaced by a single
            ' empty slot, so every GetS call below falls through to "0".
            If System.IO.File.Exists(fn) Then s = System.IO.File.ReadAllLines(fn) Else init = True
            If init Then ReDim s(0)

            ' The four arrays are reallocated with 32 slots on every call, which discards earlier
            ' contents.
            a.GoodBlockGroups = 32 '最多32组
            ReDim a.GoodBlockStart(31)
            ReDim a.GoodBlockEnd(31)
            ReDim a.BadBlockMaxCoundByPart(31)
            ReDim a.SwBitValByPart(31)

            ts = GetS("AppVersion", s)
            If init = True Or ts = "0" Then a.AppVersion = 100 Else a.AppVersion = ts
            a.AppInit = init
            ts = GetS("AppRelease", s)
            If init = True Or ts = "0" Then a.AppRelease = gcAppVersion Else a.AppRelease = ts
            a.AppName = GetS("AppName", s)

            ts = GetS("AutoMode", s)
            ' A saved 0 is indistinguishable from a missing key, so it reloads as 1.
            If init Or ts = "0" Then a.AutoMode = 1 Else a.AutoMode = CInt(ts)
            a.ProNo = CInt(GetS("ProNo", s))
            a.AdNo = CInt(GetS("AdNo", s))

            ' Common pattern: parse the saved value, then overwrite it with a fixed default when
            ' init is set. Under init the parse sees "0", which converts without error.
            a.CheckId = CBool(GetS("CheckId", s)) : If init = True Then a.CheckId = True
            ts = GetS("CheckUid", s)
            ' Booleans are saved as words, so "0" here means the key is absent. Under init, the
            ' block near the end reassigns CheckUid anyway.
            If init = True Or ts = "0" Then a.CheckUid = InStr(UCase(gcAppName), "NAND_UID") > 0 Else a.CheckUid = CBool(ts)
            a.CheckBadBlock = CBool(GetS("CheckBadBlock", s)) : If init = True Then a.CheckBadBlock = True
            a.CheckBadBlockByOne = CBool(GetS("CheckBadBlockByOne", s)) '单颗擦完自检
            If init = True Then a.CheckBadBlockByOne = False
            a.Blank = CBool(GetS("Blank", s)) : If init = True Then a.Blank = True
            a.BlankBlocks = CInt(GetS("BlankBlocks", s)) : If init = True Then a.BlankBlocks = 0
            a.BlankErase = CBool(GetS("BlankErase", s)) : If init = True Then a.BlankErase = False
            a.EraseAll = CBool(GetS("EraseAll", s))
            a.EraseCheckBadBlock = CBool(GetS("EraseCheckBadBlock", s)) : If init = True Then a.EraseCheckBadBlock = True
            a.EraseCheckBadBlockByOne = CBool(GetS("EraseCheckBadBlockByOne", s)) '单颗自检
            a.EraseBlank = CBool(GetS("EraseBlank", s))
            a.EraseBlankBlocks = CInt(GetS("EraseBlankBlocks", s))
            a.Program = CBool(GetS("Program", s)) : If init = True Then a.Program = True
            a.ProgramVerify = CBool(GetS("ProgramVerify", s)) : If init = True Then a.ProgramVerify = True
            a.Verify = CBool(GetS("Verify", s)) : If init = True Then a.Verify = True
            ts = GetS("VerifyA", s)
            If init = True Or ts = "0" Then a.VerifyA = True Else a.VerifyA = CBool(ts)

            ts = GetS("EraseLast", s)
            ' The EraseLast values are loaded only when the app name contains "eraselast".
            ' Otherwise those fields keep whatever a held on entry. The implicit string-to-Boolean
            ' conversion relies on Option Strict Off.
            If InStr(LCase(gcAppName), "eraselast") > 0 Then
                If init = True Or ts = "0" Then a.EraseLast = True Else a.EraseLast = ts
            End If
            ts = GetS("EraseLastCount", s)
            If InStr(LCase(gcAppName), "eraselast") > 0 Then
                ' Same gating as above. A missing key or a saved 0 both give 0.
                If init = True Or ts = "0" Then a.EraseLastCount = 0 Else a.EraseLastCount = ts
            End If


            a.ProNoOnce = CInt(GetS("ProNoOnce", s))
            a.AdNoOnce = CInt(GetS("AdNoOnce", s))

            a.CheckIdOnce = CBool(GetS("CheckIdOnce", s)) : If init = True Then a.CheckIdOnce = True
            a.CheckBadBlockOnce = CBool(GetS("CheckBadBlockOnce", s)) : If init = True Then a.CheckBadBlockOnce = True
            a.CheckBadBlockOnceByOne = CBool(GetS("CheckBadBlockOnceByOne", s))
            a.BlankOnce = CBool(GetS("BlankOnce", s))
            a.BlankBlocksOnce = CInt(GetS("BlankBlocksOnce", s)) : If init = True Then a.BlankBlocksOnce = 0
            a.BlankEraseOnce = CBool(GetS("BlankEraseOnce", s)) : If init = True Then a.BlankEraseOnce = True
            a.EraseCheckBadBlockOnce = CBool(GetS("EraseCheckBadBlockOnce", s)) : If init = True Then a.EraseCheckBadBlockOnce = True
            a.EraseCheckBadBlockOnceByOne = CBool(GetS("EraseCheckBadBlockOnceByOne", s))
            a.EraseBlankOnce = CBool(GetS("EraseBlankOnce", s))
            ' Under init the once-only count defaults to 1, whereas EraseBlankBlocks above
            ' receives no init default.
            a.EraseBlankBlocksOnce = CInt(GetS("EraseBlankBlocksOnce", s)) : If init = True Then a.EraseBlankBlocksOnce = 1
            a.ProgramVerifyOnce = CBool(GetS("ProgramVerifyOnce", s)) : If init = True Then a.ProgramVerifyOnce = True
            a.VerifyOnce = CBool(GetS("VerifyOnce", s)) : If init = True Then a.VerifyOnce = True

            ts = GetS("EraseLastOnce", s)
            If InStr(LCase(gcAppName), "eraselast") > 0 Then
                If init = True Or ts = "0" Then a.EraseLastOnce = True Else a.EraseLastOnce = ts
            End If
            ts = GetS("EraseLastCountOnce", s)
            If InStr(LCase(gcAppName), "eraselast") > 0 Then
                If init = True Or ts = "0" Then a.EraseLastCountOnce = 0 Else a.EraseLastCountOnce = ts
            End If

            a.StopByIdOnce = CBool(GetS("StopByIdOnce", s))

            a.StopById = CBool(GetS("StopById", s))
            a.StopIdm = GetS("StopIdm", s)
            a.StopIdv = GetS("StopIdv", s)
            ' Under init, generic GENERAL, NAND or SPINAND manufacturers disable ID stopping. Any
            ' other manufacturer enables it and copies the expected IDs from dev. StopById is
            ' reassigned again in the final init block, but StopByIdOnce, StopIdm and StopIdv keep
            ' these values.
            If init = True Then
                If UCase(dev.Manu) = "GENERAL" Or UCase(dev.Manu) = "NAND" Or UCase(dev.Manu) = "SPINAND" Then
                    a.StopByIdOnce = False : a.StopById = False
                Else
                    a.StopByIdOnce = True : a.StopById = True
                    a.StopIdm = dev.IdManuNand : a.StopIdv = dev.IdDevNand
                End If
            End If
            ts = GetS("StopByCid", s)
            ' Unlike most fields, init sets True without first parsing the value.
            If init = True Then a.StopByCid = True Else a.StopByCid = CBool(ts)
            a.StopByGoodBlocks = CBool(GetS("StopByGoodBlocks", s)) : If init = True Then a.StopByGoodBlocks = True
            a.StopByBadBlockCount = CBool(GetS("StopByBadBlockCount", s)) : If init = True Then a.StopByBadBlockCount = True
            a.StopBySwapBits = CBool(GetS("StopBySwapBits", s))

            a.AccessUserBlocks = CBool(GetS("AccessUserBlocks", s))
            a.WriteBlankBlock = CBool(GetS("WriteBlankBlock", s))
            ' The init default for WriteBlankBlock follows whether the app name contains
            ' "eraselast".
            If init = True Then
                If InStr(LCase(gcAppName), "eraselast") > 0 Then
                    a.WriteBlankBlock = True
                Else
                    a.WriteBlankBlock = False
                End If
            End If
            a.WriteBlankPage = CBool(GetS("WriteBlankPage", s))
            a.SetBadBlock = CBool(GetS("SetBadBlock", s))
            a.SetBadBlockValue = GetS("SetBadBlockValue", s)

            ' An app name containing Partition_Ecc0bitP1 forces mode 1 whatever the file says.
            ' Under init, the final block chooses the mode again.
            If InStr(gcAppName, "Partition_Ecc0bitP1") > 0 Then a.SkipBadBlockMode = 1 Else a.SkipBadBlockMode = CInt(GetS("SkipBadBlockMode", s))
            a.SpareChipEnable = CBool(GetS("SpareChipEnable", s))
            ' Spare handling is on by default only when the first spare size reported by dev is
            ' above 0.
            If init = True And dev.SizeNandSpare(0) > 0 Then a.SpareChipEnable = True
            a.SpareEnableSize = CInt(GetS("SpareEnableSize", s)) : If init = True Then a.SpareEnableSize = 64
            a.SpareFileEnable = CBool(GetS("SpareFileEnable", s))
            If init = True And dev.SizeNandSpare(0) > 0 Then a.SpareFileEnable = True
            a.UserBlockStart = CInt(GetS("UserBlockStart", s))
            ' Under init the range ends at the last block index. Any value beyond it is clamped:
            ' with SizeNandBlockSum(0) = 1024, a saved 2000 becomes 1023. No lower bound is
            ' applied.
            a.UserBlockEnd = CInt(GetS("UserBlockEnd", s)) : If init = True Then a.UserBlockEnd = dev.SizeNandBlockSum(0) - 1
            If a.UserBlockEnd > CInt(dev.SizeNandBlockSum(0) - 1) Then a.UserBlockEnd = dev.SizeNandBlockSum(0) - 1
            a.GoodBlockGroups = CInt(GetS("GoodBlockGroups", s))
            ' The group count is fixed at 32 regardless of the file, so the loop below reads all
            ' 32 pairs.
            a.GoodBlockGroups = 32
            Dim iLoop As Integer
            ' All pairs are cleared first. Init then defines only pair 0 as 0..1, while a normal
            ' load reads each pair and clamps its end to the last block.
            For iLoop = 0 To a.GoodBlockStart.Length - 1
                a.GoodBlockStart(iLoop) = 0 : a.GoodBlockEnd(iLoop) = 0
            Next
            If init Then
                a.GoodBlockStart(0) = 0
                a.GoodBlockEnd(0) = 1
            Else
                For iLoop = 0 To a.GoodBlockGroups - 1
                    a.GoodBlockStart(iLoop) = CInt(GetS("GoodBlockStart" & iLoop, s))
                    a.GoodBlockEnd(iLoop) = CInt(GetS("GoodBlockEnd" & iLoop, s))
                    If a.GoodBlockEnd(iLoop) > CInt(dev.SizeNandBlockSum(0) - 1) Then a.GoodBlockEnd(iLoop) = dev.SizeNandBlockSum(0) - 1
                Next
            End If

            a.BadBlockMarkAddr = CInt(GetS("BadBlockMarkAddr", s))
            If init = True Then
                Dim d As Integer = dev.SizeNandMain(0)
                ' The default is the main page size, except 512 gives 517. For example, 2048 stays
                ' 2048.
                If d = 512 Then a.BadBlockMarkAddr = d + 5 Else a.BadBlockMarkAddr = d
            End If
            a.BadBlockMarkValue = CInt(GetS("BadBlockMarkValue", s))
            If init = True Then a.BadBlockMarkValue = 0
            a.BadBlockMaxCound = CInt(GetS("BadBlockMaxCound", s))
            ' Integer division by 50: 1024 blocks give 20, and fewer than 50 blocks give 0.
            If init = True Then a.BadBlockMaxCound = dev.SizeNandBlockSum(0) \ 50
            a.SwBit = CInt(GetS("SwBit", s))
            a.SwByte = CInt(GetS("SwByte", s))
            If init Then
                ModuleOption.GetInitSwbit(dev.SizeNand(0), dev.SizeNandPage(0), dev.SizeNandBlockSum(0), dev.BlockFormat, a.SwBit, a.SwByte, a.BadBlockMaxCound)
            Else
                ' The saved values are accepted only when SwBit is in 0..511 and SwByte is in
                ' 512..page size - 1. A missing SwByte reads as 0, fails the range test, and
                ' triggers GetInitSwbit just as init does.
                If a.SwBit < 0 OrElse a.SwBit >= 512 OrElse a.SwByte < 512 OrElse a.SwByte >= CInt(dev.SizeNandPage(0)) Then
                    ModuleOption.GetInitSwbit(dev.SizeNand(0), dev.SizeNandPage(0), dev.SizeNandBlockSum(0), dev.BlockFormat, a.SwBit, a.SwByte, a.BadBlockMaxCound)
                End If
            End If
            a.IntEccEnable = CBool(GetS("IntEccEnable", s))
            a.IntEccMode = CInt(GetS("IntEccMode", s))
            If init Then
                ' This runs after SwBit has been settled above, so a SPINAND device with no spare
                ' area, or with SwBit 0, gets internal ECC by default.
                If UCase(dev.types) = "SPINAND" And dev.SizeNandSpare(0) = 0 Then a.IntEccEnable = True Else a.IntEccEnable = False
                If UCase(dev.types) = "SPINAND" And a.SwBit = 0 Then a.IntEccEnable = True
            End If
            a.DataFileType = CInt(GetS("DataFileType", s))
            a.BadBlockMaxByPart = CBool(GetS("BadBlockMaxByPart", s))
            ' All 32 per-part entries are read. Missing ones become 0.
            For iLoop = 0 To a.BadBlockMaxCoundByPart.Length - 1
                a.BadBlockMaxCoundByPart(iLoop) = CInt(GetS("BadBlockMaxCoundByPart" & iLoop, s))
            Next
            a.SwBitByPart = CBool(GetS("SwBitByPart", s))
            For iLoop = 0 To a.SwBitValByPart.Length - 1
                a.SwBitValByPart(iLoop) = CInt(GetS("SwBitValByPart" & iLoop, s))
            Next

            If init Then
                ' Under init, DataFileType was just read from the emptied lines and is 0. The
                ' device name alone then decides: containing PART gives mode 1, HARD gives 2, and
                ' anything else gives 0.
                If a.DataFileType = 2 Or a.DataFileType = 1 Or InStr(UCase(dev.Device), "PART") > 0 Then
                    a.SkipBadBlockMode = 1
                ElseIf InStr(UCase(dev.Device), "HARD") > 0 Then
                    a.SkipBadBlockMode = 2
                Else
                    a.SkipBadBlockMode = 0
                End If
                ' Per-part limits stay enabled only for DataFileType 2, so under init both are
                ' always switched off.
                If a.DataFileType <> 2 Then
                    a.BadBlockMaxByPart = False
                    a.SwBitByPart = False
                End If

                ' Under Option Compare Text these name tests ignore case. Plain SpiNAND builds
                ' never check the UID, UID builds always do, and others ask IsUidSupport for the
                ' device. StopById follows CheckUid.
                If gcAppName = "SpiNAND" Or gcAppName = "SpiNAND_EraseLast" Then
                    a.CheckUid = False
                    a.StopById = False
                ElseIf gcAppName = "SpiNAND_UID" Then
                    a.CheckUid = True
                    a.StopById = True
                Else
                    a.CheckUid = ModuleOption.IsUidSupport(dev.Device, "", 0)
                    a.StopById = a.CheckUid
                End If
            End If

            Return True
        Catch ex As Exception
            ' Shows the full exception text. Fields assigned before the failure keep their new
            ' values.
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Value type, so assigning it copies the scalar fields. The array fields are references,
    ''' however, so two copies share the same arrays. Field names match the INI keys one to one.
    ''' </summary>
    <Serializable> Friend Structure AppIniStructure

        Public AppName As String
        Public AppVersion As Integer
        Public AppInit As Boolean
        Public AppRelease As String ' -XX.INI
        Public AppInfo As String
        Public AutoMode As Integer
        Public ProNo As Integer
        Public AdNo As Integer
        Public CheckId As Boolean
        Public CheckUid As Boolean
        Public CheckBadBlock As Boolean
        Public CheckBadBlockByOne As Boolean
        Public Blank As Boolean
        Public BlankBlocks As Integer
        Public BlankErase As Boolean
        Public EraseAll As Boolean
        Public EraseCheckBadBlock As Boolean
        Public EraseCheckBadBlockByOne As Boolean
        Public EraseBlank As Boolean
        Public EraseBlankBlocks As Integer
        Public Program As Boolean
        Public ProgramVerify As Boolean
        Public Verify As Boolean
        Public VerifyA As Boolean
        Public EraseLast As Boolean
        Public EraseLastCount As Integer

        Public ProNoOnce As Integer
        Public AdNoOnce As Integer
        Public CheckIdOnce As Boolean
        Public CheckBadBlockOnce As Boolean
        Public CheckBadBlockOnceByOne As Boolean
        Public BlankOnce As Boolean
        ''' <summary>
        ''' Declared Long, yet ReadAppIni parses it with CInt, so a saved value beyond the Integer
        ''' range throws and makes the read return False.
        ''' </summary>
        Public BlankBlocksOnce As Long
        Public BlankEraseOnce As Boolean
        Public EraseCheckBadBlockOnce As Boolean
        Public EraseCheckBadBlockOnceByOne As Boolean
        Public EraseBlankOnce As Boolean
        Public EraseBlankBlocksOnce As Integer
        Public ProgramVerifyOnce As Boolean
        Public VerifyOnce As Boolean
        Public EraseLastOnce As Boolean
        Public EraseLastCountOnce As Integer

        Public StopByIdOnce As Boolean

        Public StopById As Boolean
        ''' <summary>
        ''' Read back as raw strings, or copied from dev's NAND ID fields under init for non-generic
        ''' manufacturers.
        ''' </summary>
        Public StopIdm As String
        Public StopIdv As String
        Public StopByCid As Boolean
        Public StopByGoodBlocks As Boolean
        Public StopByBadBlockCount As Boolean
        Public StopBySwapBits As Boolean

        Public AccessUserBlocks As Boolean
        Public WriteBlankBlock As Boolean
        Public WriteBlankPage As Boolean
        Public SetBadBlock As Boolean
        Public SetBadBlockValue As String
        ''' <summary>
        ''' Under init: 1 for PART devices, 2 for HARD devices, 0 otherwise. An app name containing
        ''' Partition_Ecc0bitP1 forces 1 on normal loads.
        ''' </summary>
        Public SkipBadBlockMode As Integer
        Public SpareChipEnable As Boolean
        Public SpareEnableSize As Integer
        Public SpareFileEnable As Boolean
        Public UserBlockStart As Integer
        Public UserBlockEnd As Integer
        Public GoodBlockGroups As Integer
        ''' <summary>
        ''' GoodBlockStart and GoodBlockEnd are parallel arrays: index i pairs a start with an end.
        ''' Both stay Nothing until ReadAppIni allocates 32 slots.
        ''' </summary>
        Public GoodBlockStart() As Integer
        Public GoodBlockEnd() As Integer
        Public BadBlockMarkAddr As Integer
        Public BadBlockMarkValue As Integer
        Public BadBlockMaxCound As Integer
        ''' <summary>
        ''' SwBit and SwByte must be set together. ReadAppIni recomputes both through GetInitSwbit
        ''' when either falls outside its accepted range.
        ''' </summary>
        Public SwBit As Integer
        Public SwByte As Integer
        Public IntEccEnable As Boolean
        Public IntEccMode As Integer

        Public DataFileType As Integer
        Public BadBlockMaxByPart As Boolean
        ''' <summary>
        ''' Per-part arrays of 32 values, written and read as numbered keys starting at 0.
        ''' </summary>
        Public BadBlockMaxCoundByPart() As Integer
        Public SwBitByPart As Boolean
        Public SwBitValByPart() As Integer
    End Structure

End Module
