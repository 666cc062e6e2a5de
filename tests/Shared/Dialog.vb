Imports UP2013Module.ModuleDLL

''' <summary>
''' Opens the FormSetting of the part this test project references as the host does, then plays
''' the operator: runs the steps one by one once the form is up, and answers each message box that
''' opens with Answer, as a click on its button would.
''' </summary>
Public Class Dialog
    Public Dev As gDeviceStructure = Example.Host.LoadDevice(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "devices.txt"), "W25N01GV-64")
    Public Opt As gOptionStructure
    Public Form As Form
    Public Boxes As New List(Of String)
    Public Answer As DialogResult = DialogResult.OK
    Public IniFile As String
    Private steps As Queue(Of Action(Of Dialog))

    Public Sub New(showType As String, Optional hostOpt As Object = Nothing, Optional hostDev As Object = Nothing)
        If hostDev IsNot Nothing Then Dev = hostDev
        Dim work As String = Path.Combine(Path.GetTempPath(), "galnevia-test-" & Guid.NewGuid().ToString("N"))
        Opt = If(hostOpt, Example.Host.MakeOpt("GALNEVIA", work, Dev))
        IniFile = Path.Combine(gcBasePath, "INI", "GALNEVIA.ini")
        Dim f As Object = New GALNEVIA.FormSetting()
        f.Opt = Opt
        f.Dev = Dev
        f.ShowType = showType
        f.Language = Opt.Language
        Form = f
    End Sub

    Public Function Find(Of T As Control)(name As String) As T
        Return CType(Form.Controls.Find(name, True)(0), T)
    End Function

    Public Sub Click(name As String)
        Find(Of Button)(name).PerformClick()
    End Sub

    ''' <summary>Shows the form modally and runs the steps; returns when it has closed (at the latest after the steps, by its [X]).</summary>
    Public Sub Run(ParamArray actions() As Action(Of Dialog))
        steps = New Queue(Of Action(Of Dialog))(actions)
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim box As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(o) o IsNot Form AndAlso o.Visible AndAlso o.Modal)
                               If box IsNot Nothing Then
                                   Boxes.Add(String.Join(vbLf, Texts(box)))
                                   box.DialogResult = Answer
                               ElseIf Not Form.Visible Then
                               ElseIf steps.Count > 0 Then
                                   ' Run outside the tick, so the timer goes on while the step waits in a message box.
                                   Dim stepNow As Action(Of Dialog) = steps.Dequeue()
                                   Form.BeginInvoke(New Action(Sub() stepNow(Me)))
                               Else
                                   Form.Close()
                               End If
                           End Sub
        t.Start()
        Form.ShowDialog()
        t.Stop()
    End Sub

    Private Shared Function Texts(c As Control) As IEnumerable(Of String)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) If(TypeOf x Is TextBox, {x.Text}, Texts(x)))
    End Function

    Public ReadOnly Property Ok As Boolean
        Get
            Return CType(Form, Object).Ok
        End Get
    End Property
End Class
