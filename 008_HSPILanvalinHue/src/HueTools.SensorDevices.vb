' Builds the HomeSeer devices that stand for bridge sensors: tap switches, remotes, and the
' battery, light-level, motion and temperature readings of a sensor. Each Create function takes
' the same path: it gets a new device reference, sets name, address and type string, stores
' Version, ID, BridgeSerial and uniqueid as plug extra data, sets images, saves, and then adds
' value/status pairs and, for most device kinds, graphic pairs keyed on the device value. The
' sensor row from the sensors table is the shared state: remote and battery creation write the new
' references back into it and commit them with AcceptChanges, and CreateRemoteDevice reads other
' rows of the same table to link the two halves of a tap. Every Create function logs any exception
' and returns 0 in place of a reference.
Imports HomeSeerAPI
Imports Newtonsoft.Json.Linq
Imports System.Net.NetworkInformation
Imports System.Web

Partial Module HueTools


    ''' <summary>
    ''' Creates a device for a tap switch whose status labels come from the TapValues enum. The
    ''' reference is returned to the caller and is not stored in TapRow. On any exception it returns
    ''' Nothing, which for an Integer result is 0, so callers can treat 0 as failure.
    ''' </summary>
    Friend Function CreateTapDevice(ByVal TapRow As HueDataSet.MySensorsTableRow) As Integer
        Try
            Dim HSRef As Integer = hs.NewDeviceRef(TapRow.name)
            Dim HSDevice As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(HSRef)
            Dim DEVICE_TYPE As String = "Hue Tap"
            Dim Value As Integer = 0
            Dim state As Boolean = False
            Dim date_value As String = ""

            Dim Description As String = DEVICE_TYPE
            Dim Name As String = TapRow.name
            ' The address joins the type and the bridge ID, so a tap with ID "12" gets the address
            ' "Hue Tap-12".
            Dim Address As String = DEVICE_TYPE & "-" & TapRow.ID
            Dim devpedx As New HomeSeerAPI.PlugExtraData.clsPlugExtraData
            InitHSDevice(HSDevice, TapRow.name, 7)
            HSDevice.Address(hs) = Address
            HSDevice.Device_Type_String(hs) = DEVICE_TYPE
            ' The same four keys are stored by every Create function in this file; the battery,
            ' light-level, motion and temperature devices add one more key that names their kind.
            PEDAdd(devpedx, "Version", DeviceVersion)
            PEDAdd(devpedx, "ID", TapRow.ID)
            PEDAdd(devpedx, "BridgeSerial", TapRow.BridgeSerial)
            PEDAdd(devpedx, "uniqueid", TapRow.uniqueid)

            HSDevice.PlugExtraData_Set(hs) = devpedx
            HSDevice.Image(hs) = "images/LanvalinHue/Hue_Tap.png"
            HSDevice.ImageLarge(hs) = "images/LanvalinHue/Hue_Tap_Large.png"
            hs.SaveEventsDevices()
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then
                Log("CreatePairs: for  " & HSDevice.Name(hs), LogLevel.Verbose)
            End If


            ' GetValues returns one entry per TapValues member, and each becomes a single-value
            ' status pair labelled by ButtonString under "Philips", so the device can show a text
            ' for each button event value.
            Dim Tapbuttons As Array = [Enum].GetValues(GetType(LanvalinEnums.TapValues))

            Dim newpair As VSVGPairs.VSPair
            For Each button As Integer In Tapbuttons
                newpair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                newpair.PairType = VSVGPairs.VSVGPairType.SingleValue
                newpair.Value = button
                newpair.Status = ButtonString(button, "Philips")

                hs.DeviceVSP_AddPair(HSRef, newpair)
            Next

            ' The starting value comes from the last button event the bridge reported; when the
            ' row has no sensor state, no value is set here.
            If TapRow.sensorstate IsNot Nothing Then
                hs.SetDeviceValueByRef(HSDevice.Ref(hs), TapRow.sensorstate.buttonevent, True)
            End If


            Return HSRef


        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Creates a device for a remote or for one half of a tap, builds its status pairs, and links
    ''' it to related devices as parent or child. It returns the new reference, or 0 (Nothing for an
    ''' Integer) if anything throws.
    ''' </summary>
    Friend Function CreateRemoteDevice(ByVal Sensorrow As HueDataSet.MySensorsTableRow) As Integer
        Try
            Dim HSRef As Integer = hs.NewDeviceRef(Sensorrow.name)
            Dim HSDevice As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(HSRef)
            Dim DEVICE_TYPE As String = ""
            Dim Value As Integer = 0
            Dim state As Boolean = False
            Dim date_value As String = ""

            ' The name, address and type string come from the common name of the related sensor
            ' type row, not from the sensor's own name. The device itself is still initialised
            ' with Sensorrow.name.
            Dim Description As String = Sensorrow.SensorTypesTableRow.commonname & " "
            Dim Name As String = Description
            Dim Address As String = Description & "-" & Sensorrow.ID
            Dim devpedx As New HomeSeerAPI.PlugExtraData.clsPlugExtraData
            InitHSDevice(HSDevice, Sensorrow.name, 7)
            HSDevice.Address(hs) = Address
            HSDevice.Device_Type_String(hs) = Description
            PEDAdd(devpedx, "Version", DeviceVersion)
            PEDAdd(devpedx, "ID", Sensorrow.ID)
            PEDAdd(devpedx, "BridgeSerial", Sensorrow.BridgeSerial)
            PEDAdd(devpedx, "uniqueid", Sensorrow.uniqueid)


            HSDevice.PlugExtraData_Set(hs) = devpedx

            ' Model ids map to image names by replacing spaces with underscores, e.g. "TRADFRI
            ' remote control" becomes "images/LanvalinHue/TRADFRI_remote_control.png".
            HSDevice.Image(hs) = "images/LanvalinHue/" & Sensorrow.modelid.Replace(" ", "_") & ".png"
            HSDevice.ImageLarge(hs) = "images/LanvalinHue/" & Sensorrow.modelid.Replace(" ", "_") & "_large.png"


            hs.SaveEventsDevices()
            Log("CreatePairs: for  " & HSDevice.Name(hs), LogLevel.Debug)
            ' The reference has to be in the row before CreatePairsRemote runs, because that
            ' routine clears and adds pairs by Sensorrow.ref. Later in this function,
            ' SetParentChild calls also read Sensorrow.ref.
            Sensorrow.ref = HSRef
            Sensorrow.AcceptChanges()


            ' Clears any existing pairs and adds the pairs for this model, using the reference
            ' just stored.
            CreatePairsRemote(Sensorrow)

            ' The starting value is the last button event, taken only when the row carries a
            ' sensor state.
            If Sensorrow.sensorstate IsNot Nothing Then
                hs.SetDeviceValueByRef(HSDevice.Ref(hs), Sensorrow.sensorstate.buttonevent, True)
            End If

            'find and set parent-child for Tap sensor
            If Sensorrow.uniqueid.Contains("-03-000c") Then
                ' A row whose uniqueid contains "-03-000c" looks for its partner row, whose
                ' uniqueid is the same except for "-02-0012". If that partner already has a
                ' device, the partner's device becomes this device's parent.
                Dim parentref As Integer = 0
                ' The filter is built by text, so a row with uniqueid "X-03-000c" finds the row
                ' with uniqueid exactly "X-02-0012".
                Dim Tap02 As HueDataSet.MySensorsTableRow() = LanvalinProperties.MySensorsTable.Select("uniqueid='" & Sensorrow.uniqueid.Replace("-03-000c", "-02-0012") & "'")
                ' A ref of 0 means the partner has no device yet. In that case no link is made
                ' here, and the partner's own creation makes the link. Either creation order
                ' therefore ends with the same parent and child.
                If Tap02 IsNot Nothing AndAlso Tap02.Length > 0 AndAlso Tap02(0).ref <> 0 Then
                    parentref = Tap02(0).ref
                    SetParentChild(parentref, Sensorrow.ref)
                End If
            Else
                Dim BatRef As Integer = 0
                ' The null-conditional makes the test Nothing when sensorconfig itself is Nothing,
                ' so no battery device is created for a row without config. Otherwise the battery
                ' device becomes a child of this remote.
                If Sensorrow.sensorconfig?.battery IsNot Nothing Then
                    BatRef = CreateSensorBatteryDevice(Sensorrow)
                    SetParentChild(HSRef, BatRef)
                    Sensorrow.batteryref = BatRef
                End If

                'Add reference from remote to tap cause tap gets deleted
                If Sensorrow.uniqueid.Contains("-02-0012") Then
                    ' This is the mirror of the lookup above: a "-02-0012" row finds its
                    ' "-03-000c" partner and, if that partner already has a device, makes it a
                    ' child of this device.
                    Dim Tap03 As HueDataSet.MySensorsTableRow() = LanvalinProperties.MySensorsTable.Select("uniqueid='" & Sensorrow.uniqueid.Replace("-02-0012", "-03-000c") & "'")
                    If Tap03 IsNot Nothing AndAlso Tap03.Length > 0 AndAlso Tap03(0).ref <> 0 Then
                        ' BatRef is reused here to hold the partner's device reference; it has
                        ' nothing to do with the battery.
                        BatRef = Tap03(0).ref
                        SetParentChild(Sensorrow.ref, BatRef)
                    End If
                End If

            End If


            ' Commits the ref and batteryref values written above, so the row no longer shows them
            ' as pending changes.
            Sensorrow.AcceptChanges()
            Return HSRef

        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds the status pairs of a remote's device from an enum chosen by exact model id. Each
    ''' enum member becomes one labelled button value. Unknown models get one catch-all range, and
    ''' the cube also gets a rotation range.
    ''' </summary>
    Friend Sub CreatePairsRemote(ByVal Sensorrow As HueDataSet.MySensorsTableRow)
        Dim newpair As VSVGPairs.VSPair
        Dim pairs As Array
        Dim Manufacturer As String = ""
        ' Clearing first means a repeat call replaces the pairs instead of adding duplicates of
        ' them.
        hs.DeviceVSP_ClearAll(Sensorrow.ref, True)

        Select Case Sensorrow.modelid
            Case "TRADFRI remote control"
                pairs = [Enum].GetValues(GetType(LanvalinEnums.RemoteIKEA))
                Manufacturer = "IKEA"
            Case "TRADFRI wireless dimmer"
                pairs = [Enum].GetValues(GetType(LanvalinEnums.RemoteIKEADimmer))
                Manufacturer = "IKEA"
            Case "RWL021"
                pairs = [Enum].GetValues(GetType(LanvalinEnums.RemotePhilips))
                Manufacturer = "Philips"
            Case "lumi.sensor_cube"
                pairs = [Enum].GetValues(GetType(LanvalinEnums.RemoteLUMICube))
                Manufacturer = "LUMI.CUBE"
            Case Else
                Log("Unknown model remote sensor found: " & Sensorrow.name & " model " & Sensorrow.modelid & " from manufacturer " & Sensorrow.manufacturer, LogLevel.Warning)
                ' For an unknown model an enum array is still assigned, but the "Unknown"
                ' manufacturer sends control to the range branch below, so this array is never
                ' read.
                pairs = [Enum].GetValues(GetType(LanvalinEnums.RemotePhilips))
                Manufacturer = "Unknown"
        End Select

        If Manufacturer <> "Unknown" Then
            ' Each enum value becomes a single-value pair, labelled by ButtonString with the
            ' manufacturer chosen above.
            For Each T As Integer In pairs
                newpair = New VSVGPairs.VSPair(ePairStatusControl.Status)
                newpair.PairType = VSVGPairs.VSVGPairType.SingleValue
                newpair.Value = T
                newpair.Status = ButtonString(T, Manufacturer)

                hs.DeviceVSP_AddPair(Sensorrow.ref, newpair)
            Next
        Else
            'just add a range pair for unknown remote
            newpair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {
                .PairType = VSVGPairs.VSVGPairType.Range,
                .RangeStart = Integer.MinValue,
                .RangeEnd = 2147483648.0
            }
            ' This one range pair has no status text and covers the whole integer range, so any
            ' button value an unknown remote reports still matches a pair.
            hs.DeviceVSP_AddPair(Sensorrow.ref, newpair)
        End If

        'add special pair for lumi.cube
        If Manufacturer = "LUMI.CUBE" Then
            ' The rotation range sits beside the button pairs. For example, a value of 450 falls
            ' in -36000 to 36000 and shows with the prefix "Rotation " and the suffix "° ".
            newpair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {
                .PairType = VSVGPairs.VSVGPairType.Range,
                .RangeStart = -36000,
                .RangeEnd = 36000,
                .Status = "Rotation",
                .RangeStatusPrefix = "Rotation ",
                .RangeStatusSuffix = "° "
            }
            hs.DeviceVSP_AddPair(Sensorrow.ref, newpair)
        End If

    End Sub

    ''' <summary>
    ''' Creates a percentage device for a sensor's battery, with graphics in four bands. Because the
    ''' row is passed ByRef, the new reference is written into Sensorrow.batteryref and committed
    ''' here. It returns the reference, or 0 on any exception.
    ''' </summary>
    Friend Function CreateSensorBatteryDevice(ByRef Sensorrow As HueDataSet.MySensorsTableRow) As Integer
        Try
            ' The name is the sensor name prefixed with "Battery ", and the address is
            ' "SensorBattery-" plus the ID, so sensor ID "7" gives "SensorBattery-7".
            Dim DEVICE_NAME As String = "Battery " & Sensorrow.name
            Dim HSRef As Integer = hs.NewDeviceRef(DEVICE_NAME)
            Dim HSDevice As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(HSRef)
            Dim DEVICE_TYPE As String = ""
            Dim Value As Integer = 0
            Dim state As Boolean = False
            Dim date_value As String = ""

            Dim Description As String = "SensorBattery"
            Dim Name As String = DEVICE_NAME
            Dim Address As String = Description & "-" & Sensorrow.ID
            Dim devpedx As New HomeSeerAPI.PlugExtraData.clsPlugExtraData
            InitHSDevice(HSDevice, DEVICE_NAME, 10)
            HSDevice.Address(hs) = Address
            HSDevice.Device_Type_String(hs) = Description
            PEDAdd(devpedx, "Version", DeviceVersion)
            PEDAdd(devpedx, "ID", Sensorrow.ID)
            PEDAdd(devpedx, "BridgeSerial", Sensorrow.BridgeSerial)
            PEDAdd(devpedx, "SensorBattery", True)
            PEDAdd(devpedx, "uniqueid", Sensorrow.uniqueid)

            HSDevice.PlugExtraData_Set(hs) = devpedx
            HSDevice.Image(hs) = "images/HomeSeer/status/battery_100.png"
            HSDevice.ImageLarge(hs) = "images/HomeSeer/status/battery_100.png"
            hs.SaveEventsDevices()

            ' A single range pair covers 0 to 100, so any battery level shows as the number
            ' followed by "%".
            Dim newpair As New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.Range, .RangeStart = 0, .RangeEnd = 100, .RangeStatusSuffix = "%"}
            hs.DeviceVSP_AddPair(HSRef, newpair)

            ' The graphic bands are 0-25, 26-50, 51-75 and 76-100, and they do not overlap. A
            ' level of 60 falls in 51-75 and shows battery_75.png.
            Dim newgraph As New VSVGPairs.VGPair
            newgraph.PairType = VSVGPairs.VSVGPairType.Range
            newgraph.RangeStart = 0
            newgraph.RangeEnd = 25
            newgraph.Graphic = "/images/HomeSeer/status/batteryislow.png"
            hs.DeviceVGP_AddPair(HSRef, newgraph)
            newgraph = Nothing

            newgraph = New VSVGPairs.VGPair
            newgraph.PairType = VSVGPairs.VSVGPairType.Range
            newgraph.RangeStart = 26
            newgraph.RangeEnd = 50
            newgraph.Graphic = "/images/HomeSeer/status/battery_50.png"
            hs.DeviceVGP_AddPair(HSRef, newgraph)
            newgraph = Nothing

            newgraph = New VSVGPairs.VGPair
            newgraph.PairType = VSVGPairs.VSVGPairType.Range
            newgraph.RangeStart = 51
            newgraph.RangeEnd = 75
            newgraph.Graphic = "/images/HomeSeer/status/battery_75.png"
            hs.DeviceVGP_AddPair(HSRef, newgraph)
            newgraph = Nothing
            newpair = New VSVGPairs.VSPair(ePairStatusControl.Status)

            newgraph = New VSVGPairs.VGPair
            newgraph.PairType = VSVGPairs.VSVGPairType.Range
            newgraph.RangeStart = 76
            newgraph.RangeEnd = 100
            newgraph.Graphic = "/images/HomeSeer/status/battery_100.png"
            hs.DeviceVGP_AddPair(HSRef, newgraph)
            newgraph = Nothing


            ' The starting value is the battery level from the sensor config, set only when the
            ' row has a config object.
            If Sensorrow.sensorconfig IsNot Nothing Then
                hs.SetDeviceValueByRef(HSDevice.Ref(hs), Sensorrow.sensorconfig.battery, True)
            End If

            Log("Battery device created for sensor " & Sensorrow.name, LogLevel.Normal)
            Sensorrow.batteryref = HSRef
            Sensorrow.AcceptChanges()
            Return HSRef

        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Creates a light-level device for a sensor, with its image named after the model id. Its
    ''' pairs come from CreatePairLightLevel. The reference is not written back into the row here.
    ''' It returns the reference, or 0 on any exception.
    ''' </summary>
    Friend Function CreateSensorLightLevelDevice(ByRef Sensorrow As HueDataSet.MySensorsTableRow) As Integer
        Try
            Dim DEVICE_NAME As String = Sensorrow.name
            Dim HSRef As Integer = hs.NewDeviceRef(DEVICE_NAME)
            Dim HSDevice As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(HSRef)
            Dim DEVICE_TYPE As String = ""
            Dim Value As Integer = 0
            Dim state As Boolean = False
            Dim date_value As String = ""

            Dim Description As String = "SensorLightLevel"
            Dim Name As String = DEVICE_NAME
            Dim Address As String = Description & "-" & Sensorrow.ID
            Dim devpedx As New HomeSeerAPI.PlugExtraData.clsPlugExtraData
            InitHSDevice(HSDevice, DEVICE_NAME, 7)
            HSDevice.Address(hs) = Address
            HSDevice.Device_Type_String(hs) = Description
            PEDAdd(devpedx, "Version", DeviceVersion)
            PEDAdd(devpedx, "ID", Sensorrow.ID)
            PEDAdd(devpedx, "BridgeSerial", Sensorrow.BridgeSerial)
            PEDAdd(devpedx, "SensorLightLevel", True)
            PEDAdd(devpedx, "uniqueid", Sensorrow.uniqueid)


            HSDevice.PlugExtraData_Set(hs) = devpedx
            HSDevice.Image(hs) = "images/HomeSeer/status/" & Sensorrow.modelid.Replace(" ", "_") & ".png"
            HSDevice.ImageLarge(hs) = "images/HomeSeer/status/" & Sensorrow.modelid.Replace(" ", "_") & "_large.png"

            hs.SaveEventsDevices()
            ' Status and graphic pairs are added only after the device has been saved and has its
            ' reference.
            CreatePairLightLevel(HSRef)
            Log("Lightlevel device created for sensor " & Sensorrow.name, LogLevel.Normal)
            Return HSRef
        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Adds one status range and nine graphic bands to a light-level device. The band limits depend
    ''' on LightLevelLux, so that one scale serves lux values and the other serves the sensor's raw
    ''' values. The flag is read on every call, so the pairs match the setting in force when the
    ''' device is built.
    ''' </summary>
    Friend Sub CreatePairLightLevel(ByVal ref As Integer)

        Dim newpair As New VSVGPairs.VSPair(ePairStatusControl.Status)
        newpair.PairType = VSVGPairs.VSVGPairType.Range
        newpair.RangeStart = 0
        newpair.RangeEnd = 51000
        ' Both scales share one status range, 0 to 51000. Only the suffix changes: " Lux" when the
        ' lux setting is on, and nothing otherwise.
        newpair.RangeStatusSuffix = If(LanvalinProperties.LightLevelLux = True, " Lux", "")
        hs.DeviceVSP_AddPair(ref, newpair)
        Dim newgraph As New VSVGPairs.VGPair
        newgraph.PairType = VSVGPairs.VSVGPairType.Range
        newgraph.RangeStart = 0
        ' The first band is 0-2 in lux mode or 0-2999 in raw mode. Each later band starts one
        ' above the end of the band before it, so the bands have no gaps.
        newgraph.RangeEnd = If(LanvalinProperties.LightLevelLux = True, 2, 2999)
        newgraph.Graphic = "/images/HomeSeer/status/luminance-00.png"
        hs.DeviceVGP_AddPair(ref, newgraph)

        newgraph = New VSVGPairs.VGPair
        newgraph.PairType = VSVGPairs.VSVGPairType.Range
        ' For example, a raw value of 4000 falls in 3000-4999 and shows luminance-6-25.png, while
        ' in lux mode a value of 15 falls in 11-22 and shows luminance-31-25.png.
        newgraph.RangeStart = If(LanvalinProperties.LightLevelLux = True, 3, 3000)
        newgraph.RangeEnd = If(LanvalinProperties.LightLevelLux = True, 6, 4999)
        newgraph.Graphic = "/images/HomeSeer/status/luminance-6-25.png"
        hs.DeviceVGP_AddPair(ref, newgraph)

        newgraph = New VSVGPairs.VGPair
        newgraph.PairType = VSVGPairs.VSVGPairType.Range
        newgraph.RangeStart = If(LanvalinProperties.LightLevelLux = True, 7, 5000)
        newgraph.RangeEnd = If(LanvalinProperties.LightLevelLux = True, 10, 8999)
        newgraph.Graphic = "/images/HomeSeer/status/luminance-25.png"
        hs.DeviceVGP_AddPair(ref, newgraph)

        newgraph = New VSVGPairs.VGPair
        newgraph.PairType = VSVGPairs.VSVGPairType.Range
        newgraph.RangeStart = If(LanvalinProperties.LightLevelLux = True, 11, 9000)
        newgraph.RangeEnd = If(LanvalinProperties.LightLevelLux = True, 22, 13999)
        newgraph.Graphic = "/images/HomeSeer/status/luminance-31-25.png"
        hs.DeviceVGP_AddPair(ref, newgraph)

        newgraph = New VSVGPairs.VGPair
        newgraph.PairType = VSVGPairs.VSVGPairType.Range
        newgraph.RangeStart = If(LanvalinProperties.LightLevelLux = True, 23, 14000)
        newgraph.RangeEnd = If(LanvalinProperties.LightLevelLux = True, 55, 19999)
        newgraph.Graphic = "/images/HomeSeer/status/luminance-50.png"
        hs.DeviceVGP_AddPair(ref, newgraph)

        newgraph = New VSVGPairs.VGPair
        newgraph.PairType = VSVGPairs.VSVGPairType.Range
        newgraph.RangeStart = If(LanvalinProperties.LightLevelLux = True, 56, 20000)
        newgraph.RangeEnd = If(LanvalinProperties.LightLevelLux = True, 110, 24999)
        newgraph.Graphic = "/images/HomeSeer/status/luminance-68-75.png"
        hs.DeviceVGP_AddPair(ref, newgraph)

        newgraph = New VSVGPairs.VGPair
        newgraph.PairType = VSVGPairs.VSVGPairType.Range
        newgraph.RangeStart = If(LanvalinProperties.LightLevelLux = True, 111, 25000)
        newgraph.RangeEnd = If(LanvalinProperties.LightLevelLux = True, 190, 26999)
        newgraph.Graphic = "/images/HomeSeer/status/luminance-75.png"
        hs.DeviceVGP_AddPair(ref, newgraph)

        newgraph = New VSVGPairs.VGPair
        newgraph.PairType = VSVGPairs.VSVGPairType.Range
        newgraph.RangeStart = If(LanvalinProperties.LightLevelLux = True, 191, 27000)
        newgraph.RangeEnd = If(LanvalinProperties.LightLevelLux = True, 700, 32999)
        newgraph.Graphic = "/images/HomeSeer/status/luminance-81-25.png"
        hs.DeviceVGP_AddPair(ref, newgraph)

        newgraph = New VSVGPairs.VGPair
        newgraph.PairType = VSVGPairs.VSVGPairType.Range
        newgraph.RangeStart = If(LanvalinProperties.LightLevelLux = True, 701, 33000)
        ' The last band ends at 51000 in both modes, matching the end of the status range. It
        ' therefore covers everything from 701 lux, or from raw 33000, upward.
        newgraph.RangeEnd = 51000
        newgraph.Graphic = "/images/HomeSeer/status/luminance-100.png"
        hs.DeviceVGP_AddPair(ref, newgraph)

    End Sub

    ''' <summary>
    ''' Creates a motion device whose value is 0 for no motion, 100 for motion and -1 for
    ''' unreachable, each with its own label and graphic. It returns the reference, or 0 on any
    ''' exception.
    ''' </summary>
    Friend Function CreateSensorMotionDevice(ByRef Sensorrow As HueDataSet.MySensorsTableRow) As Integer
        Try
            Dim DEVICE_NAME As String = Sensorrow.name
            Dim HSRef As Integer = hs.NewDeviceRef(DEVICE_NAME)
            Dim HSDevice As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(HSRef)
            Dim DEVICE_TYPE As String = ""
            Dim Value As Integer = 0
            Dim state As Boolean = False
            Dim date_value As String = ""

            Dim Description As String = "SensorMotion"
            Dim Name As String = DEVICE_NAME
            Dim Address As String = Description & "-" & Sensorrow.ID
            Dim devpedx As New HomeSeerAPI.PlugExtraData.clsPlugExtraData
            InitHSDevice(HSDevice, DEVICE_NAME, 7)
            HSDevice.Address(hs) = Address
            HSDevice.Device_Type_String(hs) = Description
            PEDAdd(devpedx, "Version", DeviceVersion)
            PEDAdd(devpedx, "ID", Sensorrow.ID)
            PEDAdd(devpedx, "BridgeSerial", Sensorrow.BridgeSerial)
            PEDAdd(devpedx, "SensorMotion", True)
            PEDAdd(devpedx, "uniqueid", Sensorrow.uniqueid)

            HSDevice.PlugExtraData_Set(hs) = devpedx
            HSDevice.Image(hs) = "images/HomeSeer/status/" & Sensorrow.modelid.Replace(" ", "_") & ".png"
            ' The large image comes from the plugin's own image folder, while the normal image
            ' comes from the status folder; both are named from the model id with spaces replaced
            ' by underscores.
            HSDevice.ImageLarge(hs) = "images/LanvalinHue/" & Sensorrow.modelid.Replace(" ", "_") & "_large.png"

            hs.SaveEventsDevices()

            ' These three values are the only states that carry a text label; any other value
            ' matches no status pair.
            Dim newpair As New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue, .Value = 0, .Status = "No Motion"}
            hs.DeviceVSP_AddPair(HSRef, newpair)
            newpair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue, .Value = 100, .Status = "Motion"}
            hs.DeviceVSP_AddPair(HSRef, newpair)
            newpair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue, .Value = -1, .Status = "Unreachable"}
            hs.DeviceVSP_AddPair(HSRef, newpair)

            ' The graphics are single-value pairs keyed on Set_Value, so they line up with the
            ' status values 0, 100 and -1 above.
            Dim newgraph As New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.SingleValue, .Set_Value = 0, .Graphic = "images/HomeSeer/status/nomotion.png"}
            hs.DeviceVGP_AddPair(HSRef, newgraph)
            newgraph = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.SingleValue, .Set_Value = 0, .Graphic = "images/HomeSeer/status/" & Sensorrow.modelid.Replace(" ", "_") & "_unreachable.png"}
            hs.DeviceVGP_AddPair(HSRef, newgraph)
            newgraph = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.SingleValue, .Set_Value = 100, .Graphic = "images/HomeSeer/status/motion.gif"}
            hs.DeviceVGP_AddPair(HSRef, newgraph)
            newgraph = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.SingleValue, .Set_Value = -1, .Graphic = "images/LanvalinHue/Motion_unreachable.png"}
            hs.DeviceVGP_AddPair(HSRef, newgraph)

            Log("Motion device created for sensor " & Sensorrow.name, LogLevel.Normal)
            Return HSRef
        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Creates a temperature device with one range pair whose unit follows the temperature-scale
    ''' setting at creation time. It returns the reference, or 0 on any exception.
    ''' </summary>
    Friend Function CreateSensorTemperatureDevice(ByRef Sensorrow As HueDataSet.MySensorsTableRow) As Integer
        Try
            Dim DEVICE_NAME As String = Sensorrow.name
            Dim HSRef As Integer = hs.NewDeviceRef(DEVICE_NAME)
            Dim HSDevice As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(HSRef)
            Dim DEVICE_TYPE As String = ""
            Dim Value As Integer = 0
            Dim state As Boolean = False
            Dim date_value As String = ""

            Dim Description As String = "SensorTemperature"
            Dim Name As String = DEVICE_NAME
            Dim Address As String = Description & "-" & Sensorrow.ID
            Dim devpedx As New HomeSeerAPI.PlugExtraData.clsPlugExtraData
            InitHSDevice(HSDevice, DEVICE_NAME, 7)
            HSDevice.Address(hs) = Address
            HSDevice.Device_Type_String(hs) = Description
            PEDAdd(devpedx, "Version", DeviceVersion)
            PEDAdd(devpedx, "ID", Sensorrow.ID)
            PEDAdd(devpedx, "BridgeSerial", Sensorrow.BridgeSerial)
            PEDAdd(devpedx, "SensorTemperature", True)
            PEDAdd(devpedx, "uniqueid", Sensorrow.uniqueid)


            HSDevice.PlugExtraData_Set(hs) = devpedx
            HSDevice.Image(hs) = "images/HomeSeer/status/" & Sensorrow.modelid.Replace(" ", "_") & ".png"

            HSDevice.ImageLarge(hs) = "images/HomeSeer/status/" & Sensorrow.modelid.Replace(" ", "_") & "_large.png"

            hs.SaveEventsDevices()
            ' Values from 0 to 110 show with two decimals and "°F" or "°C". For example, 21.5
            ' shows as 21.50°C when TemperatureScaleF is off.
            Dim newpair As New VSVGPairs.VSPair(ePairStatusControl.Status) With {
                .PairType = VSVGPairs.VSVGPairType.Range,
                .RangeStart = 0,
                .RangeEnd = 110,
                .RangeStatusSuffix = "°" & If(LanvalinProperties.TemperatureScaleF = True, "F", "C"),
                .RangeStatusDecimals = 2
            }
            hs.DeviceVSP_AddPair(HSRef, newpair)

            Log("Temperature device created for sensor " & Sensorrow.name, LogLevel.Normal)
            Return HSRef
        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
        End Try
        Return Nothing
    End Function

End Module
