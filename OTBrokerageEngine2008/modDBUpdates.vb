' Brings an older brokerage database up to the current schema and record layout by reading the
' version string stored in its Version table and running each upgrade step from that version
' onward. Every step receives the shared version string ByRef and sets it to the release it
' produces, so the chain of checks in UpdateDB fires each later step in turn; the steps shown then
' write that version back to the table. The 2006 PR2A step re-encodes the TradePlanData blobs of
' templates and trade plans by decoding them field by field and writing them back. The 2006 PR2C
' step adds Periodicity and Compression columns to the order and position tables and copies each
' trade plan's values onto matching open orders. Option Compare Text makes string comparisons here
' case-insensitive, including StrComp calls that pass no compare method.
Option Compare Text

#Region "Imports"

Imports System.IO
Imports dao
Imports AlbeTix
Imports OTTradePlanEngine2008
Imports OTBrokerageUtility2008
Imports OTUtility2008.modDBUtils
Imports OTBrokerageUtility2008.CBinaryUtils

#End Region

#Region "Database Updating"
Partial Module modDBUpdates

#Region "Types"

    Private Const PRIMARY_KEY As String = "PrimaryKey"

#End Region

#Region " Database Update Functionality "

#Region "Interfaces"

    ''' <summary>
    ''' Runs the upgrade chain against an open DAO database. Each check tests the value the previous
    ''' step may have just written into sVersion, so a database at "2006 PR4C" runs PR4G, then PR5A,
    ''' and so on down the list in one call. A version string that matches none of the checks leaves
    ''' the database untouched.
    ''' </summary>
    Friend Sub UpdateDB(ByVal oDatabase As Database, ByVal oOTUtility As IOTUtility)

        ' Creates the Version table first so GetVersionNumber has a table to read in a database
        ' that predates versioning.
        If (Not TableExists(oDatabase, "Version")) Then
            AddVersionTable(oDatabase)
        End If

        Dim sVersion As String = GetVersionNumber(oDatabase)

        ' The checks are in release order. Reordering them would let a step see a version it was
        ' not written for, or would skip a step.
        If (StrComp(sVersion, "2006") = 0) Then UpdateTo2006PR2A(oDatabase, oOTUtility, sVersion)
        If (StrComp(sVersion, "2006 PR2A") = 0) Then UpdateTo2006PR2C(oDatabase, sVersion)
        If (StrComp(sVersion, "2006 PR2C") = 0) Then UpdateTo2006PR3D(oDatabase, sVersion)
        If (StrComp(sVersion, "2006 PR3D") = 0) Then UpdateTo2006PR3G(oDatabase, oOTUtility, sVersion)
        If (StrComp(sVersion, "2006 PR3G") = 0) Then UpdateTo2006PR4A(oDatabase, oOTUtility, sVersion)
        If (StrComp(sVersion, "2006 PR4A") = 0) Then UpdateTo2006PR4B(oDatabase, sVersion)
        If (StrComp(sVersion, "2006 PR4B") = 0) Then UpdateTo2006PR4C(oDatabase, sVersion)
        If (StrComp(sVersion, "2006 PR4C") = 0) Then UpdateTo2006PR4G(oDatabase, sVersion)
        If (StrComp(sVersion, "2006 PR4G") = 0) Then UpdateTo2006PR5A(oDatabase, oOTUtility, sVersion)
        If (StrComp(sVersion, "2006 PR5A") = 0) Then UpdateTo2006PR5B(oDatabase, sVersion)
        If (StrComp(sVersion, "2006 PR5B") = 0) Then UpdateTo2006PR5D(oDatabase, oOTUtility, sVersion)
        If (StrComp(sVersion, "2006 PR5D") = 0) Then UpdateTo2006PR5H(oDatabase, sVersion)
        If (StrComp(sVersion, "2006 PR5H") = 0) Then UpdateTo2006PR5K(oDatabase, oOTUtility, sVersion)
        If (StrComp(sVersion, "2006 PR5K") = 0) Then UpdateTo2007PR2C(oDatabase, oOTUtility, sVersion)
        If (StrComp(sVersion, "2007 PR2C") = 0) Then UpdateTo2007PR3A(oDatabase, oOTUtility, sVersion)
        If (StrComp(sVersion, "2007 PR3A") = 0) Then UpdateTo2007PR3B(oDatabase, sVersion)
        If (StrComp(sVersion, "2007 PR3B") = 0) Then UpdateTo2007PR3D(oDatabase, sVersion)
        If (StrComp(sVersion, "2007 PR3D") = 0) Then UpdateTo2007PR3E(oDatabase, oOTUtility, sVersion)
        If (StrComp(sVersion, "2007 PR3E") = 0) Then UpdateTo2007PR3G(oDatabase, sVersion)
        If (StrComp(sVersion, "2007 PR3G") = 0) Then UpdateTo2007PR3I(oDatabase, oOTUtility, sVersion)
        If (StrComp(sVersion, "2007 PR3I") = 0) Then UpdateTo2007PR3J(oDatabase, sVersion)
        If (StrComp(sVersion, "2007 PR3J") = 0) Then UpdateTo2007PR3K(oDatabase, oOTUtility, sVersion)
        If (StrComp(sVersion, "2007 PR3K") = 0) Then UpdateTo2007PR4F(oDatabase, sVersion)
        If (StrComp(sVersion, "2007 PR4F") = 0) Then UpdateTo2007PR4H(oDatabase, sVersion)
        ' Databases at 2007 PR4H and at 2007 PR4I share one upgrade path to 2007 PR4M.
        If (StrComp(sVersion, "2007 PR4H") = 0 Or _
            StrComp(sVersion, "2007 PR4I") = 0) Then UpdateTo2007PR4M(oDatabase, sVersion)
        If (StrComp(sVersion, "2007 PR4M") = 0) Then UpdateTo2008PR1A(oDatabase, sVersion)
        If (StrComp(sVersion, "2008 PR1A") = 0) Then UpdateTo2008PR2A(oDatabase, sVersion)
        If (StrComp(sVersion, "2008 PR2A") = 0) Then UpdateTo2008PR2B(oDatabase, sVersion)
        If (StrComp(sVersion, "2008 PR2B") = 0) Then UpdateTo2008PR2E(oDatabase, sVersion)
        If (StrComp(sVersion, "2008 PR2E") = 0) Then UpdateTo2008PR3D(oDatabase, sVersion)
        If (StrComp(sVersion, "2008 PR3D") = 0) Then UpdateTo2008PR3M(oDatabase, sVersion)

    End Sub

