' Brings up and tears down the link to the Z-Wave interface and queues outgoing frames.
' Init_ZWaveAPI recreates the transmit and frame queues, stops any running receive thread through
' ShutDown_ZWaveAPI, restarts it with RThreadCheck(True), and waits about ten seconds for
' PortInitStatus to be filled in, setting InitCOM only when it reads "ok". InitProc then queries
' the controller, makes sure a network record and root node exist, restores normal RF power, may
' make the controller the SIS, restores associations, sets InitFull and finally signals
' InitProcDone. The failure paths in both methods also set InitProcDone, so a thread waiting on it
' is released. Transmit frames a buffer onto TransmitQ, and the remaining routines requeue
' commands, refresh Cooper indicator LEDs and read controller memory.
Option Strict Off
Option Explicit On

Imports HomeSeerAPI
Imports System.Threading
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports HSPI_ZWave.ZW_ControllerConst
Imports HSPI_ZWave.ZW_ConstantsEnums
Imports System.Collections.Concurrent
Imports HSPI_ZWave.clsZWaveRoot_3dot0

Namespace HSPI_ZWave
Partial Friend Class ZWaveAPI



	''' <summary>
	''' Puts a command entry back on zwCmdQ and sets ARE so a thread waiting on that event wakes and
	''' sees it. A null entry is ignored, and an empty sType is logged as "(Unknown)".
	''' </summary>
	Private Sub RequeueCommand(ByRef zq As zwque_entry, sType As String)
		If (zq Is Nothing) Then Exit Sub
		If (String.IsNullOrEmpty(sType)) Then sType = "(Unknown)"
		Dim scmd As String = ""
		Try
			' GetName returns Nothing for a value that is not a defined member of
			' command_type_values, and the next check turns that into a readable marker.
			scmd = System.Enum.GetName(GetType(command_type_values), zq.command_type)
		Catch ex As Exception
			scmd = "Unknown"
		End Try
		If (String.IsNullOrEmpty(scmd)) Then scmd = "EXCEPTION NULL SCMD"
		LogDebug("Z-Wave is RE-QUEUING Command type: " & sType & ", sub-type=" & scmd, Nothing, "")
		Try
			' This log line reads thread and queue details, so it has its own Try; a failure here
			' must not stop the enqueue below.
			LogDebug("Thread zwQ: " & System.Threading.Thread.CurrentThread.Name & " (" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & ") is REQUEUING the " & zq.command_type.ToString & " command from RequeueCommand for node " & zq.NodeID.ToString & " to the zwCmdQ, which now has " & zwCmdQ.Count.ToString & " entries.", Nothing, "")
		Catch ex As Exception
			' not important
		End Try
		Try
			' The entry is enqueued before the event is set, so the woken thread finds it already
			' in the queue.
			Me.zwCmdQ.Enqueue(zq)
			ARE.Set()
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Polls zq.completed every 100 ms until it is set or ms_timeout has elapsed, then returns with
	''' no result, so the caller must read zq.completed to tell completion from timeout. Because the
	''' test comes at the bottom of the loop, a timeout of 0 still checks once and waits 100 ms; a
	''' timeout of 1000 gives about ten checks.
	''' </summary>
	Private Sub WaitForCommandCompletion(ByRef zq As zwque_entry, ms_timeout As Integer)
		Dim sw As New Stopwatch
		sw.Start()
		Do
			If (zq.completed) Then Exit Sub
			DoWait(100)
		Loop Until (sw.ElapsedMilliseconds >= ms_timeout)
	End Sub

	''' <summary>
	''' Creates the Cooper indicator queue on first use, so callers need not initialize it; null
	''' entries are dropped.
	''' </summary>
	Friend Sub Cooper_Indicator_Enqueue(ByRef CIQ As clsZWCI_Data)
		If (CIQ Is Nothing) Then Exit Sub
		If (Me.zwCooperIndicatorQ Is Nothing) Then
			Me.zwCooperIndicatorQ = New ConcurrentQueue(Of clsZWCI_Data)
		End If
		Me.zwCooperIndicatorQ.Enqueue(CIQ)
	End Sub

	''' <summary>
	''' Reads the parent node's indicator value with INDICATOR_INDICATOR_GET, waiting for the
	''' answer, and sets each scene-button child ON (255) or OFF (0) from its bit in that value. A
	''' result of -1 is treated as failure and leaves every child unchanged; children that are null,
	''' not scene-controller buttons, or have button number 0 are skipped.
	''' </summary>
	Friend Sub Recheck_Cooper_Indicators(ByRef CIQ As clsZWCI_Data)

		If (CIQ Is Nothing) Then Exit Sub
		If (CIQ.dvParent Is Nothing) Then Exit Sub
		If (CIQ.Kids Is Nothing) Then Exit Sub

		Dim iBinaryValue As Integer
		Dim iIndicatorValue As Integer

		iIndicatorValue = App.INDICATOR_INDICATOR_GET(CIQ.dvParent.Node_ID, eWaitOrNot.Wait, -1)
		If (iIndicatorValue = -1) Then Exit Sub

		Dim sbv As clsZWaveDevice = Nothing

		If (Not (CIQ.Kids Is Nothing)) Then
			If (CIQ.Kids.Length > 0) Then
				For Each sbv In CIQ.Kids
					If (Not (sbv Is Nothing)) Then
						If (clsZwave.IsSceneControllerButton(sbv)) Then
							If (sbv.ZWData.Scene_Button > 0) Then
								' Button n maps to bit n-1: button 3 gives 2^2 = 4, so an
								' indicator value of 5 (binary 101) turns buttons 1 and 3 on and
								' button 2 off. The power yields a Double, which Option Strict Off
								' lets VB convert to Integer.
								iBinaryValue = 2 ^ (sbv.ZWData.Scene_Button - 1)
								' The bitwise And gives 0 or the bit value, and any non-zero
								' Integer counts as True here.
								If ((iIndicatorValue And iBinaryValue)) Then
									' on
									UpdateValueMarkChange(sbv, 255, "ON", "", "", False)
								Else
									UpdateValueMarkChange(sbv, 0, "OFF", "", "", False)
								End If
							End If
						End If
					End If
				Next
			End If
		End If

	End Sub

	''' <summary>
	''' Builds a serial frame of SOF, the first count bytes of buf and a checksum computed over
	''' those same bytes, then queues it on TransmitQ. True means the frame was queued, not that it
	''' was sent or acknowledged. For count = 4 the frame is 6 bytes: index 0 is SOF, 1 to 4 the
	''' payload and 5 the checksum.
	''' </summary>
	Private Function Transmit(ByVal buf() As Byte, count As Integer) As Boolean
		Dim frame() As Byte
		Try
			RThreadCheck(False)
			' ReDim takes an upper bound, so count + 1 gives count + 2 bytes, room for SOF and
			' checksum around the payload.
			ReDim frame(count + 1)
			frame(0) = SOF
			Array.Copy(buf, 0, frame, 1, count)
			frame(count + 1) = ComputeCheckSum(buf, 0, count)
			Dim tq As New transmitq_item
			tq.buf = frame
			tq.count = frame.Length
			TransmitQ.Enqueue(tq)
			Return True
		Catch ex As Exception
			LogDebug("Exception in Transmit: " & ex.Message, Nothing, "")
			LogError("Exception in transmit: " & ex.Message, Nothing, "")
			If (buf IsNot Nothing) Then
				LogError("Transmit error buffer (count=" & count.ToString & "): " & Debug_Frame(buf), Nothing, "")
			Else
				LogError("Transmit error, buffer was NOTHING", Nothing, "")
			End If
			Return False
		End Try
	End Function

	''' <summary>
	''' Sets ExitReceiveThread so the receive thread can stop, clears InitFull and InitCOM, then
	''' polls every 10 ms for up to 10 seconds for RThread to end. If the thread is still alive
	''' after that, the method returns anyway; exceptions in the wait are swallowed.
	''' </summary>
	Friend Sub ShutDown_ZWaveAPI()
		ExitReceiveThread = True
		If (gInterface.ZType = ZwaveInterfaceType.ETHERNET) Then
		Else
		End If
		InitFull = False
		InitCOM = False
		Try
			If (Not (RThread Is Nothing)) Then
				If (RThread.IsAlive) Then
					Dim rtStart As Date = System.DateTime.Now
					Dim rtNow As Date
					Dim rtDiff As TimeSpan
					Dim bThreadAlive As Boolean
					Do
						System.Threading.Thread.Sleep(10)
						bThreadAlive = RThread.IsAlive
						rtNow = System.DateTime.Now
						rtDiff = rtNow.Subtract(rtStart)
					Loop While bThreadAlive And rtDiff.TotalSeconds < 10
				End If
			End If
		Catch
		End Try
	End Sub

	''' <summary>
	''' Returns an empty string when the port reports "ok", otherwise a message for the caller:
	''' either the timeout text, "Shutting Down", or whatever PortInitStatus holds.
	''' </summary>
	Friend Function Init_ZWaveAPI() As String
		Dim res As String = ""
		TransmitQ = New ConcurrentQueue(Of transmitq_item)
		FramesQReal = New Queue
		FramesQ = Queue.Synchronized(FramesQReal)
		initTime = Date.Now
		' Reset first so nobody waiting on InitProcDone sees the signal from an earlier run.
		InitProcDone.Reset()
		' Stops any previous receive thread before a new one is started below.
		ShutDown_ZWaveAPI()
		If (HSPI.mvarShutDown) Then Return "Shutting Down"
		inCGI = False
		If (IsWindows) Then
			If (gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.SIGMA_UZB) Then
				SOFT_RESET_TIME = 10
			End If
		End If

		Reset()
		LogInfo(gFriendlyName & ": ======================================================================", Nothing, "")
		LogInfo(gFriendlyName & ": ----------------------------------------------------------------------", Nothing, "")
		res = "Initializing Z-Wave interface "
		res &= gFriendlyName
		res &= " (" & gInterface.ZModelName & ")"
		Select Case gInterface.ZType
			Case ZwaveInterfaceType.SERIAL
				res &= " on " & gCOMPort.Trim
			Case ZwaveInterfaceType.ETHERNET
				res &= " at " & gIPAddress & ", port " & gEthernetPort.ToString
			Case ZwaveInterfaceType.USB_HID
				res &= " on USB (HID)"
			Case ZwaveInterfaceType.USB_FTDI_Cooper
				res &= " on USB"
		End Select
		' Centers the banner in 70 columns: a 50-character message gets (70 - 50) / 2 = 10 spaces
		' each side; 51 characters gives 9.5, which Convert.ToInt32 rounds to the even 10.
		' Messages of 70 or more get no padding.
		Dim diffSpaceLength As Double = ((70 - res.Length) / 2)
		If (diffSpaceLength < 0) Then diffSpaceLength = 0
		res = vblib.Space(Convert.ToInt32(diffSpaceLength)) & res & vblib.Space(Convert.ToInt32(diffSpaceLength))
		LogInfo(res, Nothing, "")
		LogInfo(gFriendlyName & ": ----------------------------------------------------------------------", Nothing, "")
		' Both values are cleared before RThreadCheck(True), so the wait loop below ends only when
		' a fresh status is written.
		ExitReceiveThread = False
		PortInitStatus = ""
		RThreadCheck(True)
		Dim TimesCheck As Integer
		' Polls every 10 ms and counts nominal milliseconds, so 1000 passes reach 10000 and end
		' the wait; real elapsed time can be longer if DoWait overruns. A shutdown also ends it
		' early.
		Do
			DoWait(10)
			TimesCheck += 10
			If (TimesCheck = 10000) Then
				Exit Do
			End If
			If (HSPI.mvarShutDown) Then Exit Do
		Loop While PortInitStatus = ""
		' Three outcomes: no status at all is a timeout, any status other than "ok" is an error
		' returned as is, and "ok" marks the port usable.
		If (PortInitStatus = "") Then
			LogError(gFriendlyName & ": xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx", Nothing, "")
			LogError(gFriendlyName & ":        Timeout looking for Z-Wave interface.                          ", Nothing, "")
			LogError(gFriendlyName & ": xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx", Nothing, "")
			InitProcDone.Set() ' set this so we don't block forever
			Return "Timeout looking for Z-Wave interface."
		ElseIf (Not (PortInitStatus = "ok")) Then
			LogError(gFriendlyName & ": xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx", Nothing, "")
			LogError(gFriendlyName & ":        " & PortInitStatus & "           ", Nothing, "")
			LogError(gFriendlyName & ": xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx", Nothing, "")
			InitProcDone.Set() ' set this so we don't block forever
			Return PortInitStatus
		Else
			' InitProcDone is left unset on success; InitProc sets it once it finishes.
			InitCOM = True
		End If
		Return ""
	End Function

	Friend Sub InitProc()
		Dim homenet As clsZWNetwork_V3dot0
		LogDebug("PROCEDURE: InitProc - START", Nothing, "")
		InitFull = False
		Dim tmpCssc As TripleBoolean
		inCGI = False
		If (HSPI.mvarShutDown) Then Exit Sub
		ZWaveAPIThread_Start_Check()
		LogInfo(gFriendlyName & ": Getting node information from controller...", Nothing, "")
		LogDebug("PROCEDURE: InitProc - GETCONTROLLERINFO (1)", Nothing, "")
		' If controller info cannot be read, the failure is recorded in PortInitStatus and
		' InitProcDone is set so waiters are released.
		If (Not (GetControllerInfo(True, True))) Then
			PortInitStatus = "GetControllerInfo failed"
			InitFull = False
			InitProcDone.Set()
			Exit Sub
		End If
		' If the home ID, Serial API version or node ID is not yet valid, this polls every 10 ms
		' for up to 10 seconds. Initialization continues after the wait even if they are still
		' invalid; the values are only logged.
		If (Not (ValidHomeID()) Or CTRL_SerialAPIVersion = 0 Or CTRL_Node = 0) Then
			Dim sdt As Date = System.DateTime.Now
			Dim edt As Date
			Dim ctTimeDif As TimeSpan
			Do
				DoWait(10)
				If (ValidHomeID() And CTRL_SerialAPIVersion > 0 And CTRL_Node > 0) Then Exit Do
				edt = System.DateTime.Now
				ctTimeDif = edt.Subtract(sdt)
			Loop Until (ctTimeDif.TotalSeconds >= 10)
		End If
		LogInfo(gFriendlyName & ": Z-Wave Serial API version: " & CTRL_SerialAPIVersion.ToString, Nothing, "")
		LogInfo(gFriendlyName & ": Z-Wave interface node ID: " & CTRL_Node.ToString & ", Home ID: " & CTRL_HomeID, Nothing, "")

		If (HSPI.mvarShutDown) Then Exit Sub
		' Looks up the network record for this home ID and adds one if it is missing; failure to
		' add ends initialization. With an invalid home ID homenet stays Nothing, so no root node
		' is created further down.
		If (ValidHomeID()) Then
			homenet = MyNetwork()
			If (homenet Is Nothing) Then ' error or doesn't exit
				Dim bAdded As Boolean = DM.Network_Add_New(CTRL_HomeIDRaw)
				If (bAdded) Then
					homenet = MyNetwork()
				Else
					' this is a serious error
					InitProcDone.Set()
					Exit Sub
				End If
			End If
		End If

		' *************************************************************************************
		' this is a big deal, it populates all the local node information.
		' is should use a progress bar because it can take a little time.
		' *************************************************************************************

		Dim tmpNL() As clsZWaveRoot_3dot0 = Nothing

		' This node list snapshot is also used later to decide whether to attempt making the
		' controller the SIS.
		tmpNL = Me.LocalNodeList
		If (Not (tmpNL Is Nothing)) Then
			If (tmpNL.Count > 0) Then
				LogInfo(gFriendlyName & ": Found " & tmpNL.Count.ToString & " Z-Wave nodes in interface node ID " & CTRL_Node.ToString & " (" & gFriendlyName & ")", Nothing, "")
			Else
				LogWarning(gFriendlyName & ": No Z-Wave nodes in interface node ID " & CTRL_Node.ToString & " (" & gFriendlyName & ") were found.", Nothing, "")
			End If
		Else
			' do nothing
		End If

		' *************************************************************************************
		' *
		' *************************************************************************************
		If (CTRL_SerialAPIVersion > 0 And CTRL_SerialAPIVersion < 3) Then
			LogWarning(gFriendlyName & ": ======================================================================================================================================================================================================================", Nothing, "")
			LogWarning(gFriendlyName & ": " & "Your Z-Wave computer interface is not compatible with some of the latest Z-Wave devices and HomeSeer may not be able to adequately manage these devices. Please visit homeseer.com to upgrade to the latest interface.", Nothing, "")
			LogWarning(gFriendlyName & ": ======================================================================================================================================================================================================================", Nothing, "")
		End If
		If (CTRL_SerialAPIVersion < 2) Then
			If (CTRL_SerialAPIVersion = 0) Then
				LogError("Could not communicate with interface " & mvarCTRL_Node.ToString & " to get the version.", Nothing, "")
			Else
				LogError("Serial API version is " & CTRL_SerialAPIVersion.ToString & ", which is unsupported. Node ID " & CTRL_Node.ToString, Nothing, "")
			End If
		End If

		If (HSPI.mvarShutDown) Then Exit Sub

		Dim ctrlFID_Key As ZW_Response_Frame_Keys = Nothing

		If (HSPI.mvarShutDown) Then Exit Sub

		LogDebug("PROCEDURE: InitProc - FUNC_ID_ZW_GET_VERSION", Nothing, "")
		ctrlFID_Key = Nothing
		' The result of WaitForFinish is not checked, so a failed version request does not stop
		' initialization.
		ctrlFID_Key = FUNC_ID_ZW_GET_VERSION(False)
		WaitForFinish(ctrlFID_Key, gFriendlyName & " InitProc", True, False)
		NormalTX = transmit_options_values.HOMESEER_OPTION_ROUTE_ACK

		If (CTRL_ZDKVersion > 2.95) Then
			NormalTX = transmit_options_values.HOMESEER_OPTION_ROUTE_ACK
		End If

		' The root node object is created only once, and only for a valid controller node ID with
		' a known network.
		If ZWave_Utils.ValidNode(mvarCTRL_Node) Then
			If (Not (homenet Is Nothing)) Then

				If (Me.Root Is Nothing) Then
					Root = New clsZWaveRoot_3dot0(mvarCTRL_Node, CTRL_HomeIDRaw)
					RootSet = True
				End If
			End If
		End If

		Dim cfkRFP As ZW_Response_Frame_Keys = Nothing
		Dim cfoRFP As Response_Frame_Object = Nothing
		Dim bRFPLowered As Boolean = False

		' On ZW050x chips the RF power level is read; a non-zero level, or a missing, incomplete
		' or aborted response, counts as lowered and triggers a reset to normal power.
		If (CTRL_ChipType = ChipTypes.ZW050x) Then

			cfkRFP = FUNC_ID_ZW_RFPowerLevelGet(True)
			WaitForFinish(cfkRFP, "RFPowerLevelGet", True, False)
			cfoRFP = Response(cfkRFP)
			If (Not (cfoRFP Is Nothing) AndAlso cfoRFP.Complete AndAlso Not (cfoRFP.Error_Abort)) Then
				If (Not (cfoRFP.StatusReturn.RF_POWER_LEVEL_GET_Return = 0)) Then
					bRFPLowered = True
				End If
			Else
				bRFPLowered = True
			End If
			If (bRFPLowered) Then
				cfkRFP = FUNC_ID_ZW_RFPowerLevelSet(ZW_ConstantsEnums.ZW_POWERLEVEL_Level.m0_NORMAL_POWER, True)
				WaitForFinish(cfkRFP, "RFPowerLevelSet Return to Normal", True, False)
				cfoRFP = Nothing
				cfoRFP = Response(cfkRFP)
				If (Not (cfoRFP Is Nothing) AndAlso cfoRFP.Complete AndAlso Not (cfoRFP.Error_Abort)) Then
					LogInfo("Interface RF powerlevel was successfully reset to Normal Power", Nothing, "")
				Else
					LogWarning("The Z-Wave interface powerlevel was found to not be at Normal Power or did not respond, and the command to set it to Normal Power did not succeed.", Nothing, "")
				End If
			End If

		End If

		' For static-library ZW050x controllers with known capabilities, the application node
		' information is sent to the interface and the outcome is logged.
		If (m_ControllerCaps.CapsSet And Not (ControllerSupports Is Nothing)) Then
			If (m_LibType = Zensys.ZWave.Enums.Libraries.Static_Library_Controller) Then
				If (CTRL_ChipType = ChipTypes.ZW050x) Then

					Dim kVal As ZW_Response_Frame_Keys = Nothing

					kVal = FUNC_ID_SERIAL_API_APPL_NODE_INFORMATION(True)
					If (WaitForFinish(kVal, "InitProc:Setting_NIF", True, False)) Then
						LogInfo("The interface's security support has been set.", Nothing, "")
					Else
						LogWarning("The interface NIF is not correct and failed to be changed - please check the log for more details.", Nothing, "")
					End If
				End If
			End If
		End If

		' The SIS node ID is stored only when the call returns t_True; on any other result tNode
		' is ignored and SISNodeIDRetrieved stays as it was.
		If (Not (ControllerSupports Is Nothing)) Then
			If (ControllerSupports.Supports(FUNC.ZW_GET_SUC_NODE_ID)) Then
				If (Not (MyNetwork() Is Nothing)) Then
					Dim tNode As Byte
					tmpCssc = ZW_ConstantsEnums.TripleBoolean.f_False
					tmpCssc = Friend_FUNC_ID_ZW_GetSUCNodeID(tNode, True)
					If (tmpCssc = TripleBoolean.t_True) Then
						MyNetwork.SISNodeIDRetrieved = True
						MyNetwork().SISNodeID = tNode
					End If
				End If
			End If
		End If

		If (m_ControllerCaps.CapsSet And Not (ControllerSupports Is Nothing)) Then
			If (CTRL_ChipType = ChipTypes.ZW050x) Then
				LogInfo(gFriendlyName & " Controller chip type is ZW050x.", Nothing, "")
				' this is a new controller

				If (m_LibType = Zensys.ZWave.Enums.Libraries.Static_Library_Controller) Then

					Dim tSISDev As clsZWaveDevice = Nothing

					LogInfo(gFriendlyName & " Controller is static lib.", Nothing, "")
					' While (True) serves as a block that can be left early: every path ends in
					' Exit While, at the latest at the final one, so the body runs at most once.
					While (True)
						' add new details to HomeSeer
						If (m_ControllerCaps(ControllerCapabilities.IS_SECONDARY) = clsControllerCaps.CapResult.Yes) Then

							' Controller is Secondary (not a Primary)
							LogInfo(gFriendlyName & " is a Secondary Controller in the network.", Nothing, "")
							Exit While ' do not do more.
						End If

						' When a SIS exists, the controller is reported as the SIS or as an
						' inclusion controller; if neither capability is set, control falls
						' through to the final Exit While with nothing done.
						If (MyNetwork.SISNodeIDRetrieved = True And MyNetwork.SISNodeID > 0) Then

							LogInfo(gFriendlyName & " There is a SUC/SIS in the network.", Nothing, "")
							If (m_ControllerCaps(ControllerCapabilities.IS_SUC) = clsControllerCaps.CapResult.Yes) Then
								LogInfo(gFriendlyName & " is the SIS for the network.", Nothing, "")
								Exit While
							ElseIf (m_ControllerCaps(ControllerCapabilities.NODEID_SERVER_PRESENT) = clsControllerCaps.CapResult.Yes) Then
								tSISDev = Nothing
								Try
									tSISDev = gZWave.Find_Root_Device_Using_ZWave_NodeID(MyNetwork.SISNodeID)
								Catch
									tSISDev = Nothing
								End Try
								If (Not (tSISDev Is Nothing)) Then
									LogInfo(gFriendlyName & " is an Inclusion Controller and " & DeviceName(tSISDev) & " is the SIS for the network.", Nothing, "")
								Else
									LogInfo(gFriendlyName & " is an Inclusion Controller and Node " & MyNetwork.SISNodeID.ToString & " is the SIS for the network.", Nothing, "")
								End If
								Exit While ' done, do not do anything.
							End If
						ElseIf (MyNetwork.SISNodeIDRetrieved = True And MyNetwork.SISNodeID = 0) Then
							' there is no SUC/SIS (Virtual node probably)
							If (m_ControllerCaps(ControllerCapabilities.IS_SUC) = clsControllerCaps.CapResult.Yes) Then
								' the controller is a suc
								LogInfo(gFriendlyName & " is a SUC or SIS for this network.", Nothing, "")
								Exit While ' done, do not do anyting
							End If

							' Only a real primary controller in a network without a SIS goes on to
							' try to become the SIS.
							If (m_ControllerCaps(ControllerCapabilities.IS_REAL_PRIMARY) = clsControllerCaps.CapResult.Yes) Then
								' the controller is a primary
								LogInfo(gFriendlyName & " is the Primary Controller for this network.", Nothing, "")
							Else
								Exit While ' Do nothing... don't try to set SIS if this controller isn't a primary.
							End If


							' since there is no sis we must assume we want to become the SIS ourselves.
							If (Not (ControllerSupports.Supports(FUNC.ZW_SET_SUC_NODE_ID))) Then
								LogInfo(gFriendlyName & " Controller does not support ZW_SET_SUC_NODE_ID", Nothing, "")
								Exit While
							Else
								' we support this function, so try and set ourselves to the SIS.
								' if we are the primary controller (and this if statement should only execute for that type of controller)

								' but don't do it if the function call is going to crash the controller... (check app notes)

								If (ControllerResetState = Controller_Reset_States.RESET_STARTING) Then
									LogInfo(gFriendlyName & " Exiting set SUC/SET controller is in reset starting state.", Nothing, "")
									Exit While
								End If

								If (m_ControllerCaps(ControllerCapabilities.IS_REAL_PRIMARY) = clsControllerCaps.CapResult.No) Then
									LogInfo(gFriendlyName & "is not primary so cannot set as SUC/SIS", Nothing, "")
									Exit While
								End If

								' The set-SUC call is attempted whenever the node list is not
								' Nothing, and the loop exits after logging whichever of the three
								' results comes back.
								If (Not (tmpNL Is Nothing)) Then
									LogInfo(gFriendlyName & " attempting to set as SUC/SIS...", Nothing, "")

									Select Case Friend_FUNC_ID_ZW_SetSUCNodeID(CTRL_Node, True, True, True)
										Case ZW_ConstantsEnums.TripleBoolean.e_Error
											LogError("The plug-in attempted to make " & gFriendlyName & " a SIS (Static Information Server) and it failed.  No further information is available.", Nothing, "")
										Case ZW_ConstantsEnums.TripleBoolean.f_False
											LogWarning("The plug-in attempted to make " & gFriendlyName & " a SIS (Static Information Server) and it failed. Is the controller the Primary controller and a Staic Library?", Nothing, "")
										Case ZW_ConstantsEnums.TripleBoolean.t_True
											LogInfo(gFriendlyName & " has successfully been made the SIS for this network.", Nothing, "")
									End Select
									Exit While
								End If
								LogInfo(gFriendlyName & " will not attempt to set as SUC/SIS as either NL is nothing or NL.Count is not 1", Nothing, "")
								If (Not (tmpNL Is Nothing) AndAlso tmpNL.Count <> 1) Then
									LogInfo(gFriendlyName & " will not attempt to set as SUC/SIS as NL.Count is not 1, its " & tmpNL.Count.ToString, Nothing, "")
								End If
							End If
						End If
						Exit While
					End While
				End If
			End If
		End If

		' A failure restoring associations is logged only with debug logging on and does not stop
		' initialization.
		Try
			RestoreAssociations()
		Catch ex As Exception
			If (gDebugLog) Then
				LogDebug("Exception restoring associations to " & gFriendlyName & ": " & ex.Message, Nothing, "")
			End If
		End Try
		If (HSPI.mvarShutDown) Then Exit Sub
		' InitFull is set before the one-time FINISHED banner; FirstInit limits that banner to the
		' first successful run.
		InitFull = True
		If (FirstInit = True) Then

			LogInfo(gFriendlyName & ": ......................................................................", Nothing, "")
			LogInfo(gFriendlyName & ": .............................. FINISHED ..............................", Nothing, "")
			LogInfo(gFriendlyName & ": ......................................................................", Nothing, "")
			FirstInit = False
		End If

		Try
			If (HSPI.mvarShutDown) Then Exit Sub
			' Check_Devices runs on the thread pool, so InitProcDone below is set without waiting
			' for it to finish.
			ThreadPool.QueueUserWorkItem(AddressOf Check_Devices, Me)
		Catch ex As Exception
			LogError(gFriendlyName & ": Failed to launch Check_Devices procedure from InitProc: " & ex.Message, Nothing, "")
		End Try

		LogDebug("PROCEDURE: InitProc - FINISHED", Nothing, "")
		InitProcDone.Set()
	End Sub

	''' <summary>
	''' Reads 32 bytes of controller memory starting at &amp;H19F8 + (node - 1) * 5 and copies the
	''' first 5 into bytes, which must hold at least 5 entries. For node 3 the address is &amp;H19F8
	''' + 10 = &amp;H1A02. Returns False if the read does not finish.
	''' </summary>
	Friend Function GetNodeFromEEPROM(node As Integer, bytes() As Byte) As Boolean
		Dim cfk As ZW_Response_Frame_Keys

		MemID += 1
		cfk = FUNC_ID_MEMORY_GET_BUFFER(&H19F8 + ((node - 1) * 5), 32, False)
		If (Not (WaitForFinish(cfk, "GetNodesListFromEEProm", True, False))) Then
			Return False
		End If
		Dim i As Integer
		For i = 0 To (5 - 1)
			bytes(i) = MemoryBuffer(i)
		Next
		Return True
	End Function

	''' <summary>
	''' Dumps controller memory to the HomeSeer log in 32-byte blocks from offset upward. A failed
	''' read waits 100 ms and retries the same offset; a successful one logs the block and moves on
	''' 32 bytes.
	''' </summary>
	Friend Sub GetNodesListFromEEProm(offset As Integer)
		Dim cfk As ZW_Response_Frame_Keys
		Dim sbV As String = ""
		Dim cBytes As Integer = 1
		Dim bStart As Boolean
		Do
			MemID += 1
			Try
				cfk = FUNC_ID_MEMORY_GET_BUFFER(offset, 32, False)
			Catch
				' Any exception while building the request, such as an offset out of range, ends
				' the dump.
				Console.WriteLine("Overflow in GetNodesListFromEEProm")
				Exit Do
			End Try

			bStart = WaitForFinish(cfk, "GetNodesListFromEEProm", True, False)
			If (Not (bStart)) Then
				Thread.Sleep(100)
				cBytes += 1
				If (cBytes > 1024) Then Exit Do
			Else
				Dim i As Integer
				For i = 0 To (32 - 1)
					Dim tm As String
					tm = MemoryBuffer(i).ToString("x2")
					' Bytes other than 00 and ff are shown in red, so a value like 3c stands out
					' among blank memory.
					If (Not ((tm = "00") Or (tm = "ff"))) Then tm = "<font color='red'>" & tm & "</font>"
					If (sbV.Trim = "") Then
						sbV = tm
					Else
						sbV &= "-" & tm
					End If
				Next
				' The block is wrapped in a monospace font so the hex columns line up in the log.
				sbV = "<font face='courier'>" & sbV & "</font>"
				hs.WriteLog("MEM " & offset.ToString, sbV)

				sbV = ""
				offset += 32
				cBytes += 1
				' cBytes starts at 1 and counts failed reads too, so the loop stops after 1024
				' reads in all; with no failures that is 1024 32-byte blocks, which is 32768 bytes.
				If (cBytes > 1024) Then Exit Do
			End If
		Loop
	End Sub

	''' <summary>
	''' Handles NVM backup/restore frames only when a response object is already registered under
	''' NVM_BACKUP_RESTORE and the current MemID; otherwise the frame is dropped. Requests are only
	''' logged, while a response stores the frame, marks it received and complete, and writes the
	''' object back so a waiter on that key sees it finished.
	''' </summary>
	Private Sub RR_NVRAM_BACKUP_RESTORE_BUFFER(ByVal RR As RR, ByVal Frame() As Byte)
		Try
			If (Response(ResponseKey(FUNC.NVM_BACKUP_RESTORE, MemID)) Is Nothing) Then
				LogDebug(gFriendlyName & ": NVRAM_BACKUP_RESTORE " & RR.ToString & " received, Response not set - frame NOT processed.", Nothing, "")
				Exit Sub
			End If
			If (RR = RR.Request) Then
				If (gDebugLog) Then LogDebug(gFriendlyName & ": REQUEST: NVRAM_BACKUP_RESTORE, Frame=" & Debug_Frame(Frame), Nothing, "")
			ElseIf (RR = RR.Response) Then
				If (gDebugLog) Then LogDebug(gFriendlyName & ": RESPONSE: NVRAM_BACKUP_RESTORE, Frame=" & Debug_Frame(Frame), Nothing, "")
				Dim c As Response_Frame_Object = Response(ResponseKey(FUNC.NVM_BACKUP_RESTORE, MemID))
				If (Not (c Is Nothing)) Then
					c.Frame = Frame
					c.Received = True
					c.Complete = True
					Response(ResponseKey(FUNC.NVM_BACKUP_RESTORE, MemID)) = c
				End If
			End If
		Catch ex As Exception
			LogError(gFriendlyName & ": Exception processing NVRAM_BACKUP_RESTORE/" & RR.ToString & "=" & ex.Message, Nothing, "")
		End Try
	End Sub
End Class
End Namespace
