' Groups several form routines that share the form's fields: a CD title lookup against freedb
' mirrors, conversion of the current track list into the gamelist array, background and button
' drawing onto the back surface, theme sound loading, and presentation of the back surface to the
' screen. DrawBackground and DrawButtons only paint into back, and FlipSurfaces copies back to
' front, rotating it through SurfaceBackRotatedSrc and SurfaceBackRotated first when RotatedPlus90
' is set. CreateBezel and RestoreBezel work on the same artwork\<rom>.zip path under mamepath,
' with an optional .bak.zip copy beside it, and both build the zip through AddFileToZip and
' GetByteArrayFromFile.
Imports Microsoft.win32
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Math
Imports System.Threading
Imports System.IO
Imports Microsoft.DirectX.DirectDraw
Imports Microsoft.DirectX.DirectSound
Imports OrganicBit.Zip
Imports Freedb

Partial Public Class mainform
    Inherits System.Windows.Forms.Form



    Function getcdtitle() As String

        '-----------------------------------------------------------------------------
        '  FUNCTION: getcdtitle
        ' PURPOSE: Gets cd title info from the freedb site. 
        '-----------------------------------------------------------------------------
        drivenum = -1

        ' Resume Next lets a failing ID call on a missing drive fall through with drivenum still
        ' -1, and Err.Number is then checked before a drive is accepted.
        On Error Resume Next

        ' Drives are probed in the order 0, 1, 2, and the first one that answers wins, because
        ' each later probe runs only while drivenum is still -1.
        If BassLib2.Bass.BASS_CD_GetID(0, 2).ToString <> "" Then
            If Err.Number = 0 Then drivenum = 0
        End If
        Err.Clear()
        If drivenum = -1 Then
            If BassLib2.Bass.BASS_CD_GetID(1, 2).ToString <> "" Then
                If Err.Number = 0 Then drivenum = 1
            End If
        End If
        Err.Clear()
        If drivenum = -1 Then
            If BassLib2.Bass.BASS_CD_GetID(2, 2).ToString <> "" Then
                If Err.Number = 0 Then drivenum = 2
            End If
        End If
        Err.Clear()
        ' From here until the mirror queries, any runtime error jumps to L0 and the function
        ' returns an empty string.
        On Error GoTo L0

        If drivenum = -1 Then
            getcdtitle = ""
            Exit Function
        End If

        Dim Response As String, i As QueryResult, Results As QueryResultCollection, cddb As FreedbHelper

        Dim cdid As String
        ' The TOC text has its spaces replaced by "+" before it is used as the query id, e.g. "1
        ' 150 2000" becomes "1+150+2000".
        cdid = Replace(BassLib2.Bass.BASS_CD_GetID(drivenum, 2), " ", "+") 'toc


        Dim res As QueryResult
        Results = New QueryResultCollection()

        cddb = New FreedbHelper()
        cddb.UserName = "test"
        cddb.Hostname = "abc.company"
        cddb.ClientName = "RalveRix"
        cddb.Version = "1.0"
        cddb.SetDefaultSiteAddress("freedb.freedb.org")
        ' The mirrors are tried in a fixed order, and each later one is queried only if the
        ' previous Query raised an error. A query that returns a response code without raising an
        ' error stops the chain, even if that code is not a success.
        On Error Resume Next
        Err.Clear()
        Response = cddb.Query(cdid, res, Results) 'lookup
        If Err.Number <> 0 Then        'failed so try other site 
            Err.Clear()
            cddb.SetDefaultSiteAddress("uk.freedb.org")
            Response = cddb.Query(cdid, res, Results) 'lookup
        End If

        If Err.Number <> 0 Then          'failed so try other site 
            Err.Clear()
            cddb.SetDefaultSiteAddress("us.freedb.org")
            Response = cddb.Query(cdid, res, Results) 'lookup
        End If

        If Err.Number <> 0 Then          'failed so try other site 
            Err.Clear()
            cddb.SetDefaultSiteAddress("ca.freedb.org")
            Response = cddb.Query(cdid, res, Results) 'lookup
        End If

        ' Errors are raised by all four mirrors, so there is no title.
        If Err.Number <> 0 Then
            getcdtitle = ""
            Exit Function
        End If
        ' Past this point errors are no longer trapped here and reach the caller.
        On Error GoTo 0

        If (Response = "210" Or Response = "211" Or Response = "200") Then
            'response was successful
        Else
            getcdtitle = ""
            Exit Function
        End If

        ' For 200 the single result is already in res. For 210 and 211 the whole collection is
        ' walked and res ends up holding the last entry.
        If (Response = "210" Or Response = "211") Then
            'multiple exact matches found
            Dim Enumerator As IQueryResultEnumerator
            Enumerator = Results.GetEnumerator()
            While (Enumerator.MoveNext())
                i = Enumerator.Current
                res = i
            End While
        End If
        ' The result reads "Title - Artist", for example "Album - Band".
        getcdtitle = res.Title & " - " & res.Artist
        Exit Function
