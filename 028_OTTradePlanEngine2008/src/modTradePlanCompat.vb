Option Explicit On

Imports System.Runtime.CompilerServices
Imports AlbeTix
Imports dao

''' <summary>
''' Call forms the engine's code uses that the AlbeTix interfaces do not declare (their
''' implementers' signatures are fixed), and the template file upgrade.
''' </summary>
Friend Module modTradePlanCompat

    ''' <summary>The order support common to all symbol types (a template is not tied to one).</summary>
    <Extension()> _
    Friend Function OrderSupport(ByVal oClient As IBrokerClient) As IOrderSupport
        Return oClient.OrderSupport(enuSymbolType.Undefined)
    End Function

    ''' <summary>IOTUtility.CurrentOrderDetails with the trailing results left out where not wanted.</summary>
    <Extension()> _
    Friend Function CurrentOrderDetails(ByVal oOTUtility As IOTUtility, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                        ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                                        Optional ByRef dSignalDate As Date = Nothing, Optional ByRef dEntryDate As Date = Nothing, _
                                        Optional ByRef nAdvisor As Integer = 0, Optional ByRef sClosestStop As String = "", _
                                        Optional ByRef fClosestStopLevel As Single = 0) As Boolean
        Return oOTUtility.CurrentOrderDetails(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, dSignalDate, dEntryDate, nAdvisor, sClosestStop, fClosestStopLevel)
    End Function

    ''' <summary>The version SaveNewTemplate stamps on a template file: the layout this engine reads.</summary>
    Friend Const TEMPLATE_VERSION As String = "2007 PR3K"

    ''' <summary>
    ''' Brings a template file (TradePlans\name.ott) to the layout this engine reads. A file
    ''' stamped TEMPLATE_VERSION needs nothing; older files (no Version table: written before
    ''' 2007 PR2C) are converted by the version readers of 024's modDBUpdates.
    ''' </summary>
    Friend Sub UpgradeTemplateDB(ByVal oDB As Database, ByVal oOTUtility As IOTUtility, ByVal sTemplateName As String)
        Dim sVersion As String = ""
        If OTBrokerageUtility2008.CDBUtils.TableExists(oDB, "Version") Then
            Dim oRS As Recordset = oDB.OpenRecordset("Select [Number] From [Version]", RecordsetTypeEnum.dbOpenSnapshot)
            If Not oRS.EOF Then sVersion = CStr(oRS.Fields("Number").Value)
            oRS.Close()
        End If
        If StrComp(sVersion, TEMPLATE_VERSION, CompareMethod.Text) = 0 Then Exit Sub
        ConvertTemplateDB(oDB, oOTUtility, sTemplateName, sVersion)
    End Sub

    ''' <summary>Conversion of an older template layout (its readers are 024's, above this part).</summary>
    Private Sub ConvertTemplateDB(ByVal oDB As Database, ByVal oOTUtility As IOTUtility, ByVal sTemplateName As String, ByVal sVersion As String)
        Throw New NotImplementedException()
    End Sub

    ' The prior trade plan layouts of ITradePlanManager.TradePlanFromPriorBinary: readers and
    ' writers of those versions (024 modDBUpdates holds its own copies, which this part cannot reach).
    Friend Sub TradePlanFromBinary2007PR3A(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                           ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                                           ByVal oOTUtility As IOTUtility, ByVal oReader As IO.BinaryReader, ByRef oTradePlan As ITradePlan)
        Throw New NotImplementedException()
    End Sub
    Friend Sub TradePlanToBinary2007PR3A(ByRef oTradePlan As ITradePlan, ByVal bAppendData As Boolean, ByVal oField As Field)
        Throw New NotImplementedException()
    End Sub
    Friend Sub TradePlanFromBinary2007PR3E(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                           ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                                           ByVal oOTUtility As IOTUtility, ByVal oReader As IO.BinaryReader, ByRef oTradePlan As ITradePlan)
        Throw New NotImplementedException()
    End Sub
    Friend Sub TradePlanToBinary2007PR3E(ByRef oTradePlan As ITradePlan, ByVal bAppendData As Boolean, ByVal oField As Field)
        Throw New NotImplementedException()
    End Sub
    Friend Sub TradePlanFromBinary2007PR3I(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                           ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                                           ByVal oOTUtility As IOTUtility, ByVal oReader As IO.BinaryReader, ByRef oTradePlan As ITradePlan)
        Throw New NotImplementedException()
    End Sub
    Friend Sub TradePlanToBinary2007PR3I(ByRef oTradePlan As ITradePlan, ByVal bAppendData As Boolean, ByVal oField As Field)
        Throw New NotImplementedException()
    End Sub
    ''' <summary>
    ''' The 2007 PR3K layout: this engine's plan and step layouts, with conditions without the
    ''' fields added since (CTradeCondition.FromBinary2007PR3K). Stops come from the stop profiles.
    ''' </summary>
    Friend Sub TradePlanFromBinary2007PR3K(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                           ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                                           ByVal oOTUtility As IOTUtility, ByVal oReader As IO.BinaryReader, ByRef oTradePlan As ITradePlan)
        Dim colStops As SortedList = Nothing
        If oOTUtility IsNot Nothing Then colStops = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.StopBases)
        With oTradePlan
            .AccountName = sAccountName
            .Symbol = sSymbol
            .Country = sCountry
            .Exchange = sExchange
            .SymbolType = nSymbolType
            .Periodicity = nPeriodicity
            .Compression = nCompression
            .TradePlanBase = oReader.ReadString
            .Active = oReader.ReadBoolean
            .Started = oReader.ReadBoolean
            .Completed = oReader.ReadBoolean
            .StartDate = Date.FromOADate(oReader.ReadDouble)
            .CompletedDate = Date.FromOADate(oReader.ReadDouble)
            .CurrentStep = oReader.ReadInt32
            .PreviousStep = oReader.ReadInt32
            .InitialQuantity = oReader.ReadSingle
            .InitialOrderLevel = oReader.ReadDouble
        End With
        Dim nNumSteps As Integer = oReader.ReadInt32
        For nStep As Integer = 0 To nNumSteps - 1
            Dim oStep As ITradeStep = New CTradeStep
            oStep.QuantityPercent = oReader.ReadSingle
            oStep.IsLong = oReader.ReadBoolean
            oStep.Started = oReader.ReadBoolean
            oStep.Completed = oReader.ReadBoolean
            oStep.StartDate = Date.FromOADate(oReader.ReadDouble)
            oStep.CompletedDate = Date.FromOADate(oReader.ReadDouble)
            Dim nNumConditions As Integer = oReader.ReadInt32
            For nCondition As Integer = 0 To nNumConditions - 1
                Dim oCondition As New CTradeCondition
                oCondition.FromBinary2007PR3K(oReader, colStops, oOTUtility)
                oStep.AddCondition(oCondition)
            Next
            oTradePlan.AddTradeStep(oStep)
        Next
    End Sub

    ''' <summary>Writes the plan in the 2007 PR3K layout to the field (only when bAppendData).</summary>
    Friend Sub TradePlanToBinary2007PR3K(ByRef oTradePlan As ITradePlan, ByVal bAppendData As Boolean, ByVal oField As Field)
        If Not bAppendData OrElse oField Is Nothing Then Exit Sub
        Dim oStream As New IO.MemoryStream
        Dim oWriter As New IO.BinaryWriter(oStream)
        With oTradePlan
            oWriter.Write(If(.TradePlanBase, ""))
            oWriter.Write(.Active)
            oWriter.Write(.Started)
            oWriter.Write(.Completed)
            oWriter.Write(.StartDate.ToOADate)
            oWriter.Write(.CompletedDate.ToOADate)
            oWriter.Write(.CurrentStep)
            oWriter.Write(.PreviousStep)
            oWriter.Write(.InitialQuantity)
            oWriter.Write(.InitialOrderLevel)
            oWriter.Write(.NumSteps)
        End With
        For Each oStep As ITradeStep In oTradePlan.Steps
            oWriter.Write(oStep.QuantityPercent)
            oWriter.Write(oStep.IsLong)
            oWriter.Write(oStep.Started)
            oWriter.Write(oStep.Completed)
            oWriter.Write(oStep.StartDate.ToOADate)
            oWriter.Write(oStep.CompletedDate.ToOADate)
            oWriter.Write(oStep.NumConditions)
            For Each oCondition As ITradeCondition In oStep.Conditions
                DirectCast(oCondition, CTradeCondition).ToBinary2007PR3K(oWriter)
            Next
        Next
        oWriter.Flush()
        OTBrokerageUtility2008.CDBUtils.AppendBinaryData(oStream, oField)
        oWriter.Close()
    End Sub

End Module
