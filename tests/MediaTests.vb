Imports System.Diagnostics
Imports System.Text
Imports System.Text.RegularExpressions
Imports RalveRix.RalveRix
Imports M = RalveRix.Module1

''' <summary>Pictures, videos and DVD.</summary>
Public Class MediaTests
    Private Shared Function NewFolder() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "RalveRixMedia" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' An AVI file whose 'avih' header gives 25 frames a second for the given seconds.
    Friend Shared Sub WriteAvi(file As String, seconds As Integer)
        Dim avih As New MemoryStream(), w As New BinaryWriter(avih)
        For Each v As Integer In {40000, 0, 0, 0, seconds * 25, 0, 1, 0, 320, 240, 0, 0, 0, 0}
            w.Write(v)
        Next
        Dim hdrl = Encoding.ASCII.GetBytes("hdrlavih").Concat(BitConverter.GetBytes(56)).Concat(avih.ToArray()).ToArray()
        Dim body = Encoding.ASCII.GetBytes("AVI LIST").Concat(BitConverter.GetBytes(hdrl.Length)).Concat(hdrl).Concat(Encoding.ASCII.GetBytes("LIST")).Concat(BitConverter.GetBytes(4)).Concat(Encoding.ASCII.GetBytes("movi")).ToArray()
        IO.File.WriteAllBytes(file, Encoding.ASCII.GetBytes("RIFF").Concat(BitConverter.GetBytes(body.Length)).Concat(body).ToArray())
    End Sub

    ' The list loaders use only the settings and the lists, so the form is not started.
    Private Shared Function FormWith(settings As String) As mainform
        Dim form = DirectCast(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(mainform)), mainform)
        Dim f = Path.GetTempFileName()
        IO.File.WriteAllText(f, settings)
        form.ini = New IniReader(f)
        form.Gameini = New IniReader(f)
        form.GameStatsini = New IniReader(f)
        Return form
    End Function

    Private Shared Function Listed() As String()
        Return Enumerable.Range(1, M.maxgames).Select(Function(i) M.gamelist(i).GameName & If(M.gamelist(i).Recommended = "1000", "/", "")).OrderBy(Function(s) s, StringComparer.Ordinal).ToArray()
    End Function

    <Fact> Public Sub PicturesListTheStartFolderThenItsFoldersAndPictures()
        Dim pics = NewFolder()
        Directory.CreateDirectory(Path.Combine(pics, "holiday"))
        For Each name In {"alpha.png", "beta.jpg", "notes.txt"}
            IO.File.WriteAllText(Path.Combine(pics, name), "")
        Next
        Dim form = FormWith("[Pictures]" & vbCrLf & "Paths=" & pics & vbCrLf)
        form.LoadPicsPathNew("Pictures")
        Assert.Equal(1, M.maxgames)
        Assert.Equal(pics, M.gamelist(1).RomName)
        Assert.Equal("1000", M.gamelist(1).Recommended)
        ' The folder row opens that folder (its path is written with this system's separator).
        form.LoadPicsPathNew(M.gamelist(1).RomName)
        Assert.Equal({"[\] HOLIDAY/", "alpha", "beta"}, Listed())
    End Sub

    <Fact> Public Sub VideoFolderListsVideosAndTheInformationPageOffersResume()
        Dim vids = NewFolder()
        Directory.CreateDirectory(Path.Combine(vids, "series"))
        For Each name In {"clip.avi", "film.mpg", "notes.txt"}
            IO.File.WriteAllText(Path.Combine(vids, name), "")
        Next
        Dim clip = Path.Combine(vids, "clip.avi")
        Dim form = FormWith("[General]" & vbCrLf & "VideoPath=" & vids & vbCrLf & "[VIDEO]" & vbCrLf & M.ReplaceInvalidChars(clip) & "VIDEO=False|25" & vbCrLf)
        form.LoadVideosPathNew(vids)
        Assert.Equal({"[\] SERIES/", "clip", "film"}, Listed())
        M.SpecialFilter = "VIDEO"
        form.loadvideoinfo(clip)
        Assert.Equal("clip", M.tmpgamelist.GameName)
        ' Resume from the stored 25 seconds, or restart.
        Assert.Equal({clip, clip}, {M.gamelist(1).RomName, M.gamelist(2).RomName})
        Assert.Equal({25.0, 0.0}, {CDbl(M.gamelist(1).Zinc), CDbl(M.gamelist(2).Zinc)})
    End Sub

    <Fact> Public Sub DVDListUnregisteredShowsOnlyItsNotice()
        Dim dvd = NewFolder()
        Directory.CreateDirectory(Path.Combine(dvd, "Film", "VIDEO_TS"))
        IO.File.WriteAllText(Path.Combine(dvd, "Film", "VIDEO_TS", "VTS_01_1.VOB"), "")
        Dim form = FormWith("[DVD]" & vbCrLf & "EnableDVD=True" & vbCrLf & "DVDPath=" & dvd & vbCrLf)
        M.OrigNag = True
        form.LoadDVD()
        Assert.Equal(1, M.maxgames)
        Assert.Equal("Registered Version Only", M.gamelist(1).GameName)
        Assert.Equal("", M.gamelist(1).RomName & M.gamelist(2).GameName)
    End Sub

    <Fact> Public Sub PicturesOpenAndVideosPlayAllAndRandomlyThenTheListComesBack()
        Dim media = NewFolder(), pics = Path.Combine(media, "pics"), vids = Path.Combine(media, "vids")
        Directory.CreateDirectory(pics)
        Using b As New Bitmap(64, 48)
            b.Save(Path.Combine(pics, "photo.png"), Imaging.ImageFormat.Png)
        End Using
        Directory.CreateDirectory(Path.Combine(vids, "more"))
        For Each name In {"a", "b"}
            WriteAvi(Path.Combine(vids, name & ".avi"), 2)
        Next
        Dim dir = Copy("Media", "")
        ' The theme's logo for the Pictures row, read from a path written with backslashes.
        Dim logos = Directory.CreateDirectory(Path.Combine(dir, "themes", "Default - Default", "MEDIA", "LOGOS")).FullName
        IO.File.Copy(Path.Combine(pics, "photo.png"), Path.Combine(logos, "Pictures.png"))
        Dim settings = Path.Combine(dir, "media.ini")
        IO.File.WriteAllText(settings, "[GENERAL]" & vbCrLf & "THEME=Default - Default" & vbCrLf & "XRESOLUTION=1024" & vbCrLf & "YRESOLUTION=768" & vbCrLf &
            "DisableMAME=True" & vbCrLf & "ShowVideos=True" & vbCrLf & "VideoPath=" & vids & vbCrLf & "[PICTURES]" & vbCrLf & "PicturesEnabled=True" & vbCrLf & "Paths=" & pics & vbCrLf)
        Dim app = Start(dir, "config=" & settings & " - quick")
        Dim window As String = Nothing
        Dim played = Function() Regex.Matches(IO.File.ReadAllText(Path.Combine(dir, "LOG", "log.txt")), "Playing: .*/(\w)\.avi").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
        Dim waitFor = Function(done As Func(Of Boolean), seconds As Integer) As Boolean
                          Dim clock = Stopwatch.StartNew()
                          While Not done() AndAlso clock.Elapsed.TotalSeconds < seconds AndAlso Not app.HasExited
                              Threading.Thread.Sleep(300)
                          End While
                          Return done()
                      End Function
        ' Sends the keys one by one, then waits for the window title (RalveRix|page|item|fps|song).
        Dim keys = Sub(k As String, titled As String)
                       Press(window, k.Split(" "c))
                       Assert.True(waitFor(Function() Regex.IsMatch(Title(window), titled), 15), Title(window))
                   End Sub
        ' Left menu: Create Snaps, Play All, Play Randomly; Return on the given row. Its rows leave the window's
        ' name as it is, so a Down that moves the list's row shows that the Left came while the list was drawn
        ' in again, and went by: Up, and Left again.
        Dim menu = Sub(row As Integer)
                       Dim at = Title(window).Split("|"c)(2)
                       For tries = 1 To 3
                           Press(window, "Left", "Down")
                           If Title(window).Split("|"c)(2) = at Then Exit For
                           Press(window, "Up")
                       Next
                       Press(window, Enumerable.Repeat("Down", row - 2).Concat({"Return"}).ToArray())
                   End Sub
        Try
            window = StartPage(app)
            Assert.NotNull(window)
            keys("Return", "^RalveRix\|Media\|JukeBox\|")
            keys("Down Down Down", "\|Media\|Pictures\|")
            ' The start folder is the list's first row.
            keys("Return", "^RalveRix\|Pictures\|\[\\\] PICS\|")
            keys("Return Down", "\|Pictures\|photo\|")
            keys("BackSpace BackSpace Up", "\|Media\|Videos\|")
            keys("Return Return", "\|Videos\|\[\\\] MORE\|")
            menu(2)
            Assert.True(waitFor(Function() played().Length = 2 AndAlso Title(window).EndsWith("|"), 30), Title(window))
            Assert.Equal({"a", "b"}, played())
            menu(3)
            Assert.True(waitFor(Function() played().Length >= 4, 30))
            keys("BackSpace", "\|Videos\|[^|]*\|[^|]*\|$")
            Assert.Equal({"a", "b"}, played().Skip(2).Take(2).OrderBy(Function(s) s).ToArray())
            ' Played from its information page, a video is shown by its name.
            For tries = 1 To 4
                If Title(window).Contains("|Videos|a|") Then Exit For
                Press(window, "Down")
            Next
            keys("Return", "\|Play Video\|")
            ' Return again if the first went by while the page was drawn in.
            Dim captioned = False
            For tries = 1 To 3
                Run("xdotool", "key --window " & window & " Return")
                captioned = waitFor(Function() Regex.IsMatch(Title(window), "\|Play Video\|[^|]*\|a$"), 10)
                If captioned Then Exit For
            Next
            Assert.True(captioned, Title(window))
            Assert.True(waitFor(Function() Title(window).EndsWith("|"), 15), Title(window))
            Reach(window, "BackSpace", "\|Videos\|a\|")
            ' The longer lists load in full again: the media page still has its last row.
            keys("BackSpace BackSpace", "\|Media\|Videos\|")
            keys("Down", "\|Media\|Pictures\|")
            Press(window, "Escape")
            Assert.True(app.WaitForExit(30000))
        Finally
            EndProgramsIn(dir)
        End Try
    End Sub
End Class
