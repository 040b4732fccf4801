' Discovers what a Z-Wave node supports for device synchronization. The multi-instance function
' walks the node's supported command classes and asks the node how many instances of each it has.
' It then hands every instance, or a single -1 instance, to
' Devices_06_NodeClassFeatures_ClassUtil_Main. The meter sub works out the meter class version and
' the supported meter type and scales, then calls the meter utility once per supported scale. The
' utility creates or refreshes the cached meter data record for that type and scale. All three
' read the clsDevicesInfo at CDIndex in colDevicesCreate and write it back after changing it.
Imports HomeSeerAPI
Imports Scheduler
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses

Namespace HSPI_ZWave
Partial Class clsZwave

	''' <summary>
	''' Returns False on abort, on a missing device, on a Nothing class array or on an unexpected
	''' exception. It returns True for an empty class array, for a non-Full sync whose
	''' multi-instance info is already stored, and after the loop. DidMulti is set True in the
	''' already-stored case and for every class that passes the filters.
	''' </summary>
	Private Function Devices_06_XDS_NodeClassFeatures_Multi_INSTANCE(ByVal CDIndex As Integer,
																  ByRef Classes() As Zensys.ZWave.CommandClasses.Types,
																  ByRef DidMulti As Boolean,
																  ByRef NoQueue As Boolean,
																  ByVal SyncScanType As ZW_ConstantsEnums.SyncType,
																  ByRef Res As ControllerFunction) As Boolean


		Dim Dev As clsDevicesInfo = Nothing
		Dim Res3 As Byte() = Nothing
		Dim Multi_Instance_Val As String = ""

		Dim myZwaveIF As ZWaveAPI = Nothing

		Try

			' A failed lookup or cast leaves Dev as Nothing, which makes the function return False
			' below, after the abort check.
			Dev = DirectCast(colDevicesCreate(CDIndex), clsDevicesInfo)

		Catch ex As Exception
			Dev = Nothing
		End Try

		If (Not (Res Is Nothing) AndAlso Res.Abort) Then Return False

		Call LogDebug("Devices_06_NodeClassFeatures_Multi_INSTANCE")

		If (Dev Is Nothing) Then
			Return False
		End If

		If (Classes Is Nothing) Then Return False
		' An empty class list counts as success with nothing done, and DidMulti is left as the
		' caller passed it.
		If (Classes.Length < 1) Then Return True

		Multi_Instance_Val = ""
		myZwaveIF = Nothing

		' first, we loop through each of the supported CC's to find any Multi-Instance classes
		' if we find a multi-Instance class, then in the processing for that, we call UtilChild with each instance of the command class 

		Try

			' When an earlier pass already recorded a multi-instance class and count, only a Full
			' sync repeats the discovery. Any other sync type just reports DidMulti and stops
			' here.
			If ((Dev.Multi_Instance_Info.MICC <> CByte(0)) AndAlso (Dev.Multi_Instance_Info.MICCCount > CByte(0)) AndAlso Not (SyncScanType = ZW_ConstantsEnums.SyncType.Full)) Then
				DidMulti = True
				Return True
			End If

			For Each [CType] As Zensys.ZWave.CommandClasses.Types In Classes

				' now, process for device classes     AND check for Multi-instance information
				If (Valid_Device_Command_Class([CType]) = False) Then
					Continue For
				ElseIf ([CType] = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BATTERY And (IsDanfossRXZ(Dev) Or IsDanfossRXZ_123(Dev))) Then
					' special case
					Continue For
				Else
					' DidMulti is set before the node is queried, so it is True even when the
					' instance query below fails or is rejected.
					DidMulti = True

					' does the class belong to an Endpoint that is a Multi-instance class?
					Try
						'' First, we figure out the multi-instance values

						myZwaveIF = DM.GetNodeIF(Dev.Node_ID, MyNetwork.HomeID)
						' A reply is used only if it is at least 4 bytes long and its first two
						' bytes are 96 and 5. Byte 2 is then read as the class and byte 3 as the
						' instance count. A Nothing or rejected reply skips the class entirely,
						' without the single-instance path.
						Res3 = myZwaveIF.App.MULTI_INSTANCE_MULTI_INSTANCE_GET(Dev.Node_ID, [CType])

						If (Res3 Is Nothing) Then Continue For
						If (Res3.Length < 4) Then Continue For
						If Not (Res3(0) = CByte(96)) Then Continue For
						If Not (Res3(1) = CByte(5)) Then Continue For

						Dim MICC As Zensys.ZWave.CommandClasses.Types = CType(Res3(2), Zensys.ZWave.CommandClasses.Types)
						Dim MICCCount As Byte = Res3(3)

						' Multiple instances need all three conditions: a defined class value, a
						' count above 1, and a class equal to the one asked about. For example, a
						' count of 3 calls the handler with instances 1, 2 and 3.
						If System.Enum.IsDefined(GetType(Zensys.ZWave.CommandClasses.Types), MICC) And MICCCount > CByte(1) And (MICC = [CType]) Then
							' we have multi-instance of class MICC and count of instances=MICCCount
							Dev.Multi_Instance_Info = New Class_NoObfuscation.MIPacket
							' The new packet replaces any earlier record. It holds one class and
							' one count, so when several classes report multiple instances, only
							' the last one stays recorded.
							Dev.Multi_Instance_Info.MICC = MICC
							Dev.Multi_Instance_Info.MICCCount = Res3(3)

							Try
								' The record is written back before the per-instance calls, and a
								' failed write is silently ignored.
								colDevicesCreate(CDIndex) = Dev
							Catch ex As Exception

							End Try

							'' So, loop through the multiple instances, and call 
							'' the appropriate processing for the specific command class type we are populating/testing
							For j As Integer = 1 To MICCCount

								Call LogDebug("ooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooo")
								Call LogDebug("  Creating Multi-Instance child of node " & Dev.Node_ID.ToString & " of class " & MICC.ToString & " and Instance=" & j.ToString)
								Call LogDebug("ooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooo")

								Call LogInfo("Processing Information for Node " & Dev.Node_ID.ToString & " Multi-INSTANCE Command Class of " & MICC.ToString.Replace("COMMAND_CLASS_", "") & ", Instance " & j.ToString)

								' The instance number is 1-based here, while the single-instance
								' path below passes -1.
								Devices_06_NodeClassFeatures_ClassUtil_Main(CDIndex, MICC, NoQueue, SyncScanType, Res, j)


							Next

						Else
							' A count of 0 or 1, or a reply naming another class, leads here. The
							' requested class is used, not the class byte from the reply.
							MICC = [CType] ' this is a multi-instance compatible class, but doesn't support multiple instances 

							If System.Enum.IsDefined(GetType(Zensys.ZWave.CommandClasses.Types), MICC) Then

								' process non-multi-instance row

								Call LogDebug("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
								Call LogDebug("  Creating Non-MultiInstance (B) child device of node " & Dev.Node_ID.ToString & " of class " & MICC.ToString)
								Call LogDebug("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")

								' An Instance of -1 marks the class as belonging to the node
								' itself rather than to a numbered instance.
								Devices_06_NodeClassFeatures_ClassUtil_Main(CDIndex, MICC, NoQueue, SyncScanType, Res, -1)

							End If

						End If


					Catch ex As Exception

						' Likely an unsupported CTYPE or the node potentially doesn't support multi-instance get calls.
						' Nothing to do - we already assume it is not a multi-instance node.

						Call LogWarning("Exception getting multi-instance information for node " & Dev.Node_ID.ToString & ":=" & ex.Message, Res)

					End Try

				End If

			Next

			Try
				' Final write-back of the record after every class has been processed; failures
				' are ignored.
				colDevicesCreate(CDIndex) = Dev
			Catch ex As Exception

			End Try

		Catch ex As Exception

			' Any exception outside the per-class handler aborts the whole pass with False.
			Call LogDebug("Exception in SyncNodes_Step2_ClassSubDevices_Multi_Instance: " & ex.Message)
			Return False

		End Try

		Return True

	End Function

	''' <summary>
	''' Instance is -1 for a single-instance class or a positive instance number. The sub silently
	''' does nothing when the device record cannot be found, and it returns early on abort, on a
	''' non-METER class, on a version result of 255 and when no usable support data or meter type is
	''' found.
	''' </summary>
	Friend Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_METER(ByVal CDIndex As Integer,
																 ByVal ccType As Zensys.ZWave.CommandClasses.Types,
																 ByVal NoQueue As Boolean,
																 ByVal SyncScanType As ZW_ConstantsEnums.SyncType,
																 ByRef Res As ControllerFunction,
																 ByVal Instance As Integer)

		Dim Sup As clsMETER_SUPPORTED = Nothing ' an object which holds the MeterReportMeterType (type), scale(up to 8) (db, kwh, watts, etc). supported by the meter
		Dim Dev As clsDevicesInfo = Nothing

		Dim myZwaveIF As ZWaveAPI = Nothing

		Try

			Dev = DirectCast(colDevicesCreate(CDIndex), clsDevicesInfo)

		Catch ex As Exception
			Dev = Nothing
		End Try

		' Without a device record there is no node ID to query, so the whole body is skipped.
		If (Not (Dev Is Nothing)) Then

			myZwaveIF = Nothing

			If (Not (Res Is Nothing) AndAlso Res.Abort) Then Return
			Call LogDebug("Devices_06_NodeClassFeatures_ClassUtil_METER")
			Call LogDebug("==============================================================================================================================")
			Call LogDebug(" UtilChild called to create METER children of node " & Dev.Node_ID.ToString & ", Type=" & ccType.ToString & ", EndPoint=" & Instance.ToString)
			Call LogDebug("==============================================================================================================================")

			' This guard keeps meter-specific parsing from running against another class's data.
			If Not (ccType = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_METER) Then
				Call LogDebug("==============================================================================================================================")
				Call LogDebug(" UtilChild called to create METER children, but the command class passed to this procedure is not METER! :=" & ccType.ToString)
				Call LogDebug("==============================================================================================================================")
				Return
			End If

			Try

				Dim REMF As Boolean = False

				' Meter support info already known on the device is reused. A parent device
				' supplies its own copy, and a child borrows its parent's copy. REMF True means
				' usable support data is in hand.
				If (Not (Dev.FoundDevice Is Nothing)) Then
					If (Dev.FoundDevice.PARENT = True) Then
						' multi-instance
						If Not (Dev.FoundDevice.ZWData.Meter_Support_Obj Is Nothing) Then
							Sup = Dev.FoundDevice.ZWData.Meter_Support_Obj
							REMF = True
						End If
					Else
						If Not (Dev.FoundDevice.GetParent Is Nothing) Then
							If Not (Dev.FoundDevice.GetParent.ZWData.Meter_Support_Obj Is Nothing) Then
								Sup = Dev.FoundDevice.GetParent.ZWData.Meter_Support_Obj
								REMF = True
							End If
						End If
					End If
				End If


				' The version is taken from an existing child device if one is found. The loops
				' try meter types 1 to 3 and scale bits 1, 2, 4 up to 64 (W = 2^V for V 0 to 6)
				' and stop at the first match, so at most 21 lookups are made. Ver stays 0 when
				' nothing is found.
				Dim Ver As Byte = 0
				Dim tD As clsZWaveDevice = Nothing
				For D = 1 To 3
					For V = 0 To 6
						Dim W As Integer = CInt(2 ^ V)
						tD = Nothing
						tD = Find_Associated_Device_by_ccType_Type_Scale(Dev.Node_ID, ccType, Instance, CByte(D), W)
						If Not (tD Is Nothing) Then
							Exit For
						End If
					Next
					If Not (tD Is Nothing) Then
						Exit For
					End If
				Next
				If Not (tD Is Nothing) Then
					Ver = tD.ZWData.CommandClass_Version
				End If

				' With no cached version, the node is asked directly. Ext is True when the node
				' supports the security class, and it is passed to the version request. A result
				' of 255 ends the sub.
				If (Ver = 0) Then

					Dim Ext As Boolean = False
					If Not (MyNetwork() Is Nothing) Then
						Ext = MyNetwork.NodeSupportsClass(Dev.Node_ID, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SECURITY)
					End If

					myZwaveIF = DM.GetNodeIF(Dev.Node_ID, MyNetwork.HomeID)
					Ver = myZwaveIF.App.VERSION_VERSION_COMMAND_CLASS_GET(Dev.Node_ID, ccType, Ext)

					If (Ver = 255) Then Return

				End If

				' With no cached support object, the node is queried. Version 1 uses a plain meter
				' get and needs at least 2 bytes, starting 0x32, 0x02. Other versions use a
				' supported get and need at least 4 bytes, starting 0x32, 0x04.
				If (Sup Is Nothing) Then

					myZwaveIF = DM.GetNodeIF(Dev.Node_ID, MyNetwork.HomeID)

					REMF = True

					' can we get the supported meters?
					Dim Res3() As Byte = Nothing

					If (Ver = 1) Then
						Res3 = myZwaveIF.App.METER_METER_GET(Dev.Node_ID,
															 ZW_ConstantsEnums.eWaitOrNot.Wait,
															 Zensys.ZWave.FrameGenerator.Zw_MeterGetFrame(),
															 Instance,
															 False)
						If (Res3 Is Nothing OrElse Res3.Length < 2) Then REMF = False
						If (REMF) Then
							If Not (Res3(0) = CType(&H32, Byte)) Then REMF = False
						End If
						If (REMF) Then
							If Not (Res3(1) = CType(&H2, Byte)) Then REMF = False
						End If
					Else
						Res3 = myZwaveIF.App.METER_METER_SUPPORTED_GET(Dev.Node_ID, Instance)
						If (Not (Res3 Is Nothing)) Then
							If (Res3.Length < 4) Then REMF = False
						Else
							REMF = False
						End If
						If (REMF) Then
							If Not (Res3(0) = CType(&H32, Byte)) Then REMF = False
						End If
						If (REMF) Then
							If Not (Res3(1) = CType(&H4, Byte)) Then REMF = False
						End If
					End If


					If (REMF) Then

						Sup = New clsMETER_SUPPORTED

						' The indexed property parses the raw reply according to the version.
						' Populated tells whether parsing succeeded, and only then are the raw
						' bytes and the object stored on the device.
						Sup(Ver) = Res3

						If (Sup.Populated) Then
							Dev.Support_Byte = Res3
							Dev.Meter_Support_Obj = Sup
							Try
								colDevicesCreate(CDIndex) = Dev
							Catch ex As Exception

							End Try
						Else
							REMF = False
						End If

					End If


				Else
					' A reused support object is copied onto this device so the utility sees it
					' later.
					Dev.Meter_Support_Obj = Sup

				End If

				' Or rather than OrElse is harmless here, since both operands are plain checks
				' with no side effects.
				If (REMF = False Or Sup Is Nothing) Then

					Call LogWarning("Could not get the supported METER information from node " & Dev.Node_ID.ToString & ", so devices for the METER class will not be created or rebuilt.")

					Call LogDebug("Could not get the supported METER information from node " & Dev.Node_ID.ToString & ", so devices for the METER class will not be created or rebuilt.")
					Return
				End If

				Dim M_S As ZW_METER_SCALE_SUPPORTED_VALUES = CType(-1, ZW_METER_SCALE_SUPPORTED_VALUES)
				Dim M_SX As Byte = 0


				' Only electric, gas and water meters continue; any other value, including
				' Unknown, ends the sub with a warning.
				Select Case Sup.Meter_Type
					Case METER_REPORT_METER_TYPE.Electric_meter, METER_REPORT_METER_TYPE.Gas_meter, METER_REPORT_METER_TYPE.Water_meter


					Case Else ' Combination of the above, including Unknown

						Call LogWarning("Could not get the METER TYPE from node " & Dev.Node_ID.ToString & ", so devices for the METER class will not be created or rebuilt.", Res)

						Call LogDebug("Could not get the METER TYPE from node " & Dev.Node_ID.ToString & ", so devices for the METER class will not be created or rebuilt.")
						Return

				End Select

				' For version 1, scale indices 0 to 2 are checked, and only those reported as
				' ACCUMULATED go on. The index itself, not a bit value, is passed to the utility
				' as the scale selector.
				If (Ver = 1) Then

					' now we know what type the meter is (power, gas, or water)

					' now, we loop through each of the supported scales.
					' if the scale is supported, then we call into UtilChild_Meter_Util

					For j = 0 To 2
						M_S = CType(-1, ZW_METER_SCALE_SUPPORTED_VALUES)
						M_S = Sup.Scale_Supported(CByte(j))
						If (M_S = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED) Then

							' so , call Utilchild_Meter_Util 
							Select Case Sup.Meter_Type
								Case METER_REPORT_METER_TYPE.Electric_meter
									Dim ScaleSup As ZW_METER_SUPPORTED_SCALE_electric_bit = ZW_METER_SUPPORTED_SCALE_electric_bit.ELECTRIC_kWh
								Case METER_REPORT_METER_TYPE.Gas_meter
									Dim ScaleSup As ZW_METER_SUPPORTED_SCALE_gas_bit = ZW_METER_SUPPORTED_SCALE_gas_bit.GAS_cuM
								Case METER_REPORT_METER_TYPE.Water_meter
									Dim ScaleSup As ZW_METER_SUPPORTED_SCALE_water_bit = CType(CByte(j), ZW_METER_SUPPORTED_SCALE_water_bit)
							End Select

							Devices_06_XDS_NodeClassFeatures_ClassUtil_METER_Util(CDIndex, Sup, CByte(j), NoQueue, Ver, SyncScanType, Instance)

						End If

					Next

				Else

					' now we know what type the meter is (power, gas, or water)

					' now, we loop through each of the supported scales.
					' if the scale is supported, then we call into UtilChild_Meter_Util

					For j = 0 To 6
						' For version 2 and above, the scale selector is a single bit. For
						' example, j = 2 gives L = 4, which is used both for the support lookup
						' and for the utility call. Both INSTANT and ACCUMULATED scales are
						' accepted.
						Dim L As Integer = CInt(2 ^ j)
						M_SX = CByte(L)
						M_S = CType(-1, ZW_METER_SCALE_SUPPORTED_VALUES)
						M_S = Sup.Scale_Supported(CByte(L))
						If (M_S = ZW_METER_SCALE_SUPPORTED_VALUES.INSTANT) Or (M_S = ZW_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED) Then

							' so , call Utilchild_Meter_Util 
							Select Case Sup.Meter_Type
								Case METER_REPORT_METER_TYPE.Electric_meter
									Dim ScaleSup As ZW_METER_SUPPORTED_SCALE_electric_bit = CType(M_SX, ZW_METER_SUPPORTED_SCALE_electric_bit)
									' An Instance below 1 means the node itself, so the log line
									' leaves out the instance number.
									If (Instance < 1) Then
										Call LogInfo("Node " & Dev.Node_ID.ToString & " Meter is Supported for " & Sup.Meter_Type.ToString & ", Type " & ScaleSup.ToString & ", Scale is " & M_S.ToString)
									Else
										Call LogInfo("Node " & Dev.Node_ID.ToString & " Meter Instance " & Instance.ToString & " is Supported for " & Sup.Meter_Type.ToString & ", Type " & ScaleSup.ToString & ", Scale is " & M_S.ToString)
									End If
								Case METER_REPORT_METER_TYPE.Gas_meter
									Dim ScaleSup As ZW_METER_SUPPORTED_SCALE_gas_bit = CType(M_SX, ZW_METER_SUPPORTED_SCALE_gas_bit)
									If (Instance < 1) Then
										Call LogInfo("Node " & Dev.Node_ID.ToString & " Meter is Supported for " & Sup.Meter_Type.ToString & ", Type " & ScaleSup.ToString & ", Scale is " & M_S.ToString)
									Else
										Call LogInfo("Node " & Dev.Node_ID.ToString & " Meter Instance " & Instance.ToString & " is Supported for " & Sup.Meter_Type.ToString & ", Type " & ScaleSup.ToString & ", Scale is " & M_S.ToString)
									End If
								Case METER_REPORT_METER_TYPE.Water_meter
									Dim ScaleSup As ZW_METER_SUPPORTED_SCALE_water_bit = CType(M_SX, ZW_METER_SUPPORTED_SCALE_water_bit)
									If (Instance < 1) Then
										Call LogInfo("Node " & Dev.Node_ID.ToString & " Meter is Supported for " & Sup.Meter_Type.ToString & ", Type " & ScaleSup.ToString & ", Scale is " & M_S.ToString)
									Else
										Call LogInfo("Node " & Dev.Node_ID.ToString & " Meter Instance " & Instance.ToString & " is Supported for " & Sup.Meter_Type.ToString & ", Type " & ScaleSup.ToString & ", Scale is " & M_S.ToString)
									End If
							End Select

							Devices_06_XDS_NodeClassFeatures_ClassUtil_METER_Util(CDIndex, Sup, CByte(L), NoQueue, Ver, SyncScanType, Instance)

						End If

					Next

				End If


				Try
					' Write-back after all scales are processed; a failed write is ignored.
					colDevicesCreate(CDIndex) = Dev
				Catch ex As Exception
				End Try

			Catch ex As Exception

				' Exceptions are logged as warnings against Res instead of failing the caller.
				Call LogWarning("Exception in Devices_06_XDS_NodeClassFeatures_ClassUtil_METER for node " & Dev.Node_ID.ToString & ":=" & ex.Message, Res)

			End Try

		End If


	End Sub

	''' <summary>
	''' Creates or refreshes the meter data record keyed by class, instance, meter type and
	''' converted scale, and writes the device record back. ScaleSuppType is an index for version 1
	''' and a bit value for later versions, so ccVer must match the way the selector was built.
	''' </summary>
	Friend Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_METER_Util(ByVal CDIndex As Integer,
																			  ByRef Supp As clsMETER_SUPPORTED,
																			   ByVal ScaleSuppType As Byte,
																			   ByVal NoQueue As Boolean,
																			   ByVal ccVer As Byte,
																			   ByVal SyncScanType As ZW_ConstantsEnums.SyncType,
																			   Optional ByVal Instance As Integer = -1)

		'	If not exists, create METER data for the Endpoint/SubEP/Device

		Dim dBS As clsZWaveDevice = Nothing
		Dim BuildNew As Boolean = False
		Dim Offset As String = ""
		Dim Dat As clsZWaveDataV3dot0 = Nothing
		Dim Dev As clsDevicesInfo = Nothing
		Dim ccType As Zensys.ZWave.CommandClasses.Types = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_METER


		' Nothing or an unparsed support object means there is no type to key the record by, so
		' the sub does nothing.
		If (Supp Is Nothing) Then Return
		If (Not (Supp.Populated)) Then Return

		' The selector and version are converted into the scale value used as the cache key and
		' for device lookup.
		Dim MeterScaleSupported As Byte = Convert_Meter_Support_to_Report(Supp.Meter_Type, ScaleSuppType, ccVer)


		Try
			Dev = DirectCast(colDevicesCreate(CDIndex), clsDevicesInfo)
		Catch ex As Exception
			Dev = Nothing
		End Try

		Call LogDebug("Devices_06_NodeClassFeatures_ClassUtil_METER_Util")
		Try
			If (Dev Is Nothing) Then
				Call LogDebug("ERROR: UtilChild_Meter_Util called with a NOTHING DevicesInfo") ' Shouldn't happen, but avoid an exception
				Return
			End If

			If (Supp Is Nothing) Then
				Call LogDebug("ERROR: UtilChild_Meter_Util called with an invalid Meter Support Object") ' Shouldn't happen, but avoid an exception
				Return
			End If

			If (Supp.Meter_Type = METER_REPORT_METER_TYPE.Unknown) Then
				Call LogDebug("ERROR: UtilChild_Meter_Util called with an UNKNOWN Meter Type") ' Shouldn't happen, but avoid an exception
				Return
			End If

			If Not ([Enum].IsDefined(GetType(METER_REPORT_METER_TYPE), Supp.Meter_Type)) Then
				Call LogDebug("ERROR: UtilChild_Meter_Util called with an UNDEFINED Meter Type=" & Supp.Meter_Type.ToString) ' Shouldn't happen, but avoid an exception
				Return
			End If

			' ok. so we need a command class Version
			Dev(ccType, Instance, -1, -1, -1) = Nothing
			' After the entry with -1 type and scale has been cleared, the record for this exact
			' type and scale is fetched. Its version is then set from ccVer, so the poll below
			' runs only when the caller passed 0 and no version has been fetched yet.
			Dat = Dev(ccType, Instance, CByte(Supp.Meter_Type), -1, MeterScaleSupported)
			Dat.CommandClass_Version = ccVer

			' the meter scale and type are the ZWData CC_Type and Scale, 
			Dim myZwaveIF As ZWaveAPI = Nothing

			If (Dat.CommandClass_Version = 0 And Not (Dat.GotCCVersion)) Then
				' haven't gotten, let's POLL!

				Dim Ext As Boolean = False
				If Not (MyNetwork() Is Nothing) Then
					Ext = MyNetwork.NodeSupportsClass(Dev.Node_ID, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SECURITY)
				End If

				myZwaveIF = DM.GetNodeIF(Dev.Node_ID, MyNetwork.HomeID)
				ccVer = myZwaveIF.App.VERSION_VERSION_COMMAND_CLASS_GET(Dev.Node_ID, ccType, Ext)

				' so, get the ccVer for the appropriate processing
				If (ccVer = 255) Then
					' When the version request returns 255, the cached record for this type and
					' scale is removed and nothing is built.
					Dev(ccType, Instance, Dat.ccs_Type, -1, Dat.ccs_Scale) = Nothing
					Return
				End If

				Dat.GotCCVersion = True
				Dat.CommandClass_Version = ccVer

				' now, let's save this information to our Cache
				Dev(ccType, Instance, Dat.ccs_Type, -1, Dat.ccs_Scale) = Dat

			Else
				' A version already on the record wins over ccVer for the rest of the sub.
				ccVer = Dat.CommandClass_Version
			End If

			If (Instance > 0) Then
				Call LogDebug("BUILD Looking for Instance " & Instance.ToString & ", " & Supp.Meter_Type.ToString & " (" & CByte(Supp.Meter_Type).ToString & "), " & Get_Meter_Supported_Scale_String(Supp.Meter_Type, ScaleSuppType))
			Else
				Call LogDebug("BUILD Looking for " & Supp.Meter_Type.ToString & " (" & CByte(Supp.Meter_Type).ToString & "), " & Get_Meter_Supported_Scale_String(Supp.Meter_Type, ScaleSuppType))
			End If

			' def meter_type, not scale supported 
			dBS = Find_Associated_Device_by_ccType_Type_Scale(Dev.Node_ID, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_METER, Instance, CByte(Supp.Meter_Type), MeterScaleSupported)

			' No existing device for this node, class, instance, type and scale means a new one
			' must be built, and this also defeats the quick-sync early return below.
			If (dBS Is Nothing) Then

				' create a new device
				BuildNew = True

			End If

			If Not (dBS Is Nothing) Then

				' An existing device's data replaces the working record, so changes below apply to
				' the object that device holds.
				Dat = dBS.ZWData

				Dev(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_METER, Instance, CByte(Supp.Meter_Type), -1, MeterScaleSupported) = Dat

			End If

			' on a quick check, an existing device with populated meter support information is kept as it is
			If (Not (Dev.Meter_Support_Obj Is Nothing) AndAlso Dev.Meter_Support_Obj.Populated AndAlso Not (SyncScanType = ZW_ConstantsEnums.SyncType.Full) AndAlso Not BuildNew) Then Return

			' Support info already on the record is kept, and Supp only fills a gap.
			If (Dat.Meter_Support_Obj Is Nothing) Then
				Dat.Meter_Support_Obj = Supp
			End If

			Dev(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_METER, Instance, CByte(Supp.Meter_Type), -1, MeterScaleSupported) = Dat

			Try
				' The updated device record is written back; a failed write is ignored.
				colDevicesCreate(CDIndex) = Dev
			Catch ex As Exception
			End Try

		Catch ex As Exception

			' Unlike the caller, failures here are logged as errors, and nothing is returned to
			' signal them.
			Call LogError("Exception in SyncNodes_Step2_ClassSubDevices_UtilCHild_Meter_Util: " & ex.Message)

		End Try


	End Sub

End Class
End Namespace
