''' <summary>
''' Callback through which account additions, removals, updates, changes and default switches are
''' reported, each passing the affected account; Name identifies the listener.
''' </summary>
<System.Runtime.InteropServices.Guid("E254FE48-772C-4DA8-AA5B-A63CAEF67E19")> _
Public Interface IAccountEventsNotify
    Sub AccountAdded(ByVal oAccount As IAccount)
    Sub AccountRemoved(ByVal oAccount As IAccount)
    Sub AccountUpdated(ByVal oAccount As IAccount)
    Sub AccountChanged(ByVal oAccount As IAccount)
    Sub AccountDefaultChanged(ByVal oAccount As IAccount)
    ReadOnly Property Name() As String
End Interface
