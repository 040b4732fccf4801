Option Strict Off
Option Explicit On

Imports System.Threading

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Imports System.Web
Imports System.Threading.Thread

Imports HomeSeerAPI
Imports Scheduler
Imports Enums = HomeSeerAPI.Enums


Imports System.Web.Script.Serialization

Imports Zensys.ZWave
Imports Zensys.ZWave.Xml
Imports Zensys

Namespace HSPI_ZWave
Partial Friend Class clsZwave

	Friend Function Execute_ZWave_Controller_Scene(ByRef zd As clsZWaveDevice, ByVal Activate As Boolean, ByRef SEND_OPTIONS As Long, ByRef dstat As Integer, Optional ByVal No_Queue As Boolean = False) As Boolean
		If zd Is Nothing Then Return False
		Const Opf As String = "Execute_ZWave_Controller_Scene"

		Dim slvls As New List(Of ScenePair)

		Dim slvlsAdd As New List(Of ScenePair)
		Dim slvlsSBAdd As New List(Of ScenePair)
		Dim slvlsSMAdd As New List(Of ScenePair)

		Dim znode As String = ""

		Dim znodeNS As String = ""

		Dim DeviceActionUpdated As Boolean = False
		Dim Element As ScenePair

		Dim slvlsNS As New List(Of ScenePair)

		Dim slvlsNSSB As New List(Of ScenePair)
		Dim slvlsNSSM As New List(Of ScenePair)

		Dim SceneDevice As clsZWaveDevice

		Util.LogDebug("Controller Scene: Start", Nothing, "")
		Try
			' The saved-scene path is used only when the scene is not manual and has a name.
			' Otherwise, only the manual path runs.
			If zd.ZWData.Scene.IsManual = False Then
				If Not String.IsNullOrEmpty(zd.ZWData.Scene.SceneName.Trim) Then
					Dim sc As clsZWScene = Nothing
					Try
						' A lookup failure is treated as a missing scene, which leads to the
						' manual path.
						sc = MyNetwork().Scene_Get(zd.ZWData.Scene.SceneName.Trim)
					Catch ex As Exception
						sc = Nothing
					End Try
					If sc IsNot Nothing Then
						Util.LogDebug("Controller Scene: Valid Scene", Nothing, "")
						If sc.AllSceneData_Array IsNot Nothing Then
							If sc.AllSceneData_Array.Length >= 1 Then
								Dim iSceneID As Integer = -1
								' HomeScene takes priority over AspireScene. A scene ID must fit 1
								' to 255.
								If sc.HomeScene > 0 And sc.HomeScene < 256 Then
									iSceneID = sc.HomeScene
								ElseIf sc.AspireScene > 0 And sc.AspireScene < 256 Then
									iSceneID = sc.AspireScene
								Else
									'we have a new Scene!
									sc.HomeScene = FindFreeSceneID()
									iSceneID = sc.HomeScene
									Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWScene, sc, 0)
								End If
								If iSceneID < 1 Or iSceneID > 255 Then
									Util.LogError("Could not activate saved scene " & sc.SceneName & ", the Scene ID is invalid.", Nothing, "")
									Return False
								End If
								Dim LeveledDevice As clsZWaveDevice = Nothing
								Dim sd As clsZWSceneData = Nothing
								For c = 0 To sc.AllSceneData_Array.Length - 1
									sd = sc.AllSceneData_Array(c)
									If sd IsNot Nothing Then
										SceneDevice = Nothing
										Try
											SceneDevice = DM.Device_Get(sd.dvRef)
										Catch SD_exc As Exception
											SceneDevice = Nothing
										End Try
										If SceneDevice IsNot Nothing Then
											' Devices supporting scene actuator configuration are
											' triggered by one scene activation. Others must be
											' set directly to their stored level.
											If SceneDevice.ZWRoot.CheckClass(ZWSVC_CC_ENUM.COMMAND_CLASS_SCENE_ACTUATOR_CONF) Then
												'SC/Non-SC devices
												'Add this device to the list:
												'Send a SC on and off
												If String.IsNullOrEmpty(znode) Then
													znode = SceneDevice.Node_ID.ToString
												Else
													znode = znode & "," & SceneDevice.Node_ID.ToString
												End If
												Element = New ScenePair
												Element.zd = SceneDevice
												Element.Node = SceneDevice.Node_ID
												If SceneDevice.ZWData IsNot Nothing Then
													Element.Instance = SceneDevice.ZWData.CommandClass_Instance
												End If
												' slvls holds every member for de-activation, and
												' slvlsAdd holds only the scene-capable ones for the
												' scene activation.
												slvls.Add(Element)
												slvlsAdd.Add(Element)

												' Multilevel is checked first, so a device
												' supporting both classes is always sent a
												' multilevel set.
												If SceneDevice.ZWRoot.CheckClass(ZWSVC_CC_ENUM.COMMAND_CLASS_SWITCH_MULTILEVEL) Then
													slvlsSMAdd.Add(Element)
												Else
													If SceneDevice.ZWRoot.CheckClass(ZWSVC_CC_ENUM.COMMAND_CLASS_SWITCH_BINARY) Then
														slvlsSBAdd.Add(Element)
													End If
												End If

												DeviceActionUpdated = True


											Else
												'non-SC devices:
												'Add this device to the list:
												If String.IsNullOrEmpty(znodeNS) Then
													znodeNS = SceneDevice.Node_ID.ToString
												Else
													znodeNS = znodeNS & "," & SceneDevice.Node_ID.ToString
												End If
												Element = New ScenePair
												Element.zd = SceneDevice
												Element.Node = SceneDevice.Node_ID
												Element.Level = sd.Level
												If SceneDevice.ZWData IsNot Nothing Then
													Element.Instance = SceneDevice.ZWData.CommandClass_Instance
												End If
												slvlsNS.Add(Element)
												If SceneDevice.ZWRoot.CheckClass(ZWSVC_CC_ENUM.COMMAND_CLASS_SWITCH_MULTILEVEL) Then
													slvlsNSSM.Add(Element)
												Else
													If SceneDevice.ZWRoot.CheckClass(ZWSVC_CC_ENUM.COMMAND_CLASS_SWITCH_BINARY) Then
														slvlsNSSB.Add(Element)
													End If
												End If
												slvls.Add(Element)

												DeviceActionUpdated = True


											End If

										End If
									End If
								Next
								If slvlsAdd.Count > 0 Then
									If Activate = True Then 'only do if we are activating
										Util.LogDebug("Activating CONTROLLER SAVED scene " & iSceneID.ToString & " on nodes " & znode & " to Level " & If(sd Is Nothing, "", sd.Level.ToString) & " at Ramp Rate " & sc.RampRate.ToString, Nothing, "")
										' All scene-capable nodes are sent in one call as a
										' comma-separated list, for example "5,7,12".
										dstat = Set_Scene_Activate(znode, iSceneID, sc.RampRate, No_Queue)
										DeviceActionUpdated = True
									End If
								End If

								If slvlsNS IsNot Nothing Then
									If slvlsNS.Count > 0 Then
										If Activate = True Then 'only do if we are activating
											'enumerate the list, and activate each.
											If slvlsNS.Count = slvlsNSSM.Count + slvlsNSSB.Count Then
												'we can use a switch/multilevel set, and a switch/binary set:
												For Each Element In slvlsNS
													' A failure on one device is swallowed so the
													' remaining devices are still set.
													Try
														Util.LogDebug("Activating CONTROLLER SAVED scene " & iSceneID.ToString & " on non-Scene device node " & Element.Node.ToString & " to Level " & Element.Level.ToString, Nothing, "")
														Dim tempScenePairs As New List(Of ScenePair)
														tempScenePairs.Add(Element)
														If Element.zd.ZWRoot.CheckClass(ZWSVC_CC_ENUM.COMMAND_CLASS_SWITCH_MULTILEVEL) Then
															dstat += Set_SwitchMultilevel_Real(Element.Level, tempScenePairs, No_Queue)
														Else
															dstat += Set_SwitchBinary_Real(Element.Level, tempScenePairs, No_Queue)
														End If
														DeviceActionUpdated = True
													Catch e3 As Exception

													End Try
												Next
											Else
												For Each Element In slvlsNS
													Try
														Util.LogDebug("Activating CONTROLLER SAVED scene " & iSceneID.ToString & " on non-Scene device node " & Element.Node.ToString & " to Level " & Element.Level.ToString, Nothing, "")
														Dim tempScenePairs As New List(Of ScenePair)
														tempScenePairs.Add(Element)
														dstat += Set_Basic_Real(CByte(Element.Level), tempScenePairs, No_Queue)
														DeviceActionUpdated = True
													Catch e3 As Exception

													End Try
												Next
											End If
										End If
									End If
								End If

								' De-activation sends no scene command. Members are switched off
								' directly with level 0.
								If Activate = False Then
									If slvls.Count > 0 Then 'if we have 0 things to set once scene has been activated, then don't do anything.
										Util.LogDebug("De-Activating CONTROLLER SAVED scene " & iSceneID.ToString & " on nodes " & znode, Nothing, "")
										'De-Activate ourselves:
										If slvlsAdd.Count > 0 Then
											If slvlsAdd.Count = slvlsSMAdd.Count + slvlsSBAdd.Count Then
												'we can use a switch/multilevel set, and a switch/binary set:
												If slvlsSBAdd.Count > 0 Then
													' dstat is overwritten here, so when both lists are
													' used, the multilevel result is the one kept.
													dstat = Set_SwitchBinary_Real(0, slvlsSBAdd, No_Queue)
												End If
												If slvlsSMAdd.Count > 0 Then
													dstat = Set_SwitchMultilevel_Real(0, slvlsSMAdd, No_Queue)
												End If
											Else
												dstat = Set_Basic_Real(0, slvlsAdd, No_Queue)
											End If
										End If

										If slvlsNS.Count > 0 Then
											'De-Activate the non-scene devices.
											If slvlsNS.Count = slvlsNSSM.Count + slvlsNSSB.Count Then
												'we can use a switch/multilevel set, and a switch/binary set:
												If slvlsNSSB.Count > 0 Then
													dstat = Set_SwitchBinary_Real(0, slvlsNSSB, No_Queue)
												End If
												If slvlsNSSM.Count > 0 Then
													dstat = Set_SwitchMultilevel_Real(0, slvlsNSSM, No_Queue)
												End If
											Else
												dstat = Set_Basic_Real(0, slvlsNS, No_Queue)
											End If
										End If

										DeviceActionUpdated = True

									End If
								End If
								' The LEDs are updated on this controller and on every other
								' device bound to the same HomeScene. zd is skipped by dvRef so
								' its LED is not set twice.
								If IsCooperSceneController(zd) Then
									Set_Cooper_LEDs(zd, Activate, False, No_Queue)	'only need to do this once.
									'find all other Cooper Scene Controllers capable of being bound to this scene, and address their LEDs too...
									Dim myDevices As List(Of clsZWaveDevice) = Nothing
									Dim Network As clsZWNetwork_V3dot0 = DM.Network_Get(zd.ZWRoot.HomeIDRaw)
									myDevices = Network.MyDevices
									For Each device As clsZWaveDevice In myDevices
										If device Is Nothing Then Continue For
										If device.ZWData.Scene IsNot Nothing Then
											If device.ZWData.Scene.HomeScene = iSceneID And device.dvRef <> zd.dvRef Then
												Set_Cooper_LEDs(device, Activate, False, No_Queue)
											End If
										End If
									Next
								End If
								' If the saved scene produced no action, control falls through to
								' the manual scene below.
								If DeviceActionUpdated = True Then
									Return True
								End If
							End If
						End If
					Else
						'does not exist !? - drop down to manual.
					End If
				End If
			End If
		Catch e As Exception
			Util.LogError("Executing saved Z-Wave scene for " & Util.DeviceName(zd) & " : " & e.Message, Nothing, "")
			Return False
		End Try
		Util.LogDebug("Controller Scene: Manual", Nothing, "")
		'manual:
		DeviceActionUpdated = False
		Try
			' The lists are reset so that members found by the saved-scene attempt are not sent
			' again.
			slvls.Clear()
			slvlsNS.Clear()
			slvlsAdd.Clear()

			znode = "" : znodeNS = ""
			' The manual path needs a HomeScene of 1 to 255. Otherwise, nothing is sent and the
			' function still returns True.
			If zd.ZWData.Scene.HomeScene > 0 And zd.ZWData.Scene.HomeScene < 256 Then
				Dim iSceneID As Integer = zd.ZWData.Scene.HomeScene
				Dim iRampRate As Integer = zd.ZWData.Scene.RampRate
				If zd.ZWData.Scene.Count < 1 Then
				Else 'this is our actual item to action (command class to send to the nodes)
					For Each sd As clsZWSceneData In zd.ZWData.Scene.AllSceneData_Array
						If sd Is Nothing Then Continue For
						' The controller's own node is never sent a command. Entries with a delay
						' of 1 or more go to the delayed branch instead.
						If sd.NodeID <> zd.API.CTRL_Node And sd.Delay < 1 Then

							' Within this block iSceneID is already 1 to 255, so the comparison
							' with Nothing (0) never matches. Only NonSceneCapable routes an entry
							' here.
							If sd.NonSceneCapable = True Or iSceneID = Nothing Then
								'non-scene capable devices MUST receive a SET VALUE ON DIRECTLY, as 
								'they will not respond to SCENE ACTIVATION SET commands.
								If String.IsNullOrEmpty(znodeNS) Then
									znodeNS = sd.NodeID.ToString
								Else
									znodeNS = znodeNS & "," & sd.NodeID.ToString
								End If
								Element = New ScenePair
								Try
									Element.Node = sd.NodeID
								Catch e_node_empty As Exception
									Element.Node = Nothing
								End Try
								If Element.Node > 0 Then
									Try
										Element.Level = sd.Level
									Catch e_lev_empty As Exception
										' 99 is used only if reading the stored level throws.
										Element.Level = 99
									End Try
								End If
								Try
									' The instance is looked up only for dvRef above 1. Otherwise,
									' Instance keeps its default.
									If sd.dvRef > 1 Then
										Dim dev As clsZWaveDevice = Nothing
										Try
											dev = DM.Device_Get(sd.dvRef)
										Catch excp As Exception
											dev = Nothing
										End Try
										If dev IsNot Nothing Then
											If dev.ZWData IsNot Nothing Then
												Element.Instance = dev.ZWData.CommandClass_Instance
											End If
										End If
									End If
								Catch e_inst_empty As Exception

								End Try
								slvlsNS.Add(Element)
								slvls.Add(Element)
								DeviceActionUpdated = True
							Else
								'SC/Non-SC devices
								'Add this device to the list:
								'Send a SC on and off
								If String.IsNullOrEmpty(znode) Then
									znode = sd.NodeID.ToString
								Else
									znode = znode & "," & sd.NodeID.ToString
								End If
								Element = New ScenePair
								Try
									Element.Node = sd.NodeID
								Catch e_node_empty As Exception
								End Try
								Try
									If sd.dvRef > 1 Then
										Dim dev As clsZWaveDevice = Nothing
										Try
											dev = DM.Device_Get(sd.dvRef)
										Catch excp As Exception
											dev = Nothing
										End Try
										If dev IsNot Nothing Then
											If dev.ZWData IsNot Nothing Then
												Element.Instance = dev.ZWData.CommandClass_Instance
											End If
										End If
									End If
								Catch e_inst_empty As Exception

								End Try
								slvlsAdd.Add(Element)
								slvls.Add(Element)

								DeviceActionUpdated = True
							End If
						Else
							' Entries with a delay are not sent now. Instead, the On or Off
							' control of the first device using that node is queued to run Delay
							' seconds from now. For example, Delay 30 runs 30 s after this call.
							If sd.Delay > 0 Then	'This is not activated.
								'device has to wait X amount of time before activating. sd.Delay holds the delay value, sd.dvRef holds the device's ID, sd.NodeID holds the NodeID.
								Dim SD_dev As clsZWaveDevice = Nothing
								Try
									SD_dev = Find_First_Device_Using_ZWave_NodeID(sd.NodeID)
								Catch SD_excp As Exception
									SD_dev = Nothing
								End Try
								If SD_dev Is Nothing Then
									'nf
								Else

									Dim SD_cc As HomeSeerAPI.CAPI.CAPIControl = Nothing
									Try
										SD_cc = hs.CAPIGetSingleControl(SD_dev.dvRef, True, CStr(Util.IIf(Activate, "On", "Off")), False, False)
									Catch Err As Exception
										SD_cc = Nothing
									End Try
									If SD_cc Is Nothing Then
									Else
										'Got the CAPIControl in question. Setup a Delayed_Execute request now.
										'put into the queue, a new Object that holds the captured state of what we need...
										'This will then kick off a thread, and wait until the control is to run.
										Dim newQObj As New DelayedExecute_Obj
										newQObj.CC = SD_cc
										newQObj.RunAt = DateTime.Now.AddSeconds(sd.Delay)
										DelayedExecute_EnQueue(newQObj)
									End If

									' This counts as an action whenever the device was found, even
									' if no matching control was found or queued.
									DeviceActionUpdated = True
								End If
							End If
						End If
					Next
				End If
				If slvlsAdd.Count > 0 Then
					Try
						If Activate = True Then
							Util.LogDebug("Activating CONTROLLER MANUAL scene " & iSceneID.ToString & " on nodes " & znode & " at Ramp Rate " & iRampRate.ToString, Nothing, "")
							dstat = Set_Scene_Activate(znode, iSceneID, iRampRate, No_Queue)
							DeviceActionUpdated = True
						End If
					Catch e As Exception
						Util.LogError("Executing manual Z-Wave scene (dstat=" & dstat.ToString & ") for " & Util.DeviceName(zd) & " : " & e.Message, Nothing, "")
						Return False
					End Try
				Else
					' With no scene-capable members, dstat restarts at 0, so the per-device
					' results below add up from zero.
					dstat = Nothing
				End If
				If slvlsNS IsNot Nothing Then
					If slvlsNS.Count > 0 Then
						'enumerate the list, and activate each.
						For Each Element In slvlsNS
							Try
								If Activate = True Then
									Util.LogDebug("Activating CONTROLLER MANUAL scene " & iSceneID.ToString & " on non-Scene device node " & Element.Node.ToString & " to Level " & Element.Level.ToString, Nothing, "")
									Dim tempScenePairs As New List(Of ScenePair)
									tempScenePairs.Add(Element)
									dstat += Set_Basic_Real(CByte(Element.Level), tempScenePairs, No_Queue)
									DeviceActionUpdated = True
								End If
							Catch e3 As Exception

							End Try
						Next
					End If
				End If
				If Activate = False Then
					If slvls.Count > 0 Then 'if we have 0 things to set once scene has been activated, then don't do anything.
						Util.LogDebug("De-Activating CONTROLLER MANUAL scene " & iSceneID.ToString & " on nodes " & znode & znodeNS, Nothing, "")

						' Manual de-activation sends one Basic 0 to every member, scene-capable or
						' not.
						dstat = Set_Basic_Real(0, slvls, No_Queue)

						DeviceActionUpdated = True
					End If
				End If
				If IsCooperSceneController(zd) Then
					Set_Cooper_LEDs(zd, Activate, False, No_Queue)	'only need to do this once.
					'find all other Cooper Scene Controllers capable of being bound to this scene, and address their LEDs too...
					Dim myDevices As List(Of clsZWaveDevice) = Nothing
					Dim Network As clsZWNetwork_V3dot0 = DM.Network_Get(zd.ZWRoot.HomeIDRaw)
					myDevices = Network.MyDevices
					For Each device As clsZWaveDevice In myDevices
						If device Is Nothing Then Continue For
						If device.ZWData.Scene IsNot Nothing Then
							' iSceneID is 1 to 255 here, so only the HomeScene and dvRef tests
							' decide which devices are included.
							If iSceneID <> Nothing And device.ZWData.Scene.HomeScene = iSceneID And device.dvRef <> zd.dvRef Then
								Set_Cooper_LEDs(device, Activate, False, No_Queue)
							End If
						End If
					Next
				End If
				If DeviceActionUpdated = True Then
					Return True
				End If
			End If
		Catch e As Exception
			Util.LogError("Executing manual Z-Wave scene for " & Util.DeviceName(zd) & " (" & Util.Erl().ToString & "): " & e.Message, Nothing, "")
			Return False
		End Try
		Return True
	End Function


	Friend Sub DelayedExecute_EnQueue(ByVal QObj As DelayedExecute_Obj)
		Const Opf As String = "DelayedExecute_EnQueue"
		If DelayedExecute_Queue Is Nothing Then DelayedExecute_Queue = New Queue
		If DelayedExecute_Threads Is Nothing Then DelayedExecute_Threads = New List(Of Threading.Thread)

		If QObj Is Nothing Then
			Exit Sub
		Else
			SyncLock DelayedExecute_Queue.SyncRoot
				DelayedExecute_Queue.Enqueue(QObj)	'add it to the Queue...
			End SyncLock
		End If
		' One thread is started per queued object. It sleeps until that object's RunAt, so several
		' delays can run at the same time.
		Dim nThread As New Threading.Thread(AddressOf DelayedExecute_Proc)
		nThread.Name = "Delayed_Execute_Enqueued_" & Util.GTS()
		nThread.Start()

		DelayedExecute_Threads.Add(nThread)

		'Do a RoutineCleaning
		Dim i As Integer = 0
		' Dead or empty thread entries are removed without advancing the index. Cleaning only runs
		' while more than one entry is tracked, so at least one entry is always left in the list.
		Do
			If DelayedExecute_Threads.Count > 1 AndAlso i < DelayedExecute_Threads.Count Then
				Dim sThread As Threading.Thread = DelayedExecute_Threads.Item(i)
				If sThread Is Nothing Then
					Try
						DelayedExecute_Threads.RemoveAt(i)
					Catch ex As Exception
					End Try
					Continue Do
				Else 'has the thread ended?
					If sThread.IsAlive = False Then
						Try
							DelayedExecute_Threads.RemoveAt(i)
						Catch ex As Exception
						End Try
						Continue Do
					End If
				End If
				i += 1
				If i < DelayedExecute_Threads.Count Then Continue Do

			End If
			Exit Do
		Loop
	End Sub

	Private Sub DelayedExecute_Proc()
		Const Opf As String = "DelayedExecute_Proc"
		If DelayedExecute_Queue Is Nothing Then DelayedExecute_Queue = New Queue
		If DelayedExecute_Threads Is Nothing Then DelayedExecute_Threads = New List(Of Threading.Thread)

		'pop off the top element, and act on it:
		If DelayedExecute_Queue.Count < 1 Then
			Exit Sub
		End If

		Dim QObj As DelayedExecute_Obj = Nothing
		' This event is never set, so WaitOne below only serves as a timed sleep until RunAt.
		Dim TmpMRE As Threading.ManualResetEvent = Nothing

		' Every delayed thread takes whatever object is at the front of the queue, not the one it
		' was started for. This works because there is one thread per enqueued object, so each
		' object is still taken exactly once.
		SyncLock DelayedExecute_Queue.SyncRoot
			QObj = DelayedExecute_Queue.Dequeue	'get the top object.
		End SyncLock

		'quick sanity checks before sub continues
		If QObj Is Nothing Then
			Exit Sub
		End If
		If QObj.CC Is Nothing Then	'and quick sanity check again:
			Exit Sub
		End If

		'wait for X seconds until we run the control:
		If QObj.RunAt = Nothing Then
		Else
			Dim frontDate As DateTime = QObj.RunAt
			Dim diffDates As TimeSpan = frontDate.Subtract(DateTime.Now)

			'diffDates now contains the time to wait from NOW until the command is to execute...
			If diffDates.TotalMilliseconds < 1 Then
			Else
				TmpMRE = New Threading.ManualResetEvent(False)
				Try
					TmpMRE.WaitOne(diffDates, True)
				Finally
					TmpMRE.Close()
				End Try
			End If
		End If

		Dim TempQo As New List(Of CAPI.CAPIControl) From {
			QObj.CC
		}
		Dim myDevice As clsZWaveDevice = Nothing
		' If the device for the control's Ref is not found, the control is dropped, but Done is
		' still set.
		myDevice = DM.Device_Get(QObj.CC.Ref)
		If myDevice IsNot Nothing Then
			With myDevice
				.API.ExecNow_ZWave(TempQo, False)
			End With
		End If

		'declare as Done:
		QObj.Done = True

	End Sub


	Friend Function Set_Cooper_LEDs(ByRef zd As clsZWaveDevice, ByRef Activate As Boolean, Optional ByVal QueryOnly As Boolean = False, Optional ByVal DoNotQueueCommand As Boolean = False) As Boolean
		'This device supports the DeviceActions / Configuration variable tricks...returns TRUE if handled.
		Const Opf As String = "Set_Cooper_LEDs"
		Try
			If zd Is Nothing Then Return False

			If zd.API Is Nothing Then Return False
			'need to find the value of the LEDs, and set available flags here.
			If IsCooperSceneController(zd) Then
				'of course, the Cooper Scene Controller does not have variables that allow us to set LEDs on the device independently of a scene change.
				'But, this, we can actually QUERY and determine the state of the scene LEDs, because they are reported BACK to us on certain activations!
				If InvalidNode(zd.Node_ID) Then Return False
				' The current mask is read first so that setting one button's LED keeps the other
				' buttons' LEDs as they were. A negative status means the read failed, and nothing
				' is changed.
				Dim destatus As Integer = zd.API.App.INDICATOR_INDICATOR_GET_queued(zd.Node_ID, eWaitOrNot.Wait, DoNotQueueCommand)
				If destatus < 0 Then
					Util.LogWarning("LED Indicator action for " & Util.DeviceName(zd) & " could not be completed because the current state of the indicator could not be determined.", Nothing, "")
					Return False
				ElseIf QueryOnly Then
					'check for deviceinfo:
					Try
						' In query mode, only the bit for this controller's button is tested and
						' nothing is sent to the device.
						If destatus And (Math.Pow(2, zd.ZWData.Scene_Button - 1)) Then
							Return True
						Else
							Return False
						End If
					Catch ex As Exception
						Return False
					End Try
				ElseIf Activate Then
					' Button n maps to bit n-1 of the indicator mask. For example, with mask 5
					' (buttons 1 and 3 lit), switching off button 3 gives 5 And Not 4 = 1. Buttons
					' outside 1 to 5 leave the mask unchanged, but it is still sent.
					Select Case zd.ZWData.Scene_Button
						Case 1 : destatus = destatus Or 1
						Case 2 : destatus = destatus Or 2
						Case 3 : destatus = destatus Or 4
						Case 4 : destatus = destatus Or 8
						Case 5 : destatus = destatus Or 16
					End Select
				Else
					Select Case zd.ZWData.Scene_Button
						Case 1 : destatus = destatus And Not 1
						Case 2 : destatus = destatus And Not 2
						Case 3 : destatus = destatus And Not 4
						Case 4 : destatus = destatus And Not 8
						Case 5 : destatus = destatus And Not 16
					End Select
				End If

				zd.API.App.INDICATOR_INDICATOR_SET_Queued(zd.Node_ID, CByte(destatus), DoNotQueueCommand)

				' The device value is set to 255/ON or 0/OFF after the indicator SET, whether or
				' not the button number was in range.
				If Activate = True Then
					Util.UpdateValueMarkChange(zd, 255, "ON", "", "", False)
				Else
					Util.UpdateValueMarkChange(zd, 0, "OFF", "", "", False)
				End If

			Else
				Util.LogError("Set Cooper LEDs called for non qualified device: " & Util.DeviceName(zd), Nothing, "")
				Return False
			End If
		Catch e As Exception
			Util.LogError("Setting Cooper LEDs (" & Activate.ToString & ") for " & Util.DeviceName(zd) & " : " & e.Message, Nothing, "")
			Return False
		End Try
		Return True
	End Function

End Class
End Namespace