L0:
        getcdtitle = ""
    End Function

    Sub loadcurrentplaylist()
        '-----------------------------------------------------------------------------
        '  FUNCTION: loadcurrentplaylist
        ' PURPOSE: load the cd tracks into the gamelist array (thought it was easier that way) 
        '-----------------------------------------------------------------------------
        Dim tot As Integer


        tot = 1
        ' Tracks are copied from index 1 of currenttracks into gamelist from index 1. Entries with
        ' an empty Title are skipped without leaving gaps, so tot only counts copied tracks.
        ClearGameList()
        For reusedint = 1 To UBound(currenttracks)

            If currenttracks(reusedint).Title <> "" Then
                gamelist(tot).gamename = currenttracks(reusedint).Title
                gamelist(tot).romname = currenttracks(reusedint).SourceURL
                gamelist(tot).category = currenttracks(reusedint).Artist
                gamelist(tot).year = currenttracks(reusedint).Album
                gamelist(tot).manufacturer = currenttracks(reusedint).Genre
                ' xres keeps the track's original index in currenttracks, so after skipped entries
                ' it can differ from the gamelist index.
                gamelist(tot).xres = reusedint
                gamelist(tot).gameinfo = "juke"
                gamelist(tot).nplayers = "1CLICK"
                ' gameinfo2 gets the folder part of SourceURL, e.g. "D:\Music\a.mp3" gives
                ' "D:\Music". With no backslash, or one only in the first position, it falls back
                ' to "c:\".
                If InStrRev(currenttracks(reusedint).SourceURL, "\") > 1 Then
                    gamelist(tot).gameinfo2 = Mid(currenttracks(reusedint).SourceURL, 1, InStrRev(currenttracks(reusedint).SourceURL, "\") - 1)
                Else
                    gamelist(tot).gameinfo2 = "c:\"
                End If

                ' maxgames ends equal to the number of copied tracks.
                maxgames = tot
                tot += 1
            End If
        Next

        ' With no copied tracks, entry 1 becomes a single placeholder with the no-music text and
        ' an empty romname, and maxgames is 1.
        If gamelist(1).gamename = "" Then
            gamelist(1).gamename = langtext.NoMusicFound
            gamelist(1).romname = ""
            maxgames = 1
        End If
    End Sub

    Sub DrawBackground()

        ' desrect always covers the whole screen. srcrect starts as the whole background surface
        ' and is then narrowed by the pan below.
        desrect.X = 0
        desrect.Y = 0
        desrect.Width = widthScreen
        desrect.Height = heightScreen
        srcrect.X = 0
        srcrect.Y = 0
        srcrect.Width = surfacebak.SurfaceDescription.Width
        srcrect.Height = surfacebak.SurfaceDescription.Height
        ' The pan moves XPos and YPos back and forth between 0 and MaxX or MaxY. A direction of -1
        ' means the value is growing. At each bound the value is clamped, the direction flips, and
        ' a new step of 0.02 plus Rnd/5 is picked, so the step lies between 0.02 and just under
        ' 0.22 per frame.
        If anibak.Enabled = True Then
            If anibak.Xdir = -1 Then
                anibak.XPos = anibak.XPos + anibak.Xinc
                If anibak.XPos > anibak.MaxX Then
                    anibak.XPos = anibak.MaxX
                    anibak.Xinc = 0.02 + Rnd(0.5) / 5
                    anibak.Xdir = 1
                End If
            Else
                anibak.XPos = anibak.XPos - anibak.Xinc
                If anibak.XPos < 0 Then
                    anibak.XPos = 0
                    anibak.Xinc = 0.02 + Rnd(0.5) / 5
                    anibak.Xdir = -1
                End If
            End If
            If anibak.Ydir = -1 Then
                anibak.YPos = anibak.YPos + anibak.Yinc
                If anibak.YPos > anibak.MaxY Then
                    anibak.YPos = anibak.MaxY
                    anibak.Yinc = 0.02 + Rnd(0.5) / 5
                    anibak.Ydir = 1
                End If
            Else
                anibak.YPos = anibak.YPos - anibak.Yinc
                If anibak.YPos < 0 Then
                    anibak.YPos = 0
                    anibak.Yinc = 0.02 + Rnd(0.5) / 5
                    anibak.Ydir = -1
                End If
            End If
            ' The crop is applied on both sides, so the view stays centred on the surface. For
            ' example, with an 800-wide surface and XPos 10.4, X becomes 10 and Width becomes 800
            ' - Round(20.8) = 779. The crop is skipped when the emulator background is selected
            ' and that emulator has a Background set.
            If curBak <> BakSelected.emu OrElse Emulators(CurEmulator).Background = "" Then
                srcrect.X = srcrect.X + Round(anibak.XPos)
                srcrect.Y = srcrect.Y + Round(anibak.YPos)
                srcrect.Width = srcrect.Width - Round(anibak.XPos * 2)
                srcrect.Height = srcrect.Height - Round(anibak.YPos * 2)
            End If
        End If

        ' When GameListType is 30 and DoneMenuAniRight is set, no background is drawn and the back
        ' surface is only blacked out.
        If GameListType <> 30 OrElse DoneMenuAniRight = False Then
            If DisplayBackgroundImage Then

                If BackgroundVideos(curBak).used Then


                    ' A change of curBak stops and reinitialises the player if something is
                    ' playing, then opens and starts the new file. With an unchanged curBak, a
                    ' finished video is restarted, so the video loops.
                    If oldBak <> curBak Then
                        oldBak = curBak
                        If Functions2.IsPlaying() = 1 Then
                            StopVideo()
                            UninitializeVideoPlayer()
                            InitializeVideoPlayer()
                        End If
                        OpenVideo(BackgroundVideos(curBak).filename, HDC, False)
                        StartVideo()
                    Else
                        If VideoComplete() = 1 Then StartVideo()
                    End If

                    ' With alpha blending on, the video surface is filled with 0 before the frame
                    ' is drawn and SnapBrightness is passed as alpha. alpha is reset to 0 after
                    ' the draw.
                    If AlphaBlendVideos Then

                        surfacevideos(curBak).ColorFill(0)
                        alpha = SnapBrightness

                    Else
                        alpha = 0
                    End If
                    HDC = surfacevideos(curBak).GetDC
                    DrawNewFrame(HDC, surfacevideos(curBak).SurfaceDescription.Width, surfacevideos(curBak).SurfaceDescription.Height, alpha)
                    surfacevideos(curBak).ReleaseDC(HDC)

                    ' The size is taken from the video surface, less any pan crop set above. X and
                    ' Y keep any pan offset set above.
                    srcrect.Width = surfacevideos(curBak).SurfaceDescription.Width - (surfacebak.SurfaceDescription.Width - srcrect.Width)
                    ' For example, with an 800-wide background, a pan width of 779 and a 640-wide
                    ' video, the video source width is 640 - 21 = 619.
                    srcrect.Height = surfacevideos(curBak).SurfaceDescription.Height - (surfacebak.SurfaceDescription.Height - srcrect.Height)
                    back.Draw(desrect, surfacevideos(curBak), srcrect, DrawWait)
                    alpha = 0
                Else
                    ' When the selected background is not a video, any playing video is stopped
                    ' and the player reinitialised before the still image is drawn.
                    If Functions2.IsPlaying() = 1 Then
                        StopVideo()
                        UninitializeVideoPlayer()
                        InitializeVideoPlayer()
                    End If
                    back.Draw(desrect, surfacebak, srcrect, DrawWait)
                End If
            ElseIf DisplayBakSnap Then
                ' In the other case the image is drawn, but the back surface is then blacked out.
                ' Fullscreen uses ColorFill(0), and windowed mode stretches a 100x100 area of
                ' SurfaceBlack over the back surface with the ble effects.
                If CountNoScreenshots > 27 OrElse displaybak Then
                    back.Draw(desrect, surfacebak, srcrect, DrawWait)
                Else
                    back.Draw(desrect, surfacebak, srcrect, DrawWait)
                    If Windowed = False Then
                        back.ColorFill(0)
                    Else
                        back.Draw(New Rectangle(0, 0, back.SurfaceDescription.Width, back.SurfaceDescription.Height), SurfaceBlack, New Rectangle(0, 0, 100, 100), DrawFlags.DoEffects Or DrawWait, ble)
                    End If

                End If

            Else
                If Windowed = False Then
                    back.ColorFill(0)
                Else
                    back.Draw(New Rectangle(0, 0, back.SurfaceDescription.Width, back.SurfaceDescription.Height), SurfaceBlack, New Rectangle(0, 0, 100, 100), DrawFlags.DoEffects Or DrawWait, ble)

                End If
            End If
        Else
            If Windowed = False Then
                back.ColorFill(0)
            Else
                back.Draw(New Rectangle(0, 0, back.SurfaceDescription.Width, back.SurfaceDescription.Height), SurfaceBlack, New Rectangle(0, 0, 100, 100), DrawFlags.DoEffects Or DrawWait, ble)

            End If
        End If
    End Sub

    Sub DrawButtons()

        ' Themes other than V2 place the buttons relative to the right screen edge. Exit sits at
        ' widthScreen - 50, and Home sits left of it by the exit image width plus 5. For example,
        ' with a width of 800 and a 32-wide exit image, Exit is at 750 and Home at 713. Both are
        ' raised by amoffset.
        If IsV2Theme = False Then
            If ArcadeMode = False OrElse DisplayTitle Then
                If ShowButtons = True Then
                    If DisableExit = False OrElse ServiceMode Then
                        back.DrawFast(widthScreen - 50, 42 - amoffset, surfaceexitnofocus, DrawFastFlags.SourceColorKey Or DrawFastWait)
                    End If
                End If
            End If

            If EnableStartPAge AndAlso ShowButtons = True Then
                If ArcadeMode = False OrElse DisplayTitle Then
                    back.DrawFast(widthScreen - 50 - (surfaceexitnofocus.SurfaceDescription.Width + 5), 42 - amoffset, surfacehomenofocus, DrawFastFlags.SourceColorKey Or DrawFastWait)
                End If
            End If
        Else
            ' V2 themes take positions from ThemePositions. Here the exit button is not gated by
            ' ArcadeMode or DisplayTitle, while the home button still is.
            If ShowButtons = True Then
                If DisableExit = False OrElse ServiceMode Then
                    back.DrawFast(ThemePositions.ExitNoFocus.X, ThemePositions.ExitNoFocus.Y, surfaceexitnofocus, DrawFastFlags.SourceColorKey Or DrawFastWait)
                End If
            End If

            If EnableStartPAge AndAlso ShowButtons = True Then
                If ArcadeMode = False OrElse DisplayTitle Then
                    back.DrawFast(ThemePositions.HomeNoFocus.X, ThemePositions.HomeNoFocus.Y, surfacehomenofocus, DrawFastFlags.SourceColorKey Or DrawFastWait)
                End If
            End If
        End If
    End Sub

    Sub LoadSoundFiles()
        ' Intro, select and focus sounds are loaded only from the current theme folder.
        LoadSoundFile(Application.StartupPath & themedir & "introsound.wav", IntroWav)
        LoadSoundFile(Application.StartupPath & themedir & "select.wav", SelectWav)
        LoadSoundFile(Application.StartupPath & themedir & "focus.wav", FocusWav)
        ' Launch and exit-screensaver sounds fall back to the Default theme's MEDIA folder when
        ' the current theme lacks them.
        If File.Exists(Application.StartupPath & themedir & "launch.wav") Then
            LoadSoundFile(Application.StartupPath & themedir & "launch.wav", LaunchWav)
        Else
            LoadSoundFile(Application.StartupPath & "\themes\Default - Default\MEDIA\launch.wav", LaunchWav)
        End If
        If File.Exists(Application.StartupPath & themedir & "exitscreensaver.wav") Then
            LoadSoundFile(Application.StartupPath & themedir & "exitscreensaver.wav", ExitSaverWav)
        Else
            LoadSoundFile(Application.StartupPath & "\themes\Default - Default\MEDIA\exitscreensaver.wav", ExitSaverWav)
        End If
    End Sub

    Private Sub Rotate()
    End Sub

    ''' <summary>
    ''' Each GXDraw overload passes its arguments straight to the matching Surface Draw or DrawFast
    ''' call on destsurface.
    ''' </summary>
    Private Sub GXDraw(ByVal destsurface As Surface, ByVal desrect As Rectangle, ByVal srcsurface As Surface, ByVal srcrect As Rectangle, ByVal flags As DrawFlags, ByVal ble As DrawEffects, Optional ByVal Rotated As Boolean = False)

        destsurface.Draw(desrect, srcsurface, srcrect, flags, ble)
    End Sub

    Private Sub GXDraw(ByVal destsurface As Surface, ByVal desrect As Rectangle, ByVal srcsurface As Surface, ByVal srcrect As Rectangle, ByVal flags As DrawFlags, Optional ByVal Rotated As Boolean = False)

        destsurface.Draw(desrect, srcsurface, srcrect, flags)
    End Sub

    Private Sub GXDraw(ByVal destsurface As Surface, ByVal srcsurface As Surface, ByVal flags As DrawFlags, Optional ByVal Rotated As Boolean = False)

        destsurface.Draw(srcsurface, flags)
    End Sub

    Private Sub GXDraw(ByVal destsurface As Surface, ByVal desrect As Rectangle, ByVal srcsurface As Surface, ByVal flags As DrawFlags, Optional ByVal Rotated As Boolean = False)

        destsurface.Draw(desrect, srcsurface, flags)
    End Sub

    Private Sub GXDraw(ByVal destsurface As Surface, ByVal x As Integer, ByVal y As Integer, ByVal srcsurface As Surface, ByVal flags As DrawFastFlags, Optional ByVal Rotated As Boolean = False)

        destsurface.DrawFast(x, y, srcsurface, flags)
    End Sub

    Private Sub GXDraw(ByVal destsurface As Surface, ByVal x As Integer, ByVal y As Integer, ByVal srcsurface As Surface, ByVal srcrect As Rectangle, ByVal flags As DrawFastFlags, Optional ByVal Rotated As Boolean = False)

        destsurface.DrawFast(x, y, srcsurface, srcrect, flags)
    End Sub

    ''' <summary>
    ''' desarray maps a pixel at column i and row j to (i+1)*heightScreen - (j+1). With heightScreen
    ''' 600, (0,0) gives 599, (1,0) gives 1199 and (0,1) gives 598, so consecutive pixels of a row
    ''' land one column of heightScreen entries apart. The outer loop runs heightScreen+1 times, and
    ''' the array holds (widthScreen+6)*heightScreen+1 entries.
    ''' </summary>
    Private Sub CreateRotateArrays()
        Dim m As Integer
        Dim x As Integer, y As Integer
        ReDim desarray(((widthScreen + 6) * heightScreen))
        Dim id As Integer
        id = (widthScreen * heightScreen)
        m = 0
        y = 1
        For j As Integer = 0 To heightScreen
            x = 0
            For i As Integer = 0 To widthScreen - 1
                x = x + heightScreen
                desarray(m) = x - y
                m = m + 1
            Next
            y = y + 1
        Next
    End Sub

    Private Sub FlipSurfaces(ByVal OverrideNoWaitVsync As Boolean)

        If Windowed = False Then
            ' The rotated path copies back into SurfaceBackRotatedSrc, locks it for reading and
            ' SurfaceBackRotated for writing, and hands the raw data pointers to the rotate
            ' routine. The 16-bit variant is used when dc16BitColour is set.
            If RotatedPlus90 Then
                SurfaceBackRotatedSrc.DrawFast(0, 0, back, DrawFastWait)
                hdc = SurfaceBackRotatedSrc.Lock(LockFlags.Wait Or LockFlags.ReadOnly).Data.InternalData
                Try
                HDC2 = SurfaceBackRotated.Lock(LockFlags.DoNotWait Or LockFlags.WriteOnly).Data.InternalData
                ' The nested Finally blocks release each lock even if the rotation throws, the
                ' inner lock first.
                Try
                If dc16BitColour Then
                    SurfaceRotateSix(hdc, HDC2, widthScreen, heightScreen)
                Else
                    SurfaceRotate(hdc, HDC2, widthScreen, heightScreen)
                End If
                Finally
                SurfaceBackRotated.Unlock()
                End Try
                Finally
                SurfaceBackRotatedSrc.Unlock()
                End Try
                ' With a dead zone the image is drawn at half of DeadZoneX and DeadZoneY, e.g. 100
                ' and 60 place it at (50,30). RotatedFlip draws through Draw with the bleflip
                ' effects instead of DrawFast.
                If RotatedFlip = False Then
                    If DeadZoneApplied = False Then
                        front.DrawFast(0, 0, SurfaceBackRotated, DrawFastWait)
                    Else
                        front.DrawFast(DeadZoneX / 2, DeadZoneY / 2, SurfaceBackRotated, DrawFastWait)
                    End If
                Else
                    If DeadZoneApplied = False Then
                        front.Draw(SurfaceBackRotated, DrawWait Or DrawFlags.DoEffects, bleflip)
                    Else
                        front.Draw(New Rectangle(DeadZoneX / 2, DeadZoneY / 2, SurfaceBackRotated.SurfaceDescription.Width, SurfaceBackRotated.SurfaceDescription.Height), SurfaceBackRotated, DrawWait Or DrawFlags.DoEffects, bleflip)

                    End If
                End If
                ' The vertical-blank wait runs unless NoWaitVsync is set and no override is given.
                ' Any exception from the wait is ignored so presentation continues.
                If NoWaitVsync = False Or OverrideNoWaitVsync Then

                    Try
                        draw.WaitForVerticalBlank(WaitVbFlags.BlockEnd)
                    Catch
                    End Try
                End If
            Else


                ' Without a dead zone a real page flip is used, with or without vsync. With a dead
                ' zone the back surface is blitted at the half dead-zone offset instead, after a
                ' vertical-blank wait when vsync applies.
                If NoWaitVsync = False Or OverrideNoWaitVsync Then
                    If DeadZoneApplied = False Then
                        front.Flip(back, Microsoft.DirectX.DirectDraw.FlipFlags.Wait)
                    Else
                        Try
                            draw.WaitForVerticalBlank(WaitVbFlags.BlockEnd)
                        Catch
                        End Try

                        front.DrawFast(DeadZoneX / 2, DeadZoneY / 2, back, DrawFastFlags.DoNotWait)
                    End If
                Else
                    If DeadZoneApplied = False Then
                        front.Flip(back, Microsoft.DirectX.DirectDraw.FlipFlags.NoVSync Or Microsoft.DirectX.DirectDraw.FlipFlags.Wait)
                    Else
                        front.DrawFast(DeadZoneX / 2, DeadZoneY / 2, back, DrawFastFlags.DoNotWait)
                    End If
                End If
            End If
        Else
            ' Windowed mode copies back to the form's screen position, Left plus half of picdiffx
            ' and Top plus picdiffy, and only while the form has focus. The wait here is for the
            ' start of the blank, not its end.
            If Me.Focused Then
                front.Draw(New Rectangle(Left + CInt(picdiffx / 2), Top + picdiffy, widthScreen, heightScreen), back, New Rectangle(0, 0, widthScreen, heightScreen), DrawWait)
            End If
            If NoWaitVsync = False Or OverrideNoWaitVsync Then
                Try
                    draw.WaitForVerticalBlank(WaitVbFlags.BlockBegin)
                Catch

                End Try
            End If
        End If
    End Sub

    Private Sub setckblack()
        ' Both colour-key bounds are set to black, so only black is keyed. In 16-bit mode the raw
        ' value 0 is used. Otherwise the ARGB value of opaque black is used, which has its alpha
        ' byte set.
        If Use16BitColour Then
            ck.ColorSpaceHighValue = 0
            ck.ColorSpaceLowValue = 0
        Else
            ck.ColorSpaceHighValue = Color.FromArgb(0, 0, 0).ToArgb
            ck.ColorSpaceLowValue = Color.FromArgb(0, 0, 0).ToArgb
        End If
    End Sub


    Private Function RestoreBezel(ByVal RomName As String) As Boolean


        Try
            ' The name is lowercased and every ".zip" is removed, e.g. "Pacman.ZIP" becomes
            ' "pacman".
            RomName = Replace(LCase(RomName), ".zip", "")
            ' A backup from an earlier artwork file is copied back over the zip and then deleted.
            ' Without a backup the zip is simply deleted. Any exception returns False.
            If File.Exists(mamepath & "\artwork\" & RomName & ".bak.zip") Then
                File.Copy(mamepath & "\artwork\" & RomName & ".bak.zip", mamepath & "\artwork\" & RomName & ".zip", True)
                File.Delete(mamepath & "\artwork\" & RomName & ".bak.zip")
            Else
                If File.Exists(mamepath & "\artwork\" & RomName & ".zip") Then File.Delete(mamepath & "\artwork\" & RomName & ".zip")
            End If

        Catch
            Return False

        End Try
        Return True


    End Function

    Private Function CreateBezel(ByVal RomName As String) As Boolean

        Try
            ' Both the bezel image and the mask must exist in MEDIA\BEZEL. Otherwise nothing is
            ' written and False is returned.
            If File.Exists(Application.StartupPath & "\MEDIA\BEZEL\" & BezelImage) Then
                If File.Exists(Application.StartupPath & "\MEDIA\BEZEL\" & BezelMask) Then
                    RomName = Replace(LCase(RomName), ".zip", "")
                    If Not Directory.Exists(mamepath & "\artwork") Then Directory.CreateDirectory(mamepath & "\artwork")
                    ' A bezel is written only when neither artwork\<rom>.zip nor an artwork\<rom>
                    ' folder exists, so existing artwork for the rom is left alone and False is
                    ' returned.
                    If Not File.Exists(mamepath & "\artwork\" & RomName & ".zip") And Not Directory.Exists(mamepath & "\artwork\" & RomName) Then
                        If File.Exists(mamepath & "\artwork\" & RomName & ".zip") Then
                            If Not File.Exists(mamepath & "\artwork\" & RomName & ".bak.zip") Then
                                File.Copy(mamepath & "\artwork\" & RomName & ".zip", mamepath & "\artwork\" & RomName & ".bak.zip", True)
                            End If
                            File.Delete(mamepath & "\artwork\" & RomName & ".zip")
                        End If
                        ' The zip gets three entries: bezel.art renamed to <rom>.art, the image as
                        ' bezel.png and the mask as bezelmask.png.
                        Dim bezelZip As New ZipWriter(mamepath & "\artwork\" & RomName & ".zip")
                        Try
                        AddFileToZip(bezelZip, Application.StartupPath & "\MEDIA\BEZEL\bezel.art", RomName & ".art")
                        AddFileToZip(bezelZip, Application.StartupPath & "\MEDIA\BEZEL\" & BezelImage, "bezel.png")
                        AddFileToZip(bezelZip, Application.StartupPath & "\MEDIA\BEZEL\" & BezelMask, "bezelmask.png")
                        bezelZip.Close()
                        Catch
                            bezelZip.Close()
                            File.Delete(mamepath & "\artwork\" & RomName & ".zip")
                            Return False
                        End Try
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch
            Return False
        End Try
    End Function


    Private Function AddFileToZip(ByRef zipfile As ZipWriter, ByVal FilePath As String, Optional ByVal AsFile As String = "") As Boolean

        Dim Buffer() As Byte
        Dim LenOfBuffer As Integer
        Dim FileNameForZip As String

        ' Without AsFile the entry name is the text after the last backslash, e.g. "C:\m\b.png"
        ' gives "b.png". A path with no backslash is used whole.
        If AsFile = "" Then
            FileNameForZip = Mid(FilePath, InStrRev(FilePath, "\") + 1)
        Else
            FileNameForZip = AsFile
        End If


        ' The entry is added before any data is written, so the bytes written next belong to this
        ' entry.
        Dim NewFilesInZip As ZipEntry = New ZipEntry(FileNameForZip)
        zipfile.AddEntry(NewFilesInZip)

        ' The buffer holds the file size plus one byte, because the read below asks for
        ' filesize+1 bytes.
        ReDim Buffer(CInt(New FileInfo(FilePath).Length))
        LenOfBuffer = GetByteArrayFromFile(FilePath, Buffer)
        ' Only the count returned by the read is written, not the whole buffer length.
        zipfile.Write(Buffer, 0, LenOfBuffer)

        ' Returns True whenever it finishes. Failures reach the caller as exceptions, and
        ' CreateBezel catches them.
        Return True

    End Function

    Private Function GetByteArrayFromFile(ByVal FilePath As String, ByRef Buffer() As Byte) As Integer

        ' The whole file is requested in a single Read call, and the number of bytes actually read
        ' is returned. The stream is closed in Finally even if the read throws.
        Dim fs As FileStream = File.OpenRead(FilePath)
        Try
        Dim info As New FileInfo(FilePath)
        Dim filesize As Integer = CInt(info.Length)

        GetByteArrayFromFile = fs.Read(Buffer, 0, filesize + 1)
        Finally
        fs.Close()
        End Try

    End Function

    
End Class
