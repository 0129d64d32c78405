' Compiles trade-plan rule scripts through the shared VBA compiler and models one step of a trade
' plan. CVBAUtils derives a per-symbol script key and folder, saves one script per VBA-backed
' condition, and compiles them. FunctionObject later locates each compiled function by rebuilding
' the same key and function name from step and condition indexes, so both sides must use identical
' mode, symbol, country, exchange and symbol-type values. CTradeStep holds an ordered list of
' conditions, serializes and clones them, and validates that a step does not leave more than one
' order open per symbol and has a broker stop when required.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports AlbeTix
Imports OTUtility2008
Imports OTBrokerageUtility2008
Imports OTVBA2008

#Region "CVBAUtils"
Friend Class CVBAUtils


    ''' <summary>
    ''' Clears the plan's script folder, saves a script for each price or rule condition marked
    ''' virtualVBA, and compiles only if at least one was saved. On compile errors the failed
    ''' scripts are deleted, sErrorMsg gets the formatted messages, and the result is False. On
    ''' success the script files are deleted again before returning True.
    ''' </summary>
    Friend Shared Function CompilePlan(ByVal nMode As enuMode, ByVal oTradePlan As ITradePlan, ByRef sErrorMsg As String) As Boolean

        DeleteAllVBAFiles(nMode, oTradePlan.Symbol, oTradePlan.Country, oTradePlan.Exchange, oTradePlan.SymbolType)
        Dim bCompile As Boolean
        Dim sVBAKey As String = VBAKey(nMode, oTradePlan.Symbol, oTradePlan.Country, oTradePlan.Exchange, oTradePlan.SymbolType)
        Dim oCondition As ITradeCondition
        If Not oTradePlan Is Nothing AndAlso oTradePlan.NumSteps > 0 Then
            For nStep As Integer = 0 To oTradePlan.NumSteps - 1
                Dim oTradeStep As ITradeStep = oTradePlan.StepByIndex(nStep)
                For nCondition As Integer = 0 To oTradeStep.NumConditions - 1
                    oCondition = oTradeStep.ConditionByIndex(nCondition)
                    ' Step and condition indexes here are zero-based, and FunctionObject must
                    ' later be called with the same pair to find this script.
                    If (oCondition.ConditionType = ITradeCondition.enuConditionType.price Or oCondition.ConditionType = ITradeCondition.enuConditionType.rule) AndAlso oCondition.VirtualType = ITradeCondition.enuVirtualType.virtualVBA Then
                        Dim sFunctionName As String = GetFunctionName(sVBAKey, nStep, nCondition)
                        SaveScript(sVBAKey, sFunctionName, oCondition.VBARule)
                        bCompile = True
                    End If
                Next nCondition
            Next nStep
        End If

        If bCompile Then
            Dim sErrorCompile As String
            OTVBA2008.CIDE.GetInstance.Compile(enuVBACompileProject.TradePlanProject, sVBAKey, False, False, False, False, Nothing, sErrorCompile)
            If Not sErrorCompile Is Nothing AndAlso sErrorCompile.Trim.Length > 0 Then
                Dim oErrorMsgs() As OTVBA2008.CIDE.VBAErrorMsg = OTVBA2008.CIDE.GetFailedFileVBAErrorMsg(sErrorCompile)
                OTVBA2008.CIDE.DeleteFailedScripts(oErrorMsgs, enumVBAScriptType.tradeplan, sVBAKey)
                sErrorMsg = OTVBA2008.CIDE.ConvertErrorMsgIntoString(oErrorMsgs, False, True, "Trade Plans")
                Return False
            End If
        End If

        DeleteAllVBAFiles(nMode, oTradePlan.Symbol, oTradePlan.Country, oTradePlan.Exchange, oTradePlan.SymbolType)
        Return True

    End Function

    ''' <summary>
    ''' Test-compiles one rule in a fixed scratch key, "CompilerServices", so the scripts of a real
    ''' plan are untouched. The scratch folder is emptied first so earlier scripts cannot affect
    ''' this compile.
    ''' </summary>
    Friend Shared Function CompileScript(ByVal nTradeStep As Integer, ByVal nCondition As Integer, ByVal sRule As String, ByRef sErrorMsg As String) As Boolean

        Dim sVBAFolder As String = OTUtility2008.modAppUtils.AppPath & "\VBA" & OTVBA2008.CIDE.GetScriptDirectory(enumVBAScriptType.tradeplan, "CompilerServices")
        Dim oVBADirInfo As New System.IO.DirectoryInfo(sVBAFolder)
        If oVBADirInfo.Exists Then OTVBA2008.CIDE.DeleteAllVBAFiles(sVBAFolder, True)

        Dim sFunctionName As String = GetFunctionName("CompilerServices", nTradeStep, nCondition)
        SaveScript("CompilerServices", sFunctionName, sRule)

        Dim sErrorCompile As String
        OTVBA2008.CIDE.GetInstance.Compile(enuVBACompileProject.TradePlanProject, "CompilerServices", False, False, False, False, Nothing, sErrorCompile)
        If sErrorCompile IsNot Nothing AndAlso sErrorCompile.Trim.Length > 0 Then
            Dim oErrorMsgs() As OTVBA2008.CIDE.VBAErrorMsg = OTVBA2008.CIDE.GetFailedFileVBAErrorMsg(sErrorCompile)
            OTVBA2008.CIDE.DeleteFailedScripts(oErrorMsgs, enumVBAScriptType.tradeplan, "CompilerServices")
            sErrorMsg = OTVBA2008.CIDE.ConvertErrorMsgIntoString(oErrorMsgs, False, True, "Trade Plans")
            ' The tested script is removed on failure as well, so no scratch file outlives the
            ' call on either path.
            OTVBA2008.CIDE.DeleteScript(sFunctionName, enumVBAScriptType.tradeplan, "CompilerServices")
            Return False
        End If

        ' Refresh is needed because DirectoryInfo caches Exists from when it was created, before
        ' the compile ran.
        oVBADirInfo.Refresh()
        If oVBADirInfo.Exists Then OTVBA2008.CIDE.DeleteAllVBAFiles(sVBAFolder, True)

        Return True

    End Function

    ''' <summary>
    ''' Recursively deletes the whole trade-plan script root, that is, the folders of every key and
    ''' the scratch folder.
    ''' </summary>
    Friend Shared Sub CleanVBADirectory()

        Dim sVBAFolder As String = OTUtility2008.modAppUtils.AppPath & "\VBA" & OTVBA2008.CIDE.GetScriptDirectory(enumVBAScriptType.tradeplan, "")
        Dim oVBADirInfo As New System.IO.DirectoryInfo(sVBAFolder)
        If oVBADirInfo.Exists Then oVBADirInfo.Delete(True)

    End Sub

    Friend Shared Sub DeleteAllVBAFiles(ByVal nMode As enuMode, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)

        Dim sVBAKey As String = VBAKey(nMode, sSymbol, sCountry, sExchange, nSymbolType)
        Dim sVBAFolder As String = OTUtility2008.modAppUtils.AppPath & "\VBA" & OTVBA2008.CIDE.GetScriptDirectory(enumVBAScriptType.tradeplan, sVBAKey)
        Dim oNewVBADirInfo As New System.IO.DirectoryInfo(sVBAFolder)
        If oNewVBADirInfo.Exists Then OTVBA2008.CIDE.DeleteAllVBAFiles(sVBAFolder, True)

    End Sub

    ''' <summary>
    ''' Rebuilds the same key and function name that CompilePlan used, then wraps the full path
    ''' "&lt;folder&gt;\&lt;function name&gt;" in a CVBAFuncBool.
    ''' </summary>
    Friend Shared Function FunctionObject(ByVal nMode As enuMode, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nTradeStep As Integer, ByVal nCondition As Integer) As CVBAFuncBool

        Dim sVBAKey As String = VBAKey(nMode, sSymbol, sCountry, sExchange, nSymbolType)
        Dim sVBAFolder As String = OTUtility2008.modAppUtils.AppPath & "\VBA" & OTVBA2008.CIDE.GetScriptDirectory(enumVBAScriptType.tradeplan, sVBAKey)
        Return New CVBAFuncBool(sVBAFolder & "\" & GetFunctionName(sVBAKey, nTradeStep, nCondition))

    End Function

    ''' <summary>
    ''' Function names are "&lt;key&gt;_&lt;step&gt;_&lt;condition&gt;" passed through ScriptNameFix
    ''' and trimmed. For example, key "_1_ABC_US_X_0" with step 2 and condition 0 gives
    ''' "_1_ABC_US_X_0_2_0" before the fix.
    ''' </summary>
    Friend Shared Function GetFunctionName(ByVal sVBAKey As String, ByVal nStep As Integer, ByVal nCondition As Integer) As String
        Return OTVBA2008.CIDE.ScriptNameFix(sVBAKey & "_" & nStep & "_" & nCondition).Trim
    End Function

    ''' <summary>
    ''' Rules are stored as a one-line expression that returns a value. Line breaks become spaces,
    ''' and "Return " is prepended unless the text already starts with "Return" (the match ignores
    ''' case). For example, "Close &gt; Open" is saved as "Return Close &gt; Open".
    ''' </summary>
    Friend Shared Sub SaveScript(ByVal sVBAKey As String, ByVal sFunction As String, ByVal sScript As String)
        sScript = sScript.Replace(vbCrLf, " ").Trim
        If InStr(sScript, "Return", CompareMethod.Text) <> 1 Then sScript = "Return " & sScript
        OTVBA2008.CIDE.SaveScript(enumVBAScriptType.tradeplan, sVBAKey, sFunction, sScript, True)
    End Sub

    ''' <summary>
    ''' Because Option Strict is off, the enums are joined as their numeric values. Mode 1, symbol
    ''' "ABC", country "US", exchange "X" and symbol type 0 give "_1_ABC_US_X_0".
    ''' </summary>
    Friend Shared Function VBAKey(ByVal nMode As enuMode, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String
        Return "_" & nMode & "_" & sSymbol & "_" & sCountry & "_" & sExchange & "_" & nSymbolType
    End Function

End Class
#End Region

#Region "CTradeStep"
''' <summary>
''' Inheriting MarshalByRefObject lets callers in another application domain reach a step through a
''' proxy rather than a copy. All ITradeStep members are private and can only be reached through the
''' interface.
''' </summary>
Public Class CTradeStep
    Inherits MarshalByRefObject
    Implements AlbeTix.ITradeStep

    ' Variables declaration
    Private mcolConditions As New ArrayList
    Private mfQuantityPercent As Single
    Private mbLong As Boolean
    Private mbStarted As Boolean
    Private mbCompleted As Boolean
    Private mdStartDate As Date
    Private mdCompletedDate As Date


    ''' <summary>
    ''' Writes the fields in a fixed order that FromBinary must read back identically. The count is
    ''' written before the conditions so the reader knows how many to read. Conditions of type
    ''' noCondition are not counted and not written, so they vanish after a round trip.
    ''' </summary>
    Private Sub ITradeStep_ToBinary(ByVal oWriter As System.IO.BinaryWriter) Implements AlbeTix.ITradeStep.ToBinary

        oWriter.Write(mfQuantityPercent)
        oWriter.Write(mbLong)
        oWriter.Write(mbStarted)
        oWriter.Write(mbCompleted)
        oWriter.Write(mdStartDate.ToOADate)
        oWriter.Write(mdCompletedDate.ToOADate)

        Dim i As AlbeTix.ITradeCondition
        Dim nCount As Integer
        For Each i In mcolConditions
            If i.ConditionType <> AlbeTix.ITradeCondition.enuConditionType.noCondition Then nCount += 1
        Next
        oWriter.Write(nCount)
        For Each i In mcolConditions
            If i.ConditionType <> AlbeTix.ITradeCondition.enuConditionType.noCondition Then i.ToBinary(oWriter)
        Next

    End Sub

    ''' <summary>
    ''' Appends the stored conditions to the existing list without clearing it first, so it expects
    ''' a fresh step. Each condition is created as a CTradeCondition and reads its own data, using
    ''' colStops and oOTUtility.
    ''' </summary>
    Private Sub ITradeStep_FromBinary(ByVal oReader As System.IO.BinaryReader, ByVal colStops As System.Collections.SortedList, ByVal oOTUtility As AlbeTix.IOTUtility) Implements AlbeTix.ITradeStep.FromBinary

        mfQuantityPercent = oReader.ReadSingle
        mbLong = oReader.ReadBoolean
        mbStarted = oReader.ReadBoolean
        mbCompleted = oReader.ReadBoolean
        mdStartDate = Date.FromOADate(oReader.ReadDouble)
        mdCompletedDate = Date.FromOADate(oReader.ReadDouble)

        Dim k As Integer
        Dim n As Integer = oReader.ReadInt32
        Dim oNewTradeCondition As AlbeTix.ITradeCondition
        For k = 0 To n - 1
            oNewTradeCondition = New CTradeCondition
            oNewTradeCondition.FromBinary(oReader, colStops, oOTUtility)
            mcolConditions.Add(oNewTradeCondition)

        Next

    End Sub

    Private Sub ITradeStep_AddCondition(ByVal oCondition As AlbeTix.ITradeCondition) Implements AlbeTix.ITradeStep.AddCondition
        mcolConditions.Add(oCondition)
    End Sub

    Private Sub ITradeStep_RemoveCondition(ByVal oCondition As AlbeTix.ITradeCondition) Implements AlbeTix.ITradeStep.RemoveCondition
        mcolConditions.Remove(oCondition)
    End Sub

    Private Sub ITradeStep_RemoveConditionByIndex(ByVal nIndex As Integer) Implements AlbeTix.ITradeStep.RemoveConditionByIndex
        ' Out-of-range indexes are ignored rather than raising an error.
        If nIndex < 0 Or nIndex > mcolConditions.Count - 1 Then Exit Sub
        mcolConditions.RemoveAt(nIndex)
    End Sub

    Private Sub ITradeStep_RemoveAllConditions() Implements AlbeTix.ITradeStep.RemoveAllConditions
        mcolConditions.Clear()
    End Sub

    ''' <summary>
    ''' Every condition must also implement ITradePlanOrder, or the loop raises a cast error. If no
    ''' order is filled, the function returns the default value False.
    ''' </summary>
    Private Function ITradeStep_HasFilledOrder() As Boolean Implements AlbeTix.ITradeStep.HasFilledOrder
        Dim oOrder As AlbeTix.ITradePlanOrder
        For Each oOrder In mcolConditions
            If oOrder.OrderFilled Then Return True
        Next
    End Function
    Private Function ITradeStep_HasSubmittedOrder() As Boolean Implements AlbeTix.ITradeStep.HasSubmittedOrder
        Dim oOrder As AlbeTix.ITradePlanOrder
        For Each oOrder In mcolConditions
            If oOrder.OrderSubmitted Then Return True
        Next
    End Function

    ''' <summary>
    ''' Runs two passes over the conditions and fails fast, putting a localized message into sError.
    ''' The first pass limits how many orders can be open at once. The second runs each condition's
    ''' and order's own checks, then the loss/profit and broker-stop rules. Step numbers in the
    ''' messages are nCurrentStep + 1. When bPaperBased and bOmniPilot are both False and a broker
    ''' stop is missing but not required, a Yes/No message box asks the user whether to continue.
    ''' </summary>
    Private Function ITradeStep_Validate(ByVal nCurrentStep As Integer, ByVal nTotalSteps As Integer, ByVal bPaperBased As Boolean, ByVal bOmniPilot As Boolean, ByVal bRequireBrokerStop As Boolean, ByVal sSymbol As String, ByVal sExchange As String, ByRef sError As String) As Boolean Implements AlbeTix.ITradeStep.Validate
        If mcolConditions Is Nothing OrElse mcolConditions.Count <= 0 Then
            sError = AlbeTix.modLocalize.TL("Step (%1) has no conditions, you must have conditions in all steps.", nCurrentStep + 1)
            Return False
        End If

        ' Ok, now getting ready to check some issues and if all is good check each order validation routine.
        Dim oCondition As AlbeTix.ITradeCondition
        Dim nCurrentCondition As Integer
        Dim nNumOpenPositionTrades As Integer
        Dim bHasOverrideVirtualStopOffset As Boolean
        For Each oCondition In mcolConditions
            ' Each virtual condition counts as an order that can be open. Among price conditions,
            ' only the first stop or limit order whose offset is in currency counts, because
            ' bHasOverrideVirtualStopOffset blocks any later one. So one virtual condition plus
            ' one currency-offset price stop gives 2 and fails, while two currency-offset price
            ' stops alone give 1.
            If oCondition.ConditionType = AlbeTix.ITradeCondition.enuConditionType.virtual Then nNumOpenPositionTrades += 1
            If oCondition.ConditionType = AlbeTix.ITradeCondition.enuConditionType.price AndAlso Not bHasOverrideVirtualStopOffset Then
                If COrderUtils.IsStopOrder(DirectCast(oCondition, AlbeTix.ITradePlanOrder).OrderType) And DirectCast(oCondition, AlbeTix.ITradePlanOrder).StopOffsetUnit = AlbeTix.IOrder.enuOffsetUnit.currency Then
                    nNumOpenPositionTrades += 1
                    bHasOverrideVirtualStopOffset = True
                ElseIf COrderUtils.IsLimitOrder(DirectCast(oCondition, AlbeTix.ITradePlanOrder).OrderType) And DirectCast(oCondition, AlbeTix.ITradePlanOrder).LimitOffsetUnit = AlbeTix.IOrder.enuOffsetUnit.currency Then
                    nNumOpenPositionTrades += 1
                    bHasOverrideVirtualStopOffset = True
                End If
            End If
            If nNumOpenPositionTrades > 1 Then
                sError = AlbeTix.modLocalize.TL("Brokers do not support more than one open order at a time per symbol.") & vbCrLf & AlbeTix.modLocalize.TL("Step (%1) has multiple orders that can be open.", nCurrentStep + 1)
                Return False
            End If
        Next

        ' So far so good, so let's check each order now.
        Dim bVirtualStopLoss As Boolean
        Dim bVirtualProfitStop As Boolean
        Dim bIsStop As Boolean
        For Each oCondition In mcolConditions
            ' nCurrentCondition is the zero-based position of the condition being checked and is
            ' passed to both validators so they can report it.
            If Not oCondition.ValidateCondition(nCurrentStep, nCurrentCondition, nTotalSteps, sError) Then Return False
            If Not DirectCast(oCondition, AlbeTix.ITradePlanOrder).ValidateOrder(nCurrentStep, nCurrentCondition, nTotalSteps, sError) Then Return False
            If oCondition.ConditionType = AlbeTix.ITradeCondition.enuConditionType.virtual Or oCondition.ConditionType = AlbeTix.ITradeCondition.enuConditionType.price Then
                ' A currency-offset stop sets bVirtualStopLoss from the stop's StopLossType. A
                ' currency-offset limit sets bVirtualProfitStop from its negation. Later
                ' conditions overwrite earlier ones.
                If COrderUtils.IsStopOrder(DirectCast(oCondition, AlbeTix.ITradePlanOrder).OrderType) And DirectCast(oCondition, AlbeTix.ITradePlanOrder).StopOffsetUnit = AlbeTix.IOrder.enuOffsetUnit.currency Then
                    bVirtualStopLoss = oCondition.Stop.StopLossType
                ElseIf COrderUtils.IsLimitOrder(DirectCast(oCondition, AlbeTix.ITradePlanOrder).OrderType) And DirectCast(oCondition, AlbeTix.ITradePlanOrder).LimitOffsetUnit = AlbeTix.IOrder.enuOffsetUnit.currency Then
                    bVirtualProfitStop = Not oCondition.Stop.StopLossType
                End If
            End If
            ' bIsStop stays True once set, and this check is skipped for paper-based plans. A step
            ' with QuantityPercent of 0 or less holds no position, so it counts as having its
            ' stop. Otherwise a virtual stop or trailing order counts, and so does a price stop or
            ' limit order with a currency offset.
            If Not bPaperBased And Not bIsStop Then
                If QuantityPercent > 0 Then
                    If oCondition.ConditionType = AlbeTix.ITradeCondition.enuConditionType.virtual Then
                        bIsStop = bIsStop Or COrderUtils.IsStopOrder(DirectCast(oCondition, AlbeTix.ITradePlanOrder).OrderType) Or COrderUtils.IsTrailingOrder(DirectCast(oCondition, AlbeTix.ITradePlanOrder).OrderType)
                    ElseIf oCondition.ConditionType = AlbeTix.ITradeCondition.enuConditionType.price Then
                        If COrderUtils.IsStopOrder(DirectCast(oCondition, AlbeTix.ITradePlanOrder).OrderType) Then
                            bIsStop = bIsStop Or DirectCast(oCondition, AlbeTix.ITradePlanOrder).StopOffsetUnit = AlbeTix.IOrder.enuOffsetUnit.currency
                        ElseIf COrderUtils.IsLimitOrder(DirectCast(oCondition, AlbeTix.ITradePlanOrder).OrderType) Then
                            bIsStop = bIsStop Or DirectCast(oCondition, AlbeTix.ITradePlanOrder).LimitOffsetUnit = AlbeTix.IOrder.enuOffsetUnit.currency
                        End If
                    End If
                Else
                    bIsStop = True
                End If
            End If
            nCurrentCondition += 1
        Next

        If bVirtualStopLoss And bVirtualProfitStop Then
            sError = AlbeTix.modLocalize.TL("Step (%1) has both profit and loss stops for virtual dependents." & vbCrLf & "You may only have dependents on the loss side only or profit side only but not both per step.", nCurrentStep + 1)
            Return False
        End If

        If Not bPaperBased Then
            ' With bOmniPilot the missing stop is only logged unless a broker stop is required.
            ' Without it, the user is asked to confirm and "No" fails validation.
            If Not bIsStop And bOmniPilot Then
                If bRequireBrokerStop Then
                    sError = AlbeTix.modLocalize.TL("Step (%1) does not have a broker stop.", nCurrentStep + 1)
                    Return False
                Else
                    OTBrokerageUtility2008.CLogUtils.LogIt(AlbeTix.modLocalize.TL("%1, %2: Step (%3) does not have a broker stop!! Override requirement!", sSymbol, sExchange, nCurrentStep + 1), OTBrokerageUtility2008.CLogUtils.enuLogFrequency.EveryOccurence)
                End If
            ElseIf Not bIsStop And Not bOmniPilot Then
                If bRequireBrokerStop Then
                    sError = AlbeTix.modLocalize.TL("Step (%1) does not have a broker stop! Broker stops are required!", nCurrentStep + 1)
                    Return False
                Else
                    Dim nAction As MsgBoxResult = MsgBox(AlbeTix.modLocalize.TL("Step (%1) does not have a broker stop! Are you sure you want to continue?", nCurrentStep + 1), MsgBoxStyle.YesNo, AlbeTix.modLocalize.TL("No Broker Stop Found"))
                    If nAction = MsgBoxResult.No Then Return False
                    OTBrokerageUtility2008.CLogUtils.LogIt(AlbeTix.modLocalize.TL("%1, %2: Step (%3) does not have a broker stop!! User accepts to continue.", sSymbol, sExchange, nCurrentStep + 1), OTBrokerageUtility2008.CLogUtils.enuLogFrequency.EveryOccurence)
                End If
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Gives the percentage and direction, for example "50% Long". A step with no positive quantity
    ''' reads "No Position".
    ''' </summary>
    Private Function ITradeStep_Description() As String Implements AlbeTix.ITradeStep.Description
        If mfQuantityPercent > 0 Then
            Return AlbeTix.modLocalize.TL("%1% ", mfQuantityPercent) & AlbeTix.modLocalize.TL(IIf(mbLong, "Long", "Short"))
        Else
            Return AlbeTix.modLocalize.TL("No Position")
        End If
    End Function

    ''' <summary>
    ''' Copies the scalar fields and clones each condition through its own Clone, passing colStops
    ''' and oOTUtility on. The new step therefore shares no condition objects with this one.
    ''' </summary>
    Private Function ITradeStep_Clone(ByVal colStops As System.Collections.SortedList, ByVal oOTUtility As AlbeTix.IOTUtility) As AlbeTix.ITradeStep Implements AlbeTix.ITradeStep.Clone
        Dim oTradeStep As AlbeTix.ITradeStep = New CTradeStep
        oTradeStep.QuantityPercent = mfQuantityPercent
        oTradeStep.IsLong = mbLong
        oTradeStep.Started = mbStarted
        oTradeStep.Completed = mbCompleted
        oTradeStep.StartDate = mdStartDate
        oTradeStep.CompletedDate = mdCompletedDate

        Dim oCondition As AlbeTix.ITradeCondition
        For Each oCondition In mcolConditions
            oTradeStep.AddCondition(oCondition.Clone(colStops, oOTUtility))
        Next

        Return oTradeStep
    End Function

    ''' <summary>
    ''' Compares the fields in a fixed order and returns the first nonzero result. Each comparison
    ''' is made from the argument's side (argument versus this step), so the sign is the argument's
    ''' ordering. The condition-by-condition loop is reached only after the counts have compared
    ''' equal, so both lists have the same length there.
    ''' </summary>
    Private Function ITradeStep_CompareTo(ByVal oTradeStep As AlbeTix.ITradeStep) As Integer Implements AlbeTix.ITradeStep.CompareTo
        Dim nComparer As Integer

        nComparer = oTradeStep.Completed.CompareTo(mbCompleted)
        If nComparer <> 0 Then Return nComparer

        nComparer = oTradeStep.CompletedDate.CompareTo(mdCompletedDate)
        If nComparer <> 0 Then Return nComparer

        nComparer = oTradeStep.IsLong.CompareTo(mbLong)
        If nComparer <> 0 Then Return nComparer

        nComparer = oTradeStep.NumConditions.CompareTo(NumConditions)
        If nComparer <> 0 Then Return nComparer

        nComparer = oTradeStep.QuantityPercent.CompareTo(mfQuantityPercent)
        If nComparer <> 0 Then Return nComparer

        nComparer = oTradeStep.StartDate.CompareTo(mdStartDate)
        If nComparer <> 0 Then Return nComparer

        nComparer = oTradeStep.Started.CompareTo(mbStarted)
        If nComparer <> 0 Then Return nComparer

        Dim i As Integer
        For i = 0 To oTradeStep.NumConditions - 1
            nComparer = oTradeStep.Conditions(i).CompareTo(mcolConditions(i))
            If nComparer <> 0 Then Return nComparer
        Next

        Return nComparer
    End Function

    Private ReadOnly Property NumConditions() As Integer Implements AlbeTix.ITradeStep.NumConditions
        Get
            NumConditions = mcolConditions.Count
        End Get
    End Property

    Private ReadOnly Property Conditions() As AlbeTix.ITradeCondition() Implements AlbeTix.ITradeStep.Conditions
        Get
            ' Returns a new array on each call, so changing the array does not change the step's
            ' list.
            Conditions = mcolConditions.ToArray(GetType(AlbeTix.ITradeCondition))
        End Get
    End Property

    Private ReadOnly Property ConditionByIndex(ByVal nIndex As Integer) As AlbeTix.ITradeCondition Implements AlbeTix.ITradeStep.ConditionByIndex
        Get
            ConditionByIndex = mcolConditions(nIndex)
        End Get
    End Property

    Private Property QuantityPercent() As Single Implements AlbeTix.ITradeStep.QuantityPercent
        Get
            QuantityPercent = mfQuantityPercent
        End Get
        Set(ByVal Value As Single)
            mfQuantityPercent = Value
        End Set
    End Property

    Private Property IsLong() As Boolean Implements AlbeTix.ITradeStep.IsLong
        Get
            IsLong = mbLong
        End Get
        Set(ByVal Value As Boolean)
            mbLong = Value
        End Set
    End Property

    Private Property Started() As Boolean Implements AlbeTix.ITradeStep.Started
        Get
            Started = mbStarted
        End Get
        Set(ByVal Value As Boolean)
            mbStarted = Value
        End Set
    End Property

    Private Property Completed() As Boolean Implements AlbeTix.ITradeStep.Completed
        Get
            Completed = mbCompleted
        End Get
        Set(ByVal Value As Boolean)
            mbCompleted = Value
        End Set
    End Property

    Private Property StartDate() As Date Implements AlbeTix.ITradeStep.StartDate
        Get
            StartDate = mdStartDate
        End Get
        Set(ByVal Value As Date)
            mdStartDate = Value
        End Set
    End Property

    Private Property CompletedDate() As Date Implements AlbeTix.ITradeStep.CompletedDate
        Get
            CompletedDate = mdCompletedDate
        End Get
        Set(ByVal Value As Date)
            mdCompletedDate = Value
        End Set
    End Property

End Class
#End Region
