''' <summary>
''' Prepares Excel to load an add-in from the launcher's own folder and then starts Excel. Main
''' calls RegisterAddinsAndLaunchExcel, which looks up the install path for each Office version key
''' in the machine registry. For every version found, it clears old add-in entries and points the
''' per-user OPEN option at the add-in file. If the type library file is absent, it registers two
''' COM assemblies with RegAsm and waits for each to finish. Last, it starts Excel from the first
''' version found, or shows a warning if none is found.
''' </summary>
Module ExcelLauncher
    ''' <summary>
    ''' The single-threaded apartment is what Windows Forms calls such as MsgBox and COM-based code
    ''' expect on the main thread.
    ''' </summary>
    <STAThread()> _
    Sub Main()
        RegisterAddinsAndLaunchExcel()
    End Sub

    Sub RegisterAddinsAndLaunchExcel()
        Dim excel2003Path As String = getExcel2003Path()
        Dim excel2007Path As String = getExcel2007Path()
        Dim excel2010Path As String = getExcel2010Path()
        Dim excel2013Path As String = getExcel2013Path()

        ' An empty path means the InstallRoot key for that version was missing, so its whole
        ' branch is skipped.
        If excel2003Path.Length > 0 Then
            ' OpenSubKey is opened writable because values are deleted below, and it returns
            ' Nothing when the key does not exist, so the cleanup is skipped rather than creating
            ' an empty key.
            Dim AddinKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\11.0\Excel\Add-in Manager", True)
            If AddinKey IsNot Nothing Then
                ' GetValueNames returns an array snapshot, so deleting values inside the loop does
                ' not disturb the iteration.
                For Each addinName As String In AddinKey.GetValueNames()
                    If addinName.Contains("MainXla.xla") Then
                        AddinKey.DeleteValue(addinName)
                    End If
                    If (addinName.Contains("xlstar.xla")) Then
                        AddinKey.DeleteValue(addinName)
                    End If
                Next
            End If

            ' CreateSubKey opens the key or creates it, so unlike the Add-in Manager key it is
            ' never Nothing here.
            Dim myExcelKey2003 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\11.0\Excel\Options")
            If myExcelKey2003.GetValue("OPEN") IsNot Nothing Then
                myExcelKey2003.DeleteValue("OPEN")
            End If
            ' The path is wrapped in literal quotes so a startup folder containing spaces stays
            ' one path, e.g. "C:\My Tools\MainXla.xla" including the quote marks.
            myExcelKey2003.SetValue("OPEN", """" & System.Windows.Forms.Application.StartupPath & "\MainXla.xla""")
        End If

        If excel2007Path.Length > 0 Then
            Dim AddinKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\12.0\Excel\Add-in Manager", True)
            If AddinKey IsNot Nothing Then
                For Each addinName As String In AddinKey.GetValueNames()
                    If addinName.Contains("MainXla.xla") Then
                        AddinKey.DeleteValue(addinName)
                    End If
                    If addinName.Contains("xlstar.xla") Then
                        AddinKey.DeleteValue(addinName)
                    End If
                    ' Any name containing "MainXla.xlam" also contains "MainXla.xla", so the first
                    ' check has already deleted it; passing False stops DeleteValue from throwing
                    ' on the now-missing value.
                    If addinName.Contains("MainXla.xlam") Then
                        AddinKey.DeleteValue(addinName, False)
                    End If
                Next
            End If

            Dim myExcelKey2007 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\12.0\Excel\Options")
            If myExcelKey2007.GetValue("OPEN") IsNot Nothing Then
                myExcelKey2007.DeleteValue("OPEN")
            End If
            ' These version keys get the .xlam file, while the first branch uses the .xla file.
            myExcelKey2007.SetValue("OPEN", """" & System.Windows.Forms.Application.StartupPath & "\MainXla.xlam""")
        End If

        If excel2010Path.Length > 0 Then
            Dim AddinKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Excel\Add-in Manager", True)
            If AddinKey IsNot Nothing Then
                For Each addinName As String In AddinKey.GetValueNames()
                    If addinName.Contains("MainXla.xla") Then
                        AddinKey.DeleteValue(addinName)
                    End If
                    If addinName.Contains("xlstar.xla") Then
                        AddinKey.DeleteValue(addinName)
                    End If
                    If addinName.Contains("MainXla.xlam") Then
                        AddinKey.DeleteValue(addinName, False)
                    End If
                Next
            End If

            Dim myExcelKey2010 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\14.0\Excel\Options")
            If myExcelKey2010.GetValue("OPEN") IsNot Nothing Then
                myExcelKey2010.DeleteValue("OPEN")
            End If
            myExcelKey2010.SetValue("OPEN", """" & System.Windows.Forms.Application.StartupPath & "\MainXla.xlam""")
        End If


        If excel2013Path.Length > 0 Then
            Dim AddinKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Excel\Add-in Manager", True)
            If AddinKey IsNot Nothing Then
                For Each addinName As String In AddinKey.GetValueNames()
                    If addinName.Contains("MainXla.xla") Then
                        AddinKey.DeleteValue(addinName)
                    End If
                    If addinName.Contains("xlstar.xla") Then
                        AddinKey.DeleteValue(addinName)
                    End If
                    If addinName.Contains("MainXla.xlam") Then
                        AddinKey.DeleteValue(addinName, False)
                    End If
                Next
            End If

            Dim myExcelKey2013 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\15.0\Excel\Options")
            If myExcelKey2013.GetValue("OPEN") IsNot Nothing Then
                myExcelKey2013.DeleteValue("OPEN")
            End If
            myExcelKey2013.SetValue("OPEN", """" & System.Windows.Forms.Application.StartupPath & "\MainXla.xlam""")
        End If
        ' The presence of this .tlb acts as the marker that registration has been done, since
        ' RegAsm with /tlb writes it. Both assemblies are registered only when it is absent, so
        ' later launches skip the step.
        If Not System.IO.File.Exists(System.Windows.Forms.Application.StartupPath & "\hdExtNewMain.tlb") Then
            'regasm hdExtNewMain.dll /tlb /codebase
            Shell(System.Windows.Forms.Application.StartupPath & "\RegAsm.exe """ & System.Windows.Forms.Application.StartupPath & "\hdExtNewMain.dll"" /tlb /codebase", vbHide, True)
            ' Passing True as the wait argument blocks until each RegAsm run exits, so
            ' registration completes before Excel is started below.
            Shell(System.Windows.Forms.Application.StartupPath & "\RegAsm.exe """ & System.Windows.Forms.Application.StartupPath & "\NewComyh.dll"" /tlb /codebase", vbHide, True)
        End If


        ' Registry setup above covers every version found, but only one Excel is started, chosen
        ' in the order 11.0, 12.0, 14.0, 15.0.
        If excel2003Path.Length > 0 Then
            ' The executable name is appended directly to the stored path, so that value is used
            ' as a directory prefix.
            Shell(excel2003Path & "EXCEL.EXE", AppWinStyle.MaximizedFocus)
        ElseIf excel2007Path.Length > 0 Then
            Shell(excel2007Path & "EXCEL.EXE", AppWinStyle.MaximizedFocus)
        ElseIf excel2010Path.Length > 0 Then
            Shell(excel2010Path & "EXCEL.EXE", AppWinStyle.MaximizedFocus)
        ElseIf excel2013Path.Length > 0 Then
            Shell(excel2013Path & "EXCEL.EXE", AppWinStyle.MaximizedFocus)
        Else
            ' Reached only when all four lookups returned an empty string, so neither setup branch
            ' nor launch ran.
            MsgBox("当前计算机没有正确安装Excel!请安装后重试!", MsgBoxStyle.Exclamation, "系统提示")
        End If

    End Sub

    ''' <summary>
    ''' Reads the Path value under the machine-wide InstallRoot key for version 11.0 without write
    ''' access, and returns an empty string when that key is missing.
    ''' </summary>
    Private Function getExcel2003Path() As String
        Dim sKey As Microsoft.Win32.RegistryKey
        sKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\11.0\Excel\InstallRoot", False)
        If sKey IsNot Nothing Then
            ' GetValue returns an Object, which is converted to String on return.
            Return sKey.GetValue("Path")
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Same lookup as getExcel2003Path, for the 12.0 key.
    ''' </summary>
    Private Function getExcel2007Path() As String
        Dim sKey As Microsoft.Win32.RegistryKey
        sKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\12.0\Excel\InstallRoot", False)
        If sKey IsNot Nothing Then
            Return sKey.GetValue("Path")
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Same lookup, for the 14.0 key.
    ''' </summary>
    Private Function getExcel2010Path() As String
        Dim sKey As Microsoft.Win32.RegistryKey
        sKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\14.0\Excel\InstallRoot", False)
        If sKey IsNot Nothing Then
            Return sKey.GetValue("Path")
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Same lookup, for the 15.0 key.
    ''' </summary>
    Private Function getExcel2013Path() As String
        Dim sKey As Microsoft.Win32.RegistryKey
        sKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\15.0\Excel\InstallRoot", False)
        If sKey IsNot Nothing Then
            Return sKey.GetValue("Path")
        Else
            Return ""
        End If
    End Function
End Module
