' Stand-in for cmd.exe, the Windows command interpreter: RalveRix runs "cmd.exe /c <batch file>"
' (DATA\runit.bat, DATA\runitgame.bat) or "cmd.exe /c <command>". It runs the lines RalveRix writes
' as cmd would: @ECHO OFF and ECHO, REM and labels, drive lines (nothing to do here), CD, START
' [/WAIT] ["title"], program lines with quoted paths and arguments, "> file" and ">> file". A program
' line waits for the program; its exit code becomes cmd's. Windows paths become this host's ("\" is
' "/", a drive letter is dropped). A Windows program (MZ header) runs through a copy of the Mono
' runtime (the mono on PATH) named after it, since Mono names a process after its runtime binary: so
' the emulator's process has the emulator's name, as on Windows. Built as a bundle with the runtime
' (stubs/cmd/cmd.vbproj), so its own process is named cmd.
Module Cmd
    Private exitCode As Integer

    Function Main(ByVal args As String()) As Integer
        Dim c As Integer = Array.FindIndex(args, Function(a) a.Equals("/c", StringComparison.OrdinalIgnoreCase) OrElse a.Equals("/k", StringComparison.OrdinalIgnoreCase))
        If c >= 0 Then RunLine(String.Join(" ", args.Skip(c + 1).Select(Function(a) If(a.Contains(" "), """" & a & """", a))))
        Return exitCode
    End Function

    Private Sub RunLine(ByVal line As String)
        line = line.Trim()
        If line.StartsWith("@") Then line = line.Substring(1).Trim()
        If line = "" OrElse line.StartsWith(":") OrElse line Like "[A-Za-z]:" Then Return
        Dim rest As String = Nothing
        Dim word As String = FirstToken(line, rest).ToUpperInvariant()
        Select Case word
            Case "REM"
            Case "ECHO"
                If Not {"ON", "OFF"}.Contains(rest.ToUpperInvariant()) Then Console.WriteLine(rest)
            Case "CD", "CHDIR"
                If rest.StartsWith("/D ", StringComparison.OrdinalIgnoreCase) Then rest = rest.Substring(3).Trim()
                If rest = "" Then
                    Console.WriteLine(Environment.CurrentDirectory)
                Else
                    Try
                        Environment.CurrentDirectory = HostPath(rest.Trim(""""c))
                    Catch ex As IOException
                        Console.Error.WriteLine("The system cannot find the path specified.")
                        exitCode = 1
                    End Try
                End If
            Case "START"
                Dim wait As Boolean = False, titled As Boolean = False
                Do While rest.StartsWith("/") OrElse (rest.StartsWith("""") AndAlso Not titled)
                    If rest.StartsWith("""") Then titled = True
                    If FirstToken(rest, rest).ToUpperInvariant() = "/WAIT" Then wait = True
                Loop
                If rest <> "" Then RunProgram(rest, wait)
            Case Else
                RunProgram(line, True)
        End Select
    End Sub

    Private Sub RunProgram(ByVal line As String, ByVal wait As Boolean)
        Dim target As String = Nothing, append As Boolean = False, quoted As Boolean = False
        For i As Integer = 0 To line.Length - 1
            If line(i) = """"c Then quoted = Not quoted
            If line(i) = ">"c AndAlso Not quoted Then
                append = i + 1 < line.Length AndAlso line(i + 1) = ">"c
                target = HostPath(line.Substring(i + If(append, 2, 1)).Trim().Trim(""""c))
                line = line.Substring(0, i)
                Exit For
            End If
        Next
        Dim args As String = Nothing
        Dim name As String = FirstToken(line, args)
        Dim program As String = Find(name)
        If program Is Nothing Then
            Console.Error.WriteLine("'" & name & "' is not recognized as an internal or external command," & vbCrLf & "operable program or batch file.")
            exitCode = 9009
            Return
        End If
        If {".bat", ".cmd"}.Contains(Path.GetExtension(program).ToLowerInvariant()) Then
            For Each l As String In File.ReadAllLines(program)
                RunLine(l)
            Next
            Return
        End If
        Dim info As New ProcessStartInfo(program, args) With {.UseShellExecute = False, .RedirectStandardOutput = target IsNot Nothing}
        If IsWindowsProgram(program) Then
            info.FileName = RuntimeNamed(Path.GetFileNameWithoutExtension(program))
            info.Arguments = """" & program & """ " & args
        End If
        Using p As Process = Process.Start(info)
            If target IsNot Nothing Then
                Using out As New FileStream(target, If(append, FileMode.Append, FileMode.Create))
                    p.StandardOutput.BaseStream.CopyTo(out)
                End Using
            End If
            If wait OrElse target IsNot Nothing Then
                p.WaitForExit()
                exitCode = p.ExitCode
            End If
        End Using
    End Sub

    ''' <summary>The first word of line (a quoted one without its quotes); rest gets what follows.</summary>
    Private Function FirstToken(ByVal line As String, ByRef rest As String) As String
        line = line.TrimStart()
        Dim word As String
        If line.StartsWith("""") Then
            Dim e As Integer = line.IndexOf(""""c, 1)
            If e < 0 Then e = line.Length
            word = line.Substring(1, e - 1)
            rest = line.Substring(Math.Min(e + 1, line.Length))
        Else
            Dim e As Integer = line.IndexOfAny({" "c, ControlChars.Tab})
            If e < 0 Then e = line.Length
            word = line.Substring(0, e)
            rest = line.Substring(e)
        End If
        rest = rest.Trim()
        Return word
    End Function

    Private Function HostPath(ByVal p As String) As String
        p = p.Replace("\"c, "/"c)
        If p Like "[A-Za-z]:*" Then p = p.Substring(2)
        Return p
    End Function

    ''' <summary>The program file for a name, as cmd looks for it: the named folder, else the current
    ''' folder and then PATH; without an extension .exe, .com, .bat and .cmd are tried; case aside.</summary>
    Private Function Find(ByVal name As String) As String
        Dim p As String = HostPath(name)
        Dim folders As IEnumerable(Of String)
        If p.Contains("/") Then
            folders = {Path.GetDirectoryName(Path.GetFullPath(p))}
            p = Path.GetFileName(p)
        Else
            folders = {Environment.CurrentDirectory}.Concat((If(Environment.GetEnvironmentVariable("PATH"), "")).Split(":"c))
        End If
        Dim names As String() = If(Path.HasExtension(p), {p}, {p & ".exe", p & ".com", p & ".bat", p & ".cmd", p})
        For Each folder As String In folders.Where(Function(f) f <> "" AndAlso Directory.Exists(f))
            For Each n As String In names
                Dim hit As String = Directory.GetFiles(folder).FirstOrDefault(Function(f) Path.GetFileName(f).Equals(n, StringComparison.OrdinalIgnoreCase))
                If hit IsNot Nothing Then Return hit
            Next
        Next
        Return Nothing
    End Function

    Private Function IsWindowsProgram(ByVal file As String) As Boolean
        Using s As FileStream = IO.File.OpenRead(file)
            Return s.ReadByte() = AscW("M"c) AndAlso s.ReadByte() = AscW("Z"c)
        End Using
    End Function

    ''' <summary>A copy of Mono's runtime, named name (made once, in the temp folder).</summary>
    Private Function RuntimeNamed(ByVal name As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "RalveRixRuntimes")
        Dim copy As String = Path.Combine(folder, name)
        If Not File.Exists(copy) Then
            Directory.CreateDirectory(folder)
            Dim part As String = copy & "." & Process.GetCurrentProcess().Id
            File.Copy(Find("mono"), part, True)
            Process.Start(New ProcessStartInfo("chmod", "+x """ & part & """") With {.UseShellExecute = False}).WaitForExit()
            Try
                File.Move(part, copy)
            Catch ex As IOException
                File.Delete(part)
            End Try
        End If
        Return copy
    End Function
End Module
