' Turns incoming Z-Wave frames into value updates on the plugin's devices, through two handlers
' that each return False on failure and True otherwise. The notification handler parses the frame
' with Handle_Notification_Report. It may hand short version-1 reports to the V1 handler, or move
' to the sibling device whose notification type matches. It then writes the value and extra
' display text, and mirrors access-control lock and unlock events onto the door lock device. The
' basic handler takes the value from a Basic Set or Report frame and branches on the root device's
' classes. Both handlers can rewrite fields of the shared SetLevelData and the ByRef device
' references the caller passes in.
#If Not NO_HS_API Then
#If ExcludeTestStuff ="NO" Then

Imports System.Threading
Imports HomeSeerAPI

Imports Newtonsoft.Json

Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses

Imports System.Numerics
Imports System.Reflection
Imports System.Threading.Timer



#Else 
#If ExcludeNetworkStuff = "NO" Then
Imports System.Threading
Imports HomeSeerAPI
Imports Enums

Imports Newtonsoft.Json

Imports Zensys.ZWave
Imports Zensys.ZWave.Physical
Imports Zensys.ZWave.Library
Imports Zensys.ZWave.Library.CommandClasses
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Devices
Imports ZWaveBasicApplication
Imports System.Numerics
Imports System.Reflection
Imports System.Threading.Timer
Imports ABSTRACT_SerialAPI
Imports SERIAL_CONTROLLER
Imports ZWave_Company_Library

#End If
#End If

Namespace HSPI_ZWave

#If ExcludeNetworkStuff = "NO" Then

