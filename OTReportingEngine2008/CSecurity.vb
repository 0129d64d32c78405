Option Strict Off
Option Explicit On

''' <summary>
''' The reporting engine's security object (goSecurity). Nothing in this library reads a licence
''' flag from it; it grants nothing.
''' </summary>
<System.Runtime.InteropServices.Guid(modGUIDs.CSecurityClassId)> _
Friend Class CSecurity
End Class
