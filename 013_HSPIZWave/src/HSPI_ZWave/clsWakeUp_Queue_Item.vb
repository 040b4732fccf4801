' Serializable record of one queued item. It carries association, configuration, poll, raw-byte,
' setback-override and setpoint fields, and item_type holds the item's kind.
Namespace HSPI_ZWave
<Serializable> Friend Class clsWakeUp_Queue_Item
	Public assoc_dest As Class_NoObfuscation.AssNodeEnd
	Public assoc_group As Byte
	Public assoc_source As Byte
	Public config_number As Byte
	Public config_value As Integer
	Public config_size As Byte
	Public poll_ref As Integer
	Public send_bytes() As Byte
	Public item_type As ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types
	Public setback_override_type As ZW_ConstantsEnums.CLIMATE_CONTROL_SCHEDULE_OVERRIDE_SET_Type
	Public setback_override_state As Byte
	Public Setpoint_Temp As Double
End Class
End Namespace
