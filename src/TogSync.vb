' Binds the ambient war toggle key in single-player and drives shared flags in ScriptLocking. The
' constructor reads a key code from AmbientWars.ini under ConfigFileSync and binds it to
' ToggleAmbientWar, which flips mIsAmbientWarActive under ToggleSync. While that flag is set,
' TimerAntiStatue_Tick marks ThugLogic for a lightweight dispose under its own lock. Outside
' single-player no key is bound and only a message is shown.
Imports GTA
Imports GTA.Math
Imports System.IO
Imports System.Windows.Forms

Public Class TogSync
    Inherits Script

    Friend TimerAntiStatue As GTA.Timer = Nothing

    Friend Shared SCRIPTS_PlayerLogic As PlayerLogic = Nothing
    Friend Shared SCRIPTS_ThugLogic As ThugLogic = Nothing

    ''' <summary>
    ''' Only sets mIsLightWeightDisposeThug to True and does not clear it here; the lock orders this
    ''' write against other code holding mIsLightWeightDisposeThugSync.
    ''' </summary>
    Friend Sub TimerAntiStatue_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim funcName As String = "TimerAntiStatue_Tick() "
        Try
            If ScriptLocking.IsAmbientWarActive Then
                'This timer should slowly rotate all thugs back into the main AutoRefresh() 
                'method and thus keep AW rolling.
                SyncLock (ScriptLocking.mIsLightWeightDisposeThugSync)
                    Print(funcName & "Flagging ThugLogic for LightWeight Dispose.", True)
                    ScriptLocking.mIsLightWeightDisposeThug = True
                    Print(funcName & "Flagged", True)
                End SyncLock
            End If

        Catch ex As Exception
            Game.Console.Open()
            Game.Console.Print("Trouble in TimerAntiStatue_Tick")
            Game.Console.Print(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ScriptSettings.ActiveSettingsFile.GetValue of the xml in SP mode
    ''' won’t get the entries in the settings file so this is a work around.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BindHotKey()
        Dim funcName As String = "AmbientWars.TogSync.New()   "
        Try
            Dim mySettingsFile As String
            Dim mySettingsFileStream As FileStream
            Dim mySettingsFileStreamReader As StreamReader = Nothing
            Dim mStringReadLine As String
            Dim mStringArray As String() = Nothing
            Dim mFound As Boolean = False

            mySettingsFile = Path.Combine(Game.InstallFolder, "scripts\AmbientWars.ini")
            SyncLock (ScriptLocking.ConfigFileSync)
                ' A missing file or a missing key line throws into the handler below, which shows
                ' the error. Then no hotkey is bound at all, and the F9 default is not bound either.
                If My.Computer.FileSystem.FileExists(mySettingsFile) Then
                    mySettingsFileStream = New FileStream(mySettingsFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                    mySettingsFileStreamReader = New StreamReader(mySettingsFileStream)
                    Try
                        While Not mySettingsFileStreamReader.EndOfStream
                            ' Trimming allows leading spaces before the key name. StartsWith is
                            ' case-sensitive, and Exit While makes the first matching line win.
                            mStringReadLine = mySettingsFileStreamReader.ReadLine.Trim
                            If mStringReadLine.StartsWith("AmbientWarsHotKey") Then
                                ' Example: AmbientWarsHotKey=120<tab>; note splits on = into the
                                ' key and "120<tab>; note", the tab split keeps 120, and 120 cast
                                ' to Keys is Keys.F9. A line with no = makes index 1 throw, and a
                                ' non-numeric value makes Parse throw, so both cases reach the
                                ' outer handler.
                                mStringArray = Split(mStringReadLine, "=")
                                If mStringArray(1).Contains(vbTab) Then
                                    mStringArray(1) = mStringArray(1).Split(vbTab)(0)
                                End If
                                mStringArray(1) = mStringArray(1).Trim
                                HotKey = CType(Integer.Parse(mStringArray(1).Trim), Keys)
                                mFound = True
                                Exit While 'without looking for more
                            End If
                            mStringReadLine = ""
                        End While
                    Finally
                        ' Disposing the StreamReader also closes the FileStream it wraps, so
                        ' CanRead is normally False on the next line and that close is skipped.
                        mySettingsFileStreamReader.Dispose() : mySettingsFileStreamReader = Nothing
                        If mySettingsFileStream.CanRead Then mySettingsFileStream.Close() : mySettingsFileStream.Dispose()
                        mySettingsFileStream = Nothing
                    End Try
                Else
                    Throw New Exception("Didn't find required file: " & mySettingsFile)
                End If

            End SyncLock 'ConfigFileSync

            ' BindKey runs outside the config lock and only after a value was parsed. If no line
            ' matched, HotKey keeps F9 but nothing is bound.
            If mFound Then
                BindKey(HotKey, AddressOf ToggleAmbientWar)
            Else
                Throw New Exception("Failed to get a valid HotKey from " & mySettingsFile)
            End If

        Catch ex As Exception
            Print("[E] - " & funcName & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Always writes to the console; on-screen text is added only when IncludeDisplayText is True.
    ''' </summary>
    Friend Sub Print(ByVal Message As String, Optional ByVal IncludeDisplayText As Boolean = False)
        If IncludeDisplayText Then Game.DisplayText(Message)
        Game.Console.Print(Message)
    End Sub

#Region "Toggle AW : Variables and Declarations"
    Public HotKey As Keys = Keys.F9
#End Region

    ''' <summary>
    ''' The hotkey is bound during construction and only in single-player, while the 99000 interval
    ''' is set in both branches.
    ''' </summary>
    Public Sub New()
        If Game.MultiplayerGameMode = GameMode.Singleplayer Then
            BindHotKey()
            'Do not Enable tick so that we wait till DISPLAY_LOADING and SET_CURRENT_GAMEMODE are all setup.
            Me.Interval = 99000

        Else
            Game.DisplayText("AW only operates in SP mode.", 15000)
            Me.Interval = 99000
            Return

        End If
    End Sub

#Region "Toggle AW : Methods"

    ''' <summary>
    ''' Each call inverts mIsAmbientWarActive, so two presses return to the starting state;
    ''' ToggleSync serializes this read-then-write against other holders of that lock.
    ''' </summary>
    Private Sub ToggleAmbientWar()
        Try
            SyncLock (ScriptLocking.ToggleSync)
                If ScriptLocking.mIsAmbientWarActive Then
                    ScriptLocking.mIsAmbientWarActive = False
                Else
                    ScriptLocking.mIsAmbientWarActive = True
                End If
            End SyncLock 'ToggleSync

        Catch ex As Exception
            Print(ex.Message, True)

        End Try
    End Sub
#End Region

End Class
