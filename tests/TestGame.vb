Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports GTA
Imports Xunit
Imports AmbientWars.WarTools

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A game folder of a test's own, and the scripts started in it as the host starts them.
''' </summary>
Friend Module TestGame

    ''' <summary>
    ''' A game folder whose AmbientWars.ini holds the hotkey and every Player. and Thug. key at its
    ''' initializer's value (Include on, debug output off, quick ticks), then the given "Key=Value"
    ''' lines in place of their keys'.
    ''' </summary>
    Friend Function NewGameFolder(ByVal ParamArray Changes As String()) As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "aw-test-" & Guid.NewGuid.ToString("N"))
        Dim Scripts As String = Path.Combine(Folder, "scripts")
        Directory.CreateDirectory(Scripts)
        Dim Lines As New List(Of String)
        Lines.Add("AmbientWarsHotKey=120")
        Lines.AddRange(SettingsLines(New PlayerSettings, "Player.").Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries))
        Lines.AddRange(SettingsLines(New ThugSettings, "Thug.").Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries))
        For Each O As String In {"Player.Include=True", "Thug.ShowDebug=False", "Thug.WarTickRate=300", "Player.TickRate=200", "Thug.ThrottleCodeFine=0"}.Concat(Changes)
            Dim Key As String = O.Split("="c)(0)
            Dim At As Integer = Lines.FindIndex(Function(L) L.StartsWith(Key & "="))
            If At < 0 Then Lines.Add(O) Else Lines(At) = O
        Next
        File.WriteAllLines(Path.Combine(Scripts, "AmbientWars.ini"), Lines)
        File.WriteAllText(Path.Combine(Scripts, "AmbientWarsModelList.txt"), "// thugs" & vbCrLf & "M_Y_GANGELS_01" & vbCrLf & vbCrLf & "# old" & vbCrLf & "M_Y_GRUS_LO_01" & vbCrLf)
        File.WriteAllText(Path.Combine(Scripts, "AmbientWarsCrewCarExclusionList.txt"), "// no crews in these" & vbCrLf & "bus" & vbCrLf & "PCJ" & vbCrLf)
        File.WriteAllText(Path.Combine(Scripts, "AmbientWarsSpawnableCarsListFile.txt"), "#BOC" & vbCrLf & "[Sports]" & vbCrLf & "Sultan" & vbCrLf & "-" & vbCrLf & "ADMIRAL" & vbCrLf & "#EOC" & vbCrLf & "ORACLE" & vbCrLf)
        Return Folder
    End Function

    ''' <summary>Every key that Init reads for the prefix, at its initializer's value.</summary>
    Friend Function SettingsLines(ByVal Settings As Object, ByVal Prefix As String) As String
        Dim Lines As New Text.StringBuilder
        For Each F As FieldInfo In Settings.GetType.GetFields(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
            Dim V As Object = F.GetValue(Settings)
            If TypeOf V Is Integer OrElse TypeOf V Is Boolean OrElse TypeOf V Is String Then Lines.AppendLine(Prefix & F.Name & "=" & V.ToString)
        Next
        Return Lines.ToString
    End Function

    Friend Function ScriptFile(ByVal Folder As String, ByVal Name As String) As String
        Return Path.Combine(Folder, "scripts", Name)
    End Function

    ''' <summary>Waits up to Seconds for Condition, then asserts it.</summary>
    Friend Sub Eventually(ByVal Condition As Func(Of Boolean), ByVal What As String, Optional ByVal Seconds As Double = 10)
        Dim Until As DateTime = DateTime.Now.AddSeconds(Seconds)
        Do Until Condition() OrElse DateTime.Now > Until
            Threading.Thread.Sleep(50)
        Loop
        Assert.True(Condition(), "Timed out waiting for: " & What & "; last shown: " & String.Join(" | ", ShownLines().Reverse.Take(5)))
    End Sub

    ''' <summary>A private field or property of the code under test.</summary>
    Friend Function Member(ByVal Obj As Object, ByVal Name As String) As Object
        Dim F As FieldInfo = Obj.GetType.GetField(Name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
        If F IsNot Nothing Then Return F.GetValue(Obj)
        Return Obj.GetType.GetProperty(Name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(Obj)
    End Function

    Friend Sub SetMember(ByVal Obj As Object, ByVal Name As String, ByVal Value As Object)
        Obj.GetType.GetField(Name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).SetValue(Obj, Value)
    End Sub

    ''' <summary>Calls a private method of the code under test.</summary>
    Friend Function Invoke(ByVal Obj As Object, ByVal Name As String, ByVal ParamArray Args As Object()) As Object
        Try
            Return Obj.GetType.GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(Obj, Args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Friend Function Around(ByVal Distance As Single) As Vector3
        Return World.ThePlayer.Character.Position.Around(Distance)
    End Function

    Friend Function AddCivilian(ByVal Distance As Single, Optional ByVal Model As String = "M_Y_CITIZEN") As Ped
        Return World.CreatePed(New Model(Model), Around(Distance), RelationshipGroup.Civillian)
    End Function

    Friend Function AddCar(ByVal Distance As Single, Optional ByVal Model As String = "SULTAN", Optional ByVal WithDriver As Boolean = True) As Vehicle
        Dim Car As Vehicle = World.CreateVehicle(New Model(Model), Around(Distance))
        Car.EngineRunning = True
        Car.Speed = 12
        If WithDriver Then World.CreatePed(New Model("M_Y_CITIZEN"), Car.Position).WarpIntoVehicle(Car, VehicleSeat.Driver)
        Return Car
    End Function

    Friend Function ShownLines() As String()
        SyncLock Game.Lines
            Return Game.Lines.ToArray
        End SyncLock
    End Function

    ''' <summary>Puts the shared state back as a test found it: no war, an empty world.</summary>
    Friend Sub ResetShared()
        GTA.Script.StopAll()
        SyncLock ScriptLocking.ToggleSync
            ScriptLocking.mIsAmbientWarActive = False
        End SyncLock
        ThugLogic.Ready = False
        PlayerLogic.Ready = False
        TogSync.SCRIPTS_ThugLogic = Nothing
        TogSync.SCRIPTS_PlayerLogic = Nothing
        CommonBase.mLogic = Nothing
        CommonBase.mPS = Nothing
        Game.MultiplayerGameMode = GameMode.SinglePlayer
        World.Reset()
        SyncLock Game.Lines
            Game.Lines.Clear()
        End SyncLock
    End Sub

End Module

''' <summary>
''' The three scripts started in a game folder of the test's own, as the host starts them: each
''' constructed on a thread of its own. Dispose ends a running war and puts the shared state back.
''' </summary>
Friend Class Session
    Implements IDisposable

    Friend ReadOnly Folder As String
    Friend Tog As TogSync
    Friend PlayerScript As PlayerLogic
    Friend Thug As ThugLogic

    Friend Sub New(ByVal ParamArray Changes As String())
        Me.New(Nothing, Changes)
    End Sub

    ''' <summary>Prepare may change the game folder before the scripts start.</summary>
    Friend Sub New(ByVal Prepare As Action(Of String), ByVal ParamArray Changes As String())
        ResetShared()
        Folder = NewGameFolder(Changes)
        If Prepare IsNot Nothing Then Prepare(Folder)
        Game.InstallFolder = Folder
        PlayerScript = CType(GTA.Script.Launch(GetType(PlayerLogic)), PlayerLogic)
        Thug = CType(GTA.Script.Launch(GetType(ThugLogic)), ThugLogic)
        Tog = CType(GTA.Script.Launch(GetType(TogSync)), TogSync)
    End Sub

    Friend Sub Press(ByVal Key As Keys)
        GTA.Script.PressKey(Key)
    End Sub

    Friend ReadOnly Property Player As Ped
        Get
            Return World.ThePlayer.Character
        End Get
    End Property

    Friend Sub WarOn()
        Press(Keys.F9)
        Eventually(Function() ScriptLocking.IsAmbientWarActive AndAlso PlayerLogic.Ready AndAlso ThugLogic.Ready AndAlso Thug.Meta IsNot Nothing AndAlso Thug.PL IsNot Nothing, "the war to start")
    End Sub

    Friend Sub WarOff()
        Press(Keys.F9)
        Eventually(Function() Not ScriptLocking.IsAmbientWarActive AndAlso PlayerLogic.Ready AndAlso PlayerScript.PL Is Nothing AndAlso ThugLogic.Ready AndAlso Thug.Meta Is Nothing AndAlso Thug.PL Is Nothing, "the war to end")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If ScriptLocking.IsAmbientWarActive Then WarOff()
        Finally
            ResetShared()
        End Try
    End Sub

End Class
