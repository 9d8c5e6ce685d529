' Checks each enabled emulator's configured resources and clears any setting whose file or folder
' cannot be found, so later code sees an empty string instead of a broken path; each check logs a
' Validating line and, on failure, a Warning line. It also builds the Windows Media Player control
' on demand, sized to the screen and offset by half the dead zone when one is applied. Small
' helpers strip punctuation from a string, read a switch value as a Boolean and block the current
' thread. ValidateEmus changes the shared Emulators entries in place and sets HasCustomBak, so
' those fields only hold checked values after it has run.
Imports System.IO
Imports System.Data.OleDb
Imports vb = Microsoft.VisualBasic

Imports System.Management

Partial Public Class mainform
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each listed character is removed by its own replacement, and ".." is collapsed last in a
    ''' single pass, so "a...b" becomes "a..b" rather than "a.b", while "a./.b" first loses the
    ''' slash and then becomes "a.b".
    ''' </summary>
    Public Function strip(ByVal str As String) As String
        str = vb.Replace(str, "/", "")
        str = vb.Replace(str, "\", "")
        str = vb.Replace(str, "!", "")
        str = vb.Replace(str, "?", "")
        str = vb.Replace(str, ",", "")
        str = vb.Replace(str, "#", "")
        str = vb.Replace(str, "@", "")
        str = vb.Replace(str, "$", "")
        str = vb.Replace(str, "£", "")
        str = vb.Replace(str, "&", "")
        str = vb.Replace(str, "{", "")
        str = vb.Replace(str, "}", "")
        str = vb.Replace(str, "~", "")
        str = vb.Replace(str, "¬", "")
        str = vb.Replace(str, """", "")
        str = vb.Replace(str, "%", "")
        str = vb.Replace(str, "*", "")
        str = vb.Replace(str, "^", "")
        str = vb.Replace(str, ">", "")
        str = vb.Replace(str, "<", "")
        str = vb.Replace(str, "+", "")
        str = vb.Replace(str, "=", "")
        str = vb.Replace(str, "|", "")
        str = vb.Replace(str, "'", "")
        str = vb.Replace(str, "..", ".")
        Return str

    End Function

    ''' <summary>
    ''' LCase makes the match case-insensitive, so "TRUE", "On", "yes" and "1" give True; anything
    ''' else, including an empty string or " yes" with a space, gives False because nothing is
    ''' trimmed.
    ''' </summary>
    Public Function IsON(ByVal strng As String) As Boolean
        Dim result As Boolean = False
        Select Case LCase(strng)
            Case "true" : result = True
            Case "on", "yes", "1" : result = True
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Blocks the calling thread for slp milliseconds; called from the UI thread, the form stops
    ''' repainting and responding for that time.
    ''' </summary>
    Public Sub Sleep(ByVal slp As Integer)
        Threading.Thread.Sleep(slp)
    End Sub

    Private Sub mainform_Invalidated(ByVal sender As Object, ByVal e As System.Windows.Forms.InvalidateEventArgs)

    End Sub

