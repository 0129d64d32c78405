''' <summary>
''' Contract for a trade plan: its steps, state snapshot, binary persistence and validation.
''' </summary>
<System.Runtime.InteropServices.Guid("C92CB663-4827-42BA-B434-85136CBE3D85")> Public Interface ITradePlan
#Region "Data Members"
    Property AccountName() As String

    Property Symbol() As String

    Property Country() As String

    Property Exchange() As String

    Property SymbolType() As enuSymbolType

    Property Periodicity() As enuPeriodicity

    Property Compression() As Short

    Property Active() As Boolean

    Property Started() As Boolean

    Property StartDate() As DateTime

    Property Completed() As Boolean

    Property CompletedDate() As DateTime

    Property ProcessedDate() As DateTime

    Property InitialQuantity() As Single

    Property InitialOrderLevel() As Double
    '  Property to remember the original starting trade level

    Property CurrentStep() As Integer

    Property PreviousStep() As Integer
    '  Used to simulate and indicate the status before reaching the CurrentStep

    ReadOnly Property NumSteps() As Integer
    '  Number of Trade Steps

    ReadOnly Property Steps() As ITradeStep()
    '  Steps references

    Default ReadOnly Property StepByIndex(ByVal nIndex As Integer) As ITradeStep
    '  Steps references

    Property TradePlanBase() As String

    ''' <summary>
    ''' Snapshot built by GetStateInfo and returned by value. Each group of parallel arrays grows
    ''' one slot per Add call. nNumSteps, nNumConditions and nNumFulcrums hold the used length of
    ''' each group.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("D654F54F-B13B-4C79-BD53-186BE988DAE1")> Structure TypeTradePlanState
        Public nPeriodicity As enuPeriodicity
        Public nCompression As Short
        ''' <summary>
        ''' VariantBool fields marshal to COM as a 2-byte VARIANT_BOOL, where True is -1, not as a
        ''' 4-byte Win32 BOOL.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VariantBool)> Public bLastOrderHasChild As Boolean
        Public dLastEntryPrice As Double
        ''' <summary>
        ''' BStr makes the string marshal to COM as a BSTR.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public sLastOrderAbbrev As String
        Public dLastOrderChildLevel As Double
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public sLastOrderChildAbbrev As String
        Public nLastOrderStep As Integer
        Public nLastOrderIndex As Integer

        Public nNumSteps As Integer
        Public nNumConditions As Integer
        Public nNumFulcrums As Integer

        '-- Position information
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VariantBool)> Public bPosition As Boolean
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VariantBool)> Public bLong As Boolean
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VariantBool)> Public bExists As Boolean
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VariantBool)> Public bOrderFilled As Boolean

        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VariantBool)> Public bCompleted As Boolean
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VariantBool)> Public bActive As Boolean
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VariantBool)> Public bEditMode As Boolean

        '-- Trade plan fulcrum information
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VariantBool)> Public bFulcrum As Boolean
        ''' <summary>
        ''' Fulcrum arrays are parallel: index i in every array describes the same fulcrum.
        ''' AddFulcrum resizes and fills them together.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VariantBool)> Public abFulcrumEdit() As Boolean
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VariantBool)> Public abFulcrumArmed() As Boolean
        Public anFulcrumArmedCondition() As IFulcrum.enuFulcrumTradeCondition
        Public anFulcrumTradeCondition() As IFulcrum.enuFulcrumTradeCondition
        Public afFulcrumLevel() As Single
        Public afFulcrumUpperTradingLevel() As Single
        Public afFulcrumLowerTradingLevel() As Single
        Public anFulcrumPeriodicity() As enuPeriodicity
        Public anFulcrumCompression() As Short
        Public anFulcrumID() As Integer

        Public nCurrentStep As Integer
        Public nCurrentCondition As Integer

        ' ***
        ' *** The following data members are used to keep track of OT at the end of the data series.
        ' ***
        Public anStepRecs() As Integer
        ''' <summary>
        ''' Condition arrays are parallel: index i in every array describes the same condition.
        ''' AddCondition resizes and fills them together, and nNumConditions is their length.
        ''' </summary>
        Public asConditionAbbrev() As String
        Public anConditionIndexes() As Integer
        Public anConditionSteps() As Integer
        Public afConditionLevels() As Single
        Public afConditionNextLevels() As Single
        Public abConditionActive() As Boolean
        Public abConditionLossType() As Boolean
        Public abConditionPriceBased() As Boolean
        Public anConditionParentIndex() As Integer
        Public abConditionVirtual() As Boolean
        Public abConditionThreshold() As Boolean

        ''' <summary>
        ''' ReDim Preserve to nNumSteps gives an upper bound of nNumSteps, which adds one slot. For
        ''' example, with nNumSteps = 2 the array becomes 0..2, the record goes into slot 2 and the
        ''' count becomes 3. On a new structure the count is 0 and the array is Nothing, and ReDim
        ''' Preserve then allocates a one-element array.
        ''' </summary>
        Public Sub AddStepRecord(ByVal nRec As Integer)

            ReDim Preserve anStepRecs(nNumSteps)
            anStepRecs(nNumSteps) = nRec

            ' The count rises only after the store. nNumSteps must always equal the array length,
            ' or the next call writes into the wrong slot.
            nNumSteps = nNumSteps + 1

        End Sub
        ''' <summary>
        ''' All eleven arrays are resized before any value is written, so they keep the same length.
        ''' Each call copies every array, so adding n conditions copies on the order of n squared
        ''' elements in total.
        ''' </summary>
        Public Sub AddCondition(ByVal nConditionIndex As Integer, ByVal nStep As Integer, ByVal sConditionAbbrev As String, ByVal fConditionLevel As Single, ByVal fConditionNextLevel As Single, ByVal bPriceBased As Boolean, ByVal bConditionLossType As Boolean, ByVal bActive As Boolean, ByVal nParentIndex As Integer, ByVal bConditionVirtual As Boolean, ByVal bThreshold As Boolean)

            ReDim Preserve anConditionIndexes(nNumConditions)
            ReDim Preserve anConditionSteps(nNumConditions)
            ReDim Preserve asConditionAbbrev(nNumConditions)
            ReDim Preserve afConditionLevels(nNumConditions)
            ReDim Preserve afConditionNextLevels(nNumConditions)
            ReDim Preserve abConditionPriceBased(nNumConditions)
            ReDim Preserve abConditionLossType(nNumConditions)
            ReDim Preserve abConditionActive(nNumConditions)
            ReDim Preserve anConditionParentIndex(nNumConditions)
            ReDim Preserve abConditionVirtual(nNumConditions)
            ReDim Preserve abConditionThreshold(nNumConditions)

            anConditionIndexes(nNumConditions) = nConditionIndex
            anConditionSteps(nNumConditions) = nStep
            asConditionAbbrev(nNumConditions) = sConditionAbbrev
            afConditionLevels(nNumConditions) = fConditionLevel
            afConditionNextLevels(nNumConditions) = fConditionNextLevel
            abConditionPriceBased(nNumConditions) = bPriceBased
            abConditionLossType(nNumConditions) = bConditionLossType
            abConditionActive(nNumConditions) = bActive
            anConditionParentIndex(nNumConditions) = nParentIndex
            abConditionVirtual(nNumConditions) = bConditionVirtual
            abConditionThreshold(nNumConditions) = bThreshold

            ' The shared count advances once, after every array has the new entry at the same
            ' index.
            nNumConditions = nNumConditions + 1

        End Sub
        ''' <summary>
        ''' Same pattern as AddCondition for the ten fulcrum arrays. nNumFulcrums is both the new
        ''' slot index and, after the increment, the length.
        ''' </summary>
        Public Sub AddFulcrum(ByVal bFulcrumEdit As Boolean, ByVal bFulcrumArmed As Boolean, ByVal nFulcrumArmedCondition As IFulcrum.enuFulcrumTradeCondition, ByVal nFulcrumTradeCondition As IFulcrum.enuFulcrumTradeCondition, ByVal fFulcrumLevel As Single, ByVal fFulcrumUpperTradingLevel As Single, ByVal fFulcrumLowerTradingLevel As Single, ByVal nFulcrumPeriodicity As enuPeriodicity, ByVal nFulcrumCompression As Short, ByVal nFulcrumID As Integer)

            ReDim Preserve abFulcrumEdit(nNumFulcrums)
            ReDim Preserve abFulcrumArmed(nNumFulcrums)
            ReDim Preserve anFulcrumArmedCondition(nNumFulcrums)
            ReDim Preserve anFulcrumTradeCondition(nNumFulcrums)
            ReDim Preserve afFulcrumLevel(nNumFulcrums)
            ReDim Preserve afFulcrumUpperTradingLevel(nNumFulcrums)
            ReDim Preserve afFulcrumLowerTradingLevel(nNumFulcrums)
            ReDim Preserve anFulcrumPeriodicity(nNumFulcrums)
            ReDim Preserve anFulcrumCompression(nNumFulcrums)
            ReDim Preserve anFulcrumID(nNumFulcrums)

            abFulcrumEdit(nNumFulcrums) = bFulcrumEdit
            abFulcrumArmed(nNumFulcrums) = bFulcrumArmed
            anFulcrumArmedCondition(nNumFulcrums) = nFulcrumArmedCondition
            anFulcrumTradeCondition(nNumFulcrums) = nFulcrumTradeCondition
            afFulcrumLevel(nNumFulcrums) = fFulcrumLevel
            afFulcrumUpperTradingLevel(nNumFulcrums) = fFulcrumUpperTradingLevel
            afFulcrumLowerTradingLevel(nNumFulcrums) = fFulcrumLowerTradingLevel
            anFulcrumPeriodicity(nNumFulcrums) = nFulcrumPeriodicity
            anFulcrumCompression(nNumFulcrums) = nFulcrumCompression
            anFulcrumID(nNumFulcrums) = nFulcrumID

            ' Advance the count only after all ten arrays hold the entry at the same index.
            nNumFulcrums = nNumFulcrums + 1

        End Sub
    End Structure
