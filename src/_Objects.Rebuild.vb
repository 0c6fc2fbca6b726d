' Prunes the shared ped, car and blip lists down to the entries that still pass Exists. Each
' method copies the survivors into a temporary list, clears the original and refills it, so the
' list object and the survivors' order are kept. RebuildBlips first checks each blip against its
' metadata. A blip whose BlipType or owner cannot be read, or whose owning ped or car no longer
' exists, is deleted and its slot set to Nothing before the final pass compacts the list.
Imports GTA

Partial Public Class ThugLogic
    Partial Friend Class _MetaObjects

        Partial Friend Class _Objects
            Inherits CommonBase

            ' ------- Further Proofing --------

            Public Sub RebuildPeds()
                Static MO As String = "RebuildPeds() " '«-----««••••——— Meta Object ———••••»»-----»
                Try
                    If BUG Then LOG(MO & "Peds pre: " & mPeds.Count.ToString)
                    Dim Peds As New List(Of Ped)
                    ' Survivors are collected first because a List cannot be changed while For
                    ' Each walks it; for example, [a, dead b, c] becomes [a, c].
                    For Each P In mPeds
                        If Exists(P) Then Peds.Add(P)
                    Next
                    mPeds.Clear()
                    For Each P In Peds
                        mPeds.Add(P)
                    Next
                    Peds = Nothing
                    If BUG Then LOG(MO & "Peds post: " & mPeds.Count.ToString)
                Catch ex As Exception
                    LOG(MO, ex)
                End Try
            End Sub

            Public Sub RebuildCars()
                Static MO As String = "RebuildCars() "  '«-----««••••——— Meta Object ———••••»»-----»
                Try
                    If BUG Then LOG(MO & "Cars pre: " & mCars.Count.ToString)
                    ' Uses the same copy, clear and refill pass as RebuildPeds, over vehicles.
                    Dim Cars As New List(Of Vehicle)
                    For Each P In mCars
                        If Exists(P) Then Cars.Add(P)
                    Next
                    mCars.Clear()
                    For Each P In Cars
                        mCars.Add(P)
                    Next
                    Cars = Nothing
                    If BUG Then LOG(MO & "Cars post: " & mCars.Count.ToString)
                Catch ex As Exception
                    LOG(MO, ex)
                End Try
            End Sub

            Public Sub RebuildBlips()
                Static MO As String = "RebuildBlips() "  '«-----««••••——— Meta Object ———••••»»-----»
                Try
                    If BUG Then LOG(MO & "Blips pre: " & mBlips.Count.ToString)
                    Dim Blips As New List(Of Blip)
                    Dim BT As _MetaObjects.BlipTypes
                    ' An index loop is used because slots are overwritten with Nothing during the
                    ' pass. The count does not change until the compaction below.
                    For I = 0 To mBlips.Count - 1
                        Dim B = mBlips.Item(I)
                        If Exists(B) Then
                            Dim Meta As Object = Nothing
                            BT = _MetaObjects.BlipTypes.Null
                            ' A blip whose BlipType cannot be read or converted is deleted and
                            ' blanked here, and BT stays Null for it.
                            Try : Meta = B.Metadata.BlipType : BT = CType(Meta, _MetaObjects.BlipTypes)
                            Catch ex As Exception
                                LOG(MO, ex)
                                Try : B.Delete()
                                Catch ex2 As Exception
                                    LOG(MO, ex2)
                                Finally
                                    mBlips.Item(I) = Nothing : B = Nothing
                                End Try
                            End Try

                            If BUG Then LOG(MO & "Working on BlipType: " & BT.ToString)
                            Dim P As Ped = Nothing
                            Dim C As Vehicle = Nothing
                            Try
                                ' Any type other than Ped, Null included, is read as a car blip,
                                ' so an untagged blip is kept only if Metadata.Car holds a live
                                ' vehicle.
                                If BT = _MetaObjects.BlipTypes.Ped Then ' Peds
                                    P = B.Metadata.Ped
                                Else ' Cars
                                    C = B.Metadata.Car
                                End If
                            Catch ex As Exception
                                LOG(MO, ex)
                                Try : B.Delete()
                                Catch ex2 As Exception
                                    LOG(MO, ex2)
                                Finally
                                    mBlips.Item(I) = Nothing : B = Nothing
                                End Try
                            End Try

                            ' A blip survives this step only if its ped or its car still exists.
                            ' With neither, it is treated as orphaned: it is deleted and its slot
                            ' is blanked.
                            If Not Exists(P) Then ' Cars here
                                If Exists(C) Then ' We are good
                                Else ' Orphaned Blip
                                    If BUG Then LOG(MO & "The Blip is orphaned and will be deleted.")
                                    Try : B.Delete()
                                    Catch ex As Exception
                                        LOG(MO, ex)
                                    Finally
                                        mBlips.Item(I) = Nothing : B = Nothing
                                    End Try
                                End If
                            End If
                        End If
                    Next

                    ' Collects the remaining blips, then clears and refills mBlips, so blanked
                    ' slots drop out without changing the list during enumeration.
                    For Each B In mBlips
                        If Exists(B) Then Blips.Add(B)
                    Next
                    mBlips.Clear()
                    For Each B In Blips
                        mBlips.Add(B)
                    Next
                    Blips = Nothing
                    If BUG Then LOG(MO & "Blips post: " & mBlips.Count.ToString)
                Catch ex As Exception
                    LOG(MO, ex)
                End Try
            End Sub

        End Class

    End Class
End Class