#End Region

#Region "2006 PR2A Updates"

    ''' <summary>
    ''' Re-encodes every stored trade plan and template in the 2006 PR2A layout, then records the
    ''' new version.
    ''' </summary>
    Private Sub UpdateTo2006PR2A(ByVal oDatabase As Database, _
                                 ByVal oOTUtility As IOTUtility, ByRef sVersion As String)

        goProcess.ProcessMajor = TL("Updating Trade Plans.")

        ' Set before the work so that the version written below and the remaining checks in
        ' UpdateDB both see the new release. If a rewrite throws, the Version table keeps the old
        ' number, because the Execute below has not run.
        sVersion = "2006 PR2A"

        UpdateTemplates2A(oDatabase, oOTUtility)
        UpdateTradePlans2A(oDatabase, oOTUtility)

        ' There is no Where clause, so every row of the Version table receives the new number.
        Dim sSQL As String = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

        ' Clears the progress text that was set at the start of this step.
        goProcess.ProcessMajor = ""

    End Sub

#Region "Templates 2A Support"

    ''' <summary>
    ''' Rewrites each template's TradePlanData blob in place: decode with TradePlanFromBinary2A,
    ''' encode with TradePlanToBinary2A, then store. Templates are passed empty strings,
    ''' NoSymbolType, Unknown and 0 for the identity fields. TradePlanToBinary2A does not write
    ''' those fields, so they never reach the stored blob.
    ''' </summary>
    Private Sub UpdateTemplates2A(ByVal oDatabase As Database, ByVal oOTUtility As IOTUtility)

        Dim sSQL As String = "Select [TradePlanData] From [Templates]"
        ' A dynaset is opened so that rows can be edited while the loop walks them.
        Dim oRecordset As Recordset = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
        While (Not oRecordset.EOF)

            Dim oTradePlan As CTradePlan = New CTradePlan
            Dim oReader As BinaryReader = CDBUtils.ReadBinaryData(oRecordset.Fields("TradePlanData"))

            TradePlanFromBinary2A("", "", "", "", enuSymbolType.NoSymbolType, enuPeriodicity.Unknown, 0, oOTUtility, oTradePlan, oReader)

            Dim oMem As New MemoryStream
            Dim oWriter As BinaryWriter = New BinaryWriter(oMem)
            TradePlanToBinary2A(oTradePlan, oWriter)
            ' DAO needs Edit before a field is changed and Update afterwards. Without Edit, the
            ' field write raises an error; without Update, the new blob is discarded on MoveNext.
            oRecordset.Edit()
            CDBUtils.AppendBinaryData(oMem, oRecordset.Fields("TradePlanData"))
            oRecordset.Update(UpdateTypeEnum.dbUpdateRegular, False)

            ' The reader and writer are closed on every row. Closing the writer also closes its
            ' MemoryStream.
            oReader.Close()
            oReader = Nothing
            oTradePlan = Nothing
            oWriter.Close()
            oWriter = Nothing
            oMem = Nothing

            oRecordset.MoveNext()

        End While

        oRecordset.Close()


    End Sub

