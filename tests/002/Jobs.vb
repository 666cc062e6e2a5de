Imports UP2013DLL

Public Class JobTests
    Private Shared ReadOnly Data As Byte() = Enumerable.Range(0, 20000).Select(Function(i) CByte((i * 7 + i \ 256) And &HFF)).ToArray()

    <Fact>
    Public Sub CheckIdFindsTheChipsOfTheSelectedDevice()
        Dim p As New Part()
        p.Run("CheckId")
        ' This suite expects the ID report in Chinese, with an h after the maker ID EF.
        Assert.True(p.Said("器件ID正确, MID=EFh, DID=AA21"))
        Assert.Equal({1, 1}, p.Results().Take(2).ToArray())
    End Sub

    <Fact>
    Public Sub CheckIdFailsASocketWhoseChipHasAnotherId()
        Dim p As New Part()
        ClassDll.Sockets(0).Id = {&HC8, &HF1, &H0}
        p.Run("CheckId")
        Assert.Equal({0, 1}, p.Results().Take(2).ToArray())
    End Sub

    <Fact>
    Public Sub ReadFlashReadsTheChosenSocketIntoTheBuffer()
        Dim p As New Part("ReadFlash")
        ClassDll.Sockets(0).Program(6, Enumerable.Repeat(CByte(&H5A), 2048).ToArray(), 0)
        p.Run("ReadFlash")
        Assert.True(p.Said("ReadComplete"))
        Dim buf() As Byte = File.ReadAllBytes(Path.Combine(p.Work, "BUF", "Buffer0.buf"))
        ' No block is bad, so page 6 is record 6 of the buffer; each record is 2112 bytes long, so
        ' its main bytes start at 12672.
        Assert.Equal(Part.Main(0, 6), buf.Skip(6 * 2112).Take(2048).ToArray())
    End Sub

    <Fact>
    Public Sub EraseFlashLeavesEveryBlockErased()
        Dim p As New Part()
        ' Before the erase, one page on each chip holds data (page 9 on the first, page 200 on the
        ' second), so neither chip starts blank.
        ClassDll.Sockets(0).Program(9, {1, 2, 3}, 0) : ClassDll.Sockets(1).Program(200, {1, 2, 3}, 0)
        p.Run("EraseFlash")
        Assert.Equal({1, 1}, p.Results().Take(2).ToArray())
        Assert.All(ClassDll.Sockets, Sub(c) Assert.All(c.Data, Sub(b) Assert.Null(b)))
    End Sub

    <Fact>
    Public Sub BlankFlashPassesBlankChips()
        Dim p As New Part()
        p.Run("BlankFlash")
        Assert.True(p.Said("Blank CheckComplete: #1=OK, #2=OK"))
    End Sub

    <Fact>
    Public Sub ProgramFlashWritesTheDataFileIntoTheMainAreas()
        Dim p As New Part(dataFile:=Data)
        p.Run("ProgramFlash")
        Assert.Equal({1, 1}, p.Results().Take(2).ToArray())
        ' Page 8 is the last page that the 20000-byte data file fills whole.
        Assert.Equal(Data.Skip(8 * 2048).Take(2048), Part.Main(0, 8))
    End Sub

    <Fact>
    Public Sub VerifyFlashFailsTheSocketWithOneChangedByte()
        Dim p As New Part(dataFile:=Data)
        p.Run("ProgramFlash")
        ' Offset 7 of page 2 is data byte 4103, which holds 65, so writing 0 there changes the
        ' second chip only.
        ClassDll.Sockets(1).Program(2, {&H0}, 7)
        p.Run("VerifyFlash")
        Assert.Equal({1, 0}, p.Results().Take(2).ToArray())
    End Sub

    <Fact>
    Public Sub AutoProgramRunsTheFlowOfTheSettings()
        Dim p As New Part(dataFile:=Data)
        p.Run("AutoProgram")
        ' Reports here use the colon form ": #1=OK, #2=OK", and the mass-program loop below waits
        ' for this same text.
        Assert.True(p.Said("ProgramComplete: #1=OK, #2=OK"))
        Assert.Equal(Data.Take(2048), Part.Main(1, 0))
    End Sub

    <Fact>
    Public Sub MassProgramProgramsFreshChipsCycleAfterCycleUntilCancel()
        Dim p As New Part(dataFile:=Data)
        Dim t As New Threading.Thread(Sub() p.Run("MassProgram"))
        t.Start()
        Dim until As Date = Now.AddSeconds(60)
        Do While p.Reports.Where(Function(r) r.Contains("ProgramComplete: #1=OK, #2=OK")).Count < 2 AndAlso Now < until
            Threading.Thread.Sleep(100)
        Loop
        p.App.Cancel = True
        Assert.True(t.Join(30000))
        Assert.True(p.Said("User Cancel"))
        Assert.True(p.Reports.Where(Function(r) r.Contains("ProgramComplete: #1=OK, #2=OK")).Count >= 2)
    End Sub

    <Fact>
    Public Sub GvReportsTheVersionLine()
        Dim p As New Part()
        p.Run("gv")
        ' The last report must match this line exactly, including its slash-separated fields.
        Assert.Equal("0//gv//20230101", p.Reports.Last())
    End Sub

    <Fact>
    Public Sub WriteFlashLogicBadBlockMarksTheListedBlocks()
        Dim p As New Part(device:="W25N01GV")
        p.Run("WriteFlashLogicBadBlock")
        Assert.True(p.Said("OperateComplete"))
        ' The test addresses block b at page b * 64, so block 172 is page 11008 and block 771 is
        ' page 49344. Byte 2048, the first after the main area, must no longer read 0xFF.
        For Each b As Integer In {172, 192, 200, 400, 401, 771}
            Assert.NotEqual(&HFF, ClassDll.Sockets(0).Page(b * 64, False)(2048))
        Next
        ' Block 173 sits next to a listed block and must stay unmarked, so only the listed blocks
        ' may change.
        Assert.Equal(&HFF, ClassDll.Sockets(0).Page(173 * 64, False)(2048))
    End Sub

    <Fact>
    Public Sub TestMhfFillsTheBufferWithRandomMainDataAndScansIt()
        Dim p As New Part("ReadFlash")
        p.Run("TestMhf")
        Assert.Equal(1, p.Results()(0))
        Dim buf() As Byte = File.ReadAllBytes(Path.Combine(p.Work, "BUF", "Buffer0.buf"))
        ' 64 blocks of four 2112-byte pages make 540,672 bytes.
        Assert.Equal(64 * 4 * 2112, buf.Length)
        ' The main bytes of a block's first page are random; the rest of the block stays 0.
        Assert.True(buf.Take(2048).Distinct().Count() > 100)
        ' This covers the 64 spare bytes of page 0 and the three pages after it: 6400 bytes.
        Assert.All(buf.Skip(2048).Take(4 * 2112 - 2048), Sub(b) Assert.Equal(0, b))
        Assert.Equal(65, File.ReadAllLines(Path.Combine(p.Work, "BUF", "buffer0.par")).Length)
    End Sub
End Class
