Option Strict Off
Option Explicit On

''' <summary>
''' Declares no members, so instances carry no state or behaviour.
''' </summary>
Public Class CScaleAdjust
End Class
