Imports HomeSeerAPI
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports HomeSeerAPI.CAPI
Namespace HSPI_ZWave
''' <summary>
''' One queued command: its inputs plus the response fields filled in after it runs. Channel -1 and
''' ExecuteAfter or CommandStarted at DateTime.MinValue are the unset defaults.
''' </summary>
<Serializable> Friend Class zwque_entry
	Public command_type As ZW_ConstantsEnums.command_type_values
	Friend zd As clsZWaveDevice = Nothing
	Public CAPIControl As List(Of CAPIControl)
	Public Level As Double
	Public response_bytes() As Byte
	Public response_byte As Byte
	Public response_string As String
	Public response_boolean As Boolean
	Public returned_level As Double
	Public Priority As Boolean = False
	Public Channel As Integer = -1
	Public Result As Boolean
	Public completed As Boolean
	Public NodeID As Byte
	Public NodesMulti() As Byte
	Public ExecuteAfter As DateTime = DateTime.MinValue
	Public dest_nodeid As Integer
	Public data_bytes() As Byte
	Public data_string As String
	Public data_length As Integer
	Public Func_ID As Integer = 0
	''' <summary>
	''' Like the other byte arrays in this entry, MoreMatch is Nothing until a caller assigns it, so
	''' code that reads it must allow for Nothing.
	''' </summary>
	Public MoreMatch() As Byte = Nothing
	Public wait As Boolean
	''' <summary>
	''' A new entry starts with the first two of these three route flags True and Remove9600Nodes
	''' False, and keeps that split unless a caller changes it.
	''' </summary>
	Public RemoveNonRepeatingNodes As Boolean = True
	Public RemoveBadRoutes As Boolean = True
	Public Remove9600Nodes As Boolean = False
	Public TransmitOptions As ZW_ControllerConst.transmit_options_values
	''' <summary>
	''' Secure starts at Undefined, so an entry that never sets it carries that member rather than a
	''' chosen secure mode.
	''' </summary>
	Public Secure As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined
	Public CommandStarted As DateTime = DateTime.MinValue
End Class
End Namespace
