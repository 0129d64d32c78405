' Evaluates compiled technical formulas against a symbol's stored end-of-day history and manages
' the formula text files that feed the script IDE. Initialize prepares the shared history file and
' creates one data-provider object. Evaluate loads history into that same provider and rejects
' data whose last bar is stale before passing it to the formula. SaveFormulaToVBAPath writes
' formula files into a per-list folder under AppPath\VBA\Lists, Compile asks the IDE to build that
' list, and the two delete methods remove the files. Exceptions accepted by
' modOTError.FilterNativeException are logged rather than rethrown, so a failing Boolean member
' returns False.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices

Imports dao

Imports AlbeTix
Imports OTEditor2008
Imports OTUtility2008
Imports OTVBA2008
Imports OTIndicators2008

Public Class CTechnicalScans

    ' CLASS OVERHEAD CODE 
    '=================================================
    '
#Region "CTechnicalScans Class Overhead"

    ' CLASS PROPERTIES
    '=================================================
    '
    Public ReadOnly Property IsInitialized() As Boolean
        Get
            Dim sMSG As String = String.Empty

            Try

                IsInitialized = mbInitialized

            Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sMSG)
                ' The log entry appends whatever native details the filter placed in sMSG to the
                ' managed stack trace; the same handler pattern is repeated in every member below.
                modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMSG, False)
            End Try

        End Get
    End Property

#End Region

    ' PUBLIC CLASS FUNCTIONS
    '=================================================
    '
