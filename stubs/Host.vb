' Stand-in for the game's script host: loads the script assembly named on the command line, creates each
' GTA.Script in it, then plays the game from commands on standard input, one a line (see README.md).
Public Module Host
    Sub Main(args() As String)
        Game.Player = New Player
        Game.keys_held.Clear()
        World.last_handle = 0
        Dim scripts As New List(Of Script)
        For Each script_type In Assembly.LoadFrom(args(0)).GetTypes()
            If script_type.IsSubclassOf(GetType(Script)) Then scripts.Add(Activator.CreateInstance(script_type))
        Next
        Dim line = Console.ReadLine()
        Do Until line Is Nothing
            Try
                run_command(line.Split(" "c), scripts)
            Catch ex As Exception
                Console.WriteLine(line & ": " & ex.Message)
            End Try
            line = Console.ReadLine()
        Loop
    End Sub

    Sub run_command(words() As String, scripts As List(Of Script))
        Dim character = Game.Player.Character
        Select Case words(0)
            Case "tick"
                ' "tick N" raises Tick N times in a row on every script, where the game's host
                ' raises it once per frame.
                For x = 1 To If(words.Length > 1, CInt(words(1)), 1)
                    For Each script In scripts
                        script.raise_tick()
                    Next
                Next
            Case "down"
                Dim key As Keys = [Enum].Parse(GetType(Keys), words(1))
                Game.keys_held.Add(key)
                For Each script In scripts
                    script.raise_key_down(key)
                Next
            Case "up"
                Game.keys_held.Remove([Enum].Parse(GetType(Keys), words(1)))
            Case "enter"
                World.last_handle += 1
                character.CurrentVehicle = New Vehicle With {.Handle = World.last_handle, .Model = New Model(CType([Enum].Parse(GetType(VehicleHash), words(1)), VehicleHash))}
                Game.Player.LastVehicle = character.CurrentVehicle
            Case "exit"
                character.CurrentVehicle = Nothing
            Case "speed"
                Game.Player.LastVehicle.Speed = Val(words(1))
            Case "pos"
                character.Position = New Vector3(Val(words(1)), Val(words(2)), Val(words(3)))
            Case Else
                Console.WriteLine("unknown command: " & String.Join(" ", words))
        End Select
    End Sub
End Module
