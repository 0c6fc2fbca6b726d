Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports GTA
Imports Xunit

''' <summary>
''' One test a job of shared/JOBS.md, through the scripts as the host starts them: keys pressed,
''' ticks let run, the result read from the world, the screen and the logs.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' Setting lines that turn the three thug features off; tests about the player, the spawner,
    ''' the logs or the toggles add their own lines after these.
    ''' </summary>
    Private Shared ReadOnly NoThugs As String() = {"Thug.UseCarCrews=False", "Thug.UseStreetThugs=False", "Thug.UseExtraMayhem=False"}

    <Fact>
    Public Sub Job01_LoadBindsTheHotkeysAndReportsAMissingHotkeyLine()
        ' Assert.Equal compares the arrays in order, and BoundKeys lists bindings in the order
        ' BindKey added them, so each script must bind its keys, modifiers included, in exactly
        ' this order.
        Using S As New Session()
            Assert.Equal({Keys.F9}, S.Tog.BoundKeys)
            Assert.Equal({Keys.F9, Keys.C Or Keys.Alt, Keys.A Or Keys.Control}, S.PlayerScript.BoundKeys)
            Assert.Equal({Keys.F9, Keys.S Or Keys.Control}, S.Thug.BoundKeys)
        End Using
        ' The callback rewrites AmbientWars.ini without its first line before the scripts start;
        ' the test then expects none of the three scripts to bind any key.
        Using S As New Session(Sub(Folder) File.WriteAllLines(ScriptFile(Folder, "AmbientWars.ini"), File.ReadAllLines(ScriptFile(Folder, "AmbientWars.ini")).Skip(1)))
            Assert.Empty(S.Tog.BoundKeys.Concat(S.PlayerScript.BoundKeys).Concat(S.Thug.BoundKeys))
            ' StartsWith leaves the rest of each message free; one such line is expected from each
            ' of the three script constructors.
            Assert.Contains(ShownLines(), Function(L) L.StartsWith("[screen] [E] - AmbientWars.ThugLogic.New()   Failed to get a valid HotKey"))
            Assert.Contains(ShownLines(), Function(L) L.StartsWith("[screen] [E] - AmbientWars.PlayerLogic.New()   Failed to get a valid HotKey"))
            Assert.Contains(ShownLines(), Function(L) L.StartsWith("[screen] [E] - AmbientWars.TogSync.New()   Failed to get a valid HotKey"))
        End Using
    End Sub

    <Fact>
    Public Sub Job02_WarOnStartsThePlayerAndTheThugs()
        ' With the thug features off, the war start is checked only against the player settings
        ' and the thug script's own setup.
        Using S As New Session(NoThugs.Concat({"Player.Health=150", "Player.Armor=120", "Player.Invulnerable=True", "Player.InvulnerableFromBullets=True", "Player.HighSpeedRefresh=True", "Player.HighSpeedRefreshRate=100", "Thug.DropsWeaponsOnDeath=False"}).ToArray)
            S.WarOn()
            Assert.Equal(150, S.Player.Health)
            Assert.Equal(120, S.Player.Armor)
            Assert.True(World.ThePlayer.NeverGetsTired)
            Assert.Equal({True, False, False, False, False}, S.Player.Proofs)
            Assert.True(S.PlayerScript.Timer_RefreshHighSpeed.isRunning)
            Assert.Equal(200, S.PlayerScript.Interval)
            Assert.Equal(3.0F, World.PedDensity)
            ' DeadPedsDropWeapons holds whatever was last passed to SET_DEAD_PEDS_DROP_WEAPONS,
            ' Nothing if it was never called; DropsWeaponsOnDeath=False must arrive there as 0.
            Assert.Equal(0, CInt(GTA.Native.Function.DeadPedsDropWeapons))
            ' Member reads a member of the thug script by its name; both lists are compared in
            ' order with what the session's setting files give.
            Assert.Equal({"M_Y_GANGELS_01", "M_Y_GRUS_LO_01"}, CType(Member(S.Thug, "ThugModelList"), ArrayList).ToArray)
            Assert.Equal({"BUS", "PCJ"}, CType(Member(S.Thug, "PS"), WarTools.ThugSettings).CrewCarExclusionList.ToArray)
            Assert.True(CType(Member(S.Thug, "MetaGarbageCollectionTimer"), GTA.Timer).isRunning)
            Assert.Equal(300, S.Thug.Interval)
            Assert.Contains("[screen] The War is starting...", ShownLines())
            Assert.True(File.Exists(ScriptFile(S.Folder, "AmbientWars.ThugLogic.Log")))
        End Using
    End Sub

    <Fact>
    Public Sub Job03_CarCrewsTakeOverPassingCars()
        Using S As New Session("Thug.UseStreetThugs=False", "Thug.UseExtraMayhem=False", "Thug.MaxCarCrews=2")
            ' The cars are placed before WarOn so they are there from the war's first tick; the
            ' bus and the car added with 20 must still exist at the end, so neither may be taken
            ' over.
            Dim Bus As Vehicle = AddCar(70, "BUS")
            Dim TooClose As Vehicle = AddCar(20)
            ' Enumerable.Range(1, 4) gives 65, 80, 95 and 110 as AddCar's first argument.
            Dim Cars As Vehicle() = Enumerable.Range(1, 4).Select(Function(I) AddCar(50 + 15 * I)).ToArray
            S.WarOn()
            Eventually(Function() S.Thug.Meta.CarCrews.TotalCrews = 2, "two crews", 20)
            ' Waiting a second after the count first reaches two lets any third crew appear, so
            ' the asserts below test the MaxCarCrews=2 cap rather than a passing moment.
            Thread.Sleep(1000)
            ' Holding ThugLogic.MetaSync keeps the crew lists still while they are read, as long
            ' as the thug script changes them only under the same lock.
            SyncLock ThugLogic.MetaSync
                Dim Crews As List(Of CarCrew) = S.Thug.Meta.CarCrews.mCrews
                Assert.Equal(2, Crews.Count)
                For Each Crew As CarCrew In Crews
                    Assert.Same(Crew.Leader, Crew.Car.GetPedOnSeat(VehicleSeat.Driver))
                    ' No crew drives one of the four added cars, yet two of them are gone by the
                    ' end: a take-over is expected to delete the passing car and put the crew in a
                    ' car of its own.
                    Assert.DoesNotContain(Crew.Car, Cars)
                    ' Four members each; the members after the first carry white blips and are on
                    ' a killing spree, while the leader's blip is cyan.
                    Assert.Equal(4, Crew.Group2.Count)
                    Assert.All(Crew.Group2, Sub(P)
                                                Assert.Same(Crew.Car, P.CurrentVehicle)
                                                Assert.NotEqual(Weapon.Unarmed, P.Weapons.Current)
                                                Assert.Equal(RelationshipGroup.Criminal, P.RelationshipGroup)
                                                ' Hate toward group 19, the group that Job04 expects
                                                ' street thugs to be in.
                                                Assert.Equal(Relationship.Hate, P.Relationships(19))
                                            End Sub)
                    Assert.Equal(BlipColor.DarkGray, CType(Crew.Car.Metadata.Blip, Blip).Color)
                    Assert.Equal(BlipColor.Cyan, CType(Crew.Leader.Metadata.Blip, Blip).Color)
                    Assert.All(Crew.Group2.Skip(1), Sub(P) Assert.Equal(BlipColor.White, CType(P.Metadata.Blip, Blip).Color))
                    Assert.All(Crew.Group2.Skip(1), Sub(P) Assert.True(P.isOnKillingSpree))
                Next
            End SyncLock
            Assert.True(Bus.Exists AndAlso TooClose.Exists)
            ' Two cars gone for two crews, matching MaxCarCrews=2.
            Assert.Equal(2, Cars.Count(Function(C) Not C.Exists))
        End Using
    End Sub

    <Fact>
    Public Sub Job04_StreetThugsReplaceCiviliansOnFoot()
        Using S As New Session("Thug.UseCarCrews=False", "Thug.UseExtraMayhem=False", "Thug.MaxStreetThugCanExist=2")
            ' Civilians of one model are added with 50, 55, 60, 65 and 70; the one added with 10
            ' must remain a civilian.
            Dim Civs As Ped() = Enumerable.Range(1, 5).Select(Function(I) AddCivilian(45 + 5 * I, "F_Y_SHOPPER")).ToArray
            Dim Close As Ped = AddCivilian(10)
            S.WarOn()
            Eventually(Function() S.Thug.Meta.StreetThugs.Objects.TotalPeds = 2, "two street thugs")
            ' The extra second gives the scripts room to exceed the cap of two if it did not hold.
            Thread.Sleep(1000)
            SyncLock ThugLogic.MetaSync
                Dim Thugs As List(Of Ped) = S.Thug.Meta.StreetThugs.Objects.mPeds
                Assert.Equal(2, Thugs.Count)
                Assert.All(Thugs, Sub(T)
                                      ' Every added civilian is F_Y_SHOPPER, so a thug is expected
                                      ' to keep the model of the civilian it replaced.
                                      Assert.Equal("F_Y_SHOPPER", T.Model.Name)
                                      Assert.True(T.isOnKillingSpree)
                                      Assert.Equal(19, CInt(T.RelationshipGroup))
                                      Assert.NotEqual(Weapon.Unarmed, T.Weapons.Current)
                                      Assert.Equal(CType(6, BlipColor), CType(T.Metadata.Blip, Blip).Color)
                                      Assert.True(T.Position.DistanceTo(S.Player.Position) >= 40)
                                  End Sub)
            End SyncLock
            ' Three of the five added civilians remain, so both thugs replaced added civilians.
            Assert.Equal(3, Civs.Count(Function(C) C.Exists))
            Assert.True(Close.Exists)
        End Using
    End Sub

    <Fact>
    Public Sub Job05_ExtraMayhemStrikesNearbyPedsAndCars()
        Using S As New Session("Thug.UseCarCrews=False", "Thug.UseStreetThugs=False", "Thug.MinDistanceExtraMayhem=20", "Thug.MaxDistanceExtraMayhem=60", "Thug.MaxMayhemTotalActiveAllowed=3", "Thug.MaxChanceExtraMayhem=2")
            ' Six civilians and six cars with 24, 28, 32, 36, 40 and 44, all inside the 20 to 60
            ' mayhem range set above.
            For I As Integer = 1 To 6
                AddCivilian(20 + 4 * I)
                AddCar(20 + 4 * I)
            Next
            S.WarOn()
            ' At least two objects must be struck; with MaxMayhemTotalActiveAllowed=3 the total
            ' must then stay between two and three.
            Eventually(Function() S.Thug.Meta.Mayhem.Objects.Total >= 2, "two mayhem objects", 20)
            SyncLock ThugLogic.MetaSync
                Dim Objects = S.Thug.Meta.Mayhem.Objects
                Assert.InRange(Objects.Total, 2, 3)
                ' Each struck ped must be dead, burning or on a killing spree, each struck car
                ' must have engine or petrol tank health below 1000, and each blip must be white
                ' or light blue.
                Assert.All(Objects.mPeds, Sub(P) Assert.True(P.isDead OrElse P.isOnFire OrElse P.isOnKillingSpree))
                Assert.All(Objects.mCars, Sub(C) Assert.True(C.EngineHealth < 1000 OrElse C.PetrolTankHealth < 1000))
                Assert.All(Objects.mBlips, Sub(B) Assert.Contains(B.Color, {BlipColor.White, BlipColor.LightBlue}))
            End SyncLock
        End Using
    End Sub

    <Fact>
    Public Sub Job06_UpkeepReleasesTheDeadAndDeletesWhatIsLeftBehind()
        ' Street thugs are kept within 100 of the player and crews within 150.
        Using S As New Session("Thug.UseExtraMayhem=False", "Thug.MaxStreetThugCanExist=2", "Thug.MaxCarCrews=1", "Thug.MaxStreetThugRetentionDistance=100", "Thug.MaxCarCrewRetentionDistance=150")
            WarWithTwoThugsAndACrew(S)
            ' The first listed thug is killed below and the second is left alive; both are taken
            ' before anything changes the list.
            Dim Dead As Ped = S.Thug.Meta.StreetThugs.Objects.mPeds(0)
            Dim Alive As Ped = S.Thug.Meta.StreetThugs.Objects.mPeds(1)
            Dim Crew As CarCrew = S.Thug.Meta.CarCrews.mCrews(0)
            Dim CrewCar As Vehicle = Crew.Car
            Dim CrewBlips As Blip() = Crew.Blips.ToArray
            ' At 125 the crew car lies beyond the street thug distance of 100 but inside the crew
            ' distance of 150, so it must survive the upkeep that releases the dead thug.
            CrewCar.Position = New Vector3(125, 0, 0)
            Dead.Die()
            ' A released thug keeps its blip, turned light blue, but leaves the street thug list.
            Eventually(Function() CType(Dead.Metadata.Blip, Blip).Color = BlipColor.LightBlue AndAlso Not S.Thug.Meta.StreetThugs.Objects.mPeds.Contains(Dead), "the dead thug released")
            ' Taking and dropping MetaSync at once waits out any pass the thug script is making
            ' under that lock, before the crew car is checked.
            SyncLock ThugLogic.MetaSync : End SyncLock
            Assert.True(CrewCar.Exists, "a crew 125 units away is kept within the crew distance")
            ' Moving the player to 1000 puts the crew car 875 away, far past 150, so the crew, its
            ' blips and the live thug must all be deleted.
            S.Player.Position = New Vector3(1000, 0, 0)
            ' Fresh cars give a new crew something to take over; the awaited crew must not be the
            ' old one.
            For I As Integer = 1 To 3
                AddCar(50 + 10 * I)
            Next
            Eventually(Function() Not Alive.Exists AndAlso Not CType(Alive.Metadata.Blip, Blip).Exists AndAlso Not Crew.Leader.Exists AndAlso Not CrewCar.Exists AndAlso CrewBlips.All(Function(B) Not B.Exists), "the thug and the crew left behind deleted")
            Eventually(Function() S.Thug.Meta.CarCrews.TotalCrews = 1 AndAlso S.Thug.Meta.CarCrews.mCrews(0) IsNot Crew, "a new crew near the player", 20)
        End Using
    End Sub

    ''' <summary>Civilians and cars around the player, then the war until two street thugs and a crew are out.</summary>
    Private Sub WarWithTwoThugsAndACrew(ByVal S As Session)
            ' Civilians added with 50 to 65 and cars with 60 to 90 give enough for two street
            ' thugs and one crew.
            For I As Integer = 1 To 4
                AddCivilian(45 + 5 * I)
                AddCar(50 + 10 * I)
            Next
            S.WarOn()
            Eventually(Function() S.Thug.Meta.StreetThugs.Objects.TotalPeds = 2 AndAlso S.Thug.Meta.CarCrews.TotalCrews = 1, "two thugs and a crew", 20)
    End Sub

    <Fact>
    Public Sub Job07_PlayerTickKeepsThePlayerGoing()
        Using S As New Session(NoThugs.Concat({"Player.RefreshArmorOnTick=True", "Player.RefreshArmorAmount=5", "Player.MaxWantedLevel=2", "Player.AutoRepairVehicle=True", "Player.AutoRepairThreshold=500",
                                               "Player.CanBeDraggedOutOfVehicle=False", "Player.WillFlyThroughWindscreen=False", "Player.InvulnerableCar=True", "Player.InvulnerableCarFromFire=True"}).ToArray)
            ' A car with no driver, so the player can take the driver's seat.
            Dim Car As Vehicle = AddCar(5, WithDriver:=False)
            S.Player.WarpIntoVehicle(Car, VehicleSeat.Driver)
            ' Ten Glock rounds; the tick is expected to raise the count above ten.
            S.Player.Weapons.Glock.Ammo = 10
            S.WarOn()
            ' The armor is read after WarOn, so a value WarOn itself sets is not taken for a
            ' refresh by the tick.
            Dim Armor As Integer = S.Player.Armor
            ' These are set after WarOn, so the tick and not the war's start must bring the wanted
            ' level down to 2 and repair the car: 300 is below the AutoRepairThreshold of 500, and
            ' the repaired car is expected at 1000.
            World.ThePlayer.WantedLevel = 5
            Car.Health = 300
            Eventually(Function() World.ThePlayer.WantedLevel = 2 AndAlso Car.Health = 1000 AndAlso S.Player.Armor > Armor AndAlso S.Player.Weapons.Glock.Ammo > 10, "the player tick")
            Assert.False(S.Player.CanBeDraggedOutOfVehicle)
            Assert.False(S.Player.WillFlyThroughWindscreen)
            Assert.Equal({False, True, False, False, False}, Car.Proofs)
        End Using
    End Sub

    <Fact>
    Public Sub Job08_WarOffClearsWhatTheWarMade()
        ' PedDensityNormal=2 is the density expected back after WarOff.
        Using S As New Session("Thug.UseExtraMayhem=False", "Thug.MaxStreetThugCanExist=2", "Thug.MaxCarCrews=1", "Thug.PedDensityNormal=2", "Player.HighSpeedRefresh=True", "Player.Invulnerable=True", "Player.InvulnerableFromFire=True")
            WarWithTwoThugsAndACrew(S)
            ' Gathered before WarOff, which is expected to delete each of them.
            Dim Made As New List(Of Entity)(S.Thug.Meta.StreetThugs.Objects.mPeds)
            Made.Add(S.Thug.Meta.CarCrews.mCrews(0).Car)
            Made.AddRange(S.Thug.Meta.CarCrews.mCrews(0).Group2)
            ' A wanted level of 3 gives WarOff something to reset to 0.
            World.ThePlayer.WantedLevel = 3
            S.WarOff()
            Assert.All(Made, Sub(E) Assert.False(E.Exists))
            Assert.Empty(World.AllBlips())
            Assert.Equal(2.0F, World.PedDensity)
            ' After WarOff the player is expected at health 100 and armor 50, with no proofs and
            ' no refresh timer, although HighSpeedRefresh and both invulnerability settings were
            ' on.
            Assert.Equal(100, S.Player.Health)
            Assert.Equal(50, S.Player.Armor)
            Assert.Equal(0, World.ThePlayer.WantedLevel)
            Assert.Equal(1.0F, Game.WantedMultiplier)
            Assert.Equal({False, False, False, False, False}, S.Player.Proofs)
            Assert.Null(S.PlayerScript.Timer_RefreshHighSpeed)
            Assert.Contains("[screen] The War is over...", ShownLines())
            ' The footer is expected some time after WarOff returns, hence Eventually.
            Eventually(Function() File.ReadAllText(ScriptFile(S.Folder, "AmbientWars.ThugLogic.Log")).Contains("Shutting down log"), "the log's footer")
        End Using
    End Sub

    <Fact>
    Public Sub Job09_CarSpawnerSpawnsTheClickedCar()
        ' With auto sorting off the entries keep the order they are read in, so index 1 is SULTAN
        ' and index 3 is ADMIRAL.
        Using S As New Session("Player.SpawnableCarsAutoSortList=False")
            Dim List As Forms.Listbox = OpenSpawner(S)
            Assert.Equal({"[SPORTS]", "SULTAN", "-", "ADMIRAL"}, List.Items.Cast(Of Forms.ListboxItem).Select(Function(I) I.DisplayText).ToArray)
            ' Clicking index 0, the bracketed header, must spawn nothing.
            List.ClickItem(0)
            Assert.Null(S.PlayerScript.LastSpawnCar)
            List.ClickItem(1)
            Eventually(Function() S.PlayerScript.form_carSelector Is Nothing, "the spawner to close")
            Dim First As Vehicle = S.Player.CurrentVehicle
            Assert.Equal("SULTAN", First.Model.Name)
            Assert.Equal(ColorIndex.BrightBluePoly, First.FeatureColor1)
            ' Spawning ADMIRAL is expected to delete the car spawned first.
            OpenSpawner(S).ClickItem(3)
            Eventually(Function() S.PlayerScript.form_carSelector Is Nothing, "the spawner to close")
            Assert.Equal("ADMIRAL", S.Player.CurrentVehicle.Model.Name)
            Assert.False(First.Exists)
            ' Without the list file, opening the spawner again must report trouble on screen.
            File.Delete(ScriptFile(S.Folder, "AmbientWarsSpawnableCarsListFile.txt"))
            S.Press(Keys.C Or Keys.Alt)
            Eventually(Function() ShownLines().Contains("[screen] Trouble in AmbientWarsGui() "), "the missing list reported")
        End Using
    End Sub

    ''' <summary>
    ''' Presses Alt+C and waits until the spawner form exists and is visible; Single throws unless
    ''' the form holds exactly one Listbox.
    ''' </summary>
    Private Function OpenSpawner(ByVal S As Session) As Forms.Listbox
        S.Press(Keys.C Or Keys.Alt)
        Eventually(Function() S.PlayerScript.form_carSelector IsNot Nothing AndAlso S.PlayerScript.form_carSelector.Visible, "the spawner's window")
        Return S.PlayerScript.form_carSelector.Controls.OfType(Of Forms.Listbox).Single
    End Function

    <Fact>
    Public Sub Job10_TurboBoostOnlyWhileTheWarIsOn()
        Using S As New Session(NoThugs)
            Dim Car As Vehicle = AddCar(5, WithDriver:=False)
            S.Player.WarpIntoVehicle(Car, VehicleSeat.Driver)
            Car.Speed = 10
            ' Before WarOn, Ctrl+A must leave the speed at 10; the half second gives the key time
            ' to be handled.
            S.Press(Keys.A Or Keys.Control)
            Thread.Sleep(500)
            Assert.Equal(10.0F, Car.Speed)
            S.WarOn()
            S.Press(Keys.A Or Keys.Control)
            ' After WarOn the same key must take the speed from 10 to exactly 210.
            Eventually(Function() Car.Speed = 210, "the boost")
        End Using
    End Sub

    <Fact>
    Public Sub Job11_ForceSaveOpensTheSaveMenu()
        Using S As New Session()
            ' The counter is read first, so the check asks for exactly one more opening of the
            ' save menu.
            Dim Before As Integer = Game.SaveMenuShown
            S.Press(Keys.S Or Keys.Control)
            Eventually(Function() Game.SaveMenuShown = Before + 1 AndAlso ShownLines().Contains("[screen] The save menu opened."), "the save menu")
        End Using
    End Sub

    <Fact>
    Public Sub Job12_LogsHaveHeaderLinesAndFooter()
        Using S As New Session(NoThugs.Concat({"Thug.UseFileLog=True", "Player.UseFileLog=True"}).ToArray)
            S.WarOn()
            S.WarOff()
            Dim ThugLog As String = ScriptFile(S.Folder, "AmbientWars.ThugLogic.Log")
            Dim PlayerLog As String = ScriptFile(S.Folder, "AmbientWars.PlayerLogic.Log")
            ' Both footers are awaited before the contents are read, so each log is complete when
            ' searched.
            Eventually(Function() File.ReadAllText(ThugLog).Contains("- Shutting down.") AndAlso File.ReadAllText(PlayerLog).Contains("- Shutting down."), "both footers")
            Dim Thug As String = File.ReadAllText(ThugLog)
            Assert.Contains("- Starting up.", Thug)
            Assert.Contains("ThugLogic.Include = True", Thug)
            Assert.Contains("ThugLogic.ToggleAmbientWar()   Got the sync object. Continue.", Thug)
            Assert.Contains("(ThugLogic) The War is Over.", Thug)
            Dim Player As String = File.ReadAllText(PlayerLog)
            Assert.Contains("- Starting up.", Player)
            Assert.Contains("PlayerLogic.Include = True", Player)
            Assert.Contains("PlayerLogic.ToggleAmbientWar()  AW ON - PlayerLogic (Included = True).", Player)
        End Using
    End Sub

    <Fact>
    Public Sub Job14_ExternalToggleRunsThePlayerToggle()
        Using S As New Session(NoThugs)
            ' The flag is set directly under ToggleSync, with no key pressed, so the script sees
            ' the war as on.
            SyncLock ScriptLocking.ToggleSync
                ScriptLocking.mIsAmbientWarActive = True
            End SyncLock
            ' Only reading the property matters: the asserts after it expect the getter alone to
            ' start the player side.
            Dim Unused As Boolean = S.PlayerScript.ExternalToggleAmbientWars
            Assert.True(World.ThePlayer.NeverGetsTired)
            Assert.NotNull(S.PlayerScript.PL)
            ' Clearing the flag, then assigning True, is expected to stop the player side: no
            ' tireless player, PL gone and armor back at 50.
            SyncLock ScriptLocking.ToggleSync
                ScriptLocking.mIsAmbientWarActive = False
            End SyncLock
            S.PlayerScript.ExternalToggleAmbientWars = True
            Assert.False(World.ThePlayer.NeverGetsTired)
            Assert.Null(S.PlayerScript.PL)
            Assert.Equal(50, S.Player.Armor)
            ' The thug side must also settle, with ThugLogic.Ready set and its PL cleared.
            Eventually(Function() ThugLogic.Ready AndAlso S.Thug.PL Is Nothing, "the thug side at rest")
        End Using
    End Sub

    <Fact>
    Public Sub Job15_AbortShowsOnScreenAndLogsWhenTheLogRuns()
        Using S As New Session(NoThugs.Concat({"Thug.UseFileLog=True"}).ToArray)
            ' Before the war, Abort must show its line on screen.
            S.Thug.Abort()
            Assert.Contains("[screen] Shadowed Abort....", ShownLines())
            ' With UseFileLog on and the war running, Abort writes its test line to the thug log,
            ' which is awaited after WarOff.
            S.WarOn()
            S.Thug.Abort()
            S.WarOff()
            Dim Log As String = ScriptFile(S.Folder, "AmbientWars.ThugLogic.Log")
            Eventually(Function() File.ReadAllText(Log).Contains("Abort() This is a test from Abort"), "the test line")
        End Using
    End Sub

End Class
