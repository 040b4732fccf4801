namespace STApi {
    using System = global::System;


    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "10.1.4.0 (Newtonsoft.Json v11.0.0.0)")]
    public enum SecurityArmStateEventArmState {
        
        [System.Runtime.Serialization.EnumMember(Value = @"UNKNOWN")]
        UNKNOWN = 0,
        
        [System.Runtime.Serialization.EnumMember(Value = @"ARMED_STAY")]
        ARMED_STAY = 1,
        
        [System.Runtime.Serialization.EnumMember(Value = @"ARMED_AWAY")]
        ARMED_AWAY = 2,
        
        [System.Runtime.Serialization.EnumMember(Value = @"DISARMED")]
        DISARMED = 3,
    }
    
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "10.1.4.0 (Newtonsoft.Json v11.0.0.0)")]
    public enum SceneCapabilityStatus {
        
        [System.Runtime.Serialization.EnumMember(Value = @"proposed")]
        Proposed = 0,
        
        [System.Runtime.Serialization.EnumMember(Value = @"live")]
        Live = 1,
        
        [System.Runtime.Serialization.EnumMember(Value = @"deprecated")]
        Deprecated = 2,
        
        [System.Runtime.Serialization.EnumMember(Value = @"dead")]
        Dead = 3,
    }
    
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "10.1.4.0 (Newtonsoft.Json v11.0.0.0)")]
    public enum SimpleValueValueType {
        
        [System.Runtime.Serialization.EnumMember(Value = @"NULL_VALUE")]
        NULL_VALUE = 0,
        
        [System.Runtime.Serialization.EnumMember(Value = @"INT_VALUE")]
        INT_VALUE = 1,
        
        [System.Runtime.Serialization.EnumMember(Value = @"DOUBLE_VALUE")]
        DOUBLE_VALUE = 2,
        
        [System.Runtime.Serialization.EnumMember(Value = @"STRING_VALUE")]
        STRING_VALUE = 3,
        
        [System.Runtime.Serialization.EnumMember(Value = @"BOOLEAN_VALUE")]
        BOOLEAN_VALUE = 4,
    }
    
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "10.1.4.0 (Newtonsoft.Json v11.0.0.0)")]
    public enum DeviceLifecycle {
        
        [System.Runtime.Serialization.EnumMember(Value = @"CREATE")]
        CREATE = 0,
        
        [System.Runtime.Serialization.EnumMember(Value = @"DELETE")]
        DELETE = 1,
        
        [System.Runtime.Serialization.EnumMember(Value = @"UPDATE")]
        UPDATE = 2,
        
        [System.Runtime.Serialization.EnumMember(Value = @"MOVE_FROM")]
        MOVE_FROM = 3,
        
        [System.Runtime.Serialization.EnumMember(Value = @"MOVE_TO")]
        MOVE_TO = 4,
    }
    
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "10.1.4.0 (Newtonsoft.Json v11.0.0.0)")]
    public enum EventType {
        
        [System.Runtime.Serialization.EnumMember(Value = @"DEVICE_COMMANDS_EVENT")]
        DEVICE_COMMANDS_EVENT = 0,
        
        [System.Runtime.Serialization.EnumMember(Value = @"DEVICE_EVENT")]
        DEVICE_EVENT = 1,
        
        [System.Runtime.Serialization.EnumMember(Value = @"DEVICE_HEALTH_EVENT")]
        DEVICE_HEALTH_EVENT = 2,
        
        [System.Runtime.Serialization.EnumMember(Value = @"DEVICE_LIFECYCLE_EVENT")]
        DEVICE_LIFECYCLE_EVENT = 3,
        
        [System.Runtime.Serialization.EnumMember(Value = @"HUB_HEALTH_EVENT")]
        HUB_HEALTH_EVENT = 4,
        
        [System.Runtime.Serialization.EnumMember(Value = @"MODE_EVENT")]
        MODE_EVENT = 5,
        
        [System.Runtime.Serialization.EnumMember(Value = @"SCENE_LIFECYCLE_EVENT")]
        SCENE_LIFECYCLE_EVENT = 6,
        
        [System.Runtime.Serialization.EnumMember(Value = @"SECURITY_ARM_STATE_EVENT")]
        SECURITY_ARM_STATE_EVENT = 7,
        
        [System.Runtime.Serialization.EnumMember(Value = @"TIMER_EVENT")]
        TIMER_EVENT = 8,
        
        [System.Runtime.Serialization.EnumMember(Value = @"INSTALLED_APP_LIFECYCLE_EVENT")]
        INSTALLED_APP_LIFECYCLE_EVENT = 9,
    }
    
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "10.1.4.0 (Newtonsoft.Json v11.0.0.0)")]
    public enum HubHealthEventStatus {
        
        [System.Runtime.Serialization.EnumMember(Value = @"OFFLINE")]
        OFFLINE = 0,
        
        [System.Runtime.Serialization.EnumMember(Value = @"ONLINE")]
        ONLINE = 1,
        
        [System.Runtime.Serialization.EnumMember(Value = @"ZWAVE_OFFLINE")]
        ZWAVE_OFFLINE = 2,
        
        [System.Runtime.Serialization.EnumMember(Value = @"ZWAVE_ONLINE")]
        ZWAVE_ONLINE = 3,
        
        [System.Runtime.Serialization.EnumMember(Value = @"ZIGBEE_OFFLINE")]
        ZIGBEE_OFFLINE = 4,
        
        [System.Runtime.Serialization.EnumMember(Value = @"ZIGBEE_ONLINE")]
        ZIGBEE_ONLINE = 5,
        
        [System.Runtime.Serialization.EnumMember(Value = @"BLUETOOTH_OFFLINE")]
        BLUETOOTH_OFFLINE = 6,
        
        [System.Runtime.Serialization.EnumMember(Value = @"BLUETOOTH_ONLINE")]
        BLUETOOTH_ONLINE = 7,
    }
    
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "10.1.4.0 (Newtonsoft.Json v11.0.0.0)")]
    public enum SubscriptionFilterTypes {
        
        [System.Runtime.Serialization.EnumMember(Value = @"LOCATIONIDS")]
        LOCATIONIDS = 0,
        
        [System.Runtime.Serialization.EnumMember(Value = @"ROOMIDS")]
        ROOMIDS = 1,
        
        [System.Runtime.Serialization.EnumMember(Value = @"DEVICEIDS")]
        DEVICEIDS = 2,
        
        [System.Runtime.Serialization.EnumMember(Value = @"INSTALLEDSMARTAPPIDS")]
        INSTALLEDSMARTAPPIDS = 3,
        
        [System.Runtime.Serialization.EnumMember(Value = @"SMARTAPPIDS")]
        SMARTAPPIDS = 4,
    }
    
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "10.1.4.0 (Newtonsoft.Json v11.0.0.0)")]
    public enum SubscriptionSource {
        
        [System.Runtime.Serialization.EnumMember(Value = @"DEVICE")]
        DEVICE = 0,
        
        [System.Runtime.Serialization.EnumMember(Value = @"CAPABILITY")]
        CAPABILITY = 1,
        
        [System.Runtime.Serialization.EnumMember(Value = @"MODE")]
        MODE = 2,
        
        [System.Runtime.Serialization.EnumMember(Value = @"DEVICE_LIFECYCLE")]
        DEVICE_LIFECYCLE = 3,
        
        [System.Runtime.Serialization.EnumMember(Value = @"DEVICE_HEALTH")]
        DEVICE_HEALTH = 4,
        
        [System.Runtime.Serialization.EnumMember(Value = @"SECURITY_ARM_STATE")]
        SECURITY_ARM_STATE = 5,
        
        [System.Runtime.Serialization.EnumMember(Value = @"HUB_HEALTH")]
        HUB_HEALTH = 6,
        
        [System.Runtime.Serialization.EnumMember(Value = @"SCENE_LIFECYCLE")]
        SCENE_LIFECYCLE = 7,
    }
    
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "10.1.4.0 (Newtonsoft.Json v11.0.0.0)")]
    public enum InstallConfigurationStatus {
        
        [System.Runtime.Serialization.EnumMember(Value = @"STAGED")]
        STAGED = 0,
        
        [System.Runtime.Serialization.EnumMember(Value = @"DONE")]
        DONE = 1,
        
        [System.Runtime.Serialization.EnumMember(Value = @"AUTHORIZED")]
        AUTHORIZED = 2,
        
        [System.Runtime.Serialization.EnumMember(Value = @"REVOKED")]
        REVOKED = 3,
    }
    
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "10.1.4.0 (Newtonsoft.Json v11.0.0.0)")]
    public enum IntervalUnit {
        
        [System.Runtime.Serialization.EnumMember(Value = @"Second")]
        Second = 0,
        
        [System.Runtime.Serialization.EnumMember(Value = @"Minute")]
        Minute = 1,
        
        [System.Runtime.Serialization.EnumMember(Value = @"Hour")]
        Hour = 2,
        
        [System.Runtime.Serialization.EnumMember(Value = @"Day")]
        Day = 3,
        
        [System.Runtime.Serialization.EnumMember(Value = @"Week")]
        Week = 4,
        
        [System.Runtime.Serialization.EnumMember(Value = @"Month")]
        Month = 5,
        
        [System.Runtime.Serialization.EnumMember(Value = @"Year")]
        Year = 6,
    }
    
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "10.1.4.0 (Newtonsoft.Json v11.0.0.0)")]
    public enum TimeReference {
        
        [System.Runtime.Serialization.EnumMember(Value = @"Now")]
        Now = 0,
        
        [System.Runtime.Serialization.EnumMember(Value = @"Midnight")]
        Midnight = 1,
        
        [System.Runtime.Serialization.EnumMember(Value = @"Sunrise")]
        Sunrise = 2,
        
        [System.Runtime.Serialization.EnumMember(Value = @"Noon")]
        Noon = 3,
        
        [System.Runtime.Serialization.EnumMember(Value = @"Sunset")]
        Sunset = 4,
    }
    
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "10.1.4.0 (Newtonsoft.Json v11.0.0.0)")]
    public enum DeviceNetworkSecurityLevel {
        
        [System.Runtime.Serialization.EnumMember(Value = @"UNKNOWN")]
        UNKNOWN = 0,
        
        [System.Runtime.Serialization.EnumMember(Value = @"ZWAVE_LEGACY_NON_SECURE")]
        ZWAVE_LEGACY_NON_SECURE = 1,
        
        [System.Runtime.Serialization.EnumMember(Value = @"ZWAVE_S0_LEGACY")]
        ZWAVE_S0_LEGACY = 2,
        
        [System.Runtime.Serialization.EnumMember(Value = @"ZWAVE_S0_FALLBACK")]
        ZWAVE_S0_FALLBACK = 3,
        
        [System.Runtime.Serialization.EnumMember(Value = @"ZWAVE_S2_UNAUTHENTICATED")]
        ZWAVE_S2_UNAUTHENTICATED = 4,
        
        [System.Runtime.Serialization.EnumMember(Value = @"ZWAVE_S2_AUTHENTICATED")]
        ZWAVE_S2_AUTHENTICATED = 5,
        
        [System.Runtime.Serialization.EnumMember(Value = @"ZWAVE_S2_ACCESS_CONTROL")]
        ZWAVE_S2_ACCESS_CONTROL = 6,
        
        [System.Runtime.Serialization.EnumMember(Value = @"ZWAVE_S2_FAILED")]
        ZWAVE_S2_FAILED = 7,
        
        [System.Runtime.Serialization.EnumMember(Value = @"ZWAVE_S0_FAILED")]
        ZWAVE_S0_FAILED = 8,
        
        [System.Runtime.Serialization.EnumMember(Value = @"ZWAVE_S2_DOWNGRADE")]
        ZWAVE_S2_DOWNGRADE = 9,
        
        [System.Runtime.Serialization.EnumMember(Value = @"ZWAVE_S0_DOWNGRADE")]
        ZWAVE_S0_DOWNGRADE = 10,
    }
}