#End Region

#Region "TradePlans 2A Support"

    ''' <summary>
    ''' Same decode-and-re-encode pass as UpdateTemplates2A. Here each row's own account, symbol,
    ''' country, exchange, symbol type, periodicity and compression columns are passed to the
    ''' decoder and set on the plan.
    ''' </summary>
    Private Sub UpdateTradePlans2A(ByVal oDatabase As Database, _
                                   ByVal oOTUtility As IOTUtility)

        Dim sSQL As String = "Select [AccountNumber], [Symbol], [Country], [Exchange], [SymbolType], " & _
                             "       [Periodicity], [Compression], [TradePlanData] From [TradePlans]"
        Dim oRecordset As Recordset = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
        While (Not oRecordset.EOF)

            ' Text columns that are Null become empty strings through ScreenForNull.
            Dim sAccountNumber As String = CStr(ScreenForNull(oRecordset.Fields("AccountNumber").Value, ""))
            Dim sSymbol As String = CStr(ScreenForNull(oRecordset.Fields("Symbol").Value, ""))
            Dim sCountry As String = CStr(ScreenForNull(oRecordset.Fields("Country").Value, ""))
            Dim sExchange As String = CStr(ScreenForNull(oRecordset.Fields("Exchange").Value, ""))
            Dim nSymbolType As enuSymbolType = CType(oRecordset.Fields("SymbolType").Value, enuSymbolType)
            Dim nPeriodicity As enuPeriodicity = CType(oRecordset.Fields("Periodicity").Value, enuPeriodicity)
            Dim nCompression As Short = CType(oRecordset.Fields("Compression").Value, Short)

            Dim oReader As BinaryReader = CDBUtils.ReadBinaryData(oRecordset.Fields("TradePlanData"))

            Dim oTradePlan As CTradePlan = New CTradePlan
            TradePlanFromBinary2A(sAccountNumber, sSymbol, sCountry, sExchange, _
                                  nSymbolType, nPeriodicity, nCompression, _
                                  oOTUtility, oTradePlan, oReader)

            Dim oMem As New MemoryStream
            Dim oWriter As BinaryWriter = New BinaryWriter(oMem)
            TradePlanToBinary2A(oTradePlan, oWriter)
            oRecordset.Edit()
            CDBUtils.AppendBinaryData(oMem, oRecordset.Fields("TradePlanData"))
            oRecordset.Update(UpdateTypeEnum.dbUpdateRegular, False)

            oReader.Close()
            oReader = Nothing
            oTradePlan = Nothing
            oWriter.Close()
            oWriter = Nothing
            oMem = Nothing

            oRecordset.MoveNext()

        End While

        oRecordset.Close()


    End Sub

    ''' <summary>
    ''' Writes the plan header and then each step, in the same order that TradePlanFromBinary2A
    ''' reads them. The identity fields set by the reader are not written. The count written is
    ''' NumSteps, and every element of Steps follows it, so the two must agree for a later reader to
    ''' stay aligned.
    ''' </summary>
    Public Sub TradePlanToBinary2A(ByVal oTradePlan As ITradePlan, _
                                   ByVal oWriter As BinaryWriter)

        oWriter.Write(oTradePlan.Active)
        oWriter.Write(oTradePlan.CurrentStep)
        oWriter.Write(oTradePlan.PreviousStep)
        oWriter.Write(oTradePlan.InitialQuantity)
        oWriter.Write(oTradePlan.NumSteps)
        For Each oTradeStep As CTradeStep In oTradePlan.Steps
            TradeStepToBinary2A(oTradeStep, oWriter)
        Next

    End Sub

    ''' <summary>
    ''' Sets the identity properties from the caller's values, then reads the plan from the stream:
    ''' Active, CurrentStep, PreviousStep, InitialQuantity as a Single, a step count, then that many
    ''' steps. Each step is decoded by TradeStepFromBinary2A and added with AddTradeStep, so the
    ''' plan's steps end up in stream order.
    ''' </summary>
    Public Sub TradePlanFromBinary2A(ByVal sAccountNumber As String, _
                                     ByVal sSymbol As String, _
                                     ByVal sCountry As String, _
                                     ByVal sExchange As String, _
                                     ByVal nSymbolType As enuSymbolType, _
                                     ByVal nPeriodicity As enuPeriodicity, _
                                     ByVal nCompression As Short, _
                                     ByVal oOTUtility As IOTUtility, _
                                     ByVal oTradePlan As ITradePlan, _
                                     ByVal oReader As BinaryReader)

        ' The account number is stored into the plan's AccountName property.
        oTradePlan.AccountName = sAccountNumber
        oTradePlan.Symbol = sSymbol
        oTradePlan.Country = sCountry
        oTradePlan.Exchange = sExchange
        oTradePlan.SymbolType = nSymbolType
        oTradePlan.Periodicity = nPeriodicity
        oTradePlan.Compression = nCompression

        ' This field order must match TradePlanToBinary2A exactly, because the stream carries no
        ' field names or markers.
        oTradePlan.Active = oReader.ReadBoolean
        oTradePlan.CurrentStep = oReader.ReadInt32
        oTradePlan.PreviousStep = oReader.ReadInt32
        oTradePlan.InitialQuantity = oReader.ReadSingle
        ' A count of zero or less runs the loop no times, and the plan gets no steps.
        Dim nNumSteps As Integer = oReader.ReadInt32
        For nIndex As Integer = 0 To nNumSteps - 1
            Dim oTradeStep As New CTradeStep
            TradeStepFromBinary2A(oTradeStep, oReader, oOTUtility)
            oTradePlan.AddTradeStep(CType(oTradeStep, ITradeStep))
        Next

    End Sub

    ''' <summary>
    ''' Mirrors TradeStepFromBinary2A: the percentage, three flags, the start and completed dates,
    ''' then the condition count and each condition in the order of Conditions.
    ''' </summary>
    Friend Sub TradeStepToBinary2A(ByVal oTradeStep As ITradeStep, ByVal oWriter As BinaryWriter)

        oWriter.Write(oTradeStep.QuantityPercent)
        oWriter.Write(oTradeStep.IsLong)
        oWriter.Write(oTradeStep.Started)
        oWriter.Write(oTradeStep.Completed)
        ' Dates are written as OLE Automation doubles (whole days since the OLE epoch, with the
        ' time of day as the fraction), which Date.FromOADate restores on the read side.
        oWriter.Write(oTradeStep.StartDate.ToOADate)
        oWriter.Write(oTradeStep.CompletedDate.ToOADate)
        oWriter.Write(oTradeStep.NumConditions)
        For Each oTradeCondition As CTradeCondition In oTradeStep.Conditions
            TradeConditionToBinary2A(oTradeCondition, oWriter)
        Next

    End Sub

    Friend Sub TradeStepFromBinary2A(ByVal oTradeStep As ITradeStep, _
                                     ByVal oReader As BinaryReader, _
                                     ByVal oOTUtility As IOTUtility)

        ' Fields are read in exactly the order TradeStepToBinary2A writes them.
        oTradeStep.QuantityPercent = oReader.ReadSingle
        oTradeStep.IsLong = oReader.ReadBoolean
        oTradeStep.Started = oReader.ReadBoolean
        oTradeStep.Completed = oReader.ReadBoolean
        oTradeStep.StartDate = Date.FromOADate(oReader.ReadDouble)
        oTradeStep.CompletedDate = Date.FromOADate(oReader.ReadDouble)
        ' No condition stores its own length, so the reader relies on each condition consuming
        ' exactly the bytes its writer produced. One misread field shifts every later value in the
        ' blob.
        Dim nNumConditions As Integer = oReader.ReadInt32
        For nIndex As Integer = 0 To nNumConditions - 1

            Dim oTradeCondition As New CTradeCondition
            TradeConditionFromBinary2A(oTradeCondition, oReader, oOTUtility)
            oTradeStep.AddCondition(CType(oTradeCondition, ITradeCondition))

        Next

    End Sub

    ''' <summary>
    ''' Decodes one condition. Which bytes follow depends on the values just read: order details
    ''' appear only for Order or Both conditions, and stop data only for Trigger or Both conditions
    ''' whose virtual type is ConditionStop. The trailing state block is always present.
    ''' </summary>
    Friend Sub TradeConditionFromBinary2A(ByVal oTradeCondition As ITradeCondition, _
                                          ByVal oReader As BinaryReader, _
                                          ByVal oOTUtility As IOTUtility)

        ' This list is looked up by the stop name read from the stream, and its entry is what
        ' CreateStop receives.
        Dim oSDKCol As SortedList = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.StopProfiles)

        ' Reading the conditions.
        oTradeCondition.ConditionType = CType(oReader.ReadInt16, ITradeCondition.enuConditionType)
        ' ConditionType and VirtualType are each stored as a 16-bit integer and cast to their
        ' enums without a range check.
        oTradeCondition.VirtualType = CType(oReader.ReadInt16, ITradeCondition.enuVirtualType)

        ' Reading the order details for the condition.
        If (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ConditionOrder Or _
            oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ConditionBoth) Then _
            OrderDetailsFromBinary2A(oReader, CType(oTradeCondition, ITradePlanOrder))

        ' For example, a Both condition with VirtualType ConditionStop reads order details, then
        ' the stop block, then the state block. A Trigger condition of any other virtual type
        ' reads only the state block.
        If (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ConditionTrigger Or _
            oTradeCondition.ConditionType = ITradeCondition.enuConditionType.ConditionBoth) AndAlso _
            oTradeCondition.VirtualType = ITradeCondition.enuVirtualType.ConditionStop Then

            With oTradeCondition
                ' The stop name is a length byte followed by that many characters, so it is at
                ' most 255 characters long.
                Dim nSize As Integer = oReader.ReadByte
                Dim sName As String = New String(oReader.ReadChars(nSize))
                Dim nNumParams As Integer = oReader.ReadInt32
                ' The stop is built from the list entry for the stored name. The IsNot Nothing
                ' checks below cover the case where no stop comes back.
                .Stop = oOTUtility.CreateStop(CStr(oSDKCol(sName)))

                    Dim fParamVal As Single
                    ' Every parameter's name and value are read even when they are not applied,
                    ' which keeps the reader aligned with the next field.
                    For nIndex As Integer = 0 To nNumParams - 1
                        nSize = oReader.ReadByte
                        Dim sParamName As String = New String(oReader.ReadChars(nSize))
                        fParamVal = oReader.ReadSingle
                        ' A value is applied only when a stop exists and the stored name equals
                        ' the stop's parameter name at the same position, compared
                        ' case-insensitively. A renamed or reordered parameter keeps the stop's
                        ' own value. The cast requires the stop to derive from CPlottableBase.
                        If (.Stop IsNot Nothing AndAlso StrComp(sParamName, CType(.Stop, CPlottableBase).ParameterName(nIndex)) = 0) Then
                            CType(.Stop, CPlottableBase).ParameterValue(nIndex) = fParamVal
                        End If
                    Next

                    ' Read unconditionally for the same alignment reason, and applied only if a
                    ' stop was created.
                    Dim bUseClosePrice As Boolean = oReader.ReadBoolean
                    Dim nUnit As enuPriceUnit = CType(oReader.ReadInt16, enuPriceUnit)
                    If (.Stop IsNot Nothing) Then
                        .Stop.UseClosePrice = bUseClosePrice
                        .Stop.Unit = nUnit
                    End If
            End With

        End If

        ' Reading the last values for the condition.
        With oTradeCondition
            ' These five fields close every condition record, whatever its type.
            .CurrentLevel = oReader.ReadDouble
            .DateSatisfied = Date.FromOADate(oReader.ReadDouble)
            .ConditionMet = oReader.ReadBoolean
            .Satisfied = oReader.ReadBoolean
            .NextStep = oReader.ReadInt32
        End With

    End Sub

    ''' <summary>
    ''' Reads an order block field by field in a fixed order. The route, token and number are
    ''' strings decoded by StringFromBinary, and each enum is a 16-bit integer.
    ''' </summary>
    Private Sub OrderDetailsFromBinary2A(ByVal oBin As BinaryReader, ByRef oTradePlanOrder As ITradePlanOrder)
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
        oTradePlanOrder.Quantity = oBin.ReadSingle
        oTradePlanOrder.QuantityPercent = oBin.ReadSingle
        oTradePlanOrder.ShowQuantity = oBin.ReadInt32
        oTradePlanOrder.LimitOffset = oBin.ReadDouble
        oTradePlanOrder.DiscOffset = oBin.ReadDouble
        oTradePlanOrder.StopOffset = oBin.ReadDouble
        oTradePlanOrder.TrailOffset = oBin.ReadDouble
        ' The two stored dates are read and dropped. They must still be consumed so that the
        ' fields after them line up.
        oBin.ReadDouble()           ' StartDate's Date.ToOADate
        oBin.ReadDouble()           ' EndDate's Date.ToOADate
        oTradePlanOrder.StopOffsetDirection = CType(oBin.ReadInt16, IOrder.enuOffsetDirection)
        oTradePlanOrder.StopOffsetUnit = CType(oBin.ReadInt16, IOrder.enuOffsetUnit)
        oTradePlanOrder.DateSubmitted = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.DateExecuted = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.SubmittedPrice = oBin.ReadDouble
        oTradePlanOrder.ExecutedPrice = oBin.ReadDouble

        ' correct for route naming changes
        If (StrComp(oTradePlanOrder.OrderRoute, "Nirvana") = 0) Then oTradePlanOrder.OrderRoute = "Default"

    End Sub

