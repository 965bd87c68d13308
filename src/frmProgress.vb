Public Class frmProgress
    Public TotalIterations As Integer
    Public CurIteration As Integer
    Public UseTimer As Boolean = True
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' The bar is held at 99 and never reaches 100 by itself. Once there, each tick only checks
        ' whether the work is done.
        If ProgressBar1.Value + 1 > 99 Then
            ProgressBar1.Value = 99
            My.Application.DoEvents()
            If CurIteration = TotalIterations Then Me.Close()
            Exit Sub
        End If
        If CurIteration / TotalIterations < (ProgressBar1.Value + 1) / 100 Then
        Else
            ProgressBar1.Value = ProgressBar1.Value + 1
        End If
        My.Application.DoEvents()

        If CurIteration = TotalIterations Then Me.Close()
    End Sub

    Private Sub frmProgress_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' UseTimer is read once here, so it must be set before Show.
        If UseTimer = True Then
            Timer1.Interval = 10
            Timer1.Enabled = True
            My.Application.DoEvents()
        Else
            Timer1.Enabled = False
        End If
    End Sub

End Class
