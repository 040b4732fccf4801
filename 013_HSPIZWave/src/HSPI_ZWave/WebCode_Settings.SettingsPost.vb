#Region "Imports"
Option Explicit On
Imports Scheduler
Imports System.Web.HttpUtility
Imports System.Collections.Specialized
Imports HomeSeerAPI

#End Region

Namespace HSPI_ZWave
Partial Public Class WebCode_Settings
	Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder


	''' <summary>
	''' Applies one settings-page form post to a single Z-Wave device. Data is a URL-encoded query
	''' string, which is parsed into a NameValueCollection and scanned several times. The first scan
	''' handles naming, user-code, meter, multilevel and wake-up-timespan keys. The post then takes
	''' either the single SET_SETTING configuration write or the big case of named settings followed
	''' by scene saving. A save and a scene test close it. Results reach the page through the shared
	''' gLastConfigError and gLastConfigMessage strings.
	''' </summary>
	Friend Sub ZWave_Settings_POST(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByVal Data As String)

		' These four parts are filled only when the first scan meets a wakeup_interval_v2_timespan
		' key. The big case later rebuilds a TimeSpan from them. If no such key was posted they
		' stay 0, so the timespan-based wake-up path starts from 0 seconds. The minimum check can
		' reject that value when the device's wake-up limits are known.
		Dim wakeup_days, wakeup_hours, wakeup_minutes, wakeup_seconds As Integer

		' Both objects are dereferenced all through the method. A missing device or network ends
		' the post with nothing changed and no error text set.
		If zd Is Nothing Then Return
		If zNet Is Nothing Then Return

		Dim temp As Integer
		Dim cresult As String
		' Holds the outcome of the wake-up interval set calls. Each of the four named outcomes
		' sets the error text, and the queue-or-save decision is made from the same value
		' afterwards.
		Dim iresult As ZW_ConstantsEnums.eWakeUp_Interval_Set_Result
		' Set by branches that changed the device state held in memory. It is checked once, after
		' the main branches, to save the device record through DoDBConfigItem. An early Return
		' from an exception handler skips that save.
		Dim fNeedsUpdate As Boolean = False
		' Working copy of the device's scene. The scene-name branch can replace it after a rename,
		' and the scene-save branch writes it back to zd.ZWData.Scene.
		Dim s As clsZWScene = Nothing
		Dim parts As NameValueCollection
		Dim keyName As String = ""
		Dim keyValue As String = ""
		' subKeyName and subKeyValue are shared by every inner rescan of the form, so each inner
		' loop overwrites whatever the previous one left in them.
		Dim subKeyName As String = ""
		Dim subKeyValue As String = ""

		' ParseQueryString URL-decodes keys and values. Repeated keys are merged into one entry
		' whose value is comma-joined, so each key name appears once in the scans below.
		parts = ParseQueryString(Data)

		If parts Is Nothing Then Return
		' An empty post returns before any shared state is touched. The generic parameter number
		' therefore keeps its value from the previous post.
		If parts.Count < 1 Then Return

		' -1 marks that no generic parameter is selected. Only the parm_GENERIC branch sets it
		' again, and only for a number from 1 to 255, so any other non-empty post clears the
		' earlier selection.
		gLastGenericParmNumber = -1
		' Reading the scene before the scans lets the remove and add branches work on the scene
		' the device already holds.
		s = zd.ZWData.Scene

		' Later code stores into and compares these shared strings, so Nothing is turned into
		' empty text before any branch writes them.
		If gLastConfigError Is Nothing Then gLastConfigError = ""
		If gLastConfigMessage Is Nothing Then gLastConfigMessage = ""

		'Check for node naming post 
		Try
			' First scan: it handles the keys that own handlers process no matter what else was
			' posted. A naming-button id returns at once, so such a post never reaches the
			' configuration branches, the save or the scene test.
			For i As Integer = 0 To parts.Count - 1
				keyName = parts.GetKey(i)
				keyValue = parts(keyName).Trim
				If keyName Is Nothing Then Continue For
				If String.IsNullOrEmpty(keyName.Trim) Then Continue For
				If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
				Select Case keyName.Trim
					' The id value names the control that submitted the form. Only the four naming
					' buttons are acted on here; every other id falls through.
					Case "id"
						Select Case keyValue.Trim
							Case "buttGetName", "buttGetLocation", "buttSetName", "buttSetLocation"
								' The naming handler reads its own fields from the whole
								' collection, so it needs no values from this loop.
								Handle_ZWave_Node_Naming_Post(parts)
								Return
						End Select
					' Naming fields are matched exactly after trimming. Each matching key calls
					' the naming handler again, so a post with both a name and a location field
					' runs it once per field, and the scan then carries on.
					Case "txtNodeName", "txtNodeLocation", "cbNameFromDevice", "cbLocationFromDevice"
						Handle_ZWave_Node_Naming_Post(parts)
				End Select
				' The id key matches none of the handler keys below, so it is skipped here. Its
				' value is used afterwards to choose the SET_SETTING path or the scene test.
				If keyName = "id" Then Continue For
				' These keys are compared case-insensitively, except SM_dvref, which must match
				' exactly. Each handler receives the whole collection and reads its companion
				' fields from it.
				If keyName.Trim.ToLower = "user_code_current" Then
					Handle_ZWave_User_Code_Post(parts)
				ElseIf keyName.Trim.ToLower = "mp_divisor" Then
					Handle_ZWave_METER_PULSE_Post(parts)
				ElseIf keyName.Trim = "SM_dvref" Then
					Handle_ZWave_SWITCH_MULTILEVEL_Post(parts)
				ElseIf keyName.ToLower.Trim = "wakeup_interval_v2_timespan" Then
					Try
						Dim ts As TimeSpan
						If TimeSpan.TryParse(keyValue, ts) Then
							wakeup_days = ts.Days
							wakeup_hours = ts.Hours
							wakeup_minutes = ts.Minutes
							wakeup_seconds = ts.Seconds
						End If
					Catch ex As Exception
					End Try
				End If
			Next
		Catch ex As Exception
			' Any exception in the first scan is logged and also appended to the page. The whole
			' post is then abandoned, including the database save and the scene test.
			Util.LogError("Exception in SETTINGS POST Section 1=" & ex.Message, Nothing)
			Me.Append_Error("Exception in SETTINGS POST Section 1=" & ex.Message)
			Return
		End Try

		' A SET_SETTING id sets one configuration parameter described inside the id itself. In
		' that case the big case and the scene save are skipped, but the database save and the
		' scene-test scan still run.
		If parts("id") IsNot Nothing AndAlso parts("id").StartsWith("SET_SETTING") Then
			Try

				' Dropping the first four characters removes "SET_". Example: id
				' "SET_SETTING-3-4-7-1-12" gives argstr "SETTING-3-4-7-1-12". The value is read
				' from the form field with that exact name. Splitting on "-" then gives args(1)=3
				' as the kind, args(2)=4 as the class, args(3)=7 as argavrnode, args(4)=1 as the
				' size and args(5)=12 as the parameter number.
				Dim argstr As String = parts("id").Substring(4) 'Drop the SET_
				' Convert.ToInt32 of a missing field gives 0, while non-numeric text throws. An id
				' with fewer than six dash-separated parts throws at the indexing below. Both
				' failures are caught and only logged, so nothing is sent and fNeedsUpdate stays
				' False.
				Dim fResult As Integer = Convert.ToInt32(parts(argstr))
				Dim args() As String = argstr.Split(New Char() {"-"c})
				Dim config_size As Integer = CInt(args(4))
				Dim config_number As Integer = CInt(args(5))
				Dim argDevKind As Integer = CInt(args(1))
				Dim argDevClass As Integer = CInt(args(2))
				Dim argavrnode As Integer = CInt(args(3))
				' Non-empty text from CONFIGURATION_CONFIGURATION_SET is treated as a failed send.
				' The text becomes the error to show, and the parameter is queued on WakeUp_CQ so
				' it can be sent when the device next wakes. An empty result counts as success.
				cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, config_number, fResult, config_size)
				gLastConfigError = cresult
				If cresult <> "" Then
					' The queue is created lazily on the root device object, and every queuing
					' branch in this method repeats the same check before enqueuing.
					If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
					Dim qi As New clsWakeUp_Queue_Item
					' The queued item records the item type, parameter number and value.
					' config_size is not set on this item, whereas the generic branch sets it.
					qi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
					qi.config_number = CByte(config_number)
					qi.config_value = fResult
					zd.ZWRoot.WakeUp_CQ.Enqueue(qi)
				Else

					' ALPHA TEST ONLY
					If argDevKind = 12 And argDevClass = 1 And argavrnode = 515 And config_number = 5 Then
						'Changed OFF value for 0% dimmer...must update the VSVG pairs
						Dim dvDouble As clsZWaveDevice = zd.API(Nothing).gZWave.Find_Associated_Device_by_ccType(zd.Node_ID, Zensys.ZWave.CommandClasses.Types.SWITCH_MULTILEVEL, -1)
						' The related multilevel switch device is looked up by the same node
						' number. Its value/status pairs are then rebuilt from the posted
						' parameter value plus 3, so a posted 10 rebuilds them with 13. An
						' exception anywhere here goes to the handler below.
						dvDouble.API(Nothing).gZWave.Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SWITCH_MULTILEVEL_HSFC200(dvDouble, fResult + 3)
					End If

					' Only the success path marks the device for saving; a queued parameter leaves
					' fNeedsUpdate as it was.
					fNeedsUpdate = True
				End If
			Catch ex As Exception
				' Errors on this path are logged but not appended to the page. The method
				' continues to the save and scene-test steps.
				Util.LogError("Error attempting to set configuration parameter: " & ex.Message, Nothing)
			End Try
		Else
			' Holds the case selector for the key being processed. It is also put into the error
			' text if the big case throws.
			Dim base_ID As String = ""

			Try
				' Big case: each posted key is reduced to a base id and dispatched. Most branches
				' rescan the whole collection for a companion value key, so a branch acts only
				' when its trigger key and its value key arrive in the same post. Work that sets
				' fNeedsUpdate is saved after the loop, except in the generic branch, which saves
				' and returns by itself.
				For i As Integer = 0 To parts.Count - 1
					keyName = parts.GetKey(i)
					keyValue = parts(keyName).Trim
					If keyName Is Nothing Then Continue For
					If String.IsNullOrEmpty(keyName.Trim) Then Continue For
					If keyName = "id" Then Continue For
					base_ID = keyName
					If keyName.Trim.ToLower = "id" Then base_ID = keyValue.Trim
					' A key like "parm_GENERIC:1" becomes "parm_GENERIC". InStr is 1-based, so Mid
					' from position 1 with length InStr-1 keeps the text before the first colon.
					' Keys without a colon are used whole, except those starting
					' "remove_device_from_scene_". Those are grouped under one case while keyName
					' keeps the node number.
					If base_ID.Contains(":") Then
						base_ID = Mid(base_ID, 1, InStr(base_ID, ":") - 1)
					Else
						If keyName.ToLower.StartsWith("remove_device_from_scene_") Then base_ID = "remove_device_from_scene"
					End If

					' Value fields such as off_delay match no case on their own. They are read
					' only by the branch that rescans for them.
					Select Case base_ID
						Case "parm_GENERIC"
							' The generic parameter is sent only when the posted id is
							' set_GENERIC. Other posts that carry the parm_GENERIC field do
							' nothing here.
							If parts("id") = "set_GENERIC" Then
								If keyValue Is Nothing Then keyValue = ""
								If keyValue <> "" Then
									If IsNumeric(keyValue.Trim) Then
										Dim iparam As Integer
										Try
											' IsNumeric accepts text that Convert.ToInt32 rejects,
											' such as "1.5". That text maps to -1, and the range
											' check below then clears the selection.
											iparam = Convert.ToInt32(keyValue.Trim)
										Catch ex As Exception
											iparam = -1
										End Try
										' Z-Wave configuration parameter numbers fit in a byte. 0
										' or anything above 255 clears the selection instead of
										' sending. A chosen number stays in gLastGenericParmNumber
										' after the post.
										If iparam > 0 And iparam <= 255 Then
											gLastGenericParmNumber = CShort(iparam)
											Try
												' Only sizes 1, 2 and 4 are kept. Any other number,
												' a missing field or a parse failure stores 0.
												' Example: "3" becomes 0 and "2" stays 2.
												gLastGenericParmSize = Convert.ToByte(parts("size_GENERIC"))
												Select Case gLastGenericParmSize
													Case 1, 2, 4
													Case Else
														gLastGenericParmSize = 0
												End Select
											Catch ex As Exception
												gLastGenericParmSize = 0
											End Try
											Dim iValue As Integer = 0
											Dim sValue As String = ""
											Dim fGood As Boolean = False
											Try
												' "error" and an empty value both leave fGood False,
												' so nothing is sent. A missing value field throws
												' at Trim and is caught the same way. The method
												' still saves afterwards if an earlier key in this
												' scan set fNeedsUpdate, then returns.
												If parts("value_GENERIC").Trim.ToLower = "error" Then
												ElseIf parts("value_GENERIC").Trim.ToLower = "" Then
													'Leave FGood=FALSE
												Else
													iValue = Convert.ToInt32(parts("value_GENERIC"))
													fGood = True
												End If
											Catch ex As Exception
												fGood = False
											End Try
											If fGood Then
												' iparam is already known to lie between 1 and 255
												' here, so the byte conversion cannot overflow.
												cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, CByte(iparam), iValue, gLastGenericParmSize)
												fNeedsUpdate = True
												If cresult Is Nothing Then cresult = ""
												gLastConfigError = cresult
												' The multi-config record is updated for both
												' outcomes, before the failed-send check decides
												' whether to queue.
												Call ZWave_MultiConfig_Type_Config(zd, iparam, iValue)
												If cresult <> "" Then
													If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
													Dim qi As New clsWakeUp_Queue_Item
													qi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
													qi.config_number = CByte(iparam)
													qi.config_value = iValue
													' This is the only queued configuration item in the
													' method that carries a size, taken from the
													' validated generic size.
													qi.config_size = gLastGenericParmSize
													zd.ZWRoot.WakeUp_CQ.Enqueue(qi)
												End If

											End If
											' This branch saves and returns at once. Keys after
											' parm_GENERIC in the post, the scene save and the
											' scene test are therefore not processed for a
											' set_GENERIC post.
											If fNeedsUpdate Then Call DoDBConfigItem(DBDoWhat.SaveZWDevice, zd, zd.dvRef)
											Return
										Else
											gLastGenericParmNumber = -1
											gLastGenericParmSize = 0
										End If
									End If
								End If
							End If

						Case "remove_device_from_scene"
							' "remove_device_from_scene_" is 25 characters long, so Mid from
							' position 26 keeps the node number: "remove_device_from_scene_12"
							' gives "12". A remainder that is not a number, or does not fit a
							' byte, throws in CByte; that is caught and nothing is removed.
							Dim numpart As String = Mid(keyName, 26).Trim
							If s IsNot Nothing Then
								Dim sd As clsZWSceneData = Nothing
								Try
									sd = s.NodeData(CByte(numpart))
								Catch ex As Exception
									sd = Nothing
								End Try
								If sd IsNot Nothing Then
									' Only a removal that DeleteSceneDevice reports as done marks
									' the device for saving.
									If s.DeleteSceneDevice(sd.dvRef) Then fNeedsUpdate = True
								End If
							End If

						Case "add_device_to_scene"
							' The scene_add_device value must parse as an Int32. Other text throws
							' to the big-case handler, which abandons the post before the save.
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If gDebugLog Then
									Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
								End If
								Select Case subKeyName
									Case "scene_add_device"
										Dim fnode As Integer = Convert.ToInt32(subKeyValue.Trim)
										Dim dvDevice As clsZWaveDevice = Nothing
										Try
											dvDevice = zNet.gZWave.Find_First_Device_Using_ZWave_NodeID(CByte(fnode))
										Catch ex As Exception
											dvDevice = Nothing
										End Try
										Dim sd As New clsZWSceneData
										Dim fCanDim As Boolean = False
										' A new member starts at level 99 when its device reports
										' it can dim, and at 255 otherwise. A node with no device
										' found also gets 255.
										If dvDevice IsNot Nothing Then fCanDim = dvDevice.Can_Dim
										If fCanDim Then
											sd.Level = 99
										Else
											sd.Level = 255
										End If
										' A node with no device keeps the default NonSceneCapable
										' and dvRef from a new clsZWSceneData, and is still added
										' with its node number.
										If dvDevice IsNot Nothing Then
											If dvDevice.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.SCENE_ACTUATOR_CONF) Then
												sd.NonSceneCapable = False
											Else
												sd.NonSceneCapable = True
											End If
										End If
										sd.NodeID = CByte(fnode)
										If dvDevice IsNot Nothing Then sd.dvRef = dvDevice.dvRef
										' When the device has no scene, nothing is added and
										' nothing is marked for saving.
										If s IsNot Nothing AndAlso s.AddDevice(sd) Then fNeedsUpdate = True
								End Select
							Next
						Case "reload_sceneinfo"
							' 0 doubles as "no button posted"; with no scene_button field, no
							' controller info is loaded.
							Dim ibutton As Integer = 0
							'Check for a scene_button K/V
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "scene_button" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									' Non-numeric text throws here and is caught by the big-case
									' handler, which abandons the post before the save.
									ibutton = Convert.ToInt32(subKeyValue)
									Exit For
								End If
							Next

							If ibutton <> 0 Then
								' Only a non-empty result overwrites gLastConfigError, so an
								' earlier error from this post stays visible after a successful
								' load.
								cresult = zNet.gZWave.LoadSceneControllerInfo(zd, ibutton)
								If cresult <> "" Then gLastConfigError = cresult
							End If

						Case "scene_name"
							' "0" selects keeping a manual scene. When the current scene has a
							' non-empty name that does not start with "ManualScene_",
							' Scene_KeepManual is run and the working copy s is read again.
							' Otherwise nothing changes.
							If keyValue = "0" Then
								If Not String.IsNullOrEmpty(zd.ZWData.SceneName.Trim) And Not zd.ZWData.SceneName.StartsWith("ManualScene_") Then
									zd.ZWData.Scene_KeepManual()
									s = zd.ZWData.Scene
								End If
							Else
								' Any other value is taken as a scene name. Setting it can change
								' what zd.ZWData.Scene returns, so s is read again before the
								' saved scene number is applied.
								zd.ZWData.SceneName = keyValue.Trim
								s = zd.ZWData.Scene
								For e As Integer = 0 To parts.Count - 1
									subKeyName = parts.GetKey(e)
									subKeyValue = parts(subKeyName).Trim
									If subKeyName Is Nothing Then Continue For
									If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
									If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
									If subKeyName.ToLower = "saved_scene_number" Then
										If gDebugLog Then
											Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
										End If
										Try
											If s IsNot Nothing Then
												' The posted number is applied only to a manual
												' scene. A parse failure is swallowed and leaves
												' HomeScene as it was.
												If s.IsManual Then s.HomeScene = Convert.ToInt32(subKeyValue.Trim)
											End If
										Catch ex As Exception
										End Try
										Exit For
									End If
								Next
							End If

						' These set_861 branches write fixed parameter numbers with size 0: delta
						' to 1, scale to 2, and wake-up send to 3 or 2. A send that returns text
						' is queued for the next wake-up. Only a clean send marks the device for
						' saving.
						Case "set_861_delta"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "861_delta_value" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 1, Convert.ToInt32(subKeyValue), 0)
									gLastConfigError = cresult

									If cresult <> "" Then
										If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
										Dim qi As New clsWakeUp_Queue_Item
										qi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
										qi.config_number = 1
										qi.config_value = Convert.ToInt32(subKeyValue)
										zd.ZWRoot.WakeUp_CQ.Enqueue(qi)
									Else
										fNeedsUpdate = True
									End If

									' The multi-config record is written after the queue decision,
									' with the same parameter number and value that were sent.
									Call ZWave_MultiConfig_Type_Config(zd, 1, Convert.ToInt32(subKeyValue), True)
									Exit For
								End If
							Next

						Case "set_861_scale"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "861_scale_value" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 2, Convert.ToInt32(subKeyValue), 0)
									gLastConfigError = cresult

									If cresult <> "" Then
										If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
										Dim qi As New clsWakeUp_Queue_Item
										qi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
										qi.config_number = 2
										qi.config_value = Convert.ToInt32(subKeyValue)
										zd.ZWRoot.WakeUp_CQ.Enqueue(qi)
									Else
										fNeedsUpdate = True
									End If


									Call ZWave_MultiConfig_Type_Config(zd, 2, Convert.ToInt32(subKeyValue), True)
									Exit For
								End If
							Next

						' Two base ids share this branch, and both read the 861_wakeup_send value.
						' The base id alone chooses parameter 3 or 2, and that choice is repeated
						' for the send, the queued item and the multi-config call.
						Case "set_861_wakeup_send", "set_861_wakeup_send_2"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "861_wakeup_send" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									If base_ID = "set_861_wakeup_send" Then
										cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 3, Convert.ToInt32(subKeyValue), 0)
									Else
										cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 2, Convert.ToInt32(subKeyValue), 0)
									End If
									gLastConfigError = cresult


									If cresult <> "" Then
										If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
										Dim qi As New clsWakeUp_Queue_Item
										qi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
										If base_ID = "set_861_wakeup_send" Then
											qi.config_number = 3
										Else
											qi.config_number = 2
										End If
										qi.config_value = Convert.ToInt32(subKeyValue)
										zd.ZWRoot.WakeUp_CQ.Enqueue(qi)
									Else
										fNeedsUpdate = True
									End If
									If base_ID = "set_861_wakeup_send" Then
										Call ZWave_MultiConfig_Type_Config(zd, 3, Convert.ToInt32(subKeyValue), True)
									Else
										Call ZWave_MultiConfig_Type_Config(zd, 2, Convert.ToInt32(subKeyValue), True)
									End If
									Exit For
								End If
							Next

						' The setback value must fit in a byte. A parse failure only records its
						' message as the error; fNeedsUpdate is still set, and the climate-control
						' helper still receives the raw text.
						Case "set_cc_setback"

							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "set_cc_value" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If

									Try
										zd.ZWData.Climate_Control_Setback = Convert.ToByte(subKeyValue.Trim)
									Catch ex As Exception
										gLastConfigError = ex.Message
									End Try
									fNeedsUpdate = True
									' The climate-control helper is given the posted string, not a
									' converted number.
									Call ZWave_MultiConfig_Type_ClimateControl(zd, subKeyValue)
									Exit For
								End If
							Next

						' In this branch and the next three, the send result only becomes the
						' error text. Nothing is queued, and the device is marked for saving
						' whatever the result.
						Case "set_off_delay_linear_wapirz"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "off_delay" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 1, Convert.ToInt32(subKeyValue), 1)
									gLastConfigError = cresult
									fNeedsUpdate = True
									Call ZWave_MultiConfig_Type_Config(zd, 1, Convert.ToInt32(subKeyValue), True)
									Exit For
								End If
							Next

						Case "set_off_delay_hsm200"

							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "off_delay" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 1, Convert.ToInt32(subKeyValue), 1)
									gLastConfigError = cresult
									fNeedsUpdate = True
									Call ZWave_MultiConfig_Type_Config(zd, 1, Convert.ToInt32(subKeyValue), True)
									Exit For
								End If
							Next

						Case "set_light_interval_hsm200"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "light_interval" Then
									' The light and temperature interval branches send parameters
									' 3 and 4 with size 1 and skip the debug log line.
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 3, Convert.ToInt32(subKeyValue), 1)
									gLastConfigError = cresult
									fNeedsUpdate = True
									Call ZWave_MultiConfig_Type_Config(zd, 3, Convert.ToInt32(subKeyValue), True)
									Exit For
								End If
							Next

						Case "set_temp_interval_hsm200"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "temp_interval" Then
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 4, Convert.ToInt32(subKeyValue), 1)
									gLastConfigError = cresult
									fNeedsUpdate = True
									Call ZWave_MultiConfig_Type_Config(zd, 4, Convert.ToInt32(subKeyValue), True)
									Exit For
								End If
							Next

						' This branch and the next three queue a failed send for the next wake-up,
						' as the SET_SETTING path does. Only a clean send marks the device for
						' saving.
						Case "set_off_delay_1E"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "off_delay" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 2, Convert.ToInt32(subKeyValue), 1)
									gLastConfigError = cresult

									If cresult <> "" Then
										If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
										Dim qi As New clsWakeUp_Queue_Item
										qi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
										qi.config_number = 2
										qi.config_value = Convert.ToInt32(subKeyValue)
										zd.ZWRoot.WakeUp_CQ.Enqueue(qi)
									Else
										fNeedsUpdate = True
									End If

									Call ZWave_MultiConfig_Type_Config(zd, 2, Convert.ToInt32(subKeyValue), True)
									Exit For
								End If
							Next

						Case "set_led_enable_1E"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "led_enable_1E" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 3, Convert.ToInt32(subKeyValue), 1)
									gLastConfigError = cresult

									If cresult <> "" Then
										If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
										Dim qi As New clsWakeUp_Queue_Item
										qi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
										qi.config_number = 3
										qi.config_value = Convert.ToInt32(subKeyValue)
										zd.ZWRoot.WakeUp_CQ.Enqueue(qi)
									Else
										fNeedsUpdate = True
									End If

									Call ZWave_MultiConfig_Type_Config(zd, 3, Convert.ToInt32(subKeyValue), True)
									Exit For
								End If
							Next

						Case "set_trigger_sensitivity_1E"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "trigger_sensitivity_1E" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 1, Convert.ToInt32(subKeyValue), 1)
									gLastConfigError = cresult

									If cresult <> "" Then
										If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
										Dim qi As New clsWakeUp_Queue_Item
										qi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
										qi.config_number = 1
										qi.config_value = Convert.ToInt32(subKeyValue)
										zd.ZWRoot.WakeUp_CQ.Enqueue(qi)
									Else
										fNeedsUpdate = True
									End If

									Call ZWave_MultiConfig_Type_Config(zd, 1, Convert.ToInt32(subKeyValue), True)
									Exit For
								End If
							Next

						' Three value keys are recognised, and the first one met in post order
						' wins because each path ends the loop. wakeup_interval_1E is posted in
						' minutes. The V2_TIMESPAN key uses the parts kept by the first scan and
						' is matched here case-sensitively. wakeup_interval_V2_1E is passed on as
						' seconds.
						Case "set_wakeup_interval_1E"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "wakeup_interval_1E" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									' Minutes are turned into seconds: "15" gives 900. The inner
									' Convert parses the text, and the outer one keeps the product
									' an Integer.
									Dim ivalue As Integer = Convert.ToInt32(Convert.ToInt32(subKeyValue.Trim) * 60)
									iresult = zd.API(Nothing).App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, ivalue, zd.ZWData.CommandClass_Instance)
									' Bad_Data and Failure write a message. Queued_Result_Unknown
									' and Success clear any earlier error from this post.
									Select Case iresult
										Case ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Bad_Data
											gLastConfigError = "Bad Data for Wake-Up Command"
										Case ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure
											gLastConfigError = "Wake-Up Command FAILED"
										Case ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Queued_Result_Unknown
											gLastConfigError = ""
										Case ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Success
											gLastConfigError = ""
									End Select
									' The interval is queued for the next wake-up when the send
									' failed outright, or when its result is unknown and the node
									' is not a listening node. Bad_Data is not queued and, like
									' Success, marks the device for saving.
									If iresult = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure OrElse (iresult = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Queued_Result_Unknown And (Not zNet.gZWave.IsListener(zd))) Then
										If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
										Dim qi As New clsWakeUp_Queue_Item
										qi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
										qi.config_value = ivalue
										zd.ZWRoot.WakeUp_CQ.Enqueue(qi)
										' The message states the queued interval as a formatted
										' duration built from the same seconds value that was
										' queued.
										Dim ts As New TimeSpan(0, 0, ivalue)
										gLastConfigError = "Wake-Up Command FAILED to be received, so it has been queued up to be sent the next time the device wakes up to " & Util.FormatTimeSpan(ts, True, True, False)
									Else
										fNeedsUpdate = True
									End If
									Exit For
								ElseIf subKeyName = "wakeup_interval_V2_TIMESPAN" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									' The interval is rebuilt from the parts kept by the first
									' scan. Example: 1 day, 2 hours, 3 minutes and 4 seconds gives
									' 93784 seconds.
									Dim tsTemp As New TimeSpan(wakeup_days, wakeup_hours, wakeup_minutes, wakeup_seconds)
									Dim DoIt As Boolean = True
									Dim ivalue As Integer = Convert.ToInt32(tsTemp.TotalSeconds)
									' The limits are checked only when the device has reported
									' valid wake-up data. A value outside them is not sent: the
									' matching message is kept and the device is not marked for
									' saving. Example: with a maximum of 86400, the 93784 seconds
									' above are rejected.
									If zd.ZWRoot.WakeUp_Support.ValidData Then
										If ivalue > zd.ZWRoot.WakeUp_Support.Maximum_Time Then
											gLastConfigError = "Value specified exceeded the MAXIMUM time allowed."
											DoIt = False
										End If
										If ivalue < zd.ZWRoot.WakeUp_Support.Minimum_Time Then
											gLastConfigError = "Value specified is less than the MINIMUM time allowed."
											DoIt = False
										End If
									End If
									If DoIt Then
										' When this path queues the interval, the message is left
										' as the result code set it. The minutes path, by
										' contrast, writes a queued-message text.
										iresult = zd.API(Nothing).App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, ivalue, zd.ZWData.CommandClass_Instance)
										Select Case iresult
											Case ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Bad_Data
												gLastConfigError = "Bad Data for Wake-Up Command"
											Case ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure
												gLastConfigError = "Wake-Up Command FAILED"
											Case ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Queued_Result_Unknown
												gLastConfigError = ""
											Case ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Success
												gLastConfigError = ""
										End Select
										If iresult = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure OrElse (iresult = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Queued_Result_Unknown And (Not zNet.gZWave.IsListener(zd))) Then
											If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
											Dim qi As New clsWakeUp_Queue_Item
											qi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
											qi.config_value = ivalue
											zd.ZWRoot.WakeUp_CQ.Enqueue(qi)
										Else
											fNeedsUpdate = True
										End If
									End If
									Exit For
								ElseIf subKeyName = "wakeup_interval_V2_1E" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									' The posted value is sent as is, with no minimum or maximum
									' check.
									iresult = zd.API(Nothing).App.WAKE_UP_WAKE_UP_INTERVAL_SET(zd, Convert.ToInt32(subKeyValue), zd.ZWData.CommandClass_Instance)
									Select Case iresult
										Case ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Bad_Data
											gLastConfigError = "Bad Data for Wake-Up Command"
										Case ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure
											gLastConfigError = "Wake-Up Command FAILED"
										Case ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Queued_Result_Unknown
											gLastConfigError = ""
										Case ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Success
											gLastConfigError = ""
									End Select
									If iresult = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Failure OrElse (iresult = ZW_ConstantsEnums.eWakeUp_Interval_Set_Result.Queued_Result_Unknown And (Not zNet.gZWave.IsListener(zd))) Then
										If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
										Dim qi As New clsWakeUp_Queue_Item
										qi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.WAKEUP_INTERVAL
										qi.config_value = Convert.ToInt32(subKeyValue)
										zd.ZWRoot.WakeUp_CQ.Enqueue(qi)
									Else
										fNeedsUpdate = True
									End If
									Exit For
								End If
							Next

						' The power-on and no-sleep branches also print a non-empty send result to
						' the console before queuing the parameter.
						Case "set_power_on_level_1E"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "device_act" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 6, Convert.ToInt32(subKeyValue), 1)
									gLastConfigError = cresult
									If cresult <> "" Then
										Console.WriteLine("SetConfiguration Response is " & cresult)
										If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
										Dim qi As New clsWakeUp_Queue_Item
										qi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
										qi.config_number = 6
										qi.config_value = Convert.ToInt32(subKeyValue)
										zd.ZWRoot.WakeUp_CQ.Enqueue(qi)
									Else
										fNeedsUpdate = True
									End If

									Call ZWave_MultiConfig_Type_Config(zd, 6, Convert.ToInt32(subKeyValue), True)
									Exit For
								End If
							Next

						Case "set_no_sleep_1E"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "no_sleep_value_1E" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 5, Convert.ToInt32(subKeyValue), 1)
									gLastConfigError = cresult
									If cresult <> "" Then
										Console.WriteLine("SetConfiguration Response is " & cresult)
										If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
										Dim qi As New clsWakeUp_Queue_Item
										qi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
										qi.config_number = 5
										qi.config_value = Convert.ToInt32(subKeyValue)
										zd.ZWRoot.WakeUp_CQ.Enqueue(qi)
									Else
										fNeedsUpdate = True
									End If

									Call ZWave_MultiConfig_Type_Config(zd, 5, Convert.ToInt32(subKeyValue), True)
									Exit For
								End If
							Next

						Case "set_all_on_off"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "all_on_off" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									' This call addresses the node by its number as text, not by
									' the device object. Its result becomes the error text, and
									' the device is marked for saving either way.
									cresult = zd.API(Nothing).App.SWITCH_ALL_SWITCH_ALL_SET(zd.Node_ID.ToString, Convert.ToInt32(subKeyValue), -1)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Exit For
								End If
							Next

						' This branch and the ones after it through the power-on level send fixed
						' parameter numbers. They keep the send result only as error text and
						' always mark the device for saving; none of them queue for wake-up.
						Case "set_off_delay_1A"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "off_delay_1A" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 1, Convert.ToInt32(subKeyValue), 1)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 1, Convert.ToInt32(subKeyValue))
									Exit For
								End If
							Next

						Case "set_panic_enable_1A"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "panic_enable_1A" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 6, Convert.ToInt32(subKeyValue), 0)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 6, Convert.ToInt32(subKeyValue))
									Exit For
								End If
							Next

						Case "set_on_time_1A"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "on_time_1A" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 2, Convert.ToInt32(subKeyValue), 1)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 2, Convert.ToInt32(subKeyValue))
									Exit For
								End If
							Next

						Case "set_off_time_1A"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "off_time_1A" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 3, Convert.ToInt32(subKeyValue), 1)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 3, Convert.ToInt32(subKeyValue))
									Exit For
								End If
							Next

						Case "set_ramp_rate_1A"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "ramp_rate_1A" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 7, Convert.ToInt32(subKeyValue), 1)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 7, Convert.ToInt32(subKeyValue))
									Exit For
								End If
							Next

						Case "set_power_on_level_1A"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "power_on_level_1A" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 5, Convert.ToInt32(subKeyValue), 0)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 5, Convert.ToInt32(subKeyValue))
									Exit For
								End If
							Next

						Case "set_power_on_level_3C"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "power_on_level_3C" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									' Changes made through this branch and the next few are also
									' written to the info log with the node number.
									Util.LogInfo("Changing Hawking Power-On Level for Node " & zd.Node_ID.ToString)
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 1, Convert.ToInt32(subKeyValue), 0)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 1, Convert.ToInt32(subKeyValue), True)
									Exit For
								End If
							Next

						Case "set_aeonsew_notify"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "aeonsew_notify" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									Util.LogInfo("Changing Aeon Labs SEW notification setting for node " & zd.Node_ID.ToString)
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 80, Convert.ToInt32(subKeyValue), 1)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 80, Convert.ToInt32(subKeyValue), True)
									Exit For
								End If
							Next

						Case "set_aeonhem_volt"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "aeonhem_volt" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									Util.LogInfo("Changing Aeon Labs HME Voltage setting for node " & zd.Node_ID.ToString)
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 1, Convert.ToInt32(subKeyValue), 2)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 1, Convert.ToInt32(subKeyValue), True)
									Exit For
								End If
							Next

						' A single post of this id resets the report setting with a fixed value
						' and size 4. No value field is read, and ZWave_MultiConfig_Type_Config is
						' not called here.
						Case "set_aeonhem_resetgroups"
							Util.LogInfo("Resetting Aeon Labs Report Information setting to default for node " & zd.Node_ID.ToString)
							cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 100, &H45, 4)
							fNeedsUpdate = True
							gLastConfigError = cresult

						Case "set_aeonhem_group_1"
							' temp collects the bitwise OR of every AS1_ field posted. Example:
							' fields of 2 and 32 give 34, which is logged as 0x22. For power
							' strips AeonPowerStripReportBits turns that into &H7EFE before the
							' 4-byte parameter is sent. With no AS1_ field the group is sent as 0.
							temp = 0
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName.Trim.StartsWith("AS1_") Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									temp = temp Or Convert.ToInt32(subKeyValue.Trim)
								End If
							Next
							Util.LogInfo("Changing Aeon Labs Auto-Reporting Group 1 information setting for node " & zd.Node_ID.ToString & " to value 0x" & Hex(temp))
							temp = AeonPowerStripReportBits(zd, temp)
							cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 101, temp, 4)
							fNeedsUpdate = True
							gLastConfigError = cresult
							Call ZWave_MultiConfig_Type_Config(zd, 101, temp, True)

						Case "set_aeonhem_group_2"
							' Same as the first group, but it ORs the AS2_ fields and sends them
							' as parameter 102.
							temp = 0
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName.Trim.StartsWith("AS2_") Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									temp = temp Or Convert.ToInt32(subKeyValue.Trim)
								End If
							Next
							Util.LogInfo("Changing Aeon Labs Auto-Reporting Group 2 information setting for node " & zd.Node_ID.ToString & " to value 0x" & Hex(temp))
							temp = AeonPowerStripReportBits(zd, temp)
							cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 102, temp, 4)
							fNeedsUpdate = True
							gLastConfigError = cresult
							Call ZWave_MultiConfig_Type_Config(zd, 102, temp, True)

						Case "set_aeonhem_group_3"
							' Same again for the AS3_ fields, sent as parameter 103.
							temp = 0
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName.Trim.StartsWith("AS3_") Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									temp = temp Or Convert.ToInt32(subKeyValue.Trim)
								End If
							Next
							Util.LogInfo("Changing Aeon Labs Auto-Reporting Group 3 information setting for node " & zd.Node_ID.ToString & " to value 0x" & Hex(temp))
							temp = AeonPowerStripReportBits(zd, temp)
							cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 103, temp, 4)
							fNeedsUpdate = True
							gLastConfigError = cresult
							Call ZWave_MultiConfig_Type_Config(zd, 103, temp, True)

						Case "set_aeonhem_reportchange_3"
							temp = 0
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								' Only the exact text "ON" sets the flag; anything else, including
								' "on", sends 0. This branch and the next one set neither
								' fNeedsUpdate nor the error text.
								If subKeyName = "report_change_3" Then
									If subKeyValue = "ON" Then temp = 1
								End If
							Next
							cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 3, temp, 1)

						Case "set_aeonhem_reportchange_90"
							temp = 0
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "report_change_90" Then
									If subKeyValue = "ON" Then temp = 1
								End If
							Next
							cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 90, temp, 1)

						Case "set_aeonhem_resettime"
							Util.LogInfo("Resetting Aeon Labs HME Report Interval setting to default for node " & zd.Node_ID.ToString)
							' Like the group reset, this sends a fixed value with size 4, from a
							' button post with no value field.
							cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 110, &H45, 4)
							fNeedsUpdate = True
							gLastConfigError = cresult

						' The interval is logged in seconds and sent as a 4-byte parameter.
						' Non-numeric text throws at the log line, before anything is sent.
						Case "set_aeonhem_time_1"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "aeonhem_time_1" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									Util.LogInfo("Changing Aeon Labs Auto-Reporting Group 1 interval setting for node " & zd.Node_ID.ToString & " to " & Convert.ToInt32(subKeyValue).ToString & " seconds.")
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 111, Convert.ToInt32(subKeyValue), 4)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 111, Convert.ToInt32(subKeyValue), True)
									Exit For
								End If
							Next

						Case "set_aeonhem_time_2"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "aeonhem_time_2" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									Util.LogInfo("Changing Aeon Labs Auto-Reporting Group 2 interval setting for node " & zd.Node_ID.ToString & " to " & Convert.ToInt32(subKeyValue).ToString & " seconds.")
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 112, Convert.ToInt32(subKeyValue), 4)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 112, Convert.ToInt32(subKeyValue), True)
									Exit For
								End If
							Next

						Case "set_aeonhem_time_3"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "aeonhem_time_3" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									Util.LogInfo("Changing Aeon Labs Auto-Reporting Group 3 interval setting for node " & zd.Node_ID.ToString & " to " & Convert.ToInt32(subKeyValue).ToString & " seconds.")
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 113, Convert.ToInt32(subKeyValue), 4)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 113, Convert.ToInt32(subKeyValue), True)
									Exit For
								End If
							Next

						Case "set_fibaro_no_motion_time"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "fibaro_no_motion_time" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									'Changing Fibaro Motion Detector
									Util.LogInfo("Changing Fibaro Motion Detector timeout interval setting for node " & zd.Node_ID.ToString & " to " & Convert.ToInt32(subKeyValue).ToString & " seconds.")
									' Sent with size 2; the value is logged in seconds before
									' sending.
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 6, Convert.ToInt32(subKeyValue), 2)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 6, Convert.ToInt32(subKeyValue), True)
									Exit For
								End If
							Next

						Case "set_fibaro_tamper_mode"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "fibaro_tamper_mode" Then
									'Changing Fibaro Motion Detector
									Util.LogInfo("Changing Fibaro tamper mode setting for node " & zd.Node_ID.ToString & " to " & Convert.ToInt32(subKeyValue).ToString)
									' The tamper mode and the tamper reset delay are sent as
									' single-byte parameters 24 and 22, with no range check and no
									' debug line.
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 24, Convert.ToInt32(subKeyValue), 1)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 24, Convert.ToInt32(subKeyValue), True)
									Exit For
								End If
							Next

						Case "set_fibaro_tamper_reset_delay"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "fibaro_tamper_reset_delay" Then
									'Changing Fibaro Motion Detector
									Util.LogInfo("Changing Fibaro tamper alarm reset delay setting for node " & zd.Node_ID.ToString & " to " & Convert.ToInt32(subKeyValue).ToString & " seconds")
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 22, Convert.ToInt32(subKeyValue), 1)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 22, Convert.ToInt32(subKeyValue), True)
									Exit For
								End If
							Next

						Case "set_fibaro_vibration_sensitivity"
							Dim temp2 As Integer
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "fibaro_vibration_sensitivity" Then
									temp2 = Convert.ToInt32(subKeyValue)
									' Values above 121 are capped before sending, so 200 is sent
									' as 121. There is no lower bound in this branch.
									If temp2 > 121 Then temp2 = 121
									'Changing Fibaro Motion Detector
									Util.LogInfo("Changing Fibaro vibration/tamper sensitivity setting for node " & zd.Node_ID.ToString & " to " & temp2.ToString)
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 20, temp2, 1)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 20, temp2, True)
									Exit For
								End If
							Next

						Case "set_fibaro_motion_sensitivity"
							Dim temp2 As Integer
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "fibaro_motion_sensitivity" Then
									temp2 = Convert.ToInt32(subKeyValue)
									' Clamped to 8..255: 300 becomes 255 and 3 becomes 8.
									If temp2 > 255 Then temp2 = 255
									If temp2 < 8 Then temp2 = 8
									'Changing Fibaro Motion Detector
									Util.LogInfo("Changing Fibaro motion sensitivity setting for node " & zd.Node_ID.ToString & " to " & temp2.ToString)
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 1, temp2, 1)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 1, temp2, True)
									Exit For
								End If
							Next

						Case "set_fibaro_led_brightness"
							Dim temp2 As Integer
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "fibaro_led_brightness" Then
									temp2 = Convert.ToInt32(subKeyValue)
									' Clamped to 0..100, so 150 is sent as 100 and -5 as 0.
									If temp2 > 100 Then temp2 = 100
									If temp2 < 0 Then temp2 = 0
									'Changing Fibaro Motion Detector
									Util.LogInfo("Changing Fibaro led brightness setting for node " & zd.Node_ID.ToString & " to " & temp2.ToString)
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 81, temp2, 1)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 81, temp2, True)
									Exit For
								End If
							Next

						Case "set_aeonms_time"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "aeonms_time" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									'Changing Aeon Labs Multi-Sensor
									Util.LogInfo("Changing Aeon Labs Motion Detector timeout interval setting for node " & zd.Node_ID.ToString & " to " & Convert.ToInt32(subKeyValue).ToString & " seconds.")
									' Sent with size 2, the same size as the other timeout
									' parameter above.
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 3, Convert.ToInt32(subKeyValue), 2)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 3, Convert.ToInt32(subKeyValue), True)
									Exit For
								End If
							Next

						Case "set_aeonms_sensor"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "aeonms_sensor" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									'Changing Aeon Labs Multi-Sensor
									Util.LogInfo("Changing Aeon Labs Multi-Sensor setting for node " & zd.Node_ID.ToString & " to " & IIf(Convert.ToInt32(subKeyValue) = 1, "ENABLE", "DISABLE") & " the motion detector.")
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 4, Convert.ToInt32(subKeyValue), 1)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 4, Convert.ToInt32(subKeyValue), True)
									Exit For
								End If
							Next

						Case "set_aeon_ledmode"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "aeon_ledmode" Then
									Util.LogInfo("Changing Aeon Labs SmartSwitch 6 LED mode setting for node " & zd.Node_ID.ToString & " to " & subKeyValue)
									' The LED mode value is sent unchecked as parameter 81 with
									' size 1.
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 81, Convert.ToInt32(subKeyValue), 1)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 81, Convert.ToInt32(subKeyValue), True)
									Exit For
								End If
							Next

						' As in the queuing branches: a send that returns text is queued for
						' parameter 18, and only a clean send marks the device for saving.
						Case "set_off_delay"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "off_delay" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 18, Convert.ToInt32(subKeyValue), 0)
									gLastConfigError = cresult
									If cresult <> "" Then
										If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
										Dim qi As New clsWakeUp_Queue_Item
										qi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
										qi.config_number = 18
										qi.config_value = Convert.ToInt32(subKeyValue)
										zd.ZWRoot.WakeUp_CQ.Enqueue(qi)
									Else
										fNeedsUpdate = True
									End If
									Call ZWave_MultiConfig_Type_Config(zd, 18, Convert.ToInt32(subKeyValue), True)
									Exit For
								End If
							Next

						' This branch and the rest of the big case pass False as the last argument
						' to ZWave_MultiConfig_Type_Config, unlike the True passed above.
						Case "set_led"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "led_always_on" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 3, Convert.ToInt32(subKeyValue), 1)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 3, Convert.ToInt32(subKeyValue), False)
									Exit For
								End If
							Next

						' This branch and set_current_sense both write parameter 29, each from its
						' own value key.
						Case "set_loadsense"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "loadsense_on" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 29, Convert.ToInt32(subKeyValue), 1)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 29, Convert.ToInt32(subKeyValue), False)
									Exit For
								End If
							Next

						Case "set_switch_reverse"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "switch_reverse" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 4, Convert.ToInt32(subKeyValue), 1)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 4, Convert.ToInt32(subKeyValue), False)
									Exit For
								End If
							Next

						Case "set_current_sense"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "current_sense" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 29, Convert.ToInt32(subKeyValue), 1)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 29, Convert.ToInt32(subKeyValue), False)
									Exit For
								End If
							Next

						Case "set_led_flicker"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "led_flicker" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 19, Convert.ToInt32(subKeyValue), 1)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 19, Convert.ToInt32(subKeyValue), False)
									Exit For
								End If
							Next

						' There is no Exit For here, so both the step field and the timer field
						' are sent when present, each as its own parameter. cresult and the error
						' text end up with whichever field came last in post order.
						Case "set_dimrate_onoff"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "onoff_step" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 7, Convert.ToInt32(subKeyValue), 0)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 7, Convert.ToInt32(subKeyValue), False)
								End If
								If subKeyName = "onoff_timer" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 8, Convert.ToInt32(subKeyValue), 0)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 8, Convert.ToInt32(subKeyValue), False)
								End If
							Next

						Case "set_pollgroup1"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								' Negative numbers are skipped. The value is then converted with
								' Convert.ToByte, so anything above 255 throws OverflowException
								' into the big-case handler and abandons the post.
								If subKeyName = "pollgroup1" AndAlso Convert.ToInt32(subKeyValue) >= 0 Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 21, Convert.ToByte(subKeyValue), 0)
									gLastConfigError = cresult
									fNeedsUpdate = True
									Call ZWave_MultiConfig_Type_Config(zd, 21, Convert.ToByte(subKeyValue), False)
								End If
							Next

						Case "set_pollgroup1time"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "pollgroup1time" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									' The poll time also goes through Convert.ToByte, so it is
									' limited to 0..255 in the same way.
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 20, Convert.ToByte(subKeyValue), 0)
									gLastConfigError = cresult
									fNeedsUpdate = True
									Call ZWave_MultiConfig_Type_Config(zd, 20, Convert.ToByte(subKeyValue), False)
								End If
							Next

						' Up to three fields are sent in one post. local_timer uses size 2 while
						' the step fields use size 0.
						Case "set_dimrate_local"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "local_step_12" Then
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 12, Convert.ToInt32(subKeyValue), 0)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 12, Convert.ToInt32(subKeyValue), False)
								End If
								If subKeyName = "local_step" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 9, Convert.ToInt32(subKeyValue), 0)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 9, Convert.ToInt32(subKeyValue), False)
								End If
								If subKeyName = "local_timer" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 10, Convert.ToInt32(subKeyValue), 2)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 10, Convert.ToInt32(subKeyValue), False)
								End If
							Next

						' The same multi-field pattern as the local dim rate. local_timer_8 uses
						' size 2 and the two step fields use size 0.
						Case "set_dimrate_remote"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "remote_step_11" Then
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 11, Convert.ToInt32(subKeyValue), 0)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 11, Convert.ToInt32(subKeyValue), False)
								End If
								If subKeyName = "local_step_7" Then
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 7, Convert.ToInt32(subKeyValue), 0)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 7, Convert.ToInt32(subKeyValue), False)
								End If
								If subKeyName = "local_timer_8" Then
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 8, Convert.ToInt32(subKeyValue), 2)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 8, Convert.ToInt32(subKeyValue), False)
								End If
							Next

						' Both the step field and the timer field are sent when present, as
						' parameters 11 and 12.
						Case "set_dimrate_allonoff"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "allonoff_step" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 11, Convert.ToInt32(subKeyValue), 0)
									gLastConfigError = cresult
									fNeedsUpdate = True
									Call ZWave_MultiConfig_Type_Config(zd, 11, Convert.ToInt32(subKeyValue), False)
								End If
								If subKeyName = "allonoff_timer" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 12, Convert.ToInt32(subKeyValue), 0)
									fNeedsUpdate = True
									gLastConfigError = cresult
									Call ZWave_MultiConfig_Type_Config(zd, 12, Convert.ToInt32(subKeyValue), False)
								End If
							Next

						Case "set_valve_alarm"
							' The two valve variants are told apart by the network object and
							' given different fixed first arguments. Any other device that posts
							' this id gets nothing sent and no error text.
							If zNet.gZWave.IsFortrezZValve_WV01_Original(zd) Then
								zd.API(Nothing).App.NOTIFICATION_NOTIFICATION_SET(8,
																				  255,
																				  zd,
																				  False)
							ElseIf zNet.gZWave.IsFortrezZValve_WV01_New(zd) Then
								zd.API(Nothing).App.NOTIFICATION_NOTIFICATION_SET(5,
																				  255,
																				  zd,
																				  False)
							End If

						Case "set_valve_mode"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "valve_mode" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									' This branch sends parameter number 0 with size 1, taken from
									' the valve_mode field.
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 0, Convert.ToInt32(subKeyValue), 1)
									gLastConfigError = cresult
									fNeedsUpdate = True
									Call ZWave_MultiConfig_Type_Config(zd, 0, Convert.ToInt32(subKeyValue), False)
								End If
							Next

						Case "set_valve_time"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName.ToLower = "valve_delay" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									' The delay is posted as a TimeSpan and sent in whole minutes:
									' "01:30" gives 90. "00:00:30" gives 0.5, which
									' Convert.ToInt32 rounds to the even value 0. Text that does
									' not parse sends nothing and sets no error.
									Try
										Dim ts As TimeSpan
										If TimeSpan.TryParse(subKeyValue, ts) Then
											cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 1, Convert.ToInt32(ts.TotalMinutes), 2)
											gLastConfigError = cresult
											fNeedsUpdate = True
											Call ZWave_MultiConfig_Type_Config(zd, 1, Convert.ToInt32(ts.TotalMinutes), False)
										End If
									Catch ex As Exception
									End Try
								End If
							Next

						Case "set_ssa1_mode"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "ssa1_mode" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 1, Convert.ToInt32(subKeyValue), 1)
									gLastConfigError = cresult
									fNeedsUpdate = True
									Call ZWave_MultiConfig_Type_Config(zd, 1, Convert.ToInt32(subKeyValue), False)
								End If
							Next

						Case "set_pe653_mode"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "pe653_mode" Then
									' This branch and the next one convert the value to a byte
									' before sending and do not call
									' ZWave_MultiConfig_Type_Config. A value above 255 throws into
									' the big-case handler.
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 19, Convert.ToByte(subKeyValue), 1)
									gLastConfigError = cresult
									fNeedsUpdate = True
								End If
							Next

						Case "set_pe653_fireman_timeout"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "pe653_fireman_timeout" Then
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 2, Convert.ToByte(subKeyValue), 1)
									gLastConfigError = cresult
									fNeedsUpdate = True
								End If
							Next

						' This branch and the remaining ones share one pattern. Each finds its
						' named value field, sends it with size 1, keeps the result as error text,
						' marks the device for saving and records it through
						' ZWave_MultiConfig_Type_Config.
						Case "set_yale_operating"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "yale_operating" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 8, Convert.ToInt32(subKeyValue), 1)
									gLastConfigError = cresult
									fNeedsUpdate = True
									Call ZWave_MultiConfig_Type_Config(zd, 8, Convert.ToInt32(subKeyValue), False)
								End If
							Next

						Case "set_yale_audio"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "yale_audio" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 1, Convert.ToInt32(subKeyValue), 1)
									gLastConfigError = cresult
									fNeedsUpdate = True
									Call ZWave_MultiConfig_Type_Config(zd, 1, Convert.ToInt32(subKeyValue), False)
								End If
							Next

						Case "set_yale_lang"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "yale_lang" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 5, Convert.ToInt32(subKeyValue), 1)
									gLastConfigError = cresult
									fNeedsUpdate = True
									Call ZWave_MultiConfig_Type_Config(zd, 5, Convert.ToInt32(subKeyValue), False)
								End If
							Next

						Case "set_yale_autolock"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "yale_autolock" Then
									Dim iTemp As Integer
									Dim bTemp As Byte
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									iTemp = Convert.ToInt32(subKeyValue)
									' 255 is sent as the byte &HFF directly, and any other value
									' goes through CITB first. ZWave_MultiConfig_Type_Config still
									' receives the original integer.
									If iTemp = &HFF Then
										bTemp = &HFF
									Else
										bTemp = CITB(iTemp)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 2, bTemp, 1)
									gLastConfigError = cresult
									fNeedsUpdate = True
									Call ZWave_MultiConfig_Type_Config(zd, 2, Convert.ToInt32(subKeyValue), False)
								End If
							Next

						Case "set_yale_autolocktime"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "yale_autolocktime" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 3, Convert.ToInt32(subKeyValue), 1)
									gLastConfigError = cresult
									fNeedsUpdate = True
									Call ZWave_MultiConfig_Type_Config(zd, 3, Convert.ToInt32(subKeyValue), False)
								End If
							Next

						Case "set_yale_wrongcode"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "yale_wrongcode" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 4, Convert.ToInt32(subKeyValue), 1)
									gLastConfigError = cresult
									fNeedsUpdate = True
									Call ZWave_MultiConfig_Type_Config(zd, 4, Convert.ToInt32(subKeyValue), False)
								End If
							Next

						Case "set_yale_shutdowntime"
							For e As Integer = 0 To parts.Count - 1
								subKeyName = parts.GetKey(e)
								subKeyValue = parts(subKeyName).Trim
								If subKeyName Is Nothing Then Continue For
								If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
								If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
								If subKeyName = "yale_shutdowntime" Then
									If gDebugLog Then
										Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
									End If
									cresult = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(zd, 7, Convert.ToInt32(subKeyValue), 1)
									gLastConfigError = cresult
									fNeedsUpdate = True
									Call ZWave_MultiConfig_Type_Config(zd, 7, Convert.ToInt32(subKeyValue), False)
								End If
							Next

					End Select
				Next
			Catch ex As Exception
				' base_ID names the case that failed. Returning here skips the scene save, the
				' database save and the scene test, so sends already made in this post are not
				' followed by a save.
				If base_ID Is Nothing Then base_ID = ""
				Util.LogError("Exception in SETTINGS POST Big Case(" & base_ID & ")=" & ex.Message, Nothing)
				Me.Append_Error("Exception in SETTINGS POST Big Case(" & base_ID & ")=" & ex.Message)
				Return
			End Try

			Try
				' Scene-save scan. Only the first save_sceneinfo or test_scene key is handled,
				' because that branch ends the loop. The id key passes the filter only when its
				' value is test_scene, so a scene test also programs the scene before it runs.
				For i As Integer = 0 To parts.Count - 1
					keyName = parts.GetKey(i)
					keyValue = parts(keyName).Trim
					If keyName Is Nothing Then Continue For
					If String.IsNullOrEmpty(keyName.Trim) Then Continue For
					If keyName = "action" And keyValue = "updatetime" Then Continue For
					If keyName = "id" AndAlso keyValue.Trim.ToLower <> "test_scene" Then Continue For
					base_ID = keyName
					If keyName.Trim.ToLower = "id" Then base_ID = keyValue.Trim
					If base_ID.Contains(":") Then
						base_ID = base_ID.Substring(0, base_ID.IndexOf(":"))
					Else
						If keyValue.ToLower.StartsWith("remove_device_from_scene_") Then base_ID = "remove_device_from_scene"
					End If
					Select Case base_ID
						Case "save_sceneinfo", "test_scene"
							' A saved, non-manual scene is programmed as it stands. The outcome
							' goes to the shared error string or message string.
							If s IsNot Nothing AndAlso Not s.IsManual Then
								If gDebugLog Then
									Util.LogDebug("Save Scene Changes is programming the saved Z-Wave scene: " & s.SceneName)
								End If
								If Not zNet.gZWave.Program_Saved_ZWave_Scene(zd) Then
									gLastConfigError = "Programming the saved Z-Wave scene (" & s.SceneName & ") failed - see the HomeSeer log for more information."
								Else
									gLastConfigMessage = "Programming of the saved Z-Wave scene (" & s.SceneName & ") was successful."
								End If
							End If
							' A manual scene is rebuilt from the form: its number, its ramp rate
							' and each member's level. It is then programmed on the network.
							If s IsNot Nothing AndAlso s.IsManual Then
								Dim fFound As Boolean = False
								For e As Integer = 0 To parts.Count - 1
									subKeyName = parts.GetKey(e)
									subKeyValue = parts(subKeyName).Trim
									If subKeyName Is Nothing Then Continue For
									If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
									If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
									If subKeyName = "scene_number" Then
										If gDebugLog Then
											Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
										End If
										Try
											' A scene_number that does not parse leaves fFound
											' False, so the free-id fallback below is used.
											s.HomeScene = Convert.ToInt32(subKeyValue.Trim)
											fFound = True
										Catch ex As Exception
											fFound = False
										End Try
										Exit For
									End If
								Next
								' With no usable scene_number, a free scene id from the network is
								' used. A result below 1 falls back to scene 1.
								If Not fFound Then
									Dim freeSceneID As Integer = zNet.gZWave.FindFreeSceneID()
									If freeSceneID < 1 Then
										s.HomeScene = 1
									Else
										s.HomeScene = freeSceneID
									End If
								End If
								fFound = False
								For e As Integer = 0 To parts.Count - 1
									subKeyName = parts.GetKey(e)
									subKeyValue = parts(subKeyName).Trim
									If subKeyName Is Nothing Then Continue For
									If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
									If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
									If subKeyName = "scene_ramp_rate" Then
										If gDebugLog Then
											Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
										End If
										Try
											s.RampRate = Convert.ToInt32(subKeyValue.Trim)
											fFound = True
										Catch ex As Exception
											fFound = False
										End Try
										Exit For
									End If
								Next
								' A missing or non-numeric ramp rate becomes 0.
								If Not fFound Then s.RampRate = 0
								For e As Integer = 0 To parts.Count - 1
									subKeyName = parts.GetKey(e)
									subKeyValue = parts(subKeyName).Trim
									If subKeyName Is Nothing Then Continue For
									If String.IsNullOrEmpty(subKeyName.Trim) Then Continue For
									If subKeyName = "action" And subKeyValue = "updatetime" Then Continue For
									' Each scene_control_N field holds the level for node N.
									' "scene_control_" is 14 characters long, so Substring(14) is
									' the node number. Node text that is not a byte becomes 0 and
									' then goes through the InvalidNode check.
									If subKeyName.StartsWith("scene_control_") Then
										If gDebugLog Then
											Util.LogDebug(base_ID & ": Secondary K/V is " & subKeyName & "=" & subKeyValue)
										End If
										Dim nodeNum As Byte
										Dim thirdKeyName, thirdKeyValue As String
										Dim sd As clsZWSceneData
										Try
											If Not Byte.TryParse(subKeyName.Substring(14).Trim, nodeNum) Then nodeNum = 0
										Catch ex As Exception
											nodeNum = 0
										End Try
										If ZWave_Utils.InvalidNode(nodeNum) Then Continue For
										fFound = False
										thirdKeyName = ""
										thirdKeyValue = ""
										sd = Nothing
										' A level is applied only when a scene_delay field for the
										' same node exists. "scene_delay_" is 12 characters, so
										' Mid from 13 gives the node. Example: scene_control_5=40
										' with scene_delay_5 present updates node 5 to level 40.
										' Without scene_delay_5 that level is ignored.
										For t As Integer = 0 To parts.Count - 1
											thirdKeyName = parts.GetKey(t)
											thirdKeyValue = parts(thirdKeyName).Trim
											If thirdKeyName Is Nothing Then Continue For
											If String.IsNullOrEmpty(thirdKeyName.Trim) Then Continue For
											If thirdKeyName = "action" And thirdKeyValue = "updatetime" Then Continue For
											If thirdKeyName.StartsWith("scene_delay_") Then
												If gDebugLog Then
													Util.LogDebug(base_ID & ": Third K/V is " & thirdKeyName & "=" & thirdKeyValue)
												End If
												Dim delayNode As Byte
												Dim dvDevice As clsZWaveDevice
												Try
													delayNode = Convert.ToByte(Mid(thirdKeyName, 13).Trim)
												Catch ex As Exception
													delayNode = 0
												End Try
												If ZWave_Utils.InvalidNode(delayNode) Then Continue For
												Try
													sd = s.NodeData(delayNode)
												Catch ex As Exception
													sd = Nothing
												End Try
												If Not (delayNode = nodeNum) Then Continue For
												' The member entry already in the scene is reused
												' when found, so fields the form does not carry keep
												' their stored values. Otherwise a new entry is
												' made.
												If sd Is Nothing Then sd = New clsZWSceneData
												Try
													' The level must fit an Int16; text that does not
													' parse sets 255.
													sd.Level = Convert.ToInt16(subKeyValue)
												Catch ex As Exception
													sd.Level = 255
												End Try
												dvDevice = Nothing
												Try
													dvDevice = zNet.gZWave.Find_First_Device_Using_ZWave_NodeID(nodeNum)
												Catch ex As Exception
													dvDevice = Nothing
												End Try
												If dvDevice IsNot Nothing Then
													sd.NodeID = nodeNum
													sd.dvRef = dvDevice.dvRef
													' Scene capability is decided again on every save
													' from whether the node's root device supports
													' SCENE_ACTUATOR_CONF.
													If dvDevice.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.SCENE_ACTUATOR_CONF) Then
														sd.NonSceneCapable = False
													Else
														sd.NonSceneCapable = True
													End If
												Else
													' A node with no device can still be the controller
													' interface. Such a node is kept in the scene as
													' scene-capable.
													If zNet.gZWave.IsControllerInterface(nodeNum) Then
														sd.NodeID = nodeNum
														sd.NonSceneCapable = False
													End If
												End If
												' The member is removed by node number and added
												' back, so the scene keeps one entry per node.
												s.NodeDataDelete(sd.NodeID)
												s.AddDevice(sd)
												Exit For
											End If
										Next
									End If
								Next
								If gDebugLog Then
									Util.LogDebug("Save Scene Changes is programming the manual Z-Wave scene for: " & DeviceName(zd))
								End If
								If Not zNet.gZWave.Program_Manual_ZWave_Scene(zd) Then
									gLastConfigError = "Programming the manual Z-Wave scene failed - see the HomeSeer log for more information."
								Else
									gLastConfigMessage = "Programming of the manual Z-Wave scene was successful."
								End If
								' The device is marked for saving whether or not programming
								' succeeded. This is still before the database save below.
								fNeedsUpdate = True
							End If
							' The edited scene is written back so the device record holds it when
							' it is saved.
							If s IsNot Nothing Then zd.ZWData.Scene = s
							Exit For
					End Select
				Next
			Catch ex As Exception
				If base_ID Is Nothing Then base_ID = ""
				Util.LogError("Exception in SETTINGS POST Second Case(" & base_ID & ")=" & ex.Message, Nothing)
				Me.Append_Error("Exception in SETTINGS POST Second Case(" & base_ID & ")=" & ex.Message)
				Return
			End Try

		End If

		' One save covers every branch in this post that set fNeedsUpdate, SET_SETTING included. A
		' post that made no change skips the database write.
		If fNeedsUpdate Then Call DoDBConfigItem(DBDoWhat.SaveZWDevice, zd, zd.dvRef)
		Try
			' The scene-test scan runs for every post that got this far, but acts only on an id
			' whose trimmed, lower-cased value is test_scene.
			For i As Integer = 0 To parts.Count - 1
				keyName = parts.GetKey(i)
				keyValue = parts(keyName).Trim
				If keyName Is Nothing Then Continue For
				If String.IsNullOrEmpty(keyName.Trim) Then Continue For
				If keyName = "action" And keyValue = "updatetime" Then Continue For
				If keyName = "id" AndAlso keyValue.Trim.ToLower <> "test_scene" Then Continue For
				If keyName.Trim.ToLower = "id" And keyValue.Trim.ToLower = "test_scene" Then
					Try
						' The controller scene number comes from the network object. 0 or less
						' means there is no controller scene, and nothing is run.
						Dim cscene As Integer = zNet.gZWave.Get_Controller_SceneNumber(zd)
						If cscene > 0 Then
							' ZWSceneTest keeps a toggle for each scene, so successive tests
							' alternate the Boolean passed to Execute_ZWave_Controller_Scene.
							zNet.ZWSceneTest(cscene) = Not zNet.ZWSceneTest(cscene)
							Dim mVerify As Integer = 0
							DoWait(2500) 'Sort of a bug on ZWave Static Controllers at lower firmware revisions...they mishandle two scene activation commands issued in quick succession and the equipment doesn't receive the final one
							Util.LogDebug("Scene Test: Execute Controller Scene")
							' Success needs both a True return and mVerify left at 0. Otherwise a
							' warning with mVerify is logged, but nothing is shown on the page.
							If Not (zNet.gZWave.Execute_ZWave_Controller_Scene(zd, zNet.ZWSceneTest(cscene), 5, mVerify) = True And mVerify = 0) Then Util.LogWarning("Testing Controller scene for " & DeviceName(zd) & " was unsuccessful - return is " & mVerify.ToString)
						End If
						Exit For
					Catch ex As Exception
						Util.LogError("Testing Controller scene for " & DeviceName(zd) & " was unsuccessful - exception is " & ex.Message, Nothing)
					End Try
					Exit For
				End If
			Next
		Catch ex As Exception
			' A failure while finding the test key is logged and appended to the page. The save
			' above has already happened by then.
			Util.LogError("Exception in SETTINGS POST Section Scene Test=" & ex.Message, Nothing)
			Me.Append_Error("Exception in SETTINGS POST Section Scene Test=" & ex.Message)
		End Try

	End Sub

	' The power strip reports kWh from bits 1 to 6 (&H7E) and W from bits 9 to 14 (&H7E00), so the
	' page's kWh 2 and W 32 are turned into those bits for each report group; other devices take them as posted.
	Private Function AeonPowerStripReportBits(ByVal zd As clsZWaveDevice, ByVal temp As Integer) As Integer
		' Only power strips get the mapping; for them any value other than 2, 32 or 34 is also
		' passed through unchanged.
		If clsZwave.IsAEONEnergyPowerStrip(zd) Then
			Select Case temp
				Case 2
					Return &H7E
				Case 32
					Return &H7E00
				Case 34
					Return &H7EFE
			End Select
		End If
		Return temp
	End Function
End Class
End Namespace
