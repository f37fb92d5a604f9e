Imports System.IO
Imports Microsoft.Win32
Imports Xunit

Public Class LauncherTest

    ''' <summary>
    ''' The folder holding ExcelAddinSetup.exe, without a trailing separator, so the expected paths
    ''' can add exactly one.
    ''' </summary>
    Private ReadOnly folder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)

    <Fact>
    Public Sub SetsOpenForEachExcelDropsStaleAddinsRegistersAndStartsTheOldest()
        Dim keys As New List(Of Tuple(Of RegistryKey, String))
        ' Three keys per version give fixed indexes: 0 to 2 are InstallRoot, Options and Add-in
        ' Manager of 11.0, and 3 to 5 are the same keys of 12.0.
        For Each version As String In {"11.0", "12.0"}
            keys.Add(Tuple.Create(Registry.LocalMachine, "SOFTWARE\Microsoft\Office\" & version & "\Excel\InstallRoot"))
            keys.Add(Tuple.Create(Registry.CurrentUser, "Software\Microsoft\Office\" & version & "\Excel\Options"))
            keys.Add(Tuple.Create(Registry.CurrentUser, "Software\Microsoft\Office\" & version & "\Excel\Add-in Manager"))
        Next
        ' Snapshots are taken before anything is deleted, so the Finally block puts back the
        ' registry as the machine had it.
        Dim restores As List(Of Action) = keys.Select(Function(key) Save(key.Item1, key.Item2)).ToList()
        Dim files As String() = {"hdExtNewMain.dll", "NewComyh.dll", "hdExtNewMain.tlb", "NewComyh.tlb"}
        Try
            ' With False, DeleteSubKeyTree ignores an absent key, so every run starts with none of
            ' these keys.
            keys.ForEach(Sub(key) key.Item1.DeleteSubKeyTree(key.Item2, False))
            ' Excel 11.0 is the stand-in in this folder; an Excel 12.0 started from its folder would fail.
            Write(keys(0), "Path", folder & Path.DirectorySeparatorChar)
            Write(keys(3), "Path", Path.Combine(folder, "office12") & Path.DirectorySeparatorChar)
            For Each addins As Tuple(Of RegistryKey, String) In {keys(2), keys(5)}
                For Each name As String In {"C:\old\MainXla.xla", "C:\old\MainXla.xlam", "C:\old\xlstar.xla", "Analys32.xll"}
                    ' Both Add-in Manager keys get the same four entries; only Analys32.xll is
                    ' expected to survive, so the three MainXla and xlstar paths count as stale.
                    Write(addins, name, "")
                Next
            Next
            ' Excel 12.0 was never started by this user: its Options key is absent.
            Write(keys(1), "OPEN", "old.xla")
            ' Empty assemblies are enough: the test checks only that a .tlb of the same name
            ' appears beside each.
            File.WriteAllText(Path.Combine(folder, files(0)), "")
            File.WriteAllText(Path.Combine(folder, files(1)), "")

            ' With the temp folder as the working directory, the expected paths, all under folder,
            ' can't come from the current directory.
            Dim start As New ProcessStartInfo(Path.Combine(folder, "ExcelAddinSetup.exe")) With {.WorkingDirectory = Path.GetTempPath(), .UseShellExecute = False, .RedirectStandardOutput = True}
            ' Mono reads this variable to resolve backslash paths and differing letter case, as
            ' Windows would.
            start.EnvironmentVariables("MONO_IOMAP") = "all"
            Dim output As String
            Using launcher As Process = Process.Start(start)
                ' Waits at most a minute; a hung launcher is killed, and the asserts then judge
                ' whatever it printed.
                If Not launcher.WaitForExit(60000) Then launcher.Kill()
                output = launcher.StandardOutput.ReadToEnd()
            End Using

            Assert.Contains("Excel started from " & folder & Path.DirectorySeparatorChar, output)
            ' OPEN gets the quoted full path of the add-in: the .xla for 11.0 and the .xlam for
            ' 12.0, whose Options key the launcher must create.
            Assert.Equal("""" & folder & "\MainXla.xla""", Read(keys(1), "OPEN"))
            Assert.Equal("""" & folder & "\MainXla.xlam""", Read(keys(4), "OPEN"))
            Assert.Equal({"Analys32.xll"}, Read(keys(2), Nothing))
            Assert.Equal({"Analys32.xll"}, Read(keys(5), Nothing))
            Assert.True(File.Exists(Path.Combine(folder, files(2))) AndAlso File.Exists(Path.Combine(folder, files(3))))
        Finally
            restores.ForEach(Sub(restore) restore())
            For Each name As String In files
                File.Delete(Path.Combine(folder, name))
            Next
        End Try
    End Sub

    Private Sub Write(ByVal key As Tuple(Of RegistryKey, String), ByVal name As String, ByVal value As String)
        Using opened As RegistryKey = key.Item1.CreateSubKey(key.Item2)
            opened.SetValue(name, value)
        End Using
    End Sub

    ' A value, or with no name the value names.
    Private Function Read(ByVal key As Tuple(Of RegistryKey, String), ByVal name As String) As Object
        Using opened As RegistryKey = key.Item1.OpenSubKey(key.Item2)
            Return If(name Is Nothing, opened.GetValueNames(), opened.GetValue(name))
        End Using
    End Function

    ' What puts the key back as it is now.
    Private Function Save(ByVal root As RegistryKey, ByVal path As String) As Action
        Using key As RegistryKey = root.OpenSubKey(path)
            ' A key absent at save time is deleted on restore, removing whatever the test created
            ' under it.
            If key Is Nothing Then Return Sub() root.DeleteSubKeyTree(path, False)
            Dim values As Dictionary(Of String, Object) = key.GetValueNames().ToDictionary(Function(name) name, Function(name) key.GetValue(name))
            Return Sub()
                       Using restored As RegistryKey = root.CreateSubKey(path)
                           For Each name As String In restored.GetValueNames().Except(values.Keys)
                               restored.DeleteValue(name)
                           Next
                           For Each value As KeyValuePair(Of String, Object) In values
                               restored.SetValue(value.Key, value.Value)
                           Next
                       End Using
                   End Sub
        End Using
    End Function

End Class
