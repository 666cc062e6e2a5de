Imports UP2013DLL
Imports UP2013Module.ModuleDLL

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Runs a job of the part the test project references through its ClassApp as the example host does, on a 16-block chip in two sockets.</summary>
Public Class Part
    Public Dev As gDeviceStructure = Example.Host.LoadDevice(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "devices.txt"), "W25N01GV-64")
    Public Opt As gOptionStructure
    Public Reports As New List(Of String)
    Public App As Object

    Public Work As String = Path.Combine(Path.GetTempPath(), "galnevia-test-" & Guid.NewGuid().ToString("N"))

    ''' <summary>With a show type, the settings dialog of that type is first confirmed with [Ok], as the host has the operator do before a job.</summary>
    Public Sub New(Optional setting As String = Nothing, Optional dataFile As Byte() = Nothing, Optional device As String = Nothing)
        If device IsNot Nothing Then Dev = Example.Host.LoadDevice(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "devices.txt"), device)
        Opt = Example.Host.MakeOpt("GALNEVIA", Work, Dev)
        ClassDll.Sockets = Nothing : ClassDll.EmptyMask = 0
        If dataFile IsNot Nothing Then
            File.WriteAllBytes(Path.Combine(Work, "data.bin"), dataFile)
            Example.Host.MakeBuffer(Path.Combine(Work, "data.bin"), Opt, Dev)
        End If
        If setting IsNot Nothing Then
            Dim d As New Dialog(setting, Opt, Dev)
            d.Run(Sub(x) x.Click("ButtonOk"))
        End If
        App = Example.Host.CreateApp(GetType(GALNEVIA.ClassApp).Assembly, Dev, Opt, AddressOf Add)
    End Sub

    Private Sub Add(r As String)
        SyncLock Reports
            Reports.Add(r)
        End SyncLock
    End Sub

    Public Function Run(job As String) As List(Of String)
        Reports.Clear()
        App.ThreadDowork(job)
        Return Reports
    End Function

    ''' <summary>The socket results of the last report: 1 passed, 0 failed.</summary>
    Public Function Results() As Integer()
        Return Reports.Last().Split({"//"}, StringSplitOptions.None)(2).Split({"++"}, StringSplitOptions.None).Select(Function(s) CInt(s)).ToArray()
    End Function

    ''' <summary>The main bytes of a page of the chip in a socket.</summary>
    Public Shared Function Main(socket As Integer, page As Integer) As Byte()
        Return ClassDll.Sockets(socket).Page(page, False).Take(2048).ToArray()
    End Function

    Public Function Said(text As String) As Boolean
        Return Reports.Any(Function(r) r.Contains(text))
    End Function
End Class

