' Globals shared across the library, set by LoadFolioManager and InitError and read elsewhere.
Option Strict Off
Option Explicit On

Imports AlbeTix
Imports Microsoft.VisualBasic.CompilerServices

Module modMain

    Public goSymbol As INSSymbol
    Public goBrokerComm As INSBrokerComm
    Public goFolioManager As frmFolioView
    Public gsINIPath As String

End Module
