' Groups three object collections, Mayhem, StreetThugs and CarCrews, each built in the constructor
' from the same logic and settings. ClearAll clears a group's Objects only when that group's
' feature flag in PS is on. Contains asks each non-null group in turn and returns True on the
' first one that holds the car.
Partial Public Class ThugLogic

    Partial Friend Class _Meta
        Inherits CommonBase

        Friend Mayhem As _Mayhem = Nothing
        Friend StreetThugs As _StreetThugs = Nothing
        Friend CarCrews As _CarCrews = Nothing

        Public Sub New(ByVal Logic As ThugLogic, ByVal Settings As WarTools.ThugSettings)
            ' Stores the logic and settings before creating the groups, which receive the same two
            ' arguments.
            mLogic = Logic : mPS = Settings
            Mayhem = New _Mayhem(Logic, Settings)
            StreetThugs = New _StreetThugs(Logic, Settings)
            CarCrews = New _CarCrews(Logic, Settings)
        End Sub

        Friend Sub ClearAll()
            Static MO As String = "Meta.ClearAll() "  '«-----««••••——— Meta Object ———••••»»-----»
            Try
                ' A group whose feature is switched off keeps its objects here, even though
                ' ClearAll was called.
                If PS.UseExtraMayhem AndAlso Mayhem IsNot Nothing Then : Mayhem.Objects.ClearAll() : End If
                If PS.UseStreetThugs AndAlso StreetThugs IsNot Nothing Then : StreetThugs.Objects.ClearAll() : End If
                If PS.UseCarCrews AndAlso CarCrews IsNot Nothing Then : CarCrews.Objects.ClearAll() : End If
            Catch ex As Exception
                LOG(MO, ex)
            End Try
        End Sub

        Friend Function Contains(ByVal Car As GTA.Vehicle) As Boolean
            Static MO As String = "Contains(Car) "  '«-----««••••——— Meta Object ———••••»»-----»
            Try
                ' The empty Then branch skips a group that is Nothing. The order is Mayhem,
                ' StreetThugs, CarCrews, and any exception yields False.
                If Mayhem Is Nothing Then
                ElseIf Mayhem.Objects.Contains(Car) Then
                    Return True
                End If
                If StreetThugs Is Nothing Then
                ElseIf StreetThugs.Objects.Contains(Car) Then
                    Return True
                End If
                If CarCrews Is Nothing Then
                ElseIf CarCrews.Objects.Contains(Car) Then
                    Return True
                End If
                Return False
            Catch ex As Exception : LOG(MO, ex) : Return False
            End Try
        End Function

        Friend Class _Mayhem
            Inherits _MetaObjects

            Public Sub New(ByVal Logic As ThugLogic, ByVal Settings As WarTools.ThugSettings)
                MyBase.New(Logic, Settings)
            End Sub

        End Class

        Friend Class _StreetThugs
            Inherits _MetaObjects

            Public Sub New(ByVal Logic As ThugLogic, ByVal Settings As WarTools.ThugSettings)
                MyBase.New(Logic, Settings)
            End Sub
        End Class

    End Class

End Class