#Region "CTechnicalScans Public TECHNICAL FORMULA List Functions"

    ''' <summary>
    ''' Evaluate, Compile and SaveFormulaToVBAPath call this lazily when mbInitialized is False. It
    ''' becomes True only after CreateDP returns, so a missing goDPMgr leaves the instance
    ''' uninitialized and each later call retries.
    ''' </summary>
    Public Sub Initialize()
        Dim sMSG As String = String.Empty

        Try

            ' On a first call this does nothing because mbInitialized is still False; on a repeat
            ' call it terminates the history file before it is set up again.
            Terminate()

            ' The lists' formulas are compiled by the script IDE from its Lists folder.
            msVBAPath = AppPath & "\VBA\Lists"

            ' temp - load this here because when using the list they 
            '  may not be loaded yet
            modDataGlobal.goOneHistoryFile.Initialize(True)

            ' A missing history file is created, and an existing one is loaded only if it isn't
            ' already loaded.
            If Not modDataGlobal.goOneHistoryFile.Exists Then
                modDataGlobal.goOneHistoryFile.Create()
            ElseIf Not modDataGlobal.goOneHistoryFile.Loaded Then
                modDataGlobal.goOneHistoryFile.Load()
            End If

            ' Leaving here keeps moDP Nothing, which makes Evaluate return False.
            If goDPMgr Is Nothing Then
                Exit Sub
            End If

            ' A single weekly stock provider is built once with a fixed symbol; Evaluate
            ' overwrites its symbol and price arrays on every call, so all evaluations share this
            ' object.
            moDP = CType(goDPMgr.CreateDP("DELL", "US", "NASDAQ", enuSymbolType.sytStock, _
                   enuPeriodicity.ptyWeekly, 1S), COTDPBase)


            mbInitialized = True

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sMSG)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMSG, False)
        End Try
    End Sub

    Public Sub Terminate()
        Dim sMSG As String = String.Empty

        Try

            ' Stops Terminate on an uninitialized instance from terminating the shared history
            ' file.
            If Not mbInitialized Then
                Exit Sub
            End If

            modDataGlobal.goOneHistoryFile.Terminate()
            mbInitialized = False

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sMSG)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMSG, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when history loads, its last bar is current enough, and the formula itself
    ''' returns True; every early exit yields False.
    ''' </summary>
    Public Function Evaluate(ByVal tSymbol As modNSDataStorage.TypeSymbol, ByVal oFormula As OTVBA2008.CVBATechnicalFormula) As Boolean
        Dim sMSG As String = String.Empty
        Dim atDate() As Date = Nothing
        Dim afHighs() As Single = Nothing
        Dim afLows() As Single = Nothing
        Dim afOpens() As Single = Nothing
        Dim afCloses() As Single = Nothing
        Dim afVolumes() As Single = Nothing
        Dim afUnadjustedCloses() As Single = Nothing
        Dim lNumBars As Integer
        Dim dDate As Date

        Try

            If Not mbInitialized Then Initialize()
            If moDP Is Nothing Then
                Evaluate = False
                Exit Function
            End If

            ' need to now use the as of date because historical data may lag .1 second behind todays date
            '  causing the data considering the most current day as one of the previous days
            If (goProfile.FixedMarketDate) Or (goGlobals.LabModeBegin) Then
                ' In fixed-market-date or lab mode, history is read as of the program's current
                ' time; otherwise Date.MinValue is passed to LoadHistory.
                dDate = goGlobals.OT_Now
            Else
                dDate = Date.MinValue
            End If

            ' Retrieve history from the OneEODHistory file  (make sure to leave this asofdate as it was passed in)

            If Not goOneHistoryFile.LoadHistory(tSymbol, dDate, atDate, afOpens, afHighs, afLows, afCloses, afVolumes, afUnadjustedCloses, lNumBars) Then
                ' Bad history - this data may not be historical.
                Evaluate = False
                Exit Function
            End If

            ' The newest bar must not be earlier than the reference date. In fixed or lab mode,
            ' only the calendar day is compared, so a last bar dated one day before the as-of day
            ' fails. Otherwise the full value of gdStocksLastCompleteDate is the bound.
            If (goProfile.FixedMarketDate) Or (goGlobals.LabModeBegin) Then
                ' compare date without time
                If Not CompareDates(atDate(lNumBars - 1).Date, dDate.Date) >= 0 Then
                    Evaluate = False
                    Exit Function
                End If
            Else
                If Not CompareDates(atDate(lNumBars - 1), gdStocksLastCompleteDate) >= 0 Then
                    Evaluate = False
                    Exit Function
                End If
            End If

            ' The symbol is set before the price arrays, so the shared provider describes the
            ' symbol being evaluated when the formula runs.
            moDP.SetSymbol(tSymbol.sSymbol, tSymbol.sCountry, tSymbol.sExchange, tSymbol.nType)
            moDP.SetPriceArr(lNumBars, afOpens, afHighs, afLows, afCloses, afVolumes, atDate, afUnadjustedCloses)

            ' Generate indicators for the requested symbol with the loaded history.
            Evaluate = oFormula.Evaluate(CType(moDP, CNSDPBase), goIndiLib)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sMSG)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMSG, False)
        End Try
    End Function

    ''' <summary>
    ''' sCompileErrors is filled by the IDE. When goIDE is Nothing, the method returns and leaves
    ''' the caller's string unchanged.
    ''' </summary>
    Public Sub Compile(ByVal sListName As String, ByRef sCompileErrors As String)
        Dim sMSG As String = String.Empty

        Try

            If Not mbInitialized Then Initialize()

            ' this saves all the added formula files for
            If OTVBA2008.modGlobals.goIDE Is Nothing Then Exit Sub
            OTVBA2008.modGlobals.goIDE.Compile(enuVBACompileProject.VBAProjectOTFormula, sListName, False, False, True, False, Date.MinValue, sCompileErrors)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sMSG)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMSG, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes msVBAPath\sListName\sFormulaName.TXT and overwrites any existing file. DeleteList
    ''' removes only files that begin with the list name plus "_", so formula names need that prefix
    ''' to be removed with their list.
    ''' </summary>
    Public Function SaveFormulaToVBAPath(ByVal sListName As String, ByVal sFormulaName As String, ByVal sFormulaText As String) As Boolean
        Dim sMSG As String = String.Empty

        Try

            If Not mbInitialized Then Initialize()

            Dim oWriter As StreamWriter
            Dim sWriteValue As String
            Dim sVBAFormulaDirectory As String

            ' Relies on msVBAPath from Initialize, so the lazy Initialize call above must come
            ' first.
            sVBAFormulaDirectory = msVBAPath & "\" & sListName

            If Not Directory.Exists(sVBAFormulaDirectory) Then
                IO.Directory.CreateDirectory(sVBAFormulaDirectory)
            End If

            oWriter = New StreamWriter(sVBAFormulaDirectory & "\" & sFormulaName & ".TXT", False)

            ' Line breaks are turned into spaces so the whole expression stays on one Return line.
            ' For example, "Close > Open" + CRLF + "And Volume > 0" becomes "Return Close > Open
            ' And Volume > 0" beneath the #TechnicalFormula header.
            sWriteValue = "#TechnicalFormula" & vbCrLf & "Return " & sFormulaText.Replace(vbCrLf, " ")

            oWriter.Write(sWriteValue)

            oWriter.Close()

            SaveFormulaToVBAPath = True

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sMSG)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMSG, False)
        End Try
    End Function

    ''' <summary>
    ''' Unlike the methods above, this does not call Initialize, so msVBAPath must already be set.
    ''' Only the list's prefixed .TXT files are deleted, and the folder itself is kept.
    ''' </summary>
    Public Sub DeleteList(ByVal oList As CSymbolList)
        Dim sMSG As String = String.Empty

        Try
            Dim oFiles As FileInfo()
            Dim nIndex As Integer
            Dim oListDirectory As DirectoryInfo

            oListDirectory = New DirectoryInfo(msVBAPath & "\" & oList.ListFileName & "\")
            If Not oListDirectory.Exists Then Exit Sub
            ' With ListFileName "Growth", the pattern is "Growth_*.TXT".
            oFiles = oListDirectory.GetFiles(oList.ListFileName & "_" & "*.TXT")

            For nIndex = 0 To oFiles.Length - 1
                File.Delete(oFiles(nIndex).FullName)
            Next

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sMSG)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMSG, False)
        End Try
    End Sub


    ''' <summary>
    ''' Looks only at .TXT files directly in the Lists folder; per-list subfolders created by
    ''' SaveFormulaToVBAPath are not searched.
    ''' </summary>
    Public Sub DeleteAllTechnicalFormulaLists()
        Dim sMSG As String = String.Empty

        Try
            Dim oFiles As FileInfo()
            Dim nIndex As Integer
            Dim oDirectory As DirectoryInfo

            oDirectory = New DirectoryInfo(msVBAPath)
            If Not oDirectory.Exists Then Exit Sub
            oFiles = oDirectory.GetFiles("*.TXT")

            For nIndex = 0 To oFiles.Length - 1
                Try
                    ' A file that denies access is skipped so the loop goes on with the rest;
                    ' other exceptions end the whole loop through the outer handler.
                    File.Delete(oFiles(nIndex).FullName)
                Catch ex As UnauthorizedAccessException

                End Try
            Next

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sMSG)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMSG, False)
        End Try
    End Sub


#End Region

#Region "CTechnicalScans Property Procedures"

    ''' <summary>
    ''' Set only at the end of a successful Initialize and cleared by Terminate; it is the
    ''' lazy-initialization guard.
    ''' </summary>
    Private mbInitialized As Boolean
    Private mnSymbolType As enuSymbolType
    ''' <summary>
    ''' The root folder of the list formula files, assigned in Initialize.
    ''' </summary>
    Private msVBAPath As String
    ''' <summary>
    ''' The shared provider that Evaluate reloads for each symbol; it stays Nothing when no provider
    ''' manager is available.
    ''' </summary>
    Private moDP As COTDPBase

#End Region

End Class
