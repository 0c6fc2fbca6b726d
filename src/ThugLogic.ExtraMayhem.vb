' Picks a random car or pedestrian near the player and triggers one burst of chaos on it: an
' explosion, a fire, a death, a killing spree, or a failing car. CreateExtraMayhem2 chooses the
' kind of chaos and reports whether a ped or a car could not be found, so the caller can retry
' with TryPeds or TryCars. The helpers work out where things happen. MayhemGetSuitableCar finds
' and screens a target car, GetPositionFromPlayer projects a spawn point ahead of the player based
' on speed and heading, and GetSlightVarianceFromPosition nudges a point so explosions do not land
' on an exact spot.
Imports System.Math
Imports System.Data.SqlClient
Imports GTA
Imports System.Windows.Forms
Imports WarTools
Partial Public Class ThugLogic
    Inherits Script

    '/// <summary>
    '/// Checks if the car we are creating for Mayhem is suitable
    '/// </summary>
    '/// <param name="ConfirmSafeRadius">How far away to check for traffic/obstructions etc...A radius of 0 will not check. Everything else does. </param>
    '/// <param name="Radius">A radius to find a position around. 
    '///    If certain Mayhem types are requested, they will use a different closer radius to make it more dramatic.</param>
    '/// <returns>Returns a suitable Car for Mayhem, or Nothing.</returns>
    Friend Function MayhemGetSuitableCar(ByVal ConfirmSafeRadius As Integer, ByVal Radius As Single) As GTA.Vehicle
        ' Finds a car for mayhem. It looks at a random point Radius away from the player, takes
        ' the closest vehicle to that point, and rejects the car if it is mission-required, is the
        ' player's car, or fails IsCarGoodForMayhem. A nonzero ConfirmSafeRadius also rejects the
        ' car if any nearby vehicle, passenger or ped is required. An accepted car is registered
        ' in Meta.Mayhem.Objects with a white blip before it is returned. Every rejection, and
        ' every exception, yields Nothing.
        Static s As String = "MayhemGetSuitableCar() "
        Try
            Dim SuitableCar As GTA.Vehicle = Nothing
            Dim SuitablePosition As GTA.Vector3
            Dim CarPosition As GTA.Vector3
            Dim PlayerPosition As GTA.Vector3 = GetPlayerPosition()

            ' The search centre is itself Radius away from the player, and the vehicle search
            ' below uses the same Radius around that centre. A car can therefore be found up to
            ' about twice Radius from the player.
            SuitablePosition = GTA.World.GetPositionAround(PlayerPosition, Radius)
            CarPosition = New Vector3

            ' The player's position is read only once, above, so the distance logged further down
            ' is measured from where the player stood when the search began.
            SuitableCar = GetClosestVehicle(SuitablePosition, Radius)
            If Exists(SuitableCar) Then
                ' Mission vehicles are rejected first, so the mission never loses a vehicle it
                ' depends on.
                If SuitableCar.isRequiredForMission Then
                    If BUG Then LOG(s & "The Car is a mission req. Bail.", False)
                    Return Nothing
                End If

                CarPosition = SuitableCar.Position

                If BUG Then LOG(s & "Got a Car for Mayhem at " & CarPosition.ToString & ", Player is at " & PlayerPosition.ToString, True)

                If BUG Then LOG(s & "Checking Car for suitability", True)

                ' This stops the player's own car from being sabotaged by the mayhem effects.
                If Exists(SuitableCar) AndAlso IsPlayerVehicle(SuitableCar) Then
                    SuitableCar = Nothing
                    If BUG Then LOG(s & "The Car is the Players car. Bail.", True)
                    Return Nothing
                End If

                ' This is the general suitability test. The two neighbourhood checks below only
                ' run when it passes.
                If Exists(SuitableCar) AndAlso IsCarGoodForMayhem(SuitableCar) Then
                    If BUG Then LOG(s & "The Car is good for Mayhem. Checking Cars around it in Radius: " & ConfirmSafeRadius.ToString, True)

                    'have to create the Catch blip on the car since we bypassed it
                    If ConfirmSafeRadius = 0 Then
                        If BUG Then LOG(s & "Radius is 0. No check done on that.", True)
                        ' With no neighbourhood check, the car is registered and blipped straight
                        ' away. CreateExtraMayhem2 passes 0 for the motor-failure and
                        ' occupant-combustion cases.
                        Meta.Mayhem.Objects.Put(SuitableCar, PS.CreateBlip, BlipColor.White)
                        Return SuitableCar
                    Else
                        If BUG Then LOG(s & "Radius is NOT 0. A check of all Cars, Car Passengers and Peds on the street in the radius will be done.", True)
                        ' This checks every vehicle within ConfirmSafeRadius of the car, passing
                        ' the candidate car as well. If IsCarRequired reports any of them, the
                        ' whole pick is abandoned instead of trying another car.
                        If IsCarRequired(World.GetVehicles(SuitableCar.Position, ConfirmSafeRadius), SuitableCar) Then
                            If BUG Then LOG(s & "A Car in the radius failed the req test. Bail.", True)
                            Return Nothing
                        Else
                            If BUG Then LOG(s & "All Cars and their Passengers are Ok in the radius.", True)
                        End If

                        If BUG Then LOG(s & "Checking Peds in the radius.", True)
                        ' This checks the peds on foot around the car in the same radius. Nothing
                        ' is passed as the second argument, unlike the car check above.
                        If IsPedRequired(World.GetPeds(SuitableCar.Position, ConfirmSafeRadius), Nothing) Then
                            If BUG Then LOG(s & "1 or more Peds around the Car are required. Bail.", True)
                            Return Nothing
                        Else
                            If BUG Then LOG(s & "Peds around the Car passed too. Go for it!", True)
                        End If

                        ' The car is only registered once both neighbourhood checks have passed.
                        ' CreateExtraMayhem2 passes radii of 10, 20 or 25 here, depending on the
                        ' mayhem type.
                        Meta.Mayhem.Objects.Put(SuitableCar, PS.CreateBlip, BlipColor.White)
                        Return SuitableCar
                    End If
                Else
                    SuitableCar = Nothing
                    If BUG Then LOG(s & "Car failed suitable test. Bail", True)
                    Return Nothing
                End If
                'no car
            Else
                SuitableCar = Nothing
                If BUG Then LOG(s & "Didn't get a Car for Mayhem.", True)
                Return Nothing
            End If
        Catch ex As Exception
            ' Any engine or world-query failure is logged with the exception and treated the same
            ' as finding no car.
            LOG(s, ex)
            Return Nothing
        End Try
    End Function

    '/// <summary>
    '/// Checks to see if the local player (driver) is driving at or over MinimumSpeed.
    '/// </summary>
    '/// <returns>Returns his current speed if he is driving at or over MinimumSpeed, otherwise returns 0</returns>
    Friend Function IsPlayerDrivingFast(ByVal MinimumSpeed As Single) As Integer
        ' Returns the player's current vehicle speed, rounded down to a whole number, when it
        ' reaches the rounded-down MinimumSpeed. Otherwise it returns 0, which also covers a
        ' player on foot, so callers can use any positive result both as a "driving fast" flag and
        ' as the speed itself.
        Static s As String = "IsPlayerDrivingFast() "
        Try
            Dim PlayerCar As GTA.Vehicle = Nothing
            Dim PlayerSpeed As Integer = 0

            ' PlayerCar stays Nothing when the player is on foot, so the Exists test below skips
            ' straight to returning 0.
            If PlayerLock.Character.isSittingInVehicle Then PlayerCar = PlayerLock.Character.CurrentVehicle
            If Exists(PlayerCar) Then
                ' Both sides are floored before comparing. For example, a speed of 12.7 becomes
                ' 12, and a minimum of 9 passes it, giving 12. A speed of 8.9 becomes 8 and gives
                ' 0.
                PlayerSpeed = CInt(Floor(PlayerCar.Speed))
                If (PlayerSpeed >= Floor(MinimumSpeed)) Then
                Else
                    PlayerSpeed = 0
                End If
            End If

            PlayerCar = Nothing
            Return PlayerSpeed

        Catch ex As Exception
            LOG(s & ex.Message, False)
            ' Nothing converts to 0 for an Integer result, so an error looks the same to callers
            ' as not driving fast.
            Return Nothing
        End Try
    End Function

    '/// <summary>
    '/// Will give a full Position formatted with a possible SpawnDistance on either Sidewalk or Street from the Player.
    '/// </summary>
    '/// <returns>Returns full Position</returns>
    Friend Function GetPositionFromPlayer(ByVal UNUSED_Direction As Directions, ByVal PositionType As PositionTypes, ByVal ExtraDistanceAddedToSpeedBoost As Integer) As Vector3
        ' Builds a spawn point ahead of the player. The point is pushed further out the faster the
        ' player drives, plus a caller-supplied extra distance, along whichever compass axis the
        ' player's heading is closest to. It is then snapped to the nearest pavement or street. If
        ' the heading fits no quadrant, it falls back to a random point around the player.
        Static s As String = "GetPositionFromPlayer() "
        Try
            ' The threshold of 9 lets a speed of exactly 9 come through as 9. No Case below
            ' matches 9, so that speed still gets no boost, the same as standing still.
            Dim PlayerSpeed As Integer = IsPlayerDrivingFast(9)
            If BUG Then LOG(s & "PlayerSpeed: " & PlayerSpeed.ToString, True)

            Dim SpawnDistanceBoost As Integer = 0
            If PlayerSpeed > 0 Then
                ' This maps speed bands to extra distance. For example, a speed of 35 falls in 31
                ' To 40 and gets 70, and 55 gets 85.
                Select Case PlayerSpeed
                    Case 10 To 20
                        SpawnDistanceBoost = 50
                    Case 21 To 30
                        SpawnDistanceBoost = 65
                    Case 31 To 40
                        SpawnDistanceBoost = 70
                    Case 41 To 50
                        SpawnDistanceBoost = 75
                    Case 51 To 60
                        SpawnDistanceBoost = 85
                    Case 61 To 70
                        SpawnDistanceBoost = 95
                    Case 71 To 80
                        SpawnDistanceBoost = 100
                    ' At 81 or more, the boost is the configured maximum crew poll radius instead
                    ' of a fixed number.
                    Case Is >= 81
                        SpawnDistanceBoost = PS.MaxCarCrewPollRadius
                End Select
            End If

            If BUG Then LOG(s & "ExtraDistanceAddedToSpeedBoost = " & ExtraDistanceAddedToSpeedBoost.ToString, True)

            ' The extra distance is added even when the speed boost is 0. For example, with a
            ' speed of 35 and an extra distance of 20, the offset is 70 + 20 = 90.
            SpawnDistanceBoost = SpawnDistanceBoost + ExtraDistanceAddedToSpeedBoost
            If BUG Then LOG(s & "SpawnDistanceBoost + ExtraDistanceAddedToSpeedBoost = " & SpawnDistanceBoost.ToString, True)

            Dim PlayerPos As Vector3 = GetPlayerPosition()
            If PlayerPos = Nothing Then
                LOGW(s & "Didn't get a PlyerPos frmo GetplayerPosition. Check code", True)
                Return Nothing
            End If

            Dim NewPosition As Vector3 = New Vector3(PlayerPos.X, PlayerPos.Y, PlayerPos.Z)
            ' CInt rounds the heading to a whole number before the Select Case. A heading of 44.6
            ' becomes 45 and is treated as West, not North.
            Dim PlayerHeading As Integer = CInt(GetPlayerHeading())
            Dim RealPosition As Vector3 = New Vector3

            If BUG Then LOG(s & "Player Speed = " & PlayerSpeed.ToString & ", PlayerPos = " & PlayerPos.ToString & ", PlayerHeading = " & PlayerHeading.ToString, True)
            Dim TravelDirection As String = ""
            ' Each quadrant moves the point along only one axis. North adds to Y, West subtracts
            ' from X, South subtracts from Y and East adds to X, so diagonal travel snaps to the
            ' nearest axis.
            Select Case PlayerHeading
                Case 0 To 44, 316 To 360
                    'adding to the Y
                    If BUG Then LOG(s & "Player is going North.", True)
                    NewPosition.Y = NewPosition.Y + SpawnDistanceBoost
                    TravelDirection = "North"
                Case 45 To 135
                    'Subtracting from the X
                    If BUG Then LOG(s & "Player is going West.", True)
                    NewPosition.X = NewPosition.X - SpawnDistanceBoost
                    TravelDirection = "West"
                Case 136 To 225
                    'subtracting from the y
                    If BUG Then LOG(s & "Player is going South.", True)
                    NewPosition.Y = NewPosition.Y - SpawnDistanceBoost
                    TravelDirection = "South"
                Case 226 To 315
                    'adding to the x
                    If BUG Then LOG(s & "Player is going East.", True)
                    NewPosition.X = NewPosition.X + SpawnDistanceBoost
                    TravelDirection = "East"
                ' This is reached only for a rounded heading outside 0 to 360. The empty
                ' TravelDirection sends execution to the random fallback below.
                Case Else
                    If BUG Then LOG(s & "Unknown heading result. Defaulting to previous. Unknown is " & Floor(PlayerHeading), False)
                    TravelDirection = ""
            End Select

            If TravelDirection <> "" Then
                ' The offset point is snapped to the next pavement or street position according to
                ' PositionType. Any type other than SideWalk is treated as street.
                If PositionType = PositionTypes.SideWalk Then
                    RealPosition = World.GetNextPositionOnPavement(NewPosition)
                Else
                    RealPosition = World.GetNextPositionOnStreet(NewPosition)
                End If
            Else
                ' The fallback ignores speed and the extra distance. It picks a point around the
                ' grounded player, between MinCarCrewPollRadius and 50 beyond it.
                RealPosition = World.GetPositionAround(PlayerLock.Character.Position.ToGround, Rand.Next(PS.MinCarCrewPollRadius, PS.MinCarCrewPollRadius + 50))
            End If

            If BUG Then LOG(s & "Position now = " & RealPosition.ToString, True)

            Return RealPosition

        Catch ex As Exception
            LOG(s, ex)
            Return Nothing
        End Try
    End Function

    '/// <summary>
    '/// Will take a Position (Vector3) and slightly vary it. This is good for creating Mayhem.
    '/// </summary>
    '/// <param name="Position">The Position you want to vary slightly</param>
    '/// <param name="ExcludeZ">Whether or not to exclude the Z co-ord from the equation</param>
    '/// <returns>Returns a slightly varied Position</returns>
    Friend Function GetSlightVarianceFromPosition(ByVal Position As Vector3, Optional ByVal ExcludeZ As Boolean = False) As Vector3
        ' Returns a copy of Position with a small random amount added to X and Y, and also to Z
        ' unless ExcludeZ is set. Spawns and explosions then avoid landing on exactly the same
        ' spot twice.
        Static s As String = "GetSlightVariantFromPosition() "
        Try
            'get a slight variant on the position in case of occupied tile probs. we've seen them grossly occupied.
            If BUG Then LOG(s & "Creating a slight variance for Position: " & Position.ToString, True)

            Dim VariantPos As Vector3 = New Vector3

            ' ExcludeZ keeps the original height. The car-explosion case below uses it so the
            ' blast stays at the level of the point found around the car.
            If ExcludeZ Then
                VariantPos = New Vector3(CSng(Position.X + Rand.Next(1, 2) + Rand.NextDouble()), CSng(Position.Y + Rand.Next(1, 2) + Rand.NextDouble()), Position.Z)
            Else
                VariantPos = New Vector3(CSng(Position.X + Rand.Next(1, 2) + Rand.NextDouble()), CSng(Position.Y + Rand.Next(1, 2) + Rand.NextDouble()), CSng(Position.Z + Rand.Next(1, 2) + Rand.NextDouble()))
            End If

            If BUG Then LOG(s & "Variant Position: " & VariantPos.ToString, True)

            Return VariantPos
        Catch ex As Exception
            LOG(s, ex)
            ' If an error occurs, the unmodified position is returned, so callers still get a
            ' usable location.
            Return Position
        End Try
    End Function

    ''' <summary>
    ''' Runs one round of extra mayhem and returns True if an effect was applied. The ByRef flags
    ''' tell the caller which kind of target was missing: PedsFailed for the ped cases, CarsFailed
    ''' for the car cases. Both are False on success. The caller can then call again with TryPeds or
    ''' TryCars to draw only from the other family of types. Any ped or car touched is released with
    ''' NoLongerNeeded before returning.
    ''' </summary>
    Private Function CreateExtraMayhem2(ByRef PedsFailed As Boolean, ByRef CarsFailed As Boolean, Optional ByVal MayhemRetryType As MayhemRetryTypes = MayhemRetryTypes.None) As Boolean
        Static s As String = "CreateExtraMayhem2() "

        Dim MayhemPed As GTA.Ped = Nothing
        Dim MayhemPeds As GTA.Ped() = Nothing
        Dim MayhemCar As GTA.Vehicle = Nothing
        Dim MayhemCars As GTA.Vehicle() = Nothing
        ' Flag is the return value. Each branch sets it explicitly, and the Catch block returns
        ' False.
        Dim Flag As Boolean = False

        Try
            If BUG Then LOG(s & "Begining Mayhem Flow", False)

            Dim MType As MayhemTypes2 = MayhemTypes2.Ped_Explode
            Dim ExType As ExplosionType = ExplosionType.Molotov

            ' Molotov is the default explosion. A random draw of 1 in the range starting at 1 and
            ' bounded by PS.MaxChancePedExplosion upgrades it to a rocket. This explosion type is
            ' only used by the ped-explosion case.
            If Rand.Next(1, PS.MaxChancePedExplosion) = 1 Then ExType = ExplosionType.Rocket

            ' No retry draws from the full range 1 to 9. TryPeds draws from the low range 1 to 3,
            ' and TryCars from the high range 5 to 9. Any other retry value keeps the Ped_Explode
            ' default.
            If MayhemRetryType = MayhemRetryTypes.None Then
                MType = CType(Rand.Next(1, 9), MayhemTypes2)
            ElseIf MayhemRetryType = MayhemRetryTypes.TryPeds Then
                MType = CType(Rand.Next(1, 3), MayhemTypes2)
            ElseIf MayhemRetryType = MayhemRetryTypes.TryCars Then
                MType = CType(Rand.Next(5, 9), MayhemTypes2)
            End If

            If BUG Then LOG(s & "Selected Mayhem Type: " & MType.ToString, True)
            If BUG Then LOG(s & "ExplodeType if used will be: " & ExType.ToString, True)
            Select Case MType
                Case MayhemTypes2.Ped_Explode
                    ' The ped search is given a check radius of 10 here, while the other ped cases
                    ' pass 0. The search distance is drawn between PS.MinDistanceExtraMayhem and
                    ' PS.MaxDistanceExtraMayhem.
                    MayhemPed = MayhemGetSuitablePed(10, Rand.Next(PS.MinDistanceExtraMayhem, PS.MaxDistanceExtraMayhem), 5, False)
                    If Exists(MayhemPed) Then
                        If BUG Then LOG(s & "Got a Ped. Boom time", True)
                        ' Existence is rechecked before each change because the game can remove
                        ' the ped between calls.
                        If Exists(MayhemPed) Then MayhemPed.Armor = Rand.Next(1, 10)
                        If Exists(MayhemPed) Then MayhemPed.Health = Rand.Next(10, 30)
                        ' If the ped is in a vehicle, it may be ordered out, and the vehicle gets
                        ' random failures before the ped is set alight.
                        If Rand.Next(1, 2) = 1 AndAlso Exists(MayhemPed) AndAlso MayhemPed.isSittingInVehicle() Then
                            MayhemCar = MayhemPed.CurrentVehicle
                            If Exists(MayhemCar) Then
                                If Rand.Next(1, 2) = 1 Then MayhemPed.Task.LeaveVehicleImmediately(MayhemCar)
                                MayhemCreateRandomCarFailures(MayhemCar)
                            End If
                        End If

                        ' The ped is set on fire before the explosion, so it is already burning
                        ' when the blast hits.
                        MayhemPed.isOnFire = True

                        ' A molotov uses a random power. A rocket uses the longer overload with a
                        ' fixed power of 0.5.
                        If ExType = ExplosionType.Molotov Then
                            World.AddExplosion(GetSlightVarianceFromPosition(MayhemPed.Position), ExType, Rand.Next(1, 2))
                        Else
                            World.AddExplosion(GetSlightVarianceFromPosition(MayhemPed.Position), ExType, 0.5, True, False, 1.4)
                        End If

                        If BUG Then LOG(s & "Ped went Boom", True)

                        PedsFailed = False
                        CarsFailed = False
                        Flag = True

                    Else
                        'no ped
                        If BUG Then LOG(s & "No Ped returned. Nothing to do.", True)
                        ' Only PedsFailed is raised here, which tells the caller that a car-only
                        ' retry may still succeed.
                        PedsFailed = True
                        CarsFailed = False
                        Flag = False
                    End If
                Case MayhemTypes2.Ped_Torch
                    ' This is the same ped search as the explosion case, but with a check radius
                    ' of 0. The ped only catches fire, with lowered armour and health so the fire
                    ' can finish it.
                    MayhemPed = MayhemGetSuitablePed(0, Rand.Next(PS.MinDistanceExtraMayhem, PS.MaxDistanceExtraMayhem), 5, False)
                    If Exists(MayhemPed) Then
                        If BUG Then LOG(s & "Got a Ped. Oh he's soaked in gas watch out...", True)

                        MayhemPed.Armor = Rand.Next(1, 5)
                        MayhemPed.Health = Rand.Next(1, 30)
                        If Rand.Next(1, 2) = 1 AndAlso MayhemPed.isSittingInVehicle() Then
                            MayhemCar = MayhemPed.CurrentVehicle
                            If Exists(MayhemCar) Then
                                If Rand.Next(1, 2) = 1 Then MayhemPed.Task.LeaveVehicleImmediately(MayhemCar)
                                MayhemCreateRandomCarFailures(MayhemCar)
                            End If
                        End If
                        ' There is no Exists check here, so a ped that vanished after the vehicle
                        ' branch throws an exception, which the Catch block turns into a False
                        ' result.
                        MayhemPed.isOnFire = True
                        PedsFailed = False
                        CarsFailed = False
                        Flag = True
                    Else
                        'no ped
                        If BUG Then LOG(s & "No Ped returned. Nothing to do.", True)
                        PedsFailed = True
                        CarsFailed = False
                        Flag = False
                    End If
                Case MayhemTypes2.Ped_HeartAttack
                    MayhemPed = MayhemGetSuitablePed(0, Rand.Next(PS.MinDistanceExtraMayhem, PS.MaxDistanceExtraMayhem), 5, False)
                    If Exists(MayhemPed) Then
                        If BUG Then LOG(s & "Got a Ped. He looks like he needs a heart transplant.", True)

                        If Rand.Next(1, 2) = 1 AndAlso MayhemPed.isSittingInVehicle() Then
                            MayhemCar = MayhemPed.CurrentVehicle
                            If Exists(MayhemCar) Then
                                If Rand.Next(1, 2) = 1 Then MayhemPed.Task.LeaveVehicleImmediately(MayhemCar)
                                MayhemCreateRandomCarFailures(MayhemCar)
                            End If
                        End If

                        ' The optional vehicle step runs before Die, so a driver may first be told
                        ' to leave and their car is damaged even though the ped then dies.
                        MayhemPed.Die()
                        PedsFailed = False
                        CarsFailed = False
                        Flag = True
                    Else
                        'no ped
                        If BUG Then LOG(s & "No Ped returned. Nothing to do.", True)
                        PedsFailed = True
                        CarsFailed = False
                        Flag = False
                    End If
                Case MayhemTypes2.Ped_GoNuts
                    MayhemPed = MayhemGetSuitablePed(0, Rand.Next(PS.MinDistanceExtraMayhem, PS.MaxDistanceExtraMayhem), 5, False)
                    If Exists(MayhemPed) Then
                        If BUG Then LOG(s & "Got a Ped and it looks mad.", True)
                        If Rand.Next(1, 2) = 1 AndAlso MayhemPed.isSittingInVehicle() Then
                            MayhemCar = MayhemPed.CurrentVehicle
                            If Exists(MayhemCar) Then
                                If Rand.Next(1, 2) = 1 Then MayhemPed.Task.LeaveVehicleImmediately(MayhemCar)
                                MayhemCreateRandomCarFailures(MayhemCar)
                            End If
                        End If
                        ' The ped's tasks are cleared before it is turned hostile, so the killing
                        ' spree is not queued behind earlier orders. IsPlayerAlsoTarget decides
                        ' whether the player is among its victims.
                        MayhemPed.Task.ClearAll()
                        MayhemPed.RelationshipGroup = RelationshipGroup.Criminal
                        ArmThisThug(MayhemPed, -1, False)
                        HatesEveryone(MayhemPed)
                        MayhemPed.StartKillingSpree(IsPlayerAlsoTarget)
                        PedsFailed = False
                        CarsFailed = False
                        Flag = True
                    Else
                        'no ped
                        If BUG Then LOG(s & "No Ped returned. Nothing to do.", True)
                        PedsFailed = True
                        CarsFailed = False
                        Flag = False
                    End If
                Case MayhemTypes2.Car_MotorFail
                    ' With a check radius of 0, this car skips the neighbourhood safety checks in
                    ' MayhemGetSuitableCar.
                    MayhemCar = MayhemGetSuitableCar(0, Rand.Next(PS.MinDistanceExtraMayhem, PS.MaxDistanceExtraMayhem))
                    If Exists(MayhemCar) Then
                        If BUG Then LOG(s & "That motor needs a mechanic!", True)

                        'Blow off some car doors
                        OpenRandomDoors(MayhemCar)

                        ' Engine health is set to 0, or to a small negative value when the random
                        ' draw is not 1.
                        If Rand.Next(1, 3) = 1 Then MayhemCar.EngineHealth = 0 Else MayhemCar.EngineHealth = 0 - Rand.Next(1, 8)
                        ' This driver reaction block is shared by all the car cases. After a
                        ' random draw, the driver may die, leave the car, or drive to within 30
                        ' units of the player at speed 80. The driver may then also be told to
                        ' leave the car.
                        If Rand.Next(1, 2) = 1 Then
                            MayhemPed = MayhemCar.GetPedOnSeat(VehicleSeat.Driver)
                            If Exists(MayhemPed) Then
                                If Rand.Next(1, 5) = 1 Then
                                    MayhemPed.Die()
                                ElseIf Rand.Next(1, 3) = 1 Then
                                    MayhemPed.Task.LeaveVehicleImmediately(MayhemCar)
                                ElseIf Rand.Next(1, 2) = 1 Then
                                    MayhemPed.Task.DriveTo(GetPlayerPosition().Around(30), 80, False)
                                End If

                                ' This second exit roll is independent of the one above, so a
                                ' driver who was just told to drive off can still be told to
                                ' leave.
                                If Rand.Next(1, 2) = 1 Then MayhemPed.Task.LeaveVehicleImmediately(MayhemCar)
                            End If
                        End If

                        ' In this case the random failures are applied after the engine damage and
                        ' the driver reaction.
                        MayhemCreateRandomCarFailures(MayhemCar)

                        PedsFailed = False
                        CarsFailed = False
                        Flag = True
                    Else
                        'no car
                        If BUG Then LOG(s & "No Car retrned. Nothing to do.", True)
                        ' Only CarsFailed is raised, so the caller can retry using ped types
                        ' instead.
                        PedsFailed = False
                        CarsFailed = True
                        Flag = False
                    End If
                Case MayhemTypes2.Car_PetrolFail
                    ' The check radius is 10 here. The petrol tank is damaged after the random
                    ' failures, using the same 0-or-negative pattern as the engine.
                    MayhemCar = MayhemGetSuitableCar(10, Rand.Next(PS.MinDistanceExtraMayhem, PS.MaxDistanceExtraMayhem))
                    If Exists(MayhemCar) Then
                        If BUG Then LOG(s & "That gas tank is leaking!", True)
                        If Rand.Next(1, 2) = 1 Then
                            MayhemPed = MayhemCar.GetPedOnSeat(VehicleSeat.Driver)
                            If Exists(MayhemPed) Then
                                If Rand.Next(1, 5) = 1 Then
                                    MayhemPed.Die()
                                ElseIf Rand.Next(1, 3) = 1 Then
                                    MayhemPed.Task.LeaveVehicleImmediately(MayhemCar)
                                ElseIf Rand.Next(1, 2) = 1 Then
                                    MayhemPed.Task.DriveTo(GetPlayerPosition().Around(30), 80, False)
                                End If

                                If Rand.Next(1, 2) = 1 Then MayhemPed.Task.LeaveVehicleImmediately(MayhemCar)
                            End If
                        End If

                        MayhemCreateRandomCarFailures(MayhemCar)

                        If Rand.Next(1, 3) = 1 Then MayhemCar.PetrolTankHealth = 0 Else MayhemCar.PetrolTankHealth = 0 - Rand.Next(1, 8)
                        PedsFailed = False
                        CarsFailed = False
                        Flag = True
                    Else
                        'no car
                        If BUG Then LOG(s & "No Car retrned. Nothing to do.", True)
                        PedsFailed = False
                        CarsFailed = True
                        Flag = False
                    End If
                Case MayhemTypes2.Car_GasPedalStuck
                    ' This case uses the widest neighbourhood check, 25, before the accelerator is
                    ' jammed on the chosen car.
                    MayhemCar = MayhemGetSuitableCar(25, Rand.Next(PS.MinDistanceExtraMayhem, PS.MaxDistanceExtraMayhem))
                    If Exists(MayhemCar) Then
                        If BUG Then LOG(s & "That gas pedal has a cat stuck under it watch out!", True)
                        If Rand.Next(1, 2) = 1 Then
                            MayhemPed = MayhemCar.GetPedOnSeat(VehicleSeat.Driver)
                            If Exists(MayhemPed) Then
                                If Rand.Next(1, 5) = 1 Then
                                    MayhemPed.Die()
                                ElseIf Rand.Next(1, 3) = 1 Then
                                    MayhemPed.Task.LeaveVehicleImmediately(MayhemCar)
                                ElseIf Rand.Next(1, 2) = 1 Then
                                    MayhemPed.Task.DriveTo(GetPlayerPosition().Around(30), 80, False)
                                End If

                                If Rand.Next(1, 2) = 1 Then MayhemPed.Task.LeaveVehicleImmediately(MayhemCar)
                            End If
                        End If

                        MayhemCreateRandomCarFailures(MayhemCar)
                        ' The random failures are applied first, and then Mayhem_RampUpGasStuck is
                        ' run on the same car.
                        Mayhem_RampUpGasStuck(MayhemCar)

                        PedsFailed = False
                        CarsFailed = False
                        Flag = True
                    Else
                        'no car
                        If BUG Then LOG(s & "No Car retrned. Nothing to do.", True)
                        PedsFailed = False
                        CarsFailed = True
                        Flag = False
                    End If
                Case MayhemTypes2.Car_OccupantsCombust
                    ' The check radius is 0. The occupants are set alight before the driver
                    ' reaction, so a fleeing driver may already be burning.
                    MayhemCar = MayhemGetSuitableCar(0, Rand.Next(PS.MinDistanceExtraMayhem, PS.MaxDistanceExtraMayhem))
                    If Exists(MayhemCar) Then
                        If BUG Then LOG(s & "The peds in that Car look HOT!", True)

                        Mayhem_TorchOccupants(MayhemCar)

                        If Rand.Next(1, 2) = 1 Then
                            MayhemPed = MayhemCar.GetPedOnSeat(VehicleSeat.Driver)
                            If Exists(MayhemPed) Then
                                If Rand.Next(1, 5) = 1 Then
                                    MayhemPed.Die()
                                ElseIf Rand.Next(1, 3) = 1 Then
                                    MayhemPed.Task.LeaveVehicleImmediately(MayhemCar)
                                ElseIf Rand.Next(1, 2) = 1 Then
                                    MayhemPed.Task.DriveTo(GetPlayerPosition().Around(30), 80, False)
                                End If

                                If Rand.Next(1, 2) = 1 Then MayhemPed.Task.LeaveVehicleImmediately(MayhemCar)
                            End If
                        End If

                        MayhemCreateRandomCarFailures(MayhemCar)

                        'explode the car if it hasn't already happened
                        If Rand.Next(1, 5) = 1 Then Mayhem_RampUpGasStuck(MayhemCar)
                        PedsFailed = False
                        CarsFailed = False
                        Flag = True
                    Else
                        'no car
                        If BUG Then LOG(s & "No Car retrned. Nothing to do.", True)
                        PedsFailed = False
                        CarsFailed = True
                        Flag = False
                    End If
                Case MayhemTypes2.Car_ExplosionNear
                    'This will need adjustments as we get more reports. 
                    MayhemCar = MayhemGetSuitableCar(20, Rand.Next(PS.MinDistanceExtraMayhem, PS.MaxDistanceExtraMayhem))
                    If Exists(MayhemCar) Then
                        If BUG Then LOG(s & "That Car is near a gas line. Is it leaking?", True)

                        If Rand.Next(1, 2) = 1 Then
                            MayhemPed = MayhemCar.GetPedOnSeat(VehicleSeat.Driver)
                            If Exists(MayhemPed) Then
                                If Rand.Next(1, 5) = 1 Then
                                    MayhemPed.Die()
                                ElseIf Rand.Next(1, 3) = 1 Then
                                    MayhemPed.Task.LeaveVehicleImmediately(MayhemCar)
                                ElseIf Rand.Next(1, 2) = 1 Then
                                    MayhemPed.Task.DriveTo(GetPlayerPosition().Around(30), 80, False)
                                End If

                                If Rand.Next(1, 2) = 1 Then MayhemPed.Task.LeaveVehicleImmediately(MayhemCar)
                            End If
                        End If

                        MayhemCreateRandomCarFailures(MayhemCar)

                        ' The explosion point is a random spot 5 units around the car, nudged in X
                        ' and Y only. It therefore lands near the car, not on it.
                        Dim Pos As Vector3 = GetSlightVarianceFromPosition(World.GetPositionAround(MayhemCar.Position, 5), True)
                        If Rand.Next(1, 3) = 1 Then
                            ' A rocket is chosen on a draw of 1 in the range 1 to 3. Both
                            ' explosion types take their power from the configured range between
                            ' PS.MayhemMinVerticalForce and PS.MayhemMaxVerticalForce.
                            World.AddExplosion(Pos, ExplosionType.Rocket, Rand.Next(PS.MayhemMinVerticalForce, PS.MayhemMaxVerticalForce), True, False, 1.2)
                        Else
                            World.AddExplosion(Pos, ExplosionType.Molotov, Rand.Next(PS.MayhemMinVerticalForce, PS.MayhemMaxVerticalForce), True, False, 0.2)
                        End If
                        PedsFailed = False
                        CarsFailed = False
                        Flag = True
                    Else
                        'no car
                        If BUG Then LOG(s & "No Car retrned. Nothing to do.", True)
                        PedsFailed = False
                        CarsFailed = True
                        Flag = False
                    End If
            End Select

            ' Whatever ped or car the chosen case touched is handed back to the game with
            ' NoLongerNeeded, so this script does not keep holding on to it.
            If Exists(MayhemPed) Then MayhemPed.NoLongerNeeded()
            If Exists(MayhemCar) Then MayhemCar.NoLongerNeeded()
            Return Flag
        Catch ex As Exception
            LOG(s, ex)
            ' The same release happens on error, so an exception partway through an effect still
            ' lets go of the entities already acquired.
            If Exists(MayhemPed) Then MayhemPed.NoLongerNeeded()
            If Exists(MayhemCar) Then MayhemCar.NoLongerNeeded()
            Return False
        Finally
            ' The local references are cleared on every exit path, after the release calls above
            ' have run.
            MayhemPed = Nothing
            MayhemPeds = Nothing
            MayhemCar = Nothing
            MayhemCars = Nothing
        End Try
    End Function

End Class
