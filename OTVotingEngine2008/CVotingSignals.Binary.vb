Imports System.IO
Imports AlbeTix

Partial Friend Class CVotingSignals

    ''' <summary>
    ''' Writes the header FromBinary reads: the section flags stand where FromBinary reads HasVote,
    ''' HasTracks and HasFilters, so the reader knows which sections follow. Child signals are
    ''' written while nDepth is above zero (one level less each time); otherwise a count of 0.
    ''' </summary>
    Public Overrides Sub ToBinary(ByVal oBin As BinaryWriter, ByVal bVoteLine As Boolean, ByVal bSystemTracks As Boolean, ByVal bVotedFilter As Boolean, ByVal bFilterTracks As Boolean, ByVal bScores As Boolean, ByVal nDepth As Integer)
        Dim i As Integer
        ' Each written flag is the caller's request ANDed with whether this object holds that
        ' section. For example, bVoteLine True with mbHasVote False gives False, so no vote
        ' section is announced or written. bScores and bFilterTracks are written as passed.
        Dim bVote As Boolean = bVoteLine And mbHasVote
        Dim bTracks As Boolean = bSystemTracks And mbHasTracks
        Dim bFilters As Boolean = bVotedFilter And mbHasFilters

        ' The identity fields come first, in a fixed order. Nothing strings go out as "", so a
        ' reader gets "" back for them.
        StringToBinary(msSymbol, oBin)
        StringToBinary(msCountry, oBin)
        StringToBinary(msExchange, oBin)
        oBin.Write(CType(mnSymbolType, Int16))
        StringToBinary(msUniqueId, oBin)
        oBin.Write(mbVotePassed)
        ' The five flags must stay in this order (vote, scores, tracks, filters, filter tracks).
        ' The reader decides from them which sections follow.
        oBin.Write(bVote)
        oBin.Write(bScores)
        oBin.Write(bTracks)
        oBin.Write(bFilters)
        oBin.Write(bFilterTracks)

        ' The period count is followed by each period's TypeSignals, written with the effective
        ' flags. TypeSignals.FromBinary must be called with those same flags to stay in step with
        ' the stream.
        oBin.Write(mcolSignals.Count)
        For i = 0 To mcolSignals.Count - 1
            DirectCast(mcolSignals.GetByIndex(i), TypeSignals).ToBinary(oBin, bVote, bTracks, bFilters, bFilterTracks, bScores)
        Next

        ' Children get the caller's original flags, not the effective ones, so each child ANDs
        ' them with its own Has flags. With nDepth 1, children are written with nDepth 0 and each
        ' writes a child count of 0.
        If nDepth > 0 Then
            oBin.Write(maoTree.Length)
            For i = 0 To maoTree.Length - 1
                maoTree(i).ToBinary(oBin, bVoteLine, bSystemTracks, bVotedFilter, bFilterTracks, bScores, nDepth - 1)
            Next
        Else
            ' An Int32 zero takes the place of the child count, so a reader can read a count at
            ' this point in every case.
            oBin.Write(0)
        End If
    End Sub


    ''' <summary>
    ''' Returns the period's entry, creating and storing it on first use. The Set and Add methods
    ''' below change that stored object through the returned reference.
    ''' </summary>
    Private Function GetOrAddPeriod(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As TypeSignals
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim tSignals As TypeSignals
        If mcolSignals.ContainsKey(oPeriod.Key) Then
            tSignals = CType(mcolSignals(oPeriod.Key), TypeSignals)
        Else
            tSignals = New TypeSignals(nPeriodicity, nCompression)
            mcolSignals.Add(oPeriod.Key, tSignals)
        End If
        Return tSignals
    End Function

    ''' <summary>
    ''' Stores the vote line of a period (signals with their records, copied) and its per-record
    ''' scores; the line is named after this signals object.
    ''' </summary>
    Public Overrides Sub SetVoteLine(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumSignals As Integer, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short)
        Dim tSignals As TypeSignals = GetOrAddPeriod(nPeriodicity, nCompression)
        ' A Nothing unique id is stored as "". The source count is reset to 0 because this line is
        ' set directly rather than built from sources.
        tSignals.tVoteLine.sSystem = If(msUniqueId, "")
        tSignals.tVoteLine.nPeriodicity = nPeriodicity
        tSignals.tVoteLine.nCompression = nCompression
        tSignals.tVoteLine.Update(mbVotePassed, False, nNumSignals, anSig, anRec, 0)
        ' The score arrays are kept as given, not cloned, so later changes by the caller show
        ' here.
        tSignals.anLongScore = anLongScore
        tSignals.anShortScore = anShortScore
        tSignals.nNumSources = 0
    End Sub

    ''' <summary>
    ''' As SetVoteLine, from a record-indexed signal array: the nonzero entries of records
    ''' nStartRec to nStartRec + nNumRec - 1 become the vote line.
    ''' </summary>
    Public Overrides Sub SetVoteLineRange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef anSig() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short)
        Dim tSignals As TypeSignals = GetOrAddPeriod(nPeriodicity, nCompression)
        tSignals.tVoteLine.sSystem = If(msUniqueId, "")
        tSignals.tVoteLine.nPeriodicity = nPeriodicity
        tSignals.tVoteLine.nCompression = nCompression
        tSignals.tVoteLine.Update(mbVotePassed, False, nStartRec, nNumRec, anSig, 0)
        tSignals.anLongScore = anLongScore
        tSignals.anShortScore = anShortScore
        tSignals.nNumSources = 0
    End Sub

    Public Overrides Sub SetVotedFilter(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumRec As Integer, ByRef abLong() As Boolean, ByRef abShort() As Boolean)
        Dim tSignals As TypeSignals = GetOrAddPeriod(nPeriodicity, nCompression)
        ' Only the data is replaced; the name and short name already held for the voted filter are
        ' kept.
        tSignals.tVotedFilter = New TypeFilter(tSignals.tVotedFilter.sName, tSignals.tVotedFilter.sShortName, nNumRec, abLong, abShort)
    End Sub

    ''' <summary>A filter of the same name in the period is replaced; otherwise one is added.</summary>
    Public Overrides Sub AddFilter(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sName As String, ByVal sShortName As String, ByVal nNumRec As Integer, ByRef abLong() As Boolean, ByRef abShort() As Boolean)
        Dim tSignals As TypeSignals = GetOrAddPeriod(nPeriodicity, nCompression)
        Dim i As Integer
        ' Filters are matched by exact name in a linear search, so each name appears at most once
        ' per period.
        For i = 0 To tSignals.nNumFilters - 1
            If tSignals.atFilters(i).sName = sName Then
                tSignals.atFilters(i) = New TypeFilter(sName, sShortName, nNumRec, abLong, abShort)
                Exit Sub
            End If
        Next
        ' The count is a Short. For example, with 2 filters it becomes 3 and the new filter lands
        ' at index 2, while ReDim Preserve keeps the earlier ones.
        tSignals.nNumFilters += 1S
        ReDim Preserve tSignals.atFilters(tSignals.nNumFilters - 1)
        tSignals.atFilters(tSignals.nNumFilters - 1) = New TypeFilter(sName, sShortName, nNumRec, abLong, abShort)
    End Sub


    Partial Private Class TypeSignals

        ''' <summary>Reads what ToBinary wrote with the same flags (the flags are not in the stream).</summary>
        Public Sub FromBinary(ByVal oBin As BinaryReader, ByVal bVoteLine As Boolean, ByVal bSystemTracks As Boolean, ByVal bVotedFilter As Boolean, ByVal bFilterTracks As Boolean, ByVal bScores As Boolean)
            Dim i, nCount As Integer

            ' The period comes first as two Int16 values, before any flagged section.
            Me.nPeriodicity = CType(oBin.ReadInt16(), enuPeriodicity)
            Me.nCompression = oBin.ReadInt16()

            ' Sources, orders and system tracks are read only inside the vote section, so
            ' bSystemTracks has no effect when bVoteLine is False.
            If bVoteLine Then
                Me.tVoteLine = New TypeTrack(oBin)

                Me.nNumSources = oBin.ReadInt32()
                ' A count of 0 gives ReDim x(-1), an empty array rather than Nothing.
                ReDim Me.asSources(Me.nNumSources - 1)
                For i = 0 To Me.nNumSources - 1
                    Me.asSources(i) = StringFromBinary(oBin)
                Next

                Me.nNumOrders = oBin.ReadInt32()
                ReDim Me.aoOrders(Me.nNumOrders - 1)
                For i = 0 To Me.nNumOrders - 1
                    Me.aoOrders(i) = New COrderStrategy
                    Me.aoOrders(i).FromBinary(oBin)
                Next

                If bSystemTracks Then
                    ' The track count is an Int16, while the source and order counts are Int32.
                    ' The writer must use the same sizes.
                    Me.nNumTracks = oBin.ReadInt16()
                    ReDim Me.atTracks(Me.nNumTracks - 1)
                    For i = 0 To Me.nNumTracks - 1
                        Me.atTracks(i) = New TypeTrack(oBin)
                    Next
                End If
            End If

            If bVotedFilter Then
                Me.tVotedFilter = New TypeFilter(oBin)
                ' Filter tracks are nested under the voted filter, like system tracks under the
                ' vote line.
                If bFilterTracks Then
                    Me.nNumFilters = oBin.ReadInt16()
                    ReDim Me.atFilters(Me.nNumFilters - 1)
                    For i = 0 To Me.nNumFilters - 1
                        Me.atFilters(i) = New TypeFilter(oBin)
                    Next
                End If
            End If

            If bScores Then
                ' Long scores come first, then short scores. Each is an Int32 count followed by
                ' that many Int16 values.
                nCount = oBin.ReadInt32()
                ReDim Me.anLongScore(nCount - 1)
                For i = 0 To nCount - 1
                    Me.anLongScore(i) = oBin.ReadInt16()
                Next
                nCount = oBin.ReadInt32()
                ReDim Me.anShortScore(nCount - 1)
                For i = 0 To nCount - 1
                    Me.anShortScore(i) = oBin.ReadInt16()
                Next
            End If
        End Sub

        ''' <summary>
        ''' Copies into tDst, whose period is already set: the vote line with its scores, sources,
        ''' orders and statistics (bVote), the system tracks (bTracks) and the filters (bFilter).
        ''' Arrays are copied, so later changes to either side do not reach the other.
        ''' </summary>
        Public Sub CopyTo(ByVal tDst As TypeSignals, ByVal bTracks As Boolean, ByVal bVote As Boolean, ByVal bFilter As Boolean)
            Dim i As Integer
            tDst.nTickCount = Me.nTickCount
            If bVote Then
                ' The vote line is copied only when the source has signals; otherwise tDst keeps
                ' its own. bForced is copied in either case.
                If Me.tVoteLine.anSig IsNot Nothing Then Me.tVoteLine.CopyTo(tDst.tVoteLine)
                tDst.tVoteLine.bForced = Me.tVoteLine.bForced
                If Me.anLongScore IsNot Nothing Then tDst.anLongScore = CType(Me.anLongScore.Clone(), Short())
                If Me.anShortScore IsNot Nothing Then tDst.anShortScore = CType(Me.anShortScore.Clone(), Short())
                tDst.nNumOrders = Me.nNumOrders
                ' Clone copies the array but not the COrderStrategy objects in it, so both sides
                ' refer to the same order objects.
                If Me.aoOrders IsNot Nothing Then tDst.aoOrders = CType(Me.aoOrders.Clone(), COrderStrategy())
                tDst.nNumSources = Me.nNumSources
                If Me.asSources IsNot Nothing Then tDst.asSources = CType(Me.asSources.Clone(), String())
                tDst.tStats = Me.tStats
            End If
            If bTracks Then
                tDst.nNumTracks = Me.nNumTracks
                ' The destination track array is reallocated to the source's count, which drops
                ' any tracks tDst held before; a count of 0 leaves it empty.
                ReDim tDst.atTracks(Me.nNumTracks - 1)
                For i = 0 To Me.nNumTracks - 1
                    Me.atTracks(i).CopyTo(tDst.atTracks(i))
                    tDst.atTracks(i).bForced = Me.atTracks(i).bForced
                Next
            End If
            If bFilter Then
                ' The voted filter is rebuilt only when the source has long flags; otherwise the
                ' destination's voted filter stays as it was.
                If Me.tVotedFilter.abLongs IsNot Nothing Then tDst.tVotedFilter = New TypeFilter(Me.tVotedFilter.sName, Me.tVotedFilter.sShortName, Me.tVotedFilter.nNumRec, Me.tVotedFilter.abLongs, Me.tVotedFilter.abShorts)
                tDst.nNumFilters = Me.nNumFilters
                ReDim tDst.atFilters(Me.nNumFilters - 1)
                For i = 0 To Me.nNumFilters - 1
                    tDst.atFilters(i) = New TypeFilter(Me.atFilters(i).sName, Me.atFilters(i).sShortName, Me.atFilters(i).nNumRec, Me.atFilters(i).abLongs, Me.atFilters(i).abShorts)
                Next
            End If
        End Sub

    End Class

    ''' <summary>Strings are stored as a length-prefixed string; Nothing is stored as "".</summary>
    Friend Shared Sub StringToBinary(ByVal sText As String, ByVal oBin As BinaryWriter)
        ' BinaryWriter.Write(String) writes a length prefix and then the UTF-8 bytes, which
        ' ReadString below reads back.
        If sText Is Nothing Then sText = ""
        oBin.Write(sText)
    End Sub

    Friend Shared Function StringFromBinary(ByVal oBin As BinaryReader) As String
        Return oBin.ReadString()
    End Function

End Class
