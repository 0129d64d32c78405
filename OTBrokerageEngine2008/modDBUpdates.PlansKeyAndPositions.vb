' Upgrades the brokerage database in a series of version steps. Each UpdateTo sub sets the ByRef
' version string, makes its change, then writes that string into the Version table. The plan step
' reads each TradePlans row's key columns and blob and rebuilds an ITradePlan through nested
' readers: plan, then steps, then conditions, then order details and stop parameters. It then
' writes the plan back through the matching writers. The key step deletes inactive and duplicate
' plans, drops every index and the StartDate column, then recreates the primary key; the positions
' step rewrites each stored position blob per broker name and table. Every binary reader must
' consume fields in exactly the order they were written, including values that are read and
' discarded.
Option Strict Off
Option Explicit On

Imports System.Collections.Specialized
Imports System.IO
Imports dao
Imports AlbeTix
Imports OTBrokerageUtility2008.CDBUtils
Imports OTBrokerageUtility2008.CBinaryUtils
Imports OTUtility2008.modDBUtils
Imports OTTradePlanEngine2008
Partial Friend Module modDBUpdates


    ''' <summary>
    ''' Reads order fields in a fixed layout: three flags, three strings via StringFromBinary, four
    ''' Int16 enums, two Int32s, two Singles, an Int32, four offset Doubles and so on; each read
    ''' advances the stream, so this order must match the writer or every later field is misread.
    ''' </summary>
    Public Sub OrderDetailsFromBinary2007PR3I(ByVal oBin As BinaryReader, ByRef oTradePlanOrder As ITradePlanOrder)

        oTradePlanOrder.OrderSubmitted = oBin.ReadBoolean
        oTradePlanOrder.OrderFilled = oBin.ReadBoolean
        oTradePlanOrder.OrderError = oBin.ReadBoolean
        oTradePlanOrder.OrderRoute = StringFromBinary(oBin)
        oTradePlanOrder.OrderToken = StringFromBinary(oBin)
        oTradePlanOrder.OrderNumber = StringFromBinary(oBin)
        oTradePlanOrder.OrderEvent = CType(oBin.ReadInt16, IOrder.enuOrderEvent)
        oTradePlanOrder.OrderAction = CType(oBin.ReadInt16, IOrder.enuOrderAction)
        oTradePlanOrder.OrderType = CType(oBin.ReadInt16, IOrder.enuOrderType)
        oTradePlanOrder.OrderTIF = CType(oBin.ReadInt16, IOrder.enuTimeInForce)
        oTradePlanOrder.ATRPeriods = oBin.ReadInt32
        oTradePlanOrder.TimeLimit = oBin.ReadInt32
        oTradePlanOrder.Quantity = oBin.ReadSingle
        oTradePlanOrder.QuantityPercent = oBin.ReadSingle
        oTradePlanOrder.ShowQuantity = oBin.ReadInt32
        oTradePlanOrder.LimitOffset = oBin.ReadDouble
        oTradePlanOrder.DiscOffset = oBin.ReadDouble
        oTradePlanOrder.StopOffset = oBin.ReadDouble
        oTradePlanOrder.TrailOffset = oBin.ReadDouble
        ' These two Doubles are consumed without being assigned; removing them would shift all
        ' following reads by 16 bytes.
        oBin.ReadDouble()
        oBin.ReadDouble()
        oTradePlanOrder.StopOffsetDirection = CType(oBin.ReadInt16, IOrder.enuOffsetDirection)
        oTradePlanOrder.StopOffsetUnit = CType(oBin.ReadInt16, IOrder.enuOffsetUnit)
        oTradePlanOrder.LimitOffsetDirection = CType(oBin.ReadInt16, IOrder.enuOffsetDirection)
        oTradePlanOrder.LimitOffsetUnit = CType(oBin.ReadInt16, IOrder.enuOffsetUnit)
        ' Four Int16 values (8 bytes) are read and dropped to keep the reader aligned before the
        ' discretionary offset fields.
        oBin.ReadInt16()
        oBin.ReadInt16()
        oBin.ReadInt16()
        oBin.ReadInt16()
        oTradePlanOrder.DiscOffsetDirection = CType(oBin.ReadInt16, IOrder.enuOffsetDirection)
        oTradePlanOrder.DiscOffsetUnit = CType(oBin.ReadInt16, IOrder.enuOffsetUnit)
        ' Dates are stored as OLE Automation doubles and converted back with FromOADate.
        oTradePlanOrder.DateSubmitted = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.DateExecuted = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.SubmittedPrice = oBin.ReadDouble
        oTradePlanOrder.ExecutedPrice = oBin.ReadDouble

        'Need to convert Nirvana to the default route
        If StrComp(oTradePlanOrder.OrderRoute, "Nirvana", CompareMethod.Text) = 0 Then
            oTradePlanOrder.OrderRoute = "Default"
        End If

    End Sub

    ''' <summary>
    ''' Sets the ByRef version so the caller sees the new number, prunes INI settings, stamps the
    ''' Version table and clears the major process status.
    ''' </summary>
    Private Sub UpdateTo2007PR3J(ByVal oDatabase As Database, ByRef sVersion As String)

        Dim sSQL As String

        sVersion = "2007 PR3J"

        ' A row is deleted only if its Section differs from all three named sections and its Item
        ' differs from all three named items; for example Section 'Default' with Item 'Other'
        ' survives because the second group's Section test fails.
        sSQL = "Delete From [INI] Where ([Section] <> 'Brokerage Settings' And [Item] <> 'Default Broker') AND ([Section] <> 'Default' And [Item] <> 'Version') AND ([Section] <> 'TradePlans' And [Item] <> 'DefaultPlan')"
        oDatabase.Execute(sSQL)

        ' The version goes through SQLFixup before being placed between quotes; the update has no
        ' Where clause, so every row of Version receives the number.
        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' Converts every stored trade plan blob first, so the Version table only advances after the
    ''' whole recordset loop finishes without an exception.
    ''' </summary>
    Private Sub UpdateTo2007PR3K(ByVal oDatabase As Database, _
                              ByVal oOTUtility As IOTUtility, _
                              ByRef sVersion As String)

        Dim sSQL As String

        sVersion = "2007 PR3K"

        UpdateActivePlans2007PR3K(oDatabase, oOTUtility)

        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' Walks every TradePlans row in a dynaset, rebuilds the plan from its key columns plus the
    ''' TradePlanData blob, and rewrites the blob in place.
    ''' </summary>
    Private Sub UpdateActivePlans2007PR3K(ByVal oDatabase As Database, ByVal oOTUtility As IOTUtility)

        Dim nCompression As Short
        Dim nPeriodicity As enuPeriodicity
        Dim nSymbolType As enuSymbolType
        Dim oBin As BinaryReader
        Dim oRS As Recordset
        Dim oTradePlan As ITradePlan
        Dim sAcctName As String
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String
        Dim sSQL As String

        sSQL = "Select * From [TradePlans]"
        oRS = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)

        Do Until oRS.EOF

            sAcctName = CType(oRS.Fields("AccountName").Value, String)
            sSymbol = CType(oRS.Fields("Symbol").Value, String)
            sCountry = CType(oRS.Fields("Country").Value, String)
            sExchange = CType(oRS.Fields("Exchange").Value, String)
            nSymbolType = CType(oRS.Fields("SymbolType").Value, enuSymbolType)
            nPeriodicity = CType(oRS.Fields("Periodicity").Value, enuPeriodicity)
            nCompression = CType(oRS.Fields("Compression").Value, Short)

            ' Rows whose blob yields no reader are left untouched and skipped.
            oBin = ReadBinaryData(oRS.Fields("TradePlanData"))
            If Not oBin Is Nothing Then
                ' A fresh CTradePlan per row keeps steps from earlier rows out of this plan, since
                ' the reader adds steps with AddTradeStep.
                oTradePlan = New CTradePlan
                TradePlanFromBinary2007PR3K(sAcctName, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oOTUtility, oBin, oTradePlan)
                ' The reader is closed before Edit because the new bytes go into the same field.
                oBin.Close()

                'write the plan back in the new format
                oRS.Edit()
                ' Passing True makes the helper append the serialized bytes to the field; the
                ' surrounding Edit and Update commit the change to the current row before
                ' MoveNext.
                TradePlanToBinary2007PR3K(oTradePlan, True, oRS.Fields("TradePlanData"))
                oRS.Update(UpdateTypeEnum.dbUpdateRegular, False)
            End If

            oRS.MoveNext()

        Loop

        oRS.Close()

    End Sub

    ''' <summary>
    ''' Key values come from the table columns, not the blob; the blob starts at TradePlanBase and
    ''' must be read in the same sequence TradePlanToBinary2007PR3K writes it.
    ''' </summary>
    Friend Sub TradePlanFromBinary2007PR3K(ByVal sAccountName As String, _
                                    ByVal sSymbol As String, _
                                    ByVal sCountry As String, _
                                    ByVal sExchange As String, _
                                    ByVal nSymbolType As enuSymbolType, _
                                    ByVal nPeriodicity As enuPeriodicity, _
                                    ByVal nCompression As Short, _
                                    ByVal oOTUtility As IOTUtility, _
                                    ByVal oReader As BinaryReader, _
                                    ByRef oTradePlan As ITradePlan)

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
        oTradePlan.StartDate = Date.FromOADate(oReader.ReadDouble)
        oTradePlan.CompletedDate = Date.FromOADate(oReader.ReadDouble)
        oTradePlan.CurrentStep = oReader.ReadInt32
        oTradePlan.PreviousStep = oReader.ReadInt32
        oTradePlan.InitialQuantity = oReader.ReadSingle
        oTradePlan.InitialOrderLevel = oReader.ReadDouble

        ' The step count is an Int32 prefix; a value of 0 or less makes the loop run zero times,
        ' leaving the plan with no steps.
        Dim nNumSteps As Integer = oReader.ReadInt32

        For i As Integer = 0 To nNumSteps - 1
            Dim oTradeStep As ITradeStep = New CTradeStep
            TradeStepFromBinary2007PR3K(oReader, oOTUtility, oTradeStep)
            oTradePlan.AddTradeStep(oTradeStep)
        Next

    End Sub

    ''' <summary>
    ''' Serializes into a MemoryStream; when bAppendData is False the bytes are built and discarded.
    ''' The append happens before Close because closing the BinaryWriter also closes the underlying
    ''' MemoryStream.
    ''' </summary>
    Friend Sub TradePlanToBinary2007PR3K(ByRef oTradePlan As ITradePlan, ByVal bAppendData As Boolean, ByVal oField As Field)

        Dim oMemStream As MemoryStream = New MemoryStream
        Dim oBinWriter As BinaryWriter = New BinaryWriter(oMemStream)

        TradePlanToBinary2007PR3K(oTradePlan, oBinWriter)

        If bAppendData Then
            AppendBinaryData(oMemStream, oField)
        End If

        oBinWriter.Close()

    End Sub

    ''' <summary>
    ''' Writes fields in the same order the reader consumes them, with NumSteps written as the count
    ''' prefix ahead of the steps.
    ''' </summary>
    Friend Sub TradePlanToBinary2007PR3K(ByRef oTradePlan As ITradePlan, ByVal oWriter As BinaryWriter)

        oWriter.Write(oTradePlan.TradePlanBase)
        oWriter.Write(oTradePlan.Active)
        oWriter.Write(oTradePlan.Started)
        oWriter.Write(oTradePlan.Completed)
        oWriter.Write(oTradePlan.StartDate.ToOADate)
        oWriter.Write(oTradePlan.CompletedDate.ToOADate)
        oWriter.Write(oTradePlan.CurrentStep)
        oWriter.Write(oTradePlan.PreviousStep)
        oWriter.Write(oTradePlan.InitialQuantity)
        oWriter.Write(oTradePlan.InitialOrderLevel)
        oWriter.Write(oTradePlan.NumSteps)

        For Each s As ITradeStep In oTradePlan.Steps
            TradeStepToBinary2007PR3K(s, oWriter)
        Next

    End Sub

    ''' <summary>
    ''' Each step is a Single percent, three Booleans, two OA-date Doubles, then an Int32 condition
    ''' count followed by that many conditions.
    ''' </summary>
    Private Sub TradeStepFromBinary2007PR3K(ByVal oReader As BinaryReader, _
                                    ByVal oOTUtility As IOTUtility, _
                                    ByRef oTradeStep As ITradeStep)

        oTradeStep.QuantityPercent = oReader.ReadSingle
        oTradeStep.IsLong = oReader.ReadBoolean
        oTradeStep.Started = oReader.ReadBoolean
        oTradeStep.Completed = oReader.ReadBoolean
        oTradeStep.StartDate = Date.FromOADate(oReader.ReadDouble)
        oTradeStep.CompletedDate = Date.FromOADate(oReader.ReadDouble)

        Dim nNumConditions As Integer = oReader.ReadInt32

        For i As Integer = 0 To nNumConditions - 1
            Dim oTradeCondition As ITradeCondition = New CTradeCondition
            TradeConditionFromBinary2007PR3K(oReader, oOTUtility, oTradeCondition)
            oTradeStep.AddCondition(oTradeCondition)
        Next

    End Sub

    ''' <summary>
    ''' The count prefix comes from WrittenConditionCount while the loop writes only conditions
    ''' whose type is not None; the reader trusts the prefix, so both must cover the same set of
    ''' conditions.
    ''' </summary>
    Friend Sub TradeStepToBinary2007PR3K(ByVal oTradeStep As ITradeStep, ByVal oWriter As BinaryWriter)

        oWriter.Write(oTradeStep.QuantityPercent)
        oWriter.Write(oTradeStep.IsLong)
        oWriter.Write(oTradeStep.Started)
        oWriter.Write(oTradeStep.Completed)
        oWriter.Write(oTradeStep.StartDate.ToOADate)
        oWriter.Write(oTradeStep.CompletedDate.ToOADate)
        oWriter.Write(WrittenConditionCount(oTradeStep))

        For Each c As ITradeCondition In oTradeStep.Conditions
            If c.ConditionType <> ITradeCondition.enuConditionType.None Then

                TradeConditionToBinary2007PR3K(c, oWriter)

            End If
        Next

    End Sub

    ''' <summary>
    ''' The stop list maps stop base names to the values passed to CreateStop; it is fetched anew
    ''' for each condition read.
    ''' </summary>
    Private Sub TradeConditionFromBinary2007PR3K(ByVal oReader As BinaryReader, _
                                   ByVal oOTUtility As IOTUtility, _
                                   ByRef oTradeCondition As ITradeCondition)

        Dim oStopList As SortedList = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.StopBases)

        ' Every condition starts with an Int16 type, an Int16 virtual type and a Boolean for using
        ' the initial order level.
        oTradeCondition.ConditionType = CType(oReader.ReadInt16, ITradeCondition.enuConditionType)
        oTradeCondition.VirtualType = CType(oReader.ReadInt16, ITradeCondition.enuVirtualType)
        oTradeCondition.UseInitialOrderLevel = oReader.ReadBoolean

        Dim nDummySng As Single
        Dim nLen As Integer
        Dim nCount As Integer
        Dim nParamCount As Integer
        Dim sName As String
        Dim sDummyName As String

        ' Only Enter and Exit conditions carry an order-details block; the condition object must
        ' also implement ITradePlanOrder for this cast to succeed.
        If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.Enter Or _
        oTradeCondition.ConditionType = ITradeCondition.enuConditionType.Exit Then
            OrderDetailsFromBinary2007PR3K(oReader, CType(oTradeCondition, ITradePlanOrder))
        End If

        ' Stop data follows only for Stop or Exit conditions whose virtual type is StopLoss: a
        ' byte-length-prefixed name, an Int32 parameter count, that many name and Single pairs,
        ' then an Int32, a Boolean and an Int16.
        If (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.Stop Or _
            oTradeCondition.ConditionType = ITradeCondition.enuConditionType.Exit) AndAlso _
            oTradeCondition.VirtualType = ITradeCondition.enuVirtualType.StopLoss Then

            ' The length is one byte, so a stored name holds at most 255 characters; ReadChars
            ' counts characters in the reader's encoding, not bytes.
            nLen = oReader.ReadByte
            sName = New String(oReader.ReadChars(nLen))
            nParamCount = oReader.ReadInt32
            ' A name not found in the stop list leaves Stop unassigned here, which sends the
            ' remaining stop bytes to the skipping branch below unless Stop is already a compiled
            ' stop.
            If oStopList.ContainsKey(sName) Then
                oTradeCondition.Stop = oOTUtility.CreateStop(CStr(oStopList.Item(sName)))
            End If

            ' Only a created and compiled stop receives the saved parameters; otherwise the same
            ' bytes are still consumed.
            If Not oTradeCondition.Stop Is Nothing AndAlso oTradeCondition.Stop.Compiled Then

                For nCount = 0 To nParamCount - 1
                    nLen = oReader.ReadByte
                    sDummyName = New String(oReader.ReadChars(nLen))
                    nDummySng = oReader.ReadSingle
                    ' A saved value is applied only when its name matches, case-insensitively, the
                    ' stop's parameter at the same index; if the second saved name differs from
                    ' the stop's second parameter name, that value is read but dropped.
                    If StrComp(sDummyName, oTradeCondition.Stop.ParameterName(nCount), CompareMethod.Text) = 0 Then
                        oTradeCondition.Stop.ParameterValue(nCount) = nDummySng
                    End If
                Next

                oTradeCondition.Stop.EntryCalcOption = CType(oReader.ReadInt32, INSStops.enuEntryCalcOptions)
                oTradeCondition.Stop.UseClosePrice = oReader.ReadBoolean
                oTradeCondition.Stop.Unit = CType(oReader.ReadInt16, enuPriceUnit)

            Else
                'Stop is lost so make condition no-condition
                oTradeCondition.Stop = Nothing
                ' Without its stop, an Exit condition is kept as Enter so its order details still
                ' apply, while a Stop condition becomes None and is then left out when the plan is
                ' written back.
                If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.Exit Then
                    oTradeCondition.ConditionType = ITradeCondition.enuConditionType.Enter
                Else
                    oTradeCondition.ConditionType = ITradeCondition.enuConditionType.None
                End If

                ' These reads mirror the parameter loop and the three trailing fields above so the
                ' stream stays aligned for the common condition tail.
                For nCount = 0 To nParamCount - 1
                    nLen = oReader.ReadByte
                    oReader.ReadChars(nLen)
                    oReader.ReadSingle()
                Next
                oReader.ReadInt32()
                oReader.ReadBoolean()
                oReader.ReadInt16()

            End If

        End If

        ' Every condition ends with this tail regardless of type: level, two OA dates, two
        ' Booleans, the next step index, a rule string via ReadString and a final Boolean.
        oTradeCondition.CurrentLevel = oReader.ReadDouble
        oTradeCondition.DateSatisfied = Date.FromOADate(oReader.ReadDouble)
        oTradeCondition.DateModified = Date.FromOADate(oReader.ReadDouble)
        oTradeCondition.ConditionMet = oReader.ReadBoolean
        oTradeCondition.Satisfied = oReader.ReadBoolean
        oTradeCondition.NextStep = oReader.ReadInt32
        oTradeCondition.VBARule = oReader.ReadString
        oTradeCondition.StopAlwaysActive = oReader.ReadBoolean

    End Sub


    ''' <summary>
    ''' Same layout and route remapping as OrderDetailsFromBinary2007PR3I;
    ''' TradeConditionFromBinary2007PR3K uses this one for Enter and Exit conditions.
    ''' </summary>
    Public Sub OrderDetailsFromBinary2007PR3K(ByVal oBin As BinaryReader, ByRef oTradePlanOrder As ITradePlanOrder)

        oTradePlanOrder.OrderSubmitted = oBin.ReadBoolean
        oTradePlanOrder.OrderFilled = oBin.ReadBoolean
        oTradePlanOrder.OrderError = oBin.ReadBoolean
        oTradePlanOrder.OrderRoute = StringFromBinary(oBin)
        oTradePlanOrder.OrderToken = StringFromBinary(oBin)
        oTradePlanOrder.OrderNumber = StringFromBinary(oBin)
        oTradePlanOrder.OrderEvent = CType(oBin.ReadInt16, IOrder.enuOrderEvent)
        oTradePlanOrder.OrderAction = CType(oBin.ReadInt16, IOrder.enuOrderAction)
        oTradePlanOrder.OrderType = CType(oBin.ReadInt16, IOrder.enuOrderType)
        oTradePlanOrder.OrderTIF = CType(oBin.ReadInt16, IOrder.enuTimeInForce)
        oTradePlanOrder.ATRPeriods = oBin.ReadInt32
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
        oTradePlanOrder.LimitOffsetDirection = CType(oBin.ReadInt16, IOrder.enuOffsetDirection)
        oTradePlanOrder.LimitOffsetUnit = CType(oBin.ReadInt16, IOrder.enuOffsetUnit)
        oBin.ReadInt16()
        oBin.ReadInt16()
        oBin.ReadInt16()
        oBin.ReadInt16()
        oTradePlanOrder.DiscOffsetDirection = CType(oBin.ReadInt16, IOrder.enuOffsetDirection)
        oTradePlanOrder.DiscOffsetUnit = CType(oBin.ReadInt16, IOrder.enuOffsetUnit)
        oTradePlanOrder.DateSubmitted = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.DateExecuted = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.SubmittedPrice = oBin.ReadDouble
        oTradePlanOrder.ExecutedPrice = oBin.ReadDouble

        'Need to convert Nirvana to the default route
        If StrComp(oTradePlanOrder.OrderRoute, "Nirvana", CompareMethod.Text) = 0 Then
            oTradePlanOrder.OrderRoute = "Default"
        End If

    End Sub

    ''' <summary>
    ''' Repeats the INI prune with the identical condition and stamps the version, but leaves the
    ''' major process status unchanged.
    ''' </summary>
    Private Sub UpdateTo2007PR4F(ByVal oDatabase As Database, _
                                 ByRef sVersion As String)

        Dim sSQL As String

        sVersion = "2007 PR4F"

        sSQL = "Delete From [INI] Where ([Section] <> 'Brokerage Settings' And [Item] <> 'Default Broker') AND ([Section] <> 'Default' And [Item] <> 'Version') AND ([Section] <> 'TradePlans' And [Item] <> 'DefaultPlan')"
        oDatabase.Execute(sSQL)

        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

    End Sub

    'this update clears out the Start Date key from the Trade Plans table
    'This was changed on 10/15/2007 after reverting to PR4G.
    'The first update in error re-set the date to today. This one just clears out the start date from the key.
    Private Sub UpdateTo2007PR4H(ByVal oDatabase As Database, _
                                 ByRef sVersion As String)

        Dim sSQL As String
        Dim sAcctName As String
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String
        Dim nSymbolType As enuSymbolType
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Short
        Dim oListCheck As New StringCollection
        Dim sTmp As String
        Dim sNewKey As String
        Dim dStartDate As Date


        sVersion = "2007 PR4H"

        ' Rows with Active = 0 are removed outright; the select below then keeps only rows stored
        ' as -1, the Jet value for True.
        sSQL = "Delete From [TradePlans] Where [Active] = 0"
        oDatabase.Execute(sSQL)

        'delete doubles
        sSQL = "Select * From [TradePlans] Where [Active] = -1 Order By [StartDate] Desc"
        ' Ordering by StartDate descending means the first row seen for each key is the newest,
        ' and its StartDate is the one kept when the other rows with that key are deleted.
        Dim oRS As Recordset = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset, RecordsetOptionEnum.dbSeeChanges)

        Do Until oRS.EOF

            ' The Brokerage column feeds sAcctName here, while the AccountName column is read
            ' separately into sTmp.
            sAcctName = CType(oRS.Fields("Brokerage").Value, String)
            sSymbol = CType(oRS.Fields("Symbol").Value, String)
            sCountry = CType(oRS.Fields("Country").Value, String)
            sExchange = CType(oRS.Fields("Exchange").Value, String)
            nSymbolType = CType(oRS.Fields("SymbolType").Value, enuSymbolType)
            nPeriodicity = CType(oRS.Fields("Periodicity").Value, enuPeriodicity)
            nCompression = CType(oRS.Fields("Compression").Value, Short)

            sTmp = CType(oRS.Fields("AccountName").Value, String)
            dStartDate = CType(oRS.Fields("StartDate").Value, Date)

            ' The key joins all eight future primary key columns with semicolons; broker B, symbol
            ' S, country C, exchange X, types 1, 2 and 5 and account A give "B;S;C;X;1;2;5;A".
            sNewKey = sAcctName & ";" & sSymbol & ";" & sCountry & ";" & sExchange & ";" & CInt(nSymbolType) & ";" & CInt(nPeriodicity) & ";" & CInt(nCompression) & ";" & sTmp

            ' Only the first row seen per key runs the delete; any later row whose key is already
            ' in the list does nothing.
            If Not oListCheck.Contains(sNewKey) Then
                'delete all other trade plans with same key
                sSQL = "PARAMETERS pAccountName TEXT; Delete From [TradePlans] Where [Brokerage] = '" & SQLFixup(sAcctName) & "' AND " &
                       "      [Symbol] = '" & SQLFixup(sSymbol) & "' AND " &
                       "      [Country] = '" & SQLFixup(sCountry) & "' AND " &
                       "      [Exchange] = '" & SQLFixup(sExchange) & "' AND " &
                       "      [SymbolType] = " & CInt(nSymbolType) & " AND " &
                       "      [Periodicity] = " & CInt(nPeriodicity) & " AND " &
                       "      [Compression] = " & CInt(nCompression) & " AND " &
                       "      [AccountName] = pAccountName AND " &
                       "      [StartDate] <> #" & DateFormatToUS(dStartDate) & "#"
                ' An empty name makes DAO build a temporary query that is not saved in the
                ' database.
                Dim qd As QueryDef = oDatabase.CreateQueryDef("", sSQL)
                qd.Parameters("pAccountName").Value = sTmp
                qd.Execute()
                oListCheck.Add(sNewKey)
            End If

            oRS.MoveNext()

        Loop

        oRS.Close()

        'now change key
        Dim oTableDef As TableDef = oDatabase.TableDefs.Item("TradePlans")
        Dim oIndex As Index

        'get rid of the indexes, including the primary key
        oTableDef.Indexes.Refresh()

        ' Index names are collected first because dropping an index changes the Indexes collection
        ' that would otherwise be enumerated.
        Dim oIndexNames As New StringCollection
        For Each oIndex In oTableDef.Indexes
            oIndexNames.Add(oIndex.Name)
        Next

        For Each sIndexName As String In oIndexNames
            sSQL = "Drop Index [" & sIndexName & "] On [TradePlans]"
            oDatabase.Execute(sSQL)
            ' Refreshing after each drop keeps the TableDef's cached index list in step with the
            ' database.
            oTableDef.Indexes.Refresh()
        Next

        'drop column
        sSQL = "Alter Table [TradePlans] Drop [StartDate]"
        ' With every index gone, no index still refers to StartDate when the column is removed.
        oDatabase.Execute(sSQL)

        'now add back primary key
        sSQL = "Alter Table [TradePlans] Add Primary Key ([Brokerage], [Symbol], [Country], [Exchange], [SymbolType], [Periodicity], [Compression], [AccountName]) PrimaryKey"
        ' The new primary key spans the same eight columns used for the duplicate check above, so
        ' any rows still sharing those values would make this statement fail.
        oDatabase.Execute(sSQL)

        'lastly update DB number
        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

    End Sub

    'this update rewrites the stored positions in the current format
    Private Sub UpdateTo2007PR4M(ByVal oDatabase As Database, _
                                ByRef sVersion As String)

        Dim sReturn As String
        Dim sSQL As String

        ' The text from TL is shown as the major process status for the length of this step and
        ' cleared at the end.
        sReturn = TL("Updating Orders and Positions Structure.")

        goProcess.ProcessMajor = sReturn

        sVersion = "2007 PR4M"

        'start with open positions
        UpdatePositions4M(oDatabase, "Paper", False)
        UpdatePositions4M(oDatabase, "Paper", True)
        UpdatePositions4M(oDatabase, "Paper-LabMode", False)
        UpdatePositions4M(oDatabase, "Paper-LabMode", True)
        UpdatePositions4M(oDatabase, "Paper-GameMode", False)
        UpdatePositions4M(oDatabase, "Paper-GameMode", True)
        ' Only open positions are converted for this broker; its HistoricalPositions rows keep
        ' their stored layout.
        UpdatePositions4M(oDatabase, "MB Trading", False)


        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' bHistorical picks the table, and only rows whose Brokerage equals sBroker are read and
    ''' rewritten.
    ''' </summary>
    Private Sub UpdatePositions4M(ByVal oDatabase As Database, ByVal sBroker As String, ByVal bHistorical As Boolean)

        Dim sSQL As String
        Dim oBin As BinaryReader
        Dim oPosition As IPosition
        Dim oRS As Recordset
        Dim sTableName As String

        If bHistorical Then
            sTableName = "HistoricalPositions"
        Else
            sTableName = "OpenPositions"
        End If

        'Read existing positions and write them back in the current format
        sSQL = "Select [PositionData] From [" & sTableName & "] Where [Brokerage] = '" & SQLFixup(sBroker) & "'"
        oRS = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)

        Do Until oRS.EOF

            ' Rows where ReadBinaryData yields nothing are skipped.
            oBin = ReadBinaryData(oRS.Fields("PositionData"))
            If Not oBin Is Nothing Then
            ' PositionFromBinary4M decodes the stored layout and PositionToBinary writes the
            ' current one; the reader is closed before the same field is rewritten.
            oPosition = PositionFromBinary4M(oBin)
            oBin.Close()
            oBin = Nothing

            Dim oMemStream As New MemoryStream
            Dim oBinWriter As New BinaryWriter(oMemStream)
            PositionToBinary(oPosition, oBinWriter)

            oRS.Edit()
            ' The append happens before the writer is closed because closing the BinaryWriter also
            ' closes the MemoryStream holding the bytes.
            AppendBinaryData(oMemStream, oRS.Fields("PositionData"))
            oRS.Update(UpdateTypeEnum.dbUpdateRegular, False)
            oBinWriter.Close()

            oMemStream = Nothing
            oBinWriter = Nothing
            End If
            oRS.MoveNext()

        Loop

        oRS.Close()
        oRS = Nothing

    End Sub

End Module
