' Runs the player-side half of Ambient Wars as a game script: a configured hotkey toggles the war
' on or off, and the matching branch applies or undoes health, armor, invulnerability,
' wanted-level and regeneration settings loaded into a PlayerSettings object. The constructor
' binds the keys from AmbientWars.ini and parks the script with a huge Interval. ToggleAmbientWar
' then sets Ready and the real tick rate, and PlayerTick does nothing until Ready is true and
' ScriptLocking.IsAmbientWarActive is on. ToggleAmbientWar and PlayerTick meet on SyncPlayerTick,
' so a toggle waits for any tick in progress. A second key opens a car-spawner form whose list
' comes from a text file; a third adds speed to the current car.
Imports System.IO
Imports GTA
Imports GTA.Forms
Imports WarTools
Imports WarTools.GenericSettingsBase

Public Class PlayerLogic
  Inherits GTA.Script

  ''' <summary>
  ''' Guards the shared Ready and _IsAmbientWarActive backing fields; both properties lock it around
  ''' each read and write, so every instance of the script sees one value.
  ''' </summary>
  Friend Shared SyncRoot As New Object()
  ''' <summary>
  ''' PlayerTick holds this object for its whole pass; ToggleAmbientWar takes it and releases it at
  ''' once with an empty body, so a toggle waits until any tick in progress has finished.
  ''' </summary>
  Friend Shared SyncPlayerTick As New Object
  ''' <summary>
  ''' False until ToggleAmbientWar completes without error; PlayerTick and TurboBoost return early
  ''' while it is False, and each toggle resets it to False first.
  ''' </summary>
  Private Shared _Ready As Boolean = False
  Private Shared _IsAmbientWarActive As Boolean = False
  Friend Shared Property Ready As Boolean
    Get
      SyncLock SyncRoot
        Return _Ready
      End SyncLock
    End Get
    Set(ByVal value As Boolean)
      SyncLock SyncRoot
        _Ready = value
      End SyncLock
    End Set
  End Property
  ''' <summary>
  ''' Created lazily by whichever of the toggle or the GUI entry points runs first, always with CON
  ''' attached to ConEvent and loaded from scripts\AmbientWars.ini; turning the war off sets it back
  ''' to Nothing so the next toggle reloads the file.
  ''' </summary>
  Private PS As PlayerSettings = Nothing
  Dim ELC As String = "[ELC] - "
  ''' <summary>
  ''' Reading or writing this property runs one toggle; the assigned value is ignored, so the
  ''' outcome follows the shared war flag, not the value given.
  ''' </summary>
  Public Property ExternalToggleAmbientWars() As Boolean
    Get
      ToggleAmbientWar()
    End Get
    Set(ByVal value As Boolean)
      ToggleAmbientWar()
    End Set
  End Property
  ''' <summary>
  ''' Created on the first toggle, started when the war turns on, and stopped and discarded when it
  ''' turns off; CON and most error paths check it for Nothing before writing.
  ''' </summary>
  Friend PL As PlayerLogger 'Init in ToggleAmbientWar()
  ''' <summary>
  ''' F9 is only a default; BindHotKey replaces it with the integer key code from the ini and binds
  ''' nothing if that value is missing.
  ''' </summary>
  Dim HotKey As System.Windows.Forms.Keys = System.Windows.Forms.Keys.F9
  ''' <summary>
  ''' Set only while the spawner form is shown; the list click handler closes the form through this
  ''' field after a spawn, and AmbientWarsGui_SpawnCar disposes it and clears it once ShowDialog
  ''' returns.
  ''' </summary>
  Friend form_carSelector As GTA.Forms.Form = Nothing
  ''' <summary>
  ''' These LastSpawnCar fields outlive each spawner form, so the next opening restores list
  ''' position and colours, and the previous car can be deleted when SpawnableCarsReplaceLast is on.
  ''' </summary>
  Friend LastSpawnCar As GTA.Vehicle = Nothing
  Friend LastSpawnCarName As String = ""
  Friend LastSpawnCarSelectedIndex As Integer = 0
  Friend LastSpawnCarSelectedIndexScrollbarValue As Integer = 0
  Friend LastSpawnCarColor As ColorIndex = ColorIndex.Black
  Friend LastSpawnCarFeatureColor1 As ColorIndex = ColorIndex.BrightBluePoly
  Friend LastSpawnCarFeatureColor2 As ColorIndex = ColorIndex.BrightBluePoly2
  ''' <summary>
  ''' Non-Nothing only while high-speed regeneration runs; both toggle branches and the timer's own
  ''' error path stop it, detach its handler and clear this field.
  ''' </summary>
  Friend Timer_RefreshHighSpeed As GTA.Timer = Nothing
#Region "Logging - Console"
#Region "Main"
  ''' <summary>
  ''' Reads PS directly, so callers need PS to be set before any debug check.
  ''' </summary>
  Protected Friend Overridable ReadOnly Property BUG() As Boolean 'Default to FILELOG without virext for compability with all existing classes
    Get
      Return PS.UseFileLog
    End Get
  End Property
  Protected Friend Overridable Sub ENTER(ByVal Method As String)
    If BUG Then
      LOG("[ENTER]" & Method)
    End If
  End Sub
  Protected Friend Overridable Sub [EXT](ByVal Method As String)
    If BUG Then
      LOG("[EXIT]" & Method)
    End If
  End Sub
  ''' <summary>
  ''' Adds the class name and hands the text to CON without forcing, so it reaches the log file only
  ''' when UseFileLog is on.
  ''' </summary>
  Protected Friend Overridable Sub LOG(ByVal Message As String)
    CON("PlayerLogic." & Message)
  End Sub
  Protected Friend Overridable Sub LOG(ByVal Message As String, ByVal Force As Boolean)
    CON("PlayerLogic." & Message, Force)
  End Sub
  ''' <summary>
  ''' The exception overload always forces the file write, so errors are kept even with UseFileLog
  ''' off; only the exception message is recorded.
  ''' </summary>
  Protected Friend Overridable Sub LOG(ByVal R As String, ByVal Ex As System.Exception)
    CON("[E] - " & R & " - " & Ex.Message, True)
  End Sub
  ''' <summary>
  ''' With settings loaded, the file gets the line when forced or when UseFileLog is on, and the
  ''' screen and game console get it only when ShowDebug is on. Without settings the line is marked
  ''' [W], written to the file if a logger exists, and always shown. Any failure here is swallowed,
  ''' so logging never stops a caller.
  ''' </summary>
  Public Sub CON(ByVal ConData As String, Optional ByVal Force As Boolean = False)
    Try
      If PS IsNot Nothing Then
        If Force OrElse PS.UseFileLog Then
          PL.Log("PlayerLogic() " & "  " & ConData)
        End If
        If PS.ShowDebug = True Then
          Game.DisplayText("PlayerLogic() " & "  " & ConData)
          Game.Console.Print("PlayerLogic() " & "  " & ConData)
        End If
      ElseIf PS Is Nothing Then
        If PL IsNot Nothing Then
          PL.Log("[W] PlayerLogic() " & "  " & ConData)
        End If
        Game.DisplayText("[W] PlayerLogic() " & "  " & ConData)
        Game.Console.Print("[W] PlayerLogic() " & "  " & ConData)
      End If
    Catch ex As System.Exception
    End Try
  End Sub
  ''' <summary>
  ''' Used where neither settings nor logger may exist yet, such as key binding in the constructor;
  ''' it writes only to the screen (for Delay milliseconds when positive) and to the console.
  ''' </summary>
  Private Sub CONINIT(ByVal InitMessage As String, Optional ByVal Delay As Integer = 0)
    Try
      If Delay > 0 Then
        Game.DisplayText(InitMessage, Delay)
      Else
        Game.DisplayText(InitMessage)
      End If
      Game.Console.Print(InitMessage)
    Catch ex As System.Exception
    End Try
  End Sub
#End Region
#End Region
#Region "BuildConfig"
  ''' <summary>
  ''' Scans the ini under ScriptLocking.ConfigFileSync for the first line starting with
  ''' AmbientWarsHotKey. Example: "AmbientWarsHotKey=120&lt;TAB&gt;note" splits on "=" to
  ''' "120&lt;TAB&gt;note", the tab cut leaves "120", and 120 is cast to a Keys value. A missing
  ''' file, a missing "=", a non-number or no such line all end in the Catch, which reports via
  ''' CONINIT and leaves every key unbound.
  ''' </summary>
  Private Sub BindHotKey()
    Dim Method As String = "AmbientWars.PlayerLogic.New()   "
    Try
      Dim FoundHotKey As Boolean = False
      Dim SwFile As String = Path.Combine(Game.InstallFolder, "scripts\AmbientWars.ini")
      SyncLock ScriptLocking.ConfigFileSync
        If My.Computer.FileSystem.FileExists(SwFile) Then
          ' FileShare.Read lets other readers open the ini at the same time; the Finally below
          ' closes the reader and the stream even if parsing throws.
          Dim FileStrm As New FileStream(SwFile, FileMode.Open, FileAccess.Read, FileShare.Read)
          Dim SW As New StreamReader(FileStrm)
          Try
            Do Until SW.EndOfStream
              Dim LS As String = SW.ReadLine.Trim
              If LS.StartsWith("AmbientWarsHotKey") Then
                Dim LSVar() As String = Split(LS, "=")
                If LSVar(1).Contains(vbTab) Then LSVar(1) = LSVar(1).Split(vbTab)(0)
                LSVar(1) = LSVar(1).Trim
                HotKey = CType(Integer.Parse(LSVar(1).Trim), System.Windows.Forms.Keys)
                FoundHotKey = True
                ' Only the first matching line counts; later AmbientWarsHotKey lines are never
                ' read.
                Exit Do
              Else
                LS = ""
              End If
            Loop
          Finally
            SW.Dispose()
            SW = Nothing
            If FileStrm.CanRead Then
              FileStrm.Close()
              FileStrm.Dispose()
            End If
            FileStrm = Nothing
          End Try
        Else
          Throw New System.Exception("Didn't find required file: " & SwFile)
        End If
      End SyncLock
      ' Keys are bound only after a value was parsed, so the toggle key and the two extra keys are
      ' bound together or not at all.
      If FoundHotKey Then
        BindKey(HotKey, AddressOf ToggleAmbientWar)
        ' C opens the car spawner and A runs TurboBoost; each sets one modifier flag, in different
        ' argument positions.
        BindKey(System.Windows.Forms.Keys.C, False, False, True, AddressOf AmbientWarsGui_SpawnCar)
        BindKey(System.Windows.Forms.Keys.A, False, True, False, AddressOf TurboBoost)
      Else
        Throw New System.Exception("Failed to get a valid HotKey from " & SwFile)
      End If
    Catch ex As System.Exception
      CONINIT("[E] - " & Method & ex.Message)
    End Try
  End Sub
