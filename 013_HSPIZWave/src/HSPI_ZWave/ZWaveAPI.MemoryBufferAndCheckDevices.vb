' Handles controller replies to memory buffer put and get requests, removes plug-in device records
' whose HomeSeer devices no longer exist, and services a node's wake-up by sending the commands
' queued for it. The two memory handlers look up a pending Response_Frame_Object under the
' function and MemID key, fill it from the reply frame and flag it complete so the code waiting on
' that key can read it. The get handler also copies 32 bytes into the shared MemoryBuffer.
' WakeUpNotification throttles notifications per node and can pack queued sends and poll frames
' into combined frames. It then reorders the parent's WakeUp_CQ so polls come last, sends the
' items one at a time through WakeUpNotification_Proc, and ends with a No More Information frame.
Option Strict Off
Option Explicit On

Imports System.Web.Script.Serialization
Imports System.Threading
Imports Scheduler
Imports HomeSeerAPI


Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.CommandClasses


Namespace HSPI_ZWave
	Partial Friend Class ZWaveAPI

		'the key to access this structure is the MemID number returned by MEMORY_PUT_BUFFER when 
		'the RESPONSE is received (the Byte(s) immediately following the function number
		'indicating the FUNC value.)



		Private Sub RR_MEMORY_PUT_BUFFER(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
			' Device Information
			' Z-Wave Chip is returning the memory buffer ID assigned when we sent a Put command
			Try


				' Only a reply for which a Response object was registered under this FUNC and
				' MemID key is handled; any other frame is logged and dropped.
				If Response((ResponseKey(FUNC.MEMORY_PUT_BUFFER, MemID))) Is Nothing Then
					Util.LogDebug(gFriendlyName & ": MEMORY_PUT_BUFFER " & RR.ToString & " received, Response not set - frame NOT processed.")
					Exit Sub
				End If

				' A Request frame is only logged; only a Response frame completes the pending
				' entry.
				If RR = ZW_ControllerConst.RR.Request Then
					If gDebugLog Then Util.LogDebug(gFriendlyName & ": REQUEST: MEMORY_PUT_BUFFER, Frame=" & Debug_Frame(Frame))
				ElseIf RR = ZW_ControllerConst.RR.Response Then
					If gDebugLog Then Util.LogDebug(gFriendlyName & ": RESPONSE: MEMORY_PUT_BUFFER, Frame=" & Debug_Frame(Frame))
					Dim Response_Object As Response_Frame_Object = Response((ResponseKey(FUNC.MEMORY_PUT_BUFFER, MemID)))
					If Response_Object IsNot Nothing Then
						' The frame is stored before Received and Complete are set, and the object
						' is written back under the same key.
						Response_Object.Frame = Frame
						Response_Object.Received = True
						Response_Object.Complete = True
						Response((ResponseKey(FUNC.MEMORY_PUT_BUFFER, MemID))) = Response_Object
						Exit Sub
					End If
				End If

			Catch ex As Exception
				Util.LogError(gFriendlyName & ": Exception processing MEMORY_PUT_BUFFER/" & RR.ToString & "=" & ex.Message)
			End Try
		End Sub

		''' <summary>
		''' Works like RR_MEMORY_PUT_BUFFER, but the reply's data bytes are also copied into
		''' MemoryBuffer before the entry is marked complete.
		''' </summary>
		Private Sub RR_MEMORY_GET_BUFFER(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
			' Device Information
			Try

				If Response((ResponseKey(FUNC.MEMORY_GET_BUFFER, MemID))) Is Nothing Then
					Util.LogDebug(gFriendlyName & ": MEMORY_GET_BUFFER " & RR.ToString & " received, Response not set - frame NOT processed.")
					Exit Sub
				End If

				If RR = ZW_ControllerConst.RR.Request Then
					If gDebugLog Then Util.LogDebug(gFriendlyName & ": REQUEST: MEMORY_GET_BUFFER, Frame=" & Debug_Frame(Frame))
				ElseIf RR = ZW_ControllerConst.RR.Response Then
					If gDebugLog Then Util.LogDebug(gFriendlyName & ": RESPONSE: MEMORY_GET_BUFFER, Frame=" & Debug_Frame(Frame))
					Dim Response_Object As Response_Frame_Object = Response((ResponseKey(FUNC.MEMORY_GET_BUFFER, MemID)))
					If Response_Object IsNot Nothing Then
						Response_Object.Frame = Frame

						Try
							' Copies 32 bytes starting after the first three frame bytes, so the
							' frame needs at least 35 bytes. A shorter frame throws, sets
							' Error_Abort and returns with Received and Complete still unset.
							For I As Integer = 0 To 31
								MemoryBuffer(I) = Frame(I + 3)
							Next
						Catch ex As Exception
							Response_Object.Error_Abort = True
							Exit Sub
						End Try

						Response_Object.Received = True
						Response_Object.Complete = True
						Response((ResponseKey(FUNC.MEMORY_GET_BUFFER, MemID))) = Response_Object

						Exit Sub
					End If
				End If

			Catch ex As Exception
				Util.LogError(gFriendlyName & ": Exception processing MEMORY_GET_BUFFER/" & RR.ToString & "=" & ex.Message)
			End Try
		End Sub

		''' <summary>
		''' Walks the network's device list and, for each entry whose dvRef is no longer a HomeSeer
		''' device, deletes the plug-in data through DM.Device_Delete, logging any failure.
		''' inCheck_Devices blocks re-entry, and each early exit jumps to Done, which clears the
		''' flag. Exceptions raised inside the loop are swallowed.
		''' </summary>
		Friend Sub Check_Devices()
			If inCheck_Devices Then Exit Sub
			inCheck_Devices = True
			If gZWave Is Nothing Then GoTo Done
			If hs Is Nothing Then GoTo Done
			Dim Z As clsZWNetwork_V3dot0 = Nothing
			Try
				' A MyNetwork call that throws is treated the same as having no network.
				Z = MyNetwork()
			Catch ex As Exception
				Z = Nothing
			End Try
			If Z Is Nothing Then GoTo Done
			Dim Devices As List(Of clsZWaveDevice) = Z.MyDevices
			If Devices Is Nothing Then GoTo Done
			If Devices.Count < 1 Then GoTo Done

			Try
				For Each Dev As clsZWaveDevice In Devices
					If Dev Is Nothing Then Continue For
					' dvRef links each plug-in device object to its HomeSeer device; a missing
					' reference means the plug-in data is orphaned.
					If hs.DeviceExistsRef(Dev.dvRef) = False Then

						Util.LogWarning(gFriendlyName & ": HomeSeer device with reference ID " & Dev.dvRef.ToString & " no longer exists - removing corresponding objects from the plug-in data.")

						If DM.Device_Delete(Dev) = False Then
							Util.LogError(gFriendlyName & ": Removal of data corresponding to HomeSeer device with reference ID " & Dev.dvRef.ToString & " FAILED - check the log to see if there are any more details available for the error.")
						End If

					End If
				Next
			Catch ex As Exception

			End Try

Done:
			inCheck_Devices = False
		End Sub

		''' <summary>
		''' WO.zd is the node that woke up. Its parent's WakeUp_CQ supplies the commands sent during
		''' this wake-up.
		''' </summary>
		Friend Sub WakeUpNotification(ByVal WO As ZW_ConstantsEnums.WakeUp_Object)

			Dim cNodeData() As Byte = Nothing
			Dim ProcessNodeData As Boolean = False
			Dim LogErrors As Boolean = True

			' Nothing is done with no devices, no ZWData or an invalid node ID.
			If DM.Device_Count < 1 Then
				Exit Sub
			End If
			If WO.zd Is Nothing Then Exit Sub
			If WO.zd.ZWData Is Nothing Then Exit Sub
			If ZWave_Utils.InvalidNode(WO.zd.Node_ID) Then
				Exit Sub
			End If

			'no more than once every 2 seconds per node...
			If WUN_Time(WO.zd.Node_ID) = Nothing Then
				' Reached when no time has been recorded for this node yet, since Nothing for a
				' Date is its default MinValue.
				WUN_Time(WO.zd.Node_ID) = Date.Now
			Else
				' A repeat notification for the same node within 2000 ms is ignored. For example,
				' one arriving 1.5 s after the previous returns here.
				If Date.Now.Subtract(WUN_Time(WO.zd.Node_ID)).TotalMilliseconds < 2000 Then
					Exit Sub
				End If
			End If
			WUN_Time(WO.zd.Node_ID) = Date.Now

			' LogErrors follows the network's poll-error logging setting and controls most of the
			' info and warning output below.
			If MyNetwork() IsNot Nothing Then LogErrors = MyNetwork.gLogZWPollErrors


			Dim sMSG As String = "Wake-Up Notification Processing for Node " & WO.zd.Node_ID.ToString
			If WO.zd IsNot Nothing Then sMSG &= " (" & Util.DeviceName(WO.zd) & ")"

			' WO.DateTime > Nothing holds only for a timestamp that has been set. A notification
			' more than 2000 ms old is dropped with a warning. Ages above 10000 ms print in
			' seconds, so 12345 ms shows as 12.3 seconds, while 4500 ms shows as 4500 ms.
			If WO.DateTime > Nothing Then
				Dim so_far As Double = Date.Now.Subtract(WO.DateTime).TotalMilliseconds()
				If so_far > 2000 Then
					sMSG &= " ISSUE: Too soon. Last wake-up was "
					If so_far > 10000 Then
						sMSG &= (so_far / 1000).ToString("###0.0") & " seconds ago - EXITING."
					Else
						sMSG &= so_far.ToString("###0") & " ms ago - EXITING."
					End If
					If LogErrors Then Util.LogWarning(gFriendlyName & ": " & sMSG)
					Exit Sub
				End If
			End If

			If LogErrors Then Util.LogInfo(gFriendlyName & ": " & sMSG)


			Try
				'Since the Node is now awake, it should be asked for it's capabilities if they have not been collected yet...
				'This should take the place of the combined capabilities and version request packets created by the ZW.

				If WO.zd.ZWRoot.Classes_Present = False Then
					Util.LogInfo(gFriendlyName & ": Device " & Util.DeviceName(WO.zd) & " (" & WO.zd.Node_ID.ToString & ") is missing Z-Wave Command Class information, Wake-Up Notification is attempting to retrieve it.")
					' A node with no command class data is asked for its node info while it is
					' awake; queue processing carries on after the call.
					App.DS_Get_Protocol_NodeInfo(WO.zd.Node_ID)
				End If

				Dim WQI As clsWakeUp_Queue_Item = Nothing
				Dim ParentDevice As clsZWaveDevice = WO.zd.GetParent
				Dim Child As clsZWaveDevice = Nothing
				Dim HadToSend As Boolean = False
				Dim PollMessage As String = ""

				Dim CrossPoll As Boolean = False
				Dim CrossPollInsert As Boolean = False

				Dim cnt As Integer = 0
				Dim Node_Poll_Devices As New List(Of Integer)
				Dim Crossing_Node_Poll_Devices As New List(Of clsWakeUp_Queue_Item)
				WQI = Nothing

				Try
					If (ParentDevice IsNot Nothing) Then
						If (ParentDevice.ZWData IsNot Nothing) Then
							' POLL_NODE and GENERIC_SEND_BYTES items are counted only when the
							' parent reports class 143. The count is taken from an array copy, so
							' the queue itself is not changed.
							If ParentDevice.ZWRoot.CheckClass(CType(143, Zensys.ZWave.CommandClasses.Types)) Then
								If (ParentDevice.ZWRoot.WakeUp_CQ.Count > 0) Then
									Dim a As Array = ParentDevice.ZWRoot.WakeUp_CQ.ToArray
									For ii As Integer = 0 To a.Length - 1
										WQI = a(ii)
										If WQI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.POLL_NODE Or WQI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES Then cnt += 1
									Next
								End If
							End If
						End If
					End If
					' With two or more such items the queue is drained and repacked. Poll items
					' shrink to unique device refs, generic sends are collected, and every other
					' item type is re-queued in its original order on a fresh queue.
					If cnt > 1 Then
						Node_Poll_Devices = New List(Of Integer)
						Dim GenericSends As New List(Of Byte())
						Crossing_Node_Poll_Devices = New List(Of clsWakeUp_Queue_Item)

						If (ParentDevice IsNot Nothing) Then
							If (ParentDevice.ZWData IsNot Nothing) Then
								If ParentDevice.ZWRoot.CheckClass(CType(143, Zensys.ZWave.CommandClasses.Types)) Then
									If (ParentDevice.ZWRoot.WakeUp_CQ.Count > 0) Then
										Do
											WQI = ParentDevice.ZWRoot.WakeUp_CQ.Dequeue
											If Not (WQI Is Nothing) Then
												If WQI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.POLL_NODE Then
													If Node_Poll_Devices.Contains(WQI.poll_ref) = False Then
														If gDebugLog Then Util.LogDebug("Adding device " & Util.DeviceName(WQI.poll_ref) & " to the list of poll devices for node " & ParentDevice.Node_ID.ToString)
														Node_Poll_Devices.Add(WQI.poll_ref)
													End If
												ElseIf WQI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES Then
													GenericSends.Add(WQI.send_bytes)
												Else
													Crossing_Node_Poll_Devices.Add(WQI) 'add them to this list, not removing them from the queue
												End If
											End If
										Loop Until ParentDevice.ZWRoot.WakeUp_CQ.Count <= 0

										ParentDevice.ZWRoot.WakeUp_CQ = New Queue

										If Crossing_Node_Poll_Devices IsNot Nothing Then
											If Crossing_Node_Poll_Devices.Count > 0 Then

												For Each WQI In Crossing_Node_Poll_Devices
													ParentDevice.ZWRoot.WakeUp_CQ.Enqueue(WQI)
												Next
												Crossing_Node_Poll_Devices.Clear()
											End If
										End If
									End If
								End If
							End If
						End If

						'If there are generic sends and/or poll devices there is a long list. We must place Multi Command Encap's 
						'around them...

						Dim GenSB As New clsWakeUp_Queue_Item
						GenSB.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES

						'add Generic send bytes to the Queue
						Dim data As New List(Of Byte)
						Dim data_length As Integer = 0
						Dim cmd_cnt As Byte = 0

						If GenericSends IsNot Nothing Then
							If GenericSends.Count > 0 Then
								' Each command is stored as a length byte followed by its bytes,
								' so data.Count equals data_length + cmd_cnt. A command is added
								' only if data stays within 42 bytes; otherwise the current batch
								' is flushed first. For example, three 10-byte commands fill 33
								' bytes. A fourth would need 30+3+10+1=44 > 42, so the three go
								' out as one 36-byte frame and the fourth starts a new batch.
								For Each SB As Byte() In GenericSends
									If SB Is Nothing Then Continue For
									If SB.Length < 1 Then Continue For

									'if length of these will exceed the limit then send what it full, start a new one
									If data_length + cmd_cnt + SB.Length + 1 > 42 Then
										' An empty batch is not flushed, so a single command too
										' long for the limit is still packed on its own.
										If cmd_cnt > 0 Then
											' The frame is a 3-byte header of 143, 1 and the
											' command count, followed by the packed data. ReDim to
											' data.Count + 2 gives exactly data.Count + 3
											' elements.
											ReDim GenSB.send_bytes(data.Count + 2)
											GenSB.send_bytes(0) = 143
											GenSB.send_bytes(1) = 1
											GenSB.send_bytes(2) = cmd_cnt
											Array.Copy(data.ToArray, 0, GenSB.send_bytes, 3, data.Count)
											ParentDevice.ZWRoot.WakeUp_CQ.Enqueue(GenSB)
										End If
										cmd_cnt = 0
										data_length = 0
										data.Clear()
										' A new item is created because the flushed one is now
										' held by the queue.
										GenSB = New clsWakeUp_Queue_Item
										GenSB.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
									End If

									data_length += SB.Length
									cmd_cnt += 1
									data.Add(Convert.ToByte(SB.Length))
									For Each dd As Byte In SB
										data.Add(dd)
									Next
								Next
							End If
						End If

						If Node_Poll_Devices IsNot Nothing Then
							If Node_Poll_Devices.Count > 0 Then

								Dim AlreadyDone As New Hashtable ' track the nodes being handled, so if already done it can be skipped.

								Dim DQI As clsZWaveDevice = Nothing
								Dim BS As Byte() = Nothing

								' Each unique device ref becomes a frame from
								' GetAllLevels_GetFrame and is packed into the same running batch
								' as the generic sends. A ref is skipped while polling is
								' suspended, when it is below 1, when it was already seen, or when
								' it yields no device or no frame.
								For Each DevRef As Integer In Node_Poll_Devices

									If gZWave IsNot Nothing Then
										If gZWave.PollingSuspended Then Continue For
									End If

									If DevRef < 1 Then Continue For
									If AlreadyDone.ContainsKey(DevRef) Then
										Continue For
									Else
										AlreadyDone.Add(DevRef, DevRef)
									End If

									DQI = Nothing
									Try
										DQI = DM.Device_Get(DevRef)
									Catch ex As Exception
										DQI = Nothing
									End Try
									If (DQI Is Nothing) Then Continue For

									BS = Nothing
									BS = Me.App.GetAllLevels_GetFrame(DQI)
									If BS Is Nothing Then Continue For
									If BS.Length < 1 Then Continue For
									If gDebugLog Then Util.LogDebug("Frame for " & Util.DeviceName(DQI) & " is " & Debug_Frame(BS))

									'if length of these will exceed the limit then send what it full, start a new one
									If data_length + cmd_cnt + BS.Length + 1 > 42 Then
										If cmd_cnt > 0 Then
											ReDim GenSB.send_bytes(data.Count + 2)
											GenSB.send_bytes(0) = 143
											GenSB.send_bytes(1) = 1
											GenSB.send_bytes(2) = cmd_cnt
											Array.Copy(data.ToArray, 0, GenSB.send_bytes, 3, data.Count)
											ParentDevice.ZWRoot.WakeUp_CQ.Enqueue(GenSB)
										End If
										cmd_cnt = 0
										data_length = 0
										data.Clear()
										GenSB = New clsWakeUp_Queue_Item
										GenSB.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
									End If

									data_length += BS.Length
									cmd_cnt += 1
									data.Add(Convert.ToByte(BS.Length))
									For Each dd As Byte In BS
										data.Add(dd)
									Next

								Next
							End If
						End If


						' The last, partly filled batch is flushed. Packed frames are queued after
						' the re-queued items of other types.
						If cmd_cnt > 0 Then
							If data IsNot Nothing Then
								If data.Count > 0 Then
									ReDim GenSB.send_bytes(data.Count + 2)
									GenSB.send_bytes(0) = 143
									GenSB.send_bytes(1) = 1
									GenSB.send_bytes(2) = cmd_cnt
									Array.Copy(data.ToArray, 0, GenSB.send_bytes, 3, data.Count)
									ParentDevice.ZWRoot.WakeUp_CQ.Enqueue(GenSB)
								End If
							End If
						End If

					End If

					' This second pass runs whether or not packing happened. It drains the queue
					' again, keeps non-poll items in order and collects unique poll refs, then
					' appends those refs as new POLL_NODE items so polls run after every other
					' queued item.
					Node_Poll_Devices = New List(Of Integer)
					Crossing_Node_Poll_Devices = New List(Of clsWakeUp_Queue_Item)

					If (ParentDevice IsNot Nothing) Then
						If (ParentDevice.ZWData IsNot Nothing) Then
							If (ParentDevice.ZWRoot.WakeUp_CQ.Count > 0) Then
								Do
									WQI = ParentDevice.ZWRoot.WakeUp_CQ.Dequeue
									If Not (WQI Is Nothing) Then
										If WQI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.POLL_NODE Then
											If Node_Poll_Devices.Contains(WQI.poll_ref) = False Then
												Node_Poll_Devices.Add(WQI.poll_ref)
											End If
										Else
											Crossing_Node_Poll_Devices.Add(WQI) 'add them to this list, not removing them from the queue
										End If
									End If
								Loop Until ParentDevice.ZWRoot.WakeUp_CQ.Count <= 0
								ParentDevice.ZWRoot.WakeUp_CQ = New Queue
								If Crossing_Node_Poll_Devices IsNot Nothing Then
									If Crossing_Node_Poll_Devices.Count > 0 Then
										For Each WQI In Crossing_Node_Poll_Devices
											ParentDevice.ZWRoot.WakeUp_CQ.Enqueue(WQI)
										Next
										Crossing_Node_Poll_Devices.Clear()
									End If
								End If
							End If
						End If
					End If

					If (ParentDevice IsNot Nothing) Then
						If (ParentDevice.ZWData IsNot Nothing) Then

							If ParentDevice.ZWRoot.WakeUp_CQ Is Nothing Then
								ParentDevice.ZWRoot.WakeUp_CQ = New Queue
							End If

							If (Node_Poll_Devices IsNot Nothing) Then
								If Node_Poll_Devices.Count > 0 Then
									For Each I As Integer In Node_Poll_Devices
										WQI = New clsWakeUp_Queue_Item
										WQI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.POLL_NODE
										WQI.poll_ref = I
										ParentDevice.ZWRoot.WakeUp_CQ.Enqueue(WQI)
									Next
								End If
							End If
						End If
					End If


					Node_Poll_Devices = New List(Of Integer)
					' Items are sent one at a time from the parent's queue. Child is only ever set
					' to ParentDevice here, so a re-queued item goes back on that same queue.
					Do
						'All the commands, and poll device(s) have been queued and potentially rearranged to avoid interaction between poll messages and functional messages...
						Child = Nothing

						'Get any outstanding commands from the WakeUp_CQ
						If ParentDevice IsNot Nothing Then
							If (ParentDevice.ZWData IsNot Nothing) Then
								If (ParentDevice.ZWRoot.WakeUp_CQ IsNot Nothing) Then
									If (ParentDevice.ZWRoot.WakeUp_CQ.Count > 0) Then
										WQI = ParentDevice.ZWRoot.WakeUp_CQ.Dequeue
										If (WQI IsNot Nothing) Then
											Child = ParentDevice
										End If
									End If
								End If
							End If
						End If

						' The loop ends when the queue is empty or there is no parent with ZWData.
						If WQI Is Nothing Then Exit Do
						If Child Is Nothing Then Exit Do 'should never happen, if the object already has been dequeued, it would have dequed from this level, not the parents. 
						'Except GENERIC_BYTES_SEND with Poll, which is going the parent AND the child...

						If WQI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.POLL_NODE Then
							' Polls are dropped while polling is suspended, and each device ref is
							' polled at most once per wake-up.
							If gZWave IsNot Nothing Then
								If gZWave.PollingSuspended Then
									Continue Do
								End If
							End If
							If Node_Poll_Devices Is Nothing Then Node_Poll_Devices = New List(Of Integer)
							If Node_Poll_Devices.Contains(WQI.poll_ref) Then
								Continue Do
							Else
								Node_Poll_Devices.Add(WQI.poll_ref)
							End If
						End If

						' A False result means the item was not sent.
						Dim wun_bRet As Boolean = WakeUpNotification_Proc(WQI, Child, LogErrors)

						If wun_bRet = False Then
							'Failure Processing 
							'Queue Item Failed To Send - figure who to hold it for...
							If Not (Child Is Nothing) Then
								If Not (WQI Is Nothing) Then
									Try
										' A failed item goes back at the end of the queue unless
										' more than 5 items are already waiting, in which case it
										' is dropped. Either way the loop stops, and the remaining
										' items stay queued for the next wake-up.
										If Child.ZWRoot.WakeUp_CQ.Count > 5 Then
											Util.LogWarning("Not all queued commands could be sent to " & Util.DeviceName(Child) & " and there are already " & Child.ZWRoot.WakeUp_CQ.Count.ToString & " commands in the queue. Failed commands will NOT be re-queued for processing later.")
										Else
											If LogErrors Then
												Util.LogWarning("Queued command " & Util.Wakeup_Command_Name(WQI) & " failed for " & Util.DeviceName(Child) & " and is being re-queued for the next wake-up interval.")
											End If
											Child.ZWRoot.WakeUp_CQ.Enqueue(WQI)
										End If
										Exit Do
									Catch ex2 As Exception
									End Try
								End If
							End If
						End If

						If (WQI IsNot Nothing) Then
							' A FULL_SYNC item ends the whole method, so the No More Information
							' frame below is not sent.
							If WQI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.FULL_SYNC Then
								' This item demands that we sync this node with HomeSeer to ensure
								' everything is up to date after all the mess that may have been 
								' occurring while it slept. 
								Exit Sub
							End If
						End If

						' Clearing WQI lets the next pass detect an empty queue.
						WQI = Nothing
					Loop

				Catch tae As Threading.ThreadAbortException
				Catch ex As Exception
					' Errors while sending queued items are logged, and processing continues to
					' the closing frame.
					Util.LogError(gFriendlyName & ": zwave1_WakeUpNotification error (Processing Queue Item for " & Util.DeviceName(Child) & "), " & ex.Message & ", " & ex.Source)
				End Try

				Dim bSent As Boolean = True
				Dim data1() As Byte = Nothing

				' Every path except FULL_SYNC reaches this point. The No More Information frame
				' tells the node it may go back to sleep, and it is skipped for devices that
				' IsAeonMinimote matches.
				If Not clsZwave.IsAeonMinimote(WO.zd) Then
					Dim Data_NMI() As Byte = Zensys.ZWave.FrameGenerator.Zw_WakeUpNoMoreInformationFrame()
					bSent = MASTER_Send_Data(WO.zd.Node_ID, WO.zd.ZWData.CommandClass_Instance, Data_NMI, False, CommandClass.WakeUp, Nothing, data1, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK)

					' bSent only selects the log message; a failed send is not retried.
					If bSent Then
						If LogErrors Or gDebugLog Or gDeviceDebug Then Util.LogInfo(gFriendlyName & ": Z-Wave Wake-Up 'No More Info' Notification sent to Node " & WO.zd.Node_ID.ToString & "(" & Util.DeviceName(WO.zd) & ").")
					Else
						If LogErrors Or gDebugLog Or gDeviceDebug Then Util.LogInfo(gFriendlyName & ": Z-Wave Wake-Up 'No More Info' Notification error sending to Node " & WO.zd.Node_ID.ToString & "(" & Util.DeviceName(WO.zd) & ").")
					End If
				End If

			Catch tae2 As Threading.ThreadAbortException
			Catch ex As Exception
				Util.LogError(gFriendlyName & ": zwave1_WakeUpNotification error(End Transmission), " & ex.Message & ", " & ex.Source)
			End Try

		End Sub


	End Class
End Namespace
