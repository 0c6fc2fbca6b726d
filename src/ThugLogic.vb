Partial Public Class ThugLogic
    Inherits GTA.Script
    Friend Shared SyncRoot As New Object
    Friend Shared WarTickSync As New Object
    Private Shared _Ready As Boolean = False
    Private Shared ELC As String = "[ELC] - "
    ' Set to 250 for dev, so you can enable logging
    Private Shared WarTimerMinTickRate As Integer = 250
    Friend Shared MetaSync As New Object
    Friend Shared WorldSync As New Object

    Friend Const CR2 As String = vbCrLf & vbCrLf

    '' Age increases over time, and increases the overall aggressivness level

    Friend TimerMissedKeyStrokes As GTA.Timer
    Private PedsListScriptTick As ArrayList

    Friend PL As WarTools.GenericSettingsBase.ThugLogger

#Region "Constructor and Init"

    Private Sub Temp()

    End Sub

    Public Sub Abort()
        Dim R = "Abort() "
        Try
            Print("Shadowed Abort....", True, 10000)

            ' PL may not exist yet if Abort runs before logging is set up.
            If Not PL Is Nothing Then
                LOG(R & "This is a test from Abort")
            End If

        Catch ex As Exception
            Print(R, ex, False, 2000)
        End Try
    End Sub

    '' KEEP THIS
    ' This is so ScriptLocking can prevent multiple instances from 
    ' being ran
    Friend Shared Property Ready As Boolean
        Get
            Dim R As Boolean
            ' Reads and writes share SyncRoot, so other threads see a consistent value through
            ' ScriptLocking.
            SyncLock ThugLogic.SyncRoot
                R = ThugLogic._Ready
            End SyncLock
            Return R
        End Get
        Set(ByVal value As Boolean)
            SyncLock ThugLogic.SyncRoot
                ThugLogic._Ready = value
            End SyncLock
        End Set
    End Property

#End Region

