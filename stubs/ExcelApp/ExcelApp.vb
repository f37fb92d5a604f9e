' Stand-in for EXCEL.EXE of Excel 2007 (Office 12.0), a host program that can't be had here.
' "EXCEL.EXE /regserver" records it in the registry as an install does: InstallRoot\Path is its
' folder, ending in a separator. Started plainly, it prints its folder and the add-in that
' Options\OPEN names, and exits.
Imports Microsoft.Win32

Module ExcelApp

    Sub Main(ByVal args As String())
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        If args.Length > 0 AndAlso args(0).ToLower() = "/regserver" Then
            Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Office\12.0\Excel\InstallRoot").SetValue("Path", folder)
            Console.WriteLine("Excel 12.0 registered in " & folder)
        Else
            Dim options As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\12.0\Excel\Options")
            Console.WriteLine("Excel started from " & folder)
            Console.WriteLine("Add-in to open: " & If(options Is Nothing, "", options.GetValue("OPEN")))
        End If
    End Sub

End Module
