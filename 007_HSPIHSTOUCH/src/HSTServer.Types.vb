' Declares, inside the partial HSTServer class, the numeric action codes and a structure that
' carries one command's data. Actions groups its codes by range: control changes 10–54, device,
' event and script actions 55–58, screens and applications 60–82, pause, sound and listening
' 90–103, music 110–146 and thermostat 147–155. Command_Data holds a command's raw bytes, its text
' forms and split pieces, the ClientConnection that sent it, a device reference and a return
' string.
Imports System
Imports System.Web
Imports System.Windows.Forms
Imports System.Net.Sockets
Imports System.Net.Mail
Imports System.IO.Stream
Imports Scheduler
Imports HomeSeerAPI
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Data.SqlClient
Imports HSCF.Communication.ScsServices.Service
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.Scs.Communication
Imports HSCF

Partial Class HSTServer


    ''' <summary>
    ''' Every member has an explicit, non-consecutive value, so any code or stored data that uses
    ''' the number instead of the name depends on these values staying as they are; a new action
    ''' needs a number not already taken.
    ''' </summary>
    Public Enum Actions
        Control_Select = 10
        Control_Deselect = 20
        Control_TriggerChange = 25
        Control_Activate = 30
        Control_DeActivate = 35
        Control_ActDeActToggle = 37
        Control_AdjustLevelUp = 38
        Control_AdjustLevelDown = 39
        Control_Hide = 40
        Control_Set_Filter = 41
        Control_Set_Image_Norm = 42
        Control_Set_URL_Norm = 43
        Control_Set_RSS_Index = 44
        Control_UnHide = 50
        Control_Disable = 51
        Control_Enable = 52
        Control_Append_Text = 53
        Control_Clear_Text = 54
        Device_Control = 55
        Trigger_Event = 57
        Run_Script_With_Parms = 58
        Screen_Show_Only = 60
        Screen_Show_Also = 70
        Screen_Show_Also_Modal = 71
        Screen_Close = 80
        Application_Exit = 81
        Launch_Application = 82
        Pause_Wait = 90
        Play_WAV = 100
        Start_Listening = 103
        Music_PlaySelection = 110
        Music_Set_Selector_Mode = 111
        Music_Mute_On = 112
        Music_Set_Selector_Back = 113
        Music_Mute_Off = 114
        Music_Shuffle_Shuffle = 116
        Music_Shuffle_Order = 118
        Music_Shuffle_Sort = 120
        Music_Repeat_One = 122
        Music_Repeat_All = 124
        Music_Repeat_Off = 126
        Music_Play = 128
        Music_Pause = 130
        Music_PlayIfPaused = 132
        Music_PauseIfPlaying = 134
        Music_Stop = 136
        Music_Next_Track = 138
        Music_Prev_Track = 140
        Music_Volume_Up = 142
        Music_Volume_Down = 144
        Music_SkipToTrack = 146
        Therm_Set_Heat_Setpoint = 147
        Therm_Set_Cool_Setpoint = 148
        Therm_Set_Mode = 149
        Therm_Set_Fan = 150
        Therm_Raise_Lower_Cool_Setpoint = 151
        Therm_Raise_Lower_Heat_Setpoint = 153
        Therm_Set_Hold = 155
    End Enum


    ''' <summary>
    ''' Being a Structure, assigning it or passing it by value copies its fields, but the arrays,
    ''' the ClientConnection and the device object are references, so the copies share them.
    ''' </summary>
    Friend Structure Command_Data
        Dim dataArray() As String
        Dim cmd_type As String
        Dim cmd As String
        Dim id As String
        Dim parms As String
        Dim ldata As String
        Dim sender As ClientConnection
        Dim data As String
        Dim RawData() As Byte
        Dim sRet As String
        Dim dv As Scheduler.Classes.DeviceClass
        Dim parts() As String
    End Structure

End Class
