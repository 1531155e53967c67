' Enumerations choosing grid selection granularity and which scrollbars apply.
Option Strict On

Public Enum SelectionModeType
    None
    Row
    Col
    Cell
End Enum

Public Enum ScrollBarType As Integer
    None
    HScrollbar
    VScrollbar
    Both
End Enum
