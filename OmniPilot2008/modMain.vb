Option Strict Off
Option Explicit On

Imports System.IO
Imports OTUtility2008

''' <summary>The pilot-script IDE's start and its globals.</summary>
Friend Module modMain

    ''' <summary>The IDE's settings: table INI_TABLE of the database INI_DB in the program's folder.</summary>
    Friend Const INI_DB As String = "OmniPilot.otd"
    Friend Const INI_TABLE As String = "INI"
    Friend Const ERROR_LOG As String = "Logs\OmniPilot.log"

    Friend goIDE As CIDEOuterloop
    ''' <summary>Script calls asked for from the IDE itself (timers, Run).</summary>
    Friend goScriptQueueControl As CScriptQueue
    ''' <summary>Script calls for the main program's events (signals, orders, alerts, broker, positions).</summary>
    Friend goScriptQueueOTEvents As CScriptQueue
    ''' <summary>Watches whether the main program is still up; off while the IDE itself closes it.</summary>
    Friend WithEvents goShutdownDetection As System.Windows.Forms.Timer

    Public Sub Main()
        Application.EnableVisualStyles()
        Directory.CreateDirectory(Path.Combine(AppPath(), "Logs"))
        InitError(AppPath(), ERROR_LOG)
        Application.Run(New frmMain)
    End Sub

    ''' <summary>The main program went away without the IDE closing it: let its controls go.</summary>
    Private Sub goShutdownDetection_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles goShutdownDetection.Tick
        If Not OTOmniPilotLanguage2008.OTStarted() Then Exit Sub
        Dim bInitialized As Boolean, bExisting As Boolean
        OTOmniPilotLanguage2008.goWalkForward.OTStatus(bInitialized, bExisting)
        If Not bInitialized Then
            CUtil.LogActionOP(TL("The main program has closed."), OTOmniPilotLanguage2008._CMisc.enuLogImportance.High)
            OTOmniPilotLanguage2008._modOTInteraction._OTClosing(False)
        End If
    End Sub

End Module
