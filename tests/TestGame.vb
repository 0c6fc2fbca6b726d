Imports System.IO
Imports System.Reflection
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A game folder of a test's own: its scripts folder holds an AmbientWars.ini written from the
''' settings' field initializers, with the given lines added.
''' </summary>
Friend Module TestGame

    Friend Function NewGameFolder() As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "aw-test-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(Folder, "scripts"))
        Return Folder
    End Function

    ''' <summary>Every key that Init reads for the prefix, at its initializer's value.</summary>
    Friend Function SettingsLines(ByVal Settings As Object, ByVal Prefix As String) As String
        Dim Lines As New Text.StringBuilder
        For Each F As FieldInfo In Settings.GetType.GetFields(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
            Dim V As Object = F.GetValue(Settings)
            If TypeOf V Is Integer OrElse TypeOf V Is Boolean OrElse TypeOf V Is String Then Lines.AppendLine(Prefix & F.Name & "=" & V.ToString)
        Next
        Return Lines.ToString
    End Function

End Module
