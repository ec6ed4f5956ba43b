' The tests share the program's globals (AppPath, the settings store), so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A fresh folder that becomes the program folder (AppPath) for one test.</summary>
Friend NotInheritable Class TempAppFolder
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "abackup-test-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Root)
        AppGlobals.AppPath = Root
        AppGlobals.TempPath = Path.Combine(Root, "Temp")
        SettingsStore.Initialize(Path.Combine(Root, "앗!백업.json"), LegacyIni.LegacyIniFile)
    End Sub

    Public Function MakeFile(relative As String, content As String) As String
        Dim full As String = Path.Combine(Root, relative)
        Directory.CreateDirectory(Path.GetDirectoryName(full))
        File.WriteAllText(full, content)
        Return full
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Root, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
