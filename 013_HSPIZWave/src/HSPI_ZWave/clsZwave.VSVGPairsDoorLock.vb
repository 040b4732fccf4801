' Registers HomeSeer value/status and value/graphic pairs for Z-Wave door lock devices, so that
' raw device values show as text, images and buttons. One routine handles the lock state device.
' It adds Lock and Unlock buttons and the state labels, plus four door-open/closed states for
' locks that pass the door-sense check. The other routine handles the lock's logging device. It
' adds a labelled status for each logging event, per-user-code statuses for the code-related
' events, and locked or unlocked images for lock and unlock events. Both routines return without
' changes unless the device is flagged as parent or child, and both attach their pairs to
' zd.dvRef.
Imports System.IO.Ports
Imports HomeSeerAPI

Imports Scheduler
Imports System.Threading
Imports Microsoft.Win32
Imports System.Web
Imports Newtonsoft.Json.Linq
Imports Newtonsoft

Imports System.Data.SQLite

Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Web.Script.Serialization

Namespace HSPI_ZWave
Partial Class clsZwave

    ''' <summary>
    ''' Builds the value/status pairs for a door lock state device. Each pair is a single value, so
    ''' a device value that matches none of the values below gets no label from this method.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_DOOR_LOCK(ByRef zd As clsZWaveDevice)

        If (zd Is Nothing) Then Exit Sub

        ' A device flagged as neither parent nor child gets no pairs at all, so a caller can pass
        ' any device without checking it first.
        If Not ((zd.PARENT) Or (zd.CHILD)) Then Exit Sub

        Dim vp As VSVGPairs.VSPair

        ' The four door-sense states are added alongside the general states below, not in place of
        ' them, so such a lock ends up with both sets. They are status pairs only, with no
        ' matching controls.
        If (Me.IsAugustLockWithDoorSense(zd)) Then
            vp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vp.PairType = VSVGPairs.VSVGPairType.SingleValue
            vp.Value = 64
            vp.Status = "Unlocked Door Closed"
            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vp)

            vp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vp.PairType = VSVGPairs.VSVGPairType.SingleValue
            vp.Value = 65
            vp.Status = "Locked Door Closed"
            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vp)

            vp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vp.PairType = VSVGPairs.VSVGPairType.SingleValue
            vp.Value = 128
            vp.Status = "Unlocked Door Open"
            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vp)

            vp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vp.PairType = VSVGPairs.VSVGPairType.SingleValue
            vp.Value = 129
            vp.Status = "Locked Door Open"
            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vp)
        End If

        ' Control values 0 and 255 are the same numbers labelled Unlocked and Locked below, so a
        ' command value and the matching state share one number.
        vp = New VSVGPairs.VSPair(ePairStatusControl.Control)
        vp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vp.ControlUse = ePairControlUse._DoorUnLock
        vp.Value = 0
        vp.Status = "Unlock"
        vp.Render = Enums.CAPIControlType.Button
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vp)

        vp = New VSVGPairs.VSPair(ePairStatusControl.Control)
        vp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vp.ControlUse = ePairControlUse._DoorLock
        vp.Value = 255
        vp.Status = "Lock"
        vp.Render = Enums.CAPIControlType.Button
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vp)

        vp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vp.Value = 0
        vp.Status = "Unlocked"
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vp)

        vp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vp.Value = 255
        vp.Status = "Locked"
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vp)

        ' Values 1, 17 and 33 are 0, 16 and 32 plus one. Each carries the same label as its base
        ' value with "with Timeout" added.
        vp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vp.Value = 1
        vp.Status = "Unlocked with Timeout"
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vp)

        vp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vp.Value = 16
        vp.Status = "Unlocked for Inside Handle"
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vp)

        vp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vp.Value = 17
        vp.Status = "Unlocked for Inside Handle with Timeout"
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vp)

        vp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vp.Value = 32
        vp.Status = "Unlocked for Outside Handle"
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vp)

        vp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vp.Value = 33
        vp.Status = "Unlocked for Outside Handle with Timeout"
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vp)

        ' The value 254 is labelled UNKNOWN. Any value not listed in this method stays unlabelled.
        vp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vp.Value = 254
        vp.Status = "UNKNOWN"
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vp)

    End Sub

    ''' <summary>
    ''' Builds the pairs for the lock's logging device: fixed pairs, one status per logging event,
    ''' extra per-user-code statuses, and lock/unlock graphics. How many per-code pairs are added
    ''' depends on User_Codes_Count, taken from this device or else from its parent.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_DOOR_LOCK_LOGGING(ByRef zd As clsZWaveDevice)

        If (zd Is Nothing) Then Exit Sub

        Dim vp As VSVGPairs.VSPair
        Dim vg As VSVGPairs.VGPair

        Dim zdop As clsZWaveDevice = Nothing

        If Not ((zd.PARENT) Or (zd.CHILD)) Then Exit Sub

        Dim v As Double

        ' zdop is the device whose user code count serves as a fallback. For a parent it is the
        ' device itself, and for a child it is its parent. If GetParent throws, zdop stays Nothing
        ' and the fallback is skipped.
        Try
            ' if this is a child we need to check the parent for max code count
            If zd.CHILD Then
                zdop = zd.GetParent()
            Else
                zdop = zd
            End If
        Catch ex As Exception
            zdop = Nothing
        End Try

        ' And add the range pairs
        vp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vp.Value = 0
        vp.Status = "(Not Set)"
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vp)

        ' And add the range pairs
        vp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vp.Value = -1000
        vp.Status = "Report Received Indicated No Valid Data"
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vp)

        ' Control value 0 is the same number as the "(Not Set)" status above. The button sits in
        ' row 1 and spans columns 1 to 3 of the device's control layout.
        vp = New VSVGPairs.VSPair(ePairStatusControl.Control)
        vp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vp.Value = 0
        vp.Status = "Get Latest Record"
        vp.Render = Enums.CAPIControlType.Button
        vp.Render_Location.Row = 1
        vp.Render_Location.Column = 1
        vp.Render_Location.ColumnSpan = 3
        Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vp)


        Dim lle As ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT

        ' The loop runs over every value defined by the logging event enum. Adding a member to
        ' that enum therefore adds its status pair, and it also gets a graphic if it is listed in
        ' one of the Select cases below.
        For Each lle In [Enum].GetValues(GetType(ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT))

            vp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vp.PairType = VSVGPairs.VSVGPairType.SingleValue
            vp.Value = lle
            ' The AddDataReplace(0) token, together with HasAdditionalData, lets the label show
            ' extra data from the device's first additional-data slot after the event name.
            vp.Status = ZWave_Utils.DOOR_LOCK_LOGGING_EVENT_Name(lle) & " " & VSVGPairs.VSPair.AddDataReplace(0)
            vp.HasAdditionalData = True
            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vp)

            ' now add pairs for each user code if this is a user code event

            Dim iNUCs As Integer = zd.ZWData.User_Codes_Count

            ' if this is a child with user codes set to 0 then use the parent value instead
            If iNUCs < 1 AndAlso (Not zdop Is Nothing) Then
                iNUCs = zdop.ZWData.User_Codes_Count
            End If

            ' The count is read for every event but is used only for the user-code events in the
            ' Select below. If neither the device nor the fallback has a count above zero, no
            ' per-code pairs are added. When zd is a parent with a count of 0, zdop is zd itself,
            ' so the fallback also gives 0.
            If iNUCs > 0 Then
                For i As Integer = 1 To iNUCs

                    ' Only the events listed here, which concern keypad, Z-Wave access codes or
                    ' code changes, get a separate value for each user code.
                    Select Case lle

                        Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Keypad_Access_Verified,
                                ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Keypad_Access_Verified,
                                ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Keypad_Access_Code_Unscheduled,
                                ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Keypad_Access_Code_Unscheduled,
                                ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_ZWave_Access_Verified,
                                ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_ZWave_Access_Verified,
                                ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_ZWave_Access_Code_Unscheduled,
                                ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_ZWave_Access_Code_Unscheduled,
                                ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.User_Code_Added,
                                ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.User_Code_Deleted,
                                ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.User_Code_Changed

                            ' add pairs for these user code events indexed by (event_number,user_code_number)
                            v = (CInt(lle) * 1000 + i)
                            ' A per-code value is the event value times 1000 plus the code number.
                            ' For example, an event with value 5 and user code 3 gives 5 * 1000 +
                            ' 3 = 5003. Its label repeats the event name with "User Code 3"
                            ' appended.
                            vp = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            vp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            vp.Value = v
                            vp.Status = ZWave_Utils.DOOR_LOCK_LOGGING_EVENT_Name(lle) & " User Code " & i.ToString & " " & VSVGPairs.VSPair.AddDataReplace(0)
                            vp.HasAdditionalData = True
                            Me.Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vp)

                    End Select
                Next
            End If


            ' Graphics are keyed only by the bare event value. The per-code values from the loop
            ' above therefore get no image from this method.
            Select Case lle

                Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Keypad_Access_Verified,
                        ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Keypad_Lock_Button,
                        ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Keypad_Access_Code_Unscheduled,
                        ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Key_or_Latch_Manual_8,
                        ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Auto,
                        ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_ZWave_Access_Verified,
                        ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_ZWave_No_Code,
                        ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_ZWave_Access_Code_Unscheduled,
                        ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Key_or_Latch_Manual_19,
                        ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.Lock_Secured

                    ' Every LOCK_ event, and Lock_Secured, shows the locked image.
                    vg = New VSVGPairs.VGPair()
                    vg.PairType = VSVGPairs.VSVGPairType.SingleValue
                    vg.Set_Value = CInt(lle)
                    vg.Graphic = "/images/HomeSeer/status/locked.gif"
                    Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vg)

                Case ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Keypad_Access_Verified,
                        ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Keypad_Unlock_Button,
                        ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Keypad_Access_Code_Unscheduled,
                        ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Key_or_Latch_Manual_9,
                        ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Auto,
                        ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_ZWave_Access_Verified,
                        ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_ZWave_No_Code,
                        ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_ZWave_Access_Code_Unscheduled,
                        ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Key_or_Latch_Manual_20,
                        ZW_ConstantsEnums.ZW_DOOR_LOCK_LOGGING_EVENT.Lock_Unsecured

                    ' Every UNLOCK_ event, and Lock_Unsecured, shows the unlocked image. An event
                    ' in neither case gets no graphic.
                    vg = New VSVGPairs.VGPair()
                    vg.PairType = VSVGPairs.VSVGPairType.SingleValue
                    vg.Set_Value = CInt(lle)
                    vg.Graphic = "/images/HomeSeer/status/unlocked.gif"
                    Me.Default_VG_Pairs_AddUpdateUtil(zd.dvRef, vg)

            End Select
        Next


    End Sub

End Class
End Namespace
