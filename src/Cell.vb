' Enumerations for column value kinds and byte-sized selected-color mode.
Option Strict On

Public Enum ColValueType
    [String]
    Numeric
    [Date]
End Enum
Public Enum SelectedColorModeEnum As Byte
    Automatic
    Manual
End Enum
