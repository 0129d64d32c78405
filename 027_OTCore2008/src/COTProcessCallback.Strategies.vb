Option Strict Off
Option Explicit On

Imports AlbeTix
Imports AlbeTix.modOTError
Imports AlbeTix.modLocalize
Imports OTUtility2008
Imports OTUtility2008.modMain
Imports OTUtility2008.modAppUtils
Imports OTProcess2008.modMain

''' <summary>The strategies and the analysis: the open profile's strategy manager (goVote), Edit > Strategy and the analysis queue.</summary>
Partial Public Class COTProcessCallback

    ''' <summary>Makes the profile's strategy manager, loads its data periods and strategies, and hands it on as goVote.</summary>
    Private Sub LoadStrategyManager(ByVal sProfile As String)
        Dim sStack As String = String.Empty
        Dim oVote As New OTVotingEngine2008.CStrategyManager
        Try
            If Not goVote Is Nothing Then goVote.Reset()
            oVote.ProfilePath = ProfilePath(sProfile)
            goVote = oVote
            ' The data periods live in the profile's PeriodSettings table; LoadPeriods seeds an empty one.
            If Not goProfileIni.TableExists(PERIODSETTINGS_TABLE) Then
                goGlobals.gdbProfile.Execute("CREATE TABLE " & PERIODSETTINGS_TABLE & " (Periodicity INTEGER, Compression SMALLINT, AdvisorThresholdPct SINGLE, votingTolerance INTEGER, " &
                                             "enableGoodSys INTEGER, maxGoodSys INTEGER, MinSigForGoodSys INTEGER, [Use] INTEGER, Bars INTEGER, LastBars INTEGER, Description TEXT(50))")
            End If
            goProfile.LoadPeriods()
            oVote.LoadStrategies(ProfilePath(sProfile), goProfile.ProfileMode, Nothing, False)
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

End Class