#End Region

#Region "Methods"
    Sub ToBinary(ByVal oWriter As System.IO.BinaryWriter)

    Sub FromBinary(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility, ByVal oReader As System.IO.BinaryReader)

    Sub AddTradeStep(ByVal oTradeStep As ITradeStep)
    '   Add another trade step to plan

    Sub InsertTradeStep(ByVal nIndex As Integer, ByVal oNewStep As ITradeStep)
    '   When converting a Dynamic trade plan to Manual, insert the new manual info

    Sub RemoveTradeStep(ByVal nIndex As Integer)
    '   Remove a trade step from the plan

    Sub UpdateAllSteps()
    '   Called when a new indicator is added to the library

    Sub UpdateNextStep(ByVal nStepIndex As Integer, ByVal nConditionIndex As Integer, ByVal nNextStep As Integer)
    '   After a step is inserted in the trade plan, need to forward any next step for a given condition

    Sub EnsureNextStep(ByVal oCurrentStep As ITradeStep, ByVal oCondition As ITradeCondition, ByVal oNextStep As ITradeStep)
    '    Ensures that the oNextStep is referred by some condition in the trade step

    Function GetReferenceCount(ByVal nNextStep As Integer) As Integer
    ' Returns how many conditions are referring a step

    Function Clone(ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility) As ITradePlan
    '   Clone this tradeplan, returned linked to colStops

    Function CompareTo(ByVal oTradePlan As ITradePlan) As Integer
    '   Compares to Priority of the Conditions
    ' Comparison
    '               <0     oTradePlan has higher priority
    '               >0     this trade plan has higher priority
    '               =0     same priority

    Function GetStateInfo(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal bEditMode As Boolean, ByVal fAdjusterValue As Single, ByVal nCurrentStep As Integer, ByVal nCurrentCondition As Integer, ByVal nEndRec As Integer, ByVal dEndDate As DateTime, ByVal dLastClose As Double) As TypeTradePlanState
    '   Returns a structure (copy) micro-state showing the internal state of the Trade plan

    Function PriorOrder(ByVal bFilled As Boolean, ByRef nLastOrderStep As Integer, ByRef nLastOrderCondition As Integer) As ITradePlanOrder
    '   Returns the order at the previous step (CurrentStep-1)

    Function LastOrder(ByVal bFilled As Boolean, ByRef nLastOrderStep As Integer, ByRef nLastOrderCondition As Integer) As ITradePlanOrder
    '   Returns the last order of the plan

    Function GetRecentOrderLevel(ByVal oDP As CNSDPBase, ByVal nEndRec As Integer) As Double
    '   Gets the level based on the latest orders for the current simulated trade  plan

    Function GetOrderLevel(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nEndRec As Integer) As Double
    '   Gets the level based on the class nCurrentOrder class for the current simulated trade plan
    '   It verifies first the orders from the current order plan, and then search backwards until
    '   it find a valid order

    Sub SetDirection(ByVal nEntryAction As IOrder.enuOrderAction)
    '   Set the direction of the plan based on the first condition given the direction

    Function EnsureConditions(ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility) As Boolean
    '   Ensures that the conditions are linked to the stops
    '   Returns False if cannot create a link, true otherwise

    <System.Runtime.InteropServices.Guid("E369A1B1-06CD-4A34-AE23-4FA680734B09")> Enum enuEntryType
        ''' <summary>
        ''' enuBoth (3) equals enuLongs Or enuShorts (1 Or 2).
        ''' </summary>
        enuLongs = 1
        enuShorts = 2
        enuBoth = 3
        ' Further names that callers use (added for the callers; see albetix notes).
        LongOnly = enuLongs
        ShortOnly = enuShorts
        BothLongOrShort = enuBoth
        enuETLongShort = enuBoth
        ActualBasis = 4
    End Enum

    ''' <summary>
    ''' Besides the Boolean result, the outcome is reported through the ByRef nError and sError.
    ''' </summary>
    Function Validate(ByVal oOrderSupport As IOrderSupport, ByVal bOmniPilot As Boolean, ByVal bRequireBrokerStop As Boolean, ByRef nError As enuValidationError, ByRef sError As String) As Boolean
    '   Validates the parameters and hierarchy of the trade plan, only for UsageType = PlanType

    Function ValidateCondition(ByVal nStepIndex As Integer, ByVal nConditionIndex As Integer, ByVal oOrderSupport As IOrderSupport, ByRef nError As enuValidationError, ByRef sError As String) As Boolean
    '   Called during editing to validate a specific condition

    <System.Runtime.InteropServices.Guid("03D2201E-AA60-4B12-BA6F-8B03EDE2A80F")> Enum enuValidationError
        ''' <summary>
        ''' Numbering starts at 1. An unset enuValidationError therefore holds 0, which matches no
        ''' member, including enuNoError.
        ''' </summary>
        enuNoError = 1
        enuConditionError = 2
        enuOrderError = 3
        enuNextStepError = 4
        enuNoStepsError = 5
        enuTradePlanError = 6
        ' Further names that callers use (added for the callers; see albetix notes).
        None = enuNoError
        veNone = enuNoError
        etpNONE = enuNoError
        cnOK = enuNoError
        veCondition = enuConditionError
        veOrder = enuOrderError
        KorErrBadOrderDefinition = enuOrderError
        veNextStep = enuNextStepError
        veNumSteps = enuNoStepsError
        cnInvalidTradePlan = enuTradePlanError
        veStep = 7
        KorErrBadConditionNext = enuNextStepError
        ForexSymbol = 9
        cnDataMissing = 10
        cnStrategyError = 11
    End Enum

    Function ValidateForExecution(ByVal oOrderSupport As IOrderSupport, ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal nMode As enuMode, ByVal bValidateQuantity As Boolean, ByRef nError As enuValidationError, ByRef sError As String) As Boolean
    '   Validates if the current plan can be activated

    Function ValidateCurrentData(ByVal oDP As CNSDPBase, ByVal oOTUtility As IOTUtility) As Boolean
    '   Check that the action and trade conditions reflect the latest data

    Function ValidateCurrentData(ByVal oDP As CNSDPBase, ByVal oOTUtility As IOTUtility, ByVal oCondition As ITradeCondition) As Boolean
    '   Check that the action and trade conditions reflect the latest data for a given condition

    Function IsBeingAdjusted() As Boolean
    'If return True, we have at least one condition which has fAdjuster <> 0

    ReadOnly Property IsLong() As Boolean

    Property UpdateInDB() As Boolean
    '   To indicates to Order Maintenance make changes to the DB

    Sub InvertVBA()

#End Region
    ' Members the implementers in the tree hold (aligned with them).
    ReadOnly Property Item(ByVal nIndex As Integer) As ITradeStep
End Interface
