Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>The ARM2R2 part of the ARM2R2 voting block: filters the voted signals; needs an ARM2 licence.</summary>
<Serializable()> Public Class CBlockARM2R2
    Inherits CBlockSettingsBase


    Private mnTolerance As Integer

    ''' <summary>Bars a signal keeps counting after the bar it was given on (copied from the voting block).</summary>
    Public Property Tolerance() As Integer
        Get
            Return mnTolerance
        End Get
        Set(ByVal Value As Integer)
            If Value <> mnTolerance Then mbDirty = True
            mnTolerance = Value
        End Set
    End Property

    Friend Sub InitUI(ByVal sPath As String, ByVal oCtl As ctlBlockARM2R2)
        oCtl.SetValues(mnTolerance)
    End Sub

    Friend Sub GetValuesFromUI(ByVal oCtl As ctlBlockARM2R2)
        Tolerance = oCtl.GetValues()
    End Sub

    Friend Sub SetupVoteProbe(ByVal oProbe As ctlBlockARM2R2Probe, ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal oSymbol As INSSymbol, ByVal nRec As Integer, ByRef eVoteSignal As OTUtility2008.modSignals.enuSigSign)
        Throw New NotImplementedException()
    End Sub


    Public Overrides Function Name() As String
        Return "ARM2R2 Filter"
    End Function

    Public Overrides Function Description() As String
        Return TL("ARM2R2")
    End Function

    Public Overrides Function LongDescription() As String
        Return TL("Filters the voted signals with the ARM2R2 method.")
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
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Sub LoadIni(ByVal oIni As OTUtility2008.CIni)
        MyBase.LoadIni(oIni)
        mnTolerance = oIni.LoadData("ARM2R2", "Tolerance", 0)
    End Sub

    Protected Overrides Sub SaveIni(ByVal oIni As OTUtility2008.CIni)
        MyBase.SaveIni(oIni)
        oIni.SaveData("ARM2R2", "Tolerance", mnTolerance)
    End Sub

    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase)
        ' Without an ARM2 licence for this symbol type nothing is analysed.
        If Not goSecurity.AuthorizedARM2(oDP.SymbolType) Then Exit Sub
        Throw New NotImplementedException()
    End Sub


End Class
