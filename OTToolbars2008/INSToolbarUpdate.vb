' Declares the calls that push state back into the toolbars. These include dates, broker
' connection status and broker lists, chartbook tabs, chart-date and period ranges, periodicity
' choices, strategy lists and the to-do indicator, plus showing the toolbar form and the remote.
' Several toolbars pair one member that supplies bounds or a list with another that sets a value.
' ChartDateIsAtMaximum is the only member that returns a value. OTVotingEngine2008 is imported for
' CStrategyManager, which is passed when the periodicity combo box is filled.
Option Explicit On 

Imports System.Runtime.InteropServices

Imports AlbeTix
Imports OTVotingEngine2008

''' <summary>
''' Fixed COM identity for this interface, so keep the Guid and the member order unchanged.
''' </summary>
<Guid("8FCDC5AA-6FDD-48D5-899A-5B56611FFD1B")> _
Public Interface INSToolbarUpdate

    Sub ShowToolbarsForm()

    'ADVANCE DATE TOOLBAR
    Sub AdvanceDateSetDate(ByVal sDate As String)

    'BROKERAGE TOOLBAR
    Sub BrokerConnectionStatus(ByVal bConnected As Boolean, ByVal bPaperBased As Boolean)
    Sub BrokerNotificationsAlert(ByVal bEnable As Boolean)
    ''' <summary>
    ''' The broker names arrive ByRef as an array. The selected name and the same connected and
    ''' paper flags that BrokerConnectionStatus takes are passed alongside.
    ''' </summary>
    Sub BrokerageInitializeBrokerList(ByRef asBrokers() As String, ByVal sSelectedBroker As String, ByVal bConnected As Boolean, ByVal bPaperBased As Boolean)

    'CHARTBOOK TOOLBAR
    Sub ChartBookClear()
    Sub ChartBookSetTab(ByVal nTab As Integer, ByVal sCaption As String)
    Sub ChartBookSetNumTabs(ByVal nNumTabs As Integer)

    'CHART DATE TOOLBAR
    Sub ChartDateInitialize(ByVal nTBOMin As Integer, ByVal nTBOMax As Integer)
    Sub ChartDateSetTBO(ByVal nTBO As Integer, ByVal sDate As String)
    Function ChartDateIsAtMaximum() As Boolean

    'CHART MONTH TOOLBAR
    Sub ChartMonthsReset()
    Sub ChartMonthsSetTimeFrame(ByVal nPeriodicity As enuPeriodicity)

    'CHART PERIODS TOOLBAR
    Sub ChartPeriodsInitialize(ByVal nPeriodsMin As Integer, ByVal nPeriodsMax As Integer)
    Sub ChartPeriodsSetPeriod(ByVal nPeriods As Integer)

    'DRAWING TOOLBAR
    Sub DrawingSwitchtoPointer()

    'FULCRUM LINE TOOLBAR
    Sub FLRecordPosition(ByVal fLeft As Single, ByVal fTop As Single)

    'PERIODICITY TOOLBAR
    Sub PeriodicityFillPeriodNameComboBox(ByVal oStrategyMgr As CStrategyManager, ByVal nSelectPeriodicity As enuPeriodicity, ByVal nSelectCompression As Integer, ByVal bEOD As Boolean)
    ''' <summary>
    ''' Has the same signature as INSToolbarExecute.PeriodicitySetPeriodicityCompression but belongs
    ''' to the update side of the toolbar contract.
    ''' </summary>
    Sub PeriodicitySetPeriodicityCompression(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

    'REMOTE TOOLBAR
    Sub RemoteDisplay(ByVal nButtonSize As Integer)
    Sub RemoteHide()

    'STRATEGIES TOOLBAR
    Sub StrategiesInitialize(ByRef asStrategies() As String, ByVal sDefaultStrategy As String, ByVal bSelectDefaultStrategy As Boolean)

    'VIEWS TOOLBAR
    Sub ViewsSetToDoStatus(ByVal bRT As Boolean, ByVal bExclamation As Boolean)

End Interface
