''' <summary>
''' Base of ThugLogic's meta classes and of the car crews. It holds the ThugLogic and its settings,
''' and hands logging, Exists and Wait to that ThugLogic's core remoted shared routines.
''' </summary>
Friend Class CommonBase
    Implements IExists

    ''' <summary>
    ''' Shared, so one ThugLogic serves every instance of every CommonBase subclass; each member
    ''' below dereferences it, so it must be assigned before any of them is called.
    ''' </summary>
    Friend Shared mLogic As ThugLogic = Nothing
    ''' <summary>
    ''' Settings are shared the same way, and PS returns this field as it stands, so it must be
    ''' assigned before CarCrewBase.IsSuitableCrewCar reads PS.CrewCarExclusionList.
    ''' </summary>
    Friend Shared mPS As WarTools.ThugSettings = Nothing

    Friend Shared ReadOnly Property PS As WarTools.ThugSettings
        Get
            Return mPS
        End Get
    End Property

    Protected Friend Shared ReadOnly Property BUG As Boolean
        Get
            Return mLogic.BUG
        End Get
    End Property

    Protected Friend Shared Sub LOG(ByVal Message As String, Optional ByVal Force As Boolean = False)
        mLogic.LOG(Message, Force)
    End Sub

    Protected Friend Shared Sub LOG(ByVal R As String, ByVal Ex As Exception)
        mLogic.LOG(R, Ex)
    End Sub

    ''' <summary>
    ''' Unlike LOG, Force defaults to True here, so a call that omits it passes True to
    ''' ThugLogic.LOGW.
    ''' </summary>
    Protected Friend Shared Sub LOGW(ByVal Message As String, Optional ByVal Force As Boolean = True)
        mLogic.LOGW(Message, Force)
    End Sub

    ''' <summary>
    ''' An error line: it reaches the log whatever UseFileLog says.
    ''' </summary>
    Protected Friend Shared Sub X(ByVal Message As String)
        mLogic.CONF(Message)
    End Sub

    Protected Friend Shared Sub ENTER(ByVal Method As String)
        mLogic.ENTER(Method)
    End Sub

    Protected Friend Shared Sub EXT(ByVal Method As String)
        mLogic.EXT(Method)
    End Sub

    Protected Friend Shared Sub Wait(ByVal ms As Integer)
        mLogic.WaitRemote(ms)
    End Sub

    ''' <summary>
    ''' Each Exists overload is an instance method that forwards to the ExistsRemote of the same
    ''' argument type; the overload is picked by the argument's declared type at compile time, as
    ''' when HasCar passes a GTA.Vehicle.
    ''' </summary>
    Public Function Exists(ByVal ObjectToCheck As GTA.Room) As Boolean Implements IExists.Exists
        Return mLogic.ExistsRemote(ObjectToCheck)
    End Function

    Public Function Exists(ByVal ObjectToCheck As GTA.Native.Pointer) As Boolean Implements IExists.Exists
        Return mLogic.ExistsRemote(ObjectToCheck)
    End Function

    Public Function Exists(ByVal ObjectToCheck As GTA.Model) As Boolean Implements IExists.Exists
        Return mLogic.ExistsRemote(ObjectToCheck)
    End Function

    Public Function Exists(ByVal ObjectToCheck As GTA.Blip) As Boolean Implements IExists.Exists
        Return mLogic.ExistsRemote(ObjectToCheck)
    End Function

    Public Function Exists(ByVal ObjectToCheck As GTA.Ped) As Boolean Implements IExists.Exists
        Return mLogic.ExistsRemote(ObjectToCheck)
    End Function

    Public Function Exists(ByVal ObjectToCheck As GTA.Group) As Boolean Implements IExists.Exists
        Return mLogic.ExistsRemote(ObjectToCheck)
    End Function

    Public Function Exists(ByVal ObjectToCheck As GTA.Vehicle) As Boolean Implements IExists.Exists
        Return mLogic.ExistsRemote(ObjectToCheck)
    End Function
End Class
