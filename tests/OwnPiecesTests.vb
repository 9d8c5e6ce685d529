Imports System.Runtime.InteropServices
Imports System.Text
Imports RalveRix.RalveRix

Public Class OwnPiecesTests
    Private Shared Function TempIni(ByVal text As String) As String
        Dim f As String = Path.GetTempFileName()
        File.WriteAllText(f, text, Encoding.Default)
        Return f
    End Function

    <Fact> Public Sub IniReadStringMatchesWithoutCaseAndKeepsWholeValue()
        Dim f As String = TempIni("; comment" & vbCrLf & "[General]" & vbCrLf & "Theme =  Dark Gloss  " & vbCrLf &
            "Excluded=;pacman;;galaga;" & vbCrLf & "Cmd=a=b" & vbCrLf & "Empty=" & vbCrLf & "[Other]" & vbCrLf & "Theme=x" & vbCrLf)
        Dim ini As New IniReader(f)
        Assert.Equal("Dark Gloss", ini.ReadString("GENERAL", "THEME", "d"))
        Assert.Equal(";pacman;;galaga;", ini.ReadString("general", "excluded"))
        Assert.Equal("a=b", ini.ReadString("General", "Cmd", ""))
        Assert.Equal("", ini.ReadString("General", "Empty", "d"))
        Assert.Equal("d", ini.ReadString("General", "Missing", "d"))
        Assert.Equal("d", ini.ReadString("Nope", "Theme", "d"))
        Assert.Equal("d", ini.ReadString("", "Theme", "d"))
        Assert.Equal("d", New IniReader(f & ".none").ReadString("General", "Theme", "d"))
    End Sub

    <Fact> Public Sub IniReadIntegerParsesSignedNumbersElseDefault()
        Dim ini As New IniReader(TempIni("[INTERNAL]" & vbCrLf & "SelectedGame= 42" & vbCrLf & "Color=-16777216" & vbCrLf & "Bad=abc" & vbCrLf))
        Assert.Equal(42, ini.ReadInteger("internal", "selectedgame", 1))
        Assert.Equal(-16777216, ini.ReadInteger("INTERNAL", "Color", 0))
        Assert.Equal(7, ini.ReadInteger("INTERNAL", "Bad", 7))
        Assert.Equal(7, ini.ReadInteger("INTERNAL", "Missing", 7))
    End Sub

    <Fact> Public Sub IniWriteCreatesReplacesAndKeepsOtherLines()
        Dim f As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".ini")
        Dim ini As New IniReader(f)
        ini.Write("GAMES", "pacman", "1")
        Assert.Equal("1", ini.ReadString("GAMES", "pacman", ""))
        File.AppendAllText(f, "; note" & vbCrLf & "[Other]" & vbCrLf & "k=v" & vbCrLf, Encoding.Default)
        ini.Write("games", "PACMAN", "2")
        ini.write("Games", "galaga", "3")
        ini.Write("New", "a", "b")
        Dim lines As String() = File.ReadAllLines(f, Encoding.Default)
        Assert.Equal(New String() {"[GAMES]", "PACMAN=2", "; note", "galaga=3", "[Other]", "k=v", "[New]", "a=b"}, lines)
        File.WriteAllText(f, "[GAMES]" & vbCrLf & "pacman=9" & vbCrLf, Encoding.Default)
        Assert.Equal("9", ini.ReadString("GAMES", "pacman", ""))
    End Sub

    <Fact> Public Sub ShellShortcutReadsTargetWorkingFolderAndArguments()
        Dim ms As New MemoryStream()
        Dim w As New BinaryWriter(ms)
        w.Write(&H4C)
        w.Write(New Byte() {1, &H14, 2, 0, 0, 0, 0, 0, &HC0, 0, 0, 0, 0, 0, 0, &H46})
        w.Write(&H1 Or &H2 Or &H10 Or &H20 Or &H80)   ' IDList, LinkInfo, WorkingDir, Arguments, Unicode
        w.Write(New Byte(&H4C - 24 - 1) {})
        w.Write(CShort(6)) : w.Write(New Byte() {4, 0, 9, 9, 0, 0})
        Dim basePath As Byte() = Encoding.Default.GetBytes("C:\Games\emu.exe" & ChrW(0))
        Dim volume As Byte() = {&H11, 0, 0, 0, 3, 0, 0, 0, 0, 0, 0, 0, &H10, 0, 0, 0, 0}
        w.Write(&H1C + volume.Length + basePath.Length + 1) : w.Write(&H1C) : w.Write(1)
        w.Write(&H1C) : w.Write(&H1C + volume.Length) : w.Write(0) : w.Write(&H1C + volume.Length + basePath.Length)
        w.Write(volume) : w.Write(basePath) : w.Write(CByte(0))
        For Each s As String In {"C:\Games", "-rom pacman"}
            w.Write(CShort(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
        Next
        w.Write(0)
        Dim f As String = Path.GetTempFileName()
        File.WriteAllBytes(f, ms.ToArray())
        Dim lnk As New Global.RalveRix.ShellLink.ShellShortcut(f)
        Assert.Equal("C:\Games\emu.exe", lnk.Path)
        Assert.Equal("C:\Games", lnk.WorkingDirectory)
        Assert.Equal("-rom pacman", lnk.Arguments)
    End Sub

    ' A 3x2 picture turned clockwise becomes 2x3: the left column, read bottom-up, is the new top row.
    <Fact> Public Sub SurfaceRotateTurns32BitPixelsClockwise()
        Dim src As Integer() = {1, 2, 3, 4, 5, 6}
        Dim a As IntPtr = Marshal.AllocHGlobal(24), b As IntPtr = Marshal.AllocHGlobal(24)
        Marshal.Copy(src, 0, a, 6)
        mainform.SurfaceRotate(a, b, 3, 2)
        Dim dest(5) As Integer
        Marshal.Copy(b, dest, 0, 6)
        Marshal.FreeHGlobal(a) : Marshal.FreeHGlobal(b)
        Assert.Equal(New Integer() {4, 1, 5, 2, 6, 3}, dest)
    End Sub

    <Fact> Public Sub SurfaceRotateSixTurns16BitPixelsClockwise()
        Dim src As Short() = {1, 2, 3, 4, 5, 6}
        Dim a As IntPtr = Marshal.AllocHGlobal(12), b As IntPtr = Marshal.AllocHGlobal(12)
        Marshal.Copy(src, 0, a, 6)
        mainform.SurfaceRotateSix(a, b, 3, 2)
        Dim dest(5) As Short
        Marshal.Copy(b, dest, 0, 6)
        Marshal.FreeHGlobal(a) : Marshal.FreeHGlobal(b)
        Assert.Equal(New Short() {4, 1, 5, 2, 6, 3}, dest)
    End Sub

    <Fact> Public Sub RemoteCodesLookUpDistinctButtonsAndKeysAreWindowsCodes()
        ' The lookups are mainform's own; they use no state of the form, so no form is started.
        Dim form = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(mainform))
        Dim lookup = Function(name As String, args As Object()) CType(GetType(mainform).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form, args), MCEButton)
        Assert.Equal(MCEButton.Back, lookup("LookupAppCommand", {65536}))
        Assert.Equal(MCEButton.Play, lookup("LookupAppCommand", {271450112}))
        Assert.Equal(MCEButton.Unknown, lookup("LookupAppCommand", {&H2E * 65536}))
        Assert.Equal(MCEButton.DVDMenu, lookup("LookupRaw", {CByte(1), CByte(36)}))
        Assert.Equal(MCEButton.Unknown, lookup("LookupRaw", {CByte(2), CByte(36)}))
        Assert.NotEqual(MCEButton.Back, MCEButton.Unknown)
        Assert.Equal(CInt(Keys.BrowserBack), CInt(VirtualKeyCode.BrowserBack))
        Assert.Equal(CInt(Keys.Menu), CInt(VirtualKeyCode.Alt))
        Assert.Equal(CInt(Keys.D9), CInt(VirtualKeyCode.D9))
    End Sub
End Class
