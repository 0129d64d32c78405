Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' COM entry of the graphs library (OTVotingEngine2008 CTesting hands it to its speed tests and asks it whether
''' an error was logged).
''' </summary>
<ComClass(modGUIDs.COTGraphsLibClassId, modGUIDs.COTGraphsLibInterfaceId)> _
Public Class COTGraphsLib

    ''' <summary>True when an error has been logged since the error log was last reset.</summary>
    Public Function ErrorOccurred() As Boolean
        Return modOTError.ErrorOccurred()
    End Function

End Class
