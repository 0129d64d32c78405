Option Explicit On

Imports System.IO
Imports AlbeTix

''' <summary>
''' One condition of a trade step: an order to place (ITradePlanOrder), a virtual stop or a script
''' rule that must be met (ITradeCondition), or both. Stored by ToBinary/FromBinary in the layout of
''' OTBrokerageEngine2008 modDBUpdates' 2007 PR3K readers, followed by the fields added since.
''' </summary>
Public Class CTradeCondition
    Inherits MarshalByRefObject
    Implements ITradeCondition

#Region " Member Variables "
    ' condition
    Private mnConditionType As ITradeCondition.enuConditionType = ITradeCondition.enuConditionType.None
    ''' <summary>
    ''' Together with mnConditionType, this decides through HasStop whether a stop block is written
    ''' and read. Changing it changes the binary layout of this condition.
    ''' </summary>
    Private mnVirtualType As ITradeCondition.enuVirtualType = ITradeCondition.enuVirtualType.None
    ''' <summary>
    ''' Set together with mbSatisfied when the order is reported filled, through the OrderFilled
    ''' setter. Setting OrderFilled to False does not clear either one.
    ''' </summary>
    Private mbConditionMet As Boolean
    Private mbUseInitialOrderLevel As Boolean
    Private mbSatisfied As Boolean
    Private mdDateSatisfied As Date
    Private mdDateModified As Date
    Private mdPriorDateModified As Date
    ''' <summary>
    ''' TestStop overwrites this and mdNextLevel with the levels it computes. Write stores them, so
    ''' the last computed levels survive a save.
    ''' </summary>
    Private mdCurrentLevel As Double
    Private mdNextLevel As Double
    ''' <summary>
    ''' This can be Nothing even for a stop condition, when Read could not re-create the stop from
    ''' colStops. Plot, TestStop and TestTickStop then do nothing and return False.
    ''' </summary>
    Private moStop As CStopBase
    ''' <summary>
    ''' A copy of the stop's name, parameters and options. The Stop setter and Read keep it current,
    ''' so the name can still be written and described when no stop object exists.
    ''' </summary>
    Private mtStopInfo As ITradeCondition.TypeStopInfo
    ''' <summary>
    ''' Starts at -1. ValidateCondition checks only that the value is below the plan's step count.
    ''' </summary>
    Private mnNextStep As Integer = -1
    Private msVBARule As String = ""
    Private mbStopAlwaysActive As Boolean
    Private mbUseOutOfSession As Boolean
    ' order
    Private mbOrderSubmitted As Boolean
    Private mbOrderFilled As Boolean
    Private mbOrderError As Boolean
    Private msOrderNumber As String = ""
    ''' <summary>
    ''' Friend rather than Private so that Clone can set the token on the copy directly, including
    ''' for conditions without an order, whose stream holds no token.
    ''' </summary>
    Friend msOrderToken As String = ""
    Private mnOrderEvent As IOrder.enuOrderEvent
    Private mnOrderAction As IOrder.enuOrderAction
    Private mnOrderType As IOrder.enuOrderType
    ''' <summary>
    ''' "Default" is the value OrderDescription replaces with the route its caller passes.
    ''' </summary>
    Private msOrderRoute As String = "Default"
    Private mnOrderTIF As IOrder.enuTimeInForce
    Private mfQuantity As Single
    Private mfQuantityPercent As Single
    Private mnShowQuantity As Integer
    Private mnStopOffsetDirection As IOrder.enuOffsetDirection
    Private mnStopOffsetUnit As IOrder.enuOffsetUnit
    Private mnLimitOffsetDirection As IOrder.enuOffsetDirection
    Private mnLimitOffsetUnit As IOrder.enuOffsetUnit
    Private mnTrailOffsetDirection As IOrder.enuOffsetDirection
    Private mnTrailOffsetUnit As IOrder.enuOffsetUnit
    Private mnDiscOffsetDirection As IOrder.enuOffsetDirection
    Private mnDiscOffsetUnit As IOrder.enuOffsetUnit
    Private mdStopOffset As Double
    Private mdTrailOffset As Double
    Private mdDiscOffset As Double
    Private mdLimitOffset As Double
    Private mnATRPeriods As Integer = 14
    Private mdDateSubmitted As Date
    Private mdDateExecuted As Date
    Private mdSubmittedPrice As Double
    Private mdExecutedPrice As Double
    Private mnTimeLimit As Integer
    Private mbAdjusting As Boolean
    Private mdAdjustedOffset As Double
    Private mbReplacePlaced As Boolean
    Private mbTriggerAtTime As Boolean
    Private mbAllorNone As Boolean
    Private mdTriggerTime As Date
#End Region

#Region " Helpers "
    ''' <summary>
    ''' Only Enter and Exit conditions carry order details in the stream. None and Stop conditions
    ''' write none of them.
    ''' </summary>
    Private ReadOnly Property HasOrder() As Boolean
        Get
            Return mnConditionType = ITradeCondition.enuConditionType.Enter Or mnConditionType = ITradeCondition.enuConditionType.Exit
        End Get
    End Property

    ''' <summary>
    ''' Both parts are needed. For example, an Exit condition whose virtual type is VBALogic has an
    ''' order block but no stop block, and a StopLoss virtual type on an Enter condition writes no
    ''' stop either.
    ''' </summary>
    Private ReadOnly Property HasStop() As Boolean
        Get
            Return (mnConditionType = ITradeCondition.enuConditionType.Stop Or mnConditionType = ITradeCondition.enuConditionType.Exit) _
                AndAlso mnVirtualType = ITradeCondition.enuVirtualType.StopLoss
        End Get
    End Property

    ''' <summary>
    ''' The length goes into a single byte, so names longer than 255 characters are cut to their
    ''' first 255. A Nothing name is written as length 0 with no characters.
    ''' </summary>
    Private Shared Sub WriteName(ByVal oWriter As BinaryWriter, ByVal sName As String)
        If sName Is Nothing Then sName = ""
        If sName.Length > 255 Then sName = sName.Substring(0, 255)
        oWriter.Write(CByte(sName.Length))
        oWriter.Write(sName.ToCharArray)
    End Sub

    ''' <summary>
    ''' Reads the one-byte length that WriteName wrote, then that many characters in the writer's
    ''' encoding. A zero length gives an empty string.
    ''' </summary>
    Private Shared Function ReadName(ByVal oReader As BinaryReader) As String
        Dim nLen As Integer = oReader.ReadByte
        Return New String(oReader.ReadChars(nLen))
    End Function

    ''' <summary>
    ''' Date.FromOADate throws ArgumentException for values outside its range. Such a stored value
    ''' becomes Date.MinValue instead, so one bad date cannot stop the rest of the record from
    ''' loading.
    ''' </summary>
    Private Shared Function SafeOADate(ByVal dValue As Double) As Date
        Try
            Return Date.FromOADate(dValue)
        Catch ex As ArgumentException
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>The order level a stop is measured from: the plan's first fill or its latest one.</summary>
    Private Function EntryLevel(ByVal dInitialOrderLevel As Double, ByVal dRecentOrderLevel As Double) As Double
        ' For example, an initial level of 100 and a recent level of 105 give 105. With
        ' mbUseInitialOrderLevel set, or with a recent level of 0 (no recent fill), they give 100.
        If mbUseInitialOrderLevel OrElse dRecentOrderLevel = 0 Then Return dInitialOrderLevel
        Return dRecentOrderLevel
    End Function
#End Region

#Region " ITradeCondition methods "
    Private Sub ToBinary(ByVal oWriter As BinaryWriter) Implements ITradeCondition.ToBinary
        ' Writes the current layout, including the fields added after 2007 PR3K. Clone and
        ' CompareTo both rely on it.
        Write(oWriter, True)
    End Sub

    ''' <summary>The 2007 PR3K layout (OTBrokerageEngine2008 modDBUpdates' reader): without the fields added since.</summary>
    Friend Sub ToBinary2007PR3K(ByVal oWriter As BinaryWriter)
        ' Stops before the newer fields, in both the main block and the order block, so the older
        ' reader finds exactly the bytes it expects.
        Write(oWriter, False)
    End Sub

    ''' <summary>
    ''' Reads a record in the older layout. The newer fields keep their current values, which for a
    ''' new instance are the initial field values.
    ''' </summary>
    Friend Sub FromBinary2007PR3K(ByVal oReader As BinaryReader, ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility)
        Read(oReader, colStops, oOTUtility, False)
    End Sub

    ''' <summary>
    ''' The order of writes here must match Read step for step. Any field added, moved or removed on
    ''' one side and not the other shifts every later value in the stream.
    ''' </summary>
    Private Sub Write(ByVal oWriter As BinaryWriter, ByVal bCurrent As Boolean)

        ' Condition type and virtual type come first because Read needs them to decide, through
        ' HasOrder and HasStop, whether the order and stop blocks follow.
        oWriter.Write(CShort(mnConditionType))
        oWriter.Write(CShort(mnVirtualType))
        oWriter.Write(mbUseInitialOrderLevel)

        ' The order details sit between the type fields and the stop block.
        If HasOrder Then OrderDetailsToBinary(oWriter, bCurrent)

        If HasStop Then
            ' The parameter count comes from the live stop object. Without one, nParams stays 0,
            ' so parameter values kept only in mtStopInfo are not written.
            Dim oPlot As CPlottableBase = TryCast(moStop, CPlottableBase)
            Dim nParams As Integer = 0
            If oPlot IsNot Nothing Then nParams = oPlot.NumParameters
            ' Without a stop object, the name is taken from mtStopInfo, so the stop can still be
            ' looked up by name on the next read.
            WriteName(oWriter, If(moStop Is Nothing, mtStopInfo.sName, StopName(moStop)))
            oWriter.Write(nParams)
            For nIndex As Integer = 0 To nParams - 1
                WriteName(oWriter, oPlot.ParameterName(nIndex))
                oWriter.Write(CSng(oPlot.ParameterValue(nIndex)))
            Next
            If moStop Is Nothing Then
                ' Without a stop object, zero values stand in for the entry calculation option,
                ' the close-price flag and the unit. This keeps the block the length Read expects.
                oWriter.Write(0I) : oWriter.Write(False) : oWriter.Write(0S)
            Else
                oWriter.Write(CInt(moStop.EntryCalcOption))
                oWriter.Write(moStop.UseClosePrice)
                oWriter.Write(CShort(moStop.Unit))
            End If
        End If

        ' This tail is written for every condition, whatever its type.
        oWriter.Write(mdCurrentLevel)
        oWriter.Write(mdDateSatisfied.ToOADate)
        oWriter.Write(mdDateModified.ToOADate)
        oWriter.Write(mbConditionMet)
        oWriter.Write(mbSatisfied)
        oWriter.Write(mnNextStep)
        ' BinaryWriter.Write(String) throws on Nothing, so a missing rule is written as an empty
        ' string. It uses the writer's own length prefix, not the one-byte prefix of WriteName.
        oWriter.Write(If(msVBARule, ""))
        oWriter.Write(mbStopAlwaysActive)
        ' The older layout ends here.
        If Not bCurrent Then Exit Sub
        ' fields added after 2007 PR3K
        oWriter.Write(mbUseOutOfSession)
        oWriter.Write(mdNextLevel)
        oWriter.Write(mdPriorDateModified.ToOADate)

    End Sub

    ''' <summary>
    ''' Reads the current layout that ToBinary writes.
    ''' </summary>
    Private Sub FromBinary(ByVal oReader As BinaryReader, ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility) Implements ITradeCondition.FromBinary
        Read(oReader, colStops, oOTUtility, True)
    End Sub

    Private Sub Read(ByVal oReader As BinaryReader, ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility, ByVal bCurrent As Boolean)

        ' These three reads must come first. The two properties used below decide which blocks
        ' follow, and they are based on the values read here.
        mnConditionType = CType(oReader.ReadInt16, ITradeCondition.enuConditionType)
        mnVirtualType = CType(oReader.ReadInt16, ITradeCondition.enuVirtualType)
        mbUseInitialOrderLevel = oReader.ReadBoolean

        If HasOrder Then OrderDetailsFromBinary(oReader, bCurrent)

        If HasStop Then
            Dim sName As String = ReadName(oReader)
            Dim nParamCount As Integer = oReader.ReadInt32
            ' A count of 0 makes arrays with upper bound -1, which are empty, so the loop below
            ' does not run.
            Dim asNames(nParamCount - 1) As String
            Dim afValues(nParamCount - 1) As Single
            For nIndex As Integer = 0 To nParamCount - 1
                asNames(nIndex) = ReadName(oReader)
                afValues(nIndex) = oReader.ReadSingle
            Next
            Dim nCalc As Integer = oReader.ReadInt32
            Dim bClose As Boolean = oReader.ReadBoolean
            Dim nUnit As Short = oReader.ReadInt16

            With mtStopInfo
                .sName = sName
                .nNumParams = nParamCount
                .asParamNames = asNames
                .afParamValues = afValues
                .nEntryCalcOption = CType(nCalc, INSStops.enuEntryCalcOptions)
                .bUseClosePrice = bClose
                .nUnit = CType(nUnit, enuPriceUnit)
            End With

            ' The stop is re-created by name. colStops maps the stored name to the value given to
            ' CreateStop, and a name missing from the collection leaves moStop as Nothing.
            moStop = Nothing
            If oOTUtility IsNot Nothing AndAlso colStops IsNot Nothing AndAlso colStops.ContainsKey(sName) Then
                moStop = oOTUtility.CreateStop(CStr(colStops.Item(sName)))
            End If
            If moStop IsNot Nothing Then
                ' The stored parameter values and options go onto the new stop. Parameters whose
                ' names no longer match keep the stop's own defaults.
                ApplyStopInfo(moStop, mtStopInfo)
            Else
                ' The stop is no longer installed: what is left is the order, or nothing.
                If mnConditionType = ITradeCondition.enuConditionType.Exit Then
                    ' The stop block has already been read in full, so changing the type here does
                    ' not upset the stream. Later saves of this condition then write no stop
                    ' block.
                    mnConditionType = ITradeCondition.enuConditionType.Enter
                Else
                    mnConditionType = ITradeCondition.enuConditionType.None
                End If
            End If
        End If

        mdCurrentLevel = oReader.ReadDouble
        ' Dates go through SafeOADate, so an out-of-range stored value does not abort the read.
        mdDateSatisfied = SafeOADate(oReader.ReadDouble)
        mdDateModified = SafeOADate(oReader.ReadDouble)
        mbConditionMet = oReader.ReadBoolean
        mbSatisfied = oReader.ReadBoolean
        mnNextStep = oReader.ReadInt32
        ' Matches Write(String) in Write, including its length prefix.
        msVBARule = oReader.ReadString
        mbStopAlwaysActive = oReader.ReadBoolean
        ' The older layout ends here, so the newer fields keep their current values.
        If Not bCurrent Then Exit Sub
        mbUseOutOfSession = oReader.ReadBoolean
        mdNextLevel = oReader.ReadDouble
        mdPriorDateModified = SafeOADate(oReader.ReadDouble)

    End Sub

    Private Sub OrderDetailsToBinary(ByVal oBin As BinaryWriter, ByVal bCurrent As Boolean)
        oBin.Write(mbOrderSubmitted)
        oBin.Write(mbOrderFilled)
        oBin.Write(mbOrderError)
        CBinaryUtils.StringToBinary(msOrderRoute, oBin)
        CBinaryUtils.StringToBinary(msOrderToken, oBin)
        CBinaryUtils.StringToBinary(msOrderNumber, oBin)
        oBin.Write(CShort(mnOrderEvent))
        oBin.Write(CShort(mnOrderAction))
        oBin.Write(CShort(mnOrderType))
        oBin.Write(CShort(mnOrderTIF))
        oBin.Write(mnATRPeriods)
        oBin.Write(mnTimeLimit)
        oBin.Write(mfQuantity)
        oBin.Write(mfQuantityPercent)
        oBin.Write(mnShowQuantity)
        oBin.Write(mdLimitOffset)
        oBin.Write(mdDiscOffset)
        oBin.Write(mdStopOffset)
        oBin.Write(mdTrailOffset)
        oBin.Write(mdAdjustedOffset)
        ' This double is always written as 0, and OrderDetailsFromBinary reads and discards it.
        ' Without it, every later field would shift by eight bytes.
        oBin.Write(0.0R)
        oBin.Write(CShort(mnStopOffsetDirection))
        oBin.Write(CShort(mnStopOffsetUnit))
        oBin.Write(CShort(mnLimitOffsetDirection))
        oBin.Write(CShort(mnLimitOffsetUnit))
        oBin.Write(CShort(mnTrailOffsetDirection))
        oBin.Write(CShort(mnTrailOffsetUnit))
        ' Two shorts, always 0, keep their slot between the trail and disc offsets. The reader
        ' skips them.
        oBin.Write(0S)
        oBin.Write(0S)
        oBin.Write(CShort(mnDiscOffsetDirection))
        oBin.Write(CShort(mnDiscOffsetUnit))
        oBin.Write(mdDateSubmitted.ToOADate)
        oBin.Write(mdDateExecuted.ToOADate)
        oBin.Write(mdSubmittedPrice)
        oBin.Write(mdExecutedPrice)
        ' The older layout ends here. The five fields that follow are written only by ToBinary.
        If Not bCurrent Then Exit Sub
        ' fields added after 2007 PR3K
        oBin.Write(mbAdjusting)
        oBin.Write(mbReplacePlaced)
        oBin.Write(mbTriggerAtTime)
        oBin.Write(mbAllorNone)
        oBin.Write(mdTriggerTime.ToOADate)
    End Sub

    ''' <summary>
    ''' This must read the same sequence that OrderDetailsToBinary writes, including the skipped
    ''' slots.
    ''' </summary>
    Private Sub OrderDetailsFromBinary(ByVal oBin As BinaryReader, ByVal bCurrent As Boolean)
        mbOrderSubmitted = oBin.ReadBoolean
        mbOrderFilled = oBin.ReadBoolean
        mbOrderError = oBin.ReadBoolean
        msOrderRoute = CBinaryUtils.StringFromBinary(oBin)
        msOrderToken = CBinaryUtils.StringFromBinary(oBin)
        msOrderNumber = CBinaryUtils.StringFromBinary(oBin)
        mnOrderEvent = CType(oBin.ReadInt16, IOrder.enuOrderEvent)
        mnOrderAction = CType(oBin.ReadInt16, IOrder.enuOrderAction)
        mnOrderType = CType(oBin.ReadInt16, IOrder.enuOrderType)
        mnOrderTIF = CType(oBin.ReadInt16, IOrder.enuTimeInForce)
        mnATRPeriods = oBin.ReadInt32
        mnTimeLimit = oBin.ReadInt32
        mfQuantity = oBin.ReadSingle
        mfQuantityPercent = oBin.ReadSingle
        mnShowQuantity = oBin.ReadInt32
        mdLimitOffset = oBin.ReadDouble
        mdDiscOffset = oBin.ReadDouble
        mdStopOffset = oBin.ReadDouble
        mdTrailOffset = oBin.ReadDouble
        mdAdjustedOffset = oBin.ReadDouble
        ' Consumes the always-zero double that the writer puts after the adjusted offset.
        oBin.ReadDouble()
        mnStopOffsetDirection = CType(oBin.ReadInt16, IOrder.enuOffsetDirection)
        mnStopOffsetUnit = CType(oBin.ReadInt16, IOrder.enuOffsetUnit)
        mnLimitOffsetDirection = CType(oBin.ReadInt16, IOrder.enuOffsetDirection)
        mnLimitOffsetUnit = CType(oBin.ReadInt16, IOrder.enuOffsetUnit)
        mnTrailOffsetDirection = CType(oBin.ReadInt16, IOrder.enuOffsetDirection)
        mnTrailOffsetUnit = CType(oBin.ReadInt16, IOrder.enuOffsetUnit)
        ' Consumes the two always-zero shorts that come before the disc offset fields.
        oBin.ReadInt16()
        oBin.ReadInt16()
        mnDiscOffsetDirection = CType(oBin.ReadInt16, IOrder.enuOffsetDirection)
        mnDiscOffsetUnit = CType(oBin.ReadInt16, IOrder.enuOffsetUnit)
        mdDateSubmitted = SafeOADate(oBin.ReadDouble)
        mdDateExecuted = SafeOADate(oBin.ReadDouble)
        mdSubmittedPrice = oBin.ReadDouble
        mdExecutedPrice = oBin.ReadDouble
        ' The older layout ends here.
        If Not bCurrent Then Exit Sub
        mbAdjusting = oBin.ReadBoolean
        mbReplacePlaced = oBin.ReadBoolean
        mbTriggerAtTime = oBin.ReadBoolean
        mbAllorNone = oBin.ReadBoolean
        mdTriggerTime = SafeOADate(oBin.ReadDouble)
    End Sub

    ''' <summary>
    ''' Gives an empty name for a stop that is not a CPlottableBase, so nothing that calls this has
    ''' to handle Nothing.
    ''' </summary>
    Private Shared Function StopName(ByVal oStop As CStopBase) As String
        Dim oPlot As CPlottableBase = TryCast(oStop, CPlottableBase)
        If oPlot Is Nothing Then Return ""
        Return oPlot.Name
    End Function

    ''' <summary>Puts stored parameter values (matched by name, by position) and options on a stop.</summary>
    Private Shared Sub ApplyStopInfo(ByVal oStop As CStopBase, ByVal tInfo As ITradeCondition.TypeStopInfo)
        Dim oPlot As CPlottableBase = TryCast(oStop, CPlottableBase)
        If oPlot IsNot Nothing AndAlso tInfo.asParamNames IsNot Nothing Then
            ' Only the first min(stored count, current count) positions are visited, and a value
            ' is taken only when the names at the same position match, ignoring case. For example,
            ' stored names (Periods, Factor) against the stop's (Periods, Multiplier) set only
            ' Periods.
            For nIndex As Integer = 0 To Math.Min(tInfo.nNumParams, oPlot.NumParameters) - 1
                If StrComp(tInfo.asParamNames(nIndex), oPlot.ParameterName(nIndex), CompareMethod.Text) = 0 Then
                    oPlot.ParameterValue(nIndex) = tInfo.afParamValues(nIndex)
                End If
            Next
        End If
        ' The options are applied whether or not any parameter matched.
        oStop.EntryCalcOption = tInfo.nEntryCalcOption
        oStop.UseClosePrice = tInfo.bUseClosePrice
        oStop.Unit = tInfo.nUnit
    End Sub

    Private Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, _
             ByVal oSystemPlot As CSystemPlotBase, ByVal oDisplaySettings As INSDisplaySettings, _
             ByVal anLongScore() As Short, ByVal anShortScore() As Short) Implements ITradeCondition.Plot
        ' A condition without a stop object draws nothing.
        If moStop Is Nothing Then Exit Sub
        moStop.Plot(oDP, oSignals, oIndicators, oSystemPlot, anLongScore, anShortScore)
    End Sub

    ''' <summary>
    ''' Makes the copy by writing this condition in the current layout and reading it into a new
    ''' instance. The copy gets its own stop object through colStops and oOTUtility where possible.
    ''' </summary>
    Private Function Clone(ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility) As ITradeCondition Implements ITradeCondition.Clone
        Dim oClone As ITradeCondition = New CTradeCondition
        Using oStream As New MemoryStream
            Dim oWriter As New BinaryWriter(oStream)
            ToBinary(oWriter)
            oWriter.Flush()
            oStream.Position = 0
            Dim oReader As New BinaryReader(oStream)
            oClone.FromBinary(oReader, colStops, oOTUtility)
        End Using
        ' A stop that could not be re-created from the collection is shared, as the stop object
        ' of the source.
        If oClone.Stop Is Nothing AndAlso moStop IsNot Nothing Then
            ' FromBinary downgraded the type when the stop could not be re-created, so the
            ' original type is put back. The source's stop object is then shared, and a change to
            ' its parameters shows in both conditions.
            oClone.ConditionType = mnConditionType
            oClone.Stop = moStop
        End If
        ' The token travels in the stream only for conditions with an order, so it is copied
        ' across here for all of them.
        CType(oClone, CTradeCondition).msOrderToken = msOrderToken
        Return oClone
    End Function

    ''' <summary>0 when both conditions store the same bytes; otherwise the sign of the first difference.</summary>
    Private Function CompareTo(ByVal oTradeCondition As ITradeCondition) As Integer Implements ITradeCondition.CompareTo
        ' A missing condition sorts before this one.
        If oTradeCondition Is Nothing Then Return 1
        Dim abMine() As Byte = Bytes(Me)
        Dim abOther() As Byte = Bytes(oTradeCondition)
        ' Bytes are compared in order, as unsigned values. For example, {1,2,3} against {1,2}
        ' matches on the shared bytes and then returns 1 because of the greater length. Dates and
        ' levels are part of the bytes, so two conditions that differ only in DateModified do not
        ' compare equal.
        For nIndex As Integer = 0 To Math.Min(abMine.Length, abOther.Length) - 1
            If abMine(nIndex) <> abOther(nIndex) Then Return If(abMine(nIndex) < abOther(nIndex), -1, 1)
        Next
        Return abMine.Length.CompareTo(abOther.Length)
    End Function

    ''' <summary>
    ''' Serializes through the interface, so the other condition's own ToBinary decides its bytes.
    ''' </summary>
    Private Shared Function Bytes(ByVal oCondition As ITradeCondition) As Byte()
        Using oStream As New MemoryStream
            Dim oWriter As New BinaryWriter(oStream)
            oCondition.ToBinary(oWriter)
            oWriter.Flush()
            Return oStream.ToArray
        End Using
    End Function

    ''' <summary>
    ''' Runs the stop over the bars from nEntryRec to the last bar. True when the stop exits on or
    ''' before the last bar: nExitRec is that bar and nExitCode the stop's exit signal.
    ''' </summary>
    Private Function TestStop(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, _
                      ByVal bLong As Boolean, ByVal nEntryRec As Integer, _
                      ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, _
                      ByRef nExitRec As Integer, ByVal dInitialOrderLevel As Double, ByVal dRecentOrderLevel As Double, _
                      ByRef dCurrrentStopLevel As Double, ByRef dNextStopLevel As Double, _
                      ByRef bActive As Boolean, ByRef fThreshold As Single, ByRef nExitCode As Integer) As Boolean Implements ITradeCondition.TestStop

        ' Returns False, with the ByRef arguments unchanged, when there is no stop, no data, or an
        ' entry bar outside the data.
        If moStop Is Nothing OrElse oDP Is Nothing OrElse nEntryRec < 0 OrElse nEntryRec >= oDP.NumRec Then Return False

        Dim tExit As New INSStops.TypeExitInfo
        ' The stop is measured from the level that EntryLevel chooses, narrowed to Single for
        ' CalculateExit.
        moStop.CalculateExit(bLong, oDP, oIndicators, nEntryRec, CSng(EntryLevel(dInitialOrderLevel, dRecentOrderLevel)), False, anLongAdvisor, anShortAdvisor, tExit)

        ' A loss stop reports its loss levels and a profit stop its profit levels. The caller gets
        ' one pair either way.
        If moStop.StopLossType Then
            dCurrrentStopLevel = tExit.fCurrentLossLevel
            dNextStopLevel = tExit.fNextLossLevel
        Else
            dCurrrentStopLevel = tExit.fCurrentProfitLevel
            dNextStopLevel = tExit.fNextProfitLevel
        End If
        ' The levels are kept on the condition as well, so Write saves the latest ones.
        mdCurrentLevel = dCurrrentStopLevel
        mdNextLevel = dNextStopLevel
        ' mbStopAlwaysActive forces the stop to count as active even when the calculation reports
        ' it inactive.
        bActive = tExit.bActive Or mbStopAlwaysActive
        fThreshold = tExit.fThreshold
        nExitCode = CInt(tExit.nSigExit)

        ' An exit signal counts only when its bar lies between the entry bar and the last bar.
        ' Otherwise nExitRec is left as it was.
        If tExit.nSigExit <> 0 AndAlso tExit.nExitBar >= nEntryRec AndAlso tExit.nExitBar < oDP.NumRec Then
            nExitRec = tExit.nExitBar
            Return True
        End If
        Return False

    End Function

    ''' <summary>
    ''' Tests the stop against the current (tick) price: the stop levels come from the bars, and
    ''' the stop is met when dCurrentClose reaches the current level (at or below it for a long
    ''' loss stop, at or above it for a long profit stop; mirrored for shorts).
    ''' </summary>
    Private Function TestTickStop(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, _
                          ByVal bLong As Boolean, ByVal nEntryRec As Integer, _
                          ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, _
                          ByRef nExitRec As Integer, ByVal dInitialOrderLevel As Double, ByVal dRecentOrderLevel As Double, _
                          ByVal dCurrentClose As Double, ByRef dCurrentStopLevel As Double, _
                          ByRef dNextStopLevel As Double, ByRef fThreshold As Single, ByRef bActive As Boolean, _
                          ByRef nActiveBar As Integer) As Boolean Implements ITradeCondition.TestTickStop

        ' The same guard as in TestStop, so the ByRef arguments stay unchanged on bad input.
        If moStop Is Nothing OrElse oDP Is Nothing OrElse nEntryRec < 0 OrElse nEntryRec >= oDP.NumRec Then Return False

        Dim nExitCode As Integer
        Dim nBarExit As Integer = -1
        ' An exit found on the bars wins over the tick test. The bar is reported both as the exit
        ' and as the active bar.
        If TestStop(oDP, oIndicators, bLong, nEntryRec, anLongAdvisor, anShortAdvisor, nBarExit, dInitialOrderLevel, dRecentOrderLevel, _
                    dCurrentStopLevel, dNextStopLevel, bActive, fThreshold, nExitCode) Then
            nExitRec = nBarExit
            nActiveBar = nBarExit
            Return True
        End If
        ' With no bar exit, the last bar is the active one, whether or not the tick test hits.
        nActiveBar = oDP.NumRec - 1
        ' An inactive stop, or a level or price of zero or below, is never hit.
        If Not bActive OrElse dCurrentStopLevel <= 0 OrElse dCurrentClose <= 0 Then Return False

        Dim bHit As Boolean
        ' The comparison is True for a long loss stop and for a short profit stop, both of which
        ' are hit from above. For example, a long loss stop at 95 with a current close of 94.5 is
        ' hit. A long profit stop at 110 needs a close of 110 or more.
        If moStop.StopLossType = bLong Then
            bHit = dCurrentClose <= dCurrentStopLevel
        Else
            bHit = dCurrentClose >= dCurrentStopLevel
        End If
        ' A tick hit is reported on the last bar.
        If bHit Then nExitRec = oDP.NumRec - 1
        Return bHit

    End Function

    ''' <summary>Runs the plan's compiled script rule for this step and condition on the bar nEntryRec.</summary>
    Private Function TestVBA(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal nMode As enuMode, _
                     ByVal nStep As Integer, ByVal nCondition As Integer, ByVal nEntryRec As Integer, _
                     ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByRef nExitRec As Integer) As Boolean Implements ITradeCondition.TestVBA
        ' True on the first bar from nEntryRec on where the plan's compiled rule is True; nExitRec is that bar.
        If oDP Is Nothing OrElse nEntryRec < 0 OrElse nEntryRec >= oDP.NumRec Then Return False
        ' The compiled rule gives one Boolean per bar for this symbol, step and condition.
        Dim abValues() As Boolean = CVBAUtils.FunctionObject(nMode, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType, nStep, nCondition).Calculate(oDP, oIndicators)
        If abValues Is Nothing Then Return False
        ' The loop stops at whichever is shorter, the bars or the results. For example, with 100
        ' bars, 90 results and an entry bar of 95, no bar is tested, and the result is False.
        For nRec As Integer = nEntryRec To Math.Min(oDP.NumRec, abValues.Length) - 1
            If abValues(nRec) Then
                nExitRec = nRec
                Return True
            End If
        Next
        Return False
    End Function

    Private Function TestVBA_Strategy(ByVal sStrategyName As String, ByVal sBlockID As String, _
                              ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, _
                              ByVal nStep As Integer, ByVal nCondition As Integer, ByVal nEntryRec As Integer, _
                              ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByRef nExitRec As Integer) As Boolean Implements ITradeCondition.TestVBA_Strategy
        ' The strategy's plans are compiled under the key "_<strategy>_<block>" (OTVotingEngine2008 CBlockTradePlans.CompilePlan).
        If oDP Is Nothing OrElse nEntryRec < 0 OrElse nEntryRec >= oDP.NumRec Then Return False
        Dim sVBAKey As String = "_" & sStrategyName & "_" & sBlockID
        ' The script folder is the application path, then "\VBA", then the directory the IDE gives
        ' for this key. The file name inside it is the rule function's name for the step and
        ' condition.
        Dim sVBAFolder As String = OTUtility2008.modAppUtils.AppPath & "\VBA" & OTVBA2008.CIDE.GetScriptDirectory(enumVBAScriptType.tradeplan, sVBAKey)
        Dim abValues() As Boolean = New OTVBA2008.CVBAFuncBool(sVBAFolder & "\" & CVBAUtils.GetFunctionName(sVBAKey, nStep, nCondition)).Calculate(oDP, oIndicators)
        If abValues Is Nothing Then Return False
        ' Like TestVBA, only bars that have both data and a result are tested.
        For nRec As Integer = nEntryRec To Math.Min(oDP.NumRec, abValues.Length) - 1
            If abValues(nRec) Then
                nExitRec = nRec
                Return True
            End If
        Next
        Return False
    End Function

    Private Function ConditionDescription() As String Implements ITradeCondition.ConditionDescription
        Select Case mnVirtualType
            Case ITradeCondition.enuVirtualType.StopLoss
                ' With a stop object, the description is its name followed by its current
                ' parameter values. For example, parameters 14 and 3 give "name (14, 3)", with the
                ' values formatted by CStr.
                If moStop IsNot Nothing Then
                    Dim oPlot As CPlottableBase = TryCast(moStop, CPlottableBase)
                    Dim sText As String = StopName(moStop)
                    If oPlot IsNot Nothing AndAlso oPlot.NumParameters > 0 Then
                        Dim asValues(oPlot.NumParameters - 1) As String
                        For nIndex As Integer = 0 To oPlot.NumParameters - 1
                            asValues(nIndex) = CStr(oPlot.ParameterValue(nIndex))
                        Next
                        sText &= " (" & String.Join(", ", asValues) & ")"
                    End If
                    Return sText
                End If
                ' Without a stop object, only the stored name can be shown.
                Return mtStopInfo.sName
            Case ITradeCondition.enuVirtualType.VBALogic
                Return msVBARule
            Case Else
                Return ""
        End Select
    End Function

    Private Function ValidateCondition(ByVal nCurrentStep As Integer, ByVal nCurrentCondition As Integer, _
                               ByVal nTotalSteps As Integer, ByRef sError As String) As Boolean Implements ITradeCondition.ValidateCondition
        ' Only the upper bound is checked, so negative values such as the initial -1 pass. The
        ' numbers in the message are shown from 1: step index 0 and condition index 2 read "Step
        ' (1), condition (3)".
        If mnNextStep >= nTotalSteps Then
            sError = modLocalize.TL("Step (%1), condition (%2) goes to a step that does not exist.", nCurrentStep + 1, nCurrentCondition + 1)
            Return False
        End If
        ' A stop condition whose stop could not be re-created fails here, while Read has usually
        ' already downgraded its type.
        If HasStop AndAlso moStop Is Nothing Then
            sError = modLocalize.TL("Step (%1), condition (%2) has no stop.", nCurrentStep + 1, nCurrentCondition + 1)
            Return False
        End If
        ' A rule made only of spaces counts as missing.
        If mnVirtualType = ITradeCondition.enuVirtualType.VBALogic AndAlso Trim(msVBARule) = "" Then
            sError = modLocalize.TL("Step (%1), condition (%2) has no rule.", nCurrentStep + 1, nCurrentCondition + 1)
            Return False
        End If
        Return True
    End Function

    ''' <summary>A price stop or a script rule is tested against the latest data.</summary>
    Private Function NeedsCurrentData() As Boolean Implements ITradeCondition.NeedsCurrentData
        Return HasStop OrElse mnVirtualType = ITradeCondition.enuVirtualType.VBALogic
    End Function
#End Region

#Region " ITradeCondition properties "
    Private Property ConditionType() As ITradeCondition.enuConditionType Implements ITradeCondition.ConditionType
        Get
            Return mnConditionType
        End Get
        Set(ByVal value As ITradeCondition.enuConditionType)
            mnConditionType = value
        End Set
    End Property
    Private Property VirtualType() As ITradeCondition.enuVirtualType Implements ITradeCondition.VirtualType
        Get
            Return mnVirtualType
        End Get
        Set(ByVal value As ITradeCondition.enuVirtualType)
            mnVirtualType = value
        End Set
    End Property
    Private Property ConditionMet() As Boolean Implements ITradeCondition.ConditionMet
        Get
            Return mbConditionMet
        End Get
        Set(ByVal value As Boolean)
            mbConditionMet = value
        End Set
    End Property
    Private Property UseInitialOrderLevel() As Boolean Implements ITradeCondition.UseInitialOrderLevel
        Get
            Return mbUseInitialOrderLevel
        End Get
        Set(ByVal value As Boolean)
            mbUseInitialOrderLevel = value
        End Set
    End Property
    Private Property Satisfied() As Boolean Implements ITradeCondition.Satisfied
        Get
            Return mbSatisfied
        End Get
        Set(ByVal value As Boolean)
            mbSatisfied = value
        End Set
    End Property
    Private Property DateSatisfied() As Date Implements ITradeCondition.DateSatisfied
        Get
            Return mdDateSatisfied
        End Get
        Set(ByVal value As Date)
            mdDateSatisfied = value
        End Set
    End Property
    Private Property DateModified() As Date Implements ITradeCondition.DateModified
        Get
            Return mdDateModified
        End Get
        Set(ByVal value As Date)
            mdDateModified = value
        End Set
    End Property
    Private Property PriorDateModified() As Date Implements ITradeCondition.PriorDateModified
        Get
            Return mdPriorDateModified
        End Get
        Set(ByVal value As Date)
            mdPriorDateModified = value
        End Set
    End Property
    Private Property CurrentLevel() As Double Implements ITradeCondition.CurrentLevel
        Get
            Return mdCurrentLevel
        End Get
        Set(ByVal value As Double)
            mdCurrentLevel = value
        End Set
    End Property
    Private Property NextLevel() As Double Implements ITradeCondition.NextLevel
        Get
            Return mdNextLevel
        End Get
        Set(ByVal value As Double)
            mdNextLevel = value
        End Set
    End Property
    Private Property [Stop]() As CStopBase Implements ITradeCondition.Stop
        Get
            Return moStop
        End Get
        Set(ByVal value As CStopBase)
            ' Setting a stop also refreshes mtStopInfo from it, so a later save or description
            ' without the object still knows its name and settings. Setting Nothing leaves
            ' mtStopInfo as it was.
            moStop = value
            If value IsNot Nothing Then
                Dim oPlot As CPlottableBase = TryCast(value, CPlottableBase)
                With mtStopInfo
                    .sName = StopName(value)
                    .nNumParams = If(oPlot Is Nothing, 0, oPlot.NumParameters)
                    ' With no parameters, ReDim to -1 leaves empty arrays rather than Nothing.
                    ReDim .asParamNames(.nNumParams - 1)
                    ReDim .afParamValues(.nNumParams - 1)
                    For nIndex As Integer = 0 To .nNumParams - 1
                        .asParamNames(nIndex) = oPlot.ParameterName(nIndex)
                        .afParamValues(nIndex) = CSng(oPlot.ParameterValue(nIndex))
                    Next
                    .nEntryCalcOption = value.EntryCalcOption
                    .bUseClosePrice = value.UseClosePrice
                    .nUnit = value.Unit
                End With
            End If
        End Set
    End Property
    Private Property StopInfo() As ITradeCondition.TypeStopInfo Implements ITradeCondition.StopInfo
        Get
            Return mtStopInfo
        End Get
        Set(ByVal value As ITradeCondition.TypeStopInfo)
            ' A new StopInfo is pushed onto the current stop object at once, through
            ' ApplyStopInfo.
            mtStopInfo = value
            If moStop IsNot Nothing Then ApplyStopInfo(moStop, value)
        End Set
    End Property
    Private Property NextStep() As Integer Implements ITradeCondition.NextStep
        Get
            Return mnNextStep
        End Get
        Set(ByVal value As Integer)
            mnNextStep = value
        End Set
    End Property
    Private Property VBARule() As String Implements ITradeCondition.VBARule
        Get
            Return msVBARule
        End Get
        Set(ByVal value As String)
            msVBARule = value
        End Set
    End Property
    Private Property StopAlwaysActive() As Boolean Implements ITradeCondition.StopAlwaysActive
        Get
            Return mbStopAlwaysActive
        End Get
        Set(ByVal value As Boolean)
            mbStopAlwaysActive = value
        End Set
    End Property
    Private Property UseOutOfSession() As Boolean Implements ITradeCondition.UseOutOfSession
        Get
            Return mbUseOutOfSession
        End Get
        Set(ByVal value As Boolean)
            mbUseOutOfSession = value
        End Set
    End Property
#End Region

#Region " ITradePlanOrder "
    ''' <summary>
    ''' The text is the action, the type, then the fixed quantity when positive, or else the
    ''' percentage.
    ''' </summary>
    Private Function OrderDescription(ByVal sDefaultRoute As String) As String Implements ITradePlanOrder.OrderDescription
        Dim sText As String = COrderUtils.OrderActionToString(mnOrderAction) & " " & COrderUtils.OrderTypeToString(mnOrderType)
        If mfQuantity > 0 Then
            ' For example, quantity 0 and percent 50 give " 50%".
            sText &= " " & CStr(mfQuantity)
        ElseIf mfQuantityPercent > 0 Then
            sText &= " " & CStr(mfQuantityPercent) & "%"
        End If
        Dim sRoute As String = msOrderRoute
        ' An empty or "Default" route, in any case, is replaced by the caller's default route.
        ' When that is empty too, no route is shown.
        If sRoute = "" OrElse StrComp(sRoute, "Default", CompareMethod.Text) = 0 Then sRoute = sDefaultRoute
        If sRoute <> "" Then sText &= " (" & sRoute & ")"
        Return sText
    End Function

    ''' <summary>
    ''' Copies only the order's settings. The submitted, filled and error flags, the order number
    ''' and token, the dates, the prices, and the adjusting and replace flags stay as they are on
    ''' this condition.
    ''' </summary>
    Private Sub CopyOrderDetails(ByVal oTradePlanOrder As ITradePlanOrder) Implements ITradePlanOrder.CopyOrderDetails
        With oTradePlanOrder
            mnOrderAction = .OrderAction
            mnOrderType = .OrderType
            msOrderRoute = .OrderRoute
            mnOrderTIF = .OrderTIF
            mfQuantity = .Quantity
            mfQuantityPercent = .QuantityPercent
            mnShowQuantity = .ShowQuantity
            mnStopOffsetDirection = .StopOffsetDirection
            mnStopOffsetUnit = .StopOffsetUnit
            mnLimitOffsetDirection = .LimitOffsetDirection
            mnLimitOffsetUnit = .LimitOffsetUnit
            mnTrailOffsetDirection = .TrailOffsetDirection
            mnTrailOffsetUnit = .TrailOffsetUnit
            mnDiscOffsetDirection = .DiscOffsetDirection
            mnDiscOffsetUnit = .DiscOffsetUnit
            mdStopOffset = .StopOffset
            mdTrailOffset = .TrailOffset
            mdDiscOffset = .DiscOffset
            mdLimitOffset = .LimitOffset
            mnATRPeriods = .ATRPeriods
            mnTimeLimit = .TimeLimit
            mbTriggerAtTime = .TriggerAtTime
            mdTriggerTime = .TriggerTime
            mbAllorNone = .AllorNone
        End With
    End Sub

    Private Function ValidateOrder(ByVal nCurrentStep As Integer, ByVal nCurrentCondition As Integer, ByVal nTotalSteps As Integer, ByRef sError As String) As Boolean Implements ITradePlanOrder.ValidateOrder
        ' Conditions without an order pass, whatever their order fields hold.
        If Not HasOrder Then Return True
        If mnOrderAction = IOrder.enuOrderAction.enuNoAction Then
            sError = modLocalize.TL("Step (%1), condition (%2) has no order action.", nCurrentStep + 1, nCurrentCondition + 1)
            Return False
        End If
        If mnOrderType = IOrder.enuOrderType.enuNoOrder Then
            sError = modLocalize.TL("Step (%1), condition (%2) has no order type.", nCurrentStep + 1, nCurrentCondition + 1)
            Return False
        End If
        ' Zero is allowed for both values. OrderDescription then shows no quantity.
        If mfQuantity < 0 OrElse mfQuantityPercent < 0 Then
            sError = modLocalize.TL("Step (%1), condition (%2) has a negative quantity.", nCurrentStep + 1, nCurrentCondition + 1)
            Return False
        End If
        ' A stop order fails only when both its offset unit is none and its offset is 0. Either
        ' one alone satisfies the check.
        If COrderUtils.IsStopOrder(mnOrderType) AndAlso mnStopOffsetUnit = IOrder.enuOffsetUnit.enuOffsetUnitNone AndAlso mdStopOffset = 0 Then
            sError = modLocalize.TL("Step (%1), condition (%2) needs a stop offset.", nCurrentStep + 1, nCurrentCondition + 1)
            Return False
        End If
        ' Limit orders follow the same rule as stop orders, using the limit unit and offset.
        If COrderUtils.IsLimitOrder(mnOrderType) AndAlso mnLimitOffsetUnit = IOrder.enuOffsetUnit.enuOffsetUnitNone AndAlso mdLimitOffset = 0 Then
            sError = modLocalize.TL("Step (%1), condition (%2) needs a limit offset.", nCurrentStep + 1, nCurrentCondition + 1)
            Return False
        End If
        Return True
    End Function
    Private Property ITradePlanOrder_OrderSubmitted() As Boolean Implements ITradePlanOrder.OrderSubmitted
        Get
            Return mbOrderSubmitted
        End Get
        Set(ByVal value As Boolean)
            mbOrderSubmitted = value
        End Set
    End Property
    ''' <summary>A condition whose order is filled is met (OrderChanged advances the step on it).</summary>
    Private Property ITradePlanOrder_OrderFilled() As Boolean Implements ITradePlanOrder.OrderFilled
        Get
            Return mbOrderFilled
        End Get
        Set(ByVal value As Boolean)
            ' Setting True also marks the condition satisfied and met. Setting False clears only
            ' the filled flag.
            mbOrderFilled = value
            If value Then
                mbSatisfied = True
                mbConditionMet = True
            End If
        End Set
    End Property
    Private Property ITradePlanOrder_OrderError() As Boolean Implements ITradePlanOrder.OrderError
        Get
            Return mbOrderError
        End Get
        Set(ByVal value As Boolean)
            mbOrderError = value
        End Set
    End Property
    Private Property ITradePlanOrder_OrderNumber() As String Implements ITradePlanOrder.OrderNumber
        Get
            Return msOrderNumber
        End Get
        Set(ByVal value As String)
            msOrderNumber = value
        End Set
    End Property
    Private Property ITradePlanOrder_OrderToken() As String Implements ITradePlanOrder.OrderToken
        Get
            Return msOrderToken
        End Get
        Set(ByVal value As String)
            msOrderToken = value
        End Set
    End Property
    Private Property ITradePlanOrder_OrderEvent() As IOrder.enuOrderEvent Implements ITradePlanOrder.OrderEvent
        Get
            Return mnOrderEvent
        End Get
        Set(ByVal value As IOrder.enuOrderEvent)
            mnOrderEvent = value
        End Set
    End Property
    Private Property ITradePlanOrder_OrderAction() As IOrder.enuOrderAction Implements ITradePlanOrder.OrderAction
        Get
            Return mnOrderAction
        End Get
        Set(ByVal value As IOrder.enuOrderAction)
            mnOrderAction = value
        End Set
    End Property
    Private Property ITradePlanOrder_OrderType() As IOrder.enuOrderType Implements ITradePlanOrder.OrderType
        Get
            Return mnOrderType
        End Get
        Set(ByVal value As IOrder.enuOrderType)
            mnOrderType = value
        End Set
    End Property
    Private Property ITradePlanOrder_OrderRoute() As String Implements ITradePlanOrder.OrderRoute
        Get
            Return msOrderRoute
        End Get
        Set(ByVal value As String)
            msOrderRoute = value
        End Set
    End Property
    Private Property ITradePlanOrder_OrderTIF() As IOrder.enuTimeInForce Implements ITradePlanOrder.OrderTIF
        Get
            Return mnOrderTIF
        End Get
        Set(ByVal value As IOrder.enuTimeInForce)
            mnOrderTIF = value
        End Set
    End Property
    Private Property ITradePlanOrder_Quantity() As Single Implements ITradePlanOrder.Quantity
        Get
            Return mfQuantity
        End Get
        Set(ByVal value As Single)
            mfQuantity = value
        End Set
    End Property
    Private Property ITradePlanOrder_QuantityPercent() As Single Implements ITradePlanOrder.QuantityPercent
        Get
            Return mfQuantityPercent
        End Get
        Set(ByVal value As Single)
            mfQuantityPercent = value
        End Set
    End Property
    Private Property ITradePlanOrder_ShowQuantity() As Integer Implements ITradePlanOrder.ShowQuantity
        Get
            Return mnShowQuantity
        End Get
        Set(ByVal value As Integer)
            mnShowQuantity = value
        End Set
    End Property
    Private Property ITradePlanOrder_StopOffsetDirection() As IOrder.enuOffsetDirection Implements ITradePlanOrder.StopOffsetDirection
        Get
            Return mnStopOffsetDirection
        End Get
        Set(ByVal value As IOrder.enuOffsetDirection)
            mnStopOffsetDirection = value
        End Set
    End Property
    Private Property ITradePlanOrder_StopOffsetUnit() As IOrder.enuOffsetUnit Implements ITradePlanOrder.StopOffsetUnit
        Get
            Return mnStopOffsetUnit
        End Get
        Set(ByVal value As IOrder.enuOffsetUnit)
            mnStopOffsetUnit = value
        End Set
    End Property
    Private Property ITradePlanOrder_LimitOffsetDirection() As IOrder.enuOffsetDirection Implements ITradePlanOrder.LimitOffsetDirection
        Get
            Return mnLimitOffsetDirection
        End Get
        Set(ByVal value As IOrder.enuOffsetDirection)
            mnLimitOffsetDirection = value
        End Set
    End Property
    Private Property ITradePlanOrder_LimitOffsetUnit() As IOrder.enuOffsetUnit Implements ITradePlanOrder.LimitOffsetUnit
        Get
            Return mnLimitOffsetUnit
        End Get
        Set(ByVal value As IOrder.enuOffsetUnit)
            mnLimitOffsetUnit = value
        End Set
    End Property
    Private Property ITradePlanOrder_TrailOffsetDirection() As IOrder.enuOffsetDirection Implements ITradePlanOrder.TrailOffsetDirection
        Get
            Return mnTrailOffsetDirection
        End Get
        Set(ByVal value As IOrder.enuOffsetDirection)
            mnTrailOffsetDirection = value
        End Set
    End Property
    Private Property ITradePlanOrder_TrailOffsetUnit() As IOrder.enuOffsetUnit Implements ITradePlanOrder.TrailOffsetUnit
        Get
            Return mnTrailOffsetUnit
        End Get
        Set(ByVal value As IOrder.enuOffsetUnit)
            mnTrailOffsetUnit = value
        End Set
    End Property
    Private Property ITradePlanOrder_DiscOffsetDirection() As IOrder.enuOffsetDirection Implements ITradePlanOrder.DiscOffsetDirection
        Get
            Return mnDiscOffsetDirection
        End Get
        Set(ByVal value As IOrder.enuOffsetDirection)
            mnDiscOffsetDirection = value
        End Set
    End Property
    Private Property ITradePlanOrder_DiscOffsetUnit() As IOrder.enuOffsetUnit Implements ITradePlanOrder.DiscOffsetUnit
        Get
            Return mnDiscOffsetUnit
        End Get
        Set(ByVal value As IOrder.enuOffsetUnit)
            mnDiscOffsetUnit = value
        End Set
    End Property
    Private Property ITradePlanOrder_StopOffset() As Double Implements ITradePlanOrder.StopOffset
        Get
            Return mdStopOffset
        End Get
        Set(ByVal value As Double)
            mdStopOffset = value
        End Set
    End Property
    Private Property ITradePlanOrder_TrailOffset() As Double Implements ITradePlanOrder.TrailOffset
        Get
            Return mdTrailOffset
        End Get
        Set(ByVal value As Double)
            mdTrailOffset = value
        End Set
    End Property
    Private Property ITradePlanOrder_DiscOffset() As Double Implements ITradePlanOrder.DiscOffset
        Get
            Return mdDiscOffset
        End Get
        Set(ByVal value As Double)
            mdDiscOffset = value
        End Set
    End Property
    Private Property ITradePlanOrder_LimitOffset() As Double Implements ITradePlanOrder.LimitOffset
        Get
            Return mdLimitOffset
        End Get
        Set(ByVal value As Double)
            mdLimitOffset = value
        End Set
    End Property
    Private Property ITradePlanOrder_ATRPeriods() As Integer Implements ITradePlanOrder.ATRPeriods
        Get
            Return mnATRPeriods
        End Get
        Set(ByVal value As Integer)
            mnATRPeriods = value
        End Set
    End Property
    Private Property ITradePlanOrder_DateSubmitted() As Date Implements ITradePlanOrder.DateSubmitted
        Get
            Return mdDateSubmitted
        End Get
        Set(ByVal value As Date)
            mdDateSubmitted = value
        End Set
    End Property
    Private Property ITradePlanOrder_DateExecuted() As Date Implements ITradePlanOrder.DateExecuted
        Get
            Return mdDateExecuted
        End Get
        Set(ByVal value As Date)
            mdDateExecuted = value
        End Set
    End Property
    Private Property ITradePlanOrder_SubmittedPrice() As Double Implements ITradePlanOrder.SubmittedPrice
        Get
            Return mdSubmittedPrice
        End Get
        Set(ByVal value As Double)
            mdSubmittedPrice = value
        End Set
    End Property
    Private Property ITradePlanOrder_ExecutedPrice() As Double Implements ITradePlanOrder.ExecutedPrice
        Get
            Return mdExecutedPrice
        End Get
        Set(ByVal value As Double)
            mdExecutedPrice = value
        End Set
    End Property
    Private Property ITradePlanOrder_TimeLimit() As Integer Implements ITradePlanOrder.TimeLimit
        Get
            Return mnTimeLimit
        End Get
        Set(ByVal value As Integer)
            mnTimeLimit = value
        End Set
    End Property
    Private Property ITradePlanOrder_Adjusting() As Boolean Implements ITradePlanOrder.Adjusting
        Get
            Return mbAdjusting
        End Get
        Set(ByVal value As Boolean)
            ' Stored only in the current layout. A record in the older layout leaves it unchanged.
            mbAdjusting = value
        End Set
    End Property
    Private Property ITradePlanOrder_AdjustedOffset() As Double Implements ITradePlanOrder.AdjustedOffset
        Get
            Return mdAdjustedOffset
        End Get
        Set(ByVal value As Double)
            mdAdjustedOffset = value
        End Set
    End Property
    Private Property ITradePlanOrder_ReplacePlaced() As Boolean Implements ITradePlanOrder.ReplacePlaced
        Get
            Return mbReplacePlaced
        End Get
        Set(ByVal value As Boolean)
            mbReplacePlaced = value
        End Set
    End Property
    Private Property ITradePlanOrder_TriggerAtTime() As Boolean Implements ITradePlanOrder.TriggerAtTime
        Get
            Return mbTriggerAtTime
        End Get
        Set(ByVal value As Boolean)
            ' Copied by CopyOrderDetails and stored only in the current layout, together with the
            ' trigger time.
            mbTriggerAtTime = value
        End Set
    End Property
    Private Property ITradePlanOrder_AllorNone() As Boolean Implements ITradePlanOrder.AllorNone
        Get
            Return mbAllorNone
        End Get
        Set(ByVal value As Boolean)
            mbAllorNone = value
        End Set
    End Property
    Private Property ITradePlanOrder_TriggerTime() As Date Implements ITradePlanOrder.TriggerTime
        Get
            Return mdTriggerTime
        End Get
        Set(ByVal value As Date)
            mdTriggerTime = value
        End Set
    End Property
#End Region

End Class
