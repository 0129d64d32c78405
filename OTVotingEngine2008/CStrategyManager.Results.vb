' Manages the results, orders and validation side of a strategy manager that owns a collection of
' CStrategyMain objects (mcolStrategies) plus an optional results manager (moResultsMgr). Bulk
' operations first walk every strategy in the collection and then act on moResultsMgr, which is
' skipped when it is Nothing. Order cleanups open one COrders object, work on the table it was
' initialized with, then switch it to each strategy's own table with ChangeOrdersTable.
' ValidateStrategySystems records bad system names and a flag that GetBadSystemNames reads, so
' those names are only reported after a validation call. Most members catch exceptions, log them
' through modOTError when FilterNativeException returns True, and then return the type's default
' value.
Imports JetOleDb
Imports dao
Imports System.IO
Imports OTUtility2008
Imports OTReportingEngine2008
Imports OTDataStoreAPI2008
Imports AlbeTix



Partial Public Class CStrategyManager
Inherits CStrategyBlockBase
Implements OTUtility2008.IStrategyManager

#Region " Events "
   'Events

#End Region

#Region "   Member Variables"

   'Vars to maintain system info from loaded voting tree

#End Region

#Region "  Methods  "

   ' Desc     : Returns strategy manager settings time stamp
   Public Property StrategyManagerSettingsDate() As Date
      Get
         Const sPROC_NAME As String = "CStrategyManager::StrategyManagerSettingsDate(get)"

         Dim sBackTrace As String = ""

         Try

            ' Returns the cached timestamp only; unlike the setter, it does not read the ini file.
            StrategyManagerSettingsDate = mdSettingsDate

            'Back trace exception handling block
         Catch oEx As Exception
            If modOTError.FilterNativeException(IntPtr.Zero, sBackTrace) Then
               modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBackTrace, False)
            End If
         End Try

      End Get
      Set(ByVal dSettingsDate As Date)

         ' Desc     : Saves time stamp

         Dim oIni As CIni
         Const sPROC_NAME As String = "CStrategyManager::StrategyManagerSettingsDate(set)"

         ' The setter has no handler, so a failure to open or write the ini propagates to the
         ' caller. ValidateStrategySystems, for example, catches it in its own handler.
         oIni = New CIni(msProfilePath, msUniqueID)

         mdSettingsDate = dSettingsDate
         ' The cached field is updated before the write, so the getter reports the new date even
         ' if SaveData then fails.
         oIni.SaveData("General", "ConfigDate", mdSettingsDate)

         oIni.Dispose()
         oIni = Nothing

      End Set
   End Property

   ''' <summary>
   ''' Resets a strategy's timeframe list and then enables the first nNumPCs periodicity/compression
   ''' pairs. Index i of both arrays forms one pair, so each array must hold at least nNumPCs
   ''' entries. For example, nNumPCs = 2 enables (anPeriodicity(0), anCompression(0)) and
   ''' (anPeriodicity(1), anCompression(1)). With nNumPCs = 0 only the clear and the AllTimeframes
   ''' flag take effect.
   ''' </summary>
   Private Sub EnableStrategyTimeframes(ByVal oStrategy As CStrategyMain, ByVal bAll As Boolean, ByVal nNumPCs As Integer, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
      Dim i As Integer
      ' The clear comes first so that timeframes from an earlier call do not remain enabled next
      ' to the new pairs.
      oStrategy.ClearEnabledTimeframes()
      oStrategy.AllTimeframes = bAll
      For i = 0 To nNumPCs - 1
         Call oStrategy.EnableTimeframe(anPeriodicity(i), anCompression(i))
      Next i
   End Sub

   Public Overrides Sub DeleteSymbolResults(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)

      Const sPROC_NAME As String = "CStrategyManager::DeleteSymbolResults()"
      Dim sBackTrace As String = ""

      Try

         Dim oStrategy As CStrategyMain

         ' Per-strategy results are deleted first; this still happens when no results manager
         ' exists, because the Nothing check follows the loop.
         For Each oStrategy In mcolStrategies.Values
            oStrategy.DeleteSymbolResults(sSymbol, sCountry, sExchange, nSymbolType)
         Next

         If moResultsMgr Is Nothing Then Exit Sub

         moResultsMgr.DeleteSymbolResults(sSymbol, sCountry, sExchange, nSymbolType)

      Catch oEx As Exception
         If modOTError.FilterNativeException(IntPtr.Zero, sBackTrace) Then
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBackTrace, False)
         End If
      End Try

   End Sub

   ''' <summary>
   ''' Looks up the stored voting result for one symbol in the results manager, keyed by this
   ''' manager's msUniqueID. Returns Nothing when there is no results manager or when the lookup
   ''' throws.
   ''' </summary>
   Public Function GetResult(ByVal sSymbol As String, _
                             ByVal sCountry As String, _
                             ByVal sExchange As String, _
                             ByVal nSymbolType As enuSymbolType) As CVotingResultBase Implements OTUtility2008.IStrategyManager.GetResult


      Const sPROC_NAME As String = "CStrategyManager::GetResult()"
      Dim sBackTrace As String = ""

      Try

         If moResultsMgr Is Nothing Then Exit Function

         GetResult = moResultsMgr.GetResult(msUniqueID, sSymbol, sCountry, sExchange, nSymbolType)

      Catch oEx As Exception
         If modOTError.FilterNativeException(IntPtr.Zero, sBackTrace) Then
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBackTrace, False)
         End If
      End Try

   End Function

   ''' <summary>
   ''' Builds a CVotingSignals object from the supplied reader. On an exception it logs the error
   ''' and returns Nothing, so callers must check for Nothing.
   ''' </summary>
   Public Function GetSignals(ByVal oBinReader As BinaryReader) As CVotingSignalsBase Implements OTUtility2008.IStrategyManager.GetSignals
      Const sPROC_NAME As String = "CStrategyManager::GetSignals()"
      Dim sBackTrace As String = ""

      Try

         GetSignals = New CVotingSignals(oBinReader)

      Catch oEx As Exception
         If modOTError.FilterNativeException(IntPtr.Zero, sBackTrace) Then
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBackTrace, False)
         End If
      End Try

   End Function

   ''' <summary>
   ''' Fills atStrategyInfo with one record per strategy file and returns the file count. A file
   ''' that lacks strategy info in its ini is first upgraded: it is loaded through DAO and an OLE DB
   ''' connection and then saved back, before its info is read. A failure on one file is logged,
   ''' flags the error state, releases that file's resources and moves on to the next file.
   ''' </summary>
   Public Function GetStrategiesInfo(ByRef atStrategyInfo() As TypeStrategyRecord) As Integer Implements IStrategyManager.GetStrategiesInfo
      Const sPROC_NAME As String = "CStrategyManager::GetStrategiesInfo()"
      Dim sBackTrace As String = ""

      Try

         Dim i As Integer, nNumStrategies As Integer
         Dim asStrategyPaths() As String
         Dim sStrategyPath As String
         Dim frmProgress As frmProgress
         Dim oIni As CIni
         Dim oDatabase As Database
         Dim oADOConn As OleDbConnection
         Dim oStrategy As CStrategyBlockBase

         ' The progress form is created up front but only shown once some file actually needs
         ' upgrading, so a run with nothing to upgrade shows no dialog.
         frmProgress = New frmProgress
         Call frmProgress.Initialize(0, 100, goMainWindow.Handle, TL("Strategy Upgrade Progress"))
         frmProgress.Message = TL("Please wait while strategies are being upgraded.")

         nNumStrategies = GetAllStrategyFilePaths(asStrategyPaths)

         ' With zero strategy files this yields an empty array, the loop does not run, and the
         ' function returns 0.
         ReDim atStrategyInfo(nNumStrategies - 1)

         ' Loop through strategies
         For i = 0 To nNumStrategies - 1
            ' Get strategy file path
            Try
               sStrategyPath = asStrategyPaths(i)
               ' Add info to array
               atStrategyInfo(i).sName = Path.GetFileNameWithoutExtension(sStrategyPath)

               modUtility.VerifyDBEngine()
               ' Without a database engine the loop stops entirely, yet the function still returns
               ' the full file count. Entries after this one keep only default values, and this
               ' one has just its name.
               If goDBEngine() Is Nothing Then Exit For

               ' Update strategy
               oIni = New CIni(sStrategyPath, "Ini")

               ' Only files without stored strategy info take the slow load-and-save path; the
               ' others go straight to GetStrategyInfo.
               If Not CStrategyMain.HasStrategyInfo(oIni) Then

                  'Required for proper modality of form
                  frmProgress.Show()
                  frmProgress.Refresh()

                  oDatabase = goDBEngine.OpenDatabase(sStrategyPath, False, False)

                  ' Opens an OLE DB connection through the Jet provider to the same file DAO just
                  ' opened (oDatabase.Name), in shared mode, so LoadSettings receives both access
                  ' paths to one database.
                  oADOConn = New OleDbConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;" & _
                                                       "Jet OLEDB:Create System Database=False;" & _
                                                       "Jet OLEDB:Database Locking Mode=1;" & _
                                                       "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                                                       "Jet OLEDB:Encrypt Database=False;" & _
                                                       "Jet OLEDB:Global Bulk Transactions=1;" & _
                                                       "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                                                       "Jet OLEDB:Registry Path=;" & _
                                                       "Jet OLEDB:SFP=False;" & _
                                                       "Jet OLEDB:System database=;" & _
                                                       "Extended Properties=;" & _
                                                       "Mode=Share Deny None;Persist Security Info=False;Data Source=" & _
                                                       oDatabase.Name)
                  oADOConn.Open()

                  ' The UniqueID is the file name without its extension, the same value stored as
                  ' sName above.
                  oStrategy = New CStrategyMain
                  oStrategy.UniqueID = Path.GetFileNameWithoutExtension(sStrategyPath)
                  Call oStrategy.LoadSettings(sStrategyPath, _
                                             msProfilePath, _
                                             Path.Combine(AppPath(), "Results\" + msProfileName + ".otr"), _
                                             "", _
                                             oDatabase, _
                                             oADOConn)
                  ' The OLE DB connection is released and a collection forced, then the DAO cache
                  ' is refreshed before SaveSettings rewrites the file, so the save does not
                  ' contend with the connection just used for loading.
                  oADOConn.Close()
                  oADOConn.Dispose()
                  oADOConn = Nothing
                  Call CVotingEngineLib.ForceGCShared()
                  Call goDBEngine.Idle(IdleEnum.dbRefreshCache)

                  ' Save
                  Call oStrategy.SaveSettings(sStrategyPath, False)
                  oStrategy.Dispose()
                  oStrategy = Nothing
                  ' oDatabase and oADOConn are set to Nothing after release, so the catch block of
                  ' a later iteration does not close objects left over from this one.
                  oDatabase.Close()
                  oDatabase = Nothing

                  ' The ini is reopened after the save so that GetStrategyInfo below reads the
                  ' newly written info rather than the state from before the upgrade.
                  oIni.Dispose()
                  oIni = New CIni(sStrategyPath, "Ini")
               End If

               ' Fills the mechanical-exits and non-optimized flags of entry i from the ini.
               CStrategyMain.GetStrategyInfo(oIni, atStrategyInfo(i).bMechanicalExits, atStrategyInfo(i).bNonOptimized)
               oIni.Dispose()
               oIni = Nothing

               'Required for proper modality of form
               frmProgress.UpdateProgress((i + 1) / nNumStrategies * 100)

            Catch oEx As Exception
               ' Records which file failed and marks the error state; the cleanup below releases
               ' only the objects this iteration still holds.
               Log("GetStrategiesInfo failure - Strategy: " & Path.GetFileNameWithoutExtension(sStrategyPath) & ", Error: " & oEx.Message)
               SetErrorOccurred(True)
               If oADOConn IsNot Nothing Then
                  oADOConn.Dispose()
                  oADOConn = Nothing
               End If
               If oDatabase IsNot Nothing Then
                  oDatabase.Close()
                  oDatabase = Nothing
               End If
               If oIni IsNot Nothing Then
                  oIni.Dispose()
                  oIni = Nothing
               End If
            End Try
         Next i

         ' Progress example: with 4 files, UpdateProgress receives 25, 50, 75 and then 100.
         GetStrategiesInfo = nNumStrategies

         Call frmProgress.Close()
         frmProgress = Nothing
      Catch oEx As Exception
         If modOTError.FilterNativeException(IntPtr.Zero, sBackTrace) Then
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBackTrace, False)
         End If
      End Try

   End Function

   ''' <summary>
   ''' Removes every stored result for one strategy through the shared CResultsMgr.DeleteAllResults.
   ''' It does not touch moResultsMgr or the loaded strategies.
   ''' </summary>
   Public Sub DeleteStrategyResults(ByVal sResultsPath As String, ByVal sStrategy As String)
      Const sPROC_NAME As String = "CStrategyManager::DeleteStrategyResults()"
      Dim sBackTrace As String = ""

      Try

         Call CResultsMgr.DeleteAllResults(sResultsPath, sStrategy)

      Catch oEx As Exception
         If modOTError.FilterNativeException(IntPtr.Zero, sBackTrace) Then
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBackTrace, False)
         End If
      End Try

   End Sub

   ''' <summary>
   ''' Purges symbols from the orders, per-strategy results, results manager and pattern tables. An
   ''' empty sKeepFilter removes symbols through the "not in FL" routines of the profile database. A
   ''' non-empty filter uses the filter-based routines with the OmniData path and bStaticList
   ''' instead. sProfileName is not read.
   ''' </summary>
   Public Sub CleanupResultsDatabase(ByVal sProfileName As String, _
                                     ByVal sProfileDBPath As String, _
                                     ByVal sOmniDataDBPath As String, _
                                     ByVal sKeepFilter As String, _
                                     ByVal bStaticList As Boolean)

      Const sPROC_NAME As String = "CStrategyManager::CleanupResultsDatabase()"
      Dim sBackTrace As String = ""

      Try

         ' Cleanup main OTResults database
         Dim oOrders As COrders
         Dim oStrategy As CStrategyMain
         Dim tOptSettings As TypeAnalyzeSettings

         ' Nothing is cleaned when the global results database is unavailable.
         If goDBResults() Is Nothing Then Exit Sub

         oOrders = New COrders
         ' tOptSettings is never assigned, so Initialize gets a default-valued settings structure
         ' along with the empty name.
         oOrders.Initialize("", tOptSettings)
         Try
            ' The same empty-versus-non-empty filter choice is repeated at each level below, so
            ' all tables use one consistent rule.
            If sKeepFilter.Length = 0 Then
               oOrders.DeleteSymbolsNotInFL(sProfileDBPath)
            Else
               oOrders.DeleteSymbolsByFilter(sProfileDBPath, sOmniDataDBPath, sKeepFilter, bStaticList)
            End If
            ' The table the object was initialized with is tidied after its symbols are removed
            ' and before the object is switched to the per-strategy tables.
            oOrders.CleanupTable()

            ' For each strategy, the shared orders object is pointed at that strategy's table by
            ' UniqueID and tidied, and then the strategy purges its own results by the same rule.
            For Each oStrategy In mcolStrategies.Values
               ' Cleanup symbol references in orders/results tables
               oOrders.ChangeOrdersTable(oStrategy.UniqueID)
               oOrders.CleanupTable()


               If sKeepFilter.Length = 0 Then
                  oStrategy.DeleteResultsNotInFL(sProfileDBPath)
               Else
                  oStrategy.DeleteResultsByFilter(sProfileDBPath, sOmniDataDBPath, sKeepFilter, bStaticList)
               End If
            Next

            If Not (moResultsMgr Is Nothing) Then
               If sKeepFilter.Length = 0 Then
                  moResultsMgr.DeleteResultsNotInFL(sProfileDBPath)
               Else
                  ' The results manager's filter call receives an empty string in the position
                  ' after the OmniData path.
                  moResultsMgr.DeleteResultsByFilter(sProfileDBPath, sOmniDataDBPath, "", sKeepFilter, bStaticList)
               End If
            End If

            ' The two pattern tables are tidied last, after all symbol deletions.
            oOrders.CleanupTable("PatternAnalysis")
            oOrders.CleanupTable("PatternResults")

         Finally
            ' The Finally block disposes the orders object even when a step throws; the outer
            ' handler then logs the exception.
            oOrders.Dispose()
            oOrders = Nothing
         End Try

      Catch oEx As Exception
         If modOTError.FilterNativeException(IntPtr.Zero, sBackTrace) Then
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBackTrace, False)
         End If
      End Try

   End Sub

   Public Overrides Sub ReleaseResultsDatabase()

      Const sPROC_NAME As String = "CStrategyManager::ReleaseResultsDatabase()"
      Dim sBackTrace As String = ""

      Try

         Dim oStrategy As CStrategyMain

         ' Each strategy releases its results database first, and then the manager's own results
         ' manager is disposed.
         For Each oStrategy In mcolStrategies.Values
            oStrategy.ReleaseResultsDatabase()
         Next

         If moResultsMgr Is Nothing Then Exit Sub
         ' The field is not cleared after Dispose, so a later AcquireResultsDatabase finds it
         ' non-Nothing and calls Initialize on the same instance.
         moResultsMgr.Dispose()

      Catch oEx As Exception
         If modOTError.FilterNativeException(IntPtr.Zero, sBackTrace) Then
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBackTrace, False)
         End If
      End Try

   End Sub

   ''' <summary>
   ''' Pairs with ReleaseResultsDatabase: every strategy attaches to sResultsDB, and then the
   ''' results manager is re-initialized with that path and msUniqueID.
   ''' </summary>
   Public Overrides Sub AcquireResultsDatabase(ByVal sResultsDB As String)

      Const sPROC_NAME As String = "CStrategyManager::AcquireResultsDatabase()"
      Dim sBackTrace As String = ""

      Try

         Dim oStrategy As CStrategyMain

         For Each oStrategy In mcolStrategies.Values
            oStrategy.AcquireResultsDatabase(sResultsDB)
         Next

         If moResultsMgr Is Nothing Then Exit Sub
         moResultsMgr.Initialize(sResultsDB, msUniqueID)

      Catch oEx As Exception
         If modOTError.FilterNativeException(IntPtr.Zero, sBackTrace) Then
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBackTrace, False)
         End If
      End Try

   End Sub

   ''' <summary>
   ''' Deletes one symbol's orders from the table COrders is initialized with and then from each
   ''' strategy's orders table. sProfileName is not read.
   ''' </summary>
   Public Sub DeleteSymbolOrders(ByVal sProfileName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) Implements OTUtility2008.IStrategyManager.DeleteSymbolOrders


      Const sPROC_NAME As String = "CStrategyManager::DeleteSymbolResults()"
      Dim sBackTrace As String = ""

      Try

         Dim oStrategy As CStrategyMain
         Dim oOrders As COrders
         Dim tOptSettings As TypeAnalyzeSettings

         oOrders = New COrders
         Try
         ' Initialize is inside the Try, so the orders object is disposed even if initialization
         ' itself throws.
         oOrders.Initialize("", tOptSettings)
         oOrders.DeleteSymbolOrders(sSymbol, sCountry, nSymbolType)
         ' One COrders instance is reused; ChangeOrdersTable retargets it to each strategy's table
         ' in turn before the delete.
         For Each oStrategy In mcolStrategies.Values
            oOrders.ChangeOrdersTable(oStrategy.UniqueID)
            oOrders.DeleteSymbolOrders(sSymbol, sCountry, nSymbolType)
         Next
         Finally
            oOrders.Dispose()
         End Try

      Catch oEx As Exception
         If modOTError.FilterNativeException(IntPtr.Zero, sBackTrace) Then
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBackTrace, False)
         End If
      End Try

   End Sub

   ''' <summary>
   ''' Clears every order for one named strategy. The orders object is initialized with the strategy
   ''' name rather than the empty name the other order methods use. sProfileName is not read.
   ''' </summary>
   Public Sub DeleteStrategyOrders(ByVal sProfileName As String, ByVal sStrategyName As String)

      Const sPROC_NAME As String = "CStrategyManager::DeleteStrategyOrders()"
      Dim sBackTrace As String = ""

      Try

         Dim oOrders As COrders
         Dim tOptSettings As TypeAnalyzeSettings

         oOrders = New COrders
         Try
         oOrders.Initialize(sStrategyName, tOptSettings)
         oOrders.DeleteAllOrders()
         Finally
            oOrders.Dispose()
            oOrders = Nothing
         End Try

      Catch oEx As Exception
         If modOTError.FilterNativeException(IntPtr.Zero, sBackTrace) Then
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBackTrace, False)
         End If
      End Try

   End Sub

   ''' <summary>
   ''' Copies the UniqueID of each loaded strategy into asStrategyNames, in the collection's
   ''' iteration order, and returns how many were copied.
   ''' </summary>
   Public Function GetStrategyNames(ByRef asStrategyNames() As String) As Integer Implements IStrategyManager.GetStrategyNames
      Const sPROC_NAME As String = "CStrategyManager::GetStrategyNames()"
      Dim sBackTrace As String = ""

      Dim nNumStrategies As Integer, i As Integer
      Dim oStrategy As CStrategyMain

      Try

         ' Add strategy names
         ReDim asStrategyNames(mcolStrategies.Count - 1)
         ' i starts at 0, so the returned count equals the number of names written. An empty
         ' collection gives an empty array and returns 0.
         For Each oStrategy In mcolStrategies.Values
            asStrategyNames(i) = oStrategy.UniqueID
            i = i + 1
         Next
         GetStrategyNames = i

      Catch oEx As Exception
         If modOTError.FilterNativeException(IntPtr.Zero, sBackTrace) Then
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBackTrace, False)
         End If
      End Try
   End Function

   ''' <summary>
   ''' The best strategy name is stored in the global profile ini under General/BestStrategy; the
   ''' getter returns an empty string when the key is missing.
   ''' </summary>
   Public Property BestStrategy() As String Implements OTUtility2008.IStrategyManager.BestStrategy
      Get
         Const sPROC_NAME As String = "CStrategyManager::BestStrategy(get)"
         Dim sBackTrace As String = ""

         Try

            BestStrategy = goProfileIni.LoadData("General", "BestStrategy", "")

         Catch oEx As Exception
            If modOTError.FilterNativeException(IntPtr.Zero, sBackTrace) Then
               modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBackTrace, False)
            End If
         End Try

      End Get
      Set(ByVal sValue As String)
         Const sPROC_NAME As String = "CStrategyManager::BestStrategy(set)"
         Dim sBackTrace As String = ""

         Try

            ' The current stored name is read first, so assigning the same name neither rewrites
            ' the ini nor raises BestStrategyChanged.
            Dim sName As String = BestStrategy()

            If sName <> sValue Then
               goProfileIni.SaveData("General", "BestStrategy", sValue)
               RaiseEvent BestStrategyChanged()
            End If


         Catch oEx As Exception
            If modOTError.FilterNativeException(IntPtr.Zero, sBackTrace) Then
               modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBackTrace, False)
            End If
         End Try

      End Set
   End Property

   ''' <summary>
   ''' Validates without suppressing messages; this forwards to the three-argument overload with
   ''' bSilent = False.
   ''' </summary>
   Public Function ValidateStrategySystems(ByVal sStrategyPath As String, ByVal sStrategyPassWord As String) As Boolean

      Const sPROC_NAME As String = "CStrategyManager::ValidateStrategySystems()"
      Dim sBackTrace As String = ""

      Try

         Return ValidateStrategySystems(sStrategyPath, sStrategyPassWord, False)

      Catch oEx As Exception
         If modOTError.FilterNativeException(IntPtr.Zero, sBackTrace) Then
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBackTrace, False)
         End If
      End Try
   End Function

   ''' <summary>
   ''' Forwards to the full overload without a DAO database or an open connection, so that overload
   ''' builds its own connection to sStrategyPath.
   ''' </summary>
   Public Function ValidateStrategySystems(ByVal sStrategyPath As String, ByVal sStrategyPassWord As String, ByVal bSilent As Boolean) As Boolean

      Const sPROC_NAME As String = "CStrategyManager::ValidateStrategySystems()"
      Dim sBackTrace As String = ""

      Try

         Return ValidateStrategySystems(sStrategyPath, sStrategyPassWord, bSilent, Nothing, Nothing)

      Catch oEx As Exception
         If modOTError.FilterNativeException(IntPtr.Zero, sBackTrace) Then
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBackTrace, False)
         End If
      End Try
   End Function

   ''' <summary>
   ''' Loads the voting tree from the strategy database and runs ValidateStrategy on every strategy
   ''' in it over one OLE DB connection. It returns True only if all of them pass. Failures refresh
   ''' the settings timestamp and leave the collected bad system names in msBadSystemNames. On an
   ''' exception it logs and returns False.
   ''' </summary>
   Public Function ValidateStrategySystems(ByVal sStrategyPath As String, ByVal sStrategyPassWord As String, ByVal bSilent As Boolean, ByVal oDB As Database, ByVal oADOConn As OleDbConnection) As Boolean

      'Searches all strategies in tree for any issues
      Const sPROC_NAME As String = "CStrategyManager::ValidateStrategySystems()"
      Dim sBackTrace As String = ""

      Try

         Dim oVotingTree As CVotingTree
         Dim oCStrategies As SortedList
         Dim oStrategy As CStrategyBlockBase
         Dim sStrategyName As String
         Dim bStrategyOK As Boolean
         Dim bReturnValue As Boolean
         Dim bAllOK As Boolean
         Dim sDBPath As String
         Dim sBadSystemNames As String
         Dim oADOConnLocal As CADOConnection

         oVotingTree = New CVotingTree
         oCStrategies = New SortedList
         bAllOK = True
         bReturnValue = True
         ' The flag is set before any work, so GetBadSystemNames returns msBadSystemNames from
         ' this point on, even if validation later throws.
         mbValidateStrategySystemsCalled = True

         ' When a DAO database is supplied, the tree is loaded by that database's name instead of
         ' sStrategyPath.
         If oDB Is Nothing Then
            sDBPath = sStrategyPath
         Else
            sDBPath = oDB.Name
         End If

         'First - open voting tree
         'Do not pass strategy manager to optimization root when loading from file
         oVotingTree = New CVotingTree
         oVotingTree.Load(sDBPath, "_VotingTree", sStrategyPassWord, oDB)
         oCStrategies = oVotingTree.GetStrategies()

         ' Without a caller connection, a new one is built to sStrategyPath using the strategy
         ' password. Otherwise the caller's connection is wrapped.
         If oADOConn Is Nothing Then
            oADOConnLocal = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;" & _
                                         "Jet OLEDB:Create System Database=False;" & _
                                         "Jet OLEDB:Database Locking Mode=1;" & _
                                         "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                                         "Jet OLEDB:Encrypt Database=False;" & _
                                         "Jet OLEDB:Global Bulk Transactions=1;" & _
                                         "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                                         "Jet OLEDB:Registry Path=;" & _
                                         "Jet OLEDB:SFP=False;" & _
                                         "Jet OLEDB:System database=;" & _
                                         "Extended Properties=;" & _
                                         "Mode=Share Deny None;Persist Security Info=False;Data Source=" & sStrategyPath, sStrategyPassWord)
         Else
            oADOConnLocal = New CADOConnection(oADOConn)
         End If

         Try
         ' Opening happens only when the connection is closed, so a wrapped connection that is
         ' already open is used as it is.
         If oADOConnLocal.State = ConnectionState.Closed Then
            oADOConnLocal.Open()
         End If

         ' Every strategy is validated even after an earlier failure, so names are collected for
         ' all bad ones.
         For Each oStrategy In oCStrategies.Values
            sStrategyName = oStrategy.UniqueID
            bStrategyOK = ValidateStrategy(sStrategyName, oADOConnLocal, bSilent)
            ' And keeps bAllOK False once any strategy fails. For example, results OK, fail, OK
            ' leave bAllOK False. An empty tree leaves it True.
            bAllOK = bAllOK And bStrategyOK
            If bStrategyOK = False Then
               sBadSystemNames = sBadSystemNames & msBadSystemNames   'for GetBadSystemNames()
            End If
         Next

         ' Assigning the property also writes the new date into the profile ini through the
         ' setter.
         If Not bAllOK Then
            StrategyManagerSettingsDate = Now()
         End If

         ' This overwrites the names from any earlier validation, so they reflect only the
         ' strategies in this tree.
         msBadSystemNames = sBadSystemNames 'for Settings.IsSystemEnabled validator

         Finally
            ' The Finally block closes and disposes the wrapper whether or not validation threw;
            ' the outer handler then logs any exception.
            oADOConnLocal.Close()
            oADOConnLocal.Dispose()
            oADOConnLocal = Nothing
         End Try
         oCStrategies.Clear()
         oCStrategies = Nothing
         oVotingTree = Nothing

         Return bAllOK

      Catch oEx As Exception
         If modOTError.FilterNativeException(IntPtr.Zero, sBackTrace) Then
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBackTrace, False)
         End If
      End Try

   End Function

   ''' <summary>
   ''' Returns the bad system names collected by the latest ValidateStrategySystems call, or an
   ''' empty string if validation has never run on this instance.
   ''' </summary>
   Public Function GetBadSystemNames() As String

      Const sPROC_NAME As String = "CStrategyManager::GetBadSystemNames()"
      Dim sBackTrace As String = ""

      Try

         If mbValidateStrategySystemsCalled Then
            GetBadSystemNames = msBadSystemNames
         Else
            GetBadSystemNames = ""
         End If

      Catch oEx As Exception
         If modOTError.FilterNativeException(IntPtr.Zero, sBackTrace) Then
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBackTrace, False)
         End If
      End Try

   End Function
#End Region

End Class
