' Holds the saved settings for one Z-Wave interface: its name, home ID, connection details, flags
' and the live API object. The validation methods build on each other. COMValid first calls
' ValidIFace and then checks the configured COM port against the serial ports present on the
' machine. Copy produces a new instance that shares the reference-typed members with the original.
Imports System.IO.Ports
Imports System.Resources
Imports System.Reflection
Imports Zensys.ZWave

Namespace HSPI_ZWave
<Serializable> Public Class Interface_INI_Data
	''' <summary>
	''' Four raw home-ID bytes, formatted for display by HomeID.
	''' </summary>
	Friend HomeIDRaw(3) As Byte
	Public ReadOnly Property HomeID As String
		Get
			Return Util.HomeIDRawToString(HomeIDRaw)
		End Get
	End Property
	Private mvarFriendlyName As String = ""
	Public Property FriendlyName As String
		Get
			Return mvarFriendlyName
		End Get
		Set(value As String)
			If value Is Nothing Then value = ""
			mvarFriendlyName = value
		End Set
	End Property
	Default Public ReadOnly Property FriendlyNameHTMLPad(ByVal Length As Integer) As String
		Get
			' Pads the name with non-breaking spaces up to Length. For example, "Hub" with Length
			' 10 gets 7 spaces, and a name of Length or more characters gets none.
			Dim PadLength As Integer = Length - mvarFriendlyName.Length
			If PadLength < 1 Then PadLength = 0
			Return mvarFriendlyName & Web_UI_Util.AddNBSP(CShort(PadLength))
		End Get
	End Property
	Friend InitAction As ZW_ConstantsEnums.InitActionMode
	Friend Node As Byte = Nothing
	Public IFace As New clsZW_IFace(ZW_ConstantsEnums.ZwaveInterfaceModel.a_NONE)
	Private mvarCOMPort As String = ""
	Public ZNETName As String = "Auto"
	Public IPAddress As String = "192.168.0.72"
	Public Disabled As Boolean = False
	Public Port As Integer = 23
	Public Unique As String = ""
	Public Property COMPort As String
		Get
			' Guards against a Nothing value that did not come through the setter.
			If mvarCOMPort Is Nothing Then mvarCOMPort = ""
			Return mvarCOMPort
		End Get
		Set(value As String)
			If value Is Nothing Then mvarCOMPort = "" : Exit Property
			mvarCOMPort = value
		End Set
	End Property
	Friend Function ValidHomeID() As Boolean
		If HomeIDRaw Is Nothing Then Return False
		' A home ID of all zeros counts as unset.
		If HomeIDRaw(0) = 0 And HomeIDRaw(1) = 0 And HomeIDRaw(2) = 0 And HomeIDRaw(3) = 0 Then Return False
		Return True
	End Function
	Friend Function ValidIFace() As Boolean
		If IFace Is Nothing Then Return False
		' Both the type and the model must be defined enum values, and the model must also be
		' nonzero. A_NONE is therefore rejected when it is 0.
		If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZwaveInterfaceType), IFace.ZType) Then Return False
		If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZwaveInterfaceModel), IFace.ZModel) Then Return False
		Return CInt(IFace.ZModel) <> 0
	End Function
	Friend Function COMValid() As Boolean
		If Not ValidIFace() Then Return False
		Select Case IFace.ZModel
			' Ethernet interfaces do not use a serial port, so the COM checks are skipped.
			Case ZW_ConstantsEnums.ZwaveInterfaceModel.d_ETHERNET
				Return True
		End Select
		If String.IsNullOrEmpty(COMPort.Trim()) Then Return False
		' The match ignores case and surrounding spaces, so " com3" matches "COM3".
		For Each P As String In My.Computer.Ports.SerialPortNames
			If P Is Nothing Then Continue For
			If String.IsNullOrEmpty(P.Trim()) Then Continue For
			If P.ToUpper.Trim() = COMPort.ToUpper.Trim Then Return True
		Next
		Return False
	End Function
	Friend NeedToRefreshView As Boolean
	Friend LastSliderState As ControllersWebPage.SliderState
	Public IsMain As Boolean = False
	''' <summary>
	''' This is a shallow copy. IFace, API and the HomeIDRaw array are shared with the source
	''' object, and NeedToRefreshView, LastSliderState and Trouble keep their defaults.
	''' </summary>
	Friend Function Copy() As Interface_INI_Data
		Dim I As New Interface_INI_Data()
		I.FriendlyName = FriendlyName
		I.Disabled = Disabled
		I.Unique = Unique
		I.IFace = IFace
		I.IsMain = IsMain
		I.Node = Node
		I.Port = Port
		I.InitAction = InitAction
		I.API = API
		I.IPAddress = IPAddress
		I.COMPort = COMPort
		I.HomeIDRaw = HomeIDRaw
		I.ZNETName = ZNETName
		Return I
	End Function
	Friend API As ZWaveAPI = Nothing
	Public Trouble As Boolean = False
End Class
End Namespace
