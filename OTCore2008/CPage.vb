' Keeps the chart windows of one tab page in a 1-based array of tChart records and moves them
' between the "Charts" table of the profile database and live frmChart windows. Initialize fills
' the records from the table without creating windows. Show then opens or reveals the windows and
' afterwards clears the array through Reset, so the open forms become the only copy of the layout.
' Hide, Save and CloseCharts rebuild the array from the visible open forms through
' UpdateChartInformation. Save then writes the rebuilt records back to the table, and custom
' templates go into their own tables.
Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008
Imports OTReportingEngine2008
Imports OTToolbars2008

''' <summary>
''' A CPage object contains attributes of a single Tab page.
''' A tab page hosts, arranges, and manages the display
''' of all its contained charts.
''' </summary>
<ComClass("A96AB48B-18B2-435f-8C19-07FE2843D86E", "61B792AA-025C-41ff-8F17-8FF61F495F86")> _
Public Class CPage

    ''' <summary>
    ''' Everything needed to rebuild one chart window. This covers the symbol key (symbol, country,
    ''' exchange, type), the timeframe, lock and synchronization settings, the window geometry and
    ''' state, and the live form when one exists.
    ''' </summary>
    Private Structure tChart
        Dim sSymbol As String 'String identifiers used to index
        Dim sCountry As String 'into the symbols database
        Dim sExchange As String
        Dim nSymbolType As enuSymbolType
        Dim sTemplate As String 'Template name
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Short
        Dim nChartDays As Integer
        Dim dRightDate As Date
        Dim nLockType As enuLockType
        Dim bLockTimeFrame As Boolean
        Dim nSynchronizationIndex As Integer
        Dim fTop As Single
        Dim fLeft As Single
        Dim fWidth As Single
        Dim fHeight As Single
        Dim nWindowState As System.Windows.Forms.FormWindowState
        Dim fChart As frmChart
    End Structure

    ''' <summary>
    ''' Only slots 1 to mnNumCharts are used. Slot 0 is never read, and ReDim matCharts(1) with a
    ''' count of 0 means an empty page.
    ''' </summary>
    Private matCharts() As tChart
    ''' <summary>
    ''' Count of valid slots in matCharts. It is kept separately because the array's upper bound can
    ''' be larger than the count after Reset or RemoveChart.
    ''' </summary>
    Private mnNumCharts As Integer
    Private mbShown As Boolean 'True if chart window is shown; else False
    Private msTabCaption As String

    ''' <summary>
    ''' Closes all of the charts that are associated with this page.
    ''' </summary>
    ''' <remarks>This is merely a guarntee that all of the charts linked to this page are closed.  This method
    ''' doesn't verify that they've been closed in a graceful manner (such as notifying the 
    ''' database that they've been closed.  This method should only be used for cleanup upon forced
    ''' termination of the program.</remarks>
    Public Sub CloseCharts()
        ' FilterNativeException fills this while its filter runs. Because of the When clause, only
        ' exceptions the filter accepts are logged and swallowed; any other exception propagates
        ' to the caller.
        Dim sNativeError As String = String.Empty
        Try

            Dim nChart As Integer
            ' Rebuilds the list from every visible chart form, so the loops below reach each one
            ' even if the array had been cleared by Show.
            UpdateChartInformation()
            For nChart = 1 To mnNumCharts
                ' All charts are hidden before any is closed, so no chart repaints or reactivates
                ' while its neighbours close.
                matCharts(nChart).fChart.Hide()
            Next nChart

            For nChart = 1 To mnNumCharts
                matCharts(nChart).fChart.Close()
            Next nChart

            ' Refreshing again after closing leaves the list holding only the chart forms that are
            ' still visible, normally none.
            UpdateChartInformation()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub


    ''' <summary>
    ''' The number of charts that are hosted
    ''' on this tab page.
    ''' </summary>
    Public Property NumCharts() As Integer
        Get
            Dim sNativeError As String = String.Empty
            Try

                ' When the filter swallows an exception, the getter falls through and returns 0.
                Return mnNumCharts

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
            End Try
        End Get
        Set(ByVal nNumCharts As Integer)
            Dim nChart As Integer

            ' Setting the current count is a no-op, so existing forms are not closed and
            ' recreated.
            If mnNumCharts = nNumCharts Then Exit Property

            'Close charts that no longer exist
            For nChart = nNumCharts + 1 To mnNumCharts
                ' When the count shrinks, for example from 5 to 3, the forms in slots 4 and 5 are
                ' closed and released before the array is cut down.
                If Not matCharts(nChart).fChart Is Nothing Then
                    matCharts(nChart).fChart.Close()
                    matCharts(nChart).fChart = Nothing
                End If
            Next nChart

            ' Preserve keeps the records and forms in the surviving slots. On growth, the new
            ' slots start as empty tChart values.
            ReDim Preserve matCharts(nNumCharts)

            'Create new charts
            For nChart = mnNumCharts + 1 To nNumCharts
                ' Slots added on growth get a new, unconfigured form. Their symbol and geometry
                ' fields stay empty until set elsewhere.
                matCharts(nChart).fChart = New frmChart
            Next nChart

            mnNumCharts = nNumCharts

        End Set
    End Property

    ''' <summary>
    ''' Retrieves a specific form object
    ''' from this collection
    ''' </summary>
    ''' <param name="nIndex">Index of object (1..n)</param>
    Public ReadOnly Property Charts(ByVal nIndex As Integer) As frmChart
        Get
            Dim sNativeError As String = String.Empty
            Try

                ' Valid indexes run from 1 to NumCharts. The result is Nothing for a slot that has
                ' no form yet, as happens after Initialize.
                Return matCharts(nIndex).fChart

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Initializes this page
    ''' </summary>
    ''' <remarks>Loads the state of charts into the list</remarks>
    Public Sub Initialize(ByVal nTab As Integer)
        Dim sNativeError As String = String.Empty
        Try
            'First of all, make sure Charts table exists
            UpdateChartsTable()

            'Load charts
            Dim qdf As String
            Dim rdo As dao.Recordset
            Dim dpPeriod As CPeriod
            ' Only the rows saved for this tab index are loaded.
            qdf = "SELECT * FROM Charts WHERE [tab] = " & CStr(nTab)
            rdo = goGlobals.gdbProfile.OpenRecordset(qdf, dao.RecordsetTypeEnum.dbOpenDynaset)

            ' The count restarts at 0, so any records already held are replaced rather than
            ' appended to.
            mnNumCharts = 0
            If rdo.RecordCount > 0 Then
                rdo.MoveFirst()
                Do While Not rdo.EOF
                    mnNumCharts = mnNumCharts + 1

                    ReDim Preserve matCharts(mnNumCharts)
                    ' Looks up the stored periodicity and compression pair. If no matching period
                    ' exists, the chart falls back to one-minute bars.
                    dpPeriod = goVote.Period(CInt(rdo.Fields("periodicity").Value), CShort(rdo.Fields("Compression").Value))
                    If dpPeriod Is Nothing Then dpPeriod = goVote.Period(enuPeriodicity.OneMin)

                    matCharts(mnNumCharts).sSymbol = CStr(rdo.Fields("symbol").Value)
                    matCharts(mnNumCharts).sCountry = CStr(rdo.Fields("Country").Value)
                    matCharts(mnNumCharts).sExchange = CStr(rdo.Fields("Exchange").Value)
                    matCharts(mnNumCharts).nSymbolType = CType(rdo.Fields("SymbolType").Value, enuSymbolType)
                    matCharts(mnNumCharts).nLockType = CType(rdo.Fields("LockSymbol").Value, enuLockType)
                    matCharts(mnNumCharts).bLockTimeFrame = CBool(rdo.Fields("LockTimeFrame").Value)
                    matCharts(mnNumCharts).nSynchronizationIndex = CInt(rdo.Fields("SynchronizationIndex").Value)
                    matCharts(mnNumCharts).sTemplate = CStr(rdo.Fields("Template").Value)
                    ' The right date is recomputed from the current time in the chart's trading
                    ' period. The RightDate column written by Save is not read back here.
                    matCharts(mnNumCharts).dRightDate = goTradePeriodMgr.DefaultTP(dpPeriod.Periodicity, dpPeriod.Compression).MakeTradeDate(goGlobals.OT_Now())
                    'window position
                    matCharts(mnNumCharts).nPeriodicity = dpPeriod.Periodicity
                    matCharts(mnNumCharts).nCompression = dpPeriod.Compression
                    matCharts(mnNumCharts).fTop = CSng(rdo.Fields("top").Value)
                    matCharts(mnNumCharts).fLeft = CSng(rdo.Fields("left").Value)
                    matCharts(mnNumCharts).fWidth = CSng(rdo.Fields("width").Value)
                    matCharts(mnNumCharts).fHeight = CSng(rdo.Fields("height").Value)
                    ' The fChart field of each loaded record stays Nothing, which makes Show
                    ' create the window through LoadChart.
                    matCharts(mnNumCharts).nWindowState = CType(rdo.Fields("windowstate").Value, System.Windows.Forms.FormWindowState)
                    matCharts(mnNumCharts).nChartDays = CInt(rdo.Fields("chartdays").Value)

                    rdo.MoveNext()
                Loop  'end do while loop
            End If    'end of if
            rdo.Close()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Is the 'page' visible
    ''' </summary>
    Public ReadOnly Property Visible() As Boolean
        Get
            Dim sNativeError As String = String.Empty
            Try

                Return mbShown

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Shows this page  by making charts on this tab visible
    ''' </summary>
    Public Sub Show()
        Dim sNativeError As String = String.Empty
        Try
            Dim nIndexMax As Integer
            Dim rdo As dao.Recordset
            Dim nChart As Integer
            Dim bModeChanged As Boolean

            ' Calling Show twice in a row does nothing until Hide clears mbShown.
            If mbShown Then
                Exit Sub
            End If

            ' DON'T SHOW CHARTS WHILE PRINTING

            If goGlobals.Mode = enuMode.ePrintPreview Or goGlobals.Mode = enuMode.ePrint Then
                Exit Sub
            End If

            Try

                ' bModeChanged becomes True when the process is marked done and at least one chart
                ' still needs its window created. ProcessIsDone is then held False while loading
                ' and restored in the Finally block.
                If goProcess.ProcessIsDone Then
                    For nChart = 1 To mnNumCharts
                        bModeChanged = bModeChanged Or (matCharts(nChart).fChart Is Nothing)
                    Next
                End If

                If bModeChanged Then
                    goProcess.ProcessIsDone = False
                End If

                rdo = goGlobals.gdbProfile.OpenRecordset("FocusList")
                ' The FocusList table is searched by its SymbolKey index. A chart whose symbol is
                ' not found there is skipped and gets no window.
                rdo.Index = "SymbolKey"

                'Load charts
                nIndexMax = 0
                For nChart = 1 To mnNumCharts
                    rdo.Seek("=", matCharts(nChart).sSymbol)
                    If Not rdo.NoMatch Then
                        If matCharts(nChart).fChart Is Nothing Then

                            ' Charts without a form, such as those just read by Initialize, are
                            ' built from their saved record.
                            LoadChart(nChart)
                        Else

                            'Show this chart
                            If matCharts(nChart).nWindowState = System.Windows.Forms.FormWindowState.Maximized Then
                                ' Showing a maximized chart is deferred until after the loop so it
                                ' comes up over the others. If several are maximized, only the
                                ' highest index stored here is shown.
                                nIndexMax = nChart
                            Else
                                ShowChart(nChart)
                            End If
                        End If
                    End If
                Next nChart
                rdo.Close()

                ' A nonzero index counts as True here, and because valid indexes start at 1, 0
                ' means no chart was maximized.
                If nIndexMax Then ShowChart(nIndexMax)

                ' The windows are retiled once, after all charts are loaded or shown, rather than
                ' after each one.
                gmdiMain.Retile(False, False)

                goProcess.DoEvents(True)

            Finally
                For nChart = 1 To mnNumCharts
                    ' Re-enables the activate event that ShowChart turned off for earlier charts.
                    ' This runs even if loading failed part way.
                    If matCharts(nChart).fChart IsNot Nothing Then matCharts(nChart).fChart.RaiseActivateEvent = True
                Next nChart
                ' The array is cleared here, so from now on the open forms alone hold the page's
                ' state. Hide, Save and CloseCharts rebuild it from them.
                Reset()
                mbShown = True
                If bModeChanged Then
                    goProcess.ProcessIsDone = True
                End If
            End Try
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Hides this page  by making charts on this tab hidden
    ''' </summary>
    Public Sub Hide()
        Dim sNativeError As String = String.Empty
        Try

            Dim nChart As Integer
            If Not mbShown Then
                Exit Sub
            End If
            ' The flag is cleared before the snapshot, so a failure below still leaves the page
            ' marked hidden.
            mbShown = False

            ' Captures the current symbol, geometry and settings of every visible chart form
            ' before they are hidden. Later calls would not see hidden forms, so the snapshot
            ' cannot be taken after this point.
            UpdateChartInformation()

            For nChart = 1 To mnNumCharts
                If Not matCharts(mnNumCharts).fChart Is Nothing Then
                    ' Both the form and its inner chart are hidden.
                    matCharts(nChart).fChart.Visible = False
                    matCharts(nChart).fChart.Chart.Visible = False
                End If
            Next nChart

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Prints this page using the pass through PrintReport approach
    ''' </summary>
    Public Sub PrintPage(ByVal nPage As Integer, ByVal nTotalPages As Integer, ByVal dPrintDate As Date)
        ' No printing steps are run yet, so calling this has no effect.
        Dim sNativeError As String = String.Empty
        Try
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Tab caption
    ''' </summary>
    Public Property TabCaption() As String
        Get
            Dim sNativeError As String = String.Empty
            Try

                Return msTabCaption

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
            End Try
        End Get
        Set(ByVal sTabCaption As String)
            ' Unlike the getter, the setter has no error handling.
            msTabCaption = sTabCaption
        End Set
    End Property

    ''' <summary>
    ''' Remove the specified chart from this Tab
    ''' </summary>
    ''' <param name="sSymbol">A symbol identifier</param>
    ''' <param name="sCountry">A symbol identifier</param>
    ''' <param name="sExchange">A symbol identifier</param>
    ''' <param name="nType">A symbol identifier</param>
    Friend Sub RemoveChart(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As enuSymbolType)
        Dim nChart As Integer
        Dim nChart2 As Integer

        nChart = mnNumCharts
        ' The scan runs from the last slot down, so shifting later records down never skips one
        ' still to be checked.
        Do While nChart >= 1 And nChart <= mnNumCharts
            ' Matching is case-insensitive on symbol, country and exchange and exact on the type,
            ' and every matching chart is removed. For example, with 3 charts and a match at slot
            ' 2, slot 3 moves to slot 2, the count becomes 2, and the scan continues at slot 1.
            If StrComp(matCharts(nChart).sSymbol, sSymbol, CompareMethod.Text) = 0 And StrComp(matCharts(nChart).sCountry, sCountry, CompareMethod.Text) = 0 And StrComp(matCharts(nChart).sExchange, sExchange, CompareMethod.Text) = 0 And matCharts(nChart).nSymbolType = nType Then
                'Delete this chart
                'Swap with the others
                For nChart2 = nChart To mnNumCharts - 1
                    ' Only the records are shifted. The removed chart's form is not closed here,
                    ' and the stale copy left in the last slot is ignored because it lies past the
                    ' count.
                    matCharts(nChart2) = matCharts(nChart2 + 1)
                Next nChart2
                ' The boundary check in the loop condition stops the scan once the count falls
                ' below the current index.
                mnNumCharts = mnNumCharts - 1
                nChart = nChart - 1
            Else
                nChart = nChart - 1
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Return True if symbol currently assigned to this chart
    ''' </summary>
    ''' <param name="sSymbol">A symbol identifier</param>
    ''' <param name="sCountry">A symbol identifier</param>
    ''' <param name="sExchange">A symbol identifier</param>
    ''' <param name="nType">A symbol identifier</param>
    Public Function ChartExist(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As enuSymbolType) As Boolean
        Dim sNativeError As String = String.Empty
        Try
            Dim nChart As Integer

            ' Upper-casing does not change the outcome, because StrComp with CompareMethod.Text
            ' already ignores case.
            sSymbol = UCase(sSymbol)

            For nChart = 1 To mnNumCharts
                ' Uses the same four-part key as RemoveChart. The result is False when nothing
                ' matches or when the filter swallows an exception.
                If StrComp(matCharts(nChart).sSymbol, sSymbol, CompareMethod.Text) = 0 And StrComp(matCharts(nChart).sCountry, sCountry, CompareMethod.Text) = 0 And StrComp(matCharts(nChart).sExchange, sExchange, CompareMethod.Text) = 0 And matCharts(nChart).nSymbolType = nType Then
                    Return True
                End If
            Next nChart

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Function

    ''' <summary>
    ''' Saves the state of this page
    ''' </summary>
    Public Sub Save(ByVal nTab As Integer, ByRef nCustomTemplateCount As Integer)
        Dim sNativeError As String = String.Empty
        Try
            Dim sTemplate As String
            Dim nChart As Integer
            Dim rdo As dao.Recordset
            Dim nErrSrc As Integer

            ' Hide refreshes the array from the visible chart forms, but only when the page is
            ' shown. For a hidden page, the records already held are saved.
            Hide()

            'First of all, make sure Charts table exists
            UpdateChartsTable()

            'Save charts

            nErrSrc = 5
            ' Rows are only added here. The caller must clear any earlier rows for this tab if
            ' duplicates are not wanted.
            rdo = goGlobals.gdbProfile.OpenRecordset("Charts", dao.RecordsetTypeEnum.dbOpenDynaset)

            nErrSrc = 6
            Try
            For nChart = 1 To mnNumCharts
                ' Records with an empty symbol, country or exchange are skipped and never written.
                If Not matCharts(nChart).sSymbol = "" And Not matCharts(nChart).sCountry = "" And Not matCharts(nChart).sExchange = "" Then
                    rdo.AddNew()
                    rdo.Fields("tab").Value = nTab
                    rdo.Fields("symbol").Value = matCharts(nChart).sSymbol
                    rdo.Fields("Country").Value = matCharts(nChart).sCountry
                    rdo.Fields("Exchange").Value = matCharts(nChart).sExchange
                    rdo.Fields("SymbolType").Value = matCharts(nChart).nSymbolType
                    rdo.Fields("LockSymbol").Value = matCharts(nChart).nLockType
                    rdo.Fields("LockTimeFrame").Value = matCharts(nChart).bLockTimeFrame
                    rdo.Fields("SynchronizationIndex").Value = matCharts(nChart).nSynchronizationIndex
                    rdo.Fields("RightDate").Value = matCharts(nChart).dRightDate
                    rdo.Fields("periodicity").Value = matCharts(nChart).nPeriodicity
                    rdo.Fields("Compression").Value = matCharts(nChart).nCompression
                    rdo.Fields("top").Value = matCharts(nChart).fTop
                    rdo.Fields("left").Value = matCharts(nChart).fLeft
                    rdo.Fields("width").Value = matCharts(nChart).fWidth
                    rdo.Fields("height").Value = matCharts(nChart).fHeight
                    rdo.Fields("chartdays").Value = matCharts(nChart).nChartDays
                    rdo.Fields("windowstate").Value = matCharts(nChart).nWindowState

                    ' A named template is stored by name. A chart without one stores a marker of
                    ' the form "*tab_count" and saves its template to a table, as long as its form
                    ' is still there.
                    If Len(matCharts(nChart).sTemplate) > 0 Then
                        rdo.Fields("Template").Value = matCharts(nChart).sTemplate
                    ElseIf Not matCharts(nChart).fChart Is Nothing Then
                        ' With nTab = 2 and nCustomTemplateCount = 0, this stores "*2_0" and saves
                        ' the template to table CustomTemplate_2_0. LoadChart turns the marker
                        ' back into that table name.
                        rdo.Fields("Template").Value = "*" & CStr(nTab) & "_" & CStr(nCustomTemplateCount)
                        sTemplate = "CustomTemplate_" & CStr(nTab) & "_" & CStr(nCustomTemplateCount)
                        ' An existing table with that name is dropped first, so the template is
                        ' replaced rather than clashing with an old one.
                        If DAOTableExists(goGlobals.gdbProfile, sTemplate) Then goGlobals.gdbProfile.Execute("DROP TABLE " & sTemplate)
                        matCharts(nChart).fChart.Chart.Template.SaveAs(goGlobals.gdbProfile.Name, sTemplate)
                        ' The counter is passed ByRef, so numbering continues across the pages
                        ' saved in one pass and template tables get distinct names.
                        nCustomTemplateCount = nCustomTemplateCount + 1
                    End If

                    rdo.Update()
                End If
            Next nChart

            Finally
                nErrSrc = 7
                ' The Finally block closes the recordset even if writing a row fails.
                rdo.Close()
                rdo = Nothing
            End Try

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Queries the actual windows for a list of all of the existing charts, hence ensuring that
    ''' this page is up to date.
    ''' </summary>
    Public Sub UpdateChartInformation()
        Dim sNativeError As String = String.Empty
        Try
            Dim frm As System.Windows.Forms.Form
            Dim frmChart As frmChart

            ' The array is rebuilt from scratch, so records with no visible form, including those
            ' loaded but not yet shown, are dropped.
            ReDim matCharts(1)
            mnNumCharts = 0
            ' Every visible chart form open in the application is collected, not only those
            ' created by this page, which is why this should run only while this page's charts are
            ' the ones on screen.
            For Each frm In System.Windows.Forms.Application.OpenForms
                If TypeOf frm Is frmChart And frm.Visible Then
                    frmChart = CType(frm, frmChart)
                    mnNumCharts = mnNumCharts + 1

                    ReDim Preserve matCharts(mnNumCharts)

                    matCharts(mnNumCharts).sSymbol = frmChart.Symbol
                    matCharts(mnNumCharts).sCountry = frmChart.Country
                    matCharts(mnNumCharts).sExchange = frmChart.Exchange
                    matCharts(mnNumCharts).nSymbolType = frmChart.SymbolType
                    matCharts(mnNumCharts).nLockType = frmChart.mctlChart.Chart.LockType
                    matCharts(mnNumCharts).bLockTimeFrame = frmChart.mctlChart.Chart.LockTimeFrame
                    matCharts(mnNumCharts).nSynchronizationIndex = frmChart.mctlChart.Chart.SynchronizationIndex
                    matCharts(mnNumCharts).dRightDate = frmChart.ChartDate
                    ' The template name is captured as the form reports it and is then written
                    ' back by Save.
                    matCharts(mnNumCharts).sTemplate = frmChart.Chart.Template.Name
                    'window position
                    matCharts(mnNumCharts).nPeriodicity = frmChart.Periodicity
                    matCharts(mnNumCharts).nCompression = frmChart.Compression
                    matCharts(mnNumCharts).fTop = frmChart.Top
                    matCharts(mnNumCharts).fLeft = frmChart.Left
                    matCharts(mnNumCharts).fWidth = frmChart.Width
                    matCharts(mnNumCharts).fHeight = frmChart.Height
                    matCharts(mnNumCharts).nWindowState = frmChart.WindowState
                    matCharts(mnNumCharts).nChartDays = frmChart.ChartDays
                    ' The record keeps a reference to the live form, which lets CloseCharts, Hide
                    ' and Save act on it.
                    matCharts(mnNumCharts).fChart = frmChart

                End If
            Next frm

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub

