' Runs self-tests on strategy blocks, settings and results stores, calculation objects,
' point-and-figure output, trained networks, and stop and system objects. Results go to the
' caller's ByRef test and failure counters, the log and a results string. Each test builds its own
' inputs: deterministic or random synthetic price series, or focus-list data from an IOTTesting
' host. It then runs the object under test repeatedly and compares the outcome with fixed
' expectations or with a second calculation. Depending on bErrorOnFailure, most failures either
' raise at once or are logged and counted. Several stop and point-and-figure tests check that
' results never depend on data after the evaluated bar.
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports AlbeTix
Imports OTNeuralNetworkSolver2008
Imports OTStops2008
Imports OTSystems2008
Imports OTUtility2008

''' <summary>
''' ComClass exposes the class to COM clients, so the public test methods can be called from COM
''' hosts as well as from .NET. The class has no fields besides one constant. The only value kept
''' between calls is the static counter inside TestStrategyBlock; the shared indicator library it
''' uses is a global.
''' </summary>
<ComClass("434EB639-FB8C-4B2E-8F51-2354C23425FF", "D6A4E051-B80B-4A87-92D4-CC9C3BD4C2F3")> _
Public Class CTesting

	''' <summary>
	''' Color written to every plot line and read back in TestPlottableProperties. The test only
	''' needs the value read back to equal the value written, so the color itself does not matter.
	''' </summary>
	Private Const BRIGHTRED As Long = 33023

#Region " STRATEGY CODE "

#Region " TestFLAdvisorRating "
	''' <summary>
	''' Test if ADVISOR RATING FL FLAGS (+5,-5) are actually registered properly
	''' </summary>
	''' <remarks></remarks>
	Public Sub TestFLAdvisorRating( _
	  bErrorOnFailure As Boolean, _
	  ByRef lNumTests As Integer, ByRef lNumFailed As Integer, _
	  oDP As CNSDPBase, ByVal oSymbol As INSSymbol, _
	  ByVal nRating As Integer, ByVal oSignals As CVotingSignalsBase)
		Const sPROCEDURE As String = "CTesting.TestFLAdvisorRating"
		Dim sNativeCallStack As String = String.Empty

		Try
			' Missing signals, missing data or an empty data set end the test before it is
			' counted, so lNumTests only grows when a comparison really takes place.
			If oSignals Is Nothing Then Exit Sub
			If oDP Is Nothing Then Exit Sub
			If oDP.NumRec = 0 Then Exit Sub

			lNumTests += 1

			' The advisor rating is computed on the last record (NumRec - 1) with the data
			' object's own periodicity and compression. Any difference from nRating counts one
			' failure and raises, whatever bErrorOnFailure says.
			Dim nAdvisor As Integer = CStrategyManager.DoAdvisor(oDP, oSignals, oSymbol, oDP.Periodicity, oDP.Compression, oDP.NumRec - 1, False)
			If nAdvisor <> nRating Then
				lNumFailed += 1

				Throw New Exception("The value of the focus list (" & nRating & ") for symbol " & oSignals.Symbol & " does not match the value of the advisor ( " & nAdvisor & ").")
			End If

		Catch excep As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
			' FilterNativeException runs as an exception filter, before the stack unwinds, and
			' fills sNativeCallStack. Exceptions it accepts are logged with both the managed stack
			' and the native stack. The same handler closes every public test here, so an
			' exception ends the current test but keeps any counter changes already made through
			' the ByRef arguments.
			LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
			  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallStack, False)
		End Try
	End Sub
#End Region

