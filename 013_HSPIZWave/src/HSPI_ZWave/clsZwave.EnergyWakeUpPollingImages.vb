' Prepares Z-Wave devices in HomeSeer by registering energy tracking, queuing a full sync for the
' next wake-up, deciding whether a device answers the BASIC command class, and assigning poll
' intervals and device images. Each step reads the manufacturer, product type and product ID from
' zd.ZWRoot and the per-device command class data in zd.ZWData. Devices_96_SetPolling_and_Images
' drives the polling and image helpers: a product-database match supplies a poll interval and
' image names, thermostat and battery rules add fixed rates, and a leftover child or standalone
' device gets a staggered network poll second. When no image has been set, image files named after
' the hex manufacturer, type and ID codes are looked up on disk. Changes to the sync queue or the
' BASIC flag are saved through Database_Utils.
Imports System.IO
Imports HomeSeerAPI
Imports Zensys.ZWave
Imports System.Collections
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.CommandClasses
Imports System.Runtime
Imports Newtonsoft.Json

Namespace HSPI_ZWave

Partial Friend Class clsZwave

    ''' <summary>
    ''' Registers the device with the HomeSeer energy module. The kind defaults to Consumer and is
    ''' overridden only for manufacturer 134 with a listed product type and ID. For example, type 3
    ''' with ID 10 gives 12.
    ''' </summary>
    Friend Sub Devices_70_DoEnergyDevice(ByRef zd As clsZWaveDevice)
        ' ED stays Consumer for every manufacturer, type or ID that none of the nested Select Case
        ' blocks matches.
        Dim ED As HomeSeerAPI.EnergyAPIModule.enumEnergyDevice = EnergyAPIModule.enumEnergyDevice.Consumer
        Select Case zd.ZWRoot.Manufacturer_ID
            Case 134

                Select Case zd.ZWRoot.Manufacturer_Prod_Type
                    Case 2
                        Select Case zd.ZWRoot.Manufacturer_Prod_ID
                            Case 9, 28
                                ' Plain integers are written into the enum variable. Each branch
                                ' only picks the value; the value is passed unchanged to
                                ' Energy_SetEnergyDevice below.
                                ED = 63
                        End Select

                    Case 3

                        Select Case zd.ZWRoot.Manufacturer_Prod_ID
                            Case 10
                                ED = 12
                            Case 6, 18, 26
                                ED = 11
                            Case 11, 19, 25, 27
                                ' These IDs are listed so they keep the Consumer default
                                ' explicitly, rather than falling through.
                                ED = EnergyAPIModule.enumEnergyDevice.Consumer
                            Case 24
                                ED = 11
                        End Select
                End Select
        End Select
        ' Runs for every device, whether or not a product case matched.
        Util.LogInfo("Adding " & Util.DeviceName(zd) & " as an Energy tracking device.", Nothing, "")
        hs.Energy_SetEnergyDevice(zd.dvRef, ED)
    End Sub

    ''' <summary>
    ''' Puts one FULL_SYNC item in the root node's wake-up queue, so the full sync runs when the
    ''' node next wakes, and saves the device record. It does nothing for child devices, for devices
    ''' with no Z-Wave data, and for devices that already have an associated HomeSeer device that
    ''' still exists.
    ''' </summary>
    Friend Sub Devices_80_QueueWakeUpSync(ByRef zd As clsZWaveDevice)

        If zd Is Nothing Then Exit Sub
        If zd.ZWData Is Nothing Then Exit Sub
        If zd.CHILD Then Exit Sub

        If zd.HSDV IsNot Nothing Then
            ' If any associated reference still resolves to an existing HomeSeer device, the
            ' routine returns before touching the queue.
            Dim ad() As Integer = zd.HSDV.get_AssociatedDevices(hs)
            If ad IsNot Nothing Then
                If ad.Count > 0 Then
                    For Each ai As Integer In ad
                        If hs.DeviceExistsRef(ai) Then Exit Sub
                    Next
                End If
            End If
        End If

        ' Creates the queue on first use so the scan and Enqueue below never see Nothing.
        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue

        Dim item As clsWakeUp_Queue_Item = Nothing

        ' Queue has no search, so it is drained into q2 and then refilled. This keeps the original
        ' order, checks every item for an existing FULL_SYNC, and drops Nothing entries along the
        ' way.
        If zd.ZWRoot.WakeUp_CQ.Count > 0 Then
            Dim FullSyncAlreadyQ As Boolean = False
            Dim q2 As New Queue
            While zd.ZWRoot.WakeUp_CQ.Count > 0
                item = zd.ZWRoot.WakeUp_CQ.Dequeue
                If item Is Nothing Then Continue While
                If item.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.FULL_SYNC Then FullSyncAlreadyQ = True
                q2.Enqueue(item)
            End While
            While q2.Count > 0
                item = CType(q2.Dequeue, clsWakeUp_Queue_Item)
                zd.ZWRoot.WakeUp_CQ.Enqueue(item)
            End While
            ' Returning here leaves at most one FULL_SYNC pending, no matter how often this
            ' routine is called before a wake-up. In that case the database save is skipped too.
            If FullSyncAlreadyQ Then Exit Sub
        End If

        item = New clsWakeUp_Queue_Item
        item.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.FULL_SYNC
        zd.ZWRoot.WakeUp_CQ.Enqueue(item)
        ' The save runs only when a new item was actually added.
        Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zd, zd.dvRef)
    End Sub

    ''' <summary>
    ''' Recomputes zd.ZWData.CCBasic, the flag marking that this device's state is tracked through
    ''' the BASIC command class. The flag is cleared first and then rebuilt from a series of rules
    ''' keyed on manufacturer, product and command class. The rules run top to bottom, so a later
    ''' rule can overwrite an earlier one. The device is saved only when the final value differs
    ''' from the value on entry.
    ''' </summary>
    Private Sub Devices_90_CheckBasic(ByRef zd As clsZWaveDevice)
        If zd Is Nothing Then Exit Sub
        If zd.ZWData Is Nothing Then Exit Sub
        Try
            ' The starting value is captured before the reset, so the save at CheckBasic_Done
            ' happens only on a real change.
            Dim CCBasicStartVal As Boolean = zd.ZWData.CCBasic
            zd.ZWData.CCBasic = False

            ' This exact manufacturer, ID and type combination exits early through the GoTo. It is
            ' True only for its multilevel switch entry, and none of the later rules are applied
            ' to it.
            If zd.ZWRoot.Manufacturer_ID = CInt(&H27A) And zd.ZWRoot.Manufacturer_Prod_ID = CInt(&HA008) And
               zd.ZWRoot.Manufacturer_Prod_Type = CInt(&HA000) Then

                If zd.ZWData.CommandClass = Types.COMMAND_CLASS_SWITCH_MULTILEVEL Then
                    zd.ZWData.CCBasic = True
                End If
                GoTo CheckBasic_Done
            End If

            ' Devices matching IsZOOZZen16OrZen17 skip every rule below and keep CCBasic False.
            If IsZOOZZen16OrZen17(zd) Then GoTo CheckBasic_Done


            ' This second product of the same manufacturer also bypasses the later generic rule
            ' for that manufacturer, which would otherwise set the flag on its child switch and
            ' sensor entries.
            If zd.ZWRoot.Manufacturer_ID = CInt(&H27A) And zd.ZWRoot.Manufacturer_Prod_ID = CInt(&HA00A) And
               zd.ZWRoot.Manufacturer_Prod_Type = CInt(&H7000) Then

                zd.ZWData.CCBasic = False
                GoTo CheckBasic_Done

            End If

            ' For the IsHSM100 and IsHSM101 models, every binary sensor entry gets the flag. A
            ' multilevel sensor entry gets it only on IsHSM100, and only for instance 1.
            If IsHSM100(zd) Or IsHSM101(zd) Then
                If zd.ZWData.CommandClass = Types.COMMAND_CLASS_SENSOR_MULTILEVEL Then

                    If IsHSM100(zd) And zd.ZWData.CommandClass_Instance = 1 Then
                        zd.ZWData.CCBasic = True
                    End If
                ElseIf zd.ZWData.CommandClass = Types.COMMAND_CLASS_SENSOR_BINARY Then

                    zd.ZWData.CCBasic = True

                End If
            End If

            ' A child whose root supports multi-channel association and that has a nonzero
            ' instance is flagged, except when IsAEONWallMote matches.
            If zd.CHILD Then
                If zd.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION) Then
                    If zd.ZWData.CommandClass_Instance > 0 Then
                        If IsAEONWallMote(zd) Then
                        Else
                            zd.ZWData.CCBasic = True
                        End If
                    End If
                End If
            End If

            ' A parent whose root generic type is a remote switch is flagged.
            If zd.PARENT Then
                If zd.ZWRoot.Node_Type = Zensys.ZWave.GenericDevices.Types.GENERIC_TYPE_SWITCH_REMOTE Then
                    zd.ZWData.CCBasic = True
                End If
            End If

            If IsSceneControllerButton(zd) Then
                zd.ZWData.CCBasic = True
            End If

            If zd.ZWRoot.Manufacturer_ID = CInt(&H11A) Then

                If zd.CHILD Then

                    If zd.ZWData.CommandClass = Types.COMMAND_CLASS_SENSOR_BINARY Then
                        zd.ZWData.CCBasic = True
                    End If
                End If
            End If

            ' Manufacturer 134 and &H27A share this rule for child binary sensor, multilevel
            ' switch and binary switch entries. The &H27A products handled earlier never reach it
            ' because of the GoTo exits.
            If zd.ZWRoot.Manufacturer_ID = 134 Or zd.ZWRoot.Manufacturer_ID = &H27A Then

                If zd.CHILD Then

                    If zd.ZWData.CommandClass = Types.COMMAND_CLASS_SENSOR_BINARY Then
                        zd.ZWData.CCBasic = True
                    ElseIf zd.ZWData.CommandClass = Types.COMMAND_CLASS_SWITCH_MULTILEVEL Then
                        zd.ZWData.CCBasic = True
                    ElseIf zd.ZWData.CommandClass = Types.COMMAND_CLASS_SWITCH_BINARY Then
                        zd.ZWData.CCBasic = True
                    End If
                End If
            End If

            ' For manufacturer 26, the rule sets the flag on both switch classes. The product
            ' check right after it clears the flag again for ID 0 with type &H5342, so that
            ' product ends False on every entry.
            If zd.ZWRoot.Manufacturer_ID = 26 Then
                If zd.ZWData.CommandClass = Types.COMMAND_CLASS_SWITCH_MULTILEVEL Then
                    zd.ZWData.CCBasic = True
                ElseIf zd.ZWData.CommandClass = Types.COMMAND_CLASS_SWITCH_BINARY Then
                    zd.ZWData.CCBasic = True
                End If
                If zd.ZWRoot.Manufacturer_Prod_ID = 0 And zd.ZWRoot.Manufacturer_Prod_Type = &H5342 Then
                    zd.ZWData.CCBasic = False
                End If
            End If

            If zd.ZWRoot.Manufacturer_ID = 5 Then

                If zd.ZWData.CommandClass = Types.COMMAND_CLASS_SWITCH_MULTILEVEL Then
                    zd.ZWData.CCBasic = True
                ElseIf zd.ZWData.CommandClass = Types.COMMAND_CLASS_SWITCH_BINARY Then
                    zd.ZWData.CCBasic = True
                ElseIf zd.ZWData.CommandClass = Types.COMMAND_CLASS_SENSOR_BINARY Then
                    zd.ZWData.CCBasic = True
                End If
            End If

            If IsACTZIR000(zd) Then
                If zd.ZWData.CommandClass = Types.COMMAND_CLASS_SENSOR_BINARY Then
                    zd.ZWData.CCBasic = True
                End If
            End If

            If zd.ZWRoot.Manufacturer_ID = 96 Then
                If zd.ZWData.CommandClass = Types.COMMAND_CLASS_SENSOR_BINARY Then
                    zd.ZWData.CCBasic = True
                End If
            End If

            If zd.ZWRoot.Manufacturer_ID = 132 Then
                If zd.ZWData.CommandClass = Types.COMMAND_CLASS_SENSOR_BINARY Then
                    zd.ZWData.CCBasic = True
                End If
            End If

            If zd.ZWRoot.Manufacturer_ID = 265 Then
                If zd.ZWData.CommandClass = Types.COMMAND_CLASS_SENSOR_BINARY Then
                    zd.ZWData.CCBasic = True
                End If
            End If

            ' Unlike several rules above, the manufacturer 271 rule applies to both parent and
            ' child entries.
            If zd.ZWRoot.Manufacturer_ID = 271 Then
                Select Case zd.ZWData.CommandClass
                    Case Types.COMMAND_CLASS_SENSOR_BINARY
                        zd.ZWData.CCBasic = True
                    Case Types.COMMAND_CLASS_SWITCH_BINARY
                        zd.ZWData.CCBasic = True
                    Case Types.COMMAND_CLASS_SWITCH_MULTILEVEL
                        zd.ZWData.CCBasic = True
                End Select
            End If

            If zd.ZWRoot.Manufacturer_ID = 335 Then
                If zd.CHILD Then
                    If zd.ZWData.CommandClass = Types.COMMAND_CLASS_SENSOR_BINARY Then
                        zd.ZWData.CCBasic = True
                    End If
                End If
            End If

            ' Only the child door lock entry of this single manufacturer, ID and type combination
            ' is flagged.
            If zd.ZWRoot.Manufacturer_ID = CInt(&H3B) And zd.ZWRoot.Manufacturer_Prod_ID = CInt(&H4C4C) And zd.ZWRoot.Manufacturer_Prod_Type = CInt(&H4155) Then
                If zd.CHILD Then
                    If zd.ZWData.CommandClass = Types.COMMAND_CLASS_DOOR_LOCK Then
                        zd.ZWData.CCBasic = True
                    End If
                End If
            End If

