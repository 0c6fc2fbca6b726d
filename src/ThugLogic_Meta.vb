' Nested helper types for the thug scripts live inside ThugLogic. _CarCrewsMeta.GetBlip reads the
' blip stored in a crew vehicle's metadata, and _CarCrews inherits it through a constructor that
' passes its arguments to the base. ModelInfo gets a vehicle's model from the GET_CAR_MODEL native
' into a Pointer, then gets the display name from GET_DISPLAY_NAME_FROM_VEHICLE_MODEL. The
' constructor chooses whether the pointer and the name are kept, and Delete releases whatever was
' kept. The enums and the interface only declare values and members.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class ThugLogic
    Inherits Script

    Partial Friend Class _Meta
        Inherits CommonBase

        Partial Friend Class _CarCrewsMeta
            Inherits _MetaObjects

            ''' <summary>
            ''' Returns Nothing in three cases: a car that fails Exists, a blip that is missing or
            ''' fails Exists, and an exception caught by the outer handler. Callers therefore need a
            ''' null check.
            ''' </summary>
            Public Function GetBlip(ByVal CrewCar As GTA.Vehicle) As GTA.Blip
                Static funcName As String = "Meta.CarCrews.GetBlip(CrewCar) "

                Try

                    If Exists(CrewCar) Then
                        If BUG Then LOG(funcName & "Checking Blip", False)
                        Dim crewBlip As Blip = Nothing
                        ' The metadata read has its own handler, so a throw there is logged and
                        ' leaves crewBlip as Nothing, which then takes the warning path below
                        ' instead of the outer catch.
                        Try
                            crewBlip = CrewCar.Metadata.Blip
                        Catch ex As Exception
                            LOG(funcName, ex)
                        End Try

                        If Exists(crewBlip) Then
                            If BUG Then LOG(funcName & "Returning a Blip for CrewCar", False)
                            Return crewBlip
                        Else
                            LOGW(funcName & "CrewCar has no Blip attached or CrewCar went null.", False)
                            Return Nothing
                        End If

                    Else
                        LOGW(funcName & "CrewCar passed is null.", True)
                        Return Nothing
                    End If

                Catch ex As Exception
                    LOG(funcName, ex)
                    Return Nothing
                End Try
            End Function

        End Class

        'Clone the subclass that we want exposed
        Friend Class _CarCrews
            Inherits _CarCrewsMeta

            ''' <summary>
            ''' Both arguments go unchanged to the base constructor, and GetBlip is reached through
            ''' this class.
            ''' </summary>
            Public Sub New(ByVal Logic As ThugLogic, ByVal Settings As WarTools.ThugSettings)
                MyBase.New(Logic, Settings)
            End Sub

        End Class

    End Class

    Friend Class CarCrew_Obsolete

    End Class

    ''' <summary>
    ''' Tracks the model of one vehicle for a CarCrew parent; every existence check in this class
    ''' goes through Parent.Exists, so Parent has to be set before anything else runs.
    ''' </summary>
    Friend Class ModelInfo
        Public ModelPointer As GTA.Native.Pointer
        Public ModelName As String = ""
        Protected Friend Parent As CarCrew

        ''' <summary>
        ''' These members forward to shared CommonBase members, so ModelInfo can make the same short
        ''' logging calls as classes derived from CommonBase; LOG always passes False as the second
        ''' argument.
        ''' </summary>
        Protected Friend ReadOnly Property BUG As Boolean
            Get
                Return CommonBase.BUG
            End Get
        End Property

        Protected Friend Sub LOG(ByVal Message As String)
            CommonBase.LOG(Message, False)
        End Sub

        Protected Friend Sub X(ByVal Message As String)
            CommonBase.X(Message)
        End Sub

        Protected Friend Sub ENTER(ByVal Method As String)
            CommonBase.ENTER(Method)
        End Sub

        Protected Friend Sub EXT(ByVal Method As String)
            CommonBase.EXT(Method)
        End Sub

        ''' <summary>
        ''' Failures are thrown only so they reach the local handler, which reports them through
        ''' CommonBase.X and does not rethrow, so the object is still created with an empty pointer
        ''' or name. Finally applies the Keep flags on success and failure alike; for example,
        ''' KeepModelPointer False with KeepModelName True keeps only the name string.
        ''' </summary>
        Public Sub New(ByVal Parent As CarCrew, ByVal Car As GTA.Vehicle, Optional ByVal KeepModelPointer As Boolean = True, Optional ByVal KeepModelName As Boolean = True)
            Static funcName As String = "ModelInfo.New()   "
            Try
                ' Assigned first because GetCarModelPointer and the checks below call
                ' Parent.Exists.
                Me.Parent = Parent
                ENTER(funcName)
                ModelPointer = GetCarModelPointer(Car)
                If Parent.Exists(ModelPointer) Then
                    If BUG Then LOG(funcName & "Got a valid model pointer.")
                    If BUG Then LOG(funcName & "Getting model name.'")
                    ' False keeps the pointer alive here, so only the Finally block decides
                    ' whether it is disposed.
                    ModelName = GetCarModelName(ModelPointer, False)
                    If ModelName.Trim <> "" Then
                        If BUG Then LOG(funcName & "Got a valid model name.")
                    Else
                        Throw New Exception("Got an empty model name for some reason.")
                    End If
                Else
                    If BUG Then LOG(funcName & "Forcing X")
                    Throw New Exception("Didn't get a valie model pointer.")
                End If

            Catch ex As Exception
                CommonBase.X(funcName & ex.Message)
            Finally
                If Not KeepModelPointer Then
                    If Parent.Exists(ModelPointer) Then
                        ModelPointer.Dispose()
                        ModelPointer = Nothing
                    End If
                End If
                If Not KeepModelName Then
                    ModelName = ""
                End If
                EXT(funcName)
            End Try
        End Sub

        ''' <summary>
        ''' On success the caller owns the returned Pointer and must dispose it. Each failure path
        ''' disposes the pointer it allocated and returns Nothing, and Finally still runs EXT after
        ''' the early Return.
        ''' </summary>
        Public Function GetCarModelPointer(ByVal Car As GTA.Vehicle) As GTA.Native.Pointer
            Static funcName As String = "ModelInfo.GetCarModelPointer()   "
            Dim resultPointer As GTA.Native.Pointer = Nothing
            Try
                ENTER(funcName)
                If Parent.Exists(Car) Then
                    ' Typed as GTA.Model so the native can write the car's model into it as an
                    ' output argument.
                    resultPointer = New GTA.Native.Pointer(GetType(GTA.Model))
                    If BUG Then LOG(funcName & "Calling native GET_CAR_MODEL")
                    GTA.Native.Function.Call("GET_CAR_MODEL", Car, resultPointer)
                    If Parent.Exists(resultPointer) Then
                        If BUG Then LOG(funcName & "Got a valid model pointer for return.")
                        Return resultPointer
                    End If
                    If BUG Then LOG(funcName & "Didn't get a valid model pointer.")
                    resultPointer.Dispose()
                Else
                    If BUG Then LOG(funcName & "Car is null / invalid.")
                End If
                Return Nothing

            Catch ex As Exception
                X(funcName & ex.Message)
                If resultPointer IsNot Nothing Then resultPointer.Dispose()
                Return Nothing
            Finally
                EXT(funcName)
            End Try
        End Function

        ''' <summary>
        ''' Returns the display name, or an empty string when the pointer fails Parent.Exists, the
        ''' native gives blank text, or an exception is caught.
        ''' </summary>
        Public Function GetCarModelName(ByVal CarModelPointer As GTA.Native.Pointer, Optional ByVal DisposePointerWhenDone As Boolean = True) As String
            Static funcName As String = "ModelInfo.GetCarModelName()   "
            Try
                ENTER(funcName)
                If Parent.Exists(CarModelPointer) Then
                    If BUG Then LOG(funcName & "Got a valid model pointer")
                    Dim displayName As String = GTA.Native.Function.Call(Of String)("GET_DISPLAY_NAME_FROM_VEHICLE_MODEL", CarModelPointer.ToInputParameter())
                    ' Disposal comes before the name check, so it also happens when the name is
                    ' blank. Setting the ByVal parameter to Nothing changes only this local copy,
                    ' and the caller's variable still refers to the disposed pointer.
                    If DisposePointerWhenDone Then
                        CarModelPointer.Dispose()
                        CarModelPointer = Nothing
                    End If
                    If displayName.Trim <> "" Then
                        If BUG Then LOG(funcName & "Got a model = " & displayName)
                        Return displayName
                    End If
                    If BUG Then LOG(funcName & "Model string was emtpy from native func.")
                Else
                    If BUG Then LOG(funcName & "Didn't get a valid model pointer.")
                End If
                ' Failure paths return an empty string, which the caller's empty check catches.
                Return ""

            Catch ex As Exception
                X(funcName & ex.Message)
                Return ""
            Finally
                EXT(funcName)
            End Try
        End Function

        ''' <summary>
        ''' Clears both kept values; ModelPointer is set to Nothing after disposal so later code
        ''' does not reuse a disposed pointer.
        ''' </summary>
        Public Sub Delete()
            Static funcName As String = "ModelInfo.Delete()   "
            Try
                ENTER(funcName)
                ModelName = ""
                If Parent.Exists(ModelPointer) Then
                    ModelPointer.Dispose()
                    ModelPointer = Nothing
                End If

            Catch ex As Exception
                X(funcName & ex.Message)
            Finally
                EXT(funcName)
            End Try
        End Sub
    End Class

    Public Enum Directions
        North = 0
        South = 1
        East = 2
        West = 3
    End Enum

    Public Interface ICarCrews
        ReadOnly Property TotalThugs As Integer
        Function GarbageCollect() As Integer
    End Interface

    Friend Enum MayhemRetryTypes
        None = 0
        TryPeds = 1
        TryCars = 2
    End Enum

    ''' <summary>
    ''' Numbering starts at 1 with no zero member, so an uninitialized variable of this type holds
    ''' 0, which matches no named value; Ped values run 1 to 4 and Car values 5 to 9.
    ''' </summary>
    Friend Enum MayhemTypes2
        Ped_Explode = 1
        Ped_Torch = 2
        Ped_HeartAttack = 3
        Ped_GoNuts = 4
        Car_MotorFail = 5
        Car_PetrolFail = 6
        Car_GasPedalStuck = 7
        Car_OccupantsCombust = 8
        Car_ExplosionNear = 9
    End Enum

    Public Enum PositionTypes
        SideWalk = 0
        Street = 1
    End Enum

End Class