#Region " TestSidVoteProbe "
	''' <summary>
	''' Tests whether SID VOTE and PROBE flags in the various blocks (HL Trigger/BS Filter)
	''' are set correct.
	''' </summary>
	''' <remarks></remarks>
	Public Sub TestSidVoteProbe( _
	  bErrorOnFailure As Boolean, _
	  ByRef lNumTests As Integer, _
	  ByRef lNumFailed As Integer, _
	  oDP As CNSDPBase, _
	  ByVal nSidSig As enuSignals, _
	  ByVal oSignals As CVotingSignalsBase, ByVal sBlock As String, ByVal nRec As Integer)
		Const sPROCEDURE As String = "CTesting.TestSidVoteProbe"
		Dim sNativeCallStack As String = String.Empty

		Try
			lNumTests += 1

			' The ByVal parameter is replaced by the signals of the named block, so the caller's
			' object is untouched. Only that block's long and short signals at record nRec are
			' read.
			oSignals = oSignals.GetSignals(sBlock)
			Dim nSidLong As enuSignals
			Dim nSidShort As enuSignals
			frmStrategyMain.GetBlockSignal(oDP, oSignals, nRec, nSidLong, nSidShort)
			' A block reporting both a long and a short on the same record is a hard error. It
			' counts one failure and raises regardless of bErrorOnFailure.
			If nSidLong <> 0 And nSidShort <> 0 Then
				lNumFailed += 1
				Throw New Exception("A strategy block cannot have a long and a short at the same record.")
			End If
			' Otherwise the long signal must equal nSidSig and the short must be 0. With nSidSig =
			' Long, (Long, 0) passes, while (0, 0) or (Long, Short) counts one failure without
			' raising.
			If nSidLong <> nSidSig Or nSidShort <> 0 Then
				lNumFailed += 1
			End If

		Catch excep As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
			LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
			  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallStack, False)
		End Try
	End Sub
#End Region

#Region " TestStrategyBlocks "
	Public Sub TestStrategyBlocks(bErrorOnFailure As Boolean, _
	  ByRef lNumTests As Integer, ByRef lNumFailed As Integer, ByRef sResults As String)
		Const sPROCEDURE As String = "CTesting.TestStrategyBlocks()"
		Dim sNativeCallStack As String = String.Empty

		Try
			' Blocks are keyed by name in a SortedList, so every loop below visits them in name
			' order.
			Dim colStrategies As New SortedList
			' Every block shares this one settings file. TestStrategyBlock copies the template
			' over it before each block, so the timing passes below work on whatever the last
			' block test left.
			Dim sPath As String = AppPath() & "\Strategies\Test.ots"

			' An empty data object is handed to each per-block test. TestStrategyBlock only
			' replaces it with fetched data for blocks named like the main or manager class.
			Dim oData As CDP = New CDP

			lNumTests += 1

			CreateAllStrategyBlocks(colStrategies)

			Log("")

			' Load the block
			For Each oStrategy As CStrategyBlockBase In colStrategies.Values
				' The full type name serves as the ProgID. TestStrategyBlock creates its own fresh
				' instance from it, which leaves the instances in colStrategies for the timing
				' passes below.
				TestStrategyBlock(oStrategy.GetType().ToString(), bErrorOnFailure, lNumTests, lNumFailed, oData, sResults)
			Next

			' Load/Save/Delete to test if Delete is working properly
			Dim sStratName As String
			Dim dLoadTime As Double
			For Each oStrat As CStrategyBlockBase In colStrategies.Values
				sStratName = oStrat.GetType().ToString()
				' A new UniqueID is built from a prefix plus the type name without its first ten
				' characters, passed through SafeTableName. Its settings are deleted first, so the
				' LoadSettings that follows times the loading of a block that has no stored
				' settings.
				oStrat.UniqueID = "xxx" + SafeTableName(oStrat.GetType().ToString().Substring(10))
				oStrat.DeleteSettings(sPath)
				' DateAndTime.Timer returns seconds as a Double, so each logged duration is in
				' seconds formatted to milliseconds.
				dLoadTime = DateAndTime.Timer
				oStrat.LoadSettings(sPath, sPath, AppPath() & "\Results\default.otr", "")
				Log("Load (new): " & sStratName & vbTab & ": " & Format(DateAndTime.Timer - dLoadTime, "0.000"))
			Next

			Log("")

			' Save, Load
			For Each oStrat As CStrategyBlockBase In colStrategies.Values
				' This is the timed save pass. A timed reload of what was just saved follows, then
				' a timed delete; each pass works on the settings left by the one before it.
				sStratName = oStrat.GetType().ToString()
				dLoadTime = DateAndTime.Timer
				oStrat.SaveSettings(sPath, False)
				Log("Save: " & sStratName & vbTab & ": " & Format(DateAndTime.Timer - dLoadTime, "0.000"))
			Next
			Log("")

			For Each oStrat As CStrategyBlockBase In colStrategies.Values
				sStratName = oStrat.GetType().ToString()
				dLoadTime = DateAndTime.Timer
				oStrat.LoadSettings(sPath, sPath, AppPath() & "\Results\default.otr", "")
				Log("Load: " & sStratName & vbTab & ": " & Format(DateAndTime.Timer - dLoadTime, "0.000"))
			Next
			Log("")

			For Each oStrat As CStrategyBlockBase In colStrategies.Values
				sStratName = oStrat.GetType().ToString()
				dLoadTime = DateAndTime.Timer
				oStrat.DeleteSettings(sPath)
				Log("Delete: " & sStratName & vbTab & ": " & Format(DateAndTime.Timer - dLoadTime, "0.000"))
			Next

			For Each oStrat As CStrategyBlockBase In colStrategies.Values
				' Blocks are disposed only when they implement IDisposable; the others are dropped
				' together with the list.
				If TypeOf oStrat Is IDisposable Then CType(oStrat, IDisposable).Dispose()
			Next

		Catch excep As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
			LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
			  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallStack, False)
		End Try
	End Sub

	Private Sub CreateAllStrategyBlocks(ByVal colStrategies As SortedList)
		Dim oStrategy As CStrategyBlockBase
		Dim dLoadTime As Double

		' The values of gcolAllStrategyBlocks are ProgIDs. One instance of each is created and its
		' creation time is logged.
		For Each sProgID As String In gcolAllStrategyBlocks.Values
			dLoadTime = DateAndTime.Timer
			oStrategy = CVotingEngineLib.CreateStrategyBlock(sProgID)
			Log("Creation: " & sProgID & vbTab & ": " & Format(DateAndTime.Timer - dLoadTime, "0.000"))
			' Main and manager blocks are left out of the list, and a main block is disposed at
			' once because it is not kept. Name() is the SortedList key, so two blocks with the
			' same name would make Add throw.
			If Not TypeOf oStrategy Is CStrategyMain AndAlso Not TypeOf oStrategy Is CStrategyManager Then
				colStrategies.Add(oStrategy.Name(), oStrategy)
			Else
				If TypeOf oStrategy Is CStrategyMain Then CType(oStrategy, CStrategyMain).Dispose()
			End If
		Next
	End Sub
#End Region

#Region " TestStrategyBlock (singular) "
	Public Sub TestStrategyBlock( _
	  ByVal sProgID As String, _
	  bErrorOnFailure As Boolean, _
	  ByRef lNumTests As Integer, _
	  ByRef lNumFailed As Integer, _
	  oDP As COTDPBase, _
	  ByRef sResults As String)
		Const sPROCEDURE As String = "CTesting.TestStrategyBlock()"
		' Static, so the number survives between calls on the same instance. The first call seeds
		' it at random and later calls add 1, which gives each tested block its own UniqueID
		' within a run.
		Static sUniqueID As Integer
		Dim sNativeCallStack As String = String.Empty

		Try
			Dim sPath As String = AppPath() & "\Strategies\Test.ots"

			' This separate connection on the settings file is only used to count tables before
			' and after the save/delete cycle.
			Dim ctlStrategy As CADOConnection
			' Create a simple ADO DataStore, so un-needed data fields/tables are
			' cleaned up.
			ctlStrategy = New CADOConnection( _
				"Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;" &
			  "Jet OLEDB:Compact Without Replica Repair=False;" &
			  "Jet OLEDB:Create System Database=False;" &
			  "Jet OLEDB:Database Locking Mode=1;" &
			  "Jet OLEDB:Don't Copy Locale on Compact=False;" &
			  "Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;" &
			  "Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;" &
			  "Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;" &
			  "Mode=Share Deny None;Persist Security Info=False;" &
			  "Data Source=" & sPath)

			Dim tAnalyze As TypeAnalyzeSettings
			Dim anStrategyPeriodicity(0) As enuPeriodicity
			Dim ms As System.IO.MemoryStream
			Dim formatter As BinaryFormatter
			Dim nNullParam(0) As Integer
			Dim oSignals As CVotingSignalsBase
			Dim oStrategy As CStrategyBlockBase
			Dim nOldNumTables As Integer

			ms = New System.IO.MemoryStream
			formatter = New BinaryFormatter

			' Randomize seeds Rnd from the clock, and CInt(10000 * Rnd()) rounds, so the seed
			' falls in 0..10000. A seed that happens to be 0 is randomized again on the next call.
			If sUniqueID = 0 Then
				Randomize()
				sUniqueID = CInt(10000 * Rnd())
			Else
				sUniqueID += 1
			End If

			' The settings file is overwritten with the template on every call, so each block
			' starts from the same database.
			FileCopy(AppPath() & "\Strategies\Template\Default.ots", sPath)

			oStrategy = CVotingEngineLib.CreateStrategyBlock(sProgID)

			' Test creating an empty strategy (default)
			lNumTests += 1
			' Or evaluates all three calls even when the first string is already empty. Any empty
			' string counts one failure and raises.
			If Len(oStrategy.Name()) = 0 Or _
			 Len(oStrategy.Description()) = 0 Or _
			 Len(oStrategy.LongDescription()) = 0 Then
				lNumFailed += 1
				Err.Raise(
				 -1, _
				 "TestBasicStrategyCalls: " & oStrategy.GetType.ToString(), _
				 "Name, Description, or LongDescription not set")
			End If

			' Test the GUID being set properly and not changed at creation time
			oStrategy.UniqueID = "MyUnID_" & sUniqueID.ToString()
			' The UniqueID written must come back unchanged. This check raises on failure but does
			' not add its own test to the count.
			If oStrategy.UniqueID <> "MyUnID_" & sUniqueID.ToString() Then
				lNumFailed += 1
				Err.Raise(-1, "TestBasicStrategyCalls: " & oStrategy.GetType.ToString(), "UniqueID cannot be set")
			End If

			' Test the Dirty flag being set properly
			lNumTests += 1
			' A newly created block must be Dirty, and the LoadSettings that follows must clear
			' the flag. This first load passes Nothing as the second path, while the later loads
			' pass sPath twice.
			If oStrategy.Dirty = False Then
				lNumFailed += 1
				Err.Raise(-1, "TestBasicStrategyCalls: " & oStrategy.GetType.ToString(), "Dirty should be set on creation.")
			End If

			oStrategy.LoadSettings(sPath, Nothing, AppPath() & "\Results\default.otr", "")
			If oStrategy.Dirty = True Then
				lNumFailed += 1
				Err.Raise(-1, "TestBasicStrategyCalls: " & oStrategy.GetType.ToString(), "LoadSettings does not reset the Dirty flag")
			End If

			' The table count after one load is the baseline for the leak check further down.
			ctlStrategy.Open()
			nOldNumTables = ctlStrategy.NumTables()
			ctlStrategy.Close()

			' Test that settings are not there
			lNumTests += 1
			' Deleting twice checks that deleting settings that are already gone goes through
			' quietly. An exception here ends the test through the handler.
			oStrategy.DeleteSettings(sPath)
			oStrategy.DeleteSettings(sPath)

			lNumTests += 1
			' Two full load/save rounds are followed by a delete. Tables created while saving must
			' be gone again, so the count cannot exceed the baseline: a baseline of 12 and 13
			' tables after the delete counts one failure.
			oStrategy.LoadSettings(sPath, sPath, AppPath() & "\Results\default.otr", "")
			oStrategy.SaveSettings(sPath, False)
			oStrategy.LoadSettings(sPath, sPath, AppPath() & "\Results\default.otr", "")
			oStrategy.SaveSettings(sPath, False)
			oStrategy.DeleteSettings(sPath)

			ctlStrategy.Open()
			Dim nNumTables As Integer = ctlStrategy.NumTables()
			ctlStrategy.Close()
			If nNumTables > nOldNumTables Then
				lNumFailed += 1
				Err.Raise(-1, "TestBasicStrategyCalls: " & oStrategy.GetType.ToString(), "Not all tables/settings are removed properly!")
			End If


			' Test the serialize/deserialize of this object
			formatter.Serialize(ms, oStrategy)
			' BinaryFormatter round trip. The block is serialized to memory, the original is
			' disposed and released, the stream is rewound to position 0 and read back. The
			' deserialized copy must report Dirty.
			If TypeOf (oStrategy) Is IDisposable Then CType(oStrategy, IDisposable).Dispose()
			oStrategy = Nothing
			ms.Position = 0
			oStrategy = CType(formatter.Deserialize(ms), CStrategyBlockBase)
			ms.Close()
			If oStrategy.Dirty = False Then
				lNumFailed += 1
				Err.Raise(-1, "TestBasicStrategyCalls: " & oStrategy.GetType.ToString(), "LoadSettings does not reset the Dirty flag")
			End If

			' StrComp with vbTextCompare is case-insensitive. Only blocks whose Name matches the
			' main or manager class name get daily data for one symbol and run a full Analyze
			' (nLenBT 250, back-test end ten days before now, training pass). Analyze must return
			' a signals object.
			If StrComp(oStrategy.Name(), "OTVotingEngine2008.CStrategyMain", vbTextCompare) = 0 Or _
			  StrComp(oStrategy.Name(), "OTVotingEngine2008.CStrategyManager", vbTextCompare) = 0 Then
				oDP = CType(CType(oDP, CNSDPBase).GetDPEx( _
				  "ZZZ", "US", "NYSE", enuSymbolType.symtyStock, enuPeriodicity.Daily, 1), COTDPBase)
				tAnalyze.dBTEndDate = Now.AddDays(-10)
				tAnalyze.nLenBT = 250
				tAnalyze.dMarketDate = Now
				tAnalyze.dStatsDate = Now
				tAnalyze.nPass = enuNeuralNetworkPass.Training


				oSignals = Nothing
				oStrategy.LoadSettings(sPath, sPath, AppPath() & "\Results\default.otr", "")
				oStrategy.Analyze(oDP, enuPeriodicity.Daily, 1, 0, 0, False, tAnalyze, Nothing, Nothing, oSignals)

				If oSignals Is Nothing Then
					lNumFailed += 1
					Err.Raise(-1, "TestBasicStrategyCalls: " & oStrategy.GetType.ToString(), "oStrategy.Analyze did not return a signals object!")
				End If

			End If

			' The connection and the block are released before CheckForErrors. CheckForErrors
			' reads the Err object and the running failure count to append a Passed, Failed or
			' Runtime Error line to sResults.
			ctlStrategy.Dispose()
			ctlStrategy = Nothing

			If TypeOf (oStrategy) Is IDisposable Then CType(oStrategy, IDisposable).Dispose()

			CheckForErrors("Strategy Block - " & oStrategy.Name(), lNumFailed, sResults)

		Catch excep As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
			LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
			  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallStack, False)
		End Try

	End Sub
#End Region


	' Test INI Files
	Public Sub TestINI(bErrorOnFailure As Boolean, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)
		Const sPROCEDURE As String = "CTesting.TestIni"
		Dim sNativeCallStack As String = String.Empty

		Try
			Dim nTestSpeed As Long

			' The order is a concurrency check, a 5x5 load/save, the item and section operations,
			' then two load/save runs of 1x5 and 1x100. All of them share TestIni.otd.
			TestINIConcurrency(bErrorOnFailure, nNumTests, nNumFailed)
			TestINILoadSave(bErrorOnFailure, 5, 5, nNumTests, nNumFailed)
			TestINIFunctions(bErrorOnFailure, nNumTests, nNumFailed)

			nTestSpeed = Now.Ticks
			TestINILoadSave(bErrorOnFailure, 1, 5, nNumTests, nNumFailed)

			nTestSpeed = Now.Ticks
			TestINILoadSave(bErrorOnFailure, 1, 100, nNumTests, nNumFailed)

		Catch excep As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
			LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
			  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallStack, False)
		End Try
	End Sub
	''' <summary>
	''' Increments a persisted counter through one settings object and reads it through a second
	''' object on the same file. This checks that a save becomes visible to another instance.
	''' </summary>
	Private Sub TestINIConcurrency(bErrorOnFailure As Boolean, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)
		Const sPROCEDURE As String = "CTesting.TestINIConcurrency"

		Dim nPrevValue As Integer
		Dim ini1 As CIni

		nNumTests += 1

		ini1 = New CIni(AppPath() & "\TestIni.otd", "Test")
		nPrevValue = ini1.LoadData("Test", "Test", 0)
		nPrevValue += 1
		' Mod 1000 keeps the counter in 0..999: a stored 999 becomes 1000 and wraps to 0.
		nPrevValue = nPrevValue Mod 1000
		ini1.SaveData("Test", "Test", nPrevValue)

		Dim ini2 As CIni
		ini2 = New CIni(AppPath() & "\TestIni.otd", "Test")
		Dim nNewValue As Integer = ini2.LoadData("Test", "Test", 0)
		If nNewValue <> nPrevValue Then
			nNumFailed += 1
			If bErrorOnFailure = True Then
				Err.Raise(-1, "CTesting.TestIni", "Saved data is not read in properly. Database Concurrency problem!")
			End If
		End If

		ini1.Dispose()
		ini2.Dispose()
	End Sub
	''' <summary>
	''' Writes and at once reads back eight value types for each of nNumSections x nNumItems keys.
	''' Each read passes a default that differs from the saved value, so a missing key shows up as a
	''' mismatch. Example for section 0, item 2: True, Now plus 2 hours, 2.55D, 15002, 2.23!, 55002,
	''' 65323434.23 and "Testing #2".
	''' </summary>
	Private Sub TestINILoadSave(bErrorOnFailure As Boolean, nNumSections As Integer, nNumItems As Integer, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)
		Dim i As Long
		Dim j As Long
		Dim dtToday As Date
		Dim ini As CIni
		Dim sPath As String
		Dim sFileName As String

		ini = New CIni
		sFileName = "INITest"
		nNumTests += 1
		sPath = AppPath() & "\TestIni.otd"
		ini.Initialize(sPath, sFileName)
		For i = 0 To nNumSections - 1
			For j = 0 To nNumItems - 1
				' Each item gets a different date (now plus j hours), so no two items can pass by
				' sharing one stored value.
				dtToday = Now.AddHours(j)

				' Save/Load data
				ini.SaveData("Test_" & CStr(i), "Boolean_" & CStr(j), True)
				If ini.LoadData("Test_" & CStr(i), "Boolean_" & CStr(j), False) <> True Then
					nNumFailed += 1
					If bErrorOnFailure = True Then
						Err.Raise(-1, "TestINILoadSave", "Data type BOOLEAN could not be saved or loaded.")
					End If
				End If

				ini.SaveData("Test_" & CStr(i), "Date_" & CStr(j), dtToday)
				If ini.LoadData("Test_" & CStr(i), "Date_" & CStr(j), #1/1/1970#) <> dtToday Then
					nNumFailed += 1
					If bErrorOnFailure = True Then
						Err.Raise(-1, "TestINILoadSave", "Date type could not be saved or loaded.")
					End If
				End If

				' Both sides convert j + 0.55 with CDec, so the stored Decimal is compared with
				' the same converted value.
				ini.SaveData("Test_" & CStr(i), "Currency_" & CStr(j), CDec(j + 0.55))
				If ini.LoadData("Test_" & CStr(i), "Currency_" & CStr(j), 1.25D) <> CDec(j + 0.55) Then
					nNumFailed += 1
					If bErrorOnFailure = True Then
						Err.Raise(-1, "TestINILoadSave", "Data type CURRENCY could not be saved or loaded.")
					End If
				End If

				ini.SaveData("Test_" & CStr(i), "Integer_" & CStr(j), CInt(15000 + j))
				If ini.LoadData("Test_" & CStr(i), "Integer_" & CStr(j), 3000) <> 15000 + j Then
					nNumFailed += 1
					If bErrorOnFailure = True Then
						Err.Raise(-1, "TestINILoadSave", "Data type INTEGER could not be saved or loaded.")
					End If
				End If

				ini.SaveData("Test_" & CStr(i), "Single_" & CStr(j), CSng(j + 0.23))
				' Both sides are narrowed with CSng, so the comparison is Single to Single and
				' fails only if the store changes the Single value.
				If ini.LoadData("Test_" & CStr(i), "Single_" & CStr(j), CSng(1.25)) <> CSng(j + 0.23) Then
					nNumFailed += 1
					If bErrorOnFailure = True Then
						Err.Raise(-1, "TestINILoadSave", "Data type SINGLE could not be saved or loaded.")
					End If
				End If

				ini.SaveData("Test_" & CStr(i), "Long_" & CStr(j), 55000 + j)
				If ini.LoadData("Test_" & CStr(i), "Long_" & CStr(j), 33000L) <> 55000 + j Then
					nNumFailed += 1
					If bErrorOnFailure = True Then
						Err.Raise(-1, "TestINILoadSave", "Data type LONG could not be saved or loaded.")
					End If
				End If

				ini.SaveData("Test_" & CStr(i), "Double_" & CStr(j), CDbl(65323432.23 + j))
				If ini.LoadData("Test_" & CStr(i), "Double_" & CStr(j), CDbl(1.25)) <> CDbl(65323432.23 + j) Then
					nNumFailed += 1
					If bErrorOnFailure = True Then
						Err.Raise(-1, "TestINILoadSave", "Data type DOUBLE could not be saved or loaded.")
					End If
				End If

				ini.SaveData("Test_" & CStr(i), "String_" & CStr(j), "Testing #" & CStr(j))
				If ini.LoadData("Test_" & CStr(i), "String_" & CStr(j), "Foo") <> "Testing #" & CStr(j) Then
					nNumFailed += 1
					If bErrorOnFailure = True Then
						Err.Raise(-1, "TestINILoadSave", "Data type STRING could not be saved or loaded.")
					End If
				End If
			Next
		Next

		ini.Dispose()
	End Sub

	''' <summary>
	''' Exercises item deletion, section copy and section delete, then drops the whole table. No
	''' return value is checked, and nNumFailed is never changed here, so only an exception marks a
	''' problem.
	''' </summary>
	Private Sub TestINIFunctions(bErrorOnFailure As Boolean, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)
		Const sPROCEDURE As String = "CTesting.TestIniFunctions"

		Dim i As Long
		Dim j As Long
		Dim ini As CIni
		Dim sFileName As String
		Dim sPath As String

		ini = New CIni
		sFileName = "INITest"
		nNumTests += 1
		sPath = AppPath() & "\TestIni.otd"
		ini.Initialize(sPath, sFileName)
		For i = 0 To 5
			For j = 0 To 5
				ini.DeleteItem("Test_" & CStr(i), "Boolean_" & CStr(j))
				ini.DeleteItem("Test_" & CStr(i), "String_" & CStr(j))
			Next

			' Each section is copied under the name of the previous index and then deleted. For i
			' = 0 the target is "Test_-1". The loop covers sections 0..5, one more than the five
			' sections TestINILoadSave writes in its first run.
			ini.CopySection("Test_" & CStr(i), "Test_" & CStr(i - 1))
			ini.DeleteSection("Test_" & CStr(i))
		Next

		' DropTable removes everything written so far, so the later 1x5 and 1x100 runs in TestINI
		' start without these keys.
		ini.DropTable()
		ini.Dispose()
	End Sub

	Public Sub TestDataStore(ByVal sPath As String, ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)
		Const sPROCEDURE As String = "CTesting.TestDataStore"
		Dim sNativeCallStack As String = String.Empty

		Try
			Dim oData As OTDataStoreAPI2008.CResultsMgr
			' One results manager backs all four sub-tests. The inner Finally disposes it even
			' when a sub-test raises, before the outer handler logs the exception.
			oData = New OTDataStoreAPI2008.CResultsMgr(sPath & "\Results\TestDataStore.otr", "TestDataStore")
			oData.Initialize(sPath & "\Results\TestDataStore.otr", "TestDataStore")
			Try
				TestDataStoreBoolean(oData, bErrorOnFailure, lNumTests, lNumFailed)
				TestDataStoreSingle(oData, bErrorOnFailure, lNumTests, lNumFailed)
				TestDataStoreSingleArray(oData, bErrorOnFailure, lNumTests, lNumFailed)
				TestDataStoreSpeed(oData, bErrorOnFailure, 50000, 1, lNumTests, lNumFailed)
			Finally
				oData.Dispose()
			End Try

		Catch excep As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
			LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
			  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallStack, False)
		End Try
	End Sub
	''' <summary>
	''' Deletes the item and checks through two separate result objects that it is gone. Then it
	''' saves a random Boolean and reads it back, first through the same object and then through a
	''' newly fetched one. A value held only in the writing object would therefore fail the second
	''' read.
	''' </summary>
	Private Sub TestDataStoreBoolean(oData As OTDataStoreAPI2008.CResultsMgr, bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)

		Dim bValue As Boolean
		Dim bValueLoad As Boolean
		Dim oResultM1 As CVotingResultBase

		' Get the DATUM
		oResultM1 = oData.GetResult("Test", "DELL", "US", "NYSE", enuSymbolType.symtyStock)

		' Check that this datum does not exist
		lNumTests += 1
		oResultM1.DeleteItem(enuPeriodicity.Daily, 1, "TestB")

		' Create a second instance of the DATUM, test whether the data was actually deleted
		Dim oResultM2 As CVotingResultBase = oData.GetResult("Test", "DELL", "US", "NYSE", enuSymbolType.symtyStock)
		' Or evaluates both loads; either of them finding the deleted item counts one failure.
		If oResultM1.LoadBoolean(enuPeriodicity.Daily, 1, "TestB", bValue) _
		  Or oResultM2.LoadBoolean(enuPeriodicity.Daily, 1, "TestB", bValue) Then
			lNumFailed += 1
			If bErrorOnFailure = True Then
				Err.Raise(-1, "CTesting.TestDataStore", "Item found after it got deleted.")
			End If
		End If

		' Set the value of the DATUM
		bValue = (Rnd() > 0.5)
		' Rnd() > 0.5 picks True or False about equally often, so repeated runs store both values.
		oResultM1.SaveBoolean(enuPeriodicity.Daily, 1, "TestB", bValue)

		' Load the value of the datum
		If oResultM1.LoadBoolean(enuPeriodicity.Daily, 1, "TestB", bValueLoad) Then
			If bValue <> bValueLoad Then
				lNumFailed += 1
				If bErrorOnFailure = True Then
					Err.Raise(-1, "CTesting.TestDataStore", "Load/Save single; data does not return original")
				End If
			End If
		Else
			lNumFailed += 1
			If bErrorOnFailure = True Then
				Err.Raise(-1, "CTesting.TestDataStore", "Load/Save single; data is not found")
			End If
		End If

		' Load the value of the datum by instantiating a new object
		oResultM1 = oData.GetResult("Test", "DELL", "US", "NYSE", enuSymbolType.symtyStock)
		If oResultM1.LoadBoolean(enuPeriodicity.Daily, 1, "TestB", bValueLoad) Then
			If bValue <> bValueLoad Then
				lNumFailed += 1
				If bErrorOnFailure = True Then
					Err.Raise(-1, "CTesting.TestDataStore", "Load/Save single; data does not return original")
				End If
			End If
		Else
			lNumFailed += 1
			If bErrorOnFailure = True Then
				Err.Raise(-1, "CTesting.TestDataStore", "Load/Save single; data is not found")
			End If
		End If

		' Dispose of the DATUM
		oResultM1.Dispose()
		oResultM2.Dispose()
	End Sub

	Private Sub TestDataStoreSingle(oData As OTDataStoreAPI2008.CResultsMgr, bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)

		Dim nValue As Single
		Dim nValueLoad As Single
		Dim oResultM1 As CVotingResultBase

		' Get the DATUM
		oResultM1 = oData.GetResult("Test", "DELL", "US", "NYSE", enuSymbolType.symtyStock)

		' Check that this datum does not exist
		lNumTests += 1
		oResultM1.DeleteItem(enuPeriodicity.Daily, 1, "TestF")

		' Create a second instance of the DATUM, test whether the data was actually deleted
		Dim oResultM2 As CVotingResultBase = oData.GetResult("Test", "DELL", "US", "NYSE", enuSymbolType.symtyStock)
		If oResultM1.LoadFloat(enuPeriodicity.Daily, 1, "TestF", nValue) Or _
		  oResultM2.LoadFloat(enuPeriodicity.Daily, 1, "TestF", nValue) Then
			lNumFailed += 1
			If bErrorOnFailure = True Then
				Err.Raise(-1, "CTesting.TestDataStore", "Item found after it got deleted.")
			End If
		End If

		' Set the value of the DATUM
		oResultM1.LoadFloat(enuPeriodicity.Daily, 1, "TestF", nValue)
		' Whatever the load leaves in nValue, 1.5 is added and the sum is saved. Both later reads
		' must return exactly that Single.
		nValue += 1.5
		oResultM1.SaveFloat(enuPeriodicity.Daily, 1, "TestF", nValue)

		' Load the value of the datum
		If oResultM1.LoadFloat(enuPeriodicity.Daily, 1, "TestF", nValueLoad) Then
			If nValue <> nValueLoad Then
				lNumFailed += 1
				If bErrorOnFailure = True Then
					Err.Raise(-1, "CTesting.TestDataStore", "Load/Save single; data does not return original")
				End If
			End If
		Else
			lNumFailed += 1
			If bErrorOnFailure = True Then
				Err.Raise(-1, "CTesting.TestDataStore", "Load/Save single; data is not found")
			End If
		End If

		' Load the value of the datum by instantiating a new object
		oResultM1 = oData.GetResult("Test", "DELL", "US", "NYSE", enuSymbolType.symtyStock)
		If oResultM1.LoadFloat(enuPeriodicity.Daily, 1, "TestF", nValueLoad) Then
			If nValue <> nValueLoad Then
				lNumFailed += 1
				If bErrorOnFailure = True Then
					Err.Raise(-1, "CTesting.TestDataStore", "Load/Save single; data does not return original")
				End If
			End If
		Else
			lNumFailed += 1
			If bErrorOnFailure = True Then
				Err.Raise(-1, "CTesting.TestDataStore", "Load/Save single; data is not found")
			End If
		End If

		' Dispose of the DATUM
		oResultM1.Dispose()
		oResultM2.Dispose()
	End Sub

	Private Sub TestDataStoreSingleArray(oData As OTDataStoreAPI2008.CResultsMgr, bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)

		Dim oResultSave(2) As Single
		Dim oResultLoad() As Single
		Dim nCnt As Integer
		Dim oResultM1 As CVotingResultBase

		' Get the DATUM
		oResultM1 = oData.GetResult("Test", "DELL", "US", "NYSE", enuSymbolType.symtyStock)

		' Check that this datum does not exist
		lNumTests += 1
		' DeleteAll clears every item of this result, so the array load below must return a count
		' of 0.
		oResultM1.DeleteAll()

		' Set the value of the DATUM
		oResultSave(0) = 1.0
		oResultSave(1) = 2.0
		oResultSave(2) = 3.0

		' Load the value of the datum
		nCnt = oResultM1.LoadFloatArray(enuPeriodicity.Daily, 1, "TestAF", oResultLoad)
		If nCnt > 0 Then
			lNumFailed += 1
			If bErrorOnFailure = True Then
				Err.Raise(-1, "CTesting.TestDataStore", "LoadDataArray delete did not actually delete!")
			End If
		End If

		oResultM1.SaveFloatArray(enuPeriodicity.Daily, 1, "TestAF", oResultSave)
		' The returned count and the array length must both be 3.
		If oResultM1.LoadFloatArray(enuPeriodicity.Daily, 1, "TestAF", oResultLoad) <> 3 Or oResultLoad.Length <> 3 Then
			lNumFailed += 1
			If bErrorOnFailure = True Then
				Err.Raise(-1, "CTesting.TestDataStore", "Load/Save returned different number of elements!")
			End If
		End If
		' The loaded values are copied over the save buffer and compared with 1.0, 2.0 and 3.0.
		' These whole numbers are exactly representable as Single, so an exact comparison is
		' meaningful.
		oResultLoad.CopyTo(oResultSave, 0)
		If oResultSave(0) <> 1.0 Or oResultSave(1) <> 2.0 Or oResultSave(2) <> 3.0 Then
			' Load the value of the datum
			lNumFailed += 1
			If bErrorOnFailure = True Then
				Err.Raise(-1, "CTesting.TestDataStore", "Load/Save returned different values!")
			End If
		End If


		' Load the value of the datum by instantiating a new object
		oResultM1 = oData.GetResult("Test", "DELL", "US", "NYSE", enuSymbolType.symtyStock)
		If oResultM1.LoadFloatArray(enuPeriodicity.Daily, 1, "TestAF", oResultLoad) <> 3 Or oResultLoad.Length <> 3 Then
			lNumFailed += 1
			If bErrorOnFailure = True Then
				Err.Raise(-1, "CTesting.TestDataStore", "Load/Save returned different number of elements!")
			End If
		End If
		oResultLoad.CopyTo(oResultSave, 0)

		If oResultSave(0) <> 1.0 Or oResultSave(1) <> 2.0 Or oResultSave(2) <> 3.0 Then
			' Load the value of the datum
			lNumFailed += 1
			If bErrorOnFailure = True Then
				Err.Raise(-1, "CTesting.TestDataStore", "Load/Save returned different values!")
			End If
		End If

		oResultM1.Dispose()
	End Sub

	''' <summary>
	''' For each symbol name (base name plus counter), fetches a result, saves and loads one float
	''' and disposes the result, nNumSaveLoads times. The total elapsed time goes to TraceTiming.
	''' With 50000 symbols and one save/load each, that is 50000 fetch/save/load/dispose cycles.
	''' </summary>
	Private Sub TestDataStoreSpeed(oData As OTDataStoreAPI2008.CResultsMgr, bErrorOnFailure As Boolean, nNumSymbols As Integer, nNumSaveLoads As Integer, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)

		Dim fValue As Single
		Dim lSpeedSave As Long
		Dim nCnt As Integer
		Dim oResult As CVotingResultBase
		Dim nCnt1 As Integer

		' Create a new DATUM
		lNumTests += 1

		lSpeedSave = Now.Ticks()
		For nCnt = 0 To nNumSymbols - 1

			' Get the DATUM
			For nCnt1 = 0 To nNumSaveLoads - 1

				oResult = oData.GetResult("Test", "DELL" & nCnt.ToString(), "US", "NYSE", enuSymbolType.symtyStock)
				oResult.SaveFloat(enuPeriodicity.Daily, 1, "RSI-C" & nCnt.ToString(), 2.0)
				oResult.LoadFloat(enuPeriodicity.Daily, 1, "RSI-C" & nCnt.ToString(), fValue)
				oResult.Dispose()

			Next

			' nCnt Mod 1000 = 0 is true at 0, 1000, 2000 and so on, so with 50000 symbols
			' ForceGCShared runs 50 times during the loop.
			If (nCnt Mod 1000 = 0) Then CVotingEngineLib.ForceGCShared()
		Next

		TraceTiming(lSpeedSave, "DataStore Save\Load Time for (" & nNumSymbols.ToString() & ") symbols (" & CStr(nNumSaveLoads) & ") time(s) each loading\saving: ")

	End Sub

#Region " TestProfileImport "
	Public Sub TestProfileImport(bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)
		Const sPROCEDURE As String = "CTesting.TestProfileImport()"
		Dim sNativeCallStack As String = String.Empty

		Try
			Dim oProfileImport As CProfileImport
			oProfileImport = New CProfileImport
			lNumTests += 1

			' Counts one test and imports one fixed profile. lNumFailed is never changed here;
			' only an exception reaching the handler shows a problem.
			oProfileImport.ImportProfile( _
			 "X:\VB60\Profiles\Default.otp", "Default", "X:\VB60\Models\")


		Catch excep As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
			LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
			  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallStack, False)
		End Try
	End Sub
#End Region ' TestProfileImport

#Region " TestFlowChartEditor "
	Public Sub TestFlowChartEditor(bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)
		Const sPROCEDURE As String = "CTesting.TestFlowChartEditor()"
		Dim sNativeCallStack As String = String.Empty

		Try
			Dim sPath As String = AppPath() & "\Profiles\TestFlowChartEditor.otp"
			Dim sPathStrategy As String = AppPath() & "\Strategies\TestFlowChartEditor.ots"

			Dim frmStrategy As New frmStrategyMain
			Dim oVotingTree As New CVotingTree
			Dim colStrategies As New SortedList

			lNumTests += 1

			' Dir$ returns an empty string for a missing file. In that case an empty database is
			' created through the DAO engine, first for the profile and then for the strategy,
			' before the editor opens them.
			If Len(Dir$(sPath, FileAttribute.Normal)) = 0 Then
				Dim db As dao.Database = goDBEngine.CreateDatabase(sPath, ";LANGID=0x0409;CP=1252;COUNTRY=0")
				db.Close()
			End If

			If Len(Dir$(sPathStrategy, FileAttribute.Normal)) = 0 Then
				Dim db As dao.Database = goDBEngine.CreateDatabase(sPathStrategy, ";LANGID=0x0409;CP=1252;COUNTRY=0")
				db.Close()
			End If

			' Edit mode starts with the same SortedList for two of its collection arguments. The
			' form is then shown and driven through its test hooks: nine blocks added by class
			' name, six moves, nine deletions by display name, and two blocks added again.
			frmStrategy.InitEditMode(sPathStrategy, sPath, "", oVotingTree, "TestFlowChartEditor", "TestFlowChartEditor", colStrategies, colStrategies, True, "Editing: TestFlowChartEditor", Nothing)

			frmStrategy.Show()
			frmStrategy.TestAddingBlock("OTVotingEngine2008.CBlockSystemTesting")
			frmStrategy.TestAddingBlock("OTVotingEngine2008.CBlockSystemRanking")
			frmStrategy.TestAddingBlock("OTVotingEngine2008.CBlockClassicOTVoting")
			frmStrategy.TestAddingBlock("OTVotingEngine2008.CBlockStops")
			frmStrategy.TestAddingBlock("OTVotingEngine2008.CBlockClassicConfirmation")
			frmStrategy.TestAddingBlock("OTVotingEngine2008.CBlockFilter")
			frmStrategy.TestAddingBlock("OTVotingEngine2008.CBlockScoring")
			frmStrategy.TestAddingBlock("OTVotingEngine2008.CBlockGASignals")
			frmStrategy.TestAddingBlock("OTVotingEngine2008.CBlockTradePlans")

			frmStrategy.TestMovingBlock("Orders", "Vote", "Confirm", "Systems", "Performance")
			frmStrategy.TestMovingBlock("Orders", "Systems", "Performance", "", "Systems")
			frmStrategy.TestMovingBlock("Orders", "", "Systems", "Filter", "")
			frmStrategy.TestMovingBlock("Orders", "Filter", "", "", "Confirm")
			frmStrategy.TestMovingBlock("Vote", "Performance", "Confirm", "", "Orders")
			frmStrategy.TestMovingBlock("Filter", "Confirm", "", "Orders", "")

			frmStrategy.TestDeletingBlock("Filter")


			frmStrategy.TestDeletingBlock("Voter")
			frmStrategy.TestDeletingBlock("Orders")
			frmStrategy.TestDeletingBlock("Performance")
			frmStrategy.TestDeletingBlock("System Testing")
			frmStrategy.TestDeletingBlock("Confirm")
			frmStrategy.TestDeletingBlock("NN Score")
			frmStrategy.TestDeletingBlock("GA Signals")
			frmStrategy.TestDeletingBlock("TradePlans")

			frmStrategy.TestAddingBlock("OTVotingEngine2008.CBlockClassicOTVoting")
			frmStrategy.TestAddingBlock("OTVotingEngine2008.CBlockStops")

			' DialogResult is set to OK before Close, so the form closes with an OK result.
			frmStrategy.DialogResult = DialogResult.OK
			frmStrategy.Close()

		Catch excep As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
			LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
			  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallStack, False)
		End Try
	End Sub
#End Region

#End Region ' STRATEGY CODE

#Region " CALCULATIONS CODE "

#Region " TestCalcObjectSpeed "
	''' <summary>
	''' Tests the speed of the calculation object
	''' </summary>
	''' <param name="oTestOT"></param>
	''' <param name="bErrorOnFailure"></param>
	''' <param name="nNumTests"></param>
	''' <param name="nNumFailed"></param>
	''' <param name="nCalcType"></param>
	''' <remarks></remarks>
	Public Sub TestCalcObjectSpeed( _
	  ByVal oTestOT As IOTTesting, bErrorOnFailure As Boolean, _
	  ByRef nNumTests As Integer, ByRef nNumFailed As Integer, _
	  ByVal nCalcType As enuDPCalculationType)
		Const sPROCEDURE As String = "CTesting.TestCalcObjectSpeed()"
		Dim sNativeCallStack As String = String.Empty

		Dim adp() As COTDPBase

		Try
			' The COT-data calculation needs the futures profile, so bFutures is derived from the
			' calc type. A failed setup counts one failure and leaves at once.
			nNumTests += 1

			Try
				Dim nSpeed As Double
				Dim lSaveStartTime As Long
				Dim i As Integer
				Dim z As Integer

				Dim oCalcObj As CCalculationsBase

				' Get data
				If SetupCalcObjectTest(oTestOT, 1000, nCalcType = enuDPCalculationType.CalcObjectCOTData, adp) = False Then
					nNumFailed += 1
					Exit Sub
				End If
				' Get the calc object we want to test
				oCalcObj = GetCalcObject(nCalcType)
				goProcess.DoEvents(False)
				goProcess.ProcessMajor = "Testing calculation speed for '" & oCalcObj.Name & "'; NumRec(" & 1000 & ")"
				lSaveStartTime = Now.Ticks()

				' Runs 200 full recalculations (start record 0) on every data set with at least
				' 1000 records; shorter sets are skipped. Ticks are 100 ns units, so dividing by
				' 10,000,000 gives seconds: 25,000,000 ticks is logged as 2.500.
				For i = 1 To 200
					For z = 0 To adp.Length - 1
						If CType(adp(z), CNSDPBase).NumRec >= 1000 Then oCalcObj.Calculate(adp(z), 0)
					Next
				Next

				nSpeed = CDbl((Now.Ticks() - lSaveStartTime)) / 10000000
				Log("SPEED" & vbTab & vbTab & vbTab & oCalcObj.Name & vbTab & vbTab & _
				  1000 & vbTab & Format(nSpeed, "0.000") & vbTab & "NumSymbols: " & adp.Length)


				' Test the incremental calculation speed
				goProcess.ProcessMajor = "Testing incremental calculation speed for '" & oCalcObj.Name


				lSaveStartTime = Now.Ticks()
				For i = 1 To 200
					For z = 0 To adp.Length - 1
						' The incremental pass uses the same 200 x data-set loop but starts each
						' calculation at the last record. Because it follows the full
						' calculations, it times how fast the object updates a single bar.
						If CType(adp(z), CNSDPBase).NumRec >= 1000 Then oCalcObj.Calculate(adp(z), (CType(adp(z), CNSDPBase).NumRec - 1))
					Next
				Next

				nSpeed = Now.Ticks() - lSaveStartTime
				nSpeed = nSpeed / 10000000
				Log("SPEED INCREMENTAL" & vbTab & oCalcObj.Name & vbTab & vbTab & _
				  1000 & vbTab & Format(nSpeed, "0.000"))

			Catch excep As Exception
				' Exceptions go on to the outer handler. The Finally sets the progress text to
				' Done on both paths.
				Throw excep
			Finally
				goProcess.ProcessMajor = "Done."
			End Try

		Catch excep As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
			LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
			  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallStack, False)
		End Try
	End Sub
