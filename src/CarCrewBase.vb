''' <summary>
''' Base of CarCrew: the crew's car, leader and group, the ThugLogic that made it, and the check of a
''' car model against the crew car exclusion list.
''' </summary>
Friend Class CarCrewBase
    Inherits CommonBase

    Friend Car As GTA.Vehicle = Nothing
    Friend Leader As GTA.Ped = Nothing
    Friend Group As GTA.Group = Nothing

    Friend ReadOnly Property HasCar As Boolean
        Get
            Return Exists(Car)
        End Get
    End Property

    Friend ReadOnly Property HasGroup As Boolean
        Get
            Return Group IsNot Nothing
        End Get
    End Property

    Friend ReadOnly Property Logic As ThugLogic
        Get
            Return mLogic
        End Get
    End Property

    Friend ReadOnly Property PlayerLock As GTA.Player
        Get
            Return mLogic.PlayerLock
        End Get
    End Property

    ''' <summary>
    ''' True unless the model's name is in PS.CrewCarExclusionList, which holds upper-cased names.
    ''' </summary>
    Friend Function IsSuitableCrewCar(ByVal ModelName As String) As Boolean
        Return Not PS.CrewCarExclusionList.Contains(ModelName.Trim.ToUpper)
    End Function
End Class
