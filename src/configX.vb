' The script's settings, read from scripts/WelneNo.ini in the game's folder.
Module configX
    Public bus_always_has_bomb As Boolean
    Sub get_always()
        bus_always_has_bomb = False
        Try
            For Each line In IO.File.ReadAllLines("scripts/WelneNo.ini")
                If line.StartsWith("bus_always_has_bomb=") Then bus_always_has_bomb = CBool(line.Substring(20))
            Next
        Catch
        End Try
    End Sub
End Module