#End Region

#Region " TestCalcObjectIncremental "

	''' <summary>
	''' Test if incremental calculation object returns the same thing as a full calculation
	''' </summary>
	''' <remarks></remarks>
	Public Sub TestCalcObjectIncremental( _
	  ByVal oTestOT As IOTTesting, bErrorOnFailure As Boolean, _
	  ByRef nNumTests As Integer, ByRef nNumFailed As Integer, _
	  ByVal nCalcType As enuDPCalculationType)
		Const sPROCEDURE As String = "CTesting.TestCalcObjectIncremental()"
		Dim sNativeCallStack As String = String.Empty

		Try
			Dim adp() As COTDPBase
			Dim i As Integer
			Dim j As Integer
			Dim oCalcObjTest1 As CCalculationsBase
			Dim oCalcObjTest2 As CCalculationsBase
			Dim oDP As COTDPBase
			nNumTests += 1

			If SetupCalcObjectTest(oTestOT, 1000, nCalcType = enuDPCalculationType.CalcObjectCOTData, adp) = False Then
				nNumFailed += 1
				Exit Sub
			End If

			' Testing incremental calculation (for each data set length, test both methods)
			For i = 0 To adp.Length - 1
				goProcess.DoEvents(False)

				' Two fresh objects are made for each data set. Test2 recalculates from record 0
				' at every step. Test1 keeps its state across steps and is asked to continue from
				' j - 1, which is -1 on the first step.
				oCalcObjTest2 = GetCalcObject(nCalcType)
				oCalcObjTest1 = GetCalcObject(nCalcType)
				goProcess.ProcessMajor = "Testing incremental calculation for '" & _
				  oCalcObjTest1.Name & "' " & String.Format("{0}/{1}", i, _
				  adp.Length - 1)

				' Test from empty to full
				For j = 0 To CType(adp(i), CNSDPBase).NumRec - 1
					' Copy(j) gives the data for step j, and ProcessDP prepares it before both
					' objects calculate on it. CompareTo must return 0; every non-zero result adds
					' one failure, so one data set can add many.
					oDP = CType(CType(adp(i), CDP).Copy(j), COTDPBase)
					oDP.ProcessDP(True, False, 0, False)
					oCalcObjTest2.Calculate(oDP, 0)
					oCalcObjTest1.Calculate(oDP, j - 1)

					If oCalcObjTest1.CompareTo(oCalcObjTest2) <> 0 Then
						nNumFailed += 1
					End If
				Next

			Next
			goProcess.ProcessMajor = "Done"


		Catch excep As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
			LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
			  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallStack, False)
		End Try
	End Sub
#End Region

#Region " SetupCalcObjectTest' "
	Private Function SetupCalcObjectTest( _
	ByVal oTestOT As IOTTesting, _
	ByVal nNumRec As Integer, _
	ByVal bFutures As Boolean, _
	ByRef aoDP() As COTDPBase) _
		 As Boolean

		' Builds a test profile of nNumRec bars: a futures profile for COT data, otherwise a named
		' symbol list. Focus-list data is loaded into aoDP only after CheckMinBars succeeds. When
		' it fails, the message is shown and the function ends without Return, which yields False.
		If bFutures Then
			oTestOT.CreateStandardProfile("CalcObjectsFutures-Test", True, "", nNumRec)
		Else
			oTestOT.CreateStandardProfile("CalcObjects-Test", False, "Dow 30", nNumRec)
		End If

		Dim sErr As String
		If Not oTestOT.CheckMinBars(nNumRec, sErr) Then
			MsgBox(sErr, MsgBoxStyle.Critical, Nothing)

		Else

			' Get data
			aoDP = GetDPs(oTestOT)

			Return True
		End If
	End Function
#End Region

#Region " GetCalcObject "
	Private Function GetCalcObject(ByVal nCalcType As enuDPCalculationType) As CCalculationsBase
		Dim oCalcObj As CCalculationsBase

		' Maps the calc type to a new calculation object, sets the long term and resets every
		' parameter to its default. Two objects made here therefore start identical, and
		' TestCalcObjectIncremental depends on that for its comparison.
		Select Case nCalcType
			Case enuDPCalculationType.CalcObjectVolatility
				oCalcObj = New OTIndi2008.CCalc_DPVolatility
			Case enuDPCalculationType.CalcObjectTrendLines
				oCalcObj = New OTIndi2008.CCalc_DPTrendLines
			Case enuDPCalculationType.CalcObjectZigZags
				oCalcObj = New OTIndi2008.CCalc_DPZigZags
			Case enuDPCalculationType.CalcObjectSimpleMovingAverage
				oCalcObj = New OTIndi2008.CCalc_SimpleMovAvg
			Case enuDPCalculationType.CalcObjectMedian
				oCalcObj = New OTIndi2008.CCalc_DPMedian
			Case enuDPCalculationType.CalcObjectCOTData
				oCalcObj = New OTIndi2008.CCalc_DPCOTData
			Case enuDPCalculationType.CalcObjectPointAndFigure
				oCalcObj = New OTIndi2008.CCalc_PointAndFigure()
			Case Else
				Log("Unknown calc type: " & CInt(nCalcType))
				oCalcObj = Nothing
		End Select

		oCalcObj.Term = enuTerm.Long
		Dim i As Integer

		' Set the parameters to their default value
		For i = 0 To oCalcObj.NumParameters - 1
			oCalcObj.ParameterValue(i) = oCalcObj.ParameterValueDefault(i)
		Next

		Return oCalcObj
	End Function
#End Region