Partial Friend Class clsZwave

    ''' <summary>
    ''' Parses a notification report, moves the value to the device that matches the notification
    ''' type, updates its value and display text, and keeps the door lock device in step. It returns
    ''' False when the child is missing, the frame is short, the report does not parse, no matching
    ''' device exists, the event has no text or a general exception is caught. It returns True
    ''' otherwise.
    ''' </summary>
    Private Function Set_New_Level_Real_CC_NOTIFICATION(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice) As Boolean
        ' A missing child returns False at once, before timing or parsing, so the invalid-value
        ' marking below never runs for it.
        If (dvChild Is Nothing) Then Return False
        ' Failures set this flag instead of returning early, so that one block near the end marks
        ' the device invalid, logs, and returns False.
        Dim Error_Found As Boolean = False

#If EnableTimings = "YES" Then
        ' Compiled only when EnableTimings is YES; the Basic handler records into the same timings
        ' bucket, 1000.
        Dim Timer As Stopwatch = Stopwatch.StartNew()
        Globals.UpdateTimingsBucket(1000)
#End If

        Try

            ' Four bytes is the minimum accepted before parsing; a null frame is treated like a
            ' short one and ends on the invalid-value path.
            If (SLD.Frame Is Nothing) Then
                Error_Found = True
            Else
                If (SLD.Frame.Length < 4) Then
                    Error_Found = True
                End If
            End If

            If (Error_Found) Then
                ' Just Quit
            Else

                Dim Action As Byte
                Dim Notification_Status As Byte
                Dim NotificationType As Byte
                Dim nNotificationEvent As Byte
                Dim Event_Parameters As Byte()
                Dim Sequence_Number As Byte

                Dim Node_ID As Byte
                Dim Sensor_State As Byte

                ' The parent's node ID is preferred when a parent is given. This ID is passed to
                ' the parser, used in log text and used to address the door lock device.
                If (dvParent Is Nothing) Then
                    Node_ID = dvChild.Node_ID
                Else
                    Node_ID = dvParent.Node_ID
                End If

                Dim Additional_Bytes_That_May_Be_Present As Boolean

                ' Handle_Notification_Report fills every ByRef output from the frame; its False
                ' result routes to the invalid-value path without touching the device value.
                Dim Correct_Report As Boolean = Handle_Notification_Report(SLD.Frame, Node_ID, Action, Sensor_State, Notification_Status, NotificationType, nNotificationEvent, Event_Parameters, Sequence_Number, Additional_Bytes_That_May_Be_Present)
                If (Not Correct_Report) Then
                    Error_Found = True
                Else

                    If (Not Additional_Bytes_That_May_Be_Present) Then
                        'Continue
                    Else

                        ' A device with class version 1 or lower whose frame is at most 8 bytes is
                        ' handed to the V1 handler. That handler's result is returned as is, so
                        ' the 9-byte check and the invalid marking here are skipped for it.
                        If (dvChild.ZWData.CommandClass_Version <= 1 AndAlso SLD.Frame.Length <= 8) Then
                            Return Set_New_Level_Real_CC_NOTIFICATION_V1(SLD, dvChild, dvParent, Action, Sensor_State)
                        End If

                    End If

                    ' Cleared so that only the length test below decides whether the full report
                    ' can be read.
                    Error_Found = False

                    ' Full reports need at least 9 bytes. For example, an 8-byte frame from a
                    ' version-2 device is not routed to the V1 handler above, so it fails here and
                    ' the device is marked invalid.
                    If (SLD.Frame.Length < 9) Then
                        Error_Found = True
                    End If

                    If (Error_Found) Then
                        ' Test failed - We haven't gotten enough bytes
                    Else

                        Dim Additional_Display_Strings As String = ""
                        ' The type name is used only in log and change text.
                        Dim NotificationTypeString As String = Get_Notification_Type_String(NotificationType, Nothing)
                        Dim EventValue As Double = nNotificationEvent

                        ' When the report's type differs from this device's notification type, the
                        ' handler looks up the sibling device on the same node and instance that
                        ' carries that type. A lookup exception counts as not found.
                        If (NotificationType <> dvChild.ZWData.ccs_Type) Then
                            Dim dv As clsZWaveDevice = Nothing
                            Try
                                dv = Find_Associated_Device_by_ccType_Type(dvChild.Node_ID, Types.COMMAND_CLASS_NOTIFICATION_V3, SLD.Instance, NotificationType)
                            Catch ex As Exception
                                dv = Nothing
                                ' Probably Nothing
                            End Try

                            If (dv Is Nothing) Then
                                ' This return skips the invalid-value marking, so the original
                                ' device keeps its state.
                                Util.LogError("Notification Report from node " & Node_ID.ToString & " for type " & NotificationTypeString & " received, but the corresponding device Node ID cannot be found. (2, Type=" & NotificationType.ToString & ")")
                                Util.LogDebugSNL("Set_New_Level FINISHING(F-2) " & SLD.ccType.ToString)
                                Return False
                            Else
                                ' Both SLD.zd and the ByRef dvChild are replaced, so the caller
                                ' and all later steps act on the matching sibling.
                                SLD.zd = dv
                                dvChild = dv
                            End If

                        End If

                        ' Builds the event text and also fills Additional_Display_Strings through
                        ' its ByRef argument, using the device's per-event data.
                        Dim EventInfo As String = Get_Notification_Event_String(dvChild, NotificationType, nNotificationEvent, Event_Parameters, Additional_Display_Strings)

                        ' For one motion-sensor model only, the idle event text "No Event" is
                        ' shown as "No Motion"; other devices keep the library text.
                        If (NotificationType = ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.MOTION_SENSOR) Then
                            If (IsHSM200(dvChild)) Then

                                If (EventInfo = "No Event") Then
                                    EventInfo = "No Motion"
                                End If

                            End If

                        End If

                        ' Empty event text does not stop the update. The value is still written
                        ' with a placeholder label, but the flag makes the method end on the
                        ' invalid path and return False.
                        If (String.IsNullOrEmpty(EventInfo)) Then
                            Error_Found = True
                            EventInfo = "(Unknown) Notification Event"
                        End If

                        ' The device always gets a one-element array, even when the extra text is
                        ' empty or Nothing.
                        Dim additionalDisplayStringList As New List(Of String)()
                        additionalDisplayStringList.Add(Additional_Display_Strings)
                        dvChild.ZWData.AdditionalDisplayData = additionalDisplayStringList.ToArray()

                        ' Nothing is normalized to an empty string so that the Trim calls and
                        ' string joins below cannot fail.
                        If (Additional_Display_Strings Is Nothing) Then Additional_Display_Strings = ""
                        ' This path is taken only when there is both extra text and at least one
                        ' event parameter byte. Otherwise the plain event code is stored.
                        If (Not String.IsNullOrEmpty(Additional_Display_Strings.Trim()) AndAlso Event_Parameters IsNot Nothing AndAlso Event_Parameters.Length > 0) Then

                            ' Starts as the event code and becomes a combined code only in the
                            ' access-control case below.
                            Dim MicroTest As Double = nNotificationEvent

                            If (NotificationType = ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.ACCESS_CONTROL) Then

                                ' Applies only to events that this device's data flags as carrying
                                ' extra data.
                                If (dvChild.ZWData.Notification_Event_More_Data(nNotificationEvent) = True) Then

                                    ' For manufacturer ID 59, a single parameter byte is read from
                                    ' index 0.
                                    If (dvChild.ZWRoot.Manufacturer_ID = 59) AndAlso (Event_Parameters.Length = 1) Then

                                        Try
                                            MicroTest = Convert.ToInt32(Event_Parameters(0))
                                        Catch ex As Exception
                                            MicroTest = 0
                                        End Try

                                    Else

                                        ' In all other cases index 2 is tried first. If the array
                                        ' is shorter, the index exception falls back to index 0,
                                        ' and then to 0.
                                        Try
                                            MicroTest = Convert.ToInt32(Event_Parameters(2))
                                        Catch exc As Exception
                                            Try
                                                MicroTest = Convert.ToInt32(Event_Parameters(0))
                                            Catch exc2 As Exception
                                                MicroTest = 0
                                            End Try
                                        End Try

                                    End If

                                    ' A nonzero parameter is combined as event × 1000 + parameter.
                                    ' For example, event 6 with parameter 3 gives 6003, and the
                                    ' extra text is cleared because the number now carries it. A
                                    ' zero parameter keeps the plain event code.
                                    If (MicroTest = 0) Then
                                        MicroTest = nNotificationEvent
                                    Else
                                        MicroTest += (Convert.ToInt32(nNotificationEvent) * 1000)
                                        Additional_Display_Strings = ""
                                    End If

                                End If
                            End If

                            ' The platform device's extra display data gets the text, which may
                            ' already have been cleared by the combined-code case.
                            Dim c As String() = {Additional_Display_Strings}
                            If (dvChild.HSDV() IsNot Nothing) Then dvChild.HSDV().AdditionalDisplayData(hs) = c
                            Util.UpdateValueMarkChange(dvChild, MicroTest, "NOTIFICATION for type " & NotificationTypeString & ", Event: " & EventInfo & Additional_Display_Strings.Trim())
                            ResetPoll(dvChild)
                        Else
                            ' For access-control event 254 the existing platform display data is
                            ' kept. For all other events it is cleared before the plain event code
                            ' is stored.
                            If (NotificationType = ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.ACCESS_CONTROL AndAlso nNotificationEvent = 254) Then
                                ' Do Nothing
                            Else
                                If (dvChild.HSDV() IsNot Nothing) Then dvChild.HSDV().AdditionalDisplayData(hs) = Nothing
                            End If
                            Util.UpdateValueMarkChange(dvChild, nNotificationEvent, "NOTIFICATION for type " & NotificationTypeString & ", Event: " & EventInfo)
                        End If

                        ResetPoll(dvChild)

                        ' Access-control events 1, 3 and 5 set the door lock device on the same
                        ' node and instance to 255, and events 2, 4 and 6 set it to 0. Other
                        ' events leave the lock alone. This runs even when the event text was
                        ' empty.
                        If (NotificationType = ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.ACCESS_CONTROL) Then

                            Dim Flip As Boolean = False

                            Select Case nNotificationEvent

                                Case 1, 3, 5
                                    Set_New_Level_Real_CC_NOTIFICATION_Set_DOOR_LOCK(Node_ID, SLD.Instance, 255)
                                    Exit Select

                                Case 2, 4, 6
                                    Set_New_Level_Real_CC_NOTIFICATION_Set_DOOR_LOCK(Node_ID, SLD.Instance, 0)
                                    Exit Select

                            End Select

                        End If

                        ' On success the jump skips the invalid-value block and goes to the final
                        ' debug line.
                        If (Error_Found = True) Then
                        Else
                            GoTo SET_NEW_LEVEL_CC_NOTIFICATION_FINISHING1
                        End If

                    End If

                End If

            End If

            ' Reached for short frames, parse failures and empty event text. The device is marked
            ' invalid only once, and the log line is written only on that first marking, subject
            ' to OKToLog.
            If (Error_Found = True) Then
                If (Not Util.DeviceInvalidValue(dvChild.dvRef)) Then
                    If (Util.OKToLog(dvChild.dvRef)) Then
                        Util.LogDevice(dvChild, "INVALID VALUE")
                    End If
                    Util.SetDeviceInvalidValue(dvChild.dvRef)
                End If

                If (gDebugLog = True) Then
                    Util.LogDebugSNL("Set_New_Level FINISHING(F) " & SLD.ccType.ToString)
                End If
                Return False
            End If

SET_NEW_LEVEL_CC_NOTIFICATION_FINISHING1:

            Util.LogDebugSNL("Set_New_Level FINISHING(F) " & SLD.ccType.ToString)

        Catch ex2 As ThreadAbortException


        Catch ex As Exception
            ' Any other exception, including one from a rerouted device, is logged and returns
            ' False without marking the device invalid.
            Dim ErrInfo As String = "Set_New_Level (NOTIFICATION) Exception: " & ex.Message
            Util.LogError(ErrInfo)
            Return False

        End Try

        ' Reached on success, and also after a ThreadAbortException.
        Return True

    End Function
    ''' <summary>
    ''' Handles a Basic Set or Report by checking the root device's classes in order: wake-up first,
    ''' then scene controller configuration, then everything else. Wake-up devices either trigger a
    ''' level refresh or are converted into a binary-sensor report. Scene controllers update their
    ''' button devices. Other devices map the value to OFF, a dim level or ON. The ByRef dvChild and
    ''' dvParent may be reassigned, and SLD.Frame and SLD.ccType may be rewritten for the caller.
    ''' </summary>
    Private Function Set_New_Level_Real_CC_BASIC(ByRef SLD As SetLevelData, ByRef dvChild As clsZWaveDevice, ByRef dvParent As clsZWaveDevice) As Boolean

