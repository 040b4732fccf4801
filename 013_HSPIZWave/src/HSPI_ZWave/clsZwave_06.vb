' Turns one queued device-creation record into child data for a single Z-Wave command class, and
' for scene controllers into one child per button. The main routine reads the record from
' colDevicesCreate by index. It reuses an existing associated device's data or gets an entry from
' the record. It then settles the command class version and dispatches to a per-class helper. Each
' routine writes the record back into colDevicesCreate when it finishes. Res.Abort is checked at
' entry and again after the version step, so a caller can stop the work between steps.
Imports HomeSeerAPI
Imports System.Text.RegularExpressions

Imports Scheduler

Imports Newtonsoft.Json
Imports Zensys.ZWave
Imports HSPI_ZWave.ZWave_Utils
Imports Zensys.ZWave.CommandClasses

Imports System.Data.SQLite
Imports System.Web

Namespace HSPI_ZWave
  Partial Friend Class clsZwave

    ''' <summary>
    ''' Instance defaults to -1 and is passed unchanged to the lookup, the indexer and every helper.
    ''' Res may be Nothing, in which case the abort checks are skipped.
    ''' </summary>
    Friend Sub Devices_06_NodeClassFeatures_ClassUtil_Main(ByVal CDIndex As Integer, ByVal ccType As Zensys.ZWave.CommandClasses.Types, ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction, Optional ByVal Instance As Integer = -1)

      Dim ChildSD As clsZWaveDevice = Nothing
      Dim CD As clsDevicesInfo = Nothing
      Dim zwIF As ZWaveAPI

      ' Any failure in the collection lookup, such as a bad index, leaves CD as Nothing, and the
      ' method then returns without logging.
      Try
        CD = colDevicesCreate.Item(CDIndex)
      Catch ex As Exception
        CD = Nothing
      End Try

      If CD Is Nothing Then Exit Sub
      If Not Res Is Nothing Then
        If Res.Abort Then Exit Sub
      End If

      zwIF = Nothing

      LogDebug("Devices_06_NodeClassFeatures_ClassUtil_Main")
      LogDebug("==============================================================================================================================")
      LogDebug(" UtilChild called to create child of Node=" & CD.Node_ID.ToString & ", Type=" & ccType.ToString & ", EndPoint=" & Instance.ToString)
      LogDebug("==============================================================================================================================")

      Try
        If InvalidNode(CInt(CD.Node_ID)) Then Exit Sub

        ' For the sensor-alarm class, nodes matched by IsFortrezZWaterSensor_WWA01 get no child
        ' from this routine.
        If ccType = Types.COMMAND_CLASS_SENSOR_ALARM Then
          If IsFortrezZWaterSensor_WWA01(CD) Then Exit Sub
        End If

        Dim CI As clsZWaveDataV3dot0 = Nothing

        ' An existing associated device's data is written back into the record under its own
        ' stored instance, type, subtype and scale keys. Otherwise the record's indexer supplies
        ' the entry, and a Nothing result is logged as an error.
        ChildSD = Find_Associated_Device_by_ccType(CD.Node_ID, ccType, Instance)
        If ChildSD Is Nothing Then
          CI = CD(ccType, Instance, -1, -1, -1)
        Else
          CI = ChildSD.ZWData
          CD(ccType, CI.CommandClass_Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI
        End If

        If CI Is Nothing Then
          LogError("Creating new Z-Wave device, Node=" & CD.Node_ID.ToString & ", Child to create=" & ccType.ToString & ", Child was not created and is Nothing")
          Exit Sub
        End If

        ' vByte carries the class version into the helpers. A stored 0 with GotCCVersion false
        ' means the version is still unknown.
        Dim vByte As Byte = CI.CommandClass_Version

        ' When the version is unknown, it is either fixed at 1 for nodes matched by
        ' IsHSM100WithoutCCVersion or asked of the node. A reply of 255 is treated as no answer:
        ' CI is left unchanged, and 255 is still passed on in vByte.
        If CI.CommandClass_Version = 0 And Not CI.GotCCVersion Then
          If IsHSM100WithoutCCVersion(CD) Then
            vByte = 1
            CI.GotCCVersion = True
            CI.CommandClass_Version = vByte
            Try
              ' The network-level CCVersion cache is updated on a best-effort basis; a failure
              ' there does not stop the local record from being updated.
              zwIF = Globals.DM.GetNodeIF(CD.Node_ID, MyNetwork.HomeID)
              zwIF.MyNetwork.CCVersion(CD.Node_ID, CI.CommandClass) = vByte
            Catch ex As Exception
            End Try
            CD(ccType, CI.CommandClass_Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI
          Else
            zwIF = Globals.DM.GetNodeIF(CD.Node_ID, MyNetwork.HomeID)
            vByte = zwIF.App.VERSION_VERSION_COMMAND_CLASS_GET(CD.Node_ID, ccType, False)
            If vByte = 255 Then
            Else
              CI.GotCCVersion = True
              CI.CommandClass_Version = vByte
              Try
                zwIF.MyNetwork.CCVersion(CD.Node_ID, CI.CommandClass) = vByte
              Catch ex As Exception
              End Try
              CD(ccType, CI.CommandClass_Instance, CI.ccs_Type, CI.ccs_SubType, CI.ccs_Scale) = CI
            End If
          End If
        End If

        ' Checked again because the version query above talks to the node and may take time.
        If Not Res Is Nothing Then
          If Res.Abort Then Exit Sub
        End If

        ' Classes listed with no body only get the version step and the write-back below.
        Select Case ccType
          Case Types.COMMAND_CLASS_APPLICATION_STATUS
          Case Types.COMMAND_CLASS_BARRIER_OPERATOR
            Devices_06_XDS_NodeClassFeatures_ClassUtil_BARRIER_OPERATOR(CDIndex, CI, ccType, vByte, NoQueue, Instance, SyncScanType, Res)
          Case Types.COMMAND_CLASS_BASIC_WINDOW_COVERING
          Case Types.COMMAND_CLASS_SCREEN_MD
          Case Types.COMMAND_CLASS_BATTERY
          Case Types.COMMAND_CLASS_CONTROLLER_REPLICATION
          Case Types.COMMAND_CLASS_DOOR_LOCK
          Case Types.COMMAND_CLASS_DOOR_LOCK_LOGGING
          Case Types.COMMAND_CLASS_LOCK
          Case Types.COMMAND_CLASS_METER_PULSE
          Case Types.COMMAND_CLASS_SWITCH_BINARY
            ' On nodes matched by IsAEONEnergyPowerStrip, endpoints above 4 return here, skipping
            ' the write-back. For example, Instance 5 exits while Instance 3 continues.
            If IsAEONEnergyPowerStrip(CD) Then
              If Instance > 4 Then Exit Sub
            End If
          Case Types.COMMAND_CLASS_SWITCH_MULTILEVEL
            ' The multilevel helper runs only when the node's own class list contains the
            ' multilevel switch class.
            If CD.CheckClass(Types.COMMAND_CLASS_SWITCH_MULTILEVEL) Then Devices_06_XDS_NodeClassFeatures_ClassUtil_SWITCH_MULTILEVEL(CDIndex, CI, ccType, vByte, NoQueue, Instance, SyncScanType, Res)
          Case Types.COMMAND_CLASS_METER
            ' The meter helper takes no CI or vByte and re-reads the record from CDIndex itself.
            Devices_06_XDS_NodeClassFeatures_ClassUtil_METER(CDIndex, ccType, NoQueue, SyncScanType, Res, Instance)
          Case Types.COMMAND_CLASS_ALARM
            Devices_06_XDS_NodeClassFeatures_ClassUtil_NOTIFICATION(CDIndex, CI, ccType, vByte, NoQueue, Instance, SyncScanType, Res)
          Case Types.COMMAND_CLASS_THERMOSTAT_MODE, Types.COMMAND_CLASS_THERMOSTAT_OPERATING_STATE, Types.COMMAND_CLASS_THERMOSTAT_SETPOINT, Types.COMMAND_CLASS_THERMOSTAT_FAN_MODE, Types.COMMAND_CLASS_THERMOSTAT_FAN_STATE, Types.COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE, Types.COMMAND_CLASS_THERMOSTAT_SETBACK
            Devices_06_XDS_NodeClassFeatures_ClassUtil_THERMOSTAT(CDIndex, CI, ccType, vByte, NoQueue, Instance, SyncScanType, Res)
          Case Types.COMMAND_CLASS_SCENE_CONTROLLER_CONF
            Devices_06_XDS_NodeClassFeatures_ClassUtil_SCENE_CONTROLLER_CONF(CDIndex, CI, ccType, vByte, NoQueue, Instance, SyncScanType, Res)
          Case Types.COMMAND_CLASS_SENSOR_BINARY, Types.COMMAND_CLASS_SENSOR_MULTILEVEL, Types.COMMAND_CLASS_SENSOR_ALARM
            Devices_06_XDS_NodeClassFeatures_ClassUtil_SENSOR(CDIndex, CI, ccType, vByte, NoQueue, Instance, SyncScanType, Res)
          Case Types.COMMAND_CLASS_CENTRAL_SCENE
            Devices_06_XDS_NodeClassFeatures_ClassUtil_CENTRAL_SCENE(CDIndex, CI, ccType, vByte, NoQueue, Instance, SyncScanType, Res)
          Case Types.COMMAND_CLASS_SIMPLE_AV_CONTROL
            Devices_06_XDS_NodeClassFeatures_ClassUtil_SIMPLE_AV_CONTROL(CDIndex, CI, ccType, vByte, NoQueue, Instance, SyncScanType, Res)
          Case Types.COMMAND_CLASS_COLOR_CONTROL
            Devices_06_XDS_NodeClassFeatures_ClassUtil_COLOR_CONTROL(CDIndex, CI, ccType, vByte, NoQueue, Instance, SyncScanType, Res)
          Case Types.COMMAND_CLASS_IRRIGATION
            Devices_06_XDS_NodeClassFeatures_ClassUtil_IRRIGATION(CDIndex, CI, ccType, vByte, NoQueue, Instance, SyncScanType, Res)
          Case Types.COMMAND_CLASS_SOUND_SWITCH
            Devices_06_XDS_NodeClassFeatures_ClassUtil_SOUNDSWITCH(CDIndex, CI, ccType, vByte, NoQueue, Instance, SyncScanType, Res)
          Case Types.COMMAND_CLASS_ENTRY_CONTROL
            Devices_06_XDS_NodeClassFeatures_ClassUtil_ENTRYCONTROL(CDIndex, CI, ccType, vByte, NoQueue, Instance, SyncScanType, Res)
        End Select

        ' Errors from the write-back are ignored.
        Try
          colDevicesCreate.Item(CDIndex) = CD
        Catch ex As Exception
        End Try

      Catch ex As Exception
        ' Builds the node, class and endpoint context for both log lines; Util.Erl() adds a
        ' location marker to the error text.
        Dim strInfo As String = ""
        If Not CD Is Nothing Then strInfo = "Node: " & CD.Node_ID.ToString
        strInfo = strInfo & ", CC=" & ccType.ToString
        strInfo = strInfo & ", EndPoint=" & Instance.ToString
        LogDebug("Exception in SyncNodes_Step2_ClassSubDevices_UtilChild for " & strInfo & " : " & ex.Message)
        LogError("Exception creating child Z-Wave device (" & strInfo & " at " & Util.Erl().ToString & "): " & ex.Message, Res)
      End Try

    End Sub

    ''' <summary>
    ''' Creates one button child per association group, numbered from 1, and rebuilds the node's
    ''' association list so that it matches those buttons.
    ''' </summary>
    Private Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_SCENE_CONTROLLER_CONF(ByVal CDIndex As Integer, ByRef CI As clsZWaveDataV3dot0, ByVal ccType As Zensys.ZWave.CommandClasses.Types, ByRef vByte As Byte, ByRef NoQueue As Boolean, ByRef Instance As Integer, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)

      Dim CD As clsDevicesInfo = Nothing

      Try
        CD = colDevicesCreate.Item(CDIndex)
      Catch ex As Exception
        CD = Nothing
      End Try

      If CD Is Nothing Then Exit Sub
      If Not Res Is Nothing Then
        If Res.Abort Then Exit Sub
      End If

      LogDebug("Devices_06_NodeClassFeatures_ClassUtil_SCENE_CONTROLLER_CONF")

      Try

        ' Scans other than Full skip the rebuild when group limits are known, at least one group
        ' was reported and the node already has more than three child classes.
        If Not SyncScanType = ZW_ConstantsEnums.SyncType.Full Then
          If CD.Got_Assoc_Group_Limits Then
            If Not CD.Associations Is Nothing Then
              If CD.Associations.Num_Ass_Groups_Reported > 0 Then
                If CD.ChildClassesCount > 3 Then
                  Exit Sub
                End If
              End If
            End If
          End If
        End If

        Dim AssGroups As Integer = 0

        ' Both operands are evaluated, so CD.Associations must exist here; if it is Nothing, the
        ' exception is logged by the outer handler. For example, limits known with 4 groups
        ' reported gives 4 buttons; otherwise Highest_Ass_Group is used, for example 3.
        If CD.Got_Assoc_Group_Limits And CD.Associations.Num_Ass_Groups_Reported > 0 Then
          AssGroups = CD.Associations.Num_Ass_Groups_Reported
          LogDebug("Association groups for node " & CD.Node_ID.ToString & " is set to " & AssGroups.ToString & " from the groups count.")
        Else
          AssGroups = CD.Associations.Highest_Ass_Group
          LogDebug("Association groups for node " & CD.Node_ID.ToString & " is set to " & AssGroups.ToString & " from the MAX groups count.")
        End If

        'Special case for the Cooper scene controller that takes data from the device manufacturer_specific command
        If IsCooperSceneController(CD) Then
          ' Overrides either count, so nodes matched by IsCooperSceneController always get 5
          ' buttons.
          AssGroups = 5
          LogDebug("Association groups for node " & CD.Node_ID.ToString & " is set to " & AssGroups.ToString & " from the COOPER manufacturer information.")
        End If

        ' The button-0 slot is set to Nothing before buttons 1 through AssGroups are filled.
        CD.ChildClassButton(ccType, Instance, 0) = Nothing

        LogInfo("Node " & CD.Node_ID.ToString & " supports " & AssGroups.ToString & " scene buttons.", Res)

        Dim ChildSD As clsZWaveDevice

        ' With AssGroups 0 the loop does not run; a count above 255 makes CByte throw, which ends
        ' up in the handler below. For example, AssGroups 5 builds buttons 1 through 5.
        For i As Byte = 1 To CByte(AssGroups)
          ' An existing button device keeps its data; otherwise the record's button indexer
          ' supplies the entry for button i.
          ChildSD = Find_Associated_Button_Device(CD.Node_ID, i)
          If Not ChildSD Is Nothing Then
            CI = ChildSD.ZWData
          Else
            CI = CD.ChildClassButton(ccType, Instance, i)
          End If

          CI.Scene_Button = i

          CI.CommandClass = ccType
          ' 255 is the no-answer value from the version query, so a known version is not
          ' overwritten with it.
          If Not vByte = 255 Then CI.CommandClass_Version = vByte

          If Not CD.Associations Is Nothing AndAlso Not CD.Associations.AssGroupList Is Nothing AndAlso CD.Associations.AssGroupList.Count = 1 Then
            'dont touch here because we use the association field for here as rapid road address
            'This is only for the retremis driver
            'Hope that other devices will not use the first association group
          ElseIf i = 1 Then
            ' The list is cleared only on the first pass, so groups added on later passes are
            ' kept. After the loop it holds the groups added for 1 through AssGroups.
            CD.Associations.ClearAll()
          End If

          ' Each pass sets the reported group count to the number of buttons and adds the group for
          ' the current button.
          CD.Associations.Num_Ass_Groups_Reported = AssGroups
          CD.Associations.AddGroup(i)

          CI.CCBasic = True

          ' Stores the updated button data back under the same class, instance and button keys.
          CD.ChildClassButton(ccType, Instance, i) = CI
        Next

        Try
          ' The record with its new button children and rebuilt associations is saved back; errors
          ' from that save are ignored.
          colDevicesCreate.Item(CDIndex) = CD
        Catch ex As Exception
        End Try

      Catch ex As Exception
        LogError("Exception in Class SubDevice Creation for CC-SCENE_CONTROLLER_CONF: " & ex.Message)
      End Try

    End Sub

  End Class
End Namespace
