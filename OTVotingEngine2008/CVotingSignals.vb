' Keeps the voting results of one node in a tree of signal sets. For each periodicity and
' compression, a TypeSignals bucket stored in a SortedList under CPeriod.Key holds the vote line,
' system tracks, filters, per-record scores, orders, signal sources and statistics. Many public
' members turn the period into that key and act on one bucket, while the track accessors walk
' every bucket at or above the requested period with a single flat index. Buckets are created only
' by AddSystem or AddSystemRange, so the order, source, tick-count and statistics setters need
' that bucket to exist first. Conversion remaps records between two data providers, vote line
' first; statistics come from orders when there are any and from the vote line otherwise. Nodes
' are found by unique id through maoTree, ordered field by field, and rebuilt from a binary stream
' together with their children.
Imports System.IO
Imports AlbeTix
Imports OTDataStoreAPI2008.CResultsMgr
Imports OTReportingEngine2008
Imports OTUtility2008
Imports OTUtility2008.CStrategyBlockUtils
Imports OTUtility2008.modProfit
Imports OTUtility2008.modSignals

Partial Friend Class CVotingSignals
    Inherits CVotingSignalsBase
    Implements System.IComparable

    ''' <summary>
    ''' SIG_NONETRIGGERED is the tStats.sig value written whenever no signal is reported. New
    ''' buckets start with it, VotedStatistics returns it for a missing period, and CopyTo and
    ''' CalcSignalStats test for it alongside 0 to decide whether a signal was triggered.
    ''' </summary>
    Private Const SIG_NONETRIGGERED As Integer = 8
    ''' <summary>
    ''' SIG_TRADING_LONG and SIG_TRADING_SHORT are written into tStats.sig when the last entry
    ''' signal sits on an earlier record than the one being evaluated, as opposed to firing on that
    ''' record itself.
    ''' </summary>
    Private Const SIG_TRADING_LONG As Integer = 16384
    Private Const SIG_TRADING_SHORT As Integer = 32768

    ''' <summary>
    ''' The symbol, country and exchange, together with mnSymbolType and msUniqueId, lead the field
    ''' order CompareTo uses. CopyTo passes the first four to the destination through its setters.
    ''' </summary>
    Private msSymbol As String
    Private msCountry As String
    Private msExchange As String
    Private mnSymbolType As enuSymbolType
    ''' <summary>
    ''' Starts True in the id constructor and is read from the stream in FromBinary. Otherwise it
    ''' changes only through VotedPassed or CopyTo.
    ''' </summary>
    Private mbVotePassed As Boolean
    ''' <summary>
    ''' The node identity that GetSignalsEx matches while walking the child tree. CopyTo stamps the
    ''' destination's id into triggered statistics.
    ''' </summary>
    Private msUniqueId As String
    ''' <summary>
    ''' The Has flags are fixed at construction or by FromBinary. In FromBinary they also decide
    ''' which sections each TypeSignals reads from the stream.
    ''' </summary>
    Private mbHasTracks As Boolean
    Private mbHasVote As Boolean
    Private mbHasFilters As Boolean
    ''' <summary>
    ''' Child nodes of this node. GetSignalsEx and CompareTo call into every element, so all slots
    ''' must be filled before either runs.
    ''' </summary>
    Private maoTree() As CVotingSignalsBase
    ''' <summary>
    ''' Maps a CPeriod.Key string to the TypeSignals bucket of that periodicity and compression. As
    ''' a SortedList, its index order is the sorted key order, which both the flat track index and
    ''' CompareTo rely on.
    ''' </summary>
    Private mcolSignals As New SortedList

    ''' <summary>
    ''' Builds the node entirely from the stream. Because FromBinary also reads this node's
    ''' children, one call restores a whole subtree.
    ''' </summary>
    Public Sub New(ByVal oBinReader As BinaryReader)
        FromBinary(oBinReader)
    End Sub

    ''' <summary>
    ''' nNumConnectingSignals sizes maoTree: 0 gives an empty array, and the slots stay Nothing
    ''' until ChildSignals fills them. mcolSignals starts empty, so buckets appear only when
    ''' AddSystem or AddSystemRange first sees a period.
    ''' </summary>
    Public Sub New(ByVal sUniqueId As String, ByVal bHasVote As Boolean, ByVal bHasTracks As Boolean, ByVal bHasFilters As Boolean, ByVal nNumConnectingSignals As Integer)
        msUniqueId = sUniqueId
        mbHasVote = bHasVote
        mbHasTracks = bHasTracks
        mbHasFilters = bHasFilters
        mbVotePassed = True
        ReDim maoTree(nNumConnectingSignals - 1)
    End Sub

    Public Overrides ReadOnly Property Symbol() As String
        Get
            Return msSymbol
        End Get
    End Property

    Public Overrides Sub SetSymbol(ByVal sSymbol As String)
        msSymbol = sSymbol
    End Sub

    Public Overrides ReadOnly Property Country() As String
        Get
            Return msCountry
        End Get
    End Property

    Public Overrides Sub SetCountry(ByVal sCountry As String)
        msCountry = sCountry
    End Sub

    Public Overrides ReadOnly Property Exchange() As String
        Get
            Return msExchange
        End Get
    End Property

    Public Overrides Sub SetExchange(ByVal sExchange As String)
        msExchange = sExchange
    End Sub

    Public Overrides ReadOnly Property SymbolType() As enuSymbolType
        Get
            Return mnSymbolType
        End Get
    End Property

    Public Overrides Sub SetSymbolType(ByVal nSymbolType As enuSymbolType)
        mnSymbolType = nSymbolType
    End Sub

    ''' <summary>
    ''' Default indexed property for the tick count of one period's bucket. The getter falls through
    ''' to the default 0 when no bucket exists. The setter ignores a missing bucket rather than
    ''' creating one, so a tick count can only be stored after AddSystem has created the period.
    ''' TypeSignals is a class, so assigning through the fetched bucket changes the stored object.
    ''' </summary>
    Default Public Overrides Property TickCount(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
        Get
            Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
            Dim tSignals As TypeSignals
            Dim sKey As String = oPeriod.Key
            If mcolSignals.ContainsKey(sKey) Then
                tSignals = CType(mcolSignals(sKey), TypeSignals)
                Return tSignals.nTickCount
            End If
        End Get
        Set(ByVal Value As Integer)
            Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
            Dim tSignals As TypeSignals
            Dim sKey As String = oPeriod.Key
            If mcolSignals.ContainsKey(sKey) Then
                tSignals = CType(mcolSignals(sKey), TypeSignals)
                tSignals.nTickCount = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Counts tracks over every bucket whose period is at or above the requested one: a higher
    ''' periodicity, or the same periodicity with a compression at least as large. VB's And binds
    ''' tighter than Or, which gives that grouping. Example: matching buckets with 3 and 2 tracks
    ''' give 5. The running sum is kept in a Short.
    ''' </summary>
    Public Overrides Function NumTracks(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
        Dim i As Integer
        Dim nNumTracks As Short
        Dim tSignals As TypeSignals
        For i = 0 To mcolSignals.Count - 1
            tSignals = CType(mcolSignals.GetByIndex(i), TypeSignals)
            If tSignals.nPeriodicity > nPeriodicity Or tSignals.nPeriodicity = nPeriodicity And tSignals.nCompression >= nCompression Then
                nNumTracks += tSignals.nNumTracks
            End If
        Next
        Return nNumTracks
    End Function

    ''' <summary>
    ''' Resolves a flat index over the buckets NumTracks counts, in sorted key order, subtracting
    ''' each bucket's track count until the index falls inside one. Example: matching buckets of 3
    ''' and 2 tracks with nIndex 4: 4-3=1 is not negative, so nIndex becomes 1 and the second
    ''' bucket's atTracks(1) is used. An index past the total leaves the ByRef outputs unchanged and
    ''' returns the default 0.
    ''' </summary>
    Public Overrides Function TrackSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByRef sSystemName As String, ByRef bPassed As Boolean, ByRef bForced As Boolean, ByRef nSystemPeriodicity As enuPeriodicity, ByRef nSystemCompression As Short, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef lColor As Integer) As Integer
        Dim i As Integer
        Dim tSignals As TypeSignals
        For i = 0 To mcolSignals.Count - 1
            tSignals = CType(mcolSignals.GetByIndex(i), TypeSignals)
            If tSignals.nPeriodicity > nPeriodicity Or tSignals.nPeriodicity = nPeriodicity And tSignals.nCompression >= nCompression Then
                If nIndex - tSignals.nNumTracks < 0 Then
                    With tSignals.atTracks(nIndex)
                        sSystemName = .sSystem
                        bPassed = .bPassed
                        bForced = .bForced
                        nSystemPeriodicity = .nPeriodicity
                        nSystemCompression = .nCompression
                        ' The signal and record arrays are handed out as references to the stored
                        ' arrays, so a caller writing into them changes the track itself.
                        anSig = .anSig
                        anRec = .anRec
                        Return .nNumSignals
                    End With
                End If
                nIndex -= tSignals.nNumTracks
            End If
        Next
    End Function

    ''' <summary>
    ''' Same flat-index walk as TrackSignals. The signals come back from TypeTrack.GetSignalsRange
    ''' as a dense array indexed by record number. The return value is nStartRec + nNumRec when any
    ''' signal falls inside the range, and 0 otherwise.
    ''' </summary>
    Public Overrides Function TrackSignalsRange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef sSystemName As String, ByRef bPassed As Boolean, ByRef bForced As Boolean, ByRef nSystemPeriodicity As enuPeriodicity, ByRef nSystemCompression As Short, ByRef anSig() As Integer, ByRef lColor As Integer) As Integer
        Dim i As Integer
        Dim tSignals As TypeSignals
        For i = 0 To mcolSignals.Count - 1
            tSignals = CType(mcolSignals.GetByIndex(i), TypeSignals)
            If tSignals.nPeriodicity > nPeriodicity Or tSignals.nPeriodicity = nPeriodicity And tSignals.nCompression >= nCompression Then
                If nIndex - tSignals.nNumTracks < 0 Then
                    With tSignals.atTracks(nIndex)
                        sSystemName = .sSystem
                        bPassed = .bPassed
                        bForced = .bForced
                        nSystemPeriodicity = .nPeriodicity
                        nSystemCompression = .nCompression
                    End With
                    Return tSignals.atTracks(nIndex).GetSignalsRange(nStartRec, nNumRec, anSig)
                End If
                nIndex -= tSignals.nNumTracks
            End If
        Next
    End Function

    Public Overrides Property VotedPassed() As Boolean
        Get
            Return mbVotePassed
        End Get
        Set(ByVal Value As Boolean)
            mbVotePassed = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns 0 both when the period has no bucket and when its vote line has no signals.
    ''' </summary>
    Public Overrides Function NumVotedSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tSignals As TypeSignals
        Dim sKey As String = oPeriod.Key
        If mcolSignals.ContainsKey(sKey) Then
            tSignals = CType(mcolSignals(sKey), TypeSignals)
            Return tSignals.tVoteLine.nNumSignals
        End If
        Return 0
    End Function

    ''' <summary>
    ''' The vote-line arrays and score arrays are returned as references to the bucket's storage,
    ''' not as copies. The score arrays are indexed by record number (CalcSignalStats reads them
    ''' through anRec), whereas anSig and anRec hold one entry per signal. A missing period leaves
    ''' the outputs untouched and returns 0.
    ''' </summary>
    Public Overrides Function VotedSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short) As Integer
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tSignals As TypeSignals
        Dim sKey As String = oPeriod.Key
        If mcolSignals.ContainsKey(sKey) Then
            tSignals = CType(mcolSignals(sKey), TypeSignals)
            anSig = tSignals.tVoteLine.anSig
            anRec = tSignals.tVoteLine.anRec
            anLongScore = tSignals.anLongScore
            anShortScore = tSignals.anShortScore
            Return tSignals.tVoteLine.nNumSignals
        End If
    End Function

    ''' <summary>
    ''' Delegates to TypeSignals.GetSignalsRange, which returns 0 and sets both score outputs to
    ''' Nothing when the vote line has no signal inside the range.
    ''' </summary>
    Public Overrides Function VotedSignalsRange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef anSig() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short) As Integer
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tSignals As TypeSignals
        Dim sKey As String = oPeriod.Key
        If mcolSignals.ContainsKey(sKey) Then
            tSignals = CType(mcolSignals(sKey), TypeSignals)
            Return tSignals.GetSignalsRange(nStartRec, nNumRec, anSig, anLongScore, anShortScore)
        End If
    End Function

    ''' <summary>
    ''' asSources is shared by reference. The returned count can be smaller than the array length,
    ''' because SetSignalsSource sizes the array to the vote-line signal count but counts only the
    ''' sources it copied.
    ''' </summary>
    Public Overrides Function VotedSignalsSource(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef asSource() As String) As Integer
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tSignals As TypeSignals
        Dim sKey As String = oPeriod.Key
        If mcolSignals.ContainsKey(sKey) Then
            tSignals = CType(mcolSignals(sKey), TypeSignals)
            asSource = tSignals.asSources
            Return tSignals.nNumSources
        End If
    End Function

    ''' <summary>
    ''' Does nothing when the period has no bucket. Otherwise the bucket clamps the count to its
    ''' vote-line signal count.
    ''' </summary>
    Public Overrides Sub SetVoteLineSource(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumSignalsSource As Integer, ByRef asSource() As String)
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tSignals As TypeSignals
        Dim sKey As String = oPeriod.Key
        If Not mcolSignals.ContainsKey(sKey) Then Exit Sub
        tSignals = CType(mcolSignals(sKey), TypeSignals)
        tSignals.SetSignalsSource(asSource, nNumSignalsSource)
    End Sub

    ''' <summary>
    ''' Finds or creates the bucket for the period, then looks up a track by system name and period.
    ''' A new name grows atTracks by one with ReDim Preserve and appends a TypeTrack built from
    ''' copies of the first nNumSignals entries. A known name is updated in place. Update is called
    ''' on the array element itself because TypeTrack is a structure: working on a local copy would
    ''' leave the stored track unchanged.
    ''' </summary>
    Public Overrides Sub AddSystem(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sSystem As String, ByVal bPassed As Boolean, ByVal bForced As Boolean, ByVal nColor As Integer, ByVal nNumSignals As Integer, ByRef anSig() As Integer, ByRef anRec() As Integer)
        Dim nTrack As Integer
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tTrack As TypeTrack
        Dim tSignals As TypeSignals
        Dim sKey As String = oPeriod.Key
        If mcolSignals.ContainsKey(sKey) Then
            tSignals = CType(mcolSignals(sKey), TypeSignals)
        Else
            tSignals = New TypeSignals(nPeriodicity, nCompression)
            mcolSignals.Add(sKey, tSignals)
        End If
        nTrack = tSignals.FindTrack(sSystem, nPeriodicity, nCompression)
        If nTrack < 0 Then
            tSignals.nNumTracks += 1
            ReDim Preserve tSignals.atTracks(tSignals.nNumTracks - 1)
            tTrack = New TypeTrack(sSystem, bPassed, bForced, oPeriod.Periodicity, oPeriod.Compression, nNumSignals, anSig, anRec, nColor)
            tSignals.atTracks(tSignals.nNumTracks - 1) = tTrack
        Else
            tSignals.atTracks(nTrack).Update(bPassed, bForced, nNumSignals, anSig, anRec, nColor)
        End If
    End Sub

    ''' <summary>
    ''' Same find-or-append flow as AddSystem, but anSig is a dense per-record array. The TypeTrack
    ''' constructor and Update keep only its non-zero entries from nStartRec over nNumRec records,
    ''' each stored with its record number.
    ''' </summary>
    Public Overrides Sub AddSystemRange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sSystem As String, ByVal bPassed As Boolean, ByVal bForced As Boolean, ByVal nColor As Integer, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef anSig() As Integer)
        Dim nTrack As Integer
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tTrack As TypeTrack
        Dim tSignals As TypeSignals
        Dim sKey As String = oPeriod.Key
        If mcolSignals.ContainsKey(sKey) Then
            tSignals = CType(mcolSignals(sKey), TypeSignals)
        Else
            tSignals = New TypeSignals(nPeriodicity, nCompression)
            mcolSignals.Add(sKey, tSignals)
        End If
        nTrack = tSignals.FindTrack(sSystem, nPeriodicity, nCompression)
        If nTrack < 0 Then
            tSignals.nNumTracks += 1
            ReDim Preserve tSignals.atTracks(tSignals.nNumTracks - 1)
            tTrack = New TypeTrack(sSystem, bPassed, bForced, oPeriod.Periodicity, oPeriod.Compression, nStartRec, nNumRec, anSig, nColor)
            tSignals.atTracks(tSignals.nNumTracks - 1) = tTrack
        Else
            tSignals.atTracks(nTrack).Update(bPassed, bForced, nStartRec, nNumRec, anSig, nColor)
        End If
    End Sub

    ''' <summary>
    ''' Sets the pass and force flags on the named track, then swaps it into slot nIndex; the track
    ''' that was there takes the named track's old slot. Example: tracks A, B, C with a request to
    ''' put C at 0 give C, B, A. A missing period, an nIndex past the track count or an unknown name
    ''' changes nothing, flags included.
    ''' </summary>
    Public Overrides Sub UpdateTrackIndex(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sSystem As String, ByVal nIndex As Integer, ByVal bPassed As Boolean, ByVal bForced As Boolean)
        Dim nTrack As Integer
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tSignals As TypeSignals
        Dim sKey As String = oPeriod.Key
        If Not mcolSignals.ContainsKey(sKey) Then Exit Sub
        tSignals = CType(mcolSignals(sKey), TypeSignals)
        If nIndex >= tSignals.nNumTracks Then Exit Sub
        nTrack = tSignals.FindTrack(sSystem, nPeriodicity, nCompression)
        If nTrack < 0 Then Exit Sub
        tSignals.atTracks(nTrack).bPassed = bPassed
        tSignals.atTracks(nTrack).bForced = bForced

        'Swap the track into the requested position
        Dim tTrack As TypeTrack = tSignals.atTracks(nIndex)
        ' TypeTrack is a structure, so tTrack holds a copy of the displaced track, which lets the
        ' two array slots be exchanged without losing it.
        tSignals.atTracks(nIndex) = tSignals.atTracks(nTrack)
        tSignals.atTracks(nTrack) = tTrack
    End Sub

    ''' <summary>
    ''' Resets the count and replaces the array with an empty one, so the next AddSystem appends
    ''' from index 0. The bucket's vote line, filters and statistics are kept.
    ''' </summary>
    Public Overrides Sub ClearTracks(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tSignals As TypeSignals
        Dim sKey As String = oPeriod.Key
        If Not mcolSignals.ContainsKey(sKey) Then Exit Sub
        tSignals = CType(mcolSignals(sKey), TypeSignals)
        tSignals.nNumTracks = 0
        ReDim tSignals.atTracks(-1)
    End Sub

    ''' <summary>
    ''' Empties both the filter tracks and the voted filter. VotedFilter then returns 0 for this
    ''' period through nNumRec, because abLongs becomes an empty array rather than Nothing.
    ''' </summary>
    Public Overrides Sub ClearFilters(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tSignals As TypeSignals
        Dim sKey As String = oPeriod.Key
        If Not mcolSignals.ContainsKey(sKey) Then Exit Sub
        tSignals = CType(mcolSignals(sKey), TypeSignals)
        tSignals.nNumFilters = 0
        tSignals.tVotedFilter.nNumRec = 0
        ReDim tSignals.tVotedFilter.abLongs(-1)
        ReDim tSignals.tVotedFilter.abShorts(-1)
        ReDim tSignals.atFilters(-1)
    End Sub

    ''' <summary>
    ''' Returns 0 when the period has no bucket or the voted filter was never filled (abLongs still
    ''' Nothing). Otherwise hands back the stored arrays by reference, with their record count.
    ''' </summary>
    Public Overrides Function VotedFilter(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef abLong() As Boolean, ByRef abShort() As Boolean) As Integer
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tSignals As TypeSignals
        Dim sKey As String = oPeriod.Key
        If mcolSignals.ContainsKey(sKey) Then
            tSignals = CType(mcolSignals(sKey), TypeSignals)
            If tSignals.tVotedFilter.abLongs Is Nothing Then Return 0
            abLong = tSignals.tVotedFilter.abLongs
            abShort = tSignals.tVotedFilter.abShorts
            Return tSignals.tVotedFilter.nNumRec
        End If
    End Function

    ''' <summary>
    ''' Indexes atFilters directly, so nIndex must be below NumFilters for the period. A missing
    ''' period returns 0 and leaves the outputs unchanged.
    ''' </summary>
    Public Overrides Function TrackFilter(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByRef sFilterName As String, ByRef sShortFilterName As String, ByRef abLongs() As Boolean, ByRef abShorts() As Boolean) As Integer
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tSignals As TypeSignals
        Dim sKey As String = oPeriod.Key
        If mcolSignals.ContainsKey(sKey) Then
            tSignals = CType(mcolSignals(sKey), TypeSignals)
            With tSignals.atFilters(nIndex)
                sFilterName = .sName
                sShortFilterName = .sShortName
                abLongs = .abLongs
                abShorts = .abShorts
                Return .nNumRec
            End With
        End If
    End Function

    ''' <summary>
    ''' Returns the default 0 when the period has no bucket.
    ''' </summary>
    Public Overrides Function NumFilters(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tSignals As TypeSignals
        Dim sKey As String = oPeriod.Key
        If mcolSignals.ContainsKey(sKey) Then
            tSignals = CType(mcolSignals(sKey), TypeSignals)
            Return tSignals.nNumFilters
        End If
    End Function

    ''' <summary>
    ''' Replaces the bucket's orders with a new array of exactly nNumOrders elements, filled from
    ''' the start of aoOrders; nNumOrders 0 gives an empty array. A missing period makes this a
    ''' no-op, so the bucket must exist first.
    ''' </summary>
    Public Overrides Sub SetOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumOrders As Integer, ByRef aoOrders() As COrderStrategy)
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tSignals As TypeSignals
        Dim sKey As String = oPeriod.Key
        If mcolSignals.ContainsKey(sKey) Then
            tSignals = CType(mcolSignals(sKey), TypeSignals)
            ReDim tSignals.aoOrders(nNumOrders - 1)
            tSignals.nNumOrders = nNumOrders
            Array.Copy(aoOrders, tSignals.aoOrders, nNumOrders)
        End If
    End Sub

    Private Function CheckOrders(ByVal nNumOrders As Integer, ByVal aoOrders() As COrderStrategy, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean
        Dim bLocked As Boolean
        Dim i As Integer
        Dim oPeriod As CPeriod
        Dim tSignals As TypeSignals
        Dim sKey As String

        For i = 0 To nNumOrders - 1
            With aoOrders(i)
                bLocked = False
                If i = nNumOrders - 1 Then
                    oPeriod = New CPeriod(nPeriodicity, nCompression)
                    sKey = oPeriod.Key
                    If mcolSignals.ContainsKey(sKey) Then
                        tSignals = CType(mcolSignals(sKey), TypeSignals)
                        If tSignals.tVoteLine.nNumSignals > 0 Then
                            bLocked = (tSignals.tVoteLine.anSig(tSignals.tVoteLine.nNumSignals - 1) And &H100000) = &H100000
                        End If
                    End If
                End If

                If .nEntryRec > 0 AndAlso bLocked Then
                    If .nExitRec > 0 Then
                    End If
                    If .nSigExitRec > 0 Then
                    End If
                    If .nExitRec > 0 Then
                    End If
                ElseIf .nEntryRec <= 0 AndAlso .nSigEntryRec > 0 Then
                End If
            End With
        Next

        Return True
    End Function

    ''' <summary>
    ''' Hands back the stored order array itself, together with nNumOrders. The array is Nothing
    ''' when neither SetOrders nor a conversion has run for the period.
    ''' </summary>
    Public Overrides Function GetOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef aoOrders() As COrderStrategy) As Integer
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tSignals As TypeSignals
        Dim sKey As String = oPeriod.Key
        If mcolSignals.ContainsKey(sKey) Then
            tSignals = CType(mcolSignals(sKey), TypeSignals)
            aoOrders = tSignals.aoOrders
            Return tSignals.nNumOrders
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Saves only when the bucket has an order array. A COrders helper is initialised with this
    ''' node's id, instrument fields and the period, is given the orders and the bucket's voted
    ''' statistics, and is disposed afterwards. A missing period or absent orders saves nothing.
    ''' </summary>
    Public Overrides Sub SaveOrders(ByVal oDP As CNSDPBase, ByVal sProfileName As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tAnalyzeSettings As TypeAnalyzeSettings)
        Dim aoOrders() As COrderStrategy
        Dim oOrders As COrders
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tSignals As TypeSignals
        Dim tVotedStats As TSTATS
        Dim tSettings As TypeAnalyzeSettings

        If mcolSignals.ContainsKey(oPeriod.Key) Then
            tSignals = CType(mcolSignals(oPeriod.Key), TypeSignals)
            aoOrders = tSignals.aoOrders
            tVotedStats = tSignals.tStats
            If aoOrders IsNot Nothing Then
                oOrders = New COrders
                With oOrders
                    .Initialize(msUniqueId, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, tSettings)
                End With
                oOrders.SaveOrders(oDP, aoOrders, tVotedStats, tAnalyzeSettings)
                oOrders.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 when the period has no bucket.
    ''' </summary>
    Public Overrides Function NumOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tSignals As TypeSignals
        Dim sKey As String = oPeriod.Key
        If mcolSignals.ContainsKey(sKey) Then
            tSignals = CType(mcolSignals(sKey), TypeSignals)
            Return tSignals.nNumOrders
        End If
        Return 0
    End Function

    ''' <summary>
    ''' A missing period still yields a defined result: zeroed statistics whose sig is
    ''' SIG_NONETRIGGERED.
    ''' </summary>
    Public Overrides Sub VotedStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef t_Stats As TSTATS)
        Dim tEmptyStats As TSTATS
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tSignals As TypeSignals
        Dim sKey As String = oPeriod.Key
        If mcolSignals.ContainsKey(sKey) Then
            tSignals = CType(mcolSignals(sKey), TypeSignals)
            t_Stats = tSignals.tStats
        Else
            t_Stats = tEmptyStats
            t_Stats.sig = SIG_NONETRIGGERED
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the signal part of the statistics at the data record matching dDate, starting
    ''' from zeroed statistics. Unlike VotedStatistics, a missing period leaves tStats exactly as
    ''' passed in. oDP must be a COTDPBase, since it is cast for the calculation.
    ''' </summary>
    Public Overrides Sub SignalStatistics(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As Date, ByVal bAllStrategies As Boolean, ByRef tStats As TSTATS)
        Dim tEmptyStats As TSTATS
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tSignals As TypeSignals
        Dim sKey As String = oPeriod.Key
        If mcolSignals.ContainsKey(sKey) Then
            tSignals = CType(mcolSignals(sKey), TypeSignals)
            tStats = tEmptyStats
            tSignals.CalcSignalStats(CType(oDP, COTDPBase), oDP.FindRecordByDate(dDate), bAllStrategies, tStats)
        End If
    End Sub

    ''' <summary>
    ''' Clears the output first, so an index past all matching buckets yields empty track
    ''' statistics. Otherwise it uses the same flat-index walk as TrackSignals.
    ''' </summary>
    Public Overrides Sub TrackStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByRef t_Stats As TypeSysStats)
        Dim i As Integer
        Dim tEmptyStats As TypeSysStats
        t_Stats = tEmptyStats

        Dim tSignals As TypeSignals
        For i = 0 To mcolSignals.Count - 1
            tSignals = CType(mcolSignals.GetByIndex(i), TypeSignals)
            If tSignals.nPeriodicity > nPeriodicity Or tSignals.nPeriodicity = nPeriodicity And tSignals.nCompression >= nCompression Then
                If nIndex - tSignals.nNumTracks < 0 Then
                    With tSignals.atTracks(nIndex)
                        t_Stats = .tStats
                    End With
                    Exit For
                Else
                    nIndex -= tSignals.nNumTracks
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Delegates to the bucket's CalcStatistics, which rebuilds the stored statistics. The provider
    ''' must be a COTDPBase for the cast. A missing period leaves the stored statistics as they
    ''' were.
    ''' </summary>
    Public Overrides Sub CalcVotedStatistics(ByVal oDP As CNSDPBase, ByVal oSymbol As INSSymbol, ByVal oProfitData As IProfitData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nRec As Integer, ByVal nBegBT As Integer, ByVal nLenBT As Integer, ByVal nBegFT As Integer, ByVal nLenFT As Integer, ByVal bAllStrategies As Boolean, ByRef tAnalyzeSettings As TypeAnalyzeSettings)
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tSignals As TypeSignals
        Dim sKey As String = oPeriod.Key
        If mcolSignals.ContainsKey(sKey) Then
            tSignals = CType(mcolSignals(sKey), TypeSignals)
            tSignals.CalcStatistics(CType(oDP, COTDPBase), oSymbol, oProfitData, nRec, nBegBT, nLenBT, nBegFT, nLenFT, bAllStrategies, tAnalyzeSettings)
        End If
    End Sub

    ''' <summary>
    ''' Stores the caller's statistics on the bucket unchanged; a missing period is ignored.
    ''' </summary>
    Public Overrides Sub SetVotedStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tStats As TSTATS)
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tSignals As TypeSignals
        Dim sKey As String = oPeriod.Key
        If mcolSignals.ContainsKey(sKey) Then
            tSignals = CType(mcolSignals(sKey), TypeSignals)
            tSignals.tStats = tStats
        End If
    End Sub

    ''' <summary>
    ''' Uses the flat-index walk of TrackSignals. Only the back-test range nBegBT and nLenBT reaches
    ''' the track's CalcProfitStats; nRec and the forward-test arguments have no effect here.
    ''' </summary>
    Public Overrides Sub CalcTrackStatistics(ByVal oDP As CNSDPBase, ByVal oSymbol As INSSymbol, ByVal oProfitData As IProfitData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByVal nRec As Integer, ByVal nBegBT As Integer, ByVal nLenBT As Integer, ByVal nBegFT As Integer, ByVal nLenFT As Integer)
        Dim i As Integer
        Dim tSignals As TypeSignals
        For i = 0 To mcolSignals.Count - 1
            tSignals = CType(mcolSignals.GetByIndex(i), TypeSignals)
            If tSignals.nPeriodicity > nPeriodicity Or tSignals.nPeriodicity = nPeriodicity And tSignals.nCompression >= nCompression Then
                If nIndex - tSignals.nNumTracks < 0 Then
                    With tSignals.atTracks(nIndex)
                        .CalcProfitStats(CType(oDP, COTDPBase), oSymbol, oProfitData, nBegBT, nLenBT)
                    End With
                    Exit For
                End If
                nIndex -= tSignals.nNumTracks
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same flat-index walk. Assigning .tStats through With on the array element updates the stored
    ''' structure itself.
    ''' </summary>
    Public Overrides Sub SetTrackStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByRef tSysStats As TypeSysStats)
        Dim i As Integer
        Dim tSignals As TypeSignals
        For i = 0 To mcolSignals.Count - 1
            tSignals = CType(mcolSignals.GetByIndex(i), TypeSignals)
            If tSignals.nPeriodicity > nPeriodicity Or tSignals.nPeriodicity = nPeriodicity And tSignals.nCompression >= nCompression Then
                If nIndex - tSignals.nNumTracks < 0 Then
                    With tSignals.atTracks(nIndex)
                        .tStats = tSysStats
                    End With
                    Exit For
                End If
                nIndex -= tSignals.nNumTracks
            End If
        Next
    End Sub

    ''' <summary>
    ''' The vote line is converted before the rest of the bucket. TypeSignals.Convert checks each
    ''' order against the vote line with a binary search on its records, so those records must
    ''' already use the destination provider's numbering.
    ''' </summary>
    Public Overrides Sub ConvertVoteLine(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oDPFrom As CNSDPBase, ByVal oDPTo As CNSDPBase, ByVal oSymbolTo As INSSymbol, ByRef tCommissions As TypeTradeCommissions)
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tSignals As TypeSignals
        Dim sKey As String = oPeriod.Key
        If Not mcolSignals.ContainsKey(sKey) Then Exit Sub
        tSignals = CType(mcolSignals(sKey), TypeSignals)
        tSignals.tVoteLine.Convert(CType(oDPFrom, COTDPBase), CType(oDPTo, COTDPBase))
        tSignals.Convert(CType(oDPFrom, COTDPBase), CType(oDPTo, COTDPBase), oSymbolTo, tCommissions)
    End Sub

    ''' <summary>
    ''' Only tracks whose own periodicity and compression equal the requested period are remapped;
    ''' other tracks in the bucket keep their records.
    ''' </summary>
    Public Overrides Sub ConvertTracks(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oDPFrom As CNSDPBase, ByVal oDPTo As CNSDPBase)
        Dim i As Integer
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tSignals As TypeSignals
        Dim oFrom, oTo As COTDPBase
        Dim sKey As String = oPeriod.Key
        If Not mcolSignals.ContainsKey(sKey) Then Exit Sub
        oFrom = CType(oDPFrom, COTDPBase)
        oTo = CType(oDPTo, COTDPBase)
        tSignals = CType(mcolSignals(sKey), TypeSignals)
        For i = 0 To tSignals.nNumTracks - 1
            If tSignals.atTracks(i).nPeriodicity = nPeriodicity And tSignals.atTracks(i).nCompression = nCompression Then
                tSignals.atTracks(i).Convert(oFrom, oTo)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Remaps the voted filter and every filter track to the destination provider's records.
    ''' </summary>
    Public Overrides Sub ConvertFilters(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oDPFrom As CNSDPBase, ByVal oDPTo As CNSDPBase)
        Dim i As Integer
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tSignals As TypeSignals
        Dim oFrom, oTo As COTDPBase
        Dim sKey As String = oPeriod.Key
        If Not mcolSignals.ContainsKey(sKey) Then Exit Sub
        oFrom = CType(oDPFrom, COTDPBase)
        oTo = CType(oDPTo, COTDPBase)
        tSignals = CType(mcolSignals(sKey), TypeSignals)
        tSignals.tVotedFilter.Convert(oFrom, oTo)
        For i = 0 To tSignals.nNumFilters - 1
            tSignals.atFilters(i).Convert(oFrom, oTo)
        Next
    End Sub

    ''' <summary>
    ''' The destination must be a CVotingSignals, or the cast throws. Instrument fields and
    ''' VotedPassed are copied. The destination's buckets are then rebuilt, one per source bucket
    ''' under the same key, and the flags decide which parts TypeSignals.CopyTo carries over. The
    ''' destination's unique id, Has flags and child tree are left as they were.
    ''' </summary>
    Public Overrides Sub CopyTo(ByVal oDestSignals As CVotingSignalsBase, ByVal bTracks As Boolean, ByVal bVote As Boolean, ByVal bFilter As Boolean)
        Dim i As Integer
        Dim oDest As CVotingSignals = CType(oDestSignals, CVotingSignals)
        oDest.SetSymbol(msSymbol)
        oDest.SetCountry(msCountry)
        oDest.SetExchange(msExchange)
        oDest.SetSymbolType(mnSymbolType)
        oDest.VotedPassed = mbVotePassed
        oDest.mcolSignals.Clear()

        Dim tSignalsSrc, tSignalsDst As TypeSignals
        For i = 0 To mcolSignals.Count - 1
            tSignalsSrc = CType(mcolSignals.GetByIndex(i), TypeSignals)
            tSignalsDst = New TypeSignals(tSignalsSrc.nPeriodicity, tSignalsSrc.nCompression)
            tSignalsSrc.CopyTo(tSignalsDst, bTracks, bVote, bFilter)
            ' Statistics with a triggered signal (neither 0 nor SIG_NONETRIGGERED) are attributed
            ' to the destination's id when it has one. Untriggered statistics get an empty
            ' strategy name.
            If tSignalsSrc.tStats.sig <> 0 And tSignalsSrc.tStats.sig <> SIG_NONETRIGGERED Then
                If oDestSignals.UniqueID.Length > 0 Then
                    tSignalsDst.tStats.sStrategy = oDestSignals.UniqueID
                End If
            Else
                tSignalsDst.tStats.sStrategy = ""
            End If
            oDest.mcolSignals.Add(mcolSignals.GetKey(i), tSignalsDst)
        Next
    End Sub

    ''' <summary>
    ''' Returns the length of maoTree. The setter resizes with ReDim Preserve, keeping existing
    ''' children and leaving new slots Nothing; a value of 0 gives an empty array.
    ''' </summary>
    Public Overrides Property NumChildSignals() As Integer
        Get
            Return maoTree.Length
        End Get
        Set(ByVal Value As Integer)
            ReDim Preserve maoTree(Value - 1)
        End Set
    End Property

    ''' <summary>
    ''' nIndex must be below NumChildSignals.
    ''' </summary>
    Public Overrides Property ChildSignals(ByVal nIndex As Integer) As CVotingSignalsBase
        Get
            Return maoTree(nIndex)
        End Get
        Set(ByVal oChildSignals As CVotingSignalsBase)
            maoTree(nIndex) = oChildSignals
        End Set
    End Property

    ''' <summary>
    ''' A depth of -1 is never decremented, so the whole subtree is searched.
    ''' </summary>
    Public Overrides Function GetSignals(ByVal sUniqueId As String) As CVotingSignalsBase
        Return GetSignalsEx(sUniqueId, -1)
    End Function

    ''' <summary>
    ''' Depth 2 limits the search to this node, its children and its grandchildren.
    ''' </summary>
    Public Overrides Function GetStrategySignals(ByVal sStrategy As String) As CVotingSignalsBase
        Return GetSignalsEx(sStrategy, 2)
    End Function

    ''' <summary>
    ''' Depth-first search for the node whose msUniqueId equals sUniqueId; a depth of 0 checks only
    ''' this node. Example with depth 2: the root compares its own id, then passes 1 to each child.
    ''' Each child passes 0 to its own children, which compare only themselves. The first child
    ''' subtree that returns a match ends the loop; with no match anywhere the result is Nothing.
    ''' </summary>
    Public Overrides Function GetSignalsEx(ByVal sUniqueId As String, ByVal nMaxLevelDeep As Integer) As CVotingSignalsBase
        Dim i As Integer
        Dim oSignals As CVotingSignalsBase = Nothing

        If msUniqueId = sUniqueId Then
            oSignals = Me
        ElseIf nMaxLevelDeep <> 0 Then
            If nMaxLevelDeep <> -1 Then nMaxLevelDeep -= 1
            For i = 0 To maoTree.Length - 1
                ' Every maoTree slot must hold a node here, since the call is made on each
                ' element.
                oSignals = maoTree(i).GetSignalsEx(sUniqueId, nMaxLevelDeep)
                If oSignals IsNot Nothing Then Exit For
            Next
        End If

        Return oSignals
    End Function

    Public Overrides ReadOnly Property UniqueID() As String
        Get
            Return msUniqueId
        End Get
    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Return mbHasVote
        End Get
    End Property

    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Return mbHasTracks
        End Get
    End Property

    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Return mbHasFilters
        End Get
    End Property

    ''' <summary>
    ''' Orders two nodes field by field: instrument fields, symbol type, unique id, the Has flags
    ''' and the child count. Then children are compared recursively in slot order, then the bucket
    ''' count, then each bucket's key and content position by position. Each Integer result is
    ''' tested with If, so any non-zero value returns at once. Comparing keys by position works
    ''' because both SortedLists keep their keys sorted.
    ''' </summary>
    Public Function CompareTo(ByVal oObj As Object) As Integer Implements System.IComparable.CompareTo
        If oObj Is Nothing Then Return 1
        If Not TypeOf oObj Is CVotingSignals Then Throw New ArgumentException("Invalid object type (!=CVotingSignals).", oObj.ToString)

        Dim i As Integer, nField As Integer
        Dim oDest As CVotingSignals = CType(oObj, CVotingSignals)

        nField = String.Compare(msSymbol, oDest.Symbol)
        If nField Then Return nField

        nField = String.Compare(msCountry, oDest.Country)
        If nField Then Return nField

        nField = String.Compare(msExchange, oDest.Exchange)
        If nField Then Return nField

        nField = mnSymbolType.CompareTo(oDest.SymbolType)
        If nField Then Return nField

        nField = String.Compare(msUniqueId, oDest.UniqueID)
        If nField Then Return nField

        nField = mbHasTracks.CompareTo(oDest.HasTracks)
        If nField Then Return nField

        nField = mbHasVote.CompareTo(oDest.HasVote)
        If nField Then Return nField

        nField = mbHasFilters.CompareTo(oDest.HasFilters)
        If nField Then Return nField

        nField = maoTree.GetLength(0).CompareTo(oDest.NumChildSignals)
        If nField Then Return nField

        Dim oChildDst As CVotingSignals
        Dim tSignals As TypeSignals
        Dim oChildSrc As CVotingSignals
        Dim sKey As String

        ' Each slot on both sides must hold a CVotingSignals for the cast and the recursive call.
        For i = 0 To maoTree.GetLength(0) - 1
            oChildSrc = CType(maoTree(i), CVotingSignals)
            oChildDst = CType(oDest.ChildSignals(i), CVotingSignals)
            nField = oChildSrc.CompareTo(oChildDst)
            If nField Then Return nField
        Next

        nField = mcolSignals.Count.CompareTo(oDest.mcolSignals.Count)
        If nField Then Return nField

        For i = 0 To mcolSignals.Count - 1
            sKey = CStr(mcolSignals.GetKey(i))
            nField = sKey.CompareTo(CStr(oDest.mcolSignals.GetKey(i)))
            If nField Then Return nField

            tSignals = CType(mcolSignals.GetByIndex(i), TypeSignals)
            nField = tSignals.CompareTo(CType(oDest.mcolSignals.GetByIndex(i), TypeSignals))
            If nField Then Return nField
        Next

        Return 0
    End Function

    ''' <summary>
    ''' Reads the node in a fixed order: symbol, country and exchange strings, an Int16 symbol type
    ''' and the unique id. Six Booleans follow: vote passed, has vote, a scores flag, has tracks,
    ''' has filters and a filter-tracks flag. Then come an Int32 bucket count with that many
    ''' TypeSignals, and an Int32 child count with each child read recursively in full. Any writer
    ''' of this format must keep exactly this order.
    ''' </summary>
    Public Overrides Sub FromBinary(ByVal oBin As BinaryReader)
        msSymbol = StringFromBinary(oBin)
        msCountry = StringFromBinary(oBin)
        msExchange = StringFromBinary(oBin)
        mnSymbolType = CType(oBin.ReadInt16, enuSymbolType)
        msUniqueId = StringFromBinary(oBin)
        mbVotePassed = oBin.ReadBoolean
        mbHasVote = oBin.ReadBoolean
        Dim bFilterTracks As Boolean
        ' The scores flag sits between mbHasVote and mbHasTracks in the stream. It is only passed
        ' on to each TypeSignals and is not kept on the node.
        Dim bScores As Boolean = oBin.ReadBoolean
        mbHasTracks = oBin.ReadBoolean
        mbHasFilters = oBin.ReadBoolean
        bFilterTracks = oBin.ReadBoolean

        Dim i As Integer
        Dim nCount As Integer = oBin.ReadInt32
        ' A fresh SortedList replaces the previous buckets, so reading into an existing node
        ' discards what it held. Each bucket is keyed from its own stored periodicity and
        ' compression.
        mcolSignals = New SortedList(nCount)
        Dim oPeriod As CPeriod
        Dim tSignals As TypeSignals
        For i = 0 To nCount - 1
            tSignals = New TypeSignals(oBin, mbHasVote, mbHasTracks, mbHasFilters, bFilterTracks, bScores)
            oPeriod = New CPeriod(tSignals.nPeriodicity, tSignals.nCompression)
            mcolSignals.Add(oPeriod.Key, tSignals)
        Next

        nCount = oBin.ReadInt32
        ' A child count of 0 leaves an empty tree.
        ReDim maoTree(nCount - 1)
        For i = 0 To maoTree.Length - 1
            maoTree(i) = New CVotingSignals(oBin)
        Next
    End Sub

    'The following is needed because in visual basic you can not have structures that contain arrays of structures
    'Also possible TypeTrack might be put in a separate class (memory issues with large profit arrays might occur)
    Partial Private Class TypeSignals
        Implements System.IComparable

        ''' <summary>
        ''' The bucket's own period. It matches the key the bucket is stored under in mcolSignals
        ''' and is what the flat-index filter compares.
        ''' </summary>
        Public nPeriodicity As enuPeriodicity
        Public nCompression As Int16

        ''' <summary>
        ''' The combined signal line of the bucket. Its anRec must stay in ascending record order:
        ''' ConvertOrder searches it with Array.BinarySearch, and the TypeTrack lookups stop at the
        ''' first record beyond the one sought.
        ''' </summary>
        Public tVoteLine As TypeTrack
        ''' <summary>
        ''' AddSystem and ClearTracks keep nNumTracks equal to the length of atTracks, and every
        ''' loop over tracks uses the count.
        ''' </summary>
        Public atTracks() As TypeTrack
        Public nNumTracks As Int16
        Public tVotedFilter As TypeFilter
        Public atFilters() As TypeFilter
        Public nNumFilters As Int16
        Public nTickCount As Int32
        ''' <summary>
        ''' Hold one score per data record, indexed by record number; Convert rebuilds them at the
        ''' destination's record count.
        ''' </summary>
        Public anLongScore() As Int16
        Public anShortScore() As Int16
        ''' <summary>
        ''' SetOrders and Convert replace the array and the count together. When orders exist,
        ''' CalcProfitStats takes its figures from them instead of from the vote line.
        ''' </summary>
        Public aoOrders() As COrderStrategy
        Public nNumOrders As Integer

        Public asSources() As String 'Sources of the votedsignals
        ''' <summary>
        ''' May be lower than the length of asSources; CalcSignalStats reads only entries below it.
        ''' </summary>
        Public nNumSources As Integer

        'Added april 9, 2001
        Public tStats As TSTATS


        ''' <summary>
        ''' The names are set to empty strings first, so they are not Nothing before FromBinary runs
        ''' with the section flags.
        ''' </summary>
        Public Sub New(ByVal oBinReader As BinaryReader, ByVal bVoteLine As Boolean, ByVal bSystemTracks As Boolean, ByVal bVotedFilter As Boolean, ByVal bFilterTracks As Boolean, ByVal bScores As Boolean)
            Me.tVoteLine.sSystem = ""
            Me.tVotedFilter.sName = ""
            Me.tVotedFilter.sShortName = ""
            FromBinary(oBinReader, bVoteLine, bSystemTracks, bVotedFilter, bFilterTracks, bScores)
        End Sub

        ''' <summary>
        ''' A new bucket starts with SIG_NONETRIGGERED statistics and no tracks, filters, scores or
        ''' orders; AddSystem and the setters add these later.
        ''' </summary>
        Public Sub New(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Int16)
            Me.tVoteLine.sSystem = ""
            Me.tVotedFilter.sName = ""
            Me.tVotedFilter.sShortName = ""
            Me.nPeriodicity = nPeriodicity
            Me.nCompression = nCompression
            Me.tStats.sig = SIG_NONETRIGGERED
        End Sub

        ''' <summary>
        ''' Linear search on name, periodicity and compression over the first nNumTracks tracks.
        ''' Callers use the -1 result to choose between appending and updating.
        ''' </summary>
        Public Function FindTrack(ByVal sName As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Int16) As Integer
            Dim i As Integer
            For i = 0 To nNumTracks - 1
                If atTracks(i).sSystem = sName And atTracks(i).nPeriodicity = nPeriodicity And atTracks(i).nCompression = nCompression Then Return i
            Next
            Return -1
        End Function


        ''' <summary>
        ''' Remaps the scores and orders from oDPFrom's record numbering to oDPTo's. Scores become
        ''' forward-filled arrays of oDPTo.NumRec entries. An order is kept only when ConvertOrder
        ''' can place all its records on vote-line signals; the exception is an open order entered
        ''' on the source's last record, which is rebuilt to exit at the destination's last close.
        ''' Must run after tVoteLine has been converted.
        ''' </summary>
        Public Sub Convert(ByVal oDPFrom As COTDPBase, ByVal oDPTo As COTDPBase, ByVal oSymbolTo As INSSymbol, ByVal tCommissions As TypeTradeCommissions)
            'Long score convert
            Dim anLongScoreNew(oDPTo.NumRec - 1) As Int16
            Dim aoOrdersNew(oDPTo.NumRec - 1) As COrderStrategy
            Dim anShortScoreNew(oDPTo.NumRec - 1) As Int16
            Dim bConvertProfit As Boolean
            Dim i As Integer
            Dim nRecNew, nRecNewFrom, nRecNewTo As Integer
            Dim nRecOrderDst As Integer
            Dim oProfitData As CProfitData = Nothing, tProfit As TypeProfit

            ' Only non-zero scores drive the fill. Each one maps its source record, and every
            ' destination record after the previous mapping, up to this one, takes its value.
            ' Example: non-zero scores at source records 3 and 7 mapping to 1 and 4 fill
            ' destination records 0 to 1 with the first score and 2 to 4 with the second; records
            ' past the last mapping stay 0. A Nothing source yields an all-zero array.
            If Not Me.anLongScore Is Nothing Then
                nRecNewFrom = -1
                For i = 0 To Me.anLongScore.Length - 1
                    If Me.anLongScore(i) Then
                        nRecNewTo = ConvertRecord(oDPFrom, oDPTo, i, False, True)
                        If nRecNewTo >= 0 Then
                            For nRecNew = nRecNewFrom + 1 To nRecNewTo
                                anLongScoreNew(nRecNew) = Me.anLongScore(i)
                            Next
                        End If
                        nRecNewFrom = nRecNewTo
                    End If
                Next
            End If
            Me.anLongScore = anLongScoreNew


            ' The short scores use the same forward fill as the long scores.
            If Not Me.anShortScore Is Nothing Then
                nRecNewFrom = -1
                For i = 0 To Me.anShortScore.Length - 1
                    If Me.anShortScore(i) Then
                        nRecNewTo = ConvertRecord(oDPFrom, oDPTo, i, False, True)
                        If nRecNewTo >= 0 Then
                            For nRecNew = nRecNewFrom + 1 To nRecNewTo
                                anShortScoreNew(nRecNew) = Me.anShortScore(i)
                            Next
                        End If
                        nRecNewFrom = nRecNewTo
                    End If
                Next
            End If
            Me.anShortScore = anShortScoreNew


            'Orders convert
            For i = 0 To Me.nNumOrders - 1
                ' Successful conversions are packed to the front of aoOrdersNew, so nRecOrderDst
                ' counts kept orders, not records.
                If ConvertOrder(oDPFrom, oDPTo, Me.aoOrders(i), aoOrdersNew(nRecOrderDst)) Then
                    nRecOrderDst += 1
                Else
                    'for the last order, we want to create a order (2-ways analysis)
                    If Me.aoOrders(i).nEntryRec = oDPFrom.NumRec - 1 And Me.aoOrders(i).nExitRec = 0 Then
                        'the entry is the last record
                        If Not bConvertProfit Then
                            ' The destination's profit data is fetched once, on the first order
                            ' that needs rebuilding, and reused for any later ones.
                            oProfitData = CProfitData.GetProfitData(oSymbolTo, oDPTo)
                            bConvertProfit = True
                        End If
                        ' This slot already holds what ConvertOrder assigned before returning
                        ' False: the source order, with whichever record fields it had converted
                        ' by then. So .nEntryRec here may be either the converted or the source
                        ' record.
                        With aoOrdersNew(nRecOrderDst)
                            ' Each price passes through SetExchangeRate for its record, so the
                            ' exchange rate read back right after belongs to that record.
                            .fEntryValue = oDPTo.Open(.nEntryRec)
                            oProfitData.SetExchangeRate(.nEntryRec, .fEntryValue)
                            .fEntryExchangeRate = CSng(oProfitData.ExchangeRate)
                            .fMargin = CSng(oProfitData.Margin)

                            ' The exit goes on the destination's last record, priced at that
                            ' record's close.
                            .nSigExitRec = oDPTo.NumRec - 1
                            .nExitRec = oDPTo.NumRec - 1
                            .nExitExecution = &HF000000         'Trade Type, Exit at Close, Last Day of Data
                            .fExitValue = oDPTo.Close(oDPTo.NumRec - 1)
                            oProfitData.SetExchangeRate(.nExitRec, .fExitValue)
                            .fExitExchangeRate = CSng(oProfitData.ExchangeRate)
                        End With
                        ' Profit figures for the rebuilt order use the destination's bar data, its
                        ' bars per year and the given commissions.
                        tProfit.Calculate(oDPTo.ArrTBO, oDPTo.TradePeriodPC.NumBarsPerYear, oProfitData, tCommissions, aoOrdersNew(nRecOrderDst))
                        nRecOrderDst += 1
                    End If
                End If
            Next i


            ' Trims to the kept count; with none kept the array is empty, not Nothing.
            ReDim Preserve aoOrdersNew(nRecOrderDst - 1)

            Me.aoOrders = aoOrdersNew
            Me.nNumOrders = nRecOrderDst
        End Sub


        ''' <summary>
        ''' oOrderDst is first set to the source order, then its record fields are replaced one by
        ''' one. Each converted record must map to a non-negative record and land on a vote-line
        ''' record whose signal has a bit of that field's mask: 7 for the signal entry, &amp;H30000
        ''' for the entry, &amp;H1F0 for the signal exit and &amp;HC0000 for the exit. The first
        ''' failure returns False, leaving oOrderDst partly rewritten.
        ''' </summary>
        Public Function ConvertOrder(ByVal oDPFrom As COTDPBase, ByVal oDPTo As COTDPBase, ByVal oOrderSrc As COrderStrategy, ByRef oOrderDst As COrderStrategy) As Boolean
            Dim nRecNew As Integer
            Dim nRecVoteLine As Integer

            oOrderDst = oOrderSrc

            'sig entry rec
            nRecNew = ConvertRecord(oDPFrom, oDPTo, oOrderSrc.nSigEntryRec, False, False)
            If nRecNew < 0 Then Return False

            ' Array.BinarySearch returns a negative value when the record is absent, which rejects
            ' destination records with no vote-line signal. It requires tVoteLine.anRec to be
            ' sorted.
            nRecVoteLine = Array.BinarySearch(Me.tVoteLine.anRec, nRecNew)
            If nRecVoteLine < 0 Then Return False
            If (Me.tVoteLine.anSig(nRecVoteLine) And 7I) = 0 Then Return False


            oOrderDst.nSigEntryRec = nRecNew


            'entry rec
            If oOrderSrc.nEntryRec <> oOrderSrc.nSigEntryRec Then
                nRecNew = ConvertRecord(oDPFrom, oDPTo, oOrderSrc.nEntryRec, False, False)
                If nRecNew < 0 Then Return False

                nRecVoteLine = Array.BinarySearch(Me.tVoteLine.anRec, nRecNew)
                If nRecVoteLine < 0 Then Return False
                If (Me.tVoteLine.anSig(nRecVoteLine) And &H30000) = 0 Then Return False
            End If

            ' When the entry check was skipped, nRecNew still holds the converted signal-entry
            ' record, so the entry lands on the same bar.
            oOrderDst.nEntryRec = nRecNew

            'sig exit rec
            nRecNew = ConvertRecord(oDPFrom, oDPTo, oOrderSrc.nSigExitRec, False, False)
            If nRecNew < 0 Then Return False

            nRecVoteLine = Array.BinarySearch(Me.tVoteLine.anRec, nRecNew)
            If nRecVoteLine < 0 Then Return False
            If (Me.tVoteLine.anSig(nRecVoteLine) And (&H1F0I)) = 0 Then Return False


            oOrderDst.nSigExitRec = nRecNew


            'exit rec
            If oOrderSrc.nExitRec <> oOrderSrc.nSigExitRec Then
                nRecNew = ConvertRecord(oDPFrom, oDPTo, oOrderSrc.nExitRec, False, False)
                If nRecNew < 0 Then Return False

                nRecVoteLine = Array.BinarySearch(Me.tVoteLine.anRec, nRecNew)
                If nRecVoteLine < 0 Then Return False
                If (Me.tVoteLine.anSig(nRecVoteLine) And &HC0000) = 0 Then Return False
            End If

            ' As with the entry, an exit equal to the signal exit takes the converted signal-exit
            ' record.
            oOrderDst.nExitRec = nRecNew

            Return True

        End Function

        ''' <summary>
        ''' When the vote line has a signal in the range, the result is nStartRec + nNumRec, the
        ''' length of the dense anSig array. The score outputs are copies of the whole score arrays
        ''' rather than of the range, and stay untouched when the bucket has no scores.
        ''' </summary>
        Public Function GetSignalsRange(ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef anSig() As Integer, ByRef anLongScore() As Int16, ByRef anShortScore() As Int16) As Integer
            If Me.tVoteLine.GetSignalsRange(nStartRec, nNumRec, anSig) = 0 Then
                anLongScore = Nothing
                anShortScore = Nothing
                Return 0
            End If

            If Me.anLongScore Is Nothing = False Then
                ReDim anLongScore(Me.anLongScore.Length)
                Me.anLongScore.CopyTo(anLongScore, 0)
            End If
            If Me.anShortScore Is Nothing = False Then
                ReDim anShortScore(Me.anShortScore.Length)
                Me.anShortScore.CopyTo(anShortScore, 0)
            End If

            Return nStartRec + nNumRec
        End Function

        ''' <summary>
        ''' Example: 10 sources with a vote line of 7 signals copy 7 and set nNumSources to 7; 4
        ''' sources copy 4 into a 7-slot array. asSource must hold at least the clamped count. An
        ''' empty vote line leaves an empty array.
        ''' </summary>
        Public Sub SetSignalsSource(ByVal asSource() As String, ByVal nNumSignalsSource As Integer)
            If nNumSignalsSource > Me.tVoteLine.nNumSignals Then nNumSignalsSource = Me.tVoteLine.nNumSignals

            ReDim Me.asSources(Me.tVoteLine.nNumSignals - 1)
            Me.nNumSources = nNumSignalsSource
            Array.Copy(asSource, Me.asSources, nNumSignalsSource)

        End Sub


        ''' <summary>
        ''' Rebuilds tStats from scratch, keeping only nAdvCutoff, then fills the back-test dates,
        ''' ATR, current signal and profit figures in that order. Each early exit leaves the later
        ''' parts at their reset values. An nRec outside the data stops before the ATR. A vote line
        ''' with no signal at or before nRec stops before the signal and profit figures.
        ''' </summary>
        Public Sub CalcStatistics(ByVal oDP As COTDPBase, ByVal oSymbol As INSSymbol, ByVal oProfitData As IProfitData, ByVal nRec As Integer, ByVal nBegBT As Integer, ByVal nLenBT As Integer, ByVal nBegFT As Integer, ByVal nLenFT As Integer, ByVal bAllStrategies As Boolean, ByVal tAnalyzeSettings As TypeAnalyzeSettings)
            Dim nSigRec As Integer

            'save TRACK STATS CUTTOFF
            Dim tNewStats As New TSTATS
            tNewStats.nAdvCutoff = Me.tStats.nAdvCutoff

            Me.tStats = tNewStats
            Me.tStats.sig = SIG_NONETRIGGERED
            Me.tStats.sStrategy = ""


            'Backtest dates calculated for anyone
            Me.tStats.dBTBeginDate = Date.MinValue
            Me.tStats.dBTEndDate = Date.MinValue

            ' Back-test dates are clamped into the data. Example with 100 records: begin -5 and
            ' length 50 give Date(0) to Date(44); begin 90 and length 20 give Date(90) to
            ' Date(99). A zero length or empty data leaves both dates at Date.MinValue.
            If nLenBT > 0 AndAlso oDP.NumRec > 0 Then
                If nBegBT >= 0 And nBegBT < oDP.NumRec Then
                    Me.tStats.dBTBeginDate = oDP.Date(nBegBT)
                ElseIf nBegBT < 0 Then
                    Me.tStats.dBTBeginDate = oDP.Date(0)
                ElseIf nBegBT >= oDP.NumRec Then
                    Me.tStats.dBTBeginDate = oDP.Date(oDP.NumRec - 1)
                End If

                If nBegBT + nLenBT - 1 >= 0 AndAlso nBegBT + nLenBT - 1 < oDP.NumRec Then
                    Me.tStats.dBTEndDate = oDP.Date(nBegBT + nLenBT - 1)
                ElseIf nBegBT + nLenBT - 1 < 0 Then
                    Me.tStats.dBTEndDate = oDP.Date(0)
                ElseIf nBegBT + nLenBT - 1 >= oDP.NumRec Then
                    Me.tStats.dBTEndDate = oDP.Date(oDP.NumRec - 1)
                End If

            End If

            If nRec < 0 Or nRec >= oDP.NumRec Then Exit Sub


            ' The ATR is read at nRec itself, so it is set even when no signal has fired yet.
            Me.tStats.fATR = CSng(oDP.ATR(nRec))

            If Me.tVoteLine.nNumSignals = 0 Then Exit Sub
            ' Scans backwards for the last vote-line signal on or before nRec. If the loop
            ' finishes without Exit For, nSigRec ends at -1, which the next line treats as no
            ' signal yet.
            For nSigRec = Me.tVoteLine.nNumSignals - 1 To 0 Step -1
                If Me.tVoteLine.anRec(nSigRec) <= nRec Then Exit For
            Next
            If nSigRec < 0 Then Exit Sub

            ' CalcSignalStats repeats this search itself; the check above only decides whether the
            ' profit figures are computed.
            CalcSignalStats(oDP, nRec, bAllStrategies, Me.tStats)


            CalcProfitStats(oDP, oSymbol, oProfitData, nBegBT, nLenBT, nBegFT, nLenFT, tAnalyzeSettings)
        End Sub

        ''' <summary>
        ''' Fills tStats with the vote line's signal state at record nRec. The result starts as
        ''' SIG_NONETRIGGERED with no strategy and stays so for an empty vote line, an nRec outside
        ''' the data, or no signal on or before nRec. The vote line then sets sig, and an advance
        ''' score and source strategy come from the nearest long or short signal.
        ''' </summary>
        Public Sub CalcSignalStats(ByVal oDP As COTDPBase, ByVal nRec As Integer, ByVal bAllStrategies As Boolean, ByRef tStats As TSTATS)
            Dim nSigRec As Integer
            Dim nNewADVCutoff As Int16

            tStats.sig = SIG_NONETRIGGERED
            tStats.sStrategy = ""


            If Me.tVoteLine.nNumSignals = 0 Then Exit Sub

            If nRec < 0 Or nRec >= oDP.NumRec Then Exit Sub


            'Find the first signal rec before current record or equal to current record
            For nSigRec = Me.tVoteLine.nNumSignals - 1 To 0 Step -1
                If Me.tVoteLine.anRec(nSigRec) <= nRec Then Exit For
            Next
            If nSigRec < 0 Then Exit Sub

            Dim bIgnoreExits As Boolean
            Dim nOrder As Integer, nPivotPoint As Integer

            ' Only GoLive and Demo modes look at orders here; in other modes the latest signal is
            ' used as found.
            If OTUtility2008.modMain.goGlobals.Mode = enuMode.GoLive Or OTUtility2008.modMain.goGlobals.Mode = enuMode.Demo Then
                'Find the order that contains nrec in sigentryrec, sigexitrec
                nOrder = FindOrder(Me.tVoteLine.anRec(nSigRec), nRec)
                If nOrder >= 0 Then
                    'Is this a pending trade (exit has not been confirmed yet)
                    If Not Me.aoOrders(nOrder).bMechanical Then
                        'Check if there is an order after the current order
                        If nOrder = Me.nNumOrders - 1 Then
                            bIgnoreExits = True
                        Else
                            ' For a non-mechanical order that is not the last one, exits stay off
                            ' only while the next order's signal entry is on or after nRec, that
                            ' is, while the next trade has not started before the current record.
                            bIgnoreExits = (Me.aoOrders(nOrder + 1).nSigEntryRec >= nRec)
                        End If

                        If bIgnoreExits Then
                            ' The pivot point record is requested for the current date: R1 for a
                            ' long order, S1 for a short one. Once that record reaches the order's
                            ' signal-exit record, exits count again.
                            nPivotPoint = oDP.GetPivotPointForDate(oDP.Date(nRec), If(Me.aoOrders(nOrder).bLong, enuPivotPointType.R1, enuPivotPointType.S1))
                            If nPivotPoint >= Me.aoOrders(nOrder).nSigExitRec Then bIgnoreExits = False
                        End If

                        If bIgnoreExits Then
                            'Look for a entry sig if found then show its signal, otherwise ignore the trade (no signal)
                            For nSigRec = nSigRec To 0 Step -1
                                If Me.tVoteLine.anRec(nSigRec) < Me.aoOrders(nOrder).nSigEntryRec Then
                                    nSigRec = -1 'Did not find entry sig in trade range
                                    Exit For
                                End If
                                If Me.tVoteLine.anSig(nSigRec) And &H3C607 Then Exit For 'Found an entry sig
                            Next nSigRec
                            If nSigRec < 0 Then Exit Sub
                        End If
                    End If
                End If
            End If

            Me.tVoteLine.CalcSignalStats(nRec, nSigRec, bAllStrategies, bIgnoreExits, tStats)

            ' TypeTrack.CalcSignalStats does not touch nAdvCutoff, so this saves the value passed
            ' in. It is cleared together with adv and comes back only when a long or short signal
            ' supplies a score.
            nNewADVCutoff = tStats.nAdvCutoff
            tStats.adv = 0
            tStats.nAdvCutoff = 0

            'Get adv score
            If tStats.sig <> 0 And tStats.sig <> SIG_NONETRIGGERED Then
                Dim eSigSign As enuSigSign
                Dim nSig As Integer
                ' Walks back from the chosen signal to the nearest one with a pure long or short
                ' sign. The score is read at that signal's record number. The source strategy is
                ' read at the signal's index, but only when nSig is below nNumSources.
                For nSig = nSigRec To 0 Step -1
                    'Ignore other than buys and shorts
                    eSigSign = PureSigSign(Me.tVoteLine.anSig(nSig))
                    If eSigSign Then

                        ' IIf evaluates both branches, so both score arrays must exist and cover
                        ' the signal's record whichever sign it has.
                        tStats.adv = CType(IIf(eSigSign = enuSigSign._nOTLongSig, Me.anLongScore(Me.tVoteLine.anRec(nSig)), Me.anShortScore(Me.tVoteLine.anRec(nSig))), Int16)
                        tStats.nAdvCutoff = nNewADVCutoff

                        'find out which strategy is giving the signal
                        If Me.nNumSources <= 0 Then Exit For
                        If nSig < Me.nNumSources Then tStats.sStrategy = Me.asSources(nSig)
                        Exit For
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Walks the orders from last to first and returns the latest one whose range, from signal
        ''' entry to exit, contains nRec, or -1 when none does.
        ''' </summary>
        Private Function FindOrder(ByVal nRec As Integer, ByVal nMaxRec As Integer) As Integer
            Dim nInsertOrder As Integer

            For nInsertOrder = Me.nNumOrders - 1 To 0 Step -1
                If nRec >= Me.aoOrders(nInsertOrder).nSigEntryRec And nRec <= Me.aoOrders(nInsertOrder).nExitRec Then
                    Return nInsertOrder
                End If
            Next

            Return -1
        End Function


        'Added april 9, BreakTest and ForwardTest StartRec and NumRec added, calculate from begin and length of BT, FT
        Private Sub CalcProfitStats(ByVal oDP As COTDPBase, ByVal oSymbol As INSSymbol, ByVal oProfitData As IProfitData, ByVal nBegBT As Integer, ByVal nLenBT As Integer, ByVal nBegFT As Integer, ByVal nLenFT As Integer, ByVal tAnalyzeSettings As TypeAnalyzeSettings)
            ' Fills the back-test and forward-test figures of tStats. With orders, a COrders
            ' helper converts them and reports each figure for two scopes, selected by the Boolean
            ' argument. Without orders, the vote line's profits are computed over the back-test
            ' range and the forward-test range.
            Dim tProfitStatsBTFull As TypeProfitStats, tProfitStatsFTFull As TypeProfitStats
            Dim sAdvSigRate, sAPRpercent As Single
            Dim oOrders As COrders
            Dim oOrderData As COrders.COrderData

            If Me.nNumOrders > 0 Then
                'Create order data
                oOrders = New COrders
                ' BarsPerYear is set before ConvertOrders receives tStats, and set again before
                ' SetBTStats.
                Me.tStats.BarsPerYear = oDP.TradePeriodPC.NumBarsPerYear
                oOrderData = oOrders.ConvertOrders(oDP, Me.aoOrders, Me.tStats, tAnalyzeSettings)
                oOrders.AddOrderData(oOrderData)

                'Backtest dates are taken into consideration
                Me.tStats.bthr = CInt(oOrders.AverageHitRate(, True))
                Me.tStats.btapr = oOrders.AverageAPR(, True)
                Me.tStats.btnp = oOrders.AverageNetProfitPctSymbol(, True)
                Me.tStats.fBTAvgPerTrade = oOrders.AverageNetProfitPct(, True)
                Me.tStats.btnl = CShort(oOrders.NumberofTrades(, True, enuTradeTypes.Long))
                Me.tStats.btns = CShort(oOrders.NumberofTrades(, True, enuTradeTypes.Short))
                Me.tStats.btnt = CShort(Me.tStats.btnl + Me.tStats.btns)
                Me.tStats.btpl = CShort(oOrders.ProfitableTrades(, True, enuTradeTypes.Long))
                Me.tStats.btps = CShort(oOrders.ProfitableTrades(, True, enuTradeTypes.Short))
                Me.tStats.btpt = CShort(Me.tStats.btpl + Me.tStats.btps)
                Me.tStats.btsr = TypeProfitStats.SignificanceRating(Me.tStats.btnt, Me.tStats.btpt)
                Me.tStats.bttdays = CShort(oOrders.NumberOfBarsInTrade(, True))
                sAPRpercent = oOrders.StandardDeviation(, True)
                If sAPRpercent <> 0 Then
                    ' The z-score is the average per trade divided by the standard deviation held
                    ' in sAPRpercent, times the square root of the trade count. Example: average
                    ' 2, deviation 4 and 9 trades give 2 / 4 * 3 = 1.5. A zero deviation leaves
                    ' the 0 from the reset in CalcStatistics.
                    Me.tStats.btzs = CSng((Me.tStats.fBTAvgPerTrade / sAPRpercent) * Math.Sqrt(Me.tStats.btnt))
                End If

                'Backtest dates are not taken into account
                Me.tStats.fthr = CInt(oOrders.AverageHitRate(, False))
                Me.tStats.ftapr = oOrders.AverageAPR(, False)
                Me.tStats.ftnp = oOrders.AverageNetProfitPctSymbol(, False)
                Me.tStats.fFTAvgPerTrade = oOrders.AverageNetProfitPct(, False)
                Me.tStats.ftnl = CShort(oOrders.NumberofTrades(, False, enuTradeTypes.Long))
                Me.tStats.ftns = CShort(oOrders.NumberofTrades(, False, enuTradeTypes.Short))
                Me.tStats.ftnt = CShort(Me.tStats.ftnl + Me.tStats.ftns)
                Me.tStats.ftpl = CShort(oOrders.ProfitableTrades(, False, enuTradeTypes.Long))
                Me.tStats.ftps = CShort(oOrders.ProfitableTrades(, False, enuTradeTypes.Short))
                Me.tStats.ftpt = CShort(Me.tStats.ftpl + Me.tStats.ftps)
                Me.tStats.ftsr = TypeProfitStats.SignificanceRating(Me.tStats.ftnt, Me.tStats.ftpt)
                Me.tStats.fttdays = CShort(oOrders.NumberOfBarsInTrade(, False))
                sAdvSigRate = oOrders.StandardDeviation(, False)
                ' Same z-score for the second scope, using the deviation held in sAdvSigRate.
                If sAdvSigRate <> 0 Then Me.tStats.ftzs = CSng((Me.tStats.fFTAvgPerTrade / sAdvSigRate) * Math.Sqrt(Me.tStats.ftnt))

                Me.tStats.BarsPerYear = oDP.TradePeriodPC.NumBarsPerYear
                oOrderData.SetBTStats(Me.tStats)

                ' The COrders helper is disposed here and created anew on every call.
                oOrders.Dispose()

            Else
                'Calculates profits
                Me.tVoteLine.CalcProfitInRange(oDP, oSymbol, oProfitData, nBegBT, nLenBT, tProfitStatsBTFull)
                ' The two vote-line profit runs differ only in their record range.
                ' tProfitStatsBTFull and tProfitStatsFTFull start zeroed on each call.
                Me.tVoteLine.CalcProfitInRange(oDP, oSymbol, oProfitData, nBegFT, nLenFT, tProfitStatsFTFull)

                'BackTest Stats
                Me.tStats.bthr = tProfitStatsBTFull.nHitRate
                Me.tStats.btsr = tProfitStatsBTFull.fSignificanceRating
                Me.tStats.btapr = tProfitStatsBTFull.fAPR
                Me.tStats.btnp = tProfitStatsBTFull.fTotalNet
                Me.tStats.fBTAvgPerTrade = tProfitStatsBTFull.fAvgPerTrade
                Me.tStats.btnl = tProfitStatsBTFull.nNumLongs
                Me.tStats.btns = tProfitStatsBTFull.nNumShorts
                ' Total and profitable counts are sums of their long and short parts, narrowed to
                ' Short.
                Me.tStats.btnt = CShort(tProfitStatsBTFull.nNumLongs + tProfitStatsBTFull.nNumShorts)
                Me.tStats.btpl = tProfitStatsBTFull.nNumProfLongs
                Me.tStats.btps = tProfitStatsBTFull.nNumProfShorts
                Me.tStats.btpt = CShort(tProfitStatsBTFull.nNumProfLongs + tProfitStatsBTFull.nNumProfShorts)
                Me.tStats.bttdays = tProfitStatsBTFull.nDaysInTrade

                'Reporting Stats
                Me.tStats.fthr = tProfitStatsFTFull.nHitRate
                Me.tStats.ftsr = tProfitStatsFTFull.fSignificanceRating
                Me.tStats.ftapr = tProfitStatsFTFull.fAPR
                Me.tStats.ftnp = tProfitStatsFTFull.fTotalNet
                Me.tStats.fFTAvgPerTrade = tProfitStatsFTFull.fAvgPerTrade
                Me.tStats.ftnl = tProfitStatsFTFull.nNumLongs
                Me.tStats.ftns = tProfitStatsFTFull.nNumShorts
                Me.tStats.ftnt = CShort(tProfitStatsFTFull.nNumLongs + tProfitStatsFTFull.nNumShorts)
                Me.tStats.ftpl = tProfitStatsFTFull.nNumProfLongs
                Me.tStats.ftps = tProfitStatsFTFull.nNumProfShorts
                Me.tStats.ftpt = CShort(tProfitStatsFTFull.nNumProfLongs + tProfitStatsFTFull.nNumProfShorts)
                Me.tStats.fttdays = tProfitStatsFTFull.nDaysInTrade

                Me.tStats.BarsPerYear = oDP.TradePeriodPC.NumBarsPerYear
            End If

        End Sub


        ''' <summary>
        ''' Compares the period, then tracks, voted filter, filter tracks and vote line, and finally
        ''' the scores. Counts are compared before each element loop, so the loops stay within both
        ''' arrays. Scores take part only when all four arrays exist, and all four missing still
        ''' allows equality. With a mix, the result is 1 if the other bucket lacks either score
        ''' array and -1 otherwise. Orders, sources, tick count and statistics are not compared.
        ''' </summary>
        Public Function CompareTo(ByVal oObj As Object) As Integer Implements System.IComparable.CompareTo
            If oObj Is Nothing Then Return 1
            If Not TypeOf oObj Is TypeSignals Then Throw New ArgumentException("Invalid object type (!=TypeSignals).", oObj.ToString)

            Dim oDest As TypeSignals = CType(oObj, TypeSignals)
            Dim nField As Integer, i As Integer

            nField = (Me.nPeriodicity).CompareTo(oDest.nPeriodicity)
            If nField Then Return nField

            nField = (Me.nCompression).CompareTo(oDest.nCompression)
            If nField Then Return nField

            nField = (Me.nNumTracks).CompareTo(oDest.nNumTracks)
            If nField Then Return nField


            For i = 0 To Me.nNumTracks - 1
                nField = Me.atTracks(i).CompareTo(oDest.atTracks(i))
                If nField Then Return nField
            Next

            nField = Me.tVotedFilter.CompareTo(oDest.tVotedFilter)
            If nField Then Return nField

            nField = (Me.nNumFilters).CompareTo(oDest.nNumFilters)
            If nField Then Return nField

            For i = 0 To Me.nNumFilters - 1
                nField = Me.atFilters(i).CompareTo(oDest.atFilters(i))
                If nField Then Return nField
            Next

            nField = Me.tVoteLine.CompareTo(oDest.tVoteLine)
            If nField Then Return nField

            If (Me.anLongScore Is Nothing = False) And (Me.anShortScore Is Nothing = False) And (oDest.anLongScore Is Nothing = False) And (oDest.anShortScore Is Nothing = False) Then
                nField = (Me.anLongScore.GetLength(0)).CompareTo(oDest.anLongScore.GetLength(0))
                If nField Then Return nField

                nField = (Me.anShortScore.GetLength(0)).CompareTo(oDest.anShortScore.GetLength(0))
                If nField Then Return nField

                For i = 0 To Me.anLongScore.GetLength(0) - 1
                    nField = Me.anLongScore(i).CompareTo(oDest.anLongScore(i))
                    If nField Then Return nField
                Next

                For i = 0 To Me.anShortScore.GetLength(0) - 1
                    nField = Me.anShortScore(i).CompareTo(oDest.anShortScore(i))
                    If nField Then Return nField
                Next
            ElseIf Me.anLongScore Is Nothing = True And Me.anShortScore Is Nothing = True And oDest.anLongScore Is Nothing = True And oDest.anShortScore Is Nothing = True Then
                'don't do anything (different test scores are deterministic in relation to the signals
            Else
                Return If(oDest.anLongScore Is Nothing Or oDest.anShortScore Is Nothing = True, 1, -1)
            End If

            Return 0
        End Function

        ''' <summary>
        ''' Writes the Int16 periodicity and compression first. Under bVoteLine come the vote line,
        ''' the source count with its strings, the order count with each order, and the tracks if
        ''' bSystemTracks is also set. Under bVotedFilter come the voted filter and, with
        ''' bFilterTracks, the filter tracks. Under bScores come the long and short score arrays,
        ''' each preceded by an Int32 length. The same flags must be used to read it back.
        ''' </summary>
        Public Sub ToBinary(ByVal oBin As BinaryWriter, ByVal bVoteLine As Boolean, ByVal bSystemTracks As Boolean, ByVal bVotedFilter As Boolean, ByVal bFilterTracks As Boolean, ByVal bScores As Boolean)
            Dim i As Integer

            oBin.Write(CType(Me.nPeriodicity, Int16))
            oBin.Write(Me.nCompression)

            If bVoteLine Then
                Me.tVoteLine.ToBinary(oBin)

                oBin.Write(Me.nNumSources)
                For i = 0 To Me.nNumSources - 1
                    StringToBinary(Me.asSources(i), oBin)
                Next

                oBin.Write(Me.nNumOrders)
                For i = 0 To Me.nNumOrders - 1
                    Me.aoOrders(i).ToBinary(oBin)
                Next i

                ' Tracks are written only inside the vote-line section, so bSystemTracks has no
                ' effect without bVoteLine.
                If bSystemTracks Then
                    oBin.Write(Me.nNumTracks)
                    For i = 0 To Me.nNumTracks - 1
                        Me.atTracks(i).ToBinary(oBin)
                    Next
                End If
            End If

            If bVotedFilter Then
                Me.tVotedFilter.ToBinary(oBin)
                If bFilterTracks Then
                    oBin.Write(Me.nNumFilters)
                    For i = 0 To Me.nNumFilters - 1
                        Me.atFilters(i).ToBinary(oBin)
                    Next
                End If
            End If

            If bScores Then
                ' With bScores set, both score arrays must exist, since their Length is read.
                oBin.Write(Me.anLongScore.Length)
                For i = 0 To Me.anLongScore.Length - 1
                    oBin.Write(Me.anLongScore(i))
                Next
                oBin.Write(Me.anShortScore.Length)
                For i = 0 To Me.anShortScore.Length - 1
                    oBin.Write(Me.anShortScore(i))
                Next
            End If
        End Sub


    End Class

    ''' <summary>
    ''' One signal line: a system name, flags, period and color, plus parallel anSig and anRec
    ''' arrays holding each signal and its record. Also used for a bucket's vote line.
    ''' </summary>
    Friend Structure TypeTrack
        Implements System.IComparable

        Public sSystem As String
        Public bPassed, bForced As Boolean
        Public nPeriodicity As enuPeriodicity
        Public nCompression As Int16
        Public nColor As Integer
        ''' <summary>
        ''' anSig and anRec are parallel. Update, Convert and FromBinary size them to nNumSignals,
        ''' and anRec is kept in the ascending order that the lookups assume.
        ''' </summary>
        Public nNumSignals As Integer
        Public anSig() As Integer
        Public anRec() As Integer
        Public tStats As TypeSysStats

        ''' <summary>
        ''' Flags, color and signal copies are handled by Update, so a new track never shares the
        ''' caller's arrays.
        ''' </summary>
        Public Sub New(ByVal sSystem As String, ByVal bPassed As Boolean, ByVal bForced As Boolean, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Int16, ByVal nNumSignals As Integer, ByVal anSig() As Integer, ByVal anRec() As Integer, ByVal nColor As Integer)
            Me.sSystem = sSystem
            Me.nPeriodicity = nPeriodicity
            Me.nCompression = nCompression
            Update(bPassed, bForced, nNumSignals, anSig, anRec, nColor)
        End Sub

        ''' <summary>
        ''' Range form: anSig is a dense per-record array, and Update keeps only its non-zero
        ''' entries.
        ''' </summary>
        Public Sub New(ByVal sSystem As String, ByVal bPassed As Boolean, ByVal bForced As Boolean, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Int16, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal anSig() As Integer, ByVal nColor As Integer)
            Me.sSystem = sSystem
            Me.nPeriodicity = nPeriodicity
            Me.nCompression = nCompression
            Update(bPassed, bForced, nStartRec, nNumRec, anSig, nColor)
        End Sub


        ''' <summary>
        ''' The statistics are read with oPeriod and the same flat index passed to TrackSignals.
        ''' </summary>
        Public Sub New(ByVal oSignals As CVotingSignalsBase, ByVal nIndex As Integer, ByVal oPeriod As CPeriod)
            Dim anRec() As Integer, anSig() As Integer, bPassed As Boolean, bForced As Boolean, nNumSignals As Integer, nColor As Integer
            Dim sSystem As String
            Dim nPeriodicity As enuPeriodicity
            Dim nCompression As Short
            ' When oSignals is a CVotingSignals, the arrays come back by reference, so this track
            ' shares them with the stored one.
            nNumSignals = oSignals.TrackSignals(oPeriod.Periodicity, oPeriod.Compression, nIndex, sSystem, bPassed, bForced, nPeriodicity, nCompression, anSig, anRec, nColor)
            oSignals.TrackStatistics(oPeriod.Periodicity, oPeriod.Compression, nIndex, Me.tStats)
            Me.sSystem = sSystem
            Me.nPeriodicity = nPeriodicity
            Me.nCompression = nCompression
            Me.bPassed = bPassed
            Me.bForced = bForced
            Me.nNumSignals = nNumSignals
            Me.anSig = anSig
            Me.anRec = anRec
            Me.nColor = nColor
        End Sub

        ''' <summary>
        ''' Builds a track from one period's vote line, named after the node's unique id, with flags
        ''' and color cleared. The Short scores are copied into the caller's Integer arrays. The
        ''' score arrays are read without a Nothing check, so the period must be present in
        ''' oSignals.
        ''' </summary>
        Public Sub New(ByVal oSignals As CVotingSignalsBase, ByVal oPeriod As CPeriod, ByRef anLongScore() As Integer, ByRef anShortScore() As Integer)
            Dim anRec() As Integer, anSig() As Integer, nNumSignals As Integer, asanLongScore() As Short, asanShortScore() As Short

            nNumSignals = oSignals.VotedSignals(oPeriod.Periodicity, oPeriod.Compression, anSig, anRec, asanLongScore, asanShortScore)


            Me.sSystem = oSignals.UniqueId
            Me.nPeriodicity = oPeriod.Periodicity
            Me.nCompression = oPeriod.Compression
            Me.bPassed = False
            Me.bForced = False
            Me.nNumSignals = nNumSignals
            Me.anSig = anSig
            Me.anRec = anRec
            ReDim anLongScore(asanLongScore.GetLength(0))
            asanLongScore.CopyTo(anLongScore, 0)
            ReDim anShortScore(asanShortScore.GetLength(0))
            asanShortScore.CopyTo(anShortScore, 0)
            Me.nColor = 0
        End Sub

        Public Sub New(ByVal oBinReader As BinaryReader)
            FromBinary(oBinReader)

        End Sub


        ''' <summary>
        ''' Copies name, pass flag, period, color, count and statistics. The target gets fresh
        ''' arrays of nNumSignals elements, filled from this track.
        ''' </summary>
        Public Sub CopyTo(ByRef tTrack As TypeTrack)
            tTrack.sSystem = Me.sSystem
            tTrack.bPassed = Me.bPassed
            tTrack.nPeriodicity = Me.nPeriodicity
            tTrack.nCompression = Me.nCompression
            tTrack.nColor = Me.nColor
            tTrack.nNumSignals = Me.nNumSignals
            tTrack.tStats = Me.tStats

            ReDim tTrack.anSig(tTrack.nNumSignals - 1)
            Me.anSig.CopyTo(tTrack.anSig, 0)

            ReDim tTrack.anRec(tTrack.nNumSignals - 1)
            Me.anRec.CopyTo(tTrack.anRec, 0)

        End Sub

        ''' <summary>
        ''' Replaces the signals with exact-size copies of the first nNumSignals entries. A count of
        ''' 0 leaves empty arrays and skips the copy, so the caller's arrays may then be Nothing.
        ''' </summary>
        Public Sub Update(ByVal bPassed As Boolean, ByVal bForced As Boolean, ByVal nNumSignals As Integer, ByVal anSig() As Integer, ByVal anRec() As Integer, ByVal nColor As Integer)
            Me.bPassed = bPassed
            Me.bForced = bForced
            Me.nColor = nColor
            Me.nNumSignals = nNumSignals
            ReDim Me.anSig(nNumSignals - 1)
            ReDim Me.anRec(nNumSignals - 1)
            If nNumSignals > 0 Then
                Array.Copy(anSig, Me.anSig, nNumSignals)
                Array.Copy(anRec, Me.anRec, nNumSignals)
            End If
        End Sub

        ''' <summary>
        ''' Compacts a dense per-record array: records nStartRec through nStartRec + nNumRec - 1
        ''' that carry a non-zero signal are kept with their record numbers. Example: start 3, count
        ''' 4, with signal 5 at record 4 and 9 at record 6, gives anSig {5, 9}, anRec {4, 6} and a
        ''' count of 2. In this overload anSig is the parameter, while anRec, with no parameter of
        ''' that name, is the track's own field.
        ''' </summary>
        Public Sub Update(ByVal bPassed As Boolean, ByVal bForced As Boolean, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal anSig() As Integer, ByVal nColor As Integer)
            Dim nRec, nSig As Integer

            Me.bPassed = bPassed
            Me.bForced = bForced
            Me.nColor = nColor
            ReDim Me.anSig(nNumRec - 1)
            ReDim anRec(nNumRec - 1)

            Me.nNumSignals = 0

            For nRec = nStartRec To nStartRec + nNumRec - 1
                nSig = anSig.GetValue(nRec)
                If nSig Then
                    Me.anSig(Me.nNumSignals) = nSig
                    anRec(Me.nNumSignals) = nRec
                    Me.nNumSignals += 1
                End If
            Next

            ' The arrays were first sized for every record in range and are trimmed to the kept
            ' count here; no kept signals leaves empty arrays.
            ReDim Preserve Me.anSig(Me.nNumSignals - 1)
            ReDim Preserve anRec(Me.nNumSignals - 1)
        End Sub

        ''' <summary>
        ''' Expands the signals inside the range into a dense array indexed by record number, of
        ''' length nStartRec + nNumRec, so slots below nStartRec stay 0. Example: start 10, count 5
        ''' and a signal on record 12 give 15 slots, with the signal at index 12. With no signal in
        ''' range, anSig keeps its old value and 0 is returned.
        ''' </summary>
        Public Function GetSignalsRange(ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef anSig() As Integer) As Integer
            Dim anSigRange(nStartRec + nNumRec - 1) As Integer, i As Integer, bSigFound As Boolean

            For i = 0 To Me.nNumSignals - 1
                If Me.anRec(i) >= nStartRec And Me.anRec(i) < nStartRec + nNumRec Then
                    anSigRange(Me.anRec(i)) = Me.anSig(i)
                    bSigFound = True
                End If
            Next

            If bSigFound = False Then
                ReDim anSigRange(-1)
                Return 0
            Else
                anSig = anSigRange
                Return nStartRec + nNumRec
            End If

        End Function

        ''' <summary>
        ''' Remaps the signals from oDPFrom's records to oDPTo's. Each signal maps through
        ''' ConvertRecord; unmapped ones are dropped. Without any signal in mask &amp;HC0000, each
        ''' kept signal is written as it comes. Otherwise a signal in mask &amp;H30000 is held back
        ''' until one in mask &amp;H1C0000 arrives, and is then written with any staged signals
        ''' after it.
        ''' </summary>
        Public Sub Convert(ByVal oDPFrom As COTDPBase, ByVal oDPTo As COTDPBase)
            If Me.nNumSignals = 0 Then Exit Sub

            Dim anRecConvert() As Integer
            Dim anSigConvert(oDPTo.NumRec - 1) As Integer
            ReDim anRecConvert(oDPTo.NumRec - 1)
            Dim bFoundStop As Boolean
            Dim nSig, nRecTmp, nSigTmp, nNumSig2, nNumRecConvert As Integer
            Dim nConvertRecLast As Integer = -1
            nRecTmp = -1
            Dim nRecConvert, nSig2Offset As Integer

            'Figure out if there are any force stops
            For nSig = 0 To Me.nNumSignals - 1
                ' A single signal with a bit of &HC0000 switches the whole conversion to the
                ' held-back mode below.
                If Me.anSig(nSig) And &HC0000 Then
                    bFoundStop = True
                    Exit For
                End If
            Next

            For nSig = 0 To Me.nNumSignals - 1

                nRecConvert = ConvertRecord(oDPFrom, oDPTo, Me.anRec(nSig), False, False)

                If nRecConvert >= 0 Then
                    ' Destination records only move forward: a signal mapping to the same record
                    ' as the last accepted one, or an earlier one, is skipped.
                    If nRecConvert > nConvertRecLast Then
                        If Not bFoundStop Then
                            SetSignal(anSigConvert, anRecConvert, Me.anSig(nSig), nRecConvert, nNumRecConvert, 1)

                        Else 'Found Stop
                            ' While a signal is held (nSigTmp non-zero), one with a bit of
                            ' &H1C0000 flushes it. The held signal is written at its record with
                            ' an increment of nNumSig2 + 1, stepping over the staged slots. This
                            ' signal follows when its record is later.
                            If nSigTmp <> 0 Then
                                If Me.anSig(nSig) And &H1C0000 Then
                                    SetSignal(anSigConvert, anRecConvert, nSigTmp, nRecTmp, nNumRecConvert, nNumSig2 + 1)
                                    If nRecConvert > nRecTmp Then
                                        SetSignal(anSigConvert, anRecConvert, Me.anSig(nSig), nRecConvert, nNumRecConvert, 1)
                                    End If

                                    nSigTmp = 0
                                    nNumSig2 = 0

                                ElseIf (Me.anSig(nSig) And &H600) <> 0 And SigSign(nSigTmp) = SigSign(Me.anSig(nSig)) Then
                                    ' A signal with a bit of &H600 and the same SigSign as the
                                    ' held one is staged past the held slot at offset nNumSig2.
                                    ' nNumRecConvert does not move, so the later flush lands in
                                    ' front of it.
                                    nNumSig2 += 1

                                    anSigConvert(nNumRecConvert + nNumSig2) = Me.anSig(nSig)
                                    anRecConvert(nNumRecConvert + nNumSig2) = nRecConvert
                                End If
                            End If

                            ' With nothing held, a signal with a bit of &H30000 becomes the held
                            ' one at its converted record, and the staging count restarts.
                            If nSigTmp = 0 And (Me.anSig(nSig) And &H30000) <> 0 Then
                                nRecTmp = nRecConvert
                                nSigTmp = Me.anSig(nSig)
                                nNumSig2 = 0
                            End If

                        End If
                        nConvertRecLast = nRecConvert
                    End If

                End If

            Next

            'Special case
            If bFoundStop And nSigTmp <> 0 Then

                'remember entry now add the exit may need to splice in a force entry trade
                SetSignal(anSigConvert, anRecConvert, nSigTmp, nRecTmp, nNumRecConvert, nNumSig2 + 1)

                ' If the source's last signal is on its last record while the held signal lands
                ' before the destination's last record, one more signal is added on that last
                ' record. Its value is chosen by whether the held signal has bit &H10000.
                If nRecTmp < oDPTo.NumRec - 1 And Me.anRec(Me.nNumSignals - 1) = oDPFrom.NumRec - 1 Then
                    If nSigTmp And &H10000 Then
                        nSig2Offset = &HF0401F0
                    Else
                        nSig2Offset = &HF0801F0
                    End If
                    SetSignal(anSigConvert, anRecConvert, nSig2Offset, oDPTo.NumRec - 1, nNumRecConvert, 1)

                End If
            End If

            ' The arrays are always trimmed to the converted count, which becomes nNumSignals.
            ReDim Preserve anSigConvert(nNumRecConvert - 1)
            ReDim Preserve anRecConvert(nNumRecConvert - 1)
            If nNumRecConvert <> Me.nNumSignals Then
                Me.nNumSignals = nNumRecConvert
            End If

            ' Plain assignment to the fields, so the track owns the new arrays.
            anSig = anSigConvert
            anRec = anRecConvert
        End Sub

        ''' <summary>
        ''' Resets the statistics but keeps resParm, then fills them from the profit calculation
        ''' over nStartRec and nNumRec. With no signals or a zero range, the reset values remain.
        ''' </summary>
        Public Sub CalcProfitStats(ByVal oDP As COTDPBase, ByVal oSymbol As INSSymbol, ByVal oProfitData As IProfitData, ByVal nStartRec As Integer, ByVal nNumRec As Integer)
            Dim tProfitStats As TypeProfitStats

            'Initializes trackstat variable
            Dim tTempSysStats As TypeSysStats
            tTempSysStats.resParm = Me.tStats.resParm
            Me.tStats = tTempSysStats


            If Me.nNumSignals = 0 Or nNumRec = 0 Then Exit Sub

            'Calculates profits
            Me.CalcProfitInRange(oDP, oSymbol, oProfitData, nStartRec, nNumRec, tProfitStats)


            Me.tStats.nl = tProfitStats.nNumLongs
            Me.tStats.pl = tProfitStats.nNumProfLongs
            Me.tStats.lpp = tProfitStats.fLongAPRNet
            Me.tStats.ns = tProfitStats.nNumShorts
            Me.tStats.ps = tProfitStats.nNumProfShorts
            Me.tStats.spp = tProfitStats.fShortAPRNet
            Me.tStats.fNet = tProfitStats.fTotalNet
            Me.tStats.nDaysInMarket = tProfitStats.nDaysInTrade
            Me.tStats.fAPR = tProfitStats.fAPR
            Me.tStats.nHitRate = CType(tProfitStats.nHitRate, Int16)
            Me.tStats.nSigRate = tProfitStats.fSignificanceRating
            Me.tStats.fAvgPerTrade = tProfitStats.fAvgPerTrade
        End Sub

        ''' <summary>
        ''' Decides the signal state at data record nDPRec from the signal at index nSigRec and its
        ''' record nRecLastEx. A bit of &amp;H11001 leads to 1, SIG_TRADING_LONG or &amp;H1000 with
        ''' SigType 1; a bit of &amp;H22002 mirrors this with 2, SIG_TRADING_SHORT or &amp;H2000 and
        ''' SigType -1. Exit states report their &amp;H1F0 bits. SigType then drives DaysInSig.
        ''' </summary>
        Public Sub CalcSignalStats(ByVal nDPRec As Integer, ByVal nSigRec As Integer, ByVal bAllStrategies As Boolean, ByVal bIgnoreExits As Boolean, ByRef tStats As TSTATS)
            Dim nSig As Integer, nExits As Integer, nRecLastEx As Integer
            Dim nSignalsOn As Integer = Me.anSig(nSigRec)
            nRecLastEx = Me.anRec(nSigRec)

            tStats.sig = 0
            tStats.sigUnMasked = nSignalsOn

            If bIgnoreExits Then
                'This concept was tried when doing the new UI of semiauto mode but not used
                nExits = 0
            Else
                ' Unless exits are ignored, nExits keeps the bits of mask &H1F0. The entry
                ' branches accept only 0, the full mask or &H10.
                nExits = nSignalsOn And &H1F0
            End If

            If (nSignalsOn And &H11001) <> 0 And (nExits = 0 Or nExits = &H1F0 Or nExits = &H10) Then
                ' Within the branch, a bit of &H30000 with none of &H3800 reports 1 on the
                ' signal's own record and SIG_TRADING_LONG when the signal is older. Example: a
                ' signal on record 95 evaluated at 100 gives SIG_TRADING_LONG. Otherwise &H1000 is
                ' reported only on the signal's own record.
                If (nSignalsOn And &H30000) <> 0 And (nSignalsOn And &H3800) = 0 Then
                    If nRecLastEx = nDPRec Then
                        tStats.sig = 1
                    ElseIf nRecLastEx < nDPRec Then
                        tStats.sig = SIG_TRADING_LONG
                    End If
                    tStats.SigType = 1
                ElseIf nRecLastEx = nDPRec Then
                    tStats.sig = &H1000
                    tStats.SigType = 1
                End If
            ElseIf (nSignalsOn And &H22002) <> 0 And (nExits = 0 Or nExits = &H1F0 Or nExits = &H10) Then
                ' Mirror of the long branch, with 2, SIG_TRADING_SHORT, &H2000 and SigType -1.
                If (nSignalsOn And &H30000) <> 0 And (nSignalsOn And &H3800) = 0 Then
                    If nRecLastEx = nDPRec Then
                        tStats.sig = 2
                    ElseIf nRecLastEx < nDPRec Then
                        tStats.sig = SIG_TRADING_SHORT
                    End If
                    tStats.SigType = -1
                ElseIf nRecLastEx = nDPRec Then
                    tStats.sig = &H2000
                    tStats.SigType = -1
                End If
            ElseIf nExits = &H1F0 Then
                ' With all of &H1F0 set, bit &H200 or &H400 is reported directly. Otherwise
                ' earlier signals are searched backward for the nearest one in &H11001 or &H22002,
                ' reported as trading long or short.
                If nSignalsOn And &H200 Then
                    tStats.sig = &H200
                    tStats.SigType = 1
                ElseIf nSignalsOn And &H400 Then
                    tStats.sig = &H400
                    tStats.SigType = -1
                ElseIf nSigRec > 0 Then
                    For nSig = nSigRec - 1 To 0 Step -1
                        Dim nSigPrev As Integer = Me.anSig(nSig)
                        If nSigPrev And &H11001 Then
                            tStats.sig = SIG_TRADING_LONG
                            tStats.SigType = 1
                            Exit For
                        End If
                        If nSigPrev And &H22002 Then
                            tStats.sig = SIG_TRADING_SHORT
                            tStats.SigType = -1
                            Exit For
                        End If
                    Next
                End If
            ElseIf nExits <> 0 And nRecLastEx = nDPRec Then
                ' An exit on the evaluated record reports its exit bits. SigType stays 0, so
                ' DaysInSig is not computed for it.
                tStats.sig = nSignalsOn And &H1F0
            ElseIf (nSignalsOn And &HC0000) <> 0 And nRecLastEx = nDPRec Then
                ' For a signal with &HC0000 bits on the evaluated record, sig is the exit bits of
                ' the latest signal at or before it that has any.
                For nSig = nSigRec To 0 Step -1
                    If Me.anSig(nSig) And &H1F0 Then
                        tStats.sig = Me.anSig(nSig) And &H1F0
                        Exit For
                    End If
                Next
            ElseIf nSignalsOn And &H600 Then
                ' Bits &H200 and &H400 are reported as they are on their own record, and as
                ' trading long or short when older. If both bits are set, the IIf comparisons
                ' treat the value as the short case.
                nSignalsOn = nSignalsOn And &H600
                If nRecLastEx = nDPRec Then
                    tStats.sig = nSignalsOn
                ElseIf nRecLastEx < nDPRec Then
                    tStats.sig = CInt(IIf(nSignalsOn = &H200, SIG_TRADING_LONG, SIG_TRADING_SHORT))
                End If
                tStats.SigType = CShort(IIf(nSignalsOn = &H200, 1, -1))
            End If

            ' DaysInSig is the record distance from the latest pure long or short signal at or
            ' before nSigRec. Example: evaluated at 100 with that signal on 95 gives 5.
            If tStats.SigType <> 0 Then
                For nSig = nSigRec To 0 Step -1
                    If PureSigSign(Me.anSig(nSig)) Then
                        tStats.DaysInSig = CShort(nDPRec - Me.anRec(nSig))
                        Exit For
                    End If
                Next
                'grid in red and locked in red under backtest fix Nov 29, 2001 (should be in green everywhere)
                If tStats.DaysInSig = 0 And (nSignalsOn And &H100000) <> 0 And Not bAllStrategies Then
                    Select Case tStats.SigType
                        Case 1
                            tStats.sig = &H1000
                        Case -1
                            tStats.sig = &H2000
                    End Select
                End If
            End If
        End Sub

        ''' <summary>
        ''' Pass-through: the profit calculation receives this line's signals and count, the
        ''' provider's close and bar arrays and its bars per year, restricted to nStartRec and
        ''' nNumRec.
        ''' </summary>
        Public Sub CalcProfitInRange(ByVal oDP As COTDPBase, ByVal oSymbol As INSSymbol, ByVal oProfitData As IProfitData, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef tProfitStats As TypeProfitStats)
            tProfitStats.Calculate(Me.anSig, Me.anRec, Me.nNumSignals, oDP.ArrClose, oDP.ArrTBO, oDP.TradePeriodPC.NumBarsPerYear, oProfitData, nStartRec, nNumRec)
        End Sub


        ''' <summary>
        ''' Linear scan that stops at the first record past nRec, relying on ascending anRec; no
        ''' signal on nRec gives 0.
        ''' </summary>
        Default Public ReadOnly Property Signal(ByVal nRec As Integer) As enuSigSign
            Get
                For i As Integer = 0 To Me.nNumSignals - 1
                    If Me.anRec(i) = nRec Then
                        Return SigSign(Me.anSig(i))
                    ElseIf Me.anRec(i) > nRec Then
                        Exit For
                    End If
                Next
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Same scan as Signal, returning the raw signal bits instead of the sign.
        ''' </summary>
        Public ReadOnly Property RawSignal(ByVal nRec As Integer) As Integer
            Get
                For i As Integer = 0 To Me.nNumSignals - 1
                    If Me.anRec(i) = nRec Then
                        Return Me.anSig(i)
                    ElseIf Me.anRec(i) > nRec Then
                        Exit For
                    End If
                Next
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Returns the index of the signal on nRec, or 0 when there is none; 0 is also the index of
        ''' the first signal.
        ''' </summary>
        Public ReadOnly Property Index(ByVal nRec As Integer) As Integer
            Get
                For i As Integer = 0 To Me.nNumSignals - 1
                    If Me.anRec(i) = nRec Then
                        Return i
                    ElseIf Me.anRec(i) > nRec Then
                        Exit For
                    End If
                Next
                Return 0
            End Get
        End Property

        'Set Signal is very useful when converting trade objects from one periodicity to the other
        'Signal only counts (1 signal occurence no matter if it was confirmed (no difference was noticed in prototype performance with nNumSig +1 removed in cBuy when storing the trade

        Private Sub SetSignal(ByVal anSig() As Integer, ByVal anRec() As Integer, ByVal nSig As Integer, ByVal nRec As Integer, ByRef nNumSig As Integer, ByVal nIncrementBy As Integer)

            ' Appends at nNumSig unless the previous entry holds the same signal and record. The
            ' arrays are passed ByVal, but as arrays the writes still reach the caller's buffers;
            ' only the count comes back ByRef. An nIncrementBy above 1 steps over slots that
            ' staged signals already occupy.
            If nNumSig > 0 Then
                If (anSig(nNumSig - 1) = nSig And anRec(nNumSig - 1) = nRec) Then Exit Sub
            End If

            anSig(nNumSig) = nSig
            anRec(nNumSig) = nRec
            nNumSig += nIncrementBy
        End Sub

        ''' <summary>
        ''' Compares name, pass flag, period, color and count, then the signals and records
        ''' pairwise. bForced and the statistics do not take part.
        ''' </summary>
        Public Function CompareTo(ByVal oObj As Object) As Integer Implements System.IComparable.CompareTo
            If oObj Is Nothing Then Return 1
            If Not TypeOf oObj Is CVotingSignals.TypeTrack Then Throw New ArgumentException("Invalid object type (!=TypeTrack).", oObj.ToString)

            With CType(oObj, CVotingSignals.TypeTrack)
                Dim nField As Integer, i As Integer

                nField = String.Compare(Me.sSystem, .sSystem)
                If nField Then Return nField

                nField = (Me.bPassed).CompareTo(.bPassed)
                If nField Then Return nField

                nField = (Me.nPeriodicity).CompareTo(.nPeriodicity)
                If nField Then Return nField

                nField = (Me.nCompression).CompareTo(.nCompression)
                If nField Then Return nField

                nField = (Me.nColor).CompareTo(.nColor)
                If nField Then Return nField

                nField = (Me.nNumSignals).CompareTo(.nNumSignals)
                If nField Then Return nField

                For i = 0 To Me.nNumSignals - 1
                    nField = Me.anSig(i).CompareTo(.anSig(i))
                    If nField Then Return nField

                    nField = Me.anRec(i).CompareTo(.anRec(i))
                    If nField Then Return nField
                Next

            End With
            Return 0
        End Function

        ''' <summary>
        ''' Layout: name, bForced, bPassed, Int16 periodicity, Int16 compression, Int32 color and
        ''' Int32 count, then each signal followed by its record. FromBinary reads exactly this
        ''' order.
        ''' </summary>
        Public Sub ToBinary(ByVal oBin As BinaryWriter)
            Dim i As Integer

            StringToBinary(Me.sSystem, oBin)
            oBin.Write(Me.bForced)
            oBin.Write(Me.bPassed)
            oBin.Write(CType(Me.nPeriodicity, Int16))
            oBin.Write(Me.nCompression)
            oBin.Write(Me.nColor)
            oBin.Write(Me.nNumSignals)
            For i = 0 To Me.nNumSignals - 1
                oBin.Write(Me.anSig(i))
                oBin.Write(Me.anRec(i))
            Next i
        End Sub

        ''' <summary>
        ''' The arrays are sized from the stored count, so a count of 0 gives empty arrays.
        ''' </summary>
        Public Sub FromBinary(ByVal oBin As BinaryReader)
            Dim i As Integer
            Me.sSystem = StringFromBinary(oBin)
            Me.bForced = oBin.ReadBoolean
            Me.bPassed = oBin.ReadBoolean
            Me.nPeriodicity = CType(oBin.ReadInt16, enuPeriodicity)
            Me.nCompression = oBin.ReadInt16
            Me.nColor = oBin.ReadInt32
            Me.nNumSignals = oBin.ReadInt32
            ReDim Me.anSig(Me.nNumSignals - 1)
            ReDim Me.anRec(Me.nNumSignals - 1)
            For i = 0 To Me.nNumSignals - 1
                Me.anSig(i) = oBin.ReadInt32
                Me.anRec(i) = oBin.ReadInt32
            Next i
        End Sub

    End Structure


    ''' <summary>
    ''' Per-record long and short filter flags with a name and short name. nNumRec is the number of
    ''' records the flags cover.
    ''' </summary>
    Private Structure TypeFilter
        Implements System.IComparable

        Public sName, sShortName As String
        Public abLongs(), abShorts() As Boolean
        Public nNumRec As Integer

        ''' <summary>
        ''' Both constructors size the flags to nNumRec and copy the given arrays in, so the sources
        ''' must not be longer than nNumRec.
        ''' </summary>
        Public Sub New(ByVal sName As String, ByVal sShortName As String, ByVal nNumRec As Integer, ByVal abLongs As System.Array, ByVal abShorts As System.Array)
            Me.sName = sName
            Me.sShortName = sShortName
            Me.nNumRec = nNumRec
            ReDim Me.abLongs(nNumRec - 1)
            ReDim Me.abShorts(nNumRec - 1)
            abLongs.CopyTo(Me.abLongs, 0)
            abShorts.CopyTo(Me.abShorts, 0)

        End Sub

        Public Sub New(ByVal sName As String, ByVal sShortName As String, ByVal nNumRec As Integer, ByVal abLongs() As Boolean, ByVal abShorts() As Boolean)
            Me.sName = sName
            Me.sShortName = sShortName
            Me.nNumRec = nNumRec
            ReDim Me.abLongs(nNumRec - 1)
            ReDim Me.abShorts(nNumRec - 1)
            abLongs.CopyTo(Me.abLongs, 0)
            abShorts.CopyTo(Me.abShorts, 0)
        End Sub

        Public Sub New(ByVal oBinReader As BinaryReader)
            FromBinary(oBinReader)

        End Sub

        ''' <summary>
        ''' Every source record maps through ConvertRecord, and each destination record after the
        ''' previous mapping, up to the new one, takes that record's flags. Example: records 0 and 1
        ''' mapping to 2 and 5 fill destination records 0 to 2 from record 0 and 3 to 5 from record
        ''' 1. An empty filter is left as it is; otherwise nNumRec becomes the destination count.
        ''' </summary>
        Public Sub Convert(ByVal oDPFrom As CNSDPBase, ByVal oDPTo As CNSDPBase)
            Dim abLongConvert() As Boolean, abShortConvert() As Boolean
            Dim nRecNewFrom As Integer, nRec, nRecNew, nRecNewTo As Integer

            If Me.nNumRec = 0 Then Exit Sub

            ReDim abLongConvert(oDPTo.NumRec - 1)
            ReDim abShortConvert(oDPTo.NumRec - 1)
            nRecNewFrom = -1

            For nRec = 0 To Me.nNumRec - 1
                nRecNewTo = ConvertRecord(CType(oDPFrom, COTDPBase), CType(oDPTo, COTDPBase), nRec, False, True)

                If nRecNewTo >= 0 Then
                    For nRecNew = nRecNewFrom + 1 To nRecNewTo
                        abLongConvert(nRecNew) = Me.abLongs(nRec)
                        abShortConvert(nRecNew) = Me.abShorts(nRec)
                    Next
                End If
                nRecNewFrom = nRecNewTo
            Next
            Me.abShorts = abShortConvert
            Me.abLongs = abLongConvert
            Me.nNumRec = oDPTo.NumRec
        End Sub

        ''' <summary>
        ''' Compares names, then the record count, then the long and short flags record by record.
        ''' </summary>
        Public Function CompareTo(ByVal oObj As Object) As Integer Implements System.IComparable.CompareTo
            If oObj Is Nothing Then Return 1
            If Not TypeOf oObj Is CVotingSignals.TypeFilter Then Throw New ArgumentException("Invalid object type (!=TypeFilter).", oObj.ToString)

            With CType(oObj, CVotingSignals.TypeFilter)
                Dim nField As Integer, i As Integer

                If nField Then Return nField

                nField = String.Compare(Me.sName, .sName)
                If nField Then Return nField

                nField = String.Compare(Me.sShortName, .sShortName)
                If nField Then Return nField

                nField = Me.nNumRec.CompareTo(.nNumRec)
                If nField Then Return nField

                For i = 0 To Me.nNumRec - 1
                    nField = Me.abLongs(i).CompareTo(.abLongs(i))
                    If nField Then Return nField

                    nField = Me.abShorts(i).CompareTo(.abShorts(i))
                    If nField Then Return nField
                Next
            End With
            Return 0
        End Function

        ''' <summary>
        ''' Layout: name, short name and an Int32 record count, then the long flag followed by the
        ''' short flag for each record. FromBinary mirrors it.
        ''' </summary>
        Public Sub ToBinary(ByVal oBin As BinaryWriter)
            Dim i As Integer
            StringToBinary(Me.sName, oBin)
            StringToBinary(Me.sShortName, oBin)
            oBin.Write(Me.nNumRec)
            For i = 0 To Me.nNumRec - 1
                oBin.Write(Me.abLongs(i))
                oBin.Write(Me.abShorts(i))
            Next
        End Sub

        Public Sub FromBinary(ByVal oBin As BinaryReader)
            Dim i As Integer
            Me.sName = StringFromBinary(oBin)
            Me.sShortName = StringFromBinary(oBin)
            Me.nNumRec = oBin.ReadInt32
            ReDim Me.abLongs(Me.nNumRec - 1)
            ReDim Me.abShorts(Me.nNumRec - 1)

            For i = 0 To Me.nNumRec - 1
                Me.abLongs(i) = oBin.ReadBoolean
                Me.abShorts(i) = oBin.ReadBoolean
            Next i
        End Sub
    End Structure


End Class
