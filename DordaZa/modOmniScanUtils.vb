Imports System.Windows.Forms
Imports AlbeTix

''' <summary>
''' Small shared pieces of the OmniScan and data code: the OmniScan database version this library
''' works with, the futures symbol listing, and window placement.
''' </summary>
Public Module modOmniScanUtils

    ''' <summary>
    ''' COmniScans.IsInstalled accepts only a symbols database whose Settings OmniScan/Version
    ''' equals this version (written by the database upgrade files).
    ''' </summary>
    Public ReadOnly OMNISCAN_VERSION As New System.Version(2, 0)

    ''' <summary>
    ''' The futures (or, with bContinuous, the continuous contracts) for the symbol picker, in the
    ''' layout of CLSNSData.GetRegularSymbols.
    ''' </summary>
    Public Sub GetFutureSymbols(ByVal sCountry As String, ByVal bContinuous As Boolean, ByRef nNumSymbols As Integer, ByRef nNumFields As Short, _
        ByRef asCaption() As String, ByRef anType() As AlbeTix.enuFieldType, ByRef avInfo(,) As Object)
        Dim atSymbols() As TypeHistoryInfo = Nothing
        Dim nNumAll As Integer
        Dim oRows As New List(Of TypeHistoryInfo)

        nNumSymbols = 0
        goDBCD.GetSymbolList(sCountry, enuSymbolType.enuContinuousContract, atSymbols, nNumAll)
        For nIndex As Integer = 0 To nNumAll - 1
            If IsPrimateContinuousContract(atSymbols(nIndex).tSymbol.sSymbol) = bContinuous Then oRows.Add(atSymbols(nIndex))
        Next nIndex
        If oRows.Count = 0 Then Exit Sub

        nNumSymbols = oRows.Count
        nNumFields = 4
        asCaption = New String() {"Symbol", "Name", "Start Date", "End Date"}
        anType = New AlbeTix.enuFieldType() {enuFieldType.StringType, enuFieldType.StringType, enuFieldType.ShortDateType, enuFieldType.ShortDateType}
        ReDim avInfo(nNumSymbols - 1, 3)
        For nIndex As Integer = 0 To nNumSymbols - 1
            avInfo(nIndex, 0) = SymbolPrimateToNirvana(oRows(nIndex).tSymbol.sSymbol, enuSymbolType.enuFuture)
            avInfo(nIndex, 1) = oRows(nIndex).tSymbol.sName
            avInfo(nIndex, 2) = oRows(nIndex).dStartDate
            avInfo(nIndex, 3) = oRows(nIndex).dEndDate
        Next nIndex
    End Sub

    ''' <summary>
    ''' Places a window just left of the focus-list window (when that window is shown).
    ''' </summary>
    Public Sub MoveToLeftOfFL(ByVal nFLWindow As IntPtr, ByVal nWindow As IntPtr)
        If nFLWindow = IntPtr.Zero OrElse nWindow = IntPtr.Zero Then Exit Sub
        Dim oFL As Control = Control.FromHandle(nFLWindow)
        Dim oWindow As Control = Control.FromHandle(nWindow)
        If oFL Is Nothing OrElse oWindow Is Nothing OrElse Not oFL.Visible Then Exit Sub
        Dim oFLBounds As System.Drawing.Rectangle = oFL.RectangleToScreen(oFL.ClientRectangle)
        oWindow.Left = Math.Max(0, oFLBounds.Left - oWindow.Width)
    End Sub

End Module

''' <summary>
''' The entitlements the download server grants at login (CGatewayConn.CLoginResult), and the
''' checks made against them.
''' </summary>
Public Module modEntitlementsUtils

    Public Structure TypeEntitlementItem
        Dim sCountry As String
        Dim nSymbolType As enuSymbolType
        Dim bRealTime As Boolean

        Public Sub New(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal bRealTime As Boolean)
            Me.sCountry = sCountry
            Me.nSymbolType = nSymbolType
            Me.bRealTime = bRealTime
        End Sub
    End Structure

    ''' <summary>
    ''' One entitlement of the login's comma list: "Subscription[=Element+Element...][;Attributes]", each element
    ''' "Country/SymbolType[/RT]" (the symbol type by name or number) or "*" for the dynamic elements (any).
    ''' </summary>
    Public Sub ParseEntitlements(ByVal sEntitlement As String, ByRef sSubscription As String, ByRef sOtherAttributes As String, _
        ByRef bIncludeDynamicElements As Boolean, ByRef aoEntitlements() As TypeEntitlementItem, ByRef nCount As Integer)
        Dim sElements As String = ""
        Dim nAt As Integer
        Dim asParts() As String
        Dim nSymbolType As enuSymbolType

        sSubscription = sEntitlement.Trim()
        sOtherAttributes = ""
        bIncludeDynamicElements = False
        nCount = 0
        aoEntitlements = New TypeEntitlementItem(-1) {}
        nAt = sSubscription.IndexOf(";"c)
        If nAt >= 0 Then
            sOtherAttributes = sSubscription.Substring(nAt + 1).Trim()
            sSubscription = sSubscription.Substring(0, nAt).Trim()
        End If
        nAt = sSubscription.IndexOf("="c)
        If nAt >= 0 Then
            sElements = sSubscription.Substring(nAt + 1)
            sSubscription = sSubscription.Substring(0, nAt).Trim()
        End If
        For Each sElement As String In sElements.Split("+"c)
            sElement = sElement.Trim()
            If sElement = "*" Then
                bIncludeDynamicElements = True
            ElseIf sElement.Length > 0 Then
                asParts = sElement.Split("/"c)
                If asParts.Length >= 2 AndAlso [Enum].TryParse(asParts(1).Trim(), True, nSymbolType) Then
                    ReDim Preserve aoEntitlements(nCount)
                    aoEntitlements(nCount) = New TypeEntitlementItem(asParts(0).Trim(), nSymbolType, asParts.Length > 2 AndAlso String.Equals(asParts(2).Trim(), "RT", StringComparison.OrdinalIgnoreCase))
                    nCount += 1
                End If
            End If
        Next sElement
    End Sub

    ''' <summary>
    ''' True when an element grants the item's country and symbol type; a real-time element grants end-of-day too.
    ''' </summary>
    Public Function EntitlementExists(ByVal aoEntitlements() As TypeEntitlementItem, ByVal nCount As Integer, ByVal oItem As TypeEntitlementItem) As Boolean
        For nIndex As Integer = 0 To nCount - 1
            If String.Equals(aoEntitlements(nIndex).sCountry, oItem.sCountry, StringComparison.OrdinalIgnoreCase) AndAlso aoEntitlements(nIndex).nSymbolType = oItem.nSymbolType _
               AndAlso (aoEntitlements(nIndex).bRealTime OrElse Not oItem.bRealTime) Then Return True
        Next nIndex
        Return False
    End Function

    ''' <summary>
    ''' True when one of the login's entitlements is sSubscription and grants the country and symbol type.
    ''' </summary>
    Public Function IsEntitledForSubscription(ByVal asEntitlements() As String, ByVal sSubscription As String, ByVal sCountry As String, _
        ByVal nSymbolType As enuSymbolType, ByVal bRealTime As Boolean) As Boolean
        Dim sName As String = Nothing
        Dim sOtherAttributes As String = Nothing
        Dim bDynamic As Boolean
        Dim aoItems() As TypeEntitlementItem = Nothing
        Dim nCount As Integer

        If asEntitlements Is Nothing Then Return False
        For Each sEntitlement As String In asEntitlements
            ParseEntitlements(sEntitlement, sName, sOtherAttributes, bDynamic, aoItems, nCount)
            If String.Equals(sName, sSubscription, StringComparison.OrdinalIgnoreCase) AndAlso _
               (bDynamic OrElse EntitlementExists(aoItems, nCount, New TypeEntitlementItem(sCountry, nSymbolType, bRealTime))) Then Return True
        Next sEntitlement
        Return False
    End Function

    ''' <summary>
    ''' Logs in to the end-of-day download server (CGatewayConn, the symbol servers of Database\OTWeb.INI) as sUser and
    ''' tells whether the login grants end-of-day data of sCountry's nSymbolType. A login that fails grants nothing.
    ''' </summary>
    Public Function IsEntitledToDownload(ByVal sUser As String, ByVal sPassword As String, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Boolean
        Dim oGateway As New CGatewayConn
        Dim oResult As CGatewayConn.CLoginResult = Nothing
        Dim bEntitled As Boolean

        Try
            oGateway.Connect(modCommDataFeed.enuEODDataMode.enuSymbol, sUser, sPassword, TimeSpan.FromSeconds(30), oResult)
            bEntitled = oResult.IsEntitledForSymbolType(sCountry, nSymbolType, False)
            If Not bEntitled Then modOTError.Log("The download server grants no end-of-day data of {0} {1}.", sCountry, nSymbolType)
            oGateway.Disconnect()
        Catch ex As Exception
            modOTError.Log("Download server login failed: {0}", ex.Message)
        End Try
        Return bEntitled
    End Function

End Module
