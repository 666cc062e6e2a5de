' Shared helpers for the programmer application. They cover display names for data-file types and
' bad-block modes, header structures for binary images, and picking text by language. They also
' compute byte-sum checksums and a CRC-32, choose default spare-area settings from NAND geometry,
' and find or copy master folders. Customer identity comes from marker files in the DAT folder,
' and that identity gates which app names may run with which devices. Because of Option Compare
' Text, every `=` and `<>` between strings in this module ignores case. For example, "english",
' "scanmaster" or "x" match the literals they are compared with.
Option Compare Text
Imports Module848Pro.hardware
Imports Flash848Pro
Imports System.Math
Imports UP2013Module

Module ModuleOption


    ''' <summary>
    ''' Entries follow the order of gDataFileType, so a gDataFileType value used as an index gives
    ''' its display name; the two must be changed together.
    ''' </summary>
    Friend gDataFileTypeName As String() = {"BIN Format", "Parition", "SMT Image", "Q-COMM Image", "UP V2 Image", "Combined File", "HEX Format"}
    '------------------------------------------------------------
    ' FileStream *.bin
    '------------------------------------------------------------
    Friend hdrNandHeader_t As hdrNandHeader_s
    <Serializable()>
    Friend Structure hdrNandHeader_s '256B NAND0 信息头
        Public nand As hdrNandInfo_s
        Public productVersion As Byte()
        Public reserve As Byte()
        Public CGBP0 As Integer
        Public Bad_block0 As Byte
        Public Reserve_Area As Byte()	' 56
        Public ondie_ecc As Byte	' B10
        Public swap_flag As Byte	' B11 change hardware bus order.
        Public partQTY As Byte
    End Structure

    Friend hdrNandInfo_t As hdrNandInfo_s
    <Serializable()>
    Friend Structure hdrNandInfo_s '16B NAND信息头
        Public pageSize As Integer
        Public oobSize As Integer
        Public blockSize As Integer	'block含Page数
        Public reserved As Integer	'机台Socket数, 用于Master设置
    End Structure

    ''' <summary>
    ''' One such record per partition; addr is a byte address per its comment, while the other sizes
    ''' carry no unit in this module.
    ''' </summary>
    Friend hdrPartInfo_t As hdrPartInfo_s '32B 分区信息头
    <Serializable()>
    Friend Structure hdrPartInfo_s
        Public addr As Integer	'分区开始Byte地址
        Public partSize As Integer
        Public imgSize As Integer
        Public imgVersion As Integer
        Public imgAddr As Integer
        Public pageSize As Integer
        Public error_bit As Integer
        Public Good_blocks As Integer
    End Structure

    Friend partitionTbl_t As partitionTbl_s
    <Serializable()>
    Friend Structure partitionTbl_s
        Public startBlk As Integer
        Public endBlk As Integer
        Public processBlk As Integer
        Public reserved As Integer
    End Structure

    ''' <summary>
    ''' Display text in the same order as gBadBlockMode, so the enum value indexes its label.
    ''' </summary>
    Friend gBbmName As String() = {"Skip Bad Block (跳过坏块)", "Partition (分区内跳过坏块)", "Hard Copy (硬拷贝)", "Replace (替换)"}
    Friend Enum gBadBlockMode
        Skip
        Partition
        Hardcopy
        Replace
    End Enum

    Friend Enum gDataFileType
        BinNormal   '只截取扣除开头几个字节的多少长度的数据文件, 每个单元不超过4bytes
        Partition   '有H0\H1分区头
        SmtImage    'SMT有0端对齐
        QcomMbn     'QCOM集成文件，首行为Sector Size
        UpImage     'UP自定义，首行为分区表, 然后每个文件前加32bytes的分区头
        CombinedFile 'Combined File
        HexFormat
    End Enum

    Friend Enum gDataFormat
        Hex
        Dec
        Bin
    End Enum

    Friend gcUser As gUserName
    ''' <summary>
    ''' Members before GaldetraAoc count up from 0, so GaldetraSuz is 6. ProDravelix, ProBranetro and
    ''' ProCalteRo follow ProCaldato as 10, 11 and 12. A member inserted above GaldetraAoc would
    ''' push GaldetraSuz to 7, the value of ProTeltaFen.
    ''' </summary>
    Friend Enum gUserName
        UpUser '内置
        ProShenzhen
        ProEvdatro
        ProSuzhou
        ProRalnemex
        UpQuarara
        GaldetraSuz
        GaldetraAoc = 8
        ProTeltaFen = 7
        ProCaldato = 9
        ProDravelix
        ProBranetro
        ProCalteRo
        ElraVex
    End Enum


    '---------------------------------------------------------------------------

    '获取窗体Label标签语言文字
    Friend Function Lang(ByVal chi As String, ByVal eng As String, Optional ByVal language As String = "Chinese") As String
        ' Only "English" (any case) selects eng; "ChineseBig5", "Russian" and every other value
        ' fall back to chi.
        If language = "English" Then
            Return eng
        Else
            Return chi
        End If
    End Function

    '获取窗体Label标签语言文字
    Friend Function Lang(ByVal val As String(), Optional ByVal language As String = "Chinese") As String
        ' val must hold at least four entries when "Russian" is requested, or indexing val(3)
        ' throws; unknown languages use val(0).
        Select Case language
            Case "English"
                Return val(1)
            Case "ChineseBig5"
                Return val(2)
            Case "Russian"
                Return val(3)
            Case Else
                Return val(0)
        End Select
    End Function

    '计算二进制文件的CheckSum值(8位Hex)
    Friend Function CalcFileChecksum(ByVal fn As String, Optional ByVal addr As Integer = 0, Optional ByVal length As Integer = 0) As Long
        Dim strCheckSum As Long = 0
        Dim intNum As Integer = 0
        Dim bufData() As Byte = {0}
        Dim fs As New IO.FileStream(fn, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        ' length is an end offset, not a count: bytes from addr up to length are read, so addr=16
        ' with length=0 on a 1024-byte file reads 1008 bytes.
        If length = 0 Then length = fs.Length
        intNum = length - addr
        ReDim bufData(intNum - 1)
        fs.Seek(addr, IO.SeekOrigin.Begin)
        fs.Read(bufData, 0, intNum)
        fs.Close()
        Dim flag_00 As Boolean, flag_FF As Boolean, flagAdd As Boolean
        ' Stops at the first byte that is neither 00 nor FF, or when both 00 and FF have been
        ' seen; either way flagAdd marks the buffer as mixed.
        For ii = 0 To intNum - 1
            If bufData(ii) = 0 Then
                flag_00 = True
                If flag_FF = True Then flagAdd = True
            ElseIf bufData(ii) = 255 Then
                flag_FF = True
                If flag_00 = True Then flagAdd = True
            Else
                flagAdd = True
            End If
            If flagAdd = True Then
                flag_00 = False
                flag_FF = False
                Exit For
            End If
        Next

        ' Mixed data is summed byte by byte into a Long, so 01 02 FF gives 258 with no overflow at
        ' any realistic size.
        If flagAdd = True Then
            For ii = 0 To intNum - 1
                strCheckSum += bufData(ii)
            Next
        Else
            'Bin文件只有00或只有FF，其实在Master则只有00或FF，则查FF后02FC，查00后02FD
            If flag_00 = True Then
                ' Uniform data skips the loop: all 00 gives 0, all FF gives count*255 (four FF
                ' bytes give 1020), which equals the plain sum. An empty range leaves both flags
                ' False and also returns 0.
                strCheckSum = 0
            Else
                strCheckSum = intNum * 255
            End If
        End If
        Return strCheckSum

    End Function

    Friend Function HexCheckSum(ByVal area As Integer, ByVal sumVal As Long, Optional ByVal sum64 As Boolean = False) As String
        '计算二进制文件的CheckSum值(Hex格式)
        Dim str As String = gAreaName(area)
        ' Pads the area name with spaces to at least 8 characters so the colons line up; longer
        ' names are kept whole.
        For ii = 0 To 7 - str.Length
            str = str & " "
        Next
        Dim _Hex As String = Hex(sumVal)
        ' In 32-bit mode the hex is zero-padded and only the low 8 digits are kept, so &H123456789
        ' shows as 23456789. In 64-bit mode it is padded to 16 digits and split into two groups of
        ' 8 separated by a space.
        If sum64 = False Then
            For ii = 0 To 7 - _Hex.Length
                _Hex = "0" & _Hex
            Next
            _Hex = Right(_Hex, 8)
        Else
            For ii = 0 To 15 - _Hex.Length
                _Hex = "0" & _Hex
            Next
            _Hex = Mid(_Hex, 1, 8) & " " & Mid(_Hex, 9, 8)
        End If
        Return str & ": " & _Hex
    End Function

    '设置ComboBox的Items
    Friend Sub SetComboBoxItems(ByVal combo As ComboBox, ByVal fixItems As String(), ByVal newItems As String)
        ' The new value is appended only if it is not already one of the fixed items. Because of
        ' Option Compare Text, "abc" counts as present when "ABC" is listed.
        Dim existed As Boolean = False
        Dim arrSub As New ArrayList
        arrSub.AddRange(fixItems)
        For Each addr In fixItems
            If newItems = addr Then
                existed = True
                Exit For
            End If
        Next
        If existed = False Then arrSub.Add(newItems)
        ' A fresh ArrayList is bound on every call, replacing the previous item list.
        combo.DataSource = arrSub
    End Sub

    ''''读入主片文件夹的文件,成功则返回True
    Friend Function OpenMasterPar(ByVal bufferPath As String, ByVal masterPath As String) As Boolean
        If IO.Directory.Exists(masterPath) = False Then Return False
        ' Copies only the top-level files, overwriting same-named files in bufferPath; bufferPath
        ' is not created here, so it must already exist.
        For Each Fn_Origin In My.Computer.FileSystem.GetFiles(masterPath, FileIO.SearchOption.SearchTopLevelOnly)
            IO.File.Copy(Fn_Origin, bufferPath & "\" & IO.Path.GetFileName(Fn_Origin), True)
        Next
        Return True
    End Function

    ''''读入主片文件Buffer0.par文件夹的所有文件名,成功则返回True
    Friend Function ScanMasterPar(ByVal p As String, ByRef masterName As String(), ByVal cid As String) As Boolean
        If IO.Directory.Exists(p) = False Then Return False
        Dim en As String
        Dim ep As String()
        ReDim masterName(0)
        Dim ii As Integer = 0
        ' Searches all subfolders. The file-name test uses UCase, so any spelling of BUFFER0.PAR
        ' matches.
        For Each en In My.Computer.FileSystem.GetFiles(p, FileIO.SearchOption.SearchAllSubDirectories)
            ep = Split(en, "\")
            If UCase(IO.Path.GetFileName(en)) = "BUFFER0.PAR" Then
                Dim buf As String() = IO.File.ReadAllLines(en)
                If buf.Length = 0 Then Continue For
                ' The first line must split into exactly five comma fields with "ScanMaster"
                ' third. When cid is given, the fourth field must also equal it; otherwise the
                ' file is skipped.
                Dim bar As String() = Split(buf(0), ",")
                If bar.Length <> 5 Then Continue For
                If bar(2) <> "ScanMaster" Then Continue For
                If cid <> "" Then
                    If bar(3) <> cid Then Continue For
                End If
                ReDim Preserve masterName(ii)
                ' Records the folder that holds the file, e.g. "...\ChipA\Buffer0.par" gives
                ' "ChipA".
                masterName(ii) = ep(ep.Length - 2)
                ii += 1
            End If
        Next
        ' With no match, masterName is left as one empty slot and the result is False.
        If ii = 0 Then Return False
        Return True
    End Function

    ''''根据NAND信息,设置SW_BIT SW_BYTE, BadBlcokMax默认最大值为Block数的1/50, 成功则返回True
    Friend Function GetInitSwbit(ByVal sizeNand As Long, ByVal sizePage As Long, ByVal blockSum As Long, ByVal blockFormat As String, ByRef swBit As Integer, ByRef swByte As Integer, ByRef badBlcokMax As Integer) As Boolean
        Dim bln As Boolean = False
        ' The Double quotient is rounded on assignment, so 1024 blocks give 20 and 1000 give 20.
        badBlcokMax = blockSum / 50
        ' A format such as "2/512+40" sets swBit 2, swByte 512 and badBlcokMax 40, while "2/512"
        ' keeps the 1/50 default. Non-numeric parts throw on the implicit conversion, and "X" or a
        ' string without "/" falls through to the computed defaults.
        If blockFormat <> "X" Then
            Dim sar() As String = Split(blockFormat, "/")
            If sar.Length >= 2 Then
                swBit = sar(0)
                Dim byteSet() As String = Split(sar(1), "+")
                swByte = byteSet(0)
                If byteSet.Length >= 2 Then
                    badBlcokMax = byteSet(1)
                End If
                bln = True
            End If
        End If
        ' Defaults depend only on sizeNand for swBit (below the threshold 1, otherwise 4) and on
        ' sizePage for swByte.
        If bln = False Then
            '目前所有NAND、EMMC、NOR等都是0下标>0起始,未来可能有1标0坏标的
            If sizeNand < 276824064 Then
                swBit = 1'0:P2048; 1:P2112; 2:P4096; 3:P4320; 4:P4340;
            Else
                swBit = 4
            End If

            ' 528 is kept when it divides the page, e.g. 2112. Otherwise the largest listed
            ' fraction that divides the page is used: 4320 tries 4320/8 = 540, and 2048 gives
            ' 2048/4 = 512. A page of 0 keeps 528.
            swByte = 528
            If sizePage Mod swByte > 0 Then
                If sizePage > 8192 Then
                    swByte = sizePage / 16
                    If sizePage Mod swByte > 0 Then swByte = sizePage / 8
                    If sizePage Mod swByte > 0 Then swByte = sizePage / 4
                    If sizePage Mod swByte > 0 Then swByte = sizePage / 2
                ElseIf sizePage > 4096 Then
                    swByte = sizePage / 8
                    If sizePage Mod swByte > 0 Then swByte = sizePage / 4
                    If sizePage Mod swByte > 0 Then swByte = sizePage / 2
                ElseIf sizePage = 2160 Then
                    swByte = 540 '解决GD5F4GQ6RE/XE吧
                Else
                    swByte = sizePage / 4
                    If sizePage Mod swByte > 0 Then swByte = sizePage / 2
                End If
            End If
            ' Both the parsed path and the default path set bln, so the function returns True
            ' whenever it does not throw.
            bln = True
        End If
        Return bln
    End Function

    Friend Function CalcCrc32(ByVal buf() As Byte) As Long
        Dim ii As Integer
        ' -1 as a Long holds all ones in its low 32 bits, the usual CRC-32 starting register.
        Dim CrcValue As Long = -1
        Dim CrcTable(255) As Long
        ' The 256-entry table is rebuilt on every call and the value InitCrc32 returns is ignored
        ' here.
        InitCrc32(CrcTable, &HEDB88320, &HFFFFFFFF)
        Dim bufData As Byte
        ' Per byte, the register is shifted right by 8: masking with &HFFFFFF00 clears the low
        ' byte so the division by 256 is exact, and masking with &HFFFFFF drops any sign-extended
        ' high bits. The result is then XORed with the table entry chosen by the low byte of the
        ' register XOR the data byte.
        For ii = 0 To UBound(buf)
            bufData = buf(ii)  '获取当前字节内容
            ' The low register byte XOR the data byte is always 0 to 255, so CByte cannot overflow
            ' and the value is a valid table index.
            Dim vtmp As Byte = CByte((CrcValue And &HFF) Xor bufData) '将当前字节内容与上次校验值的第一个字节异或
            '如何将当前值右移一个字节？在VisualBasic中，int32不再有限定在目前的bit范围内，因此需要用如下方法处理 
            Dim idxTemp As Long = ((CrcValue And &HFFFFFF00) / 256) And &HFFFFFF
            '取表中的对应值，并与上面得出的中间值CrcValue进行异或
            CrcValue = idxTemp Xor CrcTable(vtmp)
        Next
        '最后，将计算结果同CrcValue异或
        Dim CrcFinal As Long = (CrcValue Xor -1) And &HFFFFFFFFL
        ' The result is the standard reflected CRC-32 as an unsigned value: "123456789" gives
        ' &HCBF43926. An empty array gives 0.
        CalcCrc32 = CrcFinal

    End Function

    Friend Function InitCrc32(ByRef crc32Table() As Long, Optional ByVal Seed As Long = &HEDB88320, Optional ByVal Precondition As Long = -1) As Long
        ' Initialize a 32-bit CRC table - Seed is usually the hex value &HEDB88320;
        ' Precondition - is usually the hex value &HFFFFFFFF.
        '
        ' The function returns the Precondition value, which can be input to further CRC calculations.
        Dim uiCounter As Integer
        Dim nDx As Integer
        Dim ntcp As Long
        Dim ptc As Long

        ' crc32Table must have indices 0 to 255; each entry is its index run through eight
        ' reflected shift-and-XOR steps.
        For uiCounter = 0 To 255 'Initialize CrcTable
            ntcp = uiCounter
            For nDx = 0 To 7
                ' Clearing bit 0 makes the division by 2 exact, and masking to 31 bits gives a
                ' logical right shift even when ntcp is negative. The Integer literal seed widens
                ' to a negative Long, so entries are correct only in their low 32 bits, and
                ' CalcCrc32 masks for that.
                ptc = (ntcp And &HFFFFFFFE) / 2 And &H7FFFFFFF
                If (ntcp And &H1) > 0 Then 'NTCP = (NTCP >> 1*) XOR (SEED)
                    ntcp = ptc Xor Seed
                Else
                    ntcp = ptc
                End If
            Next
            crc32Table(uiCounter) = ntcp
        Next
        ' Returns Precondition unchanged; no register value is computed here.
        Return Precondition
    End Function

    ''''得到app的流程序列
    Friend Function GetAppFlow(ByVal a As ModuleApp.AppIniStructure) As String
        ' 64 slots are far more than the seven possible steps; the array is trimmed to the used
        ' count before joining.
        Dim AppFlow As String() = New String(63) {}
        Dim fn As Integer = 0

        ' Steps are added in a fixed order whatever order the flags were set in. CheckId, Program
        ' and Verify give the Chinese names of those three joined by "+", since every call passes
        ' "Chinese".
        If a.CheckId = True Then
            AppFlow(fn) = Lang("检查器件", "Check Device", "Chinese")
            fn += 1
        End If
        If a.CheckBadBlock = True Then
            AppFlow(fn) = Lang("检测坏块", "Check Bad Block", "Chinese")
            fn += 1
        End If
        If a.Blank = True Then
            AppFlow(fn) = Lang("查空", "Blank Check", "Chinese")
            fn += 1
        End If
        If a.EraseAll = True Then
            AppFlow(fn) = Lang("擦除", "Erase", "Chinese")
            fn += 1
        End If
        If a.Program = True Then
            AppFlow(fn) = Lang("编程", "Program", "Chinese")
            fn += 1
        End If
        If a.Verify = True Then
            AppFlow(fn) = Lang("校验", "Verify", "Chinese")
            fn += 1
        End If
        ' Erase Last is listed only when the current app name contains "_EraseLast" (any case) and
        ' the flag is set.
        If (InStr(gcAppName, "_EraseLast", CompareMethod.Text) > 0) Then
            If a.EraseLast = True Then
                AppFlow(fn) = Lang("最后擦除", "Erase Last", "Chinese")
                fn += 1
            End If
        End If
        ' No enabled step gives an empty string instead of a joined empty array.
        If fn = 0 Then
            Return ""
        Else
            ReDim Preserve AppFlow(fn - 1)
            Return Join(AppFlow, "+")
        End If
    End Function

    Friend Function GetOemUserName() As gUserName
        '返回最终Option指定的定制用户名
        Dim userName As gUserName = gUserName.UpUser
        ' Marker files are tested in this order and the first one present wins. With several
        ' markers installed, later ones are ignored, and with none the result is UpUser.
        If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_TWSZ.DAT") = True Then
            userName = gUserName.ProBranetro
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_PL.DAT") = True Then
            userName = gUserName.ProCaldato
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_HM0.DAT") = True Then
            userName = gUserName.ProDravelix
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_HB.DAT") = True Then
            userName = gUserName.ProRalnemex
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_HX.DAT") = True Then
            userName = gUserName.ProEvdatro
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_CW.DAT") = True Then
            userName = gUserName.ProTeltaFen
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_MGA.DAT") = True Then
            userName = gUserName.ProCalteRo
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO.DAT") = True Then
            userName = gUserName.ProShenzhen
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\Y848PRO_AOC.DAT") = True Then
            userName = gUserName.GaldetraAoc
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\Y848PRO.DAT") = True Then
            userName = gUserName.GaldetraSuz
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\U848PRO_UZ.DAT") = True Then
            userName = gUserName.UpQuarara
        End If
        Return userName
    End Function

    Friend Function IsOemUserName(ByVal userName As gUserName) As Boolean
        '指定用户名是否在Option文件中指定
        Dim bln As Boolean = False
        ' Each case checks only its own marker, so this can be True for a user GetOemUserName
        ' would not return when several files exist. UpUser, ProSuzhou and UpQuarara always give
        ' False.
        Select Case userName
            Case gUserName.ProBranetro
                If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_TWSZ.DAT") = True Then
                    bln = True
                End If
            Case gUserName.ProCaldato
                If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_PL.DAT") = True Then
                    bln = True
                End If
            Case gUserName.ProDravelix
                If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_HM0.DAT") = True Then
                    bln = True
                End If
            Case gUserName.ProRalnemex
                If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_HB.DAT") = True Then
                    bln = True
                End If
            Case gUserName.ProEvdatro
                If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_HX.DAT") = True Then
                    bln = True
                End If
            Case gUserName.ProTeltaFen
                If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_CW.DAT") = True Then
                    bln = True
                End If
            Case gUserName.ProCalteRo
                If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_MGA.DAT") = True Then
                    bln = True
                End If
            Case gUserName.ProShenzhen
                If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO.DAT") = True Then
                    bln = True
                End If
            Case gUserName.GaldetraAoc
                If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\Y848PRO_AOC.DAT") = True Then
                    bln = True
                End If
            Case gUserName.GaldetraSuz
                If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\Y848PRO.DAT") = True Then
                    bln = True
                End If
        End Select
        Return bln
    End Function

    Friend Function CheckAppRmi(ByVal dev As gDeviceStructure, ByVal opt As gOptionStructure, Optional ByRef note As String = "") As Integer
        '检查定制程序是否重名
        Dim step1 As Integer = 0
        ' The result is 0 when all checks pass, otherwise the step count reached. A name mismatch
        ' gives 1. In the BBT0_HM branch a missing marker gives 2 and a wrong device gives 3. In
        ' the RTL8735B_AP2 branch a missing marker gives 1 and a wrong device gives 2. In the
        ' NAND_Skip_MstMx30 branch a wrong device gives 2 and sets note. Any other app name passes
        ' once the names match.
        Dim bln As Boolean = True
        '检查定制名称与器件名称是否相符
        bln = (UCase(opt.AppName) = UCase(gcAppName)) : step1 += 1
        If bln = True Then
            ' Only the first of these app-name substrings found selects a branch, tested in this
            ' order.
            If InStr(gcAppName, "BBT0_HM", CompareMethod.Text) > 0 Then
                '1-49.板型1_定制_华邦_W25N01GV_ReCode算法_Master模式_Co
                bln = IsOemUserName(gUserName.ProDravelix) : step1 += 1
                If bln = True Then

                    ' The page size must be exactly 2048 and the device name must contain one of
                    ' the listed substrings (any case). When the hard-coded file on drive E:
                    ' exists, one more device family is also accepted.
                    bln = (dev.SizeNandPage(0) = 2048) And (InStr(dev.Device, "F50D1G41LB", CompareMethod.Text) > 0 Or
                                                            InStr(dev.Device, "W25N01GW", CompareMethod.Text) > 0 Or InStr(dev.Device, "W25N01GV", CompareMethod.Text) > 0 Or
                                                            InStr(dev.Device, "DS35M1GA", CompareMethod.Text) > 0 Or InStr(dev.Device, "FM25LS01", CompareMethod.Text) > 0 Or InStr(dev.Device, "TC58CYG1S3HRAIJ", CompareMethod.Text) > 0 Or
                                                            InStr(dev.Device, "F50D2G41XA", CompareMethod.Text) > 0 Or
                                                            InStr(dev.Device, "DS35M2GA", CompareMethod.Text) > 0 Or InStr(dev.Device, "DS35Q2GA", CompareMethod.Text) > 0)
                    '测试GD5F1GQ4XB
                    If IO.File.Exists("E:\随机数据.BIN") = True Then bln = bln Or (InStr(dev.Device, "GD5F1GQ", CompareMethod.Text) > 0)
                    step1 += 1
                End If
            ElseIf InStr(gcAppName, "RTL8735B_AP2", CompareMethod.Text) > 0 Then
                ' step1 is not incremented before this marker test, so a missing marker returns 1,
                ' the same code as a name mismatch.
                bln = IsOemUserName(gUserName.ProCalteRo)
                If bln = True Then
                    'GD5F1GQ5UB GD5F2GQ5UC
                    bln = (dev.SizeNandPage(0) = 2112) And (InStr(dev.Device, "GD5F1GQ5", CompareMethod.Text) > 0 Or InStr(dev.Device, "GD5F2GQ5", CompareMethod.Text) > 0)
                    step1 += 1
                End If
            ElseIf InStr(gcAppName, "NAND_Skip_MstMx30", CompareMethod.Text) > 0 Then
                ' No page-size test here; only the device-name substrings decide, and a failure
                ' also fills note with a message for the user.
                bln = (InStr(dev.Device, "MX30LF4G", CompareMethod.Text) > 0) Or (InStr(dev.Device, "TC58NVG2S0H", CompareMethod.Text) > 0) Or (InStr(dev.Device, "MT29F4G08", CompareMethod.Text) > 0) Or
                InStr(dev.Device, "TH58NVG3S", CompareMethod.Text) > 0 Or (InStr(dev.Device, "MT29F4G08", CompareMethod.Text) > 0) Or (InStr(dev.Device, "TH58NVG3S", CompareMethod.Text) > 0)
                step1 += 1
                If bln = False Then note = "该定制算法指定器件选型，请先选择有效的器件型号。"
            End If
            If bln = False Then Return step1
        End If
        Return 0
    End Function

    Friend Function IsUidSupport(ByVal device As String, Optional manu As String = "", Optional ByRef mode As Integer = 0) As Boolean
        '是否支持UID码
        '0:Hynix; 1:Winbond; 2:不支持的其他
        If manu <> "" Then
            ' mode is written only when manu is given: the literal checked here gives 1 and any
            ' other name gives 0. With manu empty, the caller's value is left as is, and 2 is
            ' never assigned here.
            If manu = "WINBOND" Then mode = 1 Else mode = 0
        End If
        ' Entries are matched as substrings anywhere in the device name, ignoring case, so longer
        ' part numbers that contain a listed prefix also qualify.
        Dim p() As String = {"PS25D1GA", "PS25D2GA", "F50D1G", "F50L2G", "W25N512", "W25N01G", "W25N02K",
                             "W25N04K", "GD5F1GQ5", "GD5F2GQ5", "GD5F4GM5", "GD5F4GQ6",
                             "DS35M12", "DS35M1G", "DS35M2G", "DS35M4G",
                             "DS35Q12", "DS35Q1G", "DS35Q2G", "DS35Q4G", "S35ML01G3",
                             "S35ML02G3", "S35ML02G3"}
        Dim ii As Integer
        ' Exit For leaves ii at the matching index; without a match the loop ends with ii =
        ' p.Length, which is how the test after it tells the two apart.
        For ii = 0 To UBound(p)
            If InStr(device, p(ii), CompareMethod.Text) > 0 Then Exit For
        Next
        If ii < p.Length Then Return True
        Return False
    End Function

    '返回程序信息,0:AppRelease;1:读取.rev文件;2:生产厂商及其经销商不承担任何瑕疵担保责任声明
    Friend Function GetAppAboutSub(Optional ByVal language As String = "Chinese") As String()
        Dim str As String() = New String(2) {}
        ' Element 0 is the app name with a fixed version label and a localized history heading.
        Dim s As String = ModuleApp.gcAppName & " " & "(V3.2.11.10)" + vbCrLf
        s &= Lang("算法版本更新信息: ", "Revision History: ", language) & vbCrLf
        str(0) = s
        '
        s = ""
        Dim appInfo As String() = New String(0) {""}
        Dim ReleaseInfo As String = ""
        Dim ReleaseCode As String = ""
        ' Only "English" picks the .rev.eng file; every other language reads the .rev file.
        Dim appRevFile As String = gcBasePath & "\App\" & gcAppName & Lang(".rev", ".rev.eng", language)
        Dim n As Integer = 0
        If GetAppInfoByRevFile(appRevFile, appInfo, ReleaseInfo, ReleaseCode, n) = True Then
            Dim ii As Integer
            ' When the file starts with "[AppInfo]" and has more than five lines, the first five
            ' lines are skipped and the rest is shown as history. Otherwise every line is shown,
            ' and a missing file leaves element 1 empty.
            If appInfo.Length > 5 AndAlso appInfo(0) = "[AppInfo]" Then
                ii = 5
            End If
            For ii = ii To appInfo.Length - 1
                s &= appInfo(ii) & vbCrLf
            Next
        End If
        str(1) = s
        '
        s = ""
        ' Element 2 is fixed Chinese text and does not change with the language argument.
        s &= "  " & vbCrLf
        s &= "软件版权和责任声明(重要须知): " & vbCrLf
        s &= "  1）本算法为免费算法, 用户须在使用合法资料前提下烧录器件。" & vbCrLf
        s &= "  2）本算法为定制算法, 根据硬件状态与软件设置支持同步烧录最多8颗器件。" & vbCrLf
        s &= "  3）本算法支持打开二进制格式文件与本软件保存的镜像文件，烧录前须导入有效数据到缓冲区。" & vbCrLf
        s &= "  4）无论什么方式打开待烧录文件, 用户务必检查文件名、核对校验码等方式确认导入数据是有效正确的, 用户务必核对算法设置项值正确无误后再烧录操作。" & vbCrLf
        s &= "  5）本算法首次发布或版本更新, 用户务必进行算法测试与样片烧录, 如有问题请即反馈, 根据反馈与需求再行优化与升级算法。" & vbCrLf
        s &= "  6）每次批量生产烧录, 用户务必先行试产与上板验证(最少验证料件数目100PCS), 制定完善的编程器、自动化与生产环节的安全标准生产流程, 确保烧录成功。" & vbCrLf
        s &= "  7）软件厂商对没有经过试产就进行批量生产烧录所产生的损失与风险不承担任何责任。" & vbCrLf
        s &= "  8）本算法及其拷贝均为本公司的产品, 其知识产权归本公司所有。" & vbCrLf
        s &= "  9）您明确了解并且同意：您因为使用本算法所造成之任何损失和风险将由您独自承担, 在相关法律所允许最大范围内, 生产厂商及其经销商不承担任何瑕疵担保责任, 不论其为明示或默示者, 其中包括但不限于适合某特定用途以及不侵害他人权益之默示担保责任。" & vbCrLf
        s &= "  10）生产厂商不能保证本算法的功能完全符合您的需要, 亦不能保证其没有错误或缺陷, 或者这种错误和缺陷能被及时纠正；生产厂商不保证本算法在任何情况下在任何计算机上均有效。" & vbCrLf
        s &= "  11）本算法的软件升级是义务而非责任, 因软件升级或者延迟升级所造成的直接或间接损失, 生产厂商不承担任何责任。" & vbCrLf
        s &= "  12）在相关法律所允许之最大范围内, 生产厂商或其经销商对于您因使用或不能使用本算法而遭受之特别、衍生性、直接或间接损害（包括但不限于营业利益之损失、营业中断、业务信息、文档、数据丢失或其他有限或无形损失）不负责任何损害赔偿责任。此项规定不因您事先告知生产厂商或其经销商该损害发生之可能性而有所不同。" & vbCrLf
        s &= "  13）更多信息请参看《THE END USER'S PERMISSION AGREEMENT》。"
        str(2) = s
        Return str
    End Function

    Friend Function GetAppInfoByRevFile(ByVal fn As String, ByRef appInfo As String(), Optional ByRef Revision As String = "", Optional ByRef Remark As String = "", Optional ByRef HistoryCount As Integer = 0) As Boolean
        ' appInfo is reset first, so a missing or unreadable file always leaves one empty line.
        ' Revision, Remark and HistoryCount are never assigned.
        ReDim appInfo(0)
        appInfo(0) = ""
        '保存APP信息到Ram
        If IO.File.Exists(fn) = False Then
            Return False
        End If
        ' Read errors are caught and reported as False instead of propagating.
        Try
            appInfo = IO.File.ReadAllLines(fn)
        Catch ex As Exception
            ReDim appInfo(0)
            appInfo(0) = ""
            Return False
        End Try
        Return True
    End Function


    '用户目录log
    Friend Sub SaveLogSite(ByVal no As Integer, ByVal logText As String, ByVal logPath As String)
        ' Year, month and day are not zero-padded, so month 3 appears as "-3-". One file is kept
        ' per day.
        Dim Datenow As String = Now.Year.ToString & "-" & Now.Month.ToString & "-" & Now.Day.ToString
        Dim s As String = logPath
        If Microsoft.VisualBasic.Right(s, 1) <> "\" Then s = s & "\"
        If IO.Directory.Exists(s) = False Then IO.Directory.CreateDirectory(s)
        ' The site number is shown 1-based, so site 0 writes to "...Site1 <date>.log".
        Dim fn As String = s & "Up848ProLog Site" & (no + 1).ToString & " " & Datenow & ".log"
        ' Appends one line prefixed with the current time in the current culture's format,
        ' creating the file if needed.
        My.Computer.FileSystem.WriteAllText(fn, Now.ToString & ", " & logText & vbCrLf, True)
    End Sub

    Friend Sub SaveLogNormal(ByVal logText As String, ByVal logPath As String)
        Dim Datenow As String = Now.Year.ToString & "-" & Now.Month.ToString & "-" & Now.Day.ToString
        Dim s As String = logPath
        If Microsoft.VisualBasic.Right(s, 1) <> "\" Then s = s & "\"
        If IO.Directory.Exists(s) = False Then IO.Directory.CreateDirectory(s)
        ' Same daily file scheme as SaveLogSite but with a single shared "Normal" file per day.
        Dim fn As String = s & "Up848ProLog Normal " & Datenow & ".log"
        My.Computer.FileSystem.WriteAllText(fn, Now.ToString & ", " & logText & vbCrLf, True)
    End Sub

End Module
