' Stand-in for the game's script API (ScriptHookVDotNet v2), which needs the game and can't run here.
' It holds only the members that WelneNo calls; what the game would show or do is written as one line
' to standard output. Host.vb plays the rest of the game's part.
Namespace GTA
    Public Class Script
        Public Event Tick As EventHandler
        Public Event KeyDown As KeyEventHandler
        Friend Sub raise_tick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub
        Friend Sub raise_key_down(key As Keys)
            RaiseEvent KeyDown(Me, New KeyEventArgs(key))
        End Sub
    End Class

    Public Class Game
        Friend Shared keys_held As New HashSet(Of Keys)
        Public Shared Property Player As Player
        Public Shared Function IsKeyPressed(key As Keys) As Boolean
            Return keys_held.Contains(key)
        End Function
    End Class

    Public Class Player
        Private money_value As Integer
        Public Property Character As New Ped("player")
        Public Property LastVehicle As Vehicle
        Public Property Money As Integer
            Get
                Return money_value
            End Get
            Set(value As Integer)
                money_value = value
                Console.WriteLine("money: " & value)
            End Set
        End Property
        Public WriteOnly Property WantedLevel As Integer
            Set(value As Integer)
                Console.WriteLine("wanted level: " & value)
            End Set
        End Property
    End Class

    Public Class Ped
        Private name As String
        Public Property CurrentVehicle As Vehicle
        Public Property Position As Vector3
        Friend Sub New(name As String)
            Me.name = name
        End Sub
        Public Function IsInVehicle() As Boolean
            Return CurrentVehicle IsNot Nothing
        End Function
        Public Sub SetIntoVehicle(vehicle As Vehicle, seat As VehicleSeat)
            Console.WriteLine(name & " set into vehicle " & vehicle.Handle & ", seat " & seat.ToString())
            CurrentVehicle = vehicle
        End Sub
        Public Sub MarkAsNoLongerNeeded()
            ' The game may then clean the ped up; nothing here does.
        End Sub
    End Class

    Public Class Vehicle
        Public Property Speed As Single
        Public Property Model As Model
        Public Property Handle As Integer
    End Class

    Public Structure Model
        Private hash As Integer
        Public Sub New(hash As PedHash)
            Me.hash = hash
        End Sub
        Public Sub New(hash As VehicleHash)
            Me.hash = hash
        End Sub
        Public Shared Operator =(left As Model, right As Model) As Boolean
            Return left.hash = right.hash
        End Operator
        Public Shared Operator <>(left As Model, right As Model) As Boolean
            Return left.hash <> right.hash
        End Operator
    End Structure

    ' The game's hashes of the model names "player_zero" and "bus".
    Public Enum PedHash
        Michael = 225514697
    End Enum
    Public Enum VehicleHash
        Bus = -713569950
    End Enum

    Public Enum VehicleSeat
        Any = -2
        Driver = -1
    End Enum

    Public Class World
        Friend Shared last_handle As Integer
        Public Shared Function CreatePed(model As Model, position As Vector3) As Ped
            last_handle += 1
            Console.WriteLine("ped " & last_handle & " created at " & position.X & " " & position.Y & " " & position.Z)
            Return New Ped("ped " & last_handle) With {.Position = position}
        End Function
        Public Shared Function GetDistance(origin As Vector3, destination As Vector3) As Single
            Return System.Math.Sqrt((destination.X - origin.X) ^ 2 + (destination.Y - origin.Y) ^ 2 + (destination.Z - origin.Z) ^ 2)
        End Function
    End Class

    Public Class UI
        ''' <summary>
        ''' The duration argument is ignored here, where the game keeps the subtitle on screen for
        ''' that many milliseconds; each carriage return is written as " | " so that a two-line
        ''' subtitle stays on one output line.
        ''' </summary>
        Public Shared Sub ShowSubtitle(message As String, duration As Integer)
            Console.WriteLine("subtitle: " & message.Replace(vbCr, " | "))
        End Sub
        Public Shared Sub Notify(message As String)
            Console.WriteLine("notification: " & message)
        End Sub
    End Class
End Namespace

Namespace GTA.Math
    Public Structure Vector3
        Public Property X As Single
        Public Property Y As Single
        Public Property Z As Single
        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
        Public Shared Operator +(left As Vector3, right As Vector3) As Vector3
            Return New Vector3(left.X + right.X, left.Y + right.Y, left.Z + right.Z)
        End Operator
    End Structure
End Namespace

Namespace GTA.Native
    Public Enum Hash
        EXPLODE_VEHICLE
    End Enum

    Public Class [Function]
        ''' <summary>
        ''' Nothing is run here, unlike the game, which calls the native; each Vehicle argument is
        ''' written as "vehicle " and its handle, which is the form the tests match.
        ''' </summary>
        Public Shared Sub [Call](hash As Hash, ParamArray arguments() As Object)
            For x = 0 To arguments.Length - 1
                If TypeOf arguments(x) Is Vehicle Then arguments(x) = "vehicle " & arguments(x).Handle
            Next
            Console.WriteLine("native: " & hash.ToString() & "(" & String.Join(", ", arguments) & ")")
        End Sub
    End Class
End Namespace
