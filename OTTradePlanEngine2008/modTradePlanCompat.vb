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
        ' The interface's OrderSupport needs a symbol type; this form lets engine code write
        ' oClient.OrderSupport() with no argument, and Undefined asks for the support that a
        ' template, having no symbol type, can use.
        Return oClient.OrderSupport(enuSymbolType.Undefined)
    End Function

    ''' <summary>IOTUtility.CurrentOrderDetails with the trailing results left out where not wanted.</summary>
    <Extension()> _
    Friend Function CurrentOrderDetails(ByVal oOTUtility As IOTUtility, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                        ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                                        Optional ByRef dSignalDate As Date = Nothing, Optional ByRef dEntryDate As Date = Nothing, _
                                        Optional ByRef nAdvisor As Integer = 0, Optional ByRef sClosestStop As String = "", _
                                        Optional ByRef fClosestStopLevel As Single = 0) As Boolean
        ' Every argument, the ByRef ones included, is forwarded, so any results the utility writes
        ' reach the caller; an omitted optional binds to a temporary whose result is dropped.
        Return oOTUtility.CurrentOrderDetails(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, dSignalDate, dEntryDate, nAdvisor, sClosestStop, fClosestStopLevel)
    End Function

    ''' <summary>The version SaveNewTemplate stamps on a template file: the layout this engine reads.</summary>
    Friend Const TEMPLATE_VERSION As String = "2007 PR3K"

    ''' <summary>
    ''' Brings a template file (TradePlans\name.ott) to the layout this engine reads. A file
    ''' stamped TEMPLATE_VERSION needs nothing; older files (no Version table: written before
    ''' 2007 PR2C) are converted by the version readers of OTBrokerageEngine2008's modDBUpdates.
    ''' </summary>
    Friend Sub UpgradeTemplateDB(ByVal oDB As Database, ByVal oOTUtility As IOTUtility, ByVal sTemplateName As String)
        ' An empty string stands for both a missing Version table and an empty one;
        ' ConvertTemplateDB reads either as the 2007 PR2C layout.
        Dim sVersion As String = ""
        If OTBrokerageUtility2008.CDBUtils.TableExists(oDB, "Version") Then
            Dim oRS As Recordset = oDB.OpenRecordset("Select [Number] From [Version]", RecordsetTypeEnum.dbOpenSnapshot)
            If Not oRS.EOF Then sVersion = CStr(oRS.Fields("Number").Value)
            oRS.Close()
        End If
        ' The comparison ignores case, so "2007 pr3k" also counts as current. Every other stamp,
        ' an unknown one included, goes on to conversion.
        If StrComp(sVersion, TEMPLATE_VERSION, CompareMethod.Text) = 0 Then Exit Sub
        ConvertTemplateDB(oDB, oOTUtility, sTemplateName, sVersion)
    End Sub

    ''' <summary>
    ''' Conversion of an older template file: each template (its name, long and short plan) is read in the layout its
    ''' version wrote (a file without a version as the 2007 PR2C step read it), written again in this engine's layout,
    ''' and the file stamped TEMPLATE_VERSION.
    ''' </summary>
    Private Sub ConvertTemplateDB(ByVal oDB As Database, ByVal oOTUtility As IOTUtility, ByVal sTemplateName As String, ByVal sVersion As String)
        ' The reader is chosen once per file, so every template row in it is read in the same
        ' layout.
        Dim readPlan As Action(Of IO.BinaryReader, ITradePlan)
        Select Case UCase(sVersion)
            Case "", "2007 PR2C"
                ' The identity arguments are blank, Undefined and 0 because a template has no
                ' account or symbol; PlanFromBinary copies them onto the plan unchanged. Each
                ' reader takes the layout written by the step before its name, so a PR2C file is
                ' read by the PR3A reader.
                readPlan = Sub(oReader, oPlan) TradePlanFromBinary2007PR3A("", "", "", "", enuSymbolType.Undefined, enuPeriodicity.Undefined, 0, oOTUtility, oReader, oPlan)
            Case "2007 PR3A", "2007 PR3B", "2007 PR3D"
                ' For example, a file stamped "2007 PR3D" is read by the PR3E reader.
                readPlan = Sub(oReader, oPlan) TradePlanFromBinary2007PR3E("", "", "", "", enuSymbolType.Undefined, enuPeriodicity.Undefined, 0, oOTUtility, oReader, oPlan)
            Case "2007 PR3E", "2007 PR3G"
                readPlan = Sub(oReader, oPlan) TradePlanFromBinary2007PR3I("", "", "", "", enuSymbolType.Undefined, enuPeriodicity.Undefined, 0, oOTUtility, oReader, oPlan)
            Case Else
                ' Any stamp not listed above, such as "2007 PR3I", is read in the PR3K layout.
                readPlan = Sub(oReader, oPlan) TradePlanFromBinary2007PR3K("", "", "", "", enuSymbolType.Undefined, enuPeriodicity.Undefined, 0, oOTUtility, oReader, oPlan)
        End Select

        ' A dynaset is needed because each row is edited in place.
        Dim oRS As Recordset = oDB.OpenRecordset(CTradePlanUtils.TemplateTableName, RecordsetTypeEnum.dbOpenDynaset)
        Do Until oRS.EOF
            ' When ReadBinaryData gives Nothing, the row is left as it is but still counts as
            ' converted by the stamp written below.
            Dim oReader As IO.BinaryReader = OTBrokerageUtility2008.CDBUtils.ReadBinaryData(oRS.Fields("TradePlanData"))
            If oReader IsNot Nothing Then
                Dim oTemplate As ITradePlanTemplate = New CTradePlanTemplate
                ' A record holds the template name, then the long plan, then the short plan; the
                ' reads must follow that order.
                oTemplate.TemplateName = oReader.ReadString
                oTemplate.LongPlan = New CTradePlan
                readPlan(oReader, oTemplate.LongPlan)
                oTemplate.ShortPlan = New CTradePlan
                readPlan(oReader, oTemplate.ShortPlan)
                oReader.Close()
                Dim oStream As New IO.MemoryStream
                Dim oWriter As New IO.BinaryWriter(oStream)
                ' ToBinary writes the whole template in this engine's layout into the memory
                ' stream.
                oTemplate.ToBinary(oWriter)
                ' The flush puts every written byte into oStream before it is copied into the
                ' field.
                oWriter.Flush()
                oRS.Edit()
                ' The new bytes go into the same TradePlanData field between Edit and Update;
                ' Update commits them to the row.
                OTBrokerageUtility2008.CDBUtils.AppendBinaryData(oStream, oRS.Fields("TradePlanData"))
                oRS.Update()
                ' Closing the writer also closes the memory stream, so it comes only after the
                ' data are stored.
                oWriter.Close()
            End If
            oRS.MoveNext()
        Loop
        oRS.Close()

        ' Files without a Version table get one before they are stamped.
        If Not OTBrokerageUtility2008.CDBUtils.TableExists(oDB, "Version") Then oDB.Execute("CREATE TABLE [Version] ([Number] TEXT(32) NOT NULL)")
        ' Old rows are removed so that exactly one version row remains for UpgradeTemplateDB to
        ' read.
        oDB.Execute("DELETE FROM [Version]")
        ' An empty name makes a temporary QueryDef that is not saved in the file; the version is
        ' passed as a parameter rather than joined into the SQL text.
        Dim qd As QueryDef = oDB.CreateQueryDef("", "PARAMETERS pVersion TEXT; INSERT INTO [Version] ([Number]) VALUES (pVersion)")
        qd.Parameters("pVersion").Value = TEMPLATE_VERSION
        ' The stamp is written only after every row has been rewritten.
        qd.Execute()
    End Sub

    ' The prior trade plan layouts of ITradePlanManager.TradePlanFromPriorBinary: each reader takes the plans the step
    ' before its version wrote, each writer the layout the next version reads (OTBrokerageEngine2008 modDBUpdates holds the same steps).
    Friend Sub TradePlanFromBinary2007PR3A(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                           ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                                           ByVal oOTUtility As IOTUtility, ByVal oReader As IO.BinaryReader, ByRef oTradePlan As ITradePlan)
        ' The reader and oOTUtility are captured by the lambda, so each condition reads from the
        ' stream position that PlanFromBinary has reached. Of the readers, only PR3A passes False
        ' as the fourth flag.
        PlanFromBinary(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oReader, oTradePlan, _
            Sub(oCondition) ConditionFromBinary(oCondition, oReader, oOTUtility, False, enuOrderLayout.WithTimeLimit, False, enuConditionTail.VBARule, True))
    End Sub
    ''' <summary>
    ''' Writes conditions with exactly the flags the PR3E reader uses (True, WithTimeLimit, False,
    ''' VBARule, True), so its output is what TradePlanFromBinary2007PR3E reads.
    ''' </summary>
    Friend Sub TradePlanToBinary2007PR3A(ByRef oTradePlan As ITradePlan, ByVal bAppendData As Boolean, ByVal oField As Field)
        PlanToBinary(oTradePlan, bAppendData, oField, _
            Sub(oCondition, oWriter) ConditionToBinary(oCondition, oWriter, True, enuOrderLayout.WithTimeLimit, False, enuConditionTail.VBARule, True))
    End Sub
    Friend Sub TradePlanFromBinary2007PR3E(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                           ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                                           ByVal oOTUtility As IOTUtility, ByVal oReader As IO.BinaryReader, ByRef oTradePlan As ITradePlan)
        PlanFromBinary(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oReader, oTradePlan, _
            Sub(oCondition) ConditionFromBinary(oCondition, oReader, oOTUtility, True, enuOrderLayout.WithTimeLimit, False, enuConditionTail.VBARule, True))
    End Sub
    Friend Sub TradePlanToBinary2007PR3E(ByRef oTradePlan As ITradePlan, ByVal bAppendData As Boolean, ByVal oField As Field)
        ' These flags match the PR3I reader's, which is how the PR3E step hands its output on to
        ' the next step.
        PlanToBinary(oTradePlan, bAppendData, oField, _
            Sub(oCondition, oWriter) ConditionToBinary(oCondition, oWriter, True, enuOrderLayout.WithATRAndOffsets, False, enuConditionTail.StopAlwaysActive, True))
    End Sub
    Friend Sub TradePlanFromBinary2007PR3I(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                           ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                                           ByVal oOTUtility As IOTUtility, ByVal oReader As IO.BinaryReader, ByRef oTradePlan As ITradePlan)
        PlanFromBinary(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oReader, oTradePlan, _
            Sub(oCondition) ConditionFromBinary(oCondition, oReader, oOTUtility, True, enuOrderLayout.WithATRAndOffsets, False, enuConditionTail.StopAlwaysActive, True))
    End Sub
    Friend Sub TradePlanToBinary2007PR3I(ByRef oTradePlan As ITradePlan, ByVal bAppendData As Boolean, ByVal oField As Field)
        ' Compared with its own reader, this writer flips the last two flags (False to True, then
        ' True to False).
        PlanToBinary(oTradePlan, bAppendData, oField, _
            Sub(oCondition, oWriter) ConditionToBinary(oCondition, oWriter, True, enuOrderLayout.WithATRAndOffsets, True, enuConditionTail.StopAlwaysActive, False))
    End Sub

    ''' <summary>A plan's fields and its steps (their conditions by readCondition); identity fields come from the caller.</summary>
    Private Sub PlanFromBinary(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                               ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                               ByVal oReader As IO.BinaryReader, ByVal oTradePlan As ITradePlan, ByVal readCondition As Action(Of ITradeCondition))
        With oTradePlan
            .AccountName = sAccountName
            .Symbol = sSymbol
            .Country = sCountry
            .Exchange = sExchange
            .SymbolType = nSymbolType
            .Periodicity = nPeriodicity
            .Compression = nCompression
            ' The read order must match PlanToBinary's write order exactly: base string, three
            ' Booleans, two dates, two Int32 step numbers, Single quantity, Double level, then the
            ' step count.
            .TradePlanBase = oReader.ReadString
            .Active = oReader.ReadBoolean
            .Started = oReader.ReadBoolean
            .Completed = oReader.ReadBoolean
            ' Dates are stored as OLE Automation Doubles; a value outside that range makes
            ' FromOADate throw ArgumentException.
            .StartDate = Date.FromOADate(oReader.ReadDouble)
            .CompletedDate = Date.FromOADate(oReader.ReadDouble)
            .CurrentStep = oReader.ReadInt32
            .PreviousStep = oReader.ReadInt32
            .InitialQuantity = oReader.ReadSingle
            .InitialOrderLevel = oReader.ReadDouble
        End With
        ' With a count of 0 or a negative count, the loop runs no times and the plan gets no
        ' steps.
        Dim nNumSteps As Integer = oReader.ReadInt32
        For nStep As Integer = 0 To nNumSteps - 1
            Dim oStep As ITradeStep = New CTradeStep
            oStep.QuantityPercent = oReader.ReadSingle
            oStep.IsLong = oReader.ReadBoolean
            oStep.Started = oReader.ReadBoolean
            oStep.Completed = oReader.ReadBoolean
            oStep.StartDate = Date.FromOADate(oReader.ReadDouble)
            oStep.CompletedDate = Date.FromOADate(oReader.ReadDouble)
            ' Each step carries its own condition count ahead of its conditions.
            Dim nNumConditions As Integer = oReader.ReadInt32
            For nCondition As Integer = 0 To nNumConditions - 1
                Dim oCondition As New CTradeCondition
                ' readCondition fills the new condition from the shared reader, using the layout
                ' that the calling version chose.
                readCondition(oCondition)
                oStep.AddCondition(oCondition)
            Next
            oTradePlan.AddTradeStep(oStep)
        Next
    End Sub

    ''' <summary>Writes the plan (its conditions by writeCondition) to the field, only when bAppendData.</summary>
    Private Sub PlanToBinary(ByVal oTradePlan As ITradePlan, ByVal bAppendData As Boolean, ByVal oField As Field, ByVal writeCondition As Action(Of ITradeCondition, IO.BinaryWriter))
        ' With bAppendData False or no field, nothing is written or stored.
        If Not bAppendData OrElse oField Is Nothing Then Exit Sub
        Dim oStream As New IO.MemoryStream
        Dim oWriter As New IO.BinaryWriter(oStream)
        With oTradePlan
            ' Nothing is written as an empty string, because BinaryWriter.Write(String) throws on
            ' Nothing.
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
                writeCondition(oCondition, oWriter)
            Next
        Next
        ' Flushing first makes sure every byte reaches oStream before it is appended to the field.
        oWriter.Flush()
        OTBrokerageUtility2008.CDBUtils.AppendBinaryData(oStream, oField)
        oWriter.Close()
    End Sub

    ''' <summary>
    ''' The 2007 PR3K layout: this engine's plan and step layouts, with conditions without the
    ''' fields added since (CTradeCondition.FromBinary2007PR3K). Stops come from the stop profiles.
    ''' </summary>
    Friend Sub TradePlanFromBinary2007PR3K(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                           ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                                           ByVal oOTUtility As IOTUtility, ByVal oReader As IO.BinaryReader, ByRef oTradePlan As ITradePlan)
        ' colStops stays Nothing when no utility is given, and is passed on as Nothing.
        Dim colStops As SortedList = Nothing
        If oOTUtility IsNot Nothing Then colStops = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.StopBases)
        ' The cast always succeeds here, because PlanFromBinary hands readCondition only new
        ' CTradeCondition objects.
        PlanFromBinary(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oReader, oTradePlan, _
            Sub(oCondition) DirectCast(oCondition, CTradeCondition).FromBinary2007PR3K(oReader, colStops, oOTUtility))
    End Sub

    ''' <summary>Writes the plan in the 2007 PR3K layout to the field (only when bAppendData).</summary>
    Friend Sub TradePlanToBinary2007PR3K(ByRef oTradePlan As ITradePlan, ByVal bAppendData As Boolean, ByVal oField As Field)
        ' Every condition in the plan must be a CTradeCondition, or DirectCast throws
        ' InvalidCastException.
        PlanToBinary(oTradePlan, bAppendData, oField, Sub(oCondition, oWriter) DirectCast(oCondition, CTradeCondition).ToBinary2007PR3K(oWriter))
    End Sub

End Module
