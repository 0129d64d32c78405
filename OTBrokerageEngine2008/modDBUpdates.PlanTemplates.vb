' Upgrades an existing DAO database to newer layouts. UpdateTo2006PR3D renames brokerage ids in
' place and deletes unfilled historical orders. UpdateTo2006PR3G re-encodes the position blobs for
' the three Paper brokerage ids and moves each stored template out of the Templates table into its
' own .ott file. The *FromBinary3G readers decode the older blob layout field by field, and the
' writers re-encode it, so each reader and its matching writer must use the same field order and
' widths. Each upgrade writes the version row last and reports progress through
' goProcess.ProcessMajor, clearing it when done.
Imports AlbeTix
Imports enuSDKCollectionType = AlbeTix.IOTUtility.enuSDKCollectionType
Imports OTUtility2008
Imports OTUtility2008.modDBUtils
Imports OTUtility2008.modAppUtils
Imports OTUtility2008.modUtility
Imports OTBrokerageUtility2008
Imports OTBrokerageUtility2008.CBinaryUtils
Imports OTBrokerageUtility2008.CDBUtils
Imports OTTradePlanEngine2008
Imports dao

Partial Module modDBUpdates

''' <summary>
''' Sets Periodicity and Compression on the OpenPositions rows that match all six key columns
''' (brokerage, account, symbol, country, exchange, symbol type). If no row matches, nothing changes
''' and no error is raised.
''' </summary>
Private Sub UpdateOpenPositionsPR2C(ByVal oDatabase As Database, ByVal sBrokerage As String, ByVal sAccountNumber As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

    Dim sSQL As String
    
    ' String keys go through SQLFixup before being quoted, while enum and numeric values are
    ' concatenated as their integer values. For example, a compression of 5 becomes "[Compression]
    ' = 5".
    sSQL = "Update [OpenPositions] Set [Periodicity] = " & nPeriodicity & _
            ", [Compression] = " & nCompression & _
            " Where [Brokerage] = '" & SQLFixup(sBrokerage) & "' AND " & _
            "       [AccountNumber] = '" & SQLFixup(sAccountNumber) & "' AND " & _
            "       [Symbol] = '" & SQLFixup(sSymbol) & "' AND " & _
            "       [Country] = '" & SQLFixup(sCountry) & "' AND " & _
            "       [Exchange] = '" & SQLFixup(sExchange) & "' AND " & _
            "       [SymbolType] = " & nSymbolType

    oDatabase.Execute(sSQL)

End Sub

''' <summary>
''' sVersion is ByRef, so the caller sees the new version string even though this routine also
''' writes it to the Version table.
''' </summary>
Private Sub UpdateTo2006PR3D(ByVal oDatabase As Database, ByRef sVersion As String)

Dim sSQL As String

    goProcess.ProcessMajor = TL("Updating Orders and Positions Structure.")

    ' Set before any SQL runs, so the same value is written to the Version row at the end.
    sVersion = "2006 PR3D"
    
    'change Nirvana brokerage id to Paper
    sSQL = "Update [Accounts] Set [Brokerage] = 'Paper' Where [Brokerage] = 'Nirvana'"
    ' The old brokerage id is renamed in three variants: plain, GameMode and LabMode. Each table
    ' gets all three, so rows from every mode move to the matching Paper id.
    oDatabase.Execute(sSQL)
    sSQL = "Update [Accounts] Set [Brokerage] = 'Paper-GameMode' Where [Brokerage] = 'Nirvana-GameMode'"
    oDatabase.Execute(sSQL)
    sSQL = "Update [Accounts] Set [Brokerage] = 'Paper-LabMode' Where [Brokerage] = 'Nirvana-LabMode'"
    oDatabase.Execute(sSQL)

    ' The same three renames are repeated for every table that stores a Brokerage column, so
    ' accounts, orders, positions and trade plans still join on the same id afterwards.
    sSQL = "Update [HistoricalOrders] Set [Brokerage] = 'Paper' Where [Brokerage] = 'Nirvana'"
    oDatabase.Execute(sSQL)
    sSQL = "Update [HistoricalOrders] Set [Brokerage] = 'Paper-GameMode' Where [Brokerage] = 'Nirvana-GameMode'"
    oDatabase.Execute(sSQL)
    sSQL = "Update [HistoricalOrders] Set [Brokerage] = 'Paper-LabMode' Where [Brokerage] = 'Nirvana-LabMode'"
    oDatabase.Execute(sSQL)

    sSQL = "Update [HistoricalPositions] Set [Brokerage] = 'Paper' Where [Brokerage] = 'Nirvana'"
    oDatabase.Execute(sSQL)
    sSQL = "Update [HistoricalPositions] Set [Brokerage] = 'Paper-GameMode' Where [Brokerage] = 'Nirvana-GameMode'"
    oDatabase.Execute(sSQL)
    sSQL = "Update [HistoricalPositions] Set [Brokerage] = 'Paper-LabMode' Where [Brokerage] = 'Nirvana-LabMode'"
    oDatabase.Execute(sSQL)

    sSQL = "Update [OpenOrders] Set [Brokerage] = 'Paper' Where [Brokerage] = 'Nirvana'"
    oDatabase.Execute(sSQL)
    sSQL = "Update [OpenOrders] Set [Brokerage] = 'Paper-GameMode' Where [Brokerage] = 'Nirvana-GameMode'"
    oDatabase.Execute(sSQL)
    sSQL = "Update [OpenOrders] Set [Brokerage] = 'Paper-LabMode' Where [Brokerage] = 'Nirvana-LabMode'"
    oDatabase.Execute(sSQL)

    sSQL = "Update [OpenPositions] Set [Brokerage] = 'Paper' Where [Brokerage] = 'Nirvana'"
    oDatabase.Execute(sSQL)
    sSQL = "Update [OpenPositions] Set [Brokerage] = 'Paper-GameMode' Where [Brokerage] = 'Nirvana-GameMode'"
    oDatabase.Execute(sSQL)
    sSQL = "Update [OpenPositions] Set [Brokerage] = 'Paper-LabMode' Where [Brokerage] = 'Nirvana-LabMode'"
    oDatabase.Execute(sSQL)

    sSQL = "Update [TradePlans] Set [Brokerage] = 'Paper' Where [Brokerage] = 'Nirvana'"
    oDatabase.Execute(sSQL)
    sSQL = "Update [TradePlans] Set [Brokerage] = 'Paper-GameMode' Where [Brokerage] = 'Nirvana-GameMode'"
    oDatabase.Execute(sSQL)
    sSQL = "Update [TradePlans] Set [Brokerage] = 'Paper-LabMode' Where [Brokerage] = 'Nirvana-LabMode'"
    oDatabase.Execute(sSQL)

    ' The default broker setting in INI is overwritten unconditionally, whatever value it held
    ' before.
    sSQL = "Update [INI] Set [DataString] = 'Paper' Where [Item] = 'Default Broker'"
    oDatabase.Execute(sSQL)

    'delete all historical non-filled orders
    sSQL = "Delete From [HistoricalOrders] Where [Event] = " & IOrder.enuOrderEvent.OrderEventRejected & _
            " OR        [Event] = " & IOrder.enuOrderEvent.OrderEventCancelled & _
            " OR        [Event] = " & IOrder.enuOrderEvent.OrderEventReplaced

    ' Removes rejected, cancelled and replaced events from HistoricalOrders. The enum values are
    ' compared numerically against the Event column.
    oDatabase.Execute(sSQL)

    ' Written after every data change, so the stored version only advances once all earlier
    ' statements have run without raising.
    sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
    oDatabase.Execute(sSQL)

    goProcess.ProcessMajor = ""

End Sub

''' <summary>
''' Runs in three phases: re-encode positions, export each template to a file, then drop the
''' Templates table. The order matters, because the export reads from Templates before it is
''' dropped.
''' </summary>
Private Sub UpdateTo2006PR3G(ByVal oDatabase As Database, ByVal oOTUtility As IOTUtility, ByRef sVersion As String)