#Region " GetDPs "
	Private Function GetDPs(ByVal oTestOT As IOTTesting) As COTDPBase()
		Dim aoCalcDP() As COTDPBase
		Dim i As Integer
		Dim aoDP() As IOTDP
		Dim nLen As Integer

		oTestOT.GetFocusListData(enuPeriodicity.Daily, 1, aoDP, nLen)


		' Returns Nothing when the host returns no array; otherwise the first nLen items are cast
		' to COTDPBase. An array with nLen = 0 yields a zero-length result, because ReDim to -1
		' creates an empty array.
		If aoDP Is Nothing Then Return Nothing
		ReDim aoCalcDP(nLen - 1)

		For i = 0 To nLen - 1
			aoCalcDP(i) = CType(aoDP.GetValue(i), COTDPBase)
		Next

		Return aoCalcDP
	End Function
#End Region

#Region " TestPointAndFig "
	Public Sub TestPointAndFigure(oTestOT As IOTTesting, bErrorOnFailure As Boolean, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)
		Const sPROCEDURE As String = "CTesting.TestPointAndFigure()"
		Dim sNativeCallStack As String = String.Empty
		Dim sYN As String

		Try
			Try
				' The busy cursor is restored in the Finally, including the early exit when
				' CheckMinBars fails. Both sub-tests then use the same host; the real-data test
				' reads its focus-list data through it.
				goMouse.Busy()

				oTestOT.CreateStandardProfile("AutoTestCalculations", False, "Nasdaq 100", 1000)

				If oTestOT.CheckMinBars(1000, sYN) = False Then
					MsgBox(sYN, MsgBoxStyle.Critical, Nothing)
					Exit Sub
				Else
					TestPointAndFigureAntiCheat1(oTestOT, bErrorOnFailure, nNumTests, nNumFailed)
					TestPointAndFigureAnticheatRealData(oTestOT, bErrorOnFailure, nNumTests, nNumFailed)
				End If
			Finally
				goMouse.Done()
			End Try

		Catch excep As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
			LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
			  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallStack, False)
		End Try
	End Sub
#End Region

#Region " TestPointAndFigureAntiCheat1 "
	''' <summary>
	''' Checks point-and-figure output on synthetic data sets for every combination of three
	''' parameters and three rules for the start record. Failures throw or are logged, and a single
	''' test is counted at the end.
	''' </summary>
	Private Sub TestPointAndFigureAntiCheat1(oTestOT As IOTTesting, bErrorOnFailure As Boolean, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)
		Dim oDP As COTDPBase

		Dim afCur(2) As Single
		Dim afMax(2) As Single
		Dim afMin(2) As Single
		Dim afInc(2) As Single
		Dim afDef(2) As Single
		Dim abOptimize(2) As Boolean
		Dim aParameters()() As Single
		Dim nNumParamSet As Integer


		Dim n As Integer
		Dim i As Integer
		Dim j As Integer
		Dim k As Integer
		Dim anStartRec As Integer
		Dim nNumBoxes As Integer
		Dim nNumColumns As Integer
		Dim atBoxes() As CPNFBox
		Dim atColumns() As CPNFColumn
		Dim bBadSP As Boolean
		Dim oCal As CCalculationsBase
		Dim sErr As String

		goProcess.DoEvents(False)

		' Full optimization
		afMin(0) = 1
		' Three parameters, each optimized in whole steps over 1..3, 1..5 and 1..4.
		' GetParameterCombinations, started at the last index 2, returns 3 x 5 x 4 = 60
		' combinations.
		afMax(0) = 3
		afInc(0) = 1
		afDef(0) = 1
		abOptimize(0) = True

		afMin(1) = 1
		afMax(1) = 5
		afInc(1) = 1
		afDef(1) = 1
		abOptimize(1) = True

		afMin(2) = 1
		afMax(2) = 4
		afInc(2) = 1
		afDef(2) = 3
		abOptimize(2) = True

		' Get all possible parameter combinations
		GetParameterCombinations(3, 2, afMin, afMax, afInc, afDef, afCur, abOptimize, aParameters, nNumParamSet)

		' Test for all data sets
		For n = 0 To 2
			' Loops over each start-record rule n, each synthetic data set i (0..2) and each
			' length j of 200, 300, 400 and 500 records. Every one of the 60 parameter sets is
			' calculated and validated, which makes 3 x 3 x 4 x 60 = 2160 calculations.
			For i = 0 To 2
				goProcess.DoEvents(False)

				For j = 200 To 500 Step 100
					' The calc object is taken from the fresh data object before the data set is
					' filled, then reused for all parameter sets on that data.
					goProcess.ProcessMajor = "Testing Point&Figure (" & i & ", " & j & ");  Anti-Cheat 1."

					' Create DP
					oDP = New CDP
					' Get calc objects
					oCal = oDP.GetDPCalculation(enuDPCalculationType.CalcObjectPointAndFigure, _
					  enuTerm.Long, aParameters(0))
					' Create data set
					oTestOT.CreateDataSet(i, oDP, j, enuPeriodicity.Daily, 1, False)
					' Calculate start record
					Select Case n
						' n = 0 starts at record 100. n = 1 starts 250 records from the end, but
						' not before 99. n = 2 starts at 250, or at the last record on shorter
						' data. For a 200-record set this gives 100, 99 and 199; for 500 records
						' it gives 100, 250 and 250.
						Case 0
							anStartRec = 100
						Case 1
							anStartRec = IIf(CType(oDP, CNSDPBase).NumRec - 250 < 99, 99, CType(oDP, CNSDPBase).NumRec - 250)
						Case 2
							anStartRec = IIf(CType(oDP, CNSDPBase).NumRec > 250, 250, CType(oDP, CNSDPBase).NumRec - 1)
					End Select


					For k = 0 To nNumParamSet - 1
						For nIndex As Integer = 0 To oCal.NumParameters - 1

							oCal.ParameterValue(nIndex) = aParameters(k)(nIndex)
						Next

						' Calculate full
						oCal.Calculate(oDP, anStartRec)
						' Get P&F Data
						oCal.PointAndFigureData(atColumns, nNumColumns, atBoxes, nNumBoxes, Nothing)
						' Verify P&F data
						If Not ValidatePFData(oDP, 0, j, atColumns, nNumColumns, atBoxes, nNumBoxes, sErr) Then
							' Validation always uses 0..j as the allowed record range, whatever
							' the start record. The message names the data set and the real date
							' range. lNumFailed is never changed by this test.
							Dim sError2 As String = String.Format( _
							  "Symbol={0}, StartDate={1}, EndDate={2}, DataSet={3}: {4}", _
							  CType(oDP, CNSDPBase).Symbol, CType(oDP, CNSDPBase).Date(anStartRec), CType(oDP, CNSDPBase).Date(CType(oDP, CNSDPBase).NumRec - 1), i, sErr)

							If bErrorOnFailure Then
								Throw New ApplicationException(sError2)
							Else
								Log(sError2)
							End If
						End If

						' Prevent Windows from wanting to close OTV
						goProcess.DoEvents(False)
					Next
				Next
			Next
		Next
		nNumTests += 1
	End Sub
#End Region

#Region " Test PFAnticheatRealData "

	''' <summary>
	''' For each symbol, test range of records for P&F calculations; for each rec, 
	''' we check that the second-to-last columns and boxes before it are unchanged, 
	''' by comparing it to the second-to-last columns and boxes of it's previous (1 record) 
	''' calculations
	''' </summary>
	''' <param name="oTestOT"></param>
	''' <param name="bErrorOnFailure"></param>
	''' <param name="nNumTests"></param>
	''' <param name="nNumFailed"></param>
	''' <remarks></remarks>
	Private Sub TestPointAndFigureAnticheatRealData( _
	  ByVal oTestOT As IOTTesting, bErrorOnFailure As Boolean, _
	  ByRef nNumTests As Integer, ByRef nNumFailed As Integer)

		Dim aoDP() As IOTDP
		Dim i As Integer
		Dim nLen As Integer

		' nLen is the symbol count returned by the host. Zero symbols raise or log, depending on
		' bErrorOnFailure, and end without counting a test.
		oTestOT.GetFocusListData(enuPeriodicity.Daily, 1, aoDP, nLen)
		If nLen = 0 Then
			Const sNOSYMBOLS As String = "TestStrategyAnticheatRealData: no symbols to test."

			If bErrorOnFailure Then
				Throw New ApplicationException(sNOSYMBOLS)
			Else
				Log(sNOSYMBOLS)
			End If
			Exit Sub
		End If

		' For each symbol, test range of records for P&F calculations
		For i = 0 To nLen - 1
			' Each focus-list symbol is tested on its own; a failure on one symbol is logged and
			' the loop goes on, unless bErrorOnFailure makes it throw.
			TestPointAndFigureSymbolRealData(CType(aoDP(i), COTDPBase), bErrorOnFailure)
		Next

		nNumTests += 1

	End Sub
#End Region

