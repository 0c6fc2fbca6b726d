' Stand-in for the game's .NET script host API (not the real one): the three natives that
' AmbientWars calls, by name; any other name throws.
Namespace GTA.Native

    Public Class Pointer
        Implements IDisposable

        Public ReadOnly Property Type As Type
        Public Property Value As Object
        Private Disposed As Boolean

        Public Sub New(ByVal Type As Type)
            Me.Type = Type
        End Sub

        Public ReadOnly Property Exists As Boolean
            Get
                Return Not Disposed AndAlso Value IsNot Nothing
            End Get
        End Property

        Public Function ToInputParameter() As Object
            Return Value
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Disposed = True
        End Sub
    End Class

    Public NotInheritable Class [Function]
        ''' <summary>The last value given to SET_DEAD_PEDS_DROP_WEAPONS; Nothing before that.</summary>
        Public Shared Property DeadPedsDropWeapons As Object

        Public Shared Sub [Call](ByVal Name As String, ByVal ParamArray Arguments() As Object)
            [Call](Of Object)(Name, Arguments)
        End Sub

        Public Shared Function [Call](Of T)(ByVal Name As String, ByVal ParamArray Arguments() As Object) As T
            Select Case Name
                Case "GET_CAR_MODEL"
                    ' The Model structure itself goes into the pointer here, whereas the game's
                    ' GET_CAR_MODEL writes the model's hash number.
                    CType(Arguments(1), Pointer).Value = CType(Arguments(0), Vehicle).Model
                    Return Nothing
                Case "GET_DISPLAY_NAME_FROM_VEHICLE_MODEL"
                    Return CType(CObj(CType(Arguments(0), Model).Name), T)
                Case "SET_DEAD_PEDS_DROP_WEAPONS"
                    DeadPedsDropWeapons = Arguments(0)
                    Return Nothing
                Case Else
                    Throw New NotSupportedException("Unknown native: " & Name)
            End Select
        End Function
    End Class

End Namespace
