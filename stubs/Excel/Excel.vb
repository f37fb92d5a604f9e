' Stand-in for Microsoft.Office.Interop.Excel, the interop assembly of Excel, a host program that
' can't be had here. It holds only what the plug-in calls: a Worksheet whose Cells(row, column)
' is a Range with a Value that is read and written; an empty cell reads as Nothing.

Public Class Application
End Class

Public Class Worksheet
    Friend ReadOnly Values As New Dictionary(Of Tuple(Of Integer, Integer), Object)

    Public ReadOnly Property Cells(ByVal row As Integer, ByVal column As Integer) As Range
        Get
            Return New Range(Me, New Tuple(Of Integer, Integer)(row, column))
        End Get
    End Property
End Class

Public Class Range
    Private ReadOnly sheet As Worksheet
    Private ReadOnly cell As Tuple(Of Integer, Integer)

    Friend Sub New(ByVal sheet As Worksheet, ByVal cell As Tuple(Of Integer, Integer))
        Me.sheet = sheet
        Me.cell = cell
    End Sub

    Public Property Value() As Object
        Get
            Dim cellValue As Object = Nothing
            sheet.Values.TryGetValue(cell, cellValue)
            Return cellValue
        End Get
        Set(ByVal newValue As Object)
            sheet.Values(cell) = newValue
        End Set
    End Property
End Class
