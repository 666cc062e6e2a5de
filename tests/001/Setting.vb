''' <summary>
''' Drives the AutoProgram settings dialog through a sequence of steps passed to Dialog.Run, each
''' acting on the open form, then checks the Ok flag, whether the form is still visible, the message
''' boxes collected in Boxes, and the INI file. An accepted OK writes the typed values to the file,
''' with the bad-block mark value turned from hex into decimal. A refused value or an empty block
''' field shows the setting error, keeps the form open and leaves the file as it was. Cancel closes
''' without writing, and Default puts back the device's values.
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
    Public Sub ARefusedValueKeepsTheFormOpenAndTheFileUnchanged()
        Dim d As New Dialog("AutoProgram")
        Dim before As String = Nothing, stillOpen As Boolean
        d.Answer = DialogResult.Cancel
        ' The file is read in the first step, before any change, and an absent file counts as
        ' empty text, so the final comparison holds whether or not the file existed.
        d.Run(Sub(x) before = If(File.Exists(x.IniFile), File.ReadAllText(x.IniFile), ""),
              Sub(x) x.Find(Of ComboBox)("ComboBadBlockMaxCound").Text = "100",
              Sub(x) x.Click("ButtonOk"),
              Sub(x) stillOpen = x.Form.Visible)
        Assert.True(stillOpen)
        Assert.False(d.Ok)
        Assert.Contains(d.Boxes, Function(b) b.Contains("设置错误在"))
        Assert.Equal(before, If(File.Exists(d.IniFile), File.ReadAllText(d.IniFile), ""))
    End Sub

    <Fact>
    Public Sub AnEmptyBlockFieldIsRefusedWithTheSettingError()
        ' An empty good-block end, and an empty count: neither is read as a number.
        For Each change As Action(Of Dialog) In {
                Sub(x As Dialog)
                    x.Find(Of CheckBox)("CheckBoxStopByGoodBlocks").Checked = True
                    x.Find(Of ComboBox)("ComboGoodBlockEnd").Text = ""
                End Sub,
                Sub(x As Dialog) x.Find(Of ComboBox)("ComboBadBlockMaxCound").Text = ""}
            Dim d As New Dialog("AutoProgram")
            Dim stillOpen As Boolean
            d.Answer = DialogResult.Cancel
            d.Run(change, Sub(x) x.Click("ButtonOk"), Sub(x) stillOpen = x.Form.Visible)
            Assert.True(stillOpen)
            Assert.False(d.Ok)
            Assert.Contains(d.Boxes, Function(b) b.Contains("设置错误在"))
        Next
    End Sub

    <Fact>
    Public Sub CancelClosesWithoutWriting()
        Dim d As New Dialog("AutoProgram")
        d.Run(Sub(x) x.Find(Of ComboBox)("ComboBadBlockMaxCound").Text = "5", Sub(x) x.Click("ButtonCancel"))
        Assert.False(d.Ok)
        Assert.False(d.Form.Visible)
        Assert.DoesNotContain("BadBlockMaxCound=5", If(File.Exists(d.IniFile), File.ReadAllLines(d.IniFile), {}))
    End Sub

    <Fact>
    Public Sub DefaultRestoresTheDeviceDefaults()
        Dim d As New Dialog("AutoProgram")
        Dim shown As String = Nothing
        ' The field is set to 5 first, so reading 20 back can only come from ButtonDefault.
        d.Run(Sub(x) x.Find(Of ComboBox)("ComboBadBlockMaxCound").Text = "5",
              Sub(x) x.Click("ButtonDefault"),
              Sub(x) shown = x.Find(Of ComboBox)("ComboBadBlockMaxCound").Text)
        ' BlockFormat 1/528+20 of the device gives 20.
        Assert.Equal("20", shown)
    End Sub
End Class