#Region " Test SymbolOperationAnticheatRealData "

	''' <summary>
	''' For every parameter combination, recalculates point and figure at each of the last 500
	''' records, using only the data up to that record. Each result is validated, then compared with
	''' the result of the record before.
	''' </summary>
	Private Sub TestPointAndFigureSymbolRealData(ByVal oDP As COTDPBase, bErrorOnFailure As Boolean)

		Dim afCur(2) As Single
		Dim afMax(2) As Single
		Dim afMin(2) As Single
		Dim afInc(2) As Single
		Dim afDef(2) As Single
		Dim abOptimize(2) As Boolean
		Dim aParameters()() As Single
		Dim nNumParamSet As Integer

		Dim i As Integer
		Dim j As Integer
		Dim k As Integer
		Dim nIndex As Integer
		Dim nBegRec As Integer
		Dim nStartRec As Integer
		Dim nEndRec As Integer
		Dim nNumBoxes As Integer
		Dim nNumColumns As Integer
		Dim atBoxes() As CPNFBox
		Dim atColumns() As CPNFColumn
		Dim bBadSP As Boolean

		Dim nPrevNumBoxes As Integer = Nothing
		Dim nPrevNumColumns As Integer = Nothing
		Dim atPrevBoxes() As CPNFBox = Nothing
		Dim atPrevColumns() As CPNFColumn = Nothing

		Dim oCal As CCalculationsBase
		Dim oCalcDP As COTDPBase
		Dim sError As String

		goProcess.ProcessMajor = CType(oDP, CNSDPBase).Symbol & ": Testing P&F real data range."
		goProcess.DoEvents(False)

		' Full optimization
		afMin(0) = 1
		afMax(0) = 3
		afInc(0) = 1
		afDef(0) = 1
		abOptimize(0) = True

		afMin(1) = 1
		afMax(1) = 5
		afInc(1) = 1
		afDef(1) = 1
		abOptimize(1) = True

		afMin(2) = 1
		afMax(2) = 4
		afInc(2) = 1
		afDef(2) = 3
		abOptimize(2) = True

		' Get all parameter combinations
		GetParameterCombinations(3, 2, afMin, afMax, afInc, afDef, afCur, abOptimize, aParameters, nNumParamSet)

		' Create calc object
		oCal = oDP.GetDPCalculation(enuDPCalculationType.CalcObjectPointAndFigure, enuTerm.Long, aParameters(0))
		' Find start and end rec
		nEndRec = (CType(oDP, CNSDPBase).NumRec - 1)
		' The tested range is the last 500 records, from NumRec - 500 to NumRec - 1.
		nBegRec = CType(oDP, CNSDPBase).NumRec - 500

		' Set each parameter set
		For i = 0 To nNumParamSet - 1

			' Set all parameters in the calc object
			For nIndex = 0 To oCal.NumParameters - 1
				oCal.ParameterValue(nIndex) = aParameters(i)(nIndex)
			Next

			' The previous column count is reset to 0 at the start of each parameter set. This
			' skips the comparison on the first record, where there is no earlier result for these
			' parameters.
			nPrevNumColumns = 0
			' Copy(k + 1) gives the data through record k, and the object recalculates from record
			' 0 each time, so every result depends only on records 0..k. Validation then uses k as
			' the last allowed price record.
			For k = nBegRec To nEndRec
				goProcess.ProcessMajor = String.Concat( _
				  CType(oDP, CNSDPBase).Symbol, ": Testing P&F real data", _
				 "(ParamSet=", i, "/", nNumParamSet, ", EndDate=", Format(CType(oDP, CNSDPBase).Date(k), ""), ", EndRec=", k, ")")

				' Copy DP to record + 1
				oCalcDP = CType(CType(oDP, CDP).Copy(k + 1), COTDPBase)
				' Reset previous calculated results
				oCal.Calculate(oCalcDP, 0)
				' Compute P&F data
				oCal.PointAndFigureData(atColumns, nNumColumns, atBoxes, nNumBoxes, Nothing)
				' Validate P&F data
				bBadSP = Not ValidatePFData(oCalcDP, 0, k, atColumns, nNumColumns, atBoxes, nNumBoxes, sError)
				' CheckPFDataAnticheat compares the results only when the new one is valid and a
				' previous one exists. j holds the end record of the previous step.
				If Not bBadSP AndAlso nPrevNumColumns > 0 Then
					' Check if P&F data from the end has been used in the previous calculations
					bBadSP = Not CheckPFDataAnticheat( _
					oCalcDP, _
					atColumns, nNumColumns, atBoxes, nNumBoxes, k, _
					atPrevColumns, nPrevNumColumns, atPrevBoxes, nPrevNumBoxes, j, _
					sError _
					)
				End If


				' Prepare for next iteration
				atPrevColumns = atColumns
				' The current arrays and counts become the previous ones for record k + 1, and j
				' becomes k.
				nPrevNumColumns = nNumColumns
				atPrevBoxes = atBoxes
				nPrevNumBoxes = nNumBoxes

				nStartRec = 0
				j = k

				' A failure reports the whole tested date range rather than the single record.
				' With bErrorOnFailure it throws; otherwise it is logged and the later records are
				' still tested.
				If bBadSP Then
					Dim sError2 As String = String.Format( _
					  "Symbol={0}, StartDate={1}, EndDate={2}: {3}", _
					  CType(oDP, CNSDPBase).Symbol, CType(oDP, CNSDPBase).Date(nBegRec), CType(oDP, CNSDPBase).Date(nEndRec), sError)

					If bErrorOnFailure Then
						Throw New ApplicationException(sError2)
					Else
						Log(sError2)
					End If
				End If

				' Prevent Windows from wanting to close OTV
				goProcess.DoEvents(False)
			Next


		Next

	End Sub
#End Region

#Region " ValidatePFData  "
	Private Function ValidatePFData( _
	  ByVal oDP As COTDPBase, _
	  ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
	  ByVal atColumns() As CPNFColumn, ByVal nNumColumns As Integer, _
	  ByVal atBoxes() As CPNFBox, ByVal nNumBoxes As Integer, _
	  ByRef sErr As String) _
	    As Boolean

		Dim i As Integer

		' Check that there is at least one column/one box
		If nNumColumns <= 0 Or nNumBoxes <= 0 Then
			sErr = "No P&F data calculated"
			Return False
		End If


		' Validate columns, the past is irrelavent
		Dim col As CPNFColumn
		' Every column must have direction Up or Down and at least one box.
		For i = 0 To nNumColumns - 1
			col = atColumns(i)
			If col.nDirection <> enuDirection.Up And col.nDirection <> enuDirection.Down Then
				sErr = String.Format("Columns {0} has invalid direction: {1}", i, col.nDirection)
				Return False
			End If
			If col.nNumBoxes <= 0 Then
				sErr = String.Format("Columns {0} has ZERO boxes.", i)
				Return False
			End If
			' anBox(0) is the down-box index and anBox(1) the up-box index, as the message names
			' them; a down index above the up index is invalid.
			If col.anBox(0) > col.anBox(1) Then
				sErr = String.Format( _
				  "Columns {0}: Invalid Up/Down Box Index values: DownBox={1}, UpBox={2}.", _
				  i, col.anBox(0), col.anBox(1))
				Return False
			End If
			' First and last box indexes must lie in 0..nNumBoxes, upper bound included, and first
			' may not come after last. With 40 boxes, First=3 and Last=40 passes, while First=5
			' and Last=4 fails.
			If col.nFirstBoxIndex < 0 Or col.nFirstBoxIndex > nNumBoxes Or _
			  col.nLastBoxIndex < 0 Or col.nLastBoxIndex > nNumBoxes Or _
			  col.nFirstBoxIndex > col.nLastBoxIndex Then
				sErr = String.Format( _
				  "Columns {0}: Invalid First/Last Box Index values: FirstBox={1}, LastBox={2}.", _
				  i, col.nFirstBoxIndex, col.nLastBoxIndex)
				Return False
			End If
			col = Nothing
		Next


		' Validate boxes, we allow data from the past and future
		Dim box As CPNFBox
		For i = 0 To nNumBoxes - 1
			box = atBoxes(i)
			If box.nDirection <> enuDirection.Up And box.nDirection <> enuDirection.Down Then
				sErr = String.Format("Box {0} has invalid direction: {1}", i, box.nDirection)
				Return False
			End If
			' Column numbers are accepted in 0..nNumColumns, upper bound included.
			If box.nColumn < 0 Or box.nColumn > nNumColumns Then
				sErr = String.Format("Box {0} has out-of-range Column Number (nColumn) value: {1}", i, box.nColumn)
				Return False
			End If
			' The price record of each box must lie within nStartRec..nEndRec.
			If box.nPriceIndex < nStartRec Or box.nPriceIndex > nEndRec Then
				sErr = String.Format("Box {0} has out-of-range PriceIndex value: {1}", i, box.nPriceIndex)
				Return False
			End If
			' And binds tighter than Or, so this reads: next-box record before nStartRec, or a
			' non-last box pointing past nEndRec, or the last box pointing past nEndRec + 1. With
			' nEndRec = 300 the last box may point at 301; any other box may point at most at 300.
			If box.nPriceIndexNextBox < nStartRec Or _
			  (i < nNumBoxes - 1 And box.nPriceIndexNextBox > nEndRec Or _
			   i = nNumBoxes - 1 And box.nPriceIndexNextBox > (nEndRec + 1)) Then
				sErr = String.Format("Box {0} has out-of-range PriceIndexNextBox value: {1}", i, box.nPriceIndexNextBox)
				Return False
			End If
			' A box's next-box record may never come before its own price record.
			If box.nPriceIndexNextBox < box.nPriceIndex Then
				sErr = String.Format("Box {0} has bad relation between PriceIndex/PriceIndexNextBox values: PriceIndex={1}, PriceIndexNextBox={2}", _
				  i, box.nPriceIndex, box.nPriceIndexNextBox)
				Return False
			End If
			box = Nothing
		Next

		Return True
	End Function
#End Region

#Region " CheckPFDataAntiCheat_0 "

	Private Function CheckPFDataAnticheat( _
	  ByVal oDP As COTDPBase, _
	  ByVal atColumns() As CPNFColumn, _
	  ByVal nNumColumns As Integer, _
	  ByVal atBoxes() As CPNFBox, _
	  ByVal nNumBoxes As Integer, _
	  ByVal nEndRec As Integer, _
	  ByVal atPrevColumns() As CPNFColumn, _
	  ByVal nPrevNumColumns As Integer, _
	  ByVal atPrevBoxes() As CPNFBox, _
	  ByVal nPrevNumBoxes As Integer, _
	  ByVal nPrevEndRec As Integer, _
	  ByRef sErr As String) _
	    As Boolean

		Dim i As Integer
		Dim j As Integer
		Dim k As Integer
		Dim col As CPNFColumn
		Dim box As CPNFBox
		Dim colPrev As CPNFColumn
		Dim boxPrev As CPNFBox

		' Check that number of columns and Boxes grows
		If nNumColumns < nPrevNumColumns Then
			' Column and box counts may only stay the same or grow from one record to the next;
			' any drop fails.
			sErr = String.Format("Too many columns: Current number of columns={0} > previous number of columns={1}.", _
			  nNumColumns, nPrevNumColumns)
			Return False
		End If
		If nNumBoxes < nPrevNumBoxes Then
			sErr = String.Format("Too many columns: Current number of boxes={0} > previous number of boxes={1}.", _
			  nNumBoxes, nPrevNumBoxes)
			Return False
		End If

		' With the same column count, the last column may only have been extended. Its direction
		' and first box must match, and its last box index and box count may not shrink. For an Up
		' column anBox(1) must stay equal and anBox(0) may not rise; for a Down column anBox(0)
		' must stay equal and anBox(1) may not fall. With more columns now, every earlier column,
		' including the old last one, must be identical.
		If nNumColumns = nPrevNumColumns Then
			' If both have the current number of columns and the the second-to-last 
			' column while ignoring the last in any (and both equal) then treat everything 
			' as a change to the second-to-last column, and before (everything is the same)
			' otherwise treat everything before the second-to-last column as unchanged
			j = nPrevNumColumns - 2

			' Validate the last columns
			i = nNumColumns - 1
			col = atColumns(i)
			colPrev = atPrevColumns(i)
			If col.nDirection <> colPrev.nDirection Or _
			  col.nFirstBoxIndex <> colPrev.nFirstBoxIndex Or _
			  col.nLastBoxIndex < colPrev.nLastBoxIndex Or _
			  col.nNumBoxes < colPrev.nNumBoxes Then
				sErr = String.Format("Column {0}: data from the future has been used.", i)
				Return False
			End If
			If col.nDirection = enuDirection.Up Then
				If col.anBox(1) <> colPrev.anBox(1) Or col.anBox(0) > colPrev.anBox(0) Then
					sErr = String.Format("Column {0}: data from the future has been used.", i)
					Return False
				End If
			Else
				If col.anBox(0) <> colPrev.anBox(0) Or col.anBox(1) < colPrev.anBox(1) Then
					sErr = String.Format("Column {0}: data from the future has been used.", i)
					Return False
				End If
			End If

		Else
			' We treat evrything before the second-to-last column as unchanged
			j = nPrevNumColumns - 1
		End If

		' Check the rest of the columns
		For i = 0 To j
			' Columns 0..j must match exactly in direction, first and last box index and box
			' count.
			col = atColumns(i)
			colPrev = atPrevColumns(i)
			If col.nDirection <> colPrev.nDirection Or _
			  col.nFirstBoxIndex <> colPrev.nFirstBoxIndex Or _
			  col.nLastBoxIndex <> colPrev.nLastBoxIndex Or _
			  col.nNumBoxes <> colPrev.nNumBoxes Then
				sErr = String.Format("Column {0}: data from the future has been used.", i)
				Return False
			End If
			' The box index arrays are compared over the previous column's length, so any changed
			' element in an earlier column fails.
			For k = 0 To colPrev.anBox.Length - 1
				If colPrev.anBox(k) <> col.anBox(k) Then
					sErr = String.Format("Column {0}: data from the future has been used.", i)
					Return False
				End If
			Next

		Next

		' Check the boxes
		For i = 0 To nPrevNumBoxes - 1
			' Every box that existed before must match field by field, price included, while newly
			' added boxes are not checked. With 120 previous boxes and 123 now, boxes 0..119 are
			' compared and 120..122 are free.
			box = atBoxes(i)
			boxPrev = atPrevBoxes(i)
			If box.nDirection <> boxPrev.nDirection Or _
			  box.nBox <> boxPrev.nBox Or _
			  box.nBoxColIndex <> boxPrev.nBoxColIndex Or _
			  box.nColumn <> boxPrev.nColumn Or _
			  box.nPriceIndex <> boxPrev.nPriceIndex Or _
			  box.nPriceIndexNextBox <> boxPrev.nPriceIndexNextBox Or _
			  box.fBoxPrice <> boxPrev.fBoxPrice Then
				sErr = String.Format("Column {0}, Box {1}: data from the future has been used.", _
				  boxPrev.nColumn, i)
				Return False
			End If
		Next

		Return True

	End Function
#End Region

#Region " GetParameterCombinations "
	''' <summary>
	''' Recursively builds every parameter combination, starting at index nParNum and working down
	''' to 0. The last parameter therefore varies slowest and parameter 0 fastest. For the ranges
	''' 1..3, 1..5 and 1..4 the rows run (1,1,1), (2,1,1), (3,1,1), (1,2,1) and so on up to (3,5,4),
	''' 60 rows. Parameters not optimized take their default value.
	''' </summary>
	Private Sub GetParameterCombinations( _
	ByVal nNumParam As Integer, _
	ByVal nParNum As Integer, _
	ByVal afMin() As Single, _
	ByVal afMax() As Single, _
	ByVal afInc() As Single, _
	ByVal afDef() As Single, _
	ByVal afCur() As Single, _
	ByVal abOptimize() As Boolean, _
	ByRef afParam()() As Single, _
	ByRef nNumCombin As Integer)

		' The loop variable is a Single, so fractional increments work, and the For includes the
		' maximum when a step hits it exactly. An increment of zero or less pins the parameter at
		' its minimum. When (max - min) x increment is not positive, the branch adds no rows at
		' all: min = max = 2 with increment 1 gives 0, and every combination through that
		' parameter is lost.
		Dim i As Single
		Dim n As Integer

		' Are all parameters set ?
		If nParNum < 0 Then
			' Base case: every parameter has a value in afCur. afParam grows by one row, which
			' receives a copy of afCur, and nNumCombin is incremented. The caller must start with
			' nNumCombin = 0; afParam may start as Nothing.
			ReDim Preserve afParam(0 To nNumCombin)
			ReDim Preserve afParam(nNumCombin)(0 To nNumParam - 1)
			For n = 0 To nNumParam - 1

				' Get next combination
				afParam(nNumCombin)(n) = afCur(n)
			Next
			' Increase combination number
			nNumCombin = nNumCombin + 1

			' Finished
			Exit Sub
		End If

		' Has this parameter to be optimized ?
		If Not abOptimize(nParNum) Then

			' Set to default value
			afCur(nParNum) = afDef(nParNum)

			' Set parameters of next lower-order parameter number
			GetParameterCombinations(nNumParam, nParNum - 1, afMin, afMax, afInc, afDef, _
			   afCur, abOptimize, afParam, nNumCombin)
		Else

			' Is increment zero ?
			If afInc(nParNum) <= 0.0! Then

				' Set to minimum value
				afCur(nParNum) = afMin(nParNum)

				' Set parameters of next lower-order parameter number
				GetParameterCombinations(nNumParam, nParNum - 1, afMin, afMax, afInc, afDef, _
				   afCur, abOptimize, afParam, nNumCombin)
			Else

				' Are the range and the increment correct ?
				If (afMax(nParNum) - afMin(nParNum)) * afInc(nParNum) <= 0.0! Then

					' Finished
					Exit Sub
				End If

				' Loop through all possible parameter values
				For i = afMin(nParNum) To afMax(nParNum) Step afInc(nParNum)

					' Set parameter value
					afCur(nParNum) = i

					' Set parameters of next lower-order parameter number
					GetParameterCombinations(nNumParam, nParNum - 1, afMin, afMax, afInc, afDef, _
					   afCur, abOptimize, afParam, nNumCombin)
				Next i

			End If
		End If
	End Sub
#End Region

#End Region ' CALCULATIONS CODE

#Region " AI "
	Public Sub TestAIBlocks(ByRef nNumTests As Integer, ByRef nNumFailed As Integer)
		Const sPROCEDURE As String = "CTesting.TestAIBlocks()"
		Dim sNativeCallStack As String = String.Empty

		Try
			Dim frmGrph As New frmBlockScore
			Dim frmScore As New frmBlockScoring
			Dim frmGADlg As New frmBlockGA
			Dim frmGASigDlg As New frmBlockGASignals

			nNumTests += 1

			' Each of the four AI block dialogs is shown, closed and disposed in turn. Any
			' exception is wrapped, with the current Err number and description, into a CException
			' for the outer handler. The progress text is reset in the Finally either way.
			Try
				frmGrph.Show()
				frmGrph.Close()
				frmGrph.Dispose()

				frmScore.Show()
				frmScore.Close()
				frmScore.Dispose()

				frmGADlg.Show()
				frmGADlg.Close()
				frmGADlg.Dispose()

				frmGASigDlg.Show()
				frmGASigDlg.Close()
				frmGASigDlg.Dispose()

			Catch e As Exception
				Throw New CException(Err.Number, Err.Description, e)
			Finally
				goProcess.ProcessMajor = "Done."
			End Try

		Catch excep As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
			LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
			  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallStack, False)
		End Try
	End Sub

	Public Sub CheckTrainingSuccess(ByVal sNNPath As String, ByVal sGAPath As String, ByVal sNNSymbolPath As String, ByVal sNNDynamicPath As String, ByVal sNNClusterPath As String, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)
		Const sPROCEDURE As String = "CTesting.CheckTrainingSuccess()"
		Dim sNativeCallStack As String = String.Empty

		Dim bData As Boolean
		Dim bLongGATrainingSuccess As Boolean
		Dim bShortGATrainingSuccess As Boolean

		Try
			' Checks four neural network stores and the genetic-algorithm knowledge bases. Each
			' failed network check adds its own failure inside CheckNNTrainingSuccess; the log
			' lines here only name the network.
			nNumTests += 3
			If CheckNNTrainingSuccess(sNNPath, nNumFailed) = False Then
				Log("Global network training failed!")
			End If

			If CheckNNTrainingSuccess(sNNSymbolPath, nNumFailed) = False Then
				Log("Symbol network training failed!")
			End If

			If CheckNNTrainingSuccess(sNNDynamicPath, nNumFailed) = False Then
				Log("Dynamic network training failed!")
			End If

			If CheckNNTrainingSuccess(sNNClusterPath, nNumFailed) = False Then
				Log("Cluster network training failed!")
			End If

			Dim GA As New OTGeneticAlgorithmSolver2008.CGeneticAlgorithm("GA Signals", 10, sGAPath)

			' CheckKBs reports whether long training succeeded, whether short training succeeded,
			' and whether data exists. The check fails, adding one failure, when either side is
			' not trained.
			GA.CheckKBs(bLongGATrainingSuccess, bShortGATrainingSuccess, bData)
			If (bLongGATrainingSuccess = False Or bShortGATrainingSuccess = False) AndAlso (bLongGATrainingSuccess = False Or bShortGATrainingSuccess = False) Then
				nNumFailed += 1
				' IIf picks "D" or "No d", so the message reads "Data was collected…" or "No data
				' was collected…".
				Log(IIf(bData = True, "D", "No d") & "ata was collected for training of genetic algorithm.")
				If bLongGATrainingSuccess = False Then
					Log("Training of long genetic algorithm failed!.")
				End If
				If bShortGATrainingSuccess = False Then
					Log("Training of short genetic algorithm failed!")
				End If
			End If

			GA = Nothing
		Catch excep As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
			LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
			  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallStack, False)
		End Try
	End Sub

	''' <summary>
	''' Returns True only when the network named NN Score exists for both the long and the short
	''' side. A failure adds exactly one to nNumFailed and logs, for each failed side, whether data
	''' was gathered. If an exception is logged by the handler, the function returns the default
	''' False without counting a failure.
	''' </summary>
	Public Function CheckNNTrainingSuccess(ByVal sNNPath As String, ByRef nNumFailed As Integer) As Boolean
		Const sPROCEDURE As String = "CTesting.CheckNNTrainingSuccess()"

		Dim bLongGATrainingSuccess As Boolean
		Dim bShortGATrainingSuccess As Boolean
		Dim bLongDataGathered As Boolean
		Dim bShortDataGathered As Boolean
		Dim sNativeCallStack As String = String.Empty

		Try
			Dim nn As New OTNeuralNetworkSolver2008.CNeuralNetwork
			Dim cn As CADOConnection

			cn = New CADOConnection( _
				"Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;" & _
			  "Jet OLEDB:Compact Without Replica Repair=False;" & _
			  "Jet OLEDB:Create System Database=False;" & _
			  "Jet OLEDB:Database Locking Mode=1;" & _
			  "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
			  "Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;" & _
			  "Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;" & _
			  "Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;" & _
			  "Mode=Share Deny None;Persist Security Info=False;" & _
			  "Data Source=" & sNNPath)

			' The Finally disposes the connection even if the existence check throws.
			Try
				cn.Open()
				nn.CheckNetworkExistance(cn, "NN Score", bLongGATrainingSuccess, bShortGATrainingSuccess, bLongDataGathered, bShortDataGathered)
				cn.Close()
			Finally
				cn.Dispose()
			End Try

			If bLongGATrainingSuccess = False Or bShortGATrainingSuccess = False Then
				nNumFailed += 1
				If bLongGATrainingSuccess = False Then Log(IIf(bLongDataGathered = True, "D", "No d") & "ata was collected for training of long neural network.")
				If bLongGATrainingSuccess = False Then Log("Training of long neural network failed.")
				If bShortGATrainingSuccess = False Then Log(IIf(bShortDataGathered = True, "D", "No d") & "ata was collected for training of short neural network.")
				If bShortGATrainingSuccess = False Then Log("Training of short neural network failed.")
				Return False
			Else
				nn = Nothing

				Return True
			End If
		Catch excep As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
			LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
			  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallStack, False)
		End Try

	End Function

#End Region

#Region " TESTING "

#Region " TestVBAStop2 "
	Public Sub TestVBAStop(sProgID As String, bErrorOnFailure As Boolean, oTradePeriodPC As INSTradePeriodPC, ByRef oDPMgr As IOTDPMgr, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)
		Const sPROCEDURE As String = "CTesting.TestVBAStop2()"
		Const knAboveUpperBand As Integer = 0
		Const knBelowLowerBand As Integer = 1
		Dim sNativeCallStack As String = String.Empty

		Try
			Dim nParam As Integer
			Dim nStartRecLong As Integer
			Dim nStartRecShort As Integer
			Dim nStopRecLong As Integer
			Dim nStopRecShort As Integer
			Dim eUnit As enuPriceUnit
			Dim nClose As Short
			Dim oDP As IOTDP
			Dim oGraph As INSPlottable
			Dim oStop As INSStops
			Dim typExit As INSStops.TypeExitInfo

			' goIndiLib is a shared indicator library, created on first need; every CalculateExit
			' in the stop and system tests receives it.
			If goIndiLib Is Nothing Then goIndiLib = New OTIndi2008.CIndicatorLib

			' First test all the properties/methods for the indicator, and make sure we can even set them
			oStop = CVotingEngineLib.CreateStopObject(sProgID)
			oGraph = oStop
			If oStop Is Nothing Then Exit Sub

			' This is the DP which is used for the calculation
			oDP = New CDP
			' Every VBA stop is checked on the same deterministic 300-record series from
			' CreateVBAStopDataSet, so the expected exit records below can be fixed numbers.
			CreateVBAStopDataSet(300, enuPeriodicity.Daily, 1, oDP, oTradePeriodPC, oDPMgr)

			' Sets the expected entry and exit records for each known ProgID, compared
			' case-insensitively. For any other ProgID all four stay 0, so the entries are at
			' record 0 and the expected exits are 0. knAboveUpperBand (0) and knBelowLowerBand (1)
			' serve here as entry record numbers.
			If StrComp(sProgID, "VBASTOP.RisingStop", vbTextCompare) = 0 Then
				' Move Stop + Entry. Entry record can never be different than Rising stop
				' No need to call closest support/resistance routine.
				nStartRecLong = knAboveUpperBand
				nStartRecShort = 0
				nStopRecLong = 7
				nStopRecShort = 2
			ElseIf StrComp(sProgID, "VBASTOP.RangeStop", vbTextCompare) = 0 Then
				nStartRecLong = knBelowLowerBand
				nStartRecShort = 151
				nStopRecLong = 233
				nStopRecShort = 237
			ElseIf StrComp(sProgID, "VBAStop.TrailingExtremeValue", vbTextCompare) = 0 Then
				nStartRecLong = knBelowLowerBand
				nStartRecShort = 1
				nStopRecLong = 2
				nStopRecShort = 1
			End If

			' Covers each unit from ATR to Points in enum order, with the close price off and on.
			' Every parameter that is not an option list is forced to 1, so the expected exits do
			' not depend on defaults.
			For eUnit = enuPriceUnit.ATR To enuPriceUnit.Points
				oStop.Unit = eUnit
				For nClose = 0 To 1
					oStop.UseClosePrice = (nClose = 1)
					' Set parameters to some value to make sure we know if one has changed
					For nParam = 0 To oGraph.NumParameters - 1
						If oGraph.ParameterType(nParam) <> enuParamType.OptionList Then
							oGraph.ParameterValue(nParam) = 1
						End If
					Next


					' Purpose: To test if setting a stop puts it in the proper position
					' given an entry record. Specifically, the exit record should always
					' be EQUAL or LESS than the original exit record. 
					' e.g. if given an exit of 100 on entry 70, the stop should exit on 60
					lNumTests += 1


					' Support/resistance is found during the entry record.
					' If found, the exit/stop record is changed(if needed) and logically has to be less or equal
					' to the original stop record given

					' Long Signal
					typExit.nExitBar = oDP.NumRec - 1

					' The exit bar starts at the last record and the stop may move it. The result
					' must equal the expected record, for example 7 for a long RisingStop entry at
					' record 0.
					oStop.CalculateExit(True, oDP, goIndiLib, nStartRecLong, oDP.ArrClose(nStartRecLong), False, Nothing, Nothing, typExit)

					If typExit.nExitBar <> nStopRecLong Then
						lNumFailed += 1
						Log("TestVBAStop: " & sProgID & " Exit record different than gold standard (long signals)")
						If bErrorOnFailure Then Err.Raise(-1, "TestVBAStop", "Exit record different than gold standard (long signals)")
					End If

					lNumTests += 1
					typExit.nExitBar = oDP.NumRec - 1
					oStop.CalculateExit(False, oDP, goIndiLib, nStartRecShort, oDP.ArrClose(nStartRecShort), False, Nothing, Nothing, typExit)
					If typExit.nExitBar <> nStopRecShort Then
						lNumFailed += 1
						Log("TestVBAStop: " & sProgID & " Exit record different than gold standard (short signals)")
						If bErrorOnFailure Then Err.Raise(-1, "TestVBAStop", "Exit record different than gold standard (short signals)")
					End If

				Next
			Next

			oGraph.Dispose()

		Catch excep As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
			LogError(excep, Err.Number, Err.Description, _
							 excep.StackTrace & vbNewLine & vbNewLine & _
							 "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallStack, False)
		End Try
	End Sub
#End Region

#Region " Create VBAStop DataSet "
	Private Sub CreateVBAStopDataSet(nNumRec As Integer, nPeriod As enuPeriodicity, nCompression As Short, ByRef oDP As IOTDP, oTradePeriodPC As INSTradePeriodPC, ByRef oDPMgr As IOTDPMgr)

		Dim nOpen As Single
		Dim nClose As Single
		Dim nHigh As Single
		Dim nLow As Single
		Dim i As Integer
		Dim nBaseTBO As Integer
		Dim nVolume As Single

		' The base trade-period offset lies nNumRec + 50 bars before now, so the last record falls
		' about 50 bars before the current date.
		nBaseTBO = oTradePeriodPC.ConvertDateToTBO(oTradePeriodPC.DateBarsAfter(Now, -(nNumRec + 50)))

		oDP.Initialize("TestSymbol", "US", "NYSE", enuSymbolType.symtyStock, 0, nPeriod, nCompression, oTradePeriodPC, oDPMgr, Nothing, Nothing)
		oDP.SetNumRec(nNumRec)

		nVolume = 1000
		' Initialize price
		For i = 0 To nNumRec - 1
			' For the first 150 records the close climbs by 0.5 x i (0, 0.5, 1.5, 3.0, … up to
			' 5587.5 at record 149) and volume grows 20% per bar. From record 150 on, the close
			' falls by 0.35 x i and volume shrinks 20% per bar, so the close turns negative around
			' record 233. High is close + 0.2 x i, low is high - i floored at 0, and open is the
			' mean of the three.
			If i < 150 Then
				nClose += 0.5 * i
				nHigh = nClose + 0.2 * i
				nLow = IIf(nHigh - (i) < 0, 0, nHigh - (i))
				nOpen = (nClose + nHigh + nLow) / 3
				nVolume += 0.2 * nVolume
			Else
				nClose -= 0.35 * i
				nHigh = nClose + 0.2 * i
				nLow = IIf(nHigh - (i) < 0, 0, nHigh - (i))
				nOpen = (nClose + nHigh + nLow) / 3
				nVolume -= 0.2 * nVolume
			End If

			oDP.SetPrice(i, nClose, nHigh, nLow, nOpen, nVolume, 0)

			' Dates and TBO values come from consecutive offsets, so record i lies exactly i bars
			' after the base.
			oDP.SetDate(i, oTradePeriodPC.ConvertTBOToDate(nBaseTBO + i))
			oDP.TBO(i) = nBaseTBO + i
		Next

	End Sub

#End Region

#Region " TestVBASystem2 "
	Public Sub TestVBASystem(sProgID As String, bErrorOnFailure As Boolean, oTradePeriodPC As INSTradePeriodPC, ByRef oDPMgr As IOTDPMgr, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)
		Const sPROCEDURE As String = "CTesting.TestVBASystem2()"
		Dim sNativeCallStack As String = String.Empty

		Try
			Dim nParam As Integer
			Dim nStartRec As Integer
			Dim nEndRec As Integer
			Dim oDP As IOTDP
			Dim oGraph As INSPlottable
			Dim oSignals As IOTSignals
			Dim oSys As IOTSystem

			If goIndiLib Is Nothing Then goIndiLib = New OTIndi2008.CIndicatorLib

			' First test all the properties/methods for the system, and make sure we can even set them
			oSys = CVotingEngineLib.CreateSystemObject(sProgID)
			oGraph = oSys
			If oSys Is Nothing Then Exit Sub

			' This is the DP which is used for the calculation
			oDP = New CDP
			CreateVBAStopDataSet(300, enuPeriodicity.Daily, 1, oDP, oTradePeriodPC, oDPMgr)


			' Only RisingPeriodSystem gets the full range 0..NumRec - 1; any other ProgID runs
			' with both start and end at 0.
			If StrComp(sProgID, "VBASystem.RisingPeriodSystem", vbTextCompare) = 0 Then
				nStartRec = 0
				nEndRec = oDP.NumRec - 1
			End If

			' Set parameters to some value to make sure we know if one has changed
			For nParam = 0 To oGraph.NumParameters - 1
				If oGraph.ParameterType(nParam) <> enuParamType.OptionList Then
					oGraph.ParameterValue(nParam) = 1
				End If
			Next

			lNumTests += 1

			oSignals = New CSignals()
			oSys.CreateSignals(nStartRec, nEndRec, oDP, oSignals, goIndiLib)

			' On the 300-record series the expected outcome is a first signal of Long, a last
			' signal of Short and NumRec - 1 = 299 signals in total. OrElse stops at the first
			' mismatch, and one failure is counted.
			If oSignals.LastSignal <> enuSignals.Short _
				 OrElse CType(oSignals, CSignals).ArrSignals(0) <> enuSignals.Long _
				 OrElse CType(oSignals, CSignals).NumberOfSignals <> oDP.NumRec - 1 Then
				lNumFailed += 1

				Log("TestVBASystem ( " & sProgID & "): Last signal changed for VBA system!")
				If bErrorOnFailure Then Err.Raise(-1, "TestVBASystem", "Last signal changed for VBA system!")
			End If


			oGraph.Dispose()

		Catch excep As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
			LogError(excep, Err.Number, Err.Description, _
														 excep.StackTrace & vbNewLine & vbNewLine & _
														 "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallStack, False)
		End Try
	End Sub
#End Region

#Region " TestStop "
	''' <summary>
	''' Runs through a series of tests on a stop object
	''' </summary>
	''' <param name="bShortRun">True if we want to run some of the basic
	''' tests really quick - so we don't waste our time</param>
	''' <remarks></remarks>
	Public Sub TestStop( _
	  ByVal sProgID As String, _
	  ByVal oTesting As IOTTesting, _
	  ByVal oOTGraphsLib As OTGraphs2008.COTGraphsLib, _
	  ByVal oIndiLib As OTIndi2008.CIndicatorLib, _
	  ByVal oChart As IOTGraphManager, _
	  ByVal oTradePeriodPC As INSTradePeriodPC, _
	  ByVal bShortRun As Boolean, _
	  bErrorOnFailure As Boolean, _
	  ByRef lNumTests As Integer, _
	  ByRef lNumFailed As Integer, _
	  ByRef sResults As String)
		Const sPROCEDURE As String = "TestStop()"
		Dim sNativeCallStack As String = String.Empty

		Dim oStopList As Collection
		Dim nCompression As Integer
		Dim nClose As Integer
		Dim nIncPercent As Integer
		Dim nPriceOutputSets As Integer
		Dim lSaveStartTime As Long
		Dim bOptimized As Boolean
		Dim bLongTest As Boolean
		Dim nEndInc As Integer
		Dim nEndPrcnt As Integer
		Dim nPriceOutputCurSet As Integer
		Dim oDP As IOTDP
		Dim oGraph As INSPlottable
		Dim oStop As INSStops
		Dim sMsg As String
		Dim typExit As INSStops.TypeExitInfo


		Try
			sMsg = vbNullString
			oStopList = New Collection

			If goIndiLib Is Nothing Then goIndiLib = New OTIndi2008.CIndicatorLib

			oStop = CVotingEngineLib.CreatePlottableObject(sProgID)
			oGraph = oStop

			TestPlottableProperties(oGraph, bErrorOnFailure, lNumTests, lNumFailed, sResults)
			' TEST EXTREMES
			' Purpose: Seems to be one of the more common errors. The very 1st record (0) and 
			' last record (0 based) are the most common ones. This is to see if anything 
			' wrong will happen at that record.
			' ----------------------------------------------------------------

			lSaveStartTime = Now.Ticks()

			' Uses two synthetic 500-record data sets. Each is widened by 4 records so the
			' moving-comparison plot arrays have room beyond the original records.
			For nPriceOutputCurSet = 0 To 1

				oDP = New CDP
				oTesting.CreateDataSet(nPriceOutputCurSet, oDP, 500, enuPeriodicity.Daily, 1, True)

				' Resize arrays so we can test plot MOVING COMPARISON
				ResizeDPArrays(oDP, 4)


				For nClose = 0 To 1
					For nPriceUnit As enuPriceUnit = enuPriceUnit.ATR To enuPriceUnit.Points
						Select Case nPriceUnit
							Case enuPriceUnit.Points
								goProcess.ProcessMajor = String.Concat( _
								  sProgID, " (", nPriceOutputCurSet, ") - Points - ", IIf(oStop.UseClosePrice, "Close Price", "High/Low Price"))
							Case enuPriceUnit.RO
								goProcess.ProcessMajor = String.Concat( _
								  sProgID, " (", nPriceOutputCurSet, ") - Percent - ", IIf(oStop.UseClosePrice, "Close Price", "High/Low Price"))
							Case enuPriceUnit.ATR
								goProcess.ProcessMajor = String.Concat( _
								  sProgID, " (", nPriceOutputCurSet, ") - ATR - ", IIf(oStop.UseClosePrice, "Close Price", "High/Low Price"))
						End Select
						goProcess.DoEvents(False)

						' -20 is a sentinel meaning "leave the parameter as it is"; the passes
						' after it write -10, 0, 10, … 50. The sentinel pass always runs, and the
						' others run only if the stop has at least one (or two) parameters. A
						' two-parameter stop is thus tried at 8 x 8 = 64 settings for each unit
						' and close mode.
						nIncPercent = -20

						Do While nIncPercent <= 50
							If oGraph.NumParameters >= 1 Or nIncPercent = -20 Then
								nPriceOutputSets = -20

								Do While nPriceOutputSets <= 50
									If oGraph.NumParameters >= 2 Or _
									   nPriceOutputSets = -20 Then
										oStop.Unit = nPriceUnit
										oStop.UseClosePrice = (nClose = 1)

										If oGraph.NumParameters >= 1 And nIncPercent <> -20 Then
											oGraph.ParameterValue(0) = nIncPercent
										End If
										If oGraph.NumParameters >= 2 And nPriceOutputSets <> -20 Then
											oGraph.ParameterValue(1) = nPriceOutputSets
										End If

										' anLenBack receives a random value of 0..100 at each
										' entry record as the loop advances. The same array is
										' passed for both look-back arguments.
										Dim anLenBack(500) As Short

										' Tests an entry at every record 0..499 with the exit bar
										' preset to 499. An exit before the entry fails, except at
										' record 499, which has no later bar.
										For nCompression = 0 To 499
											anLenBack(nCompression) = CShort(Rnd() * 100)

											typExit.nExitBar = 499
											oStop.CalculateExit(True, oDP, goIndiLib, nCompression, oDP.ArrClose(nCompression), False, anLenBack, anLenBack, typExit)
											If typExit.nExitBar < nCompression And nCompression <> 499 Then
												lNumFailed += 1
												If bErrorOnFailure = True Then
													Err.Raise(-1)  'Bail out early
												Else
													sMsg = TL("Stop: %1; ", sProgID)
													sMsg += TL("Error: A stop given a long signal has fired prior to or equal to the entry.")
												End If
											End If

											typExit.nExitBar = 499
											oStop.CalculateExit(False, oDP, goIndiLib, nCompression, oDP.ArrClose(nCompression), False, anLenBack, anLenBack, typExit)
											If typExit.nExitBar < nCompression And nCompression <> 499 Then
												lNumFailed += 1
												If bErrorOnFailure = True Then
													Err.Raise(-1)  'Bail out early
												Else
													sMsg = TL("Stop: %1; ", sProgID)
													sMsg += TL("Error: A stop given a short signal has fired prior to or equal to the entry.")
												End If
											End If

											If Len(sMsg) > 0 Then
												Log(sMsg)
												sMsg = ""
											End If
										Next

										' Verify that stop has proper logic for moving stops
										For nCompression = 0 To 499 Step 50
											' Test a series of records in the future 25 bars away
											For nEndInc = nCompression To IIf(nCompression + 25 < 499, nCompression + 25, 499)

												' Test CV_Long
												typExit.nExitBar = nEndInc
												typExit.nSigExit = 0

												' Moving-stop check: entries every 50 records, each
												' with a preset exit from the entry up to 25 bars
												' later, capped at 499. The stop may only pull the
												' exit earlier, and when it does it must also set
												' nSigExit.
												oStop.CalculateExit( _
												  True, oDP, goIndiLib, nCompression, _
												  oDP.ArrClose(nCompression), False, anLenBack, anLenBack, typExit)

												' With entry 450 and a preset exit of 470, a
												' returned 475 fails, and a returned 462 with
												' nSigExit still 0 also fails.
												If typExit.nExitBar > nEndInc Then
													lNumFailed += 1
													If bErrorOnFailure = True Then Err.Raise(-1, "TestStop", "Exit record increased. Should decrease only!")
													sMsg = TL("Stop: %1; ", sProgID)
													sMsg += TL("Error: A stop given a long signal has increased the exit record it was given.  " & _
													 "This value should only decrease.")

												ElseIf typExit.nExitBar < nEndInc And typExit.nSigExit = 0 Then
													lNumFailed += 1
													If bErrorOnFailure = True Then Err.Raise(-1, "TestStop", "Exitrecord set, but not the exit signal!")
													sMsg = TL("Stop: %1; ", sProgID)
													sMsg += TL("Error: A stop given a long signal has set the " & _
													  "exit record but not the exit signal.")
												End If

												' Test CV_SHORT
												typExit.nExitBar = nEndInc
												typExit.nSigExit = 0

												oStop.CalculateExit( _
												  False, oDP, goIndiLib, nCompression, oDP.ArrClose(nCompression), _
												  False, anLenBack, anLenBack, typExit)

												If typExit.nExitBar > nEndInc Then
													lNumFailed += 1
													If bErrorOnFailure = True Then _
													  Err.Raise(-1, "TestStop", "Exit record increased. Should decrease only!")
													sMsg = TL("Stop: %1; ", sProgID)
													sMsg += TL("Error: A stop given a short signal has increased the exit record it was given.  " & _
													 "This value should only decrease.")

												ElseIf typExit.nExitBar < nEndInc And typExit.nSigExit = 0 Then
													lNumFailed += 1
													If bErrorOnFailure = True Then Err.Raise(-1, "TestStop", "Exitrecord set, but not the exit signal!")
													sMsg = TL("Stop: %1; ", sProgID)
													sMsg += TL("Error: A stop given a short signal has set the " & _
													 "exit record but not the exit signal.")
												End If

											Next nEndInc
										Next nCompression
									End If

									' Any error left in the Err object is counted, logged with its
									' number and description, and cleared before the next setting.
									If Err.Number Then
										sMsg = TL("Stop: %1; ", sProgID)
										sMsg += TL("Error: An error (%1) occurred while testing the indicator against bad data.  " & _
										 "The description of this error is: '%2'", Err.Number, Err.Description)
										lNumFailed += 1
										Err.Clear()
									End If

									If Len(sMsg) > 0 Then
										Log(sMsg)
										sMsg = ""
									End If

									nPriceOutputSets += 10
								Loop
							End If

							nIncPercent += 10
						Loop

					Next

				Next
			Next

			' Logs the total elapsed seconds for the whole sweep, with the ProgID padded to 50
			' characters.
			sMsg = sProgID & ": " & Space(50 - Len(sProgID)) & Format(CDbl((Now.Ticks() - lSaveStartTime)) / 10000000, "0.00")

			Log(sMsg)
			CType(oStop, INSPlottable).Dispose()

			' ----------------------------------------------------------------
			lNumTests += 1
			' The plot-speed, future-data and parameter-calculation tests follow, each on a fresh
			' instance of the same ProgID. TestStopAntiCheat1 is not part of this sequence.
			TestStopPlotSpeed(sProgID, oTesting, oOTGraphsLib, oChart, bShortRun, bErrorOnFailure, lNumTests, lNumFailed)

			TestStopAntiCheat2(sProgID, oTesting, bShortRun, bErrorOnFailure, lNumTests, lNumFailed)

			TestCalculateParams(sProgID, oTradePeriodPC, bShortRun, bErrorOnFailure, lNumTests, lNumFailed)
			' ----------------------------------------------------------------
			goProcess.ProcessMajor = "Done"

		Catch excep As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
			LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
			  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallStack, False)
		End Try
	End Sub
#End Region ' TestStop

#Region " TestPlottableProperties "
	''' <summary>
	''' This function tests to see if setting and getting a parameter
	''' works properly
	''' </summary>
	''' <param name="oPlottable">The instance of the plottable we will test</param>
	''' <param name="bErrorOnFailure">True to throw an Exception immediately if an error
	''' occurs, false to continue</param>
	''' <param name="lNumTests">The number of tests run</param>
	''' <param name="lNumFailed">The number of tests failed</param>
	''' <param name="sResults">A string parameter to return results of this test</param>
	''' <remarks></remarks>
	Public Sub TestPlottableProperties( _
	  ByVal oPlottable As INSPlottable, _
	  ByVal bErrorOnFailure As Boolean, _
	  ByRef lNumTests As Integer, _
	  ByRef lNumFailed As Integer, _
	  ByRef sResults As String)
		Const sPROCEDURE As String = "CTesting.TestPLottableProperties()"
		Dim sNativeCallStack As String = String.Empty
		Try
			Dim i As Integer
			Dim lColor As Long
			Dim k As Long
			Dim sProperty As String
			Dim sMsg As String

			lNumTests += 1


			' Line width sanity check
			For i = 0 To oPlottable.NumLines - 1
				' Every line must be at least 1 pixel wide; each narrower line counts one failure.
				If oPlottable.LineWidth(i) < 1 Then
					lNumFailed += 1
					If bErrorOnFailure Then _
							Err.Raise(-1, "CTesting.TestPlottableProperties", _
												"Line width is too small: " & CInt(oPlottable.LineWidth(i)))
				End If
			Next

			' SUPER FAST Optimizing test
			' Purpose To test if optimizing a parameter mucks up everything!
			' Only tests enuParamType.Values, not options or other types!
			For i = 0 To oPlottable.NumParameters - 1
				' Value parameters are set to 2 and every descriptive property is read, so a
				' getter that throws after the change ends the test. Option lists have their
				' string value cleared and then restored, which exercises the setter with an empty
				' string.
				If oPlottable.ParameterType(i) = enuParamType.Values Then
					oPlottable.ParameterValue(i) = 2
					sProperty = CStr(oPlottable.ParameterOptimized(i)) & _
					  CStr(oPlottable.ParameterMinValue(i)) & _
					  CStr(oPlottable.ParameterMaxValue(i)) & _
					  CStr(oPlottable.ParameterIncrementValue(i)) & _
					  CStr(oPlottable.ParameterFixedValue(i)) & _
					  CStr(oPlottable.ParameterName(i)) & _
					  CStr(oPlottable.ParameterDisplayMin(i)) & _
					  CStr(oPlottable.ParameterDisplayMax(i)) & _
					  CStr(oPlottable.ParameterValue(i))
				ElseIf oPlottable.ParameterType(i) = enuParamType.OptionList Then
					sProperty = oPlottable.ParameterValueString(i)
					oPlottable.ParameterValueString(i) = ""
					oPlottable.ParameterValueString(i) = sProperty
					sProperty = oPlottable.ParameterValueString(i)
				End If
			Next

			' k is the number of optimization runs: the product, over optimized value parameters,
			' of 1 + Fix((max - min) / increment). Two parameters of 1..10 step 1 give 10 x 10 =
			' 100; a third such parameter makes 1000, which is over the limit of 300.
			k = 1
			For i = 0 To oPlottable.NumParameters - 1
				If oPlottable.ParameterType(i) <> enuParamType.OptionList Then
					If oPlottable.ParameterOptimized(i) = True Then
						k *= (1 + Fix((oPlottable.ParameterMaxValue(i) - oPlottable.ParameterMinValue(i)) / _
							oPlottable.ParameterIncrementValue(i)))
					End If
				End If
			Next

			If k > 300 Then
				lNumFailed += 1
				sResults = sResults & "TestPlottableProperties: Too many optimization iterations: " & k & "!" & vbNewLine
				If bErrorOnFailure Then Err.Raise(-1, "CTesting.TestPlottableProperties", "Too many optimization iterations: " & k & "!")
			End If


			' Each line color is set to BRIGHTRED and read back; every mismatching line logs and
			' counts one failure.
			For i = 0 To oPlottable.NumLines - 1
				lColor = 0
				oPlottable.LineColor(i) = BRIGHTRED

				lColor = oPlottable.LineColor(i)
				If lColor <> BRIGHTRED Then
					If bErrorOnFailure = True Then _
					  Err.Raise(-1, "CTesting.TestPlottableProperties", "Line color does not match what was set!")

					sMsg = TL("Indicator: %1; ", oPlottable.Name)
					sMsg += TL("Error: The line color did not match what was set, make sure line colors are being saved properly.")
					Log(sMsg)
					sResults = sResults & vbNewLine & sMsg
					sMsg = ""
					lNumFailed += 1
				End If
			Next

		Catch excep As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
			LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
			  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallStack, False)
		End Try
	End Sub
