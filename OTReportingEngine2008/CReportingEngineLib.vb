Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' COM entry of the reporting engine: the object a host creates first. It registers itself as the
''' library's global (goReportingEngineLib).
''' </summary>
<ComClass(modGUIDs.CReportingEngineLibClassId, modGUIDs.CReportingEngineLibInterfaceId, modGUIDs.CReportingEngineLibEventID)> _
Public Class CReportingEngineLib

    Public Sub New()
        MyBase.New()
        goReportingEngineLib = Me
    End Sub

End Class
