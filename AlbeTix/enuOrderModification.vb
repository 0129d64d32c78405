''' <summary>
''' Results of changing an order: 0 is success, 1 to 3 name the failure kinds.
''' </summary>
<System.Runtime.InteropServices.Guid("3E594D53-18BE-41DA-B324-4870DCA26D85")>
Public Enum enuOrderModification
    enuOrderModificationSuccess = 0
    enuOrderModificationUnknownError
    enuOrderModificationAlreadyExecuted
    enuOrderModificationUnknownOrder
End Enum
