Option Explicit On 

Imports System.Runtime.InteropServices

''' <summary>
''' No member is zero, so an unset enuBasketType holds 0, which matches neither basket type.
''' </summary>
<Guid("9273CF20-183C-4BCA-BB5B-43BEA6048458")>
Public Enum enuBasketType
    enuBasketTypeEquallyWeighted = 1
    enuBasketTypeIndividual = 2
End Enum

<Guid("F1556C76-0513-474A-B3D3-CA7824886E1F")>
Public Enum enuAllocationMode
    enuDefineSingleSymbolAllocation = 0
    enuDefineBuyingPower = 1
    ' Names OTCore2008 uses.
    ePerTradeAllocation = enuDefineSingleSymbolAllocation
    eTotalAllocation = enuDefineBuyingPower
End Enum

<Guid("7A5398F2-5A69-4D39-9093-475872C0FE9B")>
Public Enum enuDirection
    enuDirectionDown = 0
    enuDirectionUp = 1
    ' Further names that callers use (added for the callers; see albetix notes).
    Down = enuDirectionDown
    Up = enuDirectionUp
End Enum

''' <summary>
''' VariantBool fields marshal as a 2-byte VARIANT_BOOL, where -1 is true and 0 is false. This
''' differs from the 4-byte Bool used in the other structures here.
''' </summary>
<Guid("339CE19F-3ED9-490F-B16C-8A72DEB2ABB2")>
Public Structure TypeOrderRec
    Dim lSigEntryTBO As Integer
    Dim lSigEntrySigIndex As Integer
    Dim lSigExitTBO As Integer
    Dim lSigExitSigIndex As Integer
    Dim lEntryTBO As Integer
    Dim lEntrySigIndex As Integer
    Dim lExitTBO As Integer
    Dim lExitSigIndex As Integer
    Dim nEntryExecution As Integer
    <MarshalAs(UnmanagedType.VariantBool)> Dim bMechanical As Boolean
    <MarshalAs(UnmanagedType.VariantBool)> Dim bLong As Boolean
End Structure

<Guid("A89C0571-603F-4FF7-ADB2-A858B66D50E6")>
Public Enum enuCalculationMethod
    enuCalculationMethodNet = 0
    enuCalculationMethodPercent = 1
    ' Further names that callers use (added for the callers; see albetix notes).
    Amount = 2
    Dollars = Amount
    PERCENT = enuCalculationMethodPercent
    PerShare = 5
    eCalcTypeFlat = Amount
    enuNet = enuCalculationMethodNet
    enuPerShare = PerShare
    kDollars = Amount
    nCMClosedGross = 9
    ' Names OTCore2008 uses.
    eCalculationByAmount = Amount
    eCalculationByPercent = enuCalculationMethodPercent
End Enum

''' <summary>
''' Value 1 is unused, so the members are not contiguous. Do not loop from 0 to 4 or use these
''' values as array indices.
''' </summary>
<Guid("AA14FD32-8B17-4815-8701-75CA33A981CC")>
Public Enum enuCalculationType
    enuCalculationTypeHitRate = 0
    enuCalculationTypeAPR = 2
    enuCalculationTypeNetProfit = 3
    enuCalculationTypeAvgPerTrade = 4
    ' Further names that callers use (added for the callers; see albetix notes).
    APR = enuCalculationTypeAPR
    HitRate = enuCalculationTypeHitRate
    NetProfit = enuCalculationTypeNetProfit
End Enum

<Guid("8F7B14E8-2DE7-4BBB-A2BB-27E5590D9A2D")>
Public Structure TypeStrategyRecord
    <MarshalAs(UnmanagedType.BStr)> Dim sName As String
    <MarshalAs(UnmanagedType.VariantBool)> Dim bMechanicalExits As Boolean
    <MarshalAs(UnmanagedType.VariantBool)> Dim bNonOptimized As Boolean
End Structure

<Guid("1DF2D1C1-30AE-4498-AE6C-1F501915B97E")>
Public Structure TypeSysStats
    ''' <summary>
    ''' In a default TypeSysStats resParm is Nothing, so allocate it before indexing.
    ''' </summary>
    Dim resParm() As Single
    ''' <summary>
    ''' The counters here are Short, so they overflow past 32,767.
    ''' </summary>
    Dim nl As Short
    Dim pl As Short
    Dim lpp As Single
    Dim ns As Short
    Dim ps As Short
    Dim spp As Single
    Dim fNet As Single
    Dim fAPR As Single
    Dim nDaysInMarket As Short
    Dim fAvgPerTrade As Single
    Dim nHitRate As Short
    Dim nSigRate As Single       ' Signals per Year
End Structure

''' <summary>
''' Members have no explicit values and number 0 to 15 in declaration order. Inserting or reordering
''' one renumbers every member after it.
''' </summary>
Public Enum enuTOTXMLchunkType
    enuTOTXMLchunkAssetAllocationProfile
    enuTOTXMLchunkBrokerageSettings
    enuTOTXMLchunkDataFeedSettings
    enuTOTXMLchunkDataSettings
    enuTOTXMLchunkExecutionProfile
    enuTOTXMLchunkInvestmentObjective
    enuTOTXMLchunkIOAccountInfo
    enuTOTXMLchunkPersonalInformation
    enuTOTXMLchunkTradeAccountInfo
    enuTOTXMLchunkPortfolioManagementProfile
    enuTOTXMLchunkTrader
    enuTOTXMLchunkPortfolio
    enuTOTXMLchunkProfessional
    enuTOTXMLchunkTradeAccount
    enuTOTXMLchunkTraderSettings
    enuTOTXMLchunkData
End Enum

<Guid("1756CD25-7DEE-4221-AAA3-2EECCC947747")>
Public Structure TypeUserScale
    Dim tDevScale As tScale     ' System defined min/max of scale
    Dim tUserScale As tScale    ' User defined min/max of scale
    Dim bUsed As Boolean        ' Flag defining if user has setup scale varts.
    Dim bLogScale As Boolean    ' Flag defining if Log scale is activated
    Dim nChartZone As enuPCDChartZone ' Chart zone to put the theScale.
    Dim bUseThisScale As Boolean ' Flas defining if we get the scale object from GetscaleObject
    '                               between ESignals and GScale
End Structure

<Guid("778845B6-DC2B-44A8-89AE-05EE723CD5A9")>
Public Structure TypeTradeCommissions
    ''' <summary>
    ''' A default record has 0 here, which is enuCalculationMethodNet.
    ''' </summary>
    Dim nCalculationMethod As enuCalculationMethod
    Dim fSlippage As Single
    Dim fEntryCommission As Single
    Dim fExitCommission As Single
    ' The account commission's fields under the same names (OTCore2008 frmPortfolioSimulation reads CEquityParameters.tCommissions as those).
    Dim dCommissionStocks As Double
    Dim nCommissionTypeStocks As enuCalculationMethod
    Dim nCommissionReferenceStocks As IAccount.enuCommissionReference
    Dim bMaxCommissionEnabled As Boolean
    Dim dMaxCommission As Double
    Dim nMaxCommissionType As enuCalculationMethod
    Dim bMinCommissionEnabled As Boolean
    Dim dMinCommission As Double
    Dim bIncrementalCommissionEnabled As Boolean
    Dim dIncrementalCommission As Double
    Dim nIncrementalCommissionType As enuCalculationMethod
    Dim nIncrementalCommissionLimit As Integer
    Dim dCommissionFunds As Double
    Dim nCommissionTypeFunds As enuCalculationMethod
    Dim dCommissionOptions As Double
    Dim nCommissionTypeOptions As enuCalculationMethod
    Dim dCommissionFutures As Double
    Dim nCommissionTypeFutures As enuCalculationMethod
    Dim nCommissionReferenceFutures As IAccount.enuCommissionReference
End Structure