#Region "CORE REMOTED SHARED ROUTINES"

    Friend Sub TimerMissedKeyStrokesTick(sender As Object, e As System.EventArgs)
        Try
            ' To detect if the hot key was pressed while the game was loading
            If MyToggleState <> ScriptLocking.IsAmbientWarActive Then

                '' Source of literal toggle state
                MyToggleState = ScriptLocking.IsAmbientWarActive

                ' Do Toggle
                ToggleAmbientWar()
            End If
        Catch ex As Exception
            LOG(ex.Message)
        End Try
    End Sub

    Friend Sub WaitRemote(ms As Integer)
        If (BUG) Then LOG("Core Wait() " & ms.ToString & "ms")

    End Sub

    ''' <summary>
    ''' Each overload forwards to the inherited Exists for its type. They are Overridable, so a
    ''' derived script can replace the check.
    ''' </summary>
    Public Overridable Function ExistsRemote(ObjectToCheck As GTA.Blip) As Boolean
        Return Exists(ObjectToCheck)
    End Function

    Public Overridable Function ExistsRemote(ObjectToCheck As GTA.Group) As Boolean
        Return Exists(ObjectToCheck)
    End Function

    Public Overridable Function ExistsRemote(ObjectToCheck As GTA.Model) As Boolean
        Return Exists(ObjectToCheck)
    End Function

    Public Overridable Function ExistsRemote(ObjectToCheck As GTA.Native.Pointer) As Boolean
        Return Exists(ObjectToCheck)
    End Function

    Public Overridable Function ExistsRemote(ObjectToCheck As GTA.Ped) As Boolean
        Return Exists(ObjectToCheck)
    End Function
    Public Overridable Function ExistsRemote(ObjectToCheck As GTA.Room) As Boolean
        Return Exists(ObjectToCheck)
    End Function

    Public Overridable Function ExistsRemote(ObjectToCheck As GTA.Vehicle) As Boolean
        Return Exists(ObjectToCheck)
    End Function

    Protected Friend Overridable Sub ENTER(ByVal Method As String)
        If BUG Then LOG("[ENTER]" + Method)
    End Sub

    Protected Friend Overridable Sub EXT(ByVal Method As String)
        If BUG Then LOG("[EXIT]" + Method)
    End Sub

    ''' <summary>
    ''' Stays False until PS is assigned, so ENTER, EXIT and debug logging stay silent during
    ''' startup.
    ''' </summary>
    Protected Friend Overridable ReadOnly Property BUG As Boolean
        Get
            Return PS IsNot Nothing AndAlso PS.UseFileLog
        End Get
    End Property

    Protected Friend Overridable Sub LOG(ByVal Message As String, Optional ByVal Force As Boolean = False)
        '' On unload you are usually dealing with dead references.
        '  They exists in the list, but not for long
        '  This causes A lot of invalidCallToObject when logging
        If Message.Contains("Invalid call to an object") Then
            ' do nothing

        Else
            If Message.Contains("[E]") Then
                '' Yes, I caught an exception inside of LOG()
                Message = Message.Replace("[E]", "[ EXCEPTION ] ")
            End If
            CON("ThugLogic." & Message, Force)

        End If

    End Sub

    ''' <summary>
    ''' Force defaults to True, so warnings reach the file even when UseFileLog is off.
    ''' </summary>
    Protected Friend Overridable Sub LOGW(ByVal Message As String, Optional ByVal Force As Boolean = True)
        '' Warnings are forced into the log by default, for debugging
        '  So this is a convenience routine that will let me do just that
        LOG("[ WARNING ] " & Message, Force)

    End Sub

    ''' <summary>
    ''' Exceptions go through CONF, so they reach the file whenever PL exists, regardless of
    ''' UseFileLog or Force.
    ''' </summary>
    Protected Friend Overridable Sub LOG(ByVal R As String, ByVal Ex As Exception)
        CONF(R & Ex.Message)
    End Sub

    ''' <summary>
    ''' Errors are swallowed here rather than passed to LOG, which would call back into the same
    ''' logger.
    ''' </summary>
    Public Sub CONF(ByVal ConData As String)
        Try
            '' Do not log file exceptions with LOG(), we'll just loop
            If Not PL Is Nothing Then PL.Log("[F][E] ThugLogic()   " & ConData)
        Catch ex As Exception
        End Try
    End Sub

#End Region
    '' Always send it to File() but only send to Console() if PS.ShowConsole is true
    Public Sub CON(ByVal ConData As String, Optional ByVal Force As Boolean = False)
        Try
            '' Output to file only if told to
            If PL Is Nothing Then Return

            If Not PS Is Nothing Then

                If Force OrElse PS.UseFileLog Then
                    MS = Now.Millisecond
                    ' "hh" is a 12-hour clock, so 20:05:03.042 is stamped "08:05:03:042  - ", with
                    ' two spaces from the "000 " format.
                    Stamp = Format(DateTime.Now, "hh:mm:ss:") & Format(MS, "000 ") & " - "
                    PL.Log(Stamp & ConData)
                End If

                If PS.ShowDebug Then
                    ' Output to console and display text only if told to
                    GTA.Game.DisplayText("ThugLogic()   " & ConData)
                    GTA.Game.Console.Print("ThugLogic()   " & ConData)
                End If

            Else
                '' We are forced to display it
                If Not PL Is Nothing Then PL.Log("[W] ThugLogic()   " & ConData)
                GTA.Game.DisplayText("[W] ThugLogic()   " & ConData)
                GTA.Game.Console.Print("[W] ThugLogic()   " & ConData)
            End If

        Catch ex As Exception
            '' Don't use LOG() that could cause a circular loop and crash agaain
        End Try
    End Sub

    ''' <summary>
    ''' Handler of the settings' ConEvent: each message goes through CON.
    ''' </summary>
    Friend Sub GENERICEVENT_ProcessConEvent(ByVal ConData As String)
        CON(ConData)
    End Sub

    ''' <summary>
    ''' Writes straight to the screen and console without PL or PS, so it works before logging is
    ''' set up.
    ''' </summary>
    Private Sub CONINIT(ByVal InitMessage As String, Optional ByVal Delay As Integer = 0)
        Try
            ' A positive Delay uses the timed DisplayText overload. Zero or a negative value falls
            ' back to the default display.
            If Delay > 0 Then
                GTA.Game.DisplayText(InitMessage, Delay)
            Else
                GTA.Game.DisplayText(InitMessage)
            End If

            GTA.Game.Console.Print(InitMessage)

        Catch ex As Exception

        End Try
    End Sub

    '' Binds the HotKey to a toggle switch for Activation and Deactivation of the war logic
    Private Sub BindHotKey()
        Dim Fs As IO.FileStream
        Dim SR As IO.StreamReader
        Dim ConfigName As String
        Dim Found As Boolean
        Dim Buf As String
        Dim RS() As String

        Static R As String = "AmbientWars.ThugLogic.New()   "
        ' Holds ScriptLocking.ConfigFileSync for the whole read, so any other code taking the same
        ' lock never reads the ini while this runs.
        SyncLock ScriptLocking.ConfigFileSync
            '' Read and grab the hotkey value, this way the LOG() can load and work properly

            Try
                Found = False

                ConfigName = IO.Path.Combine(GTA.Game.InstallFolder, "scripts\AmbientWars.ini")

                If Not My.Computer.FileSystem.FileExists(ConfigName) Then
                    Throw New Exception("Didn't find required file: " & ConfigName)
                End If

                Fs = New IO.FileStream(ConfigName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                SR = New IO.StreamReader(Fs)

                While Not SR.EndOfStream
                    Buf = SR.ReadLine().Trim
                    '' Make sure it's not commented out
                    If Buf.StartsWith("AmbientWarsHotKey") Then
                        ' A matching line with no "=" has no RS(1), and the index error goes to
                        ' the Catch like any other failure.
                        RS = Split(Buf, "=")

                        '' InVaLiD stops processing everything else in the list after it, so I have to strip everything after the first whitespace char, or inline comments will crash the game
                        If RS(1).Contains(vbTab) Then
                            RS(1) = RS(1).Split(New Char() {ControlChars.Tab})(0)
                        End If

                        RS(1) = RS(1).Trim

                        ' The ini holds the numeric Keys value, not a key name. Non-numeric text
                        ' throws, which is reported through CONINIT.
                        HotKey = CType(Integer.Parse(RS(1).Trim), System.Windows.Forms.Keys)

                        Found = True ''  to break out
                        Exit While
                    End If
                    Buf = ""
                End While

                ' Both are set to Nothing here, so on the normal path the Finally block finds
                ' nothing left to close.
                SR.Dispose()
                SR = Nothing
                If Fs.CanRead Then
                    Fs.Close()
                    Fs.Dispose()
                End If
                Fs = Nothing

                ' Neither binding is made unless the hotkey was read, so a bad ini leaves both the
                ' toggle and the save shortcut unbound.
                If Found Then
                    BindKey(HotKey, AddressOf ToggleAmbientWar)

                    BindKey(System.Windows.Forms.Keys.S, False, True, False, AddressOf FORCE_SAVE)
                Else
                    Throw New Exception("Failed to get a valid HotKey from " & ConfigName)
                End If

            Catch ex As Exception
                '' There can be no LOG() used as it isn't active yet - we need to grab the HotKey
                CONINIT("[E] - " & R & ex.Message)
                ' Returning from the Catch still runs the Finally, so the reader and the stream
                ' are released even when no hotkey is found.
                Return
            Finally
                If SR IsNot Nothing Then
                    SR.Dispose()
                    SR = Nothing
                End If

                If Fs IsNot Nothing Then
                    Fs.Close()
                    Fs.Dispose()
                    Fs = Nothing
                End If
            End Try

        End SyncLock

    End Sub

    Friend Sub FORCE_SAVE()
        GTA.Game.ShowSaveMenu()
    End Sub

    Friend Function GetPedInfoDump(ByRef Ped As GTA.Ped) As Text.StringBuilder
        Static R As String = "GetPedInfoDump() "
        Dim SB As New Text.StringBuilder
        Dim P As GTA.Ped
        Dim Sbf As System.Text.StringBuilder
        Try

            If Exists(Ped) Then
                P = Ped
                SB.Append(CR & "isAlive=" & P.isAlive.ToString & CR)
                SB.Append("isAliveAndWell=" & P.isAliveAndWell.ToString & CR)
                SB.Append("isAttachedToVehicle=" & P.isAttachedToVehicle.ToString & CR)
                SB.Append("isDead=" & P.isDead.ToString & CR)
                SB.Append("isGettingIntoAVehicle=" & P.isGettingIntoAVehicle.ToString & CR)
                SB.Append("isGettingUp=" & P.isGettingUp.ToString & CR)
                SB.Append("isIdle=" & P.isIdle.ToString & CR)
                SB.Append("isInAir=" & P.isInAir.ToString & CR)
                SB.Append("isInCombat=" & P.isInCombat.ToString & CR)
                SB.Append("isInGroup=" & P.isInGroup.ToString & CR)

                SB.Append("isInjured=" & P.isInjured.ToString & CR)
                SB.Append("isInMeleeCombat=" & P.isInMeleeCombat.ToString & CR)
                SB.Append("isInVehicle=" & P.isInVehicle.ToString & CR)
                SB.Append("isInWater=" & P.isInWater.ToString & CR)
                SB.Append("isMissionCharacter=" & P.isMissionCharacter.ToString & CR)
                SB.Append("isOnFire=" & P.isOnFire.ToString & CR)
                SB.Append("isRagdoll=" & P.isRagdoll.ToString & CR)
                SB.Append("isRequiredForMission=" & P.isRequiredForMission.ToString & CR)
                SB.Append("isShooting=" & P.isShooting.ToString & CR)

                SB.Append("isSittingInVehicle=" & P.isSittingInVehicle.ToString & CR)
                SB.Append("isSwimming=" & P.isSwimming.ToString & CR)
                SB.Append("Armor=" & P.Armor.ToString & CR)
                SB.Append("Health=" & P.Health.ToString & CR)
                SB.Append("Money=" & P.Money.ToString & CR)
                SB.Append("CurrentRoom= " & P.CurrentRoom.ToString & CR)
                SB.Append("Direction=" & P.Direction.ToString & CR)
                SB.Append("Gender=" & P.Gender.ToString & CR)

                SB.Append("Heading=" & P.Heading.ToString & CR)
                SB.Append("HeightAboveGround=" & P.HeightAboveGround.ToString & CR)
                SB.Append("Position=" & P.Position.ToString & CR)
                SB.Append("RelationshipGroup=" & P.RelationshipGroup.ToString & CR)
                SB.Append("Velocity=" & P.Velocity.ToString & CR)

                Return SB
            Else
                ' A missing ped yields a single line instead of an exception, so callers always
                ' get a builder.
                SB.Append("The Ped for info dump doesn't exist" & vbCrLf)

                Return SB
            End If

        Catch ex As Exception
            LOG(R, ex)
            Sbf = New System.Text.StringBuilder
            Sbf.Append("Ecnountered a failure while getting properties." & vbCrLf)
            Sbf.Append(ex.Message)

            Return Sbf
        End Try
    End Function

    Friend Sub TIME_NIGHT()
        Static R As String = "TIME_NIGHT() "
        Dim CurTime As TimeSpan
        Dim NewTime As TimeSpan
        Try
            CurTime = GTA.World.CurrentDayTime
            If BUG Then LOG(R & "Current Time: " & CurTime.ToString)
            GTA.Game.DisplayText(CurTime.ToString)
            '' 8 PM
            NewTime = New System.TimeSpan(20, 0, 0)
            GTA.World.CurrentDayTime = NewTime

            If BUG Then LOG(R & "New Time: " & NewTime.ToString)
            GTA.Game.DisplayText(NewTime.ToString)

        Catch ex As Exception
            '' Ignore
        End Try
    End Sub

    Friend Sub ShowPlayerPosition()
        Dim P As GTA.Vector3
        Dim S As String
        Dim S2 As String

        P = PlayerLock.Character.Position
        S = "Normal  : x=" & P.X.ToString & ", y=" & P.Y.ToString & ", z=" & P.Z.ToString
        ' The ground-projected position is only printed to the console. The on-screen text shows
        ' just the raw position.
        S2 = "ToGround: x=" & P.ToGround.X.ToString & ", y=" & P.ToGround.Y.ToString & ", z=" & P.ToGround.Z.ToString

        GTA.Game.DisplayText(S)
        GTA.Game.Console.Print(S)
        GTA.Game.Console.Print(S2)
    End Sub

End Class