#End Region
#Region "Forms"
  ''' <summary>
  ''' Acts only when the war is fully on: Ready, settings and logger present, and the shared flag
  ''' set. It then adds 200 to the current car's speed in one step, so repeated presses stack.
  ''' </summary>
  Friend Sub TurboBoost()
    Dim Method As String = "TurboBoost() "
    Try
      If Ready = False Then Exit Sub
      If PS Is Nothing Then Exit Sub
      If PL Is Nothing Then Exit Sub
      If ScriptLocking.IsAmbientWarActive = False Then Exit Sub
      If IsPlayerDriving() Then
        Dim car As GTA.Vehicle = GetPlayerCar()
        If Exists(car) Then
          car.Speed += 200
          car = Nothing
          If BUG Then LOG(Method & "Speed Boost applied.")
        Else
          If BUG Then LOG(Method & "Didn't get a Car for Player. Nothing to do.")
        End If
      Else
        If BUG Then LOG(Method & "Player isn't driving a Car.")
      End If
    Catch ex As Exception
      LOG(Method, ex)
    End Try
  End Sub
  ''' <summary>
  ''' Returns Nothing unless IsPlayerDriving says yes and the current vehicle exists; errors are
  ''' logged and also give Nothing, so callers only need an Exists check.
  ''' </summary>
  Friend Function GetPlayerCar() As GTA.Vehicle
    Dim Method As String = "GetPlayerCar() "
    Try
      If IsPlayerDriving() Then
        Dim Car As GTA.Vehicle = PlayerLock.Character.CurrentVehicle
        If Exists(Car) Then
          Return Car
        Else
          Return Nothing
        End If
      Else
        Return Nothing
      End If
    Catch ex As Exception
      LOG(Method, ex)
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Order matters: entering a vehicle, getting up and melee are tested before isInVehicle, so a
  ''' player halfway into a car, or fighting, counts as not driving. Swimming is tested before
  ''' isSittingInVehicle for the same reason. Any error counts as not driving.
  ''' </summary>
  Friend Function IsPlayerDriving() As Boolean
    Dim Method As String = "IsPlayerDriving() "
    Try
      If Player.Character.isGettingIntoAVehicle = True Then
        Return False
      ElseIf Player.Character.isGettingUp = True Then
        Return False
      ElseIf Player.Character.isInMeleeCombat = True Then
        Return False
      ElseIf Player.Character.isInVehicle = True Then
        Return True
      ElseIf Player.Character.isSwimming = True Then
        Return False
      ElseIf Player.Character.isSittingInVehicle = True Then
        Return True
      Else
        Return False
      End If
    Catch ex As Exception
      LOG(Method, ex)
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Only makes sure settings are loaded; when they already exist nothing happens.
  ''' </summary>
  Friend Sub AmbientWarsGui_SettingsEditor()
    Dim Method As String = "AmbientWarsGui_SettingsEditor() "
    Try
      If PS Is Nothing Then
        PS = New PlayerSettings
        AddHandler PS.ConEvent, AddressOf CON
        PS.Init(Game.InstallFolder & "\scripts", "AmbientWars.ini")
      End If
    Catch ex As System.Exception
      If PL IsNot Nothing Then
        LOG(Method, ex)
      End If
      Game.DisplayText("Trouble in " & Method)
      Game.DisplayText(ex.Message)
    End Try
  End Sub
  ''' <summary>
  ''' Builds a modal spawner: a list of model names on the left and three colour buttons in a column
  ''' on the right. It blocks in ShowDialog until the list click handler closes the form or the user
  ''' dismisses it, then disposes it. Settings are loaded first so the list loader can read
  ''' SpawnableCarsListFile.
  ''' </summary>
  Friend Sub AmbientWarsGui_SpawnCar()
    Dim Method As String = "AmbientWarsGui() "
    Try
      If PS Is Nothing Then
        PS = New PlayerSettings
        AddHandler PS.ConEvent, AddressOf CON
        PS.Init(Game.InstallFolder & "\scripts", "AmbientWars.ini")
      End If
      form_carSelector = New GTA.Forms.Form
      With form_carSelector
        .Text = "Ambient Wars Car Spawner"
        .Width = 550
        ' The form takes the screen height less 32 pixels and the list is 32 shorter again, so
        ' both fit at any resolution.
        .Height = Game.Resolution.Height - 32
        .StartPosition = GTA.FormStartPosition.CenterScreen
        ' The list loader rethrows any read error, which lands in this method's Catch and opens
        ' the game console with the message.
        Dim SCarList As ArrayList = LoadSpawnableCarsList()
        If SCarList Is Nothing Then
          Throw New System.ApplicationException("LoadSpawnableCarsList failed. Check status of the file")
        End If
        Dim lb As New Forms.Listbox
        If SCarList IsNot Nothing Then
          .Controls.Add(lb)
          Dim lbI As ListboxItem
          For Each item As String In SCarList
            ' Display text and value are the same string; the click handler spawns the model named
            ' by DisplayText.
            lbI = New ListboxItem(item, item)
            lb.Items.Add(lbI)
          Next
        End If
        With lb
          .Location = New System.Drawing.Point(0, 0)
          .Height = form_carSelector.Height - 32
          ' List width is form width less 132, i.e. 550 - 132 = 418, leaving a column for the
          ' buttons placed at x = 420.
          .Width = form_carSelector.Width - 132
          AddHandler .Click, AddressOf AmbientWarsGui_CarList_MouseClick
        End With
        Dim pos As GTA.Vector3 = GetPlayerPosition.ToGround
        pos.X += 4
        'Create the color buttons now
        Dim btn As New Forms.Button
        form_carSelector.Controls.Add(btn)
        btn.Height = 24
        btn.Location = New System.Drawing.Point(lb.Width + 2, 0)
        btn.Text = "Base Color"
        ' All three colour buttons share one handler, which tells them apart only by Text;
        ' renaming a button breaks its colour slot.
        AddHandler btn.Click, AddressOf AmbientWarsGui_CarColorDialog_Click
        Dim DownLoc As System.Drawing.Point = btn.Location
        btn = New Forms.Button
        form_carSelector.Controls.Add(btn)
        btn.Height = 24
        ' Each button sits 26 pixels below the previous one (24 high plus a 2-pixel gap), giving y
        ' = 0, 26 and 52.
        btn.Location = New System.Drawing.Point(lb.Width + 2, DownLoc.Y + 26)
        btn.Text = "Feature 1"
        AddHandler btn.Click, AddressOf AmbientWarsGui_CarColorDialog_Click
        DownLoc = btn.Location
        btn = New Forms.Button
        form_carSelector.Controls.Add(btn)
        btn.Height = 24
        btn.Location = New System.Drawing.Point(lb.Width + 2, DownLoc.Y + 26)
        btn.Text = "Feature 2"
        AddHandler btn.Click, AddressOf AmbientWarsGui_CarColorDialog_Click
        Try
          ' Restores the selection and scroll position from the last spawn; the scrollbar is found
          ' by type among the list's child controls. Errors here, such as an index past a shorter
          ' list, are only shown on screen so the form still opens.
          lb.SelectedIndex = LastSpawnCarSelectedIndex
          Dim item As Object
          For Each item In lb.Controls
            If TypeOf item Is Scrollbar Then
              CType(item, Scrollbar).Value = LastSpawnCarSelectedIndexScrollbarValue
              Exit For
            End If
          Next
        Catch ex As System.Exception
          Game.DisplayText(ex.Message)
        End Try
        Dim LastCar As String = LastSpawnCarName
        Dim LastCarIndex As Integer = LastSpawnCarSelectedIndex
        Dim LastScrollbar As Integer = LastSpawnCarSelectedIndexScrollbarValue
        ' Control returns only after the form closes; the result is not acted on, because the
        ' spawn happens in the click handler while the form is open.
        Dim msgBox As System.Windows.Forms.DialogResult = form_carSelector.ShowDialog()
        Select Case msgBox
          Case System.Windows.Forms.DialogResult.OK
          Case Else
        End Select
        If form_carSelector IsNot Nothing Then
          form_carSelector.Dispose()
          form_carSelector = Nothing
        End If
      End With
    Catch ex As System.Exception
      If PL IsNot Nothing Then
        LOG(Method, ex)
      End If
      Game.DisplayText("Trouble in " & Method)
      Game.Console.Open()
      Game.Console.Print("Trouble in " & Method & ". Check the following message for info")
      Game.Console.Print(ex.Message)
    End Try
  End Sub
  Friend Sub AmbientWarsGui_ButtonClick(ByVal sender As Object, ByVal e As EventArgs)
    Game.DisplayText("Yep... the button works")
  End Sub
  ''' <summary>
  ''' Maps the clicked button's text to one of the three stored colours, opens the colour picker on
  ''' that colour, and writes the pick back only when the dialog returns OK. A button with other
  ''' text starts from the base colour but stores nothing.
  ''' </summary>
  Friend Sub AmbientWarsGui_CarColorDialog_Click(ByVal sender As Object, ByVal e As EventArgs)
    If TypeOf sender Is Forms.Button Then
      Dim btn As Forms.Button = CType(sender, Forms.Button)
      Dim ButtonSelectedColor As ColorIndex = LastSpawnCarColor
      If btn.Text = "Base Color" Then
        ButtonSelectedColor = LastSpawnCarColor
      ElseIf btn.Text = "Feature 1" Then
        ButtonSelectedColor = LastSpawnCarFeatureColor1
      ElseIf btn.Text = "Feature 2" Then
        ButtonSelectedColor = LastSpawnCarFeatureColor2
      End If
      Dim dlg As New Forms.ColorDialog
      dlg.AllowScrollbars = False
      dlg.SelectedColorGTA = ButtonSelectedColor
      If dlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then
        If btn.Text = "Base Color" Then
          LastSpawnCarColor = dlg.SelectedColorGTA
        ElseIf btn.Text = "Feature 1" Then
          LastSpawnCarFeatureColor1 = dlg.SelectedColorGTA
        ElseIf btn.Text = "Feature 2" Then
          LastSpawnCarFeatureColor2 = dlg.SelectedColorGTA
        End If
      End If
      dlg.Dispose()
      dlg = Nothing
    End If
  End Sub
  ''' <summary>
  ''' Spawns the clicked model 4 units along X from the player's ground position, with the player's
  ''' heading, the stored colours, the engine running and no hotwiring. On success it records the
  ''' choice for the next opening, may warp the player in, and closes the form with OK. If the model
  ''' can't be created the form stays open.
  ''' </summary>
  Friend Sub AmbientWarsGui_CarList_MouseClick(ByVal sender As Object, ByVal e As GTA.MouseEventArgs)
    If TypeOf sender Is Forms.Listbox Then
      Dim WarpAfterSpawn As Boolean = True
      If PS IsNot Nothing Then
        WarpAfterSpawn = PS.SpawnableCarsWarpToDriverSeat
        ' With ReplaceLast off the old car is forgotten instead of deleted, so each spawn leaves
        ' the previous car in the world.
        If PS.SpawnableCarsReplaceLast = False Then
          LastSpawnCar = Nothing
        End If
      End If
      If LastSpawnCar IsNot Nothing Then
        If Exists(LastSpawnCar) Then
          LastSpawnCar.NoLongerNeeded()
          LastSpawnCar.Delete()
          ' Short pause after deleting the old car before a new one is created at nearly the same
          ' spot.
          Wait(100)
        End If
      End If
      LastSpawnCar = Nothing
      Dim lb As Forms.Listbox = CType(sender, Forms.Listbox)
      If lb.Items.Count < 1 Then
        Game.DisplayText("No cars in the list. Nothing to do.")
        Exit Sub
      End If
      If lb.SelectedIndex < 0 Then
        Game.DisplayText("No car selected. Nothing to do.")
        Exit Sub
      End If
      ' Blank, "-" separator and "[" header lines appear in an unsorted list but are not models,
      ' so clicking them does nothing.
      If lb.SelectedItem.DisplayText.Trim = "" OrElse lb.SelectedItem.DisplayText.StartsWith("-") OrElse lb.SelectedItem.DisplayText.StartsWith("[") Then
        Exit Sub
      End If
      Dim selItem As ListboxItem = lb.SelectedItem
      Dim selItemStr As String = selItem.DisplayText
      Game.DisplayText("Spawning a " & selItemStr)
      Dim CarHeading As Single = GetPlayerHeading()
      Dim pos As GTA.Vector3 = GetPlayerPosition.ToGround
      pos.X += 4
      ' Read before the spawn so the car can later be moved to where the player stood.
      Dim PlayerPos As GTA.Vector3 = GetPlayerPosition.ToGround 'Get pos before we spawn the car
      Dim CarMod As New GTA.Model(selItemStr)
      LastSpawnCar = GTA.World.CreateVehicle(CarMod, pos)
      If Exists(LastSpawnCar) Then
        LastSpawnCarName = selItemStr
        LastSpawnCarSelectedIndex = lb.SelectedIndex
        With LastSpawnCar
          .Color = LastSpawnCarColor
          .FeatureColor1 = LastSpawnCarFeatureColor1
          .FeatureColor2 = LastSpawnCarFeatureColor2
          .NeedsToBeHotwired = False
          .EngineRunning = True
          .Heading = CarHeading
          ' Hands the car back to the game's normal cleanup; LastSpawnCar still points to it,
          ' which is why the next spawn checks Exists before deleting.
          .NoLongerNeeded()
        End With
        Try
          Dim item As Object
          For Each item In lb.Controls
            If TypeOf item Is Scrollbar Then
              LastSpawnCarSelectedIndexScrollbarValue = CType(item, Scrollbar).Value
              Exit For
            End If
          Next
        Catch ex As System.Exception
          Game.DisplayText(ex.Message)
        End Try
        If WarpAfterSpawn Then
          ' Warps only when a free seat exists; the car is then moved to the player's earlier
          ' spot, so player and car end up where the player stood instead of 4 units away.
          Dim freeSeat As GTA.VehicleSeat = LastSpawnCar.GetFreeSeat()
          If freeSeat <> VehicleSeat.None Then
            Player.Character.WarpIntoVehicle(LastSpawnCar, freeSeat)
            LastSpawnCar.Position = PlayerPos
          End If
        End If
        form_carSelector.DialogResult = System.Windows.Forms.DialogResult.OK
        form_carSelector.Close()
      End If
    End If
  End Sub
  ''' <summary>
  ''' Returns the names between a #BOC line and the next #EOC line, trimmed and upper-cased. With
  ''' settings loaded the result is PS.SpawnableCarsList itself, cleared first, so each call refills
  ''' one object. With auto-sort on, blank, "[" and "-" lines are dropped and the rest sorted: #BOC,
  ''' [SPORTS], infernus, ---, banshee, #EOC gives BANSHEE, INFERNUS; with it off the same lines
  ''' give [SPORTS], INFERNUS, ---, BANSHEE. Failures are logged and rethrown.
  ''' </summary>
  Private Function LoadSpawnableCarsList() As ArrayList
    Dim Method As String = "LoadSpawnableCarsList()"
    Try
      Dim wc As String = Game.InstallFolder & "\scripts" & "\"
      Dim File As String = ""
      Dim CoreList As New ArrayList
      Dim FileStrm As FileStream
      Dim StartReading As Boolean = False
      Dim EndReading As Boolean = False
      If PS Is Nothing Then
        File = "AmbientWarsSpawnableCarsListFile.txt"
        CoreList = New ArrayList
      Else
        File = PS.SpawnableCarsListFile
        If PS.SpawnableCarsList Is Nothing Then PS.SpawnableCarsList = New ArrayList
        PS.SpawnableCarsList.Clear()
        CoreList = PS.SpawnableCarsList
      End If
      File = Path.Combine(wc, File)
      If Not My.Computer.FileSystem.FileExists(File) Then
        Throw New System.ApplicationException("Check files. Can't find the spawnable car file: " & File)
      End If
      FileStrm = New FileStream(File, FileMode.Open, FileAccess.Read, FileShare.Read)
      Dim SWE As New StreamReader(FileStrm)
      Dim NextLine As String = ""
      Do While Not SWE.EndOfStream
        ' Upper-casing before the marker checks makes #boc and #eoc match as well, and stores
        ' every model name in capitals.
        NextLine = SWE.ReadLine.Trim.ToUpper
        If NextLine.StartsWith("#BOC") Then
          StartReading = True
        End If
        If NextLine.StartsWith("#EOC") Then
          EndReading = True
          ' Stops at the first #EOC; nothing after it is read, and lines before #BOC are passed
          ' over.
          Exit Do
        End If
        If StartReading Then
          ' Comment and marker lines are skipped in both modes, including the #BOC line itself.
          If NextLine.StartsWith("//") = False AndAlso NextLine.StartsWith("#") = False Then
            If PS.SpawnableCarsAutoSortList Then
              If NextLine = "" Then Continue Do
              If NextLine.StartsWith("[") Then 'Get rid of identifiers
              Else
                If NextLine.StartsWith("-") Then Continue Do 'Get rid of seperators
                CoreList.Add(NextLine)
              End If
            Else
              CoreList.Add(NextLine)
            End If
          End If
        End If
      Loop
      ' Closing errors are only logged, so a list that was read in full is still returned.
      Try
        SWE.Close()
        SWE.Dispose()
        SWE = Nothing
        If FileStrm.CanRead Then
          FileStrm.Close()
          FileStrm.Dispose()
        End If
        FileStrm = Nothing
      Catch ex As System.Exception
        If PL IsNot Nothing Then
          LOG(Method, ex)
        End If
      End Try
      If PS IsNot Nothing Then
        If PS.SpawnableCarsAutoSortList Then
          CoreList.Sort()
        End If
      End If
      Return CoreList
    Catch ex As System.Exception
      If PL IsNot Nothing Then
        LOG(Method, ex)
      End If
      Throw
    End Try
  End Function
  ''' <summary>
  ''' Uses the vehicle's position when the player sits in one; any failure gives the origin vector
  ''' instead of throwing.
  ''' </summary>
  Friend Function GetPlayerPosition() As GTA.Vector3
    Dim Method As String = "GetPlayerPosition() "
    Try
      If PlayerLock.Character.isSittingInVehicle Then
        Return PlayerLock.Character.CurrentVehicle.Position
      Else
        Return PlayerLock.Character.Position
      End If
    Catch ex As System.Exception
      Return New GTA.Vector3(0, 0, 0)
    End Try
  End Function
  ''' <summary>
  ''' Same source choice as GetPlayerPosition; returns 0 on failure.
  ''' </summary>
  Friend Function GetPlayerHeading() As Single
    Dim Method As String = "GetPlayerHeading() "
    Try
      If PlayerLock.Character.isSittingInVehicle Then
        Return PlayerLock.Character.CurrentVehicle.Heading
      Else
        Return PlayerLock.Character.Heading
      End If
    Catch ex As System.Exception
      Return 0
    End Try
  End Function
  ''' <summary>
  ''' Picks one of four axis directions from the heading, moves Distance along it, and asks the
  ''' world for the next street position from there. Example: player at (10, 20, 0), heading 270,
  ''' Distance 30 falls in 226-315, so FPos = (40, 20, 0). CInt rounds, so 44.6 becomes 45 and lands
  ''' in the 45-135 band. A heading outside 0-360 leaves FPos at the player. Errors return the
  ''' default vector.
  ''' </summary>
  Friend Function GetPositionInFrontOfPlayer(ByVal Distance As Single) As GTA.Vector3
    Dim Method As String = "GetPositionInFrontOfPlayer() "
    Try
      Dim PPos As Vector3 = Me.GetPlayerPosition()
      Dim PHead As Integer = CInt(Me.GetPlayerHeading())
      Dim FPos As New Vector3(PPos.X, PPos.Y, PPos.Z)
      Dim NextStreetPos As New Vector3
      Dim FoundSpot As Boolean = False
      Select Case PHead
        Case 0 To 44, 316 To 360
          If BUG Then LOG(Method & "Player is going North.", True)
          FPos.Y += Distance
          FoundSpot = True
        Case 45 To 135
          If BUG Then LOG(Method & "Player is going West.", True)
          FPos.X -= Distance
          FoundSpot = True
        Case 136 To 225
          If BUG Then LOG(Method & "Player is going South.", True)
          FPos.Y -= Distance
          FoundSpot = True
        Case 226 To 315
          If BUG Then LOG(Method & "Player is going East.", True)
          FPos.X += Distance
          FoundSpot = True
        Case Else
          FoundSpot = False
      End Select
      NextStreetPos = World.GetNextPositionOnStreet(FPos)
      ' A street result equal to the default vector counts as none, and a point around FPos within
      ' Distance is used instead.
      If NextStreetPos = Nothing Then NextStreetPos = World.GetPositionAround(FPos, Distance)
      Return NextStreetPos
    Catch ex As System.Exception
      Return Nothing
    End Try
  End Function
