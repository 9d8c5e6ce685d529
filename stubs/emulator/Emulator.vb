' Stand-in for MAME (and the other emulators RalveRix starts): a plain program answering the command
' lines RalveRix gives it, its text written with CRLF line ends as MAME's is on Windows.
'   -listxml            MAME's XML list: each zip in its ROM folder that drivers.xml (beside it) lacks,
'                       by name, then every <game> element of drivers.xml (the games its "drivers" know,
'                       in MAME's own form: description, year, manufacturer, video, input, driver...).
'   -verifyroms [*]     "romset NAME is good", or "is bad" for a zip that can't be read, and the count.
'   -help               its usage.
'   GAME [options]      "plays" GAME in a small window titled as MAME's ("MAME: description [GAME]")
'                       until Esc; without GAME's zip it says so and ends with 2. GAME may be a ROM
'                       file's path (as the other emulators are given it): that file is played.
'   -mngwrite FILE      records the game: a one-frame MNG of the window into FILE.
'   -window -nomax      as -createvideos runs MAME (mainform.LaunchMAME.vb): records GAME.mng in the current
'                       folder, then ends. It stands in for the recording that the helper DLL's key
'                       timeline starts in MAME and for the closing of MAME's window found by its title,
'                       which can't reach another program under Mono (Process.MainWindowTitle is empty).
' The ROM folder is -rompath (";" between folders), else "roms". Windows paths become this host's.
Module Emulator
    Private args As List(Of String)

    Function Main(ByVal arguments As String()) As Integer
        args = arguments.ToList()
        Dim drivers As New List(Of XElement)
        Dim known As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "drivers.xml")
        If File.Exists(known) Then drivers = XElement.Load(known).Elements("game").ToList()
        Dim folders As String() = If(Value("-rompath"), "roms").Split(";"c).Select(AddressOf HostPath).ToArray()
        Dim zips As List(Of String) = folders.Where(AddressOf Directory.Exists).SelectMany(Function(f) Directory.GetFiles(f, "*.zip")).OrderBy(Function(z) z).ToList()
        Dim out As New StreamWriter(Console.OpenStandardOutput()) With {.NewLine = vbCrLf, .AutoFlush = True}

        If args.Contains("-listxml") Then
            out.WriteLine("<?xml version=""1.0""?>")
            out.WriteLine("<mame build=""0.106 (RalveRix stand-in)"">")
            For Each z As String In zips.Where(Function(f) Not drivers.Any(Function(d) Named(d, f)))
                Dim name As String = Path.GetFileNameWithoutExtension(z)
                out.WriteLine(vbTab & "<game name=""" & name & """>" & vbCrLf & vbTab & vbTab & "<description>" & name & "</description>" & vbCrLf & vbTab & vbTab & "<year>????</year>" & vbCrLf & vbTab & vbTab & "<manufacturer>&lt;unknown&gt;</manufacturer>")
                out.WriteLine(vbTab & vbTab & "<driver status=""good"" emulation=""good"" color=""good"" sound=""good"" graphic=""good""/>" & vbCrLf & vbTab & "</game>")
            Next
            For Each d As XElement In drivers
                out.WriteLine(vbTab & d.ToString().Replace(vbLf, vbCrLf & vbTab).Replace(vbCr & vbCr, vbCr))
            Next
            out.WriteLine("</mame>")
            Return 0
        End If

        If args.Contains("-verifyroms") Then
            Dim good As Integer = 0, found As Integer = 0
            Dim only As String = Value("-verifyroms")
            For Each z As String In zips.Where(Function(f) only Is Nothing OrElse only = "*" OrElse Path.GetFileNameWithoutExtension(f).Equals(only, StringComparison.OrdinalIgnoreCase))
                Dim ok As Boolean = False
                Try
                    Using zip = Compression.ZipFile.OpenRead(z)
                        ok = zip.Entries.Count > 0
                    End Using
                Catch ex As InvalidDataException
                End Try
                found += 1
                If ok Then good += 1
                out.WriteLine("romset " & Path.GetFileNameWithoutExtension(z) & " is " & If(ok, "good", "bad"))
            Next
            out.WriteLine(found & " romsets found, " & good & " were OK.")
            Return If(good = found, 0, 1)
        End If

        If args.Count = 0 OrElse args(0).StartsWith("-") Then
            out.WriteLine("M.A.M.E. v0.106 (RalveRix stand-in) - Multiple Arcade Machine Emulator" & vbCrLf)
            out.WriteLine("Usage:  MAME gamename [options]" & vbCrLf)
            out.WriteLine("        MAME -listxml      lists the games (XML)")
            out.WriteLine("        MAME -verifyroms   checks the ROM sets")
            Return 0
        End If

        Dim game As String = args(0)
        ' The other emulators are given the ROM file itself: its name is the game.
        Dim romFile As Boolean = File.Exists(HostPath(game))
        If romFile Then game = Path.GetFileNameWithoutExtension(HostPath(game))
        If Not romFile AndAlso Not zips.Any(Function(z) Path.GetFileNameWithoutExtension(z).Equals(game, StringComparison.OrdinalIgnoreCase)) Then
            out.WriteLine(game & ".zip: NOT FOUND in the ROM path" & vbCrLf & "ERROR: required files are missing, the game cannot be run.")
            Return 2
        End If
        Dim driver As XElement = drivers.FirstOrDefault(Function(d) Named(d, game & ".zip"))
        Dim title As String = If(driver Is Nothing, game, CStr(driver.Element("description")))
        Dim screen As New Bitmap(320, 240)
        Using g As Graphics = Graphics.FromImage(screen)
            g.Clear(Color.Black)
            g.DrawString(title & vbCrLf & "(" & game & ")" & vbCrLf & vbCrLf & "Esc ends the game", New Font(FontFamily.GenericSansSerif, 12), Brushes.White, 10, 10)
        End Using
        Dim window As New Form With {.Text = "MAME: " & title & " [" & game & "]", .ClientSize = screen.Size, .BackgroundImage = screen, .KeyPreview = True, .StartPosition = FormStartPosition.CenterScreen}
        AddHandler window.KeyDown, Sub(s, e) If e.KeyCode = Keys.Escape Then window.Close()
        Dim recording As Boolean = args.Contains("-window") AndAlso args.Contains("-nomax")
        AddHandler window.Shown, Sub()
                                     window.Activate()
                                     If Value("-mngwrite") IsNot Nothing Then WriteMng(screen, HostPath(Value("-mngwrite")))
                                     If recording Then
                                         Dim t As New Timer With {.Interval = 1500, .Enabled = True}
                                         AddHandler t.Tick, Sub()
                                                                t.Stop()
                                                                WriteMng(screen, game & ".mng")
                                                                window.Close()
                                                            End Sub
                                     End If
                                 End Sub
        Application.Run(window)
        Return 0
    End Function

    ''' <summary>The value after option name, or Nothing.</summary>
    Private Function Value(ByVal name As String) As String
        Dim i As Integer = args.IndexOf(name)
        If i < 0 OrElse i + 1 >= args.Count OrElse args(i + 1).StartsWith("-") Then Return Nothing
        Return args(i + 1)
    End Function

    Private Function Named(ByVal driver As XElement, ByVal zip As String) As Boolean
        Return CStr(driver.Attribute("name")).Equals(Path.GetFileNameWithoutExtension(zip), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function HostPath(ByVal p As String) As String
        p = p.Replace("\"c, "/"c)
        If p Like "[A-Za-z]:*" Then p = p.Substring(2)
        Return p
    End Function

    ''' <summary>A one-frame MNG: the signature, MHDR, the picture's PNG chunks, MEND.</summary>
    Private Sub WriteMng(ByVal picture As Bitmap, ByVal file As String)
        Dim png As New MemoryStream()
        picture.Save(png, Imaging.ImageFormat.Png)
        Dim b As Byte() = png.ToArray()
        Using s As FileStream = IO.File.Create(file)
            s.Write({&H8A, &H4D, &H4E, &H47, &HD, &HA, &H1A, &HA}, 0, 8)
            Dim header As New List(Of Byte)
            For Each n As Integer In {picture.Width, picture.Height, 1, 1, 1, 1, 1}
                header.AddRange(BitConverter.GetBytes(n).Reverse())
            Next
            Chunk(s, "MHDR", header.ToArray())
            s.Write(b, 8, b.Length - 8)
            Chunk(s, "MEND", {})
        End Using
    End Sub

    Private Sub Chunk(ByVal s As Stream, ByVal type As String, ByVal data As Byte())
        Dim body As Byte() = Text.Encoding.ASCII.GetBytes(type).Concat(data).ToArray()
        Dim crc As UInteger = &HFFFFFFFFUI
        For Each x As Byte In body
            crc = crc Xor x
            For k As Integer = 1 To 8
                crc = If((crc And 1UI) <> 0, (crc >> 1) Xor &HEDB88320UI, crc >> 1)
            Next
        Next
        s.Write(BitConverter.GetBytes(data.Length).Reverse().ToArray(), 0, 4)
        s.Write(body, 0, body.Length)
        s.Write(BitConverter.GetBytes(Not crc).Reverse().ToArray(), 0, 4)
    End Sub
End Module
