Option Strict Off
Option Explicit On

Imports IOrder = AlbeTix.IOrder
Imports IFulcrum = AlbeTix.IFulcrum

''' --summary>
''' This class implements a fulcrum object.  A fulcrum can be armed
''' either with a single price level or a pair of price levels which
''' form lower and upper bounds of the valid trading zone.  Primarily
''' implemented for the OrderTalk system - this class is a direct
''' implementation of the IFulcrum interface.  See IFulcrum for additional
''' information.
''' --/summary>
Friend Class CFulcrum
    Implements AlbeTix.IFulcrum, System.IComparable

    ''' <summary>
    ''' These fields are read and written only by the property accessors, CopyProperties and
    ''' CompareTo. A new instance starts with zero numbers, False flags, Nothing strings and
    ''' Date.MinValue dates. No setter validates or adjusts its value.
    ''' </summary>
    Private mnFulcrumID As Integer
    Private mnState As enuFulcrumState
    Private mnArmedCondition As enuFulcrumTradeCondition
    Private mnATRPeriods As Integer
    Private msSymbol As String
    Private msCountry As String
    Private msExchange As String
    Private mnSymbolType As AlbeTix.enuSymbolType
    Private mnPeriodicity As AlbeTix.enuPeriodicity
    Private mnCompression As Short
    Private msBroker As String
    Private msAccountName As String
    Private msTradePlan As String
    Private mfInitialQuantity As Single
    Private mnTradeCondition As enuFulcrumTradeCondition
    Private mnArmedRule As enuFulcrumArmedRule
    Private mnTradeRule As enuFulcrumTradeRule
    Private mbAlwaysActive As Boolean
    Private mbArmWithinZone As Boolean
    Private mnPeriodsActive As Integer
    Private mnPeriodsRemaining As Integer
    Private mbTradingCushionActive As Boolean
    Private mfTradingCushion As Single
    Private mnTradingCushionUnit As AlbeTix.IOrder.enuOffsetUnit
    Private mfTradingLowerCushionLevel As Single
    Private mfTradingUpperCushionLevel As Single
    Private mbFulcrumCushionActive As Boolean
    Private mfFulcrumCushion As Single
    Private mnFulcrumCushionUnit As AlbeTix.IOrder.enuOffsetUnit
    Private mfFulcrumLowerCushionLevel As Single
    Private mfFulcrumUpperCushionLevel As Single
    Private mfFulcrumLevel As Single
    Private mdDateActivated As Date
    Private mdDateExpired As Date
    Private mdDateLastAnalyzed As Date
    Private mdDate1 As Date
    Private mdDate2 As Date
    Private mfPrice1 As Single
    Private mfPrice2 As Single
    Private mnReActivateCount As Integer

    ''' <summary>
    ''' The result is 0 only when every field compared below matches. Fields are checked in a fixed
    ''' order and the first difference decides the result. The field list is the same as the one
    ''' CopyProperties writes, so a field added to the class has to be added to both methods.
    ''' Otherwise a copy or clone compares equal while differing in that field. Active is not
    ''' compared because it is derived from State.
    ''' </summary>
    Private Function IComparable_CompareTo(ByVal oObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim nCompare As Integer
        Dim oFulcrum As AlbeTix.IFulcrum

        ' A Nothing argument or one that is not an IFulcrum returns -1 instead of raising, so such
        ' a value never compares equal to a fulcrum. Any IFulcrum implementation is accepted, not
        ' only CFulcrum, and its values are read through the interface.
        If oObject Is Nothing Then Return -1
        If TypeOf oObject Is AlbeTix.IFulcrum = False Then Return -1

        ' This assigns an Object to an interface variable without an explicit cast, which Option
        ' Strict Off allows. The TypeOf test above ensures the conversion succeeds.
        oFulcrum = oObject

        ' Each comparison calls CompareTo on the argument's value and passes this instance's
        ' value, which reverses the usual sign. A positive result means the argument is greater.
        ' Sorting fulcrums with this comparison therefore puts higher FulcrumID values first. Keep
        ' every step below in the same direction, or the ordering stops being consistent.
        nCompare = oFulcrum.FulcrumID.CompareTo(mnFulcrumID)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.State.CompareTo(mnState)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.ArmedCondition.CompareTo(mnArmedCondition)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.ATRPeriods.CompareTo(mnATRPeriods)
        If nCompare <> 0 Then Return nCompare

        ' The argument's string properties are passed first to String.Compare here and in the
        ' Symbol, Country, Exchange, AccountName and TradePlan steps. String.Compare orders
        ' Nothing before any other string, so a Nothing string on either side does not raise.
        ' String comparisons use the current culture, not ordinal order.
        nCompare = String.Compare(oFulcrum.Broker, msBroker)
        If nCompare <> 0 Then Return nCompare

        nCompare = String.Compare(oFulcrum.Symbol, msSymbol)
        If nCompare <> 0 Then Return nCompare

        nCompare = String.Compare(oFulcrum.Country, msCountry)
        If nCompare <> 0 Then Return nCompare

        nCompare = String.Compare(oFulcrum.Exchange, msExchange)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.SymbolType.CompareTo(mnSymbolType)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.Periodicity.CompareTo(mnPeriodicity)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.Compression.CompareTo(mnCompression)
        If nCompare <> 0 Then Return nCompare

        nCompare = String.Compare(oFulcrum.AccountName, msAccountName)
        If nCompare <> 0 Then Return nCompare

        ' Boolean.CompareTo orders False before True.
        nCompare = oFulcrum.AlwaysActive.CompareTo(mbAlwaysActive)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.ArmWithinZone.CompareTo(mbArmWithinZone)
        If nCompare <> 0 Then Return nCompare

        ' DateTime comparisons use ticks only and ignore Kind. A local and a UTC value with the
        ' same ticks therefore compare equal.
        nCompare = oFulcrum.Date1.CompareTo(mdDate1)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.Date2.CompareTo(mdDate2)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.DateActivated.CompareTo(mdDateActivated)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.DateExpired.CompareTo(mdDateExpired)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.DateLastAnalyzed.CompareTo(mdDateLastAnalyzed)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.FulcrumCushionActive.CompareTo(mbFulcrumCushionActive)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.FulcrumCushion.CompareTo(mfFulcrumCushion)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.FulcrumCushionUnit.CompareTo(mnFulcrumCushionUnit)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.FulcrumUpperCushionLevel.CompareTo(mfFulcrumUpperCushionLevel)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.FulcrumLowerCushionLevel.CompareTo(mfFulcrumLowerCushionLevel)
        If nCompare <> 0 Then Return nCompare

        ' Single comparisons are exact. A level recomputed from the same inputs in a different
        ' order can differ in the last bit and make two fulcrums unequal. A Single keeps about
        ' seven significant digits, so 20.01 is stored as about 20.0100002. NaN compares equal to
        ' NaN and less than any number.
        nCompare = oFulcrum.FulcrumLevel.CompareTo(mfFulcrumLevel)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.PeriodsActive.CompareTo(mnPeriodsActive)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.PeriodsRemaining.CompareTo(mnPeriodsRemaining)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.Price1.CompareTo(mfPrice1)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.Price2.CompareTo(mfPrice2)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.InitialQuantity.CompareTo(mfInitialQuantity)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.TradeCondition.CompareTo(mnTradeCondition)
        If nCompare <> 0 Then Return nCompare

        nCompare = String.Compare(oFulcrum.TradePlan, msTradePlan)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.ArmedRule.CompareTo(mnArmedRule)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.TradeRule.CompareTo(mnTradeRule)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.TradingCushionActive.CompareTo(mbTradingCushionActive)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.TradingCushion.CompareTo(mfTradingCushion)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.TradingCushionUnit.CompareTo(mnTradingCushionUnit)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.TradingUpperCushionLevel.CompareTo(mfTradingUpperCushionLevel)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.TradingLowerCushionLevel.CompareTo(mfTradingLowerCushionLevel)
        If nCompare <> 0 Then Return nCompare

        nCompare = oFulcrum.ReActivateCount.CompareTo(mnReActivateCount)
        Return nCompare
    End Function

    ''' --summary>
    '''  Clones this object and returns the cloned object.
    ''' --/summary>
    Private Function IFulcrum_Clone() As AlbeTix.IFulcrum Implements AlbeTix.IFulcrum.Clone
        ' The clone is filled through the interface setters, so it holds exactly the fields
        ' CopyProperties writes. Strings are shared references, which is harmless because String
        ' is immutable. A clone of a fulcrum whose string fields are Nothing also has Nothing
        ' strings.
        Dim oFulcrum As AlbeTix.IFulcrum = New CFulcrum()
        IFulcrum_CopyProperties(oFulcrum)
        IFulcrum_Clone = oFulcrum
    End Function

    ''' --summary>
    '''  Copies the properties of this class to the passed in instance
    '''  of the IFulcrum interface.
    ''' --/summary>
    Private Sub IFulcrum_CopyProperties(ByVal oFulcrum As AlbeTix.IFulcrum) Implements AlbeTix.IFulcrum.CopyProperties
        ' A Nothing target is ignored and nothing is written. Every field is written, including
        ' the computed cushion levels, counters and dates, so a CFulcrum target ends up comparing
        ' equal to this one. For a CFulcrum target the order of
        ' assignments does not matter, because each setter only stores its value.
        If oFulcrum Is Nothing = False Then
            oFulcrum.FulcrumID = mnFulcrumID
            oFulcrum.State = mnState
            oFulcrum.ArmedCondition = mnArmedCondition
            oFulcrum.ATRPeriods = mnATRPeriods
            oFulcrum.Broker = msBroker
            oFulcrum.Symbol = msSymbol
            oFulcrum.Country = msCountry
            oFulcrum.Exchange = msExchange
            oFulcrum.SymbolType = mnSymbolType
            oFulcrum.Periodicity = mnPeriodicity
            oFulcrum.Compression = mnCompression
            oFulcrum.AccountName = msAccountName
            oFulcrum.AlwaysActive = mbAlwaysActive
            oFulcrum.ArmWithinZone = mbArmWithinZone
            oFulcrum.Date1 = mdDate1
            oFulcrum.Date2 = mdDate2
            oFulcrum.DateActivated = mdDateActivated
            oFulcrum.DateExpired = mdDateExpired
            oFulcrum.DateLastAnalyzed = mdDateLastAnalyzed
            oFulcrum.FulcrumCushionActive = mbFulcrumCushionActive
            oFulcrum.FulcrumCushion = mfFulcrumCushion
            oFulcrum.FulcrumCushionUnit = mnFulcrumCushionUnit
            oFulcrum.FulcrumUpperCushionLevel = mfFulcrumUpperCushionLevel
            oFulcrum.FulcrumLowerCushionLevel = mfFulcrumLowerCushionLevel
            oFulcrum.FulcrumLevel = mfFulcrumLevel
            oFulcrum.PeriodsActive = mnPeriodsActive
            oFulcrum.PeriodsRemaining = mnPeriodsRemaining
            oFulcrum.Price1 = mfPrice1
            oFulcrum.Price2 = mfPrice2
            oFulcrum.InitialQuantity = mfInitialQuantity
            oFulcrum.TradeCondition = mnTradeCondition
            oFulcrum.TradePlan = msTradePlan
            oFulcrum.ArmedRule = mnArmedRule
            oFulcrum.TradeRule = mnTradeRule
            oFulcrum.TradingCushionActive = mbTradingCushionActive
            oFulcrum.TradingCushion = mfTradingCushion
            oFulcrum.TradingCushionUnit = mnTradingCushionUnit
            oFulcrum.TradingUpperCushionLevel = mfTradingUpperCushionLevel
            oFulcrum.TradingLowerCushionLevel = mfTradingLowerCushionLevel
            oFulcrum.ReActivateCount = mnReActivateCount
        End If
    End Sub

    ''' --summary>
    '''  Returns or sets the ID for this fulcrum
    ''' --/summary>
    Private Property IFulcrum_FulcrumID() As Integer Implements AlbeTix.IFulcrum.FulcrumID
        Get
            IFulcrum_FulcrumID = mnFulcrumID
        End Get
        Set(ByVal Value As Integer)
            ' FulcrumID is the first field compared in CompareTo and decides the ordering whenever
            ' two IDs differ.
            mnFulcrumID = Value
        End Set
    End Property

    ''' --summary>
    '''  Returns or sets the state of the fulcrum.
    ''' --/summary>
    Private Property IFulcrum_State() As enuFulcrumState Implements AlbeTix.IFulcrum.State
        Get
            IFulcrum_State = mnState
        End Get
        Set(ByVal Value As enuFulcrumState)
            ' Only the value is stored. Active reads this field, so the state set here immediately
            ' decides what Active returns.
            mnState = Value
        End Set
    End Property

    ''' --summary>
    '''  Returns or sets the type of fulcrum.
    ''' --
    ''' Get FulcrumArmedCondition: Collar, LevelWithTradingCushion,
    '''     LevelWithFulcrumCushion, LevelWithTradingAndFulcrumCushion
    ''' Set FulcrumArmedCondition: Collar, LevelWithTradingCushion,
    '''     LevelWithFulcrumCushion, LevelWithTradingAndFulcrumCushion
    ''' --
    ''' --/summary>
    Private Property IFulcrum_ArmedCondition() As enuFulcrumTradeCondition Implements AlbeTix.IFulcrum.ArmedCondition
        Get
            IFulcrum_ArmedCondition = mnArmedCondition
        End Get
        Set(ByVal Value As enuFulcrumTradeCondition)
            ' ArmedCondition uses the same enum type as TradeCondition, so both accept the same
            ' set of values. Neither setter checks that the value is a defined member of the enum.
            mnArmedCondition = Value
        End Set
    End Property

    ''' --summary>
    '''  Sets the number of periods to use when computing an ATR-based Cushion
    '''  for trading or fulcrums.
    ''' --/summary>
    Public Property ATRPeriods() As Integer Implements AlbeTix.IFulcrum.ATRPeriods
        Get
            ' ATRPeriods and ArmWithinZone are declared Public, so they can be reached through a
            ' CFulcrum reference directly. Every other member is a private interface
            ' implementation, reachable only through IFulcrum.
            Return mnATRPeriods
        End Get
        Set(ByVal nATRPeriods As Integer)
            mnATRPeriods = nATRPeriods
        End Set
    End Property

    ''' --summary>
    '''  Returns or sets the name of the broker associated with this fulcrum object.
    ''' --/summary>
    Private Property IFulcrum_Broker() As String Implements AlbeTix.IFulcrum.Broker
        Get
            IFulcrum_Broker = msBroker
        End Get
        Set(ByVal Value As String)
            msBroker = Value
        End Set
    End Property

    ''' --summary>
    ''' Returns or sets the symbol name for which this fulcrum is defined
    ''' --/summary>
    Private Property IFulcrum_Symbol() As String Implements AlbeTix.IFulcrum.Symbol
        Get
            IFulcrum_Symbol = msSymbol
        End Get
        Set(ByVal Value As String)
            msSymbol = Value
        End Set
    End Property

    ''' --summary>
    ''' Returns or sets the country for which this fulcrum is defined
    ''' --/summary>
    Private Property IFulcrum_Country() As String Implements AlbeTix.IFulcrum.Country
        Get
            IFulcrum_Country = msCountry
        End Get
        Set(ByVal Value As String)
            ' A symbol without one (Nothing) is kept as the empty text that the fulcrum's table takes.
            msCountry = If(Value, "")
        End Set
    End Property

    ''' --summary>
    ''' Returns or sets the exchange for which this fulcrum is defined
    ''' --/summary>
    Private Property IFulcrum_Exchange() As String Implements AlbeTix.IFulcrum.Exchange
        Get
            IFulcrum_Exchange = msExchange
        End Get
        Set(ByVal Value As String)
            msExchange = If(Value, "")
        End Set
    End Property

    ''' --summary>
    '''  Returns or sets the symbol type for which this fulcrum is defined
    ''' --/summary>
    Private Property IFulcrum_SymbolType() As AlbeTix.enuSymbolType Implements AlbeTix.IFulcrum.SymbolType
        Get
            IFulcrum_SymbolType = mnSymbolType
        End Get
        Set(ByVal Value As AlbeTix.enuSymbolType)
            mnSymbolType = Value
        End Set
    End Property

    ''' --summary>
    '''  Returns or sets the period type for which this fulcrum is defined
    ''' --/summary>
    Private Property IFulcrum_Periodicity() As AlbeTix.enuPeriodicity Implements AlbeTix.IFulcrum.Periodicity
        Get
            IFulcrum_Periodicity = mnPeriodicity
        End Get
        Set(ByVal Value As AlbeTix.enuPeriodicity)
            mnPeriodicity = Value
        End Set
    End Property

    ''' --summary>
    '''  Returns or sets the period for which this fulcrum is defined
    ''' --/summary>
    Private Property IFulcrum_Compression() As Short Implements AlbeTix.IFulcrum.Compression
        Get
            IFulcrum_Compression = mnCompression
        End Get
        Set(ByVal Value As Short)
            ' Compression is a Short, so it holds values from -32,768 to 32,767.
            mnCompression = Value
        End Set
    End Property

    ''' --summary>
    '''  Returns or sets the account name associated withthis fulcrum object.
    ''' --/summary>
    Private Property IFulcrum_AccountName() As String Implements AlbeTix.IFulcrum.AccountName
        Get
            IFulcrum_AccountName = msAccountName
        End Get
        Set(ByVal Value As String)
            msAccountName = Value
        End Set
    End Property

    ''' --summary>
    ''' Returns or sets whether this fulcrum is always active.  When true, the
    '''  fulcrum trades the market based on the fulcrum price exclusively.
    '''
    '''  An active fulcrum is constantly refreshed when a call to the fulcrum
    '''  is made, extending the DateActivated member. This method can be used
    '''  to create or sustain a fulcrum on which to trade automatically indefinitely,
    '''  or as long as the supporting code continues to make calls to the ComputeFulcrum
    '''  method of the CFulcrumEngine
    ''' --/summary>
    Private Property IFulcrum_AlwaysActive() As Boolean Implements AlbeTix.IFulcrum.AlwaysActive
        Get
            IFulcrum_AlwaysActive = mbAlwaysActive
        End Get
        Set(ByVal Value As Boolean)
            ' Only the flag is stored here. Extending DateActivated is not done by this setter or
            ' by any accessor in this class.
            mbAlwaysActive = Value
        End Set
    End Property

    ''' --summary>
    '''  Gets the first date of the fulcrum.  For time based and attached
    '''  fulcrums, this is the date associated with the identifiable point
    '''  in time.  For speed based fulcrums, it is the first of the two
    '''  date values used to compute the speed.  For line based fulcrums, it
    '''  has the same value as the Date2 member.
    ''' --/summary>
    Private Property IFulcrum_Date1() As Date Implements AlbeTix.IFulcrum.Date1
        Get
            IFulcrum_Date1 = mdDate1
        End Get
        Set(ByVal Value As Date)
            mdDate1 = Value
        End Set
    End Property

    ''' --summary>
    '''  Gets the second date of the fulcrum.  For time based and attached
    '''  fulcrums, this is the date associated with the identifiable point
    '''  in time.  For speed based fulcrums, it is the second of the two
    '''  date values used to compute the speed.  For line based fulcrums, it
    '''  has the same value as the Date1 member.
    ''' --/summary>
    Private Property IFulcrum_Date2() As Date Implements AlbeTix.IFulcrum.Date2
        Get
            IFulcrum_Date2 = mdDate2
        End Get
        Set(ByVal Value As Date)
            mdDate2 = Value
        End Set
    End Property

    ''' --summary>
    '''  Gets or sets the date/time when the fulcrum was last activated or reactivated.
    ''' --/summary>
    Private Property IFulcrum_DateActivated() As Date Implements AlbeTix.IFulcrum.DateActivated
        Get
            IFulcrum_DateActivated = mdDateActivated
        End Get
        Set(ByVal Value As Date)
            ' Setting DateActivated does not change DateExpired, PeriodsActive or
            ' PeriodsRemaining.
            mdDateActivated = Value
        End Set
    End Property

    ''' --summary>
    '''  Gets or sets the date/time when the fulcrum expires.
    ''' --/summary>
    Private Property IFulcrum_DateExpired() As Date Implements AlbeTix.IFulcrum.DateExpired
        Get
            IFulcrum_DateExpired = mdDateExpired
        End Get
        Set(ByVal Value As Date)
            mdDateExpired = Value
        End Set
    End Property

    ''' --summary>
    '''  Gets or sets the last date/time when the ComputeFulcrum method was called uncovering
    '''  the current fulcrum price for this fulcrum.
    ''' --/summary>
    Private Property IFulcrum_DateLastAnalyzed() As Date Implements AlbeTix.IFulcrum.DateLastAnalyzed
        Get
            IFulcrum_DateLastAnalyzed = mdDateLastAnalyzed
        End Get
        Set(ByVal Value As Date)
            mdDateLastAnalyzed = Value
        End Set
    End Property

    ''' --summary>
    '''  Gets or sets whether the fulcrum cushion should be used as part of determining when
    '''  a fulcrum is to be armed. When true, the nFulcrumCushion and dFulcrumCushionUnit
    '''  members are used together to establish the initial fulcrum zone prior to arming the
    '''  fulcrum.  The trading zone will be centered around the fulcrum price extending either
    '''  upwards and/or downwards from the current fulcrum price by the fulcrum cushion
    '''  specified positive and negative respectively.  If the market trades within this final
    '''  zone or cushion, the fulcrum is considered armed.
    ''' --/summary>
    Private Property IFulcrum_FulcrumCushionActive() As Boolean Implements AlbeTix.IFulcrum.FulcrumCushionActive
        Get
            IFulcrum_FulcrumCushionActive = mbFulcrumCushionActive
        End Get
        Set(ByVal Value As Boolean)
            ' Only the flag is stored. The fulcrum cushion levels keep their values whether this
            ' is True or False.
            mbFulcrumCushionActive = Value
        End Set
    End Property

    ''' --summary>
    '''  Gets or sets the fulcrum cushion to apply above and below the fulcrum price as a means of
    '''  determining when the fulcrum is armed.  This cushion is computed by adding it above
    '''  and subtracting it below the fulcrum price establishing a zone.  When the market trades
    '''  in this zone, the fulcrum is armed.
    '''
    '''  This value is only used if the FulcrumCushionActive property is TRUE.  The
    '''  units with which this cushion is to be interpreted is given by the
    '''  FulcrumCushionUnit property.  If set to a negative value, the absolute value is
    '''  always used instead.
    ''' --/summary>
    Private Property IFulcrum_FulcrumCushion() As Single Implements AlbeTix.IFulcrum.FulcrumCushion
        Get
            IFulcrum_FulcrumCushion = mfFulcrumCushion
        End Get
        Set(ByVal Value As Single)
            ' The value is stored as given, sign included; no absolute value is taken in this
            ' class.
            mfFulcrumCushion = Value
        End Set
    End Property

    ''' --summary>
    '''  Gets or sets the units with which the fulcrum cushion is to be
    '''  interpreted.  See the FulcrumCushion property for additional information.
    ''' --/summary>
    Private Property IFulcrum_FulcrumCushionUnit() As AlbeTix.IOrder.enuOffsetUnit Implements AlbeTix.IFulcrum.FulcrumCushionUnit
        Get
            IFulcrum_FulcrumCushionUnit = mnFulcrumCushionUnit
        End Get
        Set(ByVal Value As AlbeTix.IOrder.enuOffsetUnit)
            ' Only the enum value is stored. The cushion amount and the unit live in separate
            ' fields, so changing one does not recompute the upper and lower cushion levels.
            mnFulcrumCushionUnit = Value
        End Set
    End Property

    ''' --summary>
    '''  Gets or sets the current cushion above the fulcrum.  This is based on
    '''  the FulcrumCushion and FulcrumCushionUnit and the current value of the
    '''  Fulcrum.  This price represents the topmost price in the zone to target
    '''  when attempting to arm the fulcrum - if it is above the fulcrum price.
    '''  Generally speaking the market would have to exceed this price for this
    '''  fulcrum to arm.
    ''' --/summary>
    Private Property IFulcrum_FulcrumUpperCushionLevel() As Single Implements AlbeTix.IFulcrum.FulcrumUpperCushionLevel
        Get
            IFulcrum_FulcrumUpperCushionLevel = mfFulcrumUpperCushionLevel
        End Get
        Set(ByVal Value As Single)
            ' This level is stored independently of FulcrumLevel and FulcrumCushion. Setting
            ' either of those does not update it.
            mfFulcrumUpperCushionLevel = Value
        End Set
    End Property

    ''' --summary>
    '''  Gets or sets the current cushion below the fulcrum.  This is based on
    '''  the FulcrumCushion and FulcrumCushionUnit and the current value of the
    '''  Fulcrum.  This price represents the bottomost price in the zone to target
    '''  when attempting to arm the fulcrum.
    '''
    ''' --/summary>
    Private Property IFulcrum_FulcrumLowerCushionLevel() As Single Implements AlbeTix.IFulcrum.FulcrumLowerCushionLevel
        Get
            IFulcrum_FulcrumLowerCushionLevel = mfFulcrumLowerCushionLevel
        End Get
        Set(ByVal Value As Single)
            ' This level is stored independently of FulcrumLevel and FulcrumCushion. Setting
            ' either of those does not update it.
            mfFulcrumLowerCushionLevel = Value
        End Set
    End Property

    ''' --summary>
    '''  Gets or sets the fulcrum price at which the indicator underlying the fulcrum
    '''  is at as of the last time ComputeFulcrums was called for the fulcrum.
    ''' --/summary>
    Private Property IFulcrum_FulcrumLevel() As Single Implements AlbeTix.IFulcrum.FulcrumLevel
        Get
            IFulcrum_FulcrumLevel = mfFulcrumLevel
        End Get
        Set(ByVal Value As Single)
            ' Setting the level here does not move any of the fulcrum or trading cushion levels
            ' stored in this object.
            mfFulcrumLevel = Value
        End Set
    End Property

    ''' --summary>
    '''  Gets or sets the total number of periods that the fulcrum is active.  This
    '''  is related to the DateActivated and DateDeactivated members which should
    '''  always be consistent with the nPeriodsActive member.
    ''' --/summary>
    Private Property IFulcrum_PeriodsActive() As Integer Implements AlbeTix.IFulcrum.PeriodsActive
        Get
            IFulcrum_PeriodsActive = mnPeriodsActive
        End Get
        Set(ByVal Value As Integer)
            ' PeriodsActive is stored on its own. Nothing in this class keeps it consistent with
            ' DateActivated or DateExpired.
            mnPeriodsActive = Value
        End Set
    End Property

    ''' --summary>
    '''  Gets or sets the total number of periods remaining until the fulcrum expires.
    ''' --/summary>
    Private Property IFulcrum_PeriodsRemaining() As Integer Implements AlbeTix.IFulcrum.PeriodsRemaining
        Get
            IFulcrum_PeriodsRemaining = mnPeriodsRemaining
        End Get
        Set(ByVal Value As Integer)
            ' PeriodsRemaining is stored on its own. Nothing in this class derives it from
            ' DateExpired or decrements it.
            mnPeriodsRemaining = Value
        End Set
    End Property

    ''' --summary>
    '''  This is the first of the two key price levels used to determine the
    '''  value of the fulcrum. This price level is the value of the underlying
    '''  indicator at the time in the past as determined by the value of Date1.
    ''' --/summary>
    Private Property IFulcrum_Price1() As Single Implements AlbeTix.IFulcrum.Price1
        Get
            IFulcrum_Price1 = mfPrice1
        End Get
        Set(ByVal Value As Single)
            mfPrice1 = Value
        End Set
    End Property

    ''' --summary>
    '''  This is the second of the two key price levels used to determine the
    '''  value of the fulcrum. This price level is the value of the underlying
    '''  indicator at the time in the past as determined by the value of Date2.
    ''' --/summary>
    Private Property IFulcrum_Price2() As Single Implements AlbeTix.IFulcrum.Price2
        Get
            IFulcrum_Price2 = mfPrice2
        End Get
        Set(ByVal Value As Single)
            mfPrice2 = Value
        End Set
    End Property
    ''' --summary>
    '''  Gets or sets the initial quantity to be ordered when this trade condition
    '''  comes into play - a quantity greater than 1 assumes the trade rule implies
    '''  more than one order is to be created.
    '''
    '''  See the nQuantity and nQuantityType parameters of the TradeRule member
    '''  for additional information related to this member.
    ''' --/summary>
    Private Property IFulcrum_InitialQuantity() As Single Implements AlbeTix.IFulcrum.InitialQuantity
        Get
            IFulcrum_InitialQuantity = mfInitialQuantity
        End Get
        Set(ByVal Value As Single)
            ' InitialQuantity is a Single, so fractional quantities are stored as given. Whole
            ' numbers above 16,777,216 cannot all be represented exactly.
            mfInitialQuantity = Value
        End Set
    End Property

    ''' --summary>
    '''  Set/gets the Fulcrum trade condition: Collar, LevelWithTradingCushion,
    '''  LevelWithFulcrumCushion, LevelWithTradingAndFulcrumCushion.
    ''' --/summary>
    Private Property IFulcrum_TradeCondition() As enuFulcrumTradeCondition Implements AlbeTix.IFulcrum.TradeCondition
        Get
            IFulcrum_TradeCondition = mnTradeCondition
        End Get
        Set(ByVal Value As enuFulcrumTradeCondition)
            mnTradeCondition = Value
        End Set
    End Property

    ''' --summary>
    '''  Gets or sets the name of the trade plan used to manage this fulcrum.  If this
    '''  fulcrum is to be managed by a trade plan, then the trade plan to use when trading
    '''  this fulcrum is specified as part of this fulcrum.  This is a simple reference to
    '''  the trade plan.  The trade plan logic is extracted from the saved trade plans
    '''  stored in the database or elsewhere and used within this fulcrum.
    ''' --/summary>
    Private Property IFulcrum_TradePlan() As String Implements AlbeTix.IFulcrum.TradePlan
        Get
            IFulcrum_TradePlan = msTradePlan
        End Get
        Set(ByVal Value As String)
            msTradePlan = Value
        End Set
    End Property

    ''' --summary>
    '''  Gets or sets whether the trading cushion should be used as part of
    '''  arming the fulcrum prior to trading on it. To avoid conflicting with the fulcrum
    '''  cushion, when true, the fulcrum is first made active but the upper and lower bounds
    '''  of the zone to trade are actually computed taking into account the NON-ZERO
    '''  trading cushion used to compute the zone.  If the trading cushion is negative,
    '''  its absolute value is used instead.
    '''
    '''  This is done by first computing the fulcrum cushion and the
    '''  initial fulcrum price which after establishing the initial armed
    '''  zone would be adjusted to reflect the placement of the zone center
    '''  based on a blend of the fulcrum and trading zones.  Once armed, the fulcrum
    '''  price is then set to the margin point within this final zone with respect
    '''  to which orders would be placed.  At this point, the fulcrum's level (FulcrumLevel)
    '''  would be reset to the margin point of the final zone and the trading cushion levels
    '''  computed based on this price.
    '''
    '''  The upper and lower bound of the final trading zone are given by the members
    '''  TradingUpperCushionLevel and TradingLowerCushionLevel respectively.
    ''' --/summary>
    Private Property IFulcrum_TradingCushionActive() As Boolean Implements AlbeTix.IFulcrum.TradingCushionActive
        Get
            IFulcrum_TradingCushionActive = mbTradingCushionActive
        End Get
        Set(ByVal Value As Boolean)
            ' Only the flag is stored. The trading cushion levels keep their values whether this
            ' is True or False.
            mbTradingCushionActive = Value
        End Set
    End Property

    ''' --summary>
    '''  Gets or sets the rule that determines how the fulcrum is to be armed.
    '''  As with the trading rule, a pair of values is used.  This pair consists
    '''  of both a value for nRule and nQuant.  nRule establishes the fulcrum trading
    '''  point of arming as being none (0), tick (1), or a given percentage of the tick
    '''  size.
    '''
    '''  nQuant sets the percentage of the tick (as a positive integer between 0 and 100)
    '''  or in expressing in ticks, the number of ticks above or below the base price at
    '''  which the fulcrum is to be armed.
    ''' --/summary>
    Private Property IFulcrum_ArmedRule() As enuFulcrumArmedRule Implements AlbeTix.IFulcrum.ArmedRule
        Get
            IFulcrum_ArmedRule = mnArmedRule
        End Get
        Set(ByVal Value As enuFulcrumArmedRule)
            ' The rule is stored as a single enum value. No quantity is kept alongside it in this
            ' class.
            mnArmedRule = Value
        End Set
    End Property

    ''' --summary>
    '''  When the trade plan condition is set to CollarTakeBothAtMarket, this specifies
    '''  rule that determines how orders are to be placed once the fulcrum is armed.
    '''
    '''  The rule primarily consists of a pair of key values.  The first value (nRule)
    '''  specifies on which side the trader does NOT want to trade with respect to the
    '''  fulcrum (bid or ask).  The second parameter (nQty) specifies the quantity
    '''  to use in placing the order consisting of given number of ticks above or
    '''  below the current price (when prices are above 20.01).
    '''
    '''  For prices of 20 or less, the second parameter nQty establishes quantities
    '''  that would be placed in maintaining the correct risk ratio relative to the
    '''  trade condition specified in nRule.  For example, consider the following case
    '''  where nQty = 10:
    '''
    '''  nRules               Result
    ''' -------+----------------------
    '''     ASK | Order a quantity of 11 at bid - 1 tick
    '''     BID | Order a quantity of 10 at ask + 1 tick
    ''' --/summary>
    Private Property IFulcrum_TradeRule() As enuFulcrumTradeRule Implements AlbeTix.IFulcrum.TradeRule
        Get
            IFulcrum_TradeRule = mnTradeRule
        End Get
        Set(ByVal Value As enuFulcrumTradeRule)
            ' The rule is stored as a single enum value. InitialQuantity is a separate field and
            ' is not changed here.
            mnTradeRule = Value
        End Set
    End Property

    ''' --summary>
    '''  Gets or sets the level at which the trading cushion is based.  This value is computed as
    '''  the trading cushion value evaluated in terms of the value of the fulcrum level.
    '''
    '''  This value should be added or subtracted positively to the fulcrum level to get the
    '''  final top-most trade point in the trading zone.
    ''' --/summary>
    Private Property IFulcrum_TradingCushion() As Single Implements AlbeTix.IFulcrum.TradingCushion
        Get
            IFulcrum_TradingCushion = mfTradingCushion
        End Get
        Set(ByVal Value As Single)
            ' The value is stored as given, sign included; no absolute value is taken in this
            ' class.
            mfTradingCushion = Value
        End Set
    End Property

    ''' --summary>
    '''  Gets or sets the unit of the trading cushion specified in TradingCushion. See the
    '''  TradingCushion member for how to interpret the value of the trading cushion.
    ''' --/summary>
    Private Property IFulcrum_TradingCushionUnit() As AlbeTix.IOrder.enuOffsetUnit Implements AlbeTix.IFulcrum.TradingCushionUnit
        Get
            IFulcrum_TradingCushionUnit = mnTradingCushionUnit
        End Get
        Set(ByVal Value As AlbeTix.IOrder.enuOffsetUnit)
            mnTradingCushionUnit = Value
        End Set
    End Property

    ''' --summary>
    '''  Gets or sets the upper level computed based on the trading cushion
    '''  and its unit as specified in the trade plan.  This value when not 0.0,
    '''  is the top-most price in the trading zone.
    ''' --/summary>
    Private Property IFulcrum_TradingUpperCushionLevel() As Single Implements AlbeTix.IFulcrum.TradingUpperCushionLevel
        Get
            IFulcrum_TradingUpperCushionLevel = mfTradingUpperCushionLevel
        End Get
        Set(ByVal Value As Single)
            ' A new instance holds 0.0 here, which the description above treats as no upper bound
            ' set.
            mfTradingUpperCushionLevel = Value
        End Set
    End Property

    ''' --summary>
    '''  Gets or sets the lower level computed based on trading cushion
    '''  and its unit as specified in the trade plan. This value when not 0.0,
    '''  is the bottom-most price in the trading zone.
    ''' --/summary>
    Private Property IFulcrum_TradingLowerCushionLevel() As Single Implements AlbeTix.IFulcrum.TradingLowerCushionLevel
        Get
            IFulcrum_TradingLowerCushionLevel = mfTradingLowerCushionLevel
        End Get
        Set(ByVal Value As Single)
            ' A new instance holds 0.0 here, which the description above treats as no lower bound
            ' set.
            mfTradingLowerCushionLevel = Value
        End Set
    End Property

    ''' --summary>
    '''  Gets or sets the number of times a fulcrum is re-activated in order to set it
    '''  to a new value and establish a new lifetime.  When a fulcrum is created, this is
    '''  1.  Each time the fulcrum is set to a new level and extended in duration, the
    '''  fulcrum re-activate count is incremented by one.
    ''' --/summary>
    Private Property IFulcrum_ReActivateCount() As Integer Implements AlbeTix.IFulcrum.ReActivateCount
        Get
            IFulcrum_ReActivateCount = mnReActivateCount
        End Get
        Set(ByVal Value As Integer)
            ' A new CFulcrum holds 0 here until a value is set. Nothing in this class increments
            ' the count.
            mnReActivateCount = Value
        End Set
    End Property

    ''' --summary>
    '''  Returns whether the fulcrum is active or not within the current period.
    '''
    '''  Note that even if the fulcrum period is active, it is not necessarily armed
    '''  or triggered, this just means that the fulcrum is within the current
    '''  active period.
    ''' --/summary>
    Private ReadOnly Property IFulcrum_Active() As Boolean Implements AlbeTix.IFulcrum.Active
        Get
            ' Active is computed from State on each read and is not stored. It is true only in the
            ' Armed and Pending states and false in every other state. Or evaluates both sides,
            ' which has no effect here because both sides are plain comparisons.
            Return (mnState = enuFulcrumState.Armed Or mnState = enuFulcrumState.Pending)
        End Get
    End Property

    ''' --summary>
    ''' Sets or gets whether the fulcrum price must be within the fulcrum cushion or
    ''' trading cushion or both (depending upon cushions are used) when the market is
    ''' below the arming level and moving up to the arming level or above the arming
    ''' level and moving down.
    '''
    ''' If true, the market must be below/above the arming level and within the zone
    ''' of established by the last fulcrum base price for the fulcrum to trade. If false,
    ''' the market can be anywhere behind the zone for the fulcrum to trade.
    ''' --/summary>
    Public Property ArmWithinZone() As Boolean Implements AlbeTix.IFulcrum.ArmWithinZone
        Get
            ArmWithinZone = mbArmWithinZone
        End Get
        Set(ByVal bArmWithinZone As Boolean)
            ' Only the flag is stored here. This property is Public as well as implementing
            ' IFulcrum.ArmWithinZone.
            mbArmWithinZone = bArmWithinZone
        End Set
    End Property
End Class
