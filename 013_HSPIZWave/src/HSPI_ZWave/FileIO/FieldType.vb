Namespace HSPI_ZWave.FileIO
''' <summary>
''' IO Enumerations
''' </summary>
Public Enum FieldType
    ''' <summary>
    ''' The implicit values are 0 and 1, so an unassigned FieldType is Delimited.
    ''' </summary>
    Delimited
    FixedWidth
End Enum
End Namespace
