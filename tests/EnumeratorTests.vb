' Each test starts the script in the stand-in host, from a game folder of its own, and reads what it showed and played.
Public Class EnumeratorTests
    ' Turns the mode on, boards a bus (whose bomb WelneNo.ini makes sure of) and arms it at 51 MPH.
    Private Const armed = "tick,down ShiftKey,tick,down OemPeriod,enter Bus,tick,speed 23,tick"
    ''' <summary>
    ''' Every live subtitle starts with this, followed by a carriage return that the stub writes as
    ''' " | ".
    ''' </summary>
    Private Const bomb_subtitle = "subtitle: There is a bomb on the BUS!"

    Private Function run_host(always_bomb As Boolean, commands As String) As String()
        ' A random folder of its own keeps tests from seeing each other's sound files or settings.
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        ' Each cue folder gets two empty .mp3 files and a .wav, so the first test can check that
        ' only an .mp3 is picked.
        For Each cue In {"Music", "OhNo", "Deaths", "Almosts", "Disarmed", "Enabled"}
            Dim sounds = Directory.CreateDirectory(Path.Combine(folder, "scripts", "Speed_" & cue)).FullName
            For Each name In {"a.mp3", "b.mp3", "c.wav"}
                File.WriteAllText(Path.Combine(sounds, name), "")
            Next
        Next
        ' A Boolean concatenates as "True" or "False", which configX.get_always reads with CBool
        ' after the 20-character key.
        File.WriteAllText(Path.Combine(folder, "scripts", "WelneNo.ini"), "bus_always_has_bomb=" & always_bomb)
        Dim output As New StringWriter
        ' This must come before Host.Main, because configX reads the relative path
        ' "scripts/WelneNo.ini".
        Directory.SetCurrentDirectory(folder)
        ' Each comma becomes a line for one ReadLine, and the end of the string ends Host's
        ' command loop.
        Console.SetIn(New StringReader(commands.Replace(",", vbLf)))
        Console.SetOut(output)
        Host.Main({GetType(WelneNo.Enumerator).Assembly.Location})
        ' The folder is left first so that it is not the current directory when it is deleted.
        Directory.SetCurrentDirectory(Path.GetTempPath())
        Directory.Delete(folder, True)
        Return output.ToString().Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Sub first_tick_gives_each_player_an_mp3_of_its_own_folder()
        Dim lines = run_host(False, "tick,down ShiftKey,tick,down OemPeriod,down OemPeriod")
        Dim stops = lines.Where(Function(l) l.StartsWith("stop ")).ToArray()
        ' This is the order of the stop lines, which differs from the folder order in run_host,
        ' with Enabled before Disarmed.
        Dim cues = {"Music", "OhNo", "Deaths", "Almosts", "Enabled", "Disarmed"}
        Assert.Equal(6, stops.Length)
        For x = 0 To 5
            Assert.Matches("Speed_" & cues(x) & "[/\\][ab]\.mp3$", stops(x))
        Next
    End Sub

    <Fact>
    Sub shift_period_toggles_the_mode_and_off_drops_a_pending_bomb()
        ' The first OemPeriod comes before ShiftKey is held, so only the three later presses
        ' toggle: on, off, on.
        Dim lines = run_host(True, "tick,down OemPeriod,down ShiftKey,tick,down OemPeriod,enter Bus,tick,down OemPeriod,down OemPeriod,speed 23,tick")
        Assert.Equal({"True", "False", "True"}, lines.Where(Function(l) l.StartsWith("subtitle: Random BOMB ON BUS Enabled: ")).Select(Function(l) l.Substring(38)))
        Assert.Equal(6, lines.Count(Function(l) l.StartsWith("stop ")))
        ' Turning the mode off and on again while in the bus leaves it without a bomb, so speed 23
        ' plays no music.
        Assert.DoesNotContain(lines, Function(l) l.StartsWith("play ") AndAlso l.Contains("Speed_Music"))
    End Sub

    <Fact>
    Sub only_a_bus_gets_a_bomb_and_only_once()
        ' "enter 7" parses as VehicleHash 7, a model other than Bus, with handle 1; the bus is
        ' handle 2. After a defuse at 3001, the last two ticks must seat no passengers again.
        Dim lines = run_host(True, "tick,down ShiftKey,tick,down OemPeriod,enter 7,tick,speed 23,tick,enter Bus,tick,speed 23,tick,pos 0 3001 0,tick,pos 0 0 0,tick,tick")
        Assert.DoesNotContain(lines, Function(l) l.Contains(" set into vehicle 1, "))
        Assert.Equal(31, lines.Count(Function(l) l.EndsWith(" set into vehicle 2, seat Any")))
    End Sub

    <Fact>
    Sub arms_above_50_with_music_and_passengers()
        ' If Speed is in metres per second, then 22.36 × 2.237 ≈ 50.0 MPH and 23 × 2.237 ≈ 51.4
        ' MPH; arming is expected by the end of the speed 23 tick.
        Dim lines = run_host(True, "tick,down ShiftKey,tick,down OemPeriod,enter Bus,tick,speed 22.36,tick,speed 23,tick")
        Assert.Contains(lines, Function(l) l.StartsWith("play ") AndAlso l.Contains("Speed_Music") AndAlso l.EndsWith("(loop)"))
        Assert.Contains(lines, Function(l) l.StartsWith("play ") AndAlso l.Contains("Speed_OhNo"))
        Assert.Equal(31, lines.Count(Function(l) l.EndsWith(" set into vehicle 1, seat Any")))
        ' The arming tick shows no live subtitle, and no later tick follows here.
        Assert.DoesNotContain(lines, Function(l) l.StartsWith(bomb_subtitle))
    End Sub

    <Fact>
    Sub live_subtitle_shows_distance_left_to_3000_and_speed()
        Dim lines = run_host(True, armed & ",pos 0 1200 0,tick")
        ' The position was never set before arming, so it is (0, 0, 0); at y = 1200 that leaves
        ' 3000 − 1200 = 1800, and speed 23 shows 51.
        Assert.Equal(bomb_subtitle & " | Stay above 50! Distance to Defuse: 1800 | MPH: 51", lines.Last())
    End Sub

    <Fact>
    Sub below_50_explodes_the_bus_and_resets()
        Dim lines = run_host(True, armed & ",speed 22.36,tick,speed 10,tick,speed 23,tick")
        Dim boom = Array.IndexOf(lines, "native: EXPLODE_VEHICLE(vehicle 1, True, False)")
        Assert.True(boom > 0)
        ' The last subtitle, MPH: 50 at speed 22.36, did not set off the bomb; the explosion comes
        ' on the speed 10 tick, before any subtitle.
        Assert.EndsWith("MPH: 50", lines(boom - 1))
        Assert.StartsWith("play ", lines(boom + 1))
        Assert.Contains("Speed_Deaths", lines(boom + 1))
        Assert.Contains("Speed_Music", lines(boom + 2))
        Assert.StartsWith("stop ", lines(boom + 2))
        ' Only one line follows the stop, so the final speed 23 tick arms nothing.
        Assert.Equal(boom + 4, lines.Length)
    End Sub

    <Fact>
    Sub almost_there_plays_at_500_1000_and_1500_only()
        ' The positions 750 and 1499 lie between the 500, 1000 and 1500 marks and must not play a
        ' cue.
        Dim lines = run_host(True, armed & ",pos 0 500 0,tick,pos 0 750 0,tick,pos 0 1000 0,tick,pos 0 1499 0,tick,pos 0 1500 0,tick")
        Assert.Equal(3, lines.Count(Function(l) l.StartsWith("play ") AndAlso l.Contains("Speed_Almosts")))
    End Sub

    <Fact>
    Sub leaving_the_bus_puts_the_player_back()
        Dim lines = run_host(True, armed & ",exit,tick")
        ' The warning is the second-to-last line, and the last line seats the player again in
        ' vehicle 1 as driver.
        Assert.Matches("^notification: No .+, you can't leave the bus while there is a bomb on board! Think of the passengers!$", lines(lines.Length - 2))
        Assert.Equal("player set into vehicle 1, seat Driver", lines.Last())
    End Sub

    <Fact>
    Sub past_3000_defuses_pays_and_resets()
        Dim lines = run_host(True, armed & ",pos 0 3001 0,tick,tick")
        ' At y = 3001 the live subtitle still shows −1 left, and the defuse message comes next,
        ' followed by the money and the wanted level.
        Assert.Equal(bomb_subtitle & " | Stay above 50! Distance to Defuse: -1 | MPH: 51", lines(lines.Length - 10))
        Assert.Equal("subtitle: You successfully defused the bomb and you got the bombers nest egg! $1.7 Milli... errr $10,000 ;)", lines(lines.Length - 9))
        Assert.Equal({"money: 10000", "wanted level: 0"}, lines.Skip(lines.Length - 8).Take(2))
        Assert.Matches("^play .*Speed_Disarmed[/\\][ab]\.mp3$", lines.Last())
    End Sub
End Class
