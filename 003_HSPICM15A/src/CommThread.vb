' Moves outgoing X10 commands onto one background thread. SendCommand only packs its arguments
' into a TransmitQitem and puts it on a synchronized queue, so callers never wait on the socket.
' Comm, started by Init, creates its own CM15A, which connects and starts the receive thread. It
' then polls the queue about every millisecond and passes one item per pass to exec, in arrival
' order. Halt sets StopRequested and joins the thread.
Imports HomeSeerAPI
Imports System.Threading
Imports HSPI_CM15A.Classes

Public Class CommThread
#Region "declarations and init"
    Dim RThread As Thread
    Dim TransmitQ As Queue = Queue.Synchronized(New Queue)
    Dim StopRequested As Boolean

    Public Sub New()
        Init()
    End Sub

    Public Sub Init()
        StopRequested = False
        RThread = New Threading.Thread(AddressOf Comm)
        RThread.Start()
    End Sub

#End Region

    Sub SendCommand(ByVal HouseCode As String, ByVal DeviceCode As String, ByVal Command As Integer, ByVal Value As Integer, Optional ByVal data1 As Integer = 0, Optional ByVal data2 As Integer = 0)
        Dim TQItem As New TransmitQitem

        Try
            TQItem.HouseCode = HouseCode
            TQItem.DeviceCode = DeviceCode
            TQItem.Command = Command
            TQItem.Value = Value
            TQItem.data1 = data1
            TQItem.data2 = data2

            TransmitQ.Enqueue(TQItem)
        Catch ex As Exception
            Log("Error in SendCMD: " & ex.Message, LogLevel.Normal)
        End Try
    End Sub

    Private Sub Comm()
        Dim CM15A As New CM15A

        Do
            Try
                Thread.Sleep(1)

                If TransmitQ.Count > 0 Then
                    Dim TQItem As TransmitQitem = CType(TransmitQ.Dequeue, TransmitQitem)
                    CM15A.exec(TQItem.HouseCode, TQItem.DeviceCode, TQItem.Command, TQItem.Value, TQItem.data1, TQItem.data2)
                End If
            Catch ex As Exception
                Log(String.Format(ErrMessage, System.Reflection.MethodBase.GetCurrentMethod()) & " " & ex.ToString(), LogLevel.Err)
            End Try
        Loop Until StopRequested
    End Sub

    Public Sub Halt()
        StopRequested = True
        ' Join waits for the exec in progress to finish; items still queued are not sent.
        If RThread IsNot Nothing Then RThread.Join()
        RThread = Nothing
    End Sub
End Class
