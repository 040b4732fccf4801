Namespace HSPI_ZWave
''' <summary>
''' Z-Wave protocol values (command class, report and event numbers from the public Z-Wave
''' specification) and the plug-in's own enums and small structures.
''' </summary>
Public Module ZW_ConstantsEnums

#Region "Plug-in enums"
    ''' <summary>The SkipARR value of a node optimisation that still assigns return routes.</summary>
    Friend Enum enumAddReturnRoute
        ''' <summary>
        ''' The only member is 0, which is also the default of a field of this type that was never
        ''' assigned, so an unset value reads as Add_Return_No_Excl.
        ''' </summary>
        Add_Return_No_Excl = 0
    End Enum

    ''' <summary>Generic device classes (Z-Wave specification values).</summary>
    Friend Enum eGenericClassType As Byte
        ''' <summary>
        ''' Only these two class bytes have names. Any other byte still converts to this type, and
        ''' ToString then gives just the number: &amp;H10 gives "SwitchBinary", but &amp;H20 gives
        ''' "32".
        ''' </summary>
        SwitchBinary = &H10
        SwitchMultiLevel = &H11
    End Enum

    Friend Enum eWaitOrNot
        ''' <summary>
        ''' DoNotWait, NoWait and NotWait all share 0, so they compare equal and are interchangeable
        ''' in a Select Case. ToString on 0 may return any of the three names, so compare values
        ''' rather than text.
        ''' </summary>
        DoNotWait = 0
        NoWait = 0
        NotWait = 0
        Wait = 1
    End Enum

    Friend Enum TripleBoolean
        ''' <summary>
        ''' Numbering starts at 1, so a TripleBoolean field that was never assigned holds 0. That
        ''' matches none of t_True, f_False or e_Error, and a test for e_Error will not catch it.
        ''' </summary>
        t_True = 1
        f_False = 2
        e_Error = 3
    End Enum

    ''' <summary>
    ''' Light is 0, so a SyncType field that is never assigned behaves as Light. The values run 0 to
    ''' 5 with no gaps.
    ''' </summary>
    Friend Enum SyncType
        Light = 0
        Full = 1
        Import = 2
        From_Import = 3
        Parental = 4
        Asynchronous_Sync = 5
    End Enum

    ''' <summary>
    ''' Undefined is 0, so a new structure or field of this type starts as Undefined until one of
    ''' the other three is assigned.
    ''' </summary>
    Friend Enum ZWSecureTrans
        Undefined = 0
        UnSecured = 1
        Secure = 2
        SecureS2 = 3
    End Enum

    ''' <summary>
    ''' Undefined again doubles as the default value, and CRC16 is the only other member.
    ''' </summary>
    Friend Enum ZWCRC16Trans
        Undefined = 0
        CRC16 = 1
    End Enum

    ''' <summary>Stored in the INI file and sent to the GUI part as a number.</summary>
    Public Enum ZwaveInterfaceModel
        ''' <summary>
        ''' The numbers are what persist, so renumbering or reusing a value would change what saved
        ''' settings mean. A new model needs an unused number such as 10.
        ''' </summary>
        a_NONE = 0
        b_ZTROLLER_SERIAL = 1
        c_COMPORT = 2
        d_ETHERNET = 3
        ZNET = 4
        HS_UZB = 5
        ZWAVE_ME_UZB = 6
        AEON_LABS = 7
        SIGMA_UZB = 8
        INTERNAL = 9
    End Enum

    ''' <summary>
    ''' The numbers do not line up with ZwaveInterfaceModel: ETHERNET is 1 here but d_ETHERNET is 3
    ''' there. A value of one type therefore must not be cast to the other.
    ''' </summary>
    Public Enum ZwaveInterfaceType
        SERIAL = 0
        ETHERNET = 1
        USB_HID = 2
        USB_FTDI_Cooper = 3
    End Enum

    ''' <summary>
    ''' Members are not in numeric order. Each number from 1 to 23 appears exactly once, plus 100
    ''' and 101. VB accepts duplicate enum values without warning, so a new member must be given a
    ''' number that is not yet used, such as 24.
    ''' </summary>
    Friend Enum ZWave_EventAction_Type
        ZW_All_Off = 1
        ZW_All_On = 2
        ''' <summary>
        ''' The LED actions sit at 100 and 101, apart from the run of 1 to 23, so a range test such
        ''' as value &lt;= 23 does not include them.
        ''' </summary>
        ZW_LED_Off = 100
        ZW_LED_On = 101
        ZW_Panic_Mode_Off = 17
        ZW_Panic_Mode_On = 18
        ZW_PollNode = 6
        ZW_Suspend_Polling = 11
        ZW_Resume_Polling = 12
        ZW_Protection = 5
        ZW_Reset_Meter = 7
        ZW_Set_Meter_Rate = 8
        ZW_Scene_Off = 3
        ZW_Scene_On = 4
        ZW_Send_Infrared = 15
        ZW_Set_User_Code = 9
        ZW_Set_Configuration = 14
        ZW_Remove_User_Code = 10
        ZW_HSWX200_Actions = 16
        ZW_CooperTech_PanicMode = 19
        ZW_CooperTech_PanelMode = 20
        ZW_Get_Meter_Values = 21
        ZW_Set_Indicator = 22
        ZW_Set_Indicator_Dimming = 23
        ZW_UpdateNode = 13
    End Enum

    Friend Enum HSWX200_Action_Types
        Mode = 0
        Color = 1
        LED_Color = 2
    End Enum

    ''' <summary>
    ''' Numbered 1 to 10 with no 0, so a queue item whose type was never set matches no member and
    ''' falls through any Select Case over these values.
    ''' </summary>
    Friend Enum enumWakeUp_Queue_Item_Types
        POLL_NODE = 1
        CONFIG_COMMAND = 2
        ASSOCIATION_SET = 3
        ASSOCIATION_SET_HOMESEER = 4
        ADD_RETURN_ROUTE = 5
        WAKEUP_INTERVAL = 6
        SETBACK_SET = 7
        SET_BATTERY_THERMOSTAT_TEMP = 8
        GENERIC_SEND_BYTES = 9
        FULL_SYNC = 10
    End Enum

    ''' <summary>
    ''' Success is 0 and therefore also the default, so a result variable that is never assigned
    ''' reads as Success. Failure or Queued_Result_Unknown has to be set explicitly.
    ''' </summary>
    Friend Enum eWakeUp_Interval_Set_Result
        Success = 0
        Failure = 1
        Bad_Data = 2
        Queued_Result_Unknown = 3
    End Enum

    ''' <summary>
    ''' Values 0 to 3 match ARR_Returns name for name. From 4 on the two enums differ: 4 is
    ''' RNNU_Cannot_Reach here but ARR_Not_Done there. Casting between them is only meaningful below
    ''' 4.
    ''' </summary>
    Friend Enum RNNU_ARR_Returns
        Unknown = 0
        Successful = 1
        Controller_No_Function = 2
        Invalid_Environment = 3
        RNNU_Cannot_Reach = 4
        RNNU_NoStart_ARR_Not_Done = 5
        RNNU_Error_ARR_Not_Done = 6
        ''' <summary>
        ''' Members 7 to 10 carry the RNNU_Success prefix followed by the ARR_Returns outcomes 4 to
        ''' 7 in the same order. An ARR_Returns value a from 4 to 7 corresponds to a + 3 here; for
        ''' example, ARR_NoRoute 6 becomes RNNU_Success_ARR_NoRoute 9.
        ''' </summary>
        RNNU_Success_ARR_Not_Done = 7
        RNNU_Success_ARR_Error = 8
        RNNU_Success_ARR_NoRoute = 9
        RNNU_Success_ARR_Not_Applicable = 10
    End Enum

    ''' <summary>
    ''' Unknown is 0, so an unassigned result is Unknown rather than Successful. ARR_Not_Done to
    ''' ARR_Not_Applicable occupy 4 to 7.
    ''' </summary>
    Friend Enum ARR_Returns
        Unknown = 0
        Successful = 1
        Controller_No_Function = 2
        Invalid_Environment = 3
        ARR_Not_Done = 4
        ARR_Error = 5
        ARR_NoRoute = 6
        ARR_Not_Applicable = 7
    End Enum

    ''' <summary>
    ''' States 0 to 5 run without gaps, and no member is numbered 6 to 9. Complete_All_OK and
    ''' Complete_Some_Failed (4 and 5) both mean the run finished; Aborted and Incomplete_Error (2
    ''' and 3) mean it did not.
    ''' </summary>
    Friend Enum enumOptomizeAllStatus
        Inactive = 0
        Starting = 1
        Aborted = 2
        Incomplete_Error = 3
        Complete_All_OK = 4
        Complete_Some_Failed = 5
        ''' <summary>Values above this one are a progress count.</summary>
        Any_Nodes_Left = 10
        ''' <summary>
        ''' Both 11 and 12 are greater than Any_Nodes_Left, so a test of status &gt; Any_Nodes_Left
        ''' is True for these two members as well.
        ''' </summary>
        Optimizing_NodeNum_Thru_NodeNum = 11
        Optimizing_PercentComplete_Optimizing_Node_ThroughPossRoutes = 12
    End Enum

    ''' <summary>
    ''' Ratings rise with their numbers, so a comparison such as rating &gt;= Acceptable selects
    ''' Acceptable and Excellent. Unknown at 0 ranks below Poor in such a test.
    ''' </summary>
    Friend Enum eNeighbor_Rating
        Unknown = 0
        Poor = 1
        Acceptable = 2
        Excellent = 3
    End Enum

    ''' <summary>
    ''' Unknown is 0, so a scene whose type was never set reads as Unknown, not as NotAScene (1) or
    ''' DoesNotExist (2). CentralScene at 9 is the highest value.
    ''' </summary>
    Friend Enum ZWave_Scene_Type
        Unknown = 0
        NotAScene = 1
        DoesNotExist = 2
        Manual = 3
        Standalone = 4
        Aspire = 5
        AspireInHS = 6
        SavedHSDevice = 7
        ZWConfigured = 8
        CentralScene = 9
    End Enum

    ''' <summary>
    ''' Device is 0 and is therefore the mode of an unassigned value.
    ''' </summary>
    Friend Enum saved_zw_scene_mode
        Device = 0
        Scene = 1
    End Enum

    ''' <summary>
    ''' Numbered 1 to 17 with no 0. The five neighbor-update variants at 11 to 15 are separate
    ''' values, so a Select Case has to list each one it handles.
    ''' </summary>
    Friend Enum command_type_values
        EXEC_DEVICE = 1
        POLL_NODE = 2
        GET_NODE_LEVEL = 3
        GET_NODEINFO = 4
        GET_ROUTING_INFO = 5
        GET_CONTROLLER_INFO = 6
        SET_INDICATOR = 7
        GET_INDICATOR = 8
        ADD_RETURN_ROUTES = 9
        ADD_SUC_RETURN_ROUTES = 10
        REQUEST_NEIGHBOR_UPDATE = 11
        REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS = 12
        REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS_Quietly = 13
        REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS = 14
        REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS_Quietly = 15
        SEND_RAW_BYTES_MULTI = 16
        ERASE_CONTROLLER = 17
    End Enum

    Friend Enum Multi_Channel_Status
        Unknown = 0
        Instance = 1
        Channel = 2
    End Enum

    ''' <summary>
    ''' Do_Nothing is 0, so an unassigned choice requests neither a poll nor a level read.
    ''' </summary>
    Friend Enum PollNode_or_GetLevel
        Do_Nothing = 0
        Poll_Node = 1
        Get_Level = 2
    End Enum

    ''' <summary>
    ''' Both is 3, the bitwise Or of Name (1) and Location (2). So (value And Name) &lt;&gt; 0 holds
    ''' for Name and Both, and (value And Location) &lt;&gt; 0 holds for Location and Both.
    ''' </summary>
    Friend Enum Program_NodeName_Function
        Name = 1
        Location = 2
        Both = 3
    End Enum

    ''' <summary>
    ''' IDLE is 0, so an unassigned mode is IDLE. START and EXECUTE are 1 and 2.
    ''' </summary>
    Friend Enum InitActionMode
        IDLE = 0
        START = 1
        EXECUTE = 2
    End Enum

    ''' <summary>
    ''' Add_Blank_and_All is 3, which is Add_Blank Or Add_All, so the two options can be tested as
    ''' bits. There is no 0 member, and an unset value selects neither option.
    ''' </summary>
    Friend Enum All_None_Nothing
        Add_Blank = 1
        Add_All = 2
        Add_Blank_and_All = 3
    End Enum

    Friend Enum Schlage_Lock_Enum
        Unknown = 0
        Version1 = 1
        After_Version1 = 2
    End Enum

    Friend Enum Schlage_Decode_Enum
        Product = 0
        Version = 1
    End Enum

    ''' <summary>
    ''' NOT_SUPPORTED is 0, so a scale with no recorded support defaults to unsupported.
    ''' </summary>
    Friend Enum ZW_METER_SCALE_SUPPORTED_VALUES
        NOT_SUPPORTED = 0
        INSTANT = 1
        ACCUMULATED = 2
    End Enum

    ''' <summary>
    ''' Only 0 has a name. Any other value converts to this type without one, and ToString shows
    ''' only its number.
    ''' </summary>
    Friend Enum eZWFrequency
        _Not_Set_ = 0
    End Enum

    ''' <summary>
    ''' Undefined is 0, so a request that was never filled in matches none of Start_Up, Start_Down
    ''' or Stop_Now.
    ''' </summary>
    Friend Enum StartStopLevel
        Undefined = 0
        Start_Up = 1
        Start_Down = 2
        Stop_Now = 3
    End Enum

    Friend Enum transfer_modes
        LAST_TRANSFER_SEND = 0
        LAST_TRANSFER_RECEIVE = 1
    End Enum
    ''' <summary>
    ''' Member values are the bit rates themselves, so CInt(Speed_40000) is 40000 and can be shown
    ''' or compared as a number. Unknown at 0 is the default.
    ''' </summary>
    Friend Enum ZWave_Node_Speed
        Unknown = 0
        Speed_9600 = 9600
        Speed_40000 = 40000
        Speed_100000 = 100000
    End Enum

    Friend Enum enum_Get_Node_List
        By_NodeNumber = 0
        By_Name = 1
    End Enum

    ''' <summary>Chip series of a controller, as the Serial API reports it.</summary>
    Friend Enum enumZWChipType As Byte
        ZW_0500 = 5
    End Enum
#End Region

#Region "Serial API and protocol values"
    ''' <summary>rxStatus bits of an application command frame.</summary>
    Friend Enum ReceiveStatus
        ''' <summary>
        ''' Single is 0, so it cannot be detected with And alone. Test (rxStatus And Mask) = Single
        ''' instead. The brackets are needed because Single is a VB type keyword.
        ''' </summary>
        [Single] = &H0
        Broad = &H4
        Multi = &H8
        ''' <summary>
        ''' Mask &amp;HC covers both Broad and Multi. For example, rxStatus &amp;H05 And &amp;HC
        ''' gives &amp;H4, which is Broad, and &amp;H09 And &amp;HC gives &amp;H8, which is Multi.
        ''' </summary>
        Mask = &HC
    End Enum

    ''' <summary>
    ''' These are codes 0 to 3, not bit rates. LWR_SPEED_40K is 2, so a direct cast to
    ''' ZWave_Node_Speed yields 2 rather than 40000, and moving between the two enums needs an
    ''' explicit mapping.
    ''' </summary>
    Friend Enum LWR_Route_Speed As Byte
        LWR_SPEED_AUTO = 0
        LWR_SPEED_9600 = 1
        LWR_SPEED_40K = 2
        LWR_SPEED_100K = 3
    End Enum

    ''' <summary>
    ''' Values 1 and 2 are controller types here, as they are in ZWave_Node_Types. However, 3 and 4
    ''' exist only here and &amp;H8 only there, so the two enums are not interchangeable.
    ''' </summary>
    Friend Enum Basic_Device_Class_Values As Byte
        BASIC_TYPE_PRIMARY_CONTROLLER = &H1
        BASIC_TYPE_STATIC_CONTROLLER = &H2
        BASIC_TYPE_SLAVE = &H3
        BASIC_TYPE_ROUTING_SLAVE = &H4
    End Enum

    Friend Enum ZWave_Node_Types As Byte
        NODE_GENERIC_CONTROLLER = &H1
        NODE_STATIC_CONTROLLER = &H2
        NODE_THERMOSTAT = &H8
    End Enum

    Friend Enum ZWave_Command_Classes As Byte
        COMMAND_CLASS_BASIC = &H20
        COMMAND_CLASS_SWITCH_BINARY = &H25
        COMMAND_CLASS_SCENE_ACTIVATION = &H2B
        COMMAND_CLASS_THERMOSTAT_MODE = &H40
        COMMAND_CLASS_THERMOSTAT_SETPOINT = &H43
        COMMAND_CLASS_THERMOSTAT_FAN_MODE = &H44
        COMMAND_CLASS_MARK = &HEF
    End Enum

    ''' <summary>
    ''' The thermostat mode, setpoint and fan mode members repeat the ZWave_Command_Classes values
    ''' &amp;H40, &amp;H43 and &amp;H44. Only THERMOSTAT_SETBACK (&amp;H47) is unique to this enum,
    ''' so for those three either enum compares equal to the same class byte.
    ''' </summary>
    Friend Enum Command_Class_ID As Byte
        THERMOSTAT_MODE = &H40
        THERMOSTAT_SETPOINT = &H43
        THERMOSTAT_FAN_MODE = &H44
        THERMOSTAT_SETBACK = &H47
    End Enum

    ''' <summary>
    ''' This and the next two single-member enums are all &amp;H5, the same value as
    ''' MODE_SUPPORTED_REPORT, FAN_MODE_SUPPORTED_REPORT and SETPOINT_SUPPORTED_REPORT in the
    ''' thermostat command enums further down.
    ''' </summary>
    Friend Enum Managementv2_Thermostat_Mode_CMD As Byte
        THERMOSTAT_MODE_SUPPORTED_REPORT = &H5
    End Enum

    Friend Enum Thermostat_Fan_Mode_CMD As Byte
        THERMOSTAT_FAN_MODE_SUPPORTED_REPORT = &H5
    End Enum

    Friend Enum Thermostat_SetPoint_CMD As Byte
        THERMOSTAT_SETPOINT_SUPPORTED_REPORT = &H5
    End Enum

    ''' <summary>
    ''' &amp;H3 equals SETBACK_REPORT in ZW_ThermostatSetbackCmd, so either name matches the same
    ''' command byte.
    ''' </summary>
    Friend Enum Thermostat_Setback_CMD As Byte
        THERMOSTAT_SETBACK_REPORT = &H3
    End Enum

    Friend Enum ZW_FIRMWARE_UPDATE_MD As Byte
        FIRMWARE_UPDATE_MD_GET = &H5
    End Enum

    Friend Enum ManufacturerSpecific_Mfgs
        Schlage = &H3B
    End Enum

    ''' <summary>Security (S0) command class commands; the short names are the same values.</summary>
    Friend Enum ZW_SECURITY As Byte
        SECURITY_COMMANDS_SUPPORTED_GET = &H2
        SECURITY_COMMANDS_SUPPORTED_REPORT = &H3
        SECURITY_SCHEME_GET = &H4
        SECURITY_SCHEME_REPORT = &H5
        NETWORK_KEY_SET = &H6
        NETWORK_KEY_VERIFY = &H7
        SECURITY_SCHEME_INHERIT = &H8
        SECURITY_NONCE_GET = &H40
        ''' <summary>
        ''' Because the long and short names share a value, Enum.ToString on &amp;H40 may return
        ''' either name. Compare the numeric values rather than the names.
        ''' </summary>
        NONCE_GET = &H40
        SECURITY_NONCE_REPORT = &H80
        NONCE_REPORT = &H80
        SECURITY_MESSAGE_ENCAPSULATION = &H81
        MESSAGE_ENCAPSULATION = &H81
        SECURITY_MESSAGE_ENCAPSULATION_NONCE_GET = &HC1
        MESSAGE_ENCAPSULATION_NONCE_GET = &HC1
    End Enum

    ''' <summary>
    ''' Each member's value equals the dBm reduction in its name, from 0 (normal) to 9, so a level
    ''' byte n maps to the member with n in its name. Bytes above 9 have no member.
    ''' </summary>
    Friend Enum ZW_POWERLEVEL_Level As Byte
        m0_NORMAL_POWER = 0
        m1_MINUS_1_DBM = 1
        m2_MINUS_2_DBM = 2
        m3_MINUS_3_DBM = 3
        m4_MINUS_4_DBM = 4
        m5_MINUS_5_DBM = 5
        m6_MINUS_6_DBM = 6
        m7_MINUS_7_DBM = 7
        m8_MINUS_8_DBM = 8
        m9_MINUS_9_DBM = 9
    End Enum

    ''' <summary>
    ''' ZW_TEST_FAILED is 0, so a result that was never assigned reads as a failure rather than as
    ''' in progress.
    ''' </summary>
    Friend Enum ZW_POWERLEVEL_TEST_NODE_RESULT As Byte
        ZW_TEST_FAILED = 0
        ZW_TEST_SUCCESS = 1
        ZW_TEST_INPROGRESS = 2
    End Enum

    ''' <summary>
    ''' This is the most-significant profile byte; ZW_ASSOCIATION_GRP_INFO_PROFILE_LS supplies the
    ''' least-significant one. For example, &amp;H00 followed by &amp;H01 gives the general lifeline
    ''' profile.
    ''' </summary>
    Friend Enum ZW_ASSOCIATION_GRP_INFO_PROFILE_MS As Byte
        AGI_PROFILE_GENERAL = &H0
        AGI_PROFILE_CONTROL = &H20
        AGI_PROFILE_SENSOR = &H31
        AGI_PROFILE_NOTIFICATION = &H71
    End Enum

    Friend Enum ZW_ASSOCIATION_GRP_INFO_PROFILE_LS As Byte
        PROFILE_GENERAL_NA = &H0
        PROFILE_GENERAL_LIFELINE = &H1
    End Enum

    Friend Enum ZW_INCLUSION_STEPID As Byte
        PROXY_INCLUSION = 1
        S0_INCLUSION = 2
        PROXY_INCLUSION_REPLACE = 3
    End Enum

    ''' <summary>
    ''' Results start at 1, so 0 has no member, and an unset status matches none of these four.
    ''' </summary>
    Friend Enum ZW_INCLUSION_COMPLETE_STATUS As Byte
        STEP_OK = 1
        STEP_USER_REJECTED = 2
        STEP_FAILED = 3
        STEP_NOT_SUPPORTED = 4
    End Enum

    Friend Enum ZW_Char_Presentation As Byte
        ASCII = 0
        ExtASCII = 1
        UTF16 = 2
    End Enum

    ''' <summary>
    ''' Shares 0 and 2 with ZW_Char_Presentation, so CType(ZWNameType.Unicode, ZW_Char_Presentation)
    ''' gives UTF16. Value 1 has no member here.
    ''' </summary>
    Friend Enum ZWNameType As Byte
        ASCII = 0
        Unicode = 2
    End Enum

    ''' <summary>
    ''' The three exclusion modes take 0 to 2 and inclusion is &amp;HFF, so every byte from 3 to
    ''' &amp;HFE is unnamed.
    ''' </summary>
    Friend Enum SWITCH_ALL_SET_MODE As Byte
        Excluded_From_All = 0
        Excluded_From_All_On = 1
        Excluded_From_All_Off = 2
        Included_In_All = &HFF
    End Enum

    Friend Enum SimpleAVKeyCommands As Byte
        KEY_DOWN = 0
        KEY_UP = 1
    End Enum

    ''' <summary>
    ''' Key_Down and Key_Up have the same values, 0 and 1, as KEY_DOWN and KEY_UP in
    ''' SimpleAVKeyCommands. This enum adds Key_Hold at 2 and Key_Toggle at 3.
    ''' </summary>
    Friend Enum ZW_SIMPLE_AV_CONTROL_Key As Byte
        Key_Down = 0
        Key_Up = 1
        Key_Hold = 2
        Key_Toggle = 3
    End Enum

    Friend Enum ZW_CENTRAL_SCENE_KEY_Byte_1 As Byte
        Key_Pressed_1_Time = 0
        Key_Released = 1
        Key_Held_Down = 2
        Key_Pressed_2_Times = 3
        Key_Pressed_3_Times = 4
        Key_Pressed_4_Times = 5
        Key_Pressed_5_Times = 6
    End Enum

    ''' <summary>
    ''' Same seven names and values as ZW_CENTRAL_SCENE_KEY_Byte_1, so a value converts between the
    ''' two enums unchanged.
    ''' </summary>
    Friend Enum ZW_CENTRAL_SCENE_KEY_Byte_1_MASK As Byte
        Key_Pressed_1_Time = 0
        Key_Released = 1
        Key_Held_Down = 2
        Key_Pressed_2_Times = 3
        Key_Pressed_3_Times = 4
        Key_Pressed_4_Times = 5
        Key_Pressed_5_Times = 6
    End Enum

    ''' <summary>
    ''' Monday to Saturday have the same numbers as System.DayOfWeek, 1 to 6, but Sunday is 7 here
    ''' and 0 there. Converting DayOfWeek.Sunday therefore needs its own case, and 0 here means
    ''' Clock_24HR.
    ''' </summary>
    Friend Enum ZW_CLOCK_Days As Byte
        Clock_24HR = 0
        Clock_Monday = 1
        Clock_Tuesday = 2
        Clock_Wednesday = 3
        Clock_Thursday = 4
        Clock_Friday = 5
        Clock_Saturday = 6
        Clock_Sunday = 7
    End Enum

    Friend Enum COLOR_CONTROL_CAPABILITY_ID As Byte
        Warm_White = 0
        Cold_White = 1
        Red = 2
        Green = 3
        Blue = 4
        Amber = 5
        Cyan = 6
        Purple = 7
        Indexed = 8
    End Enum

    ''' <summary>
    ''' Status_not_available is &amp;HFE, so ids 3 to &amp;HFD have no member.
    ''' </summary>
    Friend Enum USER_CODE_SET_USER_ID_STATUS As Byte
        Available_not_set = 0
        Occupied = 1
        Reserved_by_administrator = 2
        Status_not_available = &HFE
    End Enum

    ''' <summary>
    ''' The low bit marks the timeout variant, and &amp;H10 or &amp;H20 selects inside or outside.
    ''' For example, &amp;H21 = &amp;H20 Or &amp;H1 is outside with timeout. Door_Secured is the
    ''' only value at &amp;HFF.
    ''' </summary>
    Friend Enum DOOR_LOCK_OPERATION_SET_DOOR_LOCK_MODE As Byte
        Door_Unsecured = &H0
        Door_Unsecured_With_Timeout = &H1
        Door_Unsecured_Inside = &H10
        Door_Unsecured_Inside_With_Timeout = &H11
        Door_Unsecured_Outside = &H20
        Door_Unsecured_Outside_With_Timeout = &H21
        Door_Secured = &HFF
    End Enum

    ''' <summary>
    ''' Closed is &amp;H00 and Open is &amp;HFF, with the moving and stopped states just below at
    ''' &amp;HFC to &amp;HFE. Bytes from &amp;H01 to &amp;HFB convert to this type without a name.
    ''' </summary>
    Friend Enum BARRIER_OPERATOR_STATE As Byte
        Closed = &H0
        Closing = &HFC
        Stopped = &HFD
        Opening = &HFE
        Open = &HFF
    End Enum

    Friend Enum BARRIER_OPERATOR_SUBSYSTEM_TYPE As Byte
        Audible_Notification = 1
        Visual_Notification = 2
    End Enum

    Friend Enum BARRIER_OPERATOR_SUBSYSTEM_STATE As Byte
        ''' <summary>
        ''' Off and On are the only two states. The brackets on [On] are needed because On is a VB
        ''' keyword.
        ''' </summary>
        Off = &H0
        [On] = &HFF
    End Enum

    ''' <summary>
    ''' Events run 0 to 25 with no gaps, so Caching is also the value of an unassigned field.
    ''' </summary>
    Friend Enum ZW_ENTRYCONTROL_EVENTS As Byte
        Caching = 0
        Cached_Keys = 1
        Enter = 2
        Disarm_All = 3
        Arm_All = 4
        Arm_Away = 5
        Arm_Home = 6
        Exit_Delay = 7
        Arm_1 = 8
        Arm_2 = 9
        Arm_3 = 10
        Arm_4 = 11
        Arm_5 = 12
        Arm_6 = 13
        Rfid = 14
        Bell = 15
        Fire = 16
        Police = 17
        Alert_Panic = 18
        Alert_Medical = 19
        Gate_Open = 20
        Gate_Close = 21
        Lock = 22
        Unlock = 23
        Test = 24
        Cancel = 25
    End Enum

    Friend Enum ZW_METER_RATES As Byte
        UNKNOWN = 0
        IMPORT_CONSUMED = 1
        EXPORT_PRODUCED = 2
    End Enum

    ''' <summary>
    ''' Unknown is 0, and meter types 1 to 5 follow without gaps.
    ''' </summary>
    Friend Enum METER_REPORT_METER_TYPE As Byte
        Unknown = 0
        Electric_meter = 1
        Gas_meter = 2
        Water_meter = 3
        Heating_meter = 4
        Cooling_meter = 5
    End Enum

    ''' <summary>Scale bits of the Meter Supported Report, by meter type.</summary>
    Friend Enum ZW_METER_SUPPORTED_SCALE_electric_bit As Byte
        ELECTRIC_kWh = &H1
        ELECTRIC_kVAh = &H2
        ELECTRIC_W = &H4
        ELECTRIC_Pulse = &H8
        ELECTRIC_V = &H10
        ELECTRIC_A = &H20
        ELECTRIC_PF = &H40
    End Enum

    ''' <summary>
    ''' There is no gas member for &amp;H4, so Pulse sits at &amp;H8 as in the electric and water
    ''' masks. A gas scale byte of &amp;H09 means cubic metres plus pulse.
    ''' </summary>
    Friend Enum ZW_METER_SUPPORTED_SCALE_gas_bit As Byte
        GAS_cuM = &H1
        GAS_cuF = &H2
        GAS_Pulse = &H8
    End Enum

    Friend Enum ZW_METER_SUPPORTED_SCALE_water_bit As Byte
        WATER_cuM = &H1
        WATER_cuF = &H2
        WATER_USGal = &H4
        WATER_Pulse = &H8
    End Enum

    ''' <summary>
    ''' Types 0 to 5 are specific alarms. &amp;HFF is a request value rather than an alarm type, so
    ''' it should not be stored as a device's alarm.
    ''' </summary>
    Friend Enum ZW_SENSOR_ALARM_TYPES As Byte
        GENERAL_PURPOSE_ALARM = 0
        SMOKE_ALARM = 1
        CO_ALARM = 2
        CO2_ALARM = 3
        HEAT_ALARM = 4
        WATER_LEAK_ALARM = 5
        RETURN_FIRST_ALARM_SUPPORTED = &HFF
    End Enum

    Friend Enum ZW_SENSOR_ALARM_MODE As Byte
        Off = &H0
        [On] = &HFF
    End Enum

    ''' <summary>
    ''' Only the all-clear and all-set masks are named; any partial mask converts without a name.
    ''' </summary>
    Friend Enum ZW_SENSOR_ALARM_MASKS As Byte
        None = &H0
        All = &HFF
    End Enum

    ''' <summary>
    ''' Types run &amp;H1 to &amp;HD, with First at &amp;HFF. Zero has no member.
    ''' </summary>
    Friend Enum SENSOR_BINARY_SENSOR_TYPE As Byte
        General_Purpose = &H1
        Smoke = &H2
        CO = &H3
        CO2 = &H4
        Heat = &H5
        Water = &H6
        Freeze = &H7
        Tamper = &H8
        Aux = &H9
        Door_Window = &HA
        Tilt = &HB
        Motion = &HC
        Glass_Break = &HD
        First = &HFF
    End Enum

    ''' <summary>
    ''' Types run from &amp;H1 to &amp;H37 with no gaps, which is 55 members. A byte of 0 or above
    ''' &amp;H37 converts without a name.
    ''' </summary>
    Friend Enum ZW_Multilevel_Sensor_Type As Byte
        Air_Temperature = &H1
        General_Purpose = &H2
        Luminance = &H3
        Power = &H4
        Relative_Humidity = &H5
        Velocity = &H6
        Direction = &H7
        Atmospheric_Pressure = &H8
        Barometric_Pressure = &H9
        Solar_Radiation = &HA
        Dew_Point = &HB
        Rain_Rate = &HC
        Tide_Level = &HD
        Weight = &HE
        Voltage = &HF
        Current = &H10
        CO2_Level = &H11
        Air_Flow = &H12
        Tank_Capacity = &H13
        Distance = &H14
        Angle_Position = &H15
        Rotation = &H16
        Water_Temperature = &H17
        Soil_Temperature = &H18
        Seismic_Intensity = &H19
        Seismic_Magnitude = &H1A
        Ultraviolet = &H1B
        Electrical_Resistivity = &H1C
        Electrical_Conductivity = &H1D
        Loudness = &H1E
        Moisture = &H1F
        Frequency = &H20
        Time = &H21
        Target_Temperature = &H22
        Particulate_Matter_2_5 = &H23
        Formaldehyde_CH2O_Level = &H24
        Radon_Concentration = &H25
        Methane_Density_CH4 = &H26
        Volatile_Organic_Compound = &H27
        Carbon_Monoxide_CO_Level = &H28
        Soil_Humidity = &H29
        Soil_Reactivity = &H2A
        Soil_Salinity = &H2B
        Heart_Rate = &H2C
        Blood_Pressure = &H2D
        Muscle_Mass = &H2E
        Fat_Mass = &H2F
        Bone_Mass = &H30
        Total_Body_Water = &H31
        Basic_Metabolic_Rate = &H32
        Body_Mass_Index = &H33
        Acceleration_X_Axis = &H34
        Acceleration_Y_Axis = &H35
        Acceleration_Z_Axis = &H36
        Smoke_Density = &H37
    End Enum

    ''' <summary>Door Lock Logging record event types 1 to 31.</summary>
    Friend Enum ZW_DOOR_LOCK_LOGGING_EVENT As Byte
        LOCK_Keypad_Access_Verified = 1
        UNLOCK_Keypad_Access_Verified = 2
        LOCK_Keypad_Lock_Button = 3
        UNLOCK_Keypad_Unlock_Button = 4
        LOCK_Keypad_Access_Code_Unscheduled = 5
        UNLOCK_Keypad_Access_Code_Unscheduled = 6
        Illegal_Access_Code_Keypad_Entered = 7
        ''' <summary>
        ''' The trailing _8, _9, _19 and _20 keep the names unique, because events 8 and 19, and
        ''' likewise 9 and 20, would otherwise share a name.
        ''' </summary>
        LOCK_Key_or_Latch_Manual_8 = 8
        UNLOCK_Key_or_Latch_Manual_9 = 9
        LOCK_Auto = 10
        UNLOCK_Auto = 11
        LOCK_ZWave_Access_Verified = 12
        UNLOCK_ZWave_Access_Verified = 13
        LOCK_ZWave_No_Code = 14
        UNLOCK_ZWave_No_Code = 15
        LOCK_ZWave_Access_Code_Unscheduled = 16
        UNLOCK_ZWave_Access_Code_Unscheduled = 17
        Illegal_Access_Code_ZWave = 18
        LOCK_Key_or_Latch_Manual_19 = 19
        UNLOCK_Key_or_Latch_Manual_20 = 20
        Lock_Secured = 21
        Lock_Unsecured = 22
        User_Code_Added = 23
        User_Code_Deleted = 24
        User_Code_All_Deleted = 25
        User_Code_Master_Changed = 26
        User_Code_Changed = 27
        Lock_Reset = 28
        Configuration_Changed = 29
        Low_Battery_30 = 30
        New_Battery_Installed = 31
    End Enum

    ''' <summary>
    ''' Declared without As Byte because of the negative values. Uninitialized (-1) and BAD_ERROR
    ''' (-2) can never come from a device byte, which lies between 0 and &amp;HFF.
    ''' </summary>
    Friend Enum FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS
        Uninitialized = -1
        BAD_ERROR = -2
        Invalid_combination = &H0
        Requires_authentication = &H1
        Invalid_Fragment_Size = &H2
        Not_Upgradable = &H3
        Valid_combination = &HFF
    End Enum

    Friend Enum FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS
        Uninitialized = -1
        Unable_to_recieve_no_checksum = &H0
        Unable_to_recieve = &H1
        Image_Manufacturer_Mismatch = &H2
        Image_Firmware_ID_Mismatch = &H3
        Image_Firmware_Target_Mismatch = &H4
        Image_Invalid_File_Header_Information = &H5
        Image_Invalid_File_Header_Format = &H6
        Insufficient_Memory = &H7
        Image_stored_ok_restart_required = &HFE
        Image_stored_ok_device_restarting = &HFF
        ''' <summary>
        ''' &amp;H100 is 256, one past the largest byte, so no status byte received from a device
        ''' can convert to DoneUpdatingVersion. Only code can assign it.
        ''' </summary>
        DoneUpdatingVersion = &H100
    End Enum
#End Region

#Region "Thermostat and climate control"
    ''' <summary>
    ''' Values jump from &amp;HD to &amp;HF. A mode byte of &amp;HE converts to this type without a
    ''' name, and ToString then shows 14.
    ''' </summary>
    Friend Enum ZW_Thermostat_Mode_Type As Byte
        v1_Off = &H0
        v1_Heat = &H1
        v1_Cool = &H2
        v1_Auto = &H3
        v1_Aux_Emerg = &H4
        v1_Resume = &H5
        v1_Fan_Only = &H6
        v1_Furnace = &H7
        v1_Dry_Air = &H8
        v1_Moist_Air = &H9
        v1_Auto_Change = &HA
        v2_Energy_Save_Heat = &HB
        v2_Energy_Save_Cool = &HC
        v2_Away = &HD
        v3_Full_Power = &HF
    End Enum

    Friend Enum ZW_Thermostat_Fan_Mode_Type As Byte
        v1_Auto = &H0
        v1_On = &H1
        v1_Auto_High = &H2
        v1_On_High = &H3
        v2_Auto_Medium = &H4
        v2_Medium = &H5
        v3_Circulation = &H6
        v3_Humidity_Circulation = &H7
        v4_Left_and_Right = &H8
        v4_Up_and_Down = &H9
        v4_Quiet = &HA
    End Enum

    Friend Enum ZW_Thermostat_OperatingState_Type As Byte
        Idle = &H0
        Heating = &H1
        Cooling = &H2
        Fan_Only = &H3
        Pending_Heat = &H4
        Pending_Cool = &H5
        Vent_Economizer = &H6
    End Enum

    ''' <summary>
    ''' Types 3 to 6 and 0 have no member, so a setpoint type byte in that range converts unnamed.
    ''' </summary>
    Friend Enum ZW_Thermostat_Setpoint_Set_Type As Byte
        v1_Heating_1 = &H1
        v1_Cooling_1 = &H2
        v1_Furnace = &H7
        v1_Dry_Air = &H8
        v1_Moist_Air = &H9
        v1_Auto_Changeover = &HA
        v2_Energy_Save_Heating = &HB
        v2_Energy_Save_Cooling = &HC
        v2_Away_Heating = &HD
        v3_Away_Cooling = &HE
        v3_Full_Power = &HF
    End Enum

    ''' <summary>Bits of the Setpoint Supported Report bitmask: bit 1 is heating, bit 3 furnace.</summary>
    Friend Enum ZW_Thermostat_Setpoint_Supported_Bitmask
        v1_Heating_1 = &H2
        v1_Cooling_1 = &H4
        v1_Furnace = &H8
        v1_Dry_Air = &H10
        v1_Moist_Air = &H20
        v1_Auto_Changeover = &H40
        v2_Energy_Save_Heating = &H80
        v2_Energy_Save_Cooling = &H100
        v2_Away_Heating = &H200
    End Enum

    Friend Enum ZW_Therm_Modes
        ''' <summary>
        ''' &amp;HFE and &amp;HFF lie above every mode in ZW_Thermostat_Mode_Type (at most &amp;HF),
        ''' so they cannot be mistaken for a real mode.
        ''' </summary>
        Invalid_Mode = &HFE
        mode_not_supported = &HFF
    End Enum

    Friend Enum ZW_Therm_Fan_Modes
        Not_Programmed = &HFE
        Mode_Not_Supported = &HFF
    End Enum

    ''' <summary>
    ''' Values 0 to 2 line up with the override enums below, which use No_Override,
    ''' Temporary_Override and Permanent_Override. Reserved at 3 has no counterpart there.
    ''' </summary>
    Friend Enum ZW_CLIMATE_CONTROL_SCHEDULE_Type As Byte
        No_Setback = 0
        Temp_Setback = 1
        Perm_Setback = 2
        Reserved = 3
    End Enum

    Friend Enum CLIMATE_CONTROL_SCHEDULE_OVERRIDE_SET_Type As Byte
        No_Override = 0
        Temporary_Override = 1
        Permanent_Override = 2
    End Enum

    ''' <summary>
    ''' Same numbers as CLIMATE_CONTROL_SCHEDULE_OVERRIDE_SET_Type, so a value converts between the
    ''' two unchanged.
    ''' </summary>
    Friend Enum THERMOSTAT_SETBACK_REPORT_SETBACK_TYPE As Byte
        No_Override = 0
        Temporary_Override = 1
        Permanent_Override = 2
    End Enum

    ''' <summary>
    ''' Only 0, &amp;H79, &amp;H7A and &amp;H7F are named. Any other state byte converts to this
    ''' type without a name.
    ''' </summary>
    Friend Enum THERMOSTAT_SETBACK_REPORT_SETBACK_STATE As Byte
        SetBack = 0
        Frost_Protection = &H79
        Energy_Saving_Mode = &H7A
        Unused = &H7F
    End Enum
#End Region

#Region "Notification types and events"
    Friend Enum ZW_NOTIFICATION_TYPE As Byte
        Reserved = &H0
        Smoke = &H1
        CO = &H2
        CO2 = &H3
        Heat = &H4
        Water = &H5
        Access_Control = &H6
        Home_Security = &H7
        ''' <summary>
        ''' MOTION_SENSOR shares &amp;H7 with Home_Security, so ToString on 7 may return either
        ''' name.
        ''' </summary>
        MOTION_SENSOR = &H7
        Power_Management = &H8
        System = &H9
        Emergency = &HA
        Clock = &HB
        Appliance = &HC
        Home_Health = &HD
        Siren = &HE
        Water_Valve = &HF
        Weather_Alarm = &H10
        Irrigation = &H11
        Gas_Alarm = &H12
        Pest_Control = &H13
        Light_Detected = &H14
        First = &HFF
    End Enum

    Friend Enum NOTIFICATION_EVENT_SMOKE As Byte
        Smoke_1_s_location_DATA = 1
        Smoke = 2
        Smoke_test = 3
    End Enum

    ''' <summary>
    ''' Values 1 to 3 have the same order and numbers as NOTIFICATION_EVENT_SMOKE. This enum
    ''' continues with the replacement, silence and maintenance events up to 8.
    ''' </summary>
    Friend Enum NOTIFICATION_EVENT_SMOKE_ALARM As Byte
        Smoke_Detected_DATA = 1
        Smoke_Detected = 2
        Smoke_Alarm_Test = 3
        Replacement_Required = 4
        Replacement_Required_End_Of_Life = 5
        Alarm_Silenced = 6
        Maintenance_Required_Periodic_Inspection = 7
        Maintenance_Required_Dust_In_Device = 8
    End Enum

    Friend Enum NOTIFICATION_EVENT_CO As Byte
        CO_1_s_location_DATA = 1
        CO = 2
        CO_test = 3
    End Enum

    Friend Enum NOTIFICATION_EVENT_CO_ALARM As Byte
        CO_Detected_DATA = 1
        CO_Detected = 2
        CO_Test = 3
        Replacement_Required = 4
        Replacement_Required_End_Of_Life = 5
        Alarm_Silenced = 6
        Maintenance_Required_Periodic_Inspection = 7
    End Enum

    Friend Enum NOTIFICATION_EVENT_CO2 As Byte
        CO2_1_s_location_DATA = 1
        CO2 = 2
        CO2_test = 3
    End Enum

    Friend Enum NOTIFICATION_EVENT_CO2_ALARM As Byte
        CO2_Detected_DATA = 1
        CO2_Detected = 2
        CO2_Test = 3
        Replacement_Required = 4
        Replacement_Required_End_Of_Life = 5
        Alarm_Silenced = 6
        Maintenance_Required_Periodic_Inspection = 7
    End Enum

    Friend Enum NOTIFICATION_EVENT_HEAT_ALARM As Byte
        ''' <summary>
        ''' Each _DATA member is numbered one below its plain form, for example
        ''' Overheat_Detected_DATA 1 and Overheat_Detected 2. Events 7 to 11 have no _DATA pair.
        ''' </summary>
        Overheat_Detected_DATA = 1
        Overheat_Detected = 2
        Rapid_Temperature_Rise_DATA = 3
        Rapid_Temperature_Rise = 4
        Under_Heat_Detected_DATA = 5
        Under_Heat_Detected = 6
        Heat_Alarm_Test = 7
        Replacement_Required_End_Of_Life = 8
        Alarm_Silenced = 9
        Maintenance_Required_Dust_In_Device = 10
        Maintenance_Required_Periodic_Inspection = 11
        Rapid_Temperature_Fall_DATA = 12
        Rapid_Temperature_Fall = 13
    End Enum

    Friend Enum NOTIFICATION_EVENT_WATER_ALARM As Byte
        Water_Leak_Detected_DATA = 1
        Water_Leak_Detected = 2
        Water_Level_Dropped_DATA = 3
        Water_Level_Dropped = 4
        Replace_Water_Filter = 5
        Water_Flow_Alarm = 6
        Water_Pressure_Alarm = 7
        Water_Temperature_Alarm = 8
        Water_Level_Alarm = 9
        Sump_Pump_Active = 10
        Sump_Pump_Failure = 11
    End Enum

    Friend Enum NOTIFICATION_EVENT_ACCESS_CONTROL As Byte
        No_Event = &H0
        Manual_Lock_Operation = &H1
        Manual_Unlock_Operation = &H2
        RF_Lock_Operation = &H3
        RF_Unlock_Operation = &H4
        Door_Lock_locked_Operation_Code = &H5
        Door_Lock_unlocked_Operation_Code = &H6
        Manual_Not_Fully_Locked_Operation = &H7
        RF_Not_Fully_Locked_Operation = &H8
        Auto_Lock_Locked_Operation = &H9
        Auto_Lock_Not_Fully_Locked_Operation = &HA
        Lock_Jammed = &HB
        All_User_Codes_Deleted = &HC
        Single_User_Code_Deleted = &HD
        New_User_Code_Enter_Key_Pressed = &HE
        New_User_Code_Not_Added_Duplicate = &HF
        Keypad_Temporary_Disabled = &H10
        Keypad_Busy = &H11
        Enter_New_User_Code__while_programming_a_user_code_ = &H12
        Manually_Entered_Code_Exceeds_Limit = &H13
        Unlock_By_RF_With_Invalid_User_Code = &H14
        Locked_By_RF_With_Invalid_User_Code = &H15
        Open = &H16
        Closed = &H17
        ''' <summary>
        ''' Events jump from &amp;H17 to &amp;H40 for the barrier group, so &amp;H18 to &amp;H3F
        ''' have no member.
        ''' </summary>
        Barrier_Initializing_DATA = &H40
        Barrier_Operation_Force_Exceeded = &H41
        Barrier_Motor_Time_Limit_Exceeded_DATA = &H42
        Barrier_Mechanical_Limits_Exceeded = &H43
        Barrier_Operation_Not_Allowed_UL = &H44
        Barrier_Unattended_Operation_Disabled_UL = &H45
        Barrier_Device_Malfunction = &H46
        Barrier_Vacation_Mode_DATA = &H47
        Barrier_Safety_Beam_Obstacle_DATA = &H48
        Barrier_Sensor_Not_Detected_Supervisory_Error_DATA = &H49
        Barrier_Sensor_Low_Battery_Warning_DATA = &H4A
        Barrier_Short_In_Wall_Station_Wires = &H4B
        Barrier_Associated_With_Non_ZWave_Remote = &H4C
    End Enum

    Friend Enum NOTIFICATION_EVENT_HOME_SECURITY As Byte
        No_Event = &H0
        Intrusion_DATA = &H1
        Intrusion = &H2
        Tampering_Cover_Removed = &H3
        Tampering_Invalid_Code = &H4
        Glass_Breakage_DATA = &H5
        Glass_Breakage = &H6
        Motion_DATA = &H7
        Motion_Detected = &H8
        Tampering_Product_Moved = &H9
    End Enum

    Friend Enum NOTIFICATION_EVENT_POWER_MANAGEMENT As Byte
        Power_Applied = 1
        AC_Mains_Disconnected = 2
        AC_Mains_Reconnected = 3
        Surge_Detected = 4
        Voltage_Drop_Drift = 5
        Over_Current_Detected = 6
        Over_Voltage_Detected = 7
        Over_Load_Detected = 8
        Load_Error = 9
        Replace_Battery_Soon = 10
        Replace_Battery_Now = 11
        Battery_Is_Charging = 12
        Battery_Is_Fully_Charged = 13
        Charge_Battery_Soon = 14
        Charge_Battery_Now = 15
    End Enum

    Friend Enum NOTIFICATION_EVENT_SYSTEM As Byte
        Hardware_Failure = 1
        Software_Failure = 2
        Hardware_Failure_DATA = 3
        Software_Failure_DATA = 4
        Heartbeat = 5
        Tampering_Product_Cover_Removed = 6
        Emergency_Shutoff = 7
    End Enum

    Friend Enum NOTIFICATION_EVENT_EMERGENCY_ALARM As Byte
        Contact_Police = 1
        Contact_Fire_Service = 2
        Contact_Medical_Service = 3
    End Enum

    Friend Enum NOTIFICATION_EVENT_CLOCK As Byte
        Wake_Up_Alert = 1
        Timer_Ended = 2
        Time_hour_minute_Date_Date_year = 3
    End Enum

    Friend Enum NOTIFICATION_EVENT_APPLIANCE As Byte
        Program_Started = 1
        Program_In_Progress = 2
        Program_Completed = 3
        Replace_Main_Filter = 4
        Failure_To_Set_Target_Temperature = 5
        Supplying_Water = 6
        Water_Supply_Failure = 7
        Boiling = 8
        Boiling_Failure = 9
        Washing = 10
        Washing_Failure = 11
        Rinsing = 12
        Rinsing_Failure = 13
        Draining = 14
        Draining_Failure = 15
        Spinning = 16
        Spinning_Failure = 17
        Drying = 18
        Drying_Failure = 19
        Fan_Failure = 20
        Compressor_Failure = 21
    End Enum

    Friend Enum NOTIFICATION_EVENT_HOME_HEALTH As Byte
        Leaving_Bed = 1
        Sitting_On_Bed = 2
        Lying_On_Bed = 3
        Posture_Changed = 4
        Sitting_On_Bed_Edge = 5
        Volatile_Organic_Compound_Level_DATA = 6
    End Enum

    Friend Enum NOTIFICATION_EVENT_SIREN As Byte
        Siren_Active = 1
    End Enum

    Friend Enum NOTIFICATION_EVENT_WATER_VALVE As Byte
        Valve_Operation = 1
        Master_Valve_Operation = 2
        Valve_short_Circuit = 3
        Master_Valve_short_Circuit = 4
        Valve_Current_Alarm = 5
        Master_Valve_Current_Alarm = 6
    End Enum

    Friend Enum NOTIFICATION_EVENT_WEATHER_ALARM As Byte
        Rain_Alarm = 1
        Moisture_Alarm = 2
        Freeze_Alarm = 3
    End Enum

    Friend Enum NOTIFICATION_EVENT_IRRIGATION As Byte
        Schedule_Started = 1
        Schedule_Finished = 2
        Valve_Table_Run_Started = 3
        Valve_Table_Run_Finished = 4
        Device_Not_Configured = 5
        High_Flow = 6
        Low_Flow = 7
        Leak_Detected = 8
        Maintenance = 9
    End Enum

    Friend Enum NOTIFICATION_EVENT_GAS_ALARM As Byte
        ''' <summary>
        ''' Each location_Provided member sits one below its plain form, for example 1 and 2 for
        ''' combustible gas. The same pattern repeats in the pest control enum below.
        ''' </summary>
        Combustible_gas_detected_location_Provided = 1
        Combustible_Gas_Detected = 2
        Toxic_gas_detected_location_Provided = 3
        Toxic_Gas_Detected = 4
        Gas_Alarm_Test = 5
        Replacement_Required = 6
    End Enum

    Friend Enum NOTIFICATION_EVENT_PEST_CONTROL As Byte
        Trap_armed_location_provided = 1
        Trap_Armed = 2
        Trap_re_arm_required_location_Provided = 3
        Trap_Re_Arm_Required = 4
        Pest_detected_location_Provided = 5
        Pest_Detected = 6
        Pest_exterminated_location_Provided = 7
        Pest_Exterminated = 8
    End Enum

    Friend Enum NOTIFICATION_EVENT_LIGHT_DETECTED As Byte
        Light_Detected = 1
        Light_Color_Transition_Detected = 2
    End Enum
#End Region


#Region "Command ids of the command classes"
    Friend Enum ZWMsg As Byte
        ''' <summary>
        ''' The two values of the frame type byte distinguish a request from a response.
        ''' </summary>
        ZW_REQUEST = &H0
        ZW_RESPONSE = &H1
    End Enum

    Friend Enum SWITCH_BINARY_ENUM As Byte
        ''' <summary>
        ''' Set, Get and Report as 1, 2 and 3 recur in POWERLEVEL, PROTECTION and the thermostat
        ''' command enums below.
        ''' </summary>
        SWITCH_BINARY_SET = &H1
        SWITCH_BINARY_GET = &H2
        SWITCH_BINARY_REPORT = &H3
    End Enum

    Friend Enum SWITCH_MULTILEVEL_ENUM As Byte
        SWITCH_MULTILEVEL_SET = &H1
        SWITCH_MULTILEVEL_GET = &H2
        SWITCH_MULTILEVEL_REPORT = &H3
        SWITCH_MULTILEVEL_START_LEVEL_CHANGE = &H4
        SWITCH_MULTILEVEL_STOP_LEVEL_CHANGE = &H5
        SWITCH_MULTILEVEL_SUPPORTED_GET = &H6
        SWITCH_MULTILEVEL_SUPPORTED_REPORT = &H7
    End Enum

    Friend Enum Metering_Command As Byte
        METER_GET = &H1
        METER_REPORT = &H2
        ''' <summary>
        ''' Reset is &amp;H5, so &amp;H3 and &amp;H4 have no member here.
        ''' </summary>
        METER_RESET = &H5
    End Enum

    Friend Enum ZW_ThermostatModeCmd As Byte
        MODE_SET = &H1
        MODE_GET = &H2
        MODE_REPORT = &H3
        MODE_SUPPORTED_GET = &H4
        MODE_SUPPORTED_REPORT = &H5
    End Enum

    Friend Enum ZW_ThermostatOperatingStateCmd As Byte
        ''' <summary>
        ''' Starts at 2, with no set command.
        ''' </summary>
        OPERATING_STATE_GET = &H2
        OPERATING_STATE_REPORT = &H3
    End Enum

    Friend Enum ZW_ThermostatSetpointCmd As Byte
        SETPOINT_SET = &H1
        SETPOINT_GET = &H2
        SETPOINT_REPORT = &H3
        SETPOINT_SUPPORTED_GET = &H4
        SETPOINT_SUPPORTED_REPORT = &H5
    End Enum

    Friend Enum ZW_ThermostatFanModeCmd As Byte
        FAN_MODE_SET = &H1
        FAN_MODE_GET = &H2
        FAN_MODE_REPORT = &H3
        FAN_MODE_SUPPORTED_GET = &H4
        FAN_MODE_SUPPORTED_REPORT = &H5
    End Enum

    Friend Enum ZW_ThermostatFanStateCmd As Byte
        FAN_STATE_GET = &H2
        FAN_STATE_REPORT = &H3
    End Enum

    Friend Enum ScheduleCommand As Byte
        SCHEDULE_CHANGED_GET = &H4
        SCHEDULE_CHANGED_REPORT = &H5
    End Enum

    Friend Enum ZW_ThermostatSetbackCmd As Byte
        SETBACK_SET = &H1
        SETBACK_GET = &H2
        SETBACK_REPORT = &H3
    End Enum

    Friend Enum ZW_ASSOCIATION_GRP_INFO As Byte
        ''' <summary>
        ''' Gets are odd and reports even, each report one above its get, for example NAME_GET 1 and
        ''' NAME_REPORT 2.
        ''' </summary>
        ASSOCIATION_GROUP_NAME_GET = &H1
        ASSOCIATION_GROUP_NAME_REPORT = &H2
        ASSOCIATION_GROUP_INFO_GET = &H3
        ASSOCIATION_GROUP_INFO_REPORT = &H4
        ASSOCIATION_GROUP_COMMAND_LIST_GET = &H5
        ASSOCIATION_GROUP_COMMAND_LIST_REPORT = &H6
    End Enum

    Friend Enum ApplicationCommandHandler_Command As Byte
        MANUFACTURER_SPECIFIC_GET = &H4
        MANUFACTURER_SPECIFIC_REPORT = &H5
    End Enum

    Friend Enum NOTIFICATION_CMD As Byte
        ''' <summary>
        ''' The brackets on [GET] and [SET] are needed because Get and Set are VB keywords.
        ''' </summary>
        [GET] = &H4
        REPORT = &H5
    End Enum

    Friend Enum POWERLEVEL As Byte
        [SET] = &H1
        [GET] = &H2
        REPORT = &H3
        TEST_NODE_SET = &H4
        TEST_NODE_GET = &H5
        TEST_NODE_REPORT = &H6
    End Enum

    Friend Enum PROTECTION As Byte
        [SET] = &H1
        [GET] = &H2
        REPORT = &H3
    End Enum

    Friend Enum ClockCommand As Byte
        Time_Date_Set = &H4
        Time_Date_Get = &H5
    End Enum

    Friend Enum ClockReportCommand As Byte
        Time_Date_Report = &H6
    End Enum

    Friend Enum ZW_ASSOCIATION As Byte
        ASSOCIATION_SET = &H1
        ASSOCIATION_GET = &H2
        ASSOCIATION_REPORT = &H3
        ASSOCIATION_REMOVE = &H4
        ASSOCIATION_GROUPINGS_GET = &H5
        ASSOCIATION_GROUPINGS_REPORT = &H6
        ''' <summary>
        ''' Jumps from &amp;H6 to &amp;HB, so &amp;H7 to &amp;HA convert to this type without a
        ''' name.
        ''' </summary>
        ASSOCIATION_SPECIFIC_GROUP_GET = &HB
        ASSOCIATION_SPECIFIC_GROUP_REPORT = &HC
    End Enum

    Friend Enum ZW_MULTI_CHANNEL_ASSOCIATION As Byte
        ''' <summary>
        ''' Values 1 to 6 match ZW_ASSOCIATION one for one, from ASSOCIATION_SET to
        ''' ASSOCIATION_GROUPINGS_REPORT. There are no members for the specific-group commands
        ''' &amp;HB and &amp;HC.
        ''' </summary>
        MULTI_CHANNEL_ASSOCIATION_SET = &H1
        MULTI_CHANNEL_ASSOCIATION_GET = &H2
        MULTI_CHANNEL_ASSOCIATION_REPORT = &H3
        MULTI_CHANNEL_ASSOCIATION_REMOVE = &H4
        MULTI_CHANNEL_ASSOCIATION_GROUPINGS_GET = &H5
        MULTI_CHANNEL_ASSOCIATION_GROUPINGS_REPORT = &H6
    End Enum

    Friend Enum SIMPLE_AV_COMMANDS As Byte
        SIMPLE_AV_CONTROL_SET = &H1
    End Enum

    ''' <summary>Start of a Serial API frame.</summary>
    Friend Const SOF As Byte = &H1
    ''' <summary>
    ''' As Byte constants they compare directly with a byte of a received frame without a cast. The
    ''' version class is &amp;H86, with Get &amp;H11 and Report &amp;H12.
    ''' </summary>
    Friend Const CmdClassVersion_Version As Byte = &H86
    Friend Const CmdVersion_Version_Get As Byte = &H11
    Friend Const CmdVersion_Version_Report As Byte = &H12
    Friend Const CmdClassWakeUp As Byte = &H84
    ''' <summary>
    ''' Interval report &amp;H6 and capabilities report &amp;HA belong to the wake up class &amp;H84
    ''' declared just above.
    ''' </summary>
    Friend Const CmdWakeUp_Interval_Report As Byte = &H6
    Friend Const CmdWakeUp_Capabilities_Report As Byte = &HA
    Friend Const CmdClassZWavePlus As Byte = &H5E
    Friend Const CmdZWavePlus_Info_Report As Byte = &H2
#End Region

#Region "Small structures"
    ''' <summary>Key of a pending Serial API request: the function id and the callback (send) id.</summary>
    Friend Structure ZW_Response_Frame_Keys
        ''' <summary>
        ''' Two keys holding the same FuncID and SendID compare equal under the default structure
        ''' Equals, so a key can be rebuilt from a response frame and matched by value.
        ''' </summary>
        Public FuncID As Zensys.ZWave.Enums.FUNC
        Public SendID As Byte
    End Structure

    ''' <summary>One device of a scene with the level to set.</summary>
    Friend Structure ScenePair
        ''' <summary>
        ''' Copying a ScenePair copies Node, Instance and Level, but zd is a reference, so both
        ''' copies point to the same device object.
        ''' </summary>
        Public zd As clsZWaveDevice
        Public Node As Byte
        Public Instance As Integer
        Public Level As Integer
        Public SetValueIfSuccess As Double
        Public Do_Update As Boolean
    End Structure

    ''' <summary>One device command: the device, its HS control and the value to record on success.</summary>
    Friend Structure ZWExecSet
        ''' <summary>
        ''' As with ScenePair, copying this structure copies the numbers while zd still refers to
        ''' the same device object.
        ''' </summary>
        Public zd As clsZWaveDevice
        Public CAPI As HomeSeerAPI.CAPI.CAPIControl
        Public Node As Byte
        Public Instance As Integer
        Public CC As Zensys.ZWave.CommandClasses.Types
        Public SetValueSuccess As Double
        Public Do_Update As Boolean
    End Structure

    ''' <summary>A Z-Wave library version: major and minor number, beta and patch text, and SDK number.</summary>
    <Serializable()> Friend Structure ZWVersionInfo
        ''' <summary>
        ''' VerMajor and ZDK are Single, so a value such as 6.51 is stored with binary rounding.
        ''' Comparing either with a Double literal using = can then be False, whereas VerMinor is an
        ''' exact Integer.
        ''' </summary>
        Public VerMajor As Single
        Public VerMinor As Integer
        ''' <summary>
        ''' Beta and Patch default to Nothing, not an empty string, in a new structure.
        ''' </summary>
        Public Beta As String
        Public Patch As String
        Public ZDK As Single
    End Structure

    ''' <summary>A wake-up notification: the device that woke and when.</summary>
    Friend Class WakeUp_Object
        Public zd As clsZWaveDevice
        Public DateTime As Date
    End Class

    ''' <summary>The nodes to reach through one interface.</summary>
    Friend Structure ZWAPINodes
        Public ZWAPI As ZWaveAPI
        ''' <summary>
        ''' colNodes is Nothing in a new structure and has to be assigned a list before Add is
        ''' called on it.
        ''' </summary>
        Public colNodes As List(Of Byte)
    End Structure

    ''' <summary>One product database row.</summary>
    Friend Structure strDeviceData
        ''' <summary>
        ''' Valid is False in a new structure, so a row that was never filled in reads as invalid.
        ''' </summary>
        Public Valid As Boolean
        Public Cert_ID As String
        Public Poll_Interval As Integer
        Public Prod_Image As String
        Public Prod_Image_Large As String
    End Structure

    <Serializable()> Friend Structure strNeighbor_Rating
        Public Rating As eNeighbor_Rating
        ''' <summary>
        ''' NetNodes is an Integer, but NetNodesSameIF and Neighbors are Byte, so those two counts
        ''' are limited to 255.
        ''' </summary>
        Public NetNodes As Integer
        Public NetNodesSameIF As Byte
        Public Neighbors As Byte
        Public NName As String
        Public NNum As String
    End Structure

    ''' <summary>Wake Up intervals a device reports, in seconds.</summary>
    <Serializable()> Friend Structure strWakeUp_Supported
        ''' <summary>
        ''' ValidData is False in a new structure, so an all-default value reads as having no
        ''' wake-up data, not as intervals of 0 seconds.
        ''' </summary>
        Public ValidData As Boolean
        Public Version As Integer
        Public Interval_Time As Integer
        Public Minimum_Time As Integer
        Public Maximum_Time As Integer
        Public Default_Time As Integer
    End Structure

    <Serializable()> Friend Structure Get_Associations_Return
        ''' <summary>
        ''' Success is False and NodeList is Nothing by default, so NodeList should be read only
        ''' after Success is True.
        ''' </summary>
        Public Success As Boolean
        Public GroupID As Byte
        Public MaxNodes As Integer
        Public NodeList As Class_NoObfuscation.AssNodeEnd()
    End Structure

    <Serializable()> Friend Structure ZW_CLIMATE_CONTROL_SCHEDULE_SETBACK_REPORT
        ''' <summary>
        ''' ValidReport is False by default. SBType then reads as No_Setback (0), and Setback is
        ''' Nothing.
        ''' </summary>
        Public ValidReport As Boolean
        Public SBType As ZW_CLIMATE_CONTROL_SCHEDULE_Type
        Public Setback As String
        Public SetbackValue As Double
    End Structure
#End Region

End Module
End Namespace
