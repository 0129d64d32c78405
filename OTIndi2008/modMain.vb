' Gathers the indicator library's module-wide constants and its bindings to the native
' OTIndi2008.dll: colour values, a sentinel for filter parameters, a Jet OLE DB connection-string
' prefix and one Declare per indicator routine. Each binding receives its input series and its
' output series by reference, together with a record count, so the managed caller allocates every
' array and the native routine writes results into the output arrays in place. The module holds no
' mutable state; the only ordering rule is that arrays must be sized before a binding is called.
Option Strict On
Option Explicit On

''' <summary>
''' Because the module is Friend, its Public constants are still reachable only from inside this
''' assembly.
''' </summary>
Friend Module modMain

    'Project
    Friend Const PROJECT_NAME As String = "Indicator Library"  'Project Name
    Friend Const PROJECT_NAME_SHORT As String = "Indi"    'Project Name shortened
    Friend Const PROJECT_NAMESPACE As String = "OTIndi2008"
    Friend Const PROJECT_ASSEMBLY_KEY As String = "X:\VB60\Dlls\Indicators.snk"
 
    ''' <summary>
    ''' 999999 is below 2^24, so it is stored exactly as a Single and an equality test against this
    ''' sentinel is not disturbed by rounding.
    ''' </summary>
    Public Const IGNOREFILTERPARAM As Single = 999999

    ''' <summary>
    ''' Colours are packed with red in the low byte, as in Win32 COLORREF values; 8421504 is
    ''' &amp;H808080, which sets each of the three channels to &amp;H80.
    ''' </summary>
    Public Const DARKGREY As Integer = 8421504
    Public Const BRIGHTRED As Integer = 33023
    ''' <summary>
    ''' &amp;HFF sets only the lowest byte, so this colour is pure red at full intensity, and
    ''' &amp;H80 on the next line is the same hue at half intensity.
    ''' </summary>
    Public Const DARKRED As Integer = &HFF
    Public Const DARKDARKRED As Integer = &H80

    ''' <summary>
    ''' &amp;HC000 and &amp;H8000 set only the middle byte, which holds green in this layout.
    ''' </summary>
    Public Const GREEN As Integer = &HC000
    Public Const DARKGREEN As Integer = &H8000

    Public Const WHITE As Integer = &HFFFFFF

    ''' <summary>
    ''' The string ends with "Data Source=", so a database file path must be appended before it can
    ''' be used to open a connection. Mode=Share Deny None lets other connections open the same file
    ''' at the same time.
    ''' </summary>
    Public Const gsDSN As String = _
      "Provider=""Microsoft.Jet.OLEDB.4.0"";" &
      "Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;" &
      "Jet OLEDB:Create System Database=False;" &
      "Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;" &
      "Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;" &
      "Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;" &
      "Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;" &
      "Mode=Share Deny None;Persist Security Info=False;Data Source="

