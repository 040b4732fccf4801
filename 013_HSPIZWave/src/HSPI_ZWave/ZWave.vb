Imports System.Collections.Concurrent
Imports HomeSeerAPI
Imports Scheduler
Imports System.Web
Imports HSPI_ZWave.ZW_Product_Constants


Namespace HSPI_ZWave
''' <summary>
''' Each flag is its own bit, so several can arrive Or'ed together in one value. Test each flag with
''' And rather than with equality.
''' </summary>
<Serializable()> Friend Enum eReceiveFlags
    flag_None = &H0
    flag_CRC16 = &H1
    flag_MultiChannel = &H2
    flag_MultiCommand = &H4
    flag_Security = &H8
    flag_Transport = &H10
    flag_supervision = &H20
End Enum

''' <summary>
''' A value outside 0 to 3 matches no control kind.
''' </summary>
Public Enum control_type_value
    textbox = 0
    droplist = 1
    checkbox = 2
    header = 3
End Enum

Public Enum droplist_range_options
    range = 0
    options = 1
End Enum

Public Module ZW_ControllerConst
    ''' <summary>
    ''' Each action is identified by its number, not by its place in the list. ff_Network_Erase
    ''' takes 33 although it is listed after the interface entries, so a new action needs an unused
    ''' number, not a renumbering.
    ''' </summary>
    <Serializable()> Public Enum enumMM
        aa_No_Action = 0
        ' Devices
        bb_Devices = 1
        bb_Import_Scan = 2
        bb_Add_Node = 3
        bb_Add_Node_Unsecure = 4
        bb_Remove_Node = 5
        bb_Rescan_Light = 6
        bb_Rescan_Full = 7
        bb_Include_Button = 8
        xx_line = 9
        ' Network Health
        cc_Optimize = 10
        cc_Test_Connectivity = 11
        cc_Optimize_Network = 12
        cc_Optimize_Network_Full = 13
        xx_line1 = 14
        ' Replicate
        dd_Replicate = 15
        dd_Replicate_Receive = 16
        dd_Replicate_Send = 17
        dd_Replicate_Shift_Primary = 18
        ' Sync
        ee_Sync = 19
        ee_Sync_All = 20
        ee_Sync_Single_IFace = 21
        ff_Network = 22
        xx_line3 = 23
        ff_Network_Backup = 24
        ff_Network_Restore = 25
        ff_Network_MoveNet = 26
        ff_Network_Create_Inclusion = 27
        ' Interface Restart
        gg_Interface = 28
        xx_line4 = 29
        gg_Interface_Restart_Single = 30
        gg_Interface_Restart_All_Network = 31
        gg_Interface_Restart_All = 32
        ff_Network_Erase = 33
    End Enum

    Friend Enum ADD_NODE_NETWORK_mode As Byte
        ADD_NODE_ANY = &H1
        ADD_NODE_STOP = &H5
        ADD_NODE_STOP_FAILED = &H6
        ADD_NODE_OPTION_HIGH_POWER = &H80
        ADD_NODE_OPTION_NETWORK_WIDE = &H40
        ADD_NODE_SMART_START = &H9
        ADD_NODE_ANY_S2 = &H8
        ''' <summary>
        ''' The mode sits in the low bits and the option bits are Or'ed onto it: 129 is &amp;H80 Or
        ''' &amp;H1, and 193 is &amp;H80 Or &amp;H40 Or &amp;H1.
        ''' </summary>
        ADD_NODE_ANY_HIGH_POWER = 129
        ADD_NODE_ANY_HIGH_POWER_NWI = 193
    End Enum

    Friend Enum APPLICATION_COMMAND_RECEIVE_Status As Byte
        ROUTED_BUSY = &H1
        LOW_POWER = &H2
        ''' <summary>
        ''' Only bits 2 and 3 carry the frame type. And the status with TYPE_MASK before comparing
        ''' it to a TYPE_ value: &amp;H09 And &amp;HC gives &amp;H8, which is TYPE_MULTI, while bit
        ''' 0 shows ROUTED_BUSY.
        ''' </summary>
        TYPE_MASK = &HC
        TYPE_SINGLE = &H0
        TYPE_BROAD = &H4
        TYPE_MULTI = &H8
        ''' <summary>
        ''' TYPE_EXPLORE and FOREIGN_FRAME (&amp;H40) lie outside TYPE_MASK and have to be tested
        ''' separately.
        ''' </summary>
        TYPE_EXPLORE = &H10
        FOREIGN_FRAME = 64
    End Enum

    Friend Enum ADD_NODE_NETWORK_Status As Byte
        ADD_NODE_STATUS_LEARN_READY = &H1       ' = used to signal that controller is ready to add/remove another node (not used to report node ID!)
        ADD_NODE_STATUS_NODE_FOUND = &H2        ' = new node signaled 
        ADD_NODE_STATUS_ADDING_SLAVE = &H3      ' = slave successfully added or removed
        ADD_NODE_STATUS_ADDING_CONTROLLER = &H4 ' = controller successfully added or removed
        ADD_NODE_STATUS_PROTOCOL_DONE = &H5     ' = used to signal that the add/remove process is done
        ADD_NODE_STATUS_DONE = &H6              ' = Send last message of add or remove process
        ADD_NODE_STATUS_FAILED = &H7            ' = failure somewhere in the add/remove dialogue 
        ADD_NODE_STATUS_NOT_PRIMARY = &H23      ' = Notification set telling the user that the primary controller must be used to complete this function
        ''' <summary>The plug-in's own value for a node added while the controller was in learn ready; no controller sends it.</summary>
        Node_Added_From_LearnReady = &H81
    End Enum

    Friend Enum Controller_Reset_States As Integer
        NOT_RESET = 0
        RESET_COMPLETE = 1
        ''' <summary>
        ''' The values are not ordered, and RESET_STARTING is negative, so compare against named
        ''' members rather than with greater or less than.
        ''' </summary>
        RESET_STARTING = -2
        RESET_FAILED = 3
    End Enum

    Friend Enum GET_NEIGHBOR_COUNT_Return As Byte
        ''' <summary>
        ''' Both sit at the top of the byte range and signal a failed call, so check for them before
        ''' treating the byte as a count.
        ''' </summary>
        NEIGHBORS_ID_INVALID = &HFE
        NEIGHBORS_COUNT_FAILED = &HFF
    End Enum

    ' transmit options are based on bit masks.  
    Friend Enum transmit_options_values As Byte
        ''' <summary>
        ''' These are bit masks combined with Or. TRANSMT_OPTION_ACK and TRANSMIT_OPTION_ACK both
        ''' equal &amp;H1, and Enum.ToString on a shared value may return either name.
        ''' </summary>
        TRANSMIT_NO_OPTIONS = &H0
        TRANSMT_OPTION_ACK = &H1
        TRANSMIT_OPTION_ACK = &H1
        TRANSMIT_OPTION_LOW_POWER = &H2
        TRANSMIT_OPTION_AUTO_ROUTE = &H4
        TRANSMIT_OPTION_FORCE_ROUTE = &H8
        ''' <summary>
        ''' This works out to &amp;H20 Or &amp;H4 Or &amp;H1 = &amp;H25, and the member after it is
        ''' an alias with the same value.
        ''' </summary>
        HOMESEER_OPTION_ROUTE_ACK = TRANSMIT_OPTION_EXPLORE Or TRANSMIT_OPTION_AUTO_ROUTE Or TRANSMIT_OPTION_ACK
        HOMESEER_OPTION_ROUTE_ACK_EXPLORE = HOMESEER_OPTION_ROUTE_ACK
        TRANSMIT_OPTION_NO_ROUTE = &H10
        TRANSMIT_OPTION_EXPLORE = &H20
        ''' <summary>
        ''' &amp;H10 Or &amp;H1 = &amp;H11, which is an acknowledged send with no routing.
        ''' </summary>
        HOMESEER_OPTION_REPLICATION = TRANSMIT_OPTION_NO_ROUTE Or TRANSMIT_OPTION_ACK
    End Enum

    Friend Enum RR As Byte
        Request = &H1
        Response = &H2
    End Enum

    Friend Enum SEND_DATA_Status As Byte
        TRANSMIT_COMPLETE_OK = &H0	            ' transmission complete & ACK received 
        TRANSMIT_COMPLETE_NO_ACK = &H1	        ' transmission complete, ACK not received 
        TRANSMIT_COMPLETE_FAIL = &H2	        ' transmission failed 
        TRANSMIT_ROUTING_NOT_IDLE = &H3         ' customer defined, it is signaled directly from the Z-Wave 
        TRANSMIT_COMPLETE_NOROUTE = &H4         ' transmission failed, no route
        TRANSMIT_COMPLETE_HOP_0_FAIL = &H5      ' transmission failed, no route
        TRANSMIT_COMPLETE_HOP_1_FAIL = &H6      ' transmission failed, no route
        TRANSMIT_COMPLETE_HOP_2_FAIL = &H7      ' transmission failed, no route
        TRANSMIT_COMPLETE_HOP_3_FAIL = &H8      ' transmission failed, no route
        TRANSMIT_COMPLETE_HOP_4_FAIL = &H9      ' transmission failed, no route
        TRANSMIT_COMPLETE_NAK = &HA             ' transmission failed, NAK

        ''' <summary>
        ''' Both custom codes lie above the protocol range &amp;H0 to &amp;HA, so they never clash
        ''' with a reported status. A Byte field defaults to 0, which reads as TRANSMIT_COMPLETE_OK,
        ''' so Unset has to be assigned explicitly to mean there is no result yet.
        ''' </summary>
        RESPONSE_ERROR = 98                     ' customer defined, not zwave, but we need a number
        Unset = 99                              ' customer defined, not zwave, but need a default for data struct
    End Enum

    Friend Enum ApplicationNodeInformation_deviceOptionMask As Byte
        ''' <summary>
        ''' NOT_LISTENING is 0 and cannot be detected with And. A node is not listening when the
        ''' LISTENING bit is clear.
        ''' </summary>
        APPLICATION_NODEINFO_NOT_LISTENING = &H0
        APPLICATION_NODEINFO_LISTENING = &H1
        APPLICATION_NODEINFO_OPTIONAL_FUNCTIONALITY = &H2
        APPLICATION_FREQ_LISTENING_MODE_1000ms = &H10
        APPLICATION_FREQ_LISTENING_MODE_250ms = &H20
    End Enum

    Friend Enum GET_ROUTING As Byte
        INFO_REMOVE_BAD = &H1
        INFO_REMOVE_NON_REPS = &H2
        INFO_REMOVE_9600 = &H4
    End Enum

    Friend Enum SDMetaMulti
        ''' <summary>
        ''' Numbering starts at 1, so the members run from 1 to 5 and a default 0 matches none of
        ''' them.
        ''' </summary>
        SendData = 1
        SendData_Meta
        SendData_Multi
        SendData_Multi_Bridge
        SendData_Bridge
    End Enum

    ' Network Management
    Friend Enum LEARN_MODE_Mode As Byte
        ''' <summary>
        ''' The members take the implicit values 0, 1 and 2, so SET_LEARN_MODE_DISABLE is 0.
        ''' </summary>
        SET_LEARN_MODE_DISABLE   ' sometimes ZW_SET_DEFAULT is used!!
        SET_LEARN_MODE_CLASSIC
        SET_LEARN_MODE_NWI
    End Enum

    ''' <summary>Security scheme numbers of the Security Scheme Get/Report/Inherit commands.</summary>
    Friend Enum SECURITY_SCHEME As Byte
        ZW_SECURITY_SCHEME_0 = &H0
    End Enum

    Friend Enum LEARN_MODE_Status As Byte
        LEARN_MODE_STARTED = &H1                          ' Learn mode has started - can be used to display a message to the user that the action has begun
        LEARN_MODE_DONE = &H6                             ' done
        LEARN_MODE_FAILED = &H7                           ' failed
        LEARN_MODE_DELETED = &H80                         ' failed - this is an undocumentated response not shown in ZW_SelfPrograming_12.pdf, it is found page 67 of ZW_Controller_API_3.98. 
    End Enum

    Friend Enum HOMESEER_REPLICATION_Status As Byte
        ''' <summary>
        ''' STARTED, DONE and FAILED all equal &amp;HFF. A received &amp;HFF cannot tell them apart,
        ''' and comparing against any one of them matches all three, so the surrounding state has to
        ''' decide which one applies.
        ''' </summary>
        REPLICATION_STARTED = &HFF                                                    ' (Custom. Is returned while REPLICATION_NODE_FOUND or REPLICATION_ADDING_CONTROLLER or REPLICATION_ADDING_SLAVE are processing.)
        REPLICATION_NODE_FOUND = &H2                                                  ' Node Found
        REPLICATION_ADDING_SLAVE = &H3                                                ' Replication Adding Slave
        REPLICATION_ADDING_CONTROLLER = &H4                                           ' Replication Adding Controller
        REPLICATION_LEARNED_PROTOCOL_DONE = &H5                                       ' Replication last Slave/Controller detected
        REPLICATION_DONE = &HFF                                                       ' Replication completed successfully
        REPLICATION_FAILED = &HFF                                                     ' Replication failed.
        REPLICATION_NOT_STARTED = &H8                                                 ' Replication failed to start.
        REPLICATION_ERROR_NOT_PRIMARY = &H23                                          ' Replication failed to start because the controller is not the primary.
        REPLICATION_SEND_APP_INFO = &H5A
        REPLICATION_RECEIVE_APP_INFO = &H5B
        REPLICATION_APP_INFO_COMPLETE = &H5C
        REPLICATION_APP_INFO_ERROR = &H63
        REPLICATION_ERROR = &HEE
        REPLICATION_ABORT = &HAA
        REPLICATION_LEARN_MODE_DELETED = &H80
    End Enum

    Friend Enum REMOVE_NODE_NETWORK_mode As Byte
        REMOVE_NODE_ANY = &H1
        REMOVE_NODE_CONTROLLER = &H2
        REMOVE_NODE_SLAVE = &H3
        REMOVE_NODE_STOP = &H5
    End Enum

    Friend Enum REMOVE_NODE_NETWORK_Status As Byte
        ''' <summary>
        ''' These are the same codes as ADD_NODE_NETWORK_Status, except that &amp;H5 has no member
        ''' here.
        ''' </summary>
        REMOVE_NODE_STATUS_LEARN_READY = &H1       ' = used to signal that controller is ready to add/remove another node (not used to report node ID!)
        REMOVE_NODE_STATUS_NODE_FOUND = &H2        ' = new node signaled 
        REMOVE_NODE_STATUS_REMOVING_SLAVE = &H3      ' = slave successfully added or removed
        REMOVE_NODE_STATUS_REMOVING_CONTROLLER = &H4 ' = controller successfully added or removed
        REMOVE_NODE_STATUS_DONE = &H6              ' = Send last message of add or remove process
        REMOVE_NODE_STATUS_FAILED = &H7            ' = failure somewhere in the add/remove dialogue 
        REMOVE_NODE_STATUS_NOT_PRIMARY = &H23      ' = Notification set telling the user that the primary controller must be used to complete this function
    End Enum

    Friend Enum REQUEST_NODE_NEIGHBOR_UPDATE_status As Byte
        REQUEST_NEIGHBOR_UPDATE_STARTED = &H21       ' = request.
        REQUEST_NEIGHBOR_UPDATE_DONE = &H22
        REQUEST_NEIGHBOR_UPDATE_FAILED = &H23
        ''' <summary>
        ''' &amp;HA is the same number as SEND_DATA_Status.TRANSMIT_COMPLETE_NAK.
        ''' </summary>
        REQUEST_NEIGHBOR_UPDATE_NAK = &HA
    End Enum

    Friend Enum REQUEST_NETWORK_UPDATE_Status As Byte
        ZW_SUC_UPDATE_DONE = &H0
        ZW_SUC_UPDATE_ABORT = &H1
        ZW_SUC_UPDATE_WAIT = &H2
        ZW_SUC_UPDATE_DISABLED = &H3
        ZW_SUC_UPDATE_OVERFLOW = &H4
        ''' <summary>No answer yet.</summary>
        REQUEST_NETWORK_UPDATE_DUMMY_MAXINT = &HFF
    End Enum

    Friend Enum REMOVE_FAILED_NODE_Status As Byte
        ZW_NODE_OK = &H0
        ZW_FAILED_NODE_REMOVED = &H1
        ZW_FAILED_NODE_NOT_REMOVED = &H2
        ' the following status was added to represent the success of replacing a failed node
        ZW_FAILED_NODE_REPLACE = &H3                     ' failed node has been replaced
        ZW_FAILED_NODE_REPLACE_DONE = &H4                ' ZW_REPLACE_FAILED_NODE completed
        ZW_FAILED_NODE_REPLACE_FAILED = &H5              ' ZW_REPLACE_FAILED_NODE failed
        ''' <summary>
        ''' The custom values 100 and 197 to 199 sit well above the protocol codes 0 to 5.
        ''' </summary>
        _Undefined_ = 100                                ' this is custom. Replaced 8.
        FAILURE_Unknown = 197                            ' Custom
        FAILURE_Not_Started = 198                        ' Custom
        FAILURE_Started = 199
    End Enum

    Friend Enum REMOVE_FAILED_NODE_return As Byte
        ''' <summary>
        ''' Each nonzero return is a single bit, and only 0 means the removal has started.
        ''' </summary>
        ZW_FAILED_NODE_REMOVE_STARTED = &H0                       ' remove of failed node started
        ZW_NOT_PRIMARY_CONTROLLER = &H2                           ' return value if calling controller is not a primary
        ZW_NO_CALLBACK_FUNCTION = &H4                             ' return value if ZW_FAILED_NODE_REMOVE is called without a pCallback function 
        ZW_FAILED_NODE_NOT_FOUND = &H8                            ' return value if the node is not found in the network
        ZW_FAILED_NODE_REMOVE_PROCESS_BUSY = &H10                 ' return value if another remove process is already active
        ZW_FAILED_NODE_REMOVE_FAIL = &H20
    End Enum

    Friend Enum CONTROLLER_CHANGE_mode As Byte
        CONTROLLER_CHANGE_START = &H2
        CONTROLLER_CHANGE_STOP = &H5
        CONTROLLER_CHANGE_STOP_FAILED = &H6
    End Enum

    Friend Enum CONTROLLER_UPDATE_Status As Byte
        ''' <summary>
        ''' Compare these by equality. &amp;H84, &amp;H82 and &amp;H81 all share bit 7 with
        ''' ROUTING_PENDING, so a bit test would not separate them.
        ''' </summary>
        NODE_INFO_RECEIVED = &H84
        NODE_INFO_REQ_DONE = &H82
        NODE_INFO_REQ_FAILED = &H81
        ROUTING_PENDING = &H80
        NEW_ID_ASSIGNED = &H40             ' Used to trigger the a new definition if needed
        DELETE_DONE = &H20
        SUC_ID = &H10
    End Enum

    Friend Enum CREATE_PRIMARY As Byte  '21.5.3 Controller Shift, Shift a controller into a primary state
        ''' <summary>
        ''' These are the same numbers as CONTROLLER_CHANGE_mode: start 2, stop 5, stop failed 6.
        ''' </summary>
        START = &H2
        sSTOP = &H5
        STOP_FAILED = &H6
    End Enum

    Friend Enum SET_SUC_NODEID_Status As Byte
        UPDATE_DONE = &H0
        UPDATE_ABORT = &H1
        UPDATE_WAIT = &H2
        UPDATE_DISABLED = &H3
        UPDATE_OVERFLOW = &H4
        SET_SUCCEEDED = &H5
        SET_FAILED = &H6

        ''' <summary>
        ''' These two are capability values, not statuses. They share 0 and 1 with UPDATE_DONE and
        ''' UPDATE_ABORT, so a byte of 0 or 1 converts to either name.
        ''' </summary>
        FUNC_BASIC_SUC = &H0                 ' 0 = SIS; 1 = SUC
        FUNC_NODEID_SERVER = &H1             ' 0 = does not support this or higher functions; 1 = supports this or higher functions
    End Enum
End Module
End Namespace
