''' <summary>
''' Groups the nested enums that name light lookup keys, command kinds, API resource types, colour
''' modes, effects and lighting codes; for example, CommandQueuePUT uses ApiSubTypes for its type.
''' </summary>
Public Class LanvalinEnums

    Enum LightFindTypes
        Name
        Model
        UniqueID
        Address
    End Enum

    Enum JCommand
        ChangeBrightness
        ChangeColoralpha
        ChangeColormode
        ChangeColortemp
        ChangeHueandsat
        ChangeState
        ChangeXYY
        ChangeFriendlyName
        StartTheFile
    End Enum

    Enum ApiSubTypes
        Light
        Sensor
        Schedule
        Groups
    End Enum

    ''' <summary>
    ''' Flags with power-of-two values let modes be combined, for example Xy Or Colortemp gives 5.
    ''' </summary>
    <Flags>
    Enum ColorMode
        Xy = 1
        Hs = 2
        Colortemp = 4
    End Enum

    ''' <summary>
    '''https://developers.meethue.com/documentation/core-concepts#syncedLight_states_what_can_be_set
    ''' </summary>
    Enum Effect
        none
        colorloop
    End Enum

    ''' <summary>
    ''' No values are assigned, so they run from LIGHTOFF = 0 to FIRE = 14, and reordering changes
    ''' the numbers.
    ''' </summary>
    Enum LucidCode
        LIGHTOFF
        DIM1
        DIM2
        DIM3
        DIM4
        LIGHTON
        SCENEA
        SCENEB
        SCENEC
        SCENED
        FALSE_HEART
        RAIN
        STARS
        CANDLES
        FIRE
    End Enum
End Class
