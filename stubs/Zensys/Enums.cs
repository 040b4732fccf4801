// Stand-in for the Z-Wave library's enums: Serial API function ids, library and chip types and
// controller capability bits, as the public Z-Wave Serial API gives them, under the names the
// 013 plug-in uses (several names for one id are aliases).
namespace Zensys.ZWave.Enums
{
    public enum FUNC : byte
    {
        None = 0x00,
        SERIAL_API_GET_INIT_DATA = 0x02,
        SERIAL_API_APPL_NODE_INFORMATION = 0x03,
        ZW_APPLICATION_COMMAND_HANDLER = 0x04,
        ZW_GET_CONTROLLER_CAPABILITIES = 0x05,
        FUNC_ID_ZW_GET_CONTROLLER_CAPABILITIES = 0x05,
        SERIAL_API_SET_TIMEOUTS = 0x06,
        SERIAL_API_GET_CAPABILITIES = 0x07,
        FUNC_ID_SERIAL_API_GET_CAPABILITIES = 0x07,
        SERIAL_API_SOFT_RESET = 0x08,
        FUNC_ID_SERIAL_API_SOFT_RESET = 0x08,
        SERIAL_API_SETUP = 0x0B,
        ZW_RFRegion_SET = 0x0B,
        ZW_SEND_NODE_INFORMATION = 0x12,
        FUNC_ID_ZW_SEND_NODE_INFORMATION = 0x12,
        ZW_SEND_DATA = 0x13,
        FUNC_ID_ZW_SEND_DATA = 0x13,
        ZW_SEND_DATA_MULTI = 0x14,
        SEND_DATA_MULTI = 0x14,
        ZW_GET_VERSION = 0x15,
        FUNC_ID_ZW_GET_VERSION = 0x15,
        ZW_SEND_DATA_ABORT = 0x16,
        SEND_DATA_ABORT = 0x16,
        ZW_RF_POWER_LEVEL_SET = 0x17,
        ZW_SEND_DATA_META = 0x18,
        FUNC_ID_ZW_SEND_DATA_META = 0x18,
        ZW_SendDataMeta = 0x18,
        ZW_GET_RANDOM = 0x1C,
        FUNC_ID_ZW_GET_RANDOM = 0x1C,
        MEMORY_GET_ID = 0x20,
        FUNC_ID_MEMORY_GET_ID = 0x20,
        MEMORY_GET_BYTE = 0x21,
        MEMORY_PUT_BYTE = 0x22,
        MEMORY_GET_BUFFER = 0x23,
        MEMORY_PUT_BUFFER = 0x24,
        FUNC_ID_MEMORY_PUT_BUFFER = 0x24,
        SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET = 0x25,
        NVR_GET_VALUE = 0x28,
        Flash_Func_NVR_Get_Value = 0x28,
        NVM_GET_ID = 0x29,
        NVM_BACKUP_RESTORE = 0x2E,
        Flash_Func_NVR_Backup_Restore = 0x2E,
        NVRAM_BACKUP_RESTORE_BUFFER = 0x2E,
        ZW_GET_NODE_PROTOCOL_INFO = 0x41,
        ZW_SET_DEFAULT = 0x42,
        FUNC_ID_ZW_SET_DEFAULT = 0x42,
        ZW_ASSIGN_RETURN_ROUTE = 0x46,
        Func_ID_ZW_ASSIGN_RETURN_ROUTE = 0x46,
        ZW_DELETE_RETURN_ROUTE = 0x47,
        FUNC_ID_ZW_DELETE_RETURN_ROUTE = 0x47,
        ZW_REQUEST_NODE_NEIGHBOR_UPDATE = 0x48,
        Func_ID_ZW_RequestNodeNeighborUpdate = 0x48,
        ZW_APPLICATION_CONTROLLER_UPDATE = 0x49,
        ZW_ADD_NODE_TO_NETWORK = 0x4A,
        ADD_NODE_TO_NETWORK = 0x4A,
        Func_ID_ZW_AddNodeToNetwork = 0x4A,
        ZW_REMOVE_NODE_FROM_NETWORK = 0x4B,
        REMOVE_NODE_FROM_NETWORK = 0x4B,
        Func_ID_ZW_RemoveNodeFromNetwork = 0x4B,
        ZW_CONTROLLER_CHANGE = 0x4D,
        Func_ID_ZW_ControllerChange = 0x4D,
        ZW_SET_LEARN_MODE = 0x50,
        FUNC_ID_ZW_SET_LEARN_MODE = 0x50,
        ZW_ASSIGN_SUC_RETURN_ROUTE = 0x51,
        Func_ID_ZW_ASSIGN_SUC_RETURN_ROUTE = 0x51,
        ZW_REQUEST_NETWORK_UPDATE = 0x53,
        ZW_SET_SUC_NODE_ID = 0x54,
        ZW_SET_SUC_NODEID = 0x54,
        FUNC_ID_ZW_SET_SUC_NODE_ID = 0x54,
        ZW_DELETE_SUC_RETURN_ROUTE = 0x55,
        FUNC_ID_ZW_DELETE_SUC_RETURN_ROUTE = 0x55,
        ZW_GET_SUC_NODE_ID = 0x56,
        FUNC_ID_ZW_GET_SUC_NODE_ID = 0x56,
        ZW_SEND_SUC_ID = 0x57,
        FUNC_ID_ZW_SEND_SUC_ID = 0x57,
        ZW_SendSUCID = 0x57,
        ZW_IS_NODE_WITHIN_DIRECT_RANGE = 0x5D,
        FUNC_ID_ZW_IS_NODE_WITHIN_DIRECT_RANGE = 0x5D,
        ZW_IsNodeWithinDirectRange = 0x5D,
        ZW_REQUEST_NODE_INFO = 0x60,
        ZW_REMOVE_FAILED_NODE_ID = 0x61,
        Func_ID_ZW_RemoveFailedNode = 0x61,
        ZW_IS_FAILED_NODE_ID = 0x62,
        FUNC_ID_ZW_IS_FAILED_NODE_ID = 0x62,
        ZW_REPLACE_FAILED_NODE = 0x63,
        Func_ID_ZW_ReplaceFailedNode = 0x63,
        ZW_GET_ROUTING_INFO = 0x80,
        Func_ID_ZW_GetRoutingInfo = 0x80,
        STORE_NODEINFO = 0x83,
        ZW_STORE_NODEINFO = 0x83,
        FUNC_ID_STORE_NODEINFO = 0x83,
        STORE_HOMEID = 0x84,
        FUNC_ID_STORE_HOMEID = 0x84,
        ZW_GET_LAST_WORKING_ROUTE = 0x92,
        FUNC_ID_ZW_GET_LAST_WORKING_ROUTE = 0x92,
        ZW_SET_LAST_WORKING_ROUTE = 0x93,
        FUNC_ID_ZW_SET_LAST_WORKING_ROUTE = 0x93,
        ZW_APPLICATION_COMMAND_HANDLER_BRIDGE = 0xA8,
        ZW_SEND_DATA_BRIDGE = 0xA9,
        ZW_SEND_DATA_MULTI_BRIDGE = 0xAB,
        VIRTUAL_SLAVE_SEND_DATA_MULTI_EXHAUSTIVE = 0xAB,
        ZW_RF_POWER_LEVEL_GET = 0xBA,
        ZW_GET_NEIGHBOR_COUNT = 0xBB,
        FUNC_ID_ZW_GET_NEIGHBOR_COUNT = 0xBB,
        ZW_ARE_NODES_NEIGHBOURS = 0xBC,
        ZW_ARE_NODES_NEIGHBORS = 0xBC,
        FUNC_ID_ZW_ARE_NODES_NEIGHBOURS = 0xBC,
        ZW_SEND_TEST_FRAME = 0xBE
    }

