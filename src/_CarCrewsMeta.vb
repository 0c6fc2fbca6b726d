' Keeps the list of car crews and registers each crew's vehicle and people with Objects,
' optionally giving each one a map blip. Put is the entry point. It registers the car, the leader
' and the other Group2 members, links every blip both ways through metadata, and only then appends
' the crew to mCrews. Those links are what GetBlip reads back from a ped, and they supply the
' BlipType and Ped or Car tags that RebuildBlips checks. ReleaseDeadCrews is the pruning pass: it
' asks each crew to release its dead and drops crews that report IsDead.
Imports GTA

Partial Public Class ThugLogic

    Partial Friend Class _Meta
        Inherits CommonBase


        Partial Friend Class _CarCrewsMeta
            Inherits _MetaObjects

            ''' <summary>
            ''' Starts as an empty list rather than Nothing. Put re-creates it if it was set to
            ''' Nothing, and TotalCrews reports 0 in that case instead of throwing.
            ''' </summary>
            Friend mCrews As New List(Of CarCrew)

            ''' <summary>
            ''' Counts the crews currently listed, so the value drops as ReleaseDeadCrews removes
            ''' dead crews.
            ''' </summary>
            Friend ReadOnly Property TotalCrews As Integer
                Get
                    Static MO As String = "TotalCrews() "  '«-----««••••——— Meta Object ———••••»»-----»
                    If mCrews Is Nothing Then : LOGW(MO & "mCrews i null. Returning 0", True) : Return 0 : End If
                    If BUG Then LOG(MO & "Returning Crews: " & mCrews.Count.ToString)
                    Return mCrews.Count
                End Get
            End Property

            Public Sub New(ByVal Logic As ThugLogic, ByVal Settings As WarTools.ThugSettings)
                MyBase.New(Logic, Settings)
            End Sub

            ''' <summary>
            ''' CreateBlips only controls the blips. The car, leader and members are registered with
            ''' Objects either way, and the crew is added to mCrews even when neither its car nor
            ''' its leader exists.
            ''' </summary>
            Public Sub Put(ByVal Crew As CarCrew, ByVal CreateBlips As Boolean)
                Static MO As String = "Meta.Objects.Put(Crew) "  '«-----««••••——— Meta Object ———••••»»-----»
                Try
                    ' A null list is replaced rather than treated as an error, so the Add at the
                    ' end always has a target.
                    If mCrews Is Nothing Then LOGW(MO & "mCrews as null when entered. Initializing it. Check code tough.", True) : mCrews = New List(Of CarCrew)
                    If Crew IsNot Nothing Then
                        Dim Car = Crew.Car
                        Dim Leader = Crew.Leader
                        If Exists(Car) Then
                            Objects.Put(Car)
                            If CreateBlips Then
                                Dim B As Blip = Nothing
                                ' AttachBlip gets its own Try, so a failure leaves B as Nothing
                                ' and skips only this blip; the leader and members are still
                                ' processed.
                                Try : B = Car.AttachBlip
                                Catch ex As Exception : LOG(MO, ex) : End Try
                                If Exists(B) Then
                                    Try
                                        ' Dark gray marks the car, while the leader gets cyan and
                                        ' the other members white, so the three roles differ on
                                        ' the map.
                                        B.Color = BlipColor.DarkGray
                                        ' Blip and car point at each other: BlipType and Car let
                                        ' RebuildBlips find the owner, and Car.Metadata.Blip is
                                        ' the back link. The blip is tracked in both Crew.Blips
                                        ' and Objects.mBlips.
                                        B.Metadata.Car = Car
                                        B.Metadata.BlipType = BlipTypes.Car
                                        Car.Metadata.Blip = B
                                        Crew.Blips.Add(B)
                                        Objects.mBlips.Add(B)
                                    Catch ex As Exception : LOG(MO, ex) : End Try
                                End If : B = Nothing
                            End If
                        End If
                        If Exists(Leader) Then
                            Objects.Put(Leader)
                            If CreateBlips Then
                                Dim B As Blip = Nothing
                                Try : B = Leader.AttachBlip
                                Catch ex As Exception : LOG(MO, ex) : End Try
                                If Exists(B) Then
                                    Try
                                        ' Same linking as the car blip, but tagged Ped so that
                                        ' RebuildBlips reads Metadata.Ped instead of Metadata.Car.
                                        B.Color = BlipColor.Cyan
                                        B.Metadata.Ped = Leader
                                        B.Metadata.BlipType = BlipTypes.Ped
                                        Leader.Metadata.Blip = B
                                        Crew.Blips.Add(B)
                                        Objects.mBlips.Add(B)
                                    Catch ex As Exception : LOG(MO, ex) : End Try
                                End If : B = Nothing
                            End If
                        End If
                        If Crew.Group2 IsNot Nothing AndAlso Crew.Group2.Count > 0 Then
                            For I = 0 To Crew.Group2.Count - 1
                                Dim M = Crew.Group2.Item(I)
                                ' Skips a Group2 entry that is the leader, so a leader listed
                                ' among the members is not registered twice or given a second,
                                ' white blip.
                                If Exists(M) AndAlso M IsNot Leader Then
                                    Objects.Put(M)
                                    If CreateBlips Then
                                        Dim B As Blip = Nothing
                                        Try : B = M.AttachBlip
                                        Catch ex As Exception : LOG(MO, ex) : End Try
                                        If Exists(B) Then
                                            Try
                                                B.Color = BlipColor.White
                                                B.Metadata.Ped = M
                                                B.Metadata.BlipType = BlipTypes.Ped
                                                M.Metadata.Blip = B
                                                Crew.Blips.Add(B)
                                                Objects.mBlips.Add(B)
                                            Catch ex As Exception : LOG(MO, ex) : End Try
                                        End If : B = Nothing
                                    End If
                                End If
                            Next
                        End If
                        ' Reached only if nothing above threw outside the inner Try blocks. If
                        ' something did, the crew is not listed, though the objects already put
                        ' stay in Objects.
                        mCrews.Add(Crew)
                        If BUG Then LOG(MO & "Added a Crew. CreateBlips=" & CreateBlips.ToString)
                    Else : LOGW(MO & "Crew passed is null. Nothing to add.", True)
                    End If
                Catch ex As Exception
                    LOG(MO, ex)
                End Try
            End Sub

            ''' <summary>
            ''' Returns True after a full pass. If an exception escapes, the Function ends without
            ''' Return and so yields False.
            ''' </summary>
            Public Function ReleaseDeadCrews() As Boolean
                Static MO As String = "ReleaseDeadCrews() "  '«-----««••••——— Meta Object ———••••»»-----»
                Try
                    If BUG Then LOG(MO & "Total Crews pre: " & mCrews.Count.ToString)
                    ' Each crew releases its dead; a crew with no living member leaves mCrews.
                    For Each Crew As CarCrew In mCrews.ToArray
                        Crew.ReleaseDeadCrew()
                        If Crew.IsDead Then mCrews.Remove(Crew)
                    Next
                    If BUG Then LOG(MO & "Total Crews post: " & mCrews.Count.ToString)
                    Return True
                Catch ex As Exception
                    LOG(MO, ex)
                End Try
            End Function

            ''' <summary>
            ''' Reads the blip that Put stored in the ped's Metadata.Blip. Returns Nothing for a
            ''' missing ped, for a ped without a live blip, or on any exception, so callers must
            ''' check the result.
            ''' </summary>
            Public Function GetBlip(ByVal CrewMember As GTA.Ped) As GTA.Blip
                Static MO As String = "Meta.CarCrews.GetBlip(CrewMember) "  '«-----««••••——— Meta Object ———••••»»-----»
                Try
                    If Exists(CrewMember) Then
                        If BUG Then LOG(MO & "Checking Blip")
                        Dim B As Blip = Nothing
                        ' The metadata read is wrapped separately, so a failure just leaves B as
                        ' Nothing and falls through to the warning branch.
                        Try : B = CrewMember.Metadata.Blip
                        Catch ex As Exception : LOG(MO, ex) : End Try
                        If Exists(B) Then
                            If BUG Then LOG(MO & "Returning a Blip for CrewMember")
                            Return B
                        Else : LOGW(MO & "CrewMember has no Blip attached or CrewMember went null.", False) : Return Nothing
                        End If
                    Else : LOGW(MO & "CrewMember passed is null.", True) : Return Nothing
                    End If
                Catch ex As Exception
                    LOG(MO, ex) : Return Nothing
                End Try
            End Function

        End Class

    End Class
End Class
