' Turns ordinary civilians into street thugs on a killing spree, starts car crews, and holds small
' helpers for headings, look-ahead points, car doors and boosting stuck mayhem cars.
' CreateStreetThug2 finds a civilian near a random pavement point and checks it with
' IsCivGoodForStreetThug. It then swaps the civilian for a new armed ped of the same model, turned
' against every relationship group by HatesEveryone, and registers the new ped in
' Meta.StreetThugs. Once registered, the ped fails the same check on later passes.
' CreateCarThugCrews builds one CarCrew at a time, using a static busy flag to refuse overlapping
' calls. Mayhem_RampUpGasStuck uses GetSlightHeadingVariance and yields to the game with Wait
' between speed steps.
Imports AmbientWars.WarTools
Imports SHDN = GTA

Partial Public Class ThugLogic
    Inherits GTA.Script


#Region "Public Classes"

#Region "Variables"

#End Region

#End Region

#Region "Public Functions"
#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Simple check to see if a Ped is valid to be converted to a ThugKillSpree
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function IsCivGoodForStreetThug(ByVal Civ As GTA.Ped) As Boolean
        Const SS As String = "IsCivGoodForStreetThug() "
        Try
            ' A missing ped falls straight to the Else branch and returns False. Otherwise the
            ' checks run in order and the first one that matches logs its reason and returns
            ' False, so only a ped that passes every check returns True.
            If Exists(Civ) Then 'Great Make sure we have one
                'Lets us see what we have for this ped
                If PS.UseStreetThugs = True AndAlso Meta.StreetThugs.Objects.Contains(Civ) = True Then 'Is it one of our Thugs?
                    If BUG() Then LOG(SS & "[W] - The Civ is a StreetThug. Bail")
                    Return False
                ElseIf PS.UseExtraMayhem = True AndAlso Meta.Mayhem.Objects.Contains(Civ) = True Then
                    If BUG() Then LOG(SS & "[W] - The Civ is a Mayhem Civ. Bail")
                    Return False
                ElseIf PS.UseCarCrews = True AndAlso Meta.CarCrews.Objects.Contains(Civ) = True Then
                    If BUG() Then LOG(SS & "[W] - The Civ is a Car Crew Member. Bail.")
                    Return False
                ElseIf Civ.isMissionCharacter Then
                    If BUG() Then LOG(SS & "[W] - The Civ it got is a mission character. Bail.")
                    Return False
                ElseIf Civ.isRequiredForMission Then
                    If BUG() Then LOG(SS & "[W] - The Civ it got is required for mission. Bail.")
                    Return False
                ElseIf Me.GetDistanceFromPlayer(Civ.Position) < PS.MinStreetThugSpawnDistance Then
                    If BUG() Then LOG(SS & "[W] - The Civ it got is to close to player. Bail.")
                    Return False
                ElseIf Civ.isDead = True Then
                    If BUG() Then LOG(SS & "[W] - The Civ it got is Dead. Bail.")
                    Return False
                ElseIf Civ.isInAir = True Then
                    If BUG() Then LOG(SS & "[W] - The Civ it got is the air. Bail.")
                    Return False
                ElseIf Civ.isInGroup Then
                    If BUG() Then LOG(SS & "[W] - The Civ it got is in a group. Bail.")
                    Return False
                ElseIf Civ.isInjured Then
                    If BUG() Then LOG(SS & "[W] - The Civ it got is injured. Bail.")
                    Return False
                ElseIf Civ.isInMeleeCombat = True Then
                    If BUG() Then LOG(SS & "[W] - The Civ it got is in Melee. Bail.")
                    Return False
                ElseIf Civ.isInVehicle Then
                    If BUG() Then LOG(SS & "[W] - The Civ it got is in a Vehicle. Bail.")
                    Return False
                ElseIf Civ.isSwimming Then
                    If BUG() Then LOG(SS & "[W] - The Civ it got is swimming. Bail.")
                    Return False
                ElseIf Civ.isAttachedToVehicle = True Then
                    If BUG() Then LOG(SS & "[W] - The Civ it got is attached to a vehicle. Bail.")
                    Return False
                ElseIf Civ.isGettingUp = True Then
                    If BUG() Then LOG(SS & "[W] - The Civ it got is getting up. Bail.")
                    Return False
                ElseIf Civ.isInWater = True Then
                    If BUG() Then LOG(SS & "[W] - The Civ it got is in water. Bail.")
                    Return False
                ElseIf Civ.isSwimming = True Then
                    If BUG() Then LOG(SS & "[W] - The Civ it got is swimming. Bail.")
                    Return False
                Else
                    ' Reached only when no earlier branch matched.
                    Return True
                End If
            Else
                Return False
            End If
        Catch ex As System.Exception
            ' Any exception from the ped queries is logged and treated as an unsuitable civilian.
            LOG(SS, ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts a street thug instead of a civ. not meta. You still have to process the thughydra to use as the spree partner is the host
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Function CreateStreetThug2() As Boolean
        Const SS As String = "CreateStreetThug2() "
        Try
            ' Picks a point around the player at a random radius between the min and max spawn
            ' distances, grounds it, then snaps it to the nearest pavement. This point only seeds
            ' the search for a civilian; the thug ends up where that civilian stood.
            Dim SpawnVector As GTA.Vector3 = GTA.World.GetNextPositionOnPavement(GetPlayerPosition.Around(Rand.Next(PS.MinStreetThugSpawnDistance, PS.MaxStreetThugSpawnDistance)).ToGround)
            Dim StagingVector As GTA.Vector3 = GetPlayerPosition()

            ' The new ped is created 200 units above the player and moved into place afterwards,
            ' so it is not seen appearing where the civilian stands.
            StagingVector.Z += 200 'Add height so we can not normally see it at spawn

            Dim Thug As GTA.Ped = Nothing
            Dim TModel As GTA.Model = Nothing
            Dim Civ As GTA.Ped = Nothing

            'Lets see if we already have a proximity civ to convert
            Civ = GetClosestPed(SpawnVector, PS.MaxStreetThugRetentionDistance)
            ' The closest ped within MaxStreetThugRetentionDistance of the pavement point is the
            ' only candidate. If none is found, or it is needed by a mission, the attempt ends
            ' with False and nothing is created.
            If Exists(Civ) Then
                If Civ.isRequiredForMission Then
                    If BUG() Then LOG(SS & "Civ is a mission req. Bail")
                    Civ = Nothing
                    Return False
                End If
            Else
                If BUG() Then LOG(SS & "Failed to get a Civ.")
                Civ = Nothing
                Return False
            End If

            If Me.IsCivGoodForStreetThug(Civ) = True Then
                ' Position and model are copied from the civilian before it is deleted below.
                ' Thug.Position relies on this saved SpawnVector once the civilian is gone.
                SpawnVector = Civ.Position
                TModel = Civ.Model
                'Lets see if we really got a model
                If Exists(TModel) = False Then
                    If BUG() Then LOG(SS & "Failed to get the Model from the Civ so getting a random thug model instead")
                    TModel = GetRandomThugModel()
                End If

                ' The thug is created before the civilian is removed. If creation fails, the
                ' civilian stays in the world and the method returns False.
                Thug = GTA.World.CreatePed(TModel, StagingVector, 19)
                If Exists(Thug) Then
                    If BUG() Then LOG(SS & "Create Streetthug Success. Proceed.")
                    'kill the bum
                    Try
                        If BUG() Then LOG(SS & "Removing Civ for StreetThug.")
                        Civ.NoLongerNeeded()
                        Civ.Delete()
                        Civ = Nothing
                    Catch ex As System.Exception
                        LOG(SS, ex)
                    End Try
                    'Transpose position
                    If BUG() Then LOG(SS & "Moving StreetThug from staging.")
                    Thug.Position = SpawnVector.ToGround
                    TModel = Nothing
                    If BUG() Then LOG(SS & "Setting StreetThug data.")
                    ' Group 19 matches the group passed to CreatePed. Armor, health, money and
                    ' accuracy are each drawn from their own PS min/max pair.
                    With Thug
                        .SetPathfinding(True, True, True)
                        .RelationshipGroup = 19
                        .Armor = Rand.Next(PS.MaxArmorMin, PS.MaxArmorMax)
                        .Health = Rand.Next(PS.MaxHealthMin, PS.MaxHealthMax)
                        .Money = Rand.Next(PS.MoneyMin, PS.MoneyMax)
                        .Accuracy = Rand.Next(PS.AccuracyMin, PS.AccuracyMax)
                        .WantedByPolice = True
                        .WillFlyThroughWindscreen = True
                        .WillUseCarsInCombat = True
                        .WillDoDrivebys = True
                        .AlwaysDiesOnLowHealth = True
                    End With
                    ' Weapons come before HatesEveryone and the spree start, so the thug is armed
                    ' when it starts attacking.
                    ArmThisThug(Thug, Rand.Next(PS.AmmoMin, PS.AmmoMax), False)
                    HatesEveryone(Thug)

                    If BUG() Then LOG(SS & "Adding StreetThug to meta collection.")
                    ' Registering the ped makes IsCivGoodForStreetThug reject it from now on while
                    ' UseStreetThugs is on.
                    Meta.StreetThugs.Objects.Put(Thug, PS.CreateBlip, CType(6, SHDN.BlipColor))
                    If BUG() Then LOG(SS & "StreetThugs meta total: " & Meta.StreetThugs.Objects.Total.ToString)

                    If BUG() Then LOG(SS & "Kill Spree")
                    ' Clearing tasks first keeps any task left over on the new ped from competing
                    ' with the spree. IsPlayerAlsoTarget is rolled once here and decides whether
                    ' the player is a target for this thug.
                    Thug.Task.ClearAll()
                    Thug.StartKillingSpree(IsPlayerAlsoTarget)

                    If BUG() Then LOG(SS & "Civ went nuts and is now a StreetThug.")
                    Civ = Nothing
                    Thug = Nothing
                    SpawnVector = Nothing
                    TModel = Nothing
                    StagingVector = Nothing
                    Thug = Nothing
                    Return True
                Else
                    ' LOGW is called with True, unlike the debug-only LOG calls, so this failure
                    ' is reported even when BUG() is off.
                    LOGW(SS & "Failed to create a StreetThug at staging " & StagingVector.ToString, True)
                    Civ = Nothing
                    Thug = Nothing
                    SpawnVector = Nothing
                    TModel = Nothing
                    StagingVector = Nothing
                    Return False
                End If
            Else
                If BUG() Then LOG(SS & "[W] - Civ wasn't a good candidate for StreetThug. Bail.")
                Civ = Nothing
                Thug = Nothing
                SpawnVector = Nothing
                TModel = Nothing
                StagingVector = Nothing
                Return False
            End If

        Catch ex As System.Exception
            LOG(SS, ex)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Simply passing this function the current heading will make a slight or major heading change
    ''' </summary>
    ''' <param name="CurrentHeading"></param>
    ''' <param name="MinVariance"></param>
    ''' <param name="MaxVariance"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetAlteredHeading(ByVal CurrentHeading As Single, Optional ByVal MinVariance As Integer = 5, Optional ByVal MaxVariance As Integer = 25) As Single
        Const SS As String = "GetAlteredHeading()   "
        Try
            Dim Heading As Single = CurrentHeading
            ' A draw of 1 turns the heading one way; any other draw turns it the other way.
            Dim Change As Integer = Rand.Next(1, 3)
            If Change = 1 Then
                Heading = (Heading + Rand.Next(MinVariance, MaxVariance))
                ' Instead of wrapping, an overflow is replaced by a fresh small heading. For
                ' example, 350 plus 20 gives 370, which is over 359, so the result becomes a new
                ' draw from Rand.Next(1, 50).
                If Heading > 359 Then ' 359 is actually zero so lets test over that before we change things
                    Heading = Rand.Next(1, 50)
                End If
            Else
                Heading = (Heading - Rand.Next(MinVariance, MaxVariance))
                ' Likewise, an underflow is replaced rather than wrapped. For example, 10 minus 15
                ' gives -5, which is under 1, so the result is a fresh draw from Rand.Next(315,
                ' 359).
                If Heading < 1 Then
                    Heading = Rand.Next(315, 359)
                End If
            End If
            Return Heading
        Catch ex As System.Exception
            CONF(SS & ex.Message)
            ' On error the heading is returned unchanged.
            Return CurrentHeading
        End Try
    End Function
    ''' <summary>
    ''' Used to create some random heading differences when hitting people and other objects
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetSlightHeadingVariance() As Single
        Const SS As String = "GetSlightHeadingVariance() "
        Try
            Dim Heading As Single = 0
            ' Starts from zero, so the result is a small signed nudge meant to be added to an
            ' existing heading, as Mayhem_RampUpGasStuck does.
            Dim Change As Integer = Rand.Next(1, 3)
            If Change = 1 Then
                Heading = Heading + Rand.Next(1, 5)
            Else
                Heading = Heading - Rand.Next(1, 5)
            End If
            Return Heading
        Catch ex As System.Exception
            CONF(SS & ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Creates a new CarThugCrew and adds it to meta
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateCarThugCrews()
        Const SS As String = "CreateCarThugCrews() "
        ' A Static local keeps its value between calls. While one crew is being built, any further
        ' call exits at once instead of starting a second crew.
        Static CrewBusy As Boolean = False
        If CrewBusy Then Exit Sub
        Try
            CrewBusy = True
            Dim NewCrew As New CarCrew(Me, PS)
            'Lets make sure we want this one
            If NewCrew.Create2 = True Then
                If BUG() Then LOG(SS & "Adding Crew.")
                Meta.CarCrews.Put(NewCrew, PS.CreateBlip) 'we have a keeper
            Else
                LOGW(SS & "Crew.Create2 returned False.", True)
                NewCrew.DisposeCrew(NewCrew, True, False, False)
            End If

        Catch ex As System.Exception
            LOG(SS, ex)
        Finally
            ' The Finally block clears the flag on both success and exception. Without it, one
            ' failure would block every later crew.
            CrewBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' Gives the choosen Thug the attitude that they hate absolutely everyone
    ''' </summary>
    ''' <param name="Thug">The Thug</param>
    ''' <remarks></remarks>
    Friend Sub HatesEveryone(ByVal Thug As GTA.Ped)
        Const SS As String = "HatesEveryone()   "
        Try
            If Exists(Thug) Then
                With Thug
                    ' Sets Hate toward groups 1 through 21, including group 19, which
                    ' CreateStreetThug2 gives to its own thugs. Street thugs therefore also fight
                    ' each other.
                    .ChangeRelationship(20, GTA.Relationship.Hate)
                    .ChangeRelationship(2, GTA.Relationship.Hate)
                    .ChangeRelationship(1, GTA.Relationship.Hate)
                    .ChangeRelationship(3, GTA.Relationship.Hate)
                    .ChangeRelationship(19, GTA.Relationship.Hate)
                    .ChangeRelationship(16, GTA.Relationship.Hate)
                    .ChangeRelationship(18, GTA.Relationship.Hate)
                    .ChangeRelationship(12, GTA.Relationship.Hate)
                    .ChangeRelationship(12, GTA.Relationship.Hate)
                    .ChangeRelationship(4, GTA.Relationship.Hate)
                    .ChangeRelationship(5, GTA.Relationship.Hate)
                    .ChangeRelationship(6, GTA.Relationship.Hate)
                    .ChangeRelationship(14, GTA.Relationship.Hate)
                    .ChangeRelationship(10, GTA.Relationship.Hate)
                    .ChangeRelationship(7, GTA.Relationship.Hate)
                    .ChangeRelationship(11, GTA.Relationship.Hate)
                    .ChangeRelationship(13, GTA.Relationship.Hate)
                    .ChangeRelationship(15, GTA.Relationship.Hate)
                    .ChangeRelationship(8, GTA.Relationship.Hate)
                    .ChangeRelationship(9, GTA.Relationship.Hate)
                    .ChangeRelationship(17, GTA.Relationship.Hate)
                    .ChangeRelationship(21, GTA.Relationship.Hate)
                End With
                ' Whether the player is attacked is not decided here; it comes from the flag
                ' passed to StartKillingSpree.
                If PS.ShowDebug OrElse PS.UseFileLog Then CON(SS & "Thug now hates absolutely everyone. Player attack flag in config will determine aggression toward player.")
            End If
        Catch ex As System.Exception
            CONF(SS & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Simply returns True randomly if the Thug can attack the player based on MaxChance
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Friend ReadOnly Property IsPlayerAlsoTarget() As Boolean
        Get
            'Check the chance
            If Rand.Next(1, PS.AlsoAttacksPlayerMaxChance) = 1 Then Return True
            ' Returns True only when the draw is 1, so a larger AlsoAttacksPlayerMaxChance makes
            ' the player a target more rarely. Each read draws again, so a caller needing a stable
            ' answer should read the property once.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Creates a vector ahead of the given vector based upon heading and Mayhem SpawnOffset value
    ''' So cars don't run into each other
    ''' </summary>
    ''' <param name="CurPos">The current vector </param>
    ''' <param name="Heading">The heading of the vehicle as a single, not case sensitive</param>
    ''' <returns>Vector3 type</returns>
    ''' <remarks></remarks>
    Friend Function LookAheadMayhem(ByVal CurPos As GTA.Vector3, ByVal Heading As Single) As GTA.Vector3
        Const SS As String = "LookAheadMayhem()   "
        Dim LastAction As String = ""
        Try
            Dim AheadVector As New GTA.Vector3(CurPos.X, CurPos.Y, CurPos.Z)
            Dim EastWest As Single = 0
            Dim NorthSouth As Single = 0
            Dim Offset As Single = 0
            LastAction = ""

            Dim PlayerV As GTA.Vehicle
            Dim MayhemOffset As Single
            ' A random extra distance between the mayhem min and max settings. It is added to the
            ' speed-based offset below, so the point moves further ahead even when the player is
            ' standing still.
            MayhemOffset = Rand.Next(PS.MinDistanceExtraMayhem, PS.MaxDistanceExtraMayhem)

            If PS.ShowDebug OrElse PS.UseFileLog Then CON(SS & "CurPos X=" & CurPos.X.ToString & ", Y=" & CurPos.Y.ToString & ", Z=" & CurPos.Z.ToString)

            LastAction = "If PlayerLock.Character.isSittingInVehicle Then PlayerV = PlayerLock.Character.CurrentVehicle"
            If PS.UseFileLog Then CON(SS & LastAction)
            PlayerV = Nothing
            ' PlayerV stays Nothing unless the player is seated in a vehicle, so on foot the speed
            ' offset stays 0.
            If PlayerLock.Character.isSittingInVehicle Then PlayerV = PlayerLock.Character.CurrentVehicle

            'Make sure what we retrieved is valid
            LastAction = "If Exists(PlayerV) Then"
            If PS.UseFileLog Then CON(SS & LastAction)
            If Exists(PlayerV) Then
                Dim CurSpeed As Integer = 0
                LastAction = "If Exists(PlayerV) Then CurSpeed = PlayerV.Speed"
                If PS.UseFileLog Then CON(SS & LastAction)
                If Exists(PlayerV) Then CurSpeed = PlayerV.Speed
                ' The speed is stored as a whole number first, so the bands leave no gaps. For
                ' example, speed 30 gives Offset 20, and with a MayhemOffset of 40 the total
                ' becomes 60. A negative speed matches no case and leaves Offset at 0.
                Select Case CurSpeed
                    Case 0 To 11
                        Offset = 0
                    Case 12 To 25
                        Offset = 10
                    Case 26 To 33
                        Offset = 20
                    Case 34 To 40
                        Offset = 30
                    Case 41 To 50
                        Offset = 50
                    Case Is > 50
                        Offset = 60
                End Select
            End If

            PlayerV = Nothing

            'Add in the mayhem objects offset total but do not let it interfere with the close offset
            LastAction = "Offset += MayhemOffset"
            If PS.UseFileLog Then CON(SS & LastAction)
            Offset += MayhemOffset

            ' Each band starts where the one before it ends and the first match wins, so a
            ' fractional heading such as 22.5 lands in 22 To 45. Only a heading outside 0 to 360
            ' lands in Case Else.
            Select Case Heading
                ' Near 0 the offset goes to +Y, near 90 to -X, near 180 to -Y and near 270 to +X.
                ' Diagonal bands move the full Offset on both axes, so with Offset 60 a heading of
                ' 135 shifts the point by (-60, -60).
                Case 0 To 22
                    EastWest = 0 + 0
                    NorthSouth = 0 + Offset
                Case 22 To 45
                    EastWest = 0 - Offset
                    NorthSouth = 0 + Offset
                Case 45 To 66
                    EastWest = 0 - Offset
                    NorthSouth = 0 + Offset
                Case 66 To 112
                    EastWest = 0 - Offset
                    NorthSouth = 0 + 0
                Case 112 To 135
                    EastWest = 0 - Offset
                    NorthSouth = 0 - Offset
                Case 135 To 156
                    EastWest = 0 - Offset
                    NorthSouth = 0 - Offset
                Case 156 To 202
                    EastWest = 0 + 0
                    NorthSouth = 0 - Offset
                Case 202 To 235
                    EastWest = 0 + Offset
                    NorthSouth = 0 - Offset
                Case 235 To 256
                    EastWest = 0 + Offset
                    NorthSouth = 0 - Offset
                Case 256 To 292
                    EastWest = 0 + Offset
                    NorthSouth = 0 + 0
                Case 292 To 315
                    EastWest = 0 + Offset
                    NorthSouth = 0 + Offset
                Case 315 To 336
                    EastWest = 0 + Offset
                    NorthSouth = 0 + Offset
                Case 336 To 360
                    EastWest = 0 + 0
                    NorthSouth = 0 + Offset
                ' A heading outside 0 to 360 moves the point just 1 unit along +Y.
                Case Else
                    EastWest = 0
                    NorthSouth = 1
            End Select

            LastAction = "CurPos.X += EastWest"
            If PS.UseFileLog Then CON(SS & LastAction)
            ' CurPos is a ByVal copy, so shifting it here does not change the caller's vector.
            CurPos.X += EastWest
            LastAction = "CurPos.Y += NorthSouth"
            If PS.UseFileLog Then CON(SS & LastAction)
            CurPos.Y += NorthSouth

            LastAction = "Dim AheadVector As New GTA.Vector3(CurPos.X, CurPos.Y, GroundZ(CurPos))"
            If PS.UseFileLog Then CON(SS & LastAction)
            ' The Z of CurPos is discarded and replaced with GroundZ at the shifted X and Y, so
            ' the result sits on the ground even on slopes.
            AheadVector = New GTA.Vector3(CurPos.X, CurPos.Y, GroundZ(CurPos))

            If PS.ShowDebug OrElse PS.UseFileLog Then CON(SS & "Projected Vector Ahead: X=" & AheadVector.X.ToString & ", Y=" & AheadVector.Y.ToString & ", Z=" & AheadVector.Z.ToString)
            Return AheadVector
        Catch ex As System.Exception
            LOG(SS, ex)
            ' On error the caller gets CurPos back, which may already carry the X and Y shift if
            ' the failure came after it.
            Return CurPos
        End Try
    End Function


    ''' <summary>
    ''' Opens random doors. 1 in 11 chance any particular door will open
    ''' </summary>
    ''' <param name="Car"></param>
    ''' <remarks></remarks>
    Private Function OpenRandomDoors(ByVal Car As GTA.Vehicle) As Boolean
        Const SS As String = "OpenRandomDoors()   "
        Dim OpenedTrunk As Boolean = False

        Try
            If Exists(Car) Then
                'If goodfella hotwire they should be able to open locked doors so lets make sure it is the open state
                Car.DoorLock = 0 'GTA.DoorLock.none

                ' Hood, trunk and the four side doors each get their own independent draw, so any
                ' number of them, including none, may open in one call.
                If Rand.Next(1, 12) = 1 Then
                    Car.Door(GTA.VehicleDoor.Hood).Open()
                    ' The result is the OpenedTrunk flag, which only this hood branch sets. A
                    ' missing car, or an exception, returns False.
                    OpenedTrunk = True
                    If BUG() Then LOG(SS & "Popped the Hood")
                    Car.Door(GTA.VehicleDoor.Hood).isOpen = True
                End If
                If Rand.Next(1, 12) = 1 Then
                    Car.Door(GTA.VehicleDoor.Trunk).Open()
                    If BUG() Then LOG(SS & "Popped the Trunk")
                    Car.Door(GTA.VehicleDoor.Trunk).isOpen = True
                End If
                If Rand.Next(1, 12) = 1 Then
                    Car.Door(GTA.VehicleDoor.LeftFront).Open()
                    If BUG() Then LOG(SS & "Popped LeftFront")
                    Car.Door(GTA.VehicleDoor.LeftFront).isOpen = True

                End If
                If Rand.Next(1, 12) = 1 Then
                    Car.Door(GTA.VehicleDoor.RightFront).Open()
                    If BUG() Then LOG(SS & "Popped RightFront")
                    Car.Door(GTA.VehicleDoor.RightFront).isOpen = True

                End If
                If Rand.Next(1, 12) = 1 Then
                    Car.Door(GTA.VehicleDoor.LeftRear).Open()
                    If BUG() Then LOG(SS & "Popped LeftRear")
                    Car.Door(GTA.VehicleDoor.LeftRear).isOpen = True

                End If
                If Rand.Next(1, 12) = 1 Then
                    Car.Door(GTA.VehicleDoor.RightRear).Open()
                    If BUG() Then LOG(SS & "Popped RightRear")
                    Car.Door(GTA.VehicleDoor.RightRear).isOpen = True

                End If
            End If
            Return OpenedTrunk
        Catch ex As System.Exception
            LOG(SS, ex)
        End Try
    End Function


    ''' <summary>
    ''' Watches a MayhemCar to see if it is stuck and needs a speed boost. 
    ''' Only use this with MayhemCars
    ''' </summary>
    ''' <param name="PedV">PedV - The Vehicle an actual Ped is curently driving</param>
    ''' <remarks></remarks>
    Friend Sub Mayhem_RampUpGasStuck(ByVal PedV As GTA.Vehicle)
        Const SS As String = "MayhemRampUpGasStuck() "
        Dim NewSpeed As Integer
        Dim CurSpeed As Integer
        Dim ThrustSpeed As Integer
        Dim Count As Integer
        Dim Ceiling As Integer
        Try
            ' NewSpeed starts from the current speed rounded down. For example, 5.7 starts at 5.
            If Exists(PedV) = False Then Exit Sub
            NewSpeed = Math.Floor(PedV.Speed)
            CurSpeed = 0
            ' Each pass adds ThrustSpeed. Count is checked before the thrust, so at most 9 passes
            ' run before Count reaches Ceiling. From 5 that gives speeds 7, 9, and so on up to 23.
            ThrustSpeed = 2
            Ceiling = 10
            Count = 0

            If Exists(PedV) Then
                ' Engine and tank health are reset to 100 before the loop, so only the random
                ' draws below can push them to zero or below.
                PedV.EngineHealth = 100
                PedV.PetrolTankHealth = 100
            End If

            While Exists(PedV)
                Count += 1
                If Count >= Ceiling Then
                    If BUG() Then LOG(SS & "Infinity Hit. Bail", True)
                    Exit While
                End If

                ' The loop stops boosting as soon as the car is wrecked, leaves the ground on any
                ' wheel, tips or flips.
                If PedV.isAlive = False Then
                    If BUG() Then LOG(SS & "PedV is !isAlive. Bail.", True)
                    Exit While
                End If
                If PedV.isOnAllWheels = False Then
                    If BUG() Then LOG(SS & "PedV is !isOnAllWheels. Bail.", True)
                    Exit While
                End If
                If PedV.isUpright = False Then
                    If BUG() Then LOG(SS & "PedV is !isUpright. Bail.", True)
                    Exit While
                End If
                If PedV.isUpsideDown = True Then
                    LOG(SS & "PedV is isUpsideDown. Bail.", True)
                    Exit While
                End If
                NewSpeed += ThrustSpeed
                ' On about half of the passes the heading gets a small random nudge, which can
                ' turn a stuck car free.
                If Rand.Next(1, 3) = 1 Then PedV.Heading += GetSlightHeadingVariance()
                PedV.Speed = NewSpeed
                CurSpeed = Math.Floor(PedV.Speed)
                If BUG() Then LOG(SS & "SpeedNew = " & NewSpeed.ToString & ", SpeedCur = " & CurSpeed.ToString, True)

                ' Each pass has its own chance, set by MaxChanceEngineFire and
                ' MaxChanceGasTankFire, of dropping engine or tank health below zero.
                If Rand.Next(1, PS.MaxChanceEngineFire) = 1 Then
                    PedV.EngineHealth = 0 - Rand.Next(1, 3)
                End If
                If Rand.Next(1, PS.MaxChanceGasTankFire) = 1 Then
                    PedV.PetrolTankHealth = 0 - Rand.Next(1, 3)
                End If

                ' Wait yields to the game for 100 to 200 ms between passes, so the speed changes
                ' take effect over time. The whole call can hold this script for up to about two
                ' seconds.
                Wait(Rand.Next(100, 200))
            End While
            If BUG() Then LOG(SS & "Finished with speed mods.", True)
            Exit Sub
        Catch ex As System.Exception
            LOG(SS, ex)
        End Try
    End Sub
#End Region
End Class
