' Drives SPI NAND flash parts through the low-level op and Ip calls of clsDll. Each device command
' is framed by a CEHigh 0 / CEHigh 1 pair, with command, address and value bytes written between
' them and reply bytes pulled with ReadData. A target is picked first with SetMd, either from a
' bit index turned into a one-bit mask or from a mask the caller passes in. Many methods then run
' reset (&HFF), write enable (6), and a set or get feature (&H1F / &HF with a register byte)
' before the actual read, program, lock or ID step, with fixed sleeps and time-bounded polls in
' between. Every method goes through the shared clsDll field, so the Dll property must be set
' before any call.
Option Explicit On

Imports UP2013DLL.ClassDll
Imports UP2013Module.ModuleDLL
Friend Class ClassSpiNand
    Dim mFileTestEcsd As String = "D:\_Data\PRO_MTFC16GAPALBH_DATA\buffer1.bin"
    Dim clsFile As New ClassFile

    ''' <summary>
    ''' Shared by every command method and also settable through the Dll property. Until it is
    ''' assigned, the first op call in any method throws.
    ''' </summary>
    Friend clsDll As UP2013DLL.ClassDll
    Dim mDev As gDeviceStructure
    Dim mOpt As gOptionStructure
    Dim mAppIni As AppIniStructure
    Friend mCancel As Boolean = False

    ''' <summary>
    ''' The properties are write-only setters that copy the caller's value into the matching field.
    ''' </summary>
    Friend WriteOnly Property Dll As UP2013DLL.ClassDll
        Set(ByVal Value As UP2013DLL.ClassDll)
            clsDll = Value
        End Set
    End Property
    Friend WriteOnly Property Dev As gDeviceStructure
        Set(ByVal Value As gDeviceStructure)
            mDev = Value
        End Set
    End Property
    Friend WriteOnly Property Opt As gOptionStructure
        Set(ByVal Value As gOptionStructure)
            mOpt = Value
        End Set
    End Property
    Friend WriteOnly Property AppIni As AppIniStructure
        Set(ByVal Value As AppIniStructure)
            mAppIni = Value
        End Set
    End Property
    Friend WriteOnly Property Cancel As Boolean
        Set(ByVal Value As Boolean)
            mCancel = Value
        End Set
    End Property


    'sub module
    Friend Sub CS(ByVal d As Integer)
        ' Passes d straight to CEHigh. Throughout this class, 0 opens a command frame and 1 closes
        ' it.
        clsDll.op(gOperationCode.CEHigh, d)
    End Sub
    Friend Sub SetCe(ByVal ce As Integer)
        ' Converts the index to a one-bit mask before sending it, e.g. ce 3 gives 2^3 = 8. CInt
        ' turns the Double result of ^ back into an Integer.
        clsDll.op(gOperationCode.CeNumberLow, CInt(2 ^ ce))
    End Sub
    Friend Function RD() As Byte
        ' Keeps only the low eight bits of the integer that Ip returns, e.g. &H1A5 Mod 256 = &HA5,
        ' before the implicit narrowing to Byte.
        Return clsDll.Ip(gOperationCode.ReadData) Mod 256
    End Function
    Friend Sub WD(ByVal d As Integer)
        ' WD and WA differ only in operation code, command phase versus address phase. Neither
        ' touches chip select, so callers frame them with CS(0) and CS(1).
        clsDll.op(gOperationCode.WriteCommand, d)
    End Sub
    Friend Sub WA(ByVal d As Integer)
        clsDll.op(gOperationCode.WriteAddress, d)
    End Sub
    Friend Function SetMc(ByVal md As Integer) As Boolean
        ' Sends the mask with a raw op and reports True unconditionally. SetMd below instead
        ' returns the gRes from clsDll.SetMd.
        clsDll.op(gOperationCode.SetMd, md)
        Return True
    End Function
    Friend Function SetMd(ByVal md As Integer) As gRes
        Return clsDll.SetMd(md)
    End Function
    Friend Function SetTimeout(ByVal pulse As Integer, ByVal timeout As Integer, timeoutall As Integer) As gRes
        Return clsDll.SetTimeout(pulse, timeout, timeoutall)
    End Function
    Friend Function ReadBbmLut(ByVal adno As Integer, ByRef Lba() As Byte, ByRef pba() As Byte) As Boolean
        ' The select mask is 2^adno, so adno 0 picks bit 0 and adno 2 gives mask 4.
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.SetMd, CInt(2 ^ adno))
        clsDll.op(gOperationCode.CEHigh, 0)
        ' Reset, followed by a 10 ms pause before the write enable frame.
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(10)
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H6)
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.CEHigh, 0)
        ' Command &HA5 and a zero byte, then the reply is read as interleaved pairs: for each i
        ' the first byte goes to Lba(i) and the second to pba(i). Lba.Length sets the count, e.g.
        ' 20 entries means 40 reads, so pba must be at least as long. Neither array is
        ' reallocated, so the caller sizes both.
        clsDll.op(gOperationCode.WriteCommand, &HA5)
        clsDll.op(gOperationCode.WriteCommand, &H0)
        For i As Integer = 0 To Lba.Length - 1
            Lba(i) = clsDll.Ip(gOperationCode.ReadData) And &HFF
            pba(i) = clsDll.Ip(gOperationCode.ReadData) And &HFF
        Next
        clsDll.op(gOperationCode.CEHigh, 1)
        ' Returns True without checking any reply byte.
        Return True
    End Function
    Friend Function Set1P(ByVal adNo As Integer, dat As Byte) As Boolean
        ' Writes dat to feature register B0 after a write enable, with no reset first. The 20 ms
        ' sleep after the frame is the only wait.
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.SetMd, CInt(2 ^ adNo))
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, 6)

        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H1F)
        clsDll.op(gOperationCode.WriteCommand, &HB0)
        ' dat is sent as a command-phase byte.
        clsDll.op(gOperationCode.WriteCommand, dat)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(20)
        Return True
    End Function
    Friend Function Set1P(ByVal md As Integer) As Boolean
        ' This overload takes the select mask as given rather than a bit index. It writes 0 to B0,
        ' then ends with a reset and a 10 ms pause.
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.SetMd, md)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, 6)
        clsDll.op(gOperationCode.CEHigh, 1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H1F)
        clsDll.op(gOperationCode.WriteCommand, &HB0)
        clsDll.op(gOperationCode.WriteCommand, 0)
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(10)
        Return True
    End Function

    'Unlock
    Friend Function Unlock_A0B0(ByVal smd As Integer, ByVal B0Addr As Integer, ByVal B0Val As Byte) As Boolean
        ' Sequence: reset, write enable, feature A0 set to 0, then a second write enable and the
        ' caller-chosen register B0Addr set to B0Val. Each feature write here has its own write
        ' enable frame just before it.
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.SetMd, smd)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(10)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, 6)
        clsDll.op(gOperationCode.CEHigh, 1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H1F)
        clsDll.op(gOperationCode.WriteCommand, &HA0)
        ' Here the value byte of the Set Feature frame is sent with WriteAddress. Some methods
        ' below send the same kind of byte with WriteCommand, so keep each method's choice when
        ' editing.
        clsDll.op(gOperationCode.WriteAddress, 0)
        clsDll.op(gOperationCode.CEHigh, 1)
        ' 20 ms wait after the A0 write and before the second write enable. The final B0Addr write
        ' returns with no wait after it.
        Threading.Thread.Sleep(20)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, 6)
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H1F)
        clsDll.op(gOperationCode.WriteCommand, B0Addr)
        clsDll.op(gOperationCode.WriteAddress, B0Val)
        clsDll.op(gOperationCode.CEHigh, 1)
        Return True
    End Function
    Friend Function Unlock_ECCB019(ByVal smd As Integer, ByVal eccEn As Boolean) As Boolean
        ' Same reset, A0 = 0, then B0 write order as Unlock_A0B0, with register B0 fixed and its
        ' value picked by eccEn.
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.SetMd, smd)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(10)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, 6)
        clsDll.op(gOperationCode.CEHigh, 1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H1F)
        clsDll.op(gOperationCode.WriteCommand, &HA0)
        clsDll.op(gOperationCode.WriteCommand, 0)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(20)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, 6)
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H1F)
        clsDll.op(gOperationCode.WriteCommand, &HB0)
        ' The two values differ only in bit 4: &H19 = &H09 Or &H10, so eccEn toggles that one bit
        ' and leaves &H09 in place.
        If eccEn Then
            clsDll.op(gOperationCode.WriteCommand, &H19)
        Else
            clsDll.op(gOperationCode.WriteCommand, &H9)
        End If
        clsDll.op(gOperationCode.CEHigh, 1)
        Return True
    End Function

    Friend Function Unlock_ECCB018(ByVal smd As Integer, ByVal eccEn As Boolean) As Boolean
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.SetMd, smd)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(10)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, 6)
        clsDll.op(gOperationCode.CEHigh, 1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H1F)
        clsDll.op(gOperationCode.WriteCommand, &HA0)
        clsDll.op(gOperationCode.WriteAddress, 0)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(20)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, 6)
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H1F)
        clsDll.op(gOperationCode.WriteCommand, &HB0)
        ' &H18 versus &H08, again differing only in bit 4. In this method both this value and the
        ' A0 value above go out through WriteAddress.
        If eccEn Then
            clsDll.op(gOperationCode.WriteAddress, &H18)
        Else
            clsDll.op(gOperationCode.WriteAddress, &H8)
        End If
        clsDll.op(gOperationCode.CEHigh, 1)
        Return True
    End Function
    Friend Function Unlock_ECCB001(ByVal smd As Integer, ByVal eccEn As Boolean) As Boolean
        ' Same framing as Unlock_ECCB019, but B0 is written as &H01 in every call.
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.SetMd, smd)


        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(10)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, 6)
        clsDll.op(gOperationCode.CEHigh, 1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H1F)
        clsDll.op(gOperationCode.WriteCommand, &HA0)
        clsDll.op(gOperationCode.WriteCommand, 0)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(20)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, 6)
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H1F)
        clsDll.op(gOperationCode.WriteCommand, &HB0)
        clsDll.op(gOperationCode.WriteCommand, &H1)
        clsDll.op(gOperationCode.CEHigh, 1)
        Return True
    End Function

    Friend Function Unlock_ECC9010(ByVal md As Integer, ByVal eccEn As Boolean) As Boolean
        ' Runs the same A0 = 0, B0 = 1 sequence as Unlock_ECCB001, then a third write-enabled Set
        ' Feature on register &H90. Takes the mask md as given, not a bit index.
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.SetMd, md)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(10)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, 6)
        clsDll.op(gOperationCode.CEHigh, 1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H1F)
        clsDll.op(gOperationCode.WriteCommand, &HA0)
        clsDll.op(gOperationCode.WriteCommand, 0)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(20)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, 6)
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H1F)
        clsDll.op(gOperationCode.WriteCommand, &HB0)
        clsDll.op(gOperationCode.WriteCommand, &H1)
        clsDll.op(gOperationCode.CEHigh, 1)
        ' 20 ms after the B0 write, before the write enable for register &H90.
        Threading.Thread.Sleep(20)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, 6)
        clsDll.op(gOperationCode.CEHigh, 1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H1F)
        clsDll.op(gOperationCode.WriteCommand, &H90)
        ' eccEn picks &H10 or &H00 for register &H90 only. B0 was already written as 1 above, so
        ' the two registers are set independently.
        If eccEn Then
            clsDll.op(gOperationCode.WriteCommand, &H10)
        Else
            clsDll.op(gOperationCode.WriteCommand, &H0)
        End If

        clsDll.op(gOperationCode.CEHigh, 1)

        Return True
    End Function

    Friend Function Unlock_ECCB011(ByVal smd As Integer, ByVal eccEn As Boolean) As Boolean
        ' &H11 versus &H01: bit 4 follows eccEn, and bit 0 is set either way.
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.SetMd, smd)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(10)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, 6)
        clsDll.op(gOperationCode.CEHigh, 1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H1F)
        clsDll.op(gOperationCode.WriteCommand, &HA0)
        clsDll.op(gOperationCode.WriteCommand, 0)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(20)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, 6)
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H1F)
        clsDll.op(gOperationCode.WriteCommand, &HB0)
        If eccEn Then
            clsDll.op(gOperationCode.WriteCommand, &H11)
        Else
            clsDll.op(gOperationCode.WriteCommand, &H1)
        End If
        clsDll.op(gOperationCode.CEHigh, 1)
        Return True
    End Function
    Friend Function Unlock_UNLOCK1FA0_S35ML02G(ByVal smd As Integer) As Boolean
        ' Sets A0 twice, first to &H7E and then to &H2. A single write enable comes before the
        ' first write, and there is no pause between the two frames.
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.SetMd, smd)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(10)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, 6)
        clsDll.op(gOperationCode.CEHigh, 1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H1F)
        clsDll.op(gOperationCode.WriteCommand, &HA0)
        clsDll.op(gOperationCode.WriteCommand, &H7E)
        clsDll.op(gOperationCode.CEHigh, 1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H1F)
        clsDll.op(gOperationCode.WriteCommand, &HA0)
        clsDll.op(gOperationCode.WriteCommand, &H2)
        clsDll.op(gOperationCode.CEHigh, 1)
        ' One 20 ms wait covers both A0 writes.
        Threading.Thread.Sleep(20)
        Return True
    End Function
    Friend Function LockOptPage(ByVal adNo As Integer, ByVal B0Val As Byte) As Boolean
        ' adNo becomes a one-bit mask, e.g. adNo 1 gives 2.
        Dim ad As Integer = CInt(2 ^ adNo)

        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.SetMd, ad)

        'RESET
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(10)

        'WritePrConfig
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, 6)
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H1F)
        clsDll.op(gOperationCode.WriteCommand, &HB0)
        ' &HC0 is ORed into the caller's byte, e.g. B0Val &H10 gives &HD0. Bits already set in
        ' B0Val stay set.
        clsDll.op(gOperationCode.WriteAddress, &HC0 Or B0Val)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(20)

        'BlockLock Register To Lock Block0
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H6)
        clsDll.op(gOperationCode.CEHigh, 1)

        clsDll.op(gOperationCode.CEHigh, 0)
        ' Command &H10 with three zero bytes, after a fresh write enable. Only a 1 ms sleep
        ' follows, and no status register is polled before returning.
        clsDll.op(gOperationCode.WriteCommand, &H10)
        clsDll.op(gOperationCode.WriteCommand, &H0)
        clsDll.op(gOperationCode.WriteCommand, &H0)
        clsDll.op(gOperationCode.WriteCommand, &H0)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(1)

        Return True
    End Function
    Friend Function SelectOtpPage(ByVal smd As Integer, ByVal B0Val As Byte) As Boolean
        ' Takes the mask as given and skips the reset. Sets B0 to &H40 Or B0Val, e.g. B0Val 1
        ' gives &H41, then waits 20 ms.
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.SetMd, smd)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H6)
        clsDll.op(gOperationCode.CEHigh, 1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H1F)
        clsDll.op(gOperationCode.WriteCommand, &HB0)
        clsDll.op(gOperationCode.WriteAddress, &H40 Or B0Val)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(20)
        Return True
    End Function

    'XTX
    Friend Function ReadRegister(ByVal adNo As Integer, ByRef srd() As Byte, Optional ByVal readNum As Integer = 2) As Boolean
        ' Resets and write-enables, then issues one Get Feature (&HF) frame per register, each
        ' returning a single byte.
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.SetMd, CInt(2 ^ adNo))

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        ' ReadRegister, the UID reads and the ReadId methods wait 1 ms after reset; the unlock
        ' methods wait 10 ms.
        Threading.Thread.Sleep(1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, 6)
        clsDll.op(gOperationCode.CEHigh, 1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HF)
        clsDll.op(gOperationCode.WriteCommand, &HA0)
        ' A0, B0 and C0 are read into srd(0), srd(1) and srd(2) on every call, including the
        ' default readNum of 2, so srd needs at least three elements. readNum 3 adds D0 into
        ' srd(3), and 4 or more also adds F0 into srd(4). srd is not reallocated, so an array that
        ' is too short throws IndexOutOfRangeException.
        srd(0) = clsDll.Ip(gOperationCode.ReadData) And &HFF
        clsDll.op(gOperationCode.CEHigh, 1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HF)
        clsDll.op(gOperationCode.WriteCommand, &HB0)
        srd(1) = clsDll.Ip(gOperationCode.ReadData) And &HFF
        clsDll.op(gOperationCode.CEHigh, 1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HF)
        clsDll.op(gOperationCode.WriteCommand, &HC0)
        srd(2) = clsDll.Ip(gOperationCode.ReadData) And &HFF
        clsDll.op(gOperationCode.CEHigh, 1)

        If readNum >= 3 Then
            clsDll.op(gOperationCode.CEHigh, 0)
            clsDll.op(gOperationCode.WriteCommand, &HF)
            clsDll.op(gOperationCode.WriteCommand, &HD0)
            srd(3) = clsDll.Ip(gOperationCode.ReadData) And &HFF
            clsDll.op(gOperationCode.CEHigh, 1)
        End If

        If readNum >= 4 Then
            clsDll.op(gOperationCode.CEHigh, 0)
            clsDll.op(gOperationCode.WriteCommand, &HF)
            clsDll.op(gOperationCode.WriteCommand, &HF0)
            srd(4) = clsDll.Ip(gOperationCode.ReadData) And &HFF
            clsDll.op(gOperationCode.CEHigh, 1)
        End If
        Return True
    End Function

    'Industrial,XTX,Winbond
    Friend Function ReadUid_Comm4BH(ByVal adNo As Integer, ByRef uid() As Byte) As Boolean
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.SetMd, CInt(2 ^ adNo))

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, 6)
        clsDll.op(gOperationCode.CEHigh, 1)

        clsDll.op(gOperationCode.CEHigh, 0)
        ' Sends &H4B and four zero bytes, then clocks 16 reply bytes out in the same frame.
        clsDll.op(gOperationCode.WriteCommand, &H4B)
        clsDll.op(gOperationCode.WriteCommand, 0)
        clsDll.op(gOperationCode.WriteCommand, 0)
        clsDll.op(gOperationCode.WriteCommand, 0)
        clsDll.op(gOperationCode.WriteCommand, 0)
        ' uid is replaced by a fresh 16-byte array whatever the caller passed, so Nothing is
        ' accepted. The caller's variable then refers to the new array.
        uid = New Byte(16 - 1) {}
        For i As Integer = 0 To UBound(uid)
            uid(i) = clsDll.Ip(gOperationCode.ReadData) And &HFF
        Next
        clsDll.op(gOperationCode.CEHigh, 1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(1)
        Return True
    End Function

    'XTX
    Friend Function ReadOtpCache(ByVal adNo As Integer, ByRef RegB0 As Byte, ByRef buf() As Byte, Optional ByVal length As Integer = 512) As Boolean
        Dim RegB As Byte
        Dim ad As Integer = CInt(2 ^ adNo)

        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.SetMd, ad)

        'RESET
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(1)

        'WRITE ENABLE
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H6)
        clsDll.op(gOperationCode.CEHigh, 1)

        'A. Enable Buffer Mode 1
        'SET FEATURE 
        Dim tickcount As Integer = My.Computer.Clock.TickCount
        ' Writes &H40 Or RegB0 to B0, e.g. RegB0 &H10 writes &H50, then reads B0 back. It repeats
        ' about every 11 ms until bit &H40 reads set or 2000 ms pass. On timeout the loop ends
        ' quietly and the read goes ahead. RegB0 is ByRef but never assigned here.
        Do
            clsDll.op(gOperationCode.CEHigh, 0)
            clsDll.op(gOperationCode.WriteCommand, &H1F)
            clsDll.op(gOperationCode.WriteCommand, &HB0)
            clsDll.op(gOperationCode.WriteCommand, &H40 Or RegB0)
            clsDll.op(gOperationCode.CEHigh, 1)
            Threading.Thread.Sleep(1)

            clsDll.op(gOperationCode.CEHigh, 0)
            clsDll.op(gOperationCode.WriteCommand, &HF)
            clsDll.op(gOperationCode.WriteCommand, &HB0)
            RegB = clsDll.Ip(gOperationCode.ReadData) And &HFF
            clsDll.op(gOperationCode.CEHigh, 1)
            If (RegB And &H40) > 0 Then Exit Do
            Threading.Thread.Sleep(10)
            If My.Computer.Clock.TickCount - tickcount > 2000 Then Exit Do
        Loop

        'B. Transfer Data from Cell to Cache
        'PAGE READ
        clsDll.op(gOperationCode.CEHigh, 0)
        ' Page read at row bytes 0, 0, 0, then a fixed 10 ms wait before status polling starts.
        clsDll.op(gOperationCode.WriteCommand, &H13) 'Page Read to Buffer
        clsDll.op(gOperationCode.WriteCommand, 0)
        clsDll.op(gOperationCode.WriteCommand, 0)
        clsDll.op(gOperationCode.WriteCommand, 0)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(10)

        'C. Check status to make sure the transfer is complete
        tickcount = My.Computer.Clock.TickCount
        ' Polls C0 until bit 0 reads 0, giving up after 1000 ms. A timeout is not reported, and
        ' the cache read continues.
        Do
            clsDll.op(gOperationCode.CEHigh, 0)
            clsDll.op(gOperationCode.WriteCommand, &HF)
            clsDll.op(gOperationCode.WriteCommand, &HC0)
            RegB = clsDll.Ip(gOperationCode.ReadData) And &HFF
            clsDll.op(gOperationCode.CEHigh, 1)
            If (RegB And &H1) = 0 Then Exit Do
            Threading.Thread.Sleep(10)
            If My.Computer.Clock.TickCount - tickcount > 1000 Then Exit Do
        Loop

        'D. Use Buffer Read to read data from cache
        Dim n As Integer = length - 1
        ' buf is reallocated to exactly length bytes, e.g. the default 512 gives indexes 0 to 511.
        ' A length of 0 gives an empty array and no data reads.
        ReDim buf(0 To n)
        Dim addr As Integer = 0
        clsDll.op(gOperationCode.CEHigh, 0)
        ' Reads from the cache in one frame: three zero bytes follow &HB, then length bytes are
        ' clocked out.
        clsDll.op(gOperationCode.WriteCommand, &HB) 'Fast Read From Buffer
        clsDll.op(gOperationCode.WriteCommand, 0)
        clsDll.op(gOperationCode.WriteCommand, 0)
        clsDll.op(gOperationCode.WriteCommand, 0)
        For i As Integer = 0 To n
            buf(i) = clsDll.Ip(gOperationCode.ReadData) And &HFF
        Next
        clsDll.op(gOperationCode.CEHigh, 1)

        'Exit from Enable Buffer Mode 1
        'RESET
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(1)
        ' Returns True whether or not either poll timed out; buf holds whatever was clocked out.
        Return True
    End Function


    'XTX,AS3
    Friend Function WriteOptCache(ByVal adNo As Integer, ByVal buf() As Byte, ByVal addr As Long, ByVal length As Integer, Optional ByVal RegB0 As Byte = 0) As Boolean
        Dim RegB As Byte
        Dim ad As Integer = CInt(2 ^ adNo)
        Dim dataLength As Integer = length

        'SET DEVICE

        clsDll.op(gOperationCode.CEHigh, 1)
        ' No reset before the write enable, unlike the read methods.
        clsDll.op(gOperationCode.SetMd, ad)

        'WRITE ENABLE
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H6)
        clsDll.op(gOperationCode.CEHigh, 1)

        'Enable Buffer Mode 0
        'SET FEATURE 
        Dim tickcount As Integer = My.Computer.Clock.TickCount
        ' Same B0 enable loop as ReadOtpCache, with the same 2000 ms limit that ends without an
        ' error.
        Do
            clsDll.op(gOperationCode.CEHigh, 0)
            clsDll.op(gOperationCode.WriteCommand, &H1F)
            clsDll.op(gOperationCode.WriteCommand, &HB0)
            clsDll.op(gOperationCode.WriteCommand, &H40 Or RegB0)
            clsDll.op(gOperationCode.CEHigh, 1)
            Threading.Thread.Sleep(1)

            clsDll.op(gOperationCode.CEHigh, 0)
            clsDll.op(gOperationCode.WriteCommand, &HF)
            clsDll.op(gOperationCode.WriteCommand, &HB0)
            RegB = clsDll.Ip(gOperationCode.ReadData) And &HFF
            clsDll.op(gOperationCode.CEHigh, 1)
            If (RegB And &H40) > 0 Then Exit Do
            Threading.Thread.Sleep(10)
            If My.Computer.Clock.TickCount - tickcount > 2000 Then Exit Do
        Loop

        clsDll.op(gOperationCode.CEHigh, 0)
        ' Loads data at column bytes 0, 0. Exactly 32 bytes, buf(0) through buf(31), are sent in
        ' one frame, so buf needs at least 32 elements.
        clsDll.op(gOperationCode.WriteCommand, &H2)
        clsDll.op(gOperationCode.WriteCommand, 0)
        clsDll.op(gOperationCode.WriteCommand, 0)
        For i As Integer = 0 To 31
            clsDll.op(gOperationCode.WriteCommand, buf(i))
        Next
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H6) 'Write enable
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H10) 'Execute Program
        clsDll.op(gOperationCode.WriteCommand, 0)
        clsDll.op(gOperationCode.WriteCommand, 0)
        clsDll.op(gOperationCode.WriteCommand, 0)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(1)

        ' This poll restarts tickcount before checking its limit.
        tickcount = My.Computer.Clock.TickCount
        Do
            clsDll.op(gOperationCode.CEHigh, 0)
            clsDll.op(gOperationCode.WriteCommand, &HF)
            clsDll.op(gOperationCode.WriteCommand, &HC0)
            RegB = clsDll.Ip(gOperationCode.ReadData) And &HFF
            clsDll.op(gOperationCode.CEHigh, 1)
            ' The wait ends when bit 0 of C0 clears. After 1000 ms the loop stops quietly, and
            ' True is still returned.
            If (RegB And &H1) = 0 Then Exit Do
            Threading.Thread.Sleep(10)
            If My.Computer.Clock.TickCount - tickcount > 1000 Then Exit Do
        Loop

        Return True
    End Function

    'XTX
    Friend Function ReadOtpPage(ByVal adNo As Integer, ByRef buf() As Byte, ByVal addr As Long, ByVal length As Integer, Optional ByVal RegB0 As Byte = 0) As Boolean
        Dim RegB As Byte
        Dim ad As Integer = CInt(2 ^ adNo)

        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.SetMd, ad)

        'RESET
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(1)
        'WRITE ENABLE
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H6)
        clsDll.op(gOperationCode.CEHigh, 1)

        'Enable Buffer Mode 1
        'SET FEATURE 
        Dim tickcount As Integer = My.Computer.Clock.TickCount
        ' Unlike ReadOtpCache, there is no 1 ms pause between writing B0 and reading it back.
        Do
            clsDll.op(gOperationCode.CEHigh, 0)
            clsDll.op(gOperationCode.WriteCommand, &H1F)
            clsDll.op(gOperationCode.WriteCommand, &HB0)
            clsDll.op(gOperationCode.WriteCommand, &H40 Or RegB0)
            clsDll.op(gOperationCode.CEHigh, 1)

            clsDll.op(gOperationCode.CEHigh, 0)
            clsDll.op(gOperationCode.WriteCommand, &HF)
            clsDll.op(gOperationCode.WriteCommand, &HB0)
            RegB = clsDll.Ip(gOperationCode.ReadData) And &HFF
            clsDll.op(gOperationCode.CEHigh, 1)
            If (RegB And &H40) > 0 Then Exit Do
            Threading.Thread.Sleep(10)
            If My.Computer.Clock.TickCount - tickcount > 2000 Then
                ' Only this enable loop shows a message box on timeout, giving the elapsed
                ' milliseconds. MsgBox blocks until it is dismissed, and the page read follows
                ' afterwards.
                MsgBox((My.Computer.Clock.TickCount - tickcount).ToString)
                Exit Do
            End If
        Loop

        Dim ret As Integer = 0
        Dim n As Integer = length - 1
        ReDim buf(0 To n)
        ' ReadNand fills buf from addr for length bytes and sets ret, which is tested as a bit
        ' mask. The read counts as good only if it returns GOOD and the bit for this target, ad,
        ' is set. E.g. adNo 2 gives ad 4; ret &H0B has bits 0, 1 and 3, so ret And 4 is 0 and the
        ' call fails.
        Dim tmp As gRes = clsDll.ReadNand(buf, addr, length, length, ad, ret)
        If tmp <> gRes.GOOD Or (ret And ad) = 0 Then

            ' On failure buf is reallocated zero-filled, and its first four bytes become ret,
            ' &HFF, the target mask and &HFF, so length must be at least 4. CByte(ret), and the
            ' Byte store of 2^adNo, throw OverflowException once the value exceeds 255, e.g. adNo
            ' 8.
            ReDim buf(0 To length - 1)
            buf(0) = CByte(ret)
            buf(1) = &HFF
            buf(2) = CInt(2 ^ adNo)
            buf(3) = &HFF
            Return False 'P386
        End If
        ' ReDim Preserve to the same bounds leaves the data exactly as read.
        ReDim Preserve buf(0 To length - 1)

        'Exit from Enable Buffer Mode1
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(1)
        Return True
    End Function


    'AS
    Friend Function WriteOptPage_NONEGOOD(ByVal adNo As Integer, ByVal buf() As Byte, ByVal addr As Long, ByVal length As Integer, Optional ByVal RegB0 As Byte = 0) As Boolean
        Dim RegB As Byte
        Dim ad As Integer = CInt(2 ^ adNo)

        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.SetMd, ad)

        'WRITE ENABLE
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H6)
        clsDll.op(gOperationCode.CEHigh, 1)

        'Enable Buffer Mode 0
        'SET FEATURE 
        Dim tickcount As Integer = My.Computer.Clock.TickCount
        Do
            clsDll.op(gOperationCode.CEHigh, 0)
            clsDll.op(gOperationCode.WriteCommand, &H1F)
            clsDll.op(gOperationCode.WriteCommand, &HB0)
            ' Writes &H41 Or RegB0, e.g. RegB0 0 gives &H41.
            clsDll.op(gOperationCode.WriteCommand, &H41 Or RegB0)
            clsDll.op(gOperationCode.CEHigh, 1)

            ' A0 is read into RegB here, but the B0 read just after overwrites it, so only B0
            ' decides when the loop exits.
            clsDll.op(gOperationCode.CEHigh, 0)
            clsDll.op(gOperationCode.WriteCommand, &HF)
            clsDll.op(gOperationCode.WriteCommand, &HA0)
            RegB = clsDll.Ip(gOperationCode.ReadData) And &HFF
            clsDll.op(gOperationCode.CEHigh, 1)

            clsDll.op(gOperationCode.CEHigh, 0)
            clsDll.op(gOperationCode.WriteCommand, &HF)
            clsDll.op(gOperationCode.WriteCommand, &HB0)
            RegB = clsDll.Ip(gOperationCode.ReadData) And &HFF
            clsDll.op(gOperationCode.CEHigh, 1)
            ' Exits when either bit 0 or bit 6 of B0 reads set, not only when both are; e.g. &H01
            ' alone ends the loop.
            If (RegB And &H41) > 0 Then Exit Do
            Threading.Thread.Sleep(10)
            If My.Computer.Clock.TickCount - tickcount > 2000 Then Exit Do
        Loop

        Dim iRes As gRes
        Dim ret As Integer = 0
        Dim n As Integer = length - 1
        ' buf is ByVal, and ReDim Preserve builds a new array. Resizing to length therefore pads
        ' with zeros or truncates only this local reference, and the caller's array is unchanged.
        ReDim Preserve buf(0 To n)
        ' WriteNand receives an eight-entry address array, with every entry equal to addr.
        Dim test(7) As Long
        For i As Integer = 0 To 7
            test(i) = addr
        Next
        iRes = clsDll.WriteNand(buf, test, length, length, ad, ret)
        ' Same GOOD plus target-bit test as ReadOtpPage. On failure False is returned at once.
        If iRes <> gRes.GOOD Or (ret And ad) = 0 Then
            Return False 'P387
        End If

        'Exit from Enable Buffer Mode 0
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(1)
        Return True
    End Function


    'XTX
    Friend Function ReadUid_ReadOtpPage(ByVal adNo As Integer, ByRef uid() As Byte, ByRef buf() As Byte, Optional ByVal RegB0 As Byte = 0) As Boolean
        Dim RegB As Byte
        Dim ad As Integer = CInt(2 ^ adNo)

        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.SetMd, ad)

        'RESET
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)

        Threading.Thread.Sleep(1)
        'WRITE ENABLE
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H6)
        clsDll.op(gOperationCode.CEHigh, 1)

        'Enable Buffer Mode 1
        'SET FEATURE 
        Dim tickcount As Integer = My.Computer.Clock.TickCount
        Do
            clsDll.op(gOperationCode.CEHigh, 0)
            clsDll.op(gOperationCode.WriteCommand, &H1F)
            clsDll.op(gOperationCode.WriteCommand, &HB0)
            clsDll.op(gOperationCode.WriteCommand, &H40 Or RegB0)
            clsDll.op(gOperationCode.CEHigh, 1)

            clsDll.op(gOperationCode.CEHigh, 0)
            clsDll.op(gOperationCode.WriteCommand, &HF)
            clsDll.op(gOperationCode.WriteCommand, &HB0)
            RegB = clsDll.Ip(gOperationCode.ReadData) And &HFF
            clsDll.op(gOperationCode.CEHigh, 1)
            If (RegB And &H40) > 0 Then Exit Do
            Threading.Thread.Sleep(10)
            If My.Computer.Clock.TickCount - tickcount > 2000 Then Exit Do
        Loop

        Dim ret As Integer = 0
        Dim n As Integer = 512 - 1
        ReDim buf(0 To n)
        ' A fixed 512-byte read from address 0 through ReadNand. The failure path fills buf the
        ' same way as ReadOtpPage, with the same overflow limits.
        Dim tmp As gRes = clsDll.ReadNand(buf, 0, 512, 512, ad, ret)
        If tmp <> gRes.GOOD Or (ret And ad) = 0 Then

            ReDim buf(0 To 512 - 1)
            buf(0) = CByte(ret)
            buf(1) = &HFF
            buf(2) = CInt(2 ^ adNo)
            buf(3) = &HFF
            Return False 'P386
        End If
        ReDim Preserve buf(0 To 512 - 1)

        'Exit from Enable Buffer Mode1
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(1)

        ' The 512 bytes are treated as sixteen 32-byte records: 16 candidate UID bytes followed by
        ' 16 bytes that must each be their bitwise complement. E.g. a uid byte &H3C paired with
        ' &HC3 gives &H3C Xor &HC3 = &HFF.
        ReDim uid(15)
        Dim buf2(15) As Byte
        ReDim Preserve buf(0 To 512 - 1)
        Dim j As Integer
        For j = 0 To 15 'Patch Winbond Peru hub2 bad block
            Array.Copy(buf, j * 32, uid, 0, 16)
            Array.Copy(buf, j * 32 + 16, buf2, 0, 16)
            ' k reaches 16 only when the inner For runs to completion without Exit For, meaning
            ' all 16 pairs matched. The first such record ends the outer loop, with uid holding
            ' it.
            Dim k As Integer = 0
            For k = 0 To 15
                If ((uid(k) Xor buf2(k)) <> &HFF) Then Exit For
            Next
            If k = 16 Then Exit For
        Next
        ' j is 16 only when the outer For ran to completion with no match. uid then takes the
        ' first record's 16 bytes and False is returned, while buf keeps all 512 bytes.
        If j = 16 Then
            Array.Copy(buf, 0, uid, 0, 16)
            Return False
        End If
        Return True
    End Function

    'XTX
    Friend Function ReadUid_ReadOtpCache(ByVal adNo As Integer, ByRef uid() As Byte, ByRef buf() As Byte, Optional ByVal RegB0 As Byte = 0) As Boolean
        Dim RegB As Byte

        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.SetMd, CInt(2 ^ adNo))

        'RESET
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(1)

        'WRITE ENABLE
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H6)
        clsDll.op(gOperationCode.CEHigh, 1)

        'A. Enable Buffer Mode 1
        'SET FEATURE 
        Dim tickcount As Integer = My.Computer.Clock.TickCount
        Do
            clsDll.op(gOperationCode.CEHigh, 0)
            clsDll.op(gOperationCode.WriteCommand, &H1F)
            clsDll.op(gOperationCode.WriteCommand, &HB0)
            clsDll.op(gOperationCode.WriteCommand, &H40 Or RegB0)
            clsDll.op(gOperationCode.CEHigh, 1)
            Threading.Thread.Sleep(1)

            clsDll.op(gOperationCode.CEHigh, 0)
            clsDll.op(gOperationCode.WriteCommand, &HF)
            clsDll.op(gOperationCode.WriteCommand, &HB0)
            RegB = clsDll.Ip(gOperationCode.ReadData) And &HFF
            clsDll.op(gOperationCode.CEHigh, 1)
            If (RegB And &H40) > 0 Then Exit Do
            Threading.Thread.Sleep(10)
            If My.Computer.Clock.TickCount - tickcount > 2000 Then Exit Do
        Loop


        'B. Transfer Data from Cell to Cache
        'PAGE READ
        clsDll.op(gOperationCode.CEHigh, 0)
        ' Page read at row bytes 0, 0, 6, unlike ReadOtpCache's 0, 0, 0, followed by only a 1 ms
        ' pause.
        clsDll.op(gOperationCode.WriteCommand, &H13)
        clsDll.op(gOperationCode.WriteCommand, 0)
        clsDll.op(gOperationCode.WriteCommand, 0)
        clsDll.op(gOperationCode.WriteCommand, 6)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(1)

        ' A single B0 read whose value is not tested. There is no C0 poll before the cache read.
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HF)
        clsDll.op(gOperationCode.WriteCommand, &HB0)
        RegB = clsDll.Ip(gOperationCode.ReadData) And &HFF
        clsDll.op(gOperationCode.CEHigh, 1)

        'D. Use Buffer Read to read data from cache
        Dim n As Integer = 512 - 1
        ReDim buf(0 To n)
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HB)
        clsDll.op(gOperationCode.WriteCommand, 0)
        clsDll.op(gOperationCode.WriteCommand, 0)
        clsDll.op(gOperationCode.WriteCommand, 0)
        For i As Integer = 0 To n
            buf(i) = clsDll.Ip(gOperationCode.ReadData) And &HFF
        Next
        clsDll.op(gOperationCode.CEHigh, 1)

        'Exit from Enable Buffer Mode 1
        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(1)

        ReDim uid(15)
        Dim buf2(15) As Byte
        ReDim Preserve buf(0 To 512 - 1)
        Dim j As Integer
        ' Same 32-byte record scan as ReadUid_ReadOtpPage. The first record whose second half is
        ' the byte-wise complement of its first half supplies uid; otherwise uid takes buf(0) to
        ' buf(15) and False is returned.
        For j = 0 To 15 'Patch Winbond Peru hub2 bad block
            Array.Copy(buf, j * 32, uid, 0, 16)
            Array.Copy(buf, j * 32 + 16, buf2, 0, 16)
            Dim k As Integer = 0
            For k = 0 To 15
                If ((uid(k) Xor buf2(k)) <> &HFF) Then Exit For
            Next
            If k = 16 Then Exit For
        Next
        If j = 16 Then
            Array.Copy(buf, 0, uid, 0, 16)
            Return False
        End If
        Return True
    End Function

    'WINBOND
    Friend Function ReadId_w9Fr00(ByVal adno As Integer, ByRef idm As String, ByRef idv As String) As Boolean
        ' Each ReadId method resets, write-enables, sends &H9F, then fills idm with one byte and
        ' idv with three bytes, each formatted by ModuleCommon.Hex00 and concatenated. The
        ' variants differ in what is sent or skipped after &H9F and in the order the bytes land.
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.SetMd, CInt(2 ^ adno))

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H6)
        clsDll.op(gOperationCode.CEHigh, 1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H9F)
        ' The first reply byte is read and dropped; the next one becomes idm.
        clsDll.Ip(gOperationCode.ReadData)
        idm = ModuleCommon.Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)
        idv = ModuleCommon.Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)
        idv += ModuleCommon.Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)
        idv += ModuleCommon.Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Return True
    End Function
    Friend Function ReadId_w9Fw00(ByVal adno As Integer, ByRef idm As String, ByRef idv As String) As Boolean
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.SetMd, CInt(2 ^ adno))

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H6)
        clsDll.op(gOperationCode.CEHigh, 1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H9F)
        ' A zero address byte replaces the dropped read of the variant above, so the first reply
        ' byte is idm.
        clsDll.op(gOperationCode.WriteAddress, 0)
        idm = ModuleCommon.Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)
        idv = ModuleCommon.Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)
        idv += ModuleCommon.Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)
        idv += ModuleCommon.Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Return True
    End Function
    Friend Function ReadId_w9Fr3B(ByVal adno As Integer, ByRef idm As String, ByRef idv As String) As Boolean
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.SetMd, CInt(2 ^ adno))

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H6)
        clsDll.op(gOperationCode.CEHigh, 1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H9F)
        ' Nothing is sent or dropped after &H9F; the first reply byte is idm.
        idm = ModuleCommon.Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)
        idv = ModuleCommon.Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)
        idv += ModuleCommon.Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)
        idv += ModuleCommon.Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Return True
    End Function
    Friend Function ReadId_w9Fw01(ByVal adno As Integer, ByRef idm As String, ByRef idv As String) As Boolean
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.SetMd, CInt(2 ^ adno))

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H6)
        clsDll.op(gOperationCode.CEHigh, 1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H9F)
        ' Address byte 1 is sent. The first reply byte starts idv and the second is idm, so idv
        ' ends up as bytes one, three and four in that order.
        clsDll.op(gOperationCode.WriteAddress, &H1)
        idv = ModuleCommon.Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)
        idm = ModuleCommon.Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)
        idv += ModuleCommon.Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)
        idv += ModuleCommon.Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Return True
    End Function
    Friend Function ReadId_w9Fw01r00(ByVal adno As Integer, ByRef idm As String, ByRef idv As String) As Boolean
        clsDll.op(gOperationCode.CEHigh, 1)
        clsDll.op(gOperationCode.SetMd, CInt(2 ^ adno))

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &HFF)
        clsDll.op(gOperationCode.CEHigh, 1)
        Threading.Thread.Sleep(1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H6)
        clsDll.op(gOperationCode.CEHigh, 1)

        clsDll.op(gOperationCode.CEHigh, 0)
        clsDll.op(gOperationCode.WriteCommand, &H9F)
        ' Address byte 1, then one reply byte is dropped. idv takes the second, fourth and fifth
        ' bytes read, and idm takes the third.
        clsDll.op(gOperationCode.WriteAddress, &H1)
        clsDll.Ip(gOperationCode.ReadData)
        idv = ModuleCommon.Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)
        idm = ModuleCommon.Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)
        idv += ModuleCommon.Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)
        idv += ModuleCommon.Hex00(clsDll.Ip(gOperationCode.ReadData) And &HFF)

        clsDll.op(gOperationCode.CEHigh, 1)
        ' Returns True in every case; idm and idv hold the raw bytes without any check.
        Return True
    End Function

    Friend Function EmmcWriteExtCsd(ByVal a As Integer, ByVal v As Integer) As gRes
        ' Starts as bad but is replaced by the result of clsDll.EmmcWriteExtCsd, so the method
        ' returns whatever that call reports.
        Dim ret As gRes = gRes.bad
        ret = clsDll.EmmcWriteExtCsd(a, v)
        Return ret
    End Function

End Class
