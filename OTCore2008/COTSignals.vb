Option Strict Off
Option Explicit On

''' <summary>
''' The class declares no members, so instances hold no state or behavior.
''' </summary>
Public Class COTSignals
End Class
