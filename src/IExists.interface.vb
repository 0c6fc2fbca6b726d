''' <summary>
''' Declares seven Exists overloads, one each for Room, Native.Pointer, Model, Blip, Ped, Group and
''' Vehicle, each returning a Boolean. The compiler picks the overload from the argument's static
''' type.
''' </summary>
Friend Interface IExists
    Function Exists(ByVal ObjectToCheck As GTA.Room) As Boolean
    Function Exists(ByVal ObjectToCheck As GTA.Native.Pointer) As Boolean
    Function Exists(ByVal ObjectToCheck As GTA.Model) As Boolean
    Function Exists(ByVal ObjectToCheck As GTA.Blip) As Boolean
    Function Exists(ByVal ObjectToCheck As GTA.Ped) As Boolean
    Function Exists(ByVal ObjectToCheck As GTA.Group) As Boolean
    Function Exists(ByVal ObjectToCheck As GTA.Vehicle) As Boolean
End Interface
