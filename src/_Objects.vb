' Keeps the script's own tracked peds, vehicles and their map blips in three shared collections
' (mPeds, mCars, mBlips) so they can be counted, searched, cleaned up and handed back to the game.
' Put adds an entity and can attach a coloured blip, linking blip and entity through each other's
' Metadata so GetBlip can find the blip later. ReleaseDeads and ReleaseDistant walk the
' collections by index, set finished slots to Nothing and always end by calling the three Rebuild
' methods. ClearAll deletes every tracked blip, ped and car and empties all three collections.
Imports GTA
Imports System.Drawing
Imports SHDN = GTA.Native.Function


Partial Public Class ThugLogic
    Inherits GTA.Script

    Partial Friend Class _MetaObjects
        Inherits CommonBase

        Partial Friend Class _Objects
            Inherits CommonBase

            ''' <summary>
            ''' A collection that is Nothing counts as zero, so this can be read before any car has
            ''' been stored.
            ''' </summary>
            Friend ReadOnly Property TotalCars As Integer
                Get
                    Static _BugHdr As String = "TotalCars() "
                    If mCars Is Nothing Then Return 0
                    If BUG Then LOG(_BugHdr & "Returning Crs: " & mCars.Count.ToString, False)
                    Return mCars.Count
                End Get
            End Property

            Friend ReadOnly Property TotalPeds As Integer
                Get
                    Static _BugHdr As String = "TotalPeds() "
                    If mPeds Is Nothing Then Return 0
                    If BUG Then LOG(_BugHdr & "Returning Peds: " & mPeds.Count.ToString, False)
                    Return mPeds.Count
                End Get
            End Property

            ''' <summary>
            ''' Sums the two counts above, so 3 tracked peds and 2 tracked cars give 5. With BUG
            ''' set, each call also writes the logs of TotalPeds and TotalCars.
            ''' </summary>
            Friend ReadOnly Property Total As Integer
                Get
                    Static _BugHdr As String = "Total() "
                    If BUG Then LOG(_BugHdr & "Returning Peds: " & If(mPeds Is Nothing, 0, mPeds.Count).ToString & " + Cars: " & If(mCars Is Nothing, 0, mCars.Count).ToString, False)
                    Return (TotalPeds + TotalCars)
                End Get
            End Property

            ''' <summary>
            ''' Matches by reference identity (Is), not by model or position, so it finds only the
            ''' exact Vehicle object that was stored through Put.
            ''' </summary>
            Friend Function Contains(ByVal Car As Vehicle) As Boolean
                Static _BugHdr As String = "Meta.Objects.Contains(Car) "
                Try
                    ' An empty or missing collection, or a car that no longer exists in the game,
                    ' answers False without scanning.
                    If mCars Is Nothing OrElse mCars.Count < 1 Then Return False
                    If Not Exists(Car) Then Return False

                    For Each _Car As Vehicle In mCars
                        ' Existence is checked again on every pass, so a car that disappears
                        ' partway through the scan makes the answer False.
                        If Exists(Car) Then
                            If Exists(_Car) Then If _Car Is Car Then Return True
                        Else
                            Return False
                        End If
                    Next

                    Return False
                Catch ex As Exception
                    LOG(_BugHdr, ex)
                End Try
            End Function

            ''' <summary>
            ''' Same scan as the vehicle overload: matches the exact Ped object by reference,
            ''' returns False when empty or the ped stops existing, and returns False after logging
            ''' an exception.
            ''' </summary>
            Friend Function Contains(ByVal Ped As Ped) As Boolean
                Static _BugHdr As String = "Meta.Objects.Contains(Ped) "
                Try
                    If mPeds Is Nothing OrElse mPeds.Count < 1 Then Return False
                    If Not Exists(Ped) Then Return False

                    For Each _Ped As GTA.Ped In mPeds
                        If Exists(Ped) Then
                            If Exists(_Ped) Then If _Ped Is Ped Then Return True
                        Else
                            Return False
                        End If
                    Next

                    Return False
                Catch ex As Exception
                    LOG(_BugHdr, ex)
                End Try
            End Function

            ''' <summary>
            ''' Stores the ped and, when CreateBlips is set, attaches a blip in BlipColor (Blue by
            ''' default). Nothing is stored if the ped does not exist.
            ''' </summary>
            Public Sub Put(ByVal Ped As GTA.Ped, ByVal CreateBlips As Boolean, _
                    Optional ByVal BlipColor As BlipColor = BlipColor.Blue)
                Static _BugHdr As String = "Meta.Objects.Put(Ped, CreateBlips) "
                Dim _Blip As GTA.Blip
                Try
                    If Exists(Ped) Then
                        If BUG Then LOG(_BugHdr & "Ped Exists. CreateBlip = " & CreateBlips.ToString, False)
                        If CreateBlips Then
                            If BUG Then LOG(_BugHdr & "Creating a Blip in " & BlipColor.ToString, False)
                            _Blip = Ped.AttachBlip
                            If Exists(_Blip) Then
                                If BUG Then LOG(_BugHdr & "Blip created", False)
                                _Blip.Color = BlipColor
                                ' The link runs both ways: the blip records its ped and type, and
                                ' the ped records its blip, which is what GetBlip reads back.
                                _Blip.Metadata.Ped = Ped
                                _Blip.Metadata.BlipType = BlipTypes.Ped
                                Ped.Metadata.Blip = _Blip
                                ' Tracking the blip here lets ClearAll delete it later, separately
                                ' from the ped.
                                mBlips.Add(_Blip)
                                If BUG Then LOG(_BugHdr & "Blip added and associated with Ped", False)
                            End If
                            _Blip = Nothing
                        End If

                        ' The ped is stored even if no blip could be attached. Contains is not
                        ' checked first, so putting the same ped twice stores it twice.
                        mPeds.Add(Ped)
                        If BUG Then LOG(_BugHdr & "Added Ped to collection.", False)
                    End If
                Catch ex As Exception
                    LOG(_BugHdr, ex)
                End Try
            End Sub

            ''' <summary>
            ''' Stores an existing ped with no blip, so GetBlip has no Put-made link to return for
            ''' it.
            ''' </summary>
            Public Sub Put(ByVal Ped As GTA.Ped)
                Static _BugHdr As String = "Meta.Objects.Put(Ped) "
                Try
                    If Exists(Ped) Then
                        If BUG Then LOG(_BugHdr & "Storing a Ped", False)
                        mPeds.Add(Ped)
                    End If
                Catch ex As Exception
                    LOG(_BugHdr, ex)
                End Try
            End Sub

            ''' <summary>
            ''' Vehicle counterpart of the blip-creating ped overload. It sets the Car metadata and
            ''' BlipTypes.Car and does no debug logging.
            ''' </summary>
            Public Sub Put(ByVal Car As GTA.Vehicle, ByVal CreateBlips As Boolean, _
                    Optional ByVal BlipColor As BlipColor = BlipColor.Blue)
                Static _BugHdr As String = "Meta.Objects.Put(Car, CreateBlips, BlipColor) "
                Dim _Blip As GTA.Blip
                Try
                    If Exists(Car) Then
                        If CreateBlips Then
                            _Blip = Car.AttachBlip
                            If Exists(_Blip) Then
                                _Blip.Color = BlipColor
                                _Blip.Metadata.Car = Car
                                _Blip.Metadata.BlipType = BlipTypes.Car
                                Car.Metadata.Blip = _Blip
                                mBlips.Add(_Blip)
                            End If
                            _Blip = Nothing
                        End If

                        mCars.Add(Car)
                    End If
                Catch ex As Exception
                    LOG(_BugHdr, ex)
                End Try
            End Sub

            ''' <summary>
            ''' Stores an existing car without a blip. Missing cars are silently ignored.
            ''' </summary>
            Public Sub Put(ByVal Car As GTA.Vehicle)
                Static _BugHdr As String = "Meta.Objects.Put(Car) "
                Try
                    If Exists(Car) Then
                        If BUG Then LOG(_BugHdr & "Storing a Car", False)
                        mCars.Add(Car)
                    End If
                Catch ex As Exception
                    LOG(_BugHdr, ex)
                End Try
            End Sub

            ''' <summary>
            ''' Returns whatever Put stored in the ped's Metadata.Blip, cast to Blip. Returns
            ''' Nothing for a missing ped or when an exception is logged.
            ''' </summary>
            Public Function GetBlip(ByVal Ped As GTA.Ped) As Blip
                Static _BugHdr As String = "Meta.Objects.Get(Ped) "
                Try
                    If Exists(Ped) Then
                        If BUG Then LOG(_BugHdr & "Returning a Blip for a Ped", False)
                        Return CType(Ped.Metadata.Blip, GTA.Blip)
                    Else
                        If BUG Then LOG(_BugHdr & "Returning a Null", False)
                        Return Nothing
                    End If
                Catch ex As Exception
                    LOG(_BugHdr, ex)
                    Return Nothing
                End Try
            End Function

            ''' <summary>
            ''' Vehicle version of the lookup above: it reads Car.Metadata.Blip and returns Nothing
            ''' for a missing car or after logging an exception.
            ''' </summary>
            Public Function GetBlip(ByVal Car As GTA.Vehicle) As GTA.Blip
                Static _BugHdr As String = "Meta.Objects.Get(Car) "
                Try
                    If Exists(Car) Then
                        If BUG Then LOG(_BugHdr & "Returning a Blip for a Car", False)
                        Return CType(Car.Metadata.Blip, GTA.Blip)
                    Else
                        If BUG Then LOG(_BugHdr & "Returning a Null", False)
                        Return Nothing
                    End If

                Catch ex As Exception
                    LOG(_BugHdr, ex)
                    Return Nothing
                End Try
            End Function

            ''' <summary>
            ''' Removes blips first, then peds, then cars, deleting only those that still exist.
            ''' Each collection is emptied after its loop, because Clear cannot be called while For
            ''' Each is enumerating it.
            ''' </summary>
            Public Sub ClearAll()
                Static _BugHdr As String = "Meta.Objects.ClearAll() "
                Try
                    If mBlips IsNot Nothing Then
                        If BUG Then LOG(_BugHdr & "Clearing Blips: " & mBlips.Count.ToString, False)
                        For Each _Blip As GTA.Blip In mBlips
                            If Exists(_Blip) Then
                                ' Each delete has its own Try, so one failed deletion is logged
                                ' and the loop goes on to the remaining entries.
                                Try
                                    If BUG Then LOG(_BugHdr & "Blip exists. Deleting.", False)
                                    _Blip.Delete()
                                Catch ex As Exception
                                    If ex.Message.Contains("Invalid call to an object") Then
                                        LOG(_BugHdr, ex)
                                    Else
                                        LOG(_BugHdr, ex)
                                    End If
                                Finally
                                    ' This clears only the loop variable; the entry stays in
                                    ' mBlips until the Clear below.
                                    _Blip = Nothing
                                End Try
                            End If
                        Next
                        mBlips.Clear()
                    End If

                    If mPeds IsNot Nothing Then
                        If BUG Then LOG(_BugHdr & "Clearing Peds: " & mPeds.Count.ToString, False)
                        For Each _Ped As GTA.Ped In mPeds
                            If Exists(_Ped) Then
                                Try
                                    If BUG Then LOG(_BugHdr & "Ped exists. Deleting.", False)
                                    _Ped.Delete()
                                Catch ex As Exception
                                    LOG(_BugHdr, ex)
                                Finally
                                    _Ped = Nothing
                                End Try
                            End If
                        Next
                        mPeds.Clear()
                    End If

                    If mCars IsNot Nothing Then
                        If BUG Then LOG(_BugHdr & "Clearing Cars: " & mCars.Count.ToString, False)
                        For Each _Car As GTA.Vehicle In mCars
                            If Exists(_Car) Then
                                Try
                                    If BUG Then LOG(_BugHdr & "Car exists. Deleting.", False)
                                    _Car.Delete()
                                Catch ex As Exception
                                    LOG(_BugHdr, ex)
                                Finally
                                    _Car = Nothing
                                End Try
                            End If
                        Next
                        mCars.Clear()
                    End If
                Catch ex As Exception
                    LOG(_BugHdr, ex)
                End Try
            End Sub

            ''' <summary>
            ''' Hands dead peds and cars back to the game without deleting them. It recolours their
            ''' blips and empties their slots, along with slots whose entity no longer exists.
            ''' </summary>
            Public Sub ReleaseDeads()
                Static _BugHdr As String = "Meta.Objects.ReleaseDeads() "
                Try
                    ' These collections are not checked for Nothing here. If either is Nothing,
                    ' the exception is logged by the outer handler and the Finally block still
                    ' runs.
                    If BUG Then LOG(_BugHdr & "Total Peds pre: " & mPeds.Count.ToString, False)
                    If BUG Then LOG(_BugHdr & "Total Cars pre: " & mCars.Count.ToString, False)
                    ' An index loop is used so slots can be overwritten with Nothing while
                    ' walking. Removing items would shift the indices and change the count the
                    ' loop bound was taken from.
                    For cc As Integer = 0 To mPeds.Count - 1
                        Dim oPed As Ped = mPeds(cc)
                        If Exists(oPed) Then
                            Try
                                If Not oPed.isAlive Then
                                    ' The blip is only looked up when the settings enable blips. A
                                    ' dead ped's blip turns LightBlue instead of being deleted, so
                                    ' it stays on the map.
                                    If CommonBase.PS.CreateBlip Then
                                        Dim _Blip As GTA.Blip = GetBlip(oPed)
                                        If Exists(_Blip) Then
                                            Try : _Blip.Color = BlipColor.LightBlue : Catch ex As Exception : LOG(_BugHdr, ex) : End Try
                                        End If
                                        _Blip = Nothing
                                    End If
                                    ' Clearing the mission flag and calling NoLongerNeeded lets
                                    ' the game remove the body itself. The ped is not deleted
                                    ' here.
                                    oPed.isRequiredForMission = False
                                    oPed.NoLongerNeeded()
                                    oPed = Nothing
                                    mPeds(cc) = Nothing
                                End If
                            Catch ex As Exception
                                ' A ped that throws while being checked is dropped from tracking
                                ' anyway, so a faulty entry cannot fail every later pass.
                                LOG(_BugHdr, ex)
                                mPeds(cc) = Nothing
                            End Try
                        Else
                            ' Entries whose entity is gone are emptied as well, so both dead and
                            ' vanished entities leave the collection.
                            mPeds(cc) = Nothing
                        End If
                    Next
                    ' Pauses the script between the ped and car passes, spreading the work over
                    ' more than one tick.
                    Wait(CommonBase.PS.ThrottleCodeFine)
                    For cc As Integer = 0 To mCars.Count - 1
                        Dim oCar As Vehicle = mCars(cc)
                        If Exists(oCar) Then
                            Try
                                If Not oCar.isAlive Then
                                    If CommonBase.PS.CreateBlip Then
                                        Dim _Blip As GTA.Blip = GetBlip(oCar)
                                        If Exists(_Blip) Then
                                            Try : _Blip.Color = BlipColor.LightBlue : Catch ex As Exception : LOG(_BugHdr, ex) : End Try
                                        End If
                                        _Blip = Nothing
                                    End If
                                    oCar.isRequiredForMission = False
                                    oCar.NoLongerNeeded()
                                    oCar = Nothing
                                    mCars(cc) = Nothing
                                End If
                            Catch ex As Exception
                                LOG(_BugHdr, ex)
                                mCars(cc) = Nothing
                            End Try
                        Else
                            mCars(cc) = Nothing
                        End If
                    Next
                    ' Slots are only set to Nothing, never removed, so these counts equal the pre
                    ' counts. For example, 5 peds with 2 dead still log 5 here.
                    If BUG Then LOG(_BugHdr & "Total Peds post: " & mPeds.Count.ToString, False)
                    If BUG Then LOG(_BugHdr & "Total Cars psot: " & mCars.Count.ToString, False)
                    Wait(CommonBase.PS.ThrottleCodeFine)
                Catch ex As Exception
                    LOG(_BugHdr, ex)
                Finally
                    ' Runs in Finally so the three rebuilds happen after every call, including one
                    ' where the loops threw.
                    RebuildPeds()
                    RebuildCars()
                    RebuildBlips()
                End Try
            End Sub

            ''' <summary>
            ''' Releases and deletes every tracked ped and car that mLogic.IsDistantFromPlayer
            ''' reports as beyond MaxDistance, whether alive or dead. It clears slots the same way
            ''' ReleaseDeads does.
            ''' </summary>
            Public Sub ReleaseDistant(ByVal MaxDistance As Integer)
                Static _BugHdr As String = "ReleaseDistant() "
                Try
                    If BUG Then LOG(_BugHdr & "Total Peds pre: " & mPeds.Count.ToString, False)
                    If BUG Then LOG(_BugHdr & "Total Cars pre: " & mCars.Count.ToString, False)
                    For cc As Integer = 0 To mPeds.Count - 1
                        Dim oPed As Ped = mPeds(cc)
                        If Exists(oPed) Then
                            Try
                                ' Blips are not recoloured or deleted here; the ped is deleted
                                ' outright rather than only handed back to the game.
                                If CommonBase.mLogic.IsDistantFromPlayer(oPed.Position, MaxDistance) Then
                                    oPed.isRequiredForMission = False
                                    oPed.NoLongerNeeded()
                                    oPed.Delete()
                                    oPed = Nothing
                                    mPeds(cc) = Nothing
                                End If
                            Catch ex As Exception
                                ' On an exception the slot is still emptied, so a ped that cannot
                                ' be read is no longer tracked.
                                LOG(_BugHdr, ex)
                                mPeds(cc) = Nothing
                                oPed = Nothing
                            End Try
                        Else
                            mPeds(cc) = Nothing
                        End If
                    Next
                    ' Only one pause, between the ped and car passes; unlike ReleaseDeads there is
                    ' no pause after the car pass.
                    Wait(CommonBase.PS.ThrottleCodeFine)
                    For cc As Integer = 0 To mCars.Count - 1
                        Dim oCar As Vehicle = mCars(cc)
                        If Exists(oCar) Then
                            Try
                                ' Same distance test as for peds; a far car is released and then
                                ' deleted straight away.
                                If CommonBase.mLogic.IsDistantFromPlayer(oCar.Position, MaxDistance) Then
                                    oCar.isRequiredForMission = False
                                    oCar.NoLongerNeeded()
                                    oCar.Delete()
                                    oCar = Nothing
                                    mCars(cc) = Nothing
                                End If
                            Catch ex As Exception
                                LOG(_BugHdr, ex)
                                mCars(cc) = Nothing
                                oCar = Nothing
                            End Try
                        Else
                            mCars(cc) = Nothing
                        End If
                    Next

                    ' These counts include the emptied slots, so they match the pre counts until
                    ' the rebuilds in Finally run.
                    If BUG Then LOG(_BugHdr & "Total Peds post: " & mPeds.Count.ToString, False)
                    If BUG Then LOG(_BugHdr & "Total Cars post: " & mCars.Count.ToString, False)
                Catch ex As Exception
                    LOG(_BugHdr, ex)
                Finally
                    ' Runs after every call, even when a pass threw, so the emptied slots always
                    ' go through the three rebuild calls.
                    RebuildPeds()
                    RebuildCars()
                    RebuildBlips()
                End Try
            End Sub

        End Class

    End Class

End Class
