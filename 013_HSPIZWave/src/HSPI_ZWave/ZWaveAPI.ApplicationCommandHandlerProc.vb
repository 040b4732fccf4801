' Runs the worker loop that takes received packets off ACH_Queue one at a time, strips their
' encapsulation into a fresh ReceiveFlags, and hands the result to ApplicationCommandHandler_Real.
' When the queue is empty it waits on ACH_MRE for up to 200 ms, so setting that event wakes it
' early.
Option Strict Off
Option Explicit On

Imports System.Xml.XPath
Imports HomeSeerAPI
Imports Scheduler
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.SQLite

Namespace HSPI_ZWave
Partial Friend Class ZWaveAPI

    Private Sub ApplicationCommandHandler_Proc()
        Dim packet() As Byte = Nothing
        Dim lFlags As ReceiveFlags = Nothing
        Dim newbuffer() As Byte = Nothing
        Try

            Util.ManagedThreadAdd(ACH_Thread)
            Do While True
                'Wait until there is something in the command queue or ACH_MRE is signaled
                If Not ACH_Queue Is Nothing AndAlso ACH_Queue.Count > 0 Then
                    ' A failed dequeue jumps to SkipBAH, skipping the wait so the loop retries at
                    ' once.
                    Try
                        'Get the packet off the top of the queue
                        If Not ACH_Queue.TryDequeue(packet) Then GoTo SkipBAH
                    Catch ex As Exception
                        packet = Nothing
                    End Try
                    If Not packet Is Nothing Then
                        Try
                            newbuffer = Nothing
                            ' Each packet gets new flags, so no flags carry over from the previous
                            ' packet.
                            lFlags = New ReceiveFlags
                            newbuffer = ApplicationCommandHandler_SetReceiveEncapsulations(packet, lFlags)
                            If Not newbuffer Is Nothing Then
                                ' Buffers of five bytes or fewer are dropped without logging.
                                If newbuffer.Length > 5 Then
                                    ApplicationCommandHandler_Real(newbuffer, lFlags)
                                End If
                            End If
                        Catch ex As Exception
                            ' A bad packet is only logged, and the loop goes on.
                            If gDebugLog Then Util.LogDebug(gFriendlyName & ": Exception handling received packet in Application Command Handler PROC=" & ex.Message, Nothing, "")
                        End Try
                    End If
                End If
                If ACH_MRE Is Nothing Then ACH_MRE = New ManualResetEvent(False)
                If ACH_Queue.Count = 0 Then
                    ' Resetting before the wait stops an old signal from ending it at once.
                    ACH_MRE.Reset()
                    ACH_MRE.WaitOne(200)
                End If
SkipBAH:
            Loop


        Catch ex As ThreadAbortException
        Catch ex As Exception
            ' A thread abort ends the loop silently, and any other exception ends it after
            ' logging.
            If gDebugLog Then Util.LogDebug(gFriendlyName & ": Exception in Application Command Handler PROC=" & ex.Message, Nothing, "")
        End Try
    End Sub


End Class
End Namespace
