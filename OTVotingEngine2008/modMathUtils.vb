' Provides tolerance-based comparisons that return -1, 0 or 1, along with small numeric helpers
' for price precision, percent change, clamping, factorials and boolean text. ComparePrices,
' CompareSingleToDouble, CompareDoubleToSingle and CompareSinglesPct all route through
' CompareSingles or CompareDoubles. Every routine wraps its body in a Try whose filter is
' FilterNativeException, and only exceptions passing that filter are caught and sent to LogError.
' After such a catch, the function returns its type's default of 0 or False, which a caller cannot
' tell apart from a real "equal" or "not a boolean" result.
Option Explicit
Option Strict Off

Imports System.Runtime.InteropServices
Imports AlbeTix.modOTError

Public Module modMathUtils

#Region "Constants"
    ''' <summary>
    ''' Used as the tolerance by ComparePrices and CompareSinglesPct, so prices within one cent
    ''' count as equal.
    ''' </summary>
    Public Const PRICE_EPSILON As Single = 0.01

    ''' <summary>
    ''' CompareDoubles uses this fallback whenever the caller passes a precision of zero or less.
    ''' </summary>
    Public Const DEFAULT_DOUBLE_PRECISION As Double = 0.00001
#End Region

#Region "Comparison functions"

    ''' <summary>
    ''' Example: 10.004 against 10.0 gives 0, while 10.02 against 10.0 gives 1, because the gap is
    ''' not below 0.01.
    ''' </summary>
    Public Function ComparePrices(ByVal fPrice1 As Single, ByVal fPrice2 As Single) As Integer

        Dim sNativeError As String = String.Empty

        Try
            ComparePrices = CompareSingles(fPrice1, fPrice2, PRICE_EPSILON)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try

    End Function

    ''' <summary>
    ''' The Single is widened to Double before the subtraction, so its binary error shows up. A
    ''' Single 0.1 becomes about 0.10000000149, and against a Double 0.1 with precision 1e-9 the
    ''' result is -1, not 0.
    ''' </summary>
    Public Function CompareDoubleToSingle(ByVal dDouble As Double, ByVal fSingle As Single, ByVal dPrecision As Double) As Integer

        Dim sNativeError As String = String.Empty

        Try
            CompareDoubleToSingle = CompareDoubles(dDouble, fSingle, dPrecision)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try

    End Function

    Public Function CompareSingleToDouble(ByVal fSingle As Single, ByVal dDouble As Double, ByVal dPrecision As Double) As Integer

        Dim sNativeError As String = String.Empty

        Try
            CompareSingleToDouble = CompareDoubles(fSingle, dDouble, dPrecision)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try

    End Function