#Region "Declarations"
    ' Declare internal functions

    Friend Declare Function indAccumDistCPP Lib "OTIndi2008.dll" Alias "indAccumDist" (ByRef afHigh As Single, ByRef afLow As Single, ByRef afClose As Single, ByRef afVolume As Single, ByRef afAccumDist As Single, ByVal lNumRec As Integer) As Integer
    ''' <summary>
    ''' In every binding here, an array is passed by giving its first element ByRef. The marshaller
    ''' then hands the native routine a pointer to that element, and the routine walks the rest of
    ''' the array using lNumRec. Each input and output array must therefore hold at least lNumRec
    ''' elements. VB.NET Integer is 32 bits wide, which matches a C int for the counts and periods.
    ''' </summary>
    Friend Declare Function indADXCPP Lib "OTIndi2008.dll" Alias "indADX" (ByRef afHigh As Single, ByRef afLow As Single, ByRef afClose As Single, ByVal nPeriods As Integer, ByRef afAccumDist As Single, ByRef afPlusDIp As Single, ByRef afMinusDIp As Single, ByRef afADXR As Single, ByVal lNumRec As Integer) As Integer
    Friend Declare Function indBearPowerCPP Lib "OTIndi2008.dll" Alias "indBearPower" (ByRef afLow As Single, ByRef afExpMovAvg As Single, ByRef afBearPower As Single, ByVal lNumRec As Integer) As Integer
    Friend Declare Function indBullPowerCPP Lib "OTIndi2008.dll" Alias "indBullPower" (ByRef afHigh As Single, ByRef afExpMovAvg As Single, ByRef afBullPower As Single, ByVal lNumRec As Integer) As Integer
    Friend Declare Function indCCICPP Lib "OTIndi2008.dll" Alias "indCci" (ByRef afHigh As Single, ByRef afLow As Single, ByRef afClose As Single, ByVal nPeriods As Integer, ByRef afCCI As Single, ByVal lNumRec As Integer) As Integer
    Friend Declare Function indCCINirvanaCPP Lib "OTIndi2008.dll" Alias "indCciNirvana" (ByRef afHigh As Single, ByRef afLow As Single, ByRef afClose As Single, ByVal nPeriods As Integer, ByRef afCCI As Single, ByVal lNumRec As Integer) As Integer
    Friend Declare Function indChaikinOscCPP Lib "OTIndi2008.dll" Alias "indChaikinOsc" (ByRef afHigh As Single, ByRef afLow As Single, ByRef afClose As Single, ByRef afVolume As Single, ByRef afChaikinOsc As Single, ByVal lNumRec As Integer) As Integer
    Friend Declare Function indExpMovAvgCPP Lib "OTIndi2008.dll" Alias "indExpMovAvg" (ByRef afHigh As Single, ByVal lPeriod As Integer, ByRef afExpMovAvg As Single, ByVal lNumRec As Integer) As Integer
    Friend Declare Function indMacdCPP Lib "OTIndi2008.dll" Alias "indMacd" (ByRef afHigh As Single, ByVal nPeriod1 As Integer, ByVal nPeriod2 As Integer, ByRef afMACD As Single, ByVal lNumRec As Integer) As Integer
    Friend Declare Function indMomentumCPP Lib "OTIndi2008.dll" Alias "indMomentum" (ByRef afClose As Single, ByVal nPeriods As Integer, ByRef afMomentum As Single, ByVal lNumRec As Integer) As Integer
    Friend Declare Function indMoneyFlowIndexCPP Lib "OTIndi2008.dll" Alias "indMoneyFlowIndex" (ByRef afHigh As Single, ByRef afLow As Single, ByRef afClose As Single, ByRef afVolume As Single, ByVal nPeriods As Integer, ByRef afMOneyFlowIndex As Single, ByVal lNumRec As Integer) As Integer
    Friend Declare Function indNegVolIndexCPP Lib "OTIndi2008.dll" Alias "indNegVolIndex" (ByRef afClose As Single, ByRef afVolume As Single, ByRef afNegVolIndex As Single, ByVal lNumRec As Integer) As Integer
    Friend Declare Function indPosVolIndexCPP Lib "OTIndi2008.dll" Alias "indPosVolIndex" (ByRef afClose As Single, ByRef afVolume As Single, ByRef afPosVolIndex As Single, ByVal lNumRec As Integer) As Integer
    Friend Declare Function indOnBalanceVolCPP Lib "OTIndi2008.dll" Alias "indOnBalanceVol" (ByRef afClose As Single, ByRef afVolume As Single, ByRef afOnBalanceVol As Single, ByVal lNumRec As Integer) As Integer
    Friend Declare Function indPriceRateOfChangeCPP Lib "OTIndi2008.dll" Alias "indPriceRateOfChange" (ByRef afClose As Single, ByVal nPeriods As Integer, ByRef afPriceRateOfChange As Single, ByVal lNumRec As Integer) As Integer
    Friend Declare Function indRelStrengthIndexCPP Lib "OTIndi2008.dll" Alias "indRelStrengthIndex" (ByRef afClose As Single, ByVal nPeriods As Integer, ByRef afRelStrengthIndex As Single, ByVal lNumRec As Integer) As Integer
    Friend Declare Function indSimpleMovAvgCPP Lib "OTIndi2008.dll" Alias "indSimpleMovAvg" (ByRef afHigh As Single, ByVal lPeriod As Integer, ByRef afMovAvg As Single, ByVal lNumRec As Integer) As Integer
    Friend Declare Function indStdErrRegCPP Lib "OTIndi2008.dll" Alias "indStdErrReg" (ByRef afClose As Single, ByVal nPeriods As Integer, ByRef afStdErrReg As Single, ByVal lNumRec As Integer) As Integer
    ''' <summary>
    ''' This binding takes three separate period arguments and fills two output arrays, afPercK and
    ''' afPercD. Both output arrays need lNumRec elements.
    ''' </summary>
    Friend Declare Function indStochasticCPP Lib "OTIndi2008.dll" Alias "indStochastic" (ByRef afHigh As Single, ByRef afLow As Single, ByRef afClose As Single, ByVal nKPeriods As Integer, ByVal nKSlowingPeriods As Integer, ByVal nDPeriods As Integer, ByRef afPercK As Single, ByRef afPercD As Single, ByVal lNumRec As Integer) As Integer
    Friend Declare Function indTrixCPP Lib "OTIndi2008.dll" Alias "indTrix" (ByRef afClose As Single, ByVal nPeriods As Integer, ByRef afTrix As Single, ByVal lNumRec As Integer) As Integer
    Friend Declare Function indTrixMomentumCPP Lib "OTIndi2008.dll" Alias "indTrixMomentum" (ByRef afClose As Single, ByVal nPeriods As Integer, ByRef afTrixMomentum As Single, ByVal lNumRec As Integer) As Integer
    ''' <summary>
    ''' Here nType comes after lNumRec instead of before it. Arguments are passed by position, so
    ''' this order must match the native export exactly.
    ''' </summary>
    Friend Declare Function indVolAccumulationCPP Lib "OTIndi2008.dll" Alias "indVolAccumulation" (ByRef afOpen As Single, ByRef afClose As Single, ByRef afHigh As Single, ByRef afLow As Single, ByRef afVolume As Single, ByVal nPeriods As Integer, ByRef afVolAccumulation As Single, ByVal lNumRec As Integer, ByVal nType As Integer) As Integer
    Friend Declare Function indVolOscCPP Lib "OTIndi2008.dll" Alias "indVolOsc" (ByRef afVolume As Single, ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer, ByRef afVolOsc As Single, ByVal lNumRec As Integer) As Integer
    Friend Declare Function indWeightedMovAvgCPP Lib "OTIndi2008.dll" Alias "indWeightedMovAvg" (ByRef afHigh As Single, ByVal lPeriod As Integer, ByRef afWeightedMovAvg As Single, ByVal lNumRec As Integer) As Integer
    Friend Declare Function indWILLRCPP Lib "OTIndi2008.dll" Alias "indWILLR" (ByRef afHigh As Single, ByRef afLow As Single, ByRef afClose As Single, ByVal nPeriods As Integer, ByRef afExpMovAvg As Single, ByVal lNumRec As Integer) As Integer
    ''' <summary>
    ''' Unlike the other bindings, this one fills Integer arrays, anPeaks and anValleys, rather than
    ''' Single arrays. It also takes fScalePercent by value as a Single.
    ''' </summary>
    Friend Declare Function indZigZagOldCPP Lib "OTIndi2008.dll" Alias "indZigZagOld" (ByRef afHigh As Single, ByRef afLow As Single, ByVal fScalePercent As Single, ByRef anPeaks As Integer, ByRef anValleys As Integer, ByVal lNumRec As Integer) As Integer

#End Region 'Declarations

    ''' <summary>
    ''' A time-only Date literal carries the default calendar date, so this value equals
    ''' Date.MinValue, which is also the value of an unassigned Date variable.
    ''' </summary>
    Friend Const DATE_INVALID As Date = #12:00:00 AM#

End Module
