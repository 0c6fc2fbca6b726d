' Part of the ThugLogic script. Its Tick handler hands each frame to WarTick, and the rest are
' helpers for the war logic: randomly damaging a car, testing whether a ped or vehicle belongs to
' the player, measuring the player's position, heading and distance, attaching coloured blips, and
' querying nearby peds and vehicles. The world queries share the WorldSync lock, and the player
' helpers read either Player or PlayerLock. Each helper catches its own exceptions, logs them
' through LOG with a static Fcn prefix, and returns a default value instead of throwing.
Imports GTA

Partial Public Class ThugLogic
    Inherits Script

#Region "Utility"

    ''' <summary>
    ''' Applies independent random rolls to a car that still exists. Rand.Next(1, 6) yields 1 to 5,
    ''' so hazard lights come on one time in five. Each Rand.Next(1, 3) roll is an even chance. The
    ''' final Rand.Next(1, 8) roll starts the stuck-throttle effect one time in seven.
    ''' </summary>
    Friend Sub MayhemCreateRandomCarFailures(ByVal Car As GTA.Vehicle)
        Static Fcn As String = "MayhemCreateRandomCarFailures() "
        Try
            If Exists(Car) Then
                OpenRandomDoors(Car)

                If Rand.Next(1, 6) = 1 Then
                    Car.HazardLightsOn = True
                End If

                ' Engine health ends up either in 1 to 24 or in -7 to -1. For example, a roll of 2
                ' followed by Rand.Next(1, 8) returning 5 sets it to -5.
                If Rand.Next(1, 3) = 1 Then
                    Car.EngineHealth = Rand.Next(1, 25)
                Else
                    Car.EngineHealth = -Rand.Next(1, 8)
                End If

                ' The petrol tank follows the same split as the engine: 1 to 24 or -7 to -1,
                ' decided by its own coin flip.
                If Rand.Next(1, 3) = 1 Then
                    Car.PetrolTankHealth = Rand.Next(1, 25)
                Else
                    Car.PetrolTankHealth = -Rand.Next(1, 8)
                End If

                ' Bursting is enabled before the four wheel rolls below. Each wheel gets its own
                ' even chance, so a car can lose anywhere from none to all four tires.
                Car.CanTiresBurst = True

                If Rand.Next(1, 3) = 1 Then
                    Car.BurstTire(VehicleWheel.FrontRight)
                End If

                If Rand.Next(1, 3) = 1 Then
                    Car.BurstTire(VehicleWheel.FrontLeft)
                End If

                If Rand.Next(1, 3) = 1 Then
                    Car.BurstTire(VehicleWheel.RearRight)
                End If

                If Rand.Next(1, 3) = 1 Then
                    Car.BurstTire(VehicleWheel.RearLeft)
                End If

                If Rand.Next(1, 3) = 1 Then
                    Car.InteriorLightOn = True
                End If

                If Rand.Next(1, 8) = 1 Then
                    Mayhem_RampUpGasStuck(Car)
                End If
            End If
        Catch ex As Exception
            LOG(Fcn, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Compares the zone name at the player's position with the zone name at the given point. When
    ''' the player is seated, GetPlayerPosition gives the vehicle's position. Two different points
    ''' in the same named zone count as a match.
    ''' </summary>
    Friend Function IsInPlayersZone(ByVal Position As Vector3) As Boolean
        Static Fcn As String = "IsSameAsPlayerZone() "
        Try
            If World.GetZoneName(GetPlayerPosition) = World.GetZoneName(Position) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            LOG(Fcn, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses a reference comparison, so it is True only when the argument is the very object held by
    ''' Player.Character.
    ''' </summary>
    Friend Function IsPlayer(ByVal Ped As GTA.Ped) As Boolean
        Static Fcn As String = "IsPlauer() "
        Try
            If Player.Character Is Ped Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            LOG(Fcn, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True only when the given vehicle exists, the player is seated, and the player's current
    ''' vehicle is that same object. A player on foot always yields False here.
    ''' </summary>
    Friend Function IsPlayerVehicle(ByVal PedV As GTA.Vehicle) As Boolean
        Static Fcn As String = "IsPlayerVehicle() "
        Try
            If Not Exists(PedV) Then Return False

            If Player.Character.isSittingInVehicle Then
                Dim PlayerV As GTA.Vehicle = Player.Character.CurrentVehicle
                If Exists(PlayerV) Then
                    If PlayerV Is PedV Then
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
        Catch ex As Exception
            LOG(Fcn, ex)
            Return True
        End Try
    End Function

#End Region

#Region "Thug Tick - WarTick()"

    ''' <summary>
    ''' Runs once per script tick and delegates all work to WarTick. An exception escaping WarTick
    ''' is shown through Print with a 2000 argument rather than written with LOG.
    ''' </summary>
    Private Sub ThugLogic_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Tick
        Static Fcn As String = "ThugLogic_Tick()  "
        Try
            WarTick()
        Catch ex As Exception
            Print(Fcn, ex, False, 2000)
        End Try
    End Sub

#End Region

#Region "Classes"
    Partial Friend Class _MetaObjects
        Inherits CommonBase

        ''' <summary>
        ''' Stores the logic and settings references, then builds the nested Objects container with
        ''' those same references, so both levels work against one ThugLogic and one settings
        ''' object.
        ''' </summary>
        Friend Sub New(ByRef Logic As ThugLogic, ByRef Settings As WarTools.ThugSettings)
            mLogic = Logic
            mPS = Settings
            Objects = New _Objects(mLogic, mPS)
        End Sub

        Partial Friend Class _Objects
            Inherits CommonBase

            Friend Sub New(ByRef Logic As ThugLogic, ByRef Settings As WarTools.ThugSettings)
                mLogic = Logic
                mPS = Settings
            End Sub

            ''' <summary>
            ''' The three lists start empty and hold the script's tracked cars, peds and blips.
            ''' </summary>
            Friend mCars As New List(Of Vehicle)
            Friend mPeds As New List(Of Ped)
            Friend mBlips As New List(Of Blip)

            ''' <summary>
            ''' Returns 0 when the blip list is Nothing, otherwise its current count. The debug log
            ''' line runs first, before that check.
            ''' </summary>
            Friend ReadOnly Property TotalBlips() As Integer
                Get
                    Static Fcn As String = "TotalBlips() "
                    If BUG Then LOG(Fcn & "Returning Blips: " & mBlips.Count.ToString, False)
                    If mBlips Is Nothing Then Return 0
                    Return mBlips.Count
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Assigned in the constructor, so it stays Nothing only if construction never completed.
        ''' </summary>
        Public Objects As _Objects = Nothing

    End Class

#End Region

#Region "World Functions"

    ''' <summary>
    ''' Returns the vehicle's position while the player is seated, otherwise the character's own
    ''' position. If reading either one throws, the function falls through to Return Nothing.
    ''' </summary>
    Friend Function GetPlayerPosition() As GTA.Vector3
        Static Fcn As String = "GetPlayerPosition() "
        Try
            LOG(Fcn & "Determine is Player in a Car", False)
            If Player.Character.isSittingInVehicle Then
                If BUG Then LOG(Fcn & "Player is in a Car", False)
                Return Player.Character.CurrentVehicle.Position
            Else
                If BUG Then LOG(Fcn & "Player is not in a Car", False)
                Return Player.Character.Position
            End If
        Catch ex As Exception
            LOG(Fcn, ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads PlayerLock rather than Player. While seated, the vehicle's heading is returned instead
    ''' of the character's. Any exception yields 0.
    ''' </summary>
    Friend Function GetPlayerHeading() As Single
        Static Fcn As String = "GetPlayerHeading() "
        Try
            If BUG Then LOG(Fcn & "Determine if Player is in a Car", False)
            If PlayerLock.Character.isSittingInVehicle Then
                If BUG Then LOG(Fcn & "Player is in a Car", False)
                Return PlayerLock.Character.CurrentVehicle.Heading
            Else
                If BUG Then LOG(Fcn & "Player is not in a Car", False)
                Return PlayerLock.Character.Heading
            End If
        Catch ex As Exception
            LOG(Fcn, ex)
            Return 0F
        End Try
    End Function

    ''' <summary>
    ''' Picks the vehicle position when seated, otherwise the character position, then measures
    ''' straight-line distance. For example, a player at (0,0,0) and a source at (3,4,0) gives 5. A
    ''' failure returns 0, which callers cannot tell apart from standing on the point.
    ''' </summary>
    Friend Function GetDistanceFromPlayer(ByVal Source As Vector3) As Single
        Static Fcn As String = "GetDistanceFromPlayer() "
        Dim PlayerPosition As New Vector3
        Dim Distance As Single
        Try
            If BUG Then LOG(Fcn & "Getting Distance", False)
            If PlayerLock.Character.isSittingInVehicle Then
                If BUG Then LOG(Fcn & "Player is in a Car", False)
                PlayerPosition = PlayerLock.Character.CurrentVehicle.Position
            Else
                If BUG Then LOG(Fcn & "Player is not in a Car", False)
                PlayerPosition = PlayerLock.Character.Position
            End If
            Distance = PlayerPosition.DistanceTo(Source)
            If BUG Then LOG(Fcn & "Distance = " & Distance.ToString, False)
            Return Distance
        Catch ex As Exception
            LOG(Fcn, ex)
            Return 0F
        Finally
            PlayerPosition = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The distance is floored before a strict greater-than test. With MaxDistance 50, a distance
    ''' of 50.9 floors to 50 and returns False, while 51.2 floors to 51 and returns True. Errors
    ''' return False, treating the point as near.
    ''' </summary>
    Friend Function IsDistantFromPlayer(ByVal Source As Vector3, ByVal MaxDistance As Integer) As Boolean
        Static Fcn As String = "IsDistantFromPlayer() "
        Dim PlayerPosition As New Vector3
        Dim Distance As Single
        Try
            If BUG Then LOG(Fcn & "Checking Distance against max " & MaxDistance.ToString, False)
            If PlayerLock.Character.isSittingInVehicle Then
                If BUG Then LOG(Fcn & "Player is in a Car", False)
                PlayerPosition = PlayerLock.Character.CurrentVehicle.Position
            Else
                If BUG Then LOG(Fcn & "Player is not in a Car", False)
                PlayerPosition = PlayerLock.Character.Position
            End If
            Distance = PlayerPosition.DistanceTo(Source)
            If Math.Floor(Distance) > MaxDistance Then Return True
            Return False
        Catch ex As Exception
            LOG(Fcn, ex)
            Return False
        Finally
            PlayerPosition = Nothing
        End Try
    End Function

#End Region

#Region "Collection Gets"

    ''' <summary>
    ''' Attaches a blip to a ped that exists and colours it only if the blip itself exists. The blip
    ''' is returned either way. A missing ped or an exception gives Nothing.
    ''' </summary>
    Friend Function GetBlip(ByVal PedForBlip As GTA.Ped, ByVal PedBlipColor As GTA.BlipColor) As GTA.Blip
        Static Fcn As String = "GetBlip(Ped) "
        Dim PedBlip As Blip
        Try
            If Exists(PedForBlip) Then
                If BUG Then LOG(Fcn & "Creating a Ped Blip using Color " & PedBlipColor.ToString, False)
                PedBlip = PedForBlip.AttachBlip
                If Exists(PedBlip) Then PedBlip.Color = PedBlipColor
                Return PedBlip
            Else
                Return Nothing
            End If
        Catch ex As Exception
            LOG(Fcn, ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Vehicle overload with the same flow as the ped version: attach, colour if the blip exists,
    ''' return it. Nothing is returned for a missing car or on error.
    ''' </summary>
    Friend Function GetBlip(ByVal CarForBlip As GTA.Vehicle, ByVal CarBlipColor As GTA.BlipColor) As GTA.Blip
        Static Fcn As String = "GetBlip(Car) "
        Dim CarBlip As Blip
        Try
            If Exists(CarForBlip) Then
                If BUG Then LOG(Fcn & "Creating a Car Blip using Color " & CarBlipColor.ToString, False)
                CarBlip = CarForBlip.AttachBlip
                If Exists(CarBlip) Then CarBlip.Color = CarBlipColor
                Return CarBlip
            Else
                Return Nothing
            End If
        Catch ex As Exception
            LOG(Fcn, ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Security Locked
    ''' </summary>
    Friend Function GetClosestPed(ByVal Position As Vector3, ByVal Radius As Single) As GTA.Ped
        ' Holds WorldSync around the world query so other callers locking the same object wait
        ' their turn. Returning from inside SyncLock still releases the lock.
        Static Fcn As String = "GetClosestPed() "
        Dim ClosestPed As Ped
        Try
            SyncLock WorldSync
                ClosestPed = World.GetClosestPed(Position, Radius)
                If Exists(ClosestPed) Then
                    If BUG Then LOG(Fcn & "Got a Ped from pos: " & Position.ToString, False)
                Else
                    If BUG Then LOG(Fcn & "Didn't get a Ped from pos: " & Position.ToString, False)
                End If
                Return ClosestPed
            End SyncLock
        Catch ex As Exception
            LOG(Fcn, ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Security Locked
    ''' </summary>
    Friend Function GetPeds(ByVal Position As Vector3, ByVal Radius As Single, ByVal Max As Integer) As GTA.Ped()
        ' Max caps how many peds the query may return. The result can be Nothing or an empty
        ' array, and both cases reach the caller unchanged, so callers must test for each.
        Static Fcn As String = "GetPeds() "
        Dim Peds() As Ped
        Try
            SyncLock WorldSync
                Peds = Nothing
                Peds = World.GetPeds(Position, Radius, Max)
                If Peds Is Nothing OrElse Peds.Length < 1 Then
                    If BUG Then LOG(Fcn & "Didn't get any Peds back from pos: " & Position.ToString, False)
                Else
                    If BUG Then LOG(Fcn & "Got " & Peds.Length.ToString & " Peds back from pos: " & Position.ToString, False)
                End If
                Return Peds
            End SyncLock
        Catch ex As Exception
            LOG(Fcn, ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Security Locked
    ''' </summary>
    Friend Function GetClosestVehicle(ByVal Position As Vector3, ByVal Radius As Single) As GTA.Vehicle
        ' Same locking pattern as GetClosestPed. The vehicle is returned whether or not Exists
        ' accepted it, so callers should check it themselves.
        Static Fcn As String = "GetClosestVehicle() "
        Dim ClosestCar As Vehicle
        Try
            SyncLock WorldSync
                ClosestCar = World.GetClosestVehicle(Position, Radius)
                If Exists(ClosestCar) Then
                    If BUG Then LOG(Fcn & "Got a Car from pos: " & Position.ToString, False)
                Else
                    If BUG Then LOG(Fcn & "Didn't get a Car from pos: " & Position.ToString, False)
                End If
                Return ClosestCar
            End SyncLock
        Catch ex As Exception
            LOG(Fcn, ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Security Locked
    ''' </summary>
    Friend Function GetVehicles(ByVal Position As Vector3, ByVal Radius As Single) As GTA.Vehicle()
        ' Unlike GetPeds, takes no count limit. As there, a Nothing or empty result is only logged
        ' and is passed back as is.
        Static Fcn As String = "GetVehicles() "
        Dim Cars() As Vehicle
        Try
            SyncLock WorldSync
                Cars = Nothing
                Cars = World.GetVehicles(Position, Radius)
                If Cars Is Nothing OrElse Cars.Length < 1 Then
                    If BUG Then LOG(Fcn & "Didn't get Cars from pos: " & Position.ToString, False)
                Else
                    If BUG Then LOG(Fcn & "Got " & Cars.Length.ToString & " Cars from pos: " & Position.ToString, False)
                End If
                Return Cars
            End SyncLock
        Catch ex As Exception
            LOG(Fcn, ex)
        End Try
        Return Nothing
    End Function

#End Region

End Class
