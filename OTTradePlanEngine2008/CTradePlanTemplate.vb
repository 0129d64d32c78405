' Pairs a named template with one long and one short trade plan, and keeps their directions fixed.
' Loading a plan from a stream or assigning one through the LongPlan or ShortPlan setter sets the
' long plan to buy and the short plan to sell short. Serialization writes the name, then the long
' plan, then the short plan. FromBinary must read them back in that order from the same stream.
' SetTradeInfo gives both plans the same account and symbol data, and Validate requires both plans
' to exist and pass their own checks.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ITradePlan = AlbeTix.ITradePlan
Imports AlbeTix

Public Class CTradePlanTemplate
	Implements ITradePlanTemplate

	Private msTemplateName As String
	Private moLongPlan As ITradePlan
	Private moShortPlan As ITradePlan

	''' <summary>
	''' Both plans must be set here, because they are called without a null check.
	''' </summary>
	Private Sub ITradePlanTemplate_ToBinary(ByVal oWriter As System.IO.BinaryWriter) Implements ITradePlanTemplate.ToBinary
		oWriter.Write(msTemplateName)
		moLongPlan.ToBinary(oWriter)
		moShortPlan.ToBinary(oWriter)
    End Sub

    Private Sub ITradePlanTemplate_FromBinary(ByVal sAccountName As String, _
                                              ByVal sSymbol As String, _
                                              ByVal sCountry As String, _
                                              ByVal sExchange As String, _
                                              ByVal nSymbolType As enuSymbolType, _
                                              ByVal nPeriodicity As enuPeriodicity, _
                                              ByVal nCompression As Short, _
                                              ByVal colStops As System.Collections.SortedList, _
                                              ByVal oOTUtility As IOTUtility, _
                                              ByVal oReader As System.IO.BinaryReader) Implements ITradePlanTemplate.FromBinary

        ' The name is read first because ToBinary wrote it first. The long plan then reads its own
        ' bytes, which leaves the reader at the start of the short plan's data.
        msTemplateName = oReader.ReadString
        moLongPlan = New CTradePlan
        moLongPlan.FromBinary(sAccountName, _
                              sSymbol, _
                              sCountry, _
                              sExchange, _
                              nSymbolType, _
                              nPeriodicity, _
                              nCompression, _
                              colStops, _
                              oOTUtility, _
                              oReader)
		moLongPlan.SetDirection(IOrder.enuOrderAction.oaBuy)
		moShortPlan = New CTradePlan
		moShortPlan.FromBinary(sAccountName, _
							   sSymbol, _
                              sCountry, _
                              sExchange, _
                              nSymbolType, _
                              nPeriodicity, _
                              nCompression, _
                              colStops, _
							   oOTUtility, _
							   oReader)
		moShortPlan.SetDirection(IOrder.enuOrderAction.oaSellShort)
	End Sub

	''' <summary>
	''' Builds a separate template from clones of each plan, made with the caller's stop list and
	''' utility. Assigning them through the setters applies the buy and sell-short directions again.
	''' The name is set while the new template has no plans yet, so it is not copied into their
	''' TradePlanBase.
	''' </summary>
	Private Function ITradePlanTemplate_Clone(ByVal colStops As System.Collections.SortedList, ByVal oOTUtility As IOTUtility) As ITradePlanTemplate Implements ITradePlanTemplate.Clone
        Dim oNewTemplate As ITradePlanTemplate

        oNewTemplate = New CTradePlanTemplate
        oNewTemplate.TemplateName = msTemplateName
		oNewTemplate.LongPlan = moLongPlan.Clone(colStops, oOTUtility)
        oNewTemplate.ShortPlan = moShortPlan.Clone(colStops, oOTUtility)
		ITradePlanTemplate_Clone = oNewTemplate
    End Function

	''' <summary>
	''' Orders by name, then by long plan, then by short plan, and moves to the next key only on a
	''' tie. Each comparison is made from oTemplate's side.
	''' </summary>
	Public Function CompareTo(ByVal oTemplate As ITradePlanTemplate) As Integer Implements ITradePlanTemplate.CompareTo
		Dim sCallStack As String
		Dim nRetVal As Integer

		sCallStack = ""

		Try

			nRetVal = oTemplate.TemplateName.CompareTo(msTemplateName)
			If nRetVal = 0 Then
				nRetVal = oTemplate.LongPlan.CompareTo(moLongPlan)
				If nRetVal = 0 Then
					nRetVal = oTemplate.ShortPlan.CompareTo(moShortPlan)
				End If
			End If

		Catch exc As Exception When modOTError.FilterNativeException(IntPtr.Zero, sCallStack)
			modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sCallStack, False)
		End Try

		Return nRetVal

	End Function

    ''' <summary>
    ''' Gives both plans the same account, quantity, symbol and bar settings so both sides describe
    ''' one instrument. Both plans must already exist.
    ''' </summary>
    Private Sub ITradePlanTemplate_SetTradeInfo(ByVal sAccountName As String, _
	ByVal fInitialQuantity As Single, _
	ByVal sSymbol As String, _
    ByVal sCountry As String, _
    ByVal sExchange As String, _
	ByVal nSymbolType As AlbeTix.enuSymbolType, _
	ByVal nPeriodicity As enuPeriodicity, _
	ByVal nCompression As Short) Implements ITradePlanTemplate.SetTradeInfo

		moLongPlan.AccountName = sAccountName
		moLongPlan.InitialQuantity = fInitialQuantity
		moLongPlan.Symbol = sSymbol
        moLongPlan.Country = sCountry
        moLongPlan.Exchange = sExchange
        moLongPlan.SymbolType = nSymbolType
		moLongPlan.Periodicity = nPeriodicity
		moLongPlan.Compression = nCompression

		moShortPlan.AccountName = sAccountName
		moShortPlan.InitialQuantity = fInitialQuantity
		moShortPlan.Symbol = sSymbol
        moShortPlan.Country = sCountry
        moShortPlan.Exchange = sExchange
        moShortPlan.SymbolType = nSymbolType
		moShortPlan.Periodicity = nPeriodicity
		moShortPlan.Compression = nCompression

    End Sub

    Private Function ITradePlanTemplate_Validate(ByVal oOrderSupport As AlbeTix.IOrderSupport, _
                                                 ByRef nError As enuValidationError, _
                                                 ByRef sError As String) As Boolean Implements ITradePlanTemplate.Validate

        ' Paper mode is set on the caller's order support before any check runs, and it stays set
        ' even when validation fails.
        oOrderSupport.PaperBased = True
        ' A missing plan is reported before any plan is validated, and nError is not touched on
        ' this path.
        If moLongPlan Is Nothing Then
            sError = TL("The Long TradePlan is not setup!") & ControlChars.CrLf & _
            TL("Please setup the Long TradePlan before saving template.")
            Return False
        ElseIf moShortPlan Is Nothing Then
            sError = TL("The Short TradePlan is not setup!") & ControlChars.CrLf & _
            TL("Please setup the Short TradePlan before saving template.")
            Return False
        End If

        ' The plan fills nError and sError itself, and a non-empty message gets the failing side
        ' as a prefix. The short plan is checked only if the long plan passed.
        If moLongPlan.Validate(oOrderSupport, False, True, nError, sError) = False Then
            If Not sError Is Nothing AndAlso sError.Length Then
                sError = TL("An error was encountered in your Long TradePlan: ") & ControlChars.CrLf & sError
            End If
            Return False
        End If

        If moShortPlan.Validate(oOrderSupport, False, True, nError, sError) = False Then
            If Not sError Is Nothing AndAlso sError.Length Then
                sError = TL("An error was encountered in your Short TradePlan: ") & ControlChars.CrLf & sError
            End If
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Clones the short plan and gives the clone the long plan's account, symbol, bar settings and
    ''' quantity. It then sets the clone to buy and applies InvertVBA. Returns True only when the
    ''' long plan compares equal to this copy; neither stored plan is changed.
    ''' </summary>
    Private Function ITradePlanTemplate_CopyLongPlan(ByVal colStops As System.Collections.SortedList, ByVal oOTUtility As AlbeTix.IOTUtility) As Boolean Implements AlbeTix.ITradePlanTemplate.CopyLongPlan

        Dim oNewPlan As AlbeTix.ITradePlan

        If moShortPlan Is Nothing Then
            Return False
        End If

        oNewPlan = moShortPlan.Clone(colStops, oOTUtility)
        oNewPlan.AccountName = moLongPlan.AccountName
        oNewPlan.Symbol = moLongPlan.Symbol
        oNewPlan.Country = moLongPlan.Country
        oNewPlan.Exchange = moLongPlan.Exchange
        oNewPlan.SymbolType = moLongPlan.SymbolType
        oNewPlan.Periodicity = moLongPlan.Periodicity
        oNewPlan.Compression = moLongPlan.Compression
        oNewPlan.InitialQuantity = moLongPlan.InitialQuantity
        oNewPlan.SetDirection(AlbeTix.IOrder.enuOrderAction.oaBuy)
        oNewPlan.InvertVBA()

        Return moLongPlan.CompareTo(oNewPlan) = 0

    End Function

	Private Property ITradePlanTemplate_TemplateName() As String Implements ITradePlanTemplate.TemplateName
		Get
			ITradePlanTemplate_TemplateName = msTemplateName
		End Get
		Set(ByVal Value As String)
			' A plan assigned after this call does not receive the name until the name is set
			' again.
			msTemplateName = Value
            If Not moLongPlan Is Nothing Then
                moLongPlan.TradePlanBase = msTemplateName
            End If
            If Not moShortPlan Is Nothing Then
                moShortPlan.TradePlanBase = msTemplateName
            End If
		End Set
    End Property

    Private Property ITradePlanTemplate_LongPlan() As AlbeTix.ITradePlan Implements AlbeTix.ITradePlanTemplate.LongPlan
        Get
            ITradePlanTemplate_LongPlan = moLongPlan
        End Get
        Set(ByVal Value As AlbeTix.ITradePlan)
            ' Any long plan assigned is set to buy. Nothing is stored without a direction call.
            moLongPlan = Value
            If Not moLongPlan Is Nothing Then
                moLongPlan.SetDirection(AlbeTix.IOrder.enuOrderAction.oaBuy)
            End If
        End Set
    End Property


    Private Property ITradePlanTemplate_ShortPlan() As AlbeTix.ITradePlan Implements AlbeTix.ITradePlanTemplate.ShortPlan
        Get
            ITradePlanTemplate_ShortPlan = moShortPlan
        End Get
        Set(ByVal Value As AlbeTix.ITradePlan)
            moShortPlan = Value
            If Not moShortPlan Is Nothing Then
                moShortPlan.SetDirection(AlbeTix.IOrder.enuOrderAction.oaSellShort)
            End If
        End Set
    End Property
End Class