#End Region
#Region "Single Comparison function"
    ''' <summary>
    ''' Unlike CompareDoubles, this uses the precision exactly as given, with no fallback default.
    ''' If either value is NaN, both tests fail and the result is 1.
    ''' </summary>
    Public Function CompareSingles(ByVal fValue1 As Single, ByVal fValue2 As Single, ByVal fPrecission As Single) As Integer

        Dim fDelta As Single
        Dim sNativeError As String = String.Empty

        Try
            fDelta = fValue1 - fValue2

            If System.Math.Abs(fDelta) < fPrecission Then
                CompareSingles = 0
            ElseIf fDelta < 0 Then
                CompareSingles = -1
            Else
                CompareSingles = 1
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Function
#End Region
#Region "Double Comparison Function"
    ''' <summary>
    ''' Example with the default precision: 1.000004 against 1.0 gives 0, and 1.00002 against 1.0
    ''' gives 1.
    ''' </summary>
    Public Function CompareDoubles(ByVal dValue1 As Double, ByVal dValue2 As Double, ByVal dPrecision As Double) As Integer

        Dim dDelta As Double
        Dim sNativeError As String = String.Empty

        Try
            If dPrecision <= 0 Then
                dPrecision = DEFAULT_DOUBLE_PRECISION
            End If

            dDelta = dValue1 - dValue2

            If System.Math.Abs(dDelta) < dPrecision Then
                CompareDoubles = 0
            ElseIf dDelta < 0 Then
                CompareDoubles = -1
            Else
                CompareDoubles = 1
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Function
#End Region
#Region "Misc Math Functions"
    ''' <summary>
    ''' Derives the number of decimals to show from record nRec's open, high, low and close, with a
    ''' floor that depends on the last record's close rather than nRec's. An out-of-range nRec
    ''' returns 2.
    ''' </summary>
    Public Function GetDPPricePrecission(ByVal oDP As AlbeTix.CNSDPBase, ByVal nRec As Integer) As Integer
        Dim fPriceTst As Single
        Dim nNumDec As Integer
        Dim sNativeError As String = String.Empty

        Try
            If nRec < 0 Or nRec >= oDP.NumRec Then
                GetDPPricePrecission = 2
                Exit Function
            End If

            ' NumDecimals caps at 8, so this maximum is never more than 8.
            nNumDec = System.Math.Max(NumDecimals(oDP.Open(nRec)), _
                                      System.Math.Max(NumDecimals(oDP.High(nRec)), _
                                                      System.Math.Max(NumDecimals(oDP.Low(nRec)), NumDecimals(oDP.Close(nRec)))))

            ' Example: a last close of 1.5 with two-decimal prices gives 4; a close of 25.125
            ' gives max(2, 3), which is 3.
            fPriceTst = oDP.Close(oDP.NumRec - 1)
            Select Case True
                Case fPriceTst < 2
                    GetDPPricePrecission = System.Math.Max(4, nNumDec)
                Case fPriceTst < 10
                    GetDPPricePrecission = System.Math.Max(3, nNumDec)
                Case Else
                    GetDPPricePrecission = System.Math.Max(2, nNumDec)
            End Select
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Function

    ''' <summary>
    ''' Turns a ratio into a percent change: 1.05 gives 5 and 0.9 gives -10, apart from Single
    ''' rounding.
    ''' </summary>
    Public Function MakePercent(ByVal fValue As Single) As Single

        Dim sNativeError As String = String.Empty

        Try
            MakePercent = (fValue - 1) * 100
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Function

    ''' <summary>
    ''' fMaxPct is a fraction, not a percent: 0.05 means 5%. The 0.01 tolerance lets the move exceed
    ''' it by up to one percentage point and still count as within.
    ''' </summary>
    Public Function CompareSinglesPct(ByVal fValue1 As Single, ByVal fValue2 As Single, ByVal fMaxPct As Single) As Integer

        Dim fDeltaPct As Single
        Dim sNativeError As String = String.Empty

        Try
            ' Single division by a zero fValue1 gives Infinity or NaN rather than an exception, so
            ' the result is then 1, or -1 when fValue2 is negative.
            fDeltaPct = (fValue2 - fValue1) / fValue1

            ' Example: 100 to 105.5 gives 0.055, within 0.01 of 0.05, so 0. Going from 100 to 108
            ' gives 0.08, which returns 1.
            If CompareSingles(System.Math.Abs(fDeltaPct), fMaxPct, PRICE_EPSILON) <= 0 Then
                CompareSinglesPct = 0
            ElseIf fDeltaPct < 0 Then
                CompareSinglesPct = -1
            Else
                CompareSinglesPct = 1
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Function

    ''' <summary>
    ''' Clamps val in place. When min exceeds max, the min test runs last, so val ends at min.
    ''' Example: 15 with range 0 to 10 becomes 10.
    ''' </summary>
    Public Sub IntRangeCheck(ByRef val As Integer, ByVal min As Integer, ByVal max As Integer)
        Dim sNativeError As String = String.Empty

        Try
            If val > max Then val = max
            If val < min Then val = min
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Any nBase of 1 or less, negatives included, returns 1. Double overflow does not throw, so
    ''' 171 and above return Infinity.
    ''' </summary>
    Public Function Factorial(ByVal nBase As Integer) As Double
        Dim nIndex As Integer
        Dim dRet As Double

        Dim sNativeError As String = String.Empty

        Try
            dRet = 1.0#
            For nIndex = nBase To 2 Step -1
                dRet *= nIndex
            Next nIndex

            Factorial = dRet
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Function

    ''' <summary>
    ''' Matches "True" or "False" ignoring case but without trimming, so " true" returns False.
    ''' </summary>
    Public Function IsBool(ByVal sData As String) As Boolean
        Dim sNativeError As String = String.Empty

        Try
            IsBool = (StrComp(Boolean.FalseString, sData, CompareMethod.Text) = 0) _
               Or (StrComp(Boolean.TrueString, sData, CompareMethod.Text) = 0)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Function

    ''' <summary>
    ''' Counts decimal places by multiplying by 10 until the fractional part falls below 1e-8,
    ''' stopping at 8. Example: 12.25 becomes 122.5 and then 1225, giving 2.
    ''' </summary>
    Public Function NumDecimals(ByVal fNumber As Double) As Integer
        Dim nIndex As Integer

        Dim sNativeError As String = String.Empty

        Try
            ' The floor is rounded through Single before subtracting. A Single price widened to
            ' Double, such as 0.1, never reaches a small enough fraction and reports 8.
            Do While nIndex < 8 And (System.Math.Abs(fNumber - CSng(System.Math.Floor(fNumber))) > 0.00000001)
                fNumber *= 10
                nIndex += 1
            Loop

            NumDecimals = nIndex
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Function
#End Region
End Module
