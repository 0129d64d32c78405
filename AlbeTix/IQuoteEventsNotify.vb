' Declares the callbacks a quote subscriber receives for level-two, option, quote and
' time-and-sales data, plus a Name for the subscriber.
Option Strict On
Option Explicit On

<System.Runtime.InteropServices.Guid("377ACA9A-AE90-4F35-A879-3E2C090A257E")> _
Public Interface IQuoteEventsNotify
    ''' <summary>
    ''' Each structure is passed ByRef, so it is not copied per call, and a change the receiver
    ''' makes to it is visible to the caller.
    ''' </summary>
    Sub IncLevel2Data(ByRef tL2Quote As IQuoteManager.TypeLevel2Quote)
    Sub IncOptionData(ByRef tOptQuote As IQuoteManager.TypeQuote)
    Sub IncQuoteData(ByRef tQuote As IQuoteManager.TypeQuote)
    Sub IncTSData(ByRef tTSQuote As IQuoteManager.TypeTSQuote)

    ReadOnly Property Name() As String
End Interface
