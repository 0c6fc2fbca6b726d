Imports System.IO
Imports System.Windows.Forms
Imports GTA
Imports Xunit
Imports AmbientWars.WarTools

''' <summary>
''' The rules, branches and error paths that the jobs rest on, related cases grouped.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' A ThugLogic made on the test's thread, its war started as its missed-keystroke timer starts
    ''' it; no tick runs unless the test calls one. Dispose ends the war.
    ''' </summary>
    Private Class ThugAtWar
        Implements IDisposable

        Friend ReadOnly Folder As String
        Friend ReadOnly T As ThugLogic

        ''' <summary>
        ''' ResetShared runs first so no script, flag or world object from an earlier test is still
        ''' there. InstallFolder is set before the ThugLogic is built, so the script is made against
        ''' this test's folder.
        ''' </summary>
        Friend Sub New(ByVal ParamArray Changes As String())
            ResetShared()
            Folder = NewGameFolder(Changes)
            Game.InstallFolder = Folder
            T = New ThugLogic()
            SetWar(True)
        End Sub

        ''' <summary>
        ''' Read through Member on each call rather than cached, so it returns whichever settings
        ''' object the logic holds at that moment, including after a SetWar off and on.
        ''' </summary>
        Friend ReadOnly Property PS As ThugSettings
            Get
                Return CType(Member(T, "PS"), ThugSettings)
            End Get
        End Property

        ''' <summary>
        ''' The flag is written under ToggleSync, the same lock ResetShared takes. The timer's tick
        ''' handler is then called directly with no sender, so the logic acts on the new flag
        ''' without any timer running.
        ''' </summary>
        Friend Sub SetWar(ByVal Active As Boolean)
            SyncLock ScriptLocking.ToggleSync
                ScriptLocking.mIsAmbientWarActive = Active
            End SyncLock
            T.TimerMissedKeyStrokesTick(Nothing, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' The war is turned off through a tick before ResetShared clears the shared state.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            SetWar(False)
            ResetShared()
        End Sub
    End Class

    Private Shared Function Ini(ByVal Folder As String) As String
        Return ScriptFile(Folder, "AmbientWars.ini")
    End Function

    <Fact>
    Public Sub SettingsLoaderSkipsNotesStopsAtDuplicatesAndThrowsOnBadInput()
        ' Folder here is the scripts subfolder, not the game folder NewGameFolder returns; Ini is
        ' handed its parent.
        Dim Folder As String = Path.Combine(NewGameFolder("Thug.MaxCarCrews=3"), "scripts")
        ' Adds an indented, commented-out copy of the key with another value. Because the read
        ' value stays 3, the loader must skip it, and it must not count as a duplicate.
        File.AppendAllText(Ini(Path.GetDirectoryName(Folder)), "  // Thug.MaxCarCrews=6" & vbCrLf)
        Dim TS As New ThugSettings
        TS.Init(Folder, "AmbientWars.ini")
        Assert.Equal(3, TS.MaxCarCrews)
        ' False because NewGameFolder writes Thug.ShowDebug=False.
        Assert.False(TS.ShowDebug)

        ' A duplicate key ends the reading there, and the loader and Init throw.
        Dim Lines As List(Of String) = File.ReadAllLines(Path.Combine(Folder, "AmbientWars.ini")).ToList
        ' FindIndex gives the first Thug. line, so the copy lands directly after the original and
        ' the key appears twice in a row.
        Lines.Insert(Lines.FindIndex(Function(L) L.StartsWith("Thug.")) + 1, Lines.First(Function(L) L.StartsWith("Thug.")))
        File.WriteAllLines(Path.Combine(Folder, "Dup.ini"), Lines)
        Dim Said As New List(Of String)
        Dim Dup As New ThugSettings
        ' Collects the loader's console messages so the failure report can be checked.
        AddHandler Dup.ConEvent, Sub(M) Said.Add(M)
        ' Set by hand because LoadSettingsFile is called here without Init.
        Dup.AmbientWarsFile = "Dup.ini" : Dup.GameFolder = Folder
        Assert.ThrowsAny(Of ArgumentException)(Function() Dup.LoadSettingsFile(Path.Combine(Folder, "Dup.ini"), Dup))
        ' The report must come from LoadSettingsFile and must not be one of its "Loading" lines,
        ' so it is the failure message rather than a loaded setting.
        Assert.Contains(Said, Function(M) M.Contains("LoadSettingsFile() ") AndAlso Not M.Contains("Loading"))
        Assert.ThrowsAny(Of Exception)(Sub() Dup.Init(Folder, "Dup.ini"))

        ' Appending "-gone" names a folder that does not exist. The message must say which
        ' argument was bad, as must the missing file on the next line.
        Assert.Contains("Invalid GameFolder", Assert.ThrowsAny(Of Exception)(Sub() Call New ThugSettings().Init(Folder & "-gone", "AmbientWars.ini")).Message)
        Assert.Contains("Invalid AmbientWarsFile", Assert.ThrowsAny(Of Exception)(Sub() Call New ThugSettings().Init(Folder, "Gone.ini")).Message)

        ' Distinct drops the duplicate inserted above, so a non-numeric AmmoMin is the only fault
        ' left. IsType then demands exactly FormatException, not a subclass.
        File.WriteAllLines(Path.Combine(Folder, "Bad.ini"), Lines.Select(Function(L) If(L.StartsWith("Thug.AmmoMin="), "Thug.AmmoMin=lots", L)).Distinct)
        Assert.IsType(Of FormatException)(Assert.ThrowsAny(Of Exception)(Sub() Call New ThugSettings().Init(Folder, "Bad.ini")))

        ' A file with no line of the prefix leaves the initializers, but for ShowDebug.
        File.WriteAllLines(Path.Combine(Folder, "PlayerOnly.ini"), Lines.Where(Function(L) Not L.StartsWith("Thug.")))
        ' The preset 5 must survive. With no Thug. line, Init returns False and leaves the fields
        ' as they were.
        Dim NoThug As New ThugSettings With {.MaxCarCrews = 5}
        Assert.False(NoThug.Init(Folder, "PlayerOnly.ini"))
        Assert.Equal(5, NoThug.MaxCarCrews)
        Assert.False(NoThug.ShowDebug)
    End Sub

    <Fact>
    Public Sub HotkeyLineTakesANumberBeforeATabAndBindsNothingOtherwise()
        ' Three cases are tried. A number, a tab and a note bind 121, which is Keys.F10. A missing
        ' "=" binds nothing, and a key name in place of a number binds nothing.
        For Each Line_Bound In {Tuple.Create("AmbientWarsHotKey = 121" & vbTab & "F10", Keys.F10), Tuple.Create("AmbientWarsHotKey 120", Keys.None), Tuple.Create("AmbientWarsHotKey=F9", Keys.None)}
            ResetShared()
            Dim Folder As String = NewGameFolder()
            ' Replaces only the first line, the hotkey line NewGameFolder writes first.
            File.WriteAllLines(Ini(Folder), {Line_Bound.Item1}.Concat(File.ReadAllLines(Ini(Folder)).Skip(1)))
            Game.InstallFolder = Folder
            ' The CType makes the array's element type GTA.Script so all three scripts fit. Each
            ' script must bind the same key.
            For Each S As GTA.Script In {CType(New TogSync, GTA.Script), New PlayerLogic, New ThugLogic}
                If Line_Bound.Item2 = Keys.None Then
                    Assert.Empty(S.BoundKeys)
                Else
                    Assert.Equal(Line_Bound.Item2, S.BoundKeys(0))
                End If
            Next
        Next
        ResetShared()
        Game.InstallFolder = NewGameFolder()
        ' In multiplayer no script may bind a key, and each of the three shows the single-player
        ' notice once, hence the count of 3.
        Game.MultiplayerGameMode = GameMode.Multiplayer
        For Each S As GTA.Script In {CType(New TogSync, GTA.Script), New PlayerLogic, New ThugLogic}
            Assert.Empty(S.BoundKeys)
        Next
        Assert.Equal(3, ShownLines.Count(Function(L) L = "[screen] AW only operates in SP mode."))
        ' Puts SinglePlayer mode back for later tests.
        ResetShared()
    End Sub

    <Fact>
    Public Sub ListsSkipNotesAndTheExclusionsAreUpperCased()
        Using W As New ThugAtWar()
            ' Holds # and // notes, a blank line and a padded lowercase "pcj". The expected result
            ' is trimmed, upper-cased and in file order: PCJ, BUS.
            File.WriteAllText(ScriptFile(W.Folder, "AmbientWarsCrewCarExclusionList.txt"), "# bikes" & vbCrLf & vbCrLf & "  pcj  " & vbCrLf & "// buses" & vbCrLf & "Bus" & vbCrLf)
            ' Model names keep their case, while the # line and the whitespace-only line are
            ' skipped.
            File.WriteAllText(ScriptFile(W.Folder, "AmbientWarsModelList.txt"), "M_y_Mixed" & vbCrLf & "#M_Y_NOT" & vbCrLf & " " & vbCrLf)
            ' Turning the war off and on is what makes the logic read the rewritten files in this
            ' test.
            W.SetWar(False)
            W.SetWar(True)
            Assert.Equal({"PCJ", "BUS"}, W.PS.CrewCarExclusionList.ToArray)
            Assert.Equal({"M_y_Mixed"}, CType(Member(W.T, "ThugModelList"), ArrayList).ToArray)
            ' Once the file is gone, a restart must give an empty list, not an error and not the
            ' old entries.
            File.Delete(ScriptFile(W.Folder, "AmbientWarsCrewCarExclusionList.txt"))
            W.SetWar(False)
            W.SetWar(True)
            Assert.Empty(W.PS.CrewCarExclusionList)
        End Using
    End Sub

    <Fact>
    Public Sub SpawnableCarListReadsBetweenMarkersAndSortsWhenAsked()
        ResetShared()
        Game.InstallFolder = NewGameFolder()
        ' Only lines between "#boc" and "#EOC" count, with the markers matched regardless of case.
        ' BEFORE, AFTER and the // note fall outside or are skipped.
        File.WriteAllText(ScriptFile(Game.InstallFolder, "AmbientWarsSpawnableCarsListFile.txt"),
                          "BEFORE" & vbCrLf & "#boc" & vbCrLf & "// note" & vbCrLf & "[Sports]" & vbCrLf & "zeta" & vbCrLf & vbCrLf & "-" & vbCrLf & "alpha" & vbCrLf & "#EOC" & vbCrLf & "AFTER" & vbCrLf)
        Dim P As New PlayerLogic
        ' Sorted keeps only real names, upper-cased and ordered: ALPHA, ZETA. Unsorted keeps the
        ' section header, the blank line and the dash, upper-cased, in file order.
        For Each Sorted As Boolean In {True, False}
            Dim PS As New PlayerSettings With {.SpawnableCarsAutoSortList = Sorted}
            ' The private PS is swapped so LoadSpawnableCarsList sees this pass's sort choice.
            SetMember(P, "PS", PS)
            Dim Cars As Object() = CType(Invoke(P, "LoadSpawnableCarsList"), ArrayList).ToArray
            Assert.Equal(If(Sorted, {"ALPHA", "ZETA"}, {"[SPORTS]", "ZETA", "", "-", "ALPHA"}), Cars)
            ' The returned list must also be stored in the settings object.
            Assert.Equal(Cars, PS.SpawnableCarsList.ToArray)
        Next
        ResetShared()
    End Sub

    <Fact>
    Public Sub StreetThugAndMayhemFiltersRefuseWhatIsTakenOrUnfit()
        Using W As New ThugAtWar()
            Dim T As ThugLogic = W.T
            Dim Fit As Ped = AddCivilian(60)
            Assert.True(T.IsCivGoodForStreetThug(Fit))
            Assert.True(CBool(T.IsPedGoodForMayhem(Fit)))
            ' A civilian 60 away is accepted but one 10 away is refused, so nearness to the player
            ' alone disqualifies.
            Assert.False(T.IsCivGoodForStreetThug(AddCivilian(10)))
            Assert.False(T.IsCivGoodForStreetThug(Nothing))
            ' Four peds, each with one flaw: mission character, dead, swimming, or driving a car.
            Dim Unfit As Ped() = Enumerable.Range(0, 4).Select(Function(I) AddCivilian(60)).ToArray
            Unfit(0).BecomeMissionCharacter()
            Unfit(1).Die()
            Unfit(2).isSwimming = True
            Unfit(3).WarpIntoVehicle(AddCar(60, WithDriver:=False), VehicleSeat.Driver)
            Assert.All(Unfit, Sub(P) Assert.False(T.IsCivGoodForStreetThug(P)))
            Assert.False(CBool(T.IsPedGoodForMayhem(Unfit(0))))
            Assert.False(CBool(T.IsPedGoodForMayhem(Unfit(1))))
            ' Each ped goes into a different Meta group. Membership in any of the three groups
            ' makes a ped refused by both filters.
            Dim Thug As Ped = AddCivilian(60), Member As Ped = AddCivilian(60), Struck As Ped = AddCivilian(60)
            T.Meta.StreetThugs.Objects.Put(Thug)
            T.Meta.CarCrews.Objects.Put(Member)
            T.Meta.Mayhem.Objects.Put(Struck)
            For Each Taken As Ped In {Thug, Member, Struck}
                Assert.False(T.IsCivGoodForStreetThug(Taken))
                Assert.False(CBool(T.IsPedGoodForMayhem(Taken)))
            Next

            ' A moving car with a driver passes. No driver, fire, the player as passenger, the
            ' player driving, or membership in CarCrews each refuses it.
            Dim Car As Vehicle = AddCar(60)
            Assert.True(CBool(T.IsCarGoodForMayhem(Car)))
            Assert.False(CBool(T.IsCarGoodForMayhem(AddCar(60, WithDriver:=False))))
            Dim Burning As Vehicle = AddCar(60)
            Burning.isOnFire = True
            Assert.False(CBool(T.IsCarGoodForMayhem(Burning)))
            Dim WithPlayer As Vehicle = AddCar(60)
            World.ThePlayer.Character.WarpIntoVehicle(WithPlayer, VehicleSeat.RightFront)
            Assert.False(CBool(T.IsCarGoodForMayhem(WithPlayer)))
            Dim Driven As Vehicle = AddCar(60, WithDriver:=False)
            World.ThePlayer.Character.WarpIntoVehicle(Driven, VehicleSeat.Driver)
            Assert.False(CBool(T.IsCarGoodForMayhem(Driven)))
            T.Meta.CarCrews.Objects.Put(Car)
            Assert.False(CBool(T.IsCarGoodForMayhem(Car)))
        End Using
    End Sub

    <Fact>
    Public Sub CrewCarsMustBeFarEnoughNotExcludedAndNotThePlayers()
        Using W As New ThugAtWar()
            ' Built from the running logic and its PS, so the check uses the exclusion list loaded
            ' for this war, which holds bus and PCJ.
            Dim Crew As New CarCrew(W.T, W.PS)
            Assert.True(Crew.IsValidCar(AddCar(80)))
            Assert.False(Crew.IsValidCar(AddCar(80, "BUS")))
            ' The same car passes at 80 but is refused at 20.
            Assert.False(Crew.IsValidCar(AddCar(20)))
            Dim Mine As Vehicle = AddCar(80, WithDriver:=False)
            World.ThePlayer.Character.WarpIntoVehicle(Mine, VehicleSeat.Driver)
            ' With True, the player's own car is refused.
            Assert.False(Crew.IsValidCar(Mine, True))
            Dim NoSeats As Vehicle = AddCar(80)
            NoSeats.PassengerSeats = 0
            Assert.False(Crew.IsValidCar(NoSeats))
        End Using
    End Sub

    <Fact>
    Public Sub RequiredChecksAndOccupantsInSeatOrder()
        Using W As New ThugAtWar()
            Dim T As ThugLogic = W.T
            Dim Me_ As Ped = World.ThePlayer.Character
            Dim A As Ped = AddCivilian(50), B As Ped = AddCivilian(50)
            ' Null entries and a null list give False. The player in the list makes it True.
            Assert.False(T.IsPedRequired({A, B, Nothing}, Nothing))
            Assert.False(T.IsPedRequired(Nothing, Nothing))
            Assert.True(T.IsPedRequired({A, Me_}, A))
            B.isRequiredForMission = True
            Assert.True(T.IsPedRequired({A, B}, A))
            ' The ped passed as the second argument is left out of the check, so a list holding
            ' only that required ped gives False.
            Assert.False(T.IsPedRequired({B}, B))

            Dim Car As Vehicle = AddCar(50)
            Dim Driver As Ped = Car.GetPedOnSeat(VehicleSeat.Driver)
            Dim Rear As Ped = AddCivilian(50), Front As Ped = AddCivilian(50)
            Rear.WarpIntoVehicle(Car, VehicleSeat.RightRear)
            Front.WarpIntoVehicle(Car, VehicleSeat.RightFront)
            ' Driver first, then passengers in seat order: RightFront before RightRear, even
            ' though they were warped in the other way round. True leaves the driver out.
            Assert.Equal({Driver, Front, Rear}, T.GetPedsInCar(Car, False))
            Assert.Equal({Front, Rear}, T.GetPedsInCar(Car, True))
            ' With one passenger seat, the rear passenger is no longer returned.
            Car.PassengerSeats = 1
            Assert.Equal({Driver, Front}, T.GetPedsInCar(Car, False))
            ' An empty car or no car gives Nothing, not an empty array.
            Assert.Null(T.GetPedsInCar(AddCar(50, WithDriver:=False), False))
            Assert.Null(T.GetPedsInCar(Nothing, False))

            ' A car counts as required when an occupant is required, unless it is the excluded
            ' second argument. A required car in the list also counts, as does the player driving
            ' a car with no passenger seats.
            Assert.False(T.IsCarRequired({Car}, Nothing))
            Assert.False(T.IsCarRequired(Nothing, Nothing))
            Front.isRequiredForMission = True
            Assert.True(T.IsCarRequired({Car}, Nothing))
            Assert.False(T.IsCarRequired({Car}, Car))
            Dim Mission As Vehicle = AddCar(50)
            Mission.isRequiredForMission = True
            Assert.True(T.IsCarRequired({Car, Mission}, Car))
            Dim NoSeats As Vehicle = AddCar(50, WithDriver:=False)
            NoSeats.PassengerSeats = 0
            Me_.WarpIntoVehicle(NoSeats, VehicleSeat.Driver)
            Assert.True(T.IsCarRequired({NoSeats}, Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub LookAheadAndBehindMoveThePointAtHeadingsBetweenBands()
        Using W As New ThugAtWar()
            Dim From As New Vector3(0, 0, 0)
            ' Starting from the origin, each of the four helpers must move the point by more than
            ' 1 in |X|+|Y| at every one of these headings. The two private ones take a distance of
            ' 25.
            For Each Heading As Single In {22.5F, 66.5F, 156.5F, 336.5F}
                For Each Point As Vector3 In {CType(Invoke(W.T, "LookAheadCarCrews", From, Heading, 25.0F), Vector3), CType(Invoke(W.T, "LookAhead", From, Heading, 25.0F), Vector3), W.T.LookBehindMayhem(From, Heading), W.T.LookAheadMayhem(From, Heading)}
                    Assert.True(Math.Abs(Point.X) + Math.Abs(Point.Y) > 1, "heading " & Heading & " moves the point")
                Next
            Next
        End Using
    End Sub

    <Fact>
    Public Sub MayhemCarFailuresSetTheEngineAndTheTankEitherWay()
        Using W As New ThugAtWar()
            Dim Car As Vehicle = AddCar(60)
            ' Off its wheels, the car's stuck gas pedal stops at once and sets no negative health.
            Car.isOnAllWheels = False
            ' Thirty random calls are sampled; engine and tank health must each come out both
            ' above and below zero at least once.
            Dim Engine As New List(Of Single), Tank As New List(Of Single)
            For I As Integer = 1 To 30
                W.T.MayhemCreateRandomCarFailures(Car)
                Engine.Add(Car.EngineHealth)
                Tank.Add(Car.PetrolTankHealth)
            Next
            For Each Healths As List(Of Single) In {Engine, Tank}
                Assert.Contains(Healths, Function(H) H > 0)
                Assert.Contains(Healths, Function(H) H < 0)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub MetaObjectsTrackByReferenceAndReleaseDeadDistantAndOrphaned()
        Using W As New ThugAtWar()
            ' A standalone collection, apart from the logic's Meta, so the counts below include
            ' only what this test puts in.
            Dim O As New ThugLogic._MetaObjects._Objects(W.T, W.PS)
            Dim Near As Ped = AddCivilian(30), Dead As Ped = AddCivilian(30), Far As Ped = AddCivilian(500), Orphan As Ped = AddCivilian(30)
            ' Twin has Near's model and position but is a separate object. Contains must be False,
            ' so tracking is by reference.
            Dim Twin As New Ped(Near.Model, Near.Position)
            Dim FarCar As Vehicle = AddCar(500, WithDriver:=False)
            For Each P As Ped In {Near, Dead, Far, Orphan}
                O.Put(P, True, BlipColor.White)
            Next
            O.Put(FarCar, True, BlipColor.White)
            Assert.True(O.Contains(Near))
            Assert.False(O.Contains(Twin))
            Assert.True(O.Contains(FarCar))

            ' A released dead ped must keep existing, have its blip turned LightBlue, be no longer
            ' tracked and no longer needed.
            Dead.Die()
            O.ReleaseDeads()
            Assert.Equal(BlipColor.LightBlue, CType(Dead.Metadata.Blip, Blip).Color)
            Assert.True(Dead.Exists)
            Assert.False(O.Contains(Dead))
            Assert.False(Dead.isNeeded)

            ' Entities beyond 100 are deleted, the far car included. Near and Orphan remain,
            ' giving a Total of 2.
            O.ReleaseDistant(100)
            Assert.False(Far.Exists)
            Assert.False(FarCar.Exists)
            Assert.True(Near.Exists)
            Assert.Equal(2, O.Total)

            ' Orphan is deleted outside the collection. RebuildBlips must remove its blip and
            ' leave two blips counted.
            Orphan.Delete()
            O.RebuildBlips()
            Assert.False(CType(Orphan.Metadata.Blip, Blip).Exists)
            Assert.Equal(2, O.TotalBlips)

            ' ClearAll must delete tracked entities and their blips, leaving both counts at zero.
            O.ClearAll()
            Assert.False(Near.Exists)
            Assert.False(CType(Near.Metadata.Blip, Blip).Exists)
            Assert.Equal(0, O.Total + O.TotalBlips)
        End Using
    End Sub

    <Fact>
    Public Sub WarTickClampsItsLimitsAndHoldsBackWithoutControlOrInclude()
        ' The limits are set outside the range the tick allows; MaxMayhemPerTick=0 is the lower
        ' case.
        Using W As New ThugAtWar("Thug.MaxCarCrews=9", "Thug.MaxStreetThugCanExist=33", "Thug.MaxMayhemTotalActiveAllowed=13", "Thug.MaxMayhemPerTick=0", "Thug.UseFileLog=True")
            For I As Integer = 1 To 4
                AddCivilian(50 + 5 * I)
            Next
            ' Without player control, a tick makes no street thugs and does not touch the limits,
            ' so MaxCarCrews stays at 9.
            World.ThePlayer.CanControlCharacter = False
            Invoke(W.T, "WarTick")
            Assert.Equal(0, W.T.Meta.StreetThugs.Objects.TotalPeds)
            Assert.Equal(9, W.PS.MaxCarCrews)
            World.ThePlayer.CanControlCharacter = True
            Invoke(W.T, "WarTick")
            ' With control, 9 becomes 8, 33 becomes 32, 13 becomes 12, and 0 becomes 1.
            Assert.Equal({8, 32, 12, 1}, {W.PS.MaxCarCrews, W.PS.MaxStreetThugCanExist, W.PS.MaxMayhemTotalActiveAllowed, W.PS.MaxMayhemPerTick})
            ' Only the tick with control counts.
            Assert.Equal(1, CInt(Member(W.T, "TotalWarTicksDone")))
            ' With Include off, a tick pushes Interval to 999999 and is not counted.
            W.PS.Include = False
            Invoke(W.T, "WarTick")
            Assert.Equal(999999, W.T.Interval)
            Assert.Equal(1, CInt(Member(W.T, "TotalWarTicksDone")))
        End Using
    End Sub

    <Fact>
    Public Sub PlayerTickCapsTheWantedLevelRepairsTheCarAndTheTimerStopsWithoutSettings()
        ResetShared()
        ' The auto-repair threshold is 500, the wanted level is capped at 2, and the motor is
        ' fixed even when the body is healthy.
        Game.InstallFolder = NewGameFolder("Player.MaxWantedLevel=2", "Player.AutoRepairVehicle=True", "Player.AutoRepairThreshold=500", "Player.AutoRepairForceIfBurningMotor=True", "Player.HighSpeedRefresh=True")
        Dim P As New PlayerLogic
        SyncLock ScriptLocking.ToggleSync
            ScriptLocking.mIsAmbientWarActive = True
        End SyncLock
        P.ExternalToggleAmbientWars = True
        Dim PS As PlayerSettings = CType(Member(P, "PS"), PlayerSettings)
        Dim Car As Vehicle = AddCar(5, WithDriver:=False)
        World.ThePlayer.Character.WarpIntoVehicle(Car, VehicleSeat.Driver)

        ' A wanted level of 4 is cut to the cap of 2. Car health of 600, above the threshold, is
        ' left alone.
        World.ThePlayer.WantedLevel = 4
        Car.Health = 600
        Invoke(P, "PlayerTick")
        Assert.Equal(2, World.ThePlayer.WantedLevel)
        Assert.Equal(600, Car.Health)
        ' At 300, below the threshold, the car is restored to 1000.
        Car.Health = 300
        Invoke(P, "PlayerTick")
        Assert.Equal(1000, Car.Health)
        ' Health of 900 would not trigger a repair, but the negative engine health forces one.
        Car.Health = 900 : Car.EngineHealth = -1
        Invoke(P, "PlayerTick")
        Assert.Equal(1000.0F, Car.EngineHealth)
        PS.ClearWantedLevelOnTick = True
        Invoke(P, "PlayerTick")
        Assert.Equal(0, World.ThePlayer.WantedLevel)

        ' HighSpeedRefresh=True made the timer. Removing PS and firing its tick must clear the
        ' timer.
        Assert.NotNull(P.Timer_RefreshHighSpeed)
        SetMember(P, "PS", Nothing)
        P.Handler_Timer_RefreshHighSpeed_Tick(Nothing, EventArgs.Empty)
        Assert.Null(P.Timer_RefreshHighSpeed)
        ' Stops the player logger left running by the ticks.
        P.PL.Stop()
        ResetShared()
    End Sub

    <Fact>
    Public Sub LoggersWriteHeaderLinesFooterAndTheThunkerStartsAFreshFile()
        Dim Folder As String = NewGameFolder()
        Dim TL As New GenericSettingsBase.ThugLogger
        TL.Start(Folder, 10, 3)
        For I As Integer = 1 To 5
            TL.Log("line " & I)
            Threading.Thread.Sleep(30)
        Next
        TL.Stop()
        Dim ThugLog As String = Path.Combine(Folder, "AmbientWars.ThugLogic.Log")
        ' Writes finish on their own schedule, so the test waits for the footer before reading.
        Eventually(Function() File.ReadAllText(ThugLog).Contains("- Shutting down."), "the thug log's footer")
        Dim Text As String = File.ReadAllText(ThugLog)
        Assert.Contains("- File Cleared for performance based on thunk 3", Text)
        Assert.DoesNotContain("line 1", Text)
        Assert.Contains("line 4" & Environment.NewLine & "line 5", Text)

        Dim PL As New GenericSettingsBase.PlayerLogger
        PL.Start(Folder)
        PL.Log("a player line")
        Threading.Thread.Sleep(700)
        PL.Stop()
        Dim PlayerLog As String = Path.Combine(Folder, "AmbientWars.PlayerLogic.Log")
        Eventually(Function() File.ReadAllText(PlayerLog).Contains("- Shutting down."), "the player log's footer")
        Dim Lines As String() = File.ReadAllLines(PlayerLog)
        ' The header and each message end the line, with " - " before the message text.
        Assert.Contains(Lines, Function(L) L.EndsWith("- Starting up."))
        Assert.Contains(Lines, Function(L) L.EndsWith(" - a player line"))
    End Sub

End Class
