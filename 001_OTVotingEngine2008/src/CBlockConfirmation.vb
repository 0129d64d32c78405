Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>The confirmation part of the Confirm block: keeps the signals confirmed on a second look.</summary>
<Serializable()> Public Class CBlockConfirmation
    Inherits CBlockSettingsBase


    Friend Sub InitUI(ByVal oCtl As ctlBlockConfirmation, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter)
        mdelAddParam = delAddParam
    End Sub

    Friend Sub GetValuesFromUI(ByVal oCtl As ctlBlockConfirmation)
    End Sub

    Friend Sub SetupVoteProbe(ByVal oProbe As ctlBlockConfirmationProbe, ByVal oSignals As CVotingSignalsBase, ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByRef nPrevRec As Integer, ByRef nCurRec As Integer)
        Throw New NotImplementedException()
    End Sub


    Public Overrides Function Name() As String
        Return "Confirmation"
    End Function

    Public Overrides Function Description() As String
        Return TL("Confirmation")
    End Function

    Public Overrides Function LongDescription() As String
        Return TL("Keeps the signals that are confirmed.")
    End Function

    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase)
        Throw New NotImplementedException()
    End Sub


End Class
