' Combines a system-testing child block (moSystems) and a confirmation child block
' (moConfirmation) into one strategy block, forwarding most base-class calls to both children,
' always systems first. Flags such as HasTracks, HasVote, HasFilters and Dirty are the Or of the
' two children, and SettingsDate is the later of their dates. Analyze runs the systems child,
' possibly on another symbol or time frame, maps its tracks back to the caller's data, then runs
' the confirmation child on the caller's original inputs with the same signals object. Both fields
' must be set before nearly every member is used, since only Description checks for Nothing. Each
' member wraps its body in a Try whose filter, FilterNativeException, collects a native stack for
' LogError; when the Catch runs, a Function or Get falls through and returns its type's default
' value.
Imports System.Runtime.Serialization
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' Because the class implements ISerializable, what gets stored is decided by GetObjectData and the
''' protected constructor, and they handle only the two child blocks.
''' </summary>
<Serializable()> _
Public Class CBlockClassicConfirmation
  Inherits CStrategyBlockBase
  Implements ISerializable

#Region "Serialization"
  ''' <summary>
  ''' System-testing child, declared as the base type but read and written as CBlockSystemTesting.
  ''' It alone supplies Description, NoOptimization, ClickTrack handling and the forced symbol and
  ''' time frame used in Analyze.
  ''' </summary>
  Private moSystems As CStrategyBlockBase
  ''' <summary>
  ''' Confirmation child. DoVoteProbe casts it to CBlockConfirmation, so it must hold that type.
  ''' </summary>
  Private moConfirmation As CStrategyBlockBase

  ''' <summary>
  ''' Reads back the same two keys, with the same types, that GetObjectData writes, so renaming a
  ''' key or changing a type on one side breaks reading previously stored blocks.
  ''' </summary>
  Protected Sub New(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)

    moSystems = CType(oData.GetValue("moSystems", GetType(CBlockSystemTesting)), CBlockSystemTesting)
    moConfirmation = CType(oData.GetValue("moConfirmation", GetType(CBlockConfirmation)), CBlockConfirmation)
  End Sub
  ''' <summary>
  ''' The Demand makes callers hold the serialization-formatter permission before the object's state
  ''' is handed out.
  ''' </summary>
  <SecurityPermission(SecurityAction.Demand, SerializationFormatter:=True)> _
    Protected Sub GetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext) Implements ISerializable.GetObjectData

    oData.AddValue("moSystems", moSystems, GetType(CBlockSystemTesting))
    oData.AddValue("moConfirmation", moConfirmation, GetType(CBlockConfirmation))
  End Sub
#End Region

