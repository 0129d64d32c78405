Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTToolbars2008.modMain
Imports OTUtility2008.modMain

''' <summary>
''' The chart book (goChartBook): the chart windows of the open profile on pages (CPage), one tab each, and the keys
''' that tell a chart from the others.
''' </summary>
Public Class CBook

    Private mbGroupPageSelected As Boolean
    Private ReadOnly mcolPages As New List(Of CPage)
    Private mnCurrentTab As Integer

    ''' <summary>Whether the page shown is a group page (the charts of a group's members).</summary>
    Public ReadOnly Property IsGroupPageSelected() As Boolean
        Get
            Return mbGroupPageSelected
        End Get
    End Property

    ''' <summary>A chart's key: its symbol, exchange and period (the same chart opened twice gets the same key).</summary>
    Public Function Key(ByVal oChart As CChart, ByVal sSymbol As String, ByVal sExchange As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String
        Return UCase(sSymbol) & ";" & UCase(sExchange) & ";" & CInt(nPeriodicity) & ";" & nCompression
    End Function

    ''' <summary>The chart window shows sSymbol: its symbol object is made with the country, exchange and type the focus list's list (and so the analysis) gives it, and set, which loads its bars.</summary>
    Public Sub SetChartSymbol(ByVal fChart As frmChart, ByVal sSymbol As String)
        Dim oSymbol As New OTProcess2008.CSymbol
        If fChart Is Nothing OrElse Len(Trim(sSymbol)) = 0 Then Exit Sub
        Dim tSym As tSymbol = DirectCast(goOTProcessCallback, COTProcessCallback).FocusListSymbols().Find(Function(t As tSymbol) StrComp(t.sSymbol, Trim(sSymbol), CompareMethod.Text) = 0)
        oSymbol.Initialize(sSymbol, tSym.sCountry, tSym.sExchange, tSym.nSymbolType)
        fChart.SymbolObject = oSymbol
    End Sub

    ''' <summary>The number of tabs (there is always one).</summary>
    Public ReadOnly Property NumTabs() As Integer
        Get
            Call EnsurePage()
            Return mcolPages.Count
        End Get
    End Property

    ''' <summary>The tab shown (0 is the first).</summary>
    Public ReadOnly Property CurrentTab() As Integer
        Get
            Return mnCurrentTab
        End Get
    End Property

    Public ReadOnly Property Page(ByVal nTab As Integer) As CPage
        Get
            Call EnsurePage()
            Return mcolPages(nTab)
        End Get
    End Property

    ''' <summary>A new tab at the end, shown (the charts of the tab left are hidden with it).</summary>
    Public Sub NewTab(ByVal sCaption As String)
        Call AddTab(NumTabs, sCaption)
    End Sub

    ''' <summary>A new tab before the current one, shown.</summary>
    Public Sub InsertTab(ByVal sCaption As String)
        Call AddTab(CurrentTab, sCaption)
    End Sub

    ''' <summary>Shows tab nTab: the current tab's charts are hidden, nTab's shown.</summary>
    Public Sub SelectTab(ByVal nTab As Integer)
        If nTab < 0 OrElse nTab >= NumTabs OrElse nTab = mnCurrentTab Then Exit Sub
        Call HideCurrentPage()
        mnCurrentTab = nTab
        mcolPages(nTab).Show()
        Call UpdateToolbar()
    End Sub

    Public Sub LabelTab(ByVal sCaption As String)
        Page(mnCurrentTab).TabCaption = sCaption
        Call UpdateToolbar()
    End Sub

    ''' <summary>Closes the current tab's charts and removes it (the last tab stays, emptied).</summary>
    Public Sub RemoveTab()
        Call EnsurePage()
        mcolPages(mnCurrentTab).CloseCharts()
        If mcolPages.Count = 1 Then
            Call UpdateToolbar()
            Exit Sub
        End If
        mcolPages.RemoveAt(mnCurrentTab)
        mnCurrentTab = System.Math.Min(mnCurrentTab, mcolPages.Count - 1)
        mcolPages(mnCurrentTab).Show()
        Call UpdateToolbar()
    End Sub

    ''' <summary>Closes every chart and leaves one empty tab.</summary>
    Public Sub Reset()
        If Not goOTProcessCallback Is Nothing Then goOTProcessCallback.CloseAllCharts()
        mcolPages.Clear()
        mnCurrentTab = 0
        Call EnsurePage()
        Call UpdateToolbar()
    End Sub

    Private Sub AddTab(ByVal nTab As Integer, ByVal sCaption As String)
        Dim oPage As New CPage
        Call HideCurrentPage()
        If Len(sCaption) = 0 Then sCaption = TL("Page %1", CStr(mcolPages.Count + 1))
        oPage.TabCaption = sCaption
        mcolPages.Insert(nTab, oPage)
        mnCurrentTab = nTab
        oPage.Show()
        Call UpdateToolbar()
    End Sub

    ''' <summary>The page on view (shown, so that it holds the charts open on it) is hidden with its charts.</summary>
    Private Sub HideCurrentPage()
        Call EnsurePage()
        mcolPages(mnCurrentTab).Show()
        mcolPages(mnCurrentTab).Hide()
    End Sub

    Private Sub EnsurePage()
        If mcolPages.Count > 0 Then Exit Sub
        mcolPages.Add(New CPage)
        mcolPages(0).TabCaption = TL("Page %1", "1")
        mnCurrentTab = 0
    End Sub

    ''' <summary>The chart-book toolbar lists the tabs.</summary>
    Private Sub UpdateToolbar()
        If goToolBars Is Nothing Then Exit Sub
        goToolBars.TB.ChartBookClear()
        goToolBars.TB.ChartBookSetNumTabs(mcolPages.Count)
        For nTab As Integer = 0 To mcolPages.Count - 1
            goToolBars.TB.ChartBookSetTab(nTab, mcolPages(nTab).TabCaption)
        Next nTab
        ' The tab set last is the one the toolbar shows chosen.
        goToolBars.TB.ChartBookSetTab(mnCurrentTab, mcolPages(mnCurrentTab).TabCaption)
    End Sub

End Class
