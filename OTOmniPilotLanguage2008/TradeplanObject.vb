' Exposes a single trade plan to the scripting language as read-only properties, reading from the
' ITradePlan and PositionObject handed to the constructor. Nearly every getter first checks
' OTStarted(); when that fails it logs a critical message and returns a fixed fallback (empty
' string, zero, False or a 1970 date) without touching the plan. The per-condition stop, profit
' and abbreviation properties do not read levels from the stored plan. On every read they fetch a
' fresh state snapshot from Broker._TradeplanState, keyed on the plan's symbol, country, exchange,
' symbol type, periodicity and compression. Exceptions accepted by the FilterNativeException
' filter are logged with native details appended, after which the getter ends and returns its
' type's default value.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.IO

Imports AlbeTix
Imports AlbeTix.cExceptions
Imports OTEditor2008

Public Class TradeplanObject
#Region "File ...."
    '------------------------------------------------------------------------
    '   File    : TradeplanObject.vb
    '
    '   Desc.   : OmniPilotLanguage TradeplanObject Class
    '             Provides acess to Trade Plan Object
    '------------------------------------------------------------------------
#End Region

#Region "Events Class (External Usage)"
#End Region
#Region "Declarations"
    ''' <summary>
    ''' Public category text; the CProperty attributes below pass the same literal "Tradeplan
    ''' Object" directly rather than this constant.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Const _CATEGORY As String = "Tradeplan Object"
    ''' <summary>
    ''' Passed as the last CProperty argument on every exposed property, so all of them carry the
    ''' same namespace value.
    ''' </summary>
    Private Const _NAMESPACE As String = "oTradeplan"

    'Object which connects to TradeplanObject
    Private moTradeplan As ITradePlan
    ''' <summary>
    ''' Companion position supplied by the constructor; only the Position getter hands it out, and
    ''' nothing else here reads from it.
    ''' </summary>
    Private moPosition As PositionObject
#End Region
#Region "Constructor & Destructor Class"
    ''' <summary>
    ''' Stores both references as given, with no null check; every later read dereferences
    ''' moTradeplan, so a Nothing plan only shows up as a NullReferenceException when a property is
    ''' read.
    ''' </summary>
    Public Sub New(ByVal oTradeplan As ITradePlan, ByVal oPosition As PositionObject)
        moTradeplan = oTradeplan
        moPosition = oPosition
    End Sub
