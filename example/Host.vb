' Example host: does the part of the programmer's host program (which can't be had) that starts a
' plug-in: device from the device list, options, buffer, ClassApp or FormSetting, reports.
'   Example.exe <GALNEVIA.dll of a part> <job[+job…] | Setting [show type]> [data file]
Imports System.Reflection
Imports UP2013Module.ModuleDLL

Public Module Host

    ''' <summary>The device named by GALNEVIA_DEVICE (or the list's first) from the list in GALNEVIA_DEVICES (or devices.txt beside the example), with Md sockets.</summary>
    Public Function LoadDevice(Optional listFile As String = Nothing, Optional name As String = Nothing) As gDeviceStructure
        If listFile Is Nothing Then listFile = If(Environment.GetEnvironmentVariable("GALNEVIA_DEVICES"), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "devices.txt"))
        If name Is Nothing Then name = Environment.GetEnvironmentVariable("GALNEVIA_DEVICE")
        For Each line As String In File.ReadAllLines(listFile)
            If line.Trim() = "" OrElse line.StartsWith("#") Then Continue For
            Dim f() As String = line.Split(","c)
            If name <> "" AndAlso f(1) <> name Then Continue For
            Dim d As New gDeviceStructure
            d.Manu = f(0) : d.Device = f(1) : d.Types = f(2) : d.IdManuNand = f(3) : d.IdDevNand = f(4) : d.BlockFormat = f(5)
            d.IdManuNor = "" : d.IdDevNor = "" : d.Adapter = ""
            Dim main As Integer = CInt(f(6)), spare As Integer = CInt(f(7)), pages As Integer = CInt(f(8)), blocks As Integer = CInt(f(9))
            d.Md = CInt(f(10))
            d.BwNand = {8} : d.BwNor = {8}
            d.SizeNandMain = {main} : d.SizeNandSpare = {spare} : d.SizeNandPage = {main + spare}
            d.SizeNandBlock = {(main + spare) * pages} : d.SizeNandBlockSum = {blocks}
            d.SizeNand = {CLng(main + spare) * pages * blocks} : d.SizeNor = {0}
            Return d
        Next
        Throw New ArgumentException("device " & name & " is not in " & listFile)
    End Function

    ''' <summary>The options the host hands a plug-in, with gcBasePath set to workDir and its INI, BUF and LOG folders made.</summary>
    Public Function MakeOpt(appName As String, workDir As String, dev As gDeviceStructure, Optional dataFile As String = "") As gOptionStructure
        gcBasePath = workDir
        For Each d As String In {"INI", "BUF", "LOG"}
            Directory.CreateDirectory(Path.Combine(workDir, d))
        Next
        Dim o As New gOptionStructure
        o.AppName = appName : o.AppId = 0 : o.MdNc = New Integer(7) {} : o.Language = "English"
        o.BufferPath = workDir & "\BUF" : o.LogPath = workDir & "\LOG"
        o.ProjectName = "" : o.ImageName = Path.GetFileName(dataFile) : o.ChecksumAlgo = "SUM" : o.MbVer = ""
        o.FileName = New String(dev.SizeNand.Length - 1) {} : o.FileName(0) = dataFile
        o.ChecksumValue = New String(8) {}
        o.SelectArea = Enumerable.Repeat(True, 5).ToArray()
        o.PulseNand = 10 : o.TimeOutNand = 3000 : o.PulseNor = 10 : o.TimeOutNor = 3000 : o.TimeEraseNand = 10
        o.CheckTouch = True : o.StartByWaitTimes = 0
        Return o
    End Function

    ''' <summary>Turns the data file into the buffer the plug-in reads: Buffer0.buf, pages of main and spare bytes with the file's bytes in the main areas and FF elsewhere, in whole blocks, and Buffer0.par.</summary>
    Public Sub MakeBuffer(dataFile As String, opt As gOptionStructure, dev As gDeviceStructure)
        Dim data() As Byte = File.ReadAllBytes(dataFile)
        Dim main As Integer = dev.SizeNandMain(0), page As Integer = dev.SizeNandPage(0), block As Integer = dev.SizeNandBlock(0)
        Dim pages As Integer = Math.Max(1, (data.Length + main - 1) \ main)
        Dim size As Long = ((CLng(pages) * page + block - 1) \ block) * block
        Dim buf() As Byte = Enumerable.Repeat(CByte(&HFF), CInt(size)).ToArray()
        For p As Integer = 0 To pages - 1
            Array.Copy(data, p * main, buf, p * page, Math.Min(main, data.Length - p * main))
        Next
        Dim sum As Long = buf.Sum(Function(b) CLng(b))
        File.WriteAllBytes(opt.BufferPath & "\Buffer0.buf", buf)
        File.WriteAllLines(opt.BufferPath & "\Buffer0.par", {dev.Manu & "," & dev.Device & ",File," & "1," & Hex(sum), "0,0,0," & Hex(size) & "," & Hex(sum)})
    End Sub

    ''' <summary>Subscribes handler to the event of a plug-in object (its delegate type is the plug-in's own).</summary>
    Public Sub Subscribe(target As Object, eventName As String, handler As Action(Of String))
        Dim ev As EventInfo = target.GetType().GetEvent(eventName)
        ev.AddEventHandler(target, [Delegate].CreateDelegate(ev.EventHandlerType, handler.Target, handler.Method))
    End Sub

    ''' <summary>Creates the part's ClassApp as the host does: Dev, Opt, GetAppIni, GetDat, reports to report.</summary>
    Public Function CreateApp(asm As Assembly, dev As gDeviceStructure, opt As gOptionStructure, report As Action(Of String)) As Object
        Dim app As Object = asm.CreateInstance("GALNEVIA.ClassApp")
        Subscribe(app, "ReportApp", report)
        app.Dev = dev
        app.Opt = opt
        app.GetAppIni(True)
        app.GetDat(True)
        Return app
    End Function

    Public Function Main(args() As String) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: Example.exe <GALNEVIA.dll> <job[+job...] | Setting [show type]> [data file]")
            Return 2
        End If
        Dim asm As Assembly = Assembly.LoadFrom(Path.GetFullPath(args(0)))
        Dim dev As gDeviceStructure = LoadDevice()
        Dim work As String = If(Environment.GetEnvironmentVariable("GALNEVIA_WORK"), Path.Combine(Path.GetTempPath(), "galnevia-" & asm.GetName().Name))
        Dim dataFile As String = If(args.Length > 2 AndAlso args(1) <> "Setting", Path.GetFullPath(args(2)), "")
        Dim opt As gOptionStructure = MakeOpt(asm.GetName().Name, work, dev, dataFile)
        If dataFile <> "" Then MakeBuffer(dataFile, opt, dev)
        Dim report As Action(Of String) = Sub(rep) Console.WriteLine(rep)

        If args(1) = "Setting" Then
            Dim form As Object = asm.CreateInstance("GALNEVIA.FormSetting")
            Subscribe(form, "ReportApp", report)
            form.Opt = opt
            form.Dev = dev
            form.ShowType = If(args.Length > 2, args(2), "Setting")
            form.Language = opt.Language
            form.ShowDialog()
            Console.WriteLine("Ok=" & form.Ok & " ProNo=" & form.ProNo)
            Return 0
        End If

        Dim app As Object = CreateApp(asm, dev, opt, report)
        If args(1) = "MassProgram" Then
            Dim t As New Threading.Thread(Sub() app.ThreadDowork("MassProgram"))
            t.Start()
            Console.ReadLine()
            app.Cancel = True
            t.Join()
        Else
            ' Jobs joined by "+" run one after the other on the same chips, e.g. ProgramFlash+VerifyFlash.
            For Each job As String In args(1).Split("+"c)
                app.ThreadDowork(job)
            Next
        End If
        Return 0
    End Function

End Module
