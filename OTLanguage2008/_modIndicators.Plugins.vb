' Exposes chart indicator functions to the scripting language. Each function is marked by
' COTLanguageFunctions and described by a CProperty attribute that carries a short name, a class
' name, a category and a longs/shorts setting. Every function follows the same path: it copies its
' arguments in a fixed order into a Single array, then passes a title string, a Boolean flag and
' that array to PluginData, or to IndicatorData for the two floor pivot functions, and returns the
' Single array it gets back. Errors pass through a When filter that also collects native stack
' text; if the filter accepts the error, it is logged and the function ends with no Return, so it
' yields Nothing. The one-argument CamPivot forwards to the three-argument overload instead of
' calling PluginData itself.
Option Strict Off
Option Explicit On

Imports OTIndicators2008
Imports Editor

Partial Public Module _modIndicators

    '---------------------------------------------------------------------------
    '   VB SPECIAL FUNCTION INTERFACE
    '---------------------------------------------------------------------------

    <COTLanguageFunctions(), _
    CProperty("TI", "TradabilityIndex2008.CTradabilityIndex", "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
    Public Function TradabilityIndex(ByVal nLookbackPeriod As Integer, _
                                     ByVal nShortPeriod As Integer, _
                                     ByVal nLongPeriod As Integer, _
                                     ByVal fTILevel As Single _
                                     ) As Single()

        ' The title and the NEW_PLUGIN flag go to PluginData unchanged; every wrapper below
        ' declares the same pair of constants with its own values.
        Const PROC_TITLE As String = "Tradability Index Filter"
        Const NEW_PLUGIN As Boolean = True

        ' An upper bound of 3 gives four slots, 0 through 3, one per argument.
        Dim FloatArray(3) As Single

        Dim fSingleData() As Single

        ' Passed to FilterNativeException in the When clause, then appended to the logged stack
        ' text under a NATIVE EXCEPTION heading.
        Dim strNativeStack As String = System.String.Empty

        Try

            ' The array carries no names, so position alone tells the values apart: lookback,
            ' short period, long period, then level. Swapping two of these lines would swap what
            ' the plugin reads.
            FloatArray(0) = nLookbackPeriod
            FloatArray(1) = nShortPeriod
            FloatArray(2) = nLongPeriod
            FloatArray(3) = fTILevel

            ' Whatever PluginData returns is handed straight back, with no check on its length or
            ' content.
            fSingleData = PluginData(PROC_TITLE, NEW_PLUGIN, FloatArray)

            Return fSingleData

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException _
              (IntPtr.Zero, strNativeStack) = True

            ' A When filter runs before the stack unwinds; only when FilterNativeException returns
            ' True is the error caught here, otherwise it propagates to the caller. On entering
            ' the Catch, VB sets Err.Number and Err.Description from ex. After logging, control
            ' falls out of the function without a Return, so the caller gets Nothing instead of an
            ' array.
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
              ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Four rate-of-change periods followed by two SMA periods fill slots 0 to 5 in parameter
    ''' order.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("KST", "OTPring2008.CIndKnowSureThing", "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
    Public Function KnowSureThing(ByVal nROCPeriod1 As Integer, _
                                   ByVal nROCPeriod2 As Integer, _
                                   ByVal nROCPeriod3 As Integer, _
                                   ByVal nROCPeriod4 As Integer, _
                                   ByVal nSMAPeriod1 As Integer, _
                                   ByVal nSMAPeriod2 As Integer) As Single()

        Const PROC_TITLE As String = "Know Sure Thing"
        Const NEW_PLUGIN As Boolean = True

        ' An upper bound of 5 gives six slots.
        Dim FloatArray(5) As Single

        Dim fSingleData() As Single

        Dim strNativeStack As String = System.String.Empty

        Try

            FloatArray(0) = nROCPeriod1
            FloatArray(1) = nROCPeriod2
            FloatArray(2) = nROCPeriod3
            FloatArray(3) = nROCPeriod4
            FloatArray(4) = nSMAPeriod1
            FloatArray(5) = nSMAPeriod2

            fSingleData = PluginData(PROC_TITLE, NEW_PLUGIN, FloatArray)

            Return fSingleData

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException _
              (IntPtr.Zero, strNativeStack) = True

            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
              ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Uses the same first six settings as KnowSureThing in the same slots, adds two histogram
    ''' periods in slots 6 and 7, and sends its own title.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("KSTH", "OTPring2008.CIndKnowSureThingHistogram", "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
    Public Function KnowSureThingHistogram(ByVal nROCPeriod1 As Integer, _
                                           ByVal nROCPeriod2 As Integer, _
                                           ByVal nROCPeriod3 As Integer, _
                                           ByVal nROCPeriod4 As Integer, _
                                           ByVal nSMAPeriod1 As Integer, _
                                           ByVal nSMAPeriod2 As Integer, _
                                           ByVal nHistPeriod1 As Integer, _
                                           ByVal nHistPeriod2 As Integer) As Single()

        Const PROC_TITLE As String = "Know Sure Thing Histogram"
        Const NEW_PLUGIN As Boolean = True

        ' An upper bound of 7 gives eight slots, two more than KnowSureThing.
        Dim FloatArray(7) As Single

        Dim fSingleData() As Single

        Dim strNativeStack As String = System.String.Empty

        Try

            FloatArray(0) = nROCPeriod1
            FloatArray(1) = nROCPeriod2
            FloatArray(2) = nROCPeriod3
            FloatArray(3) = nROCPeriod4
            FloatArray(4) = nSMAPeriod1
            FloatArray(5) = nSMAPeriod2
            FloatArray(6) = nHistPeriod1
            FloatArray(7) = nHistPeriod2

            fSingleData = PluginData(PROC_TITLE, NEW_PLUGIN, FloatArray)

            Return fSingleData

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException _
              (IntPtr.Zero, strNativeStack) = True

            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
              ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Takes no arguments, but the plugin still receives an array, just an empty one.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("GAMSOsc", "OTGMMA2008.CGAMSOInd", "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
    Public Function GAMSOscillator() As Single()

        Const PROC_TITLE As String = "GAMS Oscillator"
        Const NEW_PLUGIN As Boolean = True

        ' Dim FloatArray(-1) creates a zero-length array, not Nothing, so PluginData gets an array
        ' object even when there are no settings.
        Dim FloatArray(-1) As Single

        Dim fSingleData() As Single

        Dim strNativeStack As String = System.String.Empty

        Try

            fSingleData = PluginData(PROC_TITLE, NEW_PLUGIN, FloatArray)

            Return fSingleData

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException _
              (IntPtr.Zero, strNativeStack) = True

            ' The last LogError argument is False here as in every wrapper in this module.
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
              ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Three integer periods go into slots 0 to 2 in parameter order.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("GASep", "OTGMMA2008.CGASepInd", "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
    Public Function GASeparation(ByVal nPeriod1 As Integer, _
                                 ByVal nPeriod2 As Integer, _
                                 ByVal nPeriod3 As Integer) As Single()

        Const PROC_TITLE As String = "GA Separation"
        Const NEW_PLUGIN As Boolean = True

        Dim FloatArray(2) As Single

        Dim fSingleData() As Single

        Dim strNativeStack As String = System.String.Empty

        Try

            FloatArray(0) = nPeriod1
            FloatArray(1) = nPeriod2
            FloatArray(2) = nPeriod3

            fSingleData = PluginData(PROC_TITLE, NEW_PLUGIN, FloatArray)

            Return fSingleData

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException _
              (IntPtr.Zero, strNativeStack) = True

            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
              ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' GMMADivergence_Upper and GMMADivergence_Lower share the title, the CProperty class name and
    ''' the empty settings array. They differ only in the flag (True here, False below) and in being
    ''' marked Longs rather than Shorts.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("GMMAD_Upper", "OTGMMA2008.CGMMADInd", "Plugins", "", "", "", CProperty.enuLongsShorts.Longs)> _
    Public Function GMMADivergence_Upper() As Single()

        Const PROC_TITLE As String = "GMMAD Indicator"
        Const NEW_PLUGIN As Boolean = True

        Dim FloatArray(-1) As Single

        Dim fSingleData() As Single

        Dim strNativeStack As String = System.String.Empty

        Try

            fSingleData = PluginData(PROC_TITLE, NEW_PLUGIN, FloatArray)

            Return fSingleData

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException _
              (IntPtr.Zero, strNativeStack) = True

            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
              ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, False)

        End Try

    End Function

    <COTLanguageFunctions(), _
    CProperty("GMMAD_Lower", "OTGMMA2008.CGMMADInd", "Plugins", "", "", "", CProperty.enuLongsShorts.Shorts)> _
    Public Function GMMADivergence_Lower() As Single()

        Const PROC_TITLE As String = "GMMAD Indicator"
        ' False, unlike in the Upper wrapper; this flag is the only argument to PluginData that
        ' differs between the two calls.
        Const NEW_PLUGIN As Boolean = False

        Dim FloatArray(-1) As Single

        Dim fSingleData() As Single

        Dim strNativeStack As String = System.String.Empty

        Try

            fSingleData = PluginData(PROC_TITLE, NEW_PLUGIN, FloatArray)

            Return fSingleData

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException _
              (IntPtr.Zero, strNativeStack) = True

            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
              ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Sends a single period with the True flag.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("GMMAOsc", "OTGMMA2008.CGMMAOscilattor", "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
    Public Function GMMAOscillator(ByVal nPeriod As Integer) As Single()

        Const PROC_TITLE As String = "GMMA Oscillator"
        Const NEW_PLUGIN As Boolean = True

        ' Dim FloatArray(0) gives one slot, not an empty array.
        Dim FloatArray(0) As Single

        Dim fSingleData() As Single

        Dim strNativeStack As String = System.String.Empty

        Try

            FloatArray(0) = nPeriod

            fSingleData = PluginData(PROC_TITLE, NEW_PLUGIN, FloatArray)

            Return fSingleData

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException _
              (IntPtr.Zero, strNativeStack) = True

            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
              ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Like DarvasNirvana, DarvasClassic and DarvasClassicSR, its CProperty category is empty
    ''' rather than Plugins. It sends an empty array with the True flag.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("GMMA", "OTGMMA2008.CGMMAInd", "", "", "", "", CProperty.enuLongsShorts.Both)> _
     Public Function GMMA() As Single()

        Const PROC_TITLE As String = "GMMA"
        Const NEW_PLUGIN As Boolean = True

        Dim FloatArray(-1) As Single

        Dim fSingleData() As Single

        Dim strNativeStack As String = System.String.Empty

        Try

            fSingleData = PluginData(PROC_TITLE, NEW_PLUGIN, FloatArray)

            Return fSingleData

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException _
              (IntPtr.Zero, strNativeStack) = True

            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
              ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, False)

        End Try
    End Function

    ''' <summary>
    ''' DarvasNirvana, DarvasClassic and DarvasClassicSR share one layout, a single percentage in
    ''' slot 0 with the True flag; only the title and CProperty values differ.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("DarvasNirvana", "OTDBox2008.CDANInd", "", "", "", "", CProperty.enuLongsShorts.Both)> _
     Public Function DarvasNirvana(ByVal fWarningLinePercent As Single) As Single()

        Const PROC_TITLE As String = "Darvas Box Nirvana"
        Const NEW_PLUGIN As Boolean = True

        Dim FloatArray(0) As Single

        Dim fSingleData() As Single

        Dim strNativeStack As String = System.String.Empty

        Try

            ' The argument is already Single, so it is stored as given and a fractional percentage
            ' passes through intact.
            FloatArray(0) = fWarningLinePercent

            fSingleData = PluginData(PROC_TITLE, NEW_PLUGIN, FloatArray)

            Return fSingleData

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException _
              (IntPtr.Zero, strNativeStack) = True

            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
              ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, False)

        End Try

    End Function

    <COTLanguageFunctions(), _
    CProperty("DarvasClassic", "OTDBox2008.CDARInd", "", "", "", "", CProperty.enuLongsShorts.Both)> _
    Public Function DarvasClassic(ByVal fWarningLinePercent As Single) As Single()

        Const PROC_TITLE As String = "Darvas Box Classic"
        Const NEW_PLUGIN As Boolean = True

        Dim FloatArray(0) As Single

        Dim fSingleData() As Single

        Dim strNativeStack As String = System.String.Empty

        Try

            FloatArray(0) = fWarningLinePercent

            fSingleData = PluginData(PROC_TITLE, NEW_PLUGIN, FloatArray)

            Return fSingleData

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException _
              (IntPtr.Zero, strNativeStack) = True

            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
              ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, False)

        End Try

    End Function

    <COTLanguageFunctions(), _
    CProperty("DBCSR", "OTDBox2008.CDSRInd", "", "", "", "", CProperty.enuLongsShorts.Both)> _
    Public Function DarvasClassicSR(ByVal fWarningLinePercent As Single) As Single()

        ' The backslash is a literal character in the title; VB string literals have no escape
        ' sequences.
        Const PROC_TITLE As String = "Darvas Box Classic Support\Resistance"
        Const NEW_PLUGIN As Boolean = True

        Dim FloatArray(0) As Single

        Dim fSingleData() As Single

        Dim strNativeStack As String = System.String.Empty

        Try

            FloatArray(0) = fWarningLinePercent

            fSingleData = PluginData(PROC_TITLE, NEW_PLUGIN, FloatArray)

            Return fSingleData

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException _
              (IntPtr.Zero, strNativeStack) = True

            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
              ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Keeps the single-percentage layout of the other Darvas wrappers but uses the Plugins
    ''' category and passes False.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("DBCR", "OTDBox2008.CDSRIndResistance", "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
    Public Function DarvasBoxClassicResistance(ByVal fWarningLinePercent As Single) As Single()

        Const PROC_TITLE As String = "Darvas Box Classic Resistance"
        ' False here and in DarvasBoxClassicSupport, whereas the three Darvas wrappers above pass
        ' True.
        Const NEW_PLUGIN As Boolean = False

        Dim FloatArray(0) As Single

        Dim fSingleData() As Single

        Dim strNativeStack As String = System.String.Empty

        Try

            FloatArray(0) = fWarningLinePercent

            fSingleData = PluginData(PROC_TITLE, NEW_PLUGIN, FloatArray)

            Return fSingleData

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException _
              (IntPtr.Zero, strNativeStack) = True

            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
              ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Mirrors DarvasBoxClassicResistance with its own title and class name.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("DBCS", "OTDBox2008.CDSRIndSupport", "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
    Public Function DarvasBoxClassicSupport(ByVal fWarningLinePercent As Single) As Single()

        Const PROC_TITLE As String = "Darvas Box Classic Support"
        Const NEW_PLUGIN As Boolean = False

        Dim FloatArray(0) As Single

        Dim fSingleData() As Single

        Dim strNativeStack As String = System.String.Empty

        Try

            FloatArray(0) = fWarningLinePercent

            fSingleData = PluginData(PROC_TITLE, NEW_PLUGIN, FloatArray)

            Return fSingleData

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException _
              (IntPtr.Zero, strNativeStack) = True

            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
              ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Sends a period count in slot 0 with the False flag.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("FVEO", "OTFVE2008.CFVEOscillator", "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
    Public Function FVEOscillator(ByVal nPeriods As Integer) As Single()

        Const PROC_TITLE As String = "FVE Oscillator"
        Const NEW_PLUGIN As Boolean = False

        Dim FloatArray(0) As Single

        Dim fSingleData() As Single

        Dim strNativeStack As String = System.String.Empty

        Try

            FloatArray(0) = nPeriods

            fSingleData = PluginData(PROC_TITLE, NEW_PLUGIN, FloatArray)

            Return fSingleData

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException _
              (IntPtr.Zero, strNativeStack) = True

            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
              ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Four integer periods for CCI, trend, LSMA and TCCI fill slots 0 to 3 in parameter order.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("WoodiesCCI", "OTWoodiesCCI2008.CWoodiesCCI", "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
    Public Function WoodiesCCI(ByVal nCCIPeriods As Integer, _
                                 ByVal nTrendPeriods As Integer, _
                                 ByVal nLSMAPeriods As Integer, _
                                 ByVal nTCCIPeriods As Integer) As Single()

        Const PROC_TITLE As String = "Woodies CCI"
        Const NEW_PLUGIN As Boolean = False

        Dim FloatArray(3) As Single

        Dim fSingleData() As Single

        Dim strNativeStack As String = System.String.Empty

        Try

            FloatArray(0) = nCCIPeriods
            FloatArray(1) = nTrendPeriods
            FloatArray(2) = nLSMAPeriods
            FloatArray(3) = nTCCIPeriods

            fSingleData = PluginData(PROC_TITLE, NEW_PLUGIN, FloatArray)

            Return fSingleData

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException _
              (IntPtr.Zero, strNativeStack) = True

            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
              ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Calls IndicatorData instead of PluginData. Its title is a dotted, class-style name, its
    ''' CProperty class-name field is empty, its category is Indicator and its fourth CProperty
    ''' field is 0.
    ''' </summary>
    <COTLanguageFunctions(), _
        CProperty("FLOOR_PIV", "", "Indicator", "0", "", "", CProperty.enuLongsShorts.Both)> _
      Public Function FloorPivot(ByVal nLevel As Integer) As Single()

        ' IndicatorData receives this dotted name in the title position, so renaming it changes
        ' what IndicatorData is asked for.
        Const PROC_TITLE As String = "OTIndi2008.CFloorPivot"
        Const NEW_PLUGIN As Boolean = False

        ' Two slots: the level in slot 0 and a fixed -1 in slot 1.
        Dim FloatArray(1) As Single

        Dim fSingleData() As Single

        Dim strNativeStack As String = System.String.Empty

        Try

            ' Level 6 is remapped to 0 before it is stored, so FloorPivot(6) and FloorPivot(0)
            ' both put 0 in slot 0 and send identical requests. Every other value, negative ones
            ' included, passes through unchanged.
            If nLevel = 6 Then nLevel = 0

            FloatArray(0) = nLevel
            ' Slot 1 holds -1 on every call; no parameter lets the caller set it.
            FloatArray(1) = -1

            fSingleData = IndicatorData(PROC_TITLE, NEW_PLUGIN, FloatArray)

            Return fSingleData

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException _
              (IntPtr.Zero, strNativeStack) = True

            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
              ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Same two-slot layout and the same 6-to-0 level remap as FloorPivot; only the title and the
    ''' CProperty short name differ.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("FLOOR_PIVD", "", "Indicator", "0", "", "", CProperty.enuLongsShorts.Both)> _
   Public Function FloorPivotDaily(ByVal nLevel As Integer) As Single()

        Const PROC_TITLE As String = "OTIndi2008.CFloorPivotDaily"
        Const NEW_PLUGIN As Boolean = False

        Dim FloatArray(1) As Single

        Dim fSingleData() As Single

        Dim strNativeStack As String = System.String.Empty

        Try

            ' The same remap as in FloorPivot; for example, a level of 6 is sent as 0.
            If nLevel = 6 Then nLevel = 0

            FloatArray(0) = nLevel
            FloatArray(1) = -1

            fSingleData = IndicatorData(PROC_TITLE, NEW_PLUGIN, FloatArray)

            Return fSingleData

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException _
              (IntPtr.Zero, strNativeStack) = True

            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
              ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' A shorthand overload that forwards the level to the three-argument CamPivot with both
    ''' display options False. Both overloads carry identical attributes.
    ''' </summary>
    <COTLanguageFunctions(), _
     CProperty("CamPivot", "OTCamPivot2008.CindCamPivot", "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
    Public Function CamPivot(ByVal nLevel As Integer) As Single()

        Dim fSingleData() As Single
        Dim bCurrent As Boolean = False
        Dim bShowFirsSecond As Boolean = False

        Dim strNativeStack As String = System.String.Empty

        Try

            ' If the inner overload catches and logs an error, it returns Nothing, and this call
            ' returns that Nothing. An error the inner filter rejects reaches this Try and is
            ' filtered a second time here.
            fSingleData = CamPivot(nLevel, bCurrent, bShowFirsSecond)

            Return fSingleData

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException _
              (IntPtr.Zero, strNativeStack) = True

            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
              ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Sends the level and two Boolean options. The flag is a local variable set to False rather
    ''' than a constant, which has the same effect.
    ''' </summary>
    <COTLanguageFunctions(), _
     CProperty("CamPivot", "OTCamPivot2008.CindCamPivot", "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
    Public Function CamPivot(ByVal nLevel As Integer, _
                             ByVal bShowCurrent As Boolean, _
                             ByVal bShowFirstSecond As Boolean) As Single()

        Const PROC_TITLE As String = "CamPivot"
        ' An upper bound of 2 gives three slots: level, show-current and show-first-second.
        Dim FloatArray(2) As Single
        Dim fSingleData() As Single
        Dim bNewPlugin As Boolean = False

        Dim strNativeStack As String = System.String.Empty

        Try

            FloatArray(0) = nLevel
            ' Option Strict Off lets a Boolean go into a Single slot, and VB converts True to -1
            ' and False to 0, so CamPivot(2, True, False) sends {2, -1, 0}.
            FloatArray(1) = bShowCurrent
            FloatArray(2) = bShowFirstSecond

            fSingleData = PluginData(PROC_TITLE, bNewPlugin, FloatArray)

            Return fSingleData

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException _
              (IntPtr.Zero, strNativeStack) = True

            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
              ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Packs entry periods, exit periods, stop level and ATR periods. The stop level is the only
    ''' Single among them, so it keeps its fractional part while the rest are whole numbers.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("TTLong", "OTTurtle2008.CLongTurtleInd", "Plugins", "", "Turtle Trade Long Indicator", "", CProperty.enuLongsShorts.Both)> _
    Public Function LongTurtleProfit(ByVal nEntryPeriods As Integer, _
                                        ByVal nExitPeriods As Integer, _
                                        ByVal fStopLevel As Single, _
                                        ByVal nATRPeriods As Integer) As Single()

        Const PROC_TITLE As String = "Turtle Trade Long Indicator"
        Const NEW_PLUGIN As Boolean = False

        Dim FloatArray(3) As Single

        Dim fSingleData() As Single

        Dim strNativeStack As String = System.String.Empty

        Try
            ' Slot 2 holds the stop level, between the two period counts and the ATR periods; both
            ' Turtle wrappers use this order.
            FloatArray(0) = nEntryPeriods
            FloatArray(1) = nExitPeriods
            FloatArray(2) = fStopLevel
            FloatArray(3) = nATRPeriods

            fSingleData = PluginData(PROC_TITLE, NEW_PLUGIN, FloatArray)

            Return fSingleData

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException _
              (IntPtr.Zero, strNativeStack) = True

            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
              ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Same four-slot layout as LongTurtleProfit with its own title and class name; both Turtle
    ''' wrappers pass False.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("TTShort", "OTTurtle2008.CShortTurtleInd", "Plugins", "", "Turtle Trade Short Indicator", "", CProperty.enuLongsShorts.Both)> _
    Public Function ShortTurtleProfit(ByVal nEntryPeriods As Integer, _
                                           ByVal nExitPeriods As Integer, _
                                           ByVal fStopLevel As Single, _
                                           ByVal nATRPeriods As Integer) As Single()

        Const PROC_TITLE As String = "Turtle Trade Short Indicator"
        Const NEW_PLUGIN As Boolean = False

        Dim FloatArray(3) As Single

        Dim fSingleData() As Single

        Dim strNativeStack As String = System.String.Empty

        Try
            FloatArray(0) = nEntryPeriods
            FloatArray(1) = nExitPeriods
            FloatArray(2) = fStopLevel
            FloatArray(3) = nATRPeriods

            fSingleData = PluginData(PROC_TITLE, NEW_PLUGIN, FloatArray)

            Return fSingleData

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException _
              (IntPtr.Zero, strNativeStack) = True

            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
              ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' Five settings mix Singles and Integers: sensitivity, ATR periods, anchor, lookback and
    ''' minimum hump. It shares its title and CProperty class with HigherLow_Short but passes True
    ''' and is marked Longs.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("HLLH_Long", "OTARMSupport2008.CHigherLow", "Plugins", "", "", "", CProperty.enuLongsShorts.Longs)> _
    Public Function HigherLow_Long(ByVal fSensitivity As Single, _
                                   ByVal nATRPeriods As Integer, _
                                   ByVal fAnchor As Single, _
                                   ByVal nLookback As Integer, _
                                   ByVal fMinimumHump As Single) As Single()

        Const PROC_TITLE As String = "Higher Low Indicator"
        Const NEW_PLUGIN As Boolean = True

        Dim FloatArray(4) As Single

        Dim fSingleData() As Single

        Dim strNativeStack As String = System.String.Empty

        Try

            ' The slots alternate between fractional settings (0, 2, 4) and whole-number periods
            ' (1, 3), so a misplaced line would hand a fraction to a period slot.
            FloatArray(0) = fSensitivity
            FloatArray(1) = nATRPeriods
            FloatArray(2) = fAnchor
            FloatArray(3) = nLookback
            FloatArray(4) = fMinimumHump

            fSingleData = PluginData(PROC_TITLE, NEW_PLUGIN, FloatArray)

            Return fSingleData

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException _
              (IntPtr.Zero, strNativeStack) = True

            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
              ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, False)

        End Try

    End Function

    <COTLanguageFunctions(), _
    CProperty("HLLH_Short", "OTARMSupport2008.CHigherLow", "Plugins", "", "", "", CProperty.enuLongsShorts.Shorts)> _
    Public Function HigherLow_Short(ByVal fSensitivity As Single, _
                                       ByVal nATRPeriods As Integer, _
                                       ByVal fAnchor As Single, _
                                       ByVal nLookback As Integer, _
                                       ByVal fMinimumHump As Single) As Single()

        Const PROC_TITLE As String = "Higher Low Indicator"
        ' Same title and array as HigherLow_Long; this False flag is the only difference in what
        ' PluginData receives.
        Const NEW_PLUGIN As Boolean = False

        Dim FloatArray(4) As Single

        Dim fSingleData() As Single

        Dim strNativeStack As String = System.String.Empty

        Try

            FloatArray(0) = fSensitivity
            FloatArray(1) = nATRPeriods
            FloatArray(2) = fAnchor
            FloatArray(3) = nLookback
            FloatArray(4) = fMinimumHump

            fSingleData = PluginData(PROC_TITLE, NEW_PLUGIN, FloatArray)

            Return fSingleData

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException _
              (IntPtr.Zero, strNativeStack) = True

            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, _
              ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStack, False)

        End Try

    End Function

End Module
