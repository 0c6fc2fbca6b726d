' Holds the settings objects for a player system and for thug and civilian systems, loads them
' from one shared text settings file, and runs two background file loggers. Each settings object
' calls Init with a game folder and a file name. Init stores them, checks that both exist, and
' asks LoadSettingsFile for the lines carrying that object's prefix. It then parses each known key
' onto a public field and uses a fallback for any key the file leaves out. Progress goes out as
' CON messages through ConEvent. ThugLogger and PlayerLogger queue messages from any thread, and a
' low-priority background thread writes them to a log file until Stop.
Imports GTA
Imports System.Math
Imports System.Threading
Imports System.Windows.Forms
Imports System.Drawing.Imaging
Imports System.IO


''' <summary>
''' Serves as the outer type that groups the settings and logger classes; it has no members of its
''' own besides these nested types.
''' </summary>
Public Class WarTools

    ''' <summary>
    ''' Base of the three settings types. Init, CON and LoadSettingsFile all branch on the runtime
    ''' type of Me, so a new subclass loads nothing until it is added to each of those type tests.
    ''' </summary>
    Public MustInherit Class GenericSettingsBase
        ''' <summary>
        ''' Init sets these two fields, and LoadSettingsFile combines them to find the file it
        ''' opens. They must therefore hold the right values before LoadSettingsFile runs.
        ''' </summary>
        Public GameFolder As String = ""
        Public AmbientWarsFile As String = "AmbientWars.ini"

        ''' <summary>
        ''' A handler must be attached before Init is called to receive its progress lines; with no
        ''' handler, RaiseEvent does nothing.
        ''' </summary>
        Public Event ConEvent(ByVal ConData As String)
        ''' <summary>
        ''' Prefixes each message with the runtime type name, then "()" and three spaces. A
        ''' CivSettings object matches the ThugSettings test first, but every arm builds the same
        ''' text, so the result is the same. A subclass outside the three tested raises no event at
        ''' all.
        ''' </summary>
        Public Overridable Sub CON(ByVal ConData As String)
            If TypeOf Me Is PlayerSettings Then
                RaiseEvent ConEvent(Me.GetType.ToString() & "()   " & ConData)
            ElseIf TypeOf Me Is ThugSettings Then
                RaiseEvent ConEvent(Me.GetType.ToString() & "()   " & ConData)
            ElseIf TypeOf Me Is CivSettings Then
                RaiseEvent ConEvent(Me.GetType.ToString() & "()   " & ConData)
            End If
        End Sub

        ''' <summary>
        ''' Points this object at the settings file, checks that the folder and the file exist, and
        ''' copies each recognised key onto its field. Returns True once the fields are filled, False
        ''' when the file holds no line of the prefix. Throws on a missing folder or file, on an
        ''' unknown settings type, on a line the loader cannot read, or on a value that fails to
        ''' parse.
        ''' </summary>
        Public Function Init(ByVal GameFolder As String, ByVal AmbientWarsFile As String) As Boolean
            Try
                ' The fields are stored before the checks, so they keep the new values even when a
                ' check below throws.
                Me.GameFolder = GameFolder
                Me.AmbientWarsFile = AmbientWarsFile

                ' ShowDebug is cleared before loading. If the file has no matching line and Init
                ' returns False, debug output is then off, rather than keeping the True
                ' initializer that ThugSettings and CivSettings have.
                If TypeOf Me Is PlayerSettings Then
                    DirectCast(Me, PlayerSettings).ShowDebug = False
                ElseIf TypeOf Me Is ThugSettings Then
                    DirectCast(Me, ThugSettings).ShowDebug = False
                ElseIf TypeOf Me Is CivSettings Then
                    DirectCast(Me, CivSettings).ShowDebug = False
                End If

                CON("Settings Type to Load = " & Me.GetType.ToString)
                CON("GameFolder = " & Me.GameFolder)
                ' The folder test trims the value, so a string of spaces counts as empty. The
                ' exception thrown here goes to the Catch below and is thrown on from there.
                If GameFolder.Trim = "" OrElse Not My.Computer.FileSystem.DirectoryExists(GameFolder.Trim) Then
                    Throw New System.Exception("Invalid GameFolder specified. Empty value or doesn't exist: " & GameFolder.Trim)
                End If

                CON("AmbientWars File = " & Me.AmbientWarsFile)
                ' Path.Combine returns the second part alone when it is rooted. A full path in
                ' AmbientWarsFile therefore ignores GameFolder, both here and in LoadSettingsFile,
                ' which builds the same path.
                If AmbientWarsFile.Trim = "" OrElse Not My.Computer.FileSystem.FileExists(IO.Path.Combine(GameFolder, AmbientWarsFile)) Then
                    Throw New System.Exception("Invalid AmbientWarsFile specified. Empty value or doesn't exist: " & IO.Path.Combine(GameFolder, AmbientWarsFile))
                End If

                CON("Loading " & IO.Path.Combine(GameFolder, AmbientWarsFile))

                ' Me is passed so LoadSettingsFile keeps only this type's prefixed lines. The
                ' collection is a Hashtable with case-sensitive keys, so a line such as
                ' "Player.showdebug=true" does not match the "ShowDebug" lookup, and the fallback
                ' is used instead.
                Dim Settings As System.Data.PropertyCollection = LoadSettingsFile(IO.Path.Combine(GameFolder, AmbientWarsFile), Me)
                Dim UserSetting As String = ""

                'DO Each Type of Settings
                If TypeOf Me Is PlayerSettings Then
                    ' An empty collection means no line carried the prefix. Init then returns
                    ' False and leaves every field at its initializer value, except ShowDebug,
                    ' which was cleared above.
                    If Settings.Count <= 0 Then Exit Function  'invalid Settings File processed

                    ' The object is cast once so the assignments below reach the PlayerSettings
                    ' fields, which the base type cannot see.
                    Dim PS As PlayerSettings = DirectCast(Me, PlayerSettings)
                    ' If evaluates only the arm it picks, so a key the file leaves out takes the
                    ' fallback value. A value that is not a valid Boolean or Int32, such as "yes"
                    ' or "1.5", or a number beyond the Int32 range, throws, and the exception
                    ' leaves Init.
                    PS.ShowDebug = If(Settings("ShowDebug") IsNot Nothing, System.Boolean.Parse(Settings("ShowDebug")), False)
                    ' Boolean.Parse ignores case and surrounding white space, so "TRUE" and "
                    ' false " both parse, but "1" and "0" throw.
                    PS.UseFileLog = If(Settings("UseFileLog") IsNot Nothing, System.Boolean.Parse(Settings("UseFileLog")), False)
                    PS.Include = If(Settings("Include") IsNot Nothing, System.Boolean.Parse(Settings("Include")), False)
                    ' A file that omits TickRate gives 5000 after loading, while an object that
                    ' was never loaded keeps the 10000 initializer.
                    PS.TickRate = If(Settings("TickRate") IsNot Nothing, System.Int32.Parse(Settings("TickRate")), 5000)
                    PS.WillFlyThroughWindscreen = If(Settings("WillFlyThroughWindscreen") IsNot Nothing, System.Boolean.Parse(Settings("WillFlyThroughWindscreen")), True)
                    ' No range check is made here. Any Int32 the file holds, negative values
                    ' included, reaches Armor, Health and the other integer fields.
                    PS.Armor = If(Settings("Armor") IsNot Nothing, System.Int32.Parse(Settings("Armor")), 100)
                    PS.Health = If(Settings("Health") IsNot Nothing, System.Int32.Parse(Settings("Health")), 100)
                    PS.ClearWantedLevelOnTick = If(Settings("ClearWantedLevelOnTick") IsNot Nothing, System.Boolean.Parse(Settings("ClearWantedLevelOnTick")), False)
                    PS.RefreshArmorOnTick = If(Settings("RefreshArmorOnTick") IsNot Nothing, System.Boolean.Parse(Settings("RefreshArmorOnTick")), False)
                    PS.RefreshHealthOnTick = If(Settings("RefreshHealthOnTick") IsNot Nothing, System.Boolean.Parse(Settings("RefreshHealthOnTick")), False)
                    PS.CanBeDraggedOutOfVehicle = If(Settings("CanBeDraggedOutOfVehicle") IsNot Nothing, System.Boolean.Parse(Settings("CanBeDraggedOutOfVehicle")), True)
                    PS.CanBeKnockedOffBike = If(Settings("CanBeKnockedOffBike") IsNot Nothing, System.Boolean.Parse(Settings("CanBeKnockedOffBike")), True)
                    PS.AutoRepairVehicle = If(Settings("AutoRepairVehicle") IsNot Nothing, System.Boolean.Parse(Settings("AutoRepairVehicle")), False)
                    PS.AutoRepairThreshold = If(Settings("AutoRepairThreshold") IsNot Nothing, System.Int32.Parse(Settings("AutoRepairThreshold")), 65)
                    PS.AutoRepairForceIfBurningMotor = If(Settings("AutoRepairForceIfBurningMotor") IsNot Nothing, System.Boolean.Parse(Settings("AutoRepairForceIfBurningMotor")), False)
                    PS.AutoRepairForceIfBurningTank = If(Settings("AutoRepairForceIfBurningTank") IsNot Nothing, System.Boolean.Parse(Settings("AutoRepairForceIfBurningTank")), False)
                    PS.RefreshArmorAmount = If(Settings("RefreshArmorAmount") IsNot Nothing, System.Int32.Parse(Settings("RefreshArmorAmount")), 15)
                    PS.RefreshHealthAmount = If(Settings("RefreshHealthAmount") IsNot Nothing, System.Int32.Parse(Settings("RefreshHealthAmount")), 15)
                    PS.ThrottleCode = If(Settings("ThrottleCode") IsNot Nothing, System.Int32.Parse(Settings("ThrottleCode")), 50)
                    PS.MaxWantedLevel = If(Settings("MaxWantedLevel") IsNot Nothing, System.Int32.Parse(Settings("MaxWantedLevel")), 6)
                    PS.RefreshAmmoOnTick = If(Settings("RefreshAmmoOnTick") IsNot Nothing, System.Boolean.Parse(Settings("RefreshAmmoOnTick")), True)
                    PS.RefreshAmmoAmount = If(Settings("RefreshAmmoAmount") IsNot Nothing, System.Int32.Parse(Settings("RefreshAmmoAmount")), 10)
                    PS.RefreshAmmoInClipAmount = If(Settings("RefreshAmmoInClipAmount") IsNot Nothing, System.Int32.Parse(Settings("RefreshAmmoInClipAmount")), 0)
                    PS.HighSpeedRefresh = If(Settings("HighSpeedRefresh") IsNot Nothing, System.Boolean.Parse(Settings("HighSpeedRefresh")), False)
                    PS.HighSpeedRefreshRate = If(Settings("HighSpeedRefreshRate") IsNot Nothing, System.Int32.Parse(Settings("HighSpeedRefreshRate")), 50)
                    PS.Invulnerable = If(Settings("Invulnerable") IsNot Nothing, System.Boolean.Parse(Settings("Invulnerable")), False)
                    PS.InvulnerableFromBullets = If(Settings("InvulnerableFromBullets") IsNot Nothing, System.Boolean.Parse(Settings("InvulnerableFromBullets")), False)
                    PS.InvulnerableFromFire = If(Settings("InvulnerableFromFire") IsNot Nothing, System.Boolean.Parse(Settings("InvulnerableFromFire")), False)
                    PS.InvulnerableFromExplosions = If(Settings("InvulnerableFromExplosions") IsNot Nothing, System.Boolean.Parse(Settings("InvulnerableFromExplosions")), False)
                    PS.InvulnerableFromFalling = If(Settings("InvulnerableFromFalling") IsNot Nothing, System.Boolean.Parse(Settings("InvulnerableFromFalling")), False)
                    PS.InvulnerableFromMelee = If(Settings("InvulnerableFromMelee") IsNot Nothing, System.Boolean.Parse(Settings("InvulnerableFromMelee")), False)
                    PS.InvulnerableCar = If(Settings("InvulnerableCar") IsNot Nothing, System.Boolean.Parse(Settings("InvulnerableCar")), False)
                    PS.InvulnerableCarFromBullets = If(Settings("InvulnerableCarFromBullets") IsNot Nothing, System.Boolean.Parse(Settings("InvulnerableCarFromBullets")), False)
                    PS.InvulnerableCarFromFire = If(Settings("InvulnerableCarFromFire") IsNot Nothing, System.Boolean.Parse(Settings("InvulnerableCarFromFire")), False)
                    PS.InvulnerableCarFromExplosions = If(Settings("InvulnerableCarFromExplosions") IsNot Nothing, System.Boolean.Parse(Settings("InvulnerableCarFromExplosions")), False)
                    PS.InvulnerableCarFromCollisions = If(Settings("InvulnerableCarFromCollisions") IsNot Nothing, System.Boolean.Parse(Settings("InvulnerableCarFromCollisions")), False)
                    PS.InvulnerableCarFromMelee = If(Settings("InvulnerableCarFromMelee") IsNot Nothing, System.Boolean.Parse(Settings("InvulnerableCarFromMelee")), False)
                    PS.SpawnableCarsWarpToDriverSeat = If(Settings("SpawnableCarsWarpToDriverSeat") IsNot Nothing, System.Boolean.Parse(Settings("SpawnableCarsWarpToDriverSeat")), True)
                    PS.SpawnableCarsReplaceLast = If(Settings("SpawnableCarsReplaceLast") IsNot Nothing, System.Boolean.Parse(Settings("SpawnableCarsReplaceLast")), True)
                    PS.SpawnableCarsAutoSortList = If(Settings("SpawnableCarsAutoSortList") IsNot Nothing, System.Boolean.Parse(Settings("SpawnableCarsAutoSortList")), True)

                ElseIf TypeOf Me Is ThugSettings AndAlso TypeOf Me IsNot CivSettings Then
                    ' This arm returns False early when no "Thug." line was read, just as the
                    ' Player arm does.
                    If Settings.Count <= 0 Then Exit Function  'invalid Settings File processed

                    Dim TS As ThugSettings = DirectCast(Me, ThugSettings)
                    ' The fallback here is False, while the field initializer is True. A loaded
                    ' file that omits ShowDebug therefore leaves debug output off.
                    TS.ShowDebug = If(Settings("ShowDebug") IsNot Nothing, System.Boolean.Parse(Settings("ShowDebug")), False)
                    TS.UseFileLog = If(Settings("UseFileLog") IsNot Nothing, System.Boolean.Parse(Settings("UseFileLog")), False)
                    TS.Include = If(Settings("Include") IsNot Nothing, System.Boolean.Parse(Settings("Include")), False)
                    TS.MaxArmorMin = If(Settings("MaxArmorMin") IsNot Nothing, System.Int32.Parse(Settings("MaxArmorMin")), 50)
                    TS.MaxArmorMax = If(Settings("MaxArmorMax") IsNot Nothing, System.Int32.Parse(Settings("MaxArmorMax")), 250)
                    TS.MaxHealthMin = If(Settings("MaxHealthMin") IsNot Nothing, System.Int32.Parse(Settings("MaxHealthMin")), 50)
                    TS.MaxHealthMax = If(Settings("MaxHealthMax") IsNot Nothing, System.Int32.Parse(Settings("MaxHealthMax")), 250)
                    ' Several fallbacks in this arm differ from the ThugSettings initializers. For
                    ' example, AmmoMax falls back to 500 against an initializer of 2000, and
                    ' MoneyMax to 200 against 800. After a successful load, the field holds the
                    ' fallback.
                    TS.AmmoMin = If(Settings("AmmoMin") IsNot Nothing, System.Int32.Parse(Settings("AmmoMin")), 100)
                    TS.AmmoMax = If(Settings("AmmoMax") IsNot Nothing, System.Int32.Parse(Settings("AmmoMax")), 500)
                    TS.MoneyMin = If(Settings("MoneyMin") IsNot Nothing, System.Int32.Parse(Settings("MoneyMin")), 5)
                    TS.MoneyMax = If(Settings("MoneyMax") IsNot Nothing, System.Int32.Parse(Settings("MoneyMax")), 200)
                    ' CreateBlip, AttackPoliceOnSight and WillDoDrivebys all fall back to False
                    ' here, although their initializers are True.
                    TS.CreateBlip = If(Settings("CreateBlip") IsNot Nothing, System.Boolean.Parse(Settings("CreateBlip")), False)
                    TS.AttackPoliceOnSight = If(Settings("AttackPoliceOnSight") IsNot Nothing, System.Boolean.Parse(Settings("AttackPoliceOnSight")), False)
                    TS.SenseRange = If(Settings("SenseRange") IsNot Nothing, System.Int32.Parse(Settings("SenseRange")), -1)
                    TS.WillDoDrivebys = If(Settings("WillDoDrivebys") IsNot Nothing, System.Boolean.Parse(Settings("WillDoDrivebys")), False)
                    ' Min and max pairs are parsed on their own, and nothing here checks their
                    ' order. A file may set AccuracyMin to 90 and AccuracyMax to 60, and both
                    ' values are stored as given.
                    TS.AccuracyMin = If(Settings("AccuracyMin") IsNot Nothing, System.Int32.Parse(Settings("AccuracyMin")), 50)
                    TS.AccuracyMax = If(Settings("AccuracyMax") IsNot Nothing, System.Int32.Parse(Settings("AccuracyMax")), 85)
                    TS.WantedByPoliceMaxChance = If(Settings("WantedByPoliceMaxChance") IsNot Nothing, System.Int32.Parse(Settings("WantedByPoliceMaxChance")), 10)
                    TS.AlsoAttacksPlayerMaxChance = If(Settings("AlsoAttacksPlayerMaxChance") IsNot Nothing, System.Int32.Parse(Settings("AlsoAttacksPlayerMaxChance")), 10)
                    TS.MaxPollRadius = If(Settings("MaxPollRadius") IsNot Nothing, System.Int32.Parse(Settings("MaxPollRadius")), 200)
                    TS.MaxCarCrewRetentionDistance = If(Settings("MaxCarCrewRetentionDistance") IsNot Nothing, System.Int32.Parse(Settings("MaxCarCrewRetentionDistance")), 150)
                    TS.MaxChanceStreetThugCreated = If(Settings("MaxChanceStreetThugCreated") IsNot Nothing, System.Int32.Parse(Settings("MaxChanceStreetThugCreated")), 3)
                    TS.MinDistancePopInVehicle = If(Settings("MinDistancePopInVehicle") IsNot Nothing, System.Int32.Parse(Settings("MinDistancePopInVehicle")), 40)
                    TS.MaxChanceVehicleGetsTrashed = If(Settings("MaxChanceVehicleGetsTrashed") IsNot Nothing, System.Int32.Parse(Settings("MaxChanceVehicleGetsTrashed")), 25)
                    TS.MaxChanceDriverHeartattack = If(Settings("MaxChanceDriverHeartattack") IsNot Nothing, System.Int32.Parse(Settings("MaxChanceDriverHeartattack")), 5)
                    TS.MaxChanceOccupantCombusts = If(Settings("MaxChanceOccupantCombusts") IsNot Nothing, System.Int32.Parse(Settings("MaxChanceOccupantCombusts")), 15)
                    TS.MaxChanceDriverHeartBurn = If(Settings("MaxChanceDriverHeartBurn") IsNot Nothing, System.Int32.Parse(Settings("MaxChanceDriverHeartBurn")), 4)
                    TS.PedDensityNormal = If(Settings("PedDensityNormal") IsNot Nothing, System.Int32.Parse(Settings("PedDensityNormal")), 1)
                    TS.PedDensityBoost = If(Settings("PedDensityBoost") IsNot Nothing, System.Int32.Parse(Settings("PedDensityBoost")), 3)
                    TS.UseExtraMayhem = If(Settings("UseExtraMayhem") IsNot Nothing, System.Boolean.Parse(Settings("UseExtraMayhem")), True)
                    TS.MaxChanceExtraMayhem = If(Settings("MaxChanceExtraMayhem") IsNot Nothing, System.Int32.Parse(Settings("MaxChanceExtraMayhem")), 5)
                    TS.MinDistanceExtraMayhem = If(Settings("MinDistanceExtraMayhem") IsNot Nothing, System.Int32.Parse(Settings("MinDistanceExtraMayhem")), 150)
                    TS.MaxDistanceExtraMayhem = If(Settings("MaxDistanceExtraMayhem") IsNot Nothing, System.Int32.Parse(Settings("MaxDistanceExtraMayhem")), 250)
                    TS.ExtraMayhemPollRadius = If(Settings("ExtraMayhemPollRadius") IsNot Nothing, System.Int32.Parse(Settings("ExtraMayhemPollRadius")), 75)
                    TS.MayhemMinVerticalForce = If(Settings("MayhemMinVerticalForce") IsNot Nothing, System.Int32.Parse(Settings("MayhemMinVerticalForce")), 4)
                    TS.MayhemMaxVerticalForce = If(Settings("MayhemMaxVerticalForce") IsNot Nothing, System.Int32.Parse(Settings("MayhemMaxVerticalForce")), 12)
                    TS.MaxChanceCarExplosion = If(Settings("MaxChanceCarExplosion") IsNot Nothing, System.Int32.Parse(Settings("MaxChanceCarExplosion")), 4)
                    TS.MaxChanceCarGasStuck = If(Settings("MaxChanceCarGasStuck") IsNot Nothing, System.Int32.Parse(Settings("MaxChanceCarGasStuck")), 2)
                    ' A file without MaxGasStuckSpeed leaves the field at 2 after loading, against
                    ' the initializer of 60 for an object never loaded.
                    TS.MaxGasStuckSpeed = If(Settings("MaxGasStuckSpeed") IsNot Nothing, System.Int32.Parse(Settings("MaxGasStuckSpeed")), 2)
                    TS.MaxChanceVisualExplosion = If(Settings("MaxChanceVisualExplosion") IsNot Nothing, System.Int32.Parse(Settings("MaxChanceVisualExplosion")), 2)
                    TS.MaxChanceCarBadDriver = If(Settings("MaxChanceCarBadDriver") IsNot Nothing, System.Int32.Parse(Settings("MaxChanceCarBadDriver")), 2)
                    TS.MaxChanceEngineFire = If(Settings("MaxChanceEngineFire") IsNot Nothing, System.Int32.Parse(Settings("MaxChanceEngineFire")), 3)
                    TS.MaxChanceGasTankFire = If(Settings("MaxChanceGasTankFire") IsNot Nothing, System.Int32.Parse(Settings("MaxChanceGasTankFire")), 3)
                    TS.MaxChancePedExplosion = If(Settings("MaxChancePedExplosion") IsNot Nothing, System.Int32.Parse(Settings("MaxChancePedExplosion")), 6)
                    TS.MaxMayhemPerTick = If(Settings("MaxMayhemPerTick") IsNot Nothing, System.Int32.Parse(Settings("MaxMayhemPerTick")), 5)
                    TS.MaxMayhemTotalActiveAllowed = If(Settings("MaxMayhemTotalActiveAllowed") IsNot Nothing, System.Int32.Parse(Settings("MaxMayhemTotalActiveAllowed")), 8)
                    ' Each weapon key falls back to 99000, which equals its initializer. Loading
                    ' with or without these keys therefore gives the same value.
                    TS.WeaponMaxChanceAssaultRifle_AK47 = If(Settings("WeaponMaxChanceAssaultRifle_AK47") IsNot Nothing, System.Int32.Parse(Settings("WeaponMaxChanceAssaultRifle_AK47")), 99000)
                    TS.WeaponMaxChanceAssaultRifle_M4 = If(Settings("WeaponMaxChanceAssaultRifle_M4") IsNot Nothing, System.Int32.Parse(Settings("WeaponMaxChanceAssaultRifle_M4")), 99000)
                    TS.WeaponMaxChanceBarettaShotgun = If(Settings("WeaponMaxChanceBarettaShotgun") IsNot Nothing, System.Int32.Parse(Settings("WeaponMaxChanceBarettaShotgun")), 99000)
                    TS.WeaponMaxChanceBaseballBat = If(Settings("WeaponMaxChanceBaseballBat") IsNot Nothing, System.Int32.Parse(Settings("WeaponMaxChanceBaseballBat")), 99000)
                    TS.WeaponMaxChanceBasicShotgun = If(Settings("WeaponMaxChanceBasicShotgun") IsNot Nothing, System.Int32.Parse(Settings("WeaponMaxChanceBasicShotgun")), 99000)
                    TS.WeaponMaxChanceBasicSniperRifle = If(Settings("WeaponMaxChanceBasicSniperRifle") IsNot Nothing, System.Int32.Parse(Settings("WeaponMaxChanceBasicSniperRifle")), 99000)
                    TS.WeaponMaxChanceDesertEagle = If(Settings("WeaponMaxChanceDesertEagle") IsNot Nothing, System.Int32.Parse(Settings("WeaponMaxChanceDesertEagle")), 99000)
                    TS.WeaponMaxChanceGlock = If(Settings("WeaponMaxChanceGlock") IsNot Nothing, System.Int32.Parse(Settings("WeaponMaxChanceGlock")), 99000)
                    TS.WeaponMaxChanceGrenades = If(Settings("WeaponMaxChanceGrenades") IsNot Nothing, System.Int32.Parse(Settings("WeaponMaxChanceGrenades")), 99000)
                    TS.WeaponMaxChanceKnife = If(Settings("WeaponMaxChanceKnife") IsNot Nothing, System.Int32.Parse(Settings("WeaponMaxChanceKnife")), 99000)
                    TS.WeaponMaxChanceMolotovCocktails = If(Settings("WeaponMaxChanceMolotovCocktails") IsNot Nothing, System.Int32.Parse(Settings("WeaponMaxChanceMolotovCocktails")), 99000)
                    TS.WeaponMaxChanceMP5 = If(Settings("WeaponMaxChanceMP5") IsNot Nothing, System.Int32.Parse(Settings("WeaponMaxChanceMP5")), 99000)
                    TS.WeaponMaxChanceRocketLauncher = If(Settings("WeaponMaxChanceRocketLauncher") IsNot Nothing, System.Int32.Parse(Settings("WeaponMaxChanceRocketLauncher")), 99000)
                    TS.WeaponMaxChanceSniperRifle_M40A1 = If(Settings("WeaponMaxChanceSniperRifle_M40A1") IsNot Nothing, System.Int32.Parse(Settings("WeaponMaxChanceSniperRifle_M40A1")), 99000)
                    TS.WeaponMaxChanceUzi = If(Settings("WeaponMaxChanceUzi") IsNot Nothing, System.Int32.Parse(Settings("WeaponMaxChanceUzi")), 99000)
                    ' String settings are copied with ToString and not parsed, so any text is
                    ' accepted. The loader has only trimmed the ends of the value, and cut it at a
                    ' tab.
                    TS.AmbientWarsModelListFile = If(Settings("AmbientWarsModelListFile") IsNot Nothing, Settings("AmbientWarsModelListFile").ToString, "AmbientWarsModelList.txt")
                    TS.ThrottleCode = If(Settings("ThrottleCode") IsNot Nothing, System.Int32.Parse(Settings("ThrottleCode")), 200)
                    TS.ThrottleCodeFine = If(Settings("ThrottleCodeFine") IsNot Nothing, System.Int32.Parse(Settings("ThrottleCodeFine")), 20)
                    ' WarTickRate falls back to 250 here, against an initializer of 5000.
                    TS.WarTickRate = If(Settings("WarTickRate") IsNot Nothing, System.Int32.Parse(Settings("WarTickRate")), 250)
                    TS.DropsWeaponsOnDeath = If(Settings("DropsWeaponsOnDeath") IsNot Nothing, System.Boolean.Parse(Settings("DropsWeaponsOnDeath")), False)
                    TS.MaxChanceViolentOccupantsAhead = If(Settings("MaxChanceViolentOccupantsAhead") IsNot Nothing, System.Int32.Parse(Settings("MaxChanceViolentOccupantsAhead")), 2)
                    TS.MaxViolentOccupantsAhead = If(Settings("MaxViolentOccupantsAhead") IsNot Nothing, System.Int32.Parse(Settings("MaxViolentOccupantsAhead")), 8)
                    TS.MinCarForwardViolenceConeAmount = If(Settings("MinCarForwardViolenceConeAmount") IsNot Nothing, System.Int32.Parse(Settings("MinCarForwardViolenceConeAmount")), 5)
                    TS.MaxCarForwardViolenceConeAmount = If(Settings("MaxCarForwardViolenceConeAmount") IsNot Nothing, System.Int32.Parse(Settings("MaxCarForwardViolenceConeAmount")), 45)
                    TS.MaxChanceViolentOccupantsTorchDriver = If(Settings("MaxChanceViolentOccupantsTorchDriver") IsNot Nothing, System.Int32.Parse(Settings("MaxChanceViolentOccupantsTorchDriver")), 3)
                    TS.UseCarCrews = If(Settings("UseCarCrews") IsNot Nothing, System.Boolean.Parse(Settings("UseCarCrews")), True)
                    TS.UseStreetThugs = If(Settings("UseStreetThugs") IsNot Nothing, System.Boolean.Parse(Settings("UseStreetThugs")), True)
                    TS.MaxChanceCarCrewCreated = If(Settings("MaxChanceCarCrewCreated") IsNot Nothing, System.Int32.Parse(Settings("MaxChanceCarCrewCreated")), 2)
                    TS.MaxChanceCarCrewIsFull = If(Settings("MaxChanceCarCrewIsFull") IsNot Nothing, System.Int32.Parse(Settings("MaxChanceCarCrewIsFull")), 4)
                    TS.MaxChanceCarCrewHasTargets = If(Settings("MaxChanceCarCrewHasTargets") IsNot Nothing, System.Int32.Parse(Settings("MaxChanceCarCrewHasTargets")), 4)
                    TS.MaxChanceCarCrewInAnarchy = If(Settings("MaxChanceCarCrewInAnarchy") IsNot Nothing, System.Int32.Parse(Settings("MaxChanceCarCrewInAnarchy")), 5)
                    TS.MaxChanceCarCrewNapalm = If(Settings("MaxChanceCarCrewNapalm") IsNot Nothing, System.Int32.Parse(Settings("MaxChanceCarCrewNapalm")), 5)
                    TS.MaxCarCrewsPerTick = If(Settings("MaxCarCrewsPerTick") IsNot Nothing, System.Int32.Parse(Settings("MaxCarCrewsPerTick")), 2)
                    TS.MaxCarCrews = If(Settings("MaxCarCrews") IsNot Nothing, System.Int32.Parse(Settings("MaxCarCrews")), 4)
                    TS.MaxCarCrewMembers = If(Settings("MaxCarCrewMembers") IsNot Nothing, System.Int32.Parse(Settings("MaxCarCrewMembers")), 2)
                    ' Both crew poll radius keys fall back to 2 here, while their initializers are
                    ' 40 and 130.
                    TS.MinCarCrewPollRadius = If(Settings("MinCarCrewPollRadius") IsNot Nothing, System.Int32.Parse(Settings("MinCarCrewPollRadius")), 2)
                    TS.MaxCarCrewPollRadius = If(Settings("MaxCarCrewPollRadius") IsNot Nothing, System.Int32.Parse(Settings("MaxCarCrewPollRadius")), 2)
                    TS.AmbientWarsCrewCarExclusionFile = If(Settings("AmbientWarsCrewCarExclusionFile") IsNot Nothing, Settings("AmbientWarsCrewCarExclusionFile").ToString, "AmbientWarsCrewCarExclusionList.txt")
                    TS.MaxCrewAge = If(Settings("MaxCrewAge") IsNot Nothing, System.Int32.Parse(Settings("MaxCrewAge")), 5)
                    TS.MaxStreetAge = If(Settings("MaxStreetAge") IsNot Nothing, System.Int32.Parse(Settings("MaxStreetAge")), 5)
                    TS.MaxCarCrewLeaderTargetPollRadius = If(Settings("MaxCarCrewLeaderTargetPollRadius") IsNot Nothing, System.Int32.Parse(Settings("MaxCarCrewLeaderTargetPollRadius")), 25)
                    TS.MaxChanceCrewMemberHasDriveByWeapon = If(Settings("MaxChanceCrewMemberHasDriveByWeapon") IsNot Nothing, System.Int32.Parse(Settings("MaxChanceCrewMemberHasDriveByWeapon")), 2)
                    TS.DumpMemoryOnWarTick = If(Settings("DumpMemoryOnWarTick") IsNot Nothing, System.Boolean.Parse(Settings("DumpMemoryOnWarTick")), False)
                    TS.DumpPedInfoBlock = If(Settings("DumpPedInfoBlock") IsNot Nothing, System.Boolean.Parse(Settings("DumpPedInfoBlock")), False)
                    ' ThugLogger.Start takes two arguments of the same names. It uses the first as
                    ' the sleep between drains in milliseconds, and the second as the count of
                    ' written messages after which the log file is cleared.
                    TS.LogThreadThrottle = If(Settings("LogThreadThrottle") IsNot Nothing, System.Int32.Parse(Settings("LogThreadThrottle")), 250)
                    TS.LogThreadThunker = If(Settings("LogThreadThunker") IsNot Nothing, System.Int32.Parse(Settings("LogThreadThunker")), 1000)
                    TS.MaxStreetThugCanExist = If(Settings("MaxStreetThugCanExist") IsNot Nothing, System.Int32.Parse(Settings("MaxStreetThugCanExist")), 8)
                    ' The spawn distance falls back to 45 here, while the initializer is 40. The
                    ' other street thug values match their initializers.
                    TS.MinStreetThugSpawnDistance = If(Settings("MinStreetThugSpawnDistance") IsNot Nothing, System.Int32.Parse(Settings("MinStreetThugSpawnDistance")), 45)
                    TS.MaxStreetThugSpawnDistance = If(Settings("MaxStreetThugSpawnDistance") IsNot Nothing, System.Int32.Parse(Settings("MaxStreetThugSpawnDistance")), 75)
                    TS.MaxStreetThugRetentionDistance = If(Settings("MaxStreetThugRetentionDistance") IsNot Nothing, System.Int32.Parse(Settings("MaxStreetThugRetentionDistance")), 100)

                ElseIf TypeOf Me Is CivSettings Then
                    If Settings.Count <= 0 Then Exit Function 'invalid Settings File processed

                    Dim CS As CivSettings = DirectCast(Me, CivSettings)
                    CS.ShowDebug = If(Settings("ShowDebug") IsNot Nothing, System.Boolean.Parse(Settings("ShowDebug")), False)
                    CS.Include = If(Settings("Include") IsNot Nothing, System.Boolean.Parse(Settings("Include")), False)
                    CS.MaxArmorMin = If(Settings("MaxArmorMin") IsNot Nothing, System.Int32.Parse(Settings("MaxArmorMin")), 50)
                    CS.MaxArmorMax = If(Settings("MaxArmorMax") IsNot Nothing, System.Int32.Parse(Settings("MaxArmorMax")), 250)
                    CS.MaxHealthMin = If(Settings("MaxHealthMin") IsNot Nothing, System.Int32.Parse(Settings("MaxHealthMin")), 50)
                    CS.MaxHealthMax = If(Settings("MaxHealthMax") IsNot Nothing, System.Int32.Parse(Settings("MaxHealthMax")), 250)
                    CS.AmmoMin = If(Settings("AmmoMin") IsNot Nothing, System.Int32.Parse(Settings("AmmoMin")), 100)
                    CS.AmmoMax = If(Settings("AmmoMax") IsNot Nothing, System.Int32.Parse(Settings("AmmoMax")), 500)
                    CS.MoneyMin = If(Settings("MoneyMin") IsNot Nothing, System.Int32.Parse(Settings("MoneyMin")), 5)
                    CS.MoneyMax = If(Settings("MoneyMax") IsNot Nothing, System.Int32.Parse(Settings("MoneyMax")), 200)
                    CS.CreateBlip = If(Settings("CreateBlip") IsNot Nothing, System.Boolean.Parse(Settings("CreateBlip")), False)
                    CS.AttackPoliceOnSight = If(Settings("AttackPoliceOnSight") IsNot Nothing, System.Boolean.Parse(Settings("AttackPoliceOnSight")), False)
                    CS.SenseRange = If(Settings("SenseRange") IsNot Nothing, System.Int32.Parse(Settings("SenseRange")), -1)
                    CS.WillDoDrivebys = If(Settings("WillDoDrivebys") IsNot Nothing, System.Boolean.Parse(Settings("WillDoDrivebys")), False)
                    CS.AccuracyMin = If(Settings("AccuracyMin") IsNot Nothing, System.Int32.Parse(Settings("AccuracyMin")), 50)
                    CS.AccuracyMax = If(Settings("AccuracyMax") IsNot Nothing, System.Int32.Parse(Settings("AccuracyMax")), 85)
                    CS.WantedByPoliceMaxChance = If(Settings("WantedByPoliceMaxChance") IsNot Nothing, System.Int32.Parse(Settings("WantedByPoliceMaxChance")), 10)
                    CS.AlsoAttacksPlayerMaxChance = If(Settings("AlsoAttacksPlayerMaxChance") IsNot Nothing, System.Int32.Parse(Settings("AlsoAttacksPlayerMaxChance")), 10)
                    CS.MaxPollRadius = If(Settings("MaxPollRadius") IsNot Nothing, System.Int32.Parse(Settings("MaxPollRadius")), 200)
                    CS.MaxCarCrewRetentionDistance = If(Settings("MaxCarCrewRetentionDistance") IsNot Nothing, System.Int32.Parse(Settings("MaxCarCrewRetentionDistance")), 300)

                Else
                    ' A subclass that none of the tests above match reaches this branch.
                    ' LoadSettingsFile collects no lines for such a type, so this throw is what
                    ' reports it.
                    Throw New System.Exception("Unknown Type passed for Loading in GenericSettingsBase.Load() = " & Me.GetType.ToString)
                End If
                ' True means at least one prefixed line was read and every key present parsed. It
                ' does not mean every key was present, since absent keys took their fallbacks.
                Return True
            Catch ex As Exception
                ' Any exception leaves Init here, including those thrown above for the folder,
                ' file or type. Callers see the exception, not a False return.
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Collects the "key=value" lines carrying this settings type's prefix into a
        ''' string-to-string collection, with the prefix removed. A failure is reported as a CON
        ''' message and then thrown.
        ''' </summary>
        Public Function LoadSettingsFile(ByVal FileToLoad As String, ByVal TypeToLoad As GenericSettingsBase) As System.Data.PropertyCollection
            ' This text starts each CON message, so the log shows which method wrote it.
            Dim msg As String = "LoadSettingsFile() "
            Dim file As FileStream = Nothing
            Dim sr As StreamReader = Nothing
            Dim Output As New System.Data.PropertyCollection
            Dim TextLine As String = ""
            Dim TextLineSplit As String()
            Try
                ' Opens the path built from the GameFolder and AmbientWarsFile fields, which Init
                ' sets just before calling. FileShare.Read lets other code read the file while it
                ' is open but not open it for writing.
                file = New FileStream(IO.Path.Combine(GameFolder, AmbientWarsFile), FileMode.Open, FileAccess.Read, FileShare.Read)
                sr = New StreamReader(file)

                Do While Not sr.EndOfStream
                    ' Lines are trimmed first, so leading spaces do not stop a prefix or a "//"
                    ' comment from matching. StartsWith is case-sensitive, so a line starting
                    ' "player." is skipped.
                    TextLine = sr.ReadLine.Trim
                    ' Blank lines, comment lines and lines with another type's prefix, or no
                    ' prefix, fall through every arm and are ignored.
                    If TextLine = "" OrElse TextLine.StartsWith("//") Then
                        'do nothing
                    ElseIf TypeOf TypeToLoad Is PlayerSettings AndAlso TextLine.StartsWith("Player.") Then
                        CON(msg & "Loading Player Setting " & TextLine)
                        ' Replace removes every occurrence of the text, not only the prefix. For
                        ' example, "Player.Name=Player.One" becomes "Name=One".
                        TextLine = TextLine.Replace("Player.", "")
                        ' Splitting on "=" puts the key in element 0 and the value in element 1,
                        ' and any text after a second "=" is dropped. A line with no "=" has no
                        ' element 1, so the index below throws and the whole load fails through
                        ' the Catch.
                        TextLineSplit = Split(TextLine, "=")
                        ' A tab ends the value, so "TickRate=5000", a tab and then a note, keeps
                        ' "5000". Spaces alone do not end it, so "5000 ms" stays whole and later
                        ' fails Int32.Parse in Init.
                        If TextLineSplit(1).Contains(vbTab) Then
                            TextLineSplit(1) = TextLineSplit(1).Split(vbTab)(0)
                            TextLineSplit(1) = TextLineSplit(1).Trim  'tab removes subsequent spaces
                        End If
                        ' Hashtable.Add throws when the key is already present, so the same key
                        ' twice under one prefix stops the load. The Trim on the key allows a line
                        ' such as "TickRate = 5000".
                        Output.Add(TextLineSplit(0).Trim, TextLineSplit(1).Trim)
                    ElseIf TypeOf TypeToLoad Is ThugSettings AndAlso TypeOf TypeToLoad IsNot CivSettings AndAlso TextLine.StartsWith("Thug.") Then
                        CON(msg & "Loading Thug Setting " & TextLine)
                        TextLine = TextLine.Replace("Thug.", "")
                        TextLineSplit = Split(TextLine, "=")
                        If TextLineSplit(1).Contains(vbTab) Then
                            TextLineSplit(1) = TextLineSplit(1).Split(vbTab)(0)
                            TextLineSplit(1) = TextLineSplit(1).Trim  'tab removes subsequent spaces
                        End If
                        Output.Add(TextLineSplit(0).Trim, TextLineSplit(1).Trim)
                    ElseIf TypeOf TypeToLoad Is CivSettings AndAlso TextLine.StartsWith("Civ.") Then
                        CON(msg & "Loading Civ Setting " & TextLine)
                        TextLine = TextLine.Replace("Civ.", "")
                        TextLineSplit = Split(TextLine, "=")
                        ' Unlike the Player and Thug arms, this arm applies no tab cut. Text after
                        ' a tab stays in the value unless it is only white space at the end, which
                        ' Trim removes.
                        Output.Add(TextLineSplit(0).Trim, TextLineSplit(1).Trim)
                    End If
                Loop

            Catch ex As Exception
                ' Read errors are logged through CON and thrown on, so Init does not go on with the
                ' lines read before the failure.
                CON(msg & ex.Message)
                Throw
            Finally
                ' Closing the reader also closes the FileStream under it. The Close and Dispose
                ' calls on the file that follow act on an already closed stream, and streams allow
                ' both to be called more than once.
                If sr IsNot Nothing Then
                    sr.Close()
                    sr.Dispose()
                End If
                sr = Nothing
                If file IsNot Nothing Then
                    file.Close()
                    file.Dispose()
                End If
                file = Nothing
            End Try

            ' When no line matched, the collection is empty, and Init reads that as a file holding
            ' nothing for this type.
            Return (Output)
        End Function

        ''' <summary>
        ''' Nearly all of this logger's state is Shared: the message queue, the Ready and Abort
        ''' flags, the counters and the open mode form one set for every instance. Only LogFile and
        ''' LogThread belong to an instance, so a message logged through any instance goes into the
        ''' one shared queue.
        ''' </summary>
        Public Class ThugLogger
            'This class should be constructed with a completely separate filename for use in custom logging
            'originally created to contain diagnostics output from the thuglogger thread
            '  which run continuously, usually 1:1 or greater versus player log function

            Public LogFileProperty As String = "AmbientWars.ThugLogic.Log"
            Private LogFile As String = ""
            Private LogThread As Threading.Thread = Nothing

            ''' <summary>
            ''' Counts Start calls for the life of the process, and nothing decrements it, not even
            ''' Stop. The first Start picks FileMode.Create, and later ones pick Append, so a
            ''' restart keeps earlier output.
            ''' </summary>
            Public Shared StartStopCount As Integer = 0
            Public Shared StartStopOpenMode As FileMode = FileMode.Create
            Public Shared LogThreadThrottle As Integer = 1000
            ''' <summary>
            ''' Start overwrites the throttle and thunker values with its arguments, so these
            ''' initializers apply only until the first Start.
            ''' </summary>
            Public Shared LogThreadThunker As Integer = 100
            ''' <summary>
            ''' Counts messages written since the file was last cleared. It is Shared and reset only
            ''' in Start, so the count runs on across drains.
            ''' </summary>
            Public Shared LogThreadThunkerCurrent As Integer = 0
            ''' <summary>
            ''' Guards the one-time read of AssemblyVersion, which Start writes and the log thread
            ''' reads for its banner.
            ''' </summary>
            Public Shared VersionSync As New Object
            Public Shared AssemblyVersion As String = ""
            Public Shared ReadySync As New Object
            Public Shared Ready As Boolean = False

            Private Shared MessageSync As New Object
            ''' <summary>
            ''' The Synchronized wrapper locks each single call, such as Count or Add. Log and the
            ''' drain also both take MessageSync, so no Add can land between the drain's last write
            ''' and its Clear.
            ''' </summary>
            Private Shared unsyncMessages As New ArrayList
            Private Shared SyncedMessages As ArrayList = ArrayList.Synchronized(unsyncMessages)

            ''' <summary>
            ''' The log thread reads this flag after each drain and again after each sleep. Once it
            ''' is set, the thread leaves its loop within about one throttle period.
            ''' </summary>
            Friend Shared Abort As Boolean = False

            ''' <summary>
            ''' Resets the shared flags, records the throttle and thunker values, and starts a
            ''' thread that writes to GameFolder combined with LogFileProperty. The path is fixed
            ''' here, so LogFileProperty must be set before Start.
            ''' </summary>
            Public Overridable Sub Start(ByVal GameFolder As String, ByVal LogThreadThrottle As Integer, ByVal LogThreadThunker As Integer)
                Ready = False
                Abort = False
                ThugLogger.LogThreadThrottle = LogThreadThrottle
                ThugLogger.LogThreadThunker = LogThreadThunker
                LogThreadThunkerCurrent = 0

                StartStopCount += 1
                If StartStopCount = 1 Then StartStopOpenMode = FileMode.Create Else StartStopOpenMode = FileMode.Append

                SyncLock VersionSync
                    If AssemblyVersion = "" Then
                        Dim T As Type = GetType(ThugLogger)
                        ' The version is read once per process from the assembly that declares
                        ' ThugLogger, and later Starts reuse the cached string.
                        AssemblyVersion = T.Assembly.GetName().Version.ToString
                    End If
                End SyncLock

                Abort = False
                LogFile = IO.Path.Combine(GameFolder, LogFileProperty)
                ' Each Start creates a new thread and overwrites LogThread. A thread from an
                ' earlier Start that was not stopped keeps running and draining the same shared
                ' queue.
                LogThread = New Thread(AddressOf _LogThread)
                LogThread.Start()
                ' A background thread does not keep the process alive once all foreground threads
                ' have ended.
                LogThread.IsBackground = True
                LogThread.Priority = ThreadPriority.Lowest

                'let thread fully start before going forward
                '  this does make writing to the log very low priority, AND sleeping if it's not ready to even log it
                Dim SleepFirst As Boolean = True
                ' Waits at most five rounds for the thread to set Ready, yielding with Sleep(0) in
                ' each round that finds it unset. Start returns either way, and messages logged
                ' before Ready simply wait in the queue.
                For N As Integer = 1 To 5
                    'log has told us it's waiting, go in a 1 tick sleep cycle until it says it's ready, max sleep: 5
                    SyncLock ReadySync
                        If Not Ready Then
                            SleepFirst = True
                        Else
                            Exit For
                        End If
                    End SyncLock
                    If SleepFirst Then
                        SleepFirst = False
                        Thread.Sleep(0)  'required to enable joint priority for log system
                    End If
                Next
            End Sub
            ''' <summary>
            ''' Sets Abort and aborts the thread. If the abort is raised inside the thread, its
            ''' Finally runs at once. If the call throws and is ignored here, the loop still exits
            ''' at its next Abort check. Either way the Finally writes any queued messages and the
            ''' shutdown banner.
            ''' </summary>
            Public Overridable Sub [Stop]()
                Try
                    Abort = True
                    If LogThread IsNot Nothing Then LogThread.Abort()
                Catch ex As Exception

                Finally
                    Abort = True
                    ' Ready is cleared here, and Start clears it as well, so a later Start waits
                    ' for its own thread to signal Ready.
                    Ready = False
                End Try
            End Sub
            ''' <summary>
            ''' Only queues the text, which reaches the file at the thread's next drain, usually
            ''' within one LogThreadThrottle period. Lines are written exactly as given, with no
            ''' timestamp added.
            ''' </summary>
            Public Sub Log(ByVal Message As String)
                SyncLock MessageSync
                    SyncedMessages.Add(Message)
                End SyncLock
            End Sub
            ''' <summary>
            ''' Opens the log, writes a start banner and sets Ready. It then loops: drain the queue
            ''' to the file and flush, check Abort, sleep for LogThreadThrottle milliseconds, and
            ''' check Abort again. The Finally writes whatever is still queued, adds a shutdown
            ''' banner and closes the file.
            ''' </summary>
            Private Sub _LogThread()
                Dim file As FileStream = Nothing
                Dim sw As StreamWriter = Nothing
                Dim ct As Thread = Thread.CurrentThread
                Try
                    Dim LogActive As Boolean = True

                    Dim AVersion As String = ""
                    SyncLock VersionSync
                        AVersion = AssemblyVersion
                    End SyncLock

                    ' Only the first Start deletes the old log; later ones append to it. A failed
                    ' delete is ignored. If the file is still held open elsewhere, the open below
                    ' throws, the thread ends without writing anything, and Ready is never set.
                    Try
                        If StartStopOpenMode = FileMode.Create AndAlso My.Computer.FileSystem.FileExists(LogFile) Then My.Computer.FileSystem.DeleteFile(LogFile)
                    Catch
                    End Try
                    ' The stream is opened without a FileShare argument, so the default share mode
                    ' of Read applies, and other code cannot open the log for writing while this
                    ' thread holds it.
                    file = New FileStream(LogFile, StartStopOpenMode)
                    sw = New StreamWriter(file)
                    sw.WriteLine(vbNewLine)
                    sw.WriteLine("------------------------------------------------------")
                    ' "hh" gives the 12-hour hour with no AM or PM mark, so a time of 14:05:09 is
                    ' written as "02:05:09:".
                    sw.WriteLine(Format(Date.Now, "hh:mm:ss:") & " - Starting up.")
                    sw.WriteLine("Ambient Wars Revival v" & AVersion & " - Ongoing")
                    sw.WriteLine("LogThreadThrottle: " & LogThreadThrottle.ToString & "(ms)")
                    sw.WriteLine("------------------------------------------------------")
                    sw.Flush()

                    ' Ready is set only after the banner is flushed, so Start's wait ends once the
                    ' file is open and written to.
                    SyncLock ReadySync
                        Ready = True
                    End SyncLock

                    Do While LogActive
                        ' Count is read through the synchronized wrapper before MessageSync is
                        ' taken. The loop bound is taken after locking, so a message added between
                        ' the two is still drained in this pass.
                        If SyncedMessages.Count > 0 Then
                            SyncLock MessageSync
                                For N As Integer = 0 To SyncedMessages.Count - 1

                                    ' With LogThreadThunker at 1000, messages 1 to 1000 are
                                    ' written normally. The 1001st closes, deletes and reopens the
                                    ' file, sets the counter to 1, and is then written as the
                                    ' first line under the new banner. The counter carries across
                                    ' drains, so the clear can fall in any batch.
                                    LogThreadThunkerCurrent += 1
                                    If LogThreadThunkerCurrent > LogThreadThunker Then
                                        LogThreadThunkerCurrent = 1
                                        sw.Flush()
                                        sw.Dispose()
                                        sw = Nothing
                                        If file IsNot Nothing Then
                                            If file.CanWrite Then file.Close()
                                            file.Dispose()
                                        End If
                                        file = Nothing
                                        My.Computer.FileSystem.DeleteFile(LogFile)
                                        ' The file was just deleted, so both Create and Append
                                        ' start it empty here, and everything written before the
                                        ' clear is gone.
                                        file = New FileStream(LogFile, StartStopOpenMode)
                                        sw = New StreamWriter(file)
                                        sw.WriteLine("------------------------------------------------------")
                                        sw.WriteLine("Ambient Wars Revival v" & AVersion & " - Ongoing")
                                        sw.WriteLine("- File Cleared for performance based on thunk " & LogThreadThunker.ToString)
                                        sw.WriteLine("------------------------------------------------------")
                                    End If

                                    sw.WriteLine(SyncedMessages(N))
                                    ' Each entry is blanked once written. The Finally's drain
                                    ' skips blank entries, so if the thread stops partway through
                                    ' this loop, the lines already written are not written again.
                                    SyncedMessages(N) = ""
                                Next
                                ' Clear runs inside the same lock as the writes, so Log calls
                                ' waiting on MessageSync add their messages only after the list is
                                ' empty.
                                SyncedMessages.Clear()
                            End SyncLock
                            sw.Flush()
                        End If

                        If Abort Then
                            Exit Sub
                        End If
                        ' This sleep is the only pacing. With the default of 250, a queued message
                        ' waits up to about a quarter second before it is written.
                        Thread.Sleep(LogThreadThrottle)
                        If Abort Then
                            Exit Sub
                        End If
                    Loop  'until me.stop is called and this thread running this sub is aborted.
                Catch

                Finally

                    ct = Nothing

                    ' The final drain and banner run only if the writer exists. If opening the
                    ' file failed, sw is Nothing, and the queue keeps its messages.
                    If sw IsNot Nothing Then

                        If SyncedMessages.Count > 0 Then
                            SyncLock MessageSync
                                For N As Integer = 0 To SyncedMessages.Count - 1
                                    ' Entries blanked by an interrupted drain are skipped here.
                                    If SyncedMessages(N) <> "" Then
                                        sw.WriteLine(SyncedMessages(N))
                                        SyncedMessages(N) = ""
                                    End If
                                Next
                                SyncedMessages.Clear()
                            End SyncLock
                            sw.Flush()
                        End If

                        sw.WriteLine("------------------------------------------------------")
                        sw.WriteLine(Format(Date.Now, "hh:mm:ss:") & " - Shutting down.")
                        sw.WriteLine("------------------------------------------------------")
                        sw.WriteLine(vbNewLine)
                        sw.Flush()
                        sw.Dispose()
                        sw = Nothing
                    End If

                    ' CanWrite is False once the stream is closed, so Close is called only on an
                    ' open stream, and Dispose follows either way.
                    If file IsNot Nothing Then
                        If file.CanWrite Then file.Close()
                        file.Dispose()
                    End If
                    file = Nothing
                End Try
            End Sub
        End Class 'Used for all actions performed by ThugLogic on the game object to produce diagnostics

        ''' <summary>
        ''' Uses the same queue-and-drain design as ThugLogger, with three differences. The message
        ''' list belongs to each instance, while its lock, flags and counters are Shared. Each line
        ''' gets a date and millisecond timestamp. The sleep is a fixed 555 ms, and the file is
        ''' never cleared.
        ''' </summary>
        Public Class PlayerLogger
            'This class should be constructed with a completely separate filename for use in custom logging
            'originally created to contain diagnostics output from the playerlogger thread
            '  which run continuously, usually 1:1 or greater versus player log function

            Public LogFileProperty As String = "AmbientWars.PlayerLogic.Log"

            ''' <summary>
            ''' A per-instance list guarded by the Shared MessageSync. Two PlayerLogger instances
            ''' keep separate queues, but only one of them can add or drain at a time.
            ''' </summary>
            Private unsyncMessages As New ArrayList
            Private SyncedMessages As ArrayList = ArrayList.Synchronized(unsyncMessages)

            Private LogFile As String = ""
            Private LogThread As Threading.Thread = Nothing

            Public Shared VersionSync As New Object
            Public Shared AssemblyVersion As String = ""
            Public Shared StartStopCount As Integer = 0
            Public Shared StartStopOpenMode As FileMode = FileMode.Create
            Public Shared ReadySync As New Object
            Public Shared Ready As Boolean = False

            Private Shared MessageSync As New Object

            ''' <summary>
            ''' Private and Shared, so it is one flag for all instances. Stop on any instance makes
            ''' every running PlayerLogger thread exit at its next check.
            ''' </summary>
            Private Shared Abort As Boolean = False

            ''' <summary>
            ''' Takes only the folder, since the drain interval is fixed inside the thread. Abort is
            ''' Shared, so Start on one instance also clears a stop that another instance requested,
            ''' unless that thread has already exited.
            ''' </summary>
            Public Overridable Sub Start(ByVal GameFolder As String)
                Ready = False

                ' Same open-mode rule as ThugLogger, with its own Shared counter: the first Start
                ' in the process creates the file, and later ones append to it.
                StartStopCount += 1
                If StartStopCount = 1 Then StartStopOpenMode = FileMode.Create Else StartStopOpenMode = FileMode.Append

                SyncLock VersionSync
                    If AssemblyVersion = "" Then
                        ' The version is taken from the assembly that declares PlayerLogic and
                        ' cached once for all PlayerLogger instances.
                        Dim T As Type = GetType(PlayerLogic)
                        AssemblyVersion = T.Assembly.GetName().Version.ToString
                    End If
                End SyncLock

                Abort = False
                LogFile = IO.Path.Combine(GameFolder, LogFileProperty)
                LogThread = New Thread(AddressOf _LogThread)
                ' The apartment state must be set before Start to take effect.
                ' TrySetApartmentState returns False instead of throwing when it cannot set it.
                LogThread.TrySetApartmentState(ApartmentState.MTA)
                LogThread.Start()
                LogThread.IsBackground = True

                'let thread fully start before continuing
                Dim SleepFirst As Boolean = True
                ' The same bounded wait as in ThugLogger, but each unready round sleeps for 5 ms,
                ' so this wait blocks Start for about 25 ms at most.
                For N As Integer = 1 To 5
                    'log has told us it's waiting, go in a 1 tick sleep cycle until it says it's ready, max sleep: 5
                    SyncLock ReadySync
                        If Not Ready Then
                            SleepFirst = True
                        Else
                            Exit For
                        End If
                    End SyncLock
                    If SleepFirst Then
                        SleepFirst = False
                        Thread.Sleep(5)
                    End If
                Next
            End Sub
            ''' <summary>
            ''' Aborts the thread only if it is still alive, then sets the shared Abort flag. Ready
            ''' stays as it is until the next Start clears it.
            ''' </summary>
            Public Overridable Sub [Stop]()
                Try
                    If LogThread IsNot Nothing AndAlso LogThread.IsAlive Then LogThread.Abort()
                Catch ex As Exception

                Finally
                    Abort = True
                End Try
            End Sub
            ''' <summary>
            ''' Queues the message. The timestamp is taken when the line is written, not when Log is
            ''' called, so it can lag the call by up to the 555 ms sleep.
            ''' </summary>
            Public Sub Log(ByVal Message As String)
                SyncLock MessageSync
                    SyncedMessages.Add(Message)
                End SyncLock
            End Sub
            ''' <summary>
            ''' Opens the log, writes a start banner and sets Ready. It then drains the queue every
            ''' 555 ms, writing each message with a timestamp, until Abort is seen or the thread is
            ''' aborted. The Finally then writes what is left and a shutdown banner.
            ''' </summary>
            Private Sub _LogThread()
                Dim file As FileStream = Nothing
                Dim sw As StreamWriter = Nothing
                Try
                    Dim ct As Thread = Thread.CurrentThread
                    Dim LogActive As Boolean = True

                    ' Builds "<short date> - hh:mm:ss:" plus the milliseconds padded to three
                    ' digits and a space. For 14:05:09.007 the time part is "02:05:09:007 ", with
                    ' a 12-hour hour.
                    Dim tmpmsg As String = Date.Now.ToShortDateString & " - " & Format(Date.Now, "hh:mm:ss:") & Format(DateAndTime.Now.Millisecond, "000 ")
                    Dim AVersion As String = ""
                    SyncLock VersionSync
                        AVersion = AssemblyVersion
                    End SyncLock
                    ' The stream is opened with the default share mode. On the first Start, Create
                    ' truncates any existing file; on later Starts, Append adds to the end.
                    file = New FileStream(LogFile, StartStopOpenMode)
                    sw = New StreamWriter(file)

                    sw.WriteLine(vbNewLine)
                    sw.WriteLine("------------------------------------------------------")
                    sw.WriteLine(tmpmsg & " - Starting up.")
                    sw.WriteLine("Ambient Wars Revival v" & AVersion & " - Ongoing")
                    sw.WriteLine("------------------------------------------------------")
                    sw.Flush()

                    ' Ready is set only after the banner is flushed, which ends Start's wait.
                    SyncLock ReadySync
                        Ready = True
                    End SyncLock

                    Do While LogActive
                        If SyncedMessages.Count > 0 Then
                            SyncLock MessageSync
                                ' The loop bound is read inside the lock, and Log needs the same
                                ' lock, so the batch cannot change while it is written.
                                For N As Integer = 0 To SyncedMessages.Count - 1
                                    tmpmsg = Date.Now.ToShortDateString & " - " & Format(Date.Now, "hh:mm:ss:") & Format(DateAndTime.Now.Millisecond, "000 ")
                                    sw.WriteLine(tmpmsg & " - " & SyncedMessages(N))
                                    ' Blanking the entry marks it written, so the Finally's drain
                                    ' skips it if the thread stops partway through this loop.
                                    SyncedMessages(N) = ""
                                Next
                                SyncedMessages.Clear()
                            End SyncLock
                            sw.Flush()
                        End If

                        If Abort Then
                            Exit Sub
                        End If
                        ' A fixed 555 ms passes between drains, and a Stop that sets Abort is
                        ' noticed only after the current sleep ends.
                        Thread.Sleep(555)
                        If Abort Then
                            Exit Sub
                        End If
                    Loop  'until me.stop is called and this thread running this sub is aborted.
                Catch

                Finally
                    ' The final drain runs only while the stream is still writable. If the open
                    ' failed, or the stream is already closed, queued messages stay in the list.
                    If sw IsNot Nothing AndAlso file IsNot Nothing AndAlso file.CanWrite Then
                        If SyncedMessages.Count > 0 Then
                            SyncLock MessageSync
                                For N As Integer = 0 To SyncedMessages.Count - 1
                                    If SyncedMessages(N) <> "" Then
                                        ' Lines written during shutdown use Date.Now.ToString,
                                        ' which gives the culture's full date and time instead of
                                        ' the loop's millisecond format.
                                        sw.WriteLine(Date.Now.ToString() & " - " & SyncedMessages(N))
                                        SyncedMessages(N) = ""
                                    End If
                                Next
                                SyncedMessages.Clear()
                                sw.Flush()
                            End SyncLock
                        End If

                        sw.WriteLine("------------------------------------------------------")
                        sw.WriteLine(Date.Now.ToString() & " - Shutting down.")
                        sw.WriteLine("------------------------------------------------------")
                        sw.WriteLine(vbNewLine)
                        sw.Flush()
                        sw.Dispose()
                        sw = Nothing
                    End If
                    ' CanWrite is False on a closed stream, so Close is called only while the
                    ' stream is open, and Dispose runs either way.
                    If file IsNot Nothing Then
                        If file.CanWrite Then file.Close()
                        file.Dispose()
                        file = Nothing
                    End If
                End Try
            End Sub
            Public Sub New()

            End Sub
        End Class 'Used for all actions performed by Player to produce diagnostics

    End Class 'High level class for all settings for both Civ and Thug systems

    ''' <summary>
    ''' Holds the player options. Init fills them only from "Player." lines, and any field it does
    ''' not read keeps its initializer.
    ''' </summary>
    Public Class PlayerSettings
        Inherits GenericSettingsBase
        Public Include As Boolean = False
        Public ShowDebug As Boolean = False
        Public UseFileLog As Boolean = False
        ''' <summary>
        ''' Init's fallback for a missing TickRate is 5000, so this 10000 holds only when Init was
        ''' not called or returned False.
        ''' </summary>
        Public TickRate As Integer = 10000
        Public WillFlyThroughWindscreen As Boolean = True
        Public Armor As Integer = 100
        Public Health As Integer = 100
        Public ClearWantedLevelOnTick As Boolean = False

        Public RefreshArmorOnTick As Boolean = False
        Public RefreshHealthOnTick As Boolean = False
        Public CanBeDraggedOutOfVehicle As Boolean = True
        Public CanBeKnockedOffBike As Boolean = True 'i.e. hitwall, crash, driveby with rocket or grenade
        Public AutoRepairVehicle As Boolean = False
        Public AutoRepairThreshold As Integer = 65
        Public AutoRepairForceIfBurningMotor As Boolean = False
        Public AutoRepairForceIfBurningTank As Boolean = False
        Public MaxWantedLevel As Integer = 6
        Public RefreshAmmoOnTick As Boolean = True
        Public RefreshAmmoAmount As Integer = 10
        Public RefreshAmmoInClipAmount As Integer = 0
        Public HighSpeedRefresh As Boolean = False
        ''' <summary>
        ''' When the file omits HighSpeedRefreshRate, the initializer and Init's fallback agree at
        ''' 50.
        ''' </summary>
        Public HighSpeedRefreshRate As Integer = 50

        'Thread Logic
        Public Invulnerable As Boolean = False  'Player can't be damaged at all
        Public InvulnerableFromBullets As Boolean = False
        Public InvulnerableFromFire As Boolean = False
        Public InvulnerableFromExplosions As Boolean = False
        Public InvulnerableFromFalling As Boolean = False
        Public InvulnerableFromMelee As Boolean = False

        Public InvulnerableCar As Boolean = False
        Public InvulnerableCarFromBullets As Boolean = False
        Public InvulnerableCarFromFire As Boolean = False
        Public InvulnerableCarFromExplosions As Boolean = False
        Public InvulnerableCarFromCollisions As Boolean = False
        Public InvulnerableCarFromMelee As Boolean = False

        'THUNKER Refresh Health
        Public RefreshArmorAmount As Integer = 15
        Public RefreshHealthAmount As Integer = 15
        Public ThrottleCode As Integer = 50

        ''' <summary>
        ''' Init neither reads nor fills this list or its file name; they keep whatever other code
        ''' puts in them.
        ''' </summary>
        Public SpawnableCarsList As New ArrayList
        Public SpawnableCarsListFile As String = "AmbientWarsSpawnableCarsListFile.txt"

        'Diag Op - SpawnableCars
        Public SpawnableCarsWarpToDriverSeat As Boolean = True
        Public SpawnableCarsReplaceLast As Boolean = True
        Public SpawnableCarsAutoSortList As Boolean = True
    End Class 'Contains settings for use in the Player System

    ''' <summary>
    ''' Holds the thug options and is the base of CivSettings, so every field here also exists on a
    ''' CivSettings object. Init fills them from "Thug.", or for CivSettings only a first group of
    ''' them from "Civ." lines.
    ''' </summary>
    Public Class ThugSettings
        Inherits GenericSettingsBase
        Public Include As Boolean = True
        ''' <summary>
        ''' Init clears ShowDebug before it reads the file, so this True survives only on an object
        ''' Init was never called on.
        ''' </summary>
        Public ShowDebug As Boolean = True
        Public UseFileLog As Boolean = False

        Public MaxArmorMin As Integer = 50
        Public MaxArmorMax As Integer = 250
        Public MaxHealthMin As Integer = 50
        Public MaxHealthMax As Integer = 250
        Public AmmoMin As Integer = 100
        ''' <summary>
        ''' This 2000 holds only without a successful load; a loaded file that omits AmmoMax gives
        ''' 500.
        ''' </summary>
        Public AmmoMax As Integer = 2000
        Public MoneyMin As Integer = 5
        Public MoneyMax As Integer = 800

        Public CreateBlip As Boolean = True
        Public AttackPoliceOnSight As Boolean = True
        Public SenseRange As Integer = -1
        ''' <summary>
        ''' A list of Weapon values that Init does not touch; it starts empty.
        ''' </summary>
        Public AvailableWeapons As New System.Collections.Generic.List(Of Weapon)

        'ThugLogic - Base
        Public WillDoDrivebys As Boolean = True
        Public AccuracyMin As Integer = 50
        ''' <summary>
        ''' A loaded file that omits AccuracyMax gives 85, not this 100.
        ''' </summary>
        Public AccuracyMax As Integer = 100
        Public WantedByPoliceMaxChance As Integer = 10
        Public AlsoAttacksPlayerMaxChance As Integer = 10
        Public MaxStreetThugCanExist As Integer = 8
        Public MinStreetThugSpawnDistance As Integer = 40
        Public MaxStreetThugSpawnDistance As Integer = 75
        Public MaxStreetThugRetentionDistance As Integer = 100
        Public MaxPollRadius As Integer = 200
        Public MaxChanceStreetThugCreated As Integer = 3
        Public MinDistancePopInVehicle As Integer = 40

        Public MaxChanceVehicleGetsTrashed As Integer = 25
        Public MaxChanceDriverHeartattack As Integer = 5
        Public MaxChanceOccupantCombusts As Integer = 15

        Public MaxChanceDriverHeartBurn As Integer = 4

        'ThugLogic - THUNKER - Dense Pedestrians
        Public PedDensityNormal As Integer = 1
        Public PedDensityBoost As Integer = 3

        'ThugLogic - Extra Mayhem (Windshield, Vehicle Explosions)
        Public UseExtraMayhem As Boolean = True
        Public MaxChanceExtraMayhem As Integer = 5
        Public MinDistanceExtraMayhem As Integer = 150
        Public MaxDistanceExtraMayhem As Integer = 250
        Public ExtraMayhemPollRadius As Integer = 75
        Public MayhemMinVerticalForce As Integer = 4
        Public MayhemMaxVerticalForce As Integer = 12

        'Mayhem Limiters by Object
        Public MaxChanceCarExplosion As Integer = 4
        Public MaxChanceCarGasStuck As Integer = 2
        Public MaxGasStuckSpeed As Integer = 60
        Public MaxChanceVisualExplosion As Integer = 2
        Public MaxChanceCarBadDriver As Integer = 2
        Public MaxChanceEngineFire As Integer = 3
        Public MaxChanceGasTankFire As Integer = 3
        Public MaxChancePedExplosion As Integer = 6
        Public MaxMayhemPerTick As Integer = 5
        Public MaxMayhemTotalActiveAllowed As Integer = 8

        Public WeaponMaxChanceAssaultRifle_AK47 As Integer = 99000
        Public WeaponMaxChanceAssaultRifle_M4 As Integer = 99000
        Public WeaponMaxChanceBarettaShotgun As Integer = 99000
        Public WeaponMaxChanceBaseballBat As Integer = 99000
        Public WeaponMaxChanceBasicShotgun As Integer = 99000
        Public WeaponMaxChanceBasicSniperRifle As Integer = 99000
        Public WeaponMaxChanceDesertEagle As Integer = 99000
        Public WeaponMaxChanceGlock As Integer = 99000
        Public WeaponMaxChanceGrenades As Integer = 99000
        Public WeaponMaxChanceKnife As Integer = 99000
        Public WeaponMaxChanceMolotovCocktails As Integer = 99000
        Public WeaponMaxChanceMP5 As Integer = 99000
        Public WeaponMaxChanceRocketLauncher As Integer = 99000
        Public WeaponMaxChanceSniperRifle_M40A1 As Integer = 99000
        Public WeaponMaxChanceUzi As Integer = 99000
        Public AmbientWarsModelListFile As String = "AmbientWarsModelList.txt"
        Public ThrottleCode As Integer = 200
        Public ThrottleCodeFine As Integer = 20

        Public WarTickRate As Integer = 5000
        Public DropsWeaponsOnDeath As Boolean = False

        Public MaxChanceViolentOccupantsAhead As Integer = 2
        Public MaxViolentOccupantsAhead As Integer = 8
        Public MinCarForwardViolenceConeAmount As Integer = 5
        Public MaxCarForwardViolenceConeAmount As Integer = 45
        Public MaxChanceViolentOccupantsTorchDriver As Integer = 3

        Public UseCarCrews As Boolean = True
        Public UseStreetThugs As Boolean = True

        Public AmbientWarsCrewCarExclusionFile As String = "AmbientWarsCrewCarExclusionList.txt"
        ''' <summary>
        ''' Only the exclusion file's name is loaded by Init; this list starts empty and Init does
        ''' not fill it.
        ''' </summary>
        Public CrewCarExclusionList As New ArrayList
        Public MaxChanceCarCrewCreated As Integer = 2
        Public MaxChanceCarCrewIsFull As Integer = 4
        Public MaxChanceCarCrewHasTargets As Integer = 4
        Public MaxChanceCarCrewInAnarchy As Integer = 5
        Public MaxChanceCarCrewNapalm As Integer = 5
        Public MaxCarCrewsPerTick As Integer = 2
        Public MaxCarCrews As Integer = 4
        Public MaxCarCrewMembers As Integer = 2
        Public MinCarCrewPollRadius As Integer = 40
        Public MaxCarCrewPollRadius As Integer = 130
        Public MaxCarCrewRetentionDistance As Integer = 150
        Public MaxCrewAge As Integer = 5 'minutes
        Public MaxStreetAge As Integer = 5 'minutes
        ''' <summary>
        ''' Declared without a type, so the field is an Object. Init stores the parsed Int32 in it
        ''' as a boxed value.
        ''' </summary>
        Public MaxCarCrewLeaderTargetPollRadius = 25
        Public MaxChanceCrewMemberHasDriveByWeapon As Integer = 2 'between regular and crews

        Public DumpMemoryOnWarTick As Boolean = False
        Public DumpPedInfoBlock As Boolean = False

        ''' <summary>
        ''' These 250 and 1000 match Init's fallbacks. ThugLogger's own Shared copies start at 1000
        ''' and 100 until Start overwrites them with its arguments.
        ''' </summary>
        Public LogThreadThrottle As Integer = 250
        Public LogThreadThunker As Integer = 1000
    End Class 'Contains settings for use in Both Civ and Thug Systems

    ''' <summary>
    ''' Adds no fields of its own. It differs from ThugSettings only through the type tests in Init,
    ''' CON and LoadSettingsFile, which give it the "Civ." prefix and a shorter set of keys.
    ''' </summary>
    Public Class CivSettings
        Inherits ThugSettings
    End Class 'Contains settings for use in the Civ System

End Class
