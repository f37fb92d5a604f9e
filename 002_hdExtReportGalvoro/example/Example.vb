' Does the part of the Excel add-in that loads the plug-in: puts a tab-separated sheet file into a
' Worksheet, calls ShellDLL.DoIt on it, and prints the sheet afterwards.
' Usage: Example <sheet file> <work folder> <database> <stRow> <enRow> <extIndex>
Imports Microsoft.Office.Interop.Excel

Module Example

    Sub Main(ByVal args As String())
        Dim sheet As New Worksheet
        Dim lines As String() = IO.File.ReadAllLines(args(0))
        Dim columns As Integer = 6
        For row As Integer = 1 To lines.Length
            Dim fields As String() = lines(row - 1).Split(ControlChars.Tab)
            columns = Math.Max(columns, fields.Length)
            For column As Integer = 1 To fields.Length
                If fields(column - 1) <> "" Then sheet.Cells(row, column).Value = fields(column - 1)
            Next
        Next

        Call New hdExtReportGalvoro.ShellDLL().DoIt(New Application, sheet, args(1), args(2), CInt(args(3)), CInt(args(4)), Nothing, CInt(args(5)))

        For row As Integer = 1 To lines.Length
            Dim fields As New List(Of String)
            For column As Integer = 1 To columns
                fields.Add(CStr(sheet.Cells(row, column).Value))
            Next
            Console.WriteLine(String.Join(ControlChars.Tab, fields).TrimEnd(ControlChars.Tab))
        Next
    End Sub

End Module
