' Projects points ahead of or behind a position along a heading and sets them on the ground,
' reports process memory, checks player control, prints messages, and periodically prunes tracked
' game objects. The three projection functions sort the heading into bands, add an offset on X, Y
' or both, and then ask GroundZ for the height at the new spot. LookAhead also lengthens the
' offset with the player's vehicle speed. MetaMaintenanceTick is an event handler that takes
' WarTickSync and then MetaSync before releasing distant and dead entries from each enabled
' category in Meta. A static flag makes it skip calls that overlap a running one, and errors go to
' CONF or LOG with a fallback value returned.
Partial Public Class ThugLogic
    Inherits GTA.Script

#Region "Declarations"
    ''' <summary>
    ''' Line separator used when building the multi-line memory report in GetMemoryInfo.
    ''' </summary>
    Friend Const CR As String = ControlChars.NewLine

#End Region

#Region "Methods"
    ''' <summary>
    ''' Returns a grounded point a fixed distance from CurPos in the direction Heading falls into,
    ''' without regard to speed. For example, (100, 200) with heading 90 and the default buffer of
    ''' 25 becomes (75, 200) with Z taken from the ground there.
    ''' </summary>
    Private Function LookAheadCarCrews(ByVal CurPos As GTA.Vector3, ByVal Heading As Single, Optional ByVal BufferAhead As Single = 25.0F) As GTA.Vector3
        ' Prefix that names this function in error messages.
        Static S As String = "LookAheadCarCrews()   "
        Try
            Dim XAdd As Single = 0.0F
            Dim YAdd As Single = 0.0F
            ' Secondary is the per-axis offset. On diagonal bands both axes get the full value, so
            ' the point lies about 1.41 times farther away, roughly 35.4 for a buffer of 25.
            Dim Secondary As Single = 0.0F + BufferAhead

            ' Select Case takes the first matching range, so a shared boundary such as 22.0 falls
            ' in the lower band. A heading below 0 or above 360 matches no case, so both offsets
            ' stay zero and only Z is replaced.
            Select Case Heading
                Case 0.0F To 22.0F
                    XAdd = 0.0F
                    YAdd = YAdd + Secondary
                Case 22.0F To 45.0F
                    XAdd = XAdd - Secondary
                    YAdd = YAdd + Secondary
                Case 45.0F To 66.0F
                    XAdd = XAdd - Secondary
                    YAdd = YAdd + Secondary
                Case 66.0F To 112.0F
                    XAdd = XAdd - Secondary
                    YAdd = 0.0F
                Case 112.0F To 135.0F
                    XAdd = XAdd - Secondary
                    YAdd = YAdd - Secondary
                Case 135.0F To 156.0F
                    XAdd = XAdd - Secondary
                    YAdd = YAdd - Secondary
                Case 156.0F To 202.0F
                    XAdd = 0.0F
                    YAdd = YAdd - Secondary
                Case 202.0F To 235.0F
                    XAdd = XAdd + Secondary
                    YAdd = YAdd - Secondary
                Case 235.0F To 256.0F
                    XAdd = XAdd + Secondary
                    YAdd = YAdd - Secondary
                Case 256.0F To 292.0F
                    XAdd = XAdd + Secondary
                    YAdd = 0.0F
                Case 292.0F To 315.0F
                    XAdd = XAdd + Secondary
                    YAdd = YAdd + Secondary
                Case 315.0F To 336.0F
                    XAdd = XAdd + Secondary
                    YAdd = YAdd + Secondary
                Case 336.0F To 360.0F
                    XAdd = 0.0F
                    YAdd = YAdd + Secondary
            End Select

            ' Only X and Y are shifted; the returned Z comes from the ground under the shifted
            ' point, not from CurPos.
            CurPos.X = CurPos.X + XAdd
            CurPos.Y = CurPos.Y + YAdd
            Return New GTA.Vector3(CurPos.X, CurPos.Y, GroundZ(CurPos))
        Catch ex As Exception
            CONF("[E] - " & S & ex.Message)
            Return CurPos
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Works like LookAheadCarCrews, but when the player is in a vehicle the distance grows with
    ''' its speed. For example, at speed 30 the offset is 25 + 140 = 165, so heading 10 moves the
    ''' point 165 along +Y.
    ''' </summary>
    Private Function LookAhead(ByVal CurPos As GTA.Vector3, ByVal Heading As Single, Optional ByVal BufferAhead As Single = 25.0F) As GTA.Vector3
        Static S As String = "LookAhead()   "
        Try
            Dim XAdd As Single = 0.0F
            Dim YAdd As Single = 0.0F
            Dim Secondary As Single = 0.0F + BufferAhead

            Dim V As GTA.Vehicle = Nothing
            ' V stays Nothing when the player is on foot, so Exists fails and only BufferAhead is
            ' used.
            If PlayerLock.Character.isSittingInVehicle Then V = PlayerLock.Character.CurrentVehicle
            If Exists(V) Then
                ' CInt rounds to the nearest whole number, so a speed of 11.6 becomes 12 and lands
                ' in the +80 band rather than +25.
                Dim Speed As Integer = CInt(V.Speed)
                Select Case Speed
                    Case Is <= 11 : Secondary = Secondary + 25.0F
                    Case 12 To 25 : Secondary = Secondary + 80.0F
                    Case 26 To 33 : Secondary = Secondary + 140.0F
                    Case 34 To 40 : Secondary = Secondary + 200.0F
                    Case 41 To 50 : Secondary = Secondary + 250.0F
                    Case Is > 50 : Secondary = Secondary + 300.0F
                End Select
            End If
            V = Nothing

            ' Same heading bands and signs as LookAheadCarCrews; only the size of Secondary
            ' differs.
            Select Case Heading
                Case 0.0F To 22.0F
                    XAdd = 0.0F
                    YAdd = YAdd + Secondary
                Case 22.0F To 45.0F
                    XAdd = XAdd - Secondary
                    YAdd = YAdd + Secondary
                Case 45.0F To 66.0F
                    XAdd = XAdd - Secondary
                    YAdd = YAdd + Secondary
                Case 66.0F To 112.0F
                    XAdd = XAdd - Secondary
                    YAdd = 0.0F
                Case 112.0F To 135.0F
                    XAdd = XAdd - Secondary
                    YAdd = YAdd - Secondary
                Case 135.0F To 156.0F
                    XAdd = XAdd - Secondary
                    YAdd = YAdd - Secondary
                Case 156.0F To 202.0F
                    XAdd = 0.0F
                    YAdd = YAdd - Secondary
                Case 202.0F To 235.0F
                    XAdd = XAdd + Secondary
                    YAdd = YAdd - Secondary
                Case 235.0F To 256.0F
                    XAdd = XAdd + Secondary
                    YAdd = YAdd - Secondary
                Case 256.0F To 292.0F
                    XAdd = XAdd + Secondary
                    YAdd = 0.0F
                Case 292.0F To 315.0F
                    XAdd = XAdd + Secondary
                    YAdd = YAdd + Secondary
                Case 315.0F To 336.0F
                    XAdd = XAdd + Secondary
                    YAdd = YAdd + Secondary
                Case 336.0F To 360.0F
                    XAdd = 0.0F
                    YAdd = YAdd + Secondary
            End Select

            CurPos.X = CurPos.X + XAdd
            CurPos.Y = CurPos.Y + YAdd
            Return New GTA.Vector3(CurPos.X, CurPos.Y, GroundZ(CurPos))
        Catch ex As Exception
            CONF("[E] - " & S & ex.Message)
            Return CurPos
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Mirror of LookAheadCarCrews: each band's X and Y signs are reversed, so the point lies
    ''' BufferBehind units opposite the heading. For example, heading 90 with the default 8 moves
    ''' (100, 200) to (108, 200).
    ''' </summary>
    Friend Function LookBehindMayhem(ByVal CurPos As GTA.Vector3, ByVal Heading As Single, Optional ByVal BufferBehind As Single = 8.0F) As GTA.Vector3
        Static S As String = "LookBehindMayhem()   "
        Try
            Dim XAdd As Single = 0.0F
            Dim YAdd As Single = 0.0F
            Dim Secondary As Single = 0.0F + BufferBehind

            Select Case Heading
                Case 0.0F To 22.0F
                    XAdd = 0.0F
                    YAdd = YAdd - Secondary
                Case 22.0F To 45.0F
                    XAdd = XAdd + Secondary
                    YAdd = YAdd - Secondary
                Case 45.0F To 66.0F
                    XAdd = XAdd + Secondary
                    YAdd = YAdd - Secondary
                Case 66.0F To 112.0F
                    XAdd = XAdd + Secondary
                    YAdd = 0.0F
                Case 112.0F To 135.0F
                    XAdd = XAdd + Secondary
                    YAdd = YAdd + Secondary
                Case 135.0F To 156.0F
                    XAdd = XAdd + Secondary
                    YAdd = YAdd + Secondary
                Case 156.0F To 202.0F
                    XAdd = 0.0F
                    YAdd = YAdd + Secondary
                Case 202.0F To 235.0F
                    XAdd = XAdd - Secondary
                    YAdd = YAdd + Secondary
                Case 235.0F To 256.0F
                    XAdd = XAdd - Secondary
                    YAdd = YAdd + Secondary
                Case 256.0F To 292.0F
                    XAdd = XAdd - Secondary
                    YAdd = 0.0F
                Case 292.0F To 315.0F
                    XAdd = XAdd - Secondary
                    YAdd = YAdd - Secondary
                Case 315.0F To 336.0F
                    XAdd = XAdd - Secondary
                    YAdd = YAdd - Secondary
                Case 336.0F To 360.0F
                    XAdd = 0.0F
                    YAdd = YAdd - Secondary
            End Select

            CurPos.X = CurPos.X + XAdd
            CurPos.Y = CurPos.Y + YAdd
            Return New GTA.Vector3(CurPos.X, CurPos.Y, GroundZ(CurPos))
        Catch ex As Exception
            CONF("[E] - " & S & ex.Message)
            Return CurPos
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns the ground point below CurPos raised by one unit, giving a position just above the
    ''' surface rather than on it.
    ''' </summary>
    Function Ground(ByVal CurPos As GTA.Vector3) As GTA.Vector3
        Static S As String = "Ground()   "
        Try
            ' NextBelowCurrent searches downward from CurPos, so the input must sit above the
            ' intended surface.
            Dim Cal As GTA.Vector3 = GTA.World.GetGroundPosition(CurPos, GTA.GroundType.NextBelowCurrent)
            Cal.Z = Cal.Z + 1.0F
            Return Cal
        Catch ex As Exception
            CONF("[E] - " & S & ex.Message)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns only the height of the ground below CurPos plus 0.01, which the projection functions
    ''' use as the Z of their result.
    ''' </summary>
    Function GroundZ(ByVal CurPos As GTA.Vector3) As Single
        Static S As String = "GroundZ()   "
        Try
            Return GTA.World.GetGroundPosition(CurPos, GTA.GroundType.NextBelowCurrent).Z + 0.01F
        Catch ex As Exception
            CONF("[E] - " & S & ex.Message)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Builds a text report of the current process's memory counters, one "name = value" line each,
    ''' with digits grouped by commas.
    ''' </summary>
    Friend Function GetMemoryInfo() As System.Text.StringBuilder
        Try
            Dim Buf As New System.Text.StringBuilder
            Dim Process As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess()


            With Process

                Buf.Append("NonpagedSystemMemorySize = " & Format(.NonpagedSystemMemorySize, "###,###,###,###") & CR)
                Buf.Append("NonpagedSystemMemorySize64 = " & Format(.NonpagedSystemMemorySize64, "###,###,###,###") & CR)
                Buf.Append("PagedMemorySize = " & Format(.PagedMemorySize, "###,###,###,###") & CR)
                Buf.Append("PagedMemorySize64 = " & Format(.PagedMemorySize64, "###,###,###,###") & CR)
                Buf.Append("PeakPagedMemorySize = " & Format(.PeakPagedMemorySize, "###,###,###,###") & CR)
                Buf.Append("PeakPagedMemorySize64 = " & Format(.PeakPagedMemorySize64, "###,###,###,###") & CR)
                Buf.Append("PeakVirtualMemorySize = " & Format(.PeakVirtualMemorySize, "###,###,###,###") & CR)
                Buf.Append("PeakVirtualMemorySize64 = " & Format(.PeakVirtualMemorySize64, "###,###,###,###") & CR)
                Buf.Append("PeakWorkingSet = " & Format(.PeakWorkingSet, "###,###,###,###") & CR)
                Buf.Append("PeakWorkingSet64 = " & Format(.PeakWorkingSet64, "###,###,###,###") & CR)
                Buf.Append("PrivateMemorySize = " & Format(.PrivateMemorySize, "###,###,###,###") & CR)
                Buf.Append("PrivateMemorySize64 = " & Format(.PrivateMemorySize64, "###,###,###,###") & CR)
                Buf.Append("VirtualMemorySize = " & Format(.VirtualMemorySize, "###,###,###,###") & CR)
                Buf.Append("VirtualMemorySize64 = " & Format(.VirtualMemorySize64, "###,###,###,###") & CR)
                Buf.Append("WorkingSet = " & Format(.WorkingSet, "###,###,###,###") & CR)
                Buf.Append("WorkingSet64 = " & Format(.WorkingSet64, "###,###,###,###") & CR)

            End With

            Return Buf
        Catch ex As Exception
            LOG(ex.Message, False)
            ' An empty builder on failure lets callers append or print the result without a null
            ' check.
            Return New System.Text.StringBuilder
        End Try
    End Function

    ''' <summary>
    ''' Returns whether the player can currently steer the character. A warning is logged when not,
    ''' and False is also returned if the check itself throws.
    ''' </summary>
    Friend Function IsPlayerInControl() As Boolean
        Static S As String = "IsPlayerInControl() "

        Try
            If Player.CanControlCharacter = False Then
                LOGW(S & "The Player can NOT control the character right now. Probably a cutscene.", True)
                Return False
            Else
                If BUG Then LOG(S & "The Player can control the character right now.", False)
                Return True
            End If
        Catch ex As Exception
            LOG(S, ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes Message to the game console and, when requested, on screen for Duration milliseconds.
    ''' It also logs it, but only when PL is set and debug mode is on.
    ''' </summary>
    Friend Sub Print(ByVal Message As String, Optional ByVal IncludeDisplayText As Boolean = False, Optional ByVal Duration As Integer = 2000)

        If IncludeDisplayText = True Then GTA.Game.DisplayText(Message, Duration)
        GTA.Game.Console.Print(Message)
        If PL IsNot Nothing Then If BUG Then LOG(Message, False)

    End Sub
    ''' <summary>
    ''' Writes a four-line problem report to the game console: a heading, the source R, and the
    ''' exception message.
    ''' </summary>
    Friend Sub Print(ByVal R As String, ByVal Ex As Exception, Optional ByVal IncludeDisplayText As Boolean = False, Optional ByVal Duration As Integer = 2000)
        GTA.Game.Console.Print("Ambient Wars detected or encountered a problem. See the following:")
        GTA.Game.Console.Print("Source of problem: " & R)
        GTA.Game.Console.Print("Exception Information:")
        GTA.Game.Console.Print(Ex.Message)
    End Sub

    ''' <summary>
    ''' Runs the periodic cleanup of tracked objects in Meta for each feature enabled in PS.
    ''' </summary>
    Friend Sub MetaMaintenanceTick(ByVal sender As Object, ByVal e As EventArgs)
        Static S As String = "MetaGarbageCollectionTick() "
        ' Static, so the flag persists between calls. A tick that arrives while one is running
        ' returns at once instead of waiting on the locks below.
        Static Processing As Boolean = False
        ' This exit is before Try, so the Finally that clears Processing does not run for the
        ' skipped call and cannot clear the running call's flag.
        If Processing Then Exit Sub
        Try
            Processing = True
            ' Thrown rather than skipped so the problem is logged and printed by the handler
            ' below.
            If Me.Meta Is Nothing Then Throw New ApplicationException("Meta storage went null. Check code.")
            ' WarTickSync is taken before MetaSync, so cleanup waits until no war tick holds that
            ' lock and then gets sole use of Meta.
            SyncLock (WarTickSync)             'Wait for the war tick to finish if it's running.
                SyncLock (MetaSync)
                    If BUG Then LOG(S & "Got Sync", False)
                    If Me.PS.UseExtraMayhem Then
                        If BUG Then LOG(S & "Performing Mayhem meta collection.", False)
                        ' Entries beyond the feature's distance setting are released first, and
                        ' dead ones after that.
                        Me.Meta.Mayhem.Objects.ReleaseDistant(Me.PS.MaxDistanceExtraMayhem)
                        Me.Meta.Mayhem.Objects.ReleaseDeads()
                    End If
                    If Me.PS.UseStreetThugs Then
                        If BUG Then LOG(S & "Performing StreetThug meta collection.", False)
                        Me.Meta.StreetThugs.Objects.ReleaseDistant(Me.PS.MaxStreetThugRetentionDistance)
                        Me.Meta.StreetThugs.Objects.ReleaseDeads()
                    End If
                    If Me.PS.UseCarCrews Then
                        If BUG Then LOG(S & "Performing Car Crew meta collection.", False)
                        Me.Meta.CarCrews.Objects.ReleaseDistant(Me.PS.MaxCarCrewRetentionDistance)
                        Me.Meta.CarCrews.Objects.ReleaseDeads()
                        ' Dead crews are released after their members, so crew cleanup sees the
                        ' already pruned object list.
                        Me.Meta.CarCrews.ReleaseDeadCrews()
                    End If
                    If BUG Then LOG(S & "Releasing Sync", False)
                End SyncLock
            End SyncLock
        Catch ex As Exception
            LOG(S, ex)
            Me.Print(S, ex, False, 2000)
        Finally
            ' Cleared in Finally so an exception cannot leave the flag set and block every later
            ' tick.
            Processing = False
            If BUG Then LOG(S & "Completed.", False)
        End Try
    End Sub
#End Region

End Class
