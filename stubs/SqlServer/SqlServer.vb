' Stand-in for SQL Server, which can't be had here: a TDS server on 127.0.0.1 that speaks just
' enough of the protocol for SqlClient as the plug-in uses it. PRELOGIN is answered with
' encryption not supported, LOGIN7 with LOGINACK, the collation and DONE, and the sp_executesql
' RPC of "SELECT <columns> FROM <table> WHERE <column>=@<parameter>" with the matching rows of
' <data folder>/<table>.tsv, a tab-separated file whose first line holds the column names.
' Usage: SqlServer <port> <data folder>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

Module SqlServer

    Private dataFolder As String
    Private ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34} 'Latin1_General_CI_AS

    Sub Main(ByVal args As String())
        dataFolder = args(1)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SqlServer listening on 127.0.0.1," & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New Threading.Thread(Sub() Serve(client))
            session.IsBackground = True
            session.Start()
        Loop
    End Sub

    ' Serves one connection; a request it can't answer closes it.
    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim message As Byte() = ReadMessage(stream, type)
                    If message Is Nothing Then Exit Do
                    Select Case type
                        Case &H12 'PRELOGIN: version 15.0.2000, encryption not supported
                            Send(stream, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                        Case &H10 'LOGIN7
                            ' The LOGIN7 message is never read, so any user and password log in,
                            ' unlike SQL Server, which checks them.
                            Send(stream, LoginAck())
                        Case &H3 'RPC
                            Send(stream, ExecuteSql(message))
                        ' Any other message type, such as a plain SQL batch, ends the connection,
                        ' whereas SQL Server runs it.
                        Case Else
                            Exit Do
                    End Select
                Loop
            Catch ex As Exception
                Console.Error.WriteLine("SqlServer: " & ex.Message)
            End Try
        End Using
    End Sub

    ' Reads one message, which may span several packets; Nothing when the client has gone.
    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Do
            Dim header As Byte() = ReadBytes(stream, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            message.Write(ReadBytes(stream, header(2) * 256 + header(3) - 8), 0, header(2) * 256 + header(3) - 8)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadBytes(ByVal stream As Stream, ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim read As Integer = stream.Read(buffer, done, count - done)
            If read = 0 Then Return Nothing
            done += read
        End While
        Return buffer
    End Function

    ' Sends a tabular result in packets of at most 4096 bytes.
    Private Sub Send(ByVal stream As Stream, ByVal payload As Byte())
        Dim offset As Integer = 0
        Do
            Dim size As Integer = Math.Min(4088, payload.Length - offset)
            Dim last As Boolean = offset + size = payload.Length
            stream.Write(New Byte() {4, If(last, 1, 0), (size + 8) \ 256, (size + 8) Mod 256, 0, 0, 1, 0}, 0, 8)
            stream.Write(payload, offset, size)
            offset += size
        Loop Until offset = payload.Length
    End Sub

    Private Function LoginAck() As Byte()
        Dim ack As New MemoryStream
        Dim body As New BinaryWriter(ack)
        body.Write(CByte(1)) 'SQL_TSQL
        body.Write(New Byte() {&H74, 0, 0, 4}) 'TDS 7.4
        WriteName(body, "SqlServer stand-in")
        body.Write(New Byte() {15, 0, 7, &HD0})
        Dim reply As New MemoryStream
        Dim tokens As New BinaryWriter(reply)
        tokens.Write(CByte(&HAD))
        tokens.Write(CShort(ack.Length))
        tokens.Write(ack.ToArray())
        tokens.Write(New Byte() {&HE3, 8, 0, 7, 5}) 'ENVCHANGE: the collation
        tokens.Write(Collation)
        tokens.Write(CByte(0))
        WriteDone(tokens, 0, 0)
        Return reply.ToArray()
    End Function

    Private Sub WriteName(ByVal tokens As BinaryWriter, ByVal name As String)
        tokens.Write(CByte(name.Length))
        tokens.Write(Encoding.Unicode.GetBytes(name))
    End Sub

    Private Sub WriteDone(ByVal tokens As BinaryWriter, ByVal command As Short, ByVal rows As Long)
        tokens.Write(CByte(&HFD))
        tokens.Write(CShort(If(command = 0, 0, &H10))) 'DONE_COUNT after a SELECT
        tokens.Write(command)
        tokens.Write(rows)
    End Sub

    ' sp_executesql: the statement, the parameter declarations, then the named parameter values,
    ' each an NVARCHAR.
    Private Function ExecuteSql(ByVal message As Byte()) As Byte()
        Dim request As New BinaryReader(New MemoryStream(message))
        request.ReadBytes(request.ReadInt32() - 4) 'ALL_HEADERS
        If request.ReadUInt16() = &HFFFF Then request.ReadUInt16() 'procedure id
        request.ReadUInt16() 'option flags
        Dim values As New List(Of String)
        Dim parameters As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        While request.BaseStream.Position < message.Length
            Dim name As String = Encoding.Unicode.GetString(request.ReadBytes(request.ReadByte() * 2))
            request.ReadByte() 'status
            If request.ReadByte() <> &HE7 Then Throw New NotSupportedException("only NVARCHAR parameters")
            request.ReadBytes(7) 'maximum length and collation
            Dim length As UShort = request.ReadUInt16()
            Dim value As String = If(length = &HFFFF, Nothing, Encoding.Unicode.GetString(request.ReadBytes(length)))
            values.Add(value)
            If name <> "" Then parameters(name) = value
        End While

        Dim statement As Match = Regex.Match(values(0), "^\s*SELECT\s+(.+?)\s+FROM\s+(\w+)\s+WHERE\s+(\w+)\s*=\s*(@\w+)\s*$", RegexOptions.IgnoreCase)
        ' Any statement but this one SELECT form throws and drops the connection, where SQL Server
        ' would run it or answer with an error token.
        If Not statement.Success Then Throw New NotSupportedException(values(0))
        Dim lines As String() = File.ReadAllLines(Path.Combine(dataFolder, statement.Groups(2).Value & ".tsv"))
        Dim header As String() = lines(0).Split(ControlChars.Tab)
        Dim columns As String() = statement.Groups(1).Value.Split(","c).Select(Function(column) column.Trim()).ToArray()
        Dim indexes As Integer() = columns.Select(Function(column) ColumnIndex(header, column)).ToArray()
        Dim condition As Integer = ColumnIndex(header, statement.Groups(3).Value)
        Dim wanted As String = parameters(statement.Groups(4).Value)

        Dim reply As New MemoryStream
        Dim tokens As New BinaryWriter(reply)
        tokens.Write(CByte(&H81)) 'COLMETADATA, each column an NVARCHAR(4000)
        tokens.Write(CShort(columns.Length))
        For Each column As String In columns
            tokens.Write(New Byte() {0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F})
            tokens.Write(Collation)
            WriteName(tokens, column)
        Next
        Dim rows As Long = 0
        For Each line As String In lines.Skip(1)
            Dim fields As String() = line.Split(ControlChars.Tab)
            If condition >= fields.Length OrElse Not fields(condition).Equals(wanted, StringComparison.OrdinalIgnoreCase) Then Continue For
            tokens.Write(CByte(&HD1)) 'ROW
            For Each index As Integer In indexes
                If index >= fields.Length Then
                    tokens.Write(UShort.MaxValue) 'NULL
                Else
                    tokens.Write(CUShort(fields(index).Length * 2))
                    tokens.Write(Encoding.Unicode.GetBytes(fields(index)))
                End If
            Next
            rows += 1
        Next
        WriteDone(tokens, &HC1, rows)
        Return reply.ToArray()
    End Function

    Private Function ColumnIndex(ByVal header As String(), ByVal column As String) As Integer
        Dim index As Integer = Array.FindIndex(header, Function(name) name.Equals(column, StringComparison.OrdinalIgnoreCase))
        ' An unknown column drops the connection too, instead of SQL Server's error token with
        ' this message.
        If index < 0 Then Throw New InvalidDataException("Invalid column name " & column)
        Return index
    End Function

End Module
