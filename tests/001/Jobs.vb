Imports UP2013DLL

Public Class JobTests
    ''' <summary>
    ''' Byte i is (7i + i\256) And 255, so byte 1 is 7 and byte 256 is 1, and successive 256-byte
    ''' runs don't repeat. The 20000 bytes fill pages 0 to 8 whole and 1568 bytes of page 9, so page
    ''' 8 is the last full page.
    ''' </summary>
    Private Shared ReadOnly Data As Byte() = Enumerable.Range(0, 20000).Select(Function(i) CByte((i * 7 + i \ 256) And &HFF)).ToArray()

    ''' <summary>Writes distinct bytes into the main area of every page of the chip in a socket.</summary>
    Private Shared Sub Fill(socket As Integer)
        Dim c As SpiNandChip = ClassDll.Sockets(socket)
        ' Page p holds p And &H7F in each main byte: page 8 holds 8s, page 16 holds 16s, and page
        ' 128 repeats page 0.
        For p As Integer = 0 To c.Blocks * c.PagesPerBlock - 1
            c.Program(p, Enumerable.Repeat(CByte(p And &H7F), 2048).ToArray(), 0)
        Next
    End Sub

    <Fact>
    Public Sub CheckIdFindsTheChipsOfTheSelectedDevice()
        Dim p As New Part()
        p.Run("CheckId")
        Assert.True(p.Said("Readed correct device MID=EF, DID=AA21"))
        ' Results come per socket in order, 1 for pass and 0 for fail; only the first two are
        ' compared.
        Assert.Equal({1, 1}, p.Results().Take(2).ToArray())
    End Sub

    <Fact>
    Public Sub CheckIdFailsASocketWhoseChipHasAnotherId()
        Dim p As New Part()
        ' Only the second chip now answers with an ID other than EF AA21.
        ClassDll.Sockets(1).Id = {&HC8, &HF1, &H0}
        p.Run("CheckId")
        Assert.Equal({1, 0}, p.Results().Take(2).ToArray())
    End Sub

    <Fact>
    Public Sub ReadFlashReadsTheChosenSocketIntoTheBufferSkippingABadBlock()
        Dim p As New Part("ReadFlash")
        Fill(0)
        ClassDll.Sockets(0).MarkBad(3, 2048)
        p.Run("ReadFlash")
        Assert.True(p.Said("ReadComplete"))
        Dim buf() As Byte = File.ReadAllBytes(Path.Combine(p.Work, "BUF", "Buffer0.buf"))
        ' Block 3 is bad, so the buffer's fourth block holds block 4 (pages 16 to 19).
        Assert.Equal(Part.Main(0, 8), buf.Skip(2 * 4 * 2112).Take(2048).ToArray())
        Assert.Equal(Part.Main(0, 16), buf.Skip(3 * 4 * 2112).Take(2048).ToArray())
        ' The skipped block leaves no gap, so the buffer holds 63 blocks of four 2112-byte pages
        ' (2048 main plus 64 spare), which is 532,224 bytes.
        Assert.Equal(63 * 4 * 2112, buf.Length)
    End Sub

    <Fact>
    Public Sub EraseFlashLeavesEveryBlockErased()
        Dim p As New Part()
        Fill(0) : Fill(1)
        p.Run("EraseFlash")
        Assert.Equal({1, 1}, p.Results().Take(2).ToArray())
        ' An erased page is expected to be Nothing in each chip's Data, not a run of 0xFF bytes.
        Assert.All(ClassDll.Sockets, Sub(c) Assert.All(c.Data, Sub(b) Assert.Null(b)))
    End Sub

    <Fact>
    Public Sub BlankFlashFailsTheSocketWhoseChipHoldsData()
        Dim p As New Part()
        ClassDll.Sockets(1).Program(5, {0}, 0)
        p.Run("BlankFlash")
        Assert.Equal({1, 0}, p.Results().Take(2).ToArray())
    End Sub

    <Fact>
    Public Sub ProgramFlashWritesTheDataFileIntoTheMainAreas()
        Dim p As New Part(dataFile:=Data)
        p.Run("ProgramFlash")
        Assert.Equal({1, 1}, p.Results().Take(2).ToArray())
        Assert.Equal(Data.Take(2048), Part.Main(1, 0))
        Assert.Equal(Data.Skip(8 * 2048).Take(2048), Part.Main(1, 8))
    End Sub

    <Fact>
    Public Sub VerifyFlashFailsTheSocketWithOneChangedByte()
        Dim p As New Part(dataFile:=Data)
        p.Run("AutoProgram")
        ' Offset 100 of page 3 is data byte 6244, which holds 212, so writing 0 there changes it.
        ClassDll.Sockets(0).Program(3, {&H0}, 100)
        p.Run("VerifyFlash")
        Assert.Equal({0, 1}, p.Results().Take(2).ToArray())
    End Sub

    <Fact>
    Public Sub AutoProgramWritesTheDataAndTheOtpKeyDigest()
        Dim p As New Part(dataFile:=Data)
        p.Run("AutoProgram")
        Assert.True(p.Said("ProgramComplete (#1=OK, #2=OK)"))
        Assert.Equal(Data.Take(2048), Part.Main(0, 0))
        ClassDll.Sockets(0).B0 = &H40
        Assert.NotEqual(&HFF, ClassDll.Sockets(0).Page(0, False)(0))
    End Sub

    <Fact>
    Public Sub MassProgramProgramsFreshChipsCycleAfterCycleUntilCancel()
        Dim p As New Part(dataFile:=Data)
        ' MassProgram returns only after a cancel, so it runs on its own thread while this one
        ' polls every 100 ms, for at most 60 seconds, until two complete cycles have been
        ' reported.
        Dim t As New Threading.Thread(Sub() p.Run("MassProgram"))
        t.Start()
        Dim until As Date = Now.AddSeconds(60)
        Do While p.Reports.Where(Function(r) r.Contains("ProgramComplete (#1=OK, #2=OK)")).Count < 2 AndAlso Now < until
            Threading.Thread.Sleep(100)
        Loop
        p.App.Cancel = True
        Assert.True(t.Join(30000))
        Assert.True(p.Said("User Cancel"))
        Assert.True(p.Reports.Where(Function(r) r.Contains("ProgramComplete (#1=OK, #2=OK)")).Count >= 2)
    End Sub
End Class
