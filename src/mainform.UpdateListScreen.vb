' Shows a list-update status dialog at the bottom of the screen and paces the main frame loop.
' DrawUpdateGameListInfo draws the dialog surface onto the back buffer, writes four text lines,
' flips and pumps window messages, so it can run inside long update work. ProcessNextFrame
' measures the ticks since its last call, sets how many following calls keep Dontredraw set,
' refreshes the fps text once per second, then calls DisplayFrame. Both methods share Dontredraw:
' the dialog method clears it.
Imports Microsoft.DirectX.DirectDraw

Partial Public Class mainform
    Inherits System.Windows.Forms.Form


    Public Sub DrawUpdateGameListInfo(ByVal textstring As String)
        ' Empty strings make the first three lines fall back to the default language texts.
        DrawUpdateGameListInfo(textstring, "", "", "")
    End Sub

    Public Sub DrawUpdateGameListInfo(ByVal textstring As String, ByVal textstring2 As String, ByVal textstring3 As String, ByVal textstring4 As String)

        Dontredraw = False

        Dim destRect As Rectangle
        Dim srcRect As Rectangle



        Try

            'Nothing to draw on without a front surface in full screen
            If Windowed = False Then
                If front Is Nothing Then Exit Sub
            End If

            'Test to see if the surfaces have been lost
            If draw.TestCooperativeLevel() <> True Then
                'We can draw, but wait to restore
                needRestore = True
                Exit Sub
            End If
            If needRestore = True Then
                'After the verification that the surfaces have not been lost, it restores them.
                needRestore = False
                ' Setting oldselectedgame to -20 makes it differ from selectedgame, so
                ' ProcessNextFrame clears Dontredraw when LeftMenuScale is at least 1.0.
                oldselectedgame = -20
                If gamestage = 15 And heightScreen > 480 Then PausePleaseWaitAni()
                RestoreSurfaces(False, False)
                If Windowed = False Then
                    ' Full screen clears the back buffer with colour 0, while windowed mode
                    ' stretches a 100x100 area of SurfaceBlack over the whole buffer.
                    back.ColorFill(0)
                Else
                    back.Draw(New Rectangle(0, 0, _
                       back.SurfaceDescription.Width, _
                       back.SurfaceDescription.Height), _
                       SurfaceBlack, New Rectangle(0, 0, _
                       100, 100), _
                       DrawFlags.DoEffects Or DrawWait, ble)
                End If
            End If
            Sleep(27)

            srcRect.X = 0
            srcRect.Y = 0
            srcRect.Width = surfacedialog.SurfaceDescription.Width
            srcRect.Height = surfacedialog.SurfaceDescription.Height

            destRect.X = 0
            ' The dialog is pinned to the bottom edge and stretched to the screen width while
            ' keeping its own height. With heightScreen 600 and a dialog 160 high, it starts at Y
            ' 440, and the text rows fall at 446, 496, 531 and 566.
            destRect.Y = heightScreen - surfacedialog.SurfaceDescription.Height
            destRect.Width = widthScreen
            destRect.Height = surfacedialog.SurfaceDescription.Height

            If gamestage = 15 And heightScreen > 480 Then PausePleaseWaitAni()

            back.Draw(destRect, surfacedialog, srcRect, _
            DrawWait Or DrawFlags.KeySource)

            If textstring2 = "" Then
                DrawBlackGameText(15, (6 + heightScreen - surfacedialog.SurfaceDescription.Height), LangText.UpdatingList)
            Else
                DrawBlackGameText(15, (6 + heightScreen - surfacedialog.SurfaceDescription.Height), textstring2)
            End If
            If textstring3 = "" Then
                DrawBlackGameText(15, (56 + heightScreen - surfacedialog.SurfaceDescription.Height), LangText.IsUpdatingList)
            Else
                DrawBlackGameText(15, (56 + heightScreen - surfacedialog.SurfaceDescription.Height), textstring3)
            End If
            If textstring4 = "" Then
                DrawBlackGameText(15, (91 + heightScreen - surfacedialog.SurfaceDescription.Height), LangText.UpdatingPleaseWait)
            Else
                DrawBlackGameText(15, (91 + heightScreen - surfacedialog.SurfaceDescription.Height), textstring4)
            End If
            ' textstring has no default and always goes on the fourth row.
            DrawBlackGameText(15, (126 + heightScreen - surfacedialog.SurfaceDescription.Height), textstring)
            Sleep(15)
            FlipSurfaces(True)
            If gamestage = 15 And heightScreen > 480 Then ResumePleaseWaitAni()

            Sleep(15)

            ' DoEvents lets queued window messages run, since the caller may be in a long loop.
            Application.DoEvents()
        Catch ex As Exception
            ' Errors are only written to debug output, and the wait animation is resumed so it is
            ' not left paused.
            System.Diagnostics.Debug.WriteLine(ex.Message)
            If gamestage = 15 And heightScreen > 480 Then ResumePleaseWaitAni()
        End Try

    End Sub

    Private Sub ProcessNextFrame()
        Dim tickCurrent As Integer = Environment.TickCount
        Dim oldf As Boolean



        ' A zero difference in milliseconds returns at once, with no draw and no fps count.
        tickDifference = tickCurrent - tickLast
        If 0 = tickDifference Then
            Return
        End If
        tickLast = tickCurrent
        oldf = False

        'reduce redraw

        If Dontredraw Then
            DoRedrawCount += 1
            If DoRedrawCount = DoRedrawMax Then Dontredraw = False
        Else
            ' DoRedrawMax gains one for each threshold exceeded, from 22 up to 180 ms, so at most
            ' 9. With a gap of 65 ms, three thresholds pass and Dontredraw is set. It stays set
            ' through this call and the next two, and the third call clears it. While it is set,
            ' new gaps are not measured.
            DoRedrawMax = 0
            DoRedrawCount = 0
            If tickDifference > 22 Then
                DoRedrawMax += 1
                Dontredraw = True
            End If
            If tickDifference > 40 Then
                DoRedrawMax += 1
                Dontredraw = True
            End If
            If tickDifference > 60 Then
                DoRedrawMax += 1
                Dontredraw = True
            End If
            If tickDifference > 80 Then
                DoRedrawMax += 1
                Dontredraw = True
            End If
            If tickDifference > 100 Then
                DoRedrawMax += 1
                Dontredraw = True
            End If
            If tickDifference > 120 Then
                DoRedrawMax += 1
                Dontredraw = True
            End If
            If tickDifference > 140 Then
                DoRedrawMax += 1
                Dontredraw = True
            End If
            If tickDifference > 160 Then
                DoRedrawMax += 1
                Dontredraw = True
            End If
            If tickDifference > 180 Then
                DoRedrawMax += 1
                Dontredraw = True
            End If
        End If

        'forced redraw in case movement
        If oldselectedgame <> selectedgame Then
            ' A change of the selected game or menu item cancels skipping, but only once
            ' LeftMenuScale has reached 1.0.
            If LeftMenuScale >= 1.0 Then Dontredraw = False
        End If
        If OldCurrentMenuItem <> currentmenuitem Then
            If LeftMenuScale >= 1.0 Then Dontredraw = False
        End If


        ' After more than 999 ms, the fps text shows how many counted frames ran in that span.
        If tickCurrent - TickFPS > 999 Then
            TickFPS = tickCurrent 'refresh fps info
            LCDText.fps = countfps.ToString & "/60"
            countfps = 0
        End If

        DisplayFrame()

        If Dontredraw = False Then
            ' Calls that end with Dontredraw still set are left out of the fps count.
            countfps += 1
        End If


    End Sub

End Class
