' Runs the Sentry check on a repeating timer; Main initializes the Sentry, starts the timer, then
' sleeps forever to keep the process alive.
Imports System.IO
Imports System.Timers
Imports System.Threading
Module Module1
    Private WithEvents CheckTimer As New Timers.Timer
    Dim sn As Sentry

    Public Sub Main()
        CheckTimer.Enabled = False

        sn = New Sentry
        sn.Init()
        ' Converts seconds to milliseconds, e.g. a CheckInterval of 30 gives 30000.
        CheckTimer.Interval = sn.CheckInterval * 1000
        CheckTimer.Enabled = True
        While (1)
            System.Threading.Thread.Sleep(500)
        End While

    End Sub
    Private Sub CheckTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles CheckTimer.Elapsed
        ' Stopping the timer keeps checks from overlapping; Finally restarts it even if the check
        ' throws.
        CheckTimer.Enabled = False
        ' check, then enable timer
        Try
            sn.CheckFromTimer()
        Finally
            CheckTimer.Enabled = True
        End Try

    End Sub
    ''' <summary>
    ''' Returns the path unchanged; CiniFile calls it when INIFile is set.
    ''' </summary>
    Public Function FixPath(ByVal path As String) As String
        Return path

    End Function

End Module
