' Exposes technical indicators as functions of the scripting language, each as a pair of
' overloads. The short overload reads the current symbol's price arrays from SymbolData and
' forwards them to the long overload, which takes explicit arrays. The long overload asks
' moIndicators to compute over the whole array, passing start 0 and the input length as the count;
' the routine fills a ByRef output array and returns a success flag. On success the output goes
' through CleanData. On failure _SetVBAFailure(True) is raised and a zero-filled array of the
' input length is returned instead. Every method wraps its work in a filtered Catch that logs
' managed and native stack details.
Option Strict Off
Option Explicit On

Imports AlbeTix
Imports AlbeTix.modOTError
Imports System.Runtime.InteropServices
Imports System.Math
Imports Editor

Partial Public Module _modIndicators

    ''' <summary>
    ''' Positive volume index over explicit close and volume arrays. There is no short overload
    ''' reading SymbolData, so the caller supplies both series.
    ''' </summary>
    <Editor.CProperty("PVI", "OTIndi2008.CPosVolIndex", "Indicator", , , "C,V")> _
    <Editor.COTLanguageFunctions()> _
    Public Function PositiveVolumeIndex(ByVal afClose() As Single, ByVal afVolume() As Single) As Single()
        ' Declared outside the Try so both the When filter and the Catch body can reach it.
        ' FilterNativeException receives it during filtering, and the handler appends whatever
        ' text it holds to the logged stack trace.
        Dim sNativeStack As String = String.Empty
        Try
            Dim afResult() As Single
            Dim bRet As Boolean

            ' Only afClose.Length is passed as the count, so afVolume is read over the same index
            ' range and is expected to be at least as long. If afClose is Nothing, .Length throws
            ' before the call, and that exception goes to the same filter.
            bRet = moIndicators.indPosVolumeIndex(0, afClose.Length, afClose, afVolume, afResult)
            ' A True return means afResult was filled by the call. Only that array goes through
            ' CleanData; the fallback array built below does not.
            If (bRet = True) Then
                CleanData(afResult)
            Else
                ' The failure flag is the caller's only sign that the numbers are not real. The
                ' ReDim builds an array with as many elements as the input, all 0.0. For example,
                ' 250 closes give indices 0 to 249. An empty input gives ReDim(-1), which is an
                ' empty array.
                _SetVBAFailure(True)
                ReDim afResult(afClose.Length - 1)
            End If

            ' Assignment happens last, so if any earlier step throws and the exception is caught,
            ' the function returns Nothing. Nothing is the default for an unassigned
            ' array-returning function.
            PositiveVolumeIndex = afResult

        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            ' The When clause runs before the stack unwinds. An exception for which
            ' FilterNativeException returns False is not caught here and propagates to the caller.
            ' Err.Number and Err.Description are whatever the Err object holds once the Catch is
            ' entered.
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack)
        End Try
    End Function

    ''' <summary>
    ''' Price oscillator on the current symbol's closes. The two period counts are forwarded
    ''' unchanged to the array overload.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("PRO", "OTIndi2008.CPriceOscillator", "Indicator", , , "C")> _
    Public Function PriceOscillator(ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            ' Overload resolution picks the three-argument version, because the first argument is
            ' a Single array. This is a forward to that version, not recursion into this function.
            PriceOscillator = PriceOscillator(SymbolData.ArrClose, nPeriods1, nPeriods2)
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack)
        End Try
    End Function

    <Editor.CProperty("PRO", "OTIndi2008.CPriceOscillator", "Indicator", , , "C")> _
    <Editor.COTLanguageFunctions()> _
    Public Function PriceOscillator(ByVal afData() As Single, ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            Dim afResult() As Single
            Dim bRet As Boolean

            ' Neither period count is validated here. Any range or ordering rules between
            ' nPeriods1 and nPeriods2 are left to indPriceOscillator, and a rejected input
            ' surfaces as the zero-filled fallback.
            bRet = moIndicators.indPriceOscillator(0, afData.Length, afData, nPeriods1, nPeriods2, afResult)
            If (bRet = True) Then
                CleanData(afResult)
            Else
                _SetVBAFailure(True)
                ReDim afResult(afData.Length - 1)
            End If

            PriceOscillator = afResult

        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack)
        End Try
    End Function

    ''' <summary>
    ''' Rate of change on the current symbol's closes over nPeriods bars.
    ''' </summary>
    <Editor.CProperty("ROC", "OTIndi2008.CPriceRateChange", "Indicator", , , "C")> _
    <Editor.COTLanguageFunctions()> _
    Public Function PriceRateOfChange(ByVal nPeriods As Integer) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            PriceRateOfChange = PriceRateOfChange(SymbolData.ArrClose, nPeriods)
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack)
        End Try
    End Function

    <Editor.CProperty("ROC", "OTIndi2008.CPriceRateChange", "Indicator", , , "C")> _
    <Editor.COTLanguageFunctions()> _
    Public Function PriceRateOfChange(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            Dim afResult() As Single
            Dim bRet As Boolean

            ' The whole series is processed in one call, with start 0 and count afData.Length. The
            ' period is checked only by the indicator routine itself.
            bRet = moIndicators.indPriceRateOfChange(0, afData.Length, afData, nPeriods, afResult)
            If (bRet = True) Then
                CleanData(afResult)
            Else
                _SetVBAFailure(True)
                ReDim afResult(afData.Length - 1)
            End If

            PriceRateOfChange = afResult

        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack)
        End Try
    End Function

    ''' <summary>
    ''' High-side random walk value for the current symbol. All three price arrays are needed,
    ''' because the underlying routine consumes high, low and close together.
    ''' </summary>
    <Editor.CProperty("RWI_HIGH", "OTIndi2008.CRandomWalk", "Indicator", , , "H,L,C", Editor.CProperty.enuLongsShorts.None)> _
    <Editor.COTLanguageFunctions()> _
    Public Function RandomWalkHigh(ByVal nLBMin As Integer, ByVal nLBMax As Integer) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            RandomWalkHigh = RandomWalkHigh(SymbolData.ArrHigh, _
                                           SymbolData.ArrLow, _
                                           SymbolData.ArrClose, _
                                           nLBMin, nLBMax)
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack)
        End Try
    End Function

    ''' <summary>
    ''' Array overload of the high-side random walk. nLBMin and nLBMax are passed through as the
    ''' minimum and maximum lookback bounds without any checks here.
    ''' </summary>
    <Editor.CProperty("RWI_HIGH", "OTIndi2008.CRandomWalk", "Indicator", , , "H,L,C", Editor.CProperty.enuLongsShorts.None)> _
    <Editor.COTLanguageFunctions()> _
    Public Function RandomWalkHigh(ByVal afHigh() As Single, _
                                  ByVal afLow() As Single, _
                                  ByVal afClose() As Single, _
                                  ByVal nLBMin As Integer, ByVal nLBMax As Integer) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            Dim afHighOut() As Single
            Dim afLowOut() As Single
            Dim afCloseOut() As Single
            Dim bRet As Boolean

            ' indRandomWalk fills three outputs in one call. This overload keeps only afHighOut
            ' and discards the low and close outputs. The count comes from afHigh.Length alone, so
            ' afLow and afClose are read over the same range.
            bRet = moIndicators.indRandomWalk _
                (0, afHigh.Length, afHigh, afLow, afClose, _
                nLBMin, nLBMax, _
                afHighOut, afLowOut, afCloseOut)
            If (bRet = True) Then
                CleanData(afHighOut)
            Else
                _SetVBAFailure(True)
                ' The fallback is sized from afHigh, the same array that supplied the count, so a
                ' failed call still returns one element per input bar.
                ReDim afHighOut(afHigh.Length - 1)
            End If

            RandomWalkHigh = afHighOut

        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack)
        End Try
    End Function

    ''' <summary>
    ''' Low-side random walk for the current symbol. It differs from RandomWalkHigh in which output
    ''' it returns and in the enuLongsShorts value in its attribute.
    ''' </summary>
    <Editor.CProperty("RWI_LOW", "OTIndi2008.CRandomWalk", "Indicator", , , "H,L,C", Editor.CProperty.enuLongsShorts.Long)> _
    <Editor.COTLanguageFunctions()> _
    Public Function RandomWalkLow(ByVal nLBMin As Integer, ByVal nLBMax As Integer) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            RandomWalkLow = RandomWalkLow(SymbolData.ArrHigh, _
                                           SymbolData.ArrLow, _
                                           SymbolData.ArrClose, _
                                           nLBMin, nLBMax)
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack)
        End Try
    End Function

    <Editor.CProperty("RWI_LOW", "OTIndi2008.CRandomWalk", "Indicator", , , "H,L,C", Editor.CProperty.enuLongsShorts.Long)> _
    <Editor.COTLanguageFunctions()> _
    Public Function RandomWalkLow(ByVal afHigh() As Single, _
                                  ByVal afLow() As Single, _
                                  ByVal afClose() As Single, _
                                  ByVal nLBMin As Integer, ByVal nLBMax As Integer) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            Dim afHighOut() As Single
            Dim afLowOut() As Single
            Dim afCloseOut() As Single
            Dim bRet As Boolean

            ' This is the same call as in RandomWalkHigh, repeated in full. A script that uses
            ' both the high and low sides pays for two complete computations.
            bRet = moIndicators.indRandomWalk _
                (0, afHigh.Length, afHigh, afLow, afClose, _
                nLBMin, nLBMax, _
                afHighOut, afLowOut, afCloseOut)

            If (bRet = True) Then
                ' Only afLowOut is cleaned and returned here. afHighOut and afCloseOut are
                ' computed but dropped.
                CleanData(afLowOut)
            Else
                _SetVBAFailure(True)
                ReDim afLowOut(afHigh.Length - 1)
            End If

            RandomWalkLow = afLowOut

        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack)
        End Try
    End Function

    ''' <summary>
    ''' Relative strength of the current symbol's closes against the symbol named by sRefSymbol,
    ''' always in enuUnitType.ePercent units.
    ''' </summary>
    <Editor.CProperty("RS", "OTIndi2008.CRelativeStrength", "Indicator", , , "", Editor.CProperty.enuLongsShorts.Short)> _
    <Editor.COTLanguageFunctions()> _
    Public Function RelativeStrength(ByVal nPeriods As Integer, ByVal sRefSymbol As String) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            RelativeStrength = RelativeStrength(SymbolData.ArrClose, nPeriods, sRefSymbol)
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack)
        End Try
    End Function

    <Editor.CProperty("RS", "OTIndi2008.CRelativeStrength", "Indicator", , , "", Editor.CProperty.enuLongsShorts.Short)> _
    <Editor.COTLanguageFunctions()> _
    Public Function RelativeStrength(ByVal afData() As Single, ByVal nPeriods As Integer, ByVal sRefSymbol As String) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            Dim afResult() As Single
            Dim bRet As Boolean

            ' The argument order differs from the other routines: the period and unit come before
            ' the arrays. The reference series is whatever GetClose returns for sRefSymbol, and it
            ' is fetched inside the argument list. If that lookup throws, the same Catch filter
            ' handles it. Only afData.Length is passed, so the reference series is read over the
            ' same index range.
            bRet = moIndicators.indRelativeStrength(0, afData.Length, nPeriods, enuUnitType.ePercent, afData, GetClose(sRefSymbol), afResult)
            If (bRet = True) Then
                CleanData(afResult)
            Else
                _SetVBAFailure(True)
                ReDim afResult(afData.Length - 1)
            End If

            RelativeStrength = afResult

        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack)
        End Try
    End Function

    ''' <summary>
    ''' Variant of RelativeStrength where the caller chooses the enuUnitType instead of getting the
    ''' fixed ePercent.
    ''' </summary>
    <Editor.CProperty("RS", "OTIndi2008.CRelativeStrength", "Indicator", """$SPX""", , , Editor.CProperty.enuLongsShorts.Short)> _
    <Editor.COTLanguageFunctions()> _
    Public Function RelativeStrength(ByVal nPeriods As Integer, ByVal sRefSymbol As String, ByVal nUnit As enuUnitType) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            RelativeStrength = RelativeStrength(SymbolData.ArrClose, nPeriods, sRefSymbol, nUnit)
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack)
        End Try
    End Function

    ''' <summary>
    ''' Array overload with an explicit unit. Apart from nUnit replacing the constant ePercent, it
    ''' behaves exactly like the three-argument array version.
    ''' </summary>
    <Editor.CProperty("RS", "OTIndi2008.CRelativeStrength", "Indicator", """$SPX""", , , Editor.CProperty.enuLongsShorts.Short)> _
    <Editor.COTLanguageFunctions()> _
    Public Function RelativeStrength(ByVal afData() As Single, ByVal nPeriods As Integer, ByVal sRefSymbol As String, ByVal nUnit As enuUnitType) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            Dim afResult() As Single
            Dim bRet As Boolean

            ' nUnit is passed straight through, so any enuUnitType value reaches the indicator
            ' routine. A value that routine does not support can only show up as a False return.
            bRet = moIndicators.indRelativeStrength(0, afData.Length, nPeriods, nUnit, afData, GetClose(sRefSymbol), afResult)
            If (bRet = True) Then
                CleanData(afResult)
            Else
                _SetVBAFailure(True)
                ReDim afResult(afData.Length - 1)
            End If

            RelativeStrength = afResult

        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack)
        End Try
    End Function

    ''' <summary>
    ''' Relative strength index on the current symbol's closes over nPeriods bars.
    ''' </summary>
    <Editor.CProperty("RSI", "OTIndi2008.CRelStrengthIndex", "Indicator", , , "C")> _
    <Editor.COTLanguageFunctions()> _
    Public Function RelativeStrengthIndex(ByVal nPeriods As Integer) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            RelativeStrengthIndex = RelativeStrengthIndex(SymbolData.ArrClose, nPeriods)
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack)
        End Try
    End Function

    <Editor.CProperty("RSI", "OTIndi2008.CRelStrengthIndex", "Indicator", , , "C")> _
    <Editor.COTLanguageFunctions()> _
    Public Function RelativeStrengthIndex(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            Dim afResult() As Single
            Dim bRet As Boolean

            ' The data array comes before the period here, unlike indRelativeStrength. When adding
            ' new calls, check each routine's parameter order.
            bRet = moIndicators.indRelStrengthIndex(0, afData.Length, afData, nPeriods, afResult)
            If (bRet = True) Then
                CleanData(afResult)
            Else
                _SetVBAFailure(True)
                ReDim afResult(afData.Length - 1)
            End If

            RelativeStrengthIndex = afResult

        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack)
        End Try
    End Function

    ''' <summary>
    ''' Relative volatility index on the current symbol's closes. It takes two period counts:
    ''' nPeriods and lStdDevPeriods.
    ''' </summary>
    <Editor.CProperty("RVI", "OTIndi2008.CRelativeVolatilityIndex", "Indicator", , , "C")> _
    <Editor.COTLanguageFunctions()> _
    Public Function RelativeVolatilityIndex(ByVal nPeriods As Integer, ByVal lStdDevPeriods As Integer) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            RelativeVolatilityIndex = RelativeVolatilityIndex(SymbolData.ArrClose, nPeriods, lStdDevPeriods)
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack)
        End Try
    End Function

    <Editor.CProperty("RVI", "OTIndi2008.CRelativeVolatilityIndex", "Indicator", , , "C")> _
    <Editor.COTLanguageFunctions()> _
    Public Function RelativeVolatilityIndex(ByVal afData() As Single, ByVal nPeriods As Integer, _
                                        ByVal lStdDevPeriods As Integer) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            Dim afResult() As Single
            Dim bRet As Boolean

            ' Both period counts go through in the order nPeriods, then lStdDevPeriods. Swapping
            ' them at a call site would still compile, because both are Integers.
            bRet = moIndicators.indRelativeVolatilityIndex(0, afData.Length, afData, nPeriods, lStdDevPeriods, afResult)
            If (bRet = True) Then
                CleanData(afResult)
            Else
                _SetVBAFailure(True)
                ReDim afResult(afData.Length - 1)
            End If

            RelativeVolatilityIndex = afResult

        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack)
        End Try
    End Function

    ''' <summary>
    ''' Running average price of the current symbol's closes. It has no period parameter.
    ''' </summary>
    <Editor.CProperty("RAP", "OTIndi2008.CRunningAveragePrice", "Indicator", , , "C")> _
    <Editor.COTLanguageFunctions()> _
    Public Function RunningAveragePrice() As Single()
        Dim sNativeStack As String = String.Empty
        Try
            RunningAveragePrice = RunningAveragePrice(SymbolData.ArrClose)
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack)
        End Try
    End Function

    <Editor.CProperty("RAP", "OTIndi2008.CRunningAveragePrice", "Indicator", , , "C")> _
    <Editor.COTLanguageFunctions()> _
    Public Function RunningAveragePrice(ByVal afData() As Single) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            Dim afResult() As Single
            Dim bRet As Boolean

            ' Only the data and its length are passed. The result depends on nothing but the input
            ' series.
            bRet = moIndicators.indRunningAveragePrice(0, afData.Length, afData, afResult)
            If (bRet = True) Then
                CleanData(afResult)
            Else
                _SetVBAFailure(True)
                ReDim afResult(afData.Length - 1)
            End If

            RunningAveragePrice = afResult

        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack)
        End Try
    End Function

    ''' <summary>
    ''' Standard deviation of the current symbol's closes over a window of nPeriods bars.
    ''' </summary>
    <Editor.CProperty("STD", "OTIndi2008.CStandardDev", "Indicator", , , "C")> _
    <Editor.COTLanguageFunctions()> _
    Public Function StandardDeviation(ByVal nPeriods As Integer) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            StandardDeviation = StandardDeviation(SymbolData.ArrClose, nPeriods)
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack)
        End Try
    End Function

    <Editor.CProperty("STD", "OTIndi2008.CStandardDev", "Indicator", , , "C")> _
    <Editor.COTLanguageFunctions()> _
    Public Function StandardDeviation(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            Dim afResult() As Single
            Dim bRet As Boolean

            ' indStdDev is called over the full series. Whatever the routine writes for leading
            ' bars that lack a full window passes through CleanData before it is returned.
            bRet = moIndicators.indStdDev(0, afData.Length, afData, nPeriods, afResult)
            If (bRet = True) Then
                CleanData(afResult)
            Else
                _SetVBAFailure(True)
                ReDim afResult(afData.Length - 1)
            End If

            StandardDeviation = afResult

        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack)
        End Try
    End Function

    ''' <summary>
    ''' Lower standard error band on the current symbol's closes. It takes a regression period, a
    ''' smoothing period and an offset.
    ''' </summary>
    <Editor.CProperty("SEB_LOWER", , "Indicator", "14, 14, 0", , "C", Editor.CProperty.enuLongsShorts.Long)> _
    <Editor.COTLanguageFunctions()> _
    Public Function StandardErrorBandLower(ByVal nLRPeriods As Integer, ByVal nSmoothingPeriods As Integer, ByVal nOffset As Integer) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            StandardErrorBandLower = StandardErrorBandLower(SymbolData.ArrClose, nLRPeriods, nSmoothingPeriods, nOffset)
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack)
        End Try
    End Function

    ''' <summary>
    ''' Array overload of the lower band. The regression period, smoothing period and offset are
    ''' passed through unchanged.
    ''' </summary>
    <Editor.CProperty("SEB_LOWER", , "Indicator", "14, 14, 0", , "C", Editor.CProperty.enuLongsShorts.Long)> _
    <Editor.COTLanguageFunctions()> _
    Public Function StandardErrorBandLower(ByVal afData() As Single, ByVal nLRPeriods As Integer, ByVal nSmoothingPeriods As Integer, ByVal nOffset As Integer) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            Dim afLowerOut() As Single
            Dim afUpperOut() As Single
            Dim afLROut() As Single
            Dim bRet As Boolean

            ' indStandardErrorBands fills the lower band, the upper band and the regression line
            ' in one call. This function keeps only afLowerOut, so getting the other two lines
            ' needs another call.
            bRet = moIndicators.indStandardErrorBands(0, afData.Length, afData, nLRPeriods, nSmoothingPeriods, nOffset, afLowerOut, afUpperOut, afLROut)
            If (bRet = True) Then
                CleanData(afLowerOut)
            Else
                _SetVBAFailure(True)
                ' As elsewhere, failure yields afData.Length zeros. A chart using this band would
                ' show a flat line at zero rather than no data.
                ReDim afLowerOut(afData.Length - 1)
            End If

            StandardErrorBandLower = afLowerOut

        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack)
        End Try
    End Function

End Module
