Option Explicit On

Imports AlbeTix

''' <summary>
''' An order route and the route list of a client. The paper broker has one route, the default
''' one (COrderUtils.DefaultRoute), that takes the order types and times in force its fill engine
''' handles.
''' </summary>
Friend Class CRoute
    Implements IRoute

    ''' <summary>
    ''' Set only by the constructor and the Name setter. CRouteCollection keys each route by the
    ''' name passed to AddRoute, so renaming a route through IRoute.Name does not change the key it
    ''' is found under.
    ''' </summary>
    Private msName As String

    ''' <summary>
    ''' Every Allow flag and DefaultRoute start False. A route built here therefore refuses every
    ''' order type except limit, and every time in force, until its flags are set through IRoute.
    ''' </summary>
    Friend Sub New(ByVal sName As String)
        msName = sName
    End Sub

    ''' <summary>The paper broker's route: market, limit, stop, stop-limit, on open/close; Day, GTC and IOC.</summary>
    Friend Shared Function PaperRoute() As IRoute
        ' Typed as IRoute so the With block sets the flags through the interface members, which is
        ' the only way code outside the class can reach them as well.
        Dim oRoute As IRoute = New CRoute(OTBrokerageUtility2008.COrderUtils.DefaultRoute)
        ' Flags not set here stay False: AllowConditional, AllowDayNB, AllowDayPlus, AllowDisc,
        ' AllowDiscReserve, AllowPref, AllowReserve, AllowTrailingStop and AllowTTO. So
        ' IsAllowableOrderType refuses trailing stop, discretionary, reserve and conditional
        ' orders, and its Case Else refuses every remaining type. IsAllowableTIF refuses DayNB and
        ' DayPlus.
        With oRoute
            ' Marks this route as the one CRouteCollection.DefaultRoute returns ahead of the first
            ' route by name.
            .DefaultRoute = True
            .AllowMarket = True
            .AllowStop = True
            .AllowStopLimit = True
            .AllowMOC = True
            .AllowMOO = True
            .AllowLOC = True
            .AllowLOO = True
            .AllowDay = True
            .AllowGTC = True
            .AllowIOC = True
            ' AllowReplace, AllowTimeTriggered and AllowOptionsFutures are not read by the
            ' IsAllowable checks of this class; they are only handed back through IRoute.
            .AllowReplace = True
            .AllowTimeTriggered = True
            .AllowOptionsFutures = True
        End With
        Return oRoute
    End Function

    Private Property Name() As String Implements IRoute.Name
        Get
            Return msName
        End Get
        Set(ByVal value As String)
            msName = value
        End Set
    End Property

    ''' <summary>Limit orders are always allowed; the other kinds by their flags.</summary>
    Private Function IsAllowableOrderType(ByVal nOrderType As IOrder.enuOrderType) As Boolean Implements IRoute.IsAllowableOrderType
        ' Each order type maps to one flag, and the two trailing kinds and the two conditional
        ' kinds share one flag each. For example, enuStopTrail on the paper route returns
        ' mbAllowTrailingStop, which is False.
        Select Case nOrderType
            ' Limit orders bypass the flags, so no route built here can refuse them.
            Case IOrder.enuOrderType.enuLimit : Return True
            Case IOrder.enuOrderType.enuMarket : Return mbAllowMarket
            Case IOrder.enuOrderType.enuStopMarket : Return mbAllowStop
            Case IOrder.enuOrderType.enuStopLimit : Return mbAllowStopLimit
            Case IOrder.enuOrderType.enuMarketClose : Return mbAllowMOC
            Case IOrder.enuOrderType.enuMarketOpen : Return mbAllowMOO
            Case IOrder.enuOrderType.enuLimitClose : Return mbAllowLOC
            Case IOrder.enuOrderType.enuLimitOpen : Return mbAllowLOO
            Case IOrder.enuOrderType.enuTrailingStop, IOrder.enuOrderType.enuStopTrail : Return mbAllowTrailingStop
            Case IOrder.enuOrderType.enuDiscretionary : Return mbAllowDisc
            Case IOrder.enuOrderType.enuReserve : Return mbAllowReserve
            Case IOrder.enuOrderType.enuReserveDisc : Return mbAllowDiscReserve
            Case IOrder.enuOrderType.enuCondOrdLimit, IOrder.enuOrderType.enuCondOrdMarket : Return mbAllowConditional
            ' Any type not listed above passes only when AllowTTO is True and
            ' COrderUtils.IsTTOOrder also accepts it. AndAlso skips the IsTTOOrder call whenever
            ' the flag is False.
            Case Else : Return mbAllowTTO AndAlso OTBrokerageUtility2008.COrderUtils.IsTTOOrder(nOrderType)
        End Select
    End Function

    Private Function IsAllowableTIF(ByVal nTimeInForce As IOrder.enuTimeInForce) As Boolean Implements IRoute.IsAllowableTIF
        ' Only the five listed times in force can pass, each by its own flag.
        Select Case nTimeInForce
            Case IOrder.enuTimeInForce.enuDay : Return mbAllowDay
            Case IOrder.enuTimeInForce.enuDayNB : Return mbAllowDayNB
            Case IOrder.enuTimeInForce.enuDayPlus : Return mbAllowDayPlus
            Case IOrder.enuTimeInForce.enuGTC : Return mbAllowGTC
            Case IOrder.enuTimeInForce.enuIOC : Return mbAllowIOC
            ' Any other time in force is refused whatever the flags.
            Case Else : Return False
        End Select
    End Function

    ''' <summary>Every volume type is taken.</summary>
    Private Function IsAllowableVolumeType(ByVal nVolumeType As IOrder.enuVolumeType) As Boolean Implements IRoute.IsAllowableVolumeType
        ' No flag is consulted, so every route accepts every volume type.
        Return True
    End Function

    ''' <summary>
    ''' Each Allow field below backs the IRoute property after it and defaults to False. The
    ''' properties only store and return the value, with no checks.
    ''' </summary>
    Private mbAllowConditional As Boolean
    Private Property AllowConditional() As Boolean Implements IRoute.AllowConditional
        Get
            Return mbAllowConditional
        End Get
        Set(ByVal value As Boolean)
            mbAllowConditional = value
        End Set
    End Property
    Private mbAllowDay As Boolean
    Private Property AllowDay() As Boolean Implements IRoute.AllowDay
        Get
            Return mbAllowDay
        End Get
        Set(ByVal value As Boolean)
            mbAllowDay = value
        End Set
    End Property
    Private mbAllowDayNB As Boolean
    Private Property AllowDayNB() As Boolean Implements IRoute.AllowDayNB
        Get
            Return mbAllowDayNB
        End Get
        Set(ByVal value As Boolean)
            mbAllowDayNB = value
        End Set
    End Property
    Private mbAllowDayPlus As Boolean
    Private Property AllowDayPlus() As Boolean Implements IRoute.AllowDayPlus
        Get
            Return mbAllowDayPlus
        End Get
        Set(ByVal value As Boolean)
            mbAllowDayPlus = value
        End Set
    End Property
    Private mbAllowDisc As Boolean
    Private Property AllowDisc() As Boolean Implements IRoute.AllowDisc
        Get
            Return mbAllowDisc
        End Get
        Set(ByVal value As Boolean)
            mbAllowDisc = value
        End Set
    End Property
    Private mbAllowDiscReserve As Boolean
    Private Property AllowDiscReserve() As Boolean Implements IRoute.AllowDiscReserve
        Get
            Return mbAllowDiscReserve
        End Get
        Set(ByVal value As Boolean)
            mbAllowDiscReserve = value
        End Set
    End Property
    Private mbAllowGTC As Boolean
    Private Property AllowGTC() As Boolean Implements IRoute.AllowGTC
        Get
            Return mbAllowGTC
        End Get
        Set(ByVal value As Boolean)
            mbAllowGTC = value
        End Set
    End Property
    Private mbAllowIOC As Boolean
    Private Property AllowIOC() As Boolean Implements IRoute.AllowIOC
        Get
            Return mbAllowIOC
        End Get
        Set(ByVal value As Boolean)
            mbAllowIOC = value
        End Set
    End Property
    Private mbAllowLOC As Boolean
    Private Property AllowLOC() As Boolean Implements IRoute.AllowLOC
        Get
            Return mbAllowLOC
        End Get
        Set(ByVal value As Boolean)
            mbAllowLOC = value
        End Set
    End Property
    Private mbAllowLOO As Boolean
    Private Property AllowLOO() As Boolean Implements IRoute.AllowLOO
        Get
            Return mbAllowLOO
        End Get
        Set(ByVal value As Boolean)
            mbAllowLOO = value
        End Set
    End Property
    Private mbAllowMarket As Boolean
    Private Property AllowMarket() As Boolean Implements IRoute.AllowMarket
        Get
            Return mbAllowMarket
        End Get
        Set(ByVal value As Boolean)
            mbAllowMarket = value
        End Set
    End Property
    Private mbAllowMOC As Boolean
    Private Property AllowMOC() As Boolean Implements IRoute.AllowMOC
        Get
            Return mbAllowMOC
        End Get
        Set(ByVal value As Boolean)
            mbAllowMOC = value
        End Set
    End Property
    Private mbAllowMOO As Boolean
    Private Property AllowMOO() As Boolean Implements IRoute.AllowMOO
        Get
            Return mbAllowMOO
        End Get
        Set(ByVal value As Boolean)
            mbAllowMOO = value
        End Set
    End Property
    Private mbAllowOptionsFutures As Boolean
    Private Property AllowOptionsFutures() As Boolean Implements IRoute.AllowOptionsFutures
        Get
            Return mbAllowOptionsFutures
        End Get
        Set(ByVal value As Boolean)
            mbAllowOptionsFutures = value
        End Set
    End Property
    Private mbAllowPref As Boolean
    Private Property AllowPref() As Boolean Implements IRoute.AllowPref
        Get
            Return mbAllowPref
        End Get
        Set(ByVal value As Boolean)
            mbAllowPref = value
        End Set
    End Property
    Private mbAllowReplace As Boolean
    Private Property AllowReplace() As Boolean Implements IRoute.AllowReplace
        Get
            Return mbAllowReplace
        End Get
        Set(ByVal value As Boolean)
            mbAllowReplace = value
        End Set
    End Property
    Private mbAllowReserve As Boolean
    Private Property AllowReserve() As Boolean Implements IRoute.AllowReserve
        Get
            Return mbAllowReserve
        End Get
        Set(ByVal value As Boolean)
            mbAllowReserve = value
        End Set
    End Property
    Private mbAllowStop As Boolean
    Private Property AllowStop() As Boolean Implements IRoute.AllowStop
        Get
            Return mbAllowStop
        End Get
        Set(ByVal value As Boolean)
            mbAllowStop = value
        End Set
    End Property
    Private mbAllowStopLimit As Boolean
    Private Property AllowStopLimit() As Boolean Implements IRoute.AllowStopLimit
        Get
            Return mbAllowStopLimit
        End Get
        Set(ByVal value As Boolean)
            mbAllowStopLimit = value
        End Set
    End Property
    Private mbAllowTimeTriggered As Boolean
    Private Property AllowTimeTriggered() As Boolean Implements IRoute.AllowTimeTriggered
        Get
            Return mbAllowTimeTriggered
        End Get
        Set(ByVal value As Boolean)
            mbAllowTimeTriggered = value
        End Set
    End Property
    Private mbAllowTrailingStop As Boolean
    Private Property AllowTrailingStop() As Boolean Implements IRoute.AllowTrailingStop
        Get
            Return mbAllowTrailingStop
        End Get
        Set(ByVal value As Boolean)
            mbAllowTrailingStop = value
        End Set
    End Property
    Private mbAllowTTO As Boolean
    Private Property AllowTTO() As Boolean Implements IRoute.AllowTTO
        Get
            Return mbAllowTTO
        End Get
        Set(ByVal value As Boolean)
            mbAllowTTO = value
        End Set
    End Property
    ''' <summary>
    ''' Read by CRouteCollection.DefaultRoute. More than one route may carry it, and then the first
    ''' one in key order wins.
    ''' </summary>
    Private mbDefaultRoute As Boolean
    Private Property DefaultRoute() As Boolean Implements IRoute.DefaultRoute
        Get
            Return mbDefaultRoute
        End Get
        Set(ByVal value As Boolean)
            mbDefaultRoute = value
        End Set
    End Property

End Class

''' <summary>
''' Holds routes keyed by name, sorted and compared ordinally without regard to case. So "Paper" and
''' "PAPER" are one key, and the route order is the ordinal order of the keys.
''' </summary>
Friend Class CRouteCollection
    Implements IRouteCollection

    ''' <summary>
    ''' A non-generic SortedList, so values come back as Object and are cast to IRoute when read.
    ''' </summary>
    Private ReadOnly mcolRoutes As New SortedList(StringComparer.OrdinalIgnoreCase)

    Private Sub ClearRoutes() Implements IRouteCollection.ClearRoutes
        mcolRoutes.Clear()
    End Sub
    Private Sub RemoveRoute(ByVal sRouteName As String) Implements IRouteCollection.RemoveRoute
        ' SortedList.Remove does nothing when the name is absent, so removing an unknown route is
        ' simply ignored.
        mcolRoutes.Remove(sRouteName)
    End Sub
    Private Function ContainsRoute(ByVal sRouteName As String) As Boolean Implements IRouteCollection.ContainsRoute
        Return mcolRoutes.ContainsKey(sRouteName)
    End Function
    ''' <summary>
    ''' A name already present keeps its first route, and the new one is dropped without notice. The
    ''' Route setter is the way to replace a route.
    ''' </summary>
    Friend Sub AddRoute(ByVal sRouteName As String, ByVal oRoute As IRoute) Implements IRouteCollection.AddRoute
        If Not mcolRoutes.ContainsKey(sRouteName) Then mcolRoutes.Add(sRouteName, oRoute)
    End Sub
    Private Property Route(ByVal sRouteName As String) As IRoute Implements IRouteCollection.Route
        Get
            ' The non-generic SortedList indexer returns Nothing for a name that is not present,
            ' so callers get Nothing rather than an error.
            Return CType(mcolRoutes(sRouteName), IRoute)
        End Get
        Set(ByVal value As IRoute)
            ' Adds the name when it is absent and replaces the stored route when it is present,
            ' unlike AddRoute.
            mcolRoutes(sRouteName) = value
        End Set
    End Property
    ''' <summary>The route marked default, else the first one.</summary>
    Friend ReadOnly Property DefaultRoute() As IRoute Implements IRouteCollection.DefaultRoute
        Get
            ' Walks the routes in key order. With routes "B" and "a" both marked default, "a" is
            ' returned.
            For Each oRoute As IRoute In mcolRoutes.Values
                If oRoute.DefaultRoute Then Return oRoute
            Next
            ' With no route marked default, the route under the first key is returned; with an
            ' empty list the result is Nothing.
            If mcolRoutes.Count > 0 Then Return CType(mcolRoutes.GetByIndex(0), IRoute)
            Return Nothing
        End Get
    End Property
    Private ReadOnly Property Routes() As IRoute() Implements IRouteCollection.Routes
        Get
            ' With Count 0 the upper bound is -1, which gives an empty array rather than Nothing.
            Dim aoRoutes(mcolRoutes.Count - 1) As IRoute
            ' The array is new on each call, so changing it does not change the collection, though
            ' it holds references to the same route objects.
            mcolRoutes.Values.CopyTo(aoRoutes, 0)
            Return aoRoutes
        End Get
    End Property
    Private ReadOnly Property NumRoutes() As Integer Implements IRouteCollection.NumRoutes
        Get
            Return mcolRoutes.Count
        End Get
    End Property
End Class
