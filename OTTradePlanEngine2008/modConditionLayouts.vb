Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>
''' The trade-condition layouts of earlier versions: the brokerage database's upgrade steps (OTBrokerageEngine2008 modDBUpdates) and the
''' prior-version plans of ITradePlanManager.TradePlanFromPriorBinary write and read conditions in them.
''' </summary>
Public Module modConditionLayouts

    ''' <summary>How an order's details were laid out: before 2006 PR5D without the time limit; from 2007 PR3I with the ATR periods and the limit and discretionary offsets' direction and unit.</summary>
    Public Enum enuOrderLayout
        NoTimeLimit
        WithTimeLimit
        WithATRAndOffsets
    End Enum

    ''' <summary>Where a condition's record ended: at its next step; from 2007 PR2C with its rule; from 2007 PR3I with the stop-always-active flag.</summary>
    Public Enum enuConditionTail
        NextStep
        VBARule
        StopAlwaysActive
    End Enum

    ''' <summary>
    ''' A condition in an earlier layout, as the reader of the step that consumes it reads it: the condition and virtual type,
    ''' (bInitialOrderLevel) the initial-order-level flag, the order's details when the type has an order, the stop when the
    ''' type has one, then the common tail. Readers up to 2006 PR5K and from 2007 PR3K take a stop with a stop virtual type;
    ''' those between (bStopWithoutVirtual) take it from a stop condition, or from an order-and-stop one without a virtual type.
    ''' </summary>
    Public Sub ConditionToBinary(ByVal oTradeCondition As AlbeTix.ITradeCondition, ByVal oWriter As IO.BinaryWriter, ByVal bInitialOrderLevel As Boolean, _
                                  ByVal nOrderLayout As enuOrderLayout, ByVal bEntryCalcOption As Boolean, ByVal nTail As enuConditionTail, ByVal bStopWithoutVirtual As Boolean)
        Dim nType As AlbeTix.ITradeCondition.enuConditionType = oTradeCondition.ConditionType
        Dim bHasStop As Boolean
        oWriter.Write(CShort(nType))
        oWriter.Write(CShort(oTradeCondition.VirtualType))
        If bInitialOrderLevel Then oWriter.Write(oTradeCondition.UseInitialOrderLevel)
        If nType = ITradeCondition.enuConditionType.enuOrder Or nType = ITradeCondition.enuConditionType.enuBoth Then
            OrderDetailsToBinary(CType(oTradeCondition, ITradePlanOrder), oWriter, nOrderLayout)
        End If
        If bStopWithoutVirtual Then
            bHasStop = nType = ITradeCondition.enuConditionType.enuVirtual Or _
                (nType = ITradeCondition.enuConditionType.enuBoth And oTradeCondition.VirtualType = ITradeCondition.enuVirtualType.enuNone)
        Else
            bHasStop = (nType = ITradeCondition.enuConditionType.enuVirtual Or nType = ITradeCondition.enuConditionType.enuBoth) AndAlso _
                oTradeCondition.VirtualType = ITradeCondition.enuVirtualType.enuStop
        End If
        If bHasStop Then StopToBinary(oTradeCondition.Stop, oWriter, bEntryCalcOption)
        oWriter.Write(oTradeCondition.CurrentLevel)
        oWriter.Write(oTradeCondition.DateSatisfied.ToOADate)
        oWriter.Write(oTradeCondition.DateModified.ToOADate)
        oWriter.Write(oTradeCondition.ConditionMet)
        oWriter.Write(oTradeCondition.Satisfied)
        oWriter.Write(oTradeCondition.NextStep)
        If nTail >= enuConditionTail.VBARule Then oWriter.Write(If(oTradeCondition.VBARule, ""))
        If nTail >= enuConditionTail.StopAlwaysActive Then oWriter.Write(oTradeCondition.StopAlwaysActive)
    End Sub

    ''' <summary>A condition's stop: its name and parameters (a length byte and the characters, the value), (bEntryCalcOption) its entry calculation, its close price and unit.</summary>
    Private Sub StopToBinary(ByVal oStop As AlbeTix.CStopBase, ByVal oWriter As IO.BinaryWriter, ByVal bEntryCalcOption As Boolean)
        Dim nParams As Integer = If(oStop Is Nothing, 0, oStop.NumParameters)
        NameToBinary(If(oStop Is Nothing, "", oStop.Name), oWriter)
        oWriter.Write(nParams)
        For nIndex As Integer = 0 To nParams - 1
            NameToBinary(oStop.ParameterName(nIndex), oWriter)
            oWriter.Write(CSng(oStop.ParameterValue(nIndex)))
        Next
        If bEntryCalcOption Then oWriter.Write(If(oStop Is Nothing, 0I, CInt(oStop.EntryCalcOption)))
        oWriter.Write(oStop IsNot Nothing AndAlso oStop.UseClosePrice)
        oWriter.Write(If(oStop Is Nothing, 0S, CShort(oStop.Unit)))
    End Sub

    Private Sub NameToBinary(ByVal sName As String, ByVal oWriter As IO.BinaryWriter)
        If sName Is Nothing Then sName = ""
        If sName.Length > 255 Then sName = sName.Substring(0, 255)
        oWriter.Write(CByte(sName.Length))
        oWriter.Write(sName.ToCharArray)
    End Sub

    ''' <summary>An order's details in the given layout (the two unused doubles, and from 2007 PR3I the four unused shorts, as zero).</summary>
    Private Sub OrderDetailsToBinary(ByVal oOrder As AlbeTix.ITradePlanOrder, ByVal oWriter As IO.BinaryWriter, ByVal nLayout As enuOrderLayout)
        OrderStateToBinary(oOrder, oWriter)
        oWriter.Write(CShort(oOrder.OrderEvent))
        oWriter.Write(CShort(oOrder.OrderAction))
        oWriter.Write(CShort(oOrder.OrderType))
        oWriter.Write(CShort(oOrder.OrderTIF))
        If nLayout = enuOrderLayout.WithATRAndOffsets Then oWriter.Write(oOrder.ATRPeriods)
        If nLayout <> enuOrderLayout.NoTimeLimit Then oWriter.Write(oOrder.TimeLimit)
        oWriter.Write(oOrder.Quantity)
        oWriter.Write(oOrder.QuantityPercent)
        oWriter.Write(oOrder.ShowQuantity)
        oWriter.Write(oOrder.LimitOffset)
        oWriter.Write(oOrder.DiscOffset)
        oWriter.Write(oOrder.StopOffset)
        oWriter.Write(oOrder.TrailOffset)
        oWriter.Write(0.0R)
        oWriter.Write(0.0R)
        oWriter.Write(CShort(oOrder.StopOffsetDirection))
        oWriter.Write(CShort(oOrder.StopOffsetUnit))
        If nLayout = enuOrderLayout.WithATRAndOffsets Then
            oWriter.Write(CShort(oOrder.LimitOffsetDirection))
            oWriter.Write(CShort(oOrder.LimitOffsetUnit))
            For nUnused As Integer = 1 To 4
                oWriter.Write(0S)
            Next
            oWriter.Write(CShort(oOrder.DiscOffsetDirection))
            oWriter.Write(CShort(oOrder.DiscOffsetUnit))
        End If
        OrderFillToBinary(oOrder, oWriter)
    End Sub

    ''' <summary>An order's submitted, filled and error flags, then its route, token and number.</summary>
    Private Sub OrderStateToBinary(ByVal oOrder As AlbeTix.ITradePlanOrder, ByVal oWriter As IO.BinaryWriter)
        oWriter.Write(oOrder.OrderSubmitted)
        oWriter.Write(oOrder.OrderFilled)
        oWriter.Write(oOrder.OrderError)
        OTBrokerageUtility2008.CBinaryUtils.StringToBinary(oOrder.OrderRoute, oWriter)
        OTBrokerageUtility2008.CBinaryUtils.StringToBinary(oOrder.OrderToken, oWriter)
        OTBrokerageUtility2008.CBinaryUtils.StringToBinary(oOrder.OrderNumber, oWriter)
    End Sub

    ''' <summary>An order's submission and execution dates and prices.</summary>
    Private Sub OrderFillToBinary(ByVal oOrder As AlbeTix.ITradePlanOrder, ByVal oWriter As IO.BinaryWriter)
        oWriter.Write(oOrder.DateSubmitted.ToOADate)
        oWriter.Write(oOrder.DateExecuted.ToOADate)
        oWriter.Write(oOrder.SubmittedPrice)
        oWriter.Write(oOrder.ExecutedPrice)
    End Sub
    ''' <summary>Reads a condition that ConditionToBinary wrote with the same layout arguments. A stop that is no longer installed is dropped: what is left is the order, or nothing.</summary>
    Public Sub ConditionFromBinary(ByVal oTradeCondition As ITradeCondition, ByVal oReader As IO.BinaryReader, ByVal oOTUtility As IOTUtility, ByVal bInitialOrderLevel As Boolean, _
                                   ByVal nOrderLayout As enuOrderLayout, ByVal bEntryCalcOption As Boolean, ByVal nTail As enuConditionTail, ByVal bStopWithoutVirtual As Boolean)
        Dim nType As ITradeCondition.enuConditionType = CType(oReader.ReadInt16, ITradeCondition.enuConditionType)
        oTradeCondition.ConditionType = nType
        oTradeCondition.VirtualType = CType(oReader.ReadInt16, ITradeCondition.enuVirtualType)
        If bInitialOrderLevel Then oTradeCondition.UseInitialOrderLevel = oReader.ReadBoolean
        If nType = ITradeCondition.enuConditionType.enuOrder Or nType = ITradeCondition.enuConditionType.enuBoth Then
            OrderDetailsFromBinary(CType(oTradeCondition, ITradePlanOrder), oReader, nOrderLayout)
        End If
        If HasStop(nType, oTradeCondition.VirtualType, bStopWithoutVirtual) Then
            Dim sName As String = NameFromBinary(oReader)
            Dim nParams As Integer = oReader.ReadInt32
            Dim colStops As SortedList = If(oOTUtility Is Nothing, Nothing, oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.StopBases))
            Dim oStop As CStopBase = Nothing
            If colStops IsNot Nothing AndAlso colStops.ContainsKey(sName) Then oStop = oOTUtility.CreateStop(CStr(colStops.Item(sName)))
            If oStop IsNot Nothing AndAlso Not oStop.Compiled Then oStop = Nothing
            For nIndex As Integer = 0 To nParams - 1
                Dim sParameter As String = NameFromBinary(oReader)
                Dim fValue As Single = oReader.ReadSingle
                If oStop IsNot Nothing AndAlso StrComp(sParameter, oStop.ParameterName(nIndex), CompareMethod.Text) = 0 Then oStop.ParameterValue(nIndex) = fValue
            Next
            Dim nEntryCalc As Integer = If(bEntryCalcOption, oReader.ReadInt32, 0)
            Dim bClose As Boolean = oReader.ReadBoolean
            Dim nUnit As Short = oReader.ReadInt16
            If oStop IsNot Nothing Then
                If bEntryCalcOption Then oStop.EntryCalcOption = CType(nEntryCalc, INSStops.enuEntryCalcOptions)
                oStop.UseClosePrice = bClose
                oStop.Unit = CType(nUnit, enuPriceUnit)
            Else
                oTradeCondition.ConditionType = If(nType = ITradeCondition.enuConditionType.enuBoth, ITradeCondition.enuConditionType.enuOrder, ITradeCondition.enuConditionType.enuUndefined)
            End If
            oTradeCondition.Stop = oStop
        End If
        oTradeCondition.CurrentLevel = oReader.ReadDouble
        oTradeCondition.DateSatisfied = Date.FromOADate(oReader.ReadDouble)
        oTradeCondition.DateModified = Date.FromOADate(oReader.ReadDouble)
        oTradeCondition.ConditionMet = oReader.ReadBoolean
        oTradeCondition.Satisfied = oReader.ReadBoolean
        oTradeCondition.NextStep = oReader.ReadInt32
        If nTail >= enuConditionTail.VBARule Then oTradeCondition.VBARule = oReader.ReadString
        If nTail >= enuConditionTail.StopAlwaysActive Then oTradeCondition.StopAlwaysActive = oReader.ReadBoolean
    End Sub

    Private Function HasStop(ByVal nType As ITradeCondition.enuConditionType, ByVal nVirtualType As ITradeCondition.enuVirtualType, ByVal bStopWithoutVirtual As Boolean) As Boolean
        If bStopWithoutVirtual Then
            Return nType = ITradeCondition.enuConditionType.enuVirtual Or _
                (nType = ITradeCondition.enuConditionType.enuBoth And nVirtualType = ITradeCondition.enuVirtualType.enuNone)
        End If
        Return (nType = ITradeCondition.enuConditionType.enuVirtual Or nType = ITradeCondition.enuConditionType.enuBoth) AndAlso _
            nVirtualType = ITradeCondition.enuVirtualType.enuStop
    End Function

    Private Function NameFromBinary(ByVal oReader As IO.BinaryReader) As String
        Dim nLen As Integer = oReader.ReadByte
        Return New String(oReader.ReadChars(nLen))
    End Function

    ''' <summary>An order's details as OrderDetailsToBinary wrote them; the old "Nirvana" route is the default route now.</summary>
    Private Sub OrderDetailsFromBinary(ByVal oOrder As ITradePlanOrder, ByVal oReader As IO.BinaryReader, ByVal nLayout As enuOrderLayout)
        oOrder.OrderSubmitted = oReader.ReadBoolean
        oOrder.OrderFilled = oReader.ReadBoolean
        oOrder.OrderError = oReader.ReadBoolean
        oOrder.OrderRoute = OTBrokerageUtility2008.CBinaryUtils.StringFromBinary(oReader)
        oOrder.OrderToken = OTBrokerageUtility2008.CBinaryUtils.StringFromBinary(oReader)
        oOrder.OrderNumber = OTBrokerageUtility2008.CBinaryUtils.StringFromBinary(oReader)
        oOrder.OrderEvent = CType(oReader.ReadInt16, IOrder.enuOrderEvent)
        oOrder.OrderAction = CType(oReader.ReadInt16, IOrder.enuOrderAction)
        oOrder.OrderType = CType(oReader.ReadInt16, IOrder.enuOrderType)
        oOrder.OrderTIF = CType(oReader.ReadInt16, IOrder.enuTimeInForce)
        If nLayout = enuOrderLayout.WithATRAndOffsets Then oOrder.ATRPeriods = oReader.ReadInt32
        If nLayout <> enuOrderLayout.NoTimeLimit Then oOrder.TimeLimit = oReader.ReadInt32
        oOrder.Quantity = oReader.ReadSingle
        oOrder.QuantityPercent = oReader.ReadSingle
        oOrder.ShowQuantity = oReader.ReadInt32
        oOrder.LimitOffset = oReader.ReadDouble
        oOrder.DiscOffset = oReader.ReadDouble
        oOrder.StopOffset = oReader.ReadDouble
        oOrder.TrailOffset = oReader.ReadDouble
        oReader.ReadDouble()
        oReader.ReadDouble()
        oOrder.StopOffsetDirection = CType(oReader.ReadInt16, IOrder.enuOffsetDirection)
        oOrder.StopOffsetUnit = CType(oReader.ReadInt16, IOrder.enuOffsetUnit)
        If nLayout = enuOrderLayout.WithATRAndOffsets Then
            oOrder.LimitOffsetDirection = CType(oReader.ReadInt16, IOrder.enuOffsetDirection)
            oOrder.LimitOffsetUnit = CType(oReader.ReadInt16, IOrder.enuOffsetUnit)
            For nUnused As Integer = 1 To 4
                oReader.ReadInt16()
            Next
            oOrder.DiscOffsetDirection = CType(oReader.ReadInt16, IOrder.enuOffsetDirection)
            oOrder.DiscOffsetUnit = CType(oReader.ReadInt16, IOrder.enuOffsetUnit)
        Else
            oOrder.LimitOffsetDirection = oOrder.StopOffsetDirection
            oOrder.LimitOffsetUnit = oOrder.StopOffsetUnit
        End If
        oOrder.DateSubmitted = Date.FromOADate(oReader.ReadDouble)
        oOrder.DateExecuted = Date.FromOADate(oReader.ReadDouble)
        oOrder.SubmittedPrice = oReader.ReadDouble
        oOrder.ExecutedPrice = oReader.ReadDouble
        If StrComp(oOrder.OrderRoute, "Nirvana", CompareMethod.Text) = 0 Then oOrder.OrderRoute = "Default"
    End Sub

End Module
