' Stand-in for the game's .NET script host API (not the real one): the enumerations that
' AmbientWars names, with values of this stand-in's own.
Namespace GTA

    Public Enum GameMode
        SinglePlayer = 0
        Multiplayer = 1
    End Enum

    Public Enum MultiplayerMode
        None = 0
        Online = 1
    End Enum

    Public Enum BlipColor
        White = 0
        Red = 1
        Green = 2
        Blue = 3
        Yellow = 4
        Purple = 5
        Orange = 6
        Cyan = 7
        DarkGray = 8
        LightBlue = 9
        Pink = 10
        DarkGreen = 11
        Brown = 12
        Grey = 13
    End Enum

    Public Enum ColorIndex
        Black = 0
        White = 1
        Red = 2
        Green = 3
        Yellow = 4
        Silver = 5
        BrightBluePoly = 6
        BrightBluePoly2 = 7
    End Enum

    Public Enum VehicleSeat
        None = -3
        AnyPassengerSeat = -2
        Driver = -1
        RightFront = 0
        LeftRear = 1
        RightRear = 2
    End Enum

    Public Enum VehicleDoor
        LeftFront = 0
        RightFront = 1
        LeftRear = 2
        RightRear = 3
        Hood = 4
        Trunk = 5
    End Enum

    Public Enum VehicleWheel
        FrontLeft = 0
        FrontRight = 1
        RearLeft = 2
        RearRight = 3
    End Enum

    Public Enum Weapon
        Unarmed = 0
        Melee_BaseballBat
        Melee_Knife
        Handgun_Glock
        Handgun_DesertEagle
        Shotgun_Basic
        Shotgun_Baretta
        SMG_Uzi
        SMG_MP5
        Rifle_AK47
        Rifle_M4
        SniperRifle_Basic
        SniperRifle_M40A1
        Heavy_RocketLauncher
        Thrown_Grenade
        Thrown_Molotov
    End Enum

    Public Enum ExplosionType
        Rocket = 0
        Molotov = 1
    End Enum

    Public Enum RelationshipGroup
        Player = 0
        Civillian = 1
        Cop = 2
        Criminal = 3
    End Enum

    Public Enum Relationship
        Companion = 0
        [Like] = 1
        Neutral = 2
        Dislike = 3
        Hate = 4
    End Enum

    Public Enum GroundType
        Highest = 0
        NextBelowCurrent = 1
    End Enum

    Public Enum Gender
        Male = 0
        Female = 1
    End Enum

    Public Enum FormStartPosition
        Manual = 0
        CenterScreen = 1
    End Enum

End Namespace