#Region "Validate Emulator Settings"
    ''' <summary>
    ''' Slots 1 to 300 are walked, so slot 0 is never checked and disabled slots keep their settings
    ''' untouched.
    ''' </summary>
    Public Sub ValidateEmus()

        Dim i As Integer
        For i = 1 To 300

            If Emulators(i).Enabled = True Then

                Dim snapexists As Boolean
                snapexists = False

                ' Str puts a leading space before positive numbers, so removing spaces turns 7
                ' into "Emulator_7" instead of "Emulator_ 7".
                Log("Validating: Emulator_" & vb.Replace(Str(i), " ", "") & ": Custom Background: " & Emulators(i).Background)

                Emulators(i).Background = LCase(vb.Trim(Emulators(i).Background))
                If Emulators(i).Background <> "" Then

                    '* if has an extension then remove
                    If Len(Emulators(i).Background) > 4 AndAlso (InStrRev(Emulators(i).Background, ".") = Len(Emulators(i).Background) - 3 Or InStrRev(Emulators(i).Background, ".") = Len(Emulators(i).Background) - 4) Then
                        ' The condition above treats a last dot 3 or 4 characters from the end as
                        ' an extension: "title.png" (length 9, dot at 6) becomes "title", and
                        ' "intro.mpeg" (length 10, dot at 6) becomes "intro".
                        Emulators(i).Background = Mid(Emulators(i).Background, 1, InStrRev(Emulators(i).Background, ".") - 1)
                    End If

                    Try
                        ' Extensions are probed in the order png, bmp, avi, mpg, mpeg, and the
                        ' first match wins; any exception is swallowed, which leaves snapexists
                        ' False and so clears the background below.
                        If File.Exists(Application.StartupPath & themedir & Emulators(i).Background & ".png") Then
                            snapexists = True
                        Else
                            If File.Exists(Application.StartupPath & themedir & Emulators(i).Background & ".bmp") Then
                                snapexists = True
                            Else
                                If File.Exists(Application.StartupPath & themedir & Emulators(i).Background & ".avi") Then
                                    snapexists = True
                                Else
                                    If File.Exists(Application.StartupPath & themedir & Emulators(i).Background & ".mpg") Then
                                        snapexists = True
                                    Else
                                        If File.Exists(Application.StartupPath & themedir & Emulators(i).Background & ".mpeg") Then
                                            snapexists = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                    ' Clearing here means the empty check that follows logs the same warning for a
                    ' missing file as for a background that was never set.
                    If snapexists = False Then
                        Emulators(i).Background = ""
                    End If

                End If

                ' This loop only ever sets HasCustomBak to True, so one emulator with a valid
                ' background sets it regardless of the others.
                If Emulators(i).Background = "" Then
                    Log("Warning: Emulator_" & vb.Replace(Str(i), " ", "") & ": Custom Background Does not exist")

                Else
                    'Custom background exists
                    HasCustomBak = True
                End If

                'valdiate snap folder

                Log("Validating: Emulator_" & vb.Replace(Str(i), " ", "") & ": Snap Path: " & Emulators(i).SnapPath)

                ' Directory.Exists returns False for an empty or malformed path, so an unset snap
                ' path is also logged and blanked.
                If Directory.Exists(Emulators(i).SnapPath) = False Then
                    Log("Warning: Emulator_" & vb.Replace(Str(i), " ", "") & ": Snap Path Does not exist")
                    Emulators(i).SnapPath = ""
                End If

                'validate database

                Log("Validating: Emulator_" & vb.Replace(Str(i), " ", "") & ": Database: " & Emulators(i).DatabaseNAME)
                ' The database is configured as a bare name; "arcade" is looked up as
                ' data\emulators\arcade.mdb under the startup folder, and only the name is kept.
                If File.Exists(Application.StartupPath & "\data\emulators\" & Emulators(i).DatabaseNAME & ".mdb") = False Then
                    Log("Warning: Emulator_" & vb.Replace(Str(i), " ", "") & ": Database Does not exist")
                    Emulators(i).DatabaseNAME = ""
                End If

                'validate title snap folder

                Log("Validating: Emulator_" & vb.Replace(Str(i), " ", "") & ": Title Snap Path: " & Emulators(i).TitlePath)

                If Directory.Exists(Emulators(i).TitlePath) = False Then
                    Log("Warning: Emulator_" & vb.Replace(Str(i), " ", "") & ": Title Snap Path Does not exist")
                    Emulators(i).TitlePath = ""
                End If


                'validate box art folder

                Log("Validating: Emulator_" & vb.Replace(Str(i), " ", "") & ": Box Art Path: " & Emulators(i).BoxPath)

                If Directory.Exists(Emulators(i).BoxPath) = False Then
                    Log("Warning: Emulator_" & vb.Replace(Str(i), " ", "") & ": Box Art Path Does not exist")
                    Emulators(i).BoxPath = ""
                End If

                'validate cart art folder

                Log("Validating: Emulator_" & vb.Replace(Str(i), " ", "") & ": Cart Art Path: " & Emulators(i).CartPath)

                If Directory.Exists(Emulators(i).CartPath) = False Then
                    Log("Warning: Emulator_" & vb.Replace(Str(i), " ", "") & ": Cart Art Path Does not exist")
                    Emulators(i).CartPath = ""
                End If

                'validate MAP file
                If Emulators(i).MapFile <> "" Then
                    ' ".map" is always appended, so the setting is expected without an extension:
                    ' "pad" becomes "pad.map".
                    Emulators(i).MapFile = Emulators(i).MapFile & ".map"
                    'if is a full link to a parent directory (or a rooted path of a host whose
                    ' paths begin with "/")

                    If Emulators(i).MapFile Like "?:\*" OrElse (IO.Path.DirectorySeparatorChar = "/"c AndAlso Emulators(i).MapFile Like "[\]*") Then
                        ' A value such as "C:\maps\pad.map" matches the rooted pattern and is
                        ' checked exactly as written, with no folder prepended.
                        If Not File.Exists(Emulators(i).MapFile) Then
                            Emulators(i).MapFile = ""
                            Log("Warning: Emulator_" & vb.Replace(Str(i), " ", "") & ": MAPFile Does Not Exist")
                        End If
                    Else
                        ' Relative names are looked up in the config folder, and on success the
                        ' full path is stored so both branches leave an absolute path or an empty
                        ' string.
                        If Not File.Exists(Application.StartupPath & "\config\" & Emulators(i).MapFile) Then
                            Emulators(i).MapFile = ""
                            Log("Warning: Emulator_" & vb.Replace(Str(i), " ", "") & ": MAPFile Does Not Exist")
                        Else
                            Emulators(i).MapFile = Application.StartupPath & "\config\" & Emulators(i).MapFile
                        End If
                    End If
                End If

            End If

        Next

    End Sub
#End Region

#Region "Create Media Player"
    ''' <summary>
    ''' The control is only built while the field is Nothing, so repeated calls reuse the existing
    ''' player and keep its current size and position.
    ''' </summary>
    Public Sub CreateWMP()

        If AxWindowsMediaPlayer1 Is Nothing = True Then
            AxWindowsMediaPlayer1 = New AxWMPLib.AxWindowsMediaPlayer
            CType(AxWindowsMediaPlayer1, System.ComponentModel.ISupportInitialize).BeginInit()
            AxWindowsMediaPlayer1.Enabled = True
            ' This starting location is overwritten once the control is added, when Left and Top
            ' are set to the screen origin.
            AxWindowsMediaPlayer1.Location = New System.Drawing.Point(96, 32)
            AxWindowsMediaPlayer1.Name = "AxWindowsMediaPlayer1"

            Controls.Add(AxWindowsMediaPlayer1)
            CType(AxWindowsMediaPlayer1, System.ComponentModel.ISupportInitialize).EndInit()
            AxWindowsMediaPlayer1.Left = 0
            AxWindowsMediaPlayer1.Top = 0
            AxWindowsMediaPlayer1.Width = widthScreen
            AxWindowsMediaPlayer1.Height = heightScreen

            If DeadZoneApplied = True Then
                ' Half of each dead-zone amount shifts the player in from the corner; a DeadZoneX
                ' of 40 puts Left at 20, while Width stays at widthScreen.
                AxWindowsMediaPlayer1.Left = CInt(DeadZoneX / 2)
                AxWindowsMediaPlayer1.Top = CInt(DeadZoneY / 2)
            End If

            ' Player settings are applied only after EndInit and Controls.Add, when the underlying
            ' player exists; with uiMode "none" and error dialogs off, playback shows no controls
            ' and failures raise no dialog over the form.
            AxWindowsMediaPlayer1.uiMode = "none"
            AxWindowsMediaPlayer1.TabIndex = 1
            AxWindowsMediaPlayer1.stretchToFit = True
            AxWindowsMediaPlayer1.enableContextMenu = False
            AxWindowsMediaPlayer1.settings.enableErrorDialogs = False

        End If
    End Sub
#End Region


End Class
