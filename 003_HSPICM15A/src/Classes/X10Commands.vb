' Numbers the commands upward from AllUnitsOff = 0, so Off is 3; triggers store and compare these
' numbers as text.
Namespace Classes
Public Enum X10Commands
    AllUnitsOff = 0
    AllLightsOn
    [On]
    [Off]
    [Dim]
    Bright
    AllLightsOff
    ExtendedCode
    ExtendedData
    StatusOn
    StatusOff
    StatusRequest
    Hail_Request
    Hail_Acknowledge
    Pre_Set_Dim
    Dim_Percent
    All_Off
    IsActiveConfigureCheck
    Preset
End Enum
End Namespace
