' Stand-in for the game's .NET script host API (not the real one): peds, vehicles, blips, groups
' and the player. Every member keeps what the code sets and reports it back.
Namespace GTA

    Public MustInherit Class Entity
        Private mExists As Boolean = True
        Private mPosition As Vector3
        Public ReadOnly Property Model As Model
        Public ReadOnly Property Metadata As New Metadata
        Public Property Heading As Single
        Public Property isRequiredForMission As Boolean
        Public Property FreezePosition As Boolean
        ''' <summary>False once NoLongerNeeded handed it back to the game.</summary>
        Public Property isNeeded As Boolean = True
        ''' <summary>Bullets, fire, explosions, falling or collisions, melee, as MakeProofTo set them.</summary>
        Public ReadOnly Proofs(4) As Boolean

        Protected Sub New(ByVal Model As Model, ByVal Position As Vector3)
            Me.Model = Model : mPosition = Position
        End Sub

        Public Overridable ReadOnly Property Exists As Boolean
            Get
                Return mExists
            End Get
        End Property

        Public Overridable Property Position As Vector3
            Get
                Return mPosition
            End Get
            Set(ByVal value As Vector3)
                mPosition = value
            End Set
        End Property

        Public Overridable Sub Delete()
            mExists = False
        End Sub

        Public Sub NoLongerNeeded()
            isNeeded = False
        End Sub

        Public Sub MakeProofTo(ByVal Bullets As Boolean, ByVal Fire As Boolean, ByVal Explosions As Boolean, ByVal FallingOrCollisions As Boolean, ByVal Melee As Boolean)
            Proofs(0) = Bullets : Proofs(1) = Fire : Proofs(2) = Explosions : Proofs(3) = FallingOrCollisions : Proofs(4) = Melee
        End Sub

        Public Function AttachBlip() As Blip
            If Not Exists Then Return Nothing
            Dim B As New Blip(Me)
            World.Add(B)
            Return B
        End Function
    End Class

    Public Class Ped
        Inherits Entity

        Public Property Health As Integer = 100
        Public Property Armor As Integer
        Public Property Money As Integer
        Public Property Accuracy As Integer
        Public Property isOnFire As Boolean
        Public Property RelationshipGroup As RelationshipGroup
        Public ReadOnly Relationships As New Dictionary(Of Integer, Relationship)
        Public Property isMissionCharacter As Boolean
        Public Property isInjured As Boolean
        Public Property isInAir As Boolean
        Public Property isSwimming As Boolean
        Public Property isInWater As Boolean
        Public Property isGettingUp As Boolean
        Public Property isGettingIntoAVehicle As Boolean
        Public Property isInMeleeCombat As Boolean
        Public Property isAttachedToVehicle As Boolean
        Public Property isRagdoll As Boolean
        Public Property isInCombat As Boolean
        Public Property isShooting As Boolean
        Public Property Gender As Gender
        Public Property Velocity As Vector3
        Public Property WantedByPolice As Boolean
        Public Property WillFlyThroughWindscreen As Boolean = True
        Public Property WillUseCarsInCombat As Boolean
        Public Property WillDoDrivebys As Boolean
        Public Property AlwaysDiesOnLowHealth As Boolean
        Public Property PriorityTargetForEnemies As Boolean
        Public Property CanBeDraggedOutOfVehicle As Boolean = True
        Public Property CanBeKnockedOffBike As Boolean = True
        Public Property CanSwitchWeapons As Boolean = True
        Public Property Invincible As Boolean
        Public Property BlockPermanentEvents As Boolean
        ''' <summary>Pathfinding flags as SetPathfinding gave them; Nothing until then.</summary>
        Public Property Pathfinding As Boolean()
        Public Property isOnKillingSpree As Boolean
        Public Property KillingSpreeIncludesPlayer As Boolean
        Public Property Group As Group
        Public Property CurrentVehicle As Vehicle
        Public ReadOnly Property Weapons As New value.WeaponCollection
        Public ReadOnly Property Task As New PedTasks(Me)
        Private mDead As Boolean

        Public Sub New(ByVal Model As Model, ByVal Position As Vector3)
            MyBase.New(Model, Position)
        End Sub

        Public Overrides Property Position As Vector3
            Get
                If isSittingInVehicle Then Return CurrentVehicle.Position
                Return MyBase.Position
            End Get
            Set(ByVal value As Vector3)
                LeaveVehicle()
                MyBase.Position = value
            End Set
        End Property

        Public ReadOnly Property isAlive As Boolean
            Get
                Return Exists AndAlso Not mDead AndAlso Health > 0
            End Get
        End Property

        Public ReadOnly Property isDead As Boolean
            Get
                Return Not isAlive
            End Get
        End Property

        Public ReadOnly Property isAliveAndWell As Boolean
            Get
                Return isAlive AndAlso Not isInjured AndAlso Not isOnFire
            End Get
        End Property

        Public ReadOnly Property isIdle As Boolean
            Get
                Return Task.Given.Count = 0 AndAlso Not isOnKillingSpree
            End Get
        End Property

        Public ReadOnly Property isSittingInVehicle As Boolean
            Get
                Return CurrentVehicle IsNot Nothing AndAlso CurrentVehicle.Exists
            End Get
        End Property

        Public ReadOnly Property isInVehicle As Boolean
            Get
                Return isSittingInVehicle
            End Get
        End Property

        Public ReadOnly Property isInGroup As Boolean
            Get
                Return Group IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property CurrentRoom As Room
            Get
                Return New Room("")
            End Get
        End Property

        Public ReadOnly Property Direction As Vector3
            Get
                Dim A As Double = Heading * System.Math.PI / 180
                Return New Vector3(CSng(-System.Math.Sin(A)), CSng(System.Math.Cos(A)), 0)
            End Get
        End Property

        Public ReadOnly Property HeightAboveGround As Single
            Get
                Return Position.Z
            End Get
        End Property

        Public Sub Die()
            mDead = True : Health = 0
        End Sub

        Public Overrides Sub Delete()
            LeaveVehicle()
            MyBase.Delete()
        End Sub

        Public Sub BecomeMissionCharacter()
            isMissionCharacter = True : isRequiredForMission = True
        End Sub

        Public Sub SetPathfinding(ByVal AllowClimbOver As Boolean, ByVal AllowLadders As Boolean, ByVal AllowDropFromHeight As Boolean)
            Pathfinding = {AllowClimbOver, AllowLadders, AllowDropFromHeight}
        End Sub

        Public Sub ChangeRelationship(ByVal Group As RelationshipGroup, ByVal Level As Relationship)
            Relationships(CInt(Group)) = Level
        End Sub

        Public Sub StartKillingSpree(ByVal AlsoAttackPlayer As Boolean)
            isOnKillingSpree = True : KillingSpreeIncludesPlayer = AlsoAttackPlayer
        End Sub

        Public Sub WarpIntoVehicle(ByVal Car As Vehicle, ByVal Seat As VehicleSeat)
            If Car Is Nothing OrElse Not Car.Exists OrElse Not Exists Then Return
            If Seat = VehicleSeat.None OrElse Seat = VehicleSeat.AnyPassengerSeat Then Seat = Car.GetFreePassengerSeat()
            If Seat = VehicleSeat.None Then Return
            LeaveVehicle()
            Car.Seat(Seat, Me)
            CurrentVehicle = Car
        End Sub

        Friend Sub LeaveVehicle()
            If CurrentVehicle Is Nothing Then Return
            Dim Car As Vehicle = CurrentVehicle
            MyBase.Position = Car.Position
            Car.Unseat(Me)
            CurrentVehicle = Nothing
        End Sub
    End Class

    ''' <summary>What a ped was told to do, in order.</summary>
    Public Class PedTasks
        Private ReadOnly Owner As Ped
        Public ReadOnly Given As New List(Of String)

        Friend Sub New(ByVal Owner As Ped)
            Me.Owner = Owner
        End Sub

        Public Sub ClearAll()
            Given.Clear()
        End Sub

        ''' <summary>
        ''' Only a line naming the target and speed is recorded here, and ObeyTrafficLaws is
        ''' ignored, whereas the real host makes the ped actually drive toward Target.
        ''' </summary>
        Public Sub DriveTo(ByVal Target As Vector3, ByVal Speed As Single, ByVal ObeyTrafficLaws As Boolean)
            Given.Add("DriveTo " & Target.ToString & " at " & Speed.ToString)
        End Sub

        Public Sub LeaveVehicleImmediately(ByVal Car As Vehicle)
            Given.Add("LeaveVehicleImmediately")
            If Owner.CurrentVehicle Is Car Then Owner.LeaveVehicle()
        End Sub
    End Class

    Public Class Vehicle
        Inherits Entity

        Private ReadOnly Seats As New Dictionary(Of VehicleSeat, Ped)
        Private ReadOnly Doors As New Dictionary(Of VehicleDoor, VehicleDoorState)
        Public ReadOnly BurstTires As New List(Of VehicleWheel)
        Public Property Speed As Single
        Public Property Color As ColorIndex
        Public Property FeatureColor1 As ColorIndex
        Public Property FeatureColor2 As ColorIndex
        Public Property SpecularColor As ColorIndex
        Public Property Health As Integer = 1000
        Public Property EngineHealth As Single = 1000
        Public Property PetrolTankHealth As Single = 1000
        Public Property isOnFire As Boolean
        Public Property EngineRunning As Boolean
        Public Property NeedsToBeHotwired As Boolean
        Public Property CanBeDamaged As Boolean = True
        Public Property CanBeVisiblyDamaged As Boolean = True
        Public Property HazardLightsOn As Boolean
        Public Property InteriorLightOn As Boolean
        Public Property CanTiresBurst As Boolean = True
        Public Property DoorLock As Integer
        Public Property isUpsideDown As Boolean
        Public Property isOnAllWheels As Boolean = True
        Public Property isUpright As Boolean = True
        ''' <summary>Seats besides the driver's.</summary>
        Public Property PassengerSeats As Integer = 3

        Public Sub New(ByVal Model As Model, ByVal Position As Vector3)
            MyBase.New(Model, Position)
        End Sub

        Public ReadOnly Property isAlive As Boolean
            Get
                Return Exists AndAlso Health > 0
            End Get
        End Property

        Public ReadOnly Property isDriveable As Boolean
            Get
                Return isAlive AndAlso EngineHealth > 0
            End Get
        End Property

        Public ReadOnly Property Door(ByVal Which As VehicleDoor) As VehicleDoorState
            Get
                If Not Doors.ContainsKey(Which) Then Doors(Which) = New VehicleDoorState
                Return Doors(Which)
            End Get
        End Property

        Public Sub BurstTire(ByVal Wheel As VehicleWheel)
            If CanTiresBurst AndAlso Not BurstTires.Contains(Wheel) Then BurstTires.Add(Wheel)
        End Sub

        Public Sub Repair()
            Health = 1000 : EngineHealth = 1000 : PetrolTankHealth = 1000 : isOnFire = False : BurstTires.Clear()
        End Sub

        Public Function GetPedOnSeat(ByVal Seat As VehicleSeat) As Ped
            Dim P As Ped = Nothing
            If Seats.TryGetValue(Seat, P) AndAlso P.Exists AndAlso P.CurrentVehicle Is Me Then Return P
            Return Nothing
        End Function

        Public Function GetFreeSeat() As VehicleSeat
            If GetPedOnSeat(VehicleSeat.Driver) Is Nothing Then Return VehicleSeat.Driver
            Return GetFreePassengerSeat()
        End Function

        Public Function GetFreePassengerSeat() As VehicleSeat
            For S As Integer = 0 To PassengerSeats - 1
                If GetPedOnSeat(CType(S, VehicleSeat)) Is Nothing Then Return CType(S, VehicleSeat)
            Next
            Return VehicleSeat.None
        End Function

        Friend Sub Seat(ByVal Which As VehicleSeat, ByVal P As Ped)
            Dim Other As Ped = GetPedOnSeat(Which)
            If Other IsNot Nothing Then Other.LeaveVehicle()
            Seats(Which) = P
        End Sub

        Friend Sub Unseat(ByVal P As Ped)
            For Each K In New List(Of VehicleSeat)(Seats.Keys)
                If Seats(K) Is P Then Seats.Remove(K)
            Next
        End Sub

        ''' <summary>Occupants go with the car, except the player, who is left standing.</summary>
        Public Overrides Sub Delete()
            For Each P In New List(Of Ped)(Seats.Values)
                If P Is World.PlayerPed Then P.LeaveVehicle() Else P.Delete()
            Next
            MyBase.Delete()
        End Sub
    End Class

    Public Class VehicleDoorState
        Public Property isOpen As Boolean

        Public Sub Open()
            isOpen = True
        End Sub
    End Class

    Public Class Blip
        Private mExists As Boolean = True
        Public ReadOnly Property Entity As Entity
        Public Property Color As BlipColor
        Public ReadOnly Property Metadata As New Metadata

        Friend Sub New(ByVal Entity As Entity)
            Me.Entity = Entity
        End Sub

        Public ReadOnly Property Exists As Boolean
            Get
                Return mExists
            End Get
        End Property

        Public Sub Delete()
            mExists = False
        End Sub
    End Class

    Public Class Group
        Public ReadOnly Property Leader As Ped
        Public ReadOnly Members As New List(Of Ped)

        Public Sub New(ByVal Leader As Ped)
            Me.Leader = Leader
            Leader.Group = Me
        End Sub

        Public ReadOnly Property Exists As Boolean
            Get
                Return Leader IsNot Nothing AndAlso Leader.Exists
            End Get
        End Property

        Public Sub AddMember(ByVal P As Ped)
            Members.Add(P) : P.Group = Me
        End Sub
    End Class

    Public Class Player
        Public ReadOnly Property Character As Ped
        Public Property WantedLevel As Integer
        Public Property NeverGetsTired As Boolean
        Public Property CanControlCharacter As Boolean = True
        Public Property isOnMission As Boolean

        Friend Sub New(ByVal Character As Ped)
            Me.Character = Character
        End Sub
    End Class