#If EnableTimings = "YES" Then
        Dim Timer As Stopwatch = Stopwatch.StartNew()
        Globals.UpdateTimingsBucket(1000)
#End If

        Dim Error_Found As Boolean = False

        ' Poll-error warnings default to on when no network object exists; otherwise the network's
        ' setting is used.
        Dim LOG_ZW_POLL_ERRORS As Boolean = True

        If (MyNetwork() IsNot Nothing) Then
            LOG_ZW_POLL_ERRORS = MyNetwork.gLogZWPollErrors
        End If

        ' A null SLD returns before the try block, so nothing is logged.
        If (SLD Is Nothing) Then
            Return False
        End If

        Try

            Dim BasicValue As Byte = 0

            ' Only Basic-class frames longer than 2 bytes are accepted, with command byte 1 (Set)
            ' or 3 (Report); the value is byte 2. Anything else is logged as an error and returns
            ' False.
            If (SLD.ccType = Types.COMMAND_CLASS_BASIC AndAlso Not SLD.Frame Is Nothing AndAlso SLD.Frame.Length > 2) Then
                If (SLD.Frame(1) = 1 Or SLD.Frame(1) = 3) Then
                    BasicValue = SLD.Frame(2)
                Else
                    Util.LogError("Set New Level for CC BASIC error - failed command for " & Util.IIf(dvParent Is Nothing, "(No Parent)", Util.DeviceName(dvParent)).ToString & " / " & Util.IIf(dvChild Is Nothing, "(No Child)", Util.DeviceName(dvChild)).ToString & ", CCType=" & SLD.ccType.ToString & ", Command=" & SLD.Frame(1).ToString)
                    Return False
                End If
            Else
                Util.LogError("Set New Level for CC BASIC error - failed test for " & Util.IIf(dvParent Is Nothing, "(No Parent)", Util.DeviceName(dvParent)).ToString & " / " & Util.IIf(dvChild Is Nothing, "(No Child)", Util.DeviceName(dvChild)).ToString & ", CCType=" & SLD.ccType.ToString)
                Return False
            End If

            If (gDebugLog = True Or gDeviceDebug = True) Then
                Util.LogDebugSNL("Handling CLASS_BASIC for " & Util.DeviceName(dvChild.dvRef) & " at Node " & SLD.zd.Node_ID.ToString & ", EndPoint=" & SLD.Instance.ToString & ", Type=" & SLD.ccType.ToString)
            End If

            ' The branch is chosen from the root device's supported classes, not the child's. A
            ' wake-up root that matches no inner case falls to the end and returns True without
            ' updating any value.
            If (dvChild.ZWRoot.CheckClass(Types.COMMAND_CLASS_WAKE_UP) = True) Then

                If (gDebugLog = True Or gDeviceDebug = True) Then
                    Util.LogDebugSNL("Set_New_Level_Real_BASIC:  BASIC-WAKE UP")
                End If

                ' If the child is itself a parent with a nonzero node ID, it stands as the parent.
                ' Otherwise GetParent is tried, and any exception leaves no parent, which skips
                ' this whole branch.
                If (dvParent Is Nothing) Then
                    If (dvChild.PARENT = True) Then
                        If (dvChild.Node_ID > 0) Then
                            dvParent = dvChild
                        Else
                            Try
                                dvParent = dvChild.GetParent()
                            Catch ex As Exception
                                dvParent = Nothing
                            End Try

                        End If
                    Else
                        Try
                            dvParent = dvChild.GetParent()
                        Catch ex As Exception
                            dvParent = Nothing
                        End Try
                    End If

                End If

                If (dvParent IsNot Nothing) Then
                    ' Listening devices get a non-waiting refresh of all levels for the parent and
                    ' its siblings, throttled per node by GetAllLevels_CheckOK. The Basic value
                    ' itself is not stored.
                    If (IsListener(dvParent)) Then

                        If (GetAllLevels_CheckOK(dvParent.Node_ID)) Then

                            If (gDebugLog = True Or gDeviceDebug = True) Then
                                Util.LogDebugSNL("GETTING ALL LEVELS for parent/siblings of " & Util.DeviceName(Util.IIf(dvParent IsNot Nothing, dvParent, dvChild)).ToString)
                            End If

                            dvParent.API.App.GetAllLevels(Util.IIf(dvParent IsNot Nothing, dvParent, dvChild), ZW_ConstantsEnums.eWaitOrNot.NoWait)

                        Else
                            If (gDebugLog = True Or gDeviceDebug = True) Then
                                Util.LogDebugSNL("BYPASSING 'GET ALL LEVELS' for parent/siblings of " & Util.DeviceName(Util.IIf(dvParent IsNot Nothing, dvParent, dvChild)).ToString & " due to frequency.")
                            End If
                        End If

                    Else

                        ' For manufacturer IDs 30 and 134, the value goes to
                        ' Set_New_Level_Real_HSM100. ID 134 passes -1, -1 and the other passes 1,
                        ' 2. Exceptions go only to the debug log and the method still returns
                        ' True.
                        If (dvParent.ZWRoot.Manufacturer_ID = 30 Or dvParent.ZWRoot.Manufacturer_ID = 134) Then

                            Try


                                If (gDebugLog = True Or gDeviceDebug = True) Then
                                    Util.LogDebugSNL("Set_New_Level_Real_BASIC:  HSM100 or AEON LABS")
                                End If

                                If (dvParent.ZWRoot.Manufacturer_ID = 134) Then
                                    Set_New_Level_Real_HSM100(dvParent, dvParent.Node_ID, -1, -1, BasicValue, True)
                                Else
                                    Set_New_Level_Real_HSM100(dvParent, dvParent.Node_ID, 1, 2, BasicValue, True)
                                End If

                            Catch ex As Exception

                                Util.LogDebugSNL("Exception handling Set Basic Fakeout signal for " & Util.DeviceName(dvParent.dvRef) & ": " & ex.Message)

                            End Try


                        ElseIf (dvParent.ZWRoot.CheckClass(Types.COMMAND_CLASS_SENSOR_BINARY) And Not dvParent.ZWRoot.CheckClass(Types.COMMAND_CLASS_MULTI_INSTANCE)) Then

                            ' A binary-sensor root without multi-instance support gets the Basic
                            ' value repackaged as a binary-sensor report. SLD's frame and class
                            ' are overwritten, which the caller sees. The binary handler's result
                            ' is ignored, so this path always returns True.
                            SLD.Frame = FrameGenerator.Zw_SensorBinaryReportFrame(BasicValue)
                            SLD.ccType = Types.COMMAND_CLASS_SENSOR_BINARY

                            Set_New_Level_Real_CC_SENSOR_BINARY(SLD, dvChild, dvParent)

                            If (gDebugLog = True) Then
                                Util.LogDebugSNL("Set_New_Level FINISHING(N-1) COMMAND_CLASS_BASIC")
                            End If
                            Return True

                        End If

                    End If

                End If

            ElseIf (dvChild.ZWRoot.CheckClass(Types.COMMAND_CLASS_SCENE_CONTROLLER_CONF) = True) Then

                If (gDebugLog = True Or gDeviceDebug = True) Then
                    Util.LogDebugSNL("Set_New_Level_Real_BASIC:  BASIC - SCENE CONTROLLER")
                End If

                ' A child that is itself a parent stands as the parent. Otherwise GetParent is
                ' tried, and an exception skips the branch.
                If (dvChild.PARENT = True) Then
                    dvParent = dvChild
                End If

                If (dvParent Is Nothing) Then
                    Try
                        dvParent = dvChild.GetParent()
                    Catch ex As Exception
                        dvParent = Nothing
                    End Try
                End If

                If (dvParent IsNot Nothing) Then

                    Dim dvC As clsZWaveDevice = Nothing
                    Dim dvKids As clsZWaveDevice() = Nothing

                    Try
                        ' Collects every device on the parent's node. A lookup exception leaves
                        ' Nothing, so both button loops below do nothing.
                        dvKids = ZWave_Utils.Find_Associated_Devices_Device(dvParent.Node_ID, dvParent)
                    Catch ex As Exception
                        dvKids = Nothing
                    End Try

                    ' For this controller type, only a value of 0 acts: every scene button device
                    ' is set OFF. Nonzero values are ignored. dvChild ends up as the last button
                    ' switched off.
                    If (IsLevitonWallController(dvParent) = True) Then ' Leviton Controller

                        If (gDebugLog = True) Then
                            Util.LogDebugSNL("Set_New_Level_Real_BASIC:  BASIC - LEVITON")
                        End If

                        If (dvKids IsNot Nothing) Then
                            If (dvKids.Length > 0) Then

                                For Each dvC In dvKids
                                    If (dvC IsNot Nothing) Then
                                        If (IsSceneControllerButton(dvC) = True) Then
                                            If (BasicValue = 0) Then

                                                Util.UpdateValueMarkChange(dvC, 0, "OFF")
                                                ResetPoll(dvC)

                                                dvChild = dvC

                                            End If
                                        End If
                                    End If
                                Next

                            End If
                        End If

                    ElseIf (IsCooperSceneController(dvParent)) Then

                        If (gDebugLog = True Or gDeviceDebug = True) Then
                            Util.LogDebugSNL("Set_New_Level_Real_BASIC:  BASIC - COOPER")
                        End If

                        ' For the other controller type, the handler waits one second and then
                        ' queries the indicator synchronously. The result is a bit mask of lit
                        ' buttons, and -1 means the query failed.
                        Thread.Sleep(1000)

                        Dim CI As Integer = dvParent.API.App.INDICATOR_INDICATOR_GET_queued(dvParent.Node_ID, ZW_ConstantsEnums.eWaitOrNot.Wait)

                        ' When the query fails, the parent and its children are queued for a later
                        ' retry through Cooper_Indicator_Enqueue, with enqueue exceptions
                        ' swallowed. The failure is logged as a warning only when poll-error
                        ' logging is on.
                        If (CI = -1) Then

                            Try
                                If (dvKids IsNot Nothing) Then
                                    If (dvKids.Length > 0) Then
                                        Dim x As New clsZWCI_Data

                                        x.dvParent = dvParent
                                        x.Kids = dvKids

                                        dvParent.API.Cooper_Indicator_Enqueue(x)
                                    End If
                                End If
                            Catch ex As Exception
                            End Try

                            If (LOG_ZW_POLL_ERRORS = True) Then
                                Util.LogWarning("Received indication of a scene being deactivated on a Cooper controller, but could not get the indicator status. Command will be re-queued. (" & Util.DeviceName(dvParent) & ")")
                            End If

                            If (gDebugLog = True Or gDeviceDebug = True) Then
                                Util.LogDebugSNL("Received indication of a scene being deactivated on a Cooper controller, but could not get the indicator status. (" & Util.DeviceName(dvParent) & ")")
                            End If

                        End If

                        If (dvKids IsNot Nothing) Then
                            If (dvKids.Length > 0) Then

                                For Each dvC In dvKids
                                    If (dvC IsNot Nothing) Then

                                        If (IsSceneControllerButton(dvC) = True) Then

                                            ' Without indicator data, each button not already
                                            ' marked invalid gets the raw Basic value with its
                                            ' number as text.
                                            If (CI = -1) Then

                                                If (gDebugLog = True) Then
                                                    Util.LogDebugSNL("Set_New_Level_Real_BASIC:  BASIC - COOPER - MINUS 1")
                                                End If

                                                If (Not Util.DeviceInvalidValue(dvC.dvRef)) Then

                                                    Util.UpdateValueMarkChange(dvC, BasicValue, BasicValue.ToString)
                                                    ResetPoll(dvC)

                                                End If

                                            Else
                                                ' No Need to see if this is valid or not - if the CMD09 comes in for a scene, then it MUST be...
                                                Dim SceneMask As Integer

                                                If (gDebugLog = True) Then
                                                    Util.LogDebugSNL("Set_New_Level_Real_BASIC:  BASIC - COOPER - LEDS=" & vblib.Hex(CI))
                                                End If

                                                ' Scene buttons 1 to 6 map to bit values 1, 2, 4, 8,
                                                ' 16 and 32. For example, CI = 5 lights buttons 1
                                                ' and 3. A button number above 6 leaves the mask at
                                                ' 0, so that button is always treated as unlit. A
                                                ' number of 0 or less does nothing.
                                                If (dvC.ZWData.Scene_Button > 0) Then
                                                    Select Case dvC.ZWData.Scene_Button
                                                        Case 1
                                                            SceneMask = 1
                                                            Exit Select

                                                        Case 2
                                                            SceneMask = 2
                                                            Exit Select

                                                        Case 3
                                                            SceneMask = 4
                                                            Exit Select

                                                        Case 4
                                                            SceneMask = 8
                                                            Exit Select

                                                        Case 5
                                                            SceneMask = 16
                                                            Exit Select

                                                        Case 6
                                                            SceneMask = 32
                                                            Exit Select

                                                    End Select

                                                    ' A set bit means the button's LED is lit, so the
                                                    ' button is stored as ON with value 255.
                                                    If ((CI And SceneMask) <> 0) Then

                                                        Util.UpdateValueMarkChange(dvC, 255, "ON")
                                                        ResetPoll(dvC)

                                                    Else
                                                        ' An unlit button that is already 0 is skipped. The
                                                        ' OFF update and the LED propagation below therefore
                                                        ' happen only on a change from nonzero to off.
                                                        If (dvC.devValue = 0) Then
                                                            ' Already off - nothing to do
                                                        Else

                                                            Util.UpdateValueMarkChange(dvC, 0, "OFF")
                                                            ResetPoll(dvC)

                                                            ' When the button turns off, the handler turns off
                                                            ' the LEDs on every other controller of this type
                                                            ' whose scene has the same nonzero HomeScene,
                                                            ' excluding this button's own reference. A HomeScene
                                                            ' of 0 stops this propagation.
                                                            If (dvC.ZWData.Scene IsNot Nothing) Then

                                                                Dim HomeScene As Integer = dvC.ZWData.Scene.HomeScene

                                                                Dim dvl As List(Of clsZWaveDevice) = Nothing
                                                                ' Scans every device on the network, skipping null
                                                                ' entries.
                                                                dvl = MyNetwork.MyDevices()

                                                                For Each dvk As clsZWaveDevice In dvl
                                                                    If (dvk Is Nothing) Then
                                                                    Else
                                                                        If (IsCooperSceneController(dvk)) Then
                                                                            If (Not dvk.ZWData.Scene Is Nothing) Then
                                                                                If (HomeScene <> 0 AndAlso dvk.ZWData.Scene.HomeScene = HomeScene AndAlso dvk.dvRef <> dvC.dvRef) Then
                                                                                    Set_Cooper_LEDs(dvk, False)
                                                                                    Dim x As Integer = 0
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    End If
                                                                Next

                                                            End If

                                                        End If
                                                    End If

                                                Else
                                                    ' What CAN we do ?
                                                End If
                                            End If
                                        End If

                                    End If

                                Next

                            End If
                        End If


                    End If
                End If

            Else
                ' Fall through for all others

                If (gDebugLog) Then
                    ' The banner lines make fall-through cases easy to spot in the debug log.
                    Util.LogDebugSNL("<><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><>")
                    Util.LogDebugSNL("<><> Fall through BASIC SET in Set_New_Level for device " & Util.DeviceName(dvChild.dvRef) & " <><>")
                    Util.LogDebugSNL("<><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><>")
                End If

                ' For a thermostat parent, a value for a child that is not a binary switch is
                ' moved to the node's binary-switch device on the same instance. If none exists,
                ' the method returns False without marking anything invalid.
                If (dvParent IsNot Nothing) Then
                    If (dvParent.ZWRoot.Node_Type = Zensys.ZWave.GenericDevices.Types.GENERIC_TYPE_THERMOSTAT) Then
                        If (dvChild.ZWData.CommandClass <> Types.COMMAND_CLASS_SWITCH_BINARY) Then
                            Dim dvr As clsZWaveDevice = Nothing
                            dvr = Find_Associated_Device_by_ccType(dvParent.Node_ID, Types.COMMAND_CLASS_SWITCH_BINARY, SLD.Instance)
                            If (dvr IsNot Nothing) Then
                                dvChild = dvr
                            Else
                                If (gDebugLog = True) Then
                                    Util.LogDebugSNL("Set_New_Level FINISHING(N-3) " & SLD.ccType.ToString)
                                End If
                                Return False
                            End If
                        End If
                    End If
                End If

                Dim UseApplicationCommand As Boolean = False

                ' For devices matched by this model check, the updates below pass True for the
                ' UseApplicationCommand argument of UpdateValueMarkChange.
                If (IsAeonMinimote(dvChild)) Then
                    UseApplicationCommand = True
                End If

                ' The values are mapped as follows: 255 or 99 become ON (255), 0 becomes OFF, 1 to
                ' 98 become a level, 254 is handled separately, and 100 to 253 are invalid. For
                ' example, 50 on a device that cannot dim is stored as 255 with the text "ON".
                If (BasicValue = 255 Or BasicValue = 99) Then
                    Util.UpdateValueMarkChange(dvChild, 255, "ON", "", "", UseApplicationCommand)
                    ResetPoll(dvChild)

                ElseIf (BasicValue = 0) Then
                    Util.UpdateValueMarkChange(dvChild, 0, "OFF", "", "", UseApplicationCommand)
                    ResetPoll(dvChild)

                ElseIf (BasicValue > 0 And BasicValue < 99) Then

                    ' The level is stored as is only when the platform device exists and can dim.
                    If (dvChild.HSDV() IsNot Nothing AndAlso dvChild.HSDV().Can_Dim(hs) = True) Then
                        Util.UpdateValueMarkChange(dvChild, BasicValue, BasicValue.ToString, "", "", UseApplicationCommand)
                    Else
                        Util.UpdateValueMarkChange(dvChild, 255, "ON", "", "", UseApplicationCommand)
                    End If
                    ResetPoll(dvChild)

                ElseIf (BasicValue = 254) Then

                    ' A value of 254 is stored raw only for devices that can dim and whose class
                    ' version is from 3 to 254. Otherwise it is treated as an invalid level. The
                    ' initial True is always overwritten.
                    Dim CanDim As Boolean

                    CanDim = True

                    If (dvChild.HSDV() IsNot Nothing) Then
                        CanDim = dvChild.HSDV().Can_Dim(hs)
                    Else
                        CanDim = False
                    End If

                    If (CanDim AndAlso dvChild.ZWData.CommandClass_Version > 2 AndAlso dvChild.ZWData.CommandClass_Version < 255) Then

                        If (dvChild.HSDV() IsNot Nothing) Then
                            Util.UpdateValueMarkChange(dvChild, BasicValue, BasicValue.ToString)
                        End If

                        ResetPoll(dvChild)
                    Else
                        ' An invalid level marks the device once. The log line is written only on
                        ' that first marking, and the device value is left unchanged.
                        If (Not Util.DeviceInvalidValue(dvChild.dvRef)) Then
                            If (Util.OKToLog(dvChild)) Then
                                Util.LogDevice(dvChild, "INVALID LEVEL")
                            End If
                            Util.SetDeviceInvalidValue(dvChild.dvRef)
                        End If

                    End If

                Else
                    ' Values from 100 to 253 end here: the device is marked invalid once and its
                    ' value is left unchanged.
                    If (Not Util.DeviceInvalidValue(dvChild.dvRef)) Then
                        If (Util.OKToLog(dvChild)) Then
                            Util.LogDevice(dvChild, "INVALID LEVEL")
                        End If
                        Util.SetDeviceInvalidValue(dvChild.dvRef)
                    End If
                End If

            End If

            ' Every branch that does not return early ends here, including ignored scene values
            ' and unmatched wake-up devices, and the method returns True.
            If (gDebugLog = True) Then
                Util.LogDebugSNL("Set_New_Level FINISHING(N) " & SLD.ccType.ToString)
            End If

        Catch ex2 As ThreadAbortException

        Catch ex As Exception
            ' Unexpected exceptions are written to both the error log and the debug log, and the
            ' method returns False.
            Dim ErrInfo As String = "Set_New_Level (BASIC) Exception: " & ex.Message
            Util.LogError(ErrInfo)
            Util.LogDebugSNL(ErrInfo)
            Return False

        End Try

        ' Reached on success and after a ThreadAbortException, which is caught without logging.
        Return True

    End Function


End Class

#End If

End Namespace
#End If
