' Upgrades a trade-plan database from one format version to the next. UpdateTo2007PR3G adds broker
' connection columns. The plan upgraders walk every TradePlans row, rebuild an ITradePlan from its
' TradePlanData blob, and write it back. Reading runs through a FromBinary chain: plan, then
' steps, then conditions, then order details. Writing uses the matching ToBinary chain. The blob
' has no field tags, so each reader must consume fields in exactly the order and width its writer
' produced; one read out of step shifts every later value.
Imports System.IO

Imports AlbeTix.modMain
Imports OTBrokerageUtility2008.CDBUtils
Imports OTBrokerageUtility2008.CBinaryUtils
Imports AlbeTix
Imports OTTradePlanEngine2008
Imports OTUtility2008.modDBUtils

Partial Module modDBUpdates

    ''' <summary>
    ''' Rewrites every row of TradePlans in place. The key columns and the blob are decoded into a
    ''' fresh CTradePlan, and the blob is re-encoded in the PR3E layout. A condition whose stop
    ''' document cannot be found or compiled comes back downgraded: Stop becomes None and Both
    ''' becomes Order. The None ones are then left out when the step is rewritten.
    ''' </summary>
    Private Sub UpdateActivePlans2007PR3E(ByVal oDatabase As dao.Database, ByVal oOTUtility As AlbeTix.IOTUtility)
        ' UpdateActivePlans()
        'DESCRIPTION:   Updates any active plans in the database.
        'ARGUMENT LIST: oDatabase - Database
        'RETURN VALUE:  None


        Dim sSQL As String
        Dim oRS1 As dao.Recordset
        Dim oTradePlan As ITradePlan
        Dim sAccountName As String
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String
        Dim nSymbolType As enuSymbolType
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Int16
        Dim oTradePlanGroups As SortedList
        Dim oBinReader As BinaryReader

        'Our collections of trade plans organized by back testing collections
        oTradePlanGroups = New SortedList

        sSQL = "Select * From [TradePlans]"
        ' A dynaset is opened so rows can be edited while iterating. On an empty table EOF is true
        ' at once and nothing is written.
        oRS1 = oDatabase.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)
        While oRS1.EOF = False
            ' The key columns are stored outside the blob and are handed to the reader, which
            ' copies them onto the plan. CStr throws on a Null column value, so these columns are
            ' expected to be filled.
            sAccountName = _
                CStr(CType(oRS1.Fields("AccountName"), DAO._Field).Value)
            sSymbol = CStr(CType(oRS1.Fields("Symbol"), DAO._Field).Value)
            sCountry = CStr(CType(oRS1.Fields("Country"), DAO._Field).Value)
            sExchange = CStr(CType(oRS1.Fields("Exchange"), DAO._Field).Value)
            nSymbolType = CType(CInt(CType(oRS1.Fields("SymbolType"), DAO._Field).Value), enuSymbolType)
            nPeriodicity = CType(CInt(CType(oRS1.Fields("Periodicity"), DAO._Field).Value), enuPeriodicity)
            nCompression = CShort(CType(oRS1.Fields("Compression"), DAO._Field).Value)

            ' When ReadBinaryData returns Nothing, the row is skipped and keeps its existing blob.
            oBinReader = ReadBinaryData(oRS1.Fields("TradePlanData"))

            If Not oBinReader Is Nothing Then
                oTradePlan = New CTradePlan

                TradePlanFromBinary2007PR3E(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oOTUtility, oBinReader, oTradePlan)
                ' Decoding is complete here, so the reader is released before the same field is
                ' rewritten.
                oBinReader.Close()

                ' Edit must come before the field is rewritten and Update after it. Otherwise DAO
                ' drops the pending change when MoveNext leaves the row.
                oRS1.Edit()
                TradePlanToBinary2007PR3E(oTradePlan, oRS1.Fields("TradePlanData"))
                oRS1.Update(dao.UpdateCriteriaEnum.dbUpdateRegular, False)
            End If

            oRS1.MoveNext()
        End While
        oRS1.Close()

    End Sub

    ''' <summary>
    ''' Populates the caller's plan object rather than replacing it. The blob holds, in order:
    ''' TradePlanBase, Active/Started/Completed, start and completed dates as OLE Automation
    ''' doubles, current and previous step as Int32, InitialQuantity as Single, InitialOrderLevel as
    ''' Double, then an Int32 step count followed by that many steps.
    ''' </summary>
    Friend Sub TradePlanFromBinary2007PR3E(ByVal sAccountName As String, _
                                          ByVal sSymbol As String, _
                                          ByVal sCountry As String, _
                                          ByVal sExchange As String, _
                                          ByVal nSymbolType As enuSymbolType, _
                                          ByVal nPeriodicity As enuPeriodicity, _
                                          ByVal nCompression As Int16, _
                                          ByVal oOTUtility As AlbeTix.IOTUtility, _
                                          ByVal oReader As BinaryReader, _
                                          ByRef oTradePlan As ITradePlan)
        Dim i As Int32
        Dim nNumSteps As Integer
        Dim oTradeStep As ITradeStep


        oTradePlan.AccountName = sAccountName
        oTradePlan.Symbol = sSymbol
        oTradePlan.Country = sCountry
        oTradePlan.Exchange = sExchange
        oTradePlan.SymbolType = nSymbolType
        oTradePlan.Periodicity = nPeriodicity
        oTradePlan.Compression = nCompression

        oTradePlan.TradePlanBase = oReader.ReadString()

        oTradePlan.Active = oReader.ReadBoolean()
        oTradePlan.Started = oReader.ReadBoolean()
        oTradePlan.Completed = oReader.ReadBoolean()

        ' FromOADate treats the whole part as days and the fraction as time of day, so two stored
        ' values 0.5 apart are twelve hours apart.
        oTradePlan.StartDate = Date.FromOADate(oReader.ReadDouble())
        oTradePlan.CompletedDate = Date.FromOADate(oReader.ReadDouble())

        oTradePlan.CurrentStep = oReader.ReadInt32()
        oTradePlan.PreviousStep = oReader.ReadInt32()

        oTradePlan.InitialQuantity = oReader.ReadSingle()
        oTradePlan.InitialOrderLevel = oReader.ReadDouble()

        ' A count of zero or less skips the loop and leaves the plan with no steps. Each step,
        ' including all its conditions, is read completely before the next one starts.
        nNumSteps = oReader.ReadInt32()

        For i = 0 To nNumSteps - 1
            oTradeStep = New CTradeStep
            TradeStepFromBinary2007PR3E(oReader, oOTUtility, oTradeStep)
            oTradePlan.AddTradeStep(oTradeStep)
        Next i

    End Sub

    ''' <summary>
    ''' Serializes the plan into a memory stream in exactly the order TradePlanFromBinary2007PR3E
    ''' reads, then passes the stream to AppendBinaryData for the DAO field. AccountName, Symbol and
    ''' the other key values are not written because they live in their own columns.
    ''' </summary>
    Friend Sub TradePlanToBinary2007PR3E(ByRef oTradePlan As ITradePlan, ByVal oField As dao.Field)
        'DESCRIPTION:   Writes the trade plan to binary
        'ARGUMENT LIST: oTradePlan - Reference to the current trade plan
        'RETURN VALUE:  None


        Dim oMemoryStream As MemoryStream
        Dim oBinWriter As BinaryWriter
        Dim oTradeStep As ITradeStep

        oMemoryStream = New MemoryStream
        oBinWriter = New BinaryWriter(oMemoryStream)

        ' Write(String) emits a length prefix followed by the encoded text, which is the form
        ' ReadString consumes.
        oBinWriter.Write(oTradePlan.TradePlanBase)

        oBinWriter.Write(oTradePlan.Active)
        oBinWriter.Write(oTradePlan.Started)
        oBinWriter.Write(oTradePlan.Completed)

        oBinWriter.Write(oTradePlan.StartDate.ToOADate)
        oBinWriter.Write(oTradePlan.CompletedDate.ToOADate)

        oBinWriter.Write(oTradePlan.CurrentStep)
        oBinWriter.Write(oTradePlan.PreviousStep)

        oBinWriter.Write(oTradePlan.InitialQuantity)
        oBinWriter.Write(oTradePlan.InitialOrderLevel)

        ' The reader loops on this count, so NumSteps has to equal the number of items Steps
        ' enumerates. A mismatch misaligns everything that follows.
        oBinWriter.Write(oTradePlan.NumSteps)

        For Each oTradeStep In oTradePlan.Steps
            TradeStepToBinary2007PR3E(oTradeStep, oBinWriter)
        Next oTradeStep

        ' AppendBinaryData has to run before Close, because closing the BinaryWriter also closes
        ' the MemoryStream it wraps.
        AppendBinaryData(oMemoryStream, oField)
        oBinWriter.Close()
    End Sub

    ''' <summary>
    ''' Reads the step header: QuantityPercent as Single, IsLong, Started, Completed and two OA
    ''' dates. It then reads an Int32 condition count and that many conditions, adding each in
    ''' stream order. A condition is added even if reading it downgraded its type to ConditionNone.
    ''' </summary>
    Private Sub TradeStepFromBinary2007PR3E(ByVal oReader As BinaryReader, ByVal oOTUtility As AlbeTix.IOTUtility, ByRef oTradeStep As ITradeStep)
        Dim n As Int32
        Dim nNumConditions As Int32
        Dim oTradeCondition As ITradeCondition

        oTradeStep.QuantityPercent = oReader.ReadSingle
        oTradeStep.IsLong = oReader.ReadBoolean
        oTradeStep.Started = oReader.ReadBoolean
        oTradeStep.Completed = oReader.ReadBoolean
        oTradeStep.StartDate = Date.FromOADate(oReader.ReadDouble)
        oTradeStep.CompletedDate = Date.FromOADate(oReader.ReadDouble)

        nNumConditions = oReader.ReadInt32()

        For n = 0 To nNumConditions - 1
            oTradeCondition = New CTradeCondition
            TradeConditionFromBinary2007PR3E(oReader, oOTUtility, oTradeCondition)
            oTradeStep.AddCondition(oTradeCondition)
        Next n

    End Sub

    ''' <summary>
    ''' Conditions of type ConditionNone are not written, and are left out of the condition count
    ''' written before them.
    ''' </summary>
    Friend Sub TradeStepToBinary2007PR3E(ByVal oTradeStep As ITradeStep, ByVal oWriter As BinaryWriter)
        Dim oTradeCondition As ITradeCondition

        ' Header fields go out in the same order TradeStepFromBinary2007PR3E reads them.
        oWriter.Write(oTradeStep.QuantityPercent)
        oWriter.Write(oTradeStep.IsLong)
        oWriter.Write(oTradeStep.Started)
        oWriter.Write(oTradeStep.Completed)
        oWriter.Write(oTradeStep.StartDate.ToOADate)
        oWriter.Write(oTradeStep.CompletedDate.ToOADate)
        ' TradeStepFromBinary2007PR3E loops exactly this many times, so the value must equal the
        ' number of records the loop below actually writes.
        oWriter.Write(WrittenConditionCount(oTradeStep)) ' Redundant, but keep to support reverse compatibility
        For Each oTradeCondition In oTradeStep.Conditions
            If oTradeCondition.ConditionType <> ITradeCondition.enuConditionType.ConditionNone Then
                TradeConditionToBinary2007PR3E(oTradeCondition, oWriter)
            End If
        Next oTradeCondition
    End Sub
    ''' <summary>
    ''' Decodes one condition in three stages. First come an Int16 type, an Int16 virtual type and
    ''' the UseInitialOrderLevel flag. Next comes an order block for Order or Both, then a stop
    ''' block for Stop or for Both with no virtual type. A fixed tail follows that is present for
    ''' every type. The stop is rebuilt by looking up its document name in the SDK stops collection,
    ''' so the result depends on which stop documents that collection holds.
    ''' </summary>
    Private Sub TradeConditionFromBinary2007PR3E(ByVal oReader As BinaryReader, ByVal oOTUtility As AlbeTix.IOTUtility, ByRef oTradeCondition As ITradeCondition)
        Dim oSDKDocumentsByType As SortedList
        Dim nNumParameters As Integer
        Dim nNumParameterNameChars As Integer
        Dim i As Integer
        Dim sParameterName As String
        Dim sDocumentName As String
        Dim fValue As Single

        oSDKDocumentsByType = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.SDKCollectionStops)

        ' These three values decide which optional blocks follow, so they must be read first and
        ' in this order.
        oTradeCondition.ConditionType = CShort(oReader.ReadInt16)
        oTradeCondition.VirtualType = CShort(oReader.ReadInt16)
        oTradeCondition.UseInitialOrderLevel = oReader.ReadBoolean

        If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ConditionOrder Or _
           oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ConditionBoth Then
            ' The condition object is passed as an ITradePlanOrder, so the order fields are set
            ' directly on it.
            OrderDetailsFromBinary2007PR3E(oReader, oTradeCondition)
        End If

        ' 6. Stop name
        If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ConditionStop Or _
           (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ConditionBoth And oTradeCondition.VirtualType = ITradeCondition.enuVirtualType.VirtualTypeNone) Then
            ' The document name is stored as a one-byte length followed by that many characters,
            ' unlike the Write(String) prefix. A name therefore cannot exceed 255 characters.
            nNumParameterNameChars = oReader.ReadByte()
            sDocumentName = New String(oReader.ReadChars(nNumParameterNameChars))

            ' The parameter count is read before the lookup because it is needed either way,
            ' either to apply the parameters or to skip past them.
            nNumParameters = oReader.ReadInt32

            If oSDKDocumentsByType.ContainsKey(sDocumentName) Then
                ' The collection maps a document name to the value CreateStop builds the stop
                ' from. A name not in the collection creates nothing here.
                oTradeCondition.Stop = oOTUtility.CreateStop(CStr(oSDKDocumentsByType.Item(sDocumentName)))
            End If

            ' To preserve the underlying data stream, we will read in all the parameters and set them if they
            ' match, otherwise, we'll discard the data.
            If Not oTradeCondition.Stop Is Nothing AndAlso oTradeCondition.Stop.Compiled Then
                ' Parameters are matched by position and name together, ignoring case. For
                ' example, if stored parameter 2 has a different name from the stop's parameter 2,
                ' the stored value is read and thrown away and the stop keeps its own value.
                For i = 0 To nNumParameters - 1
                    nNumParameterNameChars = oReader.ReadByte
                    sParameterName = New String(oReader.ReadChars(nNumParameterNameChars))
                    fValue = oReader.ReadSingle
                    If StrComp(sParameterName, oTradeCondition.Stop.ParameterName(i), CompareMethod.Text) = 0 Then
                        oTradeCondition.Stop.ParameterValue(i) = fValue
                    End If
                Next

                ' PegType no longer exists.  Use UseClosePrice.
                oTradeCondition.Stop.UseClosePrice = oReader.ReadBoolean
                ' PriceMethod no longer exists.  Use Unit.
                oTradeCondition.Stop.Unit = CType(oReader.ReadInt16, enuPriceUnit)
            Else
                ' We had problems loading or compiling this document.  Set it to nothing and discard the remaining records.
                oTradeCondition.Stop = Nothing
                ' Once the stop is gone, a Both condition still has its order part and becomes
                ' Order. A Stop condition has nothing left and becomes None, so the step writer
                ' leaves it out.
                If (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ConditionBoth) Then
                    oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ConditionOrder
                Else
                    oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ConditionNone
                End If
                ' These reads only advance the stream past the stored parameters, the boolean and
                ' the Int16, so the tail below starts at the right byte.
                For i = 0 To nNumParameters - 1
                    nNumParameterNameChars = oReader.ReadByte
                    sParameterName = New String(oReader.ReadChars(nNumParameterNameChars))
                    fValue = oReader.ReadSingle
                Next i
                oReader.ReadBoolean()
                oReader.ReadInt16()
            End If
        End If

        ' The tail is read for every condition type, including one that had neither block.
        oTradeCondition.CurrentLevel = oReader.ReadDouble
        oTradeCondition.DateSatisfied = Date.FromOADate(oReader.ReadDouble)
        oTradeCondition.DateModified = Date.FromOADate(oReader.ReadDouble)
        oTradeCondition.ConditionMet = oReader.ReadBoolean
        oTradeCondition.Satisfied = oReader.ReadBoolean
        oTradeCondition.NextStep = oReader.ReadInt32
        oTradeCondition.VBARule = oReader.ReadString
    End Sub
    ''' <summary>
    ''' Reads a condition's order block in a fixed sequence. It starts with three status flags and
    ''' route, token and number strings, then four Int16 enums, a time limit, two quantities, a show
    ''' quantity and four offsets. Two discarded doubles come next, then one offset direction and
    ''' unit, and finally submitted and executed dates and prices.
    ''' </summary>
    Public Sub OrderDetailsFromBinary2007PR3E(ByVal oBin As BinaryReader, ByRef oTradePlanOrder As ITradePlanOrder)
        oTradePlanOrder.OrderSubmitted = oBin.ReadBoolean
        oTradePlanOrder.OrderFilled = oBin.ReadBoolean
        oTradePlanOrder.OrderError = oBin.ReadBoolean

        ' These strings follow the layout StringFromBinary consumes, not the Write(String) prefix
        ' used elsewhere in the blob.
        oTradePlanOrder.OrderRoute = StringFromBinary(oBin)
        oTradePlanOrder.OrderToken = StringFromBinary(oBin)
        oTradePlanOrder.OrderNumber = StringFromBinary(oBin)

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

        ' LastValue
        oBin.ReadDouble()

        ' LastDate
        oBin.ReadDouble()

        ' The two doubles before this line are still read so that the stream stays aligned, even
        ' though their values are dropped.
        oTradePlanOrder.StopOffsetDirection = CType(oBin.ReadInt16, IOrder.enuOffsetDirection)

        oTradePlanOrder.StopOffsetUnit = CType(oBin.ReadInt16, IOrder.enuOffsetUnit)

        ' Only one direction and unit pair is stored, so the limit offset takes on the stop
        ' offset's settings.
        oTradePlanOrder.LimitOffsetDirection = oTradePlanOrder.StopOffsetDirection
        oTradePlanOrder.LimitOffsetUnit = oTradePlanOrder.StopOffsetUnit

        oTradePlanOrder.DateSubmitted = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.DateExecuted = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.SubmittedPrice = oBin.ReadDouble
        oTradePlanOrder.ExecutedPrice = oBin.ReadDouble

        ' A route stored under one particular legacy name, matched case-insensitively, is renamed
        ' to Default. Any other route is kept as read.
        If StrComp(oTradePlanOrder.OrderRoute, "Nirvana", CompareMethod.Text) = 0 Then
            oTradePlanOrder.OrderRoute = "Default"
        End If
    End Sub

    ''' <summary>
    ''' Adds Host, Port and ClientID columns to Brokers and attaches a description to each. It then
    ''' fills every broker row with one set of connection values and records the new version.
    ''' sVersion is ByRef so the caller learns the version reached.
    ''' </summary>
    Private Sub UpdateTo2007PR3G(ByVal oDatabase As dao.Database, ByRef sVersion As String)
        'DESCRIPTION:   Updates the database to the 2007 PR3G version
        'ARGUMENT LIST: oDatabase - Database to update
        'RETURN VALUE:  None

        Dim sSQL As String
        Dim oTableDef As dao.TableDef

        sVersion = "2007 PR3G"

        ' 2007 PR3G changes
        '   Brokers:
        '       Host
        '       Port
        '       ClientID

        oTableDef = oDatabase.TableDefs("Brokers")
        CreateDBField(oTableDef, "Host", dao.DataTypeEnum.dbText, True, "")
        CreateDBField(oTableDef, "Port", dao.DataTypeEnum.dbInteger, True, 7496)
        CreateDBField(oTableDef, "ClientID", dao.DataTypeEnum.dbInteger, True, 2000)

        SetDBFieldDescription(oTableDef.Fields("Host"), "The host's IP address where the broker application resides.")
        SetDBFieldDescription(oTableDef.Fields("Port"), "The port to connect to the host broker application.")
        SetDBFieldDescription(oTableDef.Fields("ClientID"), "The unique ID to identify us to the host broker application.")

        ' With no WHERE clause, every row in Brokers receives the same host, port and client ID.
        sSQL = "Update [Brokers] Set [Host] = '127.0.0.1', [Port] = 7496, [ClientID] = 2000"
        oDatabase.Execute(sSQL)

        ' SQLFixup prepares the version text before it is quoted into the SQL literal. This update
        ' also has no WHERE clause, so every Version row gets the number.
        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

        ' goProcess is shared module state, and its ProcessMajor text is reset once this step has
        ' finished its work.
        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' Converts every stored plan before writing the version. If the conversion throws, the Version
    ''' table keeps its old number, although sVersion has already been changed for the caller.
    ''' </summary>
    Private Sub UpdateTo2007PR3I(ByVal oDatabase As dao.Database, oOTUtility As AlbeTix.IOTUtility, ByRef sVersion As String)
        'DESCRIPTION:   Updates the database to the 2007 PR3I version
        'ARGUMENT LIST: oDatabase - Database to update
        '               sVersion - String
        'RETURN VALUE:  None

        sVersion = "2007 PR3I"

        UpdateActivePlans2007PR3I(oDatabase, oOTUtility)

        Dim sSQL As String
        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

        goProcess.ProcessMajor = ""
    End Sub

    ''' <summary>
    ''' Walks the rows the same way as the PR3E pass. It decodes with the PR3I reader, whose
    ''' condition tail also carries StopAlwaysActive, and writes back through the field-level PR3I
    ''' writer with appending switched on.
    ''' </summary>
    Private Sub UpdateActivePlans2007PR3I(ByVal oDatabase As dao.Database, ByVal oOTUtility As AlbeTix.IOTUtility)
        ' UpdateActivePlans()
        'DESCRIPTION:   Updates any active plans in the database.
        'ARGUMENT LIST: oDatabase - Database
        'RETURN VALUE:  None


        Dim sSQL As String
        Dim oRS1 As dao.Recordset
        Dim oTradePlan As ITradePlan
        Dim sAccountName As String
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String
        Dim nSymbolType As enuSymbolType
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Int16
        Dim oTradePlanGroups As SortedList
        Dim oBinReader As BinaryReader

        'Our collections of trade plans organized by back testing collections
        oTradePlanGroups = New SortedList

        sSQL = "Select * From [TradePlans]"
        oRS1 = oDatabase.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)
        While oRS1.EOF = False
            sAccountName = _
                CStr(CType(oRS1.Fields("AccountName"), DAO._Field).Value)
            sSymbol = CStr(CType(oRS1.Fields("Symbol"), DAO._Field).Value)
            sCountry = CStr(CType(oRS1.Fields("Country"), DAO._Field).Value)
            sExchange = CStr(CType(oRS1.Fields("Exchange"), DAO._Field).Value)
            nSymbolType = CType(CInt(CType(oRS1.Fields("SymbolType"), DAO._Field).Value), enuSymbolType)
            nPeriodicity = CType(CInt(CType(oRS1.Fields("Periodicity"), DAO._Field).Value), enuPeriodicity)
            nCompression = CShort(CType(oRS1.Fields("Compression"), DAO._Field).Value)

            oBinReader = ReadBinaryData(oRS1.Fields("TradePlanData"))

            If Not oBinReader Is Nothing Then
                oTradePlan = New CTradePlan

                TradePlanFromBinary2007PR3I(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oOTUtility, oBinReader, oTradePlan)
                oBinReader.Close()

                oRS1.Edit()
                ' True makes the writer append the serialized plan to the field. With False the
                ' plan would be serialized but the field left untouched.
                TradePlanToBinary2007PR3I(oTradePlan, True, oRS1.Fields("TradePlanData"))
                oRS1.Update(dao.UpdateCriteriaEnum.dbUpdateRegular, False)
            End If

            oRS1.MoveNext()
        End While
        oRS1.Close()

    End Sub

    ''' <summary>
    ''' The plan-level layout is identical to the PR3E reader. The formats differ further down, in
    ''' the condition records reached through TradeStepFromBinary2007PR3I.
    ''' </summary>
    Friend Sub TradePlanFromBinary2007PR3I(ByVal sAccountName As String, _
                                          ByVal sSymbol As String, _
                                          ByVal sCountry As String, _
                                          ByVal sExchange As String, _
                                          ByVal nSymbolType As enuSymbolType, _
                                          ByVal nPeriodicity As enuPeriodicity, _
                                          ByVal nCompression As Int16, _
                                          ByVal oOTUtility As AlbeTix.IOTUtility, _
                                          ByVal oReader As BinaryReader, _
                                          ByRef oTradePlan As ITradePlan)
        Dim i As Int32
        Dim nNumSteps As Integer
        Dim oTradeStep As ITradeStep


        oTradePlan.AccountName = sAccountName
        oTradePlan.Symbol = sSymbol
        oTradePlan.Country = sCountry
        oTradePlan.Exchange = sExchange
        oTradePlan.SymbolType = nSymbolType
        oTradePlan.Periodicity = nPeriodicity
        oTradePlan.Compression = nCompression

        oTradePlan.TradePlanBase = oReader.ReadString()

        oTradePlan.Active = oReader.ReadBoolean()
        oTradePlan.Started = oReader.ReadBoolean()
        oTradePlan.Completed = oReader.ReadBoolean()

        oTradePlan.StartDate = Date.FromOADate(oReader.ReadDouble())
        oTradePlan.CompletedDate = Date.FromOADate(oReader.ReadDouble())

        oTradePlan.CurrentStep = oReader.ReadInt32()
        oTradePlan.PreviousStep = oReader.ReadInt32()

        oTradePlan.InitialQuantity = oReader.ReadSingle()
        oTradePlan.InitialOrderLevel = oReader.ReadDouble()

        nNumSteps = oReader.ReadInt32()

        For i = 0 To nNumSteps - 1
            oTradeStep = New CTradeStep
            TradeStepFromBinary2007PR3I(oReader, oOTUtility, oTradeStep)
            oTradePlan.AddTradeStep(oTradeStep)
        Next i

    End Sub

    ''' <summary>
    ''' Builds the plan bytes through the BinaryWriter overload. Only when bAppendData is True is
    ''' the stream handed to AppendBinaryData; Close then releases both the writer and the stream.
    ''' </summary>
    Friend Sub TradePlanToBinary2007PR3I(ByRef oTradePlan As ITradePlan, ByVal bAppendData As Boolean, ByVal oField As dao.Field)
        'DESCRIPTION:   Writes the trade plan to binary
        'ARGUMENT LIST: oTradePlan - Reference to the current trade plan
        'RETURN VALUE:  None


        Dim oMemoryStream As MemoryStream
        Dim oBinWriter As BinaryWriter

        oMemoryStream = New MemoryStream
        oBinWriter = New BinaryWriter(oMemoryStream)

        ' With these two arguments, overload resolution picks the BinaryWriter version, which does
        ' the field-by-field writing.
        TradePlanToBinary2007PR3I(oTradePlan, oBinWriter)

        If bAppendData Then
            AppendBinaryData(oMemoryStream, oField)
        End If

        oBinWriter.Close()
    End Sub

    ''' <summary>
    ''' Writes the plan body to a writer the caller supplies, so a plan can sit inside a larger
    ''' stream. The order mirrors TradePlanFromBinary2007PR3I, and NumSteps must match what Steps
    ''' enumerates.
    ''' </summary>
    Friend Sub TradePlanToBinary2007PR3I(ByRef oTradePlan As ITradePlan, ByVal oWriter As BinaryWriter)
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

        Dim oTradeStep As ITradeStep
        For Each oTradeStep In oTradePlan.Steps
            TradeStepToBinary2007PR3I(oTradeStep, oWriter)
        Next oTradeStep
    End Sub
    ''' <summary>
    ''' Reads the step header and conditions in the same layout as the PR3E step reader, but each
    ''' condition goes through the PR3I condition reader.
    ''' </summary>
    Private Sub TradeStepFromBinary2007PR3I(ByVal oReader As BinaryReader, ByVal oOTUtility As AlbeTix.IOTUtility, ByRef oTradeStep As ITradeStep)
        Dim n As Int32
        Dim nNumConditions As Int32
        Dim oTradeCondition As ITradeCondition

        oTradeStep.QuantityPercent = oReader.ReadSingle
        oTradeStep.IsLong = oReader.ReadBoolean
        oTradeStep.Started = oReader.ReadBoolean
        oTradeStep.Completed = oReader.ReadBoolean
        oTradeStep.StartDate = Date.FromOADate(oReader.ReadDouble)
        oTradeStep.CompletedDate = Date.FromOADate(oReader.ReadDouble)

        nNumConditions = oReader.ReadInt32()

        For n = 0 To nNumConditions - 1
            oTradeCondition = New CTradeCondition
            TradeConditionFromBinary2007PR3I(oReader, oOTUtility, oTradeCondition)
            oTradeStep.AddCondition(oTradeCondition)
        Next n

    End Sub

    ''' <summary>
    ''' Conditions of type ConditionNone are skipped here too, and are left out of the written count.
    ''' </summary>
    Friend Sub TradeStepToBinary2007PR3I(ByVal oTradeStep As ITradeStep, ByVal oWriter As BinaryWriter)
        Dim oTradeCondition As ITradeCondition

        oWriter.Write(oTradeStep.QuantityPercent)
        oWriter.Write(oTradeStep.IsLong)
        oWriter.Write(oTradeStep.Started)
        oWriter.Write(oTradeStep.Completed)
        oWriter.Write(oTradeStep.StartDate.ToOADate)
        oWriter.Write(oTradeStep.CompletedDate.ToOADate)
        ' This count and the conditions the loop writes must agree, or TradeStepFromBinary2007PR3I
        ' falls out of step.
        oWriter.Write(WrittenConditionCount(oTradeStep)) ' Redundant, but keep to support reverse compatibility
        For Each oTradeCondition In oTradeStep.Conditions
            If oTradeCondition.ConditionType <> ITradeCondition.enuConditionType.ConditionNone Then
                TradeConditionToBinary2007PR3I(oTradeCondition, oWriter)
            End If
        Next oTradeCondition
    End Sub
    ''' <summary>
    ''' Matches the PR3E condition reader field for field and adds one trailing StopAlwaysActive
    ''' boolean. Order details are read through OrderDetailsFromBinary2007PR3I.
    ''' </summary>
    Private Sub TradeConditionFromBinary2007PR3I(ByVal oReader As BinaryReader, ByVal oOTUtility As AlbeTix.IOTUtility, ByRef oTradeCondition As ITradeCondition)
        Dim oSDKDocumentsByType As SortedList
        Dim nNumParameters As Integer
        Dim nNumParameterNameChars As Integer
        Dim i As Integer
        Dim sParameterName As String
        Dim sDocumentName As String
        Dim fValue As Single

        oSDKDocumentsByType = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.SDKCollectionStops)

        oTradeCondition.ConditionType = CShort(oReader.ReadInt16)
        oTradeCondition.VirtualType = CShort(oReader.ReadInt16)
        oTradeCondition.UseInitialOrderLevel = oReader.ReadBoolean

        If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ConditionOrder Or _
           oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ConditionBoth Then
            OrderDetailsFromBinary2007PR3I(oReader, oTradeCondition)
        End If

        ' 6. Stop name
        If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ConditionStop Or _
           (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ConditionBoth And oTradeCondition.VirtualType = ITradeCondition.enuVirtualType.VirtualTypeNone) Then
            nNumParameterNameChars = oReader.ReadByte()
            sDocumentName = New String(oReader.ReadChars(nNumParameterNameChars))

            nNumParameters = oReader.ReadInt32

            ' A name missing from the stops collection leaves Stop unassigned, which sends the
            ' condition down the discard branch below.
            If oSDKDocumentsByType.ContainsKey(sDocumentName) Then
                oTradeCondition.Stop = oOTUtility.CreateStop(CStr(oSDKDocumentsByType.Item(sDocumentName)))
            End If

            ' To preserve the underlying data stream, we will read in all the parameters and set them if they
            ' match, otherwise, we'll discard the data.
            If Not oTradeCondition.Stop Is Nothing AndAlso oTradeCondition.Stop.Compiled Then
                ' As in PR3E, a stored parameter value is applied only when its name matches the
                ' stop's parameter at the same index.
                For i = 0 To nNumParameters - 1
                    nNumParameterNameChars = oReader.ReadByte
                    sParameterName = New String(oReader.ReadChars(nNumParameterNameChars))
                    fValue = oReader.ReadSingle
                    If StrComp(sParameterName, oTradeCondition.Stop.ParameterName(i), CompareMethod.Text) = 0 Then
                        oTradeCondition.Stop.ParameterValue(i) = fValue
                    End If
                Next

                ' PegType no longer exists.  Use UseClosePrice.
                oTradeCondition.Stop.UseClosePrice = oReader.ReadBoolean
                ' PriceMethod no longer exists.  Use Unit.
                oTradeCondition.Stop.Unit = CType(oReader.ReadInt16, enuPriceUnit)
            Else
                ' We had problems loading or compiling this document.  Set it to nothing and discard the remaining records.
                oTradeCondition.Stop = Nothing
                ' A Both condition keeps its order part and becomes Order, while a Stop condition
                ' becomes None and is then dropped by TradeStepToBinary2007PR3I.
                If (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ConditionBoth) Then
                    oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ConditionOrder
                Else
                    oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ConditionNone
                End If
                For i = 0 To nNumParameters - 1
                    nNumParameterNameChars = oReader.ReadByte
                    sParameterName = New String(oReader.ReadChars(nNumParameterNameChars))
                    fValue = oReader.ReadSingle
                Next i
                oReader.ReadBoolean()
                oReader.ReadInt16()
            End If
        End If

        oTradeCondition.CurrentLevel = oReader.ReadDouble
        oTradeCondition.DateSatisfied = Date.FromOADate(oReader.ReadDouble)
        oTradeCondition.DateModified = Date.FromOADate(oReader.ReadDouble)
        oTradeCondition.ConditionMet = oReader.ReadBoolean
        oTradeCondition.Satisfied = oReader.ReadBoolean
        oTradeCondition.NextStep = oReader.ReadInt32
        oTradeCondition.VBARule = oReader.ReadString
        ' This boolean is the only field beyond the PR3E condition layout, so the matching writer
        ' has to emit it last.
        oTradeCondition.StopAlwaysActive = oReader.ReadBoolean
    End Sub

End Module
