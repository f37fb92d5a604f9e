Imports Microsoft.Office.Interop.Excel
Imports System
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Management
Imports System.Net.Mail


Public Class ShellDLL

    ''' <summary>
    ''' Public entry point: extIndex picks the job, where 0 fills column 6 from the xzTable lookup,
    ''' 4 replaces ids in columns 2 and 3 from mcTable, and 1, 2, 3 or any other value does nothing;
    ''' myExcel and dataTable are not read here.
    ''' </summary>
    Public Sub DoIt(ByVal myExcel As Microsoft.Office.Interop.Excel.Application, ByVal acSheet As Worksheet, ByVal myPath As String, _
                    ByVal myMDB As String, ByVal stRow As Integer, ByVal enRow As Integer, ByVal dataTable As System.Data.DataTable, ByVal extIndex As Integer)
        '通用接口
        If extIndex = 0 Then    '不使用数据库导入技改
            ' If the first row already carries the 主材名称 and 主材代号 headers, the sheet is left
            ' untouched and no database is opened.
            If Trim(acSheet.Cells(1, 1).Value) = "主材名称" AndAlso Trim(acSheet.Cells(1, 2).Value = "主材代号") = True Then Exit Sub

            Dim myDoc As New XmlDocument
            myDoc.Load(myPath & "\hdExtFormInfo.xml")

            ' op1 chooses the source: its text converted to True uses the OLE DB path held in tx1,
            ' anything else the SQL Server settings file named in tx4.
            If myDoc.SelectSingleNode("descendant::xldDbSet/op1").InnerText = True Then  'true
                Dim connStr As String = myDoc.SelectSingleNode("descendant::xldDbSet/tx1").InnerText
                Dim myConn As New OleDbConnection(GetConstring(connStr))
                Dim ds As New DataSet
                Try
                    myConn.Open()
                                        
                    ' Walks down column 3 from stRow and stops at the first blank cell, so enRow
                    ' plays no part here; a gap in column 3 ends the run early.
                    While (Trim(acSheet.Cells(stRow, 3).Value)) <> ""
                        Dim da As New OleDb.OleDbDataAdapter("SELECT xcBh,xcXz FROM xzTable WHERE xcDh=?", myConn)
                        da.SelectCommand.Parameters.AddWithValue("?", Trim(acSheet.Cells(stRow, 3).Value))
                        ' Clearing the tables lets Fill rebuild "ds" with only this row's result;
                        ' without it Fill would append rows, and Rows(0) would keep returning the
                        ' first row's match.
                        ds.Tables().Clear()
                        da.Fill(ds, "ds")
                            Dim dTable As System.Data.DataTable = ds.Tables("ds")
                            If dTable.Rows.Count > 0 Then
                                ' Item(1) is xcXz, the second selected column; when a code has no
                                ' match, column 6 keeps its old content.
                                acSheet.Cells(stRow, 6).Value = dTable.Rows(0).Item(1).ToString
                            End If
                            stRow = stRow + 1
                    End While
                    ' Leaving on success still runs Finally, so the connection is closed on every
                    ' path.
                    Exit Sub
                Catch myex As Exception
                    ' An error stops the walk at the failing row, and cells already written stay
                    ' written.
                    MsgBox(myex.Message(), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "系统提示")
                Finally
                    If myConn.State = ConnectionState.Open Then
                        myConn.Close()
                    End If
                    myConn.Dispose()
                End Try
            Else
                ' An empty string means the settings file was missing or could not be read or
                ' decrypted, and then nothing is changed.
                Dim connStr As String = GetsqlDbconString(myPath)
                If connStr.Length = 0 Then Exit Sub
                Dim myConn As New SqlConnection(connStr)
                Dim ds As New DataSet

                Try
                    myConn.Open()

                    While (Trim(acSheet.Cells(stRow, 3).Value)) <> ""
                        Dim da As New SqlDataAdapter("SELECT xcBh,xcXz FROM xzTable WHERE xcDh=@xcDh", myConn)
                        da.SelectCommand.Parameters.AddWithValue("@xcDh", Trim(acSheet.Cells(stRow, 3).Value))
                        ds.Tables().Clear()
                        da.Fill(ds, "ds")
                        Dim dTable As System.Data.DataTable = ds.Tables("ds")
                        If dTable.Rows.Count > 0 Then
                            acSheet.Cells(stRow, 6).Value = dTable.Rows(0).Item(1).ToString
                        End If
                        stRow = stRow + 1
                    End While

                    Exit Sub
                Catch myex As Exception
                    MsgBox(myex.Message(), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "系统提示")
                Finally
                    If myConn.State = ConnectionState.Open Then
                        myConn.Close()
                    End If
                    myConn.Dispose()
                End Try
            End If
        ElseIf extIndex = 1 Then

        ElseIf extIndex = 2 Then

        ElseIf extIndex = 3 Then

        ElseIf extIndex = 4 Then
            ' Starting at -1 makes the first row run a query unless its id is itself -1.
            Dim indexOne As Integer = -1
            Dim myConn As New OleDbConnection(GetConstring(myMDB))
            Dim xhMC = ""
            Dim gGXh = ""
            Try
                myConn.Open()
                For i As Integer = stRow To enRow
                    ' A query runs only when the id in column 2 differs from the row above, so a
                    ' run of equal ids reuses the cached pair; for example ids 5, 5, 7 cost two
                    ' queries.
                    If indexOne <> CInt(acSheet.Cells(i, 2).Value) Then
                        indexOne = acSheet.Cells(i, 2).Value
                        Dim myCmd As New OleDb.OleDbCommand("SELECT Ex3,Ex1 FROM mcTable WHERE Ex15=?", myConn)
                        ' Ex15 is matched against the id as text, not as a number.
                        myCmd.Parameters.AddWithValue("?", CStr(indexOne))
                        Dim myReader As OleDbDataReader = myCmd.ExecuteReader
                        If myReader.HasRows = True Then
                            myReader.Read()
                            ' GetString fails on a null or non-text field, and the Catch below
                            ' then ends the whole run.
                            xhMC = myReader.GetString(0)
                            gGXh = myReader.GetString(1)
                        Else
                            xhMC = ""
                            gGXh = ""
                        End If
                        myReader.Close()
                    End If
                    ' The id in column 2 is overwritten by Ex3 and column 3 gets Ex1; an id with
                    ' no match writes empty strings to both cells.
                    acSheet.Cells(i, 2).Value = xhMC
                    acSheet.Cells(i, 3).Value = gGXh
                Next

                Exit Sub
            Catch myex As Exception
                MsgBox(myex.Message(), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "系统提示")

            Finally
                If myConn.State = ConnectionState.Open Then
                    myConn.Close()
                End If
                myConn.Dispose()

            End Try
        Else

        End If
    End Sub

    ''' <summary>
    ''' Builds an OLE DB connection string for an Access file, choosing the provider from the
    ''' processor's address width and not from the bitness of the running process.
    ''' </summary>
    Private Function GetConstring(ByVal dbName As String) As String
        Dim oRet As String
        Try
            Dim tmpStr As String = ""

            Dim options As New ConnectionOptions()
            Dim scope As New ManagementScope("\\localhost", options)
            Dim query As New ObjectQuery("select AddressWidth from Win32_Processor")
            Dim search As New ManagementObjectSearcher(scope, query)
            Dim info As ManagementObject
            Dim infos As ManagementObjectCollection = search.Get()
            ' With several processors the last one read decides.
            For Each info In infos

                tmpStr = info("AddressWidth").ToString()
            Next

            If tmpStr = "64" Then
                oRet = "provider=Microsoft.ACE.OLEDB.12.0;data source=" & dbName
            Else
                oRet = "provider=Microsoft.Jet.OLEDB.4.0;data source=" & dbName
            End If
        Catch ex As Exception
            oRet = "provider=Microsoft.Jet.OLEDB.4.0;data source=" & dbName
        End Try
        Return oRet
    End Function

    '数据库转接方法
    Public Function GetsqlDbconString(ByVal workPath As String) As String
        Dim myDoc As New XmlDocument
        myDoc.Load(workPath & "\hdExtFormInfo.xml")
        Dim settingFile As String = myDoc.SelectSingleNode("descendant::xldDbSet/tx4").InnerText
        If (File.Exists(settingFile) = False) Then
            System.Windows.Forms.MessageBox.Show("未找服务器配置文件!", "系统提示", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
            Return ""
        End If

        Dim sqlIP As String = ""
        Dim sqlUser As String = ""
        Dim sqlPwd As String = ""
        Dim sqldb As String = ""

        Dim Reader As BinaryReader
        ' The file holds four length-prefixed strings, read with BinaryReader.ReadString in this
        ' fixed order: server, user, password, database. Each is Base64 text of encrypted data.
        Dim fileStm As New FileStream(settingFile, FileMode.Open, FileAccess.Read)
        Reader = New BinaryReader(fileStm, System.Text.Encoding.Default)
        Try
            sqlIP = Decrypto(Reader.ReadString())
            sqlUser = Decrypto(Reader.ReadString())
            sqlPwd = Decrypto(Reader.ReadString())
            sqldb = Decrypto(Reader.ReadString())
            Return "Uid=" & sqlUser & ";Pwd=" & sqlPwd & ";Initial Catalog=" & sqldb & ";Data Source=" & sqlIP
        Catch
            Return ""
        Finally
            fileStm.Close()
            fileStm.Dispose()
        End Try

        Return ""

    End Function

    '数据库连接
    Private Function Decrypto(ByVal Source As String) As String
        Dim mRijndael As SymmetricAlgorithm = New RijndaelManaged()
        Dim aryEncrypted As Byte() = Convert.FromBase64String(Source)
        Dim mM As New MemoryStream(aryEncrypted, 0, aryEncrypted.Length)

        mRijndael.Key = GetLegalKey()
        mRijndael.IV = GetLegalIV()
        Dim ct As ICryptoTransform
        ct = mRijndael.CreateDecryptor()
        Dim outStream As New CryptoStream(mM, ct, CryptoStreamMode.Read)

        Dim mReader As New StreamReader(outStream)
        Return mReader.ReadToEnd()
    End Function

    '加密方法
    Private Function GetLegalKey() As Byte()
        Dim mRijndael As SymmetricAlgorithm = New RijndaelManaged()
        Dim sTemp As String = "Guz(%&hj7x89H$yuBI0456FtmaT5&fvHUFCy76*h%(HilJ$lhj!y6&(*jkP87jH7"
        ' A key is generated only to learn the default key length, 32 bytes for RijndaelManaged;
        ' its value is discarded.
        mRijndael.GenerateKey()
        Dim aryKey As Byte() = mRijndael.Key
        Dim intLength As Integer = aryKey.Length

        ' The constant is cut or space-padded to exactly that length, so ASCII encoding yields a
        ' key of the size the algorithm accepts; a 40-character string would keep its first 32
        ' characters.
        If (sTemp.Length > intLength) Then
            sTemp = sTemp.Substring(0, intLength)
        ElseIf (sTemp.Length < intLength) Then
            sTemp = sTemp.PadRight(intLength, " ")
        End If

        Return ASCIIEncoding.ASCII.GetBytes(sTemp)

    End Function

    '加密方法
    Private Function GetLegalIV() As Byte()
        Dim mRijndael As SymmetricAlgorithm = New RijndaelManaged()
        Dim sTemp As String = "E4ghj*Ghg7!rNIfb&95GUY86GfghUb#er57HBh(u%g6HJ($jhWk7&!hg4ui%$hjk"
        ' As with the key, the generated IV only supplies the length, 16 bytes for the default
        ' 128-bit block.
        mRijndael.GenerateIV()
        Dim aryIV As Byte() = mRijndael.IV
        Dim intLength As Integer = aryIV.Length

        If (sTemp.Length > intLength) Then
            sTemp = sTemp.Substring(0, intLength)
        ElseIf (sTemp.Length < intLength) Then
            sTemp = sTemp.PadRight(intLength, " ")
        End If

        ' Both constants are fixed, so every call returns the same IV and Decrypto can read files
        ' written with it.
        Return ASCIIEncoding.ASCII.GetBytes(sTemp)
    End Function

End Class
