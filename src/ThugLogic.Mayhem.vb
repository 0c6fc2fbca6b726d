' Picks peds and vehicles for the mayhem features and acts on them: it screens candidates, swaps a
' civilian for a criminal ped, and sets a car's occupants on fire. IsPedRequired, IsCarRequired
' and GetPedsInCar are the shared checks: GetPedsInCar gathers a car's occupants, and
' IsPedRequired rejects any group that holds a mission-required ped or the player.
' MayhemGetSuitablePed finds a nearby ped, runs it through IsPedGoodForMayhem, optionally checks
' the peds around it, and registers it in Meta.Mayhem.Objects. Every routine logs under its own
' static name prefix when BUG is set. Exceptions are caught and logged, and the caller gets back a
' result that leaves the object alone.
Option Strict Off
Option Explicit On
Imports GTA
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class ThugLogic
    Inherits Script

#Region "Modules"
    ''' <summary>
    ''' Returns True as soon as any existing ped in Peds, other than PedToSkip, is required for a
    ''' mission or is the player. Peds that do not exist are ignored. The answer means "leave this
    ''' group alone", so False is the permissive result.
    ''' </summary>
    Friend Function IsPedRequired(Peds As Ped(), PedToSkip As Ped) As Boolean
        Static thisSub As String = "IsPedRequired() "
        Try
            ' A missing or empty array has nothing that could block use, so it gives False rather
            ' than True.
            If Peds Is Nothing OrElse Peds.Length < 1 Then
                If BUG Then LOG(thisSub + "Peds is null or empty. Ignore.", True)
                Return False
            End If

            If BUG Then LOG(thisSub + "Checking Peds()", True)
            For Each Ped As Ped In Peds
                If Exists(Ped) Then
                    ' PedToSkip is checked on every pass of the loop. When it does not exist, no
                    ' ped is skipped and the Else branch applies the same two tests to every ped.
                    If Exists(PedToSkip) Then
                        If PedToSkip Is Ped Then
                            If BUG Then LOG(thisSub + "Skipping the targeted Ped and only concerning with those around it.", False)
                        Else
                            If Exists(Ped) AndAlso Ped.isRequiredForMission Then
                                If BUG Then LOG(thisSub + "A Ped in Peds is Req. Bail.", True)
                                Return True
                            End If

                            If IsPlayer(Ped) Then
                                If BUG Then LOG(thisSub + "A Ped in Peds is the Player. Bail", True)
                                Return True
                            End If
                        End If
                    Else
                        If Exists(Ped) AndAlso Ped.isRequiredForMission Then
                            If BUG Then LOG(thisSub + "A Ped in Peds is Req. Bail.", True)
                            Return True
                        End If

                        If IsPlayer(Ped) Then
                            If BUG Then LOG(thisSub + "A Ped in Peds is the Player. Bail", True)
                            Return True
                        End If
                    End If
                Else
                    If BUG Then LOG(thisSub + "A Ped in Peds() is null. Ignoring.", True)
                End If
            Next

            If BUG Then LOG(thisSub + "Peds are Ok for use.", True)
            Return False
        Catch ex As Exception
            LOG(thisSub, ex)
            ' A failure counts as "required", so callers treat a group they could not check as one
            ' to leave alone.
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Returns True when any existing car in Cars, other than CarToSkip, is required for a mission
    ''' or carries a required ped or the player. Cars that do not exist are ignored, and a missing
    ''' or empty array gives False.
    ''' </summary>
    Friend Function IsCarRequired(Cars As Vehicle(), CarToSkip As Vehicle) As Boolean
        Static thisSub As String = "IsCarRequired() "
        Try
            Dim PedsInCar As Ped() = Nothing

            If Cars Is Nothing OrElse Cars.Length < 1 Then
                If BUG Then LOG(thisSub + "Cars() is null or 0. Ignore", True)
                Return False
            End If

            For Each Car As Vehicle In Cars
                If Exists(Car) Then
                    If BUG Then LOG(thisSub + "Car Exists. Checking status.", True)
                    If Exists(CarToSkip) Then
                        If CarToSkip Is Car Then
                            If BUG Then LOG(thisSub + "Skipping the targeted Car and concerning only those around it.", False)
                        Else
                            If Car.isRequiredForMission Then
                                If BUG Then LOG(thisSub + "Car is req.", True)
                                Car = Nothing : Return True

                            Else
                                If BUG Then LOG(thisSub + "Car is not required. Checking passengers.", True)
                                ' GetPedsInCar is called with False, so the driver is checked
                                ' together with the passengers. No ped is skipped, because Nothing
                                ' is passed as PedToSkip.
                                PedsInCar = GetPedsInCar(Car, False)
                                If IsPedRequired(PedsInCar, Nothing) Then
                                    If BUG Then LOG(thisSub + "1 or more Peds in the Car are required. Bail", True)
                                    PedsInCar = Nothing : Return True

                                End If
                            End If
                        End If

                    Else
                        If Car.isRequiredForMission Then
                            If BUG Then LOG(thisSub + "Car is req.", True)
                            Car = Nothing : Return True

                        Else
                            If BUG Then LOG(thisSub + "Car is not required. Checking passengers.", True)
                            PedsInCar = GetPedsInCar(Car, False)
                            If IsPedRequired(PedsInCar, Nothing) Then
                                If BUG Then LOG(thisSub + "1 or more Peds in the Car are required. Bail", True)
                                PedsInCar = Nothing : Return True

                            End If
                        End If
                    End If


                Else
                    If BUG Then LOG(thisSub + "A Car in Cars() is null. Ignoring.", True)
                End If
            Next

            If BUG Then LOG(thisSub + "The Car and its Passengers are Ok for use.", True)
            Return False
        Catch ex As Exception
            LOG(thisSub, ex)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Collects a car's occupants: first the driver (unless ExcludeDriverSeat), then the passenger
    ''' seats chosen by Car.PassengerSeats. It returns Nothing rather than an empty array when
    ''' nobody is found, when Car does not exist, when an exception occurs, or for an unhandled seat
    ''' count. Example: driver present, PassengerSeats = 3, only LeftRear occupied gives {driver,
    ''' LeftRear ped}.
    ''' </summary>
    Friend Function GetPedsInCar(Car As Vehicle, ExcludeDriverSeat As Boolean) As Ped()
        Static thisSub As String = "GetPedsInCar() "
        Dim r As Ped = Nothing
        Dim d As Ped = Nothing
        Dim p As List(Of Ped) = New List(Of Ped)

        Try
            If BUG Then LOG(thisSub + "Checking Peds in Car", False)

            If Exists(Car) Then
                ' IsCarGoodForMayhem passes True here because it checks the driver on its own
                ' before it asks for the passengers.
                If ExcludeDriverSeat Then
                    If BUG Then LOG(thisSub + "Check for Driver is excluded.", True)

                Else
                    If BUG Then LOG(thisSub + "Check for Driver is NOT excluded.", True)
                    If Exists(Car) Then
                        d = Car.GetPedOnSeat(VehicleSeat.Driver)
                    End If

                    If Exists(Car) AndAlso Exists(d) Then
                        If BUG Then LOG(thisSub + "Driver exists. Adding.", True)
                        p.Add(d)
                    Else
                        If BUG Then LOG(thisSub + "Driver does NOT exist. Skipping.", True)
                    End If
                End If


                Dim S As Integer = 0
                If Exists(Car) Then
                    ' S stays 0 if the car stops existing at this point, and the seat branches
                    ' below are then skipped.
                    S = Car.PassengerSeats
                End If

                If BUG Then LOG(thisSub + "Total Seats in Car: " + S.ToString, True)

                If S = 1 Then
                    If Exists(Car) Then
                        r = Car.GetPedOnSeat(VehicleSeat.RightFront)
                    End If

                    If Exists(r) Then
                        If BUG Then LOG(thisSub + "Passenger in RightFront Exists. Adding", True)
                        p.Add(r)
                    Else
                        If BUG Then LOG(thisSub + "Passenger in RightFront !Exists. Skipping", True)
                    End If
                ElseIf S = 2 Then
                    ' With two passenger seats, only RightFront and LeftRear are read. RightRear
                    ' is read only in the three-seat branch.
                    If Exists(Car) Then
                        r = Car.GetPedOnSeat(VehicleSeat.RightFront)
                    End If

                    If Exists(r) Then
                        If BUG Then LOG(thisSub + "Passenger in RightFront Exists. Adding", True)
                        p.Add(r)
                    Else
                        If BUG Then LOG(thisSub + "Passenger in RightFront !Exists. Skipping", True)
                    End If

                    r = Nothing

                    If Exists(Car) Then
                        r = Car.GetPedOnSeat(VehicleSeat.LeftRear)
                    End If


                    If Exists(r) Then
                        If BUG Then LOG(thisSub + "Passenger in LeftRear Exists. Adding", True)
                        p.Add(r)
                    Else
                        If BUG Then LOG(thisSub + "Passenger in LeftRear !Exists. Skipping", True)
                    End If
                ElseIf S = 3 Then 'Mostly for Vans
                    If Exists(Car) Then
                        r = Car.GetPedOnSeat(VehicleSeat.RightFront)
                    End If

                    If Exists(r) Then
                        If BUG Then LOG(thisSub + "Passenger in RightFront Exists. Adding", True)
                        p.Add(r)
                    Else
                        If BUG Then LOG(thisSub + "Passenger in RightFront !Exists. Skipping", True)
                    End If

                    r = Nothing

                    If Exists(Car) Then
                        r = Car.GetPedOnSeat(VehicleSeat.LeftRear)
                    End If

                    If Exists(r) Then
                        If BUG Then LOG(thisSub + "Passenger in LeftRear Exists. Adding", True)
                        p.Add(r)
                    Else
                        If BUG Then LOG(thisSub + "Passenger in LeftRear !Exists. Skipping", True)
                    End If

                    r = Nothing

                    If Exists(Car) Then
                        r = Car.GetPedOnSeat(VehicleSeat.RightRear)
                    End If

                    If Exists(r) Then
                        If BUG Then LOG(thisSub + "Passenger in RightRear Exists. Adding", True)
                        p.Add(r)
                    Else
                        If BUG Then LOG(thisSub + "Passenger in RightRear !Exists. Skipping", True)
                    End If
                ElseIf S <> 0 Then
                    ' Any other count but 0, such as more than 3, returns Nothing, and a driver
                    ' already collected is dropped as well. With 0 the driver, if collected, is all.
                    If BUG Then LOG(thisSub + "Seats appears bad number. Bail", True)
                    Return Nothing

                End If

                ' An empty result becomes Nothing, so callers have to test for Nothing as well as
                ' for Length < 1.
                If p.Count < 1 Then
                    If BUG Then LOG(thisSub + "Didn't get any Passengers to return.", True)
                    Return Nothing
                End If

                If BUG Then LOG(thisSub + "Got Passengers: " + p.Count.ToString, True)
                ' The list is copied into a separate array before Finally clears the list, so
                ' clearing it leaves the returned array untouched.
                Dim t(0 To p.Count - 1) As Ped
                For q = 0 To p.Count - 1
                    t(q) = p(q)
                Next

                Return t
            End If

            If BUG Then LOG(thisSub + "A Car was passed of Null. Bail.", False)
            Return Nothing
        Catch ex As Exception
            LOG(thisSub, ex) : Return Nothing
        Finally
            ' Runs on every exit path, including the Return statements above it.
            d = Nothing
            r = Nothing
            p.Clear()
            p = Nothing
        End Try
    End Function
#End Region

#Region "Mayhem"
    ''' <summary>
    ''' True only for an existing, living ped that is not required for a mission and is not already
    ''' tracked by Mayhem, StreetThugs or CarCrews. No return type is declared, so under Option
    ''' Strict Off the Boolean comes back typed as Object.
    ''' </summary>
    Friend Function IsPedGoodForMayhem(Ped As Ped)
        Static thisSub As String = "IsPedGoodForMayhem() "
        Try
            If Exists(Ped) Then
                If Ped.isRequiredForMission() Then
                    If BUG Then LOG(thisSub + "Ped is req. Bail", True)
                    Return False
                End If

                If Exists(Ped) AndAlso Not Ped.isAlive Then
                    If BUG Then LOG(thisSub + "Ped is Dead. Bail", True)
                    Return False
                End If

                ' Each membership test runs only when its feature flag in PS is on. With
                ' UseExtraMayhem off, a ped already in Meta.Mayhem.Objects passes this point.
                If PS.UseExtraMayhem AndAlso Meta.Mayhem.Objects.Contains(Ped) Then
                    If BUG Then LOG(thisSub + "Ped is a Mayhem Ped. Bail", False)
                    Return False
                End If

                If PS.UseStreetThugs AndAlso Meta.StreetThugs.Objects.Contains(Ped) Then
                    If BUG Then LOG(thisSub + "Ped is a StreetThug. Bail.", False)
                    Return False
                End If

                If PS.UseCarCrews AndAlso Meta.CarCrews.Objects.Contains(Ped) Then
                    If BUG Then LOG(thisSub + "Ped is a Car Crew Member. Bail.", False)
                    Return False
                End If

                If BUG Then LOG(thisSub + "Ped is Ok.", True)
                Return True
            Else
                If BUG Then LOG(thisSub + "Ped is null. Bail", True)
                Return False
            End If
        Catch ex As Exception
            LOG(thisSub, ex) : Return False
        End Try
    End Function
    ''' <summary>
    ''' Accepts a car only if it is alive, not already in Meta, driveable, on all wheels, upright,
    ''' not upside down, not on fire and not required for a mission. It must also have a driver who
    ''' is neither required nor the player, and no passenger who is required or the player. The
    ''' first failed test returns False.
    ''' </summary>
    Friend Function IsCarGoodForMayhem(Car As Vehicle) As Boolean
        Static thisSub As String = "IsCarGoodForMayhem() "
        Dim d As Ped = Nothing
        Dim p As List(Of Ped) = New List(Of Ped)
        Try
            If Exists(Car) Then
                If Exists(Car) AndAlso Not Car.isAlive() Then
                    If BUG Then LOG(thisSub + "Car is !isAlive. Bail.", True)
                    Return False
                End If
                ' Stops the same car from being picked twice while Meta already tracks it.
                If Exists(Car) AndAlso Meta.Contains(Car) Then
                    If BUG Then LOG(thisSub + "Car is already in Meta. Bail.", True)
                    Return False
                End If
                If Exists(Car) AndAlso Not Car.isDriveable() Then
                    If BUG Then LOG(thisSub + "Car is !isDriveable. Bail.", True)
                    Return False
                End If
                If Exists(Car) AndAlso Not Car.isOnAllWheels() Then
                    If BUG Then LOG(thisSub + "Car is !isOnAllWheels. Bail.", True)
                    Return False
                End If
                If Exists(Car) AndAlso Not Car.isUpright() Then
                    If BUG Then LOG(thisSub + "Car is !isUpright. Bail.", True)
                    Return False
                End If
                If Exists(Car) AndAlso Car.isUpsideDown() Then
                    If BUG Then LOG(thisSub + "Car is isUpsideDown. Bail.", True)
                    Return False
                End If
                If Exists(Car) AndAlso Car.isOnFire() Then
                    If BUG Then LOG(thisSub + "Car is isOnFire. Bail.", True)
                    Return False
                End If
                If Exists(Car) AndAlso Car.isRequiredForMission() Then
                    If BUG Then LOG(thisSub + "Car is isRequiredForMission. Bail.", True)
                    Return False
                End If

                If BUG Then LOG(thisSub + "Checking for a Driver", True)

                If Exists(Car) Then
                    d = Car.GetPedOnSeat(VehicleSeat.Driver)
                End If

                ' A car with no driver is rejected, so only driven cars are accepted.
                If Exists(Car) AndAlso Exists(d) Then
                    If BUG Then LOG(thisSub + "Car has a Driver. Checking status.", True)

                    ' The driver is checked for mission status and for being the player, as the
                    ' passengers are below.
                    If d.isRequiredForMission OrElse IsPlayer(d) Then
                        If BUG Then LOG(thisSub + "Driver is isRequiredForMission. Bail", True)
                        Return False
                    End If

                    If BUG Then LOG(thisSub + "Checking Passengers", False)

                    Dim PsgnrPeds As Ped() = Nothing

                    If Exists(Car) Then
                        ' The driver is left out here because it was checked just above, so the
                        ' array holds passengers only.
                        PsgnrPeds = GetPedsInCar(Car, True)
                    End If

                    ' Nothing also comes back for a passenger-seat count GetPedsInCar does not
                    ' handle, and that case is likewise treated as a car with no passengers.
                    If PsgnrPeds Is Nothing OrElse PsgnrPeds.Length < 1 Then
                        If BUG Then LOG(thisSub + "Car had no Passengers. That is ok.", True)
                        PsgnrPeds = Nothing : Return True
                    End If

                    If IsPedRequired(PsgnrPeds, d) Then
                        If BUG Then LOG(thisSub + "0 or more Peds in Car are not good for Mayhem. Bail", True)
                        PsgnrPeds = Nothing : Return False
                    Else
                        If BUG Then LOG(thisSub + "The Car is good for Mayhem. Let it rup.", True)
                        Return True
                    End If
                Else
                    If BUG Then LOG(thisSub + "Car has no Driver. Bail", True)
                    Return False
                End If
            Else
                If BUG Then LOG(thisSub + "Car passed is Null. Bail", True) : Return False
                Return False
            End If
        Catch ex As Exception
            ' The Catch has no Return, so after logging the function ends with the Boolean
            ' default, False.
            LOG(thisSub, ex)
        Finally
            d = Nothing
            p.Clear()
            p = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces a civilian with a new ped of the same model at the civilian's ground position, in
    ''' the Criminal relationship group. It attaches a blip when PS.CreateBlip is set and returns
    ''' the new ped, or Nothing if Civ does not exist or an exception occurs.
    ''' </summary>
    Friend Function Mayhem_ConvertToThug(Civ As Ped) As Ped
        Static thisSub As String = "Mayhem_ConvertToThug() "
        Dim p As Ped = Nothing
        Dim pos As Vector3 = Nothing
        Dim mdl As Model = Nothing
        Dim b As Blip = Nothing

        Try
            If Exists(Civ) Then
                pos = Civ.Position
                mdl = Civ.Model
                ' Position and model are saved first because the civilian is deleted before its
                ' replacement is created. If creation throws, Civ is already gone and the caller
                ' gets Nothing.
                Civ.NoLongerNeeded()
                Civ.Delete()
                Civ = Nothing

                ' GetRandomThugModel supplies a model only when none was read from the civilian.
                If mdl <> Nothing Then
                    p = World.CreatePed(mdl, pos.ToGround(), RelationshipGroup.Criminal)
                Else
                    p = World.CreatePed(GetRandomThugModel(), pos.ToGround(), RelationshipGroup.Criminal)
                End If

                mdl = Nothing

                If Exists(p) Then
                    If PS.CreateBlip Then
                        b = p.AttachBlip()

                        If Exists(b) Then
                            ' The colour is set only after Exists confirms the blip was created,
                            ' and the local reference is dropped right after.
                            b.Color = CType(13, BlipColor)
                        End If

                        b = Nothing
                    End If
                End If


                Return p
            Else
                Return Nothing
            End If
        Catch ex As Exception
            LOG(thisSub, ex)
            p = Nothing
            pos = Nothing
            mdl = Nothing
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds a candidate ped for mayhem, either close to the player or near a position around the
    ''' player. It then screens the ped with IsPedGoodForMayhem and, if ConfirmSafeRadius is
    ''' non-zero, checks that no ped within that radius is required or the player. A ped that passes
    ''' is put into Meta.Mayhem.Objects before it is returned. Any failure returns Nothing.
    ''' </summary>
    Friend Function MayhemGetSuitablePed(ConfirmSafeRadius As Integer, Distance As Integer, Max As Integer, Optional CloseToPlayer As Boolean = False) As Ped
        Static thisSub As String = "MayhemGetSuitablePed() "
        Dim p As Ped = Nothing
        Try
            If CloseToPlayer Then
                ' With CloseToPlayer, the search is centred on the player, so Distance limits how
                ' far the ped is from the player.
                p = GetClosestPed(GetPlayerPosition, Distance)
                If Exists(p) Then
                    If p.isRequiredForMission Then
                        If BUG Then LOG(thisSub + "The Ped is mission req. Bail", False)
                        p = Nothing : Return Nothing
                    Else
                        If BUG Then LOG(thisSub + "Got a Ped close to player. It's been flagged temporarily as a mission req to prevent the game from phasing it out later.", False)
                    End If


                Else
                    If BUG Then LOG(thisSub + "Didn't get a Ped close to Player.", False)
                    p = Nothing : Return Nothing
                End If
            Else
                If BUG Then LOG(thisSub + "Geting the Players pos", False)
                Dim Pl As Vector3 = GetPlayerPosition()

                If BUG Then LOG(thisSub + "Got back: " + Pl.ToString, False)

                If BUG Then LOG(thisSub + "Getting a relative pos from that.", False)
                ' Without CloseToPlayer, the search is centred on a point from
                ' World.GetPositionAround, and GetClosestPed then searches within Distance of that
                ' point rather than of the player.
                Dim Ar As Vector3 = World.GetPositionAround(Pl, Distance)

                If BUG Then LOG(thisSub + "Got back: " + Ar.ToString, False)

                If BUG Then LOG(thisSub + "Getting a Ped near that.", False)
                p = GetClosestPed(Ar, Distance)

                If Exists(p) Then
                    If p.isRequiredForMission Then
                        If BUG Then LOG(thisSub + "The Ped is mission req. Bail", False)
                        p = Nothing : Return Nothing
                    End If
                Else
                    If BUG Then LOG(thisSub + "Didn't get a Ped back.", False)
                    p = Nothing : Return Nothing
                End If
            End If

            If Exists(p) Then
                If BUG Then LOG(thisSub + "Got a Ped. Checking suitability", True)

                ' Mission status was already checked above, but IsPedGoodForMayhem also rejects
                ' dead peds and peds that are already tracked.
                If Not IsPedGoodForMayhem(p) Then
                    p = Nothing
                    If BUG Then LOG(thisSub + "Ped isn't good for Mayhem. Bail", True)
                    Return Nothing
                End If

                If BUG Then LOG(thisSub + "ConfirmSafeRadius: " + ConfirmSafeRadius.ToString, True)
                ' For an Integer, Nothing equals 0, so a radius of 0 skips the area check
                ' completely.
                If ConfirmSafeRadius = Nothing Then
                    If BUG Then LOG(thisSub + "Radius is 0. Ped Passes.", True)
                    ' The ped is registered before it is returned, and IsPedGoodForMayhem checks
                    ' this collection to reject it later (when UseExtraMayhem is on).
                    Me.Meta.Mayhem.Objects.Put(p, PS.CreateBlip, BlipColor.White)
                    Return p
                Else
                    If BUG Then LOG(thisSub + "Radius will be checked.", True)

                    Dim PedsInAreaAreSafe As Boolean = False
                    Dim ExcludePTT As Boolean = False

                    Dim PedPos As Vector3 = Nothing

                    If Exists(p) Then
                        PedPos = p.Position
                        If BUG Then LOG(thisSub + "Got a pos from ped: " + PedPos.ToString, False)
                    Else
                        If BUG Then LOG(thisSub + "Ped went null before got pos.", False)
                        p = Nothing : Return Nothing
                    End If

                    ' Max is passed through to GetPeds. No peds found counts as a safe area.
                    Dim NearPeds As Ped() = GetPeds(PedPos, ConfirmSafeRadius, Max)

                    If NearPeds Is Nothing OrElse NearPeds.Length < 1 Then
                        If BUG Then LOG(thisSub + "No Peds around Ped in Radius. That is Ok.", True)
                        PedsInAreaAreSafe = True
                    Else
                        ' The candidate itself is passed as PedToSkip, so only its neighbours can
                        ' block it.
                        If IsPedRequired(NearPeds, p) Then
                            p = Nothing
                            If BUG Then LOG(thisSub + "1 or more Peds in Radius are req. Bail", True)
                            Return Nothing
                        Else
                            PedsInAreaAreSafe = True
                        End If
                    End If

                    If PedsInAreaAreSafe Then
                        If BUG Then LOG(thisSub + "PedsInAreaAreSafe = True. Pass", True)
                        Me.Meta.Mayhem.Objects.Put(p, PS.CreateBlip, BlipColor.White)
                        Return p
                    Else
                        p = Nothing
                        If BUG Then LOG(thisSub + "PedsInAreaAreSafe = False. Bail", True)
                        Return Nothing
                    End If
                End If
            Else
                If BUG Then LOG(thisSub + "Didn't get a Ped. Bail", True)
                Return Nothing
            End If
        Catch ex As Exception
            p = Nothing
            LOG(thisSub, ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sets fire to a car's occupants, driver included, and damages its engine. The first existing
    ''' occupant is always set alight with no armour and low health, and each later occupant is set
    ''' alight only when a random test passes. Nothing happens when the car does not exist or has no
    ''' occupants.
    ''' </summary>
    Friend Sub Mayhem_TorchOccupants(Car As Vehicle)
        Static thisSub As String = "Mayhem_TorchOccupants() "
        Dim Peds As Ped() = Nothing
        Dim p As Ped = Nothing

        Try
            If Exists(Car) Then
                Peds = GetPedsInCar(Car, False)
                If Peds Is Nothing OrElse Peds.Length < 1 Then
                    Peds = Nothing
                    If BUG Then LOG(thisSub + "Peds from the Car is null or empty. Nothing to do.", True)
                    Return
                End If

                If BUG Then LOG(thisSub + "Got some Peds. I think they're playing with molotovs!", True)

                ' FirstOne makes sure at least one occupant always burns, even when every random
                ' test for the others fails.
                Dim FirstOne As Boolean = False
                For Each p In Peds
                    If Exists(p) Then
                        If Not FirstOne Then
                            FirstOne = True
                            p.Armor = 0
                            p.Health = Rand.Next(1, 50)
                            p.isOnFire = True
                        Else
                            ' A later occupant who fails this test is left untouched, with armour
                            ' and health unchanged.
                            If Rand.Next(1, 3) = 1 Then
                                p.Armor = 0
                                p.Health = Rand.Next(10, 50)
                                p.isOnFire = True
                            End If
                        End If

                        ' The test runs again for each occupant, but only a ped that is alive and
                        ' burning can be killed outright. Any other ped is left to the fire.
                        If Rand.Next(1, 3) = 1 AndAlso p.isAlive AndAlso p.isOnFire Then
                            p.Die()
                        End If
                    End If

                    p = Nothing
                Next

                ' Engine health becomes either 0 or a small negative value from -1 to -4,
                ' depending on this random test.
                If Rand.Next(1, 3) = 1 Then
                    Car.EngineHealth = 0
                Else
                    Car.EngineHealth = -Rand.Next(1, 5)
                End If

                Peds = Nothing
            Else
                If BUG Then LOG(thisSub + "Car is null. Nothing to do.", True)
            End If
        Catch ex As Exception
            LOG(thisSub, ex)
        End Try
    End Sub

#End Region
End Class
