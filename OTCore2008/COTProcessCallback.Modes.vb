Option Strict Off
Option Explicit On

Imports AlbeTix
Imports AlbeTix.modOTError
Imports AlbeTix.modLocalize
Imports OTUtility2008
Imports OTUtility2008.modMain
Imports OTUtility2008.modAppUtils
Imports OTBrokerageUtility2008

''' <summary>
''' The program's modes (Mode menu, mode bar, IOTSignalWatch.Mode): each mode's own start and end (the brokerage's
''' game and lab sessions, the portfolio simulation window), the brokerage licence for the modes that trade through a
''' broker, and the toolbars the mode allows.
''' </summary>
Partial Public Class COTProcessCallback

    ''' <summary>The capital a game or lab session starts with, and the game's default order quantity.</summary>
    Private Const MODE_STARTING_CAPITAL As Double = 10000
    Private Const GAME_DEFAULT_QUANTITY As Single = 100

    ''' <summary>Leaves the current mode and enters nMode; a mode that needs a licence (the brokerage's, the hot strategy finder's) is refused without it.</summary>
    Private Sub ChangeMode(ByVal nMode As enuMode)
        Select Case nMode
            Case enuMode.REMOTE_MODE, enuMode.AUTO_MODE
                ' Remote and automatic trading send orders to a broker.
                If Not goSecurity.AuthorizedBrokerage Then
                    MsgBox(TL("You are not authorized to use the %1 mode: it needs the brokerage licence.", ModeName(nMode)), MsgBoxStyle.Exclamation, TL("Mode"))
                    Call ShowMode()
                    Exit Sub
                End If
            Case enuMode.HOT_STRATEGY_FINDER_MODE
                ' The hot strategy finder has a licence of its own.
                If Not goSecurity.AuthorizedHotStrategyFinder Then
                    MsgBox(TL("You are not authorized to use the %1 mode.", ModeName(nMode)), MsgBoxStyle.Exclamation, TL("Mode"))
                    Call ShowMode()
                    Exit Sub
                End If
            Case enuMode.SIMULATION_MODE
                ' The simulation runs over the open profile: its settings, strategies and time frames.
                If goProfile Is Nothing Then
                    MsgBox(TL("Open a profile to run the portfolio simulation."), MsgBoxStyle.Information, TL("Mode"))
                    Call ShowMode()
                    Exit Sub
                End If
        End Select
        If nMode <> goGlobals.Mode Then
            Call LeaveMode(goGlobals.Mode)
            goGlobals.Mode = nMode
            Call EnterMode(nMode)
        End If
        Call ShowMode()
    End Sub

    Private Function ModeName(ByVal nMode As enuMode) As String
        Select Case nMode
            Case enuMode.REAL_MODE : Return TL("Real")
            Case enuMode.REMOTE_MODE : Return TL("Remote")
            Case enuMode.GAME_MODE : Return TL("Game")
            Case enuMode.LAB_MODE : Return TL("Lab")
            Case enuMode.AUTO_MODE : Return TL("Auto")
            Case enuMode.SIMULATION_MODE : Return TL("Simulation")
            Case enuMode.HOT_STRATEGY_FINDER_MODE : Return TL("Hot Strategy Finder")
        End Select
        Return CStr(nMode)
    End Function

    Private Sub EnterMode(ByVal nMode As enuMode)
        Select Case nMode
            Case enuMode.GAME_MODE
                Dim oGame As IGameControl = goBrokerManager.GameControl
                ' The game session resets the game account of the game's paper broker, which must hold one.
                If Not oGame.Client.AccountCollection.ContainsAccount(oGame.GameModeAccountName) Then
                    oGame.Client.Connect("", "", "", "", 0, 0, 0, 0.0F, "", "", "")
                    oGame.Client.AddAccount(oGame.GameModeAccountName, oGame.GameModeAccountName, MODE_STARTING_CAPITAL, New IAccount.TypeAccountCommission, 0.5, True, "")
                End If
                oGame.StartGameSession(goGlobals.OT_Now(), MODE_STARTING_CAPITAL, GAME_DEFAULT_QUANTITY, False)
            Case enuMode.LAB_MODE
                goBrokerManager.LabControl.StartLabSession(goGlobals.OT_Now(), MODE_STARTING_CAPITAL)
            Case enuMode.SIMULATION_MODE
                Call OpenPortfolioSimulation()
            Case enuMode.HOT_STRATEGY_FINDER_MODE
                Call OpenHotStrategyFinder()
        End Select
    End Sub

    Private Sub LeaveMode(ByVal nMode As enuMode)
        Select Case nMode
            Case enuMode.GAME_MODE
                goBrokerManager.GameControl.EndGameSession()
            Case enuMode.LAB_MODE
                goBrokerManager.LabControl.EndLabSession()
            Case enuMode.SIMULATION_MODE
                Call ClosePortfolioSimulation()
            Case enuMode.HOT_STRATEGY_FINDER_MODE
                Call CloseHotStrategyFinder()
        End Select
    End Sub

    ''' <summary>The mode bar's pressed button and the toolbars of the mode (the Mode menu ticks the mode when it opens).</summary>
    Private Sub ShowMode()
        If Not OTToolbars2008.modMain.goToolBars Is Nothing Then OTToolbars2008.modMain.goToolBars.Redraw()
        If Not gmdiMain Is Nothing AndAlso Not gmdiMain.IsDisposed Then gmdiMain.tmrSimulationMode.Enabled = (goGlobals.Mode = enuMode.SIMULATION_MODE)
    End Sub

End Class
