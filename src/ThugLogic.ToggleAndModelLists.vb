' Starts, stops and supplies the Ambient Wars thug script. The constructor arms the script only in
' single-player. ToggleAmbientWar either starts a war or tears it down: starting loads settings
' from AmbientWars.ini, starts the logger, reads the thug-model and crew-car exclusion files,
' raises ped density, creates Meta with its maintenance timer and sets the tick interval; shutdown
' undoes each of these. ThugModelList, filled by LoadThugModelList, feeds GetRandomThugModel and
' two diagnostic routines that spawn or hash every listed model. PS and PL are created lazily by
' whichever entry point runs first and are released on shutdown, so the next start reads the ini
' file again.
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms
Imports System.IO
Imports WarTools


Partial Public Class ThugLogic
    Inherits Script

#Region "Testing Space"

    ''' <summary>
    ''' Spawns every model in ThugModelList one at a time, 10 units along X from the player, then
    ''' deletes it, so the log shows which names produce a ped; with 40 models it blocks the script
    ''' for at least 40 seconds because of the per-model Wait.
    ''' </summary>
    Friend Sub TestLoadingAllModels()

        Static t As String = "TestLoadingAllModels() "

        Try

            If BUG Then LOG(t + "Testing Models", True)

            If ThugModelList IsNot Nothing AndAlso ThugModelList.Count > 0 Then
                If BUG Then LOG(t + "Total Models: " + ThugModelList.Count.ToString(), False)

                ' Vector3 is a value type, so changing TempPos.X moves only the spawn point and
                ' not the player.
                Dim TempPos As Vector3 = Player.Character.Position
                TempPos.X += 10

                For idx As Integer = 0 To ThugModelList.Count - 1
                    If BUG Then LOG(t + "Creating a Model: " & ThugModelList(idx), True)
                    Dim md As New Model(DirectCast(ThugModelList(idx), String))
                    Dim ThugPed As Ped = World.CreatePed(md, TempPos)

                    If Exists(ThugPed) Then
                        If BUG Then LOG(t + "Model worked", True)
                    Else
                        If BUG Then LOG(t + "Didn't create a ped.", True)
                    End If

                    If BUG Then LOG(t + "Sleeping for 1 sec", True)
                    Wait(1000)

                    ' Each test ped is deleted before the next model is tried, so no more than one
                    ' test ped from this loop exists at a time.
                    If Exists(ThugPed) Then
                        ThugPed.NoLongerNeeded()
                        ThugPed.Delete()
                        ThugPed = Nothing
                    End If
                Next

                If BUG Then LOG(t + "Done with model test.", True)
            Else
                ' Nothing is spawned or returned on this branch; the message text is shared with
                ' GetRandomThugModel.
                If BUG Then LOG(t + "WARNING: ModelList is null or emtpy. Returning a bouncer...", True)
            End If


        Catch ex As Exception
            LOG(t + "[E] - " + ex.Message, True)
        End Try

    End Sub

#End Region

#Region "ThugLogic Class Vars"

    ''' <summary>
    ''' Seeded with the current millisecond, so the seed is always one of 1000 values from 0 to 999.
    ''' </summary>
    Dim Rand As New Random(DateTime.Now.Millisecond)
    ''' <summary>
    ''' Counts ticks during a war; shutdown multiplies it by WarTickRate to report the active time,
    ''' and both start and stop reset it to zero.
    ''' </summary>
    Dim TotalWarTicksDone As Integer = 0

    Dim ThugAgeCurrent As Integer = 0
    Dim ThugAgeMax As Integer = 0

    ''' <summary>
    ''' Settings from AmbientWars.ini. Shutdown sets this to Nothing, which forces a fresh read on
    ''' the next toggle.
    ''' </summary>
    Dim PS As ThugSettings = Nothing
    Dim MyToggleState As Boolean = False
    ''' <summary>
    ''' While a war runs, this 4000 ms timer drives MetaMaintenanceTick; it is created and destroyed
    ''' only inside MetaSync.
    ''' </summary>
    Dim MetaGarbageCollectionTimer As GTA.Timer = Nothing
    ''' <summary>
    ''' Model names read from the model list file; entries are trimmed but keep their case.
    ''' </summary>
    Dim ThugModelList As ArrayList = Nothing
    Dim MS As Integer = 0
    Dim Stamp As String = ""


    Dim HotKey As Keys = Keys.F9

    Dim StreetAgeCurrent As Integer = 0
    Dim StreetAgeMax As Integer = 0

    Friend Meta As _Meta = Nothing

#End Region

    ''' <summary>
    ''' Outside single-player the script is left with only a message and a very long interval, so
    ''' its tick almost never fires.
    ''' </summary>
    Public Sub New()

        If Game.MultiplayerGameMode = GTA.GameMode.SinglePlayer Then

            BindHotKey()

            TogSync.SCRIPTS_ThugLogic = Me
            ' A 999999 ms interval keeps the tick idle until ToggleAmbientWar sets it to
            ' WarTickRate.
            Me.Interval = 999999
            ' The key-stroke timer is created only once, even if this constructor runs again while
            ' the shared timer still exists.
            If TimerMissedKeyStrokes Is Nothing Then
                TimerMissedKeyStrokes = New GTA.Timer(333, False)
                AddHandler TimerMissedKeyStrokes.Tick, AddressOf TimerMissedKeyStrokesTick
                TimerMissedKeyStrokes.Start()
            End If
        Else
            Game.DisplayText("AW only operates in SP mode.", 15000)
            Me.Interval = 999999
        End If
    End Sub


    Private Sub WaitOnPlayer_DISABLED(Optional ByVal TimeToWait As Integer = 500)

        Static u As String = "WaitOnPlayer()   "


        Dim infinite As String = ""

        ' Static guard against reentry; Finally clears it, including after the Exit Sub for a dead
        ' player.
        Static bSafety As Boolean = False
        If bSafety Then Return
        Try
            bSafety = True
            ENTER(u)

            Dim PlayerIsBusy As Boolean = False

            infinite = "If Player.Character.isDead Then Exit Sub"
            If BUG Then LOG(u + infinite, False)
            If Player.Character.isDead Then Exit Sub

            Do
                infinite = "If Player.Character.isGettingIntoAVehicle Then PlayerIsBusy = True" : If BUG Then LOG(u + infinite, False)
                If Player.Character.isGettingIntoAVehicle Then PlayerIsBusy = True

                If BUG Then LOG(u + "PlayerIsBusy = " + PlayerIsBusy.ToString, False)

                infinite = "If Not PlayerIsBusy AndAlso Player.Character.isGettingUp Then PlayerIsBusy = True" : If BUG Then LOG(u + infinite, False)
                If Not PlayerIsBusy AndAlso Player.Character.isGettingUp Then PlayerIsBusy = True
                If BUG Then LOG(u + "PlayerIsBusy = " + PlayerIsBusy.ToString, False)
                infinite = "If Not PlayerIsBusy AndAlso Player.Character.isDead Then PlayerIsBusy = True" : If BUG Then LOG(u + infinite, False)
                If Not PlayerIsBusy AndAlso Player.Character.isDead Then PlayerIsBusy = True
                If BUG Then LOG(u + "PlayerIsBusy = " + PlayerIsBusy.ToString, False)

                infinite = "If PlayerIsBusy Then" : If BUG Then LOG(u + infinite, False)
                ' A busy state resets the flag and repeats the checks; only a pass with no busy
                ' condition leaves the loop.
                If PlayerIsBusy Then
                    infinite = "PlayerIsBusy = False" : If BUG Then LOG(u + infinite, False)
                    PlayerIsBusy = False
                    infinite = "Me.Wait(TimeToWait)" : If BUG Then LOG(u + infinite, False)
                    infinite = "GoTo Waiting" : If BUG Then LOG(u + infinite, False)
                Else
                    Exit Do
                End If
            Loop
            If BUG Then LOG(u + "Done", False)

        Catch ex As Exception
            CON(u + ex.Message, False)
        Finally
            EXT(u)
            bSafety = False
        End Try

    End Sub

    Public ReadOnly Property PlayerLock() As GTA.Player
        Get
            ' The player is read inside PlayerScriptSync so it is not read while another holder
            ' of that lock is running.
            SyncLock ScriptLocking.PlayerScriptSync
                Return Me.Player
            End SyncLock
        End Get
    End Property

#Region "ModelHash List"

    ''' <summary>
    ''' Diagnostic routine. It makes sure the settings exist, runs the logger just long enough to
    ''' load the model list and log the hash of each model the game recognises, then stops the
    ''' logger and drops it.
    ''' </summary>
    Friend Sub CreateModelHashList()

        Static v As String = "CreateModelHashList() "
        Try
            If PS Is Nothing Then
                PS = New ThugSettings()
                AddHandler PS.ConEvent, AddressOf GENERICEVENT_ProcessConEvent
                PS.Init(Game.InstallFolder + "\scripts", "AmbientWars.ini")
            End If

            If PL Is Nothing Then
                PL = New GenericSettingsBase.ThugLogger()
            End If
            ' The logger starts before LoadThugModelList so that its messages are captured;
            ' PL.Stop below ends that capture.
            PL.Start(Path.Combine(GTA.Game.InstallFolder, "scripts\"), PS.LogThreadThrottle, PS.LogThreadThunker)

            If ThugModelList Is Nothing Then ThugModelList = New ArrayList()
            ' LoadThugModelList appends and does not clear, so calling this after a list is
            ' already loaded adds each name a second time.
            LoadThugModelList()

            If ThugModelList IsNot Nothing AndAlso ThugModelList.Count > 0 Then
                If BUG Then LOG(v + "ThugModelList has " + ThugModelList.Count.ToString() + " models available.", True)

                For idx As Integer = 0 To ThugModelList.Count - 1
                    Dim mod0 As New Model(DirectCast(ThugModelList(idx), String))
                    ' Only models that Exists accepts are logged, so unknown names are silently
                    ' left out of the hash dump.
                    If Exists(mod0) Then
                        LOG(" |  " + mod0.Hash.ToString(), True)
                    End If
                Next
            Else
                LOG(v + "ModelList is null or emtpy. Returning a bouncer...", False)
            End If
            PL.Stop()
            PL = Nothing

        Catch ex As Exception
            LOG(v, ex)
        End Try
    End Sub

#End Region

#Region "Toggle Ambient Wars"

    ''' <summary>
    ''' Runs after the toggle state has flipped, and either starts or stops the war to match
    ''' ScriptLocking.IsAmbientWarActive. Ready is False for the duration; the multiplayer and
    ''' Include=False exits leave it False.
    ''' </summary>
    Friend Sub ToggleAmbientWar()

        ' Entering and leaving at once makes this call wait until any current holder of ToggleSync
        ' releases it, without holding the lock afterward.
        SyncLock ScriptLocking.ToggleSync
        End SyncLock

        Static w As String = "ToggleAmbientWar()   "
        If PS Is Nothing Then
            PS = New ThugSettings()
            AddHandler PS.ConEvent, AddressOf GENERICEVENT_ProcessConEvent
            PS.Init(Game.InstallFolder + "\scripts", "AmbientWars.ini")
        End If
        If PL Is Nothing Then
            PL = New GenericSettingsBase.ThugLogger()
        End If

        If BUG Then LOG(w + "Syncing for ThugTick", False)
        ' The same trick with WarTickSync waits for a running war tick to finish before settings
        ' and Meta are changed.
        SyncLock WarTickSync
            If BUG Then LOG(w + "Got the sync object. Continue.", False)
        End SyncLock

        ' The method proceeds only while MyToggleState and IsAmbientWarActive agree; otherwise it
        ' returns before Ready is touched.
        If MyToggleState <> ScriptLocking.IsAmbientWarActive Then
            If BUG Then LOG(w + "ToggleState <> IsAmbient.", False)
            Exit Sub
        End If

        Ready = False

        Try

            If Game.MultiplayerGameMode <> GTA.GameMode.SinglePlayer Then

                Dim errmsg As String = "Ambient Wars can not be used in multiplayer games."

                GTA.Game.DisplayText(errmsg, 15000)
                Game.Console.Print(errmsg)
                Exit Sub
            End If


            ' With Include off in the ini file, the script is parked on a long interval and
            ' nothing else is set up or torn down.
            If PS IsNot Nothing AndAlso PS.Include = False Then
                If PS.UseFileLog Then CON(w + "ThugLogic Included = False. Nothing to do. Bail.", False)
                Game.Console.Print("AW OFF - ThugLogic (Included = False).")
                If BUG Then LOG(w + "AW OFF - ThugLogic (Included = False).", False)
                Me.Interval = 99999
                Exit Sub
            End If

            ' Shutdown path. Every resource the start path created is released here, in an order
            ' that keeps Meta access inside MetaSync and stops the logger last so the closing
            ' lines still reach it.
            If ScriptLocking.IsAmbientWarActive = False Then
                CONF("(ThugLogic) The War is Over. Thugs will be cleaned up regardless of status.")
                Print("The War is over...", True, 2000)
                If BUG Then
                    LOG(w + "---------------------------------------", False)
                    LOG(w + "Total WarTicks for last run: " + Me.TotalWarTicksDone.ToString, False)
                    LOG(w + "WarTick Rate: " + PS.WarTickRate.ToString, False)
                    ' TimeSpan milliseconds equal WarTickRate times the ticks done; for example,
                    ' 500 ms × 120 ticks = 60000 ms, shown as 00:01:00.
                    Dim warticks As New TimeSpan(0, 0, 0, 0, Me.PS.WarTickRate * Me.TotalWarTicksDone)

                    LOG(w + "Total Time Active: " + warticks.ToString(), False)
                    LOG(w + "---------------------------------------", False)
                    warticks = Nothing
                End If
                TotalWarTicksDone = 0

                ' The timer is stopped and unhooked before Meta is cleared, so MetaMaintenanceTick
                ' cannot run against a Meta that is being emptied.
                SyncLock MetaSync

                    If MetaGarbageCollectionTimer IsNot Nothing Then
                        MetaGarbageCollectionTimer.Stop()
                        RemoveHandler MetaGarbageCollectionTimer.Tick, AddressOf MetaMaintenanceTick
                        MetaGarbageCollectionTimer = Nothing
                    End If

                    If Meta IsNot Nothing Then Meta.ClearAll()

                    Meta = Nothing

                End SyncLock


                ' Kept in its own Try so that a failure here does not skip restoring ped density
                ' and closing the log.
                Try
                    RemoveHandler PS.ConEvent, AddressOf GENERICEVENT_ProcessConEvent
                Catch ex As Exception
                    CON("[E] - " + w + ex.Message, False)
                End Try

                ' Single.Parse throws if PedDensityNormal is not a number; the outer Catch then
                ' leaves Ready False and the rest of the shutdown undone.
                GTA.World.PedDensity = Single.Parse(PS.PedDensityNormal)
                PS = Nothing

                ' Clearing the list lets the next start reload it without duplicates, since
                ' LoadThugModelList only appends.
                If ThugModelList IsNot Nothing Then ThugModelList.Clear()

                CONF("---------------------------------------------------------------------------------------------------------")
                Me.CONF("(ThugLogic) Shutting down log: " + DateAndTime.Now.ToString)
                CONF("---------------------------------------------------------------------------------------------------------")
                PL.Stop()
                PL = Nothing

            Else

                ' Start path. Settings are recreated if shutdown dropped them, then the logger,
                ' lists, ped density, weapon drops, Meta and tick rate are set in that order.
                Me.TotalWarTicksDone = 0

                If PS Is Nothing Then
                    PS = New ThugSettings()
                    AddHandler PS.ConEvent, AddressOf GENERICEVENT_ProcessConEvent
                    PS.Init(Game.InstallFolder + "\scripts", "AmbientWars.ini")
                End If

                ' The logger is started before anything else is logged, because shutdown stopped
                ' it and set PL to a new, unstarted logger at the top of this method.
                PL.Start(Path.Combine(GTA.Game.InstallFolder, "scripts\"), PS.LogThreadThrottle, PS.LogThreadThunker)
                PL.Log("ThugLogic.Include = " + PS.Include.ToString)
                If PS.Include = False Then
                    If PS.ShowDebug OrElse PS.UseFileLog Then CON(w + "ThugLogic will not be included", False)
                    Me.Interval = 999999
                Else
                    CONF("(ThugLogic) The War is Starting...")
                    Print("The War is starting...", True, 2000)

                    If Me.PedsListScriptTick Is Nothing Then PedsListScriptTick = New ArrayList()
                    If ThugModelList Is Nothing Then ThugModelList = New ArrayList()

                    ' The boosted density is parsed the same way as the normal one and is undone
                    ' on shutdown.
                    GTA.World.PedDensity = Single.Parse(PS.PedDensityBoost)

                    If PS.ShowDebug OrElse PS.UseFileLog Then CON(w + "ThugLogic will be included.", False)

                    If PS.ShowDebug OrElse PS.UseFileLog Then CON(w + "Loading Thug Model List...", False)
                    LoadThugModelList()
                    If PS.ShowDebug OrElse PS.UseFileLog Then CON(w + "Loading Crew Car Exclusions...", False)
                    LoadCrewCarExclusionList()

                    If PS.WarTickRate <= 249 Then
                    End If

                    ' Passes 0 or 1 to the native so dead peds do or do not drop weapons,
                    ' following the DropsWeaponsOnDeath setting.
                    If PS.DropsWeaponsOnDeath = False Then
                        [Function].Call("SET_DEAD_PEDS_DROP_WEAPONS", 0)
                    Else
                        [Function].Call("SET_DEAD_PEDS_DROP_WEAPONS", 1)
                    End If

                    ' Meta and its maintenance timer are created only if absent, so a repeated
                    ' start keeps the existing ones.
                    SyncLock MetaSync
                        If Meta Is Nothing Then Meta = New _Meta(Me, PS)
                        If MetaGarbageCollectionTimer Is Nothing Then
                            MetaGarbageCollectionTimer = New GTA.Timer(4000, False)
                            AddHandler MetaGarbageCollectionTimer.Tick, AddressOf MetaMaintenanceTick
                            MetaGarbageCollectionTimer.Start()
                        End If
                    End SyncLock

                    ' From here on, the script ticks every WarTickRate milliseconds, and those
                    ' ticks are what TotalWarTicksDone counts.
                    Me.Interval = PS.WarTickRate


                End If

            End If

            ' Reached only after a full start or stop; an exception above leaves Ready False.
            Ready = True

        Catch ex As Exception
            CONF("[E] - " + w + ex.Message)
            Ready = False
        End Try

    End Sub

#End Region

#Region "GetRandomThugModel"

    ''' <summary>
    ''' Returns a uniformly random model from ThugModelList. If the list is missing or empty, or if
    ''' anything throws, it returns M_Y_BOUNCER_02 instead, so callers always get a Model.
    ''' </summary>
    Friend Function GetRandomThugModel() As Model

        Static x As String = "GetRandomThugModel()   "
        Try

            If ThugModelList IsNot Nothing AndAlso ThugModelList.Count > 0 Then
                If BUG Then LOG(x + "ThugModelList has " + ThugModelList.Count.ToString() + " models available.", True)
                ' Next(1, Count + 1) yields 1 to Count, and the decrement maps that to 0 to Count
                ' − 1; with 3 models, 1/2/3 become indexes 0/1/2.
                Dim idx As Integer = Rand.Next(1, ThugModelList.Count + 1)
                idx -= 1
                If BUG Then LOG(x + "Returning a Model: " & ThugModelList(idx), True)
                Dim md As New Model(DirectCast(ThugModelList(idx), String))
                If BUG Then LOG(x + "GTA.Model object: " + md.ToString(), True)
                Return md
            Else
                LOGW(x + "ModelList is null or emtpy. Returning a bouncer...", True)
                Return New Model("M_Y_BOUNCER_02")
            End If

        Catch ex As Exception

            CONF("[E] - " + x + ex.Message)
            CONF("[E] - " + x + "Returning a default model since something went wrong in GetRandomThugModel")
            Return New Model("M_Y_BOUNCER_02")

        End Try
    End Function


#End Region

#Region "LoadCrewCarExclusionList"

    ''' <summary>
    ''' Rebuilds PS.CrewCarExclusionList from the exclusion file in the scripts folder. If the file
    ''' cannot be opened, the outer Catch logs the error and the list is left empty.
    ''' </summary>
    Private Sub LoadCrewCarExclusionList()

        Static y As String = "LoadCrewCarExclusionList()   "
        Try
            If Me.PS.CrewCarExclusionList Is Nothing Then
                PS.CrewCarExclusionList = New ArrayList()
            End If

            ' Cleared first so that each start replaces the exclusions instead of adding to them.
            PS.CrewCarExclusionList.Clear()

            If PS.ShowDebug OrElse PS.UseFileLog Then CON(y + "Loading " + PS.AmbientWarsCrewCarExclusionFile, False)

            Dim fs As New FileStream(Game.InstallFolder + "\scripts\" + PS.AmbientWarsCrewCarExclusionFile, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim sr As New StreamReader(fs)
            Dim x As String = ""

            While sr.EndOfStream = False

                ' Exclusion names are trimmed and upper-cased before being stored, unlike thug
                ' model names, which keep their case.
                x = sr.ReadLine().Trim.ToUpper()
                If x <> "" Then
                    If x.StartsWith("//") Then Continue While
                    If x.StartsWith("#") Then Continue While

                    If PS.ShowDebug OrElse PS.UseFileLog Then CON(y + "Adding Exclusion Model: " + x, False)
                    PS.CrewCarExclusionList.Add(x)
                End If

            End While

            ' The reader and stream are closed in their own Try, so a failure while closing is
            ' logged without losing the exclusions already read.
            Try
                sr.Close()
                sr.Dispose()
                sr = Nothing

                If fs.CanRead Then
                    fs.Close()
                    fs.Dispose()
                End If
                fs = Nothing
            Catch ex As Exception
                CONF(y + ex.Message)
            End Try


            If PS.ShowDebug OrElse PS.UseFileLog Then CON(y + "Total Crew Car Exclusions = " + PS.CrewCarExclusionList.Count.ToString, False)

        Catch ex As Exception
            CONF("[E] - " + y + ex.Message)
        End Try
    End Sub

#End Region

#Region "LoadThugModelList"

    ''' <summary>
    ''' Appends the trimmed, non-blank lines of the model list file to ThugModelList, skipping lines
    ''' that start with // or #; a missing file is logged by the outer Catch, and the list keeps
    ''' whatever it held before.
    ''' </summary>
    Private Sub LoadThugModelList()

        Static z As String = "LoadThugModelList()   "
        Try
            If ThugModelList Is Nothing Then ThugModelList = New ArrayList()

            If BUG Then LOG(z + "Loading " & PS.AmbientWarsModelListFile, False)

            Dim fs As New FileStream(Game.InstallFolder + "\scripts\" + PS.AmbientWarsModelListFile, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim sr As New StreamReader(fs)
            Dim x As String = ""

            While sr.EndOfStream = False

                ' Trim runs before the comment checks, so an indented "// note" or "# note" is
                ' still skipped.
                x = sr.ReadLine().Trim()

                If x <> "" Then
                    If x.StartsWith("//") Then Continue While
                    If x.StartsWith("#") Then Continue While
                    ' Duplicate names are kept, which gives a repeated model proportionally more
                    ' weight in GetRandomThugModel.
                    ThugModelList.Add(x)
                End If
            End While

            Try
                sr.Close()
                sr.Dispose()
                sr = Nothing

                If fs.CanRead Then
                    fs.Close()
                    fs.Dispose()
                End If
                fs = Nothing
            Catch ex As Exception
                CONF(z + ex.Message)
            End Try

            If PS.ShowDebug OrElse PS.UseFileLog Then
                CON(z + "Total Thug Models Available = " + ThugModelList.Count.ToString, False)
            End If

        Catch ex As Exception
            CONF("[E] - " + z + ex.Message)
        Finally
        End Try

    End Sub

#End Region


End Class