#End Region
#Region "Script"
#Region "Contructors"
  ''' <summary>
  ''' In multiplayer the script only shows a notice and idles. Otherwise it binds the keys and
  ''' registers itself in TogSync.SCRIPTS_PlayerLogic. Interval 999999 keeps Tick nearly idle until
  ''' a toggle sets the real TickRate. Errors here are swallowed.
  ''' </summary>
  Public Sub New()
    Try
      If Game.MultiplayerGameMode <> MultiplayerMode.None Then
        Game.DisplayText("AW only operates in SP mode.", 15000)
        Interval = 999999
        Exit Sub
      End If
      BindHotKey()
      TogSync.SCRIPTS_PlayerLogic = Me
      Interval = 999999
    Catch ex As System.Exception
    End Try
  End Sub
#End Region
#Region "Waiting"
  ''' <summary>
  ''' Loops back to the Waiting label while the player is getting into a vehicle, getting up or
  ''' dead, and returns at once if the player is already dead. The static flag blocks re-entry, and
  ''' Finally clears it on every exit.
  ''' </summary>
  Private Sub WaitOnPlayer_DISABLED(Optional ByVal TimeToWait As Integer = 500)
    Dim Method As String = "WaitOnPlayer()   "
    Dim NextAction As String = ""
    Static WaitingOnPlayer As Boolean = False
    If WaitingOnPlayer Then Exit Sub
    Try
      WaitingOnPlayer = True
      ENTER(Method)
      Dim PlayerIsBusy As Boolean = False
      NextAction = "If Player.Character.isDead Then Exit Sub"
      If BUG Then LOG(Method & NextAction)
      If Player.Character.isDead Then
        Exit Sub
      End If
