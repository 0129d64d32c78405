' Holds what a broker supports: a set of accounts with their balance figures, and a set of order
' types, each with its allowed actions, routes, time-in-force values and a time-trigger flag, plus
' a few global settings. Account data lives in one name list and five SortedLists keyed by account
' name. Order-type data lives in five SortedLists keyed by the order type. Each add or remove
' touches every list of its group in the same call, so the lists keep identical keys. Callers
' register entries with the Add methods, then query them by key or by index. Every lookup by key
' checks membership first, so an unknown key yields False or leaves the ByRef outputs unchanged
' instead of throwing.
Option Strict On
Option Explicit On

Imports AlbeTix

Public Class COrderSupport
    Implements IOrderSupport

    ''' <summary>
    ''' Account names in insertion order. This list, not the SortedLists, sets the index used by
    ''' GetAccountName and GetAccountSupportByIndex, and it is the membership test for every account
    ''' lookup.
    ''' </summary>
    Private mcolAccounts As New Specialized.StringCollection
    ''' <summary>
    ''' The five account SortedLists are parallel, keyed by account name, each holding a boxed
    ''' Double. They always hold the same keys as mcolAccounts because only the add and remove
    ''' methods change them.
    ''' </summary>
    Private mcolMargin As New SortedList
    Private mcolEquity As New SortedList
    Private mcolBuyingPower As New SortedList
    Private mcolAllocation As New SortedList
    Private mcolStartingBalance As New SortedList

    ''' <summary>
    ''' Maps each order type to itself, so GetByIndex returns the type. The four SortedLists after
    ''' it share its keys, and all five stay ordered by the enum's numeric value, so index i names
    ''' the same type in each.
    ''' </summary>
    Private mcolOrderTypes As New SortedList
    Private mcolOrderActions As New SortedList
    Private mcolOrderRoutes As New SortedList
    Private mcolOrderTIFs As New SortedList
    Private mcolOrderTimeTrigger As New SortedList
    Private msDefaultRoute As String
    Private mbAllorNone As Boolean
    Private mbPaperBased As Boolean
    Private mfMaxLeverage As Single

    ''' <summary>
    ''' A name already present is ignored, so the first call's figures stay and cannot be updated
    ''' through this method. The Contains check also keeps SortedList.Add from throwing on a
    ''' duplicate key.
    ''' </summary>
    Private Sub IOrderSupport_AddAccountSupport(ByVal sAccountName As String, ByVal dMargin As Double, ByVal dCurrentEquity As Double, ByVal dCurrentBuyingPower As Double, ByVal dStartingBalance As Double, ByVal dAllocated As Double) Implements IOrderSupport.AddAccountSupport
        If mcolAccounts.Contains(sAccountName) = False Then
            mcolAccounts.Add(sAccountName)
            mcolMargin.Add(sAccountName, dMargin)
            mcolEquity.Add(sAccountName, dCurrentEquity)
            mcolBuyingPower.Add(sAccountName, dCurrentBuyingPower)
            mcolStartingBalance.Add(sAccountName, dStartingBalance)
            mcolAllocation.Add(sAccountName, dAllocated)
        End If

    End Sub

    ''' <summary>
    ''' Removing an unknown name is a no-op for both StringCollection and SortedList, so no
    ''' membership check is needed.
    ''' </summary>
    Private Sub IOrderSupport_RemoveAccountSupport(ByVal sAccountName As String) Implements IOrderSupport.RemoveAccountSupport
        mcolAccounts.Remove(sAccountName)
        mcolMargin.Remove(sAccountName)
        mcolEquity.Remove(sAccountName)
        mcolBuyingPower.Remove(sAccountName)
        mcolStartingBalance.Remove(sAccountName)
        mcolAllocation.Remove(sAccountName)
    End Sub

    Private Function IOrderSupport_GetAccountName(ByVal nIndex As Integer) As String Implements IOrderSupport.GetAccountName
        ' Indexes follow insertion order. Unlike the ByIndex methods, this one has no range check,
        ' so an index outside 0 to Count-1 throws.
        Return CStr(mcolAccounts(nIndex))
    End Function

    Private Function IOrderSupport_GetAccountNames(ByRef asAccountNames() As String) As Integer Implements IOrderSupport.GetAccountNames
        ' With no accounts, the array is left as passed and the function returns 0, the Integer
        ' default.
        If mcolAccounts.Count > 0 Then
            ' The array is sized to the exact count so CopyTo fills it with no spare slots; three
            ' accounts give indexes 0 to 2.
            ReDim asAccountNames(mcolAccounts.Count - 1)
            mcolAccounts.CopyTo(asAccountNames, 0)
            Return mcolAccounts.Count
        End If
    End Function

    Private Sub IOrderSupport_GetAccountSupport(ByVal sAccountName As String, ByRef dMargin As Double, ByRef dCurrentEquity As Double, ByRef dCurrentBuyingPower As Double, ByRef dStartingBalance As Double, ByRef dAllocated As Double) Implements IOrderSupport.GetAccountSupport
        ' An unknown name leaves all five ByRef values as the caller had them.
        If mcolAccounts.Contains(sAccountName) Then
            dMargin = CDbl(mcolMargin(sAccountName))
            dCurrentEquity = CDbl(mcolEquity(sAccountName))
            dCurrentBuyingPower = CDbl(mcolBuyingPower(sAccountName))
            dStartingBalance = CDbl(mcolStartingBalance(sAccountName))
            dAllocated = CDbl(mcolAllocation(sAccountName))
        End If
    End Sub

    Private Sub IOrderSupport_GetAccountSupportByIndex(ByVal nIndex As Integer, ByRef dMargin As Double, ByRef dCurrentEquity As Double, ByRef dCurrentBuyingPower As Double, ByRef dStartingBalance As Double, ByRef dAllocated As Double) Implements IOrderSupport.GetAccountSupportByIndex
        Dim sAccount As String
        ' For an index past the end, the outputs are left unchanged. A valid index is turned into
        ' a name first because the balance lists are sorted by name, not by insertion order. With
        ' accounts added as B then A, index 0 is B, while mcolMargin.GetByIndex(0) would give A's
        ' margin.
        If mcolAccounts.Count - 1 >= nIndex Then
            sAccount = CStr(mcolAccounts(nIndex))
            dMargin = CDbl(mcolMargin(sAccount))
            dCurrentEquity = CDbl(mcolEquity(sAccount))
            dCurrentBuyingPower = CDbl(mcolBuyingPower(sAccount))
            dStartingBalance = CDbl(mcolStartingBalance(sAccount))
            dAllocated = CDbl(mcolAllocation(sAccount))
        End If
    End Sub

    Private Function IOrderSupport_IsAccountSupported(ByVal sAccountName As String) As Boolean Implements IOrderSupport.IsAccountSupported
        Return mcolAccounts.Contains(sAccountName)
    End Function

    Private Sub IOrderSupport_AddOrderTypeSupport(ByVal nOrderType As IOrder.enuOrderType, ByVal anOrderActions() As IOrder.enuOrderAction, ByVal asOrderRoutes() As String, ByVal anOrderTIFs() As IOrder.enuTimeInForce, ByVal bAllowTimeTrigger As Boolean) Implements IOrderSupport.AddOrderTypeSupport
        ' A type already registered is ignored, so the first registration's arrays and flag stay.
        ' The arrays are stored as passed, not copied, so later changes to the caller's arrays
        ' show up in the lookups.
        If mcolOrderTypes.Contains(nOrderType) = False Then
            mcolOrderTypes.Add(nOrderType, nOrderType)
            mcolOrderActions.Add(nOrderType, anOrderActions)
            mcolOrderRoutes.Add(nOrderType, asOrderRoutes)
            mcolOrderTIFs.Add(nOrderType, anOrderTIFs)
            mcolOrderTimeTrigger.Add(nOrderType, bAllowTimeTrigger)
        End If
    End Sub

    ''' <summary>
    ''' Removing an unregistered type is a no-op on every list.
    ''' </summary>
    Private Sub IOrderSupport_RemoveOrderTypeSupport(ByVal nOrderType As IOrder.enuOrderType) Implements IOrderSupport.RemoveOrderTypeSupport
        mcolOrderTypes.Remove(nOrderType)
        mcolOrderActions.Remove(nOrderType)
        mcolOrderRoutes.Remove(nOrderType)
        mcolOrderTIFs.Remove(nOrderType)
        mcolOrderTimeTrigger.Remove(nOrderType)
    End Sub

    Private Function IOrderSupport_IsOrderTypeSupported(ByVal nOrderType As IOrder.enuOrderType) As Boolean Implements IOrderSupport.IsOrderTypeSupported
        Return mcolOrderTypes.Contains(nOrderType)
    End Function

    Private Function IOrderSupport_IsOrderActionSupported(ByVal nOrderType As IOrder.enuOrderType, ByVal nOrderAction As IOrder.enuOrderAction) As Boolean Implements IOrderSupport.IsOrderActionSupported
        Dim anOrderActions() As IOrder.enuOrderAction

        ' An unregistered type falls through and returns False. Otherwise a linear search of the
        ' stored action array decides.
        If mcolOrderTypes.Contains(nOrderType) Then
            anOrderActions = CType(mcolOrderActions.Item(nOrderType), IOrder.enuOrderAction())
            Return Array.IndexOf(anOrderActions, nOrderAction) >= 0
        End If
    End Function
    Private Function IOrderSupport_IsOrderRouteSupported(ByVal nOrderType As IOrder.enuOrderType, ByVal sOrderRoute As String) As Boolean Implements IOrderSupport.IsOrderRouteSupported
        Dim asOrderRoutes() As String

        If mcolOrderTypes.Contains(nOrderType) Then
            asOrderRoutes = CType(mcolOrderRoutes.Item(nOrderType), String())
            ' Matching uses ordinary string equality, so a route differing only in case is not
            ' found.
            Return Array.IndexOf(asOrderRoutes, sOrderRoute) >= 0
        End If
    End Function

    Private Function IOrderSupport_IsOrderTIFSupported(ByVal nOrderType As IOrder.enuOrderType, ByVal nOrderTIF As IOrder.enuTimeInForce) As Boolean Implements IOrderSupport.IsOrderTIFSupported
        Dim anOrderTIFs() As IOrder.enuTimeInForce

        If mcolOrderTypes.Contains(nOrderType) Then
            anOrderTIFs = CType(mcolOrderTIFs.Item(nOrderType), IOrder.enuTimeInForce())
            Return Array.IndexOf(anOrderTIFs, nOrderTIF) >= 0
        End If
    End Function

    Private Function IOrderSupport_IsTimeTriggerSupported(ByVal nOrderType As IOrder.enuOrderType) As Boolean Implements IOrderSupport.IsTimeTriggerSupported
        ' An unregistered type returns False, the same as a registered type whose flag is off.
        If mcolOrderTypes.Contains(nOrderType) Then
            Return CBool(mcolOrderTimeTrigger.Item(nOrderType))
        End If
    End Function

    Private Function IOrderSupport_GetOrderType(ByVal nIndex As Integer) As IOrder.enuOrderType Implements IOrderSupport.GetOrderType
        ' An index past the end returns the enum's zero value, which looks the same as a
        ' registered type whose value is 0.
        If mcolOrderTypes.Count - 1 >= nIndex Then
            Return CType(mcolOrderTypes.GetByIndex(nIndex), IOrder.enuOrderType)
        End If
    End Function

    Private Function IOrderSupport_GetOrderTypes(ByRef anOrderTypes() As IOrder.enuOrderType) As Integer Implements IOrderSupport.GetOrderTypes
        Dim i As Integer

        ' With no types, the array is left as passed and 0 is returned.
        If mcolOrderTypes.Count > 0 Then
            ' The array grows one slot per pass with ReDim Preserve. The result is in ascending
            ' enum value: types with values 3 and 1, added in that order, come back as 1, 3.
            For i = 0 To mcolOrderTypes.Count - 1
                ReDim Preserve anOrderTypes(i)
                anOrderTypes(i) = CType(mcolOrderTypes.GetByIndex(i), IOrder.enuOrderType)
            Next i
            Return mcolOrderTypes.Count
        End If
    End Function

    Private Sub IOrderSupport_GetOrderTypeSupport(ByVal nOrderType As IOrder.enuOrderType, ByRef anOrderActions() As IOrder.enuOrderAction, ByRef asOrderRoutes() As String, ByRef anOrderTIFs() As IOrder.enuTimeInForce, ByRef bAllowTimeTrigger As Boolean) Implements IOrderSupport.GetOrderTypeSupport
        ' An unregistered type leaves all four ByRef outputs unchanged.
        If mcolOrderTypes.Contains(nOrderType) Then
            anOrderActions = CType(mcolOrderActions.Item(nOrderType), IOrder.enuOrderAction())
            asOrderRoutes = CType(mcolOrderRoutes.Item(nOrderType), String())
            anOrderTIFs = CType(mcolOrderTIFs.Item(nOrderType), IOrder.enuTimeInForce())
            bAllowTimeTrigger = CBool(mcolOrderTimeTrigger.Item(nOrderType))
        End If
    End Sub

    Private Sub IOrderSupport_GetOrderTypeSupportByIndex(ByVal nIndex As Integer, ByRef anOrderActions() As IOrder.enuOrderAction, ByRef asOrderRoutes() As String, ByRef anOrderTIFs() As IOrder.enuTimeInForce, ByRef bAllowTimeTrigger As Boolean) Implements IOrderSupport.GetOrderTypeSupportByIndex
        ' This relies on the five lists sharing keys, so the same index picks the same order
        ' type's data from each list.
        If mcolOrderTypes.Count - 1 >= nIndex Then
            anOrderActions = CType(mcolOrderActions.GetByIndex(nIndex), IOrder.enuOrderAction())
            asOrderRoutes = CType(mcolOrderRoutes.GetByIndex(nIndex), String())
            anOrderTIFs = CType(mcolOrderTIFs.GetByIndex(nIndex), IOrder.enuTimeInForce())
            bAllowTimeTrigger = CBool(mcolOrderTimeTrigger.GetByIndex(nIndex))
        End If
    End Sub

    Private ReadOnly Property IOrderSupport_NumSupportedAccounts() As Integer Implements IOrderSupport.NumSupportedAccounts
        Get
            Return mcolAccounts.Count
        End Get
    End Property

    Private ReadOnly Property IOrderSupport_NumSupportedOrderTypes() As Integer Implements IOrderSupport.NumSupportedOrderTypes
        Get
            Return mcolOrderTypes.Count
        End Get
    End Property

    ''' <summary>
    ''' The route is stored as given and is not checked against any registered route array.
    ''' </summary>
    Private Property IOrderSupport_DefaultRoute() As String Implements IOrderSupport.DefaultRoute
        Get
            Return msDefaultRoute
        End Get
        Set(ByVal value As String)
            msDefaultRoute = value
        End Set
    End Property

    Private Property IOrderSupport_PaperBased() As Boolean Implements IOrderSupport.PaperBased
        Get
            Return mbPaperBased
        End Get
        Set(ByVal value As Boolean)
            mbPaperBased = value
        End Set
    End Property

    Private Property IOrderSupport_AllorNone() As Boolean Implements IOrderSupport.AllorNone
        Get
            Return mbAllorNone
        End Get
        Set(ByVal Value As Boolean)
            mbAllorNone = Value
        End Set
    End Property

    Private Property IOrderSupport_MaxLeverage() As Single Implements IOrderSupport.MaxLeverage
        Get
            Return mfMaxLeverage
        End Get
        Set(ByVal Value As Single)
            mfMaxLeverage = Value
        End Set
    End Property
End Class