#Region "Public Overrides"
  ''' <summary>
  ''' Fixed display name, which VBAScriptNotifyName also returns.
  ''' </summary>
  Public Overrides Function Name() As String
    Dim sNativeStack As String = String.Empty
    Try
      Return "Confirm"
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
      Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Function
  ''' <summary>
  ''' The setter pushes the ID into both children so they share the composite's ID. Analyze relies
  ''' on this when it looks up the sub-result by moSystems.UniqueID. The setter has no Try, so a
  ''' missing child raises straight to the caller.
  ''' </summary>
  Public Overrides Property UniqueID() As String
    Get
      Dim sNativeStack As String = String.Empty
      Try
        Return msUniqueID
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
        Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try
    End Get
    Set(ByVal Value As String)
      msUniqueID = Value
      moSystems.UniqueID = Value
      moConfirmation.UniqueID = Value
    End Set
  End Property

  ''' <summary>
  ''' Delegates to the systems child and falls back to translated text when it is Nothing; this is
  ''' the only member here that tolerates a missing child.
  ''' </summary>
  Public Overrides Function Description() As String
    Dim sNativeStack As String = String.Empty
    Try
      If Not moSystems Is Nothing Then
        Return moSystems.Description()
      End If
      'Used for DuplicateBlock
      Return TL("Confirms signals")
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
      Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Function

  Public Overrides Function LongDescription() As String
    Dim sNativeStack As String = String.Empty
    Try
      Return TL("Performs signal's confirmaton between different signals lines, that can be the same periodicity or different periodicities")
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
      Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Function

  ''' <summary>
  ''' The composite forces no symbol itself; Analyze reads any forced symbol from moSystems.Symbol
  ''' instead.
  ''' </summary>
  Public Overrides ReadOnly Property Symbol() As String
    Get
      Dim sNativeStack As String = String.Empty
      Try
        Return ""
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
        Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Zero here means the composite imposes no time frame of its own; Analyze checks
  ''' moSystems.Timeframe instead.
  ''' </summary>
  Public Overrides ReadOnly Property Timeframe() As Integer
    Get
      Dim sNativeStack As String = String.Empty
      Try
        Return 0
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
        Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' The connection rule is taken from the confirmation child alone.
  ''' </summary>
  Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
    Get
      Dim sNativeStack As String = String.Empty
      Try
        Return moConfirmation.AcceptsMultipleConnections
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
        Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' VB Or on Booleans does not short-circuit, so both children are always queried, and the result
  ''' is True if either reports tracks.
  ''' </summary>
  Public Overrides ReadOnly Property HasTracks() As Boolean
    Get
      Dim sNativeStack As String = String.Empty
      Try
        Return moSystems.HasTracks() Or moConfirmation.HasTracks()
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
        Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try
    End Get
  End Property
  Public Overrides ReadOnly Property HasVote() As Boolean
    Get
      Dim sNativeStack As String = String.Empty
      Try
        Return moSystems.HasVote Or moConfirmation.HasVote()
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
        Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try
    End Get
  End Property
  Public Overrides ReadOnly Property HasFilters() As Boolean
    Get
      Dim sNativeStack As String = String.Empty
      Try
        Return moSystems.HasFilters Or moConfirmation.HasFilters
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
        Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' True when either child has unsaved changes, so a save must go to both, as SaveSettings does.
  ''' </summary>
  Public Overrides ReadOnly Property Dirty() As Boolean
    Get
      Dim sNativeStack As String = String.Empty
      Try
        Return moSystems.Dirty Or moConfirmation.Dirty
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
        Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Compares the two dates as OLE Automation numbers and converts the larger back. For example,
  ''' 40000.5 and 40001.0 give 40001.0, so the later child's settings time is returned.
  ''' </summary>
  Public Overrides ReadOnly Property SettingsDate() As System.DateTime
    Get
      Dim sNativeStack As String = String.Empty
      Try
        Return Date.FromOADate(Math.Max(moSystems.SettingsDate.ToOADate, moConfirmation.SettingsDate.ToOADate))
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
        Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' The short overload passes Nothing for both the DAO database and the OleDb connection, leaving
  ''' the children to open their own storage if they need it.
  ''' </summary>
  Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
    Dim sNativeStack As String = String.Empty
    Try
      LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
      Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub
  ''' <summary>
  ''' Loads the systems child before the confirmation child; if the first raises and the filter
  ''' catches it, the second is never loaded.
  ''' </summary>
  Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As DAO.Database, ByVal oADOConn As JetOleDb.OleDbConnection)
    Dim sNativeStack As String = String.Empty
    Try
      moSystems.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, oDB, oADOConn)
      moConfirmation.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, oDB, oADOConn)
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
      Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

  ''' <summary>
  ''' Same order as loading; a caught failure in the systems child leaves the confirmation child
  ''' unsaved.
  ''' </summary>
  Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
    Dim sNativeStack As String = String.Empty
    Try
      moSystems.SaveSettings(sPath, bReSave)
      moConfirmation.SaveSettings(sPath, bReSave)
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
      Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

  ''' <summary>
  ''' Deletes both children's settings under the same path, systems first.
  ''' </summary>
  Public Overrides Sub DeleteSettings(ByVal sPath As String)
    Dim sNativeStack As String = String.Empty
    Try
      moSystems.DeleteSettings(sPath)
      moConfirmation.DeleteSettings(sPath)
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
      Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

  ''' <summary>
  ''' Passes no strategy-finder delegate, so EditSettingsEx gives the UI no parameter-adding
  ''' callback.
  ''' </summary>
  Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String) As Boolean
    Dim sNativeStack As String = String.Empty
    Try
      Return EditSettingsEx(sProfileName, sStrategyPath, Nothing)
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
      Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Function

  ''' <summary>
  ''' Shows one dialog that hosts both children's editor controls and copies values back only on OK,
  ''' so Cancel leaves both children unchanged. The delegate is stored in mdelAddParam before
  ''' InitUI. oAddConST points at AddStrategyFinderParameters only when a delegate was given;
  ''' otherwise it stays Nothing.
  ''' </summary>
  Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As DelegateAddStrategyFinderParameter) As Boolean
    Dim sNativeStack As String = String.Empty
    Try
      Dim bReturn As Boolean
      Dim oForm As frmBlockClassicConfirmation
      Dim moBlockSystemTesting As CBlockSystemTesting
      Dim moBlockConfirmation As CBlockConfirmation
      Dim oAddConST As DelegateAddStrategyFinderParameter
      Dim oDS As DataSet
      Dim oTAdd As DataTable
      Dim oTParam As DataTable
      Dim oIni As OTUtility2008.CIni
      oForm = New frmBlockClassicConfirmation()
      ' Implicit narrowing from the base type; it requires moSystems and moConfirmation to really
      ' be CBlockSystemTesting and CBlockConfirmation.
      moBlockSystemTesting = moSystems
      moBlockConfirmation = moConfirmation
      mdelAddParam = delAddParam
      If Not mdelAddParam Is Nothing Then
        oAddConST = AddressOf AddStrategyFinderParameters
      End If

      ' oTParam, oTAdd, oDS and oIni start as Nothing, and the same four locals are handed to
      ' GetValuesFromUI later, so whatever InitUI leaves in them is what the read-back receives.
      moBlockSystemTesting.InitUI(oForm.ctlBlockSystemTesting1, sPath, oAddConST, oTParam, oTAdd, oDS, oIni)
      moBlockConfirmation.InitUI(oForm.ctlBlockConfirmation1, oAddConST)
      bReturn = (oForm.ShowDialog() = System.Windows.Forms.DialogResult.OK)
      If bReturn Then
        'Pass Forms back into class on return.
        moBlockSystemTesting.GetValuesFromUI(oForm.ctlBlockSystemTesting1, oTParam, oTAdd, oDS, oIni)
        moBlockConfirmation.GetValuesFromUI(oForm.ctlBlockConfirmation1)
      End If
      ' The form is disposed after its values have been read, on both the OK and the Cancel paths.
      oForm.Dispose()
      Return bReturn
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
      Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Function

  ''' <summary>
  ''' Rebuilds the composite's own sorted list of periods, which Analyze passes to AdjustTimeFrame,
  ''' then hands the same arrays to both children. Both arrays need at least nNumPCs elements. If
  ''' the CPeriod comparer judges two entries equal, SortedList.Add throws and neither child is
  ''' updated.
  ''' </summary>
  Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
    Dim sNativeStack As String = String.Empty
    Try
      Dim oPeriod As CPeriod
      Dim k As Integer

      mcolTimeframes = New SortedList(New CPeriod, nNumPCs)
      For k = 0 To nNumPCs - 1
        ' GetValue(k) returns Object, so each entry is converted to enuPeriodicity and Short
        ' before the CPeriod is built.
        oPeriod = New CPeriod(CType(anPeriodicity.GetValue(k), enuPeriodicity), CShort(anCompression.GetValue(k)))
        mcolTimeframes.Add(oPeriod, oPeriod)
      Next k
      moSystems.SetTimeFrames(nNumPCs, anPeriodicity, anCompression)
      moConfirmation.SetTimeFrames(nNumPCs, anPeriodicity, anCompression)
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
      Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try

  End Sub

  ''' <summary>
  ''' Both children append to the same list, systems entries first.
  ''' </summary>
  Public Overrides Sub GetParameterList(ByVal colList As SortedList)
    Dim sNativeStack As String = String.Empty
    Try
      moSystems.GetParameterList(colList)
      moConfirmation.GetParameterList(colList)
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
      Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

  ''' <summary>
  ''' Both children read their values from the same shared list.
  ''' </summary>
  Public Overrides Sub SetParameters(ByVal colList As SortedList)
    Dim sNativeStack As String = String.Empty
    Try
      'Once this business class is created, set its parameters from the collection.
      moSystems.SetParameters(colList)
      moConfirmation.SetParameters(colList)
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
      Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

  ''' <summary>
  ''' Both children draw onto the same plot, confirmation output after systems output.
  ''' </summary>
  Public Overrides Sub Plot(ByVal sUniqueID As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, _
          ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oSymbol As AlbeTix.INSSymbol, ByVal oResult As CVotingResultBase, _
          ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings)
    Dim sNativeStack As String = String.Empty
    Try
      moSystems.Plot(sUniqueID, sName, oDP, nPeriodicity, nCompression, nStartRec, nNumRec, oSymbol, oResult, oSignals, oPlot, oDisplaySettings)
      moConfirmation.Plot(sUniqueID, sName, oDP, nPeriodicity, nCompression, nStartRec, nNumRec, oSymbol, oResult, oSignals, oPlot, oDisplaySettings)
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
      Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

  ''' <summary>
  ''' Button 1 with shift 0 calls DoAssistant, which is empty. Button 1 with shift 1 opens the vote
  ''' probe for record lRec. Any other combination does nothing.
  ''' </summary>
  Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockID As String, ByVal oDP As CNSDPBase, _
          ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oSymbol As AlbeTix.INSSymbol, ByVal nPeriodicity As AlbeTix.enuPeriodicity, _
          ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
    Dim sNativeStack As String = String.Empty
    Try
      If nButton = 1 And nShift = 0 Then
        Call DoAssistant()
      ElseIf nButton = 1 And nShift = 1 Then
        Call DoVoteProbe(oSignals, oDP, lRec)
      End If
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
      Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

  ''' <summary>
  ''' Track clicks go only to the systems child, since its tracks are the ones being confirmed.
  ''' </summary>
  Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, _
          ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, _
          ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sName As String, ByVal nType As enuTrackType)
    Dim sNativeStack As String = String.Empty
    Try
      'Fire the block Track Selection Event

      moSystems.ClickTrack(nButton, nShift, sUniqueID, oDP, oResult, oSignals, nPeriodicity, nCompression, sName, nType)
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
      Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

  ''' <summary>
  ''' If the confirm symbol, its data, its sub-result or the time-frame adjustment cannot be
  ''' obtained, the method exits before either child analyzes, so the confirmation child does not
  ''' run on that call either.
  ''' </summary>
  Public Overrides Sub Analyze(ByVal oDP As AlbeTix.CNSDPBase, ByVal nPeriodicity As enuPeriodicity, _
          ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal bOptimize As Boolean, _
          ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As AlbeTix.INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase)

    Dim sNativeStack As String = String.Empty
    Try
      Dim bOptimize2, bTimeChange, bSymbolChange As Boolean
      Dim oDP2 As CNSDPBase
      Dim oSymbol2 As AlbeTix.INSSymbol
      Dim nStartRec2, nNumRec2 As Integer

      ' Requires that the caller has already stamped oSignals. Debug.Assert only checks this in
      ' debug builds.
      Call Debug.Assert(Not oSignals.TimeStamp = -1)

      'Check if the block has a forced symbol.
      oSymbol2 = oSymbol
      oDP2 = oDP
      Dim oSubResult As CVotingResultBase = oResult
      Dim oSymbolTS As AlbeTix.tSymbol
      ' The systems child works on tSettings2 and the "2" locals. Only bOptimized is copied back
      ' into the caller's tSettings, and only after a symbol or time change.
      Dim tSettings2 As TypeAnalyzeSettings = tSettings
      bOptimize2 = bOptimize
      nStartRec2 = nStartRec
      nNumRec2 = nNumRec
      ' The forced symbol applies only when moSystems.Symbol is non-blank and differs from the
      ' current symbol under CompareTo. For example, a forced "B" while analyzing "A" switches to
      ' B, while a forced "B" while analyzing "B" changes nothing.
      If moSystems.Symbol.Trim.Length > 0 And Not (oSymbol.Symbol.CompareTo(moSystems.Symbol) = 0) Then
        'Forced Symbol.
        oSymbolTS.sSymbol = oSymbol.Symbol
        oSymbolTS.sCountry = oSymbol.Country
        oSymbolTS.sExchange = oSymbol.Exchange
        oSymbolTS.nSymbolType = oSymbol.SymbolType
        oSymbol2 = oSymbol.GetConfirmSymbol(moSystems.Symbol, "", "", CType(-1, enuSymbolType), oSymbolTS, True)
        If oSymbol2 Is Nothing Then Exit Sub
        'Get the analyze time.
        tSettings2.dLastOptimized = oSymbol2.GetDate("BTRunDate", True)
        bOptimize2 = (tSettings2.dLastOptimized < tSettings.dBTEndDate)
        tSettings2.bOptimized = False

        ' Fetches the forced symbol's data at the caller's periodicity and compression; if none is
        ' found, the symbol obtained above is disposed before leaving.
        oDP2 = oDP.GetDPEx(oSymbol2.Symbol, oSymbol2.Country, oSymbol2.Exchange, oSymbol2.SymbolType, nPeriodicity, nCompression)
        If oDP2 Is Nothing Then
          oSymbol2.Dispose()
          Exit Sub
        End If
        ' The caller's start and count index the original series, so the whole new series is used
        ' instead.
        nStartRec2 = 0
        nNumRec2 = oDP2.NumRec
        'Get the subresult.
        oSubResult = oResult.GetResult(moSystems.UniqueID, oDP2.Symbol, oDP2.Country, oDP2.Exchange, oDP2.SymbolType)
        If oSubResult Is Nothing Then
          oSymbol2.Dispose()
          Exit Sub
        End If
        bSymbolChange = True
      End If

      'Activate time frame
      If moSystems.Timeframe <> 0 Then
        Dim oPeriod As New CPeriod(nPeriodicity, nCompression)

        'If there is no time frame it does nothing.
        If Not OTUtility2008.CStrategyBlockUtils.AdjustTimeFrame(CType(oDP2, CNSDPBase), mcolTimeframes, moSystems.Timeframe, oPeriod, oDP2) Then
          If bSymbolChange Then oSymbol2.Dispose()
          Exit Sub
        End If
        ' The adjusted series has its own record numbering, so the whole series is analyzed again.
        nStartRec2 = 0
        nNumRec2 = oDP2.NumRec

        bTimeChange = True
      End If

      'Call SubSystem Analyze for each subsystem with the optimized
      moSystems.Analyze(oDP2, nPeriodicity, nCompression, nStartRec2, nNumRec2, bOptimize2, tSettings2, oSymbol2, oSubResult, oSignals)
      If bSymbolChange Or bTimeChange Then
        If bSymbolChange Then
          'Restore the real symbol information.
          If tSettings2.bOptimized Then
            'The Analyze was really made.
            oSymbol2.BeginUpdate()
            ' The run date and backtest end are written between BeginUpdate and EndUpdate so both
            ' are stored together on the forced symbol.
            oSymbol2.SetDate("BTRunDate", True, Now)
            oSymbol2.SetDate("BTEnd", True, tSettings2.dBTEndDate)
            oSymbol2.EndUpdate()
          End If
          ' Only objects fetched for the forced symbol are disposed; without a symbol change,
          ' oSubResult is the caller's oResult and is left alone.
          oSymbol2.Dispose()
          'break reference
          oSubResult.Dispose()
        End If
        'Update the global optimized value with the block one.
        tSettings.bOptimized = tSettings2.bOptimized
        ' Maps tracks produced on oDP2 onto the caller's oDP so the confirmation child sees them
        ' aligned with the original bars.
        oSignals.ConvertTracks(nPeriodicity, nCompression, oDP2, oDP)
      End If
      ' The confirmation child always gets the caller's original data, range, settings, symbol and
      ' result, whatever the systems child used.
      moConfirmation.Analyze(oDP, nPeriodicity, nCompression, nStartRec, nNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals)
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
      Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

  ''' <summary>
  ''' Whether optimization is skipped is decided by the systems child alone.
  ''' </summary>
  Public Overrides Function NoOptimization() As Boolean
    Dim sNativeStack As String = String.Empty
    Try
      Return moSystems.NoOptimization()
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
      Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Function

#End Region

#Region "Public VBA"
  ''' <summary>
  ''' Script notifications use the same name as Name(), that is "Confirm".
  ''' </summary>
  Public Overrides ReadOnly Property VBAScriptNotifyName() As String
    Get
      Dim sNativeStack As String = String.Empty
      Try
        Return Name()
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
        Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try
    End Get
  End Property
  Public Overrides ReadOnly Property VBAScriptNotifyPriority() As enumNotifyPriority
    Get
      Dim sNativeStack As String = String.Empty
      Try
        Return enumNotifyPriority.Medium
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
        Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try
    End Get
  End Property
  ''' <summary>
  ''' A deleted script may be referenced by either child, so both are told.
  ''' </summary>
  Public Overrides Sub VBAScriptDeleted(ByVal nType As enumVBAScriptType, ByVal sProgID As String)
    Dim sNativeStack As String = String.Empty
    Try
      moSystems.VBAScriptDeleted(nType, sProgID)
      moConfirmation.VBAScriptDeleted(nType, sProgID)
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
      Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub
  ''' <summary>
  ''' Both arrays are passed ByRef to each child in turn, so any change the systems child makes to
  ''' them is what the confirmation child receives.
  ''' </summary>
  Public Overrides Sub VBAScriptChanged(ByRef anType() As enumVBAScriptType, ByRef asProgID() As String)
    Dim sNativeStack As String = String.Empty
    Try
      moSystems.VBAScriptChanged(anType, asProgID)
      moConfirmation.VBAScriptChanged(anType, asProgID)
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
      Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub
  ''' <summary>
  ''' Lets both children finish work after a run of VBAScriptChanged calls, systems first.
  ''' </summary>
  Public Overrides Sub VBAScriptChangedFinalCall()
    Dim sNativeStack As String = String.Empty
    Try
      moSystems.VBAScriptChangedFinalCall()
      moConfirmation.VBAScriptChangedFinalCall()
    Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
      Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub
#End Region

#Region " Private functions "

  ''' <summary>
  ''' Left without a body, so a plain left click on the vote does nothing.
  ''' </summary>
  Private Sub DoAssistant()

  End Sub
  ''' <summary>
  ''' Ignores records outside 0 to NumRec-1; with NumRec 50, only 0 through 49 are accepted.
  ''' ctlProbe is handed to the form's constructor and then to SetupVoteProbe, and nprevRec and
  ''' nCurRec start at 0 before SetupVoteProbe receives them. The dialog is shown only when nRec -
  ''' nprevRec &gt;= 0; for example, nRec 10 with nprevRec 12 shows nothing. The form is disposed
  ''' either way.
  ''' </summary>
  Private Sub DoVoteProbe(ByVal oSignals As CVotingSignalsBase, ByVal oDP As CNSDPBase, ByVal nRec As Integer)
    If nRec > oDP.NumRec - 1 Or nRec < 0 Then Exit Sub
    Dim oFormProbe As frmBlockClassicConfirmationProbe
    Dim ctlProbe As ctlBlockConfirmationProbe
    oFormProbe = New frmBlockClassicConfirmationProbe(ctlProbe)
    Dim nprevRec As Integer
    Dim nCurRec As Integer
    Dim moBlockClassicConfirmation As CBlockConfirmation
    ' CType raises InvalidCastException if moConfirmation is not a CBlockConfirmation. This method
    ' has no handler of its own, so the error reaches ClickVote's Catch.
    moBlockClassicConfirmation = CType(moConfirmation, CBlockConfirmation)
    moBlockClassicConfirmation.SetupVoteProbe(ctlProbe, oSignals, oDP, nRec, nprevRec, nCurRec)
    If nRec - nprevRec >= 0 Then
      oFormProbe.ShowDialog()
    End If
    oFormProbe.Dispose()
  End Sub
#End Region


End Class
