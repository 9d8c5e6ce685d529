' Stand-in for the BASS audio library binding (RalveRix.BassLib2.Bass): a sound device without sound card or CD drive. Streams open files and URLs (a URL whose answer is audio, not a playlist or page), play by the clock, know their length and tags from the file.
Imports System.Diagnostics
Imports System.Net
Imports System.Reflection.Emit
Imports System.Text

Namespace RalveRix.BassLib2

    Public Class Bass

        Public Enum PlayingMode
            Stopped = 0
            Playing = 1
            Paused = 3
        End Enum
        Public Enum BassConfigOptions
            BASS_CONFIG_GVOL_STREAM = 5
        End Enum
        Public Enum BassBool
            BassFalse = 0
            BassTrue = 1
        End Enum
        Public Enum StreamCreateFile
            BASS_CREATEFILE_DEFAULT = 0
        End Enum
        Public Enum WMACreateFile
            BASS_CREATEFILE_DEFAULT = 0
            BASS_STREAM_AUTOFREE = &H40000
        End Enum
        Public Enum Bass_Device
            [Default] = 0
            BASS_DEVICE_DEFAULT = 0
        End Enum

        Private Class Chan
            Public Path As String, Length As Long = -1, Rate As Double = 176400, Align As Integer = 4
            Public State As PlayingMode = PlayingMode.Stopped, Base As Long, Clock As New Stopwatch
            Public Tags As Dictionary(Of String, String)
            Public Function Pos() As Long
                If State <> PlayingMode.Playing Then Return Base
                Dim p As Long = Base + CLng(Math.Floor(Clock.Elapsed.TotalSeconds * Rate))
                p -= p Mod Align
                If Length >= 0 AndAlso p >= Length Then
                    State = PlayingMode.Stopped : Base = Length : Clock.Reset()
                    Return Length
                End If
                Return p
            End Function
        End Class

        Private Delegate Sub CopyBlock(ByRef dest As Byte, ByRef src As Byte, count As Integer)
        Private Shared ReadOnly chans As New Dictionary(Of Integer, Chan)
        Private Shared ReadOnly encoders As New Dictionary(Of Integer, FileStream)
        Private Shared nextHandle As Integer = 1, inited As Boolean, streamVolume As Integer = 10000
        Private Shared copier As CopyBlock

        Public Shared Function BASS_Init(device As Integer, freq As Integer, flags As Bass_Device, win As Integer, clsid As Integer) As Boolean
            If inited Then Return False
            inited = True
            Return True
        End Function

        Public Shared Function BASS_Free() As Boolean
            If Not inited Then Return False
            chans.Clear()
            inited = False
            Return True
        End Function

        Public Shared Function BASS_SetConfig(opt As BassConfigOptions, value As Integer) As Boolean
            If opt = BassConfigOptions.BASS_CONFIG_GVOL_STREAM Then streamVolume = value
            Return True
        End Function

        Private Shared Function AddChan(c As Chan) As Integer
            If c Is Nothing OrElse Not inited Then Return 0
            nextHandle += 1
            chans(nextHandle) = c
            Return nextHandle
        End Function

        Private Shared Function Find(handle As Integer) As Chan
            Dim c As Chan = Nothing
            chans.TryGetValue(handle, c)
            Return c
        End Function

        Private Shared Function ReadAt(fs As FileStream, offset As Long, count As Integer) As Byte()
            If offset >= fs.Length Then Return New Byte() {}
            Dim b(CInt(Math.Min(count, fs.Length - offset)) - 1) As Byte
            fs.Position = offset
            Dim n As Integer = 0
            While n < b.Length
                Dim r As Integer = fs.Read(b, n, b.Length - n)
                If r <= 0 Then Exit While
                n += r
            End While
            Return b
        End Function

        Private Shared Function Ascii(b As Byte(), i As Integer, n As Integer) As String
            If i + n > b.Length Then Return ""
            Return Encoding.ASCII.GetString(b, i, n)
        End Function

        Private Shared Function LE(b As Byte(), i As Integer, n As Integer) As Long
            Dim v As Long = 0
            For k As Integer = n - 1 To 0 Step -1 : v = (v << 8) Or b(i + k) : Next
            Return v
        End Function

        Private Shared Function BE(b As Byte(), i As Integer, n As Integer, Optional bits As Integer = 8) As Long
            Dim v As Long = 0
            For k As Integer = 0 To n - 1 : v = (v << bits) Or b(i + k) : Next
            Return v
        End Function

        ' Opens a file stream of the given kinds ("wav", "mp3", "wma", "flac", "mp4"); Nothing if missing or not of its kind.
        Private Shared Function OpenFile(path As String, kinds As String) As Chan
            If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then Return Nothing
            Dim c As New Chan With {.Path = path}
            Try
                Using fs As FileStream = File.OpenRead(path)
                    Dim h As Byte() = ReadAt(fs, 0, 65536)
                    If h.Length < 12 Then Return Nothing
                    If kinds.Contains("wav") AndAlso Ascii(h, 0, 4) = "RIFF" AndAlso Ascii(h, 8, 4) = "WAVE" Then
                        Dim i As Integer = 12, fmt As Boolean = False
                        While i + 8 <= h.Length
                            Dim size As Long = LE(h, i + 4, 4)
                            If Ascii(h, i, 4) = "fmt " AndAlso i + 22 <= h.Length Then
                                c.Rate = LE(h, i + 16, 4) : c.Align = Math.Max(1, CInt(LE(h, i + 20, 2))) : fmt = True
                            ElseIf Ascii(h, i, 4) = "data" Then
                                c.Length = Math.Min(size, fs.Length - i - 8)
                                c.Length -= c.Length Mod c.Align
                                Exit While
                            End If
                            Dim nxt As Long = i + 8 + size + (size And 1)
                            If nxt > h.Length Then Exit While
                            i = CInt(nxt)
                        End While
                        If Not fmt OrElse c.Length < 0 OrElse c.Rate <= 0 Then Return Nothing
                        Return c
                    End If
                    If kinds.Contains("mp3") Then
                        Dim start As Long = 0
                        If Ascii(h, 0, 3) = "ID3" Then start = 10 + BE(h, 6, 4, 7) + If((h(5) And &H10) <> 0, 10, 0)
                        Dim tail As Long = fs.Length - start - If(HasV1(fs), 128, 0)
                        Dim a As Byte() = ReadAt(fs, start, 65536)
                        For i As Integer = 0 To a.Length - 4
                            If Mp3Frame(a, i, c, tail - i) Then Return c
                            If start = 0 Then Exit For
                        Next
                    End If
                    If kinds.Contains("wma") AndAlso BitConverter.ToString(h, 0, 16) = "30-26-B2-75-8E-66-CF-11-A6-D9-00-AA-00-62-CE-6C" Then Return c
                    If kinds.Contains("flac") AndAlso Ascii(h, 0, 4) = "fLaC" Then
                        If (h(4) And &H7F) = 0 AndAlso h.Length >= 26 Then
                            Dim v As Long = BE(h, 18, 8)
                            Dim sr As Long = (v >> 44) And &HFFFFF, ch As Integer = CInt((v >> 41) And 7) + 1, total As Long = v And &HFFFFFFFFFL
                            c.Align = ch * 2
                            If sr > 0 Then c.Rate = sr * c.Align
                            If total > 0 Then c.Length = total * c.Align
                        End If
                        Return c
                    End If
                    If kinds.Contains("mp4") AndAlso Ascii(h, 4, 4) = "ftyp" Then Return c
                End Using
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        Private Shared Function HasV1(fs As FileStream) As Boolean
            Return fs.Length >= 128 AndAlso Ascii(ReadAt(fs, fs.Length - 128, 3), 0, 3) = "TAG"
        End Function

        Private Shared ReadOnly kbps As Integer()() = {
            New Integer() {0, 32, 64, 96, 128, 160, 192, 224, 256, 288, 320, 352, 384, 416, 448},
            New Integer() {0, 32, 48, 56, 64, 80, 96, 112, 128, 160, 192, 224, 256, 320, 384},
            New Integer() {0, 32, 40, 48, 56, 64, 80, 96, 112, 128, 160, 192, 224, 256, 320},
            New Integer() {0, 32, 48, 56, 64, 80, 96, 112, 128, 144, 160, 176, 192, 224, 256},
            New Integer() {0, 8, 16, 24, 32, 40, 48, 56, 64, 80, 96, 112, 128, 144, 160}}

        ' Reads an MPEG audio frame header at a(i); sets rate and length (Xing/Info frame count, else audio size / bitrate).
        Private Shared Function Mp3Frame(a As Byte(), i As Integer, c As Chan, audioBytes As Long) As Boolean
            If a(i) <> &HFF OrElse (a(i + 1) And &HE0) <> &HE0 Then Return False
            Dim ver As Integer = (a(i + 1) >> 3) And 3, layer As Integer = (a(i + 1) >> 1) And 3
            Dim bi As Integer = a(i + 2) >> 4, si As Integer = (a(i + 2) >> 2) And 3
            If ver = 1 OrElse layer = 0 OrElse bi = 0 OrElse bi = 15 OrElse si = 3 Then Return False
            Dim sr As Integer = {44100, 48000, 32000}(si) >> If(ver = 3, 0, If(ver = 2, 1, 2))
            Dim ch As Integer = If((a(i + 3) >> 6) = 3, 1, 2)
            Dim bitrate As Integer = kbps(If(ver = 3, 3 - layer, If(layer = 3, 3, 4)))(bi) * 1000
            Dim spf As Integer = If(layer = 3, 384, If(layer = 2 OrElse ver = 3, 1152, 576))
            c.Align = ch * 2 : c.Rate = sr * c.Align
            Dim seconds As Double = audioBytes * 8.0 / bitrate
            For Each off As Integer In {13, 21, 36}
                Dim t As String = Ascii(a, i + off, 4)
                If (t = "Xing" OrElse t = "Info") AndAlso i + off + 12 <= a.Length AndAlso (BE(a, i + off + 4, 4) And 1) <> 0 Then
                    seconds = BE(a, i + off + 8, 4) * spf / CDbl(sr)
                End If
            Next
            c.Length = CLng(Math.Floor(seconds * sr)) * c.Align
            Return True
        End Function

        Public Shared Function BASS_StreamCreateFile(mem As Boolean, file As String, offset As Long, length As Long, flags As StreamCreateFile) As Integer
            Return AddChan(OpenFile(file, "wav mp3"))
        End Function

        Public Shared Function BASS_WMA_StreamCreateFile(mem As Boolean, file As String, offset As Long, length As Long, flags As WMACreateFile) As Integer
            If file IsNot Nothing AndAlso file.Contains("://") Then Return BASS_StreamCreateURL(file, 0, 0, Nothing, 0)
            Return AddChan(OpenFile(file, "wma"))
        End Function

        Public Shared Function BASS_MP4_StreamCreateFile(file As String, flags As Integer) As Integer
            Return AddChan(OpenFile(file, "mp4"))
        End Function

        Public Shared Function BASS_FLAC_StreamCreateFile(mem As Boolean, file As String, offset As Long, length As Long, flags As Integer) As Integer
            Return AddChan(OpenFile(file, "flac"))
        End Function

        Public Shared Function BASS_StreamCreateURL(url As String, offset As Integer, flags As Integer, proc As String, user As Integer) As Integer
            If Not inited Then Return 0
            Try
                Dim req As WebRequest = WebRequest.Create(url)
                req.Timeout = 5000
                If TypeOf req Is HttpWebRequest Then DirectCast(req, HttpWebRequest).ReadWriteTimeout = 5000
                Using resp As WebResponse = req.GetResponse(), s As Stream = resp.GetResponseStream()
                    Dim h(15) As Byte, n As Integer = 0
                    While n < h.Length
                        Dim r As Integer = s.Read(h, n, h.Length - n)
                        If r <= 0 Then Exit While
                        n += r
                    End While
                    If Not IsAudio(h, n) Then Return 0
                End Using
            Catch ex As Exception
                Return 0
            End Try
            Return AddChan(New Chan With {.Path = url})
        End Function

        ' An answer is a stream when it begins as audio does (ID3 tag, MPEG frame, RIFF, Ogg, FLAC, ASF, MP4); a playlist or page is text and gives no stream.
        Private Shared Function IsAudio(h As Byte(), n As Integer) As Boolean
            If n < 12 Then Return False
            If (h(0) = &HFF AndAlso (h(1) And &HE0) = &HE0) OrElse Ascii(h, 4, 4) = "ftyp" Then Return True
            For Each m As String In {"ID3", "RIFF", "OggS", "fLaC"}
                If Ascii(h, 0, m.Length) = m Then Return True
            Next
            Return BitConverter.ToString(h, 0, 4) = "30-26-B2-75"
        End Function

        Public Shared Function BASS_StreamFree(handle As Integer) As Boolean
            Return chans.Remove(handle)
        End Function

        Public Shared Function BASS_ChannelPlay(handle As Integer, restart As Boolean) As Boolean
            Dim c As Chan = Find(handle)
            If c Is Nothing Then Return False
            c.Pos()
            If c.State = PlayingMode.Playing AndAlso Not restart Then Return True
            If restart Then c.Base = 0
            c.Clock.Restart()
            c.State = PlayingMode.Playing
            Return True
        End Function

        Public Shared Function BASS_ChannelStop(handle As Integer) As Boolean
            Dim c As Chan = Find(handle)
            If c Is Nothing Then Return False
            c.Base = c.Pos() : c.Clock.Reset() : c.State = PlayingMode.Stopped
            Return True
        End Function

        Public Shared Function BASS_ChannelPause(handle As Integer) As Boolean
            Dim c As Chan = Find(handle)
            If c Is Nothing Then Return False
            Dim p As Long = c.Pos()
            If c.State <> PlayingMode.Playing Then Return False
            c.Base = p : c.Clock.Reset() : c.State = PlayingMode.Paused
            Return True
        End Function

        Public Shared Function BASS_ChannelIsActive(handle As Integer) As PlayingMode
            Dim c As Chan = Find(handle)
            If c Is Nothing Then Return PlayingMode.Stopped
            c.Pos()
            Return c.State
        End Function

        Public Shared Function BASS_ChannelGetPosition(handle As Integer) As Long
            Dim c As Chan = Find(handle)
            Return If(c Is Nothing, -1L, c.Pos())
        End Function

        Public Shared Function BASS_ChannelSetPosition(handle As Integer, pos As Long) As Boolean
            Dim c As Chan = Find(handle)
            If c Is Nothing OrElse pos < 0 OrElse (c.Length >= 0 AndAlso pos > c.Length) Then Return False
            c.Pos()
            c.Base = pos - pos Mod c.Align
            If c.State = PlayingMode.Playing Then c.Clock.Restart()
            Return True
        End Function

        Public Shared Function BASS_ChannelGetLevel(handle As Integer) As Integer
            Return If(BASS_ChannelIsActive(handle) = PlayingMode.Playing, 0, -1)
        End Function

        ' The buffer arrives as its first element (ByRef); the block copy reaches the elements after it.
        Private Shared Sub Copy(ByRef dest As Byte, ByRef src As Byte, count As Integer)
            If copier Is Nothing Then
                Dim br As Type = GetType(Byte).MakeByRefType()
                Dim dm As New DynamicMethod("CopyBlock", Nothing, {br, br, GetType(Integer)}, GetType(Bass).Module, True)
                Dim il As ILGenerator = dm.GetILGenerator()
                il.Emit(OpCodes.Ldarg_0) : il.Emit(OpCodes.Ldarg_1) : il.Emit(OpCodes.Ldarg_2)
                il.Emit(OpCodes.Cpblk) : il.Emit(OpCodes.Ret)
                copier = CType(dm.CreateDelegate(GetType(CopyBlock)), CopyBlock)
            End If
            If count > 0 Then copier(dest, src, count)
        End Sub

        Public Shared Function BASS_ChannelGetData(handle As Integer, ByRef buffer As Byte, length As Integer) As Integer
            If BASS_ChannelIsActive(handle) <> PlayingMode.Playing Then Return -1
            Dim zeros(Math.Max(length, 1) - 1) As Byte
            Copy(buffer, zeros(0), length)
            Return length
        End Function

        Public Shared Function BASS_CD_GetID(drive As Integer, id As Integer) As String
            Return ""
        End Function

        Public Shared Function BASS_CD_Door(drive As Integer, action As Integer) As Boolean
            Return False
        End Function

        Public Shared Function BASS_CD_StreamCreate(drive As Integer, track As Integer, flags As Integer) As Integer
            Return 0
        End Function

        Public Shared Function BASS_WMA_EncodeOpenFile(freq As Integer, channels As Integer, flags As Integer, bitrate As Integer, file As String) As Integer
            Try
                Dim fs As FileStream = IO.File.Create(file)
                nextHandle += 1
                encoders(nextHandle) = fs
                Return nextHandle
            Catch ex As Exception
                Return 0
            End Try
        End Function

        Public Shared Function BASS_WMA_EncodeSetTag(handle As Integer, tag As String, text As String) As Boolean
            Return encoders.ContainsKey(handle)
        End Function

        Public Shared Function BASS_WMA_EncodeWrite(handle As Integer, ByRef buffer As Byte, length As Integer) As Boolean
            Dim fs As FileStream = Nothing
            If Not encoders.TryGetValue(handle, fs) OrElse length < 0 Then Return False
            Dim data(Math.Max(length, 1) - 1) As Byte
            Copy(data(0), buffer, length)
            fs.Write(data, 0, length)
            Return True
        End Function

        Public Shared Sub BASS_WMA_EncodeClose(handle As Integer)
            Dim fs As FileStream = Nothing
            If encoders.TryGetValue(handle, fs) Then fs.Close() : encoders.Remove(handle)
        End Sub

        Private Shared ReadOnly genres As String() = ("Blues|Classic Rock|Country|Dance|Disco|Funk|Grunge|Hip-Hop|Jazz|Metal|New Age|Oldies|Other|Pop|R&B|Rap|Reggae|Rock|Techno|Industrial|" &
            "Alternative|Ska|Death Metal|Pranks|Soundtrack|Euro-Techno|Ambient|Trip-Hop|Vocal|Jazz+Funk|Fusion|Trance|Classical|Instrumental|Acid|House|Game|Sound Clip|Gospel|Noise|" &
            "AlternRock|Bass|Soul|Punk|Space|Meditative|Instrumental Pop|Instrumental Rock|Ethnic|Gothic|Darkwave|Techno-Industrial|Electronic|Pop-Folk|Eurodance|Dream|Southern Rock|Comedy|Cult|Gangsta|" &
            "Top 40|Christian Rap|Pop/Funk|Jungle|Native American|Cabaret|New Wave|Psychadelic|Rave|Showtunes|Trailer|Lo-Fi|Tribal|Acid Punk|Acid Jazz|Polka|Retro|Musical|Rock & Roll|Hard Rock").Split("|"c)

        Private Shared Function Genre(g As String) As String
            Dim m = System.Text.RegularExpressions.Regex.Match(g, "^(?:\((\d+)\)(.*)|(\d+))$")
            If Not m.Success Then Return g
            If m.Groups(2).Value.Trim() <> "" Then Return m.Groups(2).Value.Trim()
            Dim n As Integer = CInt(m.Groups(1).Value & m.Groups(3).Value)
            Return If(n < genres.Length, genres(n), "")
        End Function

        Private Shared Function Decode(enc As Byte, b As Byte(), i As Integer, n As Integer) As String
            If n <= 0 Then Return ""
            Dim e As Encoding = Encoding.GetEncoding(28591)
            If enc = 3 Then e = Encoding.UTF8
            If enc = 2 Then e = Encoding.BigEndianUnicode
            If enc = 1 Then e = If(b(i) = &HFE, Encoding.BigEndianUnicode, Encoding.Unicode)
            Return e.GetString(b, i, n).Trim(ChrW(&HFEFF), " "c, ChrW(0))
        End Function

        ' Reads ID3v2.3/2.4 text and comment frames, then fills the rest from an ID3v1 tag.
        Private Shared Function ReadTags(path As String) As Dictionary(Of String, String)
            Dim t As New Dictionary(Of String, String)
            Try
                Using fs As FileStream = File.OpenRead(path)
                    Dim h As Byte() = ReadAt(fs, 0, 10)
                    If Ascii(h, 0, 3) = "ID3" AndAlso (h(3) = 3 OrElse h(3) = 4) Then
                        Dim v4 As Boolean = h(3) = 4
                        Dim tag As Byte() = ReadAt(fs, 0, 10 + CInt(BE(h, 6, 4, 7)))
                        Dim i As Integer = 10
                        If (h(5) And &H40) <> 0 Then i += If(v4, CInt(BE(tag, 10, 4, 7)), 4 + CInt(BE(tag, 10, 4)))
                        Dim names As New Dictionary(Of String, String) From {{"TIT2", "TITL"}, {"TPE1", "ARTI"}, {"TALB", "ALBM"}, {"TRCK", "TRCK"}, {"TYER", "YEAR"}, {"TDRC", "YEAR"}, {"TCON", "GNRE"}, {"COMM", "CMNT"}}
                        While i + 10 <= tag.Length AndAlso tag(i) <> 0
                            Dim id As String = Ascii(tag, i, 4)
                            Dim size As Integer = CInt(If(v4, BE(tag, i + 4, 4, 7), BE(tag, i + 4, 4)))
                            If size < 0 OrElse i + 10 + size > tag.Length Then Exit While
                            If size > 0 AndAlso names.ContainsKey(id) AndAlso Not t.ContainsKey(names(id)) Then
                                If id = "COMM" Then
                                    Dim parts As String() = Decode(tag(i + 10), tag, i + 14, size - 4).Split(ChrW(0))
                                    t("CMNT") = parts(parts.Length - 1).Trim(ChrW(&HFEFF), " "c)
                                Else
                                    Dim s As String = Decode(tag(i + 10), tag, i + 11, size - 1).Split(ChrW(0))(0)
                                    t(names(id)) = If(id = "TCON", Genre(s), s)
                                End If
                            End If
                            i += 10 + size
                        End While
                    End If
                    If HasV1(fs) Then
                        Dim v1 As Byte() = ReadAt(fs, fs.Length - 128, 128)
                        Dim f As New Dictionary(Of String, String) From {{"TITL", Decode(0, v1, 3, 30)}, {"ARTI", Decode(0, v1, 33, 30)}, {"ALBM", Decode(0, v1, 63, 30)}, {"YEAR", Decode(0, v1, 93, 4)},
                            {"CMNT", Decode(0, v1, 97, If(v1(125) = 0, 28, 30))}, {"TRCK", If(v1(125) = 0 AndAlso v1(126) <> 0, CStr(v1(126)), "")}, {"GNRE", Genre(CStr(v1(127)))}}
                        For Each kv In f
                            If Not t.ContainsKey(kv.Key) OrElse t(kv.Key) = "" Then t(kv.Key) = kv.Value
                        Next
                    End If
                End Using
            Catch ex As Exception
            End Try
            Return t
        End Function

        ' Evaluates a tag format: %TITL %ARTI %ALBM %TRCK %YEAR %GNRE %CMNT and %IFV1(x,a).
        Private Shared Function Expand(f As String, t As Dictionary(Of String, String)) As String
            Dim sb As New StringBuilder, i As Integer = 0
            While i < f.Length
                Dim name As String = If(f(i) = "%"c AndAlso i + 5 <= f.Length, f.Substring(i + 1, 4), "")
                If name = "IFV1" AndAlso i + 5 < f.Length AndAlso f(i + 5) = "("c Then
                    Dim args As New List(Of String), depth As Integer = 0, start As Integer = i + 6, k As Integer = start
                    While k < f.Length
                        If f(k) = "("c Then
                            depth += 1
                        ElseIf f(k) = ")"c AndAlso depth > 0 Then
                            depth -= 1
                        ElseIf (f(k) = ")"c OrElse f(k) = ","c) AndAlso depth = 0 Then
                            args.Add(f.Substring(start, k - start)) : start = k + 1
                            If f(k) = ")"c Then Exit While
                        End If
                        k += 1
                    End While
                    If args.Count >= 2 AndAlso Expand(args(0), t) <> "" Then sb.Append(Expand(args(1), t))
                    i = k + 1
                ElseIf name <> "" AndAlso "TITL ARTI ALBM TRCK YEAR GNRE CMNT".Contains(name) Then
                    Dim v As String = Nothing
                    If t.TryGetValue(name, v) Then sb.Append(v)
                    i += 5
                Else
                    sb.Append(f(i)) : i += 1
                End If
            End While
            Return sb.ToString()
        End Function

        Public Shared Function TAGS_Read(handle As Integer, fmt As String) As String
            Dim c As Chan = Find(handle)
            If c Is Nothing OrElse fmt Is Nothing Then Return ""
            If c.Tags Is Nothing Then c.Tags = If(File.Exists(c.Path), ReadTags(c.Path), New Dictionary(Of String, String))
            Return Expand(fmt, c.Tags)
        End Function

    End Class

End Namespace
