' Counts and picks the "device" command classes a Z-Wave node reports, and turns alarm-sensor and
' notification type values into display labels. The node-level counter walks the network's plain
' and secure class lists for one node, keeping only classes that pass Valid_Device_Command_Class.
' Two wrappers, one for a clsZWaveDevice and one for a clsDevicesInfo record, look up the network
' through DM.Network_Get_30, decide whether the Alarm class should be skipped, call the counter,
' and raise the result to the endpoint count when that is larger. The single-class lookups return
' the first qualifying class, or COMMAND_CLASS_MARK when nothing qualifies. The label functions
' can take a device record so that particular manufacturer and product combinations get more
' specific text.
Imports HomeSeerAPI

Namespace HSPI_ZWave
Partial Class clsZwave

#Region "DEVICE COMMAND CLASSES"

    ''' <summary>
    ''' Counts qualifying classes in the node's plain list and then in its secure list, adding both
    ''' into one total. The two loops are independent, so a class listed in both lists is counted
    ''' twice. A null network or an invalid node gives 0. Example: plain list {Alarm,
    ''' Switch_Binary}, empty secure list, SkipAlarm True: Alarm is skipped, and if Switch_Binary
    ''' passes the validity check the result is 1.
    ''' </summary>
    Private Function Count_Device_Command_Classes(ByRef zNet As clsZWNetwork_V3dot0, ByVal NodeID As Byte, ByRef SkipAlarm As Boolean, ByVal Manufacturer_ID As Integer) As Integer
        If zNet Is Nothing Then Return 0
        If InvalidNode(NodeID) Then Return 0
        Dim ret As Integer = 0

        Dim J As Integer
        Dim L As Integer

        If zNet.Classes_Supported(NodeID) IsNot Nothing Then
            If zNet.Classes_Supported(NodeID).Length > 0 Then
                L = zNet.Classes_Supported(NodeID).Length - 1
                For J = 0 To L
                    ' Basic_Window_Covering is dropped only for manufacturer ID 122 and only from
                    ' the plain list; the secure loop below has no such filter.
                    If Manufacturer_ID = 122 And _
                        zNet.Classes_Supported(NodeID)(J) = Zensys.ZWave.CommandClasses.Types.Basic_Window_Covering Then Continue For
                    If SkipAlarm And zNet.Classes_Supported(NodeID)(J) = Zensys.ZWave.CommandClasses.Types.Alarm Then Continue For
                    If Valid_Device_Command_Class(zNet.Classes_Supported(NodeID)(J)) Then
                        If gDebugLog Then Util.LogDebug("Node " & NodeID.ToString & " of " & zNet.HomeID & " CC=" & zNet.Classes_Supported(NodeID)(J).ToString & " is a DEVICE CC.", Nothing, "")
                        ret += 1
                    End If
                Next
            End If
        End If

        ' The secure list is scanned even when the plain list was missing or empty, and it keeps
        ' the Alarm skip but not the window-covering rule.
        If zNet.Classes_Supported_Secure(NodeID) IsNot Nothing Then
            If zNet.Classes_Supported_Secure(NodeID).Length > 0 Then
                L = zNet.Classes_Supported_Secure(NodeID).Length - 1
                For J = 0 To L
                    If SkipAlarm And zNet.Classes_Supported_Secure(NodeID)(J) = Zensys.ZWave.CommandClasses.Types.Alarm Then Continue For
                    If Valid_Device_Command_Class(zNet.Classes_Supported_Secure(NodeID)(J)) Then
                        If gDebugLog Then Util.LogDebug("Node " & NodeID.ToString & " of " & zNet.HomeID & " CC=" & zNet.Classes_Supported_Secure(NodeID)(J).ToString & " is a SECURE DEVICE CC.", Nothing, "")
                        ret += 1
                    End If
                Next
            End If
        End If
        Return ret
    End Function

    Private Function Count_Device_Command_Classes(ByRef zd As clsZWaveDevice) As Integer
        If zd Is Nothing Then Return 0
        If zd.ZWData Is Nothing Then Return 0
        ' Returns early when the root reports neither plain nor secure classes, before the network
        ' is looked up.
        If Not zd.ZWRoot.Classes_Present And Not zd.ZWRoot.Secure_Classes_Present Then Return 0
        Dim zNet As clsZWNetwork_V3dot0 = DM.Network_Get_30(zd.HomeID)
        If zNet Is Nothing Then Return 0

        Dim NodeID As Byte = zd.Node_ID
        If InvalidNode(NodeID) Then Return 0

        Dim ret As Integer = 0
        Dim NullAlarm As Boolean = False
        ' Alarm is left out of the count when the manufacturer ID is unknown (below 1), or when it
        ' is 26 and the node has a binary or multilevel switch class or is a SwitchRemote generic
        ' type.
        If zd.ZWRoot.Manufacturer_ID < 1 Then NullAlarm = True
        If zd.ZWRoot.Manufacturer_ID = 26 Then
            If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.Switch_Binary) Or _
               zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.Switch_Multilevel) Or _
               zd.ZWRoot.Node_Type = Zensys.ZWave.GenericDevices.Types.SwitchRemote _
               Then
                NullAlarm = True
            End If
        End If

        ' The root manufacturer ID is passed on, so the ID-122 window-covering rule applies
        ' through this path.
        ret = Count_Device_Command_Classes(zNet, NodeID, NullAlarm, zd.ZWRoot.Manufacturer_ID)

        ' The endpoint figure comes from MICCCount when that is positive, otherwise from the
        ' endpoint capabilities collection; any exception while counting that collection is
        ' treated as 0 endpoints.
        Dim EP As Integer = 0
        If zd.ZWRoot.Multi_Instance_Info.MICCCount > 0 Then
            EP = zd.ZWRoot.Multi_Instance_Info.MICCCount
        ElseIf zd.ZWRoot.Multi_Channel_Endpoint_Caps IsNot Nothing Then
            Try
                EP = zd.ZWRoot.Multi_Channel_Endpoint_Caps.Count
            Catch ex As Exception
                EP = 0
            End Try
        End If

        ' The result is the larger of the class count and the endpoint count, not their sum.
        ' Example: 1 device class and 3 endpoints gives 3; 4 classes and 2 endpoints gives 4.
        If EP > ret Then ret = EP

        Return ret
    End Function

    ''' <summary>
    ''' Same decision as the clsZWaveDevice overload, but the presence flags are read from the
    ''' network for this node rather than from the record, and the endpoint figure is
    ''' ChildClassesCount.
    ''' </summary>
    Private Function Count_Device_Command_Classes(ByRef CD As clsDevicesInfo) As Integer
        If CD Is Nothing Then Return 0
        If CD.ZWRoot Is Nothing Then Return 0

        Dim zNet As clsZWNetwork_V3dot0 = DM.Network_Get_30(CD.ZWRoot.HomeID)
        If zNet Is Nothing Then Return 0

        Dim NodeID As Byte = CD.Node_ID
        If InvalidNode(NodeID) Then Return 0

        If Not zNet.Classes_Present(NodeID) And Not zNet.Secure_Classes_Present(NodeID) Then Return 0

        Dim ret As Integer = 0
        Dim NullAlarm As Boolean = False
        If CD.Manufacturer_ID < 1 Then NullAlarm = True
        If CD.Manufacturer_ID = 26 Then
            If CD.CheckClass(Zensys.ZWave.CommandClasses.Types.Switch_Binary) Or _
               CD.CheckClass(Zensys.ZWave.CommandClasses.Types.Switch_Multilevel) Or _
               CD.ZWRoot.GenericType = Zensys.ZWave.GenericDevices.Types.SwitchRemote _
               Then
                NullAlarm = True
            End If
        End If

        ret = Count_Device_Command_Classes(zNet, NodeID, NullAlarm, CD.Manufacturer_ID)

        Dim EP As Integer = CD.ChildClassesCount

        If EP > ret Then ret = EP

        Return ret
    End Function

    ''' <summary>
    ''' Returns the first class that passes Valid_Device_Command_Class, plain list before secure
    ''' list. COMMAND_CLASS_MARK is returned both for every failed precondition and when nothing
    ''' qualifies, so a caller cannot tell these cases apart. No Alarm or manufacturer filtering is
    ''' done here, so the class returned may be one that the counters skip.
    ''' </summary>
    Private Function Get_Single_Device_Command_Class(ByRef zd As clsZWaveDevice) As Zensys.ZWave.CommandClasses.Types
        If zd Is Nothing Then Return Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MARK
        If zd.ZWData Is Nothing Then Return Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MARK
        If Not zd.ZWRoot.Classes_Present And Not zd.ZWRoot.Secure_Classes_Present Then Return Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MARK
        Dim zNet As clsZWNetwork_V3dot0 = DM.Network_Get_30(zd.HomeID)
        If zNet Is Nothing Then Return Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MARK

        Dim NodeID As Byte = zd.Node_ID
        If InvalidNode(NodeID) Then Return Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MARK

        ' The plain list is scanned only when the network's presence flag for the node is set, not
        ' merely when the array exists.
        If zNet.Classes_Present(NodeID) Then
            If zNet.Classes_Supported(NodeID) IsNot Nothing Then
                If zNet.Classes_Supported(NodeID).Length > 0 Then
                    For J As Integer = 0 To zNet.Classes_Supported(NodeID).Length - 1
                        If Valid_Device_Command_Class(zNet.Classes_Supported(NodeID)(J)) Then Return zNet.Classes_Supported(NodeID)(J)
                    Next

                End If
            End If
        End If

        ' The secure list is reached only when no plain class qualified.
        If zNet.Secure_Classes_Present(NodeID) Then
            If zNet.Classes_Supported_Secure(NodeID) IsNot Nothing Then
                If zNet.Classes_Supported_Secure(NodeID).Length > 0 Then
                    For J As Integer = 0 To zNet.Classes_Supported_Secure(NodeID).Length - 1
                        If Valid_Device_Command_Class(zNet.Classes_Supported_Secure(NodeID)(J)) Then Return zNet.Classes_Supported_Secure(NodeID)(J)
                    Next
                End If
            End If
        End If
        Return Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MARK
    End Function

    ''' <summary>
    ''' Same lookup as the clsZWaveDevice overload, resolved from the record's root home ID and node
    ''' ID, with the presence check made against the network's flags for the node.
    ''' </summary>
    Private Function Get_Single_Device_Command_Class(ByRef CD As clsDevicesInfo) As Zensys.ZWave.CommandClasses.Types
        If CD Is Nothing Then Return Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MARK
        If CD Is Nothing Then Return Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MARK
        If CD.ZWRoot Is Nothing Then Return Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MARK
        Dim zNet As clsZWNetwork_V3dot0 = DM.Network_Get_30(CD.ZWRoot.HomeID)
        If zNet Is Nothing Then Return Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MARK

        Dim NodeID As Byte = CD.Node_ID
        If InvalidNode(NodeID) Then Return Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MARK

        If Not zNet.Classes_Present(NodeID) And Not zNet.Secure_Classes_Present(NodeID) Then Return Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MARK

        If zNet.Classes_Present(NodeID) Then
            If zNet.Classes_Supported(NodeID) IsNot Nothing Then
                If zNet.Classes_Supported(NodeID).Length > 0 Then
                    For J As Integer = 0 To zNet.Classes_Supported(NodeID).Length - 1
                        If Valid_Device_Command_Class(zNet.Classes_Supported(NodeID)(J)) Then Return zNet.Classes_Supported(NodeID)(J)
                    Next
                End If
            End If
        End If

        If zNet.Secure_Classes_Present(NodeID) Then
            If zNet.Classes_Supported_Secure(NodeID) IsNot Nothing Then
                If zNet.Classes_Supported_Secure(NodeID).Length > 0 Then
                    For J As Integer = 0 To zNet.Classes_Supported_Secure(NodeID).Length - 1
                        If Valid_Device_Command_Class(zNet.Classes_Supported_Secure(NodeID)(J)) Then Return zNet.Classes_Supported_Secure(NodeID)(J)
                    Next
                End If
            End If
        End If

        Return Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MARK
    End Function
#End Region

#Region "FRIENDLY STRINGS"
    ''' <summary>
    ''' Maps an alarm sensor type to a label. Only GENERAL_PURPOSE_ALARM looks at the optional
    ''' device record. Manufacturer 271 with product type 2048 and product ID 8193 or 4097 gives
    ''' "Vibration Sensor". Any value not listed gives "Unknown Type".
    ''' </summary>
    Friend Function Get_Alarm_Sensor_Type_String(ByVal ASS As ZW_SENSOR_ALARM_TYPES, Optional ByRef cd As clsDevicesInfo = Nothing) As String

        Select Case ASS
            Case ZW_SENSOR_ALARM_TYPES.CO_ALARM
                Return "Carbon Monoxide Alarm"
            Case ZW_SENSOR_ALARM_TYPES.CO2_ALARM
                Return "Carbon Dioxide Alarm"
            Case ZW_SENSOR_ALARM_TYPES.GENERAL_PURPOSE_ALARM
                ' With no record, or with any other product, control falls through to the generic
                ' label below.
                If cd IsNot Nothing Then
                    Select Case cd.Manufacturer_ID
                        Case 271
                            If cd.Manufacturer_Prod_Type = 2048 And (cd.Manufacturer_Prod_ID = 8193 Or cd.Manufacturer_Prod_ID = 4097) Then 'vibration sensor
                                Return "Vibration Sensor"
                            End If
                    End Select
                End If
                Return "General Purpose Alarm"
            Case ZW_SENSOR_ALARM_TYPES.HEAT_ALARM
                Return "Heat Alarm"
            Case ZW_SENSOR_ALARM_TYPES.RETURN_FIRST_ALARM_SUPPORTED
                Return "(First Supported Alarm)"
            Case ZW_SENSOR_ALARM_TYPES.SMOKE_ALARM
                Return "Smoke Alarm"
            Case ZW_SENSOR_ALARM_TYPES.WATER_LEAK_ALARM
                Return "Water Leak Alarm"
        End Select

        Return "Unknown Type"
    End Function

    ''' <summary>
    ''' cd has no default here but may still be Nothing. Only Access_Control and Home_Security read
    ''' it, and each falls back to its generic label when no product rule matches.
    ''' </summary>
    Friend Function Get_Notification_Type_String(ByVal ASS As ZW_NOTIFICATION_TYPE, ByRef cd As clsDevicesInfo) As String

        Select Case ASS
            Case ZW_NOTIFICATION_TYPE.First
                Return "(First Supported Notification)"
            Case ZW_NOTIFICATION_TYPE.Access_Control
                If cd IsNot Nothing Then
                    Select Case cd.Manufacturer_ID
                        Case 12
                            ' Manufacturer 12, product type 513, product ID 8 is labelled
                            ' "Door/Window" here but "Tamper Status" under Home_Security. Because
                            ' of this, the same product's two notification types show different
                            ' text.
                            If cd.Manufacturer_Prod_Type = 513 And cd.Manufacturer_Prod_ID = 8 Then  ' door sensor
                                Return "Door/Window"
                            End If
                    End Select
                End If
                Return "Access Control Notification"
            Case ZW_NOTIFICATION_TYPE.Appliance
                Return "Appliance Notification"
            Case ZW_NOTIFICATION_TYPE.Clock
                Return "Alarm Clock"
            Case ZW_NOTIFICATION_TYPE.CO
                Return "Carbon Monoxide Notification"
            Case ZW_NOTIFICATION_TYPE.CO2
                Return "Carbon Dioxide Notification"
            Case ZW_NOTIFICATION_TYPE.Emergency
                Return "Emergency Notification"
            Case ZW_NOTIFICATION_TYPE.Heat
                Return "Heat Notification"
            Case ZW_NOTIFICATION_TYPE.Home_Health
                Return "Home Health Notification"
            Case ZW_NOTIFICATION_TYPE.Home_Security
                If cd IsNot Nothing Then
                    ' Checks run in order and the first match returns. Example: manufacturer 12,
                    ' type 513, ID 10 fails the type-4 test, is not ID 11, 12 or 8, and matches
                    ' the last test, giving "Tamper Status". Manufacturer 30 has only the type-4,
                    ' ID-1 motion rule.
                    Select Case cd.Manufacturer_ID
                        Case 30
                            If cd.Manufacturer_Prod_Type = 4 And cd.Manufacturer_Prod_ID = 1 Then 'Motion Sensor
                                Return "Motion Sensor"
                            End If
                        Case 12
                            If cd.Manufacturer_Prod_Type = 4 And cd.Manufacturer_Prod_ID = 1 Then  'Motion Sensor
                                Return "Motion Sensor"
                            End If
                            If cd.Manufacturer_Prod_Type = 513 And (cd.Manufacturer_Prod_ID = 11 Or cd.Manufacturer_Prod_ID = 12) Then  'Motion Sensor
                                Return "Motion Sensor"
                            End If
                            If cd.Manufacturer_Prod_Type = 513 And cd.Manufacturer_Prod_ID = 8 Then  ' door sensor
                                Return "Tamper Status"
                            End If
                            If cd.Manufacturer_Prod_Type = 513 And cd.Manufacturer_Prod_ID = 10 Then
                                Return "Tamper Status"
                            End If
                    End Select
                End If
                ' Unlike most other labels here, the Home_Security fallback has no "Notification"
                ' suffix.
                Return "Home Security"
            Case ZW_NOTIFICATION_TYPE.Power_Management
                Return "Power Management Notification"
            Case ZW_NOTIFICATION_TYPE.Smoke
                Return "Smoke Notification"
            Case ZW_NOTIFICATION_TYPE.System
                Return "System Notification"
            Case ZW_NOTIFICATION_TYPE.Water
                Return "Water Notification"
            Case ZW_NOTIFICATION_TYPE.Siren
                Return "Siren Notification"
            Case ZW_NOTIFICATION_TYPE.Water_Valve
                Return "Water Valve Notification"
            Case ZW_NOTIFICATION_TYPE.Weather_Alarm
                Return "Weather Alarm Notification"
            Case ZW_NOTIFICATION_TYPE.Irrigation
                Return "Irrigation Notification"
            Case ZW_NOTIFICATION_TYPE.Gas_Alarm
                Return "Gas Alarm Notification"
            Case ZW_NOTIFICATION_TYPE.Pest_Control
                Return "Pest Control Notification"
            Case ZW_NOTIFICATION_TYPE.Light_Detected
                Return "Light Detected Notification"
        End Select

        ' Reached for any notification type that has no case above.
        Return "Unknown Type"
    End Function

#End Region

End Class
End Namespace