#End Region ' TestPlottableProperties


#Region " TestStopPlotSpeed "
	''' <summary>
	''' Tests the speed of the plot if all compressions are selected
	''' </summary>
	''' <remarks></remarks>
	Public Sub TestStopPlotSpeed(sProgID As String, oTesting As IOTTesting, oOTGraphsLib As OTGraphs2008.COTGraphsLib, oChart As IOTGraphManager, bShortRun As Boolean, bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)
		Const sPROCEDURE As String = "CTesting.TestStopPlotSpeed()"
		Dim sNativeCallStack As String = String.Empty
		Dim anLenBack() As Short

		Try
			Dim lSaveStartTime As Long
			Dim nCompression As Integer
			Dim i As Integer
			Dim nLenBack As Integer
			Dim oDP As IOTDP
			Dim oSignalPlot As IOTSystemPlotEx
			Dim oSystemPlot As New OTGraphs2008.CSystemPlot
			Dim oSignals As IOTSignalsEx
			Dim oGraph As INSPlottable
			Dim oStop As INSStops
			Dim sMsg As String
			Dim sParams As String = ""

			oGraph = CVotingEngineLib.CreatePlottableObject(sProgID)
			oStop = oGraph
			oSignalPlot = oSystemPlot
			oStop.Unit = enuPriceUnit.ATR

			' Build a string to show all the parameters of the indicator
			If oGraph.NumParameters > 0 Then
				' Builds a comma-separated list of the current parameter values for the plot name;
				' Left then drops the trailing ", ".
				For i = 0 To oGraph.NumParameters - 1
					sParams = sParams & oGraph.ParameterValue(i) & ", "
				Next

				sParams = Left(sParams, Len(sParams) - 2)
			Else
				sParams = ""
			End If

			' Now plot the stop for all signals
			lSaveStartTime = Now.Ticks()
			For nCompression = 0 To 1

				goProcess.ProcessMajor = sProgID & " (" & nCompression & ") - ATR - Plotting"

				' For each length n from 0 to 50, signals alternate Long and Short on records
				' 0..n-2, and an Exit lands on record n-1. n = 4 gives Long@0, Short@1, Long@2,
				' Exit@3, and n = 1 gives only Exit@0. n = 0 gives no signals and an empty data
				' set.
				For nLenBack = 0 To 50
					oSignals = New OTUtility2008.CSignals
					For i = 0 To nLenBack - 2
						oSignals.AddSignal( _
						  IIf(i Mod 2 = 0, enuSignals.Long, enuSignals.Short), _
						  i)
					Next i

					If nLenBack > 0 Then
						oSignals.AddSignal(enuSignals.[Exit], nLenBack - 1)
					End If

					' Create ACDP
					oDP = New CDP
					' Create data set
					oTesting.CreateDataSet(nCompression, oDP, nLenBack, enuPeriodicity.Daily, 1, True)
					' Each plot is set up on the chart, drawn by the stop and terminated, so
					' nothing from one length stays on the chart for the next.
					oSignalPlot.Initialize(oChart, oDP, enuPeriodicity.Daily, 1, _
						 "", enuPlotType.COMPARISON, enuPCDChartZone.AutoSelectZone)

					oSignalPlot.Name = oGraph.Name & " (" & sParams & ")"

					oStop.Plot(oDP, oSignals, goIndiLib, oSignalPlot, anLenBack, anLenBack)

					oSignalPlot.Terminate(False)
				Next

			Next


			' The graph library's error flag is read once, after all plots, so any number of plot
			' errors counts as a single failure.
			If oOTGraphsLib.ErrorOccurred = True Then
				sMsg = TL("Stop: %1; ", sProgID)
				sMsg += TL("Error: An error occurred while plotting the stop against bad data.")
				Log(sMsg)
				sMsg = ""
				lNumFailed += 1
			End If

			sMsg = sProgID & " plot: " & Space(50 - Len(sProgID)) & Format(CDbl((Now.Ticks() - lSaveStartTime)) / 10000000, "0.00")
			Log(sMsg)

			oGraph.Dispose()
			lNumTests += 1

		Catch excep As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
			LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
			  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallStack, False)
		End Try
	End Sub

