' A splash form runs Timer1 for 30 ticks, keeping the main window in the foreground. It pulses its
' opacity by 0.1 per tick, reversing above 0.8 and below 0.5, then calls TP.Ining and disposes
' itself.
Imports Application = Autodesk.AutoCAD.ApplicationServices.Application

Public Class IniApp
    Dim Ticks As Integer = 0
    Dim Up As Boolean = True

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        If Ticks = 30 Then
            Timer1.Stop()
            TP.Ining()
            Me.Dispose()
        Else
            SetForegroundWindow(Application.MainWindow.Handle)
            Ticks += 1
            If Ticks Mod 10 = 0 Then
                ' Counts down the seconds left, for example tick 10 shows 2 and tick 20 shows 1.
                Label1.Text = "正在初始化(" & 3 - Ticks \ 10 & "秒)" & vbLf & "请勿进行任何操作"
            End If
            If Me.Opacity > 0.8 Then
                Up = False
            ElseIf Me.Opacity < 0.5 Then
                Up = True
            End If

            If Up Then
                Me.Opacity += 0.1
            Else
                Me.Opacity -= 0.1
            End If
        End If
    End Sub

    Private Sub IniApp_Load(sender As Object, e As EventArgs) Handles Me.Load
        Timer1.Start()
    End Sub

End Class