#End Region


#End Region

#Region "2006 PR2C Updates"

    ''' <summary>
    ''' Adds Periodicity and Compression to the order and position tables, gives every row defaults,
    ''' then copies trade plan values onto matching open rows. LinkOrdersPositions2C must run last,
    ''' because it writes into the columns the first two calls create and overwrites their defaults.
    ''' </summary>
    Private Sub UpdateTo2006PR2C(ByVal oDatabase As Database, ByRef sVersion As String)

        goProcess.ProcessMajor = TL("Updating Orders and Positions Structure.")

        sVersion = "2006 PR2C"

        UpdateOrders2C(oDatabase)
        UpdatePositions2C(oDatabase)
        LinkOrdersPositions2C(oDatabase)

        Dim sSQL As String = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

        goProcess.ProcessMajor = ""

    End Sub

#Region "Historical Orders Update"

    ''' <summary>
    ''' Adds the two columns to HistoricalOrders and OpenOrders, with descriptions, and sets them on
    ''' every existing row.
    ''' </summary>
    Private Sub UpdateOrders2C(ByVal oDatabase As Database)

        Dim oTableDef As TableDef = oDatabase.TableDefs("HistoricalOrders")
        ' NoPeriodicity and 0 are the default values given to the new columns here.
        CreateDBField(oTableDef, "Periodicity", DataTypeEnum.dbInteger, True, enuPeriodicity.NoPeriodicity)
        CreateDBField(oTableDef, "Compression", DataTypeEnum.dbInteger, True, 0)
        SetDBFieldDescription(oTableDef.Fields("Periodicity"), "Periodicity of the order.")
        SetDBFieldDescription(oTableDef.Fields("Compression"), "Compression of the order.")

        ' This part of the code updates the information properly for the recently updated information.
        Dim sSQL As String = "Update [HistoricalOrders] Set " & _
            "[Periodicity] = " & CStr(enuPeriodicity.NoPeriodicity) & ", " & _
            "    [Compression] = " & CStr(0)
        ' Sets every existing row explicitly, since adding a column to an existing table does not
        ' fill rows already present with its default.
        oDatabase.Execute(sSQL)

        ' -- OpenOrders Table --

        oTableDef = Nothing
        oTableDef = oDatabase.TableDefs("OpenOrders")
        CreateDBField(oTableDef, "Periodicity", DataTypeEnum.dbInteger, True, enuPeriodicity.NoPeriodicity)
        CreateDBField(oTableDef, "Compression", DataTypeEnum.dbInteger, True, 0)
        SetDBFieldDescription(oTableDef.Fields("Periodicity"), "Periodicity of the order.")
        SetDBFieldDescription(oTableDef.Fields("Compression"), "Compression of the order.")

        ' This part of the code updates the information properly for the recently updated information.
        sSQL = "Update [OpenOrders] Set " & _
            "[Periodicity] = " & CStr(enuPeriodicity.NoPeriodicity) & ", " & _
            "    [Compression] = " & CStr(0)
        ' Historical orders keep these values; only OpenOrders is later matched against trade
        ' plans, in UpdateOpenOrdersPR2C.
        oDatabase.Execute(sSQL)

    End Sub

#End Region

#Region "Positions Update"

    ''' <summary>
    ''' Applies the same column additions and fill as UpdateOrders2C to HistoricalPositions and
    ''' OpenPositions.
    ''' </summary>
    Private Sub UpdatePositions2C(ByVal oDatabase As Database)

        Dim oTableDef As TableDef = oDatabase.TableDefs("HistoricalPositions")
        CreateDBField(oTableDef, "Periodicity", DataTypeEnum.dbInteger, True, enuPeriodicity.NoPeriodicity)
        CreateDBField(oTableDef, "Compression", DataTypeEnum.dbInteger, True, 0)
        SetDBFieldDescription(oTableDef.Fields("Periodicity"), "Periodicity of the position.")
        SetDBFieldDescription(oTableDef.Fields("Compression"), "Compression of the position.")

        ' This part of the code updates the information properly for the recently updated information.
        Dim sSQL As String = "Update [HistoricalPositions] Set " & _
            "[Periodicity] = " & CStr(enuPeriodicity.NoPeriodicity) & ", " & _
            "    [Compression] = " & CStr(0)
        oDatabase.Execute(sSQL)

        ' -- OpenPositions Table --

        oTableDef = Nothing
        oTableDef = oDatabase.TableDefs("OpenPositions")
        CreateDBField(oTableDef, "Periodicity", DataTypeEnum.dbInteger, True, enuPeriodicity.NoPeriodicity)
        CreateDBField(oTableDef, "Compression", DataTypeEnum.dbInteger, True, 0)
        SetDBFieldDescription(oTableDef.Fields("Periodicity"), "Periodicity of the position.")
        SetDBFieldDescription(oTableDef.Fields("Compression"), "Compression of the position.")

        ' This part of the code updates the information properly for the recently updated information.
        sSQL = "Update [OpenPositions] Set " & _
            "[Periodicity] = " & CStr(enuPeriodicity.NoPeriodicity) & ", " & _
            "    [Compression] = " & CStr(0)
        ' Of the two position tables, only OpenPositions is revisited by LinkOrdersPositions2C.
        oDatabase.Execute(sSQL)

    End Sub

#End Region

#Region "Link Position and Orders"

    ''' <summary>
    ''' Walks every trade plan and pushes its periodicity and compression onto the open orders and
    ''' open positions that share its brokerage, account, symbol, country, exchange and symbol type.
    ''' Plans are visited in recordset order. When two plans share those six keys but differ in
    ''' periodicity, the plan read last decides the values.
    ''' </summary>
    Private Sub LinkOrdersPositions2C(ByVal oDatabase As Database)

        ' Retrieving all the TradePlan database records.
        Dim sSQL As String = "Select * From [TradePlans]"
        Dim oRecordset As Recordset = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)

        Dim sBrokerage As String
        Dim sAccountNumber As String
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String
        Dim nSymbolType As enuSymbolType
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Short

        While (Not oRecordset.EOF)

            ' Null text becomes an empty string. In the Where clause that matches only rows
            ' holding an empty string, not rows holding Null.
            sBrokerage = CStr(ScreenForNull(oRecordset.Fields("Brokerage").Value, ""))
            sAccountNumber = CStr(ScreenForNull(oRecordset.Fields("AccountNumber").Value, ""))
            sSymbol = CStr(ScreenForNull(oRecordset.Fields("Symbol").Value, ""))
            sCountry = CStr(ScreenForNull(oRecordset.Fields("Country").Value, ""))
            sExchange = CStr(ScreenForNull(oRecordset.Fields("Exchange").Value, ""))
            ' Null numeric columns fall back to NoSymbolType, NoPeriodicity and 0 before the cast,
            ' so a Null never reaches CType.
            nSymbolType = CType(ScreenForNull(oRecordset.Fields("SymbolType").Value, enuSymbolType.NoSymbolType), enuSymbolType)
            nPeriodicity = CType(ScreenForNull(oRecordset.Fields("Periodicity").Value, enuPeriodicity.NoPeriodicity), enuPeriodicity)
            nCompression = CType(ScreenForNull(oRecordset.Fields("Compression").Value, 0), Short)

            UpdateOpenOrdersPR2C(oDatabase, sBrokerage, sAccountNumber, sSymbol, sCountry, sExchange, _
                                 nSymbolType, nPeriodicity, nCompression)

            UpdateOpenPositionsPR2C(oDatabase, sBrokerage, sAccountNumber, sSymbol, sCountry, sExchange, _
                                    nSymbolType, nPeriodicity, nCompression)

            oRecordset.MoveNext()

        End While

        oRecordset.Close()
        oRecordset = Nothing

    End Sub

    ''' <summary>
    ''' Builds one UPDATE that sets Periodicity and Compression on each OpenOrders row matching all
    ''' six keys. Text values go through SQLFixup before being quoted; numbers are inlined with
    ''' CStr, and SymbolType is compared as its integer value. For example, a plan with symbol type
    ''' 1, periodicity 3 and compression 5 sets 3 and 5 on every open order whose six key values
    ''' equal the plan's, while unmatched rows keep NoPeriodicity and 0.
    ''' </summary>
    Private Sub UpdateOpenOrdersPR2C(ByVal oDatabase As Database, _
                                        ByVal sBrokerage As String, ByVal sAccountNumber As String, _
                                        ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                        ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, _
                                        ByVal nCompression As Short)

        Dim sSQL As String = "Update [OpenOrders] Set " & _
            "[Periodicity] = " & CStr(nPeriodicity) & ", " & _
            "[Compression] = " & CStr(nCompression) & " " & _
            "Where [Brokerage] = '" & SQLFixup(sBrokerage) & "' AND " & _
                  "      [AccountNumber] = '" & SQLFixup(sAccountNumber) & "' AND " & _
                  "      [Symbol] = '" & SQLFixup(sSymbol) & "' AND " & _
                  "      [Country] = '" & SQLFixup(sCountry) & "' AND " & _
                  "      [Exchange] = '" & SQLFixup(sExchange) & "' AND " & _
                  "      [SymbolType] = " & CStr(nSymbolType)
        ' The affected row count is not checked, so a plan with no matching orders changes nothing
        ' and raises no error.
        oDatabase.Execute(sSQL)

    End Sub

    ''' <summary>
    ''' The number of a step's conditions that the binary writers write: those whose type is not
    ''' None (an unset condition, or a stop the reader could not rebuild). The readers read exactly
    ''' this many.
    ''' </summary>
    Private Function WrittenConditionCount(ByVal oTradeStep As ITradeStep) As Integer
        ' Counts in one pass over Conditions. For example, conditions of types Order, None and
        ' Trigger give 2, and an empty collection gives 0.
        Dim nCount As Integer = 0
        For Each oTradeCondition As ITradeCondition In oTradeStep.Conditions
            If oTradeCondition.ConditionType <> ITradeCondition.enuConditionType.None Then nCount += 1
        Next
        Return nCount
    End Function

#End Region

#End Region

#End Region
End Module
#End Region