#End Region ' TestStopPlotSpeed




#Region " TestStopAntiCheat1 "
	''' <summary>
	''' Tests to see that setting a stop LEVEL does not change the level itself
	''' as information from the bar changes (specifically, Open Int/Open/High/Low/Close)
	''' </summary>
	''' <remarks></remarks>
	Public Sub TestStopAntiCheat1(sProgID As String, oTesting As IOTTesting, bShortRun As Boolean, bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)
		Const sPROCEDURE As String = "CTesting.TestStopAntiCheat1()"
		Dim sNativeCallStack As String = String.Empty

		Dim anLenBack() As Short
		Dim bErr As Boolean
		Dim bLong As Boolean
		Dim nPriceLo As Single
		Dim nPriceCur As Single
		Dim nPriceHi As Single
		Dim nPriceStop As Single
		Dim nPriceClose As Single
		Dim nPriceHi2 As Single
		Dim nPriceLo2 As Single
		Dim nPriceStop2 As Single
		Dim nCompression As Integer
		Dim nClose As Integer
		Dim nSetup As enuStops
		Dim nCurCompression As Integer
		Dim nUnit As enuPriceUnit
		Dim oDP As IOTDP
		Dim oGraph As INSPlottable
		Dim oStop As INSStops
		Dim sSig As String
		Dim sMsg As String
		Dim sUnit As String
		Dim typExit1 As INSStops.TypeExitInfo
		Dim typExit2 As INSStops.TypeExitInfo

		Try
			sMsg = ""

			lNumTests += 1

			oStop = CVotingEngineLib.CreatePlottableObject(sProgID)
			oGraph = oStop

			' CV_Long; HLC
			For nCurCompression = 200 To 300
				' Runs entries 200..300 (101 records) on two data sets, for each unit, with nClose
				' choosing short (0) or long (1). The close price is always off in this test.
				For nCompression = 0 To 1
					For nUnit = enuPriceUnit.ATR To enuPriceUnit.Points
						For nClose = 0 To 1
							goProcess.DoEvents(False)

							Select Case nUnit
								Case enuPriceUnit.ATR
									sUnit = "ATR"
								Case enuPriceUnit.RO
									sUnit = "Percent"
								Case enuPriceUnit.Points
									sUnit = "Points"
								Case Else
									sUnit = ""
							End Select
							Select Case nClose
								Case 0
									sSig = "Short"
								Case Else
									sSig = "Long"
							End Select

							goProcess.ProcessMajor = TL("Testing: %1 (%2, %3, %4, %5, %6); " & "Anti-Cheat 1", sProgID, nCurCompression, nCompression, 500, sUnit, sSig)
							oStop.Unit = nUnit
							oStop.UseClosePrice = False
							bLong = (nClose <> 0)

							' Purposes
							'---------------------------------------------------------------------
							' Data arrays in the past should remain untouched by the function
							' i.e. the prices/volume for bars 0 to 90 for example should remain
							' the same
							'---------------------------------------------------------------------

							nSetup = enuStops.None

							oDP = New CDP
							' Create data set
							oTesting.CreateDataSet(nCompression, oDP, 500, enuPeriodicity.Daily, 1, True)

							' Figure out the support/resistance level given certain data in the past
							nPriceCur = oDP.ArrClose(nCurCompression)

							' The first calculation fixes the stop level on the entry bar: the
							' loss level when it is positive, otherwise the profit level.
							typExit1.nExitBar = nCurCompression
							oStop.CalculateExit(bLong, oDP, goIndiLib, nCurCompression, nPriceCur, False, anLenBack, anLenBack, typExit1)

							' Set the price level
							If typExit1.fCurrentLossLevel > 0 Then
								nPriceStop = typExit1.fCurrentLossLevel
							Else
								nPriceStop = typExit1.fCurrentProfitLevel
							End If

							' Modify all the data AFTER the original information and recalculate
							nPriceHi = oDP.ArrVolume(nCurCompression) + 1500
							' The entry bar is then rewritten. High and low move within 0.2 of the
							' stop level, the close goes just under it, and volume rises by 1500.
							' nSetup was set to None just above, so the Else branch is the one
							' taken.
							If nSetup <> enuStops.None Then
								' For SUPPORT/RESISTANCE stops, modify the range but keep the level itself
								' the same by changing the support/resistance level - 
								nPriceHi2 = nPriceStop + 0.2 * Rnd()
								nPriceLo2 = nPriceStop - 0.2 * Rnd()
							Else
								nPriceHi2 = nPriceStop - 0.2 * Rnd()
								nPriceLo2 = nPriceStop + 0.2 * Rnd()
							End If

							nPriceClose = nPriceStop - 0.2 * Rnd()

							oDP.SetPrice(nCurCompression, oDP.ArrOpen(nCurCompression), nPriceHi2, nPriceLo2, nPriceClose, _
								 nPriceHi, oDP.ArrOpenInt(nCurCompression))

							' Now verify that it is still equal
							typExit2.nExitBar = nCurCompression
							oStop.CalculateExit(bLong, oDP, goIndiLib, nCurCompression, nPriceCur, False, anLenBack, anLenBack, typExit2)


							If typExit1.fCurrentLossLevel > 0 Then
								nPriceStop2 = typExit2.fCurrentLossLevel
							Else
								nPriceStop2 = typExit2.fCurrentProfitLevel
							End If

							' SAFETY: Make sure the actual stop bar is on hte right bar.
							If nPriceStop <> nPriceStop2 And typExit1.bActive = True Then
								bErr = True
								If bErrorOnFailure = True Then
									Err.Raise(-1, "CTesting.TestStopAntiCheat1", oGraph.Name & " has changed STOP LEVEL (Price) when changing data on entry bar: " & CInt(nCurCompression))
								Else
									sMsg = TL("Stop: %1; ", sProgID)
									sMsg += TL("Error: A stop has changed STOP LEVEL (Price) when changing data on entry bar: %1", nCurCompression)
								End If
							End If
							If Len(sMsg) > 0 Then
								Log(sMsg)
								sMsg = ""
							End If

							' Both exit structures are reset to their defaults so that no field
							' carries over into the next setting.
							typExit1 = Nothing
							typExit2 = Nothing
						Next
					Next
				Next
			Next

			oGraph.Dispose()
			If bErr = True Then lNumFailed += 1

			goProcess.ProcessMajor = ""
		Catch excep As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
			LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
			  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallStack, False)
		End Try

	End Sub
#End Region ' TestStopAntiCheat1

#Region " TestStopAntiCheat2 "
	''' <summary>
	''' Tests if data in the future affects the level/exit record
	''' </summary>
	''' <remarks></remarks>
	Public Sub TestStopAntiCheat2(sProgID As String, oTesting As IOTTesting, bShortRun As Boolean, bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)
		Const sPROCEDURE As String = "CTesting.TestStopAntiCheat2()"
		Dim sNativeCallStack As String = String.Empty

		Dim nClose As Integer
		Dim nCompression As Integer
		Dim nPriceClose As Single
		Dim nPriceLo As Single
		Dim nPriceHi As Single
		Dim nVolume As Single
		Dim nPriceUnit As enuPriceUnit
		Dim nCurCompression As Integer
		Dim nIndex As Integer
		Dim oDP As IOTDP
		Dim oGraph As INSPlottable
		Dim oStop As INSStops
		Dim sSig As String
		Dim sMsg As String
		Dim sPriceUnit As String
		Dim bErr As Boolean
		Dim typExit1 As INSStops.TypeExitInfo
		Dim typExit2 As INSStops.TypeExitInfo

		Try
			sMsg = ""
			lNumTests += 1

			oStop = CVotingEngineLib.CreatePlottableObject(sProgID)
			oGraph = oStop

			' Runs entries 200..300 on two data sets, for each unit and close mode. Every
			' CalculateExit here is for a long entry, and UseClosePrice follows nClose.
			For nCurCompression = 200 To 300
				For nCompression = 0 To 1
					For nPriceUnit = enuPriceUnit.ATR To enuPriceUnit.Points
						For nClose = 0 To 1
							goProcess.DoEvents(False)

							Select Case nPriceUnit
								Case enuPriceUnit.ATR
									sPriceUnit = "ATR"
								Case enuPriceUnit.RO
									sPriceUnit = "Percent"
								Case enuPriceUnit.Points
									sPriceUnit = "Points"
								Case Else
									sPriceUnit = ""
							End Select
							Select Case nClose
								Case 0
									sSig = "Close"
								Case Else
									sSig = "High\Low"
							End Select

							goProcess.ProcessMajor = TL("Testing: %1 (%2, %3, %4, %5, %6); " & "Anti-Cheat 2", sProgID, nCurCompression, nCompression, 500, sPriceUnit, sSig)
							oStop.Unit = nPriceUnit
							oStop.UseClosePrice = CBool(nClose)

							' Purposes
							'---------------------------------------------------------------------
							' The future/anything beyond the bar should be TOTALLY ignored
							' That way, if you create a large set of data with a given signal on
							' bar 300, and some indicator in the past fired a different signal on 
							' bar 300, it will not change this signal because the information in
							' the future is ignored
							'---------------------------------------------------------------------

							oDP = New CDP
							' Create data set
							oTesting.CreateDataSet(nCompression, oDP, 500, enuPeriodicity.Daily, 1, True)

							' Figure out the support/resistance level given certain data in the past
							typExit2.nExitBar = oDP.NumRec - 1
							' Both exits start with the last record as the exit bar. anLenBack has
							' NumRec + 1 elements and is all zero for the first calculation.
							typExit1.nExitBar = oDP.NumRec - 1

							Dim anLenBack(oDP.NumRec) As Short

							oStop.CalculateExit(True, oDP, goIndiLib, nCurCompression, oDP.ArrClose(nCurCompression), False, anLenBack, anLenBack, typExit2)

							' Modify all the data AFTER the original information and recalculate
							For nIndex = typExit2.nExitBar + 1 To oDP.NumRec - 1
								' Only records after the exit just found are changed: volume rises
								' by 1500, high, low and close move by up to ±0.1, and the
								' look-backs become random. If the first exit landed on the last
								' record, nothing changes at all.
								nVolume = oDP.ArrVolume(nIndex) + 1500
								nPriceHi = oDP.ArrHigh(nIndex) + 0.2 * (Rnd() - 0.5)
								nPriceLo = oDP.ArrLow(nIndex) - 0.2 * (Rnd() - 0.5)
								nPriceClose = oDP.ArrClose(nIndex) + 0.2 * (Rnd() - 0.5)

								anLenBack(nIndex) = CShort(Rnd() * 100)
								oDP.SetPrice(nIndex, oDP.ArrOpen(nIndex), nPriceHi, nPriceLo, nPriceClose, _
									  nVolume, oDP.ArrOpenInt(nIndex))

							Next

							oStop.CalculateExit(True, oDP, goIndiLib, nCurCompression, oDP.ArrClose(nCurCompression), False, anLenBack, anLenBack, typExit1)

							' The second calculation must give the same exit record and the same
							' loss and profit levels; only the first difference found is reported.
							If typExit2.nExitBar <> typExit1.nExitBar Then
								bErr = True
								If bErrorOnFailure = True Then
									Err.Raise(-1, "CTesting.TestStopAntiCheat2", oGraph.Name & " has changed EXIT RECORD (Bar) when changing future data on bar: " & CInt(nCurCompression))
								Else
									sMsg = TL("Stop: %1; ", sProgID)
									sMsg += TL("Error: A stop has changed EXIT RECORD (Bar) when changing future data on bar: %1", nCurCompression)
								End If
							ElseIf typExit2.fCurrentLossLevel <> typExit1.fCurrentLossLevel Then
								bErr = True
								If bErrorOnFailure = True Then
									Err.Raise(-1, "CTesting.TestStopAntiCheat2", oGraph.Name & " has changed EXIT LEVEL (Price) when changing future data on bar: " & CInt(nCurCompression))
								Else
									sMsg = TL("Stop: %1; ", sProgID)
									sMsg += TL("Error: A stop has changed EXIT LEVEL (Price) when changing future data on bar: %1", nCurCompression)
								End If
							ElseIf typExit2.fCurrentProfitLevel <> typExit1.fCurrentProfitLevel Then
								bErr = True
								If bErrorOnFailure = True Then
									Err.Raise(-1, "CTesting.TestStopAntiCheat2", oGraph.Name & " has changed EXIT LEVEL (Price) when changing future data on bar: " & CInt(nCurCompression))
								Else
									sMsg = TL("Stop: %1; ", sProgID)
									sMsg += TL("Error: A stop has changed EXIT LEVEL (Price) when changing future data on bar: %1", nCurCompression)
								End If
							End If

							If Len(sMsg) > 0 Then
								Log(sMsg)
								sMsg = ""
							End If

							typExit2 = Nothing
							typExit1 = Nothing
						Next
					Next
				Next
			Next

			oGraph.Dispose()
			If bErr = True Then lNumFailed += 1
			goProcess.ProcessMajor = ""

		Catch excep As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
			LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
			  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallStack, False)
		End Try
	End Sub
#End Region ' TestStopAntiCheat2


#Region " TestCalculateParams "
	Private Sub TestCalculateParams(sProgID As String, oTradePeriodPC As INSTradePeriodPC, bShortRun As Boolean, bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)
		Const sPROCEDURE As String = "CTesting.TestCalcultionParams()"

		Dim bErr As Boolean
		Dim bLong As Boolean
		Const bWrite As Boolean = True
		Const bRead As Boolean = False
		Dim nParInput As Single
		Dim nParOutput As Single
		Dim nParCalc As Single
		Dim nNumRec As Integer
		Dim nCurRec As Integer
		Dim nCompression As Integer
		Dim nLongShort As Integer
		Dim nClose As Integer
		Dim i As Integer
		Dim nPos As Integer
		Dim nEntryRec As Integer
		Dim nUnit As enuPriceUnit
		Dim anDataSet() As Integer
		Dim aiNULLINDEX() As Integer
		Dim adp() As COTDPBase
		Dim oDP As IOTDP
		Dim oGraph As INSPlottable
		Dim oStop As CStopBase
		Dim sMsg As String
		Dim typExit As INSStops.TypeExitInfo
		Dim sUnit As String
		Dim sClose As String

		' IMPORTANT!! In the future we may ADD more optional parameters to a stop
		' which would cause this function to fail (a duplicate copy would exist)
		Dim nCalculateParam As Integer

		sMsg = ""
		sUnit = ""

		' Create general stop object -- and use the GOOD stop object to make it easier
		' to get to the BAD stop object (non-public, non-automation object)
		lNumTests += 1


		oStop = CType(CVotingEngineLib.CreatePlottableObject(sProgID), CStopBase)
		oGraph = oStop

		' Only parameters that the stop reports as adjustable are tested, and each of them is
		' asserted to be a Values parameter.
		For nCalculateParam = 0 To oGraph.NumParameters - 1
			If oStop.ParamAdjustable(nCalculateParam) Then
				Debug.Assert(oGraph.ParameterType(nCalculateParam) = enuParamType.Values)
				oDP = New CDP

				' Set the optimized value before we start this test
				nParInput = oGraph.ParameterValue(nCalculateParam)
				If Not oDP Is Nothing Then

					' Entries run from record 499 down to 0, and the data set is rebuilt with
					' nCurRec + 1 records each time. Only the first pass (499) fills synthetic
					' prices; later passes reuse the arrays already in the data object.
					For nCompression = 0 To 1
						bLong = False

						' For EACH new stop, test 
						For nCurRec = 499 To 0 Step -1

							' Create HLC of the bar the stop will exit.
							' This bar will be MODIFIED so it does not stop out at the original
							' stop exit point, but stops out 0.2 below it.
							CreateStopsData(nCompression, oDP, oTradePeriodPC, nCurRec + 1, enuPeriodicity.Daily, 1, (nCurRec = 499))

							goProcess.ProcessMajor = TL("Testing: %1 (%2); CalculateParams", sProgID, nCurRec)

							' Test for both STOP LONG/STOP SHORT
							For nLongShort = 0 To 1
								For nUnit = enuPriceUnit.ATR To enuPriceUnit.Points
									For nClose = 0 To 1
										goProcess.DoEvents(False)
										nPos = 0
										nNumRec = 0
										nEntryRec = nCurRec
										i = nEntryRec

										' Set up the many custom settings coming up starting here..
										Select Case nUnit
											Case enuPriceUnit.ATR
												sUnit = "ATR"
											Case enuPriceUnit.RO
												sUnit = "Percent"
											Case enuPriceUnit.Points
												sUnit = "Points"
										End Select
										Select Case nClose
											Case 0
												sClose = "High/Low"
											Case 1
												sClose = "Close"
										End Select

										oStop.Unit = nUnit
										oStop.UseClosePrice = CBool(nClose)

										' Computes the exit with the current parameter and takes
										' as target the found loss (or profit) level plus 0.1,
										' rounded to the tick size. CalculateParam is asked for
										' the parameter that produces that level, with i passed
										' in. The exit is then recalculated with i as the preset
										' exit bar.
										typExit.nExitBar = nEntryRec
										oStop.CalculateExit(CBool(nLongShort), CType(oDP, CNSDPBase), goIndiLib, nEntryRec, oDP.ArrClose(nEntryRec), False, Nothing, Nothing, typExit)
										nParCalc = oGraph.ParameterValue(nCalculateParam)

										If typExit.fCurrentLossLevel > 0 Then
											nParOutput = AlbeTix.CStopBase.RoundLevel((typExit.fCurrentLossLevel + 0.1), oDP.TickSize)
										Else
											nParOutput = AlbeTix.CStopBase.RoundLevel((typExit.fCurrentProfitLevel + 0.1), oDP.TickSize)
										End If

										oStop.CalculateParam(oDP.ArrClose(nEntryRec), nParOutput, CType(oDP, CNSDPBase), goIndiLib, nEntryRec, i, CBool(nLongShort))

										typExit.nExitBar = i
										oStop.CalculateExit(CBool(nLongShort), CType(oDP, CNSDPBase), goIndiLib, nEntryRec, _
										  oDP.ArrClose(nEntryRec), False, Nothing, Nothing, typExit)

										' With a positive target, a stop that gives no level at
										' all must not have changed the parameter. A level more
										' than 0.02 from the target (after rounding to 2
										' decimals), together with a changed parameter, is an
										' error: a target of 56.35 with a loss level of 56.40
										' differs by 0.05. bLong records that a positive target
										' was seen.
										If nParOutput > 0 Then
											If typExit.fCurrentLossLevel = 0 And typExit.fCurrentProfitLevel = 0 Then
												If nParCalc <> oGraph.ParameterValue(nCalculateParam) Then bErr = True  ' Should never change CURRENT/NORMAL STOP SPEED
											End If
											If (System.Math.Round(System.Math.Abs(nParOutput - typExit.fCurrentLossLevel), 2) > 0.02 And typExit.fCurrentLossLevel > 0 Or _
											 System.Math.Round(System.Math.Abs(nParOutput - typExit.fCurrentProfitLevel), 2) > 0.02 And typExit.fCurrentProfitLevel > 0) And _
											  nParCalc <> oGraph.ParameterValue(nCalculateParam) Then
												bErr = True
											End If
											bLong = True
										End If

										' bLong is reset only once per data set, so reaching
										' record 0 without ever seeing a positive target is an
										' error.
										If nCurRec = 0 And bLong = False Then
											bErr = True
										End If
									Next
								Next
							Next

						Next

						' The original parameter value is restored after each data set, so the
						' next data set starts from the same input.
						oGraph.ParameterValue(nCalculateParam) = nParInput
					Next
				End If
			End If
		Next


		' All errors in this test add one failure and one log line, no matter how many settings
		' failed.
		oGraph.Dispose()
		' ----------------------------------------------------------

		If bErr Then
			' ONLY LOG ONE ERROR PER CRITERIA -- NOT EACH INDIVIDUAL ERROR
			sMsg = TL("Stop: %1; ", sProgID)
			sMsg += TL("Error: Parameter Calculation failed")
			Log(sMsg)
			sMsg = ""
			lNumFailed += 1
		End If
		goProcess.ProcessMajor = "" ' Reset process status

	End Sub
#End Region

#Region " CreateStopsData "
	''' <summary>
	''' Creates a test data set for stops
	''' </summary>
	''' <param name="nIndex">Enhances randomization for two data sets
	''' which occur closely together (if random numbers are tested)</param>
	''' <param name="lNumRec">Length of the data set</param>
	''' <remarks></remarks>
	Private Sub CreateStopsData(nIndex As Integer, oDP As IOTDP, oTradePeriodPC As INSTradePeriodPC, lNumRec As Integer, nPeriodicity As enuPeriodicity, nCompression As Short, bInitial As Boolean)
		Dim nAtrMultiplier As Single
		Dim nAtr As Single
		Dim nOffset As Single
		Dim nVolume As Single

		' These local arrays are replaced either by the data object's own arrays or by the values
		' filled in below, before being written back with SetPriceArr.
		Dim anVolume(lNumRec - 1) As Single
		Dim anClose(lNumRec - 1) As Single
		Dim anOpen(lNumRec - 1) As Single
		Dim anHigh(lNumRec - 1) As Single
		Dim anLow(lNumRec - 1) As Single
		Dim anOpenInt(lNumRec - 1) As Single
		Dim adtDate(lNumRec - 1) As Date

		oDP.Initialize("TestSymbol", "US", "NYSE", enuSymbolType.symtyStock, 0, nPeriodicity, nCompression, oTradePeriodPC, Nothing, Nothing, Nothing)
		oDP.SetNumRec(lNumRec)

		' Open interest and dates are taken from the data object and written back as they are.
		anOpenInt = oDP.ArrOpenInt()

		' Initialize price
		adtDate = oDP.ArrDate

		If bInitial Then
			Dim i As Integer

			' nIndex only shifts the price offset (56.2 for 0, 55.8 otherwise), so the two data
			' sets differ.
			If nIndex = 0 Then
				nOffset = 56.2
			Else
				nOffset = 55.8
			End If
			nVolume = 25000

			' Fills a 9-bar repeating pattern: m = (i + 1) Mod 9 runs 1..8, 0, and the sign
			' alternates with i. For i = 0 (m = 1, sign -1) at offset 56.2 this gives open 56.05,
			' high 56.4, low 55.95, close 56.35 and volume 24999.
			For i = 0 To lNumRec - 1
				nAtrMultiplier = IIf((i Mod 2) = 0, -1, 1)
				anOpen(i) = nOffset + ((i + 1) Mod 9) * nAtrMultiplier * 0.15
				anHigh(i) = nOffset + ((i + 1) Mod 9) * 0.2
				anLow(i) = nOffset - ((i + 1) Mod 9) * 0.25
				anClose(i) = nOffset - ((i + 1) Mod 9) * nAtrMultiplier * 0.15
				anVolume(i) = nVolume + ((i + 1) Mod 9) * nAtrMultiplier

				' Dates and TBO values start at the trade-period manager's base offset, one step
				' per record.
				oDP.SetDate(i, oDP.TradePeriodPC.ConvertTBOToDate(goTradePeriodMgr.BASETBOOFFSET + i))
				oDP.TBO(i) = goTradePeriodMgr.BASETBOOFFSET + i
			Next
		Else
			' Later calls reuse the arrays the data object holds after SetNumRec and write them
			' back through SetPriceArr unchanged.
			anOpen = oDP.ArrOpen

			anHigh = oDP.ArrHigh
			anLow = oDP.ArrLow
			anClose = oDP.ArrClose
			anVolume = oDP.ArrVolume

		End If

		oDP.SetPriceArr(lNumRec, anOpen, anHigh, anLow, anClose, anVolume, adtDate, anOpenInt)
	End Sub
