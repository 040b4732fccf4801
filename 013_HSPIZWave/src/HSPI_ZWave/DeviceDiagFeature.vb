' Starts and polls per-device Z-Wave diagnostic operations (rescan, bad-node removal, connectivity
' test, and light, regular or full optimize) requested by device ref and function name, answering
' with JSON responses. StartDeviceDiagFunction validates the input, resolves the device and its
' network, and dispatches to a Start routine. GetDeviceDiagFunctionStatus is then polled and reads
' the results those routines left in shared HSPI fields. HSPI.ConfigDeviceFunction works as a
' single busy flag: StartNewDevFunction sets it, the Start routines refuse to run unless it is
' Nada, and ResetDevFunction returns it to Nada and drops the rescan and removal objects once an
' operation or a status poll reaches an end state. FunctionMessage and FunctionMessageNodeID hold
' the last result text and the node it belongs to, so status calls can tell when a run on another
' device has overwritten them.
Imports Newtonsoft.Json
Imports System.Threading.Tasks

Namespace HSPI_ZWave
Module DeviceDiagFeature

	''' <summary>
	''' Returns as soon as the operation is launched or refused. An empty response text means it was
	''' started or queued, and any other text is the reason it was not. Both arguments arrive as
	''' strings, so conversion failures become error responses rather than exceptions thrown to the
	''' caller.
	''' </summary>
	Friend Function StartDeviceDiagFunction(deviceFunc As String, ref As String) As Classes_JsonResponse.JsonResponse
		If String.IsNullOrWhiteSpace(ref) Then Return New Classes_JsonResponse.JsonResponse("Invalid device ref")
		If String.IsNullOrWhiteSpace(deviceFunc) Then Return New Classes_JsonResponse.JsonResponse("Invalid device function ID")

		Try
			' get the device
			Dim zd As clsZWaveDevice = DM.Device_Get(Convert.ToInt32(ref))
			If zd Is Nothing Then
				Return New Classes_JsonResponse.JsonResponse($"Cannot find device with ref {ref}")
			End If

			' get the network
			Dim zNet As clsZWNetwork_V3dot0
			Try
				' Any failure resolving the network from the device's HomeID is reported as not
				' found, and the exception text is discarded.
				zNet = DM.Network_Get_30(zd.HomeID)
			Catch ex As Exception
				Return New Classes_JsonResponse.JsonResponse($"Cannot find network for device with ref {ref}")
			End Try

			Dim devFunction As HSPI.eConfigDeviceFunction ' get the requested action
			Try
				' Enum.Parse here is case-sensitive and also accepts a numeric string, so "99" can
				' parse to a value with no named member and fall through to Case Else.
				devFunction = CType([Enum].Parse(GetType(HSPI.eConfigDeviceFunction), deviceFunc), HSPI.eConfigDeviceFunction)
			Catch ex As Exception
				Return New Classes_JsonResponse.JsonResponse($"Invalid device function ID {deviceFunc}")
			End Try

			' Each branch has its own Try so the logged text names the operation that threw. The
			' same text is also kept in the shared ConfigDeviceMessage.
			Select Case devFunction
				Case HSPI.eConfigDeviceFunction.Rescan
					Try
						Return StartRescan(zNet, zd)
					Catch ex As Exception
						Dim strOut As String = "Exception in Z-Wave ConfigDevicePost(Rescan): " & ex.Message
						Util.LogError(strOut, Nothing, "")
						HSPI.ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Rescan): " & ex.Message
						Return New Classes_JsonResponse.JsonResponse(HSPI.ConfigDeviceMessage)
					End Try
				Case HSPI.eConfigDeviceFunction.Remove
					Try
						Return StartRemoveBadNode(zd)
					Catch ex As Exception
						Dim strOut As String = "Exception in Z-Wave ConfigDevicePost(Remove Node): " & ex.Message
						Util.LogError(strOut, Nothing, "")
						HSPI.ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Remove Node): " & ex.Message
						Return New Classes_JsonResponse.JsonResponse(HSPI.ConfigDeviceMessage)
					End Try
				Case HSPI.eConfigDeviceFunction.Optimize_Light
					Try
						' Optimize_Light maps to the connectivity test only, a single no-operation
						' frame, not a route optimization.
						Return StartTestConnectivity(zd)
					Catch ex As Exception
						Dim strOut As String = "Exception in Z-Wave ConfigDevicePost(Light Optimize): " & ex.Message
						Util.LogError(strOut, Nothing, "")
						HSPI.ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Light Optimize): " & ex.Message
						Return New Classes_JsonResponse.JsonResponse(HSPI.ConfigDeviceMessage)
					End Try

				Case HSPI.eConfigDeviceFunction.Optimize_Regular, HSPI.eConfigDeviceFunction.Optimize_Full
					Try
						' Regular and Full share one routine, and the flag is True only for
						' Optimize_Full.
						Return StartOptimize(zd, devFunction = HSPI.eConfigDeviceFunction.Optimize_Full)
					Catch ex As Exception
						Dim strOut As String = "Exception in Z-Wave ConfigDevicePost(Optimize): " & ex.Message
						Util.LogError(strOut, Nothing, "")
						HSPI.ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(Optimize): " & ex.Message
						Return New Classes_JsonResponse.JsonResponse(HSPI.ConfigDeviceMessage)
					End Try
				Case Else
					Return New Classes_JsonResponse.JsonResponse("Invalid action type")
			End Select

		Catch ex As Exception
			' Reached by failures outside the per-branch handlers, for example a bad ref
			' conversion or a device lookup error.
			Dim strOut As String = "Exception in Z-Wave ConfigDevicePost(End Catch-All): " & ex.Message
			Util.LogError(strOut, Nothing, "")
			HSPI.ConfigDeviceMessage = "Exception in Z-Wave ConfigDevicePost(End Catch-All): " & ex.Message
			Return New Classes_JsonResponse.JsonResponse(HSPI.ConfigDeviceMessage)
		End Try

	End Function

	''' <summary>
	''' Refuses when another device function is active or a rescan object still exists, so at most
	''' one rescan is tracked. Otherwise it either queues a full sync for a sleeping node or starts
	''' a clsRescanObject whose progress GetRescanStatus reads.
	''' </summary>
	Private Function StartRescan(zNet As clsZWNetwork_V3dot0, zdFunction As clsZWaveDevice) As Classes_JsonResponse.JsonResponse

		If zdFunction Is Nothing Then
			' Cannot rescan nothing
			Return New Classes_JsonResponse.JsonResponse("Cannot rescan a node of nothing.  Please try again.")
		ElseIf HSPI.ConfigDeviceFunction <> HSPI.eConfigDeviceFunction.Nada Then
			' Cannot rescan because we are already doing something
			Return New Classes_JsonResponse.JsonResponse("Cannot start device rescan because a device function is already in progress")
		ElseIf HSPI.RescanObject IsNot Nothing Then
			Return New Classes_JsonResponse.JsonResponse("Cannot start device rescan because a rescan is already in progress")
		Else

			' Determine if this device is awake (if it has a listener bit)
			If (Not zNet.gZWave.IsListener(zdFunction) AndAlso Not zdFunction.API(Nothing).App.NO_OPERATION_NO_OPERATION_SET(zdFunction.Node_ID, True)) Then

				' In this queued path RescanObject stays Nothing, so the first status poll answers
				' "Rescan is not running" and resets the busy flag.
				StartNewDevFunction(HSPI.eConfigDeviceFunction.Rescan)

				' Device is a sleeping node.  Queue its wakeup process.
				Dim qi As New clsWakeUp_Queue_Item()
				qi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.FULL_SYNC
				' The wake-up queue is created on first use, and the FULL_SYNC item is added to it
				' for the node's next wake-up.
				If zdFunction.ZWRoot.WakeUp_CQ Is Nothing Then zdFunction.ZWRoot.WakeUp_CQ = New Queue()
				zdFunction.ZWRoot.WakeUp_CQ.Enqueue(qi)  ' queue the manual request

				HSPI.FunctionMessage = Util.DeviceName(zdFunction) & " did not respond, the Rescan operation has been queued for the next time the device wakes up."
				' Records which node the message belongs to, so status calls can match it against
				' the polled device.
				HSPI.FunctionMessageNodeID = zdFunction.Node_ID
				Return New Classes_JsonResponse.JsonResponse("")
			Else

				StartNewDevFunction(HSPI.eConfigDeviceFunction.Rescan)
				' Clearing the start time lets the first status poll that sees the rescan running
				' stamp it, so elapsed time is measured from that poll.
				HSPI.RescanStarted = Nothing
				' The rescan object is stored on HSPI before Start, so status polls and the
				' duplicate-rescan check above can see it.
				HSPI.RescanObject = New clsRescanObject(zdFunction.API(Nothing).MyNetwork(), zdFunction)
				HSPI.RescanObject.Start()

				Return New Classes_JsonResponse.JsonResponse("")
			End If
		End If
	End Function

	''' <summary>
	''' Removes a node only after it fails the connectivity test, then starts the failed-node
	''' removal if the node did not acknowledge. The empty response returns immediately, and both
	''' stages are followed by polling GetDeviceDiagFunctionStatus with Remove.
	''' </summary>
	Private Function StartRemoveBadNode(zdFunction As clsZWaveDevice) As Classes_JsonResponse.JsonResponse
		If zdFunction Is Nothing Then
			Return New Classes_JsonResponse.JsonResponse("Cannot remove a node of nothing.  Please try again.")
		End If

		If HSPI.ConfigDeviceFunction <> HSPI.eConfigDeviceFunction.Nada Then Return New Classes_JsonResponse.JsonResponse("Cannot start device removal because a device function is already in progress")
		' A leftover removal object also blocks a new start. ResetDevFunction is what clears it,
		' once a status poll sees the removal end.
		If HSPI.RemoveFailedNodeObject IsNot Nothing Then Return New Classes_JsonResponse.JsonResponse("Function already in progress.  Please try again.")

		' The task from TestDeviceConnectivityAsync holds no Await, so the test has already run on
		' this thread when ContinueWith is reached. The continuation skips removal when the test succeeded.
		TestDeviceConnectivityAsync(zdFunction, False) _
		.ContinueWith(Function(task)
										' Returns a completed task instead of removing when the
										' node answered, so an acknowledged no-operation frame
										' leaves the node in place.
										If HSPI.IsTestConnectivitySuccessful Then Return System.Threading.Tasks.Task.FromResult(0)
										' The continuation returns the removal task itself.
										' Nothing awaits it here, so removal errors do not reach
										' this method's caller.
										Return StartRemoveNodeAsync(zdFunction)
									End Function)

		Return New Classes_JsonResponse.JsonResponse("")
	End Function
	''' <summary>
	''' The test holds no Await, so by the time the empty response returns, the result is already in
	''' FunctionMessage and IsTestConnectivitySuccessful.
	''' </summary>
	Private Function StartTestConnectivity(zdFunction As clsZWaveDevice) As Classes_JsonResponse.JsonResponse
		If zdFunction Is Nothing Then Return New Classes_JsonResponse.JsonResponse("Cannot test node connectivity on a null device.  Please try again.")

		If HSPI.ConfigDeviceFunction <> HSPI.eConfigDeviceFunction.Nada Then Return New Classes_JsonResponse.JsonResponse("Cannot test node connectivity because a device function is already in progress")

		TestDeviceConnectivityAsync(zdFunction, False)
		Return New Classes_JsonResponse.JsonResponse("")
	End Function

	''' <summary>
	''' OptimizeDeviceAsync holds no Await, so Optimize_Node has run before this returns. Its
	''' outcome is read back through status polling.
	''' </summary>
	Private Function StartOptimize(zdFunction As clsZWaveDevice, full As Boolean) As Classes_JsonResponse.JsonResponse
		If zdFunction Is Nothing Then Return New Classes_JsonResponse.JsonResponse("Cannot start node optimization on a null device.  Please try again.")

		If HSPI.ConfigDeviceFunction <> HSPI.eConfigDeviceFunction.Nada Then Return New Classes_JsonResponse.JsonResponse("Cannot start node optimization because a device function is already in progress")

		OptimizeDeviceAsync(zdFunction, full)
		Return New Classes_JsonResponse.JsonResponse("")
	End Function

	''' <summary>
	''' Polled after a start call. It parses the function before looking up the device because a
	''' Remove status must still be answered after the removed device's ref no longer resolves. Each
	''' answer carries a message and two flags: the second is True while work continues, and the
	''' third carries the stored success result.
	''' </summary>
	Friend Function GetDeviceDiagFunctionStatus(deviceFunc As String, ref As String) As Classes_JsonResponse.JsonResponseStatus
		If String.IsNullOrWhiteSpace(ref) Then Return New Classes_JsonResponse.JsonResponseStatus("Invalid device ref", False, False)
		If String.IsNullOrWhiteSpace(deviceFunc) Then Return New Classes_JsonResponse.JsonResponseStatus("Invalid device function ID", False, False)

		Try

			Dim devFunction As HSPI.eConfigDeviceFunction ' get the requested action
			Try
				devFunction = CType([Enum].Parse(GetType(HSPI.eConfigDeviceFunction), deviceFunc), HSPI.eConfigDeviceFunction)
			Catch ex As Exception
				Return New Classes_JsonResponse.JsonResponseStatus($"Invalid device function ID {deviceFunc}", False, False)
			End Try

			' get the device
			Dim zd As clsZWaveDevice = DM.Device_Get(Convert.ToInt32(ref))
			If zd Is Nothing Then
				' Some actions go beyond the life of the device
				If devFunction = HSPI.eConfigDeviceFunction.Remove And HSPI.ConfigDeviceFunction = HSPI.eConfigDeviceFunction.Remove Then
					Return GetRemoveBadNodeStatus()
				End If

				Return New Classes_JsonResponse.JsonResponseStatus($"Cannot find device with ref {ref}", False, False)
			End If

			' get the network
			Dim zNet As clsZWNetwork_V3dot0
			Try
				zNet = DM.Network_Get_30(zd.HomeID)
			Catch ex As Exception
				Return New Classes_JsonResponse.JsonResponseStatus($"Cannot find network for device with ref {ref}", False, False)
			End Try

			Select Case devFunction
				Case HSPI.eConfigDeviceFunction.Rescan
					Return GetRescanStatus(zd)
				Case HSPI.eConfigDeviceFunction.Remove
					' Remove occurs twice - one for test connectivity and another for remove failed node
					' Test connectivity runs first with the same status semantics as Optimize Light

					If HSPI.RemoveFailedNodeObject Is Nothing Then
						' Remove failed node has not started
						If HSPI.IsTestConnectivityRunning Then
							Return New Classes_JsonResponse.JsonResponseStatus("Testing node connectivity. Please wait...", True, False)
						Else
							' Remove failed node has not started, test connectivity has completed, but the loaded device is different
							If Not HSPI.FunctionMessageNodeID = zd.Node_ID Then
								Return New Classes_JsonResponse.JsonResponseStatus("A different device was tested which interrupted these test results. Please try again.", False, HSPI.IsTestConnectivitySuccessful)
							Else
								' Remove failed node has not started, test connectivity has completed, and the loaded device is the same
								If HSPI.IsTestConnectivitySuccessful Then
									Return New Classes_JsonResponse.JsonResponseStatus("Node responded to connection tests successfully. Stopping node removal.", False, False)
								Else
									' A failed test means the continuation is starting removal, so
									' the answer stays running until the removal object appears.
									Return New Classes_JsonResponse.JsonResponseStatus("Node test complete. Removing bad node. Please wait...", True, False)
								End If
							End If
						End If
					Else
						Return GetRemoveBadNodeStatus()
					End If

				Case HSPI.eConfigDeviceFunction.Optimize_Light
					If HSPI.IsTestConnectivityRunning Then
						Return New Classes_JsonResponse.JsonResponseStatus("Testing node connectivity. Please wait...", True, False)
					Else
						' Test connectivity has completed, but the loaded device is different
						If Not HSPI.FunctionMessageNodeID = zd.Node_ID Then
							Return New Classes_JsonResponse.JsonResponseStatus("A different device was tested which interrupted these test results. Please try again.", False, HSPI.IsTestConnectivitySuccessful)
						Else
							' Test connectivity has completed, and the loaded device is the same

							Return New Classes_JsonResponse.JsonResponseStatus(HSPI.FunctionMessage, False, HSPI.IsTestConnectivitySuccessful)
						End If
					End If

				Case HSPI.eConfigDeviceFunction.Optimize_Regular, HSPI.eConfigDeviceFunction.Optimize_Full
					' Mirrors the Optimize_Light logic, using the optimize running and success
					' flags that OptimizeDeviceAsync sets.
					If HSPI.IsOptimizeRunning Then
						Return New Classes_JsonResponse.JsonResponseStatus("Optimizing node. Please wait...", True, False)
					Else
						If Not HSPI.FunctionMessageNodeID = zd.Node_ID Then
							Return New Classes_JsonResponse.JsonResponseStatus("A different device was optimized which interrupted these results. Please try again.", False, HSPI.IsOptimizeSuccessful)
						Else
							Return New Classes_JsonResponse.JsonResponseStatus(HSPI.FunctionMessage, False, HSPI.IsOptimizeSuccessful)
						End If
					End If
				Case Else
					Return New Classes_JsonResponse.JsonResponseStatus("Invalid action type", False, False)
			End Select

		Catch ex As Exception
			Dim strOut As String = "Exception in Z-Wave ConfigDevicePost(End Catch-All): " & ex.Message
			Util.LogError(strOut, Nothing, "")
			Return New Classes_JsonResponse.JsonResponseStatus("Exception in Z-Wave ConfigDevicePost(End Catch-All): " & ex.Message, False, False)
		End Try
	End Function

	''' <summary>
	''' Clears the busy flag and drops the rescan and removal objects without calling into them.
	''' IsTestConnectivityRunning and IsOptimizeRunning are left as they are.
	''' </summary>
	Friend Function CancelDeviceDiagFunction() As Classes_JsonResponse.JsonResponse
		ResetDevFunction()
		Return New Classes_JsonResponse.JsonResponse("Nothing done")
	End Function

	''' <summary>
	''' Translates the rescan object's status into a response. Every finished, failed or not-started
	''' state calls ResetDevFunction, so the next poll finds no object and answers "Rescan is not
	''' running".
	''' </summary>
	Private Function GetRescanStatus(zdFunction As clsZWaveDevice) As Classes_JsonResponse.JsonResponseStatus
		Dim response As Classes_JsonResponse.JsonResponseStatus = New Classes_JsonResponse.JsonResponseStatus()
		If HSPI.RescanObject Is Nothing Then
			' Rescan is complete
			response.Response = "Rescan is not running"
			response.IsRunning = False
			response.Success = False
			ResetDevFunction()
		Else
			If HSPI.RescanObject.Status = clsRescanObject.eStatus.Finished_Error Then
				' error in our rescan
				response.Response = "Rescan Failed"
				response.IsRunning = False
				response.Success = False
				ResetDevFunction()
			ElseIf HSPI.RescanObject.Status = clsRescanObject.eStatus.Finished_OK Then
				' rescan finished and OK
				response.Log = "Rescan of " & Util.DeviceName(zdFunction.dvRef) & " finished.Check the log for warnings or errors."
				response.IsRunning = False
				response.Success = True
				ResetDevFunction()
			ElseIf HSPI.RescanObject.Status = clsRescanObject.eStatus.Not_Started Then
				' Rescan isn't happening?
				response.Response = "Rescan Did Not Start Successfully - Please Try Again"
				response.IsRunning = False
				response.Success = False
				ResetDevFunction()
			Else
				' Rescan is still progressing
				If HSPI.RescanStarted = Nothing Then
					HSPI.RescanStarted = Now
					response.Log = "Rescan Started"
					response.IsRunning = True
					response.Success = False
				Else
					response.Log = "Rescan in Progress (" & _
																		Util.FormatTimeSpan(Now.Subtract(HSPI.RescanStarted), True, True, False) & ")..."
					response.IsRunning = True
					response.Success = False
				End If
			End If
		End If
		Return response
	End Function

	''' <summary>
	''' Reads HSPI.RemoveFailedNodeObject without a null check. Callers reach it when
	''' ConfigDeviceFunction is Remove or when the object is present.
	''' </summary>
	Private Function GetRemoveBadNodeStatus() As Classes_JsonResponse.JsonResponseStatus
		Dim response As Classes_JsonResponse.JsonResponseStatus = New Classes_JsonResponse.JsonResponseStatus()
		If HSPI.RemoveFailedNodeObject.Error_Abort Or HSPI.RemoveFailedNodeObject.Complete Then
			' Remove Failed Node is finished, one way or another

			Dim iCount As Integer
			' Counts successful attempts. When all were attempted it is iTotal - iFail, so 3 total
			' with 1 failed gives 2. Otherwise it is iAttempted - iFail clamped at zero, so 2
			' attempted with 3 failures gives 0.
			If (HSPI.RemoveFailedNodeObject.iAttempted = HSPI.RemoveFailedNodeObject.iTotal) Then
				iCount = HSPI.RemoveFailedNodeObject.iTotal - _
						HSPI.RemoveFailedNodeObject.iFail
			Else
				iCount = HSPI.RemoveFailedNodeObject.iAttempted - _
									HSPI.RemoveFailedNodeObject.iFail
				If iCount < 0 Then iCount = 0
			End If

			If HSPI.RemoveFailedNodeObject.Error_Abort Then
				' Aborted due to error
				response.Response = HSPI.RemoveFailedNodeObject.Status
				response.IsRunning = False
				response.Success = False
				ResetDevFunction()
			ElseIf HSPI.RemoveFailedNodeObject.Complete Then
				' Completed OK
				response.Response = HSPI.RemoveFailedNodeObject.Status
				response.Log = HSPI.RemoveFailedNodeObject.Status
				response.IsRunning = False
				' A completed run counts as success only when at least one attempt did not fail.
				response.Success = iCount > 0
				ResetDevFunction()
			End If
		Else
			' don't log here, it would be a continuous lost of the same
			' message while the operation progresses.
			response.Response = HSPI.RemoveFailedNodeObject.Status
			response.IsRunning = True
			response.Success = False
			' Copies StatusHistory into a new list, so the log is built from a snapshot rather
			' than by enumerating the removal object's own collection while it may change.
			Dim cloneQueue As List(Of String) = New List(Of String)(HSPI.RemoveFailedNodeObject.StatusHistory)
			Dim strErr As Text.StringBuilder = New Text.StringBuilder()
			For Each sLine As String In cloneQueue
				strErr.AppendLine(sLine)
			Next
			response.Log = strErr.ToString
		End If
		Return response
	End Function

	''' <summary>
	''' Clears both message fields and marks devFunc as the active function. The Start routines rely
	''' on this flag being non-Nada to refuse overlapping requests.
	''' </summary>
	Private Sub StartNewDevFunction(devFunc As HSPI.eConfigDeviceFunction)
		HSPI.ConfigDeviceMessage = ""
		HSPI.FunctionMessage = ""
		HSPI.ConfigDeviceFunction = devFunc
	End Sub

	''' <summary>
	''' Returns to the idle state. Dropping the two objects also re-enables StartRescan and
	''' StartRemoveBadNode, which check them.
	''' </summary>
	Private Sub ResetDevFunction()
		HSPI.ConfigDeviceFunction = HSPI.eConfigDeviceFunction.Nada
		HSPI.RemoveFailedNodeObject = Nothing
		HSPI.RescanObject = Nothing
	End Sub

	Private Function StartAudit() As Classes_JsonResponse.JsonResponse
		Return New Classes_JsonResponse.JsonResponse("Not implemented yet")
	End Function

	Private Function StartReplaceNode() As Classes_JsonResponse.JsonResponse
		Return New Classes_JsonResponse.JsonResponse("Not implemented yet")
	End Function

	Private Function StartFindBest() As Classes_JsonResponse.JsonResponse
		Return New Classes_JsonResponse.JsonResponse("Not implemented yet")
	End Function

	Private Function StartFirmwareUpdate() As Classes_JsonResponse.JsonResponse
		Return New Classes_JsonResponse.JsonResponse("Not implemented yet")
	End Function

	''' <summary>
	''' Holds no Await, so the removal request runs synchronously inside the ContinueWith
	''' continuation. The busy flag is set to Remove first, so a status poll for the removed
	''' device's ref is routed to GetRemoveBadNodeStatus.
	''' </summary>
	Private Async Function StartRemoveNodeAsync(zdFunction As clsZWaveDevice) As Task

		StartNewDevFunction(HSPI.eConfigDeviceFunction.Remove)
		HSPI.RemoveFailedNodeObject = New RFNSObject(zdFunction.API(Nothing).MyNetwork(), Nothing)
		HSPI.RemoveFailedNodeObject.RemoveFailedNode(zdFunction.Node_ID)
	End Function

