Option Explicit On
Option Strict On

Imports OTLanguage2008
''' <summary>
''' Values follow declaration order from zero, so reordering members changes them.
''' </summary>
Public Enum enumErrorFlag
    DuplicatdLineName 'New name added to the current node collection already exists
    MissingLineName 'A line number is given without a line name
    InvalidInStop 'Invalid operations executed in a stop command step
End Enum