#Region "Private"
    ''' <summary>
    ''' Drops the references to the forms without closing them, so the windows stay open after the
    ''' page forgets them.
    ''' </summary>
    Private Sub Reset()

        Dim nChart As Integer
        For nChart = 1 To mnNumCharts
            matCharts(nChart).fChart = Nothing
        Next nChart

        ' Shrinks back to the empty state, with one unused slot and a count of 0.
        ReDim matCharts(1)
        mnNumCharts = 0

    End Sub

    Private Sub LoadChart(ByVal nChart As Integer)
        Dim fChart As frmChart
        Dim nChartTemplate As CChartTemplate
        Dim sTemplateNumber As String

        ' Works from a copy of the record, and only the form reference is written back at the end.
        Dim tVals As tChart = matCharts(nChart)

        fChart = New frmChart
        ' The single-precision geometry is rounded to whole pixels by CInt.
        fChart.Location = New System.Drawing.Point(CInt(tVals.fLeft), CInt(tVals.fTop))
        fChart.Size = New System.Drawing.Size(CInt(tVals.fWidth), CInt(tVals.fHeight))
        fChart.WindowState = tVals.nWindowState
        fChart.ShowMinMaxButton(goGlobals.Mode <> enuMode.eBuild)
        ' Charts without a timeframe lock follow the main periodicity and compression, while
        ' locked charts keep their own.
        If Not tVals.bLockTimeFrame Then
            'MainPeriodicity & MainCompression proc.symb boxes
            fChart.PeriodicityCompression(goGlobals.MainPeriodicity, goGlobals.MainCompression)
        Else
            'store periodicity & compression of chart in chart object
            fChart.PeriodicityCompression(tVals.nPeriodicity, tVals.nCompression)
        End If
        ' The global bar count is applied here first and then replaced by the saved value once the
        ' template is set.
        fChart.ChartDays = goOTProcessCallback.ChartDays

        ' The form is shown before its template is assigned.
        fChart.Show()

        ' If the template name is not known to the manager, two cases remain. A marker starting
        ' with "*" is a custom template saved by Save, and anything else falls back to the default
        ' template.
        nChartTemplate = goChartTemplateMgr.GetTemplate(tVals.sTemplate, False)

        If nChartTemplate Is Nothing Then
            If Left(tVals.sTemplate, 1) = "*" Then
                ' "*2_0" becomes "2_0", so the template is read from table CustomTemplate_2_0.
                sTemplateNumber = Mid(tVals.sTemplate, 2)
                fChart.Chart.Template = goChartTemplateMgr.CreateCustomTemplate(goGlobals.gdbProfile.Name, "CustomTemplate_" & sTemplateNumber)
                fChart.Chart.Template.PatternPowerToolbar = goToolBars.TB.PatternPower
            Else
                fChart.Chart.Template = goChartTemplateMgr.DefaultTemplateObj
            End If
        Else
            fChart.Chart.Template = nChartTemplate
        End If
        fChart.ChartDays = tVals.nChartDays

        fChart.mctlChart.Chart.SynchronizationIndex = tVals.nSynchronizationIndex
        fChart.mctlChart.Chart.LockType = tVals.nLockType
        fChart.mctlChart.Chart.LockTimeFrame = tVals.bLockTimeFrame

        ' The symbol is assigned last, after template, bar count and lock settings are in place.
        goChartBook.SetChartSymbol(fChart, tVals.sSymbol)

        ' The form is stored only if the slot is still within the count, so a list that shrank
        ' during loading is not written past its valid slots.
        If nChart <= mnNumCharts Then
            matCharts(nChart).fChart = fChart
        End If

        goOTProcessCallback.SetupChartControls()
    End Sub

    Private Sub UpdateChartsTable()
        ' Creates the table only when it is missing.
        If Not DAOTableExists(goGlobals.gdbProfile, "Charts") Then
            CreateChartsTable(goGlobals.gdbProfile)
            ' The TableDefs refresh lets later OpenRecordset calls on the same database object see
            ' the new table.
            goGlobals.gdbProfile.TableDefs.Refresh()
        End If
    End Sub

    Public Sub CreateChartsTable(ByVal dbProfile As dao.Database)
        Dim sNativeError As String = String.Empty
        Try

            Dim t As dao.TableDef

            Log("Creating charts table.")
            ' The defaults below describe a daily chart with compression 1, 60 bars and a 100 by
            ' 100 window at the origin.
            t = dbProfile.CreateTableDef("Charts")

            'Primary fields
            CreateDBField(t, "tab", dao.DataTypeEnum.dbInteger, True, 1)
            CreateDBFieldText(t, "Symbol", 255, True, "")
            CreateDBFieldText(t, "Country", 2, True, "")
            CreateDBFieldText(t, "Exchange", 255, True, "")
            CreateDBField(t, "SymbolType", dao.DataTypeEnum.dbInteger, True, enuSymbolType.eDerivative)
            CreateDBField(t, "LockSymbol", dao.DataTypeEnum.dbInteger, True, enuLockType.eNone)
            CreateDBField(t, "LockTimeFrame", dao.DataTypeEnum.dbBoolean, True, False)
            CreateDBField(t, "SynchronizationIndex", dao.DataTypeEnum.dbInteger, True, 0)
            CreateDBFieldText(t, "Template", 255, True, "")
            ' Allows an empty template name, so a row can be stored for a chart with no template.
            t.Fields("Template").Properties("AllowZeroLength").Value = True
            CreateDBField(t, "RightDate", dao.DataTypeEnum.dbDate, True, #1/1/1998#)
            CreateDBField(t, "chartdays", dao.DataTypeEnum.dbLong, True, 60)
            CreateDBField(t, "periodicity", dao.DataTypeEnum.dbInteger, True, enuPeriodicity.eDay)
            CreateDBField(t, "Compression", dao.DataTypeEnum.dbInteger, True, 1)
            ' Rejects a compression of 0 or below when a row is written.
            t.Fields("Compression").ValidationRule = "> 0"

            'window position
            CreateDBField(t, "top", dao.DataTypeEnum.dbSingle, True, 0)
            CreateDBField(t, "left", dao.DataTypeEnum.dbSingle, True, 0)
            CreateDBField(t, "width", dao.DataTypeEnum.dbSingle, True, 100)
            CreateDBField(t, "height", dao.DataTypeEnum.dbSingle, True, 100)
            CreateDBField(t, "windowstate", dao.DataTypeEnum.dbInteger, True, FileAttribute.Normal)

            'Add table to the collection
            dbProfile.TableDefs.Append(t)

            'Field descriptions
            SetDBFieldDescription(t.Fields("tab"), "Tab index the chart lives on")
            SetDBFieldDescription(t.Fields("Symbol"), "The symbol ")
            SetDBFieldDescription(t.Fields("Country"), "Country of the symbol")
            SetDBFieldDescription(t.Fields("Exchange"), "Exchange of the symbol")
            SetDBFieldDescription(t.Fields("SymbolType"), "Symbol type")
            SetDBFieldDescription(t.Fields("LockSymbol"), "Is the symbol locked?")
            SetDBFieldDescription(t.Fields("LockTimeFrame"), "Is the timeframe (P/C) locked?")
            SetDBFieldDescription(t.Fields("SynchronizationIndex"), "Which other charts is this chart synchronized with?")
            SetDBFieldDescription(t.Fields("Template"), "Template to apply")
            SetDBFieldDescription(t.Fields("RightDate"), "Right date of the chart")
            SetDBFieldDescription(t.Fields("chartdays"), "Number of bars to display")
            SetDBFieldDescription(t.Fields("Periodicity"), "Timeframe-periodicity")
            SetDBFieldDescription(t.Fields("Compression"), "Timeframe-compression")
            SetDBFieldDescription(t.Fields("top"), "Position of the chart: top")
            SetDBFieldDescription(t.Fields("left"), "Position of the chart: left")
            SetDBFieldDescription(t.Fields("width"), "Position of the chart: width")
            SetDBFieldDescription(t.Fields("height"), "Position of the chart: height")
            SetDBFieldDescription(t.Fields("windowstate"), "Window state: minimized, normal, maximized")

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub

    ' SWITCH FROM DIMMED WINDOW TO NORMAL WINDOW
    Private Sub ShowChart(ByVal nIndex As Integer)
        ' Reveals a form kept from an earlier Show. This is the reverse of Hide, which turned off
        ' both the form and its chart.
        matCharts(nIndex).fChart.Show()
        matCharts(nIndex).fChart.Chart.Visible = True
        matCharts(nIndex).fChart.ShowMinMaxButton(goGlobals.Mode <> enuMode.eBuild)
        ' As in LoadChart, an unlocked chart is moved to the current main timeframe each time it
        ' is shown.
        If Not matCharts(nIndex).fChart.Chart.LockTimeFrame Then
            'MainPeriodicity & MainCompression proc.symb boxes
            matCharts(nIndex).fChart.PeriodicityCompression(goGlobals.MainPeriodicity, goGlobals.MainCompression)
        End If
        matCharts(nIndex).fChart.ChartDays = goOTProcessCallback.ChartDays

        ' Focus is only requested on a form that is visible and enabled.
        If matCharts(nIndex).fChart.Visible And matCharts(nIndex).fChart.Enabled Then matCharts(nIndex).fChart.Focus()

        ' Every chart except the last one in the list has its activate event turned off while the
        ' page is being shown. The Finally block of Show turns it back on for all of them.
        If nIndex < mnNumCharts Then
            matCharts(nIndex).fChart.RaiseActivateEvent = False
        End If

    End Sub
#End Region

End Class
