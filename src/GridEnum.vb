' Grid enumerations for image alignment, lines and headers.
Option Strict On

Public Enum ImageAlignmentType
    ''' <summary>
    ''' Non-center values are distinct powers of two.
    ''' </summary>
    Center = 0
    Left = 1
    Right = 2
    Top = 4
    Bottom = 8
End Enum

Public Enum GridLinesType
    None
    Row
    Col
    Cell
End Enum
Public Enum HeaderInfo
    NotHeader
    RowHeader
    ColHeader
    BothHeader
End Enum
