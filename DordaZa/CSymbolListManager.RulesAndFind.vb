' These methods edit a symbol list's criteria rules and static symbols, search the manager's
' Folders and their nested lists, generate unused list and folder names, and fetch a fundamental
' field's data points. The editing methods change the list's collections in memory and then call
' UpdateOmniScript. DeleteRule, AddStaticSymbol and DeleteStaticSymbol undo their change when that
' call returns False, while the two move methods leave the new order in place. Each method catches
' only exceptions that FilterNativeException accepts and logs them with the native details it
' fills into sNative_Error. Execution then falls off the end, so the function returns its type's
' default (False, Nothing or an empty string).
Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports System.Collections.Generic
Imports System.Environment
Imports System.Data.OleDb
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports ICSharpCode
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core

Imports OmniTrader.MainCode
Imports OmniTrader.VB.Controls
Imports OTEditor2008
Imports OTUtility2008
Imports AlbeTix
Imports OTIndicators2008
Imports OmniTrader.DrawingTools.OTPatterns
Imports System.Xml.XPath
Imports System.Xml.Serialization

Partial Public Class CSymbolListManager
#Region "Symbol List Rule Methods"
#Region "DeleteRule, MoveRuleUp, MoveRuleDown methods"
   ''' <summary>
   ''' Removes the rule at nIndex, then runs CreateOmniScript and UpdateOmniScript. It returns True
   ''' only when the update succeeds; otherwise it puts the rule back and returns False.
   ''' </summary>
   Public Function DeleteRule(ByVal oSymbolList As CSymbolList, ByVal nIndex As Integer) As Boolean
      Dim sNative_Error As String = String.Empty
      Try
         ' Only the upper bound is checked, so an index at or past the end does nothing. With
         ' three rules, nIndex 3 returns False and leaves the list unchanged.
         If (oSymbolList.CriteriaRules.Count > nIndex) Then
            ' The rule is held before removal so it can be re-inserted if the script update fails.
            Dim oRule As CCriteriaRule = oSymbolList.CriteriaRules(nIndex)
            oSymbolList.CriteriaRules.RemoveAt(nIndex)
            CreateOmniScript(oSymbolList, True)
            If UpdateOmniScript(oSymbolList) Then
               Return True
            Else
               ' Re-inserting at the same index restores the original rule order exactly, not just
               ' the set of rules.
               oSymbolList.CriteriaRules.Insert(nIndex, oRule)
            End If
         End If
         Return False
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNative_Error)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Error, False)
      End Try
   End Function

   ''' <summary>
   ''' Swaps the rule at nIndex with the one before it by removing it and inserting it one slot
   ''' earlier. The result is whatever UpdateOmniScript returns, and the new order is kept even when
   ''' that is False.
   ''' </summary>
   Public Function MoveRuleUp(ByVal oSymbolList As CSymbolList, ByVal nIndex As Integer) As Boolean
      Dim sNative_Error As String = String.Empty
      Try
         ' Index 0 is already first, and an index at or past Count has no rule, so both return
         ' False without touching the list.
         If (nIndex <> 0) AndAlso (oSymbolList.CriteriaRules.Count > nIndex) Then
            Dim oRule As CCriteriaRule = oSymbolList.CriteriaRules(nIndex)
            oSymbolList.CriteriaRules.RemoveAt(nIndex)
            ' Trace with rules A,B,C and nIndex 2: removing C leaves A,B, and inserting at 1 gives
            ' A,C,B.
            oSymbolList.CriteriaRules.Insert(nIndex - 1, oRule)
            Return UpdateOmniScript(oSymbolList)
         End If
         Return False
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNative_Error)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Error, False)
      End Try
   End Function
   ''' <summary>
   ''' Mirror of MoveRuleUp: moves the rule at nIndex one slot later and returns the
   ''' UpdateOmniScript result without undoing the move on failure.
   ''' </summary>
   Public Function MoveRuleDown(ByVal oSymbolList As CSymbolList, ByVal nIndex As Integer) As Boolean
      Dim sNative_Error As String = String.Empty
      Try
         ' The last rule cannot move down; for example, with three rules nIndex 2 is rejected, as
         ' is any index of 3 or more.
         If (nIndex <> oSymbolList.CriteriaRules.Count - 1) AndAlso (oSymbolList.CriteriaRules.Count > nIndex) Then
            Dim oRule As CCriteriaRule = oSymbolList.CriteriaRules(nIndex)
            oSymbolList.CriteriaRules.RemoveAt(nIndex)
            ' Trace with A,B,C and nIndex 0: removing A leaves B,C, and inserting at 1 gives
            ' B,A,C.
            oSymbolList.CriteriaRules.Insert(nIndex + 1, oRule)
            Return UpdateOmniScript(oSymbolList)
         End If
         Return False
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNative_Error)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Error, False)
      End Try
   End Function
#End Region
#Region "UpdateRule_Text"
   ''' <summary>
   ''' Changes the given rule object in place and returns that same object. No script update happens
   ''' here, so the change is not persisted by this call.
   ''' </summary>
   Public Function UpdateRule_Text(ByVal oCriteriaRule As CCriteriaRule, _
          ByVal enuRuleType As enuCriteriaRuleType, _
        ByVal sRuleText As String) As CCriteriaRule
      Dim sNative_Error As String = String.Empty
      Try
         With oCriteriaRule
            .RuleText = sRuleText
            .CriteriaRuleType = enuRuleType
         End With
         Return oCriteriaRule
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNative_Error)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Error, False)
      End Try
   End Function

   ''' <summary>
   ''' Index-based overload that picks the rule from the list and delegates to the rule-object
   ''' overload above.
   ''' </summary>
   Public Function UpdateRule_Text(ByVal oSymbolList As CSymbolList, _
        ByVal nRuleIndex As Integer, _
        ByVal enuRuleType As enuCriteriaRuleType, _
      ByVal sRuleText As String) As CCriteriaRule
      Dim sNative_Error As String = String.Empty
      Try
         ' An index at or past Count returns Nothing instead of raising, so callers must check the
         ' result.
         If (nRuleIndex < oSymbolList.CriteriaRules.Count) Then
            Return UpdateRule_Text(oSymbolList.CriteriaRules(nRuleIndex), _
            enuRuleType, sRuleText)
         End If
         Return Nothing
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNative_Error)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Error, False)
      End Try
   End Function
#End Region
#Region "UpdateRule_Range methods"
   ''' <summary>
   ''' Index-based overload: looks up the rule and hands all values to the rule-object overload
   ''' below. It returns Nothing when nRuleIndex is not below Count.
   ''' </summary>
   Public Function UpdateRule_Range(ByVal oSymbolList As CSymbolList, _
                                            ByVal nRuleIndex As Integer, _
                                            ByVal enuRuleType As enuCriteriaRuleType, _
                                            ByVal sFieldShortName As String, _
                                            ByVal sFieldDisplayName As String, _
                                            ByVal decLowerValue As Decimal, _
                             ByVal decUpperValue As Decimal) As CCriteriaRule
      Dim sNative_Error As String = String.Empty
      Try
         If (nRuleIndex < oSymbolList.CriteriaRules.Count) Then
            Return UpdateRule_Range(oSymbolList.CriteriaRules(nRuleIndex), enuRuleType, sFieldShortName, sFieldDisplayName, decLowerValue, decUpperValue)
         End If
         Return Nothing
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNative_Error)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Error, False)
      End Try
   End Function
   ''' <summary>
   ''' Stores the field names and rule type on the rule, then, for the three fundamental range
   ''' types, sets the bound values and builds both a SQL filter (SQLText) and a display string
   ''' (RuleText). For any other rule type, only the names and type change, and the old SQLText and
   ''' RuleText are kept.
   ''' </summary>
   Public Function UpdateRule_Range(ByVal oCriteriaRule As CCriteriaRule, _
                                            ByVal enuRuleType As enuCriteriaRuleType, _
                                            ByVal sFieldShortName As String, _
                                            ByVal sFieldDisplayName As String, _
                                            ByVal decLowerValue As Decimal, _
                                            ByVal decUpperValue As Decimal) As CCriteriaRule
      Dim sNative_Error As String = String.Empty
      Try
         With oCriteriaRule
            .FieldShortName = sFieldShortName
            .FieldDisplayName = sFieldDisplayName
            .CriteriaRuleType = enuRuleType

            Select Case enuRuleType
               ' Both bounds are inclusive, and IS NOT NULL drops rows with no value for the
               ' field. For field PE with 5.5 and 20, SQLText is "[PE] >= 5.5 AND [PE] <= 20 AND
               ' [PE] IS NOT NULL".
               Case enuCriteriaRuleType.enuFundamentalRangeBoth
                  .LowerValue = decLowerValue
                  .UpperValue = decUpperValue
                  ' Invariant culture keeps a period as the decimal separator in the SQL
                  ' regardless of the user's locale, so 5.5 never becomes "5,5" in the query.
                  .SQLText = String.Format("[{0}] >= {1} AND [{0}] <= {2} AND [{0}] IS NOT NULL", sFieldShortName, decLowerValue.ToString(System.Globalization.CultureInfo.InvariantCulture), decUpperValue.ToString(System.Globalization.CultureInfo.InvariantCulture))
                  ' The display text uses the current culture's number format, unlike the SQL.
                  ' With percentages it reads "<display name> 5.5% To 20%", otherwise "<display
                  ' name> 5.5 To 20".
                  If .IsUsingPercentage Then
                     .RuleText = String.Format("{0} {1}% To {2}%", sFieldDisplayName, decLowerValue.ToString, decUpperValue.ToString)
                  Else
                     .RuleText = sFieldDisplayName & " " & decLowerValue.ToString & " To " & decUpperValue.ToString
                  End If
               ' Only LowerValue is written here; any UpperValue left from an earlier rule type
               ' stays on the object but is not used in the SQL.
               Case enuCriteriaRuleType.enuFundamentalRangeLowerOnly
                  .LowerValue = decLowerValue
                  .SQLText = String.Format("[{0}] >= {1} AND [{0}] IS NOT NULL", sFieldShortName, decLowerValue.ToString(System.Globalization.CultureInfo.InvariantCulture))
                  If .IsUsingPercentage Then
                     .RuleText = String.Format("{0} >= {1}%", sFieldDisplayName, decLowerValue.ToString)
                  Else
                     .RuleText = sFieldDisplayName & " >= " & decLowerValue.ToString
                  End If
               ' Only UpperValue is written; the previous LowerValue stays on the object but does
               ' not appear in SQLText.
               Case enuCriteriaRuleType.enuFundamentalRangeUpperOnly
                  .UpperValue = decUpperValue
                  .SQLText = String.Format("[{0}] <= {1} AND [{0}] IS NOT NULL", sFieldShortName, decUpperValue.ToString(System.Globalization.CultureInfo.InvariantCulture))
                  If .IsUsingPercentage Then
                     .RuleText = String.Format("{0} <= {1}%", sFieldDisplayName, decUpperValue.ToString)
                  Else
                     .RuleText = sFieldDisplayName & " <= " & decUpperValue.ToString
                  End If
            End Select
         End With
         Return oCriteriaRule
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNative_Error)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Error, False)
      End Try
   End Function
#End Region
#End Region
#Region "Symbol List Static Symbols Methods"
   ''' <summary>
   ''' Adds each symbol, using the symbol string as both the stored item and its key, and then asks
   ''' UpdateOmniScript to apply the new set.
   ''' </summary>
   Public Function AddStaticSymbol(ByVal oSymbolList As CSymbolList, ByVal sStaticSymbols() As String) As Boolean
      Dim sNative_Error As String = String.Empty
      Try
         Dim sStaticSymbol As String
         For Each sStaticSymbol In sStaticSymbols
            oSymbolList.StaticSymbols.Add(sStaticSymbol, sStaticSymbol)
         Next

         If UpdateOmniScript(oSymbolList) Then
            Return True
         Else
            ' On a failed update, every symbol just added is removed again, so the list ends as it
            ' started.
            For Each sStaticSymbol In sStaticSymbols
               oSymbolList.StaticSymbols.Remove(sStaticSymbol)
            Next
         End If
         Return False
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNative_Error)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Error, False)
      End Try
   End Function

   ''' <summary>
   ''' Reverse of AddStaticSymbol: removes the symbols, updates the script, and re-adds them all if
   ''' the update returns False.
   ''' </summary>
   Public Function DeleteStaticSymbol(ByVal oSymbolList As CSymbolList, ByVal sStaticSymbols() As String) As Boolean
      Dim sNative_Error As String = String.Empty
      Try
         Dim sStaticSymbol As String
         For Each sStaticSymbol In sStaticSymbols
            oSymbolList.StaticSymbols.Remove(sStaticSymbol)
         Next

         If UpdateOmniScript(oSymbolList) Then
            Return True
         Else
            For Each sStaticSymbol In sStaticSymbols
               oSymbolList.StaticSymbols.Add(sStaticSymbol, sStaticSymbol)
            Next
         End If
         Return False
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNative_Error)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Error, False)
      End Try
   End Function
#End Region
#Region "Find Methods"
#Region "Find Symbol List Folder methods"
   ''' <summary>
   ''' Linear scan of the top-level folders that returns the first folder whose FolderID equals
   ''' sFolderID, or Nothing if none does.
   ''' </summary>
   Public Function FindFolderByID(ByVal sFolderID As String) As CSymbolListFolder
      Dim sNative_Error As String = String.Empty
      Try
         For Each oFolder As CSymbolListFolder In Folders
            If oFolder.FolderID = sFolderID Then
               Return oFolder
            End If
         Next
         Return Nothing
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNative_Error)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Error, False)
      End Try
   End Function

   ''' <summary>
   ''' Same first-match scan as FindFolderByID, keyed on FolderName with the = operator.
   ''' </summary>
   Public Function FindFolderByName(ByVal sFolderName As String) As CSymbolListFolder
      Dim sNative_Error As String = String.Empty
      Try
         For Each oFolder As CSymbolListFolder In Folders
            If oFolder.FolderName = sFolderName Then
               Return oFolder
            End If
         Next
         Return Nothing
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNative_Error)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Error, False)
      End Try
   End Function

