Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Xml
Imports Microsoft.Office.Interop.Excel
Imports Xunit
Imports hdExtReportGalvoro

Public Class ShellDLLTest

    Private ReadOnly shell As New ShellDLL
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own empty random folder
    ''' under the temp path.
    ''' </summary>
    Private ReadOnly workPath As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly serverFile As String = Path.Combine(workPath, "server.dat")

    <Fact>
    Public Sub LeavesAMainMaterialHeaderSheetUntouched()
        ' The work folder holds no hdExtFormInfo.xml: reading it would throw.
        Dim sheet As Worksheet = NewSheet({"主材名称", "主材代号", "代号"}, {"A", "B", "C1"})
        shell.DoIt(New Application, sheet, workPath, "", 2, 2, Nothing, 0)
        Assert.Equal("主材名称", sheet.Cells(1, 1).Value)
        ' Column 6 is where the other test expects each row's result, so Nothing here shows that
        ' no row was filled.
        Assert.Null(sheet.Cells(2, 6).Value)
    End Sub

    <Fact>
    Public Sub WritesTheXcXzOfEachRowFromSqlServerUntilColumnThreeIsBlank()
        ' The rows of this table map code C1 to 主材 and C2 to 辅材.
        File.WriteAllLines(Path.Combine(workPath, "xzTable.tsv"), {"xcBh" & vbTab & "xcDh" & vbTab & "xcXz", "1" & vbTab & "C1" & vbTab & "主材", "2" & vbTab & "C2" & vbTab & "辅材"})
        ' Binding to port 0 lets the system pick a free port; the listener is stopped at once so
        ' the server process can take that port.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        WriteSettings("127.0.0.1," & port, "hd", "pw", "hdExt")
        ' Rows 2 to 6 hold C1, C9, C2, blank and C1: C9 has no match, and the blank in row 5 ends
        ' the run, so row 6 stays empty despite its C1.
        Dim sheet As Worksheet = NewSheet({"名称", "规格", "代号"}, {"A", "B", "C1"}, {"A", "B", "C9"}, {"A", "B", "C2"}, {"A", "B", ""}, {"A", "B", "C1"})

        Dim start As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServer.exe"), port & " """ & workPath & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using server As Process = Process.Start(start), boxes As New MessageBoxCloser
            ' The server prints one line once it listens, so reading that line keeps DoIt from
            ' connecting too early.
            server.StandardOutput.ReadLine()
            Try
                shell.DoIt(New Application, sheet, workPath, "", 2, 6, Nothing, 0)
            Finally
                server.Kill()
            End Try
            Assert.Empty(boxes.Captions)
        End Using

        Assert.Equal(New Object() {"主材", Nothing, "辅材", Nothing, Nothing}, Enumerable.Range(2, 5).Select(Function(row) sheet.Cells(row, 6).Value))
    End Sub

    <Fact>
    Public Sub ReadsTheConnectionStringFromTheServerSettingsFileAndWarnsWhenItIsMissing()
        WriteSettings("127.0.0.1,1433", "hd", "pw", "hdExt")
        ' The four settings fields are server, user, password and database, here reordered into
        ' Uid, Pwd, Initial Catalog and Data Source.
        Assert.Equal("Uid=hd;Pwd=pw;Initial Catalog=hdExt;Data Source=127.0.0.1,1433", shell.GetsqlDbconString(workPath))

        File.Delete(serverFile)
        Using boxes As New MessageBoxCloser
            ' A missing file gives an empty string and exactly one message box with this caption.
            Assert.Equal("", shell.GetsqlDbconString(workPath))
            Assert.Equal({"系统提示"}, boxes.Captions)
        End Using
    End Sub

    Private Function NewSheet(ParamArray rows As String()()) As Worksheet
        Dim sheet As New Worksheet
        For row As Integer = 1 To rows.Length
            For column As Integer = 1 To rows(row - 1).Length
                If rows(row - 1)(column - 1) <> "" Then sheet.Cells(row, column).Value = rows(row - 1)(column - 1)
            Next
        Next
        Return sheet
    End Function

    ' The shipped hdExtFormInfo.xml set to SQL Server, and a server settings file encrypted as the
    ' plug-in decrypts it: server, user, password, database.
    Private Sub WriteSettings(ParamArray fields As String())
        Dim formInfo As New XmlDocument
        formInfo.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "hdExtFormInfo.xml"))
        formInfo.SelectSingleNode("descendant::xldDbSet/op1").InnerText = "False"
        formInfo.SelectSingleNode("descendant::xldDbSet/tx4").InnerText = serverFile
        formInfo.Save(Path.Combine(workPath, "hdExtFormInfo.xml"))

        ' Reflection calls the non-public GetLegalKey and GetLegalIV, so the file is encrypted
        ' with the same key and IV that the plug-in uses.
        Dim legal As Func(Of String, Byte()) = Function(name) CType(GetType(ShellDLL).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(shell, Nothing), Byte())
        Dim cipher As New RijndaelManaged With {.Key = legal("GetLegalKey"), .IV = legal("GetLegalIV")}
        ' BinaryWriter.Write(String) prefixes each Base64 string with its length; Base64 is ASCII,
        ' so Encoding.Default leaves its characters as they are.
        Using writer As New BinaryWriter(File.Create(serverFile), Text.Encoding.Default)
            For Each field As String In fields
                Dim plain As Byte() = Text.Encoding.UTF8.GetBytes(field)
                writer.Write(Convert.ToBase64String(cipher.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)))
            Next
        End Using
    End Sub

    ' Closes each message box that the plug-in shows, keeping its caption.
    Private Class MessageBoxCloser
        Implements IDisposable

        Public ReadOnly Captions As New List(Of String)
        Private ReadOnly timer As New Windows.Forms.Timer With {.Interval = 500}

        Public Sub New()
            ' A Windows Forms timer ticks through the thread's message loop, which a modal message
            ' box keeps pumping, so a tick can close the box while the plug-in waits in it.
            AddHandler timer.Tick, Sub()
                                       ' ToList copies OpenForms first, since closing a form
                                       ' changes that collection; every open form is caught, not
                                       ' only message boxes.
                                       For Each box As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
                                           Captions.Add(box.Text)
                                           box.Close()
                                       Next
                                   End Sub
            timer.Start()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            timer.Dispose()
        End Sub
    End Class

End Class