End Namespace

Namespace GTA.value

    ''' <summary>A ped's weapons: one slot a weapon, with the one in hand as Current.</summary>
    Public Class WeaponCollection
        Private ReadOnly Slots As New Dictionary(Of Weapon, WeaponSlot)
        Public Property Current As Weapon = Weapon.Unarmed

        Public ReadOnly Property Slot(ByVal Which As Weapon) As WeaponSlot
            Get
                If Not Slots.ContainsKey(Which) Then Slots(Which) = New WeaponSlot(Me, Which)
                Return Slots(Which)
            End Get
        End Property

        Public Sub RemoveAll()
            Slots.Clear() : Current = Weapon.Unarmed
        End Sub

        Public ReadOnly Property AssaultRifle_AK47 As WeaponSlot
            Get
                Return Slot(Weapon.Rifle_AK47)
            End Get
        End Property
        Public ReadOnly Property AssaultRifle_M4 As WeaponSlot
            Get
                Return Slot(Weapon.Rifle_M4)
            End Get
        End Property
        Public ReadOnly Property BarettaShotgun As WeaponSlot
            Get
                Return Slot(Weapon.Shotgun_Baretta)
            End Get
        End Property
        Public ReadOnly Property BaseballBat As WeaponSlot
            Get
                Return Slot(Weapon.Melee_BaseballBat)
            End Get
        End Property
        Public ReadOnly Property BasicShotgun As WeaponSlot
            Get
                Return Slot(Weapon.Shotgun_Basic)
            End Get
        End Property
        Public ReadOnly Property BasicSniperRifle As WeaponSlot
            Get
                Return Slot(Weapon.SniperRifle_Basic)
            End Get
        End Property
        Public ReadOnly Property DesertEagle As WeaponSlot
            Get
                Return Slot(Weapon.Handgun_DesertEagle)
            End Get
        End Property
        Public ReadOnly Property Glock As WeaponSlot
            Get
                Return Slot(Weapon.Handgun_Glock)
            End Get
        End Property
        Public ReadOnly Property Grenades As WeaponSlot
            Get
                Return Slot(Weapon.Thrown_Grenade)
            End Get
        End Property
        Public ReadOnly Property Knife As WeaponSlot
            Get
                Return Slot(Weapon.Melee_Knife)
            End Get
        End Property
        Public ReadOnly Property MolotovCocktails As WeaponSlot
            Get
                Return Slot(Weapon.Thrown_Molotov)
            End Get
        End Property
        Public ReadOnly Property MP5 As WeaponSlot
            Get
                Return Slot(Weapon.SMG_MP5)
            End Get
        End Property
        Public ReadOnly Property RocketLauncher As WeaponSlot
            Get
                Return Slot(Weapon.Heavy_RocketLauncher)
            End Get
        End Property
        Public ReadOnly Property SniperRifle_M40A1 As WeaponSlot
            Get
                Return Slot(Weapon.SniperRifle_M40A1)
            End Get
        End Property
        Public ReadOnly Property Uzi As WeaponSlot
            Get
                Return Slot(Weapon.SMG_Uzi)
            End Get
        End Property
    End Class

    Public Class WeaponSlot
        Private ReadOnly Owner As WeaponCollection
        Public ReadOnly Property Type As Weapon
        Public Property Ammo As Integer
        Public Property AmmoInClip As Integer

        Friend Sub New(ByVal Owner As WeaponCollection, ByVal Type As Weapon)
            Me.Owner = Owner : Me.Type = Type
        End Sub

        Public ReadOnly Property isPresent As Boolean
            Get
                Return Ammo > 0 OrElse AmmoInClip > 0
            End Get
        End Property

        Public Sub [Select]()
            Owner.Current = Type
        End Sub
    End Class

End Namespace
