' Builds and manages a hostile crew of armed peds riding one car, and later releases or deletes
' them. Create2 drives setup: it finds a nearby car, checks it with IsValidCar and swaps it for a
' fresh copy with ReplaceCar. CreateLeader2 then seats a driver and calls ConfigureCrew2, which
' arms the leader, builds the group through CreateMembers2, sends the leader driving and sets
' members attacking. Car, Leader, Group and the Group2 list are shared by every method.
' ReleaseDeadCrew, ReleaseDistantCrew, IsDead and DisposeCrew all walk Group2 and decide the car's
' fate from what they find there.
Partial Friend Class CarCrew
    Inherits CarCrewBase
    ''' <summary>
    ''' One random source, made in the constructor, drives every stat roll, speed choice and
    ''' targeting roll in the class.
    ''' </summary>
    Friend Rand As Random
    Friend mCrewID As String
    ''' <summary>
    ''' Street position the leader is told to drive to; chosen once in ConfigureCrew2 and kept only
    ''' for that task and its log line.
    ''' </summary>
    Friend LeaderDriveTo As GTA.Vector3
    Friend Blips As List(Of GTA.Blip)
    ''' <summary>
    ''' Speed of the original car, read before ReplaceCar runs so the copy can be set moving at the
    ''' same speed once the crew is seated.
    ''' </summary>
    Friend NewCarSpeed As Single
    ''' <summary>
    ''' Ground-snapped position of the car being replaced, written by ReplaceCar and used as the
    ''' spawn point of its copy.
    ''' </summary>
    Friend NewCarPos As GTA.Vector3
    ''' <summary>
    ''' Plain list of every crew ped, with the leader first and then each member in seat order. The
    ''' release, status and disposal methods iterate this list, not Group.
    ''' </summary>
    Protected Friend Group2 As List(Of GTA.Ped)

    ''' <summary>
    ''' Only the random source and the blip list are created here; the car, leader and groups stay
    ''' unset until Create2 and the calls it makes fill them in.
    ''' </summary>
    Friend Sub New(ByVal Logic As ThugLogic, ByVal Settings As WarTools.ThugSettings)
        mLogic = Logic : mPS = Settings
        Rand = New Random()
        Blips = New List(Of GTA.Blip)
    End Sub

    Friend ReadOnly Property CrewID() As String
        Get
            Return Me.mCrewID
        End Get
    End Property

#Region "Crew Setup/Automatic Configuration"
    ''' <summary>
    ''' Values start at 1; names prefixed Any_ apply to any leader, and those prefixed Car_ concern
    ''' the car.
    ''' </summary>
    Protected Friend Enum RandomLeaderBehaviors As Integer
        Any_NoChange = 1
        Any_CatchFire = 2
        Any_HeartAttack = 3
        Any_LoseHealth = 4
        Car_GasStuckAndBail = 5
        Car_Explode = 6
        Car_MotorFire = 7
        Car_MotorDead = 8
        Car_Horn = 9
    End Enum
