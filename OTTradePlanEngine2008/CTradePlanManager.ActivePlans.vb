#Region " Imports "

Imports AlbeTix
Imports OTBrokerageUtility2008
Imports OTUtility2008
Imports OTCore2008

#End Region

Partial Public Class CTradePlanManager
	Implements AlbeTix.ITradePlanManager, _
		AlbeTix.IOrderEventsNotify, _
		AlbeTix.IPositionEventsNotify, _
		AlbeTix.IOTDataNotifyTicks, _
		AlbeTix.INSAnalyzeNotify


#Region " Private Member Variables "

	Private mcloseInProgress As Boolean

#End Region

#Region " Trade Plan Bindings "

#End Region

#Region " ITradePlanManager Implementation "
	Private Function ITradePlanManager_ActiveTradeplanSymbols( _
	 ByVal sAccountName As String, _
	 ByRef asSymbols() As String, _
	 ByRef asCountries() As String, _
	 ByRef asExchanges() As String, _
	 ByRef anSymbolTypes() As enuSymbolType) _
	 As Integer _
	 Implements AlbeTix.ITradePlanManager.ActiveTradeplanSymbols

		' The arrays are sized for every cached plan and then trimmed to the matches. With no
		' match they end up empty (upper bound -1), and 0 is returned.
		Dim nSymbols As Integer
		Dim oPlan As AlbeTix.ITradePlan

		' Create arrays:
		' --------------
		ReDim asSymbols(moActiveCache.CachedPlans.Count - 1)
		ReDim asCountries(moActiveCache.CachedPlans.Count - 1)
		ReDim asExchanges(moActiveCache.CachedPlans.Count - 1)
		ReDim anSymbolTypes(moActiveCache.CachedPlans.Count - 1)

		For Each oPlan In moActiveCache.CachedPlans
			If oPlan.Active Then
				If StrComp(oPlan.AccountName, sAccountName, CompareMethod.Text) = 0 Then
					asSymbols(nSymbols) = oPlan.Symbol
					asCountries(nSymbols) = oPlan.Country
					asExchanges(nSymbols) = oPlan.Exchange
					anSymbolTypes(nSymbols) = oPlan.SymbolType
					nSymbols += 1
				Else
				End If
			Else
			End If
		Next

		' Trim empty elements:
		' --------------------
		ReDim Preserve asSymbols(nSymbols - 1)
		ReDim Preserve asCountries(nSymbols - 1)
		ReDim Preserve asExchanges(nSymbols - 1)
		ReDim Preserve anSymbolTypes(nSymbols - 1)

		ITradePlanManager_ActiveTradeplanSymbols = nSymbols

	End Function

	Private Function ITradePlanManager_ActiveTradePlan( _
	 ByVal sAccountName As String, _
	 ByVal sSymbol As String, _
	 ByVal sCountry As String, _
	 ByVal sExchange As String, _
	 ByVal nSymbolType As AlbeTix.enuSymbolType) _
	 As AlbeTix.ITradePlan _
	 Implements AlbeTix.ITradePlanManager.ActiveTradePlan

		Dim oPlan As AlbeTix.ITradePlan

		' Return the Trade Plan (if any) for the current symbol.  This
		' routine gets called a lot so we need to make it efficient.
		' -----------------------------------------------------------

		' If we're in the process of disposing, then don't
		' even bother trying to figure out the active TradePlan.
		' ------------------------------------------------------
		If mbDisposing Then Return Nothing

		' Make sure TradePlan exists before trying to use it:
		' ---------------------------------------------------
		If moActiveCache.Contains(sSymbol, sCountry, sExchange, nSymbolType) Then
			oPlan = moActiveCache.GetPlan(sSymbol, sCountry, sExchange, nSymbolType)
			If oPlan.Active Then
				' The cache lookup is by symbol keys only, so the account is checked afterwards. A
				' plan from another account, or an inactive plan, yields Nothing.
				If StrComp(oPlan.AccountName, sAccountName, CompareMethod.Text) = 0 Then
					Return oPlan
				End If
			End If
		End If

		' If we haven't found a Trade Plan, return Nothing:
		' -------------------------------------------------
		Return Nothing

	End Function

	Private Function ITradePlanManager_ActiveTradePlanClone( _
	 ByVal sAccountName As String, _
	 ByVal sSymbol As String, _
	 ByVal sCountry As String, _
	 ByVal sExchange As String, _
	 ByVal nSymbolType As AlbeTix.enuSymbolType) _
	 As AlbeTix.ITradePlan _
	 Implements AlbeTix.ITradePlanManager.ActiveTradePlanClone

		Dim oPlan As AlbeTix.ITradePlan

		' If we're in the process of disposing, then don't
		' even bother trying to figure out the active TradePlan.
		' ------------------------------------------------------
		If mbDisposing Then Return Nothing

		' Currently active TradePlan:
		' ---------------------------
		oPlan = ActiveTradeplan(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)

		' Return copy:
		' ------------
		If oPlan Is Nothing Then
			Return Nothing
		Else
			Return oPlan.Clone(mcolAllStops, moOTUtility)
		End If

	End Function

	Private Function ITradePlanManager_TradePlan( _
	 ByVal sSymbol As String, _
	 ByVal sCountry As String, _
	 ByVal sExchange As String, _
	 ByVal nSymbolType As AlbeTix.enuSymbolType) _
	 As AlbeTix.ITradePlan _
	 Implements AlbeTix.ITradePlanManager.TradePlan

		' Return Nothing if we don't have a Trade Plan for the symbol.
		' ------------------------------------------------------------
		If moActiveCache.Contains(sSymbol, sCountry, sExchange, nSymbolType) Then
			' Unlike ActiveTradePlan, this applies no account or Active filter.
			Return moActiveCache.GetPlan(sSymbol, sCountry, sExchange, nSymbolType)

		End If

		Return Nothing

	End Function

	Private Function ITradePlanManager_CompletedPlans( _
	 ByVal sAccountName As String, _
	 ByRef aoTradePlans() As AlbeTix.ITradePlan) _
	 As Integer Implements AlbeTix.ITradePlanManager.CompletedPlans

		Dim sSQL As String
		Dim oQD As dao.QueryDef
		Dim oRS As dao.Recordset
		Dim oBR As System.IO.BinaryReader
		Dim sSymbol As String
		Dim sCountry As String
		Dim sExchange As String
		Dim nSymbolType As AlbeTix.enuSymbolType
		Dim nPeriodicity As AlbeTix.enuPeriodicity
		Dim nCompression As Int16
		Dim oTradePlan As AlbeTix.ITradePlan
		Dim nNumRead As Integer

		' If we're in the process of disposing, then don't
		' even bother trying to get the TradePlans.
		' ----------------------------------------------------
		If mbDisposing Then Exit Function

		' Create the SQL:
		' ---------------
		sSQL = "PARAMETERS [pBrokerage] Text ( 255 ), [pAccountName] Text ( 255 ); " & _
				 "Select [AccountName], [Symbol], [Country], [Exchange], [SymbolType], " & _
				 "       [Periodicity], [Compression], [TradePlanData] " & _
				 "From [TradePlans] " & _
				 "Where [TradePlans].[Brokerage] = [pBrokerage] AND " & _
				 "      [TradePlans].[AccountName] = [pAccountName] AND " & _
				 "      [TradePlans].[Active] = False"

		' Now get the data:
		' -----------------
		oQD = moBrokerageDB.CreateQueryDef("", sSQL)
		' The brokerage is taken from the connected client, so only this client's completed plans
		' are returned. Values go in as query parameters rather than being joined into the SQL
		' text.
		oQD.Parameters("pBrokerage").Value = moClient.Name
		oQD.Parameters("pAccountName").Value = sAccountName
		oRS = oQD.OpenRecordset(dao.RecordsetTypeEnum.dbOpenDynaset)
		While oRS.EOF = False

			sSymbol = CType(oRS.Fields("Symbol").Value, String)
			sCountry = CType(oRS.Fields("Country").Value, String)
			sExchange = CType(oRS.Fields("Exchange").Value, String)
			nSymbolType = CType(oRS.Fields("SymbolType").Value, AlbeTix.enuSymbolType)
			nPeriodicity = CType(oRS.Fields("Periodicity").Value, AlbeTix.enuPeriodicity)
			nCompression = CType(oRS.Fields("Compression").Value, Int16)

			oBR = OTBrokerageUtility2008.CDBUtils.ReadBinaryData(oRS.Fields("TradePlanData"))
			' A row whose plan data cannot be read is skipped and not counted. When no row is
			' read, aoTradePlans is left as the caller passed it.
			If oBR Is Nothing = False Then

				oTradePlan = New CTradePlan()
				oTradePlan.FromBinary(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, _
				 nPeriodicity, nCompression, mcolAllStops, moOTUtility, oBR)

				' The array grows by one element per plan, so its length always equals the
				' returned count.
				ReDim Preserve aoTradePlans(nNumRead)
				aoTradePlans(nNumRead) = oTradePlan
				nNumRead += 1

				' Make sure to close the binary reader:
				' -------------------------------------
				oBR.Close()

			End If
			oRS.MoveNext()

		End While
		oRS.Close()
		oQD.Close()

		' Set the function's return value:
		' --------------------------------
		ITradePlanManager_CompletedPlans = nNumRead

	End Function

	Private Sub ITradePlanManager_CloseEditSession( _
	 ByVal sSymbol As String, _
	 ByVal sCountry As String, _
	 ByVal sExchange As String, _
	 ByVal nSymbolType As AlbeTix.enuSymbolType) _
	 Implements AlbeTix.ITradePlanManager.CloseEditSession

		If (moTradePlanSetup Is Nothing = False) Then
			' Symbol, country and exchange are compared ignoring case, while the symbol type must
			' match exactly. The Fulcrum session below is closed whether or not the setup form
			' matched.
			If _
			 StrComp(sSymbol, moTradePlanSetup.Symbol, CompareMethod.Text) = 0 And _
			 StrComp(sCountry, moTradePlanSetup.Country, CompareMethod.Text) = 0 And _
			 StrComp(sExchange, moTradePlanSetup.Exchange, CompareMethod.Text) = 0 And _
			 nSymbolType.CompareTo(moTradePlanSetup.SymbolType) = 0 Then
				moTradePlanSetup_SessionClosed()
			End If
		End If

		' Unload the FulcrumManager's setup sheet (if any):
		' -------------------------------------------------
		If moFulcrumManager Is Nothing = False Then
			moFulcrumManager.CloseEditSession(sSymbol, sCountry, sExchange, nSymbolType)
		End If

	End Sub

	Private Sub ITradePlanManager_CloseAnyEditSession() Implements AlbeTix.ITradePlanManager.CloseAnyEditSession

		If (moTradePlanSetup Is Nothing = False) Then
			moTradePlanSetup_SessionClosed()
		End If

		' Unload the FulcrumManager's setup sheet (if any):
		' -------------------------------------------------
		If moFulcrumManager Is Nothing = False Then
			moFulcrumManager.CloseAnyEditSession()
		End If

	End Sub

	Private Function ITradePlanManager_UnapplyTradePlan( _
	 ByVal sSymbol As String, _
	 ByVal sCountry As String, _
	 ByVal sExchange As String, _
	 ByVal nSymbolType As AlbeTix.enuSymbolType, _
	 ByRef sError As String) _
	 As Boolean Implements AlbeTix.ITradePlanManager.UnapplyTradePlan

		Dim oTradePlan As AlbeTix.ITradePlan

		' Find TradePlan in cache, by symbol:
		' -----------------------------------
		If moActiveCache.Contains(sSymbol, sCountry, sExchange, nSymbolType) Then
			CLogUtils.LogIt(String.Format("{0}, {1}: User is unapplying Trade Plan.", sSymbol, sExchange), CLogUtils.enuLogFrequency.Always)
			' When no plan is cached for the symbol, nothing is done and True is returned.
			oTradePlan = moActiveCache.GetPlan(sSymbol, sCountry, sExchange, nSymbolType)

			' When no position was open, we need to cancel all orders:
			' --------------------------------------------------------
			If oTradePlan.CurrentStep = 0 Then
				' Orders are cancelled only when no step has started (CurrentStep 0). If
				' cancelling fails, the plan is left uncompleted and False is returned.
				If CancelAllOrders(True, oTradePlan.AccountName, sSymbol, sCountry, sExchange, nSymbolType, sError) = False Then Return False
			End If

			' Complete the TradePlan:
			' ------------------------
			CompleteTradePlan(oTradePlan, Now, True)

		End If

		' Return True by default:
		' -----------------------
		ITradePlanManager_UnapplyTradePlan = True

	End Function

	Private Function ITradePlanManager_CloseAllTradePlans( _
	 ByRef sError As String) _
	 As Boolean _
	 Implements AlbeTix.ITradePlanManager.CloseAllTradePlans

		Dim bPass As Boolean = True
		For Each oTradePlan As AlbeTix.ITradePlan In moActiveCache.CachedPlans
			' The loop stops at the first plan that fails to close, and sError describes that
			' plan. Plans after it are not attempted.
			bPass = bPass And CloseTradePlan(oTradePlan.Symbol, oTradePlan.Country, oTradePlan.Exchange, oTradePlan.SymbolType, sError)
			If bPass = False Then Return False
		Next

		ITradePlanManager_CloseAllTradePlans = bPass

	End Function

	Private Function ITradePlanManager_CloseAllTradePlansInAccount( _
	 ByVal sAccount As String, ByRef sError As String) As Boolean Implements AlbeTix.ITradePlanManager.CloseAllTradePlansInAccount

		Dim bPass As Boolean = True
		Dim oTradePlans() As ITradePlan

		If moActiveCache.CachedPlans.Count > 0 Then
			ReDim oTradePlans(moActiveCache.CachedPlans.Count - 1)
			' The loop runs over a snapshot array. Changes made to the cache while plans are being
			' closed cannot disturb the enumeration.
			moActiveCache.CachedPlans.CopyTo(oTradePlans, 0)
			For Each oTradePlan As AlbeTix.ITradePlan In oTradePlans
				If StrComp(sAccount, oTradePlan.AccountName, CompareMethod.Text) = 0 Then
					bPass = bPass And CloseTradePlan(oTradePlan.Symbol, oTradePlan.Country, oTradePlan.Exchange, oTradePlan.SymbolType, sError)
					If bPass = False Then Return False
				End If
			Next
		End If

		Return bPass


	End Function

	Private Function ITradePlanManager_CloseTradePlan( _
	 ByVal sSymbol As String, ByVal sCountry As String, _
	 ByVal sExchange As String, _
	 ByVal nSymbolType As AlbeTix.enuSymbolType, _
	 ByRef sError As String) As Boolean Implements AlbeTix.ITradePlanManager.CloseTradePlan

		Dim bAllSafe As Boolean
		Dim oTradePlan As AlbeTix.ITradePlan
		Dim oAccount As AlbeTix.IAccount
		Dim oPosition As AlbeTix.IPosition = Nothing

		' This guards against re-entry. A close that starts while another is running returns True
		' at once and does no work. The Finally block clears the flag on every return path,
		' including the early Return statements.
		If mcloseInProgress Then Return True

		Try
			mcloseInProgress = True
			' Make sure Trade Plan exists...
			' ------------------------------
			If moActiveCache.Contains(sSymbol, sCountry, sExchange, nSymbolType) Then

				' Currently active TradePlan:
				' ---------------------------
				oTradePlan = moActiveCache.GetPlan(sSymbol, sCountry, sExchange, nSymbolType)
				If oTradePlan.Completed Then Return True
				' The plan is marked Completed before any orders or positions are touched. A
				' second close of the same plan returns True at the check above, even if this
				' close later fails and returns False.
				oTradePlan.Completed = True

				CLogUtils.LogIt(String.Format("{0}, {1}: User is closing Trade Plan (Trade Plan: {2}).", sSymbol, sExchange, oTradePlan.TradePlanBase), CLogUtils.enuLogFrequency.Always)

				' Make sure no orders are open:
				' -----------------------------
				If moClient.OpenOrderCollection.ContainsOrderEx(oTradePlan.AccountName, sSymbol, sCountry, sExchange, nSymbolType) = False Then

					' Also take into account any open position:
					' -----------------------------------------
					If moClient.OpenPositionCollection.ContainsPosition(oTradePlan.AccountName, sSymbol, sCountry, sExchange, nSymbolType) Then
						oPosition = moClient.OpenPositionCollection.Position(oTradePlan.AccountName, sSymbol, sCountry, sExchange, nSymbolType)
					End If

					' And binds tighter than OrElse, so this reads as "no position, or a position
					' with zero aggregate and zero closeable quantity". OrElse stops the And from
					' touching oPosition when it is Nothing.
					If oPosition Is Nothing OrElse oPosition.AggregateQuantity = 0 And oPosition.CloseableQuantity = 0 Then
						CompleteTradePlan(oTradePlan, Now, True)

					End If


				End If

				' Make sure all orders are closed:
				' --------------------------------
				If moClient.SafeToClosePosition(oTradePlan.Symbol, oTradePlan.Country, oTradePlan.Exchange, oTradePlan.SymbolType, oTradePlan.Periodicity, oTradePlan.Compression, sError) = False Then
					Return False

				Else

					' When we first run into an existing orders, we'll report
					' the "PlacedOrders" error.  If we get this error we don't
					' want to cancel the order out of spite.
					' ------------------------------------------------------
					If CancelAllOrders(True, oTradePlan.AccountName, oTradePlan.Symbol, oTradePlan.Country, oTradePlan.Exchange, oTradePlan.SymbolType, sError) = False Then
						Return False

					Else

						' Close existing position (if any):
						' ---------------------------------
						If moClient.OpenPositionCollection.ContainsPosition(oTradePlan.AccountName, sSymbol, sCountry, sExchange, nSymbolType) Then
							If moClient.ClosePosition(oTradePlan.AccountName, sSymbol, sCountry, sExchange, nSymbolType, False, sError) = False Then
								Return False

							Else
								Return True

							End If

						Else
							Return True

						End If

					End If

				End If

			Else

				' Try to close the position in all accounts:
				' ------------------------------------------
				bAllSafe = True
				' This branch runs only when no plan is cached for the symbol. It closes the
				' symbol's position in every account. It returns True when the client is missing
				' or not connected.
				If (moClient Is Nothing = False) AndAlso moClient.Connected Then
					For Each oAccount In moClient.AccountCollection.Accounts
						If moClient.OpenPositionCollection.ContainsPosition(oAccount.AccountName, sSymbol, sCountry, sExchange, nSymbolType) Then
							' The loop does not stop at the first failure. Every account is still
							' tried. The result is False if any close failed, and sError holds the
							' last message written.
							bAllSafe = bAllSafe And moClient.ClosePosition(oAccount.AccountName, sSymbol, sCountry, sExchange, nSymbolType, False, sError)
						End If
					Next
				End If

				Return bAllSafe
			End If

		Finally
			mcloseInProgress = False
		End Try
	End Function

	Private Function ITradePlanManager_TradePlanState( _
	 ByVal oDP As AlbeTix.CNSDPBase, _
	 ByVal fAdjuster As Single) _
	 As AlbeTix.ITradePlan.TypeTradePlanState _
	 Implements AlbeTix.ITradePlanManager.TradePlanState

		Dim bSlippage As Boolean
		Dim dtLastBarDate As Date
		Dim dLastBarClose As Double
		Dim nLastBarIndex As Integer
		Dim nFirstSlippageBar As Integer
		Dim nLastSlippageBar As Integer
		Dim oAccount As AlbeTix.IAccount
		Dim oPosition As AlbeTix.IPosition
		Dim sState As AlbeTix.ITradePlan.TypeTradePlanState
		Dim oTradePlan As AlbeTix.ITradePlan

		' State information to be returned...
		' -----------------------------------

		' If we're in the process of disposing, then don't
		' even bother trying to figure out the current state.
		' ------------------------------------------------------
		If mbDisposing Then Return sState

		' Basic Error trapping:
		' ---------------------
		If oDP Is Nothing Then Return sState
		' Every early exit returns the default state structure, with all fields at their zero
		' values.
		If oDP.NumRec <= 0 Then Return sState
		If moClient Is Nothing Then Return sState

		' Get last bar information to optimize
		' slippage condition checking:
		' ------------------------------------
		moDataManager.GetLastBarInfo(oDP, nLastBarIndex, dtLastBarDate, dLastBarClose)

		' Retrieve the currently active TradePlan data
		' so that we can merge it with the current state:
		' -----------------------------------------------
		oTradePlan = GetActiveTradePlan(oDP, bSlippage, nFirstSlippageBar, nLastSlippageBar)

		' Get Current status if we have a TradePlan active:
		' -------------------------------------------------
		If Not (oTradePlan Is Nothing) AndAlso oTradePlan.NumSteps > 0 Then

			' Merge in with the current state:
			' --------------------------------
			sState = oTradePlan.GetStateInfo(oDP, moOTUtility.IndicatorLib, bSlippage, fAdjuster, nFirstSlippageBar, nLastSlippageBar, nLastBarIndex, dtLastBarDate, dLastBarClose)

		End If

		' Make sure to append order and position information
		' (necessary if new orders have been placed and to
		' handle cases in which no TradePlan exists, but the user
		' placed an order (or position) directly into the market
		' through the Portfolio Manager).
		' -------------------------------------------------------
		If moClient Is Nothing = False AndAlso moClient.Connected Then

			' Find an order for the account provided:
			' ---------------------------------------
			For Each oAccount In moClient.AccountCollection.Accounts

				' A position with zero aggregate quantity ends the scan of all remaining accounts,
				' and the state falls through to the Fulcrum merge.
				If moClient.OpenPositionCollection.ContainsPosition(oAccount.AccountName, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType) Then
					oPosition = moClient.OpenPositionCollection.Position(oAccount.AccountName, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)

					' Check that the current Position state
					' matches the information returned from
					' the Fulcrum Trading System (FTS) state:
					' ---------------------------------------
					If oPosition.AggregateQuantity = 0.0F Then Exit For

					If oTradePlan IsNot Nothing Then

						' If the TradePlan has already been completed
						' then we need to insert the state information
						' directly from the Position state data.  In
						' addition we also check if the TradePlan
						' has been loaded but has Zero steps (i.e. in
						' the case where the Fulcrum Trading System (FTS)
						' has not yet re-applied).
						' -------------------------------------------

						If oTradePlan.Completed Then GoTo SetState
						' A completed or inactive plan gets its state from the position alone, the
						' same as when no plan exists.
						If Not oTradePlan.Active Then GoTo SetState

						' If currently loaded the Trade Plan has steps
						' then we simply need to mark the exisiting
						' orders as applied.  They will be accounted for in a
						' regular way:
						' ----------------------------------------------------
						If oTradePlan.NumSteps > 0 Then

							' A plan with steps is marked as holding a position only once a step
							' beyond the first is under way. In either case the scan ends here and
							' the Fulcrum merge still runs.
							If oTradePlan.CurrentStep > 0 Then
								sState.bPosition = True
								sState.bOrderFilled = True
							End If

							Exit For

						End If

					End If