#Region "Function impl"
	''' <summary>
	''' Sends one no-operation frame that asks for acknowledgement and records the outcome in shared
	''' fields. IsTestConnectivityRunning is cleared only at the end, after FunctionMessage is
	''' final, so a poll that sees it False reads the finished message.
	''' </summary>
	Private Async Function TestDeviceConnectivityAsync(zdFunction As clsZWaveDevice, Optional fromRemove As Boolean = False) As Task
		HSPI.IsTestConnectivityRunning = True
		HSPI.IsTestConnectivitySuccessful = False
		HSPI.FunctionMessage = ""

		' For the length of the test the busy flag reads Optimize_Light, even when
		' StartRemoveBadNode started the test.
		StartNewDevFunction(HSPI.eConfigDeviceFunction.Optimize_Light)
		HSPI.FunctionMessageNodeID = zdFunction.Node_ID

		Dim testResults As Boolean = False
		Try
			' An exception leaves testResults False, so it is reported the same way as an
			' unacknowledged frame.
			testResults = zdFunction.API(Nothing).App.NO_OPERATION_NO_OPERATION_SET(zdFunction.Node_ID, True)
		Catch ex As Exception
			Util.LogDebug("Error while testing connectivity", Nothing, "")
			Util.LogDebug(ex.Message, Nothing, "")
		End Try

		If testResults Then
			HSPI.FunctionMessage = $"Successfully sent a frame to node {zdFunction.Node_ID.ToString} ({Util.DeviceName(zdFunction)}) which was acknowledged."
			HSPI.IsTestConnectivitySuccessful = True
		Else
			HSPI.FunctionMessage = $"Failed to reach node {zdFunction.Node_ID.ToString} ({Util.DeviceName(zdFunction)})"
		End If

		' Only a caller that passes fromRemove True keeps the busy flag set afterwards.
		If Not fromRemove Then
			ResetDevFunction()
		End If

		HSPI.IsTestConnectivityRunning = False
	End Function

	''' <summary>
	''' Runs Optimize_Node and turns its return code into FunctionMessage and IsOptimizeSuccessful.
	''' IsOptimizeRunning goes False last, after ResetDevFunction, so status polls see the final
	''' message.
	''' </summary>
	Private Async Function OptimizeDeviceAsync(zdFunction As clsZWaveDevice, full As Boolean) As Task
		HSPI.IsOptimizeRunning = True
		HSPI.IsOptimizeSuccessful = False

		StartNewDevFunction(If(full, HSPI.eConfigDeviceFunction.Optimize_Full, HSPI.eConfigDeviceFunction.Optimize_Regular))
		HSPI.FunctionMessage = ""
		HSPI.FunctionMessageNodeID = zdFunction.Node_ID

		' Derived from the flag set just above: full True gives Optimize_Full and lightOptimize
		' False, while Regular gives True.
		Dim lightOptimize As Boolean = (HSPI.ConfigDeviceFunction <> HSPI.eConfigDeviceFunction.Optimize_Full)
		' Stays Unknown if Optimize_Node throws, which falls to Case Else and reports an unknown
		' error.
		Dim iRet As ZW_ConstantsEnums.RNNU_ARR_Returns = ZW_ConstantsEnums.RNNU_ARR_Returns.Unknown
		Try
			iRet = zdFunction.API(Nothing).Optimize_Node(zdFunction.Node_ID, lightOptimize, False, True, False)
		Catch ex As Exception
			Util.LogDebug("Error while optimizing node", Nothing, "")
			Util.LogDebug(ex.Message, Nothing, "")
		End Try
		Select Case iRet
			Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Cannot_Reach
				HSPI.FunctionMessage = "Optimization not executed, cannot reach node."
			' Successful and every code whose name begins RNNU_Success are treated as success,
			' whatever follows in the name.
			Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_Not_Applicable
				HSPI.FunctionMessage = "Optimization succeeded"
				HSPI.IsOptimizeSuccessful = True
			Case ZW_ConstantsEnums.RNNU_ARR_Returns.Controller_No_Function
				HSPI.FunctionMessage = "Not attempted on a controller."
			Case ZW_ConstantsEnums.RNNU_ARR_Returns.Invalid_Environment
				HSPI.FunctionMessage = "Not attempted due to an environment error."
			Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done
				HSPI.FunctionMessage = "Optimize encountered an error, device may not be communicating."
			Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_NoStart_ARR_Not_Done
				HSPI.FunctionMessage = "Optimize was not started, device may not be communicating."
			Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_Error
				HSPI.FunctionMessage = "Optimization succeeded"
				HSPI.IsOptimizeSuccessful = True
			Case ZW_ConstantsEnums.RNNU_ARR_Returns.Successful, ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_NoRoute, ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_Not_Done
				HSPI.FunctionMessage = "Optimization succeeded"
				HSPI.IsOptimizeSuccessful = True
			Case Else
				HSPI.FunctionMessage = "Failed due to an unknown error."
		End Select
		' Clears the busy flag after every outcome, so a new operation can start once this one has
		' finished.
		ResetDevFunction()

		HSPI.IsOptimizeRunning = False
	End Function
#End Region

End Module
End Namespace
