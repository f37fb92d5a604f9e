' Shows a splash form for about two seconds. It picks its background from the first 32-bit integer
' in a license file next to the executable, then a timer closes it.
Imports System.IO

Public Class Form1

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Width = 500
        Me.Height = 251

        If IO.File.Exists(Application.StartupPath & "\tellaNia.License") Then
            Dim ReadFile As New FileStream(Application.StartupPath & "\tellaNia.License", FileMode.Open, FileAccess.Read)
            Dim ReadBinery As New BinaryReader(ReadFile)
            Dim N As Integer
            ' A file shorter than four bytes makes this read throw.
            N = ReadBinery.ReadInt32
            ReadBinery.Close()
            ReadFile.Dispose()
            ' Only 0 keeps V10. Any other value, negative ones included, shows V11.
            Select Case N
                Case 0
                    Me.BackgroundImage = My.Resources.V10
                Case 1
                    Me.BackgroundImage = My.Resources.V11
                Case 2
                    Me.BackgroundImage = My.Resources.V11
                Case Else
                    Me.BackgroundImage = My.Resources.V11
            End Select
        Else
            Me.BackgroundImage = My.Resources.V10
        End If
        Timer1.Interval = 2000
        Timer1.Start()

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Stopping the timer first keeps Tick from firing again while the form closes.
        Timer1.Enabled = False
        Me.Close()
    End Sub
End Class
