''' <summary>
''' Callback a listener implements to be handed each fulcrum that fires.
''' </summary>
<System.Runtime.InteropServices.Guid("BC2CED98-4FED-48db-A4B7-1FE6ADC64B84")> _
Public Interface IFulcrumNotify
    ReadOnly Property Name() As String
    Sub FulcrumFired(ByVal oFulcrum As IFulcrum)
End Interface
