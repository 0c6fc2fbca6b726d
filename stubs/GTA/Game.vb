' Stand-in for the game's .NET script host API (not the real one): the game, its screen and
' console, and a flat world (ground at Z = 0) that keeps the peds, cars and blips that exist.
Imports System.Drawing

Namespace GTA

    Public NotInheritable Class Game
        Public Shared Property InstallFolder As String = ""
        Public Shared Property MultiplayerGameMode As GameMode = GameMode.SinglePlayer
        Public Shared Property Resolution As Size = New Size(1280, 720)
        Public Shared Property WantedMultiplier As Single = 1
        Public Shared Property DisableMaxAmmoLimit As Boolean
        Public Shared ReadOnly Property Console As New GameConsole
        ''' <summary>Every line shown so far, as it was printed.</summary>
        Public Shared ReadOnly Lines As New List(Of String)
        Public Shared Property SaveMenuShown As Integer

        Public Shared Sub DisplayText(ByVal Text As String)
            Say("screen", Text)
        End Sub

        ''' <summary>
        ''' Duration is ignored here and the text only becomes a marked output line, whereas the
        ''' real host keeps the text on screen for the given time.
        ''' </summary>
        Public Shared Sub DisplayText(ByVal Text As String, ByVal Duration As Integer)
            Say("screen", Text)
        End Sub

        Public Shared Sub ShowSaveMenu()
            SaveMenuShown += 1
            Say("screen", "The save menu opened.")
        End Sub

        ''' <summary>Writes one marked line to standard output.</summary>
        Public Shared Sub Say(ByVal Kind As String, ByVal Text As String)
            Dim Line As String = "[" & Kind & "] " & Text
            SyncLock Lines
                Lines.Add(Line)
                System.Console.Out.WriteLine(Line)
                System.Console.Out.Flush()
            End SyncLock
        End Sub
    End Class

    Public Class GameConsole
        Public Property isOpen As Boolean

        Public Sub Print(ByVal Text As String)
            Game.Say("console", Text)
        End Sub

        Public Sub Open()
            isOpen = True
        End Sub
    End Class

    Public NotInheritable Class World
        Friend Shared ReadOnly Rand As New Random()
        Private Shared ReadOnly Sync As New Object
        Private Shared ReadOnly mPeds As New List(Of Ped)
        Private Shared ReadOnly mVehicles As New List(Of Vehicle)
        Private Shared ReadOnly mBlips As New List(Of Blip)
        Public Shared Property PedDensity As Single = 1
        Public Shared Property CurrentDayTime As TimeSpan = New TimeSpan(12, 0, 0)
        ''' <summary>Each explosion as it was given: position, type and power.</summary>
        Public Shared ReadOnly Explosions As New List(Of Tuple(Of Vector3, ExplosionType, Single))
        Public Shared Property ThePlayer As Player

        Shared Sub New()
            Reset()
        End Sub

        ''' <summary>Empties the world and puts a new player at the origin.</summary>
        Public Shared Sub Reset()
            SyncLock Sync
                mPeds.Clear() : mVehicles.Clear() : mBlips.Clear()
            End SyncLock
            SyncLock Explosions
                Explosions.Clear()
            End SyncLock
            PedDensity = 1
            Dim P As New Ped(New Model("PLAYER"), New Vector3(0, 0, 0))
            ThePlayer = New Player(P)
            Add(P)
        End Sub

        Friend Shared ReadOnly Property PlayerPed As Ped
            Get
                Return If(ThePlayer Is Nothing, Nothing, ThePlayer.Character)
            End Get
        End Property

        Friend Shared Sub Add(ByVal E As Object)
            SyncLock Sync
                If TypeOf E Is Ped Then mPeds.Add(CType(E, Ped))
                If TypeOf E Is Vehicle Then mVehicles.Add(CType(E, Vehicle))
                If TypeOf E Is Blip Then mBlips.Add(CType(E, Blip))
            End SyncLock
        End Sub

        Public Shared Function AllPeds() As Ped()
            SyncLock Sync
                mPeds.RemoveAll(Function(P) Not P.Exists)
                Return mPeds.ToArray
            End SyncLock
        End Function

        Public Shared Function AllVehicles() As Vehicle()
            SyncLock Sync
                mVehicles.RemoveAll(Function(V) Not V.Exists)
                Return mVehicles.ToArray
            End SyncLock
        End Function

        Public Shared Function AllBlips() As Blip()
            SyncLock Sync
                mBlips.RemoveAll(Function(B) Not B.Exists)
                Return mBlips.ToArray
            End SyncLock
        End Function

        Public Shared Function CreatePed(ByVal Model As Model, ByVal Position As Vector3) As Ped
            If Not Model.isValid Then Return Nothing
            Dim P As New Ped(Model, Position)
            Add(P)
            Return P
        End Function

        Public Shared Function CreatePed(ByVal Model As Model, ByVal Position As Vector3, ByVal Group As RelationshipGroup) As Ped
            Dim P As Ped = CreatePed(Model, Position)
            If P IsNot Nothing Then P.RelationshipGroup = Group
            Return P
        End Function

        Public Shared Function CreateVehicle(ByVal Model As Model, ByVal Position As Vector3) As Vehicle
            If Not Model.isValid Then Return Nothing
            Dim V As New Vehicle(Model, Position)
            Add(V)
            Return V
        End Function

        Public Shared Function GetPeds(ByVal Position As Vector3, ByVal Radius As Single) As Ped()
            Return GetPeds(Position, Radius, Integer.MaxValue)
        End Function

        Public Shared Function GetPeds(ByVal Position As Vector3, ByVal Radius As Single, ByVal Max As Integer) As Ped()
            Return AllPeds().Where(Function(P) P.Position.DistanceTo(Position) <= Radius).Take(Max).ToArray
        End Function

        Public Shared Function GetVehicles(ByVal Position As Vector3, ByVal Radius As Single) As Vehicle()
            Return AllVehicles().Where(Function(V) V.Position.DistanceTo(Position) <= Radius).ToArray
        End Function

        ''' <summary>The nearest ped within Radius; never the player.</summary>
        Public Shared Function GetClosestPed(ByVal Position As Vector3, ByVal Radius As Single) As Ped
            Return GetPeds(Position, Radius).Where(Function(P) P IsNot PlayerPed).OrderBy(Function(P) P.Position.DistanceTo(Position)).FirstOrDefault
        End Function

        Public Shared Function GetClosestVehicle(ByVal Position As Vector3, ByVal Radius As Single) As Vehicle
            Return GetVehicles(Position, Radius).OrderBy(Function(V) V.Position.DistanceTo(Position)).FirstOrDefault
        End Function

        Public Shared Sub AddExplosion(ByVal Position As Vector3, ByVal Type As ExplosionType, ByVal Power As Single)
            SyncLock Explosions
                Explosions.Add(Tuple.Create(Position, Type, Power))
            End SyncLock
        End Sub

        ''' <summary>
        ''' PlaySound, NoVisuals and CameraShake are ignored here and the explosion is only
        ''' recorded, whereas the real host plays the sound, draws the effect and shakes the camera
        ''' as these arguments ask.
        ''' </summary>
        Public Shared Sub AddExplosion(ByVal Position As Vector3, ByVal Type As ExplosionType, ByVal Power As Single, ByVal PlaySound As Boolean, ByVal NoVisuals As Boolean, ByVal CameraShake As Single)
            AddExplosion(Position, Type, Power)
        End Sub

        ''' <summary>Zones are squares of 500 units, named by their grid cell.</summary>
        Public Shared Function GetZoneName(ByVal Position As Vector3) As String
            Return "ZONE_" & CInt(System.Math.Floor(Position.X / 500)) & "_" & CInt(System.Math.Floor(Position.Y / 500))
        End Function

        ''' <summary>
        ''' The GroundType argument is ignored here and the result always comes from ToGround,
        ''' whereas the real host uses it to choose which ground surface under the position to find.
        ''' </summary>
        Public Shared Function GetGroundPosition(ByVal Position As Vector3, ByVal Type As GroundType) As Vector3
            Return Position.ToGround
        End Function

        ''' <summary>
        ''' This gives the same point as GetGroundPosition, and so does GetNextPositionOnStreet
        ''' below, whereas the real host moves the position to the nearest pavement or street.
        ''' </summary>
        Public Shared Function GetNextPositionOnPavement(ByVal Position As Vector3) As Vector3
            Return Position.ToGround
        End Function

        Public Shared Function GetNextPositionOnStreet(ByVal Position As Vector3) As Vector3
            Return Position.ToGround
        End Function

        Public Shared Function GetPositionAround(ByVal Position As Vector3, ByVal Distance As Single) As Vector3
            Return Position.Around(Distance)
        End Function
    End Class

End Namespace
