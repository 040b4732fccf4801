Namespace HSPI_ZWave
Public Class LinuxCommand

    Public StandardOutput As String
    Public StandardError As String


    ''' <summary>
    ''' Returns the exit code only when wait_for_exit is True. Otherwise, or when an exception is
    ''' caught, it returns 0 and the exception message goes to StandardOutput.
    ''' </summary>
    Friend Function Execute(ByVal exe As String, ByVal args As String, ByVal wait_for_exit As Boolean, ByRef output As String) As Integer
        Try


            Dim pi As New System.Diagnostics.ProcessStartInfo(exe, args)
            pi.UseShellExecute = False
            pi.CreateNoWindow = False
            ' Relative paths in args resolve against bin/Z-Wave under the current directory.
            pi.WorkingDirectory = System.IO.Path.Combine(System.Environment.CurrentDirectory, "bin", "Z-Wave")

            If wait_for_exit Then
                pi.RedirectStandardOutput = True
                pi.RedirectStandardError = True
            End If

            Using p As Process = Process.Start(pi)

            If wait_for_exit = True Then

                ' Stdout is read to the end, with stderr drained alongside it, before WaitForExit,
                ' so the child cannot block on a full output pipe.
                Dim errRead As System.Threading.Tasks.Task(Of String) = p.StandardError.ReadToEndAsync()
                output = p.StandardOutput.ReadToEnd

                p.WaitForExit()

                StandardOutput = output
                StandardError = errRead.Result

                Execute = p.ExitCode

                p.Close()

            End If

            End Using

        Catch ex As Exception
            StandardOutput = ex.Message
        End Try
    End Function


End Class
End Namespace
