Option Explicit On
Option Strict On

Imports System.Diagnostics.CodeAnalysis
Imports Zensys.ZWave.Enums
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

Namespace HSPI_ZWave
Partial Class ZWaveAPI

	'Controller Variables

#Region "Controller Properties"



#End Region


#Region " Functions - Serial Ports "

	'Controller Function Request Frames

#End Region

#Region "RR - TX Functions"

	Private Sub RR_SERIAL_API_GET_INIT_DATA(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
		Try
			' The pending entry under sub-key 0 must exist. A frame that arrives without one is
			' dropped before any node table is touched.
			If Response.Item(ResponseKey(FUNC.SERIAL_API_GET_INIT_DATA, 0)) Is Nothing Then
				Util.LogDebug(gFriendlyName & ": SERIAL_API_GET_INIT_DATA " & RR.ToString & _
				  " received, Response not set - frame NOT processed.")
				Return
			End If

			' Request frames are only logged. Only the response frame is parsed, and once a
			' matching entry is found it is marked Received and Complete even if parsing threw and
			' was only logged.
			If RR = ZW_ControllerConst.RR.Request Then
				If Globals.gDebugLog Then Util.LogDebug(gFriendlyName & ": REQUEST: SERIAL_API_GET_INIT_DATA, Frame=" & Debug_Frame(Frame))

			ElseIf RR = ZW_ControllerConst.RR.Response Then

				If Globals.gDebugLog Then Util.LogDebug(gFriendlyName & ": RESPONSE: SERIAL_API_GET_INIT_DATA, Frame=" & Debug_Frame(Frame))

				Dim RF As Response_Frame_Object = Response.Item(ResponseKey(FUNC.SERIAL_API_GET_INIT_DATA, 0))
				If Not RF Is Nothing Then
					If RF.FuncID = FUNC.SERIAL_API_GET_INIT_DATA Then
						RF.Frame = Frame
						Dim NW As clsZWNetwork_V3dot0 = Nothing
						' MyNetwork can throw, so a failure leaves NW as Nothing instead of ending
						' the handler.
						Try
							NW = MyNetwork()
						Catch ex As Exception
							NW = Nothing
						End Try
						Dim Stuff As clsZWDataManager.clsZWStuff = Nothing
						If Not NW Is Nothing Then
							Stuff = NW.GetStuff
						End If
						Dim FirstAdd As Boolean = False
						Dim CreateNodeList As Boolean = False
						Try
							' Frame(5) is the length of the node bitmask that starts at Frame(6).
							' A zero count, or a frame of 35 bytes or fewer, takes the Else
							' branch, which reads only the chip fields. A frame under 6 bytes
							' throws on Frame(5) and lands in the Catch below.
							If Frame(5) > 0 AndAlso Frame.Length > 35 Then
								If Globals.gDebugLog Then Util.LogDebug(gFriendlyName & ": SerialAPI Info: " & Debug_Frame(Frame))

								CTRL_SerialAPIVersion = Frame(3)
								If Frame.Length > 35 Then
									' In this long form of the reply, chip type and version are
									' read from the fixed offsets 35 and 36.
									mvarChipType = CType(Frame(35), Zensys.ZWave.Enums.ChipTypes)
									mvarChipVersion = Frame(36)
								End If

								' The count is rebuilt from zero on each reply, so it ends up
								' equal to the number of set bits in the bitmask.
								CTRL_NodeCountLocal = 0
								Dim N As Integer = CInt(Frame(5))
								Dim CurrByte As Byte
								Dim CurrMask As Byte
								' Bit Cnt of mask byte i, lowest bit first, stands for node i*8 +
								' Cnt + 1. For example, Frame(6) = &H05 and Frame(7) = &H80 mark
								' nodes 1, 3 and 16 as present.
								Dim NodeNum As Integer = 1
								For i As Integer = 0 To N - 1
									CurrByte = Frame(6 + i)
									CurrMask = &H1
									For Cnt As Integer = 0 To 7
										Try
											If (CurrByte And CurrMask) > 0 Then
												' FirstAdd is reset for each node. It becomes True
												' only when the node had no root object or was
												' marked absent, so re-reading an unchanged bitmask
												' does not trigger a node-list rebuild.
												FirstAdd = False
												Util.LogDebug("Node " & NodeNum.ToString & " on " & gFriendlyName & " exists.")

												If LocalRoot(NodeNum) Is Nothing Then
													' A new root object is built from the node number
													' and the controller's raw home ID.
													LocalRoot(NodeNum) = New clsZWaveRoot_3dot0(CType(NodeNum, Byte), CTRL_HomeIDRaw)
													FirstAdd = True
												End If

												If Not LocalRoot(NodeNum) Is Nothing Then
													If LocalRoot(NodeNum).Exists = False Then FirstAdd = True
													LocalRoot(NodeNum).Exists = True
												End If
												CTRL_NodeCountLocal += 1
												If FirstAdd Then
													CreateNodeList = True
												End If


											Else
												Try
													' A clear bit replaces the slot with a fresh root
													' object marked absent, dropping whatever the old
													' object held. Errors here are swallowed so the
													' remaining bits are still walked.
													LocalRoot(NodeNum) = New clsZWaveRoot_3dot0(CType(NodeNum, Byte), CTRL_HomeIDRaw)
													LocalRoot(NodeNum).Exists = False
												Catch ex As Exception
												End Try
											End If
										Catch ex As Exception
											Util.LogDebug("Exception setting node " & NodeNum.ToString & " to EXISTS: " & ex.Message)
										End Try
										' NodeNum advances for every bit, set or clear, which
										' keeps the bit-to-node mapping fixed.
										NodeNum += 1
										' Doubling &H80 would overflow Byte and throw, so the mask
										' stops shifting after the eighth bit. It is reset to &H01
										' at the start of the next byte.
										If Cnt < 7 Then CurrMask *= CByte(2)
									Next
								Next

								' The network's node list is rebuilt once, after the whole
								' bitmask. This happens only if at least one node was newly seen
								' or came back from absent.
								If CreateNodeList Then
									If Not MyNetwork() Is Nothing Then
										MyNetwork.UpdateNodeList()
										Dim BLAH As Integer = MyNetwork.NodeCount
									End If

								End If

							Else

								' In the short form, chip type and version are read from Frame(6)
								' and Frame(7), and only when the frame is long enough to hold
								' them.
								If Frame.Length > 7 Then
									mvarChipType = CType(Frame(6), Zensys.ZWave.Enums.ChipTypes)
									mvarChipVersion = Frame(7)
								End If

							End If
						Catch ex As Exception
							Util.LogError(gFriendlyName & ": ----- Exception in ProcessInitData: " & ex.Message)
						End Try
						RF.Received = True
						RF.Complete = True
						Response.Item(ResponseKey(FUNC.SERIAL_API_GET_INIT_DATA, 0)) = RF
					End If
				End If
			End If

		Catch ex As Exception
			Util.LogError(gFriendlyName & ": Exception processing SERIAL_API_GET_INIT_DATA/" & RR.ToString & "=" & ex.Message)
		End Try

	End Sub

	''' <summary>
	''' The immediate response is keyed by the stored STORE_NODEINFO_FuncID, while a callback
	''' request is keyed by its callback ID in Frame(3). Each must equal the sub-key the request was
	''' registered under, or the frame is dropped.
	''' </summary>
	Private Sub RR_ZW_STORE_NODEINFO(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)

		Try
			Dim TempKey As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing
			TempKey.FuncID = FUNC.ZW_STORE_NODEINFO

			If RR = ZW_ControllerConst.RR.Response Then
				TempKey.SendID = STORE_NODEINFO_FuncID
			Else
				TempKey.SendID = Frame(3)
			End If


			If Response.Item(TempKey) Is Nothing Then
				If Globals.gDebugLog Then Util.LogDebug(gFriendlyName & ": STORE_NODEINFO " & RR.ToString & _
				  " received, Response not set - frame NOT processed.")
				Return
			End If

			If RR = ZW_ControllerConst.RR.Request Then
				If Globals.gDebugLog Then Util.LogDebug(gFriendlyName & ": REQUEST: STORE_NODEINFO, Frame=" & Debug_Frame(Frame))
				' The callback records Frame(3) as Status and sets Received. It sets neither
				' Complete nor Error_Abort.
				Dim RF As Response_Frame_Object = Response.Item(TempKey)
				If Not RF Is Nothing Then
					If RF.FuncID = FUNC.ZW_STORE_NODEINFO Then
						RF.Frame = Frame
						RF.Received = True
						RF.StatusReturn.Status = Frame(3)
						Response.Item(TempKey) = RF
					End If
				End If
			ElseIf RR = ZW_ControllerConst.RR.Response Then
				If Globals.gDebugLog Then Util.LogDebug(gFriendlyName & ": RESPONSE: STORE_NODEINFO, Frame=" & Debug_Frame(Frame))
				Dim RF As Response_Frame_Object = Response.Item(TempKey)
				If Not RF Is Nothing Then
					If RF.FuncID = FUNC.ZW_STORE_NODEINFO Then
						RF.Frame = Frame
						' Completion is decided on the response: a true STORE_NODE_INFO_Return
						' sets Complete, and anything else sets Error_Abort.
						RF.StatusReturn.Retrn = Frame(3)
						If RF.StatusReturn.STORE_NODE_INFO_Return = True Then
							RF.Complete = True
						Else
							RF.Error_Abort = True
						End If

						Response.Item(TempKey) = RF
					End If
				End If

			End If

		Catch ex As Exception
			Util.LogError(gFriendlyName & ": Exception processing STORE_NODEINFO/" & RR.ToString & "=" & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Remove-failed-node and replace-failed-node frames share one body. Replace only picks the
	''' FuncID of the key, both share REMOVE_FAILED_NODE_FuncID for the immediate response, and
	''' callbacks are keyed by the callback ID in Frame(3).
	''' </summary>
	Private Sub RR_ZW_REMOVE_FAILED_NODE_ID(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte, ByVal Replace As Boolean)

		Try

			Dim Key As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Nothing
			Dim Sent As Response_Frame_Object
			If Replace = True Then
				Key.FuncID = FUNC.ZW_REPLACE_FAILED_NODE
				If RR = ZW_ControllerConst.RR.Response Then
					Key.SendID = REMOVE_FAILED_NODE_FuncID
				Else
					' On a frame too short to hold Frame(3), the error is swallowed and SendID
					' keeps its initial value, so the lookup below uses that value.
					Try
						Key.SendID = Frame(3) ' Callback ID used to match Request to Response
					Catch ex As Exception
					End Try

				End If
			Else
				Key.FuncID = FUNC.ZW_REMOVE_FAILED_NODE_ID
				If RR = ZW_ControllerConst.RR.Response Then
					Key.SendID = REMOVE_FAILED_NODE_FuncID
				Else
					Try
						Key.SendID = Frame(3) ' Callback ID used to match Request to Response
					Catch ex As Exception
					End Try

				End If
			End If

			If Response.Item(Key) Is Nothing Then
				Util.LogDebug(gFriendlyName & ": ZW_REMOVE_FAILED_NODE_ID " & RR.ToString & " received, Response not set - frame NOT processed.")
				Return
			End If

			Sent = Response.Item(Key)

			If Not Sent Is Nothing Then
				If RR = ZW_ControllerConst.RR.Response Then

					If Globals.gDebugLog Then Util.LogDebug(gFriendlyName & ": RESPONSE: ZW_REMOVE(REPLACE)_FAILED_NODE_ID, Frame=" & Debug_Frame(Frame))

					If (Sent.FuncID = FUNC.ZW_REMOVE_FAILED_NODE_ID) Or (Sent.FuncID = FUNC.ZW_REPLACE_FAILED_NODE) Then
						Sent.Frame = Frame
						Sent.StatusReturn.Retrn = Frame(3)
						' The immediate return decides what happens next.
						' ZW_FAILED_NODE_REMOVE_STARTED sets no flag, which leaves the entry open
						' for the callback. A node the controller does not know is treated as
						' success with Status 1, and every other listed code aborts.
						Select Case Sent.StatusReturn.REMOVE_FAILED_NODE_Return
							' Acceptable Responses.
							Case ZW_ControllerConst.REMOVE_FAILED_NODE_return.ZW_FAILED_NODE_REMOVE_STARTED
							' Not so Acceptable Response

							Case ZW_ControllerConst.REMOVE_FAILED_NODE_return.ZW_NOT_PRIMARY_CONTROLLER
								Util.LogError(gFriendlyName & ": Node " & Sent.Node_Affected.ToString & " was not removed because the interface " & gFriendlyName & " is not a PRIMARY CONTROLLER.")
								Sent.Error_Abort = True

							Case ZW_ControllerConst.REMOVE_FAILED_NODE_return.ZW_NO_CALLBACK_FUNCTION
								Util.LogError(gFriendlyName & ": Node " & Sent.Node_Affected.ToString & " was not removed because the FuncID was not set.")
								Sent.Error_Abort = True

							Case ZW_ControllerConst.REMOVE_FAILED_NODE_return.ZW_FAILED_NODE_NOT_FOUND
								Util.LogWarning(gFriendlyName & ": Node " & Sent.Node_Affected.ToString & " was not removed because the interface " & gFriendlyName & " does not have " & _
								  "that node in its memory. (It may already be removed.)")
								Sent.StatusReturn.Status = 1
								Sent.Complete = True

							Case ZW_ControllerConst.REMOVE_FAILED_NODE_return.ZW_FAILED_NODE_REMOVE_PROCESS_BUSY
								Util.LogError(gFriendlyName & ": Node " & Sent.Node_Affected.ToString & " was not removed because the interface " & gFriendlyName & " is BUSY with another removal.")

								' A busy controller also gets RemoveProtocolTerminate before the
								' abort is flagged.
								RemoveProtocolTerminate()
								Sent.Error_Abort = True

							Case ZW_ControllerConst.REMOVE_FAILED_NODE_return.ZW_FAILED_NODE_REMOVE_FAIL
								Util.LogError(gFriendlyName & ": Node " & Sent.Node_Affected.ToString & " was not removed because the interface " & gFriendlyName & " is either " & _
								  "busy, or the node responded and is therefore no longer failing.")
								Sent.Error_Abort = True

						End Select

						' Received is set for every return code. Codes not listed above get
						' neither Complete nor Error_Abort.
						Sent.Received = True
						Response.Item(Key) = Sent

					End If

				ElseIf RR = ZW_ControllerConst.RR.Request Then

					If Globals.gDebugLog Then Util.LogDebug(gFriendlyName & ": REQUEST: ZW_REMOVE(REPLACE)_FAILED_NODE_ID, Frame=" & Debug_Frame(Frame))

					If (Sent.FuncID = FUNC.ZW_REMOVE_FAILED_NODE_ID) Or (Sent.FuncID = FUNC.ZW_REPLACE_FAILED_NODE) Then
						Sent.Frame = Frame
						Sent.Received = True
						' Acceptable Responses.
						If Frame.Length > 3 Then
							' The callback's status is read from Frame(4), one byte past the
							' callback ID in Frame(3).
							Sent.StatusReturn.Status = Frame(4)
							Select Case Sent.StatusReturn.REMOVE_FAILED_NODE_Status
								Case ZW_ControllerConst.REMOVE_FAILED_NODE_Status.ZW_NODE_OK
									' Not so Acceptable Response
									Util.LogWarning(gFriendlyName & ": Node " & Sent.Node_Affected.ToString & " was not removed because it is working properly.")
									Sent.Error_Abort = True

								Case ZW_ControllerConst.REMOVE_FAILED_NODE_Status.ZW_FAILED_NODE_REMOVED
									Util.LogInfo(gFriendlyName & ": Node " & Sent.Node_Affected.ToString & " was removed from interface " & gFriendlyName & ".")
									Sent.Complete = True

								Case ZW_ControllerConst.REMOVE_FAILED_NODE_Status.ZW_FAILED_NODE_NOT_REMOVED
									Util.LogError(gFriendlyName & ": Node " & Sent.Node_Affected.ToString & " was not removed because the removal process could not complete.")
									Sent.Error_Abort = True

								' ZW_FAILED_NODE_REPLACE marks Complete at the stage where the old
								' node is gone and the new one is awaited. This comes before any
								' REPLACE_DONE or REPLACE_FAILED callback.
								Case ZW_ControllerConst.REMOVE_FAILED_NODE_Status.ZW_FAILED_NODE_REPLACE
									Util.LogInfo(gFriendlyName & ": Node " & Sent.Node_Affected.ToString & " was removed, now waiting for new node...")
									Sent.Complete = True

								Case ZW_ControllerConst.REMOVE_FAILED_NODE_Status.ZW_FAILED_NODE_REPLACE_DONE
									Util.LogInfo(gFriendlyName & ": Node " & Sent.Node_Affected.ToString & " was replaced successfully.")
									Sent.Complete = True

								Case ZW_ControllerConst.REMOVE_FAILED_NODE_Status.ZW_FAILED_NODE_REPLACE_FAILED
									Util.LogInfo(gFriendlyName & ": Node " & Sent.Node_Affected.ToString & " was not replaced, replace procedure failed.")
									Sent.Error_Abort = True

							End Select

						End If

						Response.Item(Key) = Sent

					End If
				End If

			End If


		Catch ex As Exception
			Util.LogError(gFriendlyName & ": Exception processing ZW_REMOVE(REPLACE)_FAILED_NODE_ID/" & RR.ToString & "=" & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' The callback ID in Frame(3) is part of the key and is compared again with SendID, so
	''' callbacks from another add session are dropped. Immediate response frames are only logged.
	''' </summary>
	Private Sub RR_ZW_ADD_NODE_TO_NETWORK(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)

		Try

			Dim CallbackID As Byte = 0
			If Not Frame Is Nothing Then
				' For a null frame, CallbackID stays 0 and the lookup uses sub-key 0.
				If Frame.Length > 2 Then CallbackID = Frame(3)
			End If
			Dim Key As ZW_ConstantsEnums.ZW_Response_Frame_Keys = ResponseKey(FUNC.ZW_ADD_NODE_TO_NETWORK, CallbackID)

			If Response.Item(Key) Is Nothing Then
				Util.LogDebug(gFriendlyName & ": ZW_ADD_NODE_TO_NETWORK " & RR.ToString & " received, Response not set - frame NOT processed.")
				Return
			End If


			If RR = ZW_ControllerConst.RR.Request Then

				If Globals.gDebugLog Then Util.LogDebug(gFriendlyName & ": REQUEST: ZW_ADD_NODE_TO_NETWORK, Frame=" & Debug_Frame(Frame))

				Dim Sent As Response_Frame_Object = Response.Item(Key)

				If Not Sent Is Nothing Then
					If (Sent.FuncID = FUNC.ZW_ADD_NODE_TO_NETWORK) AndAlso (Sent.SendID = CallbackID) Then

						Sent.Frame = Frame
						' Status comes from Frame(4), and Retrn is forced to 1 on every callback.
						Sent.StatusReturn.Status = Frame(4)
						Sent.StatusReturn.Retrn = 1
						Sent.Received = True


						If Sent.StatusReturn.ADD_NODE_NETWORK_Status = ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_DONE Then
							Sent.Complete = True
							Response.Item(Key) = Sent

						ElseIf (Sent.StatusReturn.ADD_NODE_NETWORK_Status = ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_CONTROLLER) Or _
						 (Sent.StatusReturn.ADD_NODE_NETWORK_Status = ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_SLAVE) Then

							' For the adding stages, Frame(5) is the new node's ID and is kept
							' both as SetNode and as Node_Affected.
							If Frame.Length > 5 Then
								Sent.StatusReturn.SetNode = Frame(5)
								Sent.Node_Affected = Frame(5)
							End If

							If Frame.Length > 6 Then
								' Frame(6) is the count of trailing info bytes that start at
								' Frame(7). For example, Frame(6) = 3 copies Frame(7) through
								' Frame(9) into StatusBytes. Copy errors are swallowed.
								If Frame(6) > 0 Then
									Try
										Sent.StatusBytes = New Byte(Frame(6) - 1) {}
										Array.Copy(Frame, 7, Sent.StatusBytes, 0, Frame(6))
									Catch ex As Exception
									End Try
								End If
							End If

							' These flags stay on the entry across callbacks and are read later,
							' when PROTOCOL_DONE arrives.
							If Sent.StatusReturn.ADD_NODE_NETWORK_Status = ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_CONTROLLER Then Sent.StatusReturn.ADD_NODE_NETWORK_Adding_Controller = True
							If Sent.StatusReturn.ADD_NODE_NETWORK_Status = ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_ADDING_SLAVE Then Sent.StatusReturn.ADD_NODE_NETWORK_Adding_Slave = True

						ElseIf Sent.StatusReturn.ADD_NODE_NETWORK_Status = ZW_ControllerConst.ADD_NODE_NETWORK_Status.ADD_NODE_STATUS_PROTOCOL_DONE Then

							' Only a controller add sets the replication status to started. Both
							' kinds then call AddProtocolWaitForFinish with the same callback ID.
							If Sent.StatusReturn.ADD_NODE_NETWORK_Adding_Controller Then
								m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_STARTED
								AddProtocolWaitForFinish(CallbackID)
							Else
								AddProtocolWaitForFinish(CallbackID)
							End If

						End If

						' Statuses not handled above are still stored, with Received set and
						' neither Complete nor Error_Abort.
						Response.Item(Key) = Sent
					End If
				End If

			ElseIf RR = ZW_ControllerConst.RR.Response Then

				If Globals.gDebugLog Then Util.LogDebug(gFriendlyName & ": RESPONSE: ZW_ADD_NODE_TO_NETWORK, Frame=" & Debug_Frame(Frame))

			End If

		Catch ex As Exception
			Util.LogError(gFriendlyName & ": Exception processing ZW_ADD_NODE_TO_NETWORK/" & RR.ToString & "=" & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Remove-node callbacks are keyed by the callback ID in Frame(3). Unlike the add handler, the
	''' entry's SendID is not compared again. Immediate response frames are only logged.
	''' </summary>
	Private Sub RR_ZW_REMOVE_NODE_FROM_NETWORK(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)

		Try

			Dim CallbackID As Byte = 0
			If Not Frame Is Nothing Then
				If Frame.Length > 2 Then CallbackID = Frame(3)
			End If
			Dim Key As ZW_ConstantsEnums.ZW_Response_Frame_Keys = ResponseKey(FUNC.ZW_REMOVE_NODE_FROM_NETWORK, CallbackID)

			If Response.Item(Key) Is Nothing Then
				If Globals.gDebugLog Then Util.LogDebug(gFriendlyName & ": ZW_REMOVE_NODE_FROM_NETWORK " & RR.ToString & " received, Response not set - frame NOT processed.")
				Return
			End If

			If RR = ZW_ControllerConst.RR.Request Then

				If Globals.gDebugLog Then Util.LogDebug(gFriendlyName & ": REQUEST: ZW_REMOVE_NODE_FROM_NETWORK, Frame=" & Debug_Frame(Frame))

				Dim Sent As Response_Frame_Object = Response.Item(Key)

				If Not Sent Is Nothing Then
					If Sent.FuncID = FUNC.ZW_REMOVE_NODE_FROM_NETWORK Then

						Sent.Frame = Frame
						Sent.StatusReturn.Status = Frame(4)
						' Frame(5) is stored as the affected node for every status.
						Sent.StatusReturn.SetNode = Frame(5)
						Sent.Received = True

						If Sent.StatusReturn.REMOVE_NODE_NETWORK_Status = ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_REMOVING_SLAVE Then

							Sent.StatusReturn.REMOVE_NODE_NETWORK_Removing_Slave = True

						ElseIf Sent.StatusReturn.REMOVE_NODE_NETWORK_Status = ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_REMOVING_CONTROLLER Then

							Sent.StatusReturn.REMOVE_NODE_NETWORK_Removing_Controller = True

						ElseIf Sent.StatusReturn.REMOVE_NODE_NETWORK_Status = ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_DONE Then
							'A Callback Message with 5th byte = 6 will be received when node removal has completed, even if the node was not in our memory to begin with
							Util.DoWait(250)
							' After DONE the handler first pauses 250 ms on this thread, then ends
							' the remove protocol before marking Complete.
							RemoveProtocolTerminate()
							Sent.Complete = True

						ElseIf Sent.StatusReturn.REMOVE_NODE_NETWORK_Status = ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_LEARN_READY Then

							' LEARN_READY also marks Complete, so a waiter that checks Complete
							' finishes when the controller is ready, without waiting for DONE.
							Sent.Complete = True

						ElseIf Sent.StatusReturn.REMOVE_NODE_NETWORK_Status = ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_FAILED Then

							' FAILED and NOT_PRIMARY abort. Any status not listed leaves only
							' Received set.
							Sent.Error_Abort = True

						ElseIf Sent.StatusReturn.REMOVE_NODE_NETWORK_Status = ZW_ControllerConst.REMOVE_NODE_NETWORK_Status.REMOVE_NODE_STATUS_NOT_PRIMARY Then

							Sent.Error_Abort = True

						End If

						Response.Item(Key) = Sent

					End If
				End If

			ElseIf RR = ZW_ControllerConst.RR.Response Then

				If Globals.gDebugLog Then Util.LogDebug(gFriendlyName & ": RESPONSE: ZW_REMOVE_NODE_FROM_NETWORK, Frame=" & Debug_Frame(Frame))

			End If

		Catch ex As Exception
			Util.LogError(gFriendlyName & ": Exception processing ZW_REMOVE_NODE_FROM_NETWORK/" & RR.ToString & "=" & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' When neither ADD_NODE_TO_NETWORK nor REMOVE_NODE_FROM_NETWORK has a pending entry under
	''' sub-key 0, the frame goes to the alternate handler and its Boolean result is discarded.
	''' </summary>
	Private Sub RR_ZW_APPLICATION_CONTROLLER_UPDATE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)

		Try

			Dim FuncID As Byte

			If (Response.Item(ResponseKey(FUNC.ADD_NODE_TO_NETWORK, 0)) Is Nothing) AndAlso _
			  (Response.Item(ResponseKey(FUNC.REMOVE_NODE_FROM_NETWORK, 0)) Is Nothing) Then
				RR_ZW_APPLICATION_CONTROLLER_UPDATE_Alternate(RR, Frame)
				Return
			Else
				' If both are pending, the add entry wins. The number chosen here is cast back to
				' FUNC to find the entry that is updated below.
				If Not (Response.Item(ResponseKey(FUNC.ADD_NODE_TO_NETWORK, 0)) Is Nothing) Then
					FuncID = 73
				Else
					FuncID = 96
				End If
			End If

			If RR = ZW_ControllerConst.RR.Request Then

				If Globals.gDebugLog Then Util.LogDebug(gFriendlyName & ": REQUEST: ZW_APPLICATION_CONTROLLER_UPDATE, Frame=" & Debug_Frame(Frame))

				Dim Sent As Response_Frame_Object = Response.Item(ResponseKey(CType(FuncID, FUNC), 0))

				If Not Sent Is Nothing Then
					' Only &H84 and &H81 in Frame(3) change the entry. Any other value leaves it
					' untouched.
					If Frame(3) = &H84 Then

						If ((Sent.FuncID = FUNC.ADD_NODE_TO_NETWORK) Or (Sent.FuncID = FUNC.REMOVE_NODE_FROM_NETWORK)) Then

							Sent.Frame = Frame
							Sent.StatusReturn.Status = Frame(3)
							Sent.Received = True

							Dim NW As clsZWNetwork_V3dot0 = MyNetwork()

							' Without a network object, every update is processed and no repeat
							' check applies.
							If NW Is Nothing Then
								If ProcessControllerUpdate(Frame) = False Then
									Sent.Error_Abort = True
									Response.Item(ResponseKey(CType(FuncID, FUNC), 0)) = Sent
									Return
								End If
							Else
								' Frame(4) is the node ID. An ID from 1 to 232 is processed only
								' if it differs from LastNodeInfo, and a repeat resets
								' LastNodeInfo to 0 and is skipped. For example, three updates in
								' a row for node 5 are processed, skipped and then processed. IDs
								' outside 1 to 232 skip processing but still complete.
								Dim NI As Byte = Frame(4)
								If (NI > 0) AndAlso (NI < 233) Then
									If NI <> NW.LastNodeInfo Then
										NW.LastNodeInfo = NI
										If ProcessControllerUpdate(Frame) = False Then
											Sent.Error_Abort = True
											Response.Item(ResponseKey(CType(FuncID, FUNC), 0)) = Sent
											Return
										End If
									Else
										NW.LastNodeInfo = 0
									End If
								End If
							End If

							' Complete is reached only if ProcessControllerUpdate did not return
							' False. A False result aborts the entry and returns early.
							Sent.Complete = True
							Response.Item(ResponseKey(CType(FuncID, FUNC), 0)) = Sent
						End If
					ElseIf Frame(3) = &H81 Then
						If ((Sent.FuncID = FUNC.ADD_NODE_TO_NETWORK) Or (Sent.FuncID = FUNC.REMOVE_NODE_FROM_NETWORK)) Then

							Sent.Frame = Frame
							Sent.StatusReturn.Status = Frame(3)

							' &H81 sets Error_Abort without setting Received.
							Sent.Error_Abort = True
							Response.Item(ResponseKey(CType(FuncID, FUNC), 0)) = Sent
						End If
						Return
					End If

				End If

			ElseIf RR = ZW_ControllerConst.RR.Response Then

				If Globals.gDebugLog Then Util.LogDebug(gFriendlyName & ": RESPONSE: ZW_APPLICATION_CONTROLLER_UPDATE, Frame=" & Debug_Frame(Frame))

			End If

		Catch ex As Exception
			Util.LogError(gFriendlyName & ": Exception processing ZW_APPLICATION_CONTROLLER_UPDATE/" & RR.ToString & "=" & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' This handles controller updates when no add or remove is pending. It returns True only for
	''' an &amp;H84 request whose Frame(2) is &amp;H49 or &amp;H60 and whose update processing did
	''' not return False. Every other path, exceptions included, returns False.
	''' </summary>
	Private Function RR_ZW_APPLICATION_CONTROLLER_UPDATE_Alternate(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte) As Boolean

		Try

			If RR = ZW_ControllerConst.RR.Request Then

				If Globals.gDebugLog Then Util.LogDebug(gFriendlyName & ": REQUEST: ZW_APPLICATION_CONTROLLER_UPDATE, Frame=" & Debug_Frame(Frame))

				' A node information request waits on this entry: node info received completes it, and 81 (request failed) aborts it.
				Dim Waiting As Response_Frame_Object = Response.Item(ResponseKey(FUNC.ZW_APPLICATION_CONTROLLER_UPDATE, 0))
				If Waiting IsNot Nothing AndAlso (Frame(3) = &H84 Or Frame(3) = &H81) Then
					Waiting.Frame = Frame
					Waiting.Received = True
					If Frame(3) = &H84 Then Waiting.Complete = True Else Waiting.Error_Abort = True
				End If

				If Frame(3) = &H84 Then
					' The waiting entry above is settled before this check, so it completes or
					' aborts even when Frame(2) holds some other value and the update itself is
					' not processed.
					If (Frame(2) = (&H49)) Or (Frame(2) = (&H60)) Then

						Dim NW As clsZWNetwork_V3dot0 = MyNetwork()

						If NW Is Nothing Then
							If ProcessControllerUpdate(Frame) = False Then Return False
						Else
							' The same repeat filter as the main handler applies. A node ID equal
							' to LastNodeInfo resets it to 0 and is skipped, so every second
							' identical update is processed.
							Dim NI As Byte = Frame(4)
							If (NI > 0) AndAlso (NI < 233) Then
								If NI <> NW.LastNodeInfo Then
									NW.LastNodeInfo = NI
									If ProcessControllerUpdate(Frame) = False Then Return False
								Else
									NW.LastNodeInfo = 0
								End If
							End If
						End If
						Return True
					Else
						Return False
					End If
				ElseIf Frame(3) = &H81 Then
					Return False
				End If

			ElseIf RR = ZW_ControllerConst.RR.Response Then

				If Globals.gDebugLog Then Util.LogDebug(gFriendlyName & ": RESPONSE: ZW_APPLICATION_CONTROLLER_UPDATE, Frame=" & Debug_Frame(Frame))

				Return False
			End If

		Catch ex As Exception
			Util.LogError(gFriendlyName & ": Exception processing ZW_APPLICATION_CONTROLLER_UPDATE/" & RR.ToString & "=" & ex.Message)
		End Try
		' A request whose Frame(3) is neither &H84 nor &H81 also ends here with False.
		Return False
	End Function

#End Region

End Class
End Namespace
