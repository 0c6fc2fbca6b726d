' Runs the periodic ambient-war spawn pass and arms the peds it creates. WarTick checks that
' settings (PS) and PL exist, takes two locks, and then runs three independent spawn stages: car
' crews, street thugs and extra mayhem. Each stage clamps its configured maximum, compares it with
' the live counts in Meta, and rolls a chance for each attempt. ArmThisThug clears a ped's
' weapons, asks GetRandomWeapon for a main weapon through a cascade of chance rolls, adds a random
' secondary weapon, and then selects the main one. Both WarTick and ArmThisThug use a static flag
' to refuse re-entry while a call is still running.
Imports System.Data.OleDb
Imports System.Math
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports AmbientWars.Common
Imports AmbientWars.ScriptLocking
Imports AmbientWars.CommonMath
Imports AmbientWars.DriveByWeapons
Imports AmbientWars.ThugLogic.WarTools
Partial Public Class ThugLogic
    Inherits Script

    ''' <summary>
    ''' Check for new Thugs to create and cleanup any dead ones. Standard OnTick limit to prevent new spawns while a mission cut scene is active.
    ''' </summary>
    Private Sub WarTick()
        ' Static locals keep their value across calls. The label and the re-entry flag are
        ' therefore shared by every WarTick call on this script instance.
        Static fn As String = "WarTick() "

        ' Set just before the locks are taken and cleared in the outer Finally. A WarTick that
        ' starts while another is still running, for example during one of the Wait calls below,
        ' returns at once instead of spawning a second time.
        Static InTick As Boolean = False
        ' Cheap precondition gate. It runs before any lock is taken, so a tick while the mod is
        ' not ready or no war is active costs almost nothing.
        Try
            If InTick Then Exit Sub
            If Not Ready Then Exit Sub
            If Not IsAmbientWarActive Then Exit Sub

            ' Check that these were created or exit.
            If PS Is Nothing Then Exit Sub
            If PL Is Nothing Then Exit Sub

        Catch ex As Exception
            ' PL is checked before LOG is called, so a failure here still prints to the screen
            ' even when PL has not been created yet.
            Print(fn, ex, False, 2000)
            If PL IsNot Nothing Then LOG(fn, ex)
        End Try

        Try

            ' Raised before the locks are taken. A re-entrant call that arrives while this tick
            ' waits on a lock also bails out at the InTick check.
            InTick = True

            ' The locks are always taken in this order: WarTickSync first, then MetaSync. Meta's
            ' live counts cannot then change under the spawn checks below. Any Wait inside this
            ' block keeps both locks held for its whole duration.
            SyncLock WarTickSync
                SyncLock MetaSync

                    If BUG Then LOG(fn & "Got Sync", False)

                    ' Exit Sub leaves both SyncLock blocks, which releases the locks, and still
                    ' runs the outer Finally, which clears InTick. The next tick therefore retries
                    ' normally.
                    If Not IsPlayerInControl() Then
                        LOGW(fn & "Forcing cleanup since the player can not control the AE. This MAY help prevent some crashes during mission cutscens.", True)
                        LOGW(fn & "Once the player can control the character again this should pass on next tick.", True)
                        Exit Sub
                    End If

                    If BUG Then LOG(fn & "*******************************************************", False)
                    If BUG Then LOG(fn & " War Tick Start:", False)
                    If BUG Then LOG(fn & "*******************************************************", False)
                    Try

                        If PS IsNot Nothing Then
                            If Not PS.Include Then
                                If BUG Then LOG(fn & "ThugLogic Included = False. Nothing to do. Bail.", False)
                                ' Script.Interval is in milliseconds, so 999999 pushes the next
                                ' tick about 16.7 minutes away and in effect parks the spawner.
                                ' Exit Try skips every stage but still runs the Finally logging
                                ' below.
                                Interval = 999999
                                Exit Try
                            End If
                        End If

                        ' Counts only ticks that reached the spawn stages. Ticks rejected by the
                        ' gates above are not counted.
                        TotalWarTicksDone += 1

                        If BUG Then
                            LOG(fn & "---------------------------------------", False)
                            LOG(fn & "Total WarTicks for this run: " & TotalWarTicksDone.ToString, False)
                            LOG(fn & "WarTick Rate: " & PS.WarTickRate.ToString, False)

                            ' An estimate of active time that assumes every tick ran at the
                            ' configured rate. For example, a WarTickRate of 5000 and 12 ticks
                            ' gives 60000 ms, shown as 00:01:00. Ticks that were skipped or
                            ' delayed by the Wait calls are not reflected.
                            Dim TS As New TimeSpan(0, 0, 0, 0, PS.WarTickRate * TotalWarTicksDone)
                            LOG(fn & "Total Time Active: " & TS.ToString, False)
                            LOG(fn & "---------------------------------------", False)
                            TS = Nothing
                        End If

                        If BUG Then
                            If PS.UseStreetThugs AndAlso BUG Then LOG(fn & "StreetThugs in the world: " & Meta.StreetThugs.Objects.TotalPeds.ToString, False)
                            If PS.UseCarCrews AndAlso BUG Then LOG(fn & "CarCrews in the world: " & Meta.CarCrews.Objects.TotalCars.ToString, False)
                            If PS.UseExtraMayhem AndAlso BUG Then LOG(fn & "Mayhem Objects in the workd: " & (Meta.Mayhem.Objects.TotalPeds + Meta.Mayhem.Objects.TotalCars).ToString, False)
                        End If

                        If BUG Then LOG(fn & "UseCarCrews = " & PS.UseCarCrews.ToString, False)
                        If PS.UseCarCrews Then

                            ' The clamp is written back into PS. While PS keeps the value, this
                            ' check fails on later ticks, so the warning appears only once instead
                            ' of every tick.
                            If PS.MaxCarCrews > 8 Then
                                LOGW(fn & "MaxCarCrews can not be greater than 8 and will be limited to 8. Current setting in the file is: " & PS.MaxCarCrews.ToString, True)
                                PS.MaxCarCrews = 8
                            End If

                            ' This first gate counts cars, but the per-attempt gate inside the
                            ' loop counts crews. Either count reaching MaxCarCrews stops new
                            ' crews. For example, with a cap of 8 and 8 cars present, nothing
                            ' runs; with 7, at least one attempt is allowed.
                            If Meta.CarCrews.Objects.TotalCars + 1 > PS.MaxCarCrews Then
                                If BUG Then LOG(fn & "Crews at Max (" & PS.MaxCarCrews.ToString & ") reached. Skipping.", False)
                            Else
                                ' MaxCarCrewsPerTick limits how many creation attempts this tick
                                ' can make. Each attempt still has to pass its own chance roll.
                                For a = 1 To PS.MaxCarCrewsPerTick
                                    If Meta.CarCrews.TotalCrews + 1 > PS.MaxCarCrews Then
                                        If BUG Then LOG(fn & "Crews at Max (" & PS.MaxCarCrews.ToString & ") reached. Skipping.", False)
                                        Exit For
                                    End If

                                    ' A roll of 1 counts as a hit. A larger
                                    ' MaxChanceCarCrewCreated makes a new crew rarer.
                                    If Rand.Next(1, PS.MaxChanceCarCrewCreated) = 1 Then
                                        If BUG Then LOG(fn & "MaxChanceCarCrewCreated Hit: Chance is 1 in " & PS.MaxChanceCarCrewCreated.ToString, False)

                                        CreateCarThugCrews()

                                        ' Pauses for ThrottleCodeFine after each crew is created,
                                        ' so several spawns in one tick are spread across frames.
                                        Wait(PS.ThrottleCodeFine)

                                    Else
                                        If BUG Then LOG(fn & "MaxChanceCarCrewCreated Missed: Chance is 1 in " & PS.MaxChanceCarCrewCreated.ToString, False)
                                    End If

                                Next

                            End If
                        End If

                        If BUG Then LOG(fn & "UseStreetThugs = " & PS.UseStreetThugs.ToString, False)
                        If PS.UseStreetThugs Then

                            ' Same write-back clamp as the car-crew cap: a file value above 32 is
                            ' corrected once, and later ticks see 32.
                            If PS.MaxStreetThugCanExist > 32 Then
                                LOGW(fn & "MaxStreetThugCanExist can not be greater than 32 and will be limited to 32. Current setting in the file is: " & PS.MaxStreetThugCanExist.ToString, True)
                                PS.MaxStreetThugCanExist = 32
                            End If

                            If Meta.StreetThugs.Objects.TotalPeds + 1 > PS.MaxStreetThugCanExist Then
                                If BUG Then LOG(fn & "Street Thugs at Max (" & PS.MaxStreetThugCanExist.ToString & ") reached. Skipping.", False)
                            Else
                                ' The loop's upper bound is the total cap, not a per-tick limit.
                                ' What actually stops creation is the TotalPeds recheck at the top
                                ' of each pass. For example, with a cap of 32 and 30 thugs alive,
                                ' at most 2 are created this tick, and fewer if rolls miss.
                                For a = 1 To PS.MaxStreetThugCanExist
                                    If Meta.StreetThugs.Objects.TotalPeds + 1 > PS.MaxStreetThugCanExist Then
                                        If BUG Then LOG(fn & "Street Thugs at Max (" & PS.MaxStreetThugCanExist.ToString & ") reached. Skipping.", False)
                                        Exit For
                                    End If
                                    If Rand.Next(1, PS.MaxChanceStreetThugCreated) = 1 Then
                                        If BUG Then LOG(fn & "MaxChanceStreetThugCreated Hit: Chance is 1 in " & PS.MaxChanceStreetThugCreated.ToString, False)

                                        ' The throttle wait runs only when a thug was actually
                                        ' created. A failed creation moves straight to the next
                                        ' attempt without pausing.
                                        If CreateStreetThug2() Then
                                            Wait(PS.ThrottleCodeFine)
                                        End If

                                    Else
                                        If BUG Then LOG(fn & "MaxChanceStreetThugCreated Missed: Chance is 1 in " & PS.MaxChanceStreetThugCreated.ToString, False)
                                    End If

                                Next

                            End If

                        End If

                        If BUG Then LOG(fn & "UseExtraMayhem = " & PS.UseExtraMayhem.ToString, False)

                        If PS.UseExtraMayhem Then
                            ' Floors the per-tick count at 1. This keeps the loop below from
                            ' having zero passes because of a zero or negative setting.
                            If PS.MaxMayhemPerTick < 1 Then PS.MaxMayhemPerTick = 1

                            If PS.MaxMayhemTotalActiveAllowed > 12 Then
                                LOGW(fn & "MaxMayhemTotalActiveAllowed can not be greater than 12 and will be limited to 12. Current setting in the file is: " & PS.MaxMayhemTotalActiveAllowed.ToString, True)
                                PS.MaxMayhemTotalActiveAllowed = 12
                            End If

                            ' For whole-number counts, Total + 1 > cap means the same as Total >=
                            ' cap, which is the test used inside the loop. With the cap of 12 and
                            ' 12 mayhem objects active, the stage is skipped entirely.
                            If Meta.Mayhem.Objects.Total + 1 > PS.MaxMayhemTotalActiveAllowed Then
                                If BUG Then LOG(fn & "Mayhem at Max (" & PS.MaxMayhemTotalActiveAllowed.ToString & ") reached. Skipping.", False)
                            Else

                                For i = 1 To PS.MaxMayhemPerTick
                                    ' Rechecked on every pass because each successful
                                    ' CreateExtraMayhem2 call raises Meta.Mayhem.Objects.Total.
                                    ' This keeps a multi-spawn tick from overshooting the cap.
                                    If Meta.Mayhem.Objects.Total >= PS.MaxMayhemTotalActiveAllowed Then

                                        If BUG Then LOG(fn & "Mayhem at Max (" & PS.MaxMayhemTotalActiveAllowed.ToString & ") reached. Skipping.", False)
                                        Exit For
                                    End If

                                    If Rand.Next(1, PS.MaxChanceExtraMayhem) = 1 Then
                                        If BUG Then LOG(fn & "MaxChanceExtraMayhem Hit: Chance is 1 in " & PS.MaxChanceExtraMayhem.ToString, False)
                                        ' Called with both flags False and no retry type. As with
                                        ' street thugs, the throttle wait happens only after a
                                        ' successful creation.
                                        If CreateExtraMayhem2(False, False, MayhemRetryTypes.None) Then
                                            Wait(PS.ThrottleCodeFine)
                                        End If
                                    Else
                                        If BUG Then LOG(fn & "MaxChanceExtraMayhem Missed: Chance is 1 in " & PS.MaxChanceExtraMayhem.ToString, False)
                                    End If

                                Next

                            End If

                        End If

                        ' Logs counts after the stages so the debug log shows each tick's change.
                        ' Car crews are counted by crew here but by car in the matching block
                        ' before the stages.
                        If BUG Then
                            If PS.UseStreetThugs AndAlso BUG Then LOG(fn & "StreetThugs in the world: " & Meta.StreetThugs.Objects.TotalPeds.ToString, False)
                            If PS.UseCarCrews AndAlso BUG Then LOG(fn & "CarCrews in the world: " & Meta.CarCrews.TotalCrews.ToString, False)
                            If PS.UseExtraMayhem AndAlso BUG Then LOG(fn & "Mayhem Objects in the workd: " & (Meta.Mayhem.Objects.TotalPeds + Meta.Mayhem.Objects.TotalCars).ToString, False)

                        End If
                    Catch ex As Exception
                        ' A failure in any stage is logged, and the remaining stages of this tick
                        ' are skipped. The Finally still writes the end banner, and the locks are
                        ' released normally.
                        LOG(fn, ex)
                    Finally
                        If BUG Then LOG(fn & "*******************************************************", False)
                        If BUG Then LOG(fn & " War Tick End:", False)
                        If BUG Then LOG(fn & "*******************************************************", False)

                    End Try

                    If BUG Then LOG(fn & "Releasing Sync", False)
                End SyncLock
            End SyncLock

        Catch ex As Exception
            LOG(fn, ex)
            Print(fn, ex, False, 2000)

        Finally
            ' Always runs, even after an exception or an early Exit Sub inside the locks, so a
            ' failed tick never blocks later ones.
            InTick = False
            If BUG Then LOG(fn & "Completed.", False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns a random allowed weapon for a thug.
    ''' </summary>
    ''' <remarks></remarks>
    Private Function GetRandomWeapon() As Weapon
        Static fn As String = "GetRandomWeapon()   "

        ' The value returned only when an exception is caught, for example if PS is Nothing and
        ' the With block cannot read its settings.
        Dim defaultw As GTA.Weapon = Weapon.SMG_Uzi
        Dim tempWeapon As Weapon

        Try

            With PS

                ' Each roll is independent and checked in a fixed order, and the first hit wins.
                ' Earlier weapons therefore have priority. For example, if both the AK47 roll and
                ' the M4 roll hit half the time, the M4 is chosen on only a quarter of calls,
                ' because the AK47 must miss first. Weapons late in the chain are much rarer than
                ' their own setting suggests.
                If Rand.Next(1, .WeaponMaxChanceAssaultRifle_AK47) = 1 Then
                    tempWeapon = Weapon.Rifle_AK47

                ElseIf Rand.Next(1, .WeaponMaxChanceAssaultRifle_M4) = 1 Then
                    tempWeapon = Weapon.Rifle_M4

                ElseIf Rand.Next(1, .WeaponMaxChanceBarettaShotgun) = 1 Then
                    tempWeapon = Weapon.Shotgun_Baretta

                ElseIf Rand.Next(1, .WeaponMaxChanceBaseballBat) = 1 Then
                    tempWeapon = Weapon.Melee_BaseballBat

                ElseIf Rand.Next(1, .WeaponMaxChanceBasicShotgun) = 1 Then
                    tempWeapon = Weapon.Shotgun_Basic

                ElseIf Rand.Next(1, .WeaponMaxChanceBasicSniperRifle) = 1 Then
                    tempWeapon = Weapon.SniperRifle_Basic

                ElseIf Rand.Next(1, .WeaponMaxChanceDesertEagle) = 1 Then
                    tempWeapon = Weapon.Handgun_DesertEagle

                ElseIf Rand.Next(1, .WeaponMaxChanceGlock) = 1 Then
                    tempWeapon = Weapon.Handgun_Glock

                ElseIf Rand.Next(1, .WeaponMaxChanceGrenades) = 1 Then
                    tempWeapon = Weapon.Thrown_Grenade

                ElseIf Rand.Next(1, .WeaponMaxChanceKnife) = 1 Then
                    tempWeapon = Weapon.Melee_Knife

                ElseIf Rand.Next(1, .WeaponMaxChanceMolotovCocktails) = 1 Then
                    tempWeapon = Weapon.Thrown_Molotov

                ElseIf Rand.Next(1, .WeaponMaxChanceMP5) = 1 Then
                    tempWeapon = Weapon.SMG_MP5

                ElseIf Rand.Next(1, .WeaponMaxChanceRocketLauncher) = 1 Then
                    tempWeapon = Weapon.Heavy_RocketLauncher

                ElseIf Rand.Next(1, .WeaponMaxChanceSniperRifle_M40A1) = 1 Then
                    tempWeapon = Weapon.SniperRifle_M40A1

                ElseIf Rand.Next(1, .WeaponMaxChanceUzi) = 1 Then
                    tempWeapon = Weapon.SMG_Uzi

                Else
                    ' Reached only when every roll misses. The Uzi is both the last roll and this
                    ' fallback, so it is the weapon most likely to be returned.
                    If PS.ShowDebug OrElse PS.UseFileLog Then CON(fn & "No weapons hit their chance. Returning an Uzi.", False)
                    Return Weapon.SMG_Uzi
                End If

            End With

        Catch ex As Exception
            CONF("[E] - " & fn & ex.Message)
            Return defaultw
        Finally

        End Try

        ' Every branch of the chain that does not return directly assigns tempWeapon, so it always
        ' holds the chosen weapon when this line runs.
        Return tempWeapon

    End Function

    ''' <summary>
    ''' Gives a thug a weapon, using the random weapon routine.
    ''' </summary>
    ''' <param name="Thug">The Thug Ped to arm.</param>
    ''' <remarks></remarks>
    Protected Friend Function ArmThisThug(ByRef Thug As Ped, _
                                          Optional ByVal AmmoOverride As Integer = -1, _
                                          Optional ByVal TestDriveByWeaponChance As Boolean = False) As Weapon
        ' Re-entry guard. A nested call made while this one is running gets a baseball bat
        ' straight away and does not touch the ped.
        Static InSub As Boolean = False

        If InSub Then Return Weapon.Melee_BaseballBat

        Static fn As String = "ArmTheThug()   "

        Dim cf As String = ""
        ' The default result. It is returned unchanged when the ped does not exist, because
        ' nothing is armed in that case.
        Dim Result As Weapon = Weapon.Melee_BaseballBat

        Try
            InSub = True


            ' cf records the step being run, so the catch block can report where an exception
            ' happened.
            cf = "If Exists(Thug) Then"
            If PS.UseFileLog Then CON(fn & cf, False)
            If Exists(Thug) Then

                ' Clears the existing loadout first, so the ped ends up with only the secondary
                ' weapon and the main weapon granted below.
                If Exists(Thug) Then Thug.Weapons.RemoveAll()

                cf = "Dim W As GTA.Weapon = GetRandomWeapon()"
                If PS.UseFileLog Then CON(fn & cf, False)
                ' The main weapon comes from the chance cascade in GetRandomWeapon. Its ammo is
                ' chosen next and applied in the Select Case further down.
                Dim w As Weapon = GetRandomWeapon()

                'Set ammo based on the user defined min/max in the file.
                Dim MyAmmo As Integer = Rand.Next(PS.AmmoMin, PS.AmmoMax)

                'If we got a directly passerd ammo amount, override our previously set minmax ammo amoung.
                If AmmoOverride > -1 Then
                    If PS.UseFileLog Then CON(fn & "AmmoOverride specified. Likely a crew thug.", False)
                    MyAmmo = AmmoOverride
                Else
                    If PS.UseFileLog Then CON(fn & "No AmmoOverride. Likely a stree thug.", False)
                End If

                If PS.UseFileLog Then CON(fn & "Ammo = " & MyAmmo.ToString, False)

                If PS.ShowDebug OrElse PS.UseFileLog Then CON(fn & "Thug gets weapon " & w.ToString & ", with ammo amount " & MyAmmo.ToString, False)

                'Give the thug an extra DriveBy weapon if a test passes with a chance set in the file.
                If TestDriveByWeaponChance AndAlso Rand.Next(1, PS.MaxChanceCrewMemberHasDriveByWeapon) = 1 Then
                    ' The secondary weapon is granted before the main one. The main weapon's
                    ' Select call below then makes the main weapon the one in hand. If both are
                    ' the same type, such as an Uzi twice, the main weapon's MyAmmo overwrites the
                    ' AmmoMax set here.
                    Select Case Rand.Next(1, 6)
                        Case 1 : Thug.Weapons.Uzi.Ammo = PS.AmmoMax
                        Case 2 : Thug.Weapons.DesertEagle.Ammo = PS.AmmoMax
                        Case 3 : Thug.Weapons.MolotovCocktails.Ammo = PS.AmmoMax
                        Case 4 : Thug.Weapons.Glock.Ammo = PS.AmmoMax
                        Case 5 : Thug.Weapons.Grenades.Ammo = PS.AmmoMax
                    End Select
                Else
                    Select Case Rand.Next(1, 5)
                        Case 1 : Thug.Weapons.Uzi.Ammo = PS.AmmoMax
                        Case 2 : Thug.Weapons.DesertEagle.Ammo = PS.AmmoMax
                        Case 3 : Thug.Weapons.MolotovCocktails.Ammo = PS.AmmoMax
                        Case 4 : Thug.Weapons.Glock.Ammo = PS.AmmoMax
                    End Select
                End If

                ' Each case sets the main weapon's ammo and then selects it. Existence is
                ' rechecked before every call in case the ped is removed partway through. Result
                ' is still set to the chosen weapon even if the ped vanished between those checks.
                Select Case w

                    Case Weapon.Handgun_DesertEagle
                        cf = "Case Weapon.Handgun_DesertEagle"
                        If PS.UseFileLog Then CON(fn & cf, False)
                        If Exists(Thug) Then Thug.Weapons.DesertEagle.Ammo = MyAmmo
                        If Exists(Thug) Then Thug.Weapons.DesertEagle.Select()
                        Result = Weapon.Handgun_DesertEagle

                    Case Weapon.Handgun_Glock
                        cf = "Case Weapon.Handgun_Glock"
                        If PS.UseFileLog Then CON(fn & cf, False)
                        If Exists(Thug) Then Thug.Weapons.Glock.Ammo = MyAmmo
                        If Exists(Thug) Then Thug.Weapons.Glock.Select()
                        Result = Weapon.Handgun_Glock

                    Case Weapon.Heavy_RocketLauncher
                        cf = "Case Weapon.Heavy_RocketLauncher"
                        If PS.UseFileLog Then CON(fn & cf, False)
                        If Exists(Thug) Then Thug.Weapons.RocketLauncher.Ammo = MyAmmo
                        If Exists(Thug) Then Thug.Weapons.RocketLauncher.Select()
                        Result = Weapon.Heavy_RocketLauncher

                    Case Weapon.Melee_BaseballBat
                        cf = "Case Weapon.Melee_BaseballBat"
                        If PS.UseFileLog Then CON(fn & cf, False)
                        ' Melee weapons get a fixed ammo of 1 instead of MyAmmo, which is enough
                        ' to give the item to the ped.
                        If Exists(Thug) Then Thug.Weapons.BaseballBat.Ammo = 1
                        If Exists(Thug) Then Thug.Weapons.BaseballBat.Select()
                        Result = Weapon.Melee_BaseballBat

                    Case Weapon.Melee_Knife
                        cf = "Case Weapon.Melee_Knife"
                        If PS.UseFileLog Then CON(fn & cf, False)
                        If Exists(Thug) Then Thug.Weapons.Knife.Ammo = 1
                        If Exists(Thug) Then Thug.Weapons.Knife.Select()
                        Result = Weapon.Melee_Knife

                    Case Weapon.Rifle_AK47
                        cf = "Case Weapon.Rifle_AK47"
                        If PS.UseFileLog Then CON(fn & cf, False)
                        If Exists(Thug) Then Thug.Weapons.AssaultRifle_AK47.Ammo = MyAmmo
                        If Exists(Thug) Then Thug.Weapons.AssaultRifle_AK47.Select()
                        Result = Weapon.Rifle_AK47

                    Case Weapon.Rifle_M4
                        cf = "Case Weapon.Rifle_M4"
                        If PS.UseFileLog Then CON(fn & cf, False)
                        If Exists(Thug) Then Thug.Weapons.AssaultRifle_M4.Ammo = MyAmmo
                        If Exists(Thug) Then Thug.Weapons.AssaultRifle_M4.Select()
                        Result = Weapon.Rifle_M4


                    Case Weapon.Shotgun_Baretta
                        cf = "Case Weapon.Shotgun_Baretta"
                        If PS.UseFileLog Then CON(fn & cf, False)
                        If Exists(Thug) Then Thug.Weapons.BarettaShotgun.Ammo = MyAmmo
                        If Exists(Thug) Then Thug.Weapons.BarettaShotgun.Select()
                        Result = Weapon.Shotgun_Baretta

                    Case Weapon.Shotgun_Basic
                        cf = "Case Weapon.Shotgun_Basic"
                        If PS.UseFileLog Then CON(fn & cf, False)
                        If Exists(Thug) Then Thug.Weapons.BasicShotgun.Ammo = MyAmmo
                        If Exists(Thug) Then Thug.Weapons.BasicShotgun.Select()
                        Result = Weapon.Shotgun_Basic

                    Case Weapon.SMG_MP5
                        cf = "Case Weapon.SMG_MP5"
                        If PS.UseFileLog Then CON(fn & cf, False)
                        If Exists(Thug) Then Thug.Weapons.MP5.Ammo = MyAmmo
                        If Exists(Thug) Then Thug.Weapons.MP5.Select()
                        Result = Weapon.SMG_MP5

                    Case Weapon.SMG_Uzi
                        cf = "Case Weapon.SMG_Uzi"
                        If PS.UseFileLog Then CON(fn & cf, False)
                        If Exists(Thug) Then Thug.Weapons.Uzi.Ammo = MyAmmo
                        If Exists(Thug) Then Thug.Weapons.Uzi.Select()
                        Result = Weapon.SMG_Uzi

                    Case Weapon.SniperRifle_Basic
                        cf = "Case Weapon.SniperRifle_Basic"
                        If PS.UseFileLog Then CON(fn & cf, False)
                        If Exists(Thug) Then Thug.Weapons.BasicSniperRifle.Ammo = MyAmmo
                        If Exists(Thug) Then Thug.Weapons.BasicSniperRifle.Select()
                        Result = Weapon.SniperRifle_Basic

                    Case Weapon.SniperRifle_M40A1
                        cf = "Case Weapon.SniperRifle_M40A1"
                        If PS.UseFileLog Then CON(fn & cf, False)
                        If Exists(Thug) Then Thug.Weapons.SniperRifle_M40A1.Ammo = MyAmmo
                        If Exists(Thug) Then Thug.Weapons.SniperRifle_M40A1.Select()
                        Result = Weapon.SniperRifle_M40A1

                    Case Weapon.Thrown_Grenade
                        cf = "Case Weapon.Thrown_Grenade"
                        If PS.UseFileLog Then CON(fn & cf, False)
                        If Exists(Thug) Then Thug.Weapons.Grenades.Ammo = MyAmmo
                        If Exists(Thug) Then Thug.Weapons.Grenades.Select()
                        Result = Weapon.Thrown_Grenade

                    Case Weapon.Thrown_Molotov
                        cf = "Case Weapon.Thrown_Molotov"
                        If PS.UseFileLog Then CON(fn & cf, False)
                        If Exists(Thug) Then Thug.Weapons.MolotovCocktails.Ammo = MyAmmo
                        If Exists(Thug) Then Thug.Weapons.MolotovCocktails.Select()
                        Result = Weapon.Thrown_Molotov

                    ' Any weapon value without its own case is armed and reported as an Uzi with
                    ' the chosen ammo, so the caller always gets back the weapon that was actually
                    ' given.
                    Case Else
                        cf = "Case Else"
                        If PS.UseFileLog Then CON(fn & cf, False)
                        If Exists(Thug) Then Thug.Weapons.Uzi.Ammo = MyAmmo
                        If Exists(Thug) Then Thug.Weapons.Uzi.Select()
                        Result = Weapon.SMG_Uzi
                End Select
            End If

        Catch ex As Exception
            ' On any failure the ped may be only partly armed, for example with weapons removed
            ' but no main weapon selected. The caller is told it is a baseball bat.
            CONF("[E] - " & fn & ex.Message)
            CONF(ELC & fn & cf)
            Return Weapon.Melee_BaseballBat
        Finally
            ' Cleared in Finally so the guard resets after normal returns, early returns from the
            ' catch block, and exceptions alike.
            InSub = False
        End Try

        Return Result

    End Function


End Class