Dim sSQL As String
Dim asTemplates() As String
Dim nNumTemplates As Integer
Dim nCtr As Integer
Dim oTradePlan As ITradePlan
' Points at the TradePlans folder under the application path. Every exported template file is
' written here.
Dim oDir As New System.IO.DirectoryInfo(AppPath() & "\TradePlans\")

    'update Positions
    goProcess.ProcessMajor = TL("Updating Positions Structure.")
    sVersion = "2006 PR3G"
    ' Each of the three Paper brokerage ids is processed twice, once for OpenPositions and once
    ' for HistoricalPositions.
    UpdatePositions3G(oDatabase, "Paper", False) 'open positions
    UpdatePositions3G(oDatabase, "Paper", True)  'historical positions

    UpdatePositions3G(oDatabase, "Paper-LabMode", False) 'open positions
    UpdatePositions3G(oDatabase, "Paper-LabMode", True)  'historical positions

    UpdatePositions3G(oDatabase, "Paper-GameMode", False) 'open positions
    UpdatePositions3G(oDatabase, "Paper-GameMode", True)  'historical positions

    goProcess.ProcessMajor = TL("Updating Trade Plans Structure")

    'create TradePlans directory
    If oDir.Exists = False Then
        ' The folder must exist before TradePlanToFile3G creates a database file inside it.
        oDir.Create()
    End If

    'load all templates from the DB and add as TradePlan files
    nNumTemplates = GetTemplateNames3G(oDatabase, asTemplates)
    For nCtr = 0 To nNumTemplates - 1
        ' The template is loaded using its raw stored name, because the lookup in Templates
        ' matches on that exact name. Only after loading is the name rewritten for use as a file
        ' name.
        oTradePlan = LoadTemplate3G(oDatabase, oOTUtility, asTemplates(nCtr))
        ' The name goes through FileNameFixup and then SafeTableName, and the result becomes the
        ' .ott file name. Two templates whose names end up identical would write to the same file,
        ' and the later one replaces the earlier.
        asTemplates(nCtr) = FileNameFixup(asTemplates(nCtr))
        asTemplates(nCtr) = SafeTableName(asTemplates(nCtr))
        TradePlanToFile3G(oTradePlan, asTemplates(nCtr))
        
    Next

    'drop Templates table
    sSQL = "Drop Table [Templates]"
    ' Dropped only after every template has been written to a file. Dropping it earlier would lose
    ' the template data.
    oDatabase.Execute(sSQL)

    sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
    oDatabase.Execute(sSQL)

    goProcess.ProcessMajor = ""

End Sub

''' <summary>
''' Stores one trade plan as a small DAO database file. The file holds a single TemplateData table
''' with one IMAGE column and one row containing the serialized plan.
''' </summary>
Private Sub TradePlanToFile3G(ByVal oTradePlan As ITradePlan, ByVal sTemplateName As String)

Dim oBinary As IO.BinaryWriter
Dim oTemplateFile As System.IO.FileInfo
Dim oTemplateMDB As Database
Dim oRS As Recordset
Dim oBin As IO.MemoryStream
Dim sSQL As String

    oTemplateFile = New System.IO.FileInfo(AppPath() & "\TradePlans\" & sTemplateName & ".ott")

    ' Any existing file of the same name is deleted first, because CreateDatabase raises an error
    ' if the target file already exists.
    If oTemplateFile.Exists = True Then
        oTemplateFile.Delete()
    End If

    ' Creates the new database file through the shared DBEngine, using the given locale/collation
    ' connect string.
    oTemplateMDB = CType(goDBEngine(), DBEngine).CreateDatabase(AppPath() & "\TradePlans\" & sTemplateName & ".ott", ";LANGID=0x0409;CP=1252;COUNTRY=0")

    sSQL = "CREATE TABLE [TemplateData] ([TradePlanData] IMAGE)"
    oTemplateMDB.Execute(sSQL)

    sSQL = "Select * From [TemplateData]"

    ' A dynaset is opened so that a row can be added to the new, empty table.
    oRS = oTemplateMDB.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
    oBin = New IO.MemoryStream
    oBinary = New IO.BinaryWriter(oBin)

    ' Serializes the plan into the memory stream through the writer, before the row is added.
    TradePlanToBinary3G(oBinary, oTradePlan)

    With oRS
        .AddNew()
        ' Copies the memory stream's bytes into the IMAGE field. The writer is closed only after
        ' Update, because closing it also closes the underlying stream that this call reads.
        AppendBinaryData(oBin, .Fields("TradePlanData")) 'append the memorystream to the field
        .Update()
        oBinary.Close()
        .Close()

    End With

    oTemplateMDB.Close()

End Sub

''' <summary>
''' Collects every Name from Templates into asTemplates and returns how many were found. The array
''' grows by one slot per row with ReDim Preserve, so three rows give indexes 0 to 2 and a return
''' value of 3. With no rows the array is left unassigned and the result is 0.
''' </summary>
Private Function GetTemplateNames3G(ByVal oDatabase As Database, ByRef asTemplates() As String) As Integer

Dim oRS As Recordset
Dim sSQL As String
Dim nNumTemplates As Integer

    sSQL = "Select [Name] From [Templates]"

    oRS = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)

    While oRS.EOF = False
        ReDim Preserve asTemplates(nNumTemplates)
        asTemplates(nNumTemplates) = CStr(oRS.Fields("Name").Value)
        nNumTemplates = nNumTemplates + 1
        oRS.MoveNext()

    End While

    oRS.Close()

    Return nNumTemplates

End Function

''' <summary>
''' Reads the TradePlanData blob for one named template and decodes it into a new CTradePlan.
''' Returns Nothing when no row has that name.
''' </summary>
Private Function LoadTemplate3G(ByVal oDatabase As Database, ByVal oOTUtility As IOTUtility, ByVal sTemplateName As String) As ITradePlan
        
Dim oRS As Recordset
Dim sSQL As String
Dim oTradePlanBin As IO.BinaryReader = Nothing
Dim oTradePlanObject As ITradePlan = Nothing

    sSQL = "Select [TradePlanData] From [Templates] Where [Name] = '" & SQLFixup(sTemplateName) & "'"

    oRS = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)

    ' Only the first matching row is used, even if several rows share the name.
    If oRS.EOF = False Then
        ' Get the TradePlan binary and stream it into memory
        oTradePlanBin = ReadBinaryData(oRS.Fields("TradePlanData"))

    End If

    oRS.Close()

    If oTradePlanBin Is Nothing = False Then
        oTradePlanObject = New CTradePlan
        ' A template row holds only the plan blob, so the identity arguments are empty strings
        ' plus the fixed symbol-type, periodicity and compression values shown. The reader
        ' supplies all the remaining fields.
        TradePlanFromBinary3G("", "", "", "", CType(-1, enuSymbolType), CType(255, enuPeriodicity), 0, oOTUtility, oTradePlanBin, oTradePlanObject)
        oTradePlanBin.Close()

    End If

    Return oTradePlanObject

End Function

''' <summary>
''' Writes a plan in this order: Active, CurrentStep, PreviousStep, InitialQuantity, NumSteps, then
''' each step. TradePlanFromBinary3G reads back Boolean, Int32, Int32, Single, Int32 in the same
''' order.
''' </summary>
Private Sub TradePlanToBinary3G(ByVal oWriter As IO.BinaryWriter, ByVal oTradePlan As ITradePlan)

Dim oTradeStep As ITradeStep

    oWriter.Write(oTradePlan.Active)
    oWriter.Write(oTradePlan.CurrentStep)
    oWriter.Write(oTradePlan.PreviousStep)
    oWriter.Write(oTradePlan.InitialQuantity)

    ' The step count is written before the steps so a reader knows how many step records follow.
    ' It must equal the number of items Steps() yields.
    oWriter.Write(oTradePlan.NumSteps)

    For Each oTradeStep In oTradePlan.Steps()

        TradeStepToBinary3G(oWriter, oTradeStep)

    Next

End Sub

''' <summary>
''' Writes a step's quantity percent, flags and two dates (as OLE Automation doubles), then a
''' condition count followed by the conditions themselves.
''' </summary>
Private Sub TradeStepToBinary3G(ByVal oWriter As IO.BinaryWriter, ByVal oTradeStep As ITradeStep)

Dim oTradeCondition As ITradeCondition

    oWriter.Write(oTradeStep.QuantityPercent)
    oWriter.Write(oTradeStep.IsLong)
    oWriter.Write(oTradeStep.Started)
    oWriter.Write(oTradeStep.Completed)
    oWriter.Write(oTradeStep.StartDate.ToOADate())
    oWriter.Write(oTradeStep.CompletedDate.ToOADate())

    ' Conditions whose type is CONDITION_NONE are skipped below. The count written here must match
    ' the number actually written, or a reader would consume the wrong number of condition
    ' records.
    oWriter.Write(WrittenConditionCount(oTradeStep))
    For Each oTradeCondition In oTradeStep.Conditions()

        If oTradeCondition.ConditionType <> ITradeCondition.enuConditionType.CONDITION_NONE Then TradeConditionToBinary3G(oWriter, oTradeCondition)

    Next

End Sub

'*************************************************************************
'*                  Pre 3G Serialization Routines
'*************************************************************************

Private Sub TradePlanFromBinary3G(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oOTUtility As IOTUtility, ByVal oReader As IO.BinaryReader, ByRef oTradePlan As ITradePlan)

Dim nCtr As Integer
Dim nNumSteps As Integer
Dim oTradeStep As ITradeStep

    oTradePlan.AccountName = sAccountName
    oTradePlan.Symbol = sSymbol
    oTradePlan.Country = sCountry
    oTradePlan.Exchange = sExchange
    oTradePlan.SymbolType = nSymbolType
    oTradePlan.Periodicity = nPeriodicity
    oTradePlan.Compression = nCompression

    oTradePlan.Active = oReader.ReadBoolean
    oTradePlan.CurrentStep = oReader.ReadInt32
    oTradePlan.PreviousStep = oReader.ReadInt32
    oTradePlan.InitialQuantity = oReader.ReadSingle

    ' A step count of zero or less makes the loop below run no times, leaving the plan with no
    ' steps.
    nNumSteps = oReader.ReadInt32()

    For nCtr = 0 To nNumSteps - 1

        ' A new CTradeStep is created for every record, so steps never share an instance.
        oTradeStep = New CTradeStep

        TradeStepFromBinary3G(oReader, oOTUtility, oTradeStep)

        oTradePlan.AddTradeStep(oTradeStep)

    Next

End Sub

''' <summary>
''' Reads one step in the same order TradeStepToBinary3G writes it: a Single, three Booleans, two
''' OLE Automation dates, then a counted list of conditions.
''' </summary>
Private Sub TradeStepFromBinary3G(ByVal oReader As IO.BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeStep As ITradeStep)

Dim nCtr As Integer
Dim nNumConds As Integer
Dim oTradeCondition As ITradeCondition

    oTradeStep.QuantityPercent = oReader.ReadSingle
    oTradeStep.IsLong = oReader.ReadBoolean
    oTradeStep.Started = oReader.ReadBoolean
    oTradeStep.Completed = oReader.ReadBoolean
    oTradeStep.StartDate = Date.FromOADate(oReader.ReadDouble)
    oTradeStep.CompletedDate = Date.FromOADate(oReader.ReadDouble)

    nNumConds = oReader.ReadInt32

    For nCtr = 0 To nNumConds - 1

        oTradeCondition = New CTradeCondition

        TradeConditionFromBinary3G(oReader, oOTUtility, oTradeCondition)

        oTradeStep.AddCondition(oTradeCondition)

    Next

End Sub

''' <summary>
''' Decodes one condition. Order details are read only for entry conditions, and a stop block only
''' in the virtual-stop case. The trailing state fields are read in every case, so the reader must
''' consume exactly the bytes each branch wrote.
''' </summary>
Private Sub TradeConditionFromBinary3G(ByVal oReader As IO.BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeCondition As ITradeCondition)

Dim sKey As String
Dim sBinaryValue As String
Dim fBinaryValue As Single
Dim nCtr As Integer
Dim nNumChars As Integer
Dim nNumParameters As Integer
Dim asStops As SortedList

    ' Fetches the stop collection from the utility object. It maps a stored stop key to the value
    ' passed to CreateStop.
    asStops = oOTUtility.GetSDKCollection(enuSDKCollectionType.eStops)

    oTradeCondition.ConditionType = CType(oReader.ReadInt16, ITradeCondition.enuConditionType)
    oTradeCondition.VirtualType = CType(oReader.ReadInt16, ITradeCondition.enuVirtualType)

    ' Only enter-short and enter-long conditions carry an order-details block in this layout.
    If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.CONDITION_ENTER_SHORT Or oTradeCondition.ConditionType = ITradeCondition.enuConditionType.CONDITION_ENTER_LONG Then

        OrderDetailsFromBinary3G(oReader, oTradeCondition)

    End If

    If (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.CONDITION_VIRTUAL Or oTradeCondition.ConditionType = ITradeCondition.enuConditionType.CONDITION_ENTER_LONG) AndAlso oTradeCondition.VirtualType = ITradeCondition.enuVirtualType.VIRTUAL_STOP Then

        ' Each string in the stop block has a one-byte length prefix, so a key or parameter name
        ' is at most 255 characters.
        nNumChars = oReader.ReadByte
        sKey = New String(oReader.ReadChars(nNumChars))
        nNumParameters = oReader.ReadInt32

        ' When the stop key is known, the stop is created and each stored parameter is applied by
        ' position.
        If asStops.ContainsKey(sKey) = True Then
            oTradeCondition.Stop = oOTUtility.CreateStop(CStr(asStops.Item(sKey)))

            For nCtr = 0 To nNumParameters - 1
                nNumChars = oReader.ReadByte
                sBinaryValue = New String(oReader.ReadChars(nNumChars))
                fBinaryValue = oReader.ReadSingle

                ' A value is applied only when the stored name matches, case-insensitively, the
                ' stop's parameter name at the same index. On a mismatch the stop keeps its own
                ' value, but the stored value is still read.
                If StrComp(sBinaryValue, CType(oTradeCondition.Stop, CPlottableBase).ParameterName(nCtr), vbTextCompare) = 0 Then
                    CType(oTradeCondition.Stop, CPlottableBase).ParameterValue(nCtr) = fBinaryValue
                End If
            Next

            oTradeCondition.Stop.UseClosePrice = oReader.ReadBoolean
            oTradeCondition.Stop.Unit = CType(oReader.ReadInt16, enuPriceUnit)

        Else
            ' When the key is unknown, an enter-long condition is changed to enter-short and any
            ' other type to CONDITION_NONE. The remaining stop bytes are then read and discarded.
            If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.CONDITION_ENTER_LONG Then
                oTradeCondition.ConditionType = ITradeCondition.enuConditionType.CONDITION_ENTER_SHORT
            Else
                oTradeCondition.ConditionType = ITradeCondition.enuConditionType.CONDITION_NONE
            End If
            ' Discarding the parameters, the close-price flag and the unit keeps the reader
            ' aligned with the trailing fields that follow.
            For nCtr = 0 To nNumParameters - 1
                nNumChars = oReader.ReadByte
                oReader.ReadChars(nNumChars)
                oReader.ReadSingle()
            Next

            oReader.ReadBoolean()
            oReader.ReadInt16()

        End If

    End If

    ' These trailing state fields are read for every condition type, after any optional blocks.
    oTradeCondition.CurrentLevel = oReader.ReadDouble
    oTradeCondition.DateSatisfied = Date.FromOADate(oReader.ReadDouble)
    oTradeCondition.DateModified = Date.FromOADate(oReader.ReadDouble)
    oTradeCondition.ConditionMet = oReader.ReadBoolean
    oTradeCondition.Satisfied = oReader.ReadBoolean
    oTradeCondition.NextStep = oReader.ReadInt32

End Sub

''' <summary>
''' Reads the order block of an entry condition: three status flags, three length-prefixed strings,
''' four Int16 enums, quantities, offsets, direction and unit, dates and prices.
''' </summary>
Private Sub OrderDetailsFromBinary3G(ByVal oBin As IO.BinaryReader, ByRef oTradePlanOrder As ITradePlanOrder)

    oTradePlanOrder.OrderSubmitted = oBin.ReadBoolean
    oTradePlanOrder.OrderFilled = oBin.ReadBoolean
    oTradePlanOrder.OrderError = oBin.ReadBoolean

    oTradePlanOrder.OrderRoute = StringFromBinary(oBin)
    oTradePlanOrder.OrderToken = StringFromBinary(oBin)
    oTradePlanOrder.OrderNumber = StringFromBinary(oBin)

    oTradePlanOrder.OrderEvent = CType(oBin.ReadInt16(), IOrder.enuOrderEvent)
    oTradePlanOrder.OrderAction = CType(oBin.ReadInt16(), IOrder.enuOrderAction)
    oTradePlanOrder.OrderType = CType(oBin.ReadInt16(), IOrder.enuOrderType)
    oTradePlanOrder.OrderTIF = CType(oBin.ReadInt16(), IOrder.enuTimeInForce)

    oTradePlanOrder.Quantity = oBin.ReadSingle
    oTradePlanOrder.QuantityPercent = oBin.ReadSingle

    oTradePlanOrder.ShowQuantity = oBin.ReadInt32()
    oTradePlanOrder.LimitOffset = oBin.ReadDouble
    oTradePlanOrder.DiscOffset = oBin.ReadDouble
    oTradePlanOrder.StopOffset = oBin.ReadDouble
    oTradePlanOrder.TrailOffset = oBin.ReadDouble
    ' Two doubles in the stored layout have no destination here. They are read only to advance the
    ' stream to the next field.
    oBin.ReadDouble()
    oBin.ReadDouble()

    oTradePlanOrder.StopOffsetDirection = CType(oBin.ReadInt16(), IOrder.enuOffsetDirection)
    oTradePlanOrder.StopOffsetUnit = CType(oBin.ReadInt16(), IOrder.enuOffsetUnit)

    oTradePlanOrder.DateSubmitted = Date.FromOADate(oBin.ReadDouble())
    oTradePlanOrder.DateExecuted = Date.FromOADate(oBin.ReadDouble())

    oTradePlanOrder.SubmittedPrice = oBin.ReadDouble
    oTradePlanOrder.ExecutedPrice = oBin.ReadDouble

    ' An order route stored under the old brokerage id, matched case-insensitively, is renamed to
    ' Default.
    If StrComp(oTradePlanOrder.OrderRoute, "Nirvana", vbTextCompare) = 0 Then oTradePlanOrder.OrderRoute = "Default"

End Sub

''' <summary>
''' Re-encodes every row of one positions table for one brokerage. Each PositionData blob is decoded
''' in the old layout with its account attached, re-serialized by PositionToBinary3G, and written
''' back into the same field.
''' </summary>
Private Sub UpdatePositions3G(ByVal oDatabase As Database, ByVal sBroker As String, ByVal bHistorical As Boolean)

Dim sTableName As String
Dim oAccounts As IAccountCollection
Dim sCountry As String
Dim sExchange As String
Dim sSymbol As String
Dim oAccount As IAccount
Dim oPosition As IPosition
Dim oBin As IO.BinaryReader
Dim nPeriodicity As enuPeriodicity
Dim nCompression As Short
Dim nSymbolType As enuSymbolType
Dim oRS As Recordset
Dim sSQL As String
Dim oTradeData As IO.MemoryStream
Dim oTradeWriter As IO.BinaryWriter

    If bHistorical = True Then
        sTableName = "HistoricalPositions"
    Else
        sTableName = "OpenPositions"
    End If

    oAccounts = New CAccountCollection()

    'load all accounts for the specified broker
    LoadAccounts3G(oDatabase, sBroker, oAccounts)

    'if there are accounts for the brokerage then load the open positions
    If oAccounts.NumAccounts > 0 Then

        sSQL = "Select * From [" & sTableName & "] Where [Brokerage] = '" & SQLFixup(sBroker) & "'"

        oRS = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)

        While oRS.EOF = False

            'get the Account
            oAccount = oAccounts.Account(CStr(oRS.Fields("AccountNumber").Value))

            sSymbol = CStr(oRS.Fields("Symbol").Value)
            sCountry = CStr(oRS.Fields("Country").Value)
            sExchange = CStr(oRS.Fields("Exchange").Value)
            nSymbolType = CType(oRS.Fields("SymbolType").Value, enuSymbolType)
            nPeriodicity = CType(oRS.Fields("Periodicity").Value, enuPeriodicity)
            nCompression = CType(oRS.Fields("Compression").Value, Short)

            ' Get the Position binary and stream it into memory
            oBin = ReadBinaryData(oRS.Fields("PositionData"))

            ' The key columns read above are passed in, so the rebuilt position carries the row's
            ' symbol, exchange and chart settings.
            oPosition = PositionFromBinary3G(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oAccount, oBin)
            ' The reader is closed before the new blob is built, once its bytes have been
            ' consumed.
            oBin.Close()
            oBin = Nothing


            oTradeData = New IO.MemoryStream
            oTradeWriter = New IO.BinaryWriter(oTradeData)

            PositionToBinary3G(oPosition, oTradeWriter)

            'append the memory stream onto the database field
            oRS.Edit()
            AppendBinaryData(oTradeData, oRS.Fields("PositionData"))
            oRS.Update()
            ' Closing the writer after Update releases the memory stream only once its bytes are
            ' stored.
            oTradeWriter.Close()
            oTradeData = Nothing
            oTradeWriter = Nothing
            oRS.MoveNext()

        End While

        oRS.Close()
        oRS = Nothing

    End If

End Sub

''' <summary>
''' Reads every account row for the broker with a forward-only recordset (one pass, no edits),
''' decodes each AccountData blob, and adds the result keyed by account number.
''' </summary>
Private Sub LoadAccounts3G(ByVal oDatabase As Database, ByVal sBroker As String, ByVal colAccounts As IAccountCollection)

Dim sAccountNumber As String
Dim sSQL As String
Dim oRS As Recordset
Dim oBin As IO.BinaryReader

    sSQL = "Select [AccountNumber], [AccountData] From Accounts Where [Brokerage] = '" & SQLFixup(sBroker) & "'"

    oRS = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenForwardOnly)

    While oRS.EOF = False

        sAccountNumber = CStr(oRS.Fields("AccountNumber").Value)

        ' Get the account binary and stream it into memory
        oBin = ReadBinaryData(oRS.Fields("AccountData"))
        colAccounts.AddAccount(sAccountNumber, AccountFromBinary3G(sAccountNumber, oBin))
        oBin.Close()

        oRS.MoveNext()

    End While

    oRS.Close()
    oRS = Nothing

End Sub

''' <summary>
''' Decodes an account in the older layout and converts its commission data to the newer commission
''' structure, filling fields the old layout lacked with fixed defaults.
''' </summary>
Private Function AccountFromBinary3G(ByVal sAccountNumber As String, ByVal oReader As IO.BinaryReader) As IAccount

Dim sBrokerage As String
Dim sBrokerUsername As String
Dim nNumTransactions As Integer
Dim nCtr As Integer
Dim oAccount As IAccount
Dim nCommissionType As enuCalculationMethod
Dim dCommissionMinStocks As Double
Dim dCommissionMaxStocks As Double
Dim dCommissionPerShareStocks As Double

    ' Brokerage and username are read only to advance the stream. The account number comes from
    ' the caller rather than the blob.
    sBrokerage = StringFromBinary(oReader)
    sBrokerUsername = StringFromBinary(oReader)

    oAccount = New CAccount

    oAccount.AccountName = StringFromBinary(oReader)
    oAccount.AccountNumber = sAccountNumber
    oAccount.Bank = StringFromBinary(oReader)
    oAccount.Branch = StringFromBinary(oReader)
    oAccount.CustomerInfo = StringFromBinary(oReader)
    oAccount.AccountType = CType(oReader.ReadInt16(), IAccount.enuAccountType)

    ' The old layout held a single stock commission method. It becomes the stock commission type
    ' in the new structure.
    nCommissionType = CType(oReader.ReadInt16(), enuCalculationMethod)

    ' Extract values to new account fields added in PR4)
    ' Pre PR4 commisions were basic, and equities only
    Dim tAccountCommission As IAccount.TypeAccountCommission

    tAccountCommission.nCommissionTypeStocks = nCommissionType
    ' DefaultAccount sits between the commission type and the three commission doubles in the
    ' stored order, so it must be read here.
    oAccount.DefaultAccount = oReader.ReadBoolean

    dCommissionMinStocks = oReader.ReadDouble()
    dCommissionMaxStocks = oReader.ReadDouble()
    dCommissionPerShareStocks = oReader.ReadDouble()

    ' Set new properties from previously existing values
    ' Use averages of previous nly for basic, lets assume no min or max pos trades and use average of min and max as std
    tAccountCommission.dCommissionStocks = (dCommissionMinStocks + dCommissionMaxStocks) / 2
    ' All previous commissions were per share so enforce
    tAccountCommission.nCommissionReferenceStocks = IAccount.enuCommissionReference.kPerShare
    ' The incremental, maximum and minimum commission options start disabled. Their amounts are
    ' set so the settings hold defined values if they are turned on later.
    tAccountCommission.bIncrementalCommissionEnabled = False
    tAccountCommission.dIncrementalCommission = 0.005
    tAccountCommission.nIncrementalCommissionLimit = 500
    tAccountCommission.nIncrementalCommissionType = enuCalculationMethod.kDollars
    tAccountCommission.bMaxCommissionEnabled = False
    tAccountCommission.dMaxCommission = 10.0
    tAccountCommission.nMaxCommissionType = enuCalculationMethod.kDollars
    tAccountCommission.bMinCommissionEnabled = False
    tAccountCommission.dMinCommission = 1.0
    tAccountCommission.dCommissionFunds = 0.0
    tAccountCommission.nCommissionTypeFunds = enuCalculationMethod.kDollars
    tAccountCommission.dCommissionOptions = 0.05
    tAccountCommission.nCommissionTypeOptions = enuCalculationMethod.kDollars
    tAccountCommission.dCommissionFutures = 2.0
    tAccountCommission.nCommissionTypeFutures = enuCalculationMethod.kDollars
    tAccountCommission.nCommissionReferenceFutures = IAccount.enuCommissionReference.kPerShare
    ' Update the account commissions
    oAccount.SetCommissions(tAccountCommission)


    ' No interest or finance already did a ttaxes
    oAccount.TaxType = IAccount.enuTaxType.TAX_NONE

    ' Twelve doubles follow in fixed order (credit, current and morning balances, realized P/L,
    ' margin), then QuantityToday as a Single and TradesToday as an Int32.
    oAccount.Credit = oReader.ReadDouble
    oAccount.CurrentCash = oReader.ReadDouble
    oAccount.CurrentBP = oReader.ReadDouble
    oAccount.CurrentEquity = oReader.ReadDouble
    oAccount.CurrentExcess = oReader.ReadDouble
    oAccount.RealizedPL = oReader.ReadDouble
    oAccount.Margin = oReader.ReadDouble
    oAccount.MorningBP = oReader.ReadDouble
    oAccount.MorningCash = oReader.ReadDouble
    oAccount.MorningEquity = oReader.ReadDouble
    oAccount.MorningExcess = oReader.ReadDouble
    oAccount.MorningOvernightBP = oReader.ReadDouble

    oAccount.QuantityToday = oReader.ReadSingle
    oAccount.TradesToday = oReader.ReadInt32

    nNumTransactions = oReader.ReadInt32()
    For nCtr = 0 To nNumTransactions - 1
        ' Each transaction is a date double, an Int16 type and an amount double. VB evaluates the
        ' arguments left to right, so the three reads happen in stored order.
        oAccount.AddTransaction(Date.FromOADate(oReader.ReadDouble()), CType(oReader.ReadInt16(), IAccount.enuTransactionType), oReader.ReadDouble(), "")
    Next

    Return oAccount

End Function

End Module
