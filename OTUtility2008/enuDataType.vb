Option Strict Off
Option Explicit On

''' <summary>The DataType codes of the [Columns] table of the profile and configuration databases.</summary>
Public Enum enuDataType
    ''' <summary>A column the user added (an indicator column).</summary>
    dtUser = 100
End Enum
