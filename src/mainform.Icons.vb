' Builds the icon sheets as DirectDraw surfaces. For each game list entry, its .ico file (or its
' parent's, for a clone) is scaled into a 32 by 32 cell on one reused 1100 by 1100 bitmap. Each
' block of 1000 entries becomes one of seven surfaces, and each sheet that holds at least one icon
' is saved as a BMP in the MEDIA folder. On a later call, the saved sheets are reloaded if the
' first one is under 31 days old; the loops then still run, but only to fill ICONframe with each
' entry's cell rectangle. ICONPath also acts as the on/off switch: a failure, or a run that finds
' no icons, sets it empty, and an empty path makes later calls return at once.
Imports Microsoft.DirectX.DirectDraw
Imports System.IO

Partial Public Class mainform
    Inherits Form

#Region " Windows Form Designer generated code "


    ''' <summary>
    ''' Restore True reloads the saved sheets and returns without recomputing ICONframe. CreateNew
    ''' True skips the cache check and forces a full rebuild. Both False lets the file age decide.
    ''' If both are True, Restore wins, since the reload block runs and then exits because UseCached
    ''' stays False.
    ''' </summary>
    Public Sub CreateICONS(ByVal Restore As Boolean, ByVal CreateNew As Boolean)
        If DisableMAME = True Then Exit Sub
        ' Every icon below is read as ICONPath\name.ico, so a path to a zip archive is refused
        ' here. LCase makes the test case-insensitive, so ".ZIP" is refused too.
        If Strings.Right(LCase(ICONPath), 4) = ".zip" Then Exit Sub
        Try
            Dim hasicons As Boolean = False
            Dim UseCached As Boolean = False
            ' An empty path is how the failures further down switch icons off, so one failed run
            ' stops every later call until the path is set again.
            If ICONPath = "" Then Exit Sub
            ' The cache check runs only for a plain call. It turns the call into a restore that
            ' also recomputes frames.
            If Restore = False And CreateNew = False Then
                ' Only SurfaceICONS.bmp's write time is checked. The other six sheet files are
                ' reloaded if present, whatever their age.
                If File.Exists(Application.StartupPath & "\MEDIA\" & "SurfaceICONS.bmp") = True Then
                    Dim file As System.IO.FileInfo
                    file = New System.IO.FileInfo(Application.StartupPath & "\MEDIA\" & "SurfaceICONS.bmp")
                    ' Example: a sheet written 10 days ago gives a limit 21 days ahead, so the
                    ' cache is used. One written 40 days ago gives a limit 9 days past, so
                    ' everything is rebuilt.
                    If DateAdd(DateInterval.Day, 31, file.LastWriteTime) > Date.Now Then
                        If Restore = False Then Log("Restoring Cached ICONS from File")
                        If Restore = False Then UseCached = True
                        ' Setting Restore sends control into the load block. UseCached tells that
                        ' block to fall through to the frame loops instead of returning.
                        Restore = True
                    End If
                End If
            End If
            If Restore = True Then
                ' The key is opaque black, matching the fill used for empty cells. With a source
                ' color key, pixels of that value are not copied when the surface is drawn, so
                ' empty cells come out transparent.
                Dim ck As ColorKey = New ColorKey
                ck.ColorSpaceHighValue = Color.FromArgb(0, 0, 0).ToArgb
                ck.ColorSpaceLowValue = Color.FromArgb(0, 0, 0).ToArgb
                ' In a 16-bit surface, black is stored as the value zero, so the key range is set
                ' to 0 instead of the 32-bit ARGB value.
                If Use16BitColour = True Then
                    ck.ColorSpaceHighValue = 0
                    ck.ColorSpaceLowValue = 0
                End If
                Dim dim2 As New SurfaceDescription
                dim2.Clear()
                ' Each sheet file is optional, and any subset may load. hasicons records whether
                ' at least one did.
                If File.Exists(Application.StartupPath & "\MEDIA\" & "SurfaceICONS.bmp") = True Then
                    SurfaceICONS = New Surface(Application.StartupPath & "\MEDIA\" & "SurfaceICONS.bmp", dim2, draw)
                    SurfaceICONS.SetColorKey(ColorKeyFlags.SourceDraw, ck)
                    hasicons = True
                End If
                dim2.Clear()
                If File.Exists(Application.StartupPath & "\MEDIA\" & "SurfaceICONS1.bmp") = True Then
                    SurfaceICONS1 = New Surface(Application.StartupPath & "\MEDIA\" & "SurfaceICONS1.bmp", dim2, draw)
                    SurfaceICONS1.SetColorKey(ColorKeyFlags.SourceDraw, ck)
                    hasicons = True
                End If
                dim2.Clear()
                If File.Exists(Application.StartupPath & "\MEDIA\" & "SurfaceICONS2.bmp") = True Then
                    SurfaceICONS2 = New Surface(Application.StartupPath & "\MEDIA\" & "SurfaceICONS2.bmp", dim2, draw)
                    SurfaceICONS2.SetColorKey(ColorKeyFlags.SourceDraw, ck)
                    hasicons = True
                End If
                dim2.Clear()
                If File.Exists(Application.StartupPath & "\MEDIA\" & "SurfaceICONS3.bmp") = True Then
                    SurfaceICONS3 = New Surface(Application.StartupPath & "\MEDIA\" & "SurfaceICONS3.bmp", dim2, draw)
                    SurfaceICONS3.SetColorKey(ColorKeyFlags.SourceDraw, ck)
                    hasicons = True
                End If
                dim2.Clear()
                If File.Exists(Application.StartupPath & "\MEDIA\" & "SurfaceICONS4.bmp") = True Then
                    SurfaceICONS4 = New Surface(Application.StartupPath & "\MEDIA\" & "SurfaceICONS4.bmp", dim2, draw)
                    SurfaceICONS4.SetColorKey(ColorKeyFlags.SourceDraw, ck)
                    hasicons = True
                End If
                dim2.Clear()
                If File.Exists(Application.StartupPath & "\MEDIA\" & "SurfaceICONS5.bmp") = True Then
                    SurfaceICONS5 = New Surface(Application.StartupPath & "\MEDIA\" & "SurfaceICONS5.bmp", dim2, draw)
                    SurfaceICONS5.SetColorKey(ColorKeyFlags.SourceDraw, ck)
                    hasicons = True
                End If
                dim2.Clear()
                If File.Exists(Application.StartupPath & "\MEDIA\" & "SurfaceICONS6.bmp") = True Then
                    SurfaceICONS6 = New Surface(Application.StartupPath & "\MEDIA\" & "SurfaceICONS6.bmp", dim2, draw)
                    SurfaceICONS6.SetColorKey(ColorKeyFlags.SourceDraw, ck)
                    hasicons = True
                End If
                ' With no sheet file at all, there is nothing to show, so icons are switched off
                ' by emptying the path.
                If hasicons = False Then
                    ICONPath = ""
                    Exit Sub
                End If
                ' An explicit restore ends here and leaves ICONframe as it was. The cached path
                ' goes on so frames match the current game list.
                If UseCached = False Then
                    Exit Sub
                End If
            End If


            Dim termsize As New SizeF
            ' Size check: 34 cells of 32 pixels make 1088 across. 1000 entries need 30 rows (29
            ' full rows of 34 hold 986, leaving 14), which is 960 down. Both fit inside 1100.
            Dim bmp1 As Bitmap = New Bitmap(1100, 1100)
            Dim grf1 As Graphics
            Dim bm As Bitmap
            ' No Graphics object is made on the cached path. That is why every drawing and fill
            ' call below is guarded by UseCached.
            If UseCached = False Then
                grf1 = Graphics.FromImage(bmp1)
            End If
            ' The brush is the same black as the color key. Clearing the bitmap with it makes
            ' every cell without an icon transparent on the surface.
            Dim trans2 As New SolidBrush(Color.FromArgb(0, 0, 0))
            Dim rect1 As Rectangle
            rect1.X = 0
            rect1.Y = 0
            rect1.Width = bmp1.Width
            rect1.Height = bmp1.Height
            If UseCached = False Then
                grf1.FillRectangle(trans2, rect1)
            End If
            setckblack()
            If Use16BitColour = True Then
                setckblack()
            End If
            description.Clear()
            description.Clear()
            Dim i As Integer
            Dim imageexists As Boolean = False
            ' xcount and ycount start at zero as Visual Basic locals. They give the column and row
            ' of the next cell within the current sheet.
            Dim count1, xcount, ycount As Integer
            ' The first block covers entries 1 to 1000, and index 0 is never used. The loop stops
            ' at the first empty RomName or past the array's end, so the list is treated as ending
            ' there.
            For i = 1 To 1000
                If i <= UBound(gamelistmemory) Then
                    If gamelistmemory(i).RomName = "" Then Exit For
                Else
                    Exit For
                End If
                ' The empty Catch means an icon that fails to load only leaves its cell black. The
                ' entry still gets its frame, and the loop continues.
                Try
                    If UseCached = False Then
                        ' An entry's own icon is preferred. If none exists and the entry names a
                        ' parent in CloneOf, the parent's icon is drawn in the clone's cell
                        ' instead.
                        If File.Exists(ICONPath & "\" & gamelistmemory(i).RomName & ".ico") Then
                            imageexists = True
                            hasicons = True
                            ' Type 1 asks for an icon and &H10 loads it from a file path. Whatever
                            ' size it loads at, DrawImage scales it into a 32 by 32 cell.
                            Dim icn As IntPtr = LoadImage(0, ICONPath & "\" & gamelistmemory(i).RomName & ".ico", 1, 0, 0, &H10)
                            ' The icon handle is turned into a managed bitmap for drawing. Both
                            ' are released before the next entry, the bitmap by Dispose and the
                            ' handle by DestroyIcon.
                            bm = System.Drawing.Bitmap.FromHicon(icn)
                            grf1.DrawImage(bm, xcount * 32, ycount * 32, 32, 32)
                            bm.Dispose()
                            DestroyIcon(icn)
                        ElseIf gamelistmemory(i).CloneOf <> "" Then
                            If File.Exists(ICONPath & "\" & gamelistmemory(i).CloneOf & ".ico") Then
                                imageexists = True
                                hasicons = True
                                If UseCached = False Then
                                    Dim icn As IntPtr = LoadImage(0, ICONPath & "\" & gamelistmemory(i).CloneOf & ".ico", 1, 0, 0, &H10)
                                    bm = System.Drawing.Bitmap.FromHicon(icn)
                                    grf1.DrawImage(bm, xcount * 32, ycount * 32, 32, 32)
                                    bm.Dispose()
                                    DestroyIcon(icn)
                                End If
                            End If
                        End If
                    End If
                Catch
                End Try
                ' Every entry reached gets a frame, with or without an icon. The coordinates are
                ' relative to the sheet for the entry's block of 1000. Example: entry 35 gets
                ' (0,32), entry 1000 gets (416,928), and entry 1035 gets (0,32) on the second
                ' sheet.
                ICONframe(i).X = xcount * 32
                ICONframe(i).Y = ycount * 32
                ICONframe(i).Width = 32
                ICONframe(i).Height = 32
                xcount += 1
                ' After 34 cells the position wraps to column 0 of the next row.
                If xcount = 34 Then
                    xcount = 0
                    ycount += 1
                    count1 = 0
                End If
            Next i
            ' The finished block is turned into a surface and saved. If the block held no icons,
            ' SaveIconSheet removes the older file instead of saving.
            If UseCached = False Then
                SurfaceICONS = New Surface(bmp1, description, draw)
                SaveIconSheet(bmp1, "SurfaceICONS", imageexists)
                ' The ck declared inside the restore block is out of scope here, so this key comes
                ' from a ck declared outside this method.
                SurfaceICONS.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            End If

            ' The cell position is reset and the bitmap is cleared, so the second sheet starts at
            ' (0,0) and shows none of the first block's icons.
            xcount = 0
            ycount = 0
            If UseCached = False Then
                grf1.FillRectangle(trans2, rect1)
            End If
            ' imageexists is reset for each block so each sheet's save or delete reflects only its
            ' own entries. hasicons is not reset, because it covers the whole run.
            imageexists = False
            ' The second block, entries 1001 to 2000, fills SurfaceICONS1 with the same steps.
            For i = 1001 To 2000
                If i <= UBound(gamelistmemory) Then
                    If gamelistmemory(i).RomName = "" Then Exit For
                Else
                    Exit For
                End If
                Try
                    If UseCached = False Then
                        If File.Exists(ICONPath & "\" & gamelistmemory(i).RomName & ".ico") Then
                            imageexists = True
                            hasicons = True
                            If UseCached = False Then
                                Dim icn As IntPtr = LoadImage(0, ICONPath & "\" & gamelistmemory(i).RomName & ".ico", 1, 0, 0, &H10)
                                bm = System.Drawing.Bitmap.FromHicon(icn)
                                grf1.DrawImage(bm, xcount * 32, ycount * 32, 32, 32)
                                bm.Dispose()
                                DestroyIcon(icn)
                            End If
                        ElseIf gamelistmemory(i).CloneOf <> "" Then
                            If File.Exists(ICONPath & "\" & gamelistmemory(i).CloneOf & ".ico") Then
                                imageexists = True
                                hasicons = True
                                If UseCached = False Then
                                    Dim icn As IntPtr = LoadImage(0, ICONPath & "\" & gamelistmemory(i).CloneOf & ".ico", 1, 0, 0, &H10)
                                    bm = System.Drawing.Bitmap.FromHicon(icn)
                                    grf1.DrawImage(bm, xcount * 32, ycount * 32, 32, 32)
                                    bm.Dispose()
                                    DestroyIcon(icn)
                                End If
                            End If
                        End If
                    End If
                Catch
                End Try
                ICONframe(i).X = xcount * 32
                ICONframe(i).Y = ycount * 32
                ICONframe(i).Width = 32
                ICONframe(i).Height = 32
                xcount += 1
                If xcount = 34 Then
                    xcount = 0
                    ycount += 1
                    count1 = 0
                End If
            Next i
            If UseCached = False Then
                SurfaceICONS1 = New Surface(bmp1, description, draw)
                SaveIconSheet(bmp1, "SurfaceICONS1", imageexists)
                SurfaceICONS1.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            End If

            xcount = 0
            ycount = 0
            If UseCached = False Then
                grf1.FillRectangle(trans2, rect1)
            End If
            imageexists = False
            ' The third block, entries 2001 to 3000, fills SurfaceICONS2.
            For i = 2001 To 3000
                If i <= UBound(gamelistmemory) Then
                    If gamelistmemory(i).RomName = "" Then Exit For
                Else
                    Exit For
                End If
                Try
                    If UseCached = False Then
                        If File.Exists(ICONPath & "\" & gamelistmemory(i).RomName & ".ico") Then
                            imageexists = True
                            hasicons = True
                            If UseCached = False Then
                                Dim icn As IntPtr = LoadImage(0, ICONPath & "\" & gamelistmemory(i).RomName & ".ico", 1, 0, 0, &H10)
                                bm = System.Drawing.Bitmap.FromHicon(icn)
                                grf1.DrawImage(bm, xcount * 32, ycount * 32, 32, 32)
                                bm.Dispose()
                                DestroyIcon(icn)
                            End If
                        ElseIf gamelistmemory(i).CloneOf <> "" Then
                            If File.Exists(ICONPath & "\" & gamelistmemory(i).CloneOf & ".ico") Then
                                imageexists = True
                                hasicons = True
                                If UseCached = False Then
                                    Dim icn As IntPtr = LoadImage(0, ICONPath & "\" & gamelistmemory(i).CloneOf & ".ico", 1, 0, 0, &H10)
                                    bm = System.Drawing.Bitmap.FromHicon(icn)
                                    grf1.DrawImage(bm, xcount * 32, ycount * 32, 32, 32)
                                    bm.Dispose()
                                    DestroyIcon(icn)
                                End If
                            End If
                        End If
                    End If
                Catch
                End Try
                ICONframe(i).X = xcount * 32
                ICONframe(i).Y = ycount * 32
                ICONframe(i).Width = 32
                ICONframe(i).Height = 32
                xcount += 1
                If xcount = 34 Then
                    xcount = 0
                    ycount += 1
                    count1 = 0
                End If
            Next i
            If UseCached = False Then
                SurfaceICONS2 = New Surface(bmp1, description, draw)
                SaveIconSheet(bmp1, "SurfaceICONS2", imageexists)
                SurfaceICONS2.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            End If

            xcount = 0
            ycount = 0
            If UseCached = False Then
                grf1.FillRectangle(trans2, rect1)
            End If
            imageexists = False
            ' The fourth block, entries 3001 to 4000, fills SurfaceICONS3.
            For i = 3001 To 4000
                If i <= UBound(gamelistmemory) Then
                    If gamelistmemory(i).RomName = "" Then Exit For
                Else
                    Exit For
                End If
                Try
                    If UseCached = False Then
                        If File.Exists(ICONPath & "\" & gamelistmemory(i).RomName & ".ico") Then
                            imageexists = True
                            hasicons = True
                            If UseCached = False Then
                                imageexists = True
                                hasicons = True
                                Dim icn As IntPtr = LoadImage(0, ICONPath & "\" & gamelistmemory(i).RomName & ".ico", 1, 0, 0, &H10)
                                bm = System.Drawing.Bitmap.FromHicon(icn)
                                grf1.DrawImage(bm, xcount * 32, ycount * 32, 32, 32)
                                bm.Dispose()
                                DestroyIcon(icn)
                            End If
                        ElseIf gamelistmemory(i).CloneOf <> "" Then
                            If File.Exists(ICONPath & "\" & gamelistmemory(i).CloneOf & ".ico") Then
                                imageexists = True
                                hasicons = True
                                If UseCached = False Then
                                    Dim icn As IntPtr = LoadImage(0, ICONPath & "\" & gamelistmemory(i).CloneOf & ".ico", 1, 0, 0, &H10)
                                    bm = System.Drawing.Bitmap.FromHicon(icn)
                                    grf1.DrawImage(bm, xcount * 32, ycount * 32, 32, 32)
                                    bm.Dispose()
                                    DestroyIcon(icn)
                                End If
                            End If
                        End If
                    End If
                Catch
                End Try
                ICONframe(i).X = xcount * 32
                ICONframe(i).Y = ycount * 32
                ICONframe(i).Width = 32
                ICONframe(i).Height = 32
                xcount += 1
                If xcount = 34 Then
                    xcount = 0
                    ycount += 1
                    count1 = 0
                End If
            Next i
            If UseCached = False Then
                SurfaceICONS3 = New Surface(bmp1, description, draw)
                SaveIconSheet(bmp1, "SurfaceICONS3", imageexists)
                SurfaceICONS3.SetColorKey(ColorKeyFlags.SourceDraw, ck)
            End If

            xcount = 0
            ycount = 0
            If UseCached = False Then
                grf1.FillRectangle(trans2, rect1)
            End If
            imageexists = False
            ' The fifth block, entries 4001 to 5000, fills SurfaceICONS4. That sheet is kept only
            ' under the guard that follows this loop.
            For i = 4001 To 5000
                If i <= UBound(gamelistmemory) Then
                    If gamelistmemory(i).RomName = "" Then Exit For
                Else
                    Exit For
                End If
                Try
                    If UseCached = False Then
                        If File.Exists(ICONPath & "\" & gamelistmemory(i).RomName & ".ico") Then
                            imageexists = True
                            hasicons = True
                            If UseCached = False Then
                                Dim icn As IntPtr = LoadImage(0, ICONPath & "\" & gamelistmemory(i).RomName & ".ico", 1, 0, 0, &H10)
                                bm = System.Drawing.Bitmap.FromHicon(icn)
                                grf1.DrawImage(bm, xcount * 32, ycount * 32, 32, 32)
                                bm.Dispose()
                                DestroyIcon(icn)
                            End If
                        ElseIf gamelistmemory(i).CloneOf <> "" Then
                            If File.Exists(ICONPath & "\" & gamelistmemory(i).CloneOf & ".ico") Then
                                imageexists = True
                                hasicons = True
                                If UseCached = False Then
                                    Dim icn As IntPtr = LoadImage(0, ICONPath & "\" & gamelistmemory(i).CloneOf & ".ico", 1, 0, 0, &H10)
                                    bm = System.Drawing.Bitmap.FromHicon(icn)
                                    grf1.DrawImage(bm, xcount * 32, ycount * 32, 32, 32)
                                    bm.Dispose()
                                    DestroyIcon(icn)
                                End If
                            End If
                        End If
                    End If
                Catch
                End Try
                ICONframe(i).X = xcount * 32
                ICONframe(i).Y = ycount * 32
                ICONframe(i).Width = 32
                ICONframe(i).Height = 32
                xcount += 1
                If xcount = 34 Then
                    xcount = 0
                    ycount += 1
                    count1 = 0
                End If
            Next i
            ' Sheets 4 to 6 are built only when the list's upper bound reaches the first index
            ' of their block, while sheets 0 to 3 are always built on a rebuild, even if empty.
            ' When skipped, the surface field keeps its earlier value.
            If UBound(gamelistmemory) >= 4001 Then
                If UseCached = False Then
                    SurfaceICONS4 = New Surface(bmp1, description, draw)
                    SaveIconSheet(bmp1, "SurfaceICONS4", imageexists)
                    SurfaceICONS4.SetColorKey(ColorKeyFlags.SourceDraw, ck)
                End If
            End If

            xcount = 0
            ycount = 0
            If UseCached = False Then
                grf1.FillRectangle(trans2, rect1)
            End If
            imageexists = False
            ' The sixth block, entries 5001 to 6000, fills SurfaceICONS5.
            For i = 5001 To 6000
                If i <= UBound(gamelistmemory) Then
                    If gamelistmemory(i).RomName = "" Then Exit For
                Else
                    Exit For
                End If
                Try
                    If UseCached = False Then
                        If File.Exists(ICONPath & "\" & gamelistmemory(i).RomName & ".ico") Then
                            imageexists = True
                            hasicons = True
                            If UseCached = False Then
                                Dim icn As IntPtr = LoadImage(0, ICONPath & "\" & gamelistmemory(i).RomName & ".ico", 1, 0, 0, &H10)
                                bm = System.Drawing.Bitmap.FromHicon(icn)
                                grf1.DrawImage(bm, xcount * 32, ycount * 32, 32, 32)
                                bm.Dispose()
                                DestroyIcon(icn)
                            End If
                        ElseIf gamelistmemory(i).CloneOf <> "" Then
                            If File.Exists(ICONPath & "\" & gamelistmemory(i).CloneOf & ".ico") Then
                                imageexists = True
                                hasicons = True
                                If UseCached = False Then
                                    Dim icn As IntPtr = LoadImage(0, ICONPath & "\" & gamelistmemory(i).CloneOf & ".ico", 1, 0, 0, &H10)
                                    bm = System.Drawing.Bitmap.FromHicon(icn)
                                    grf1.DrawImage(bm, xcount * 32, ycount * 32, 32, 32)
                                    bm.Dispose()
                                    DestroyIcon(icn)
                                End If
                            End If
                        End If
                    End If
                Catch
                End Try
                ICONframe(i).X = xcount * 32
                ICONframe(i).Y = ycount * 32
                ICONframe(i).Width = 32
                ICONframe(i).Height = 32
                xcount += 1
                If xcount = 34 Then
                    xcount = 0
                    ycount += 1
                    count1 = 0
                End If
            Next i
            If UBound(gamelistmemory) >= 5001 Then
                If UseCached = False Then
                    SurfaceICONS5 = New Surface(bmp1, description, draw)
                    SaveIconSheet(bmp1, "SurfaceICONS5", imageexists)
                    SurfaceICONS5.SetColorKey(ColorKeyFlags.SourceDraw, ck)
                End If
            End If

            xcount = 0
            ycount = 0
            If UseCached = False Then
                grf1.FillRectangle(trans2, rect1)
            End If
            imageexists = False
            ' The last block, entries 6001 to 7000, fills SurfaceICONS6. Entries past 7000 get
            ' neither a frame nor an icon.
            For i = 6001 To 7000
                If i <= UBound(gamelistmemory) Then
                    If gamelistmemory(i).RomName = "" Then Exit For
                Else
                    Exit For
                End If
                Try
                    If UseCached = False Then
                        If File.Exists(ICONPath & "\" & gamelistmemory(i).RomName & ".ico") Then
                            imageexists = True
                            hasicons = True
                            If UseCached = False Then
                                Dim icn As IntPtr = LoadImage(0, ICONPath & "\" & gamelistmemory(i).RomName & ".ico", 1, 0, 0, &H10)
                                bm = System.Drawing.Bitmap.FromHicon(icn)
                                grf1.DrawImage(bm, xcount * 32, ycount * 32, 32, 32)
                                bm.Dispose()
                                DestroyIcon(icn)
                            End If
                        ElseIf gamelistmemory(i).CloneOf <> "" Then
                            If File.Exists(ICONPath & "\" & gamelistmemory(i).CloneOf & ".ico") Then
                                imageexists = True
                                hasicons = True
                                If UseCached = False Then
                                    Dim icn As IntPtr = LoadImage(0, ICONPath & "\" & gamelistmemory(i).CloneOf & ".ico", 1, 0, 0, &H10)
                                    bm = System.Drawing.Bitmap.FromHicon(icn)
                                    grf1.DrawImage(bm, xcount * 32, ycount * 32, 32, 32)
                                    bm.Dispose()
                                    DestroyIcon(icn)
                                End If
                            End If
                        End If
                    End If
                Catch
                End Try
                ICONframe(i).X = xcount * 32
                ICONframe(i).Y = ycount * 32
                ICONframe(i).Width = 32
                ICONframe(i).Height = 32
                xcount += 1
                If xcount = 34 Then
                    xcount = 0
                    ycount += 1
                    count1 = 0
                End If
            Next i
            If UseCached = False Then
                ' This has the same effect as the guards on the two sheets before it, with the
                ' tests nested the other way round.
                If UBound(gamelistmemory) >= 6001 Then
                    SurfaceICONS6 = New Surface(bmp1, description, draw)
                    SaveIconSheet(bmp1, "SurfaceICONS6", imageexists)
                    SurfaceICONS6.SetColorKey(ColorKeyFlags.SourceDraw, ck)
                End If
            End If
            ' On the cached path, hasicons is already True from the reload, so only a rebuild that
            ' found no icon files switches icons off here.
            If hasicons = False Then ICONPath = ""
            Try
                ' bm holds the last icon bitmap, already disposed in the loop, or Nothing if none
                ' was drawn. grf1 is Nothing on the cached path. Each release is wrapped in its
                ' own Try so these cases do not end the method.
                bm.Dispose()
                bm = Nothing
            Catch
            End Try
            Try
                bmp1.Dispose()
                bmp1 = Nothing
            Catch
            End Try
            Try
                grf1.Dispose()
                grf1 = Nothing
            Catch

            End Try

        Catch
            ' Any other failure switches icons off by emptying the path, which makes later calls
            ' return at once.
            ICONPath = ""
        End Try

    End Sub

    ' A block with icons is saved as its sheet file. A block without any removes an older file of
    ' that name, so a later cached reload does not bring back icons that are gone.
    Private Sub SaveIconSheet(ByVal bmp As Bitmap, ByVal name As String, ByVal imageexists As Boolean)
        ' This is the same MEDIA path the reload block and the age check read, so what is saved
        ' here is what later calls restore.
        Dim sheetfile As String = Application.StartupPath & "\MEDIA\" & name & ".bmp"
        If imageexists = True Then
            bmp.Save(sheetfile, System.Drawing.Imaging.ImageFormat.Bmp)
        ElseIf File.Exists(sheetfile) Then
            File.Delete(sheetfile)
        End If
    End Sub

#End Region

End Class
