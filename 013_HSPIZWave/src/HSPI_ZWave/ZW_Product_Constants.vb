Namespace HSPI_ZWave
Friend Module ZW_Product_Constants

    ''' <summary>
    ''' A device is matched by its product type together with its product ID. Both Hawking IDs are
    ''' 1, so only the type separates the motion sensor from the door/window sensor.
    ''' </summary>
    Friend Const HAWKING_PROD_TYPE_MOTION As Integer = 257 'Hawking Technology HSM01 multi sensor in a group with COOPER_PROD_TYPE_BATTERY_REMOTE_DIMMER
    Friend Const HAWKING_PROD_ID_MOTION As Integer = 1
    Friend Const HAWKING_PROD_TYPE_DOOR_WINDOW As Integer = 514 'Hawking Technology HSD01 multi sensor in a group with COOPER_PROD_TYPE_BATTERY_REMOTE_DIMMER
    Friend Const HAWKING_PROD_ID_DOOR_WINDOW As Integer = 1
    Friend Const COOPER_PROD_TYPE_BATTERY_REMOTE_DIMMER As Integer = 21314 ' Model Number: 02071 in a group with Hawking Technology HSD01 / HSM01 sensor
    ''' <summary>
    ''' The 861 uses the single ID 861 across three types: temperature, humidity and the dial.
    ''' </summary>
    Friend Const LSCONTROL_TYPE_861_Temp As Integer = 2
    Friend Const LSCONTROL_TYPE_861_Humidity As Integer = 4
    Friend Const LSCONTROL_TYPE_861_VariDial As Integer = 5
    Friend Const LSCONTROL_ID_861 As Integer = 861
    Friend Const ACT_PROD_TYPE_ZDW As Integer = 17495 ' z-Wave qualified, triple paddle Advanced.
    ''' <summary>
    ''' ZDP reuses both of these IDs, so the type has to be checked along with the ID.
    ''' </summary>
    Friend Const ACT_PROD_ID_120 As Integer = 12848
    Friend Const ACT_PROD_ID_103 As Integer = 12339

    Friend Const ACT_PROD_TYPE_ZDP As Integer = 17488 ' z-Wave qualified, single paddle Advanced
    ' ACT_PROD_ID_120 same as above
    ' ACT_PROD_ID_103 same as above


    Friend Const ACT_PROD_TYPE_ZRW As Integer = 21079 ' z-Wave qualified, triple button
    Friend Const ACT_PROD_ID_153 As Integer = 13619

    Friend Const ACT_PROD_TYPE_ZRP As Integer = 21072 ' z-Wave qualified, single button
    ''' <summary>
    ''' ACT_PROD_TYPE_ZIR pairs with this same ID.
    ''' </summary>
    Friend Const ACT_PROD_ID_000_100 As Integer = 12336

    Friend Const ACT_PROD_TYPE_ZIR As Integer = 18770 ' z-Wave qualified, inline relay.
    ' ACT_PROD_ID_000_100 same as above

    Friend Const ACT_PROD_TYPE_ZTW As Integer = 21591 ' z-Wave qualified, triple touch.

    Friend Const ACT_PROD_TYPE_ZRF As Integer = 21062 ' z-Wave qualified, universal remote.
    Friend Const ACT_PROD_ID_113 As Integer = 12595

    Friend Const ACT_PROD_TYPE_ZDM As Integer = 17485 ' z-Wave qualified, dimmer
    Friend Const ACT_PROD_ID_106 As Integer = 12342

    ''' <summary>
    ''' This pairs with ACT_PROD_ID_103, which ZDW and ZDP share.
    ''' </summary>
    Friend Const ACT_PROD_TYPE_ZRR150 As Integer = 21074 ' z-Wave qualified PowerSwitch_150 (Plug in lamp Dimmer)
    ' ACT_PROD_ID_103

    Friend Const INTERMATIC_PROD_TYPE_DIMMER As Integer = 6 ' SKU outdated, only 1 = INTERMATIC_PROD_ID_DIMMER included
    Friend Const INTERMATIC_PROD_ID_DIMMER As Integer = 3

End Module
End Namespace
