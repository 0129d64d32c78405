' Declares callbacks for a graph being added, deleted or changed, plus a byte-array GraphData and
' an integer Tag.
Option Strict On
Option Explicit On

<Runtime.InteropServices.Guid("E18622DC-4318-4457-BFE8-73B127F09077")> _
    Public Interface IOTGraphNotify
        Sub NotifyGraphAdded(ByVal oGraph As IOTGraph)
        Sub NotifyGraphDeleted(ByVal oGraph As IOTGraph)
        Sub NotifyGraphChanged(ByVal oGraph As IOTGraph)
        Function GraphData() As Byte()
        Property Tag() As Integer
    End Interface
