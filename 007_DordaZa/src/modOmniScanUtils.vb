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

    Public Sub ParseEntitlements(ByVal sEntitlement As String, ByRef sSubscription As String, ByRef sOtherAttributes As String, _
        ByRef bIncludeDynamicElements As Boolean, ByRef aoEntitlements() As TypeEntitlementItem, ByRef nCount As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Function EntitlementExists(ByVal aoEntitlements() As TypeEntitlementItem, ByVal nCount As Integer, ByVal oItem As TypeEntitlementItem) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function IsEntitledForSubscription(ByVal asEntitlements() As String, ByVal sSubscription As String, ByVal sCountry As String, _
        ByVal nSymbolType As enuSymbolType, ByVal bRealTime As Boolean) As Boolean
        Throw New NotImplementedException()
    End Function

End Module
