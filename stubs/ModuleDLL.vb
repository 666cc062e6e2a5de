' Stand-in of the host program's module UP2013Module.ModuleDLL (the host can't be had):
' the shared path, the device, option, report and partition structures, and the result, colour
' and operation codes that the plug-ins exchange with the host and the programmer.
Namespace UP2013Module

    Public Module ModuleDLL

        Public gcBasePath As String = ""

        Public Enum gRes
            Fail = 0 : NG = 0 : bad = 0 : ResError = 0
            OK = 1 : Pass = 1 : ResOK = 1 : ResSuccess = 1 : Succeed = 1 : Success = 1 : gResOK = 1 : GOOD = 1 : NO_ERROR = 1 : R1 = 1 : eRpOk = 1
            Warning = 2 : PassWithNoise = 2
            CommErr = 3
            LIB_PROTOCOL_ERROR = 4
            Ngmdnc = 5
            Cancel = 6
            NoTouch = 7 : ResNoTouch = 7
            Nops = 8 : Unknow = 8 : ResUnknow = 8 : ResRun = 8 : R8 = 8 : ResReady = 8 : eRpReady = 8
            BadFact = 9
            Content = 10
            Start = 11 : ResStartProcess = 11 : R11 = 11
            Master = 12
            PassedBySkip = 13
            Programming = 14
            eRpTouchOk = 16 : eRpIgnore = 17 : eRpFuture = 18 : eRpNone = 19
            Running = 128
            Disabled = 254 : ResButtonNo = 254
        End Enum

        Public Enum gColor
            Orange = 1 : Blue = 2 : Gray = 3 : eColorWhite = 4
            Red = 5 : ColorBad = 5 : RedDark = 8
            Green = 6 : ColorGreen = 6 : NoError = 6 : GreenDark = 9 : LimeGreen = 10
            Black = 7
        End Enum

        ''' <summary>Codes of ClassDll.op and ClassDll.Ip.</summary>
        Public Enum gOperationCode
            CEHigh = 10
            DefineCache = 20
            ReadData = 22
            WriteCommand = 23
            WriteAddress = 24
            SetMd = 35
            CeNumberLow = 35
        End Enum

        Public Enum gOp
            CE_B = 10
            DATA32_READ = 22
            CMD_CYCLE = 23
            DATA_CYCLE = 24
            CMD_WORD = 35
        End Enum

        Public Structure gDeviceStructure
            Public Manu As String, Device As String, Types As String, BlockFormat As String, Adapter As String
            Public IdManuNand As String, IdDevNand As String, IdManuNor As String, IdDevNor As String
            Public Md As Integer
            Public BwNand() As Integer, BwNor() As Integer
            Public SizeNand() As Long, SizeNor() As Long
            Public SizeNandMain() As Integer, SizeNandSpare() As Integer, SizeNandPage() As Integer
            Public SizeNandBlock() As Integer, SizeNandBlockSum() As Integer
        End Structure

        Public Structure gOptionStructure
            Public Language As String, AppName As String, ProjectName As String, ImageName As String
            Public BufferPath As String, LogPath As String, ChecksumAlgo As String, MbVer As String
            Public AppId As Integer
            Public LockImage As Boolean, NoneBuffer As Boolean, MassMode As Boolean, Beep As Boolean
            Public CheckTouch As Boolean, StartByAuto As Boolean, StartByWait As Boolean
            Public StartByWaitTimes As Integer, PulseNand As Integer, TimeOutNand As Integer
            Public PulseNor As Integer, TimeOutNor As Integer, TimeEraseNand As Integer
            Public FileName() As String, ChecksumValue() As String
            Public MdNc() As Integer
            Public SelectArea() As Boolean
        End Structure

        Public Structure gReportStructure
            Public AppId As Integer, StartByAuto As Integer, RetryByAuto As Integer, VerifyByAuto As Integer
            Public Oper As String, OperByUpMain As String, TipAll As String, Info As String, Log As String
            Public ProgText As String, Ts As String
            Public Md As Integer, Rmd As Integer, MdNc As Integer, MdStart As Integer, TouchOk As Integer
            Public RunByStart As Integer, RunByRetry As Integer, RunByVerify As Integer
            Public Res() As gRes, Tip() As String
            Public ResAll As gRes, Color As gColor
            Public Prog As Double, Times As Double, TotalTimes As Double
            Public MassMode As Boolean, CommError As Boolean, StopByAuto As Boolean
        End Structure

        Public Structure gPartStructure
            Public ParType As String
            Public ParAddrFile(,) As Long, ParAddrCard(,) As Long, ParAddrChip(,) As Long
            Public ParSize(,) As Long, ParCheckSum(,) As Long
            Public DataSize() As Long, AreaCheckSum() As Long
        End Structure

    End Module

End Namespace
