''' <summary>
''' Text and hex helpers that ClassFlash, ClassSpiNand, ModuleApp and FormSetting of both parts
''' call (as ModuleCommon.X or unqualified).
''' </summary>
Module ModuleCommon

    ''' <summary>Hex of v with at least two digits, e.g. 5 gives "05".</summary>
    Friend Function Hex00(ByVal v As Object) As String
        Return AddPre00(Hex(v))
    End Function

    ''' <summary>Pads s with leading zeros to two characters, e.g. "7" gives "07".</summary>
    Friend Function AddPre00(ByVal s As String) As String
        Return s.PadLeft(2, "0"c)
    End Function

    ''' <summary>Hex of len bytes of buf from start (len 0 = to the end), two digits each, joined by sep.</summary>
    Friend Function HexALL(ByVal buf() As Byte, ByVal start As Integer, ByVal len As Integer, ByVal sep As String) As String
        Return ArrByteToStrHex(buf, sep, start, len, True, False)
    End Function

    ''' <summary>The value after "key=" in the lines of an INI file, or "0" when the key is missing.</summary>
    Friend Function GetS(ByVal key As String, ByVal s As String()) As String
        Dim iLoop As Integer, sp As String()
        If s Is Nothing Then Return "0"
        For iLoop = 0 To s.Length - 1
            If s(iLoop) Is Nothing Then Continue For
            sp = Split(s(iLoop), "=", 2)
            If sp.Length = 2 Then If key = sp(0) Then Return sp(1)
        Next
        Return "0"
    End Function

    ''' <summary>Lets digits and control keys through; any other key is dropped.</summary>
    Friend Function GetKeyCharNumeral(ByVal c As Char) As Char
        If Char.IsDigit(c) Or Char.IsControl(c) Then Return c
        Return Chr(0)
    End Function

    ''' <summary>Lets 0-9, A-F (a-f as upper case) and control keys through.</summary>
    Friend Function GetKeyCharHex90AF(ByVal c As Char) As Char
        c = Char.ToUpper(c)
        If Char.IsDigit(c) Or (c >= "A"c And c <= "F"c) Or Char.IsControl(c) Then Return c
        Return Chr(0)
    End Function

    ''' <summary>As GetKeyCharHex90AF, and a space between bytes.</summary>
    Friend Function GetKeyCharHex(ByVal c As Char) As Char
        If c = " "c Then Return c
        Return GetKeyCharHex90AF(c)
    End Function

    ''' <summary>length bytes of buf from start (0 = to the end) as two-digit hex joined by sep, in reverse order when reverse is set.</summary>
    Friend Function ArrByteToStrHex(ByVal buf() As Byte, ByVal sep As String, ByVal start As Integer, ByVal length As Integer,
                                    ByVal upperCase As Boolean, ByVal reverse As Boolean) As String
        If buf Is Nothing Then Return ""
        If length <= 0 Or start + length > buf.Length Then length = buf.Length - start
        If length <= 0 Then Return ""
        Dim part As IEnumerable(Of Byte) = buf.Skip(start).Take(length)
        If reverse Then part = part.Reverse()
        Dim s As String = String.Join(sep, part.Select(Function(b) b.ToString("X2")))
        Return If(upperCase, s, s.ToLower())
    End Function

    ''' <summary>The bytes written in s as two-digit hex (separated by sep, or not at all), from byte start, length bytes (0 = all).</summary>
    Friend Function ArrByteFromStrHex(ByVal s As String, ByVal sep As String, ByVal start As Integer, ByVal length As Integer,
                                      ByVal reverse As Boolean) As Byte()
        Dim t As String = If(s, "")
        If sep <> "" Then t = t.Replace(sep, "")
        t = t.Replace(" ", "")
        If t.Length Mod 2 = 1 Then t = "0" & t
        Dim b As New List(Of Byte)
        For i As Integer = 0 To t.Length - 2 Step 2
            b.Add(Convert.ToByte(t.Substring(i, 2), 16))
        Next
        Dim r As IEnumerable(Of Byte) = b.Skip(start)
        If length > 0 Then r = r.Take(length)
        If reverse Then r = r.Reverse()
        Return r.ToArray()
    End Function

End Module
