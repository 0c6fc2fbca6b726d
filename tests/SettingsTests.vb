Imports System.IO
Imports Xunit
Imports AmbientWars.WarTools

Public Class SettingsTests

    <Fact>
    Public Sub InitReadsTheLinesOfItsOwnPrefixAndFallsBackOnAMissingKey()
        ' The scripts subfolder, where Init is pointed.
        Dim Folder As String = Path.Combine(NewGameFolder(), "scripts")
        ' The file mixes Player. and Civ. lines with the Thug. defaults. MaxCarCrews gets spaces
        ' and a tab note, WarTickRate becomes 750, and the AmmoMax line is blanked.
        File.WriteAllText(Path.Combine(Folder, "AmbientWars.ini"),
                          "Player.MaxCarCrews=7" & vbCrLf & "Civ.WarTickRate=9" & vbCrLf & "Civ.MaxPollRadius=90" & vbCrLf &
                          SettingsLines(New ThugSettings, "Thug.").Replace("Thug.MaxCarCrews=4", "Thug.MaxCarCrews = 3" & vbTab & "three crews").Replace("Thug.WarTickRate=5000", "Thug.WarTickRate=750").Replace("Thug.AmmoMax=2000", ""))
        Dim TS As New ThugSettings
        Dim Events As New List(Of String)
        AddHandler TS.ConEvent, Sub(M) Events.Add(M)

        Assert.True(TS.Init(Folder, "AmbientWars.ini"))

        ' Spaces around "=" and the tab note are tolerated.
        Assert.Equal(3, TS.MaxCarCrews)
        Assert.Equal(750, TS.WarTickRate)
        Assert.Equal(40, TS.MinCarCrewPollRadius)
        ' The missing key falls back to 500, not to the 2000 initializer.
        Assert.Equal(500, TS.AmmoMax)
        Assert.Contains(Events, Function(E) E.Contains("Loading Thug Setting Thug.WarTickRate=750"))

        ' Reads only Civ. lines: MaxPollRadius is 90, the other keys fall back, and
        ' Player.MaxCarCrews is ignored.
        Dim CS As New CivSettings
        Assert.True(CS.Init(Folder, "AmbientWars.ini"))
        Assert.Equal(90, CS.MaxPollRadius)
        Assert.Equal(300, CS.MaxCarCrewRetentionDistance)
        Assert.Equal(5000, CS.WarTickRate)
    End Sub

End Class
