' Builds the value/status and value/graphic pairs for the HomeSeer device of a Z-Wave node, for
' two command classes: central scene and climate control schedule. Both routines take a
' clsZWaveDevice and return early unless it is a parent or child device. Each first adjusts the
' HomeSeer device's MISC flags, then registers every pair through Default_VS_Pairs_AddUpdateUtil
' and Default_VG_Pairs_AddUpdateUtil, keyed by zd.dvRef. The central scene routine builds its
' values from the scenes and supported keys in zd.ZWData.CentralScene, or uses a fixed gesture
' table for swipe devices. The schedule routine always lays out the same fixed set of setback
' buttons, sliders and status-only values. Neither returns anything; their only effects are the
' device flags and its pairs.
Option Explicit On
Option Strict On 

Imports System.Diagnostics
Imports HomeSeerAPI
Imports HSCF
Imports Scheduler

Namespace HSPI_ZWave
Partial Class clsZwave


#Region "Values and Graphics Pairs"

#Region "Values and Graphics Pairs by Command Class"


    ''' <summary>
    ''' Maps each central scene event value a device can report to a status text and an image. It
    ''' needs a non-null device that is a parent or child and has at least one entry in
    ''' ZWData.CentralScene. Otherwise it returns before anything changes, including the MISC flags.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_CENTRAL_SCENE(ByRef zd As clsZWaveDevice)
        'Code Lifted from Silicon_Labs_Z-Wave_Central_Scene - Command_Class_Specification v1.pdf

        If zd Is Nothing Then
            Exit Sub
        End If
        ' The empty Then branch means the routine goes on only when zd is a parent or a child; any
        ' other device leaves here untouched.
        If zd.PARENT Or zd.CHILD Then
        Else
            Exit Sub
        End If

        If zd.ZWData Is Nothing Then Exit Sub
        If zd.ZWData.CentralScene Is Nothing Then Exit Sub
        ' An empty scene array returns before the flags change. This applies even to swipe
        ' devices, whose branch below never reads the array contents.
        If zd.ZWData.CentralScene.Length < 1 Then Exit Sub

        ' The device becomes status only and logged, with raw values hidden. When HSDV is Nothing
        ' the flags are skipped, but the pairs below are still added through dvRef.
        If Not zd.HSDV Is Nothing Then
            zd.HSDV.MISC_Set(hs, Enums.dvMISC.STATUS_ONLY)
            zd.HSDV.MISC_Set(hs, Enums.dvMISC.SHOW_LOG)
            zd.HSDV.MISC_Clear(hs, Enums.dvMISC.SHOW_VALUES)
        End If

        'Special Update for Fibaro Swipe
        If IsFibaroSwipe(zd) Then
            ' Swipe devices get a fixed table instead of one built from reported keys. Each
            ' direction takes a block of 1000 (up 1000, down 2000, left 3000, right 4000), and the
            ' twice variant is that block plus 3. This is the same thousands spacing that
            ' SceneNumber * 1000 gives in the other branch.
            Dim vPairUp As New VSVGPairs.VSPair(ePairStatusControl.Status)
            vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
            Dim gPairUp As New VSVGPairs.VGPair()
            gPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
            'Swipe Up = 1000 (1000 per swipe.)
            vPairUp.Value = 1000
            vPairUp.Status = "Swipe Up"
            gPairUp.Set_Value = vPairUp.Value
            gPairUp.Graphic = "/images/HomeSeer/status/swipe-up.png"
            ' Each VS pair is registered together with a VG pair whose Set_Value equals the VS
            ' value, so the image is tied to that exact value and its status text.
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPairUp)
            ' Fresh objects are created before each new gesture, so no pair already passed to the
            ' helpers is changed afterwards. Keep this pattern when adding or reordering gestures.
            vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
            gPairUp = New VSVGPairs.VGPair()
            gPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue

            'Swipe Up Twice = 1003
            vPairUp.Value = 1003
            vPairUp.Status = "Swipe Up Twice"
            gPairUp.Set_Value = vPairUp.Value
            gPairUp.Graphic = "/images/HomeSeer/status/swipe-up.png"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPairUp)
            vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
            gPairUp = New VSVGPairs.VGPair()
            gPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue

            'Swipe Down = 2000
            vPairUp.Value = 2000
            vPairUp.Status = "Swipe Down"
            gPairUp.Set_Value = vPairUp.Value
            gPairUp.Graphic = "/images/HomeSeer/status/swipe-down.png"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPairUp)
            vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
            gPairUp = New VSVGPairs.VGPair()
            gPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue

            'Swipe Down Twice = 2003
            vPairUp.Value = 2003
            vPairUp.Status = "Swipe Down Twice"
            gPairUp.Set_Value = vPairUp.Value
            gPairUp.Graphic = "/images/HomeSeer/status/swipe-down.png"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPairUp)
            vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
            gPairUp = New VSVGPairs.VGPair()
            gPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue

            'Swipe Left = 3000
            vPairUp.Value = 3000
            vPairUp.Status = "Swipe Left"
            gPairUp.Set_Value = vPairUp.Value
            gPairUp.Graphic = "/images/HomeSeer/status/swipe-left.png"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPairUp)
            vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
            gPairUp = New VSVGPairs.VGPair()
            gPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue

            'Swipe Left Twice = 3003
            vPairUp.Value = 3003
            vPairUp.Status = "Swipe Left Twice"
            gPairUp.Set_Value = vPairUp.Value
            gPairUp.Graphic = "/images/HomeSeer/status/swipe-left.png"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPairUp)
            vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
            gPairUp = New VSVGPairs.VGPair()
            gPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue

            'Swipe Right = 4000
            vPairUp.Value = 4000
            vPairUp.Status = "Swipe Right"
            gPairUp.Set_Value = vPairUp.Value
            gPairUp.Graphic = "/images/HomeSeer/status/swipe-right.png"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPairUp)
            vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
            gPairUp = New VSVGPairs.VGPair()
            gPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue

            'Swipe Right Twice = 4003
            vPairUp.Value = 4003
            vPairUp.Status = "Swipe Right Twice"
            gPairUp.Set_Value = vPairUp.Value
            gPairUp.Graphic = "/images/HomeSeer/status/swipe-right.png"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPairUp)
            vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
            gPairUp = New VSVGPairs.VGPair()
            gPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue

            'Swipe clockwise start = 5002
            vPairUp.Value = 5002
            vPairUp.Status = "Swipe Clockwise Start"
            gPairUp.Set_Value = vPairUp.Value
            gPairUp.Graphic = "/images/HomeSeer/status/clockwise-start.png"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPairUp)
            vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
            gPairUp = New VSVGPairs.VGPair()
            gPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue

            'Swipe clockwise stop = 5001
            vPairUp.Value = 5001
            vPairUp.Status = "Swipe Clockwise Stop"
            gPairUp.Set_Value = vPairUp.Value
            gPairUp.Graphic = "/images/HomeSeer/status/clockwise-stop.png"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPairUp)
            vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
            gPairUp = New VSVGPairs.VGPair()
            gPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue

            'Swipe counter clockwise start = 6002
            vPairUp.Value = 6002
            vPairUp.Status = "Swipe Counter Clockwise Start"
            gPairUp.Set_Value = vPairUp.Value
            gPairUp.Graphic = "/images/HomeSeer/status/counter-clockwise-start.png"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPairUp)
            vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
            gPairUp = New VSVGPairs.VGPair()
            gPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue

            'Swipe counter clockwise stop = 6001
            vPairUp.Value = 6001
            vPairUp.Status = "Swipe Counter Clockwise Stop"
            gPairUp.Set_Value = vPairUp.Value
            gPairUp.Graphic = "/images/HomeSeer/status/counter-clockwise-stop.png"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPairUp)

            'Additional for custom swipes.
            vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
            gPairUp = New VSVGPairs.VGPair()
            gPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue

            'Custom Swipe 1
            vPairUp.Value = 7000
            vPairUp.Status = "Custom 1"
            gPairUp.Set_Value = vPairUp.Value
            gPairUp.Graphic = "/images/HomeSeer/status/swipe-cus-1.png"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPairUp)
            vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
            gPairUp = New VSVGPairs.VGPair()
            gPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue

            'Custom Swipe 2
            vPairUp.Value = 8000
            vPairUp.Status = "Custom 2"
            gPairUp.Set_Value = vPairUp.Value
            gPairUp.Graphic = "/images/HomeSeer/status/swipe-cus-2.png"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPairUp)
            vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
            gPairUp = New VSVGPairs.VGPair()
            gPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue

            'Custom Swipe 3
            vPairUp.Value = 9000
            vPairUp.Status = "Custom 3"
            gPairUp.Set_Value = vPairUp.Value
            gPairUp.Graphic = "/images/HomeSeer/status/swipe-cus-3.png"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPairUp)
            vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
            gPairUp = New VSVGPairs.VGPair()
            gPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue

            'Custom Swipe 4
            vPairUp.Value = 10000
            vPairUp.Status = "Custom 4"
            gPairUp.Set_Value = vPairUp.Value
            gPairUp.Graphic = "/images/HomeSeer/status/swipe-cus-4.png"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPairUp)
            vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
            gPairUp = New VSVGPairs.VGPair()
            gPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue

            'Custom Swipe 5
            vPairUp.Value = 11000
            vPairUp.Status = "Custom 5"
            gPairUp.Set_Value = vPairUp.Value
            gPairUp.Graphic = "/images/HomeSeer/status/swipe-cus-5.png"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPairUp)
            vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
            gPairUp = New VSVGPairs.VGPair()
            gPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue

            'Custom Swipe 6
            vPairUp.Value = 12000
            vPairUp.Status = "Custom 6"
            gPairUp.Set_Value = vPairUp.Value
            gPairUp.Graphic = "/images/HomeSeer/status/swipe-cus-6.png"
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, gPairUp)
        Else
            ' Runs once per reported scene. Each pass declares new arrays, so pairs from one scene
            ' are never carried into the next.
            For Each s As clsCentralSceneKeys In zd.ZWData.CentralScene
                Try
                    ' Slots 0 to 4 hold pressed 1 to 5 times, slot 5 held down and slot 6
                    ' released. Pairs are therefore submitted in that order, whatever order
                    ' GetValues returns the enum members in.
                    Dim vPair(7) As VSVGPairs.VSPair
                    Dim gPair(7) As VSVGPairs.VGPair
                    ' Walks every member of the key mask enum and keeps only those whose bits are
                    ' set in Supported_Keys_1, the byte that lists the keys this scene supports.
                    For Each k As ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK In [Enum].GetValues(GetType(ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK))
                        ' Comparing against the full mask, rather than testing for non-zero, means
                        ' a member with several bits counts only when all of its bits are
                        ' supported.
                        If (s.Supported_Keys_1 And CByte(k)) = CByte(k) Then
                            Dim vPairUp As New VSVGPairs.VSPair(ePairStatusControl.Status)
                            vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            Dim gPairUp As New VSVGPairs.VGPair()
                            gPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
                            Select Case k
                                Case ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK.Key_Held_Down
                                    ' The value is SceneNumber * 1000 plus the key's enum value.
                                    ' Scene 2 held down, for instance, gives 2000 plus that
                                    ' member's value. Values from different scenes stay apart only
                                    ' while every enum value stays below 1000.
                                    vPairUp.Value = s.SceneNumber * 1000 + ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK.Key_Held_Down
                                    ' The "000" format pads the scene number to three digits, so
                                    ' scene 7 reads "Scene 007 Key Held Down".
                                    vPairUp.Status = "Scene " & (s.SceneNumber).ToString("000") & " Key Held Down"
                                    vPair(5) = vPairUp
                                    gPairUp.Set_Value = vPairUp.Value
                                    gPairUp.Graphic = "/images/HomeSeer/status/Scene-Held.png"
                                    gPair(5) = gPairUp
                                Case ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK.Key_Pressed_1_Time
                                    vPairUp.Value = s.SceneNumber * 1000 + ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK.Key_Pressed_1_Time
                                    vPairUp.Status = "Scene " & (s.SceneNumber).ToString("000") & " Key Pressed 1 Time"
                                    vPair(0) = vPairUp
                                    gPairUp.Set_Value = vPairUp.Value
                                    gPairUp.Graphic = "/images/HomeSeer/status/Scene-Pressed-1.png"
                                    gPair(0) = gPairUp
                                Case ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK.Key_Pressed_2_Times
                                    vPairUp.Value = s.SceneNumber * 1000 + ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK.Key_Pressed_2_Times
                                    vPairUp.Status = "Scene " & (s.SceneNumber).ToString("000") & " Key Pressed 2 Times"
                                    vPair(1) = vPairUp
                                    gPairUp.Set_Value = vPairUp.Value
                                    gPairUp.Graphic = "/images/HomeSeer/status/Scene-Pressed-2.png"
                                    gPair(1) = gPairUp
                                Case ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK.Key_Pressed_3_Times
                                    vPairUp.Value = s.SceneNumber * 1000 + ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK.Key_Pressed_3_Times
                                    vPairUp.Status = "Scene " & (s.SceneNumber).ToString("000") & " Key Pressed 3 Times"
                                    vPair(2) = vPairUp
                                    gPairUp.Set_Value = vPairUp.Value
                                    gPairUp.Graphic = "/images/HomeSeer/status/Scene-Pressed-3.png"
                                    gPair(2) = gPairUp
                                Case ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK.Key_Pressed_4_Times
                                    vPairUp.Value = s.SceneNumber * 1000 + ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK.Key_Pressed_4_Times
                                    vPairUp.Status = "Scene " & (s.SceneNumber).ToString("000") & " Key Pressed 4 Times"
                                    vPair(3) = vPairUp
                                    gPairUp.Set_Value = vPairUp.Value
                                    gPairUp.Graphic = "/images/HomeSeer/status/Scene-Pressed-4.png"
                                    gPair(3) = gPairUp
                                Case ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK.Key_Pressed_5_Times
                                    vPairUp.Value = s.SceneNumber * 1000 + ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK.Key_Pressed_5_Times
                                    vPairUp.Status = "Scene " & (s.SceneNumber).ToString("000") & " Key Pressed 5 Times"
                                    vPair(4) = vPairUp
                                    gPairUp.Set_Value = vPairUp.Value
                                    gPairUp.Graphic = "/images/HomeSeer/status/Scene-Pressed-5.png"
                                    gPair(4) = gPairUp
                                Case ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK.Key_Released
                                    vPairUp.Value = s.SceneNumber * 1000 + ZW_ConstantsEnums.ZW_CENTRAL_SCENE_KEY_Byte_1_MASK.Key_Released
                                    vPairUp.Status = "Scene " & (s.SceneNumber).ToString("000") & " Key Released"
                                    vPair(6) = vPairUp
                                    gPairUp.Set_Value = vPairUp.Value
                                    gPairUp.Graphic = "/images/HomeSeer/status/Scene-Released.png"
                                    gPair(6) = gPairUp
                                Case Else
                                    ' Enum members not listed above skip to the next key without
                                    ' adding anything. Continue For applies to the inner key loop,
                                    ' not the scene loop.
                                    Continue For
                            End Select

                            'Add the values and graphics
                            For Each p As VSVGPairs.VSPair In vPair
                                ' This loop sits inside the key loop. After each matched key,
                                ' every slot filled so far is passed to the helper again, not only
                                ' the new one; empty slots are skipped.
                                If Not p Is Nothing Then Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            Next

                            For Each g In gPair
                                ' Graphic pairs use the same slot numbers as the status pairs, so
                                ' each status value is submitted together with the image chosen
                                ' for it above.
                                If Not g Is Nothing Then Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)
                            Next
                        End If
                    Next


                Catch ex As Exception
                    ' An exception stops only the current scene. Pairs already added stay, and the
                    ' error is written to the console.
                    Console.WriteLine("Error creating value/graphics pairs for central scene " & s.SceneNumber.ToString() & ": " & ex.Message)
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Lays out the control panel for a climate control schedule device. For temporary and for
    ''' permanent setback it adds a degree slider, frost protection and energy saving buttons, and
    ''' status-only reserved and invalid values. Alongside these are a Setback Off button and a
    ''' status-only error value. Values fall into bands: 0 is off, 3 is error, about 100 is
    ''' temporary and about 200 is permanent. ZWData is never read, so the only requirement is a
    ''' non-null parent or child device.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE(ByRef zd As clsZWaveDevice)
        If zd Is Nothing Then
            Exit Sub
        End If
        If zd.PARENT Or zd.CHILD Then
        Else
            Exit Sub
        End If

        If Not zd.HSDV Is Nothing Then
            ' Unlike central scene, this device is made controllable: STATUS_ONLY is cleared and
            ' STATUSCONTROL_PLUS is set. Logging and voice commands are turned on and raw values
            ' stay hidden.
            zd.HSDV.MISC_Set(hs, Enums.dvMISC.STATUSCONTROL_PLUS)
            zd.HSDV.MISC_Clear(hs, Enums.dvMISC.STATUS_ONLY)
            zd.HSDV.MISC_Set(hs, Enums.dvMISC.SHOW_LOG)
            zd.HSDV.MISC_Set(hs, Enums.dvMISC.AUTO_VOICE_COMMAND)
            zd.HSDV.MISC_Clear(hs, Enums.dvMISC.SHOW_VALUES)
        End If

        'Set the device value to setback off.
        Dim vPairUp As New VSVGPairs.VSPair(ePairStatusControl.Both)
        ' Value 0 is both the off status and the On control use. It lies below both slider ranges,
        ' so it cannot be mistaken for a degree setting.
        vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vPairUp.Value = 0
        vPairUp.ControlUse = ePairControlUse._On
        vPairUp.Render = Enums.CAPIControlType.Button
        ' Every control starts at column 1 and spans 4 columns, and rows 1 to 7 follow the order
        ' the pairs are added. The controls therefore stack in one full-width column; new controls
        ' need a free row.
        vPairUp.Render_Location.Row = 1
        vPairUp.Render_Location.Column = 1
        vPairUp.Render_Location.ColumnSpan = 4
        vPairUp.Status = "Setback Off"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)

        'Temporary Setback Range
        vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Both)
        ' Temporary setback degrees are stored as 100 plus the setback, and ValueOffset 100 takes
        ' that off for display. The range 87.2 to 112 therefore covers -12.8 to 12 degrees, and a
        ' value of 105 shows as "Temporary Setback 5 degrees.".
        vPairUp.PairType = VSVGPairs.VSVGPairType.Range
        vPairUp.RangeStart = 87.2
        vPairUp.RangeEnd = 112
        vPairUp.RangeStatusPrefix = "Temporary Setback "
        vPairUp.RangeStatusSuffix = " degrees."
        vPairUp.IncludeValues = True
        vPairUp.ValueOffset = 100
        vPairUp.Render = Enums.CAPIControlType.ValuesRangeSlider
        vPairUp.Render_Location.Row = 2
        vPairUp.Render_Location.Column = 1
        vPairUp.Render_Location.ColumnSpan = 4
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
        vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
        ' Frost protection and energy saving use the tenths just above the slider's top (112.1 and
        ' 112.2), so they fall outside the 87.2 to 112 range and do not overlap its degrees.
        vPairUp.Value = 112.1
        vPairUp.Status = "Temporary Setback Frost Protection"
        vPairUp.Render = Enums.CAPIControlType.Button
        vPairUp.Render_Location.Row = 3
        vPairUp.Render_Location.Column = 1
        vPairUp.Render_Location.ColumnSpan = 4
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
        vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vPairUp.Value = 112.2
        vPairUp.Status = "Temporary Setback Energy Saving Mode"
        vPairUp.Render = Enums.CAPIControlType.Button
        vPairUp.Render_Location.Row = 4
        vPairUp.Render_Location.Column = 1
        vPairUp.Render_Location.ColumnSpan = 4
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
        vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        ' Reserved and invalid codes are status only, so they can be displayed but are never
        ' offered as controls. IncludeValues False keeps the raw number out of the reserved text.
        vPairUp.PairType = VSVGPairs.VSVGPairType.Range
        vPairUp.RangeStart = 112.3
        vPairUp.RangeEnd = 112.6
        vPairUp.RangeStatusPrefix = "Temporary Setback (Reserved)"
        vPairUp.IncludeValues = False
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
        vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vPairUp.Value = 112.7
        vPairUp.Status = "Temporary Setback (Invalid State)"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
        'Permanent Setback Range
        vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Both)
        ' Permanent setback repeats the temporary layout shifted up by 100. It uses offset 200 and
        ' a range of 187.2 to 212 for -12.8 to 12 degrees, then 212.1 to 212.7 for the same
        ' special states, on rows 5 to 7.
        vPairUp.PairType = VSVGPairs.VSVGPairType.Range
        vPairUp.RangeStart = 187.2
        vPairUp.RangeEnd = 212
        vPairUp.RangeStatusPrefix = "Permanent Setback "
        vPairUp.RangeStatusSuffix = " degrees."
        vPairUp.IncludeValues = True
        vPairUp.ValueOffset = 200
        vPairUp.Render = Enums.CAPIControlType.ValuesRangeSlider
        vPairUp.Render_Location.Row = 5
        vPairUp.Render_Location.Column = 1
        vPairUp.Render_Location.ColumnSpan = 4
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
        vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vPairUp.Value = 212.1
        vPairUp.Status = "Permanent Setback Frost Protection"
        vPairUp.Render = Enums.CAPIControlType.Button
        vPairUp.Render_Location.Row = 6
        vPairUp.Render_Location.Column = 1
        vPairUp.Render_Location.ColumnSpan = 4
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
        vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vPairUp.Value = 212.2
        vPairUp.Status = "Permanent Setback Energy Saving Mode"
        vPairUp.Render = Enums.CAPIControlType.Button
        vPairUp.Render_Location.Row = 7
        vPairUp.Render_Location.Column = 1
        vPairUp.Render_Location.ColumnSpan = 4
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
        vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vPairUp.PairType = VSVGPairs.VSVGPairType.Range
        vPairUp.RangeStart = 212.3
        vPairUp.RangeEnd = 212.6
        vPairUp.RangeStatusPrefix = "Permanent Setback (Reserved)"
        vPairUp.IncludeValues = False
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
        vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vPairUp.Value = 212.7
        vPairUp.Status = "Permanent Setback (Invalid State)"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
        'Setback State Error
        vPairUp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        ' Value 3 lies outside every other pair, between off at 0 and the temporary range that
        ' starts at 87.2. It is status only and cannot be chosen as a control.
        vPairUp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vPairUp.Value = 3
        vPairUp.Status = "Setback State Error"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, vPairUp)
    End Sub

#End Region



#End Region
End Class
End Namespace
