' Gathers shared helpers for a device-programming tool. It holds enums with display-name arrays
' kept in the same order, header structures, text picked by language, several checksums (plain
' byte sum, CRC-32, SHA-256), AES-ECB encryption, master buffer copying and scanning, bad-block
' defaults, checks for the owner's marker files, and daily log writing. Most helpers stand alone.
' GetAppFlow and GetAppAboutSub get their labels from Lang. CalcCrc32 fills its table through
' InitCrc32 before looping. CheckAppRmi relies on IsOemUserName, and GetAppAboutSub reads its file
' through GetAppInfoByRevFile. Shared state is limited to the module-level structure instances and
' gcUser, plus the global application name and base path that several helpers read.
Option Explicit On
Option Strict On

Imports UP2013Module.ModuleDLL
Imports System.Security.Cryptography
Imports System.IO
#If Not WINCE Then

''' <summary>
''' This module is compiled only when the WINCE symbol is not defined, so none of these helpers
''' exist in that build.
''' </summary>
Module ModuleOption
    ''' <summary>
    ''' 导入批量数据缓冲区坏块处理方式
    ''' </summary>
    Friend Enum gBadBlockMode
        Skip                'skip bad block, next sync to good block
        Partition           'in partition, ignore bad block, file saved continuous
        Hardcopy            'whole bin image, ignore bad block, just move append
        Replace             'Replace bad block, difference between buffer data and product data
    End Enum
    ''' <summary>
    ''' 导入文件格式类型
    ''' </summary>
    Friend Enum gDataFileType
        BinNormal           '普通二进制文件
        Partition           '分区数据二进制文件
        SmtImage            'SMT生产格式二进制文件
        QcomMbn             '高通mbn文件
        UpImage             '保存为UP格式的文件
        CombinedFile        '数据整合文件
        HexFormat           '十六进制文本文件
    End Enum
    ''' <summary>
    ''' Indexed by gDataFileType value, so its order must follow the enum's member order. A new
    ''' format needs its name inserted at the same position.
    ''' </summary>
    Friend gDataFileTypeName As String() = {"BIN Format", "Parition", "SMT Image", "Q-COMM Image", "UP V2 Image", "Combined File", "HEX Format"}
    ''' <summary>
    ''' Parallel to gBadBlockMode in the same way: entry 0 belongs to Skip and entry 3 to Replace.
    ''' </summary>
    Friend gBbmName As String() = {"Skip Bad Block (跳过坏块)", "Partition (分区内跳过坏块)", "Hard Copy (硬拷贝)", "Replace (替换)"}

    ''' <summary>
    ''' NAND Information Structure, Used in Header / UBI
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()>
    Friend Structure hdrNandInfo_s
        Dim pageSize As Integer
        Dim oobSize As Integer
        Dim blockSize As Integer '64 page by block
        Dim reserved As Integer
    End Structure
    ''' <summary>
    ''' This and the other module-level structure instances below are shared by every caller of the
    ''' module rather than passed around.
    ''' </summary>
    Friend hdrNandInfo_t As hdrNandInfo_s

    ''' <summary>
    '''  Partition Information Structure, Used in Header
    ''' </summary>
    <Serializable()>
    Friend Structure hdrPartInfo_s
        Dim addr As Integer
        Dim partSize As Integer
        Dim imgSize As Integer
        Dim imgVersion As Integer
        Dim imgAddr As Integer
        Dim pageSize As Integer
        Dim error_bit As Integer
        Dim Good_blocks As Integer
    End Structure
    Friend hdrPartInfo_t As hdrPartInfo_s

    ''' <summary>
    ''' 定义 Header 文件, 位于第一个块开头
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()>
    Friend Structure hdrNandHeader_s
        Dim nand As hdrNandInfo_s
        ''' <summary>
        ''' Array fields of a structure start as Nothing because their size cannot be given in the
        ''' declaration, so callers must allocate them before writing.
        ''' </summary>
        Dim productVersion() As Byte
        Dim reserve() As Byte
        Dim CGBP0 As Integer
        Dim Bad_block0 As Byte
        Dim Reserve_Area() As Byte
        Dim ondie_ecc As Byte
        Dim swap_flag As Byte
        Dim partQTY As Byte
    End Structure
    Friend hdrNandHeader_t As hdrNandHeader_s

    ''' <summary>
    ''' 数据分区表
    ''' </summary>
    <Serializable()>
    Friend Structure partitionTbl_s
        Dim startBlk As Integer
        Dim endBlk As Integer
        Dim processBlk As Integer
        Dim reserved As Integer
    End Structure
    Friend partitionTbl_t As partitionTbl_s

    ''' <summary>
    ''' The explicit start at 0 gives Dec the value 1 and Bin the value 2.
    ''' </summary>
    Friend Enum gDataFormat
        Hex = 0
        Dec
        Bin
    End Enum

    ''' <summary>
    ''' Starts as UpUser, the same fallback that GetOemUserName returns when no marker file is
    ''' found.
    ''' </summary>
    Friend gcUser As gUserName = gUserName.UpUser
    ''' <summary>
    ''' Values are fixed as shown, not consecutive: ProTeltaFen is 7, GaldetraLanralin 8 and
    ''' ProCaldato 9, and the members after ProCaldato continue from 10.
    ''' </summary>
    Friend Enum gUserName
        ''' <summary>
        ''' The implicit members before the first explicit one take 1 to 6 in order, and the four
        ''' after ProCaldato take 10 to 13, so every value from 0 to 13 is used exactly once.
        ''' </summary>
        UpUser = 0
        ProShenzhen
        ProEvdatro
        ProSuzhou
        ProHuabei
        UpQuarara
        GaldetraSuz
        GaldetraLanralin = 8
        ProTeltaFen = 7
        ProCaldato = 9
        ProDravelix
        ProBranetro
        ProCalteRo
        ElraVex
    End Enum

    ''' <summary>
    ''' 语言 = {EN, CN, TC, Ru, selfDefine...} 
    ''' </summary>
    ''' <param name="chi">low efficiency</param>
    ''' <param name="eng">high efficiency</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Lang(chi As String, eng As String, Optional language As String = "Chinese") As String
        ' Any value other than exactly "English", including an empty string, returns the Chinese
        ' text.
        If language = "English" Then Return eng Else Return chi
    End Function
    ''' <summary>
    ''' Index 0 is the fallback for every unrecognised language. The array must reach the chosen
    ''' index: "Russian" reads val(3) and so needs four entries.
    ''' </summary>
    Friend Function Lang(val As String(), Optional language As String = "Chinese") As String
        Select Case language
            Case "English" : Return val(1)
            Case "ChineseBig5" : Return val(2)
            Case "Russian" : Return val(3)
            Case Else : Return val(0)
        End Select
    End Function

    ''' <summary>
    ''' Calc file check sum, from addr to length
    ''' </summary>
    ''' <param name="fn"></param>
    ''' <param name="addr"></param>
    ''' <param name="length">0 = whole file</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function CalcFileChecksum(fn As String, Optional addr As Integer = 0, Optional length As Integer = 0) As Long
        Dim sum As Long = 0
        Dim count As Integer = 0
        Dim buf As Byte() = New Byte(0) {}
        Dim fs As New FileStream(fn, FileMode.Open, FileAccess.Read, FileShare.Read)
        ' Zero means read to the end of the file. Either way the byte count is length minus addr,
        ' so length acts as an end offset: addr 16 with length 0 on a 100-byte file reads 84
        ' bytes.
        If length = 0 Then length = CInt(fs.Length)
        count = length - addr
        buf = New Byte(count - 1) {}
        fs.Seek(addr, SeekOrigin.Begin)
        fs.Read(buf, 0, count)
        fs.Close()
        ' The pre-scan stops at the first byte that breaks uniformity, which is any byte other
        ' than 00 or FF, or FF after 00 (or the reverse).
        Dim hasZero, hasFF, isMixed As Boolean
        For i As Integer = 0 To count - 1
            If buf(i) = 0 Then
                hasZero = True
                If hasFF Then isMixed = True
            ElseIf buf(i) = 255 Then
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
        ' Every branch equals the plain byte sum. All-00 data sums to 0 and all-FF data to
        ' count×255 (4 bytes of FF give 1020), so only mixed data is actually added up: 00 FF 12
        ' gives 273. An empty range reaches the last branch and gives 0.
        If isMixed Then
            For i As Integer = 0 To count - 1
                sum = sum + buf(i)
            Next
        ElseIf hasZero Then
            sum = 0
        Else
            sum = CLng(count) * 255
        End If
        Return sum
    End Function

    ''' <summary>
    ''' Area name and check sum as hex string
    ''' </summary>
    ''' <param name="area"></param>
    ''' <param name="sumVal"></param>
    ''' <param name="sum64"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function HexCheckSum(area As Integer, sumVal As Long, Optional sum64 As Boolean = False) As String
        ' gAreaName is indexed directly by area. Names shorter than eight characters are
        ' right-padded with spaces, and longer names are kept whole.
        Dim name As String = gAreaName(area)
        Dim hexText As String
        For i As Integer = 0 To 7 - name.Length
            name = name & " "
        Next
        ' Example: an area named "ABCD" with sumVal &H1A2B returns "ABCD    : 00001A2B". With
        ' sum64 it returns "ABCD    : 00000000 00001A2B".
        hexText = Hex(sumVal)
        If Not sum64 Then
            For i As Integer = 0 To 7 - hexText.Length
                hexText = "0" & hexText
            Next
            ' Right keeps only the low eight hex digits. A value wider than 32 bits, or a negative
            ' Long that Hex renders with 16 digits, is cut to its low 32 bits.
            hexText = Right(hexText, 8)
        Else
            For i As Integer = 0 To 15 - hexText.Length
                hexText = "0" & hexText
            Next
            hexText = Mid(hexText, 1, 8) & " " & Mid(hexText, 9, 8)
        End If
        Return name & ": " & hexText
    End Function

    ''' <summary>
    ''' Init combobox items, avoid repeat
    ''' </summary>
    ''' <param name="combo"></param>
    ''' <param name="fixItems">original items, fix</param>
    ''' <param name="newItems">add more items</param>
    ''' <remarks></remarks>
    Friend Sub SetComboBoxItems(combo As ComboBox, fixItems As String(), newItems As String)
        Dim isAvailable As Boolean = False
        Dim itemList As New ArrayList
        ' The fixed items come first, in their given order. newItems is appended once, and only
        ' when no fixed item equals it exactly.
        itemList.AddRange(fixItems)
        For Each item As String In fixItems
            If newItems = item Then
                isAvailable = True
                Exit For
            End If
        Next
        If Not isAvailable Then itemList.Add(newItems)
        ' Setting DataSource replaces the whole item list with this new list on every call.
        combo.DataSource = itemList
    End Sub

    ''' <summary>
    ''' OpenMaster to Buffer
    ''' </summary>
    ''' <param name="bufferPath"></param>
    ''' <param name="masterPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function OpenMasterPar(bufferPath As String, masterPath As String) As Boolean
        ' Returns False only when the master folder is missing. A copy failure raises an exception
        ' rather than returning False.
        If Directory.Exists(masterPath) = False Then Return False
        For Each foundFile As String In My.Computer.FileSystem.GetFiles(masterPath, FileIO.SearchOption.SearchTopLevelOnly)
            ' Copies only top-level files, overwriting files of the same name, so the buffer
            ' folder must already exist.
            File.Copy(foundFile, bufferPath & "\" & Path.GetFileName(foundFile), True)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Seek cid buffer in master path /master name
    ''' </summary>
    ''' <param name="p">master path</param>
    ''' <param name="masterName">after sub /master path directory, last path</param>
    ''' <param name="cid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ScanMasterPar(p As String, ByRef masterName As String(), cid As String) As Boolean
        If Directory.Exists(p) = False Then Return False
        Dim [structure] As String()
        Dim buffer_cid As String()
        ' masterName is reset to a one-slot array holding Nothing, and it keeps that shape when
        ' nothing matches.
        masterName = New String(0) {}
        Dim i As Integer = 0
        ' Searches every subfolder. A match needs a file named BUFFER0.PAR in any letter case
        ' whose first line splits on commas into exactly five fields, the third being ScanMaster
        ' and the fourth equal to cid; an empty cid accepts any value.
        For Each foundFile As String In My.Computer.FileSystem.GetFiles(p, FileIO.SearchOption.SearchAllSubDirectories)
            [structure] = Split(foundFile, "\")
            If UCase(IO.Path.GetFileName(foundFile)) = "BUFFER0.PAR" Then
                Dim tmp As String() = IO.File.ReadAllLines(foundFile)
                If tmp.Length = 0 Then Continue For
                buffer_cid = Split(tmp(0), ",")
                If buffer_cid.Length = 5 Then
                    If buffer_cid(2) = "ScanMaster" Then
                        If cid = "" OrElse buffer_cid(3) = cid Then
                            ReDim Preserve masterName(i)
                            ' Stores the name of the folder that holds the file, so
                            ' ...\M\A1\BUFFER0.PAR yields A1. Matches in two folders with the same
                            ' name give duplicate entries.
                            masterName(i) = [structure]([structure].Length - 2)
                            i = i + 1
                        End If
                    End If
                End If
            End If
        Next
        If i = 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' return basic bad block format, or general standard
    ''' </summary>
    ''' <param name="sizeNand"></param>
    ''' <param name="sizePage"></param>
    ''' <param name="blockSum"></param>
    ''' <returns> ... </returns>
    ''' <remarks></remarks>
    Friend Function GetInitSwbit(sizeNand As Long, sizePage As Long, blockSum As Long, blockFormat As String,
                                 ByRef swBit As Integer, ByRef swByte As Integer, ByRef badBlcokMax As Integer) As Boolean
        Dim f As Boolean = False
        ' The default limit is 2% of the block count, using CInt's banker's rounding: 1024 blocks
        ' give 20.48, so 20, and 4096 blocks give 81.92, so 82.
        badBlcokMax = CInt(blockSum / 50)
        ' Any format other than X is read as "bit/byte" or "bit/byte+max". For example "4/512+40"
        ' gives swBit 4, swByte 512 and badBlcokMax 40. Text without a slash falls back to the
        ' defaults below, and non-numeric parts make CInt throw.
        If blockFormat <> "X" Then
            Dim block_format As String() = Split(blockFormat, "/")
            Dim bad_max As String()
            If block_format.Length >= 2 Then
                swBit = CInt(block_format(0))
                bad_max = Split(block_format(1), "+")
                swByte = CInt(bad_max(0))
                If bad_max.Length >= 2 Then badBlcokMax = CInt(bad_max(1))
                f = True
            End If
        End If
        If Not f Then
            '坏块示 goto generality format
            If sizeNand < 276824064 Then swBit = 1 Else swBit = 4 '1 bit / Block
            ' swByte stays 528 when it divides the page size, as with 2112 or 4224. Otherwise the
            ' page is split into the most pieces that divide it evenly, trying 16, 8, 4 or 2
            ' depending on the page size.
            swByte = 528 : If sizePage Mod swByte > 0 Then
                If sizePage > 8192 Then
                    swByte = CInt(sizePage / 16) : If sizePage Mod swByte > 0 Then swByte = CInt(sizePage / 8)
                    If sizePage Mod swByte > 0 Then swByte = CInt(sizePage / 4) : If sizePage Mod swByte > 0 Then swByte = CInt(sizePage / 2)
                ElseIf sizePage > 4096 Then
                    swByte = CInt(sizePage / 8) : If sizePage Mod swByte > 0 Then swByte = CInt(sizePage / 4)
                    If sizePage Mod swByte > 0 Then swByte = CInt(sizePage / 2)
                Else
                    ' Example: 2048 is not a multiple of 528, so 2048/4 = 512 is used. A 2160-byte
                    ' page is special-cased to 540.
                    If sizePage = 2160 Then swByte = 540 Else swByte = CInt(sizePage / 4) : If sizePage Mod swByte > 0 Then swByte = CInt(sizePage / 2)
                End If
            End If
            ' Both paths set f, so the function returns True whenever it returns normally.
            f = True
        End If
        Return f
    End Function

    ''' <summary>
    ''' It is ECB mode encryption algorithm, input 10 bytes, output 16 bytes
    ''' </summary>
    ''' <param name="InData"></param>
    ''' <param name="Key16B"></param>
    ''' <param name="OutData"></param>
    ''' <remarks></remarks>
    Public Sub EncryptAes(ByVal InData() As Byte, ByVal Key16B() As Byte, ByRef OutData() As Byte)
        ' ECB with a 128-bit block and key uses no IV, and equal 16-byte input blocks encrypt to
        ' equal output. Key16B must be exactly 16 bytes.
        Dim MSCry As RijndaelManaged = New RijndaelManaged
        MSCry.Mode = CipherMode.ECB
        MSCry.BlockSize = 128
        MSCry.KeySize = 128
        MSCry.Key = Key16B '也可以让用户自己输入。 

        Dim decptr As ICryptoTransform = MSCry.CreateEncryptor()
        Dim MemoryStream1 As MemoryStream = New MemoryStream
        Dim CryptoStream1 As CryptoStream = New CryptoStream(MemoryStream1, decptr, CryptoStreamMode.Write)
        ' The default PKCS7 padding extends the input to the next 16-byte multiple and adds a full
        ' block when it is already aligned: 10 bytes give 16, and 16 bytes give 32.
        CryptoStream1.Write(InData, 0, InData.Length)
        CryptoStream1.FlushFinalBlock()

        ' ToArray is taken after FlushFinalBlock so that the padded final block is included in
        ' OutData.
        OutData = MemoryStream1.ToArray()
        CryptoStream1.Close()
        MemoryStream1.Close()
    End Sub

    ''' <summary>
    ''' if fail return hexString = "", otherwise success sum value is hex string
    ''' </summary>
    ''' <param name="buf">data original</param>
    ''' <param name="sumbytes">abstract result</param>
    ''' <returns></returns>
    ''' <remarks>"7A47C4233D290896F232F73E60B60F2A41E085B3A536B11A849FAECDC631F05C"</remarks>
    Friend Function CalcSHA256(buf As Byte(), ByRef sumbytes As Byte()) As String
        ' sumbytes is reset first, so on failure the caller sees a one-byte zero array alongside
        ' the empty string.
        sumbytes = New Byte(0) {}
        Dim hexString As String = ""
        Dim newhex As String
        Try
            Dim sha256 As New SHA256CryptoServiceProvider()
            sumbytes = sha256.ComputeHash(buf)
            'Get hash code for secret array.
            For i As Integer = 0 To sumbytes.Length - 1
                ' Each byte becomes two uppercase hex digits, so the 32-byte hash yields a
                ' 64-character string.
                newhex = sumbytes(i).ToString("X")
                If newhex.Length = 1 Then newhex = "0" & newhex
                hexString += newhex
            Next
            Return hexString
        Catch ex As Exception
            ' Any exception, including one from a Nothing buffer, yields the empty string instead
            ' of propagating.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Calc data Crc32 check sum for encrypt
    ''' </summary>
    ''' <param name="buf"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function CalcCrc32(buf As Byte()) As Long '填入While循环中
        Dim Index As Integer
        'initialize the CRC table  
        Dim CRCBuf As Byte() = buf
        ' The register starts at all ones and is inverted at the end. InitCrc32's return value is
        ' ignored, so this start value is fixed here.
        Dim U_CRC As Long = &HFFFFFFFFL         '初始化计算结果 
        Dim CNT As Byte

        Dim CRC_Value As Long
        Dim CRC_ByteValue As Byte
        Dim Tmp As Long

        ' The table is rebuilt on every call with the default seed, which gives the common
        ' reflected CRC-32.
        Dim crcTbl(255) As Long
        InitCrc32(crcTbl)

        ' For an empty array UBound is -1, so the loop is skipped and the result is 0.
        For Index = 0 To UBound(CRCBuf)
            CNT = CRCBuf(Index)
            CRC_ByteValue = CByte(U_CRC And 255L) Xor CNT

            ' Masking off the low byte before dividing by 256 makes the division exact, so this is
            ' a logical right shift of the 32-bit register by eight bits.
            Tmp = CLng((U_CRC And &HFFFFFF00) / 256) And &HFFFFFF
            ' For each byte, the table index is the register's low byte XOR the data byte, and the
            ' shifted register is XORed with that table entry.
            U_CRC = Tmp Xor crcTbl(CRC_ByteValue) '查表运算
        Next
        CRC_Value = U_CRC Xor &HFFFFFFFFL   '最后按位取非运算
        Return CRC_Value
    End Function

    ''' <summary>
    ''' only once for initialize to seek crcTable[256]
    ''' </summary>
    ''' <param name="crc32Table"></param>
    ''' <param name="Seed"></param>
    ''' <param name="Precondition">0000 0000 or FFFF FFFF</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function InitCrc32(ByRef crc32Table() As Long, Optional Seed As Long = &HEDB88320L, Optional Precondition As Long = &HFFFFFFFFL) As Long
        '  Seed As Long = &HEDB88320 &HEDB88320 = 1110 1101 1011 1000 1000 0011 0010 0000
        ' &HFFFFFFFF = 1111 1111 1111 1111 1111 1111 1111 1111
        Dim I As Integer         '外层for循环控制变量  
        'For内层循环控制变量(8次循环控制，因为x^7~x^0每位的变化需要8次运算)  
        Dim J As Integer
        Dim LngVal As Long

        '对256个数值分别计算余式，作为查表的依据  
        '由于数值较大，使用Long型数据  
        For I = 0 To 255
            ' Each entry is its byte value shifted right eight times, with Seed XORed in whenever
            ' the bit shifted out is 1. With the default seed, entry 1 ends as &H77073096.
            LngVal = CLng(I) '初始化计算数据  
            For J = 0 To 7 '每个x^7~x^0的变化需要进行8次运算  
                If (LngVal And 1) > 0 Then '二进制最低位为1，进行处理  
                    ' Clearing bit 0 first keeps the division by 2 exact, so this is a one-bit
                    ' right shift.
                    LngVal = (CLng((LngVal And &HFFFFFFFE) / 2) And &H7FFFFFFF&) Xor Seed
                Else
                    LngVal = CLng((LngVal And &HFFFFFFFE) / 2) And &H7FFFFFFF&
                End If
            Next
            ' crc32Table must have indexes 0 to 255, and a shorter array throws.
            crc32Table(I) = LngVal
        Next I
        ' Returns Precondition unchanged as a starting register value for the caller, since the
        ' table does not depend on it.
        Return Precondition
    End Function

    ''' <summary>
    ''' AppStatus.[CheckId][CheckBadBlock][Blank][Erase][Program][Verify]
    ''' </summary>
    ''' <param name="a"></param>
    ''' <returns>show app step flow</returns>
    ''' <remarks></remarks>
    Friend Function GetAppFlow(a As AppIniStructure) As String
        ' At most seven steps can be set, well inside the 64 slots. They always appear in this
        ' fixed order, and Lang is called without a language, so the labels are always the Chinese
        ' ones.
        Dim appStatus As String() = New String(63) {}
        Dim L As Integer = 0
        If a.CheckId Then appStatus(L) = Lang("检查器件", "Check Device") : L += 1
        If a.CheckBadBlock Then appStatus(L) = Lang("检测坏块", "Check Bad Block") : L += 1
        If a.Blank Then appStatus(L) = Lang("查空", "Blank Check") : L += 1
        If a.EraseAll Then appStatus(L) = Lang("擦除", "Erase") : L += 1
        If a.Program Then appStatus(L) = Lang("编程", "Program") : L += 1
        If a.Verify Then appStatus(L) = Lang("校验", "Verify") : L += 1
        ' The erase-last step is listed only when the algorithm name contains _EraseLast, even if
        ' EraseLast is set.
        If InStr(gcAppName, "_EraseLast") > 0 Then
            If a.EraseLast Then appStatus(L) = Lang("最后擦除", "Erase Last") : L += 1
        End If
        ' With no flags set the result is an empty string. Otherwise, for example, Program plus
        ' Verify gives "编程+校验".
        If L = 0 Then Return ""
        ReDim Preserve appStatus(L - 1)
        Return Join(appStatus, "+")
    End Function

    ''' <summary>
    ''' Check software UP name
    ''' </summary>
    ''' <remarks></remarks>
    Friend Function GetOemUserName() As gUserName
        Dim u As gUserName = gUserName.UpUser
        ' Marker files are tested in this order and the first one present decides. Suffixed names
        ' therefore win over the plain names tested later, and no marker gives UpUser. Two enum
        ' members have no marker here and are never returned.
        If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_TWSZ.DAT") Then
            u = gUserName.ProBranetro
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_PL.DAT") Then
            u = gUserName.ProCaldato
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_HM0.DAT") Then
            u = gUserName.ProDravelix
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_HB.DAT") Then
            u = gUserName.ProHuabei
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_HX.DAT") Then
            u = gUserName.ProEvdatro
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_CW.DAT") Then
            u = gUserName.ProTeltaFen
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_MGA.DAT") Then
            u = gUserName.ProCalteRo
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO.DAT") Then
            u = gUserName.ProShenzhen
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\Y848PRO_LANRALIN.DAT") Then
            u = gUserName.GaldetraLanralin
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\Y848PRO.DAT") Then
            u = gUserName.GaldetraSuz
        ElseIf My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\U848PRO_UZ.DAT") Then
            u = gUserName.UpQuarara
        End If
        Return u
    End Function
    Friend Function IsOemUserName(userName As gUserName) As Boolean
        ' Checks only the marker for the requested member, so unlike GetOemUserName, any other
        ' markers present alongside it make no difference.
        Dim bPassed As Boolean = False
        ' UpUser and UpQuarara have no case here, so they always give False.
        Select Case userName
            Case gUserName.ProBranetro
                If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_TWSZ.DAT") Then bPassed = True
            Case gUserName.ProCaldato
                If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_PL.DAT") Then bPassed = True
            Case gUserName.ProDravelix
                If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_HM0.DAT") Then bPassed = True
            Case gUserName.ProHuabei
                If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_HB.DAT") Then bPassed = True
            Case gUserName.ProEvdatro
                If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_HX.DAT") Then bPassed = True
            Case gUserName.ProTeltaFen
                If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_CW.DAT") Then bPassed = True
            Case gUserName.ProCalteRo
                If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_MGA.DAT") Then bPassed = True
            Case gUserName.ProShenzhen
                If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO.DAT") Then bPassed = True
            Case gUserName.GaldetraLanralin
                If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\Y848PRO_LANRALIN.DAT") Then bPassed = True
            Case gUserName.GaldetraSuz
                If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\Y848PRO.DAT") Then bPassed = True
        End Select
        Return bPassed
    End Function

    ''' <summary>
    ''' Customize permission to restrict UP software user,  deviceInfo.ini
    ''' </summary>
    ''' <returns>permission check passed</returns>
    ''' <remarks></remarks>
    Friend Function CheckAppRmi(dev As gDeviceStructure, opt As gOptionStructure,
                          Optional ByRef note As String = "") As Integer
        Dim i As Integer = 0
        Dim bPassed As Boolean = True '缺省情况只要厂商标识，或者没有指定有效标识
        ' Returns 0 when allowed, or else a positive count of the checks reached, which locates
        ' the failure. When opt.AppName differs from the running algorithm name, ignoring case, no
        ' restriction applies and 0 is returned.
        bPassed = (UCase(opt.AppName) = UCase(gcAppName)) : i += 1
        If bPassed Then
            ' Only algorithm names containing one of four markers are restricted, tested in this
            ' order; any other name passes with 0.
            If InStr(gcAppName, "BBT0_HM") > 0 Then
                ' In this branch a failed owner check returns 2, and a failed device check below
                ' returns 3.
                bPassed = IsOemUserName(gUserName.ProDravelix) : i += 1
                If bPassed Then
                    ' The page size must be 2048 and the device name must contain one listed part
                    ' number. And and Or evaluate every operand here.
                    bPassed = (dev.SizeNandPage(0) = 2048 And (InStr(dev.Device, "F50D1G41LB") > 0 Or InStr(dev.Device, "W25N01GW") > 0 Or
                                                              InStr(dev.Device, "W25N01GV") > 0 Or InStr(dev.Device, "DS35M1GA") > 0 Or
                                                              InStr(dev.Device, "FM25LS01") > 0 Or InStr(dev.Device, "TC58CYG1S3HRAIJ") > 0 Or
                                                              InStr(dev.Device, "F50D2G41XA") > 0 Or InStr(dev.Device, "DS35M2GA") > 0 Or
                                                              InStr(dev.Device, "DS35Q2GA") > 0))
                    ' When that fixed file exists, one more device family is also accepted.
                    If IO.File.Exists("E:\随机数据.BIN") Then bPassed = bPassed Or InStr(dev.Device, "GD5F1GQ") > 0
                    i += 1
                End If
            ElseIf InStr(gcAppName, "SpiNAND_UID_KEY_OTP_PRT_XTX") > 0 Then
                ' This owner check does not advance i, so its failure returns 1. A device mismatch
                ' returns 2 and sets note to a message asking for a valid device.
                bPassed = IsOemUserName(gUserName.ProShenzhen)
                If bPassed Then
                    bPassed = (dev.SizeNandMain(0) = 2048 And (InStr(dev.Device, "XT26G01C") > 0 Or InStr(dev.Device, "W25N01GV") > 0)) : If Not bPassed Then note = "该定制算法指定器件选型，请先选择有效的器件型号。"
                    i += 1
                End If
            ElseIf InStr(gcAppName, "RTL8735B_AP2") > 0 Then
                ' Same counting as the branch above: an owner failure returns 1, and a page size
                ' or device mismatch returns 2, with note left unchanged.
                bPassed = IsOemUserName(gUserName.ProCalteRo)
                If bPassed Then
                    bPassed = (dev.SizeNandPage(0) = 2112 And (InStr(dev.Device, "GD5F1GQ5") > 0 Or InStr(dev.Device, "GD5F2GQ5") > 0)) : i += 1
                End If
            ElseIf InStr(gcAppName, "NAND_Skip_MstMx30") > 0 Then
                ' This branch has no owner check; a device name outside the list returns 2 with
                ' the same note.
                bPassed = (InStr(dev.Device, "MX30LF4G") > 0 Or InStr(dev.Device, "TC58NVG2S0H") > 0 Or InStr(dev.Device, "MT29F4G08") > 0 Or InStr(dev.Device, "TH58NVG3S") > 0 Or
                           InStr(dev.Device, "MT29F4G08") > 0 Or InStr(dev.Device, "TH58NVG3S") > 0) : i += 1
                If Not bPassed Then note = "该定制算法指定器件选型，请先选择有效的器件型号。"
            End If
            If Not bPassed Then Return i
        End If
        Return 0
    End Function

    ''' <summary>
    ''' support upid, block by block CRC log
    ''' </summary>
    ''' <param name="device"></param>
    ''' <param name="manu"></param>
    ''' <param name="mode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function IsUidSupport(device As String, Optional manu As String = "", Optional ByRef mode As Integer = 0) As Boolean
        If manu <> "" Then
            ' mode changes only when manu is given: one of two exact manufacturer strings gives 1
            ' or 2, and any other gives 0. With an empty manu the caller's value is kept.
            If manu = "WINBOND" Then mode = 1 Else If manu = "XTX" Then mode = 2 Else mode = 0
        End If
        Dim dev As String() = New String(22) {"PS25D1GA", "PS25D2GA", "F50D1G", "F50L2G",
                                     "W25N512", "W25N01G", "W25N02K", "W25N04K",
                                     "GD5F1GQ5", "GD5F2GQ5", "GD5F4GM5", "GD5F4GQ6",
                                     "DS35M12", "DS35M1G", "DS35M2G", "DS35M4G",
                                     "DS35Q12", "DS35Q1G", "DS35Q2G", "DS35Q4G",
                                     "S35ML01G3", "S35ML02G3",
                                     "S35ML02G3"}
        Dim i As Integer = 0
        ' Each entry is tried as a substring of device, so any device text containing a listed
        ' prefix passes whatever its suffix. i reaching dev.Length means nothing matched, and an
        ' empty device never matches.
        While i <= UBound(dev)
            If InStr(device, dev(i)) > 0 Then Exit While Else i += 1
        End While
        If i >= dev.Length Then Return False
        Return True
    End Function

    ''' <summary>
    ''' clsApp.getAppAbout()
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetAppAboutSub(Optional language As String = "Chinese") As String()
        ' The three strings are the name-and-version header, the revision text and the fixed
        ' notice.
        Dim retText As String() = New String(2) {}
        Dim strTemp As String
        strTemp = gcAppName & " (V3.2.08.24)" & vbCrLf
        strTemp = strTemp & Lang("算法版本更新信息: ", "Revision History: ", language) & vbCrLf
        retText(0) = strTemp

        '-----------------------------------------------------------
        strTemp = ""
        '-----------------------------------------------------------
        Dim As1 As String() = New String(0) {""}
        Dim rev As String = ""
        Dim [rem] As String = ""
        ' English reads the .rev.eng file, and every other language reads .rev.
        Dim fn As String = gcBasePath & "\App\" & gcAppName & Lang(".rev", ".rev.eng", language)
        Dim n As Integer = 0
        If GetAppInfoByRevFile(fn, As1, rev, [rem], n) Then
            Dim revOffset As Integer
            ' When the file starts with an [AppInfo] line and has more than five lines, its first
            ' five lines are skipped; otherwise every line is copied. A missing file leaves the
            ' revision text empty.
            If As1.Length > 5 AndAlso As1(0) = "[AppInfo]" Then revOffset = 5
            '-----------------------------------------------------------
            For i As Integer = revOffset To As1.Length - 1
                strTemp = strTemp & As1(i) & vbCrLf
            Next
        End If
        retText(1) = strTemp
        '-----------------------------------------------------------
        strTemp = ""
        strTemp = strTemp & "  " & vbCrLf
        ' The notice is written in Chinese whatever the language argument is.
        strTemp = strTemp & "软件版权和责任声明(重要须知): " & vbCrLf
        strTemp = strTemp & "  1）本算法为免费算法, 用户须在使用合法资料前提下烧录器件。" & vbCrLf
        strTemp = strTemp & "  2）本算法为定制算法, 根据硬件状态与软件设置支持同步烧录最多8颗器件。" & vbCrLf
        strTemp = strTemp & "  3）本算法支持打开二进制格式文件与本软件保存的镜像文件，烧录前须导入有效数据到缓冲区。" & vbCrLf
        strTemp = strTemp & "  4）无论什么方式打开待烧录文件, 用户务必检查文件名、核对校验码等方式确认导入数据是有效正确的, 用户务必核对算法设置项值正确无误后再烧录操作。" & vbCrLf
        strTemp = strTemp & "  5）本算法首次发布或版本更新, 用户务必进行算法测试与样片烧录, 如有问题请即反馈, 根据反馈与需求再行优化与升级算法。" & vbCrLf
        strTemp = strTemp & "  6）每次批量生产烧录, 用户务必先行试产与上板验证(最少验证料件数目100PCS), 制定完善的编程器、自动化与生产环节的安全标准生产流程, 确保烧录成功。" & vbCrLf
        strTemp = strTemp & "  7）软件厂商对没有经过试产就进行批量生产烧录所产生的损失与风险不承担任何责任。" & vbCrLf
        strTemp = strTemp & "  8）本算法及其拷贝均为本公司的产品, 其知识产权归本公司所有。" & vbCrLf
        strTemp = strTemp & "  9）您明确了解并且同意：您因为使用本算法所造成之任何损失和风险将由您独自承担, 在相关法律所允许最大范围内, 生产厂商及其经销商不承担任何瑕疵担保责任, 不论其为明示或默示者, 其中包括但不限于适合某特定用途以及不侵害他人权益之默示担保责任。" & vbCrLf
        strTemp = strTemp & "  10）生产厂商不能保证本算法的功能完全符合您的需要, 亦不能保证其没有错误或缺陷, 或者这种错误和缺陷能被及时纠正；生产厂商不保证本算法在任何情况下在任何计算机上均有效。" & vbCrLf
        strTemp = strTemp & "  11）本算法的软件升级是义务而非责任, 因软件升级或者延迟升级所造成的直接或间接损失, 生产厂商不承担任何责任。" & vbCrLf
        strTemp = strTemp & "  12）在相关法律所允许之最大范围内, 生产厂商或其经销商对于您因使用或不能使用本算法而遭受之特别、衍生性、直接或间接损害（包括但不限于营业利益之损失、营业中断、业务信息、文档、数据丢失或其他有限或无形损失）不负责任何损害赔偿责任。此项规定不因您事先告知生产厂商或其经销商该损害发生之可能性而有所不同。" & vbCrLf
        strTemp = strTemp & "  13）更多信息请参看《THE END USER'S PERMISSION AGREEMENT》。"
        retText(2) = strTemp
        Return retText
    End Function

    ''' <summary>
    ''' Get algorithm version revision history and remark
    ''' </summary>
    ''' <param name="fn">application version</param>
    ''' <param name="appInfo">revision pathch, or remark pathch</param>
    ''' <param name="Revision">version control for a same algorithm</param>
    ''' <param name="Remark">relative remark for this version</param>
    ''' <param name="HistoryCount">patch revision history</param>
    ''' <returns>succeed or forbidden</returns>
    ''' <remarks></remarks>
    Friend Function GetAppInfoByRevFile(fn As String, ByRef appInfo As String(),
                                        Optional ByRef Revision As String = "", Optional ByRef Remark As String = "",
                                        Optional ByRef HistoryCount As Integer = 0) As Boolean
        ' appInfo is always left non-empty, holding a single empty line on failure. Only appInfo
        ' is filled; Revision, Remark and HistoryCount keep the caller's values.
        appInfo = New String(0) {""}
        If IO.File.Exists(fn) = False Then Return False
        Try
            appInfo = IO.File.ReadAllLines(fn)
        Catch ex As Exception
            appInfo = New String(0) {""}
            ' Read errors are swallowed and reported as False, the same as a missing file.
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' 多site输出测试数据
    ''' </summary>
    ''' <param name="no"></param>
    ''' <param name="logText"></param>
    ''' <param name="logPath"></param>
    ''' <remarks></remarks>
    Friend Sub SaveLogSite(no As Integer, logText As String, logPath As String)
        ' The date part is year-month-day without zero padding, so a new log file starts each day.
        Dim fileDate = Now.Year.ToString & "-" & Now.Month.ToString & "-" & Now.Day.ToString
        Dim logPathName As String                                    '日志文件名
        Dim p As String = logPath
        ' A trailing backslash is added when missing, and the folder is created on demand.
        If Microsoft.VisualBasic.Right(p, 1) <> "\" Then p = p & "\"
        If Not System.IO.Directory.Exists(p) Then System.IO.Directory.CreateDirectory(p)
        ' Site numbers are shown 1-based, so no 0 writes to the Site1 file.
        logPathName = p & "Up848ProLog Site" & (no + 1).ToString & " " & fileDate & ".log"
        ' Appends one line holding the current time and the text, creating the file if it is
        ' absent.
        My.Computer.FileSystem.WriteAllText(logPathName, Now.ToString & ", " & logText & vbCrLf, True)   '写文件
    End Sub

    ''' <summary>
    ''' 统计所有拾取器件的批量数目
    ''' </summary>
    ''' <param name="logText"></param>
    ''' <param name="logPath"></param>
    ''' <remarks></remarks>
    Friend Sub SaveLogNormal(logText As String, logPath As String)
        ' Uses the same naming and append scheme as SaveLogSite, but with a single file per day
        ' shared by all sites.
        Dim fileDate = Now.Year.ToString & "-" & Now.Month.ToString & "-" & Now.Day.ToString
        '====================================================================
        Dim logPathName As String
        Dim p As String = logPath
        If Microsoft.VisualBasic.Right(p, 1) <> "\" Then p = p & "\"
        If Not System.IO.Directory.Exists(p) Then System.IO.Directory.CreateDirectory(p)
        logPathName = p & "Up848ProLog Normal " & fileDate & ".log"
        My.Computer.FileSystem.WriteAllText(logPathName, Now.ToString & ", " & logText & vbCrLf, True)   '写文件
    End Sub
End Module
#End If
