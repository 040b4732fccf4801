' Spaces out PUT commands to one bridge. EnQueue adds a command to a concurrent queue and signals
' an auto-reset event. A worker thread started in the constructor drains the queue, starts each
' send on its own thread without waiting for it, then sleeps for a gap chosen by command type. The
' worker stops when it sees EndAllThreads at the top of its loop, when disposed is set before it
' waits, or on any exception. Dispose sets the flag and signals the event so a waiting worker
' wakes and exits.
Imports System.Collections.Concurrent
Imports System.Threading
Imports Newtonsoft.Json

Class BridgeCommander
	Implements IDisposable

	Public Command As New CommandQueuePUT
	Private CommandQueue As New ConcurrentQueue(Of CommandQueuePUT)
	Private _resetevent As New AutoResetEvent(False)
	Private BridgeSerial As String
	Public Sub New(Value As String)
		BridgeSerial = Value
		Dim Queuing As New Thread(AddressOf HandleCommandQueue)
		Queuing.Start()
	End Sub
#Region "commandQueue"

	Public Sub EnQueue(Command As CommandQueuePUT)
		CommandQueue.Enqueue(Command)
		If (TrSwitchAll.TraceVerbose) Then Log("Queuing new command: type " & Command.type.ToString & " current queue size is " & CommandQueue.Count & " on " & BridgeSerial, LogLevel.Verbose)
		' Once disposed, the event has been disposed too, so signalling is skipped and the command
		' stays in the queue.
		If disposed Then Return
		_resetevent.Set()
	End Sub

	Friend Sub HandleCommandQueue()
		Try
			Dim PerformQueue As Thread
			Dim Stpw As New Stopwatch
			Dim CurInt As Integer
			Dim ChgInt As Integer = 100
			Dim CheckState As Integer = 0
			While True
				' Has the thread ended?
				If EndAllThreads Then Exit While

				If Not CommandQueue.IsEmpty Then
					Do While Not CommandQueue.IsEmpty
						CommandQueue.TryDequeue(Command)
						' Copied into a local so the send thread's lambda keeps this command even
						' after the next dequeue overwrites the shared Command field.
						Dim Sending As CommandQueuePUT = Command
						If (TrSwitchAll.TraceVerbose) Then Log("Dequeue command: type " & Command.type.ToString & " new queue size is " & CommandQueue.Count & " on " & BridgeSerial, LogLevel.Verbose)
						Stpw.Restart()
						CheckState = 0
						ChgInt = 50
						If (TrSwitchAll.TraceVerbose) Then Log("sending command " & Command.url & " to " & BridgeSerial, LogLevel.Verbose)
						Select Case Command.type
							Case LanvalinEnums.ApiSubTypes.Group
								PerformQueue = New Thread(Sub() BridgeApi.SendJsonCommand(Sending.url, Sending.StateSet, "PUT", Nothing))
								ChgInt = 400
							Case LanvalinEnums.ApiSubTypes.Light
								PerformQueue = New Thread(Sub() BridgeApi.SendJsonCommand(Sending.url, Sending.StateSet, "PUT", Nothing))
								If Command.StateSet.on IsNot Nothing Then
									CheckState += 1
								End If
								If Command.StateSet.bri IsNot Nothing Then
									CheckState += 1
								End If
								If Command.StateSet.hue IsNot Nothing OrElse Command.StateSet.sat IsNot Nothing OrElse Command.StateSet.ct IsNot Nothing OrElse Command.StateSet.xy IsNot Nothing Then
									CheckState += 1
								End If
								If Command.StateSet.hue_inc IsNot Nothing OrElse Command.StateSet.sat_inc IsNot Nothing OrElse Command.StateSet.ct_inc IsNot Nothing OrElse Command.StateSet.xy_inc IsNot Nothing OrElse Command.StateSet.bri_inc IsNot Nothing Then
									CheckState += 1
								End If
								' CheckState counts the kinds of change set: on, bri, any colour
								' field, any increment. For example, on plus bri gives 2 and a 100
								' ms gap, while none gives 0 and keeps the 50 ms default.
								If CheckState = 1 Then ChgInt = 55
								If CheckState = 2 Then ChgInt = 100
								If CheckState = 3 Then ChgInt = 125
								If CheckState = 4 Then ChgInt = 200
							Case LanvalinEnums.ApiSubTypes.Scene
								PerformQueue = New Thread(Sub() BridgeApi.SendJsonCommand(Sending.url, Sending.StateSet, "PUT", Nothing))
								ChgInt = 150
							Case LanvalinEnums.ApiSubTypes.Rule
								PerformQueue = New Thread(Sub() BridgeApi.SendJsonCommand(Sending.url, Sending.Rule, "PUT", Nothing))
								ChgInt = 75
							Case Else
								PerformQueue = New Thread(Sub() BridgeApi.SendJsonCommand(Sending.url, Sending.Other, "PUT", Nothing))
								ChgInt = 75
						End Select
						PerformQueue.Start()
						Stpw.Stop()
						CurInt = Stpw.ElapsedMilliseconds
						If (TrSwitchAll.TraceVerbose) Then Log("HandleCommandQueue took " & CurInt, LogLevel.Verbose)
						' CurInt is the time spent dispatching, and subtracting it keeps each gap
						' near ChgInt: 3 ms out of 100 leaves a 97 ms sleep. A slower dispatch
						' sleeps the full gap instead of a negative time.
						If CurInt > ChgInt Then CurInt = 0
						Thread.Sleep(ChgInt - CurInt)
					Loop
				End If

				' Has the thread ended?
				If disposed Then Exit While
				' Blocks until EnQueue or Dispose signals. The event resets itself, and a signal
				' set while the queue was draining makes this return at once.
				_resetevent.WaitOne()

			End While
		Catch ex As Exception
			Log(ex.Message, LogLevel._Error)
			If (TrSwitchAll.TraceVerbose) Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
		End Try
	End Sub
#End Region

#Region "IDisposable Support"
	Protected disposed As Boolean = False

	' Protected implementation of Dispose pattern.
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposed Then
			If disposing Then
				' Free other state (managed objects).
			End If

			' Free your own state (unmanaged objects).
			Me.disposed = True
			' Wakes a waiting worker so it sees disposed and leaves its loop.
			_resetevent.Set()
			_resetevent.Dispose()
		End If
		Me.disposed = True
	End Sub

	' Do not make this method Overridable (virtual in C#).
	' A derived class should not be able to override this method.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region


End Class
