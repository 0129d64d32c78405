' Shows one report at a time for a chosen symbol, taken from one of three report sources. One
' Initialize overload must run first. It sets the title, stores the source object, records which
' report type is active and binds the symbol array to the list. Choosing a symbol then asks the
' stored source for that symbol's report and hands it to the viewer. Load and Closing read and
' write the window state and position in the INI table under one key.
Option Strict On
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO

Imports OTReportingEngine2008.modMain
Imports OTReportingEngine2008.modGlobals
Imports System.ComponentModel
Imports System.Windows.Forms
Imports AlbeTix

Friend Class frmSymbolReport
	Inherits frmBase

	''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	' INI file constants - used for saving/loading data from the OTUserDB
	''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	Private INI_DB As String = "OT.otd"
	Private INI_TABLE As String = "INI"
	Private INI_ITEM_WINDOW_STATE As String = "WindowState"
    Private REPORT_NAME As String = "SymbolPerformanceReports"
	
	' INI gets saved in users/shared application data folder.
	Private msINI_PATH As String = (OTUtility2008.modAppUtils.AppPath & "\" & INI_DB)
	'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	
	Private moPerfDetail As CPerformanceDetail
	Private moPerfSummary As CPerformanceSummary
	Private moEquity As CEquity
	
	''' <summary>
	''' Decides which of the three source fields the symbol handler reads, so it must agree with the
	''' field Initialize set.
	''' </summary>
	Private mnReportType As enuReportTypes
	Private msCurrentSymbol As String
	
	Private Sub frmReport_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Dim sHiddenError As String = String.Empty
		
		Try
			Dim oIni As OTUtility2008.CIni
            Dim sName As String
            Dim nWindowState As FormWindowState
			
			' Open INI file.
			oIni = New OTUtility2008.CIni(msINI_PATH, INI_TABLE)
			
			' The same key is built in Closing, for example
			' "frmSymbolReport_SymbolPerformanceReports" when Me.Name is "frmSymbolReport", so the
			' saved state is found again.
			sName = Me.Name & "_" & REPORT_NAME
			
			' Restore window state.
			nWindowState = CType(oIni.LoadData(sName, "WindowState", CInt(FormWindowState.Maximized)), FormWindowState)
			' Only a saved Normal state restores the saved position and size; Maximized, or any
			' other value, opens maximized.
			If nWindowState = FormWindowState.Normal Then
				oIni.RestoreFormPosition(Me, sName, Me.Location, Me.Size)
				oIni.Dispose()
				
				Me.WindowState = nWindowState
			Else
				Me.WindowState = FormWindowState.Maximized
			End If
			
			oIni.Dispose()
			goMouse.Done()
			
		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sHiddenError) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHiddenError, True)
		End Try
	End Sub
	
	Private Sub frmReport_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
		Dim sHiddenError As String = String.Empty
		
		Try
			Dim oIni As OTUtility2008.CIni
			Dim sName As String
			
			' Open INI file.
			oIni = New OTUtility2008.CIni(msINI_PATH, INI_TABLE)
			
			sName = Me.Name & "_" & REPORT_NAME
			
			' Save window state.
			If Me.WindowState <> FormWindowState.Minimized Then
				oIni.SaveData(sName, INI_ITEM_WINDOW_STATE, CInt(Me.WindowState))
				oIni.SaveFormPosition(Me, sName)
			End If
			
			oIni.Dispose()
			
		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sHiddenError) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHiddenError, True)
		End Try
	End Sub
	
	Private Sub lstSymbols_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstSymbols.SelectedIndexChanged
		Dim sHiddenError As String = String.Empty
		
		Try
			Dim sSymbol As String
			
			sSymbol = CStr(lstSymbols.Items(lstSymbols.SelectedIndex))
			
			' The compare ignores case, so choosing "msft" while "MSFT" is shown skips the reload.
			If StrComp(sSymbol, msCurrentSymbol, CompareMethod.Text) = 0 Then Exit Sub
			
			goMouse.Busy()
			
			' Each case reads only the source field that the matching Initialize overload filled.
			Select Case mnReportType
				Case enuReportTypes.eDetailPerformance
					crvReport.ReportSource = moPerfDetail.GetSymbolReport(sSymbol)
				Case enuReportTypes.eSummaryPerformance
					crvReport.ReportSource = moPerfSummary.GetSymbolReport(sSymbol)
				Case enuReportTypes.eEquityPerformance
					crvReport.ReportSource = moEquity.GetSymbolReport(sSymbol)
			End Select
			
			' This is recorded only after the viewer gets the report. If the fetch throws, the old
			' symbol stays current and choosing the new one again retries.
			msCurrentSymbol = sSymbol
			
			goMouse.Done()
			
		Catch ex As Exception When FilterNativeException(IntPtr.Zero, sHiddenError) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHiddenError, True)
		End Try
	End Sub
	
	''' <summary>
	''' Unlike the other two overloads, this one leaves the viewer's drill-down setting as it is.
	''' </summary>
	Public Sub Initialize(ByVal oPerfDetail As CPerformanceDetail, ByVal asSymbols() As String)
		Me.Text = TL("Symbol Performance Detail Viewer")
		moPerfDetail = oPerfDetail
		mnReportType = enuReportTypes.eDetailPerformance
		lstSymbols.DataSource = asSymbols
	End Sub
	
	Public Sub Initialize(ByVal oPerfSummary As CPerformanceSummary, ByVal asSymbols() As String)
		Me.Text = TL("Symbol Performance Summary Viewer")
		moPerfSummary = oPerfSummary
		mnReportType = enuReportTypes.eSummaryPerformance
		crvReport.EnableDrillDown = False
		lstSymbols.DataSource = asSymbols
	End Sub
	
	''' <summary>
	''' This uses the same title as the summary overload; only the stored source and the report type
	''' differ.
	''' </summary>
	Public Sub Initialize(ByVal oEquity As CEquity, ByVal asSymbols() As String)
		Me.Text = TL("Symbol Performance Summary Viewer")
		moEquity = oEquity
		mnReportType = enuReportTypes.eEquityPerformance
		crvReport.EnableDrillDown = False
		lstSymbols.DataSource = asSymbols
	End Sub
	
	''' <summary>
	''' Supplies the translated tooltips through TL, the same helper used for the titles.
	''' </summary>
	Protected Overrides Sub TranslateForm()
		ToolTip1.SetToolTip(lstSymbols, TL("List of symbols you can view detailed performance reports on."))
		ToolTip1.SetToolTip(crvReport, TL("Report document."))
	End Sub
End Class