#End Region
#Region "Find Symbol List methods"
   ''' <summary>
   ''' Searches every folder's lists depth first. Each list is tested before its own children
   ''' (through the list's FindListByID), and a whole subtree is searched before the next sibling,
   ''' so the first match in that order wins.
   ''' </summary>
   Public Function FindListByID(ByVal sListID As String) As CSymbolList
      Dim sNative_Error As String = String.Empty
      Try
         Dim oChildList As CSymbolList
         ' A Nothing ID returns at once, before IsMGSymbol or Substring can be handed Nothing.
         If sListID Is Nothing Then
            Return Nothing
         End If
         ' When IsMGSymbol accepts the ID, its first two characters are dropped and only the rest
         ' is compared with ListID.
         If IsMGSymbol(sListID) Then
            sListID = sListID.Substring(2)
         End If
         For Each oFolder As CSymbolListFolder In Folders
            For Each oList As CSymbolList In oFolder.Lists
               If oList.ListID = sListID Then
                  Return oList
               End If
               oChildList = oList.FindListByID(sListID)
               If Not oChildList Is Nothing Then
                  Return oChildList
               End If
            Next
         Next
         Return Nothing
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNative_Error)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Error, False)
      End Try
   End Function

   ''' <summary>
   ''' Same depth-first walk as FindListByID, but a list matches only when both its ID and its name
   ''' equal the arguments. No prefix stripping or Nothing check is done here.
   ''' </summary>
   Public Function FindListByIDForImport(ByVal sListID As String, ByVal sListName As String) As CSymbolList
      Dim sNative_Error As String = String.Empty
      Try
         Dim oChildList As CSymbolList
         For Each oFolder As CSymbolListFolder In Folders
            For Each oList As CSymbolList In oFolder.Lists
               If oList.ListID = sListID And oList.ListName = sListName Then
                  Return oList
               End If
               oChildList = oList.FindListByIDForImport(sListID, sListName)
               If Not oChildList Is Nothing Then
                  Return oChildList
               End If
            Next
         Next
         Return Nothing
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNative_Error)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Error, False)
      End Try
   End Function

   ''' <summary>
   ''' Depth-first search by ListName alone; the first list in folder and tree order with that name
   ''' is returned, even if other lists share the name.
   ''' </summary>
   Public Function FindListByName(ByVal sListName As String) As CSymbolList
      Dim sNative_Error As String = String.Empty
      Try
         Dim oChildList As CSymbolList
         For Each oFolder As CSymbolListFolder In Folders
            For Each oList As CSymbolList In oFolder.Lists
               If oList.ListName = sListName Then
                  Return oList
               End If
               oChildList = oList.FindListByName(sListName)
               If Not oChildList Is Nothing Then
                  Return oChildList
               End If
            Next
         Next
         Return Nothing
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNative_Error)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Error, False)
      End Try
   End Function
#End Region
#End Region
#Region "Symbol List or Folder Management methods"
#Region "FindNewXXXXName methods"
   ''' <summary>
   ''' Returns the first candidate name that ListNameExists reports as unused. In the plain case,
   ''' the counter starts at 2: if "Scan" is taken, the next tries are "Scan (2)", "Scan (3)" and so
   ''' on.
   ''' </summary>
   Public Function FindNewListName(ByVal sDefaultName As String, ByVal bForCopy As Boolean) As String
      Dim sNative_Error As String = String.Empty
      Try
         Dim lInc As Integer = 1
         Dim sActualName As String
         Dim sFormat As String
         Dim bFoundMatch As Boolean

         sActualName = sDefaultName
         bFoundMatch = False
         ' In both formats {0} is the original default name and {1} the counter.
         sFormat = IIf(bForCopy, "Copy ({1}) of {0}", "{0} ({1})")
         ' Copies first try "Copy of Scan". If that is taken, the loop below goes straight to
         ' "Copy (2) of Scan", then "Copy (3) of Scan".
         If bForCopy Then
            sActualName = String.Format("Copy of {0}", sActualName)
            If Not ListNameExists(sActualName) Then
               Return sActualName
            End If
         End If
         Do While ListNameExists(sActualName)
            lInc = lInc + 1
            sActualName = String.Format(sFormat, sDefaultName, lInc)
         Loop
         Return sActualName
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNative_Error)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Error, False)
      End Try
   End Function

   ''' <summary>
   ''' A name counts as taken only when some list matches it and also has the file name derived from
   ''' it by CSymbolList.ListFileName, both compared ignoring case.
   ''' </summary>
   Public Function ListNameExists(ByVal sListName As String) As Boolean
      Dim sNative_Error As String = String.Empty
      Try
         Dim oFolder As CSymbolListFolder
         Dim oList As CSymbolList
         Dim sListFileName As String

         sListFileName = CSymbolList.ListFileName(sListName)

         ' Only the lists held directly by each folder are checked here, while the Find methods
         ' above also descend into child lists.
         For Each oFolder In Folders
            For Each oList In oFolder.Lists
               If String.Compare(oList.ListName, sListName, True) = 0 AndAlso _
                      String.Compare(oList.ListFileName, sListFileName, True) = 0 Then
                  Return True
               End If
            Next
         Next
         Return False
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNative_Error)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Error, False)
      End Try
   End Function

   ''' <summary>
   ''' Unlike list names, folder numbering starts at 1: if "New Folder" exists, the next tries are
   ''' "New Folder (1)", "New Folder (2)" and so on.
   ''' </summary>
   Public Function FindNewFolderName(ByVal sDefaultFolderName As String) As String
      Dim sNative_Error As String = String.Empty
      Try
         Dim lInc As Integer = 0
         Dim sActualName As String

         ' A name that is empty or only spaces is replaced by "New Folder", so a folder never gets
         ' a blank name from here.
         If sDefaultFolderName.Trim.Length = 0 Then
            sDefaultFolderName = "New Folder"
         End If
         sActualName = sDefaultFolderName
         Do While FolderNameExists(sActualName)
            lInc = lInc + 1
            sActualName = String.Format("{0} ({1})", sDefaultFolderName, lInc)
         Loop
         Return sActualName
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNative_Error)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Error, False)
      End Try
   End Function
   ''' <summary>
   ''' Checks only top-level folder names with the = operator, in contrast to the explicit
   ''' case-insensitive compare in ListNameExists.
   ''' </summary>
   Public Function FolderNameExists(ByVal sFolderName As String) As Boolean
      Dim sNative_Error As String = String.Empty
      Try
         For Each oFolder As CSymbolListFolder In Folders
            If oFolder.FolderName = sFolderName Then
               Return True
            End If
         Next
         Return False
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNative_Error)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Error, False)
      End Try
   End Function
#End Region
#Region "GetFieldDataPoints"
   ''' <summary>
   ''' Fills odFields from modDataGlobal.goFundamentalScans.GetFields and returns True after handing
   ''' back the point values of the first field whose abbreviation matches. If nothing matches,
   ''' adDataPoints is left as the caller passed it and the result is False.
   ''' </summary>
   Public Function GetFieldDataPoints(ByRef adDataPoints() As Double, ByVal sFieldShortName As String) As Boolean
      Dim sNative_Error As String = String.Empty
      Dim odFields() As TypeOmniField = Nothing
      Try
         modDataGlobal.goFundamentalScans.GetFields(odFields)
         Dim odField As TypeOmniField
         For Each odField In odFields
            ' String.Compare without the ignoreCase flag is case sensitive, so the short name must
            ' match the abbreviation's casing exactly.
            If String.Compare(odField.sAbbreviation, sFieldShortName) = 0 Then
               adDataPoints = odField.adPointValues
               Return True
            End If
         Next
         Return False
      Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNative_Error)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Error, False)
      End Try
   End Function
#End Region
#End Region
End Class
