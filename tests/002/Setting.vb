''' <summary>
''' Drives the settings form through Dialog, which shows it modally and plays each step lambda in
''' turn. The tests then check what Ok reports, whether the form stayed open, which message boxes
''' appeared and what was written to the INI file. Each test builds a fresh Dialog, so no form state
''' carries between them.
''' </summary>
Public Class SettingTests
    <Fact>
    Public Sub OkWritesAChangedValueToTheIniFile()
        Dim d As New Dialog("AutoProgram")
        d.Run(Sub(x) x.Find(Of ComboBox)("ComboBadBlockMaxCound").Text = "5",
              Sub(x) x.Find(Of ComboBox)("ComboBadBlockMarkValue").Text = "10",
              Sub(x) x.Click("ButtonOk"))
        Assert.True(d.Ok)
        Assert.Contains("BadBlockMaxCound=5", File.ReadAllLines(d.IniFile))
        ' The mark value is shown and typed in hex.
        Assert.Contains("BadBlockMarkValue=16", File.ReadAllLines(d.IniFile))
    End Sub

    <Fact>
    Public Sub ARefusedValueKeepsTheFormOpenAndWritesNothing()
        ' Too many bad blocks, and an empty field, which is refused rather than read as 0.
        For Each change As Action(Of Dialog) In {
                Sub(x As Dialog)
                    x.Find(Of CheckBox)("CheckBoxStopByBadBlockCount").Checked = True
                    x.Find(Of ComboBox)("ComboBadBlockMaxCound").Text = "100"
                End Sub,
                Sub(x As Dialog) x.Find(Of ComboBox)("ComboUserBlockStart").Text = ""}
            Dim d As New Dialog("AutoProgram")
            Dim stillOpen As Boolean
            ' The third step runs only while the form is still visible, so if Ok closed the form,
            ' stillOpen stays False and the assertion fails.
            d.Run(change, Sub(x) x.Click("ButtonOk"), Sub(x) stillOpen = x.Form.Visible)
            Assert.True(stillOpen)
            Assert.False(d.Ok)
            Assert.Contains(d.Boxes, Function(b) b.Contains("设置错误在"))
            Assert.False(File.Exists(d.IniFile))
        Next
    End Sub

    <Fact>
    Public Sub CancelClosesWithoutWriting()
        Dim d As New Dialog("AutoProgram")
        ' A value is changed before Cancel so the test shows the edit is discarded, not merely
        ' never made.
        d.Run(Sub(x) x.Find(Of ComboBox)("ComboBadBlockMaxCound").Text = "5", Sub(x) x.Click("ButtonCancel"))
        Assert.False(d.Ok)
        Assert.False(d.Form.Visible)
        Assert.False(File.Exists(d.IniFile))
    End Sub

    <Fact>
    Public Sub ReProgramSettingChoosesEraseBeforeProgram()
        Dim d As New Dialog("AutoProgram")
        ' New program setting is clicked first, so the INI must show the re-program choice
        ' overriding it.
        d.Run(Sub(x) x.Click("ButtonNewProgramSetting"), Sub(x) x.Click("ButtonReProgramSetting"), Sub(x) x.Click("ButtonOk"))
        Dim ini() As String = File.ReadAllLines(d.IniFile)
        Assert.Contains("Blank=False", ini)
        Assert.Contains("EraseAll=True", ini)
        Assert.Contains("EraseCheckBadBlock=True", ini)
        Assert.Contains("Program=True", ini)
        Assert.Contains("Verify=True", ini)
    End Sub
End Class
