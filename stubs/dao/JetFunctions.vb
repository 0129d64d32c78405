' Stand-in for the Jet expression service: the VBA functions that the program's Jet SQL calls (IIf, Nz, Format,
' Val, UCase, Left, Mid, Now, DateValue, ...), registered as SQLite functions named J_<name> (CJetSql maps them).
Option Strict Off
Imports System.Globalization
Imports Mono.Data.Sqlite

Namespace JetEngine

    Public NotInheritable Class CJetFunctions

        Private Shared Function IsNull(ByVal o As Object) As Boolean
            Return o Is Nothing OrElse TypeOf o Is DBNull
        End Function

        ''' <summary>An SQLite value as VBA sees it: ISO date text becomes a date.</summary>
        Private Shared Function V(ByVal o As Object) As Object
            Return CJetTypes.ToJet(o, 0)
        End Function

        Private Shared Function D(ByVal o As Object) As Date
            Return CJetTypes.ToDate(o)
        End Function

        Private Shared Function Truthy(ByVal o As Object) As Boolean
            If IsNull(o) Then Return False
            If TypeOf o Is String Then
                Dim n As Double
                If Double.TryParse(CStr(o), NumberStyles.Any, CultureInfo.InvariantCulture, n) Then Return n <> 0
                Return CBool(o)
            End If
            Return Convert.ToDouble(o) <> 0
        End Function

        ''' <summary>Results go back to SQLite in its storage form (dates as ISO text, True as -1).</summary>
        Private Shared Function R(ByVal o As Object) As Object
            Return CJetTypes.ToStore(o)
        End Function

        Public Shared Function Invoke(ByVal sName As String, ByVal a() As Object) As Object
            Dim n As Integer = If(a Is Nothing, 0, a.Length)
            Select Case sName
                Case "IIF" : Return If(Truthy(a(0)), a(1), a(2))
                Case "NZ"
                    If Not IsNull(a(0)) Then Return a(0)
                    Return If(n > 1, a(1), CObj(""))
                Case "SWITCH"
                    For i As Integer = 0 To n - 2 Step 2
                        If Truthy(a(i)) Then Return a(i + 1)
                    Next
                    Return DBNull.Value
                Case "CHOOSE"
                    Dim nIndex As Integer = CInt(Fix(Convert.ToDouble(a(0))))
                    If nIndex < 1 OrElse nIndex >= n Then Return DBNull.Value
                    Return a(nIndex)
                Case "ISNULL" : Return If(IsNull(a(0)), -1L, 0L)
                Case "NOW" : Return R(Date.Now)
                Case "DATE" : Return R(Date.Today)
                Case "TIME" : Return R(Date.FromOADate(Date.Now.TimeOfDay.TotalDays))
            End Select
            ' the rest return Null for a Null argument, as VBA's do in Jet
            For i As Integer = 0 To n - 1
                If IsNull(a(i)) AndAlso sName <> "FORMAT" Then Return DBNull.Value
            Next
            Select Case sName
                Case "FORMAT"
                    If IsNull(a(0)) Then Return DBNull.Value
                    If n < 2 Then Return Convert.ToString(V(a(0)))
                    ' Any third or fourth argument (firstdayofweek, firstweekofyear) is ignored in
                    ' this stub, unlike VBA's Format, which applies them to week-based date
                    ' formats.
                    Return Microsoft.VisualBasic.Strings.Format(V(a(0)), CStr(a(1)))
                Case "VAL" : Return Microsoft.VisualBasic.Conversion.Val(CStr(a(0)))
                Case "UCASE" : Return CStr(a(0)).ToUpper()
                Case "LCASE" : Return CStr(a(0)).ToLower()
                Case "LEFT" : Return Microsoft.VisualBasic.Strings.Left(CStr(V(a(0))), CInt(a(1)))
                Case "RIGHT" : Return Microsoft.VisualBasic.Strings.Right(CStr(V(a(0))), CInt(a(1)))
                Case "MID"
                    If n > 2 Then Return Microsoft.VisualBasic.Strings.Mid(CStr(V(a(0))), CInt(a(1)), CInt(a(2)))
                    Return Microsoft.VisualBasic.Strings.Mid(CStr(V(a(0))), CInt(a(1)))
                Case "LEN" : Return CLng(CStr(V(a(0))).Length)
                Case "INSTR"
                    ' When a start position is given, any fourth compare argument is ignored in
                    ' this stub and text comparison is always used, unlike VBA's InStr, which
                    ' honours that argument.
                    If n > 2 Then Return CLng(Microsoft.VisualBasic.Strings.InStr(CInt(a(0)), CStr(a(1)), CStr(a(2)), CompareMethod.Text))
                    Return CLng(Microsoft.VisualBasic.Strings.InStr(CStr(a(0)), CStr(a(1)), CompareMethod.Text))
                Case "STRCOMP" : Return CLng(Microsoft.VisualBasic.Strings.StrComp(CStr(a(0)), CStr(a(1)), If(n > 2 AndAlso CInt(a(2)) = 0, CompareMethod.Binary, CompareMethod.Text)))
                Case "SPACE" : Return New String(" "c, CInt(a(0)))
                Case "STR" : Return Microsoft.VisualBasic.Conversion.Str(V(a(0)))
                ' The code goes through ChrW and AscW in this stub, so the values 128 to 255 are
                ' read as Unicode. VBA's Chr and Asc map those values through the system ANSI code
                ' page instead.
                Case "CHR" : Return ChrW(CInt(a(0))).ToString()
                Case "ASC" : Return CLng(AscW(CStr(a(0))))
                Case "DATEVALUE" : Return R(D(a(0)).Date)
                Case "YEAR" : Return CLng(D(a(0)).Year)
                Case "MONTH" : Return CLng(D(a(0)).Month)
                Case "DAY" : Return CLng(D(a(0)).Day)
                Case "HOUR" : Return CLng(D(a(0)).Hour)
                Case "MINUTE" : Return CLng(D(a(0)).Minute)
                Case "SECOND" : Return CLng(D(a(0)).Second)
                ' Any second firstdayofweek argument is ignored in this stub, so Sunday always
                ' gives 1, unlike VBA's Weekday, which counts from the day that argument names.
                Case "WEEKDAY" : Return CLng(D(a(0)).DayOfWeek) + 1
                Case "DATEADD" : Return R(Microsoft.VisualBasic.DateAndTime.DateAdd(CStr(a(0)), Convert.ToDouble(a(1)), D(a(2))))
                ' Any fourth or fifth argument (firstdayofweek, firstweekofyear) is dropped in
                ' this stub, unlike VBA's DateDiff, which uses them for the "ww" and "w"
                ' intervals.
                Case "DATEDIFF" : Return Microsoft.VisualBasic.DateAndTime.DateDiff(CStr(a(0)), D(a(1)), D(a(2)))
                Case "DATESERIAL" : Return R(Microsoft.VisualBasic.DateAndTime.DateSerial(CInt(a(0)), CInt(a(1)), CInt(a(2))))
                Case "CINT" : Return CLng(CShort(V(a(0))))
                Case "CLNG" : Return CLng(CInt(V(a(0))))
                ' All three give a plain Double in this stub. VBA's CSng rounds to single
                ' precision and CCur rounds to four decimal places, which this stub does not do.
                Case "CDBL", "CSNG", "CCUR" : Return CDbl(V(a(0)))
                Case "CSTR" : Return CStr(V(a(0)))
                Case "CDATE" : Return R(D(a(0)))
                Case "CBOOL" : Return If(Truthy(a(0)), -1L, 0L)
                Case "INT" : Return Math.Floor(Convert.ToDouble(V(a(0))))
                Case "FIX" : Return Math.Truncate(Convert.ToDouble(V(a(0))))
                Case "SGN" : Return CLng(Math.Sign(Convert.ToDouble(V(a(0)))))
                ' A negative argument gives NaN here from Math.Sqrt, unlike VBA's Sqr, which
                ' raises an invalid procedure call error.
                Case "SQR" : Return Math.Sqrt(Convert.ToDouble(a(0)))
            End Select
            Throw New NotSupportedException(sName)
        End Function

    End Class

    <SqliteFunction(Name:="J_IIF", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetIIF
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("IIF", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_NZ", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetNZ
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("NZ", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_FORMAT", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetFORMAT
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("FORMAT", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_VAL", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetVAL
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("VAL", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_UCASE", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetUCASE
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("UCASE", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_LCASE", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetLCASE
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("LCASE", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_LEFT", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetLEFT
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("LEFT", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_RIGHT", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetRIGHT
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("RIGHT", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_MID", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetMID
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("MID", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_LEN", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetLEN
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("LEN", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_INSTR", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetINSTR
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("INSTR", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_NOW", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetNOW
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("NOW", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_DATE", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetDATE
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("DATE", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_TIME", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetTIME
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("TIME", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_DATEVALUE", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetDATEVALUE
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("DATEVALUE", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_YEAR", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetYEAR
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("YEAR", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_MONTH", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetMONTH
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("MONTH", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_DAY", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetDAY
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("DAY", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_HOUR", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetHOUR
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("HOUR", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_MINUTE", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetMINUTE
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("MINUTE", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_SECOND", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetSECOND
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("SECOND", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_WEEKDAY", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetWEEKDAY
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("WEEKDAY", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_DATEADD", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetDATEADD
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("DATEADD", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_DATEDIFF", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetDATEDIFF
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("DATEDIFF", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_DATESERIAL", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetDATESERIAL
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("DATESERIAL", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_CINT", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetCINT
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("CINT", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_CLNG", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetCLNG
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("CLNG", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_CDBL", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetCDBL
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("CDBL", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_CSNG", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetCSNG
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("CSNG", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_CSTR", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetCSTR
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("CSTR", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_CDATE", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetCDATE
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("CDATE", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_CBOOL", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetCBOOL
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("CBOOL", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_CCUR", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetCCUR
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("CCUR", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_INT", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetINT
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("INT", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_FIX", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetFIX
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("FIX", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_SGN", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetSGN
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("SGN", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_SQR", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetSQR
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("SQR", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_ISNULL", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetISNULL
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("ISNULL", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_SPACE", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetSPACE
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("SPACE", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_STR", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetSTR
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("STR", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_CHR", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetCHR
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("CHR", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_ASC", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetASC
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("ASC", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_STRCOMP", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetSTRCOMP
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("STRCOMP", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_SWITCH", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetSWITCH
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("SWITCH", args)
        End Function
    End Class

    <SqliteFunction(Name:="J_CHOOSE", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnJetCHOOSE
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return CJetFunctions.Invoke("CHOOSE", args)
        End Function
    End Class

End Namespace