Waiting:
      NextAction = "If Player.Character.isGettingIntoAVehicle Then PlayerIsBusy = True"
      If BUG Then LOG(Method & NextAction)
      If Player.Character.isGettingIntoAVehicle Then PlayerIsBusy = True
      If BUG Then LOG(Method & "PlayerIsBusy = " & PlayerIsBusy.ToString)
      NextAction = "If Not PlayerIsBusy AndAlso Player.Character.isGettingUp Then PlayerIsBusy = True"
      If BUG Then LOG(Method & NextAction)
      If Not PlayerIsBusy AndAlso Player.Character.isGettingUp Then PlayerIsBusy = True
      If BUG Then LOG(Method & "PlayerIsBusy = " & PlayerIsBusy.ToString)
      NextAction = "If Not PlayerIsBusy AndAlso Player.Character.isDead Then PlayerIsBusy = True"
      If BUG Then LOG(Method & NextAction)
      If Not PlayerIsBusy AndAlso Player.Character.isDead Then PlayerIsBusy = True
      If BUG Then LOG(Method & "PlayerIsBusy = " & PlayerIsBusy.ToString)
      NextAction = "If PlayerIsBusy Then"
      If BUG Then LOG(Method & NextAction)
      If PlayerIsBusy Then
        NextAction = "PlayerIsBusy = False"
        If BUG Then LOG(Method & NextAction)
        PlayerIsBusy = False
        NextAction = "Me.Wait(TimeToWait)"
        If BUG Then LOG(Method & NextAction)
        NextAction = "GoTo Waiting"
        If BUG Then LOG(Method & NextAction)
        GoTo Waiting
      End If
      If BUG Then LOG(Method & "Done")
    Catch ex As System.Exception
      CON(Method & ex.Message)
    Finally
      EXT(Method)
      WaitingOnPlayer = False
    End Try
  End Sub
