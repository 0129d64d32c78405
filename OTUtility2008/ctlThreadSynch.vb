Option Strict Off
Option Explicit On

''' <summary>
''' The control of frmThreadSynch: it gives the broker clients a window handle on the UI thread
''' (created by frmThreadSynch.Initialize) to marshal their calls through.
''' </summary>
<System.Runtime.InteropServices.Guid("19F3C929-5980-475C-9CC0-4AE533B4EE6C")> _
Public Class ctlThreadSynch
    Inherits UserControl


End Class