#End Region

#Region " ResizeDPArrays "

	Private Sub ResizeDPArrays(oDP As IOTDP, nAmount As Integer)
		Dim anOpen() As Single = oDP.ArrOpen()

		Dim anClose() As Single = oDP.ArrClose
		Dim anHigh() As Single = oDP.ArrHigh
		Dim anLow() As Single = oDP.ArrLow
		Dim anVolume() As Single = oDP.ArrVolume
		Dim adtDate() As Date = oDP.ArrDate

		' ReDim Preserve to 0 To NumRec + nAmount creates NumRec + nAmount + 1 elements, while the
		' record count becomes NumRec + nAmount. For 500 records and 4 extra, the arrays have 505
		' elements holding 504 records. Existing values are kept, and new elements are zero.
		ReDim Preserve anOpen(0 To oDP.NumRec + nAmount)
		ReDim Preserve anClose(0 To oDP.NumRec + nAmount)
		ReDim Preserve anHigh(0 To oDP.NumRec + nAmount)
		ReDim Preserve anLow(0 To oDP.NumRec + nAmount)
		ReDim Preserve anVolume(0 To oDP.NumRec + nAmount)
		ReDim Preserve adtDate(0 To oDP.NumRec + nAmount)
		oDP.SetPriceArr(oDP.NumRec + nAmount, anOpen, anHigh, anLow, anClose, anVolume, adtDate, oDP.ArrOpenInt)
	End Sub
#End Region

#Region " CheckForErrors "
	Public Sub CheckForErrors(sTest As String, ByRef lNumFailed As Integer, ByRef sResults As String)
		Const sPROCEDURE As String = "CTesting.CheckForErrors()"
		Dim sNativeCallStack As String = String.Empty

		Try

			' Builds the result line from the current Err state and the failure count. A Runtime
			' Error line appears when Err.Number is set, a Failed line with the count when
			' lNumFailed is non-zero, and Passed only when both are zero. lNumFailed is the
			' caller's running total, so after one failure every later call reports Failed. Err is
			' cleared at the end.
			If Err.Number Then
				sResults = sResults & "Runtime Error: " & sTest & " Error #: " & CStr(Err.Number) & _
					" Description: " & Err.Description & vbNewLine
			End If
			If lNumFailed Then
				sResults = sResults & "Failed: " & sTest & " " & lNumFailed & vbNewLine
			End If
			If Err.Number = 0 And lNumFailed = 0 Then
				sResults = sResults & "Passed: " & sTest & vbNewLine
			End If

			Err.Clear()

		Catch excep As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeCallStack)
			LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
			  "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallStack, False)
		End Try
	End Sub
#End Region

#End Region ' TESTING

End Class
