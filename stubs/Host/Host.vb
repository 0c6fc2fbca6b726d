' Stand-in for the game and its .NET script host (not the real one). It puts the player at the
' origin with civilians on foot and running cars with drivers around, loads AmbientWars.dll,
' constructs every GTA.Script in it on a thread of its own, then reads typed commands.
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports GTA

Module Host

    Private ReadOnly Rand As New Random()
    Private ReadOnly PedModels As String() = {"M_Y_CITIZEN", "F_Y_SHOPPER", "M_M_BUSINESS", "F_M_JOGGER"}
    Private ReadOnly CarModels As String() = {"SULTAN", "ADMIRAL", "PCJ", "BUS", "ORACLE"}
    Private Const Civilians As Integer = 8
    Private Const Cars As Integer = 5

    Sub Main(ByVal Args As String())
        Game.InstallFolder = Path.GetFullPath(If(Args.Length > 0, Args(0), "."))
        Say("game folder " & Game.InstallFolder)
        Stream()
        Dim Streamer As New Thread(Sub()
                                       Do
                                           Thread.Sleep(1000)
                                           Stream()
                                       Loop
                                   End Sub) With {.IsBackground = True}
        Streamer.Start()
        Dim Dll As String = Path.Combine(Game.InstallFolder, "scripts", "AmbientWars.dll")
        If Not File.Exists(Dll) Then Dll = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AmbientWars.dll")
        For Each T As Type In Assembly.LoadFrom(Dll).GetTypes()
            If T.IsSubclassOf(GetType(Script)) AndAlso Not T.IsAbstract Then
                If Script.Launch(T) IsNot Nothing Then Say("loaded " & T.Name)
            End If
        Next
        Dim Line As String = Console.ReadLine()
        Do While Line IsNot Nothing AndAlso Line.Trim.ToLower <> "quit"
            If Line.Trim <> "" Then
                Say("> " & Line.Trim)
                Try
                    Command(Line.Trim.Split({" "c}, StringSplitOptions.RemoveEmptyEntries))
                Catch ex As Exception
                    Say("can't do that: " & ex.Message)
                End Try
            End If
            Line = Console.ReadLine()
        Loop
        Script.StopAll()
        Say("quit")
    End Sub

    Private Sub Say(ByVal Text As String)
        Game.Say("host", Text)
    End Sub

    Private Sub Command(ByVal Words As String())
        Select Case Words(0).ToLower
            Case "wait"
                Thread.Sleep(CInt(Double.Parse(Words(1), Globalization.CultureInfo.InvariantCulture) * 1000))
            Case "status"
                Status()
            Case "set"
                SetProperty(Words(1).ToLower, Words(2), String.Join(" ", Words.Skip(3)))
            Case Else
                Dim Key As Keys = Keys.None
                For Each Part As String In Words(0).Split("+"c)
                    Key = Key Or If(Part.ToLower = "ctrl", Keys.Control, CType([Enum].Parse(GetType(Keys), Part, True), Keys))
                Next
                Script.PressKey(Key)
        End Select
    End Sub

    ''' <summary>Sets a property of the player, the player's character or the car the player sits in.</summary>
    Private Sub SetProperty(ByVal Target As String, ByVal Name As String, ByVal Value As String)
        Dim Player As Player = World.ThePlayer
        Dim Obj As Object = If(Target = "player", CObj(Player), If(Target = "char", CObj(Player.Character), CObj(Player.Character.CurrentVehicle)))
        If Obj Is Nothing Then Throw New InvalidOperationException("the player sits in no car")
        Dim P As PropertyInfo = Obj.GetType.GetProperty(Name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
        If P Is Nothing OrElse Not P.CanWrite Then Throw New MissingMemberException(Target & " has no settable " & Name)
        Dim Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Dim NewValue As Object
        If P.PropertyType Is GetType(Vector3) Then
            Dim XYZ As Single() = Value.Split(","c).Select(Function(V) Single.Parse(V, Inv)).ToArray
            NewValue = New Vector3(XYZ(0), XYZ(1), XYZ(2))
        ElseIf P.PropertyType.IsEnum Then
            NewValue = [Enum].Parse(P.PropertyType, Value, True)
        Else
            NewValue = Convert.ChangeType(Value, P.PropertyType, Inv)
        End If
        P.SetValue(Obj, NewValue)
        Say(Target & " " & P.Name & " = " & String.Format(Inv, "{0}", P.GetValue(Obj)))
    End Sub

    Private Sub Status()
        Dim Me_ As Ped = World.ThePlayer.Character
        Dim Car As Vehicle = Me_.CurrentVehicle
        Say("player: health " & Me_.Health & ", armor " & Me_.Armor & ", wanted level " & World.ThePlayer.WantedLevel &
            ", at " & Me_.Position.ToString & ", car " & If(Car Is Nothing, "none", Car.Model.Name & " (colour " & Car.Color.ToString & ", health " & Car.Health & ", engine " & Car.EngineHealth & ", speed " & Car.Speed & ")"))
        Dim Peds As Ped() = World.AllPeds().Where(Function(P) P IsNot Me_).ToArray
        Say("peds: " & Peds.Count(Function(P) P.isAlive) & " alive, " & Peds.Count(Function(P) P.isDead) & " dead, " &
            Peds.Count(Function(P) P.isOnFire) & " on fire, " & Peds.Count(Function(P) P.isOnKillingSpree) & " on a killing spree")
        Dim Vehicles As Vehicle() = World.AllVehicles()
        Dim Crews = Vehicles.Where(Function(V) IsCrewCar(V)).Select(Function(V) V.Position.ToString)
        Say("cars: " & Vehicles.Length & ", crews' cars " & Crews.Count & If(Crews.Any, " at " & String.Join("; ", Crews), ""))
        Dim Blips = World.AllBlips().GroupBy(Function(B) B.Color).OrderBy(Function(G) G.Key).Select(Function(G) G.Key.ToString & " " & G.Count)
        Say("blips: " & If(Blips.Any, String.Join(", ", Blips), "none"))
    End Sub

    Private Function IsCrewCar(ByVal V As Vehicle) As Boolean
        Dim Driver As Ped = V.GetPedOnSeat(VehicleSeat.Driver)
        Return Driver IsNot Nothing AndAlso Driver.Group IsNot Nothing AndAlso Driver.Group.Leader Is Driver
    End Function

    ''' <summary>Tops the population up around the player, as the game streams it in.</summary>
    Private Sub Stream()
        Dim Centre As Vector3 = World.ThePlayer.Character.Position
        Dim Near = Function(E As Entity) E.Position.DistanceTo2D(Centre) <= 130
        Dim OnFoot As Integer = World.AllPeds().Count(Function(P) P.isAlive AndAlso Not P.isSittingInVehicle AndAlso P IsNot World.ThePlayer.Character AndAlso Near(P))
        For I As Integer = OnFoot + 1 To CInt(Civilians * World.PedDensity)
            World.CreatePed(New Model(PedModels(Rand.Next(PedModels.Length))), Spot(Centre), RelationshipGroup.Civillian)
        Next
        Dim Driven As Integer = World.AllVehicles().Count(Function(V) V.GetPedOnSeat(VehicleSeat.Driver) IsNot Nothing AndAlso Near(V))
        For I As Integer = Driven + 1 To Cars
            Dim Model As String = CarModels(Rand.Next(CarModels.Length))
            Dim Car As Vehicle = World.CreateVehicle(New Model(Model), Spot(Centre))
            Car.PassengerSeats = If(Model = "PCJ", 1, 3)
            Car.Heading = Rand.Next(360)
            Car.EngineRunning = True
            Car.Speed = Rand.Next(8, 20)
            World.CreatePed(New Model(PedModels(Rand.Next(PedModels.Length))), Car.Position, RelationshipGroup.Civillian).WarpIntoVehicle(Car, VehicleSeat.Driver)
        Next
    End Sub

    Private Function Spot(ByVal Centre As Vector3) As Vector3
        Return Centre.Around(Rand.Next(40, 131))
    End Function

End Module
