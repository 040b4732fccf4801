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
            ' Relative paths in args resolve against bin\Z-Wave under the current directory.
            pi.WorkingDirectory = System.Environment.CurrentDirectory & "\bin\Z-Wave"

            If wait_for_exit Then
                pi.RedirectStandardOutput = True
                pi.RedirectStandardError = True
            End If

            Dim so As System.IO.StreamReader = Nothing
            Dim se As System.IO.StreamReader = Nothing

            Dim p As Process = Process.Start(pi)

            ' Stdout is read to the end before WaitForExit, so the child cannot block on a full
            ' output pipe.
            output = p.StandardOutput.ReadToEnd

            If wait_for_exit = True Then

                p.WaitForExit()

                'get reference to output streams
                so = p.StandardOutput
                StandardOutput = so.ReadToEnd

                se = p.StandardError
                StandardError = se.ReadToEnd

                Execute = p.ExitCode

                p.Close()

            End If

        Catch ex As Exception
            StandardOutput = ex.Message
        End Try
    End Function


End Class
End Namespace
