' Runs a timed "bomb on the bus" game mode inside the game, toggled with Shift plus the period
' key. Each tick moves through three stages held in rand_bomb_on_bus and trigger: wait for the
' player to board a bus and roll whether it holds a bomb, wait until the bus passes the speed
' limit and then arm it, then check speed and distance every tick. Six media players, each paired
' with a list of audio files from its own folder, play the music and event sounds. The list scan
' must run before load_tracks, which the first tick ensures.
Imports GTA
Imports System
Imports System.IO
Imports System.Windows.Forms
Imports GTA.Math
Imports GTA.Native
Imports GTA.Math.Vector3
Imports System.Media
Imports WMPLib

''' <summary>
''' Attached as a script, so the game drives Ontick every frame and Enumerator_KeyDown on key
''' presses; all state lives in the fields below and persists across ticks.
''' </summary>
Public Class Enumerator
    Inherits Script
    ''' <summary>
    ''' Last vehicle speed in MPH, written by Ontick before any stage routine reads it.
    ''' </summary>
    Private current_speed As Integer
    ''' <summary>
    ''' Threshold in MPH used both to arm the bomb (speed above it) and to detonate it (speed below
    ''' it).
    ''' </summary>
    Private min_speed = 50
    ''' <summary>
    ''' Straight-line distance from start_point the player must exceed to win.
    ''' </summary>
    Private max_dist As Integer = 3000

    ''' <summary>
    ''' media_type and sound_folder build each search, such as folder "scripts/Speed_Music" with
    ''' pattern "*.mp3"; the relative folder resolves against the process working directory.
    ''' </summary>
    Private media_type As String = "mp3"
    Private sound_folder As String = "scripts/"
    ''' <summary>
    ''' Each WindowsMediaPlayer below is paired with the read-only list that follows it, which
    ''' supplies its file paths.
    ''' </summary>
    Private WithEvents musicx As New WindowsMediaPlayer
    Private music As Collections.ObjectModel.ReadOnlyCollection(Of String)
    Private WithEvents ohnox As New WindowsMediaPlayer
    Private ohno As Collections.ObjectModel.ReadOnlyCollection(Of String)
    Private WithEvents deathsx As New WindowsMediaPlayer
    Private deaths As Collections.ObjectModel.ReadOnlyCollection(Of String)
    Private WithEvents almostsx As New WindowsMediaPlayer
    Private almosts As Collections.ObjectModel.ReadOnlyCollection(Of String)
    Private WithEvents disarmedx As New WindowsMediaPlayer
    Private disarmed As Collections.ObjectModel.ReadOnlyCollection(Of String)
    Private WithEvents enabledx As New WindowsMediaPlayer
    Private enabled As Collections.ObjectModel.ReadOnlyCollection(Of String)
    ''' <summary>
    ''' Set once the first tick has loaded config and audio, after which ticks run the game logic.
    ''' </summary>
    Private got_data As Boolean
    ''' <summary>
    ''' Mirrors the Shift key each tick so KeyDown can detect the Shift plus period combination.
    ''' </summary>
    Private shift As Boolean
    Private game_mode_enabled As Boolean
    ''' <summary>
    ''' Stage flag: True once the current bus has been chosen to carry a bomb.
    ''' </summary>
    Private rand_bomb_on_bus As Boolean
    ''' <summary>
    ''' Untyped stage flag: True once the bomb has been armed by reaching speed.
    ''' </summary>
    Private trigger
    Private bus As New Model(VehicleHash.Bus)
    Private last_veh As Vehicle
    ''' <summary>
    ''' Handle of the last bus rolled for, so staying in or re-entering the same bus does not roll
    ''' again.
    ''' </summary>
    Private veh_handle As Integer
    ''' <summary>
    ''' Position where the bomb armed; every distance check measures from here.
    ''' </summary>
    Private start_point As Vector3
    ''' <summary>
    ''' Each folder is scanned alone, so one missing folder leaves only its own list as Nothing and
    ''' the other lists still load.
    ''' </summary>
    Sub scan_audio()
        Try
            music = FileIO.FileSystem.GetFiles(sound_folder + "Speed_Music", FileIO.SearchOption.SearchTopLevelOnly, {"*." + media_type})
        Catch
        End Try
        Try
            ohno = FileIO.FileSystem.GetFiles(sound_folder + "Speed_OhNo", FileIO.SearchOption.SearchTopLevelOnly, {"*." + media_type})
        Catch
        End Try
        Try
            deaths = FileIO.FileSystem.GetFiles(sound_folder + "Speed_Deaths", FileIO.SearchOption.SearchTopLevelOnly, {"*." + media_type})
        Catch
        End Try
        Try
            almosts = FileIO.FileSystem.GetFiles(sound_folder + "Speed_Almosts", FileIO.SearchOption.SearchTopLevelOnly, {"*." + media_type})
        Catch
        End Try
        Try
            disarmed = FileIO.FileSystem.GetFiles(sound_folder + "Speed_Disarmed", FileIO.SearchOption.SearchTopLevelOnly, {"*." + media_type})
        Catch
        End Try
        Try
            enabled = FileIO.FileSystem.GetFiles(sound_folder + "Speed_Enabled", FileIO.SearchOption.SearchTopLevelOnly, {"*." + media_type})
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' autoStart is turned off so that assigning a URL only loads a track; sound starts only
    ''' through controls.play.
    ''' </summary>
    Sub load_tracks()
        musicx.settings.autoStart = False
        ohnox.settings.autoStart = False
        deathsx.settings.autoStart = False
        almostsx.settings.autoStart = False
        disarmedx.settings.autoStart = False
        enabledx.settings.autoStart = False
        ' With a list of three files Next(0, 3) picks index 0, 1 or 2. An empty list gives Next(0,
        ' 0) = 0, and Item(0) throws, as does a Nothing list; the fallback then fails too and the
        ' URL stays unchanged.
        Try
            musicx.URL = music.Item(New Random().Next(0, music.Count)) 'init random song
        Catch
            Try
                musicx.URL = music.Item(0)
            Catch
            End Try
        End Try
        Try
            ohnox.URL = ohno.Item(New Random().Next(0, ohno.Count)) 'init random song
        Catch
            Try
                ohnox.URL = ohno.Item(0)
            Catch
            End Try
        End Try
        Try
            deathsx.URL = deaths.Item(New Random().Next(0, deaths.Count)) 'init random song
        Catch
            Try
                deathsx.URL = deaths.Item(0)
            Catch
            End Try
        End Try
        Try
            almostsx.URL = almosts.Item(New Random().Next(0, almosts.Count)) 'init random song
        Catch
            Try
                almostsx.URL = almosts.Item(0)
            Catch
            End Try
        End Try
        Try
            disarmedx.URL = disarmed.Item(New Random().Next(0, disarmed.Count)) 'init random song
        Catch
            Try
                disarmedx.URL = disarmed.Item(0)
            Catch
            End Try
        End Try
        Try
            enabledx.URL = enabled.Item(New Random().Next(0, enabled.Count)) 'init random song
        Catch
            Try
                enabledx.URL = enabled.Item(0)
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' A new Random each call; Next(0, 2) yields 0 or 1, so True and False each have about even
    ''' odds.
    ''' </summary>
    Function random_bool() As Boolean
        Dim random = New Random
        If random.Next(0, 2) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    Sub Ontick(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Tick
        ' The first tick only loads config, audio lists and players, then returns. If load_tracks
        ' throws, got_data stays False and the load is retried next tick.
        If got_data = False Then
            configX.get_always()
            scan_audio()
            load_tracks()
            got_data = True
            Exit Sub
        End If
        If Game.IsKeyPressed(Keys.ShiftKey) Then
            shift = True
        Else
            shift = False
        End If
        ' Stage order: with no bomb rolled, look for a bus; with a bomb but not armed, wait for
        ' speed; once armed, run the active checks. Any exception ends that tick's work.
        If game_mode_enabled = True Then
            Try
                ' Vehicle speed in metres per second turned into MPH and rounded with CInt; a speed
                ' of 20 gives 44.74, stored as 45. Every speed check uses this MPH value.
                current_speed = CInt(Game.Player.LastVehicle.Speed * 2.23694)
                If rand_bomb_on_bus Then
                    If trigger Then
                        bomb_active_routines()
                    Else
                        trigger_bomb_setup()
                    End If
                Else
                    random_bus_bomb_setup()
                End If

            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Shift plus period flips the whole game mode on or off.
    ''' </summary>
    Private Sub Enumerator_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.OemPeriod Then
            If shift Then
                game_mode_enabled = Not game_mode_enabled
                UI.ShowSubtitle("Random BOMB ON BUS Enabled: " + game_mode_enabled.ToString(), 1000)
                If game_mode_enabled = False Then
                    Try
                        musicx.controls.stop()
                    Catch : End Try
                    Try
                        ohnox.controls.stop()
                    Catch : End Try
                    Try
                        deathsx.controls.stop()
                    Catch : End Try
                    Try
                        almostsx.controls.stop()
                    Catch : End Try
                    Try
                        enabledx.controls.stop()
                    Catch : End Try
                    Try
                        disarmedx.controls.stop()
                    Catch : End Try
                    ' Turning off resets the origin and both stage flags, and load_tracks picks
                    ' fresh tracks.
                    start_point = New Vector3
                    rand_bomb_on_bus = False
                    trigger = False
                    load_tracks()
                Else
                    Try
                        ' The enabled sound plays only when the player is not already sitting in a
                        ' bus.
                        If Game.Player.Character.IsInVehicle = False Or (Game.Player.Character.IsInVehicle AndAlso Game.Player.Character.CurrentVehicle.Model <> bus) Then
                            enabledx.controls.play()
                        End If
                    Catch : End Try
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Only acts while no bomb is rolled and the player is in a bus whose handle differs from the
    ''' last one; any exception, such as when no vehicle is present, is swallowed and the check runs
    ''' again next tick.
    ''' </summary>
    Sub random_bus_bomb_setup()
        Try
            If rand_bomb_on_bus = False Then
                If Game.Player.Character.CurrentVehicle.Model = bus Then
                    If veh_handle <> Game.Player.Character.CurrentVehicle.Handle Then
                        veh_handle = Game.Player.Character.CurrentVehicle.Handle
                        last_veh = Game.Player.Character.CurrentVehicle
                        rand_bomb_on_bus = random_bool()
                        ' This config flag overrides the coin flip so every new bus gets a bomb.
                        If configX.bus_always_has_bomb Then
                            rand_bomb_on_bus = True
                        End If
                        ' load_tracks is called again so this round gets freshly picked tracks.
                        If rand_bomb_on_bus Then
                            load_tracks()
                        End If
                    End If
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub
    Sub trigger_bomb_setup()
        Try
            ' Strictly greater: at exactly 50 MPH nothing happens, and at 51 the bomb arms.
            If current_speed > min_speed Then
                start_point = Game.Player.Character.Position
                Try
                    musicx.URL = music.Item(New Random().Next(0, music.Count)) 'init random song
                Catch
                    Try
                        musicx.URL = music.Item(0)
                    Catch
                    End Try
                End Try
                Try
                    ohnox.URL = ohno.Item(New Random().Next(0, ohno.Count)) 'init random song
                Catch
                    Try
                        ohnox.URL = ohno.Item(0)
                    Catch
                    End Try
                End Try
                ' Loop mode keeps the music repeating until a stop call ends it.
                musicx.settings.setMode("Loop", True)
                Try
                    musicx.controls.play()
                Catch
                End Try
                Try
                    ohnox.controls.play()
                Catch
                End Try
                ' The loop runs 31 times (0 to 30). Each pass spawns a ped 10 units above the
                ' player, seats it in the player's last vehicle and releases it to the game; a
                ' failed pass is skipped alone.
                For x As Integer = 0 To 30
                    Try
                        Dim ped_model As New Model(CType(51789996, PedHash))
                        Dim ped = World.CreatePed(ped_model, Game.Player.Character.Position + New Vector3(0, 0, 10))
                        Dim seat As Integer = VehicleSeat.Any
                        If seat <> VehicleSeat.Driver Then
                            ped.SetIntoVehicle(Game.Player.LastVehicle, seat)
                            ped.MarkAsNoLongerNeeded()
                        End If
                    Catch

                    End Try
                Next

                ' Setting trigger moves the next ticks into bomb_active_routines, so the arming
                ' runs only once per bomb.
                trigger = True
            End If

        Catch ex As Exception

        End Try
    End Sub
    Sub bomb_active_routines()
        Try
            ' Runs speed, then milestone, then win checks. A detonation inside speed_lower clears
            ' the flags, so the win check does nothing in that tick.
            If rand_bomb_on_bus And trigger Then
                speed_lower()
                almost_there()
                is_mission_complete()
                If Game.Player.Character.IsInVehicle = False Then
                    GTA.UI.Notify("No " + My.Computer.Name + ", you can't leave the bus while there is a bomb on board! Think of the passengers!")
                    ' Leaving the bus is undone by putting the player back in the driver seat of
                    ' the bus recorded at roll time.
                    Game.Player.Character.SetIntoVehicle(last_veh, GTA.VehicleSeat.Driver)
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub
    Sub speed_lower()
        If rand_bomb_on_bus And trigger Then
            ' Detonation needs both the stored speed and a fresh reading below 50; at 49 MPH both
            ' fail and the bus explodes.
            If current_speed < min_speed Then
                If CInt(Game.Player.LastVehicle.Speed * 2.23694) < min_speed Then
                    play_death()
                End If
            Else
                ' Shown distance is what is left of max_dist; 1200 travelled shows 1800.
                UI.ShowSubtitle("There is a bomb on the BUS!" + vbCr + "Stay above 50! Distance to Defuse: " + CInt(max_dist - World.GetDistance(start_point, Game.Player.Character.Position)).ToString + vbCr + "MPH: " + current_speed.ToString, 0)
            End If
        End If

    End Sub
    ''' <summary>
    ''' The rounded distance must equal 1500, 1000 or 500 exactly on some tick, so a sound plays
    ''' only on ticks that land on those values.
    ''' </summary>
    Sub almost_there()
        If CInt(World.GetDistance(start_point, Game.Player.Character.Position)) = 1500 Then
            play_almost()
        End If
        If CInt(World.GetDistance(start_point, Game.Player.Character.Position)) = 1000 Then
            play_almost()
        End If
        If CInt(World.GetDistance(start_point, Game.Player.Character.Position)) = 500 Then
            play_almost()
        End If
    End Sub
    Sub is_mission_complete()
        If rand_bomb_on_bus And trigger Then
            Try
                ' Measured as a straight line, so 3001 units from start_point wins whatever route
                ' was driven.
                If World.GetDistance(start_point, Game.Player.Character.Position) > max_dist Then
                    ' Flags are cleared first, so the next tick leaves the active stage and this
                    ' reward cannot repeat.
                    disable()
                    UI.ShowSubtitle("You successfully defused the bomb and you got the bombers nest egg! $1.7 Milli... errr $10,000 ;)", 6000)
                    Game.Player.Money += 10000
                    Game.Player.WantedLevel = 0
                    Try
                        disarmedx.URL = disarmed.Item(New Random().Next(0, disarmed.Count)) 'init random song
                    Catch
                        Try
                            disarmedx.URL = disarmed.Item(0)
                        Catch
                        End Try
                    End Try
                    'stop everything
                    Try
                        musicx.controls.stop()
                    Catch : End Try
                    Try
                        ohnox.controls.stop()
                    Catch : End Try
                    Try
                        deathsx.controls.stop()
                    Catch : End Try
                    Try
                        almostsx.controls.stop()
                    Catch : End Try
                    Try
                        enabledx.controls.stop()
                    Catch : End Try
                    'play disarmed
                    Try
                        disarmedx.controls.play()
                    Catch : End Try
                End If
            Catch ex As Exception
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Picks a random milestone sound, falling back to the first one, and plays it. Failures are
    ''' swallowed so a missing sound never stops the game checks.
    ''' </summary>
    Sub play_almost()
        Try
            Try
                almostsx.URL = almosts.Item(New Random().Next(0, almosts.Count))
            Catch
                Try
                    almostsx.URL = almosts.Item(0)
                Catch
                End Try
            End Try
            Try
                almostsx.controls.play()
            Catch

            End Try
        Catch

        End Try

    End Sub
    Sub play_death()
        ' Flags are cleared before the explosion, so later ticks return to waiting for a new bus.
        disable()
        Try
            ' Explodes the vehicle the player is in now.
            Native.Function.Call(Hash.EXPLODE_VEHICLE, Game.Player.Character.CurrentVehicle, True, False)
            Try
                deathsx.URL = deaths.Item(New Random().Next(0, deaths.Count))
            Catch
                Try
                    deathsx.URL = deaths.Item(0)
                Catch
                End Try
            End Try
            Try
                deathsx.controls.play()
            Catch

            End Try
            Try
                musicx.controls.stop()
            Catch : End Try
            Try
                ohnox.controls.stop()
            Catch : End Try
        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Clearing both stage flags returns the tick loop to random_bus_bomb_setup; veh_handle is
    ''' kept, so the same bus will not roll again.
    ''' </summary>
    Sub disable()
        rand_bomb_on_bus = False
        trigger = False
    End Sub
End Class
