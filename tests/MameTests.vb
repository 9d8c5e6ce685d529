Imports System.Diagnostics
Imports System.IO.Compression
Imports System.Linq
Imports RalveRix.RalveRix
Imports M = RalveRix.Module1

''' <summary>MAME: the list update, the lists and filters, the information page, launching and returning.</summary>
Public Class MameTests
    ' The program's folder copied from bin/, a MAME folder (the emulator stand-in as mame.exe, its
    ' drivers.xml, a zip per game) and settings naming them by this host's rooted paths.
    Friend Shared Function Setup(settings As String, ParamArray games As String()) As String
        Dim dir = Copy("Mame", "")
        Dim mame = Path.Combine(dir, "mame"), roms = Path.Combine(dir, "mame", "roms")
        Directory.CreateDirectory(roms)
        File.Copy(Path.Combine(dir, "emulator.exe"), Path.Combine(mame, "mame.exe"))
        Dim xml As New Text.StringBuilder("<mame>")
        For Each g In games
            ' name|sourcefile|cloneof|description|year|manufacturer|orientation|width|control|status
            Dim f = g.Split("|"c)
            xml.Append($"<game name=""{f(0)}"" sourcefile=""{f(1)}""" & If(f(2) = "", "", $" cloneof=""{f(2)}""") & $"><description>{f(3)}</description><year>{f(4)}</year><manufacturer>{f(5)}</manufacturer>")
            xml.Append($"<video screen=""{If(f(7) = "", "vector", "raster")}"" orientation=""{f(6)}""" & If(f(7) = "", "", $" width=""{f(7)}"" height=""224""") & $"/><input players=""2"" control=""{f(8)}""/>")
            xml.Append($"<driver status=""{f(9)}"" emulation=""{f(9)}"" color=""good"" sound=""good"" graphic=""good""/></game>")
            If f(0) <> "zzunowned" Then
                Using z = ZipFile.Open(Path.Combine(roms, f(0) & ".zip"), ZipArchiveMode.Create)
                    z.CreateEntry(f(0) & ".1")
                End Using
            End If
        Next
        File.WriteAllText(Path.Combine(mame, "drivers.xml"), xml.ToString() & "</mame>")
        File.AppendAllText(Path.Combine(dir, "RalveRix.ini"), "DisableMAME=False" & vbCrLf & "MAMEPATH=" & mame & vbCrLf & "MAMEEXE=mame.exe" & vbCrLf & "ROMPATH=" & roms & vbCrLf & settings)
        Return dir
    End Function

    <Fact> Public Sub ListUpdateBuildsTheListsFromTheEmulatorAndTheDataFiles()
        Dim dir = Setup("OnlyROMS=True" & vbCrLf & "VerifyRoms=True" & vbCrLf & "OnlyWorking=True" & vbCrLf & "NoClones=True" & vbCrLf & "CATVERLOCATION=\DATA\catver.ini" & vbCrLf,
            "pacman|pacman.c||Pac-Man|1980|Namco|vertical|288|joy4way|good", "puckman|pacman.c|pacman|PuckMan|1980|Namco|vertical|288|joy4way|good",
            "asteroid|asteroid.c||Asteroids|1979|Atari|horizontal||joy2way|good", "mslug|neogeo.c||Metal Slug|1996|Nazca|horizontal|304|joy8way|good",
            "sf2|cps1.c||Street Fighter II|1991|Capcom|horizontal|384|joy8way|good", "broken|broken.c||Broken|1995|Unknown|horizontal|320|joy8way|preliminary",
            "zzunowned|zz.c||Unowned|1985|Sega|horizontal|256|joy4way|good")
        File.WriteAllText(Path.Combine(dir, "mame", "roms", "badset.zip"), "not a zip")
        Dim data = Path.Combine(dir, "DATA")
        ' The data files as they ship: CRLF lines; nplayers.ini ends with its last entry.
        File.WriteAllText(Path.Combine(data, "catver.ini"), "[Category]" & vbCrLf & "pacman=Maze" & vbCrLf & "asteroid=Shooter / Space" & vbCrLf & "mslug=Platform" & vbCrLf & "sf2=Fighter / Versus" & vbCrLf & "[VerAdded]" & vbCrLf & String.Concat(Enumerable.Range(1, 60).Select(Function(i) $"game{i}=.{i}{vbCrLf}")))
        File.WriteAllText(Path.Combine(data, "nplayers.ini"), "[NPlayers]" & vbCrLf & "sf2=2P sim" & vbCrLf & "pacman=2P alt" & vbCrLf)
        File.WriteAllText(Path.Combine(data, "history.dat"), "$info=pacman," & vbCrLf & "$bio" & vbCrLf & "A yellow circle eats dots." & vbCrLf & "$end" & vbCrLf & New String(" "c, 40) & vbCrLf)
        ' The list before the update: a full arcade list's length, its last game a favourite, which stays one.
        File.WriteAllText(Path.Combine(data, "gamelist.txt"), String.Concat(Enumerable.Range(1, 10000).Select(Function(i) $"old{i}|Old {i}|Maker|1990|True|Maze{vbCrLf}")) & "sf2|Street Fighter II|Capcom|1991|True|Fighter|True|H|384|224|||||0|True|False|joy8way" & vbCrLf & "FFFF" & vbCrLf)
        Dim app = Start(dir, "-quick -listupdate")
        Try
            Assert.True(app.WaitForExit(180000))
            ' Each row: rom|name|maker|year|working|category|fully working|orientation|width|height|parent|history|recommended|players|zinc|favourite|cocktail|control
            Dim rows = File.ReadAllLines(Path.Combine(data, "gamelist.txt"))
            Assert.Equal({"asteroid|Asteroids|Atari|1979|True|Shooter / Space|True|H|0|0|||||0|False|False|joy2way",
                          "mslug|Metal Slug|Nazca|1996|True|Platform|True|H|304|224|||||1000|False|False|joy8way",
                          "pacman|Pac-Man|Namco|1980|True|Maze|True|V|288|224||A yellow circle eats dots.[-LF-]||2P alt|0|False|False|joy4way",
                          "sf2|Street Fighter II|Capcom|1991|True|Fighter / Versus|True|H|384|224||||2P sim|2000|True|False|joy8way", "FFFF"}, rows)
            Assert.Equal({"1979", "1980", "1991", "1996"}, File.ReadAllLines(Path.Combine(data, "yearlist.txt")))
            Assert.Equal({"Atari", "Capcom", "Namco", "Nazca"}, File.ReadAllLines(Path.Combine(data, "manulist.txt")))
            Assert.Equal({"Fighter / Versus", "Maze", "Platform", "Shooter / Space"}, File.ReadAllLines(Path.Combine(data, "catlist.txt")))
        Finally
            EndProgramsIn(dir)
        End Try
    End Sub

    <Fact> Public Sub PlayLaunchesThroughTheBatchFileAndTheFrontEndComesBackWithTheStats()
        Dim dir = Setup("StartWait=True" & vbCrLf & "AllowWindowResize=True" & vbCrLf & "[INTERNAL]" & vbCrLf & "WINDOWED=True" & vbCrLf,
            "pacman|pacman.c||Pac-Man|1980|Namco|vertical|288|joy4way|good")
        File.WriteAllText(Path.Combine(dir, "DATA", "gamelist.txt"), "pacman|Pac-Man|Namco|1980|True|Maze|True|V|288|224||||2P alt|0|False|False|joy4way" & vbCrLf & "FFFF" & vbCrLf)
        Dim app = Start(dir, "-quick")
        Try
            Dim front = Window("^RalveRix\|Start\.\.\|", 120)
            Assert.NotNull(front)
            ' Start page: MAME; MAME page: All MAME Games; the list: Pac-Man; its page: Play This Game.
            Press(front, "Return", "Return", "Return", "Return")
            Dim game = Window("^MAME: Pac-Man \[pacman\]$", 20)
            For retry = 1 To 3
                If game IsNot Nothing Then Exit For
                Press(front, "Return") ' a key taken while a page was still loading is pressed again
                game = Window("^MAME: Pac-Man \[pacman\]$", 15)
            Next
            Assert.NotNull(game)
            Dim mame = Path.Combine(dir, "mame").Replace("/", "\")
            Assert.Equal({"@ECHO OFF", "", "CD """ & mame & """", "START /WAIT mame.exe pacman -rompath """ & mame & "\roms"" "},
                         File.ReadAllLines(Path.Combine(dir, "DATA", "runitgame.bat")))
            Assert.NotNull(Window("^RalveRix\|Playing:\|Pac-Man\|", 5))
            Press(game, "Escape")
            Assert.NotNull(Window("^RalveRix\|MAME Games\|", 60))
            Dim stats As New IniReader(Path.Combine(dir, "DATA", "gamestats.ini"))
            Assert.Equal(1, stats.ReadInteger("pacman_MAME", "TimesPlayed", 0))
            Assert.True(Date.Now - CDate(stats.ReadString("pacman_MAME", "LastPlayed", "")) < TimeSpan.FromMinutes(5))
        Finally
            EndProgramsIn(dir)
        End Try
    End Sub

    ' -createvideos, once confirmed, runs each parent game with no video yet in a window, which records
    ' NAME.mng in the MAME folder; the program moves it to AVISnapPath. A clone whose parent then has
    ' one is left out, and so is a game that has a video already. Then the program ends. The launch
    ' animation lets the first 17 launches go by (LaunchSelectedMAMEGame): the second pass takes them.
    <Fact> Public Sub CreateVideosRecordsTheGamesWithoutVideoAndEnds()
        Dim games = Enumerable.Range(1, 17).Select(Function(i) "g" & i.ToString("00")).Concat({"galaga", "pacman"}).ToArray()
        Dim dir = Setup("", games.Select(Function(g) g & "|" & g & ".c||Game " & g & "|1981|Namco|vertical|288|joy2way|good").Concat({"puckman|pacman.c|pacman|PuckMan|1980|Namco|vertical|288|joy4way|good"}).ToArray())
        File.WriteAllText(Path.Combine(dir, "DATA", "gamelist.txt"), String.Concat(games.Select(Function(g) g & "|Game " & g & "|Namco|1981|True|Maze|True|V|288|224||||1P|0|False|False|joy2way" & vbCrLf)) &
            "puckman|PuckMan|Namco|1980|True|Maze|True|V|288|224|pacman|||2P alt|0|False|False|joy4way" & vbCrLf & "FFFF" & vbCrLf)
        Dim videos = Directory.CreateDirectory(Path.Combine(dir, "videos")).FullName
        File.WriteAllText(Path.Combine(videos, "galaga.avi"), "")
        File.AppendAllText(Path.Combine(dir, "RalveRix.ini"), "AVISnapPath=" & videos & vbCrLf)
        Dim app = Start(dir, "-createvideos")
        Try
            Press(Window("^Create Videos for every MAME game$", 120), "Return")
            Assert.True(app.WaitForExit(240000))
            Assert.True(New FileInfo(Path.Combine(videos, "pacman.mng")).Length > 0)
            Assert.Equal(games.Select(Function(g) g & If(g = "galaga", ".avi", ".mng")).OrderBy(Function(f) f), Directory.GetFiles(videos).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
            Assert.Empty(Directory.GetFiles(Path.Combine(dir, "mame"), "*.mng"))
        Finally
            EndProgramsIn(dir)
        End Try
    End Sub

    ' A clone's page: play, art from folders (its own marquee, its parent's cabinet), controls and
    ' favourite rows, then the recommended games; rows are named by their GameInfo or RomName.
    <Fact> Public Sub InfoPageListsArtControlsFavouriteAndRecommended()
        Dim form = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(mainform)), mainform)
        Dim art = Path.Combine(Path.GetTempPath(), "RalveRixArt" & Guid.NewGuid().ToString("N"))
        For Each f In {"marquees/puckman.png", "cabinets/pacman.jpg", "titles/galaga.png"}
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(art, f)))
            File.WriteAllText(Path.Combine(art, f), "")
        Next
        M.marqueepath = Path.Combine(art, "marquees") : M.cabinetpath = Path.Combine(art, "cabinets") : M.TitlePath = Path.Combine(art, "titles")
        M.flyerpath = "" : M.PanelPath = "" : M.gxenabled = False
        Dim controls = Path.GetTempFileName()
        File.WriteAllText(controls, "[pacman]" & vbCrLf & "gamename=Pac-Man" & vbCrLf)
        form.controlsini = New IniReader(controls)
        M.CPEnabled = True : M.EnableFavorites = True
        ReDim M.gamelistmemory(10)
        M.gamelistmemory(1) = New M.MameGameList With {.RomName = "pacman", .GameName = "Pac-Man"}
        M.gamelistmemory(2) = New M.MameGameList With {.RomName = "puckman", .GameName = "PuckMan", .CloneOf = "pacman", .Recommended = "1[-LF-]"}
        form.LoadGameInfo("puckman")
        Assert.Equal("puckman puckman|Marquee pacman|Cabinet CP Fav ||TEXT|| ||TEXT|| ||TEXT|| pacman",
                     String.Join(" ", M.gamelist.Skip(1).Take(M.maxgames).Select(Function(g) g.RomName & If(g.GameInfo = "" OrElse g.RomName = g.GameInfo, "", "|" & g.GameInfo))))
        Assert.Equal(2, M.CurFavorite)
    End Sub

    ' The list file as the program writes it on this host (LF line ends) is read back, and each
    ' filter of the MAME page, the year, maker and category lists and the hidden games pick their games.
    <Fact> Public Sub FiltersPickTheirGames()
        Dim form = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(mainform)), mainform)
        Directory.CreateDirectory(Path.Combine(Application.StartupPath, "DATA"))
        File.WriteAllText(Path.Combine(Application.StartupPath, "DATA", "gamelist.txt"), String.Join(vbLf,
            "pacman|Pac-Man|Namco|1980|True|Maze|True|V|224|288||||2P alt|0|True|False|joy4way",
            "puckman|PuckMan|Namco|1980|True|Maze|True|V|224|288|pacman|||2P alt|0|False|False|joy4way",
            "asteroid|Asteroids|Atari|1979|True|Shooter|True|H|0|0||||2P alt|0|False|False|joy2way",
            "mslug|Metal Slug|Nazca|1996|True|Platform|True|H|304|224||||2P sim|1000|False|False|joy8way",
            "sf2|Street Fighter II|Capcom|1991|True|Fighter|True|H|384|224||||2P sim|2000|False|False|joy8way",
            "crossbow|Crossbow|Exidy|1983|True|Shooter / Gun|True|H|320|240||||1P|0|False|False|lightgun",
            "quiz|Quiz|Unknown|1993|True|Quiz / Mature *Mature*|True|H|320|240||||1P|0|False|False|joy2way", "FFFF", ""))
        form.LoadGameListMemory()
        Dim pick = Function(filter As String, yr As String, manu As String, cat As String) As String
                       M.SpecialFilter = filter
                       form.LoadGamelist(yr, manu, cat)
                       Return String.Join(" ", M.gamelist.Skip(1).Take(M.maxgames).Select(Function(g) g.RomName))
                   End Function
        M.ExcludedMAMERoms = ""
        M.ShowHorizVert = 0
        Assert.Equal("pacman puckman asteroid mslug sf2 crossbow quiz", pick("", "", "", ""))
        Assert.Equal("asteroid", pick("vector", "", "", ""))
        Assert.Equal("asteroid mslug sf2 crossbow quiz", pick("horizontal", "", "", ""))
        Assert.Equal("pacman puckman", pick("vertical", "", "", ""))
        Assert.Equal("mslug", pick("neogeo", "", "", ""))
        Assert.Equal("sf2", pick("cps", "", "", ""))
        Assert.Equal("asteroid", pick("atari", "", "", ""))
        Assert.Equal("crossbow", pick("gun", "", "", ""))
        Assert.Equal("pacman puckman crossbow", pick("golden", "", "", ""))
        Assert.Equal("pacman asteroid mslug sf2 crossbow quiz", pick("original", "", "", ""))
        Assert.Equal("quiz", pick("adult", "", "", ""))
        Assert.Equal("mslug sf2", pick("multi", "", "", ""))
        Assert.Equal("pacman puckman", pick("", "1980", "", ""))
        Assert.Equal("asteroid", pick("", "", "Atari", ""))
        Assert.Equal("crossbow", pick("", "", "", "Shooter / Gun"))
        M.ExcludedMAMERoms = ";crossbow;"
        Assert.Equal("pacman puckman asteroid mslug sf2 quiz", pick("", "", "", ""))
        Assert.Equal("pacman", pick("fav", "", "", ""))
    End Sub
End Class
