' Declares calls that plot a security, set one symbol's position in FL, or reset all positions in
' FL.
Option Strict On
Imports System.Runtime.InteropServices

<Guid("2A51AB19-D7AF-4BE9-A883-6A21286CF827")> _
Public Interface INSBrokerComm

    Sub PlotSecurity(ByVal oSymbol As INSSymbol)
    Sub SetPositionInFL(ByVal sSymbol As String, ByVal nPosition As enuOrderTransactions)
    Sub ResetAllPositionsInFL()

End Interface