#End Region

    ''' <summary>
    ''' Second step of setup, reached from CreateLeader2 once the leader sits in the driver seat. It
    ''' returns True only when both Car and Leader exist. A False return makes CreateLeader2 delete
    ''' the leader.
    ''' </summary>
    Friend Function ConfigureCrew2() As Boolean
        'Configures the Crew produced by Create2 second part.
        Dim calleR As String = "ConfigureCrew2() "
        Try
            ' Both the car and the leader must exist; either missing returns False without
            ' touching anything.
            If Exists(Me.Car) Then
                If BUG Then LOG(calleR & "Car Exists. Proceed.")
                If Exists(Me.Leader) Then
                    If BUG Then LOG(calleR & "Leader Exists. Proceed.")

                    'Leader Config
                    If BUG Then LOG(calleR & "Configuring Leader")
                    With Me.Leader
                        ' Random.Next excludes its upper bound, so settings of 50 and 100 give 50
                        ' to 99. A minimum above its maximum throws, which the outer Try turns
                        ' into a False return.
                        .Armor = Me.Rand.Next(PS.MaxArmorMin, PS.MaxArmorMax)
                        .Health = Me.Rand.Next(PS.MaxHealthMin, PS.MaxHealthMax)
                        .Money = Me.Rand.Next(PS.MoneyMin, PS.MoneyMax)
                        .RelationshipGroup = GTA.RelationshipGroup.Criminal
                        ' Next(1, 3) yields 1 or 2, so the leader is a priority target half the
                        ' time.
                        If Me.Rand.Next(1, 3) = 1 Then
                            .PriorityTargetForEnemies = True
                        Else
                            .PriorityTargetForEnemies = False
                        End If
                        .WantedByPolice = True
                        .WillFlyThroughWindscreen = True
                        .WillUseCarsInCombat = True
                        .WillDoDrivebys = True
                        .Accuracy = Me.Rand.Next(PS.AccuracyMin, PS.AccuracyMax)
                        ' Ammo is rolled the same way as the other stats, with the upper bound
                        ' excluded.
                        Me.Logic.ArmThisThug(Me.Leader, Me.Rand.Next(PS.AmmoMin, PS.AmmoMax), True)
                        Me.Logic.HatesEveryone(Me.Leader)
                        .CanBeDraggedOutOfVehicle = True
                        .CanBeKnockedOffBike = True
                        .CanSwitchWeapons = True
                        .FreezePosition = False
                        .Invincible = False
                        .MakeProofTo(False, False, False, False, False)
                        .SetPathfinding(True, True, True)
                    End With
                    If BUG Then LOG(calleR & "Finished Leader Config")


                    'Goal Settings & Task Assignment

                    Me.LeaderDriveTo = GTA.World.GetNextPositionOnStreet(GTA.World.GetPositionAround(Me.Car.Position, PS.MaxCarCrewPollRadius + 200)) 'Pick a spot a bit beyond boundries.

                    ' The destination set just above lies around the car at the poll radius plus
                    ' 200, then moves to the next street position. So the leader heads past the
                    ' area the crew was found in. This block only logs it.
                    If BUG Then
                        LOG(calleR & "==========================================")
                        LOG(calleR & "Leader Task Positioning Block:")
                        LOG(calleR & "Leader Car: " & Me.Car.Position.ToString)
                        LOG(calleR & "Player: " & PlayerLock.Character.Position.ToString)
                        LOG(calleR & "Distance from Leader Car to Player: " & Me.Logic.GetDistanceFromPlayer(Me.Car.Position).ToString)
                        LOG(calleR & "Distance from Leader Car to DriveTo: " & Me.Car.Position.DistanceTo2D(Me.LeaderDriveTo).ToString)
                        LOG(calleR & "==========================================")
                    End If

                    Dim TempDriveToSpeed As Single = 0.0F

                    ' Next(1, 4) yields 1, 2 or 3, so one time in three the leader drives at 5 to
                    ' 14. Otherwise the speed is 100, which the car caps at its own top speed.
                    If Me.Rand.Next(1, 4) = 1 Then
                        If BUG Then LOG(calleR & "Leader will drive using a speed range 5 to 15")
                        TempDriveToSpeed = Me.Rand.Next(5, 15) 'Slow times, less crew
                    Else
                        If BUG Then LOG(calleR & "Leader will drive as fast as the car will go, probably about 80 but up to 100 if the car can do it..")
                        TempDriveToSpeed = 100.0F
                    End If

                    ' Blocking permanent events and clearing old tasks first keeps the drive task,
                    ' given below, from being overridden by the ped's own reactions.
                    Me.Leader.BlockPermanentEvents = True
                    Me.Leader.Task.ClearAll()

                    ' The group is built only once. The leader is added to Group2 before
                    ' CreateMembers2 runs, because that method appends to both Group and Group2
                    ' and needs them to exist. CreateMembers2's result is not checked, so any
                    ' members it seated before a failure stay in place.
                    If Me.Group Is Nothing Then
                        Me.Group = New GTA.Group(Me.Leader)
                        If Me.Group2 Is Nothing Then Me.Group2 = New List(Of GTA.Ped)
                        Me.Group2.Add(Leader)
                        Me.CreateMembers2()
                    End If

                    If BUG Then LOG(calleR & "Assigning Leader Task")


                    ' The drive task is given after the members are seated, so the passengers are
                    ' already in the car when it moves off.
                    Me.Leader.Task.DriveTo(Me.LeaderDriveTo, TempDriveToSpeed, False)

                    If BUG Then
                        LOG(calleR & "Leader assigned location @" & TempDriveToSpeed.ToString & "MPH to location " & Me.LeaderDriveTo.ToString)
                    End If

                    'Set permanent events and go.
                    If Not Me.Group2 Is Nothing Then
                        ' The leader is skipped and keeps his drive task. IsPlayerAlsoTarget rolls
                        ' again on each read, so every member decides separately whether the
                        ' player is also a target. The inner Try lets one failing member not stop
                        ' the rest.
                        For Each thug As GTA.Ped In Me.Group2
                            If Exists(thug) Then
                                Try
                                    If thug Is Me.Leader Then Continue For
                                    If BUG Then LOG(calleR & "Pissing off a Member")
                                    thug.StartKillingSpree(Me.IsPlayerAlsoTarget)
                                Catch ex As Exception
                                    LOG(calleR, ex)
                                End Try
                            End If
                        Next
                    End If
                    ' This is the only True return, reached after leader config, group build and
                    ' task assignment.
                    Return True
                Else
                    If BUG Then LOG(calleR & "Returning a Failure")
                    Return False
                End If
            Else
                If BUG Then LOG(calleR & "Returning a Failure")
                Return False
            End If
        Catch ex As Exception
            LOG(calleR, ex)
            If BUG Then LOG(calleR & "Returning a Failure")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Next(1, N) yields 1 to N-1, so with AlsoAttacksPlayerMaxChance at 4 the chance is one in
    ''' three. At 1, Next(1, 1) returns 1 and the result is always True.
    ''' </summary>
    Protected Friend ReadOnly Property IsPlayerAlsoTarget() As Boolean
        Get
            If Me.Rand.Next(1, PS.AlsoAttacksPlayerMaxChance) = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Deletes the given car and spawns a fresh vehicle of the same model in its place, copying its
    ''' heading and four colours. Create2 uses it so that the crew car is one this code created
    ''' rather than an existing world vehicle.
    ''' </summary>
    Friend Function ReplaceCar(ByVal CarToReplace As GTA.Vehicle) As GTA.Vehicle
        'Returns a new identical car in place of the given one, or Nothing if it could not be done.
        Dim calleR As String = "ReplaceCar() "
        Try
            If Exists(CarToReplace) Then
                If BUG Then LOG(calleR & "Replacing Car at pos " & CarToReplace.Position.ToString, True)


                Dim NewCar As GTA.Vehicle = Nothing
                ' Position, heading and colours are all read before the original is deleted, since
                ' none can be read afterwards.
                Me.NewCarPos = CarToReplace.Position.ToGround
                Dim svHeading As Single = CarToReplace.Heading
                Dim SvColor As GTA.ColorIndex = CarToReplace.Color
                Dim SvColor1 As GTA.ColorIndex = CarToReplace.FeatureColor1
                Dim SvColor2 As GTA.ColorIndex = CarToReplace.FeatureColor2
                Dim SvColor3 As GTA.ColorIndex = CarToReplace.SpecularColor

                ' ModelInfo is used only to get the model name that the new car is built from.
                Dim CarInfo As ThugLogic.ModelInfo = New ThugLogic.ModelInfo(Me, CarToReplace, True, True)
                Dim NewCarModel As GTA.Model = New GTA.Model(CarInfo.ModelName)
                Dim NewCarModelDisplayName As String = CarInfo.ModelName
                ' The model is checked before anything is deleted, so a missing model returns
                ' Nothing and leaves the original car in the world.
                If Exists(NewCarModel) Then
                    If BUG Then LOG(calleR & "NewCarModel Exists. Proceed.")
                Else
                    LOGW(calleR & "NewCarModel is null.", True)
                    Return Nothing
                End If

                If BUG Then LOG(calleR & "Creating New Car at Original Position " & Me.NewCarPos.ToString)



                ' The original is removed before the copy is spawned at the same spot, so the two
                ' never overlap. If CreateVehicle then fails, both are gone and Nothing is
                ' returned.
                CarToReplace.NoLongerNeeded()
                CarToReplace.Delete()
                CarToReplace = Nothing
                NewCar = GTA.World.CreateVehicle(NewCarModel, Me.NewCarPos)

                If Exists(NewCar) Then
                    If BUG Then LOG(calleR & "NewCar Exists. Proceed with properties.")
                    ' The copy is repaired, left without a hotwire requirement, unfrozen and made
                    ' damageable, then given the saved heading and colours.
                    NewCar.Repair()
                    NewCar.NeedsToBeHotwired = False
                    NewCar.Heading = svHeading
                    NewCar.Color = SvColor
                    NewCar.FeatureColor1 = SvColor1
                    NewCar.FeatureColor2 = SvColor2
                    NewCar.SpecularColor = SvColor3
                    NewCar.FreezePosition = False
                    NewCar.CanBeDamaged = True
                    NewCar.CanBeVisiblyDamaged = True
                    NewCar.MakeProofTo(False, False, False, False, False)

                    If BUG Then LOG(calleR & "Returning NewCar.")
                    Return NewCar
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            LOG(calleR, ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Tries the polled cars in order and stops at the first that passes validation, replacement
    ''' and leader creation. Every failure releases that car to the game without deleting it and
    ''' moves on to the next. It returns False if no car works out.
    ''' </summary>
    Friend Function Create2() As Boolean
        'Places a Crew in the world.
        'This places cars, leader, members and group.
        'Part1 of the Crew creation process.
        Dim calleR As String = "Create2() "
        Try
            If BUG Then LOG(calleR & "Scooping Cars")
            Dim PlayerPos As GTA.Vector3 = Logic.GetPlayerPosition()
            ' The search is centred on a point around the player, not on the player, using the
            ' poll radius both for that offset and for the search.
            Dim pos As GTA.Vector3 = GTA.World.GetPositionAround(PlayerPos, PS.MaxCarCrewPollRadius)
            Dim cars() As GTA.Vehicle = Logic.GetVehicles(pos, PS.MaxCarCrewPollRadius)
            If Not cars Is Nothing AndAlso cars.Length > 0 Then
                If BUG Then LOG(calleR & "Got " & cars.Length.ToString & " Cars")
                ' Each failed path below sets Car to Nothing before the next pass, so Car is only
                ' non-Nothing when this loop returns True.
                For xi As Integer = 0 To cars.Length - 1
                    Me.Car = cars(xi)
                    If Exists(Me.Car) Then
                        ' Cars flagged as required for a mission are left alone entirely and are
                        ' not released.
                        If Me.Car.isRequiredForMission Then
                            If BUG Then LOG(calleR & "The Car is mission req. SKip.")
                            Me.Car = Nothing
                        Else

                            'Validate the Car with new Logic
                            If Me.IsValidCar(Me.Car) Then

                                ' Speed is captured here because ReplaceCar hands back a different
                                ' vehicle that does not carry the original's speed.
                                Me.NewCarSpeed = Me.Car.Speed

                                'Fast test make an identical car
                                Me.Car = ReplaceCar(Me.Car)
                                ' ReplaceCar has already deleted the original, so Car now holds
                                ' only the copy or Nothing.
                                Wait(PS.ThrottleCodeFine)
                                If Exists(Me.Car) Then

                                    'DONT UPDATE OCCUPANT LIST AT THIS TIME BECAUSE WE HAVENT GONE INTO THE VEHICLE

                                    If BUG Then LOG(calleR & "Got a replacement")

                                    'Create Leader
                                    If Me.CreateLeader2() Then
                                        If BUG Then LOG(calleR & "CreateLeader2 Success")

                                        ' The engine is started and the saved speed is applied
                                        ' only after the leader and crew are seated, so the car
                                        ' keeps moving at the pace it was found at.
                                        Me.Car.EngineRunning = True 'Added to fix engine off bug.
                                        Me.Car.Speed = Me.NewCarSpeed
                                        Return True
                                    Else
                                        'Failed
                                        If Exists(Me.Car) Then
                                            Try
                                                Me.Car.NoLongerNeeded()
                                            Catch ex As Exception
                                                LOG(calleR, ex)
                                            End Try
                                        End If
                                        ' The copied car is released to the game, not deleted, and
                                        ' the loop goes on to the next candidate.
                                        Me.Car = Nothing
                                    End If
                                Else
                                    ' A Nothing here means the original car is already deleted, so
                                    ' there is nothing left to release.
                                    LOGW(calleR & "NewCar came back null. Bail", True)
                                    Me.Car = Nothing
                                End If

                            Else
                                ' Rejected cars are only released, never deleted, because they are
                                ' ordinary world vehicles.
                                If Exists(Me.Car) Then
                                    Try
                                        Me.Car.NoLongerNeeded()
                                        Me.Car = Nothing
                                    Catch ex As Exception
                                        LOG(calleR, ex)
                                    End Try
                                End If

                                If BUG Then LOG(calleR & "IsValidCar has Failed. Bail")
                                Me.Car = Nothing
                            End If

                            If BUG Then LOG(calleR & "H1")
                        End If
                        If BUG Then LOG(calleR & "H2")
                    Else
                        Me.Car = Nothing
                    End If
                    If BUG Then LOG(calleR & "H3")
                Next
                ' The loop ended without a successful crew, so any car still held is released and
                ' False is returned.
                If BUG Then LOG(calleR & "H4")
                'Dont dispose when dealing with cars because if you get them, you had a break and they might still be driveable.
                If Exists(Me.Car) Then
                    Try
                        Me.Car.NoLongerNeeded()
                    Catch ex As Exception
                        LOG(calleR, ex)
                    End Try
                End If
                Me.Car = Nothing
                cars = Nothing
                Return False

            Else

                'Cant create a Car 
                If BUG Then LOG(calleR & "H6")
                ' No vehicles were found near the poll point; this is the same cleanup as the
                ' loop's fall-through.
                If Exists(Me.Car) Then
                    Try
                        Me.Car.NoLongerNeeded()
                    Catch ex As Exception
                        LOG(calleR, ex)
                    End Try
                End If
                Me.Car = Nothing
                cars = Nothing
                Return False
            End If
        Catch ex As Exception
            LOG(calleR, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rejects a car on the first failing rule, checked in this order: distance, player's car,
    ''' already in Meta, condition, and then model and seats. IgnoreDistance skips only the first
    ''' rule.
    ''' </summary>
    Protected Friend Overridable Function IsValidCar(ByVal CarToValidate As GTA.Vehicle, Optional ByVal IgnoreDistance As Boolean = False) As Boolean
        'Determines if the Car is a valid card produced from the find car method.
        Dim calleR As String = "ValidCar() "
        Try
            If Exists(CarToValidate) Then
                Dim Dist As Single = Me.Logic.GetDistanceFromPlayer(CarToValidate.Position)
                ' Cars nearer than MinCarCrewPollRadius are refused, so that a crew is not built
                ' right beside the player.
                If Not IgnoreDistance AndAlso Dist < PS.MinCarCrewPollRadius Then
                    If BUG Then LOG(calleR & "The position of the Car is to close to the player: Distance=" & Dist.ToString & ", MinCarCrewPollRadius=" & PS.MinCarCrewPollRadius.ToString, True)
                    Return False
                End If
                Dim BadCar As Boolean = False
                ' A car already used by the player is never taken for a crew.
                If Me.Logic.IsPlayerVehicle(CarToValidate) Then
                    If BUG Then LOG(calleR & "It scooped up the Players car. Bail")
                    Return False
                End If
                ' A car already held in Meta belongs to another crew, and taking it would give two
                ' crews one car.
                If Me.Logic.Meta.Contains(CarToValidate) Then
                    If BUG Then LOG(calleR & "The Car is already in Meta. Bail")
                    Return False
                End If

                If BadCar Then
                    Return False
                Else
                    ' The condition checks form an ElseIf chain, so only the first failure is
                    ' logged. BadCar is cleared only when every check passes.
                    BadCar = True 'We assume the car is bad until its not.
                    With CarToValidate
                        If Not .isDriveable Then 'Tested for driveable 
                            If BUG Then LOG(calleR & "[W] - Failed ValidCar check because Car not drivable.")
                        ElseIf Not .isUpright Then  'Is upright 
                            If BUG Then LOG(calleR & "[W] - Failed ValidCar check because Car not upright.")
                        ElseIf .isOnFire Then  'Tested to not be on fire.
                            If BUG Then LOG(calleR & "[W] - Failed ValidCar check because Car is on fire.")
                        ElseIf .isUpsideDown Then  'Tested to not be upsidedown.
                            If BUG Then LOG(calleR & "[W] - Failed ValidCar check because Car is upside down.")
                        ElseIf Not .EngineRunning Then  'Engine is running
                            If BUG Then LOG(calleR & "[W] - Failed ValidCar check because Engine is not running.")
                        ' Engine and petrol tank health must each be at least 10; 9.5 fails and 10
                        ' passes.
                        ElseIf .EngineHealth < 10 Then   'Engine mostly ok
                            If BUG Then LOG(calleR & "[W] - Failed ValidCar check because Engine Health < 10.")
                        ElseIf .PetrolTankHealth < 10 Then   'Gas mostly ok
                            If BUG Then LOG(calleR & "[W] - Failed ValidCar check because Gastank Health < 10.")
                        Else
                            If BUG Then LOG(calleR & "The Car properties passed.")
                            BadCar = False
                        End If
                    End With
                End If

                If BadCar Then
                    If BUG Then LOG(calleR & "1 or more properties of the car make it a bad choice. Bail.")
                    Return False
                End If


                'This tests for all vehicles not in crew use.
                'Bikes, Avos, Boats, 'Utility' Vehicles, Helos...
                Dim CarInfo As ThugLogic.ModelInfo = Nothing
                ' ModelInfo supplies the name that IsSuitableCrewCar judges. It is deleted on both
                ' exit paths below.
                CarInfo = New ThugLogic.ModelInfo(Me, CarToValidate, True, True)

                If BUG Then LOG(calleR & "Checking Model Name = " & CarInfo.ModelName)
                ' At least one passenger seat is required, because CreateMembers2 fills passenger
                ' seats to build the crew.
                If Not Me.IsSuitableCrewCar(CarInfo.ModelName) OrElse CarToValidate.PassengerSeats < 1 Then
                    'bikes, vans and planes are excluded by this call.
                    If BUG Then LOG(calleR & "[W] - Failed ValidCar check because Car is an excluded model or has to few seats. Bail.")
                    CarInfo.Delete()
                    CarInfo = Nothing
                    Return False
                End If
                If Not CarInfo Is Nothing Then
                    CarInfo.Delete()
                    CarInfo = Nothing
                End If

                If BUG Then LOG(calleR & "The Car passed.")
                Return True
            Else
                If BUG Then LOG(calleR & "Car was passed null. Bail")
                Return False
            End If
        Catch ex As Exception
            LOG(calleR, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Spawns the leader and puts him in the driver seat, then hands over to ConfigureCrew2. On any
    ''' failure it deletes the leader it made but leaves the car for Create2 to release.
    ''' </summary>
    Friend Function CreateLeader2() As Boolean
        'Part 2 of car creation process.
        Dim calleR As String = "CreateLeader2() "
        Try
            If Exists(Me.Car) Then

                If BUG Then LOG(calleR & "Using a direct hash for model. Hash = 1574850459")

                'For cons character
                Dim PlayerPos As GTA.Vector3 = Me.Logic.GetPlayerPosition

                ' The ped is spawned 200 units above the player's position and is only later
                ' warped into the car, so it never stands at ground level.
                PlayerPos.Z += 200
                Me.Leader = GTA.World.CreatePed(Me.Logic.GetRandomThugModel(), PlayerPos, GTA.RelationshipGroup.Criminal)

                If Exists(Me.Leader) Then

                    '-------------------------------------
                    'NOT SURE IF THIS IS CAUSEING A PROBLEM
                    Me.Leader.BecomeMissionCharacter()
                    ' The leader is held frozen and marked as a mission character until he is
                    ' confirmed to have a driver seat.
                    Me.Leader.FreezePosition = True
                    '-------------------------------------


                    Dim NextSeat As GTA.VehicleSeat = Me.Car.GetFreeSeat()
                    ' GetFreeSeat must return the driver seat. Any other seat means someone else
                    ' is driving, so the leader is deleted and False is returned.
                    If NextSeat = GTA.VehicleSeat.Driver Then
                        Me.Leader.FreezePosition = False
                        Me.Leader.WarpIntoVehicle(Me.Car, NextSeat)
                    Else
                        If Exists(Me.Leader) Then Me.Leader.NoLongerNeeded()
                        If Exists(Me.Leader) Then Me.Leader.Delete()
                        Me.Leader = Nothing
                        LOGW(calleR & "Didn't get the Driver seat for the Leader. Instead got " & NextSeat.ToString & ". Bail", True)
                        Return False
                    End If
                    If BUG Then LOG(calleR & "Leader Exists")

                    ' A False from ConfigureCrew2 also deletes the leader, so Leader is Nothing
                    ' whenever this method fails.
                    If Me.ConfigureCrew2() Then
                        If BUG Then LOG("ConfigureCrew2 Succes")
                        Return True
                    Else
                        If Exists(Me.Leader) Then Me.Leader.NoLongerNeeded()
                        If Exists(Me.Leader) Then Me.Leader.Delete()
                        Me.Leader = Nothing
                        If BUG Then LOG(calleR & "Returning a Failure")
                        Return False
                    End If

                Else
                    If BUG Then LOG(calleR & "Returning a Failure")
                    Return False
                End If
            Else
                If BUG Then LOG(calleR & "Returning a Failure")
                Return False
            End If
        Catch ex As Exception
            LOG(calleR, ex)
            If BUG Then LOG(calleR & "Returning a Failure")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills every free passenger seat with a new armed member, one pass per seat, adding each to
    ''' both Group and Group2. Group and Group2 must already exist; ConfigureCrew2 creates them
    ''' before calling this.
    ''' </summary>
    Friend Function CreateMembers2() As Boolean
        'Creates the crew members.
        Dim calleR As String = "CreateMembers2() "
        Try
            If Exists(Me.Car) Then
                If BUG Then LOG(calleR & "Car Exists. Proceed")

                If Exists(Me.Leader) Then
                    If BUG Then LOG(calleR & "Leader Exists. Proceed")

                    ' The loop runs until GetFreePassengerSeat returns None. Each pass warps a
                    ' member into the seat it returned, so the next call gives a different seat.
                    Dim SeatToPut As GTA.VehicleSeat = Me.Car.GetFreePassengerSeat
                    Dim maxiterations As Integer = 4
                    Dim itcount As Integer = 0
                    While Not SeatToPut = GTA.VehicleSeat.None
                        'Unessecary iteration check currently, but good code, I forgot I did it orginally.
                        'Realy should be a static seat check to detect a bug in the rules..
                        If BUG Then LOG(calleR & "Working on Seat " & SeatToPut.ToString)
                        itcount += 1
                        ' The counter is checked after it is incremented, so the fifth pass exits
                        ' and at most four members are made. For example, a car with three
                        ' passenger seats takes three passes, and the fourth call then returns
                        ' None.
                        If itcount > maxiterations Then Exit While
                        'Create Member
                        Dim vpos As GTA.Vector3 = Me.Logic.GetPlayerPosition
                        ' Members spawn 200 units above the player, like the leader, and are
                        ' warped straight into their seat.
                        vpos.Z += 200
                        Dim Member As GTA.Ped = GTA.World.CreatePed(Me.Logic.GetRandomThugModel(), vpos, GTA.RelationshipGroup.Criminal)
                        If Exists(Member) Then

                            ' The ped is seated before it is configured, so the stat and weapon
                            ' setup applies to a ped already in the car.
                            Member.WarpIntoVehicle(Me.Car, SeatToPut)

                            'Take care of the base stuff first
                            If BUG Then LOG(calleR & "Member Created. Proceed")

                            'ConfigureMember
                            If BUG Then LOG(calleR & "Configuring Member")
                            With Member
                                ' Members get the same random stat rolls and combat flags as the
                                ' leader, but no relationship group change beyond the one given at
                                ' spawn.
                                .Armor = Me.Rand.Next(PS.MaxArmorMin, PS.MaxArmorMax)
                                .Health = Me.Rand.Next(PS.MaxHealthMin, PS.MaxHealthMax)
                                .Money = Me.Rand.Next(PS.MoneyMin, PS.MoneyMax)
                                If Me.Rand.Next(1, 3) = 1 Then
                                    .PriorityTargetForEnemies = True
                                Else
                                    .PriorityTargetForEnemies = False
                                End If
                                .WantedByPolice = True
                                .WillFlyThroughWindscreen = True
                                .WillUseCarsInCombat = True
                                .WillDoDrivebys = True
                                .Accuracy = Me.Rand.Next(PS.AccuracyMin, PS.AccuracyMax)
                                Me.Logic.ArmThisThug(Member, Me.Rand.Next(PS.AmmoMin, PS.AmmoMax), True)
                                Me.Logic.HatesEveryone(Member)
                                .CanBeDraggedOutOfVehicle = True
                                .CanBeKnockedOffBike = True
                                .CanSwitchWeapons = True
                                .FreezePosition = False
                                .Invincible = False
                                .MakeProofTo(False, False, False, False, False)
                                .SetPathfinding(True, True, True)
                            End With
                            If BUG Then LOG(calleR & "Finished Configuring Member")


                            'AddToGroup
                            If BUG Then LOG(calleR & "Adding to Group")
                            ' Group and Group2 are updated together so that both hold the same
                            ' peds, with the leader first in Group2.
                            Me.Group.AddMember(Member)
                            Me.Group2.Add(Member)
                            If BUG Then LOG(calleR & "Group Updated")

                        Else
                            ' A failed spawn returns False at once; members already seated stay in
                            ' the car and in both groups.
                            If BUG Then LOG(calleR & "Failed to create a Member at staging. Bail regardless of rest.")

                            If Exists(Member) Then Member.NoLongerNeeded()
                            If Exists(Member) Then Member.Delete()
                            Member = Nothing
                            If BUG Then LOG(calleR & "Returning a Failure")
                            Return False

                        End If
                        ' The next free seat is read only after the current one is filled.
                        SeatToPut = Me.Car.GetFreePassengerSeat()
                        If BUG Then LOG(calleR & "Next Seat returned is " & SeatToPut.ToString)
                    End While
                    If BUG Then LOG(calleR & "Returning a Succes")
                    Return True
                Else
                    If BUG Then LOG(calleR & "Returning a Failure")
                    Return False
                End If
            Else
                If BUG Then LOG(calleR & "Returning a Failure")
                Return False
            End If

        Catch ex As Exception
            LOG(calleR, ex)
            If BUG Then LOG(calleR & "Returning a Failure")
            Return False
        End Try
    End Function

#Region "Group Management"
    ''' <summary>
    ''' Releases dead members to the game and decides what happens to the car. The car is released
    ''' if the player is driving it, or if no living member is left. Peds stay in Group2, so later
    ''' passes see them again.
    ''' </summary>
    Friend Function ReleaseDeadCrew() As Boolean
        Static calleR As String = "ReleaseDeadCrew() "
        Try
            Dim HasAliveCrew As Boolean = False
            ' A Nothing Group2 is replaced with an empty list so the loop below runs; with no
            ' members, HasAliveCrew stays False.
            If Me.Group2 Is Nothing Then LOGW(calleR & "Group2 is null so creating it. Check code though.", True) : Me.Group2 = New List(Of GTA.Ped)
            For Each m As GTA.Ped In Me.Group2
                Try
                    If Exists(m) Then
                        Try
                            ' A member that exists but is not alive has its blip recoloured rather
                            ' than removed and is then released to the game. Any living member
                            ' marks the crew as still active.
                            If Not m.isAlive Then
                                If PS.CreateBlip Then
                                    Try
                                        Dim b As GTA.Blip = Me.Logic.Meta.CarCrews.GetBlip(m)
                                        If Exists(b) Then
                                            Try
                                                b.Color = CType(4, GTA.BlipColor)
                                            Catch ex As Exception
                                                LOG(calleR, ex)
                                            End Try
                                        End If
                                        b = Nothing
                                    Catch ex As Exception
                                        LOG(calleR, ex)
                                    End Try
                                End If

                                ' The mission flag is cleared before NoLongerNeeded, so the
                                ' release is not held back by that flag.
                                m.isRequiredForMission = False '<-- We would want to do something like this before the N/LN
                                m.NoLongerNeeded()
                            Else
                                HasAliveCrew = True
                            End If
                        Catch ex As Exception
                            LOG(calleR, ex)
                        End Try
                    Else
                        m = Nothing
                    End If
                Catch ex As Exception
                    LOG(calleR, ex)
                End Try
            Next
            ' A car the player has taken is released with its blip deleted, whatever state the
            ' crew is in.
            If Exists(Me.Car) Then
                If Me.Logic.IsPlayerVehicle(Me.Car) Then
                    Try
                        If PS.CreateBlip Then
                            Dim b As GTA.Blip = Me.Logic.Meta.CarCrews.GetBlip(Me.Car)
                            If Exists(b) Then
                                Try
                                    b.Delete()
                                Catch ex As Exception
                                    LOG(calleR, ex)
                                End Try
                            End If
                            b = Nothing
                        End If
                        Try
                            Me.Car.isRequiredForMission = False
                            Me.Car.NoLongerNeeded()
                        Catch ex As Exception
                            LOG(calleR, ex)
                        End Try
                    Catch ex As Exception
                        LOG(calleR, ex)
                    End Try

                    Me.Car = Nothing
                Else
                    ' With no living members the car's blip is recoloured and the car is released
                    ' but not deleted; with survivors it is kept.
                    If Not HasAliveCrew Then
                        Try
                            If PS.CreateBlip Then
                                Try
                                    Dim b As GTA.Blip = Me.Logic.Meta.CarCrews.GetBlip(Me.Car)
                                    If Exists(b) Then
                                        Try
                                            b.Color = CType(5, GTA.BlipColor)
                                        Catch ex As Exception
                                            LOG(calleR, ex)
                                        End Try
                                    End If
                                    b = Nothing
                                Catch ex As Exception
                                    LOG(calleR, ex)
                                End Try

                            End If

                            Try
                                Me.Car.isRequiredForMission = False '<-- We would want to do something like this before the N/LN
                                Me.Car.NoLongerNeeded()
                            Catch ex As Exception
                                LOG(calleR, ex)
                            End Try
                            Me.Car = Nothing
                        Catch ex As Exception
                            LOG(calleR, ex)
                        End Try
                    End If
                End If
            End If


            ' The throttle wait runs on every successful pass, even when nothing was released.
            Wait(PS.ThrottleCodeFine)

            Return True
        Catch ex As Exception
            LOG(calleR, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Like ReleaseDeadCrew, but it deletes members beyond MaxCarCrewRetentionDistance from the
    ''' player instead of releasing them. The car is deleted when none of the crew is close. Members
    ''' are still not removed from Group2.
    ''' </summary>
    Friend Function ReleaseDistantCrew() As Boolean
        Static calleR As String = "ReleaseDistantCrew() "
        Try
            Dim HasLocalCrew As Boolean = False

            ' Unlike ReleaseDeadCrew there is no Nothing check here; a Nothing Group2 throws, and
            ' the outer Try returns False.
            For Each m As GTA.Ped In Me.Group2
                If Exists(m) Then
                    Try
                        ' Distance is judged from each member's own position, so a crew spread out
                        ' around the car can be partly kept and partly deleted.
                        If CommonBase.mLogic.IsDistantFromPlayer(m.Position, PS.MaxCarCrewRetentionDistance) Then
                            If PS.CreateBlip Then
                                Try
                                    Dim b As GTA.Blip = Me.Logic.Meta.CarCrews.GetBlip(m)
                                    If Exists(b) Then
                                        Try
                                            b.Delete()
                                        Catch ex As Exception
                                            LOG(calleR, ex)
                                        End Try
                                    End If
                                    b = Nothing
                                Catch ex As Exception
                                    LOG(calleR, ex)
                                End Try
                            End If
                            Try
                                m.isRequiredForMission = False '<-- We would want to do something like this before the N/LN
                                m.NoLongerNeeded()
                                ' Distant members are deleted outright, whereas ReleaseDeadCrew
                                ' only releases dead ones.
                                m.Delete()
                            Catch ex As Exception
                                LOG(calleR, ex)
                            End Try
                            m = Nothing
                        Else
                            HasLocalCrew = True
                        End If
                    Catch ex As Exception
                        LOG(calleR, ex)
                        m = Nothing
                    End Try
                Else
                    m = Nothing
                End If
            Next


            If Exists(Me.Car) Then
                ' A car the player is driving is released and never deleted, even here.
                If Me.Logic.IsPlayerVehicle(Me.Car) Then
                    Try
                        If PS.CreateBlip Then
                            Dim b As GTA.Blip = Me.Logic.Meta.CarCrews.GetBlip(Me.Car)
                            If Exists(b) Then
                                Try
                                    b.Delete()
                                Catch ex As Exception
                                    LOG(calleR, ex)
                                End Try
                            End If
                            b = Nothing
                        End If
                        Try
                            Me.Car.isRequiredForMission = False
                            Me.Car.NoLongerNeeded()
                        Catch ex As Exception
                            LOG(calleR, ex)
                        End Try
                    Catch ex As Exception
                        LOG(calleR, ex)
                    End Try

                    Me.Car = Nothing
                Else
                    ' With no member near the player, the car's blip is recoloured and the car is
                    ' both released and deleted.
                    If Not HasLocalCrew Then
                        Try
                            If PS.CreateBlip Then
                                Try
                                    Dim b As GTA.Blip = Me.Logic.Meta.CarCrews.GetBlip(Me.Car)
                                    If Exists(b) Then
                                        Try
                                            b.Color = CType(12, GTA.BlipColor)
                                        Catch ex As Exception
                                            LOG(calleR, ex)
                                        End Try
                                    End If
                                    b = Nothing
                                Catch ex As Exception
                                    LOG(calleR, ex)
                                End Try

                            End If

                            Try
                                Me.Car.isRequiredForMission = False '<-- We would want to do something like this before the N/LN
                                Me.Car.NoLongerNeeded()
                                Me.Car.Delete()
                            Catch ex As Exception
                                LOG(calleR, ex)
                            End Try
                            Me.Car = Nothing
                        Catch ex As Exception
                            LOG(calleR, ex)
                        End Try
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            LOG(calleR, ex)
            Return False
        End Try
    End Function
#End Region

#Region "Query Status"
    ''' <summary>
    ''' Returns True unless at least one existing member in Group2 is alive. An empty list returns
    ''' True. A Nothing list throws, and the Catch also returns True, so errors count as a dead
    ''' crew.
    ''' </summary>
    Friend Function IsDead() As Boolean
        Static calleR As String = "CarCrew.IsDead() "
        Try
            Dim HasLiving As Boolean = False
            ' The loop stops at the first living member; peds that no longer exist are skipped and
            ' do not count as alive.
            For Each m As GTA.Ped In Me.Group2
                If Exists(m) Then
                    Try
                        If m.isAlive Then
                            HasLiving = True
                            Exit For
                        End If
                    Catch ex As Exception
                        LOG(calleR, ex)
                    End Try
                End If
            Next
            If HasLiving Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            LOG(calleR, ex)
            ' Treating an error as dead lets callers go on to dispose of a crew they can no longer
            ' read.
            Return True
        End Try
    End Function
#End Region

#Region "Disposal"
    ''' <summary>
    ''' Works on the Crew argument, not on Me, though the blip lookup still goes through Me.Logic.
    ''' ImmediateMode deletes the peds and car, while without it they are only released to the game.
    ''' After this call Group2 is Nothing, so IsDead and ReleaseDistantCrew on the same crew would
    ''' throw.
    ''' </summary>
    Friend Function DisposeCrew(ByRef Crew As CarCrew, ByVal ImmediateMode As Boolean, Optional ByVal ReleaseCarBackToGame As Boolean = False, Optional ByVal IsRequiredForMission As Boolean = False) As Boolean
        Dim calleR As String = "DisposeCrew() "
        Try
            With Crew

                'Dispose Members 2
                If Not .Group2 Is Nothing Then
                    If BUG Then LOG(calleR & "Removing from Group2", True)
                    For Each crewman As GTA.Ped In .Group2
                        If Exists(crewman) Then
                            If PS.CreateBlip Then
                                Dim b As GTA.Blip = Me.Logic.Meta.CarCrews.Objects.GetBlip(crewman)
                                If Exists(b) Then b.Delete()
                                b = Nothing
                            End If
                            ' In immediate mode weapons are stripped before the ped is released
                            ' and deleted; otherwise the ped keeps them.
                            If ImmediateMode Then crewman.Weapons.RemoveAll()
                            crewman.NoLongerNeeded()
                            If ImmediateMode Then crewman.Delete()
                            crewman = Nothing
                        End If
                    Next
                    ' Group2 is emptied and set to Nothing, so a later ReleaseDeadCrew on this
                    ' crew would create a fresh empty list.
                    .Group2.Clear()
                    .Group2 = Nothing
                    If BUG Then LOG(calleR & "Group 2 cleared.", True)
                End If
                ' Group is dropped as a reference only; its members were already handled through
                ' Group2.
                If .HasGroup Then
                    If BUG Then LOG(calleR & "Group nulled.", True)
                    .Group = Nothing
                End If

                'Dispose Car
                If .HasCar Then
                    ' ReleaseCarBackToGame overrides ImmediateMode for the car: it is never
                    ' deleted on this path.
                    If ReleaseCarBackToGame Then
                        If BUG Then LOG(calleR & "Releasing the Car back to the game.")
                        If PS.CreateBlip Then
                            Dim b As GTA.Blip = Me.Logic.Meta.CarCrews.Objects.GetBlip(.Car)
                            If Exists(b) Then b.Delete()
                            b = Nothing
                        End If
                        ' With IsRequiredForMission set, the car is not released at all and only
                        ' the reference is cleared.
                        If IsRequiredForMission Then
                            'Do nothing
                        Else
                            .Car.NoLongerNeeded()
                        End If
                        .Car = Nothing
                    Else
                        ' A car the player is driving is released but never deleted, even in
                        ' immediate mode.
                        If Me.Logic.IsPlayerVehicle(.Car) Then
                            If BUG Then LOG(calleR & "Player is driving a Crew car.")
                            If PS.CreateBlip Then
                                Dim b As GTA.Blip = Me.Logic.Meta.CarCrews.Objects.GetBlip(.Car)
                                If Exists(b) Then b.Delete()
                                b = Nothing
                            End If
                            .Car.NoLongerNeeded()
                            .Car = Nothing
                        Else
                            If BUG Then LOG(calleR & "Crew has a Car")
                            If PS.CreateBlip Then
                                Dim b As GTA.Blip = Me.Logic.Meta.CarCrews.Objects.GetBlip(.Car)
                                If Exists(b) Then b.Delete()
                                b = Nothing
                            End If
                            .Car.NoLongerNeeded()
                            ' The crew's own car is deleted only in immediate mode; otherwise it
                            ' is left to the game.
                            If ImmediateMode Then .Car.Delete()
                            .Car = Nothing
                            If BUG Then LOG(calleR & "Car deleted.")
                        End If
                    End If
                Else
                    If BUG Then LOG(calleR & "This crew had no car")
                End If


            End With
            If BUG Then LOG(calleR & "Finished.")
            Return True
        Catch ex As Exception
            ' Errors here are reported through X with only the message, not through LOG as
            ' elsewhere. The method then returns False.
            X(calleR & ex.Message)

            Return False
        End Try
    End Function

#End Region
End Class