#End Region
#Region "Toggle"
  ''' <summary>
  ''' Reads Player while holding ScriptLocking.PlayerScriptSync; only the read is locked, not later
  ''' use of the returned object.
  ''' </summary>
  Public ReadOnly Property PlayerLock As GTA.Player
    Get
      SyncLock ScriptLocking.PlayerScriptSync
        Return Player
      End SyncLock
    End Get
  End Property

#Region "ToggleAmbientWar"
  ''' <summary>
  ''' Reads and writes of the backing field are serialized on SyncRoot, like Ready.
  ''' </summary>
  Public Shared Property IsAmbientWarActive As Boolean
    Get
      SyncLock SyncRoot
        Return _IsAmbientWarActive
      End SyncLock
    End Get
    Set(ByVal value As Boolean)
      SyncLock SyncRoot
        _IsAmbientWarActive = value
      End SyncLock
    End Set
  End Property
  ''' <summary>
  ''' Applies, rather than flips, the shared war state: it reads ScriptLocking.IsAmbientWarActive
  ''' and runs the on or off branch to match. Ready stays False through the transition and becomes
  ''' True only when the branch finishes; multiplayer, Include = False or an exception leave it
  ''' False, so PlayerTick stays idle.
  ''' </summary>
  Friend Sub ToggleAmbientWar()
    Wait(50)
    ' Empty body as a barrier: waits for any holder of ToggleSync to let go, then holds nothing.
    SyncLock ScriptLocking.ToggleSync
    End SyncLock
    Dim Method As String = "ToggleAmbientWar()  "
    ' Settings and logger must exist before the debug checks below, because BUG reads PS and LOG
    ' writes through PL.
    If PS Is Nothing Then
      PS = New PlayerSettings
      AddHandler PS.ConEvent, AddressOf CON
      PS.Init(Game.InstallFolder & "\scripts", "AmbientWars.ini")
    End If
    If PL Is Nothing Then
      PL = New PlayerLogger
      If BUG Then LOG(Method & "Created a PlayerLogger instance.")
    End If
    If BUG Then LOG(Method & "Syncing for PlayerTick")
    ' Empty body as a barrier: if PlayerTick holds this object the toggle waits for that tick to
    ' end, then releases it at once.
    SyncLock SyncPlayerTick 'Can start a timer in here to get things rolling then do release this as soon as possible
      If BUG Then LOG(Method & "Got the sync object. Continue.")
    End SyncLock
    ' Ticks starting after this see Ready = False and return, so they never act on half-applied
    ' state.
    Ready = False
    Try
      If Game.MultiplayerGameMode <> MultiplayerMode.None Then
        Dim NoMulti As String = "Ambient Wars can not be used in multiplayer games."
        Game.DisplayText(NoMulti, 15000)
        Game.Console.Print(NoMulti)
        ' Exit Try skips Ready = True, leaving the script idle.
        Exit Try
      End If
      If PS IsNot Nothing AndAlso PS.Include = False Then
        If PS.UseFileLog Then CON(Method & "PlayerLogic Included = False. Nothing to do. Bail.")
        Game.Console.Print("AW OFF - PlayerLogic (Included = False).")
        If BUG Then LOG(Method & "AW OFF - PlayerLogic (Included = False).")
        Exit Try
      End If
      'After this point PL is valid
      If ScriptLocking.IsAmbientWarActive Then
        Game.Console.Print("AW ON - PlayerLogic (Included = True).")
        If BUG Then LOG(Method & "AW ON - PlayerLogic (Included = True).")
      Else
        Game.Console.Print("AW OFF - PlayerLogic (Included = True).")
        If BUG Then LOG(Method & "AW OFF - PlayerLogic (Included = True).")
      End If
      If Not ScriptLocking.IsAmbientWarActive Then
        ' The off branch restores defaults: wanted multiplier 1, no wanted level, normal
        ' tiredness, and proofs cleared on the player and the current car.
        Game.WantedMultiplier = 1
        PlayerLock.WantedLevel = 0
        Player.NeverGetsTired = False
        If PS.Invulnerable Then Player.Character.MakeProofTo(False, False, False, False, False)
        CON("(PlayerLogic) The War is Over...")
        If Timer_RefreshHighSpeed IsNot Nothing Then
          Try
            If BUG Then LOG(Method & "HighSpeedRefresh was active. Shutting it down.", True)
            Timer_RefreshHighSpeed.Stop()
            RemoveHandler Timer_RefreshHighSpeed.Tick, AddressOf Handler_Timer_RefreshHighSpeed_Tick
            ' Waits one refresh period so a timer tick already running can finish before the field
            ' is cleared.
            Wait(PS.HighSpeedRefreshRate * 1) 'Give previous a chance to stop
          Catch ex As System.Exception
            LOG(Method, ex)
          Finally
            Timer_RefreshHighSpeed = Nothing
            If BUG Then LOG(Method & "HighSpeedRefresh is no longer active.", True)
          End Try
        End If
        PlayerLock.Character.MakeProofTo(False, False, False, False, False)
        If IsPlayerDriving() Then
          Dim CarInvul As GTA.Vehicle = GetPlayerCar()
          If Exists(CarInvul) Then
            CarInvul.MakeProofTo(False, False, False, False, False)
            CarInvul.CanBeVisiblyDamaged = True
            CarInvul.CanBeDamaged = True
          End If
          CarInvul = Nothing
        End If
        ' Health goes to 100 and armor to 0, then armor flashes between 50 and 100: the first pass
        ' of the loop sets 50, the tenth 100, with 100 ms between, about one second in all, ending
        ' at 50.
        PlayerLock.Character.Health = 100
        PlayerLock.Character.Armor = 0
        Dim IsGlowing As Boolean = False
        Dim NextStateIsOn As Boolean = True
        For i As Integer = 1 To 10
          NextStateIsOn = Not NextStateIsOn
          If NextStateIsOn Then
            PlayerLock.Character.Armor = 100
          Else
            PlayerLock.Character.Armor = 50
          End If
          Wait(100)
        Next
        PlayerLock.Character.Armor = 50
        ' Dropping both logger and settings makes the next toggle re-read AmbientWars.ini, so
        ' edits take effect on the next start.
        PL.Stop()
        PL = Nothing
        PS = Nothing
      Else 'It is On
        ' Log files go to the scripts folder under the game install folder.
        PL.Start(Path.Combine(Game.InstallFolder, "scripts\"))
        If PS Is Nothing Then
          PS = New PlayerSettings
          AddHandler PS.ConEvent, AddressOf CON
          PS.Init(Game.InstallFolder & "\scripts", "AmbientWars.ini")
        End If
        PL.Log("PlayerLogic.Include = " & PS.Include.ToString)
        If Not PS.Include Then
          CON("PlayerLogic will not be included")
          Interval = 999999
        Else
          CON("(PlayerLogic) The War is Starting...")
          ' Fill-up effect: health and armor start at 5 and rise by 20 five times at 500 ms,
          ' reaching 105 after about 2.5 seconds, then are set to the configured values.
          PlayerLock.Character.Health = 5
          PlayerLock.Character.Armor = 5
          For i As Integer = 1 To 5
            PlayerLock.Character.Health += 20
            PlayerLock.Character.Armor += 20
            Wait(500)
          Next
          PlayerLock.Character.Health = PS.Health
          PlayerLock.Character.Armor = PS.Armor
          Game.DisableMaxAmmoLimit = True
          Player.NeverGetsTired = True
          If PS.Invulnerable Then PlayerLock.Character.MakeProofTo(PS.InvulnerableFromBullets, PS.InvulnerableFromFire, PS.InvulnerableFromExplosions, PS.InvulnerableFromFalling, PS.InvulnerableFromMelee)
          ' Only a car the player is already in gets proofed here; PlayerTick reapplies the proofs
          ' for cars entered later, but not the two damage flags set here.
          If PS.InvulnerableCar AndAlso IsPlayerDriving() Then
            Dim car As GTA.Vehicle = GetPlayerCar()
            If Exists(car) Then
              car.MakeProofTo(PS.InvulnerableCarFromBullets, PS.InvulnerableCarFromFire, PS.InvulnerableCarFromExplosions, PS.InvulnerableCarFromCollisions, PS.InvulnerableCarFromMelee)
              car.CanBeVisiblyDamaged = False
              car.CanBeDamaged = False
            End If
            car = Nothing
          End If
          If PS.HighSpeedRefresh Then
            If BUG Then LOG(Method & "HighSpeedRefresh = True. A high speed version of regeneration will be used at rate " & PS.HighSpeedRefreshRate.ToString, True)
            ' A leftover timer is stopped and detached first so two timers never refresh at once.
            If Timer_RefreshHighSpeed IsNot Nothing Then
              Try
                Timer_RefreshHighSpeed.Stop()
                RemoveHandler Timer_RefreshHighSpeed.Tick, AddressOf Handler_Timer_RefreshHighSpeed_Tick
              Catch ex As System.Exception
                LOG(Method, ex)
              Finally
                Timer_RefreshHighSpeed = Nothing
              End Try
            End If
            ' Lower bound of 50 ms: a setting of 20 is raised to 50 and stored back into PS.
            If PS.HighSpeedRefreshRate < 50 Then
              If BUG Then LOG(Method & "[W] - HighSpeedRefreshRate is < 50ms and will be set to 50ms. Current setting = " & PS.HighSpeedRefreshRate.ToString, True)
              PS.HighSpeedRefreshRate = 50
            End If
            Timer_RefreshHighSpeed = New GTA.Timer(PS.HighSpeedRefreshRate, False)
            AddHandler Timer_RefreshHighSpeed.Tick, AddressOf Handler_Timer_RefreshHighSpeed_Tick
            Timer_RefreshHighSpeed.Start()
            If BUG Then LOG(Method & "HighSpeedRefresh is now Active.", True)
          End If
          ' Moving Interval from 999999 to TickRate is what starts regular PlayerTick work.
          Interval = PS.TickRate
        End If
      End If
      Ready = True
    Catch ex As System.Exception
      ' Any failure in either branch leaves Ready False, so ticks do nothing until a later toggle
      ' succeeds.
      Ready = False
      LOG(Method, ex)
    Finally
    End Try
  End Sub
#End Region
#End Region
#Region "Tick"
  ''' <summary>
  ''' True only while the player is getting into a vehicle; every other case falls through to the
  ''' default False of a Boolean function.
  ''' </summary>
  Private Function IsPlayerBusy() As Boolean
    If PlayerLock.Character.isGettingIntoAVehicle Then
      Return True
    End If
  End Function
  ''' <summary>
  ''' Tick entry point; errors escaping PlayerTick are reported through CON instead of reaching the
  ''' script host.
  ''' </summary>
  Private Sub PlayerLogic_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Tick
    Try
      PlayerTick()
    Catch ex As System.Exception
      CON("[E] - PlayerLogic_Tick()   " & ex.Message)
    End Try
  End Sub
#Region "PlayerTick"
  ''' <summary>
  ''' Runs every HighSpeedRefreshRate ms while HighSpeedRefresh is on, adding the armor, health and
  ''' ammo that PlayerTick skips in that mode, so each is applied by one path only. Skipped while
  ''' the player lacks control. On any error the timer stops and detaches itself, so a failing
  ''' refresh doesn't repeat.
  ''' </summary>
  Friend Sub Handler_Timer_RefreshHighSpeed_Tick(ByVal sender As Object, ByVal e As EventArgs)
    Dim Method As String = "PlayerRefresh_HighSpeed_Tick() "
    Try
      If Not IsPlayerInControl() Then Exit Sub
      If PS Is Nothing Then Throw New System.ApplicationException("The PlayerSettings object is null. How did this timer get active? Check code.")
      If PS.RefreshArmorOnTick Then
        ' Adds RefreshArmorAmount each tick with no cap in this code; e.g. armor 40 plus 10 gives
        ' 50.
        PlayerLock.Character.Armor = PlayerLock.Character.Armor + PS.RefreshArmorAmount
      End If
      If PS.RefreshHealthOnTick Then
        PlayerLock.Character.Health = PlayerLock.Character.Health + PS.RefreshHealthAmount
      End If
      If PS.RefreshAmmoOnTick Then
        RefreshWeaponAmmo()
      End If
    Catch ex As System.Exception
      If PL IsNot Nothing Then
        LOG(Method, ex)
        LOG("The timers will shutdown since an ex occured.")
      End If
      Try
        If Timer_RefreshHighSpeed IsNot Nothing Then
          Timer_RefreshHighSpeed.Stop()
          RemoveHandler Timer_RefreshHighSpeed.Tick, AddressOf Handler_Timer_RefreshHighSpeed_Tick
          Timer_RefreshHighSpeed = Nothing
        End If
      Catch exi As System.Exception

      End Try
    End Try
  End Sub
  ''' <summary>
  ''' A failed mission check also counts as a reason to bail, returning True from the Catch.
  ''' </summary>
  Friend Function BAIL_DISABLED() As Boolean
    Dim Method As String = "BAIL() "
    Try
      If Player.isOnMission Then
        LOG(Method & "Player is on a mission. Bail!")
        Return True
      Else
        LOG(Method & "Player is NOT on a mission.")
        Return False
      End If
    Catch ex As System.Exception
      LOG("[E] - " & Method & ex.Message)
      Return True
    End Try
  End Function
  ''' <summary>
  ''' Wraps Player.CanControlCharacter; an exception counts as no control, so callers skip their
  ''' work.
  ''' </summary>
  Friend Function IsPlayerInControl() As Boolean
    Dim Method As String = "IsPlayerInControl() "
    Try
      If Player.CanControlCharacter = False Then 'MAybe this will help during those pesky mission que times while also forcing a checkpoint
        If BUG Then LOG(Method & "[W] - The Player can NOT control the character right now. Probably a cutscene.", True)
        Return False
      Else
        Return True
      End If
    Catch ex As System.Exception
      LOG(Method, ex)
      Return False
    End Try
  End Function
  ''' <summary>
  ''' For each of the thirteen listed weapons the player has, adds RefreshAmmoInClipAmount to the
  ''' clip and RefreshAmmoAmount to the reserve; e.g. a clip of 10 with an amount of 5 becomes 15.
  ''' Weapons not present are untouched. Stops early if the player lacks control or is dead, and
  ''' swallows every error silently.
  ''' </summary>
  Friend Sub RefreshWeaponAmmo()
    Dim Method As String = "RefreshWeaponAmmo() "
    Try
      If Not IsPlayerInControl() Then Exit Sub
      If Not Player.Character.isAlive Then Exit Sub
      If BUG Then LOG(Method & "RefreshAmmoOnTick = True")
      Dim Weapons As GTA.value.WeaponCollection = PlayerLock.Character.Weapons
      If BUG Then LOG(Method & "Getting Players current weapon.")
      ' The current weapon is read only for the debug log; the refresh below doesn't depend on it.
      Dim curWeapon As GTA.Weapon = CType(Weapons.Current, GTA.Weapon)
      If BUG Then LOG(Method & "The weapon is " & curWeapon.ToString)
      If Weapons.AssaultRifle_AK47.isPresent Then
        Weapons.AssaultRifle_AK47.AmmoInClip = Weapons.AssaultRifle_AK47.AmmoInClip + PS.RefreshAmmoInClipAmount
        Weapons.AssaultRifle_AK47.Ammo = Weapons.AssaultRifle_AK47.Ammo + PS.RefreshAmmoAmount
      End If
      If Weapons.AssaultRifle_M4.isPresent Then
        Weapons.AssaultRifle_M4.AmmoInClip = Weapons.AssaultRifle_M4.AmmoInClip + PS.RefreshAmmoInClipAmount
        Weapons.AssaultRifle_M4.Ammo = Weapons.AssaultRifle_M4.Ammo + PS.RefreshAmmoAmount
      End If
      If Weapons.BarettaShotgun.isPresent Then
        Weapons.BarettaShotgun.AmmoInClip = Weapons.BarettaShotgun.AmmoInClip + PS.RefreshAmmoInClipAmount
        Weapons.BarettaShotgun.Ammo = Weapons.BarettaShotgun.Ammo + PS.RefreshAmmoAmount
      End If
      If Weapons.BasicShotgun.isPresent Then
        Weapons.BasicShotgun.AmmoInClip = Weapons.BasicShotgun.AmmoInClip + PS.RefreshAmmoInClipAmount
        Weapons.BasicShotgun.Ammo = Weapons.BasicShotgun.Ammo + PS.RefreshAmmoAmount
      End If
      If Weapons.BasicSniperRifle.isPresent Then
        Weapons.BasicSniperRifle.AmmoInClip = Weapons.BasicSniperRifle.AmmoInClip + PS.RefreshAmmoInClipAmount
        Weapons.BasicSniperRifle.Ammo = Weapons.BasicSniperRifle.Ammo + PS.RefreshAmmoAmount
      End If
      If Weapons.DesertEagle.isPresent Then
        Weapons.DesertEagle.AmmoInClip = Weapons.DesertEagle.AmmoInClip + PS.RefreshAmmoInClipAmount
        Weapons.DesertEagle.Ammo = Weapons.DesertEagle.Ammo + PS.RefreshAmmoAmount
      End If
      If Weapons.Glock.isPresent Then
        Weapons.Glock.AmmoInClip = Weapons.Glock.AmmoInClip + PS.RefreshAmmoInClipAmount
        Weapons.Glock.Ammo = Weapons.Glock.Ammo + PS.RefreshAmmoAmount
      End If
      If Weapons.Grenades.isPresent Then
        Weapons.Grenades.AmmoInClip = Weapons.Grenades.AmmoInClip + PS.RefreshAmmoInClipAmount
        Weapons.Grenades.Ammo = Weapons.Grenades.Ammo + PS.RefreshAmmoAmount
      End If
      If Weapons.MolotovCocktails.isPresent Then
        Weapons.MolotovCocktails.AmmoInClip = Weapons.MolotovCocktails.AmmoInClip + PS.RefreshAmmoInClipAmount
        Weapons.MolotovCocktails.Ammo = Weapons.MolotovCocktails.Ammo + PS.RefreshAmmoAmount
      End If
      If Weapons.MP5.isPresent Then
        Weapons.MP5.AmmoInClip = Weapons.MP5.AmmoInClip + PS.RefreshAmmoInClipAmount
        Weapons.MP5.Ammo = Weapons.MP5.Ammo + PS.RefreshAmmoAmount
      End If
      If Weapons.RocketLauncher.isPresent Then
        Weapons.RocketLauncher.AmmoInClip = Weapons.RocketLauncher.AmmoInClip + PS.RefreshAmmoInClipAmount
        Weapons.RocketLauncher.Ammo = Weapons.RocketLauncher.Ammo + PS.RefreshAmmoAmount
      End If
      If Weapons.SniperRifle_M40A1.isPresent Then
        Weapons.SniperRifle_M40A1.AmmoInClip = Weapons.SniperRifle_M40A1.AmmoInClip + PS.RefreshAmmoInClipAmount
        Weapons.SniperRifle_M40A1.Ammo = Weapons.SniperRifle_M40A1.Ammo + PS.RefreshAmmoAmount
      End If
      If Weapons.Uzi.isPresent Then
        Weapons.Uzi.AmmoInClip = Weapons.Uzi.AmmoInClip + PS.RefreshAmmoInClipAmount
        Weapons.Uzi.Ammo = Weapons.Uzi.Ammo + PS.RefreshAmmoAmount
      End If
      If BUG Then LOG(Method & "All equiped weapon ammo is refreshed.")
      Weapons = Nothing
    Catch ex As System.Exception

    End Try
  End Sub
  ''' <summary>
  ''' Applies the per-tick effects while the war is on. A static flag turns away re-entrant calls,
  ''' and SyncPlayerTick is held for the whole pass so ToggleAmbientWar waits for it. Exit Sub
  ''' inside the lock releases it and still runs Finally, which clears the flag. Each effect has its
  ''' own Try, so one failure doesn't skip the rest.
  ''' </summary>
  Private Sub PlayerTick()
    Dim Method As String = "PlayerTick() "
    'Special attention must be made here enter the PlayerTickSync. Anything declared here MUST be able 
    'to be Disposed() before exit.
    'Better pass to Sub() and discard Vars to ensure nothing hangs...
    'This way nothing is holding the Sycn and they can update
    'Careful with hitting the SYNc here
    Static PlayerTick_IsRunning As Boolean = False
    If PlayerTick_IsRunning Then Exit Sub
    Try
      PlayerTick_IsRunning = True
      SyncLock SyncPlayerTick 'Can start a timer in here to get things rolling then do release this as soon as possible
        If Not Ready Then Exit Sub
        If Not ScriptLocking.IsAmbientWarActive Then Exit Sub
        If PS Is Nothing Then Exit Sub
        If PL Is Nothing Then Exit Sub
        ' While the player lacks control, as in cutscenes, the tick logs two forced warnings and
        ' does nothing; it resumes on the first tick with control.
        If Not IsPlayerInControl() Then
          LOG(Method & "[W] - Forcing cleanup since the player can not control the AE. This MAY help prevent some crashes during mission cutscens.", True)
          LOG(Method & "[W] - Once the player can control the character again this should pass on next tick.", True)
          Exit Sub
        End If
        If BUG Then LOG("Holding PlayerTickSync")
        Try
          If PS IsNot Nothing AndAlso PS.Include = False Then
            If BUG Then LOG(Method & "PlayerLogic Included = False. Nothing to do. Bail.")
            ' Include switched off at runtime parks the script back at the idle interval.
            If Interval <> 999999 Then Interval = 999999
            Exit Sub
          End If
          ' Checked again inside the inner Try, now that the lock is held.
          If Not Ready Then Exit Sub
          If Not ScriptLocking.IsAmbientWarActive Then Exit Sub
          If PS Is Nothing Then Exit Sub
          'BEGIN PLAYER
          '#######################################################################
          'BEGIN PLAYER
          If PS.RefreshArmorOnTick AndAlso PS.HighSpeedRefresh = False Then
            ' The tick does this refresh only when HighSpeedRefresh is off; in that mode the timer
            ' handler does it, so it is never applied twice.
            Try
              If BUG Then LOG(Method & "RefreshArmorOnTick " & PS.Armor.ToString)
              PlayerLock.Character.Armor = PlayerLock.Character.Armor + PS.RefreshArmorAmount
              If BUG Then LOG(Method & "Armor Refreshed by " & PS.RefreshArmorAmount.ToString)
            Catch ex As System.Exception
              LOG(Method, ex)
            End Try
          End If
          If PS.RefreshHealthOnTick AndAlso PS.HighSpeedRefresh = False Then
            Try
              If BUG Then LOG(Method & "RefreshHealthOnTick " & PS.Health)
              PlayerLock.Character.Health = PlayerLock.Character.Health + PS.RefreshHealthAmount
            Catch ex As System.Exception
              LOG(Method, ex)
            End Try
          End If
          Try
            If PS.RefreshAmmoOnTick AndAlso PS.HighSpeedRefresh = False Then
              If BUG Then LOG(Method & "HighSpeedRefresh is Off. Performing RefreshWeaponAmmo")
              RefreshWeaponAmmo()
            End If
          Catch ex As System.Exception
            LOG(Method, ex)
          End Try
          Try
            ' Car proofs are reapplied every tick to whatever car the player is in, so a newly
            ' entered car gets them within one tick.
            If PS.InvulnerableCar Then
              If BUG Then LOG(Method & "PS.InvulnerableCar = True. Checking for Car,")
              If IsPlayerDriving() Then
                If BUG Then LOG(Method & "Player is in a Car")
                Dim car As GTA.Vehicle = GetPlayerCar()
                If Exists(car) Then
                  If BUG Then LOG(Method & "Car Exists")
                  car.MakeProofTo(PS.InvulnerableCarFromBullets, PS.InvulnerableCarFromFire, PS.InvulnerableCarFromExplosions, PS.InvulnerableCarFromCollisions, PS.InvulnerableCarFromMelee)
                End If
                car = Nothing
              End If
            End If
          Catch ex As System.Exception
            LOG(Method, ex)
          End Try
          If Not PS.CanBeDraggedOutOfVehicle Then
            Try
              If BUG Then LOG(Method & "CanBeDraggedOutOfVehicle = False")
              PlayerLock.Character.CanBeDraggedOutOfVehicle = False
            Catch ex As System.Exception
              LOG(Method, ex)
            End Try
          End If
          ' Clearing runs first, so the cap check below then sees 0; with clearing off, a level
          ' above MaxWantedLevel is cut to it, e.g. 5 with a cap of 3 becomes 3.
          If PS.ClearWantedLevelOnTick Then
            Try
              If BUG Then LOG(Method & "ClearWantedLevelOnTick = True so PlayerLock.WantedLevel = 0")
              PlayerLock.WantedLevel = 0
            Catch ex As System.Exception
              LOG(Method, ex)
            End Try
          End If
          Try
            If BUG Then LOG(Method & "Checking Wanted status.")
            If PlayerLock.WantedLevel > PS.MaxWantedLevel Then
              If BUG Then LOG(Method & "Player.WantedLevel > MaxWantedLevel. Resetting to " & PS.MaxWantedLevel.ToString)
              PlayerLock.WantedLevel = PS.MaxWantedLevel
            End If
          Catch ex As System.Exception
            LOG(Method, ex)
          End Try
          If Not PS.WillFlyThroughWindscreen Then
            Try
              If BUG Then LOG(Method & "PlayerLock.Character.WillFlyThroughWindscreen = False'")
              PlayerLock.Character.WillFlyThroughWindscreen = False
            Catch ex As System.Exception
              LOG(Method, ex)
            End Try
          End If
          ' Uses isSittingInVehicle directly rather than IsPlayerDriving, so it runs even in
          ' states IsPlayerDriving rejects. Body health under AutoRepairThreshold triggers a
          ' repair, e.g. 420 under 500; the engine and petrol-tank checks can each repair again in
          ' the same tick, and every repair restarts the engine.
          If PS.AutoRepairVehicle Then
            Try
              If BUG Then LOG(Method & "PS.AutoRepairVehicle ...")
              Dim PlayerCar As GTA.Vehicle = Nothing
              If BUG Then LOG(Method & "Getting Player Car")
              If PlayerLock.Character.isSittingInVehicle Then
                PlayerCar = PlayerLock.Character.CurrentVehicle
              End If
              If Exists(PlayerCar) Then
                If BUG Then LOG(Method & "Player is in a Car. Checking Health")
                If PlayerCar.Health < PS.AutoRepairThreshold Then
                  If BUG Then LOG(Method & "Health " & PlayerCar.Health.ToString & " is < " & PS.AutoRepairThreshold.ToString & ". Repair")
                  If BUG Then LOG(Method & "Repairing.")
                  PlayerCar.Repair()
                  If BUG Then LOG(Method & "Cranking motor")
                  PlayerCar.EngineRunning = True
                End If
                If BUG Then LOG(Method & "Checking Motor: " & PlayerCar.EngineHealth.ToString)
                If PS.AutoRepairForceIfBurningMotor AndAlso PlayerCar.EngineHealth < 1 Then
                  If BUG Then LOG(Method & "Repairing Motor")
                  PlayerCar.Repair()
                  PlayerCar.EngineRunning = True
                End If
                If BUG Then LOG(Method & "Checking Petrol: " & PlayerCar.PetrolTankHealth.ToString)
                If Exists(PlayerCar) AndAlso PS.AutoRepairForceIfBurningTank AndAlso PlayerCar.PetrolTankHealth < 1 Then
                  If BUG Then LOG(Method & "Repairing Petrol")
                  PlayerCar.Repair()
                  PlayerCar.EngineRunning = True
                End If
                If BUG Then LOG(Method & "Finished Repairs")
              End If
              PlayerCar = Nothing
            Catch ex As System.Exception
              LOG(Method, ex)
            End Try
          End If
          'END PLAYER
          '#######################################################################
          If BUG Then LOG(Method & "Completed.")
        Catch ex As System.Exception
          ' Falls back to the console when no logger exists, since LOG writes through PL.
          If PL IsNot Nothing Then
            LOG(Method, ex)
          Else
            Game.Console.Print("Trouble in PlayerLogic and PL is null. See the following")
            Game.Console.Print(ex.Message)
          End If
        End Try
      End SyncLock
      If BUG Then LOG("Released PlayerTickSync")
    Catch ex As System.Exception
      If PL IsNot Nothing Then
        LOG(Method, ex)
      Else
        Game.Console.Print("Trouble in PlayerLogic and PL is null. See the following")
        Game.Console.Print(ex.Message)
      End If
    Finally
      ' Cleared in Finally so the flag never stays set after an exception or early exit, which
      ' would turn away every later tick.
      PlayerTick_IsRunning = False
    End Try
  End Sub
#End Region
#End Region
#End Region

End Class