    /// <summary>Library type that ZW_GetVersion reports.</summary>
    public enum Libraries : byte
    {
        None = 0,
        StaticController = 1,
        Static_Library_Controller = 1,
        ControllerStaticLib = 1,
        PortableController = 2,
        Portable_Control = 2,
        EnhancedSlave = 3,
        Enhanced_Slave = 3,
        Slave = 4,
        InstallerController = 5,
        InstallerLib = 5,
        inSTALLER = 5,
        RoutingSlave = 6,
        BridgeController = 7,
        ControllerBridgeLib = 7,
        Controller_Bridge = 7
    }

    public enum ChipTypes : byte
    {
        Unknown = 0,
        ZW0102 = 1,
        ZW0201 = 2,
        ZW0301 = 3,
        ZW0400IC = 4,
        ZW050x = 5,
        NEW_ZWAVE = 7,
        ZM4102 = 0x24,
        ZW0400IC_Dual = 0x44
    }

    /// <summary>Bits of the ZW_GetControllerCapabilities answer.</summary>
    public enum ControllerCapabilities : byte
    {
        IS_SECONDARY = 0x01,
        ClearChannelSecondary = 0x01,
        ON_OTHER_NETWORK = 0x02,
        UsesOtherNetwork = 0x02,
        NODEID_SERVER_PRESENT = 0x04,
        NodeServer = 0x04,
        IS_REAL_PRIMARY = 0x08,
        ClearChannelPrimary = 0x08,
        IS_SUC = 0x10,
        IsSUC = 0x10,
        NO_NODES_INCLUDED = 0x20
    }

    public enum ControllerRoles
    {
        None = 0,
        Primary = 1,
        Secondary = 2,
        SUC = 3,
        SIS = 4,
        Inclusion = 5,
        NodeIDServer = 6,
        OtherNetwork = 7
    }

    public enum SecuritySchemes : byte
    {
        NONE = 0,
        S0 = 1,
        S2_UNAUTHENTICATED = 2,
        S2_AUTHENTICATED = 3,
        S2_ACCESS = 4
    }
}
