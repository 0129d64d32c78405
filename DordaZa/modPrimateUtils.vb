' Converts futures symbols between two notations, maps futures month codes to calendar month
' names, and picks one of two continuous-contract history sources for a root symbol. A continuous
' contract written with a ".." suffix is later stripped back to its root, and history is loaded
' from both "/root" and "root.CC". The loader and the end-date function choose between these two
' sources with the same rules. In every function, an exception that FilterNativeException accepts
' is logged with the native info appended, and the function then returns its type's default
' (Nothing or False).
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports AlbeTix.modOTError
Imports AlbeTix.enuSymbolType
Imports OTUtility2008.modFileIO
Imports OTUtility2008.modDateTime

Imports DordaZa.modNSDataStorage
Imports DordaZa.modDataGlobal

Public Module modPrimateUtils

    Public Function SymbolPrimateToNirvana(ByVal sSymbol As String, ByVal nSymbolType As AlbeTix.enuSymbolType) As String

        Dim sNativeInfo As String = String.Empty

        Try
            ' Only futures are translated; any other symbol type is returned unchanged.
            If nSymbolType <> enuSymbolType.enuFuture Then
                Return sSymbol
            End If

            If IsPrimateContinuousContract(sSymbol) Then
                ' Continuous contracts get the base symbol with a ".." suffix (e.g. NG -> NG..)
                Return GetPrimateContinuousContractBase(sSymbol) & ".."
            End If

            ' Futures that are not continuous contracts are rebuilt from their parsed parts.
            Return FutureContractPrimateToNirvana(sSymbol)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Function FutureContractPrimateToNirvana(ByVal sSymbol As String) As String

        Dim sNativeInfo As String = String.Empty
        Dim sRoot As String = Nothing, sMonthCode As String = Nothing, sYear As String = Nothing

        Try
            ' ParseFutureContract fills the root, month code and year through ByRef arguments.
            ParseFutureContract(sSymbol, sRoot, sMonthCode, sYear)
            ' Only the character at index 1 of the parsed year is appended, so a year string
            ' shorter than two characters throws and falls to the catch below.
            Return sRoot & sMonthCode & sYear(1)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Function MonthCodeToCalendar(ByVal sMonthCode As String) As String

        Dim sNativeInfo As String = String.Empty

        Try
            ' Only the first character is checked, without regard to case, so "z" and "Zxx" both
            ' give "Dec"; an empty string throws.
            Select Case Char.ToUpper(sMonthCode(0))
                Case "F"c
                    Return "Jan"
                Case "G"c
                    Return "Feb"
                Case "H"c
                    Return "Mar"
                Case "J"c
                    Return "Apr"
                Case "K"c
                    Return "May"
                Case "M"c
                    Return "Jun"
                Case "N"c
                    Return "Jul"
                Case "Q"c
                    Return "Aug"
                Case "U"c
                    Return "Sep"
                Case "V"c
                    Return "Oct"
                Case "X"c
                    Return "Nov"
                Case "Z"c
                    Return "Dec"
                Case Else
                    ' The thrown exception goes through the same filtered catch, so a logged
                    ' invalid code returns Nothing.
                    Throw New OTUtility2008.CException("Invalid month code: " & sMonthCode)
            End Select

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Loads bars for a continuous contract from both source symbols and returns the better set
    ''' through atBars and nNumBars, or False with an empty array if neither source has bars.
    ''' </summary>
    Public Function LoadContinuousContractHistory(ByVal tSymbol As TypeSymbol, ByVal dEndDate As Date, ByVal nMaxNumBars As Integer, ByRef atBars() As TypeBar, ByRef nNumBars As Integer) As Boolean

        Dim atCCBars() As TypeBar = Nothing, atSlashBars() As TypeBar = Nothing
        Dim nNumCCBars As Integer, nNumSlashBars As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            ' Drops the last two characters, the ".." suffix, so "NG.." gives root "NG"; a symbol
            ' shorter than two characters throws.
            Dim sRoot As String = tSymbol.sSymbol.Substring(0, tSymbol.sSymbol.Length - 2)

            ' The same tSymbol is reused for both loads, with only sSymbol changed before each
            ' call.
            tSymbol.sSymbol = "/" & sRoot
            LoadHistory(tSymbol, dEndDate, nMaxNumBars, atSlashBars, nNumSlashBars)

            tSymbol.sSymbol = sRoot & ".CC"
            LoadHistory(tSymbol, dEndDate, nMaxNumBars, atCCBars, nNumCCBars)

            If nNumSlashBars = 0 And nNumCCBars = 0 Then
                atBars = New TypeBar() {}
                nNumBars = 0
                Return False
            End If

            ' A source with no bars is never chosen. Otherwise the later last bar wins, then the
            ' larger bar count, and a full tie goes to ".CC". For example, if both end on the same
            ' date with 500 ".CC" bars and 480 "/" bars, ".CC" is used.
            If nNumCCBars = 0 Then
                atBars = atSlashBars
                nNumBars = nNumSlashBars
            ElseIf nNumSlashBars = 0 Then
                atBars = atCCBars
                nNumBars = nNumCCBars
            ElseIf atCCBars(nNumCCBars - 1).dDate > atSlashBars(nNumSlashBars - 1).dDate Then
                atBars = atCCBars
                nNumBars = nNumCCBars
            ElseIf atSlashBars(nNumSlashBars - 1).dDate > atCCBars(nNumCCBars - 1).dDate Then
                atBars = atSlashBars
                nNumBars = nNumSlashBars
            ElseIf nNumCCBars > nNumSlashBars Then
                atBars = atCCBars
                nNumBars = nNumCCBars
            ElseIf nNumSlashBars > nNumCCBars Then
                atBars = atSlashBars
                nNumBars = nNumSlashBars
            Else
                atBars = atCCBars
                nNumBars = nNumCCBars
            End If

            Return True

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Finds which source symbol has the newest data and its last bar date, using the same choice
    ''' rules as LoadContinuousContractHistory. It loads full history from each source, so keep the
    ''' two functions in step.
    ''' </summary>
    Public Function DetermineContinuousContractEndDate(ByVal tSymbol As TypeSymbol, ByRef tCCSymbol As TypeSymbol, ByRef dEndDate As Date) As Boolean

        Dim atCCBars() As TypeBar = Nothing, atSlashBars() As TypeBar = Nothing
        Dim nNumCCBars As Integer, nNumSlashBars As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            ' Same suffix stripping as in LoadContinuousContractHistory, with the same failure on
            ' short symbols.
            Dim sRoot As String = tSymbol.sSymbol.Substring(0, tSymbol.sSymbol.Length - 2)

            ' tCCSymbol starts as tSymbol; only its sSymbol is set afterward, to the chosen
            ' source.
            tCCSymbol = tSymbol

            Dim sCCSymbol As String
            Dim sSlashSymbol As String = "/" & sRoot

            tSymbol.sSymbol = sSlashSymbol
            ' Date.MaxValue and Integer.MaxValue ask for every bar, so the last element holds the
            ' newest date.
            LoadHistory(tSymbol, Date.MaxValue, Integer.MaxValue, atSlashBars, nNumSlashBars)

            sCCSymbol = sRoot & ".CC"
            tSymbol.sSymbol = sCCSymbol
            LoadHistory(tSymbol, Date.MaxValue, Integer.MaxValue, atCCBars, nNumCCBars)

            ' When neither source has data, dEndDate becomes Date.MinValue and tCCSymbol keeps the
            ' input symbol.
            If nNumSlashBars = 0 And nNumCCBars = 0 Then
                dEndDate = Date.MinValue
                Return False
            End If

            If nNumCCBars = 0 Then
                tCCSymbol.sSymbol = sSlashSymbol
                dEndDate = atSlashBars(nNumSlashBars - 1).dDate
            ElseIf nNumSlashBars = 0 Then
                tCCSymbol.sSymbol = sCCSymbol
                dEndDate = atCCBars(nNumCCBars - 1).dDate
            ElseIf atCCBars(nNumCCBars - 1).dDate > atSlashBars(nNumSlashBars - 1).dDate Then
                tCCSymbol.sSymbol = sCCSymbol
                dEndDate = atCCBars(nNumCCBars - 1).dDate
            ElseIf atSlashBars(nNumSlashBars - 1).dDate > atCCBars(nNumCCBars - 1).dDate Then
                tCCSymbol.sSymbol = sSlashSymbol
                dEndDate = atSlashBars(nNumSlashBars - 1).dDate
            ElseIf nNumCCBars > nNumSlashBars Then
                tCCSymbol.sSymbol = sCCSymbol
                dEndDate = atCCBars(nNumCCBars - 1).dDate
            ElseIf nNumSlashBars > nNumCCBars Then
                tCCSymbol.sSymbol = sSlashSymbol
                dEndDate = atSlashBars(nNumSlashBars - 1).dDate
            Else
                tCCSymbol.sSymbol = sCCSymbol
                dEndDate = atCCBars(nNumCCBars - 1).dDate
            End If

            Return True

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

End Module
