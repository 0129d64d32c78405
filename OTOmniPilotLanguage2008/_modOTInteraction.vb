Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' The pilot language's link to the main program: the program's signal-watch and walk-forward
''' controls (PelriTia's CCTRLSignalWatch / CCTRLWalkForward), its brokerage, and the control whose
''' thread runs the broker calls. The host (the pilot IDE, OmniPilot2008) sets them and is told through
''' OTStartedEvent / OTClosingEvent; scripts ask OTStarted / ProfileIsOpen before they act.
''' </summary>
<CLSCompliant(False)>
Public Module _modOTInteraction

    Public Delegate Sub _DelegateLogActionOP(ByVal sMessage As String, ByVal nImportance As _CMisc.enuLogImportance)

    Public goSignalWatch As IOTSignalWatch
    Public goWalkForward As IOTWalkForward
    Public goBrokerage As INSBrokerage
    ''' <summary>The host's control: broker calls are made on its thread through Invoke.</summary>
    Public goUserControl As Control

    ''' <summary>Where _LogActionOP writes (the IDE's runtime messages); without one, the log file.</summary>
    Private mdelLogActionOP As _DelegateLogActionOP
    ''' <summary>Set by _UnsubscribeNotifications: the host is not told again until _SetOTObjects runs.</summary>
    Private mbUnsubscribed As Boolean

    Public Event OTStartedEvent(ByVal oSignalWatch As IOTSignalWatch, ByVal oWalkForward As IOTWalkForward, ByVal oBrokerage As INSBrokerage)
    Public Event OTClosingEvent(ByVal oSignalWatch As IOTSignalWatch, ByVal oWalkForward As IOTWalkForward, ByVal oBrokerage As INSBrokerage, ByVal bCloseOT As Boolean)

    ''' <summary>The host hands in its control and its log.</summary>
    Public Sub _InitializeOmniPilotLanguage(ByVal oUserControl As Control, ByVal delLogActionOP As _DelegateLogActionOP)
        goUserControl = oUserControl
        mdelLogActionOP = delLogActionOP
    End Sub

    Public Sub _TerminateOmniPilotLanguage()
        mdelLogActionOP = Nothing
        goUserControl = Nothing
    End Sub

    ''' <summary>The main program's controls are ready: keep them and tell the host.</summary>
    Public Sub _SetOTObjects(ByVal oSignalWatch As IOTSignalWatch, ByVal oWalkForward As IOTWalkForward, ByVal oBrokerage As INSBrokerage)
        goSignalWatch = oSignalWatch
        goWalkForward = oWalkForward
        goBrokerage = oBrokerage
        mbUnsubscribed = False
        RaiseEvent OTStartedEvent(oSignalWatch, oWalkForward, oBrokerage)
    End Sub

    ''' <summary>The main program closes (or is closed, bCloseOT): the host unsubscribes, then the controls are let go.</summary>
    Public Sub _OTClosing(ByVal bCloseOT As Boolean)
        If Not mbUnsubscribed Then RaiseEvent OTClosingEvent(goSignalWatch, goWalkForward, goBrokerage, bCloseOT)
        _TerminateRemoting()
    End Sub

    ''' <summary>Lets go of the main program's controls.</summary>
    Public Sub _TerminateRemoting()
        goSignalWatch = Nothing
        goWalkForward = Nothing
        goBrokerage = Nothing
    End Sub

    ''' <summary>The host stops listening: the closing event is not raised, and the controls are let go.</summary>
    Public Sub _UnsubscribeNotifications()
        mbUnsubscribed = True
        _TerminateRemoting()
    End Sub

    ''' <summary>True when the main program's controls are set.</summary>
    Public Function OTStarted() As Boolean
        Return goSignalWatch IsNot Nothing AndAlso goWalkForward IsNot Nothing
    End Function

    ''' <summary>True when the main program runs with a profile open.</summary>
    Public Function ProfileIsOpen() As Boolean
        If Not OTStarted() Then Return False
        Return Len(goWalkForward.ProfileName) > 0
    End Function

    ''' <summary>Writes a script action to the host's log.</summary>
    Public Sub _LogActionOP(ByVal sMessage As String, ByVal nImportance As _CMisc.enuLogImportance)
        If mdelLogActionOP IsNot Nothing Then
            mdelLogActionOP.Invoke(sMessage, nImportance)
        Else
            modOTError.Log("{0}: {1}", nImportance.ToString(), sMessage)
        End If
    End Sub

End Module