#End Region
#Region "Properties Public"
    ''' <summary>
    ''' Pattern shared by most getters below: guard on OTStarted, read one field of the plan, and on
    ''' a filtered exception log it and fall out of the Try. Falling out makes VB return the type's
    ''' default, which is Nothing for String.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("Symbol", "", "Tradeplan Object", , , , CProperty.enuLongsShorts.misc, _NAMESPACE)> _
    Public ReadOnly Property Symbol() As String
        Get
            'Call method
            Dim l_sResult As String = String.Empty
            Try
                ' Checked inside the Try on every read, so a script that never called StartOT()
                ' gets a critical log line per access rather than an exception.
                If OTStarted() = False Then
                    _LogActionOP(TL("Cannot use TradeplanObject, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                    Return ""
                End If
                Return moTradeplan.Symbol
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, l_sResult)
                ' Runs only when FilterNativeException returned True. The filter executes before
                ' the stack unwinds, and when it returns False the exception propagates to the
                ' caller without this LogError call. Whatever text the filter left in l_sResult is
                ' appended under the native-exception heading.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_sResult, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Same guard-and-read pattern as Symbol, passing the plan's Country straight through.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("Country", "", "Tradeplan Object", , , , CProperty.enuLongsShorts.misc, _NAMESPACE)> _
    Public ReadOnly Property Country() As String
        Get
            'Call method
            Dim l_sResult As String = String.Empty
            Try
                If OTStarted() = False Then
                    _LogActionOP(TL("Cannot use TradeplanObject, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                    Return ""
                End If
                Return moTradeplan.Country
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, l_sResult)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_sResult, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Same guard-and-read pattern, passing the plan's Exchange straight through.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("Exchange", "", "Tradeplan Object", , , , CProperty.enuLongsShorts.misc, _NAMESPACE)> _
    Public ReadOnly Property Exchange() As String
        Get
            'Call method
            Dim l_sResult As String = String.Empty
            Try
                If OTStarted() = False Then
                    _LogActionOP(TL("Cannot use TradeplanObject, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                    Return ""
                End If
                Return moTradeplan.Exchange
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, l_sResult)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_sResult, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Raw symbol type for internal callers; it carries no language attributes and no Try, so any
    ''' exception raised by the plan reaches the caller directly.
    ''' </summary>
    <CLSCompliant(False)> _
    Public ReadOnly Property _SymbolType() As enuSymbolType
        Get
            'Call method
            If OTStarted() = False Then
                _LogActionOP(TL("Cannot use TradeplanObject, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                ' Returned when OT is not started; CType does not check -1 against the
                ' enumeration's defined members, so the value passes through as is.
                Return CType(-1, enuSymbolType)
            End If
            Return moTradeplan.SymbolType
        End Get
    End Property
    <COTLanguageFunctions()> _
    <CProperty("Shares", "", "Tradeplan Object", , , , CProperty.enuLongsShorts.misc, _NAMESPACE)> _
    Public ReadOnly Property Shares() As Single
        Get
            'Call method
            Dim l_sResult As String = String.Empty
            Try
                If OTStarted() = False Then
                    _LogActionOP(TL("Cannot use TradeplanObject, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                    Return 0.0F
                End If
                ' Quantity is reported unsigned: an InitialQuantity of -200 yields 200, so
                ' direction has to be read from IsLong or IsShort instead.
                Return Math.Abs(moTradeplan.InitialQuantity)
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, l_sResult)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_sResult, False)
            End Try
        End Get
    End Property
    <COTLanguageFunctions()> _
    <CProperty("IsLong", "", "Tradeplan Object", , , , CProperty.enuLongsShorts.misc, _NAMESPACE)> _
    Public ReadOnly Property IsLong() As Boolean
        Get
            'Call method
            Dim l_sResult As String = String.Empty
            Try
                If OTStarted() = False Then
                    _LogActionOP(TL("Cannot use TradeplanObject, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                    ' Nothing converts to False for a Boolean, so before StartOT() both IsLong and
                    ' IsShort report False.
                    Return Nothing
                End If
                Return moTradeplan.IsLong
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, l_sResult)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_sResult, False)
            End Try
        End Get
    End Property
    <COTLanguageFunctions()> _
    <CProperty("IsShort", "", "Tradeplan Object", , , , CProperty.enuLongsShorts.misc, _NAMESPACE)> _
    Public ReadOnly Property IsShort() As Boolean
        Get
            'Call method
            Dim l_sResult As String = String.Empty
            Try
                If OTStarted() = False Then
                    _LogActionOP(TL("Cannot use TradeplanObject, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                    Return Nothing
                End If
                ' Derived purely as the negation of the plan's IsLong flag, so outside the
                ' not-started and exception paths exactly one of IsLong and IsShort is True.
                Return Not moTradeplan.IsLong
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, l_sResult)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_sResult, False)
            End Try

        End Get
    End Property
    ''' <summary>
    ''' Treats the plan as filled once its first step, index 0, is completed.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("Filled", "", "Tradeplan Object", , , , CProperty.enuLongsShorts.misc, _NAMESPACE)> _
    Public ReadOnly Property Filled() As Boolean
        Get
            Dim l_sResult As String = String.Empty
            'Call method
            Try
                If OTStarted() = False Then
                    _LogActionOP(TL("Cannot use TradeplanObject, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                    Return Nothing
                End If
                ' With an empty Steps array nothing is returned explicitly, so the getter yields
                ' False.
                If (moTradeplan.Steps.Length > 0) Then Return moTradeplan.Steps(0).Completed
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, l_sResult)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_sResult, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Whole-plan completion read from the plan itself, whereas Filled looks only at step 0.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("Completed", "", "Tradeplan Object", , , , CProperty.enuLongsShorts.misc, _NAMESPACE)> _
    Public ReadOnly Property Completed() As Boolean
        Get
            'Call method
            Dim l_sResult As String = String.Empty
            Try
                If OTStarted() = False Then
                    _LogActionOP(TL("Cannot use TradeplanObject, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                    Return Nothing
                End If
                Return moTradeplan.Completed
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, l_sResult)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_sResult, False)
            End Try
        End Get
    End Property
    <COTLanguageFunctions()> _
    <CProperty("StartDate", "", "Tradeplan Object", , , , CProperty.enuLongsShorts.misc, _NAMESPACE)> _
    Public ReadOnly Property StartDate() As DateTime
        Get
            'Call method
            Dim l_sResult As String = String.Empty
            Try
                If OTStarted() = False Then
                    _LogActionOP(TL("Cannot use TradeplanObject, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                    ' Fallback date returned before StartOT(). It differs from the exception path,
                    ' which returns DateTime's default of 1/1/0001.
                    Return #1/1/1970#
                End If
                Return moTradeplan.StartDate
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, l_sResult)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_sResult, False)
            End Try
        End Get
    End Property
    <COTLanguageFunctions()> _
    <CProperty("EntryDate", "", "Tradeplan Object", , , , CProperty.enuLongsShorts.misc, _NAMESPACE)> _
    Public ReadOnly Property EntryDate() As DateTime
        Get
            'Call method
            Dim l_sResult As String = String.Empty
            Try
                If OTStarted() = False Then
                    _LogActionOP(TL("Cannot use TradeplanObject, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                    Return #1/1/1970#
                End If
                ' Entry is taken as the completion time of the first step, the same step whose
                ' Completed flag drives Filled.
                Return moTradeplan.Steps(0).CompletedDate
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, l_sResult)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_sResult, False)
            End Try
        End Get
    End Property
    <COTLanguageFunctions()> _
    <CProperty("EntryPrice", "", "Tradeplan Object", , , , CProperty.enuLongsShorts.misc, _NAMESPACE)> _
    Public ReadOnly Property EntryPrice() As Single
        Get
            'Call method
            Dim l_sResult As String = String.Empty
            Try
                If OTStarted() = False Then
                    _LogActionOP(TL("Cannot use TradeplanObject, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                    Return 0.0F
                End If
                ' InitialOrderLevel is converted with CSng to fit the Single return type used by
                ' the other level properties.
                Return CSng(moTradeplan.InitialOrderLevel)
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, l_sResult)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_sResult, False)
            End Try
        End Get
    End Property

    <COTLanguageFunctions()> _
    <CProperty("Position", "", "Tradeplan Object", , , , CProperty.enuLongsShorts.misc, _NAMESPACE)> _
   Public ReadOnly Property Position() As PositionObject
        Get
            'Call method
            Dim l_sResult As String = String.Empty
            Try
                If OTStarted() = False Then
                    _LogActionOP(TL("Cannot use TradeplanObject, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                    Return Nothing
                End If
                ' Returns the PositionObject given to the constructor unchanged, which is Nothing
                ' if none was passed.
                Return moPosition
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, l_sResult)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_sResult, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Maps the script-facing Name onto the plan's TradePlanBase value, and unlike the guarded
    ''' getters it reads it even when OT has not been started.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("Name", "", "Tradeplan Object", , , , CProperty.enuLongsShorts.misc, _NAMESPACE)> _
    Public ReadOnly Property Name() As String
        Get
            Dim l_sResult As String = String.Empty
            'Call method
            Try
                Return moTradeplan.TradePlanBase
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, l_sResult)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_sResult, False)
            End Try
        End Get
    End Property
    <COTLanguageFunctions()> _
    <CProperty("NumConditions", "", "Tradeplan Object", , , , CProperty.enuLongsShorts.misc, _NAMESPACE)> _
    Public ReadOnly Property NumConditions() As Integer
        Get
            'Call method
            Dim l_sResult As String = String.Empty
            Try
                ' Counts the conditions of the step at CurrentStep, not step 0; CurrentStep is
                ' used directly as the index into Steps, and no OTStarted check precedes it.
                Return moTradeplan.Steps(moTradeplan.CurrentStep).NumConditions
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, l_sResult)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_sResult, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Stop level of one condition in the current broker snapshot. It returns the level only when
    ''' abConditionLossType marks the condition as a loss condition, and 0 otherwise.
    ''' </summary>
    <COTLanguageFunctions()> _
     <CProperty("CurrentStopLevel", "", "Tradeplan Object", , , , CProperty.enuLongsShorts.misc, _NAMESPACE)> _
    Public ReadOnly Property CurrentStopLevel(ByVal nCondition As Integer) As Single
        Get
            'Call method
            Dim l_sResult As String = String.Empty
            Try
                If OTStarted() = False Then
                    _LogActionOP(TL("Cannot use TradeplanObject, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                    Return 0.0F
                End If

                Dim l_oTradeplan As ITradePlan.TypeTradePlanState
                ' A new snapshot is requested on each read, so the result reflects the broker at
                ' the moment of the call rather than any copy held by this object.
                l_oTradeplan = Broker._TradeplanState(moTradeplan.Symbol, moTradeplan.Country, moTradeplan.Exchange, moTradeplan.SymbolType, moTradeplan.Periodicity, moTradeplan.Compression)
                'Check conditon number
                If (nCondition < 0 Or nCondition >= l_oTradeplan.afConditionLevels.Length) Then
                    ' Valid indexes run from 0 to afConditionLevels.Length - 1; with 3 levels the
                    ' message reads 0..2. Only afConditionLevels is bounds-checked, so the
                    ' parallel arrays indexed below must be at least as long.
                    _LogActionOP(TL("Invalid condition number. Use condition 0.." & CStr(l_oTradeplan.afConditionLevels.Length - 1) & "."), _CMisc.enuLogImportance.enuCritical)
                    Return 0.0F
                End If
                'Handle STOP loss levels
                If l_oTradeplan.abConditionLossType(nCondition) Then
                    ' Example: abConditionLossType(1) True and afConditionLevels(1) 42.5 gives
                    ' 42.5, while the same index asked of CurrentProfitLevel gives 0.
                    Return l_oTradeplan.afConditionLevels(nCondition)
                Else
                    Return 0.0F
                End If
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, l_sResult)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_sResult, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Mirror of CurrentStopLevel with the loss-type test inverted: only conditions whose
    ''' abConditionLossType is False report their level.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("CurrentProfitLevel", "", "Tradeplan Object", , , , CProperty.enuLongsShorts.misc, _NAMESPACE)> _
    Public ReadOnly Property CurrentProfitLevel(ByVal nCondition As Integer) As Single
        Get
            Dim l_sResult As String = String.Empty
            'Call method
            Try
                If OTStarted() = False Then
                    _LogActionOP(TL("Cannot use TradeplanObject, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                    Return 0.0F
                End If

                Dim l_oTradeplan As ITradePlan.TypeTradePlanState
                l_oTradeplan = Broker._TradeplanState(moTradeplan.Symbol, moTradeplan.Country, moTradeplan.Exchange, moTradeplan.SymbolType, moTradeplan.Periodicity, moTradeplan.Compression)
                'Check conditon number
                If (nCondition < 0 Or nCondition >= l_oTradeplan.afConditionLevels.Length) Then
                    _LogActionOP(TL("Invalid condition number. Use condition 0.." & CStr(l_oTradeplan.afConditionLevels.Length - 1) & "."), _CMisc.enuLogImportance.enuCritical)
                    Return 0.0F
                End If
                'Handle profit levels
                If Not l_oTradeplan.abConditionLossType(nCondition) Then
                    ' A 0 result is ambiguous. It may mean OT not started, an invalid index, a
                    ' loss condition, or a profit level that is itself 0.
                    Return l_oTradeplan.afConditionLevels(nCondition)
                Else
                    Return 0.0F
                End If
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, l_sResult)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_sResult, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Stop level the condition will move to next, drawn from the same snapshot; profit conditions
    ''' return 0.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("NextStopLevel", "", "Tradeplan Object", , , , CProperty.enuLongsShorts.misc, _NAMESPACE)> _
    Public ReadOnly Property NextStopLevel(ByVal nCondition As Integer) As Single
        Get
            'Call method
            Dim l_sResult As String = String.Empty
            Try
                If OTStarted() = False Then
                    _LogActionOP(TL("Cannot use TradeplanObject, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                    Return 0.0F
                End If

                Dim l_oTradeplan As ITradePlan.TypeTradePlanState
                l_oTradeplan = Broker._TradeplanState(moTradeplan.Symbol, moTradeplan.Country, moTradeplan.Exchange, moTradeplan.SymbolType, moTradeplan.Periodicity, moTradeplan.Compression)
                'Check conditon number
                If (nCondition < 0 Or nCondition >= l_oTradeplan.afConditionLevels.Length) Then
                    _LogActionOP(TL("Invalid condition number. Use condition 0.." & CStr(l_oTradeplan.afConditionLevels.Length - 1) & "."), _CMisc.enuLogImportance.enuCritical)
                    Return 0.0F
                End If
                'Handle STOP loss levels
                If l_oTradeplan.abConditionLossType(nCondition) Then
                    'Return nearest level 
                    If l_oTradeplan.afConditionNextLevels(nCondition) = 0.0F AndAlso Not l_oTradeplan.abConditionVirtual(nCondition) Then
                        ' Falls back to the current level only when no next level is set and the
                        ' condition is not virtual. Example: next 0, virtual False, current 98.0
                        ' gives 98.0; next 0 with virtual True gives 0; next 97.5 gives 97.5
                        ' whatever the virtual flag.
                        Return l_oTradeplan.afConditionLevels(nCondition)
                    Else
                        'Return next level if virtual condition
                        Return l_oTradeplan.afConditionNextLevels(nCondition)
                    End If
                Else
                    Return 0.0F
                End If
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, l_sResult)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_sResult, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Mirror of NextStopLevel for profit conditions: loss conditions return 0, and the same
    ''' next-or-current choice applies.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("NextProfitLevel", "", "Tradeplan Object", , , , CProperty.enuLongsShorts.misc, _NAMESPACE)> _
    Public ReadOnly Property NextProfitLevel(ByVal nCondition As Integer) As Single
        Get
            'Call method
            Dim l_sResult As String = String.Empty
            Try
                If OTStarted() = False Then
                    _LogActionOP(TL("Cannot use TradeplanObject, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                    Return 0.0F
                End If

                Dim l_oTradeplan As ITradePlan.TypeTradePlanState
                l_oTradeplan = Broker._TradeplanState(moTradeplan.Symbol, moTradeplan.Country, moTradeplan.Exchange, moTradeplan.SymbolType, moTradeplan.Periodicity, moTradeplan.Compression)
                'Check conditon number
                If (nCondition < 0 Or nCondition >= l_oTradeplan.afConditionLevels.Length) Then
                    _LogActionOP(TL("Invalid condition number. Use condition 0.." & CStr(l_oTradeplan.afConditionLevels.Length - 1) & "."), _CMisc.enuLogImportance.enuCritical)
                    Return 0.0F
                End If
                'Handle profit levels
                If Not l_oTradeplan.abConditionLossType(nCondition) Then
                    ' Same rule as NextStopLevel: a zero next level on a non-virtual condition
                    ' means the current level is reported instead.
                    If l_oTradeplan.afConditionNextLevels(nCondition) = 0.0F AndAlso Not l_oTradeplan.abConditionVirtual(nCondition) Then
                        Return l_oTradeplan.afConditionLevels(nCondition)
                    Else
                        Return l_oTradeplan.afConditionNextLevels(nCondition)
                    End If
                Else
                    Return 0.0F
                End If
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, l_sResult)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_sResult, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Abbreviation text for profit conditions only; loss conditions return an empty string, just
    ''' as an invalid index does. No Try surrounds this getter, so exceptions from
    ''' Broker._TradeplanState or the plan propagate to the caller.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("ConditionAbbrev", "", "Tradeplan Object", , , , CProperty.enuLongsShorts.misc, _NAMESPACE)> _
    Public ReadOnly Property ConditionAbbrev(ByVal nCondition As Integer) As String
        Get
            'Call method
            If OTStarted() = False Then
                _LogActionOP(TL("Cannot use TradeplanObject, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Return ""
            End If

            ' Same snapshot request and index check as the level properties, so the index range is
            ' governed by afConditionLevels, not asConditionAbbrev.
            Dim l_oTradeplan As ITradePlan.TypeTradePlanState
            l_oTradeplan = Broker._TradeplanState(moTradeplan.Symbol, moTradeplan.Country, moTradeplan.Exchange, moTradeplan.SymbolType, moTradeplan.Periodicity, moTradeplan.Compression)
            'Check conditon number
            If (nCondition < 0 Or nCondition >= l_oTradeplan.afConditionLevels.Length) Then
                _LogActionOP(TL("Invalid condition number. Use condition 0.." & CStr(l_oTradeplan.afConditionLevels.Length - 1) & "."), _CMisc.enuLogImportance.enuCritical)
                Return ""
            End If
            'Handle profit levels
            If Not l_oTradeplan.abConditionLossType(nCondition) Then
                Return l_oTradeplan.asConditionAbbrev(nCondition)
            Else
                Return ""
            End If
        End Get
    End Property


#End Region
#Region "Properties Friend"
#End Region
#Region "Methods Public"
    ''' <summary>
    ''' Builds a one-line, comma-separated summary by reading eight properties in turn. Each read
    ''' repeats its own OTStarted check, so before StartOT() this produces eight critical log calls
    ''' and a line of fallback values.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Function _Dump() As String
        Dim l_sResult As String = String.Empty
        'Call method
        Try
            Dim l_sDump As String

            ' The closing "" leaves the string ending in ", ". Booleans render as True or False,
            ' while Shares and StartDate use the current culture's default formatting, e.g. "XYZ,
            ' C, E, 100, True, False, False, <date>, ".
            l_sDump = Symbol & ", " & _
                      Country & ", " & _
                      Exchange & ", " & _
                      Shares & ", " & _
                      IsLong & ", " & _
                      Filled & ", " & _
                      Completed & ", " & _
                      StartDate & ", " & _
                      ""
            Return l_sDump
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, l_sResult)
            ' Reached only for exceptions raised while concatenating that the filter accepts; the
            ' function then returns Nothing instead of a partial summary.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_sResult, False)
        End Try
    End Function
#End Region
#Region "Methods Fried"
#End Region
#Region "Methods Private"
#End Region
End Class
