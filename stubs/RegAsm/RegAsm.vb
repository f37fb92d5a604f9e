' Stand-in for RegAsm.exe, the .NET Framework's assembly registration tool, which runs on Windows
' only. It registers nothing: given "<assembly> /tlb", it writes "<assembly name>.tlb" beside the
' assembly, the file the launcher looks for; an assembly that is not there is an error.
Module RegAsm

    Function Main(ByVal args As String()) As Integer
        Dim assemblyPath As String = IO.Path.GetFullPath(args(0))
        If Not IO.File.Exists(assemblyPath) Then
            Console.Error.WriteLine("RegAsm: assembly not found: " & assemblyPath)
            Return 1
        End If
        If Array.IndexOf(args, "/tlb") > 0 Then
            IO.File.WriteAllText(IO.Path.ChangeExtension(assemblyPath, ".tlb"), "type library of " & IO.Path.GetFileName(assemblyPath))
        End If
        Console.WriteLine("RegAsm: registered " & assemblyPath)
        Return 0
    End Function

End Module