' Once this point is reached the state is returned directly, so FulcrumState is never merged into
' a position-derived state.
SetState:

					' Set our last order abbreviation to indicate
					' the entry price:
					' ------------------------------------------
					sState.bPosition = True
					sState.bOrderFilled = True
					sState.sLastOrderAbbrev = "P"
					sState.nPeriodicity = oDP.Periodicity
					sState.nCompression = oDP.Compression
					' Active here means no plan, or a plan with no steps. Only in that case does
					' the position alone drive the display.
					sState.bActive = (oTradePlan Is Nothing OrElse oTradePlan.NumSteps <= 0)
					sState.dLastEntryPrice = oPosition.EntryPrice
					' The direction comes from the sign of CloseableQuantity. For example, 100
					' gives long and -100 gives short.
					sState.bLong = (oPosition.CloseableQuantity > 0.0F)
					sState.bExists = True

					' Return populated state object:
					' ------------------------------
					Return sState


				End If
			Next
		End If

		' Merge in FulcrumManager's actions, if any:
		' ------------------------------------------
		If moFulcrumManager Is Nothing = False Then
			' This is reached when no account held a non-zero position, or when a plan with steps
			' ended the scan.
			moFulcrumManager.FulcrumState(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType, sState)
		End If

		' Nothing was found:
		' ------------------
		Return sState


	End Function


	Private Function ITradePlanManager_ChevronAreaWidth( _
	 ByVal sChartID As String, ByVal oPicture As AlbeTix.IOTPicture, _
	 ByVal oDP As AlbeTix.CNSDPBase) _
	 As Integer Implements AlbeTix.ITradePlanManager.ChevronAreaWidth

		Dim oManager As CTradePlanPlotManager
		Dim oExistingManager As CTradePlanPlotManager

		' If we're in the process of disposing, then don't
		' even bother trying to render anything.
		' --------------------------------------------------------
		If mcolTradePlanPlots Is Nothing Then Return Nothing

		' Check whether the PlotManager has been saved
		' to the plot collection:
		' -----------------------------------
		If mcolTradePlanPlots.Contains(sChartID) Then

			' Get the Manager:
			' ----------------
			oExistingManager = CType(mcolTradePlanPlots(sChartID), CTradePlanPlotManager)

			' Don't recreate plot manager if we are currently dragging
			' as this will interrupt our manager's ability to listen
			' for events.
			' -------------------------------------

			If Not oExistingManager.Dragging Then
				' This manager is built only to measure the width and is not stored. The function
				' returns 0 when the chart has no stored manager, or when that manager is
				' dragging.
				oManager = New CTradePlanPlotManager(Me, moDataManager, moOTUtility)
				oManager.Initialize(oPicture, Nothing, oDP)
				Return oManager.ChevronAreaWidth()

			End If

		End If

	End Function

	Private Sub ITradePlanManager_DrawIntoBuffers( _
	 ByVal oDP As AlbeTix.CNSDPBase, ByVal oPlot As AlbeTix.CSystemPlotBase, ByVal sChartID As String) Implements AlbeTix.ITradePlanManager.DrawIntoBuffers

		Dim oManager As AlbeTix.CGraphBase

		' If we're in the process of disposing, then don't
		' even bother trying to render anything.
		' --------------------------------------------------------
		If mbDisposing Then Exit Sub

		If oDP Is Nothing = False Then

			If oDP.NumRec <= 0 Then Exit Sub
			If moClient Is Nothing Then Exit Sub

			' One plot manager is created per chart ID and reused on later draws until DestroyPlot
			' removes it.
			If mcolTradePlanPlots.Contains(sChartID) = False Then
				oManager = New CTradePlanPlotManager(Me, moDataManager, moOTUtility)
				mcolTradePlanPlots.Add(sChartID, oManager)
			Else
				oManager = CType(mcolTradePlanPlots.Item(sChartID), AlbeTix.CGraphBase)
			End If

			CType(oPlot, AlbeTix.CSystemPlotExBase).AddGraph(CType(oManager, IOTGraph), enuPCDChartZone.ChartZone)

		End If

	End Sub

	Private Sub ITradePlanManager_DrawBuffers( _
	 ByVal sChartID As String) Implements AlbeTix.ITradePlanManager.DrawBuffers

		Dim oPlotManager As CTradePlanPlotManager

		' Basic error checking:
		' ---------------------
		If mcolTradePlanPlots Is Nothing Then Exit Sub

		' Draw Buffers:
		' -------------
		If mcolTradePlanPlots.Contains(sChartID) Then
			oPlotManager = CType(mcolTradePlanPlots.Item(sChartID), CTradePlanPlotManager)
			oPlotManager.DrawBuffers()

		End If

	End Sub

	Private Sub ITradePlanManager_DestroyPlot( _
	 ByVal sChartID As String) Implements AlbeTix.ITradePlanManager.DestroyPlot

		Dim oDisposable As IDisposable

		' If we're in the process of disposing then don't bother destroying
		' the Trade Plan plot, because that is exactly what is happening:
		' ------------------------------------------------------------------
		If mbDisposing Then Exit Sub

		' Basic error checking:
		If mcolTradePlanPlots.Contains(sChartID) Then

			' The manager is disposed before its entry is removed, so the collection never holds a
			' disposed manager.
			oDisposable = CType(mcolTradePlanPlots.Item(sChartID), IDisposable)
			oDisposable.Dispose()

			mcolTradePlanPlots.Remove(sChartID)

		End If


	End Sub

	Private Sub ITradePlanManager_ProcessTradePlans( _
	 ByVal nPeriodicity As AlbeTix.enuPeriodicity, _
	 ByVal nCompression As Int16) Implements AlbeTix.ITradePlanManager.ProcessTradePlans

		Dim oTradePlans() As AlbeTix.ITradePlan
		Dim oTradePlan As AlbeTix.ITradePlan
		Dim oDP As AlbeTix.CNSDPBase
		Dim dtLastBarDate As Date
		Dim dLastBarClose As Double
		Dim nLastBarIndex As Integer

		If moActiveCache Is Nothing Then Return
		' Plans are processed only when the client supports the current mode. Only plans whose
		' periodicity and compression both match the call are processed.
		If Not moClient.SupportedMode(moOTUtility.Mode) Then Return

		If moActiveCache.CachedPlans.Count > 0 Then
			' The loop runs over a snapshot array, so processing a plan cannot disturb the
			' enumeration of the cache.
			ReDim oTradePlans(moActiveCache.CachedPlans.Count - 1)
			moActiveCache.CachedPlans.CopyTo(oTradePlans, 0)
			For Each oTradePlan In oTradePlans
				If oTradePlan.Periodicity = nPeriodicity And oTradePlan.Compression = nCompression Then

					' Get last bar information to optimize
					' slippage condition checking:
					' ------------------------------------
					oDP = moDataManager.GetDP(oTradePlan.Symbol, oTradePlan.Country, oTradePlan.Exchange, oTradePlan.SymbolType, nPeriodicity, nCompression)
					moDataManager.GetLastBarInfo(oDP, nLastBarIndex, dtLastBarDate, dLastBarClose)

					' Process the Plan:
					' -----------------
					PreProcessPlan(oTradePlan, oDP, dLastBarClose, dtLastBarDate, False)

				End If
			Next
		End If

	End Sub

	Private Sub ITradePlanManager_AdjustOrder( _
	 ByVal oDP As AlbeTix.CNSDPBase, _
	 ByVal nStep As Integer, _
	 ByVal nCondition As Integer, _
	 ByVal dLevel As Double, _
	 ByVal bStopPrice As Boolean) _
	 Implements AlbeTix.ITradePlanManager.AdjustOrder

		Dim bTradePlanEdit As Boolean
		Dim dtLastBarDate As Date
		Dim dLastBarClose As Double

		Dim dLastOrderLevel As Double
		Dim nCompression As Int16
		Dim nLastBarIndex As Integer
		Dim nStartRecord As Integer
		Dim oCondition As ITradeCondition
		Dim oTradePlan As AlbeTix.ITradePlan
		Dim sSymbol As String
		Dim sCountry As String
		Dim sExchange As String
		Dim nSymbolType As AlbeTix.enuSymbolType
		Dim nPeriodicity As AlbeTix.enuPeriodicity

		If oDP Is Nothing Then Exit Sub
		If oDP.NumRec <= 0 Then Exit Sub

		sSymbol = oDP.Symbol
		sCountry = oDP.Country
		sExchange = oDP.Exchange
		nSymbolType = oDP.SymbolType
		nPeriodicity = oDP.Periodicity
		nCompression = oDP.Compression

		oTradePlan = Me.GetActiveTradePlan(oDP, bTradePlanEdit)
		If oTradePlan Is Nothing Then Exit Sub
		If oTradePlan.NumSteps <= 0 Then Exit Sub

		If oTradePlan.Completed Then Exit Sub

		' Get last bar information:
		' -------------------------
		moDataManager.GetLastBarInfo(oDP, nLastBarIndex, dtLastBarDate, dLastBarClose)

		' Get order information:
		' ----------------------
		oCondition = oTradePlan.Steps(nStep).Conditions(nCondition)
		If oCondition.OrderFilled Then Exit Sub

		' Find the record where the step started:
		' ---------------------------------------
		nStartRecord = OTBrokerageUtility2008.COrderUtils.FindRecordByDate(oDP, oTradePlan.Steps(nStep).StartDate)

		' Start the adjustment process:
		' -----------------------------

		If nStartRecord < 0 Then
			' When the step's start date is not found in the bars, the last bar is used as the
			' reference record.
			nStartRecord = nLastBarIndex
		End If

		' Get the Order's level:
		' ----------------------
		dLastOrderLevel = oTradePlan.GetRecentOrderLevel(oDP, nLastBarIndex)

		If OTBrokerageUtility2008.COrderUtils.IsAdjustable(oCondition.OrderType) = True Then
			' The original offset is saved only on the first adjustment. Repeated drags keep the
			' pre-drag value in AdjustedOffset, so it can be reverted.
			If oCondition.Adjusting = False Then

				' Save off the original offset into the
				' Adjusting Offset:
				' -------------------------------------------------
				If OTBrokerageUtility2008.COrderUtils.IsLimitOrder(oCondition.OrderType) And bStopPrice = False Then
					oCondition.AdjustedOffset = oCondition.LimitOffset
				ElseIf OTBrokerageUtility2008.COrderUtils.IsStopOrder(oCondition.OrderType) = True Then
					' For a type that counts as both limit and stop, the stop offset is saved only
					' when the stop price is dragged. The trailing offset still overwrites what
					' was saved before.
					oCondition.AdjustedOffset = oCondition.StopOffset
				End If

				' Save off the original offset into the
				' Adjusting Offset:
				' -------------------------------------------------
				If OTBrokerageUtility2008.COrderUtils.IsTrailingOrder(oCondition.OrderType) Then
					oCondition.AdjustedOffset = oCondition.TrailOffset
				End If

			End If

			' Adjusting stays True until ReplaceOrder finishes or reverts the change. ReplaceOrder
			' returns True without action when this flag is not set.
			oCondition.Adjusting = True
			OTBrokerageUtility2008.COrderUtils.SetOrderLevel(oCondition, oDP, oTradePlan.InitialOrderLevel, _
			 dLastOrderLevel, nStartRecord, dLevel, True, bStopPrice)

		End If

		If bTradePlanEdit And Not (moOTUtility.Mode = AlbeTix.enuMode.Analysis) Then

			If (moTradePlanSetup Is Nothing = False) Then
				moTradePlanSetup.UpdateCondition(nStep, nCondition)
			ElseIf (moTradePlanEditor Is Nothing = False) Then
				moTradePlanEditor.UpdateCondition(nStep, nCondition)
			End If

		End If


	End Sub

	Private Function ITradePlanManager_ReplaceOrder( _
	 ByVal oDP As AlbeTix.CNSDPBase, _
	 ByVal nStep As Integer, _
	 ByVal nCondition As Integer, _
	 ByVal dLevel As Double, _
	 ByVal bStopPrice As Boolean, _
	 ByRef sError As String) _
	 As Boolean Implements AlbeTix.ITradePlanManager.ReplaceOrder

		Dim bTradePlanEdit As Boolean
		Dim bPassed As Boolean

		Dim dLastBarClose As Double
		Dim dtLastBarDate As Date

		Dim dReplaceWithLevel As Double
		Dim dLastOrderLevel As Double
		Dim nCompression As Int16
		Dim nLastBarIndex As Integer
		Dim eResponse As MsgBoxResult
		Dim nStartRecord As Integer
		Dim nSymbolType As AlbeTix.enuSymbolType
		Dim oCondition As AlbeTix.ITradeCondition
		Dim oTradePlan As AlbeTix.ITradePlan

		Dim sSymbol As String
		Dim sCountry As String
		Dim sExchange As String
		Dim sLevelName As String

		Dim nPeriodicity As AlbeTix.enuPeriodicity
		Dim tOrderDetails As AlbeTix.IBrokerClient.TypePlaceOrderDetails

		' If we're in the process of disposing, then don't
		' even bother trying to replace the order.
		' -----------------------------------------------------
		If mbDisposing Then Exit Function

		If oDP Is Nothing Then Exit Function
		If oDP.NumRec <= 0 Then Exit Function

		sSymbol = oDP.Symbol
		sCountry = oDP.Country
		sExchange = oDP.Exchange
		nSymbolType = oDP.SymbolType
		nPeriodicity = oDP.Periodicity
		nCompression = oDP.Compression

		oTradePlan = Me.GetActiveTradePlan(oDP, bTradePlanEdit)
		If oTradePlan Is Nothing Then Exit Function
		If oTradePlan.NumSteps <= 0 Then Exit Function

		If oTradePlan.Completed Then Exit Function

		' Get the condition:
		' ------------------
		oCondition = oTradePlan.Steps(nStep).Conditions(nCondition)

		' If Condition has filled already on the bar provided
		' then exit with the " replacement replaced true" value
		' ----------------------------------------------------
		If oCondition.OrderFilled Then Return True

		' If we aren't adjusting (i.e. user decides not to adjust at the last moment
		' it is now possible for the conditions to become filled before we can spawn
		' the replacement user interface), then exit with the
		' " replacement replaced true" value:
		' --------------------------------------------------------
		If Not oCondition.Adjusting Then Return True

		' Get last bar information:
		' -------------------------
		moDataManager.GetLastBarInfo(oDP, nLastBarIndex, dtLastBarDate, dLastBarClose)

		nStartRecord = OTBrokerageUtility2008.COrderUtils.FindRecordByDate(oDP, oTradePlan.Steps(nStep).StartDate)
		' As in AdjustOrder, only a negative start record is replaced by the last bar index.
		If nStartRecord < 0 Then nStartRecord = nLastBarIndex

		If (nStartRecord < 0 And bTradePlanEdit = False) Or oCondition.OrderFilled Then

			If oCondition.OrderFilled Then
				sError = AlbeTix.modLocalize.TL("Order '%1' has already filled, it cannot be replaced.", oCondition.OrderNumber)
			End If

			' The condition is taken out of adjusting mode before failing. Otherwise later replace
			' calls would act on a stale adjustment.
			RevertAdjustedLevels(oCondition, bStopPrice)
			oCondition.Adjusting = False
			oCondition.AdjustedOffset = 0.0R
			Return False
		End If

		' Get the Order's level:
		' ----------------------
		dLastOrderLevel = oTradePlan.GetRecentOrderLevel(oDP, nLastBarIndex)

		' When no order has been sent to the broker yet, or during an edit session, there is
		' nothing live to replace. Only the plan or the open editor is updated, without
		' confirmation.
		If oCondition.OrderSubmitted = False Or bTradePlanEdit Then
			' The plan is saved only outside an edit session. Inside one, the setup or editor form
			' receives the change instead.
			If bTradePlanEdit = False Then UpdateTradePlan(oTradePlan, moClient.Name)
			If bTradePlanEdit = True And Not (moOTUtility.Mode = AlbeTix.enuMode.Analysis) Then
				If (moTradePlanSetup Is Nothing = False) Then
					moTradePlanSetup.UpdateCondition(nStep, nCondition)
				ElseIf (moTradePlanEditor Is Nothing = False) Then
					moTradePlanEditor.UpdateCondition(nStep, nCondition)
				End If

			End If
			bPassed = True
		Else
			' Only ask for confirmation when working with real money:
			' -------------------------------------------------------
			OTBrokerageUtility2008.COrderUtils.GetOrderLevels(oCondition, oDP, nStartRecord, _
			 oTradePlan.InitialOrderLevel, dLastOrderLevel, dLastBarClose, tOrderDetails)

			If OTBrokerageUtility2008.COrderUtils.IsLimitOrder(oCondition.OrderType) And bStopPrice = False Then
				dReplaceWithLevel = tOrderDetails.dLimitPrice
				sLevelName = AlbeTix.modLocalize.TL("limit price")

			ElseIf OTBrokerageUtility2008.COrderUtils.IsStopOrder(oCondition.OrderType) Then
				dReplaceWithLevel = tOrderDetails.dStopPrice
				sLevelName = AlbeTix.modLocalize.TL("stop price")

			ElseIf OTBrokerageUtility2008.COrderUtils.IsTrailingOrder(oCondition.OrderType) Then
				dReplaceWithLevel = tOrderDetails.dTrailOffset
				sLevelName = AlbeTix.modLocalize.TL("trailing offset")

			End If

			' Confirmation is asked only on accounts that are not paper-based. Paper accounts
			' proceed as if Yes was chosen.
			If moClient.PaperBased = False Then
				eResponse = MsgBox(AlbeTix.modLocalize.TL("Are you sure you wish to replace this order with a %1 of (%2)?", sLevelName, dReplaceWithLevel), _
				 MsgBoxStyle.YesNo, "Order Replacement Confirmation")
			Else
				eResponse = MsgBoxResult.Yes
			End If

			If eResponse = MsgBoxResult.Yes Then
				CLogUtils.LogIt(String.Format("{0}, {1}: {2} order adjusted by user (Trade Plan: {3}, New Level: {4}, Bar Date: {5}).", oTradePlan.Symbol, oTradePlan.Exchange, OTBrokerageUtility2008.COrderUtils.OrderTypeToString(oCondition.OrderType), oTradePlan.TradePlanBase, dReplaceWithLevel, oDP.Date(nLastBarIndex)), CLogUtils.enuLogFrequency.Always)

				' Update and Replace the Trade Plan:
				' ----------------------------------
				UpdateTradePlan(oTradePlan, moClient.Name)
				bPassed = True

			Else
				' On No, the saved offset is restored and the chart redrawn, and the function
				' returns False.
				RevertAdjustedLevels(oCondition, bStopPrice)
				moOTUtility.RefreshChart(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)

			End If

		End If
		' Both the accepted and the declined path clear the adjusting state here. The plan is then
		' processed only when the change was accepted outside an edit session.
		oCondition.Adjusting = False
		oCondition.AdjustedOffset = 0.0R

		' If we aren't editing, then process the trade plan:
		' --------------------------------------------------
		If bTradePlanEdit = False And bPassed Then ProcessPlan(oTradePlan, oDP, dLastBarClose)
		' A declined replacement returns False even though nothing failed.
		Return bPassed

	End Function

#End Region


End Class
