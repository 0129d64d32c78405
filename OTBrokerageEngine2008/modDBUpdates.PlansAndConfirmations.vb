' Database upgrade steps for the 2007 PR2C and PR3 releases: binary readers and writers for trade
' plans, their steps, conditions and order details, plus table renames, new tables, a new column
' and version stamps. A plan conversion opens every TradePlans row and decodes the TradePlanData
' field. The reader goes plan first, then each step, then each condition with its order block or
' stop block. The plan is then written back through the writer of the same release, whose layout
' differs from that reader's. The readers all share one BinaryReader and must consume exactly the
' fields the stream holds, in order, so parts they cannot use are still read and thrown away. Each
' UpdateTo step sets the target version, does its work, then stamps the [Version] table.
Option Strict Off
Option Explicit On

Imports System.IO

Imports AlbeTix
Imports OTUtility2008
Imports OTBrokerageUtility2008
Imports OTReportingEngine2008
Imports OTTradePlanEngine2008
Imports OTInteractiveBrokers2008
Imports MelneRex
Imports OTMBTrading2008

Partial Module modDBUpdates

    '================================================================================
    ' Trade Plans
    '================================================================================

    '
    ' Read the essentials of the trade plan from the binary stream
    '
    Private Sub TradePlanFromBinary2007PR2C(ByVal sAccountName As String, _
                                            ByVal sSymbol As String, _
                                            ByVal sCountry As String, _
                                            ByVal sExchange As String, _
                                            ByVal nSymbolType As enuSymbolType, _
                                            ByVal nPeriodicity As enuPeriodicity, _
                                            ByVal nCompression As Short, _
                                            ByVal oOTUtility As IOTUtility, _
                                            ByVal oReader As BinaryReader, _
                                            ByRef oTradePlan As ITradePlan)
        Dim nNumSteps As Integer
        Dim nStep As Integer
        Dim oTradeStep As ITradeStep

        ' The identifying fields come from the caller's database row, not the stream, which starts
        ' with the base string. Stream order in this layout: base string, Active, CurrentStep,
        ' PreviousStep, InitialQuantity as Single, an Int32 step count, then the steps; there are
        ' no plan-level Started/Completed flags or dates.
        oTradePlan.AccountName = sAccountName
        oTradePlan.Symbol = sSymbol
        oTradePlan.Country = sCountry
        oTradePlan.Exchange = sExchange
        oTradePlan.SymbolType = nSymbolType
        oTradePlan.Periodicity = nPeriodicity
        oTradePlan.Compression = nCompression

        oTradePlan.TradePlanBase = oReader.ReadString
        oTradePlan.Active = oReader.ReadBoolean
        oTradePlan.CurrentStep = oReader.ReadInt32
        oTradePlan.PreviousStep = oReader.ReadInt32
        oTradePlan.InitialQuantity = oReader.ReadSingle

        ' A count of zero or less gives no iterations and leaves the plan without steps. Each
        ' step, conditions included, is read completely before the next begins, since the stream
        ' is sequential.
        nNumSteps = oReader.ReadInt32
        For nStep = 0 To nNumSteps - 1
            ' A fresh CTradeStep for each entry; the step reader fills it in place before it is
            ' added.
            oTradeStep = New CTradeStep
            TradeStepFromBinary2007PR2C(oReader, oOTUtility, oTradeStep)
            oTradePlan.AddTradeStep(oTradeStep)
        Next

    End Sub

    '
    ' Save the essentials of the trade plan to the binary stream
    '
    Private Sub TradePlanToBinary2007PR2C(ByRef oTradePlan As ITradePlan, _
                                            ByVal oField As dao.Field)
        Dim nStep As Integer
        Dim oTradeStep As ITradeStep
        Dim oStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oStream)

        ' Writes the layout that TradePlanFromBinary2007PR3A reads: the PR2C fields with
        ' plan-level Started, Completed, StartDate and CompletedDate inserted after Active.
        oWriter.Write(oTradePlan.TradePlanBase)
        oWriter.Write(oTradePlan.Active)
        ' Started is always written True and Completed False, since the PR2C data read earlier
        ' carried neither.
        oWriter.Write(True)
        oWriter.Write(False)
        ' The plan start date is taken from the first step, so the plan must have a step at index
        ' 0. The completed date is fixed at 1970-01-01, whose OLE Automation value is 25569.0.
        oWriter.Write(oTradePlan.Steps(0).StartDate.ToOADate)
        oWriter.Write(New DateTime(1970, 1, 1).ToOADate)
        oWriter.Write(oTradePlan.CurrentStep)
        oWriter.Write(oTradePlan.PreviousStep)
        oWriter.Write(oTradePlan.InitialQuantity)
        ' The count precedes the steps so the reader knows how many to loop over; it comes from
        ' NumSteps while the loop walks Steps, so the two must agree.
        oWriter.Write(oTradePlan.NumSteps)

        For Each oTradeStep In oTradePlan.Steps
            TradeStepToBinary2007PR2C(oTradeStep, oWriter)
        Next

        ' The buffer goes into the DAO field before the writer is closed, because closing a
        ' BinaryWriter also closes its MemoryStream.
        CDBUtils.AppendBinaryData(oStream, oField)
        oWriter.Close()

    End Sub

    Private Sub TradeStepFromBinary2007PR2C(ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeStep As ITradeStep)
        Dim nNumConditions As Integer
        Dim nCondition As Integer
        Dim oCondition As ITradeCondition

        ' Step layout: QuantityPercent as Single, IsLong, Started and Completed as Booleans, start
        ' and completed dates as OLE Automation Doubles, then an Int32 condition count and that
        ' many conditions.
        oTradeStep.QuantityPercent = oReader.ReadSingle
        oTradeStep.IsLong = oReader.ReadBoolean
        oTradeStep.Started = oReader.ReadBoolean
        oTradeStep.Completed = oReader.ReadBoolean
        oTradeStep.StartDate = DateTime.FromOADate(oReader.ReadDouble)
        oTradeStep.CompletedDate = DateTime.FromOADate(oReader.ReadDouble)

        ' Every condition is added, including ones the condition reader downgraded to ctNone; the
        ' step writer skips those, so they vanish on the next save.
        nNumConditions = oReader.ReadInt32
        For nCondition = 0 To nNumConditions - 1
            oCondition = New CTradeCondition
            TradeConditionFromBinary2007PR2C(oReader, oOTUtility, oCondition)
            oTradeStep.AddCondition(oCondition)
        Next

    End Sub

    Friend Sub TradeStepToBinary2007PR2C(ByVal oTradeStep As ITradeStep, ByVal oWriter As BinaryWriter)
        Dim oCondition As ITradeCondition

        ' Mirrors the step reader field for field; both must change together or the stream
        ' misaligns.
        oWriter.Write(oTradeStep.QuantityPercent)
        oWriter.Write(oTradeStep.IsLong)
        oWriter.Write(oTradeStep.Started)
        oWriter.Write(oTradeStep.Completed)
        oWriter.Write(oTradeStep.StartDate.ToOADate)
        oWriter.Write(oTradeStep.CompletedDate.ToOADate)

        ' The reader loops exactly this many times, so the value must equal the number of
        ' conditions the loop below writes, which is those not of type ctNone. Example: types
        ' ctStopCriteriaMet, ctNone and ctOrderSatisfied give two written conditions, so the count
        ' must be 2.
        oWriter.Write(WrittenConditionCount(oTradeStep))
        For Each oCondition In oTradeStep.Conditions
            ' ctNone conditions are left out, so a stop condition whose stop could not be rebuilt
            ' drops out of the plan here.
            If oCondition.ConditionType <> ITradeCondition.enuConditionType.ctNone Then
                TradeConditionToBinary2007PR2C(oCondition, oWriter)
            End If
        Next

    End Sub

    Private Sub TradeConditionFromBinary2007PR2C(ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeCondition As ITradeCondition)
        Dim oCollection As SortedList
        Dim nConditionType As Short
        Dim nStringLen As Integer
        Dim sStopName As String
        Dim nNumParameters As Integer
        Dim nParameter As Integer
        Dim sParameterName As String
        Dim nParameterValue As Single

        ' Stop names known to the utility object, used below to rebuild a condition's stop by
        ' name; fetched anew for each condition.
        oCollection = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.sdkStops)

        ' Both type fields are stored as Int16 and cast to their enums with no range check.
        oTradeCondition.ConditionType = CType(oReader.ReadInt16, ITradeCondition.enuConditionType)
        oTradeCondition.VirtualType = CType(oReader.ReadInt16, ITradeCondition.enuVirtualType)

        ' Both order-bearing types have an order block right after the type fields; the condition
        ' itself is passed as the order object to fill.
        If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderSatisfied Or _
            oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderSatisfiedStopCriteriaMet Then
            OrderDetailsFromBinary2007PR2C(oReader, oTradeCondition)
        End If

        ' A stop block follows for plain stop conditions, and for combined order-and-stop
        ' conditions only when the virtual type is vtNone; a combined condition with another
        ' virtual type has no stop block in the stream.
        If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ctStopCriteriaMet Or _
            (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderSatisfiedStopCriteriaMet And _
             oTradeCondition.VirtualType = ITradeCondition.enuVirtualType.vtNone) Then

            ' The name is a length byte followed by that many characters, so at most 255
            ' characters can be read.
            nStringLen = oReader.ReadByte               ' Read the length of the string
            sStopName = New String(oReader.ReadChars(nStringLen))    ' Read the string

            nNumParameters = oReader.ReadInt32      ' Read the number of parameters

            ' The stop is rebuilt only when the name is a key in the stop collection; the value
            ' stored under that key is what CreateStop receives.
            If oCollection.ContainsKey(sStopName) Then
                oTradeCondition.Stop = oOTUtility.CreateStop(CType(oCollection.Item(sStopName), String))
            End If

            ' Stored values are applied only to a stop that exists and reports Compiled; otherwise
            ' the Else branch skips the same bytes.
            If Not oTradeCondition.Stop Is Nothing AndAlso oTradeCondition.Stop.Compiled Then
                For nParameter = 0 To nNumParameters - 1
                    nStringLen = oReader.ReadByte               ' Read the length of the string
                    sParameterName = New String(oReader.ReadChars(nStringLen))    ' Read the string
                    nParameterValue = oReader.ReadSingle    ' Read the value

                    ' Parameters match by position: a value is applied only when the stored name
                    ' equals, ignoring case, the stop's name at the same index. Example: stored
                    ' (length, 10) and (Factor, 2.5) against stop parameters Length and Mult sets
                    ' index 0 to 10 and leaves index 1 as it was.
                    If StrComp(sParameterName, oTradeCondition.Stop.ParameterName(nParameter), CompareMethod.Text) = 0 Then
                        oTradeCondition.Stop.ParameterValue(nParameter) = nParameterValue
                    End If
                Next

                ' Two stop fields follow the parameter list and are read only in this branch or
                ' skipped in the Else.
                oTradeCondition.Stop.UseClosePrice = oReader.ReadBoolean
                oTradeCondition.Stop.Unit = CType(oReader.ReadInt16, enuPriceUnit)
            Else
                ' With no usable stop the condition is downgraded: a combined order-and-stop
                ' condition keeps its order as ctOrderSatisfied, while a plain stop condition
                ' becomes ctNone.
                oTradeCondition.Stop = Nothing
                If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderSatisfiedStopCriteriaMet Then
                    oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderSatisfied
                Else
                    oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ctNone
                End If

                ' Read past all of the parameters
                For nParameter = 0 To nNumParameters - 1
                    ' The values are discarded but must still be consumed, or every later field of
                    ' this condition and of all following conditions and steps would be read from
                    ' the wrong offset.
                    nStringLen = oReader.ReadByte               ' Read the length of the string
                    sParameterName = New String(oReader.ReadChars(nStringLen))    ' Read the string
                    nParameterValue = oReader.ReadSingle    ' Read the value
                Next

                ' Read past the extra data
                oReader.ReadBoolean()
                oReader.ReadInt16()
            End If

        End If

        ' Tail present for every condition type: CurrentLevel, satisfied and modified dates,
        ' ConditionMet, Satisfied, the Int32 index of the next step and the rule text as a
        ' length-prefixed string.
        oTradeCondition.CurrentLevel = oReader.ReadDouble
        oTradeCondition.DateSatisfied = DateTime.FromOADate(oReader.ReadDouble)
        oTradeCondition.DateModified = DateTime.FromOADate(oReader.ReadDouble)
        oTradeCondition.ConditionMet = oReader.ReadBoolean
        oTradeCondition.Satisfied = oReader.ReadBoolean
        oTradeCondition.NextStep = oReader.ReadInt32
        oTradeCondition.VBARule = oReader.ReadString

    End Sub
    Public Sub OrderDetailsFromBinary2007PR2C(ByVal oBin As BinaryReader, ByRef oTradePlanOrder As ITradePlanOrder)

        ' Read order: three flags, then route, token and broker order number via
        ' CBinaryUtils.StringFromBinary, four Int16 enums, TimeLimit Int32, Quantity and
        ' QuantityPercent Singles, ShowQuantity Int32, six Doubles, two more Int16 enums, two
        ' dates and two prices.
        oTradePlanOrder.OrderSubmitted = oBin.ReadBoolean ' Read the OrderSubmitted flag
        oTradePlanOrder.OrderFilled = oBin.ReadBoolean ' Read the OrderFilled flag
        oTradePlanOrder.OrderError = oBin.ReadBoolean ' Read the OrderError flag
        oTradePlanOrder.OrderRoute = CBinaryUtils.StringFromBinary(oBin) ' Read the Order route
        oTradePlanOrder.OrderToken = CBinaryUtils.StringFromBinary(oBin) ' Read the Order token
        oTradePlanOrder.OrderNumber = CBinaryUtils.StringFromBinary(oBin) ' Read the broker Order number
        oTradePlanOrder.OrderEvent = CType(oBin.ReadInt16, IOrder.enuOrderEvent)
        oTradePlanOrder.OrderAction = CType(oBin.ReadInt16, IOrder.enuOrderAction)
        oTradePlanOrder.OrderType = CType(oBin.ReadInt16, IOrder.enuOrderType)
        oTradePlanOrder.OrderTIF = CType(oBin.ReadInt16, IOrder.enuTimeInForce)
        oTradePlanOrder.TimeLimit = oBin.ReadInt32
        oTradePlanOrder.Quantity = oBin.ReadSingle
        oTradePlanOrder.QuantityPercent = oBin.ReadSingle
        oTradePlanOrder.ShowQuantity = oBin.ReadInt32
        oTradePlanOrder.LimitOffset = oBin.ReadDouble
        oTradePlanOrder.DiscOffset = oBin.ReadDouble
        oTradePlanOrder.StopOffset = oBin.ReadDouble
        oTradePlanOrder.TrailOffset = oBin.ReadDouble
        ' These two Doubles have no target property; they are read only so the fields after them
        ' stay aligned.
        oBin.ReadDouble()
        oBin.ReadDouble()
        oTradePlanOrder.StopOffsetDirection = CType(oBin.ReadInt16, IOrder.enuOffsetDirection)
        oTradePlanOrder.StopOffsetUnit = CType(oBin.ReadInt16, IOrder.enuOffsetUnit)
        oTradePlanOrder.DateSubmitted = DateTime.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.DateExecuted = DateTime.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.SubmittedPrice = oBin.ReadDouble
        oTradePlanOrder.ExecutedPrice = oBin.ReadDouble

        ' Once the whole block is read, a route matching this one literal name, ignoring case, is
        ' renamed to Default; any other route is kept as stored.
        If StrComp(oTradePlanOrder.OrderRoute, "Nirvana", CompareMethod.Text) = 0 Then
            oTradePlanOrder.OrderRoute = "Default"
        End If

    End Sub

    '================================================================================
    ' 2007 PR3
    '================================================================================

    Private Sub UpdateTo2007PR3A(ByVal oDatabase As dao.Database, ByVal oOTUtility As IOTUtility, ByRef sVersion As String)

        ' The version is set through ByRef before the work; the database row is stamped only after
        ' the plans are converted, so an error during conversion leaves the stored version as it
        ' was.
        sVersion = "2007 PR3A"

        UpdateActivePlans2007PR3A(oDatabase, oOTUtility)
        ' The UPDATE has no WHERE clause, so every row of [Version] gets the new number.
        oDatabase.Execute("Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'")
        goProcess.ProcessMajor = ""

    End Sub

    Private Sub UpdateActivePlans2007PR3A(ByVal oDatabase As dao.Database, ByVal oOTUtility As IOTUtility)
        Dim oPlanIDs As New SortedList
        Dim sKey As String
        Dim oTradePlan As ITradePlan
        Dim sAccount As String
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String
        Dim nSymbolType As enuSymbolType
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Short
        Dim oData As BinaryReader
        Dim oRS As dao.Recordset

        ' Every row of TradePlans is processed, active or not. A dynaset is opened because rows
        ' are edited in place.
        oRS = oDatabase.OpenRecordset("Select * From [TradePlans]", dao.RecordsetTypeEnum.dbOpenDynaset)
        While Not oRS.EOF
            sAccount = CStr(oRS.Fields("AccountName").Value)
            sSymbol = CStr(oRS.Fields("Symbol").Value)
            sCountry = CStr(oRS.Fields("Country").Value)
            sExchange = CStr(oRS.Fields("Exchange").Value)
            nSymbolType = CType(oRS.Fields("SymbolType").Value, enuSymbolType)
            nPeriodicity = CType(oRS.Fields("Periodicity").Value, enuPeriodicity)
            nCompression = CType(oRS.Fields("Compression").Value, Short)
            ' Rows whose TradePlanData gives no reader are skipped and left unchanged.
            oData = CDBUtils.ReadBinaryData(oRS.Fields("TradePlanData"))
            If Not oData Is Nothing Then
                oTradePlan = New CTradePlan
                ' The key columns from this row are passed in because the stream itself does not
                ' contain them.
                TradePlanFromBinary2007PR3A(sAccount, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oOTUtility, oData, oTradePlan)
                ' Decoding finishes and the reader is closed before Edit, so the old value is
                ' fully consumed before the same field is rewritten.
                oData.Close()
                oRS.Edit()
                ' Edit, rewrite and Update must come in that order for DAO to save the new field
                ' value; the key columns are not touched.
                TradePlanToBinary2007PR3A(oTradePlan, oRS.Fields("TradePlanData"))
                oRS.Update()
            End If
            ' MoveNext runs for skipped rows too, so a row without data cannot stall the loop.
            oRS.MoveNext()
        End While
        oRS.Close()

    End Sub


    '
    ' Revised trade plan data format
    '

    ' Read the essentials of the trade plan from the binary stream
    Private Sub TradePlanFromBinary2007PR3A(ByVal sAccountName As String, _
                                    ByVal sSymbol As String, _
                                    ByVal sCountry As String, _
                                    ByVal sExchange As String, _
                                    ByVal nSymbolType As enuSymbolType, _
                                    ByVal nPeriodicity As enuPeriodicity, _
                                    ByVal nCompression As Short, _
                                    ByVal oOTUtility As IOTUtility, _
                                    ByVal oReader As BinaryReader, _
                                    ByRef oTradePlan As ITradePlan)
        Dim nNumSteps As Integer
        Dim nStep As Integer
        Dim oTradeStep As ITradeStep

        ' Same as the PR2C plan reader except that plan-level Started, Completed, StartDate and
        ' CompletedDate come between Active and CurrentStep; this is the layout
        ' TradePlanToBinary2007PR2C writes.
        oTradePlan.AccountName = sAccountName
        oTradePlan.Symbol = sSymbol
        oTradePlan.Country = sCountry
        oTradePlan.Exchange = sExchange
        oTradePlan.SymbolType = nSymbolType
        oTradePlan.Periodicity = nPeriodicity
        oTradePlan.Compression = nCompression

        oTradePlan.TradePlanBase = oReader.ReadString
        oTradePlan.Active = oReader.ReadBoolean
        oTradePlan.Started = oReader.ReadBoolean
        oTradePlan.Completed = oReader.ReadBoolean
        ' Both dates are stored as OLE Automation Doubles.
        oTradePlan.StartDate = System.DateTime.FromOADate(oReader.ReadDouble)
        oTradePlan.CompletedDate = System.DateTime.FromOADate(oReader.ReadDouble)
        oTradePlan.CurrentStep = oReader.ReadInt32
        oTradePlan.PreviousStep = oReader.ReadInt32
        oTradePlan.InitialQuantity = oReader.ReadSingle

        ' The steps use the PR3A step reader, whose layout is the same as the PR2C one.
        nNumSteps = oReader.ReadInt32
        For nStep = 0 To nNumSteps - 1
            oTradeStep = New CTradeStep
            TradeStepFromBinary2007PR3A(oReader, oOTUtility, oTradeStep)
            oTradePlan.AddTradeStep(oTradeStep)
        Next

    End Sub

    ' Save the essentials of the trade plan to the binary stream
    Private Sub TradePlanToBinary2007PR3A(ByRef oTradePlan As ITradePlan, _
                                          ByVal oField As dao.Field)
        Dim nStep As Integer
        Dim oTradeStep As ITradeStep
        Dim oStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oStream)

        ' Same as TradePlanToBinary2007PR2C except for one extra value after InitialQuantity, so
        ' its output is one Double longer than what TradePlanFromBinary2007PR3A reads.
        oWriter.Write(oTradePlan.TradePlanBase)
        oWriter.Write(oTradePlan.Active)
        ' As in the PR2C writer, Started is forced True and Completed False; the start date comes
        ' from step 0 and the completed date is fixed at 1970-01-01 instead of the plan fields
        ' just read.
        oWriter.Write(True)
        oWriter.Write(False)
        oWriter.Write(oTradePlan.Steps(0).StartDate.ToOADate)
        oWriter.Write(New DateTime(1970, 1, 1).ToOADate)
        oWriter.Write(oTradePlan.CurrentStep)
        oWriter.Write(oTradePlan.PreviousStep)
        oWriter.Write(oTradePlan.InitialQuantity)
        ' The literal 0.0 is a Double in Visual Basic, so eight zero bytes are written here, not a
        ' four-byte Single.
        oWriter.Write(0.0)
        oWriter.Write(oTradePlan.NumSteps)

        For Each oTradeStep In oTradePlan.Steps
            TradeStepToBinary2007PR3A(oTradeStep, oWriter)
        Next

        ' Appended before Close for the same reason as in the PR2C writer: closing the writer
        ' closes the stream.
        CDBUtils.AppendBinaryData(oStream, oField)
        oWriter.Close()

    End Sub

    Private Sub TradeStepFromBinary2007PR3A(ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeStep As ITradeStep)
        Dim nNumConditions As Integer
        Dim nCondition As Integer
        Dim oCondition As ITradeCondition

        ' Step layout is the same as in TradeStepFromBinary2007PR2C.
        oTradeStep.QuantityPercent = oReader.ReadSingle
        oTradeStep.IsLong = oReader.ReadBoolean
        oTradeStep.Started = oReader.ReadBoolean
        oTradeStep.Completed = oReader.ReadBoolean
        oTradeStep.StartDate = DateTime.FromOADate(oReader.ReadDouble)
        oTradeStep.CompletedDate = DateTime.FromOADate(oReader.ReadDouble)

        nNumConditions = oReader.ReadInt32
        For nCondition = 0 To nNumConditions - 1
            oCondition = New CTradeCondition
            TradeConditionFromBinary2007PR3A(oReader, oOTUtility, oCondition)
            oTradeStep.AddCondition(oCondition)
        Next

    End Sub

    Friend Sub TradeStepToBinary2007PR3A(ByVal oTradeStep As ITradeStep, ByVal oWriter As BinaryWriter)
        Dim oCondition As ITradeCondition

        oWriter.Write(oTradeStep.QuantityPercent)
        oWriter.Write(oTradeStep.IsLong)
        oWriter.Write(oTradeStep.Started)
        oWriter.Write(oTradeStep.Completed)
        oWriter.Write(oTradeStep.StartDate.ToOADate)
        oWriter.Write(oTradeStep.CompletedDate.ToOADate)

        ' The same counting rule as the PR2C step writer: the count must equal the number of
        ' conditions not of type ctNone.
        oWriter.Write(WrittenConditionCount(oTradeStep))
        For Each oCondition In oTradeStep.Conditions
            If oCondition.ConditionType <> ITradeCondition.enuConditionType.ctNone Then
                TradeConditionToBinary2007PR3A(oCondition, oWriter)
            End If
        Next

    End Sub

    Private Sub TradeConditionFromBinary2007PR3A(ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeCondition As ITradeCondition)
        Dim oCollection As SortedList
        Dim nConditionType As Short
        Dim nStringLen As Integer
        Dim sStopName As String
        Dim nNumParameters As Integer
        Dim nParameter As Integer
        Dim sParameterName As String
        Dim nParameterValue As Single

        ' Works the same way as the PR2C condition reader, including the stop lookup, positional
        ' parameter matching and downgrading of conditions whose stop cannot be rebuilt.
        oCollection = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.sdkStops)

        oTradeCondition.ConditionType = CType(oReader.ReadInt16, ITradeCondition.enuConditionType)
        oTradeCondition.VirtualType = CType(oReader.ReadInt16, ITradeCondition.enuVirtualType)

        If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderSatisfied Or _
            oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderSatisfiedStopCriteriaMet Then
            OrderDetailsFromBinary2007PR3A(oReader, oTradeCondition)
        End If

        ' Stop block only for ctStopCriteriaMet, or for ctOrderSatisfiedStopCriteriaMet with
        ' vtNone.
        If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ctStopCriteriaMet Or _
            (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderSatisfiedStopCriteriaMet And _
             oTradeCondition.VirtualType = ITradeCondition.enuVirtualType.vtNone) Then

            nStringLen = oReader.ReadByte               ' Read the length of the string
            sStopName = New String(oReader.ReadChars(nStringLen))    ' Read the string

            nNumParameters = oReader.ReadInt32      ' Read the number of parameters

            If oCollection.ContainsKey(sStopName) Then
                oTradeCondition.Stop = oOTUtility.CreateStop(CType(oCollection.Item(sStopName), String))
            End If

            If Not oTradeCondition.Stop Is Nothing AndAlso oTradeCondition.Stop.Compiled Then
                For nParameter = 0 To nNumParameters - 1
                    nStringLen = oReader.ReadByte               ' Read the length of the string
                    sParameterName = New String(oReader.ReadChars(nStringLen))    ' Read the string
                    nParameterValue = oReader.ReadSingle    ' Read the value

                    If StrComp(sParameterName, oTradeCondition.Stop.ParameterName(nParameter), CompareMethod.Text) = 0 Then
                        oTradeCondition.Stop.ParameterValue(nParameter) = nParameterValue
                    End If
                Next

                oTradeCondition.Stop.UseClosePrice = oReader.ReadBoolean
                oTradeCondition.Stop.Unit = CType(oReader.ReadInt16, enuPriceUnit)
            Else
                ' Downgraded as in the PR2C reader; a ctNone result is dropped by the step writer
                ' on the next save.
                oTradeCondition.Stop = Nothing
                If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderSatisfiedStopCriteriaMet Then
                    oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ctOrderSatisfied
                Else
                    oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ctNone
                End If

                ' Read past all of the parameters
                For nParameter = 0 To nNumParameters - 1
                    ' Consumed only to keep the stream aligned for the tail fields below.
                    nStringLen = oReader.ReadByte               ' Read the length of the string
                    sParameterName = New String(oReader.ReadChars(nStringLen))    ' Read the string
                    nParameterValue = oReader.ReadSingle    ' Read the value
                Next

                ' Read past the extra data
                oReader.ReadBoolean()
                oReader.ReadInt16()
            End If

        End If

        ' Tail common to every condition type, same order as in the PR2C reader.
        oTradeCondition.CurrentLevel = oReader.ReadDouble
        oTradeCondition.DateSatisfied = DateTime.FromOADate(oReader.ReadDouble)
        oTradeCondition.DateModified = DateTime.FromOADate(oReader.ReadDouble)
        oTradeCondition.ConditionMet = oReader.ReadBoolean
        oTradeCondition.Satisfied = oReader.ReadBoolean
        oTradeCondition.NextStep = oReader.ReadInt32
        oTradeCondition.VBARule = oReader.ReadString

    End Sub
    Public Sub OrderDetailsFromBinary2007PR3A(ByVal oBin As BinaryReader, ByRef oTradePlanOrder As ITradePlanOrder)

        ' Same order block layout as OrderDetailsFromBinary2007PR2C, including the two discarded
        ' Doubles and the route rename at the end.
        oTradePlanOrder.OrderSubmitted = oBin.ReadBoolean ' Read the OrderSubmitted flag
        oTradePlanOrder.OrderFilled = oBin.ReadBoolean ' Read the OrderFilled flag
        oTradePlanOrder.OrderError = oBin.ReadBoolean ' Read the OrderError flag
        oTradePlanOrder.OrderRoute = CBinaryUtils.StringFromBinary(oBin) ' Read the Order route
        oTradePlanOrder.OrderToken = CBinaryUtils.StringFromBinary(oBin) ' Read the Order token
        oTradePlanOrder.OrderNumber = CBinaryUtils.StringFromBinary(oBin) ' Read the broker Order number
        oTradePlanOrder.OrderEvent = CType(oBin.ReadInt16, IOrder.enuOrderEvent)
        oTradePlanOrder.OrderAction = CType(oBin.ReadInt16, IOrder.enuOrderAction)
        oTradePlanOrder.OrderType = CType(oBin.ReadInt16, IOrder.enuOrderType)
        oTradePlanOrder.OrderTIF = CType(oBin.ReadInt16, IOrder.enuTimeInForce)
        oTradePlanOrder.TimeLimit = oBin.ReadInt32
        oTradePlanOrder.Quantity = oBin.ReadSingle
        oTradePlanOrder.QuantityPercent = oBin.ReadSingle
        oTradePlanOrder.ShowQuantity = oBin.ReadInt32
        oTradePlanOrder.LimitOffset = oBin.ReadDouble
        oTradePlanOrder.DiscOffset = oBin.ReadDouble
        oTradePlanOrder.StopOffset = oBin.ReadDouble
        oTradePlanOrder.TrailOffset = oBin.ReadDouble
        oBin.ReadDouble()
        oBin.ReadDouble()
        oTradePlanOrder.StopOffsetDirection = CType(oBin.ReadInt16, IOrder.enuOffsetDirection)
        oTradePlanOrder.StopOffsetUnit = CType(oBin.ReadInt16, IOrder.enuOffsetUnit)
        oTradePlanOrder.DateSubmitted = DateTime.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.DateExecuted = DateTime.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.SubmittedPrice = oBin.ReadDouble
        oTradePlanOrder.ExecutedPrice = oBin.ReadDouble

        If StrComp(oTradePlanOrder.OrderRoute, "Nirvana", CompareMethod.Text) = 0 Then
            oTradePlanOrder.OrderRoute = "Default"
        End If

    End Sub

    Private Sub UpdateTo2007PR3B(ByVal oDatabase As dao.Database, ByRef sVersion As String)
        Dim oTableDef As dao.TableDef
        Dim sSQL As String

        sVersion = "2007 PR3B"

        ' Definitions are refreshed so the loop sees current tables. The two notification tables
        ' are renamed, ignoring case, and keep their existing rows under the Confirmations names.
        oDatabase.TableDefs.Refresh()
        For Each oTableDef In oDatabase.TableDefs
            If StrComp(oTableDef.Name, "OpenNotifications", CompareMethod.Text) = 0 Then
                oTableDef.Name = "OpenConfirmations"
            ElseIf StrComp(oTableDef.Name, "HistoricalNotifications", CompareMethod.Text) = 0 Then
                oTableDef.Name = "HistoricalConfirmations"
            End If
        Next

        ' Refreshed again so the renamed definitions are current before the existence checks
        ' below.
        oDatabase.TableDefs.Refresh()
        ' A new, empty OpenNotifications table takes the freed name; rows are keyed on all nine
        ' identifying columns including Date, so there is one row per brokerage, account,
        ' instrument setup and date.
        If Not TableExists(oDatabase, "OpenNotifications") Then
            sSQL = "CREATE TABLE [OpenNotifications] " & _
                   "([Brokerage]        TEXT(255) NOT NULL, " & _
                   " [AccountName]      TEXT(255) NOT NULL, " & _
                   " [Symbol]           TEXT(255) NOT NULL, " & _
                   " [Country]          TEXT(255) NOT NULL, " & _
                   " [Exchange]         TEXT(255) NOT NULL, " & _
                   " [SymbolType]       INT NOT NULL, " & _
                   " [Periodicity]      INT NOT NULL, " & _
                   " [Compression]      INT NOT NULL, " & _
                   " [Date]             DATE NOT NULL, " & _
                   " [ProfitStopLevel]  DOUBLE NOT NULL, " & _
                   " [LossStopLevel]    DOUBLE NOT NULL, " & _
                   " [Acknowledged]     BIT NOT NULL, " & _
                   "Primary Key ([Brokerage], [AccountName], [Symbol], [Country], [Exchange], " & _
                   "             [SymbolType], [Periodicity], [Compression], [Date]))"
            oDatabase.Execute(sSQL)
        End If
        ' Same schema as OpenNotifications; creation is skipped when a table of that name is
        ' already present.
        If Not TableExists(oDatabase, "HistoricalNotifications") Then
            sSQL = "CREATE TABLE [HistoricalNotifications] " & _
                   "([Brokerage]        TEXT(255) NOT NULL, " & _
                   " [AccountName]      TEXT(255) NOT NULL, " & _
                   " [Symbol]           TEXT(255) NOT NULL, " & _
                   " [Country]          TEXT(255) NOT NULL, " & _
                   " [Exchange]         TEXT(255) NOT NULL, " & _
                   " [SymbolType]       INT NOT NULL, " & _
                   " [Periodicity]      INT NOT NULL, " & _
                   " [Compression]      INT NOT NULL, " & _
                   " [Date]             DATE NOT NULL, " & _
                   " [ProfitStopLevel]  DOUBLE NOT NULL, " & _
                   " [LossStopLevel]    DOUBLE NOT NULL, " & _
                   " [Acknowledged]     BIT NOT NULL, " & _
                   "Primary Key ([Brokerage], [AccountName], [Symbol], [Country], [Exchange], " & _
                   "             [SymbolType], [Periodicity], [Compression], [Date]))"
            oDatabase.Execute(sSQL)
        End If
        ' Stamped after the schema work, as in the other steps.
        oDatabase.Execute("Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'")
        goProcess.ProcessMajor = ""

    End Sub

    Private Sub UpdateTo2007PR3D(ByVal oDatabase As dao.Database, ByRef sVersion As String)
        Dim oTableDef As dao.TableDef

        sVersion = "2007 PR3D"

        ' Fetching the Brokers definition by name requires that table to exist already.
        oTableDef = oDatabase.TableDefs("Brokers")
        CreateDBField(oTableDef, "Timeout", dao.DataTypeEnum.dbInteger, True, 60)
        SetDBFieldDescription(oTableDef.Fields("Timeout"), "The timeout for the broker connection.")

        ' Every existing Brokers row is set to 60 explicitly instead of being left to whatever the
        ' new column holds for rows that predate it.
        oDatabase.Execute("Update [Brokers] Set [Timeout] = 60")
        oDatabase.Execute("Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'")
        goProcess.ProcessMajor = ""

    End Sub

    Private Sub UpdateTo2007PR3E(ByVal oDatabase As dao.Database, ByVal oOTUtility As IOTUtility, ByRef sVersion As String)

        ' Same pattern as UpdateTo2007PR3A: plans are converted by UpdateActivePlans2007PR3E
        ' first, and the version row is stamped only afterwards.
        sVersion = "2007 PR3E"

        UpdateActivePlans2007PR3E(oDatabase, oOTUtility)
        oDatabase.Execute("Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'")
        goProcess.ProcessMajor = ""

    End Sub

End Module