' All paths meet here, including the early GoTo exits, so the save check is applied uniformly.
CheckBasic_Done:
            If zd.ZWData.CCBasic <> CCBasicStartVal Then
                Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zd, zd.dvRef)
            End If
            Exit Sub

        Catch ex As Exception
            ' Any exception skips the save, so an earlier in-memory change to CCBasic stays
            ' unsaved until the next successful run.
            Util.LogError("Exception checking for BASIC command class capabilities in " & Util.DeviceName(zd) & " at node " & zd.Node_ID.ToString & ", Ex=" & ex.Message, Nothing, "")
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Sets poll intervals and images for one device. The NotNew parameter is inverted so that poll
    ''' rates are assigned only for newly added devices, while images are filled in either way. The
    ''' steps run in a fixed order, and the staggered fallback poll is decided only after the
    ''' product and thermostat rules have had their chance to set PollRate. Every exception is
    ''' swallowed, so a failure partway through leaves whatever was already applied.
    ''' </summary>
    Friend Sub Devices_96_SetPolling_and_Images(ByRef zd As clsZWaveDevice, ByVal NotNew As Boolean)
        If zd Is Nothing Then Exit Sub
        If zd.ZWData Is Nothing Then Exit Sub
        Dim isNew As Boolean = (Not NotNew)

        Dim ImageSet As Boolean = False
        Dim Cert_ID As String = ""
        Dim IsThermo As Boolean = False
        Dim Done As Boolean = False
        Dim SetPollingAssociation As Boolean = False
        Try
            If zd.ZWRoot.Node_Type = Zensys.ZWave.GenericDevices.Types.GENERIC_TYPE_THERMOSTAT Then IsThermo = True

            ' SetPollingAssociation becomes True when the node reports the HomeSeer association in
            ' group 1, or failing that in group 255. That result later suppresses the staggered
            ' fallback poll.
            If zd.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_ASSOCIATION) Or zd.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION) Then
                If zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, True, True) Then
                    SetPollingAssociation = True
                ElseIf zd.API(Nothing).App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 255, True, True) Then
                    SetPollingAssociation = True
                End If
            End If

            ' A sum of zero means all three IDs are zero, so a product lookup is skipped. These
            ' values are used as non-negative codes throughout.
            If zd.ZWRoot.Manufacturer_ID + zd.ZWRoot.Manufacturer_Prod_Type + zd.ZWRoot.Manufacturer_Prod_ID > 0 Then
                Dim gotInfo As Boolean = False
                Dim PI As New ZW_ConstantsEnums.strDeviceData
                PI = Nothing
                ' The exact lookup by manufacturer, type and ID is tried first. Only when it is
                ' not Valid does the code fall back to every entry sharing the manufacturer and
                ' type.
                PI = DM.ProdInfo(zd.ZWRoot.Manufacturer_ID, zd.ZWRoot.Manufacturer_Prod_Type, zd.ZWRoot.Manufacturer_Prod_ID)
                If PI.Valid Then
                    Cert_ID = PI.Cert_ID
                    If isNew And Not IsThermo Then
                        ' Thermostats are excluded here because they get their own per-class rates
                        ' in Devices_96_SetPolling_Thermostat_Util below.
                        Devices_96_SetPolling_Util(zd, PI)
                    End If
                    If Devices_97_SetImages_Util(zd, PI) Then
                        ImageSet = True
                    End If
                    gotInfo = True
                    ' ImageSet also becomes True when the product record merely names an image,
                    ' even if the device already had its own image and nothing was written.
                    If PI.Prod_Image Is Nothing Then PI.Prod_Image = ""
                    If PI.Prod_Image_Large Is Nothing Then PI.Prod_Image_Large = ""
                    If String.IsNullOrEmpty(PI.Prod_Image.Trim) AndAlso String.IsNullOrEmpty(PI.Prod_Image_Large.Trim) Then
                    Else
                        ImageSet = True
                    End If


                Else
                    Dim results() As ZW_ConstantsEnums.strDeviceData = Nothing
                    ' Each valid entry is applied in turn. Because the polling helper fills only a
                    ' zero PollRate and the image helper fills only empty images, the first valid
                    ' entry effectively wins for those. Cert_ID, however, ends up holding the last
                    ' valid entry's value.
                    results = DM.ProdInfo_Type(zd.ZWRoot.Manufacturer_ID, zd.ZWRoot.Manufacturer_Prod_Type, ZW_ConstantsEnums.eZWFrequency._Not_Set_)

                    If results IsNot Nothing AndAlso results.Length > 0 Then

                        For Each strD As ZW_ConstantsEnums.strDeviceData In results

                            If strD.Valid Then

                                Cert_ID = strD.Cert_ID
                                If isNew And Not IsThermo Then
                                    Devices_96_SetPolling_Util(zd, strD)
                                End If
                                If Devices_97_SetImages_Util(zd, strD) Then
                                    ImageSet = True
                                End If
                                gotInfo = True
                                If strD.Prod_Image Is Nothing Then strD.Prod_Image = ""
                                If strD.Prod_Image_Large Is Nothing Then strD.Prod_Image_Large = ""
                                If String.IsNullOrEmpty(strD.Prod_Image.Trim) AndAlso String.IsNullOrEmpty(strD.Prod_Image_Large.Trim) Then
                                Else
                                    ImageSet = True
                                End If

                            End If
                        Next
                    End If
                End If
                If Not gotInfo Then
                    If Not IsThermo Then
                        If Not SetPollingAssociation Then
                        End If
                    End If
                End If
            End If

            ' Thermostat rates are applied only to new devices and can replace a rate set above,
            ' since the thermostat helper writes PollRate unconditionally for the classes it
            ' handles.
            If isNew And IsThermo Then
                Devices_96_SetPolling_Thermostat_Util(zd)
            End If

            If isNew Then
                ' A battery entry on a new device is polled every 43200 seconds, which is 12
                ' hours. This overrides any rate set earlier, and PollCounter is set to 1.
                If zd.ZWData.CommandClass = Types.COMMAND_CLASS_BATTERY Then
                    zd.ZWData.PollRate = 43200
                    zd.ZWData.PollCounter = 1
                End If
            End If


            Dim isChildOfThermo As Boolean = False
            Try
                isChildOfThermo = zd.GetParent.ZWRoot.CheckClass(CommandClasses.Types.COMMAND_CLASS_WAKE_UP)
            Catch ex As Exception

            End Try

            Dim SetIt As Boolean = False

            ' Fallback polling is considered for children, and for parents that HomeSeer reports
            ' as standalone. Every check below can only clear the flag.
            If zd.CHILD Then SetIt = True
            If zd.PARENT Then
                If zd.HSDV IsNot Nothing Then
                    If zd.HSDV.Relationship(hs) = HomeSeerAPI.Enums.eRelationship.Standalone Then SetIt = True
                End If
            End If
            ' An existing rate from the product data, thermostat or battery rules, or an earlier
            ' run, is never replaced here.
            If zd.ZWData.PollRate > 0 Then SetIt = False
            If SetPollingAssociation Then SetIt = False
            If IsControllerInterface(zd.Node_ID) Then SetIt = False
            ' If the device is already refreshed by polling or by a level request when its node
            ' information frame arrives, no extra poll is added.
            If ZWave_Utils.IsPolledorGetLevelByNIFReceipt(zd) = ZW_ConstantsEnums.PollNode_or_GetLevel.Do_Nothing Then
            Else
                SetIt = False
            End If

            ' Application status and central scene entries never receive a fallback poll.
            Select Case zd.ZWData.CommandClass
                Case Types.COMMAND_CLASS_APPLICATION_STATUS
                    SetIt = False
                Case Types.COMMAND_CLASS_CENTRAL_SCENE


                    SetIt = False

            End Select

            If SetIt Then


                'Do some last minute tests.
                Try
                    If SetIt Then
                        If SetIt Then

                            Dim pd As clsZWaveDevice = Nothing

                            Try
                                ' The association group limits are read from the parent, which is
                                ' the device itself when zd is a parent. Until those limits have
                                ' been retrieved, no fallback poll is set. If no parent is found,
                                ' the flag is left as it is.
                                If zd.PARENT Then
                                    pd = zd
                                Else
                                    pd = zd.GetParent
                                End If
                                If pd IsNot Nothing Then

                                    If pd.ZWRoot.Got_Assoc_Group_Limits Then

                                    Else
                                        SetIt = False
                                    End If
                                End If
                            Catch ex As Exception

                            End Try


                        End If
                    End If
                Catch ex As Exception

                End Try


                If SetIt Then


                    Try
                        ' The interval comes from MyNetwork.GetNextPollSecondAndAdd rather than a
                        ' constant, and it is used directly as a number of seconds. For example, a
                        ' return of 90 logs as a TimeSpan of 1 minute 30 seconds.
                        zd.ZWData.PollRate = MyNetwork.GetNextPollSecondAndAdd

                        Dim ts As New TimeSpan(0, 0, zd.ZWData.PollRate)

                        Util.LogInfo("Setting a polling interval of " & Util.FormatTimeSpan(ts, True, True, True) & " on device " & Util.DeviceName(zd), Nothing, "")

                    Catch ex As Exception

                    End Try

                End If

            End If

            ' The default image search runs only when neither the product record nor an earlier
            ' step produced an image. It also runs only when both current images are blank or
            ' contain the IMAGE-NOT-SELECTED placeholder, which is matched without regard to case.
            If Not ImageSet Then
                If zd.HSDV IsNot Nothing Then
                    Dim Picture As String = ""
                    Picture = zd.HSDV.Image(Nothing)
                    Dim PictureLarge As String = ""
                    PictureLarge = zd.HSDV.ImageLarge(Nothing)
                    If Picture Is Nothing Then Picture = ""
                    If PictureLarge Is Nothing Then PictureLarge = ""
                    If Picture.ToUpper.Contains("IMAGE-NOT-SELECTED") Then Picture = ""
                    If PictureLarge.ToUpper.Contains("IMAGE-NOT-SELECTED") Then PictureLarge = ""
                    If String.IsNullOrEmpty(Picture.Trim) AndAlso String.IsNullOrEmpty(PictureLarge.Trim) Then
                        If Devices_97_SetImages_DefaultImage_Util(zd) Then
                            ImageSet = True
                        End If
                    End If
                    If ImageSet Then
                        Picture = zd.HSDV.Image(hs)
                        PictureLarge = zd.HSDV.ImageLarge(hs)
                    Else
                        Picture = zd.HSDV.Image(Nothing)
                        PictureLarge = zd.HSDV.ImageLarge(Nothing)
                    End If

                    If Picture Is Nothing Then Picture = ""
                    If PictureLarge Is Nothing Then PictureLarge = ""
                    If Picture.ToUpper.Contains("IMAGE-NOT-SELECTED") Then Picture = ""
                    If PictureLarge.ToUpper.Contains("IMAGE-NOT-SELECTED") Then PictureLarge = ""
                    If Cert_ID Is Nothing Then Cert_ID = ""
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Looks for a default image file named after the device's hex IDs and returns True once one is
    ''' applied. Each ID is formatted as four hex digits; for example, a manufacturer ID of 10
    ''' becomes 000A. Names are tried in this order: manufacturer_type_id, then manufacturer_type,
    ''' then manufacturer_id_type. Within each name, the extensions .jpg, .png, .gif, .jpeg and .bmp
    ''' are tried in turn, and the search stops at the first file found.
    ''' </summary>
    Private Function Devices_97_SetImages_DefaultImage_Util(ByRef zd As clsZWaveDevice) As Boolean

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        ' If all three IDs are zero, no meaningful file name can be built, so the search is
        ' skipped.
        If zd.ZWRoot.Manufacturer_ID + zd.ZWRoot.Manufacturer_Prod_ID + zd.ZWRoot.Manufacturer_Prod_Type = 0 Then Return False
        Dim MFG As String = Hex(zd.ZWRoot.Manufacturer_ID).PadLeft(4, "0"c)
        Dim PT As String = Hex(CInt(zd.ZWRoot.Manufacturer_Prod_Type)).PadLeft(4, "0"c)
        Dim PID As String = Hex(CInt(zd.ZWRoot.Manufacturer_Prod_ID)).PadLeft(4, "0"c)


        Dim base As String = ""
        Dim ext As String = ""

        Dim AllDone As Boolean = False

        Try
            ' The Do loop runs at most once. It exists only so that Exit Do can stop at the first
            ' match; reaching the bottom marks AllDone, meaning no candidate matched.
            Do

                If zd.HSDV Is Nothing Then Exit Do

                '4 Part Image:
                ext = ".jpg"
                base = MFG & "_" & PT & "_" & PID
                If Devices_97_SetImages_DefaultImage_Util_Func(zd, base, ext) Then
                    Exit Do
                End If

                ext = ".png"
                If Devices_97_SetImages_DefaultImage_Util_Func(zd, base, ext) Then
                    Exit Do
                End If

                ext = ".gif"
                If Devices_97_SetImages_DefaultImage_Util_Func(zd, base, ext) Then
                    Exit Do
                End If

                ext = ".jpeg"
                If Devices_97_SetImages_DefaultImage_Util_Func(zd, base, ext) Then
                    Exit Do
                End If

                ext = ".bmp"
                If Devices_97_SetImages_DefaultImage_Util_Func(zd, base, ext) Then
                    Exit Do
                End If


                '3 Part Image:
                ext = ".jpg"
                base = MFG & "_" & PT
                If Devices_97_SetImages_DefaultImage_Util_Func(zd, base, ext) Then
                    Exit Do
                End If

                ext = ".png"
                If Devices_97_SetImages_DefaultImage_Util_Func(zd, base, ext) Then
                    Exit Do
                End If

                ext = ".gif"
                If Devices_97_SetImages_DefaultImage_Util_Func(zd, base, ext) Then
                    Exit Do
                End If

                ext = ".jpeg"
                If Devices_97_SetImages_DefaultImage_Util_Func(zd, base, ext) Then
                    Exit Do
                End If

                ext = ".bmp"
                If Devices_97_SetImages_DefaultImage_Util_Func(zd, base, ext) Then
                    Exit Do
                End If

                '4 Part Image:
                ext = ".jpg"
                base = MFG & "_" & PID & "_" & PT
                If Devices_97_SetImages_DefaultImage_Util_Func(zd, base, ext) Then
                    Exit Do
                End If

                ext = ".png"
                If Devices_97_SetImages_DefaultImage_Util_Func(zd, base, ext) Then
                    Exit Do
                End If

                ext = ".gif"
                If Devices_97_SetImages_DefaultImage_Util_Func(zd, base, ext) Then
                    Exit Do
                End If

                ext = ".jpeg"
                If Devices_97_SetImages_DefaultImage_Util_Func(zd, base, ext) Then
                    Exit Do
                End If

                ext = ".bmp"
                If Devices_97_SetImages_DefaultImage_Util_Func(zd, base, ext) Then
                    Exit Do
                End If

                AllDone = True
                Exit Do
            Loop

            ' Returns True when the loop was left by a successful match, and False when all 15
            ' candidates were tried without success.
            Return Not AllDone

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks for Base &amp; Ext under the html\images\Devices\Z-Wave folder of gExePath, and for a
    ''' large variant named Base_large &amp; Ext. If the normal file exists, it is set as the image
    ''' and the large file is added when present. Otherwise the large file alone is enough to return
    ''' True. The path stored on the device is relative to the html root, while File.Exists checks
    ''' the full path on disk.
    ''' </summary>
    Private Function Devices_97_SetImages_DefaultImage_Util_Func(ByRef zd As clsZWaveDevice, ByVal Base As String, ByVal Ext As String) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.HSDV Is Nothing Then Return False
        Dim ImagePath As String = ""
        Dim FullPath As String = ""
        Dim ImageSet As Boolean = False

        Try

            ImagePath = "\images\Devices\Z-Wave\" & Base & Ext
            FullPath = Util.FixPath(gExePath & "\html" & ImagePath)

            If File.Exists(FullPath) Then
                zd.HSDV.set_Image(hs, Util.FixPath(ImagePath))
                ImageSet = True
                ImagePath = "\images\Devices\Z-Wave\" & Base & "_large" & Ext
                FullPath = Util.FixPath(gExePath & "\html" & ImagePath)
                If File.Exists(FullPath) Then
                    zd.HSDV.set_ImageLarge(hs, Util.FixPath(ImagePath))
                End If
                Return ImageSet
            Else
                ' With no normal-size file, a large image on its own still counts as a match,
                ' which stops the caller's search.
                ImagePath = "\images\Devices\Z-Wave\" & Base & "_large" & Ext
                FullPath = Util.FixPath(gExePath & "\html" & ImagePath)
                If File.Exists(FullPath) Then
                    zd.HSDV.set_ImageLarge(hs, Util.FixPath(ImagePath))
                    ImageSet = True
                End If
            End If
            Return ImageSet
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Applies the product record's Poll_Interval only when the device has no rate yet, so an
    ''' existing rate is preserved. When the resulting rate is positive, PollCounter is set to 1.
    ''' Application status entries are skipped entirely.
    ''' </summary>
    Private Sub Devices_96_SetPolling_Util(ByRef zd As clsZWaveDevice, ByVal PI As ZW_ConstantsEnums.strDeviceData)
        If zd Is Nothing Then Exit Sub
        If zd.ZWData Is Nothing Then Exit Sub
        Try
            Select Case zd.ZWData.CommandClass
                Case Types.COMMAND_CLASS_APPLICATION_STATUS
                    Exit Sub
            End Select
            If zd.ZWData.PollRate = 0 Then zd.ZWData.PollRate = PI.Poll_Interval
            If zd.ZWData.PollRate > 0 Then

                zd.ZWData.PollCounter = 1

            End If
            Exit Sub
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Assigns fixed poll rates, in seconds, to thermostat entries by manufacturer and command
    ''' class. Unlike the product helper, it overwrites PollRate for each class it handles, and any
    ''' class not listed is left untouched. Each branch that sets a rate also sets PollCounter to 1.
    ''' </summary>
    Private Sub Devices_96_SetPolling_Thermostat_Util(ByRef zd As clsZWaveDevice)
        If zd Is Nothing Then Exit Sub
        If zd.ZWData Is Nothing Then Exit Sub
        Try

            Select Case zd.ZWRoot.Manufacturer_ID
                Case CInt(&H98), CInt(&H9B)
                    If zd.CHILD Then
                        ' On the IsCT100 and IsCT30 models, a child battery entry is polled every
                        ' 86400 seconds, which is once a day.
                        If Is2GigCT100(zd) Or Is2GigCT30(zd) Then
                            If zd.ZWData.CommandClass = Types.COMMAND_CLASS_BATTERY Then
                                zd.ZWData.PollRate = 86400
                                If zd.ZWData.PollRate > 0 Then
                                    zd.ZWData.PollCounter = 1
                                End If
                            End If
                        End If

                        If Is2GigCT30(zd) Then
                            Select Case zd.ZWData.CommandClass
                                ' IsCT30 mode, setpoint and fan mode entries are polled hourly
                                ' (3600 seconds), while sensor and state entries are polled every
                                ' 1800 seconds. Any other class exits without setting PollCounter.
                                Case Types.COMMAND_CLASS_THERMOSTAT_MODE, Types.COMMAND_CLASS_THERMOSTAT_SETPOINT, Types.COMMAND_CLASS_THERMOSTAT_FAN_MODE
                                    zd.ZWData.PollRate = 3600
                                Case Types.COMMAND_CLASS_SENSOR_MULTILEVEL, Types.COMMAND_CLASS_THERMOSTAT_OPERATING_STATE, Types.COMMAND_CLASS_THERMOSTAT_FAN_STATE
                                    zd.ZWData.PollRate = 1800
                                Case Else
                                    Exit Sub
                            End Select
                            If zd.ZWData.PollRate > 0 Then
                                zd.ZWData.PollCounter = 1
                            End If
                        End If
                    End If

                Case CInt(&H5B)
                    If zd.CHILD Then
                        If zd.ZWData.CommandClass = Types.COMMAND_CLASS_THERMOSTAT_FAN_STATE Then
                            ' For manufacturer &H5B, child fan state entries are polled every 600
                            ' seconds and child operating state entries every 300 seconds.
                            zd.ZWData.PollRate = 600
                            If zd.ZWData.PollRate > 0 Then
                                zd.ZWData.PollCounter = 1
                            End If
                        End If
                        If zd.ZWData.CommandClass = Types.COMMAND_CLASS_THERMOSTAT_OPERATING_STATE Then
                            zd.ZWData.PollRate = 300
                            If zd.ZWData.PollRate > 0 Then
                                zd.ZWData.PollCounter = 1
                            End If
                        End If
                    End If

                Case CInt(&H39)
                    If zd.CHILD Then

                        If zd.ZWData.CommandClass = Types.COMMAND_CLASS_THERMOSTAT_SETPOINT Then
                            zd.ZWData.PollRate = 900
                            If zd.ZWData.PollRate > 0 Then
                                zd.ZWData.PollCounter = 1
                            End If
                        End If
                    End If

                Case CInt(&H10)
                    ' Only product ID 1 with type 1 gets rates here, for example 901 seconds for
                    ' mode, which is just over 15 minutes. The rule applies to parent and child
                    ' entries alike.
                    If zd.ZWRoot.Manufacturer_Prod_ID = CInt(&H1) And zd.ZWRoot.Manufacturer_Prod_Type = CInt(&H1) Then
                        Select Case zd.ZWData.CommandClass
                            Case Types.COMMAND_CLASS_THERMOSTAT_FAN_MODE
                                zd.ZWData.PollRate = 301
                            Case Types.COMMAND_CLASS_THERMOSTAT_FAN_STATE
                                zd.ZWData.PollRate = 301
                            Case Types.COMMAND_CLASS_THERMOSTAT_MODE
                                zd.ZWData.PollRate = 901
                            Case Types.COMMAND_CLASS_THERMOSTAT_OPERATING_STATE
                                zd.ZWData.PollRate = 299
                            Case Types.COMMAND_CLASS_THERMOSTAT_SETPOINT
                                zd.ZWData.PollRate = 903
                            Case Types.COMMAND_CLASS_SENSOR_MULTILEVEL
                                zd.ZWData.PollRate = 599
                            Case Else
                                Exit Sub
                        End Select
                        If zd.ZWData.PollRate > 0 Then
                            zd.ZWData.PollCounter = 1
                        End If
                    End If

                Case CInt(&H8B)
                    ' The Or means either the type or the ID alone is enough for the match. Only
                    ' child setpoint entries are then polled, every 900 seconds.
                    If zd.ZWRoot.Manufacturer_Prod_Type = CInt(&H5452) Or zd.ZWRoot.Manufacturer_Prod_ID = CInt(&H5431) Then
                        If zd.CHILD Then
                            If zd.ZWData.CommandClass = Types.COMMAND_CLASS_THERMOSTAT_SETPOINT Then
                                zd.ZWData.PollRate = 900
                                If zd.ZWData.PollRate > 0 Then
                                    zd.ZWData.PollCounter = 1
                                End If
                            End If
                        End If
                    End If

                Case 5, 8
                    ' Manufacturers 5 and 8 share this rule, which applies to child entries only.
                    ' Parents return without any change.
                    If zd.PARENT Then
                        Exit Sub
                    End If
                    Select Case zd.ZWData.CommandClass
                        Case Types.COMMAND_CLASS_THERMOSTAT_FAN_MODE
                            zd.ZWData.PollRate = 301
                        Case Types.COMMAND_CLASS_THERMOSTAT_MODE
                            zd.ZWData.PollRate = 901
                        Case Types.COMMAND_CLASS_THERMOSTAT_OPERATING_STATE
                            zd.ZWData.PollRate = 299
                        Case Types.COMMAND_CLASS_THERMOSTAT_SETPOINT
                            zd.ZWData.PollRate = 903
                        Case Types.COMMAND_CLASS_SENSOR_MULTILEVEL
                            zd.ZWData.PollRate = 599
                        Case Else
                            Exit Sub
                    End Select
                    If zd.ZWData.PollRate > 0 Then
                        zd.ZWData.PollCounter = 1
                    End If

            End Select

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Copies the product record's image names into any empty device image slot, storing them under
    ''' the \images\Devices\Z-Wave\ path. It returns True if either slot was written. A slot that is
    ''' blank, or that contains the IMAGE-NOT-SELECTED placeholder matched without regard to case,
    ''' counts as empty, and an image that is already set is never overwritten. Returning Nothing
    ''' from a Boolean function yields False.
    ''' </summary>
    Private Function Devices_97_SetImages_Util(ByRef zd As clsZWaveDevice, ByVal PI As ZW_ConstantsEnums.strDeviceData) As Boolean

        If zd Is Nothing Then Return Nothing
        If zd.ZWData Is Nothing Then Return Nothing

        Dim ImageSet As Boolean = False


        Try
            If zd.HSDV IsNot Nothing Then
                Dim Picture As String = ""
                Picture = zd.HSDV.Image(Nothing)
                Dim PictureLarge As String = ""
                PictureLarge = zd.HSDV.ImageLarge(Nothing)
                If Picture Is Nothing Then Picture = ""
                If PictureLarge Is Nothing Then PictureLarge = ""
                If Picture.ToUpper.Contains("IMAGE-NOT-SELECTED") Then Picture = ""
                If PictureLarge.ToUpper.Contains("IMAGE-NOT-SELECTED") Then PictureLarge = ""


                ' PI is passed by value, so filling in Nothing here only guards the Trim call and
                ' has no effect on the caller's record.
                If PI.Prod_Image Is Nothing Then PI.Prod_Image = ""
                If Not String.IsNullOrEmpty(PI.Prod_Image.Trim) Then
                    If String.IsNullOrEmpty(Picture.Trim) Then
                        zd.HSDV.set_Image(hs, Util.FixPath("\images\Devices\Z-Wave\" & PI.Prod_Image.Trim))
                        ImageSet = True
                    End If
                End If
                If PI.Prod_Image_Large Is Nothing Then PI.Prod_Image_Large = ""
                If Not String.IsNullOrEmpty(PI.Prod_Image_Large.Trim) Then
                    If String.IsNullOrEmpty(PictureLarge.Trim) Then
                        zd.HSDV.set_ImageLarge(hs, Util.FixPath("\images\Devices\Z-Wave\" & PI.Prod_Image_Large.Trim))
                        ImageSet = True
                    End If
                End If
            End If
            Return ImageSet
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class

End Namespace
