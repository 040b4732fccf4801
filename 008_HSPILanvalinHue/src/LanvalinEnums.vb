' Gathers the named codes the plug-in shares: numeric enums for bridge and light states, button
' event codes of several remotes, API device subtypes and JSON error numbers, plus string
' constants for group, sensor, light and manufacturer type names and a list of room names. Nothing
' here holds state. The one method, GetDescription, turns an enum value into text by reading the
' DescriptionAttribute on the matching field, which is how the error codes below yield their
' readable messages.
Imports System.ComponentModel

Module LanvalinEnums

    ''' <summary>
    ''' Enum to show the differnt Bridge Values
    ''' Unreachable = -1
    ''' Available = 255
    ''' </summary>
    Friend Enum BridgeValues
        Unreachable = -1
        Available = 255
    End Enum

    ''' <summary>
    ''' Enumeration
    ''' </summary>
    Friend Enum LightsValues
        Unreachable = -1
        Off = 0
        [On] = 255
        ''' <summary>
        ''' Some members share a value (Alert and Dim_Up are both 256, Dim_Down and Colourloop are
        ''' both 257), so a comparison against either name matches the same number, and the language
        ''' does not fix which of the pair ToString returns for 256 or 257.
        ''' </summary>
        Alert = 256
        Dim_Up = 256
        Dim_Down = 257
        Colourloop = 257
    End Enum

    ''' <summary>
    ''' Enumeration
    ''' </summary>
    Friend Enum TapValues
        Button1 = 34
        Button2 = 16
        Button3 = 17
        Button4 = 18
    End Enum

    ''' <summary>
    ''' Enumeration from the API
    ''' </summary>
    Friend Enum RemotePhilips
        ''' <summary>
        ''' Each code is button times 1000 plus event: On, Up, Down and Off put 1 to 4 in the
        ''' thousands digit, and INITIAL, HOLD, SHORT and RELEASE put 0 to 3 in the units, so
        ''' UP_SHORT is 2 * 1000 + 2 = 2002.
        ''' </summary>
        ON_INITIAL = 1000
        ON_HOLD = 1001
        ON_SHORT = 1002
        ON_RELEASE = 1003

        UP_INITIAL = 2000
        UP_HOLD = 2001
        UP_SHORT = 2002
        UP_RELEASE = 2003

        DOWN_INITIAL = 3000
        DOWN_HOLD = 3001
        DOWN_SHORT = 3002
        DOWN_RELEASE = 3003

        OFF_INITIAL = 4000
        OFF_HOLD = 4001
        OFF_SHORT = 4002
        OFF_RELEASE = 4003
    End Enum

    ''' <summary>
    ''' Enumeration from the API
    ''' </summary>
    Friend Enum RemoteIKEA
        ''' <summary>
        ''' The thousands-per-button layout matches RemotePhilips, but the units digit differs: 2
        ''' marks INITIAL, 1 marks HOLD and 3 marks RELEASE, so NEXT_HOLD is 5001, and ON_OFF has
        ''' only the single code 1002.
        ''' </summary>
        ON_OFF = 1002

        UP_INITIAL = 2002
        UP_HOLD = 2001
        UP_RELEASE = 2003

        DOWN_INITIAL = 3002
        DOWN_HOLD = 3001
        DOWN_RELEASE = 3003

        PREVIOUS_INITIAL = 4002
        PREVIOUS_HOLD = 4001
        PREVIOUS_RELEASE = 4003

        NEXT_INITIAL = 5002
        NEXT_HOLD = 5001
        NEXT_RELEASE = 5003
    End Enum


    ''' <summary>
    ''' Enumeration from the API
    ''' </summary>
    Friend Enum RemoteIKEADimmer
        ''' <summary>
        ''' These values follow no single formula: OFF, DOWN and DOWN_RELEASED sit in the 1000
        ''' block, and UP and UP_RELEASED sit in the 2000 block.
        ''' </summary>
        OFF = 1000
        DOWN = 1001
        DOWN_RELEASED = 1003
        UP = 2001
        UP_RELEASED = 2003
    End Enum

    ''' <summary>
    ''' Enumeration from the API
    ''' </summary>
    Friend Enum RemoteLUMICube
        ''' <summary>
        ''' The thousands digit is the first number in each name and the units digit the second:
        ''' PUSH_n is n * 1000, DOUBLE_n is n * 1000 + n, and FLIP_a_b is a * 1000 + b, so FLIP_3_5
        ''' is 3005; SHAKE and WAKEUP use the 7000 block.
        ''' </summary>
        PUSH_1 = 1000
        PUSH_2 = 2000
        PUSH_3 = 3000
        PUSH_4 = 4000
        PUSH_5 = 5000
        PUSH_6 = 6000
        DOUBLE_1 = 1001
        DOUBLE_2 = 2002
        DOUBLE_3 = 3003
        DOUBLE_4 = 4004
        DOUBLE_5 = 5005
        DOUBLE_6 = 6006
        FLIP_1_2 = 1002
        FLIP_1_3 = 1003
        FLIP_1_4 = 1004
        FLIP_1_5 = 1005
        FLIP_1_6 = 1006
        FLIP_2_1 = 2001
        FLIP_2_3 = 2003
        FLIP_2_4 = 2004
        FLIP_2_5 = 2005
        FLIP_2_6 = 2006
        FLIP_3_1 = 3001
        FLIP_3_2 = 3002
        FLIP_3_4 = 3004
        FLIP_3_5 = 3005
        FLIP_3_6 = 3006
        FLIP_4_1 = 4001
        FLIP_4_2 = 4002
        FLIP_4_3 = 4003
        FLIP_4_5 = 4005
        FLIP_4_6 = 4006
        FLIP_5_1 = 5001
        FLIP_5_2 = 5002
        FLIP_5_3 = 5003
        FLIP_5_4 = 5004
        FLIP_5_6 = 5006
        FLIP_6_1 = 6001
        FLIP_6_2 = 6002
        FLIP_6_3 = 6003
        FLIP_6_4 = 6004
        FLIP_6_5 = 6005
        SHAKE = 7007
        WAKEUP = 7000
    End Enum

    ''' <summary>
    ''' Types of API Calls for group
    ''' </summary>
    Friend Enum ApiSubTypes
        ''' <summary>
        ''' Members without an explicit value count up from Bridge = 0, giving Light 1, Group 2,
        ''' LightBri 3 and so on to Other 10 and Remote 11; the names after Remote are aliases that
        ''' reuse an earlier value rather than adding new numbers.
        ''' </summary>
        Bridge
        Light
        Group
        LightBri
        LightHue
        LightSat
        LightCT
        Sensor
        Rule
        Scene
        Other
        Remote
        BridgeSwitch = Bridge
        LightBrightness = LightBri
        Brightness = LightBri
        Hue = LightHue
        Sat = LightSat
        CT = LightCT
        OtherDeviceTypes = Other
    End Enum

    ''' <summary>
    ''' Device subtypes of the plug-in's own devices, numbered past ApiSubTypes.
    ''' </summary>
    Friend Enum ApiClassTypes
        ''' <summary>
        ''' Twelve is one past Remote (11), so this subtype stays apart from every ApiSubTypes
        ''' value; a new non-alias member added to ApiSubTypes after Remote would take 12 and
        ''' overlap it.
        ''' </summary>
        BridgeUpdate = 12
    End Enum

    Friend Enum DAC
        NOT_KNOWN
        ADDED
        DELETED
        CHANGED
    End Enum

    ''' <summary>
    ''' Enum types for groups
    ''' </summary>
    Public Structure GroupType
        Const LightGroup = "Lightgroup"
        Const LightSource = "LightSource"
        Const Luminaire = "Luminaire"
        Const Room = "Room"
    End Structure

    ''' <summary>
    ''' Nineteen room names, with "Other" last; as a Friend field that is not ReadOnly, its entries
    ''' can be replaced by any code in the assembly.
    ''' </summary>
    Friend GroupRooms() As String = {
        "Living room",
        "Kitchen",
        "Dining",
        "Bedroom",
        "Kids bedroom",
        "Bathroom",
        "Nursery",
        "Recreation",
        "Office",
        "Gym",
        "Hallway",
        "Toilet",
        "Front door",
        "Garage",
        "Terrace",
        "Garden",
        "Driveway",
        "Carport",
        "Other"
    }

    Public Structure EnumSensorTypes
        Const Tap = "ZGPSwitch"
        Const DimmerSwitch = "ZLLSwitch"
        Const DimmerDeconzSwitch = "ZHASwitch"
        Const MotionSensor = "ZLLPresence"
        Const TemperatureSensor = "ZLLTemperature"
        Const LightLevelSensor = "ZLLLightlevel"
    End Structure

    ''' <summary>
    '''	Enum for Lamp Types
    ''' </summary>
    Structure LightType
        Const ExtColorLight = "Extended color light"
        Const ColorLight = "Color light"
        Const DimmableLight = "Dimmable light"
        Const ColorTemperatureLight = "Color temperature light"
        Const OnOffOnly = "On/Off plug-in unit"
        Const OnOffOnly2 = "On/Off output"
        Const Unknown = "Unknown"
    End Structure
    ''' <summary>
    ''' Enumeration for Manufacturers
    ''' </summary>
    Structure BridgeManufacturer
        Const Philips = "Royal Philips Electronics"
        Const deCONZ = "dresden elektronik"
    End Structure

    ''' <summary>
    ''' Error codes
    ''' </summary>
    Friend Enum JSONErrorCode
        ''' <summary>
        ''' Several names share one number: UnAuthorizedUser and Unauthorised are both 1, and
        ''' UnavailableResource and ResourceNotavailable are both 3. GetDescription finds the field
        ''' by the name ToString returns, and only names that carry a Description attribute give
        ''' message text; any other name comes back as the name itself.
        ''' </summary>
        Success = 0
        UnAuthorizedUser = 1
        UnavailableResource = 3
        <Description("unauthorized user")>
        Unauthorised = 1

        <Description("body contains invalid JSON")>
        InvalidJSON = 2

        <Description("resource Not available")>
        ResourceNotavailable = 3

        <Description("method Not available for resource")>
        MethodNotAvailable = 4

        <Description("missing parameters in body")>
        MissingParameter = 5

        <Description("parameter Not available")>
        ParameterNotAvailable = 6

        <Description("invalid value for parameter")>
        ParameterInvalifValue = 7

        <Description("parameter Is Not modifiable")>
        ParameterNotModify = 8

        <Description("too many items in list")>
        TooManyitems = 11

        <Description("Portal connection required")>
        NoPortalConnection = 12

        <Description("link button Not pressed")>
        LinkButtonNotPressed = 101

        <Description("DHCP cannot be disabled")>
        DHCPNotDisabled = 110

        <Description("Invalid updatestate")>
        InvalidUpdateState = 111

        <Description("parameter Is Not modifiable. Device Is set to off.")>
        DeviceIsOff = 201

        <Description("group could Not be created. Group table Is full.")>
        GroupTableFull = 301

        <Description("device could Not be added to group. Device's group table is full.")>
        DeviceGroupTableFull = 302

        <Description("device could not be added to the scene. Device is unreachable.")>
        DeviceSceneUnreachable = 304

        <Description("It is not allowed to update or delete group of this type.")>
        GroupDeleteInvalid = 305

        <Description(vbTab & "Light is already used in another room.")>
        LightUsedInAnotherRoom = 306

        <Description("Scene could not be created. Scene buffer in bridge full.")>
        SceneBufferFull = 402

        <Description("Scene couldn't not be removed, because it's locked.")>
        SceneLocked = 403

        <Description("No allowed to create sensor type.")>
        SensorTypeCreationNotAllowed = 501

        <Description("Sensor list is full.")>
        SensorListFull = 502

        <Description("Rule engine full.")>
        RuleEngineFull = 601

        <Description("Condition error.")>
        CondtionError = 607

        <Description("Action error.")>
        ActionError = 608

        <Description("Unable to activate.")>
        UnableToActivate = 609

        <Description("Schedule list is full.")>
        ScheduleListFull = 701

        <Description("Schedule time-zone not valid.")>
        ScheduleTimezoneInvalid = 702

        <Description("Schedule cannot set time and local time.")>
        ScheduleSetTimeAndLocal = 703

        <Description("Cannot create schedule.")>
        ScheduleCreateSchedule = 704

        <Description("Cannot enable schedule, time is in the past.")>
        ScheduleTimePast = 705

        <Description("Command error.")>
        CommandError = 706

        <Description("Source model invalid.")>
        BackupUnsupported = 801

        <Description("Source factory new.")>
        BackupNewError = 802

        <Description("Invalid state.")>
        BackupInvalidState = 803

        <Description("Internal error")>
        InternalError = 901
    End Enum

    ''' <summary>
    ''' Get Description
    ''' </summary>
    Friend Function GetDescription(ByVal EnumConstant As [Enum]) As String
        ' The field is looked up by the name ToString produces, so the value must be a single
        ' defined member; an undefined number or a combination of values prints as digits or a
        ' comma list, and GetField then finds no field.
        Dim fi = EnumConstant.GetType().GetField(EnumConstant.ToString())
        Dim attributes =
            CType(fi.GetCustomAttributes(
            GetType(DescriptionAttribute), False), DescriptionAttribute())
        ' GetCustomAttributes returns an empty array when the field has no Description, so the
        ' member name is the fallback: JSONErrorCode.Success gives "Success", while InvalidJSON
        ' gives "body contains invalid JSON".
        If attributes.Length > 0 Then
            Return attributes(0).Description
        Else
            Return EnumConstant.ToString()
        End If
    End Function

End Module
