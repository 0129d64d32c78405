Option Compare Text
Option Explicit On 
Imports System.IO
Imports VB = Microsoft.VisualBasic
Imports CParserUtils = OTVBA2008.CParserUtils
Imports AlbeTix
Imports OTLanguage2008


Partial Friend Class CLangParser

#Region "EnupLocalTables"
    Private Enum EnumLocalTables

        InitTable
        MainCode
        ReturnCode
        LargeFn
        LoopHeader
        Footage
        InnerLoop
        LoopBody

    End Enum
#End Region

#Region "Init common directives"

#End Region

#Region "Declare common directives used by the member functions"


#End Region
#Region ""

#Region "Init local tables"

    '--------------------------------------------
    '   all the tables can be grouped as 7 types:
    '   1. init code 
    '   3. main code - before return
    '       2. 3. are assumed not to have sequence dependencies
    '   4. "return" code (does not really have to include return focuses) 
    '       as return focuses are not tablized or compiled.
    '   5. large functions appended after return code of only large function calls
    '   6. loop related code includes 3 parts
    '   7. footage
    '   8. Each loop body, can be as many as possible, if there are more than one 
    '      "standing alone" loop structures.
    '   Among 7 tables, 1 -- 4 are grouped together as the entire table, 
    '------------------------------------
    '                   Table               Deal with
    '   ----------------------------------------------------------------------
    '   1.  Init code table                 Simple Calculation with no funcs
    '                                       All new lines
    '
    '   2.  Large FunctionTable             Create a table from highest levels 
    '                                       of calc dependency. Add at end
    '                                       above return table.
    '                                       According to the targetted comp
    '                                       marks for each Func.
    '                                       1) < 100,   simple calcs
    '                                       SHARES No new lines
    '                                       2) from 100, treat as no-func call.
    '                                       ALL new lines
    '                                       SPLIT lines .
    '   3.  No Dependency Calculation       Similar to init code
    '                                       Maybe similar to init code
    '                                       No new lines
    '                                       SPLIT lines -- maybe 2 separate 
    '                                       lines: for func call, and 
    '                                       followed for the "= = ?" line
    '   4.  Loop:   There are 3 parts of loops, All should be IN order
    '       4.1 LoopHead --  
    '       4.2 FootageTable                    Maybe handling distributely
    '                                           into above table
    '   5.  Loop Body                   Similar to main table, because no
    '                                           more continuity
    '   The above five tables are moved to another class, 
    '   which arranges the order of the table.
    '--------------------------------------------

    '   1. Initializing Table
    '--------------------

    ' 2. main code table
    '--------------------

    ' 3 final return table
    '-------------

    '4.
    '-----------

    '5. footage
    '------------

    '3-1
    '   4.1.2 loop
    '------------------


    '6  loop body
    '--------------


#End Region '3 Init local tables

    Private Sub cleanExpList(ByVal sExp As String, ByVal sLeft As String)
        'check whether sExp exists in the moExpList table.
        'if yes, remove it from the list.
        Dim sExpList As String = moUtils.ReverseBack(sExp).Trim
        Dim anExpList() As String
        Dim i, j As Integer


        sLeft = sLeft.Trim
        ' moExpList holds, per left-hand name, a "|"-separated list of expressions.
        If moExpList.ContainsKey(sLeft) Then
            anExpList = Split(moExpList(sLeft), "|")
            Dim sRE As String
            For i = 0 To anExpList.Length - 1
                sRE = Nothing
                For j = 0 To moExpFunc.Count - 1
                    ' Only the first moExpFunc entry whose value occurs in sExpList is considered.
                    ' The loop stops there whether or not that entry's key is found in the list
                    ' item.
                    If InStr(sExpList, moExpFunc.GetByIndex(j), CompareMethod.Text) > 0 Then
                        ' do the replacement here
                        If InStr(anExpList(i).Replace(" ", ""), moExpFunc.GetKey(j), CompareMethod.Text) > 0 Then
                            sRE = CParserUtils.ReplaceStringWith(anExpList(i).Replace(" ", ""), moExpFunc.GetKey(j), moExpFunc.GetByIndex(j), False)
                            Exit For
                        Else
                            Exit For
                        End If
                    End If
                Next j
                ' A list item that was not rewritten keeps its inner spaces. It is compared
                ' against sExpList with all spaces removed.
                sRE = CStr(IIf(sRE Is Nothing, anExpList(i), sRE)).Trim
                If StrComp(sRE, sExpList.Replace(" ", ""), CompareMethod.Text) = 0 Then
                    ' Only the first matching item is blanked. The doubled separator its removal
                    ' leaves is collapsed below.
                    anExpList(i) = ""
                    Exit For
                End If
            Next i
            ' join all together and put into list.
            sRE = Join(anExpList, "|")
            sRE = CParserUtils.ReplaceString(sRE, "||", "|")
            moExpList.Item(sLeft) = sRE
        End If
    End Sub

#Region "Private Function isANewLoop() As Boolean"
    '********************************************************************************
    '   Description     :
    '   Parameters      :
    '   Returns         :   
    '   Created         :   12/5/2007
    '   Modified        :   3/4/2010    minor
    '********************************************************************************
    Private Function isANewLoop() As Boolean
        ' A missing loop body makes this return False by default.
        If Not msLoopBody Is Nothing Then
            Return True
        End If
    End Function

#End Region

#Region "Private Function IsParameter(ByVal sVar As String) As Boolean"
    Private Function IsParameter(ByVal sVar As String) As Boolean
        ' An empty parameter list gives nLen -1 and an empty array, so every search returns False.
        Dim nLen As Integer = moParaParser.Parameters.Length - 1
        Dim asParameters(nLen) As String
        ' The sort runs on a copy, so the parser's own parameter order is left untouched.
        Array.Copy(moParaParser.Parameters, asParameters, nLen + 1)
        Array.Sort(asParameters, New CaseInsensitiveComparer)

        ' BinarySearch must use the same case-insensitive comparer as the sort, or the result is
        ' undefined.
        If Array.BinarySearch(asParameters, sVar, New CaseInsensitiveComparer) >= 0 Then Return True
        Return False

    End Function
#End Region
#Region "Private Sub AddBarToArgument(ByRef atArgs() As ArgumentsSet, ByVal sOriVar As String, ByVal sLoopVar As String)"
    '********************************************************************************
    '   Description     :   Add the bar argument
    '                           i.e. from sOriVar[..], to 
    '   Parameters      :
    '   Returns         :   
    '   Created         :   3/9/2010
    '********************************************************************************
    Private Sub AddBarToArgument(ByRef atArgs() As ArgumentsSet, ByVal sOriVar As String, ByVal sLoopVar As String, ByVal bArray As Boolean)
        Dim sBarNum As String
        Dim sName As String = moUtils.GetNameOnly(sOriVar)

        ' check bars
        If IsValidIndiFuncName(sName, False) Then Return
        If sOriVar.IndexOf("[") <> -1 Then
            sBarNum = Me.GetBarNum(sOriVar, False, sLoopVar)
            If sBarNum IsNot Nothing Then
                sBarNum = CParserUtils.RemoveOuterParentheses(sBarNum, False)
                sName = moUtils.GetNameOnly(sBarNum)
                ' The argument added is the variable used inside the brackets, not the series
                ' being indexed. It is flagged True as a bar argument.
                If moVarList.ContainsKey(sName) Then
                    moUtils.Add(atArgs, sName, moVarList(sName), sOriVar, True, bArray)
                Else
                    CheckInternalTypes(atArgs, sName, sLoopVar, True, bArray, sOriVar)
                End If
            End If
        End If  '#If IndexOf("[") <> -1 Then
        ' end of checking the bar
    End Sub
#End Region

#Region "Private Sub AddVarToArgument(ByRef atArgs() As ArgumentsSet, ByVal sOriVar As String, ByVal bArray As Boolean, ByVal sLoopVar As String)"
    '********************************************************************************
    '   Description     :   
    '   Parameters      :   
    '                       bArray - Has been updated and if it is an array now it is True.
    '   Returns         :   
    '   Created         :   3/9/2010
    '********************************************************************************
    Private Sub AddVarToArgument(ByRef atArgs() As ArgumentsSet, ByVal sOriVar As String, ByVal bArray As Boolean, ByVal sLoopVar As String)
        Dim sName As String = moUtils.GetNameOnly(sOriVar)
        If IsValidIndiFuncName(sName, False) Then Return ' check whether it is an indicator function name.
        If bArray Then
            If moVarList.ContainsKey(sName) Then
                ' Array arguments take the declared type with "()" appended. For example, Single
                ' becomes Single().
                moUtils.Add(atArgs, sName, moVarList.Item(sName) & "()", sOriVar, False, bArray)
            Else
                CheckInternalTypes(atArgs, sName, sLoopVar, False, bArray, sOriVar)
            End If
        Else
            If moVarList.ContainsKey(sName) Then
                moUtils.Add(atArgs, sName, moVarList(sName), sOriVar, False, bArray)
            Else
                CheckInternalTypes(atArgs, sName, sLoopVar, False, bArray, sOriVar)
            End If
        End If
    End Sub
#End Region

#Region "Private Sub UpdateTableFromCode(ByVal nType As EnumLocalTables, ByVal nOriLine As Integer, ByVal sCode As String)"
    Private Sub UpdateTableFromCode(ByVal nType As EnumLocalTables, ByVal nOriLine As Integer, ByVal sCode As String)
        If sCode Is Nothing Then Return

        Dim nNumOfLines As Integer = moUtils.CountLines(sCode)
        Dim i As Integer
        For i = 0 To nNumOfLines - 1

            UpdateLocalTables(nType, nOriLine)

        Next i
    End Sub
#End Region

#Region "Private Sub ClearLocalTable(ByVal nType As EnumLocalTables)"
    Private Sub ClearLocalTable(ByVal nType As EnumLocalTables)
        Select Case nType
            Case EnumLocalTables.InitTable
                ' The counter and its table are reset together, so new keys restart at 1 without
                ' colliding with old ones.
                mnInitLineNum = 0
                moSortedInitLineTable.Clear()
            Case EnumLocalTables.LargeFn
                mnLargeFnLineNum = 0
                moSortedLargeFnLineTable.Clear()
            Case EnumLocalTables.MainCode
                mnCodeLineNum = 0
                moSortedCodeLineTable.Clear()
            Case EnumLocalTables.ReturnCode
                mnReturnLineNum = 0
                moSortedReturnLineTable.Clear()
            Case EnumLocalTables.Footage
                mnFootageLineNum = 0
                moSortedFootageLineTable.Clear()
            Case EnumLocalTables.LoopHeader
                mnLoopHeadLineNum = 0
                moSortedLoopHeadLineTable.Clear()
            Case EnumLocalTables.InnerLoop
                mnInnerLoopLineNum = 0
                moSortedInnerLoopLineTable.Clear()
            Case EnumLocalTables.LoopBody
                mnLoopBodyLineNum = 0
                ' Treat Loop Body tables separately.
                moSortedLoopBodyLineTable.Clear()
        End Select
    End Sub
#End Region

#Region "Private Sub UpdateLocalTables(ByVal nType As EnumLocalTables, ByVal nOriLine As Integer)"
    Private Sub UpdateLocalTables(ByVal nType As EnumLocalTables, ByVal nOriLine As Integer)
        UpdateLocalTables(nType, nOriLine, False)
    End Sub
#End Region

#Region "Private Sub UpdateLocalTables(ByVal nType As EnumLocalTables, ByVal nOriLine As Integer)"
    Private Sub UpdateLocalTables(ByVal nType As EnumLocalTables, ByVal nOriLine As Integer, ByVal bUpdateLineNum As Boolean)

        Select Case nType
            Case EnumLocalTables.InitTable
                mnInitLineNum = mnInitLineNum + 1
                ' The counter always advances. Passing bUpdateLineNum as True reserves a line
                ' number without mapping it, which leaves a gap in the keys that IntegratePiece
                ' later bridges.
                If Not bUpdateLineNum Then
                    ' SortedList.Add throws on a duplicate key. Keys stay unique only while the
                    ' counter and its table are reset together, as ClearLocalTable does.
                    moSortedInitLineTable.Add(mnInitLineNum, nOriLine)
                End If
            Case EnumLocalTables.LargeFn
                mnLargeFnLineNum = mnLargeFnLineNum + 1
                If Not bUpdateLineNum Then
                    moSortedLargeFnLineTable.Add(mnLargeFnLineNum, nOriLine)
                End If
            Case EnumLocalTables.MainCode
                mnCodeLineNum = mnCodeLineNum + 1
                If Not bUpdateLineNum Then
                    moSortedCodeLineTable.Add(mnCodeLineNum, nOriLine)
                End If

            Case EnumLocalTables.ReturnCode
                mnReturnLineNum = mnReturnLineNum + 1
                If Not bUpdateLineNum Then
                    moSortedReturnLineTable.Add(mnReturnLineNum, nOriLine)
                End If

            Case EnumLocalTables.Footage
                mnFootageLineNum = mnFootageLineNum + 1
                If Not bUpdateLineNum Then
                    moSortedFootageLineTable.Add(mnFootageLineNum, nOriLine)
                End If

            Case EnumLocalTables.LoopHeader
                mnLoopHeadLineNum = mnLoopHeadLineNum + 1
                If Not bUpdateLineNum Then
                    moSortedLoopHeadLineTable.Add(mnLoopHeadLineNum, nOriLine)
                End If

            Case EnumLocalTables.InnerLoop
                mnInnerLoopLineNum = mnInnerLoopLineNum + 1
                If Not bUpdateLineNum Then
                    moSortedInnerLoopLineTable.Add(mnInnerLoopLineNum, nOriLine)
                End If
            Case EnumLocalTables.LoopBody
                mnLoopBodyLineNum = mnLoopBodyLineNum + 1
                If Not bUpdateLineNum Then
                    ' Treat Loop Body tables separately.
                    moSortedLoopBodyLineTable.Add(mnLoopBodyLineNum, nOriLine)
                End If
        End Select
    End Sub
#End Region

    Private Sub UpdateTablesFromList(ByVal oList As SortedList, ByVal nType As EnumLocalTables)
        Dim i As Integer
        For i = 0 To oList.Count - 1

            UpdateLocalTables(nType, oList.GetByIndex(i))

        Next i

    End Sub

    Private Sub IntegratePieces(ByVal nType As EnumLocalTables)
        ' InnerLoop and LoopBody tables are not merged here.
        Select Case nType
            Case EnumLocalTables.Footage
                IntegratePiece(moSortedFootageLineTable, mnFootageLineNum)
            Case EnumLocalTables.InitTable
                IntegratePiece(moSortedInitLineTable, mnInitLineNum)
            Case EnumLocalTables.LargeFn
                IntegratePiece(moSortedLargeFnLineTable, mnLargeFnLineNum)
            Case EnumLocalTables.LoopHeader
                IntegratePiece(moSortedLoopHeadLineTable, mnLoopHeadLineNum)
            Case EnumLocalTables.MainCode
                IntegratePiece(moSortedCodeLineTable, mnCodeLineNum)
            Case EnumLocalTables.ReturnCode
                IntegratePiece(moSortedReturnLineTable, mnReturnLineNum)
        End Select
    End Sub


    '----------------------------------------------------------------------
    '   Target    To
    '       move all the lines in the oList
    '       from the back into the main table
    '   Modified    :   3/19/2009   0719
    '                               As for IFF lines, use the line number
    '                               for the last record in the IIF table.
    '                               AND createing a macro system to solve
    '                               this problem.
    '                               When counting the line, the comment lines
    '                               effect only the line numbers in the comment
    '                               lines, except for the empty lines, it will
    '                               will lead to a segmentation fault easily.
    '------------------------------------------------------------------------
    Private Sub IntegratePiece(ByVal oList As SortedList, ByVal nLastLine As Integer)
        ' Each table's keys are that table's own line numbers, starting at 1 and rising. Merging
        ' passes the gap from the previous key, so keys 1, 2, 5 are sent as gaps 1, 1, 3. Each gap
        ' travels with the original script line stored under that key.
        Dim i As Integer
        Dim nLineNum As Integer

        ' An empty table still advances the shared counter by its line count. Unmapped lines keep
        ' their place, and lines after them stay aligned.
        If oList.Count = 0 Then
            If nLastLine > 0 Then
                mnNewLineNumbCounter += nLastLine
            End If
            Return
        End If

        ' If there is at least one record
        moUtils.UpdateLineTable(oList.GetKey(0), oList.GetByIndex(0))

        For i = 1 To oList.Count - 1

            moUtils.UpdateLineTable(oList.GetKey(i) - oList.GetKey(i - 1), oList.GetByIndex(i))

        Next i

        ' If a last line is specified and it is valid and bigger than the 
        ' last line number in the main table
        nLineNum = oList.GetKey(i - 1)
        ' Lines reserved after the last recorded one are skipped over. For example, with the last
        ' key 5 and nLastLine 7, the counter advances by 2.
        If nLineNum < nLastLine Then
            mnNewLineNumbCounter += (nLastLine - nLineNum)
        End If
    End Sub

    Private Sub printList(ByVal oList As SortedList, ByVal nType As EnumLocalTables)
        Select Case nType
            Case EnumLocalTables.InitTable
            Case EnumLocalTables.InnerLoop
            Case EnumLocalTables.LoopBody
            Case EnumLocalTables.LoopHeader
            Case EnumLocalTables.MainCode
            Case EnumLocalTables.ReturnCode

        End Select

        Dim i As Integer

        For i = 0 To oList.Count - 1

        Next i
    End Sub
#End Region ''
#Region "Comments: declare tables and data structure"
    '--------------
    ' Before taking all the tables and local tables into account, 
    ' make the life easier temporarily by dealing with the main table.

#End Region   ' 1

#Region "Private Sub UpdateFromExpParser"
    '********************************************************************************
    '   Description     :   Update the IndFn and arrange into the table 
    '                       if a line can be found
    '   Parameters      :
    '   Returns         :   
    '   Created         :   3/12/2010
    '********************************************************************************
    Private Sub UpdateFromExpParser()

        Dim sFunCodes As String = moExpParser.FunctionCodes
        ' Try updating stuff from moExpParser.Functions
        Dim ars() As String = Split(sFunCodes, vbCrLf)
        Dim i, nOriLine As Integer
        ' The final piece after the last vbCrLf is never processed. When FunctionCodes ends with a
        ' line break, that piece is the empty text following it.
        For i = 0 To ars.Length - 2
            Dim sLine As String = ars(i)
            ' Blank lines take a line number but get no mapping.
            If sLine Is Nothing OrElse sLine.Length = 0 Then
                mnNewLineNumbCounter += 1
                Continue For
            End If
            sLine = sLine.Trim
            ' nOriLine is carried across iterations. Every line after a function header maps to
            ' that header's original line until the next header is found. Lines before any header
            ' map to 0, and an unknown header leaves the previous value in place.
            If InStr(sLine, "Private Function _NAFunction", CompareMethod.Text) > 0 Then
                UpdateMainTableFromIndFnInTableAlready(sLine, nOriLine) ' update the main table
            Else
                moUtils.UpdateLineTable(nOriLine)
            End If
        Next i

    End Sub
#End Region

#Region "Private Sub UpdateMainTableFromIndFnInTableAlready(ByVal sLine As String, ByRef nLineNum As Integer)"
    '********************************************************************************
    '   Description     :   
    '   Parameters      :
    '   Returns         :   
    '   Created         :   3/18/2010
    '********************************************************************************
    Private Sub UpdateMainTableFromIndFnInTableAlready(ByVal sLine As String, ByRef nLineNum As Integer)
        Dim sName As String = moUtils.GetInternalFnNameOnly(sLine)
        If moSortedIndFnNameAndLine.ContainsKey(sName) Then
            nLineNum = moSortedIndFnNameAndLine(sName)
            moUtils.UpdateLineTable(nLineNum)
        End If
    End Sub
#End Region

#Region "Private Sub UpdateIndFnTable(ByVal sExpFn As String, ByVal nOriLineNum As Integer)"
    '********************************************************************************
    '   Description     :   Update the indicator table.
    '   Parameters      :
    '   Returns         :   
    '   Created         :   3/4/2010    Added into the main parser
    '********************************************************************************
    Private Sub UpdateIndFnTable(ByVal sExpFn As String, ByVal nOriLineNum As Integer)

        Dim sInnerName As String = moUtils.GetInternalFnNameOnly(sExpFn)
        If moSortedIndFnNameAndLine.ContainsKey(sInnerName) Then
            ' The latest call wins, so an indicator name keeps only the last original line set for
            ' it.
            moSortedIndFnNameAndLine.Item(sInnerName) = nOriLineNum
        Else
            moSortedIndFnNameAndLine.Add(sInnerName, nOriLineNum)
            ' did NOT find the indicator name 
        End If
    End Sub
#End Region

#Region "Private Sub UpdateIndFnTable(ByVal sExpFn As String, ByVal sOriExp As String, ByVal sLoopVar As String)"
    Private Sub UpdateIndFnTable(ByVal sExpFn As String, ByVal sOriExp As String, ByVal sLoopVar As String)
        Dim nLineNum As Integer
        ' If can locate it in the file, then update
        sOriExp = CParserUtils.ReplaceStringWith(sOriExp, sLoopVar, msBar)
        sOriExp = GetOriIndiFnCallFromVariable(sOriExp)
        Dim sExpKey As String = moUtils.GetInternalFnNameOnly(sExpFn)
        Dim sTemp As String = Nothing


        ' select the first number
        If moUtils.IsExpInOriFile(sOriExp, sTemp) Then
            ' moOriFile values are "|"-separated line numbers, and the first one is taken. If the
            ' expression is not found, the table is left unchanged.
            nLineNum = Split(moOriFile(sTemp), "|")(0)

            If moSortedIndFnNameAndLine.ContainsKey(sExpKey) Then
                moSortedIndFnNameAndLine.Item(sExpKey) = nLineNum
            Else
                moSortedIndFnNameAndLine.Add(sExpKey, nLineNum)
            End If
        End If
    End Sub
#End Region

#Region "Private Function GetOriIndiFnCallFromVariable(ByVal sOriExp As String) As String"
    '********************************************************************************
    '   Description     :   
    '   Parameters      :
    '   Returns         :   
    '   Created         :   3/23/2010
    '********************************************************************************
    Private Function GetOriIndiFnCallFromVariable(ByVal sOriExp As String) As String
        Dim k As Integer
        Dim sValue As String = Nothing
        Dim sKey As String = ""

        For k = 0 To moExpFunc.Count - 1
            sValue = moExpFunc.GetByIndex(k)
            ' Only the first moExpFunc value found in sOriExp is swapped back for its key. With no
            ' match, or an empty key, sOriExp returns as passed.
            If InStr(sOriExp, sValue, CompareMethod.Text) > 0 Then
                sKey = moExpFunc.GetKey(k)
                If sKey.Length Then Exit For
                Exit For
            End If
        Next k
        ' replace the value in oriExp with the key
        If sKey.Length > 0 Then sOriExp = CParserUtils.ReplaceStringWith(sOriExp, sValue, sKey)
        Return sOriExp

    End Function
#End Region

#Region "Private Function IsItIIFLine() As Boolean"
    '********************************************************************************
    '   Description     :   
    '   Parameters      :
    '   Returns         :   
    '   Created         :   12/10/2007
    '********************************************************************************
    Private Function IsItIIFLine() As Boolean
        Dim sLine As String
        ' The trailing "|" lets the last number match. Wrapping the search in "|" keeps 1 from
        ' matching 12. A number with no "|" before it in msIIFLineNumbers is not found.
        sLine = msIIFLineNumbers & "|"
        If InStr(sLine, "|" & CStr(mnOriLineNum) & "|", CompareMethod.Text) > 0 Then
            Return True
        End If

    End Function
#End Region

#Region "Friend Shared Function RetrieveOriLineNum(ByVal nLineNum As Integer) As Integer"
    '********************************************************************************
    '   Description     : Read the line number of the original file with the table
    '                           generated in parsing the main code.
    '   Parameters      : IN  the presented line number (in the new file)
    '                       RETURN the number in the original file.
    '                           -1 if impossible to locate the line number.
    '   Returns         :   OUT the line number in the original file.
    '   Created         :   1/27/2010
    '********************************************************************************
    Friend Shared Function RetrieveOriLineNum(ByVal nLineNum As Integer) As Integer

        ' Find it in the table.
        If moSortedLineNumTable.ContainsKey(nLineNum) Then
            ' A line with no entry comes back unchanged. A generated line that has no mapping is
            ' therefore reported under its own number.
            Return moSortedLineNumTable(nLineNum)
        Else
            Return nLineNum ' The line number is still the same
        End If

    End Function
#End Region


#Region "Private Function PolishExpression(ByVal sRightExp As String, ByVal sLeftExp As String, ByVal sLoopVar As String, ByVal sLeft As String, ByRef bSelf As Boolean, ByRef bCalc As Boolean, ByVal bOnlyVar As Boolean) As String"
    '********************************************************************************
    '   Description     :
    '   Parameters      :
    '   Returns         :   
    '   Created         :   6/4/2010
    '   Modified        :
    '********************************************************************************
    Private Function PolishExpression(ByVal sRightExp As String, ByVal sLeftExp As String, ByVal sLoopVar As String, ByVal sLeft As String, ByRef bSelf As Boolean, ByRef bCalc As Boolean, ByVal bOnlyVar As Boolean) As String
        Dim sTemp As String
        If bOnlyVar Then
            ' With no left-hand target, the right side is returned as is.
            If sLeftExp Is Nothing Then    ' if sLeftExp = "=" above, sLeftExp
                sTemp = sRightExp          '    can not be nothing.
            Else
                If sRightExp.IndexOf("[") <> -1 Then
                    sTemp = sLeft & FormatVariable(sRightExp, sLoopVar, sLeftExp, bSelf, False, bCalc)
                Else
                    ' Without a bar index, the right side is copied into the left array rather
                    ' than formatted.
                    sTemp = moUtils.CopyArray(sRightExp, sLeftExp)
                End If
            End If
        Else
            ' if "[]" is not the bottom level, then processing
            sTemp = FormatVariable(sRightExp, sLoopVar, sLeftExp, bSelf, False, bCalc)
        End If

        Return sTemp

    End Function
#End Region

    Private Function ReturnVarFormat(ByVal sVar As String, ByVal sLoopVar As String, Optional ByVal bConst As Boolean = False) As String
        ' No return array was declared for this script type, so there is no return assignment.
        If mbHasReturn = False Then Return Nothing

        ' A constant is inserted as literal text. A variable goes through TestVariable, like the
        ' return name.
        If bConst Then
            Return TestVariable(msReturnVarName, sLoopVar) & " = " & sVar
        Else
            Return TestVariable(msReturnVarName, sLoopVar) & " = " & TestVariable(sVar, sLoopVar)
        End If
    End Function


#Region "Private Function IsAllConstants(ByVal sArgLine As String, ByVal atArgs() As ArgumentsSet) As Boolean"
    '********************************************************************************
    '   Description     :
    '   Parameters      :
    '   Returns         :   
    '   Created         :   1/11/2010
    '********************************************************************************
    Private Function IsAllConstants(ByVal sArgLine As String, ByVal atArgs() As ArgumentsSet) As Boolean
        Dim i As Integer
        Dim sName As String
        ' assume that they are constants
        Dim bConst As Boolean = True
        ' An empty argument list leaves the result True.
        For i = 0 To atArgs.Length - 1
            sName = atArgs(i).sArgumentName
            ' A name must appear with a space before it and a comma after it. The first name not
            ' found this way makes the result False at once.
            If InStr(sArgLine, " " & sName & ",", CompareMethod.Text) > 0 Then
                If Not IsConstVar(sName) Then bConst = False
            Else
                bConst = False
                Return bConst
            End If
        Next i
        Return bConst
    End Function
#End Region

#Region "Private Function CreateRightReturnType(ByVal nType As enumVBAScriptType) As String"
    '********************************************************************************
    '   Description     :   Create the right type for the chart
    '   Parameters      :
    '   Returns         :   
    '   Created         :   3/13/2010
    '********************************************************************************
    Private Function CreateRightReturnType(ByVal nType As enumVBAScriptType) As String

        mbHasReturn = False
        ' The name is returned even for singleBar and doubleBar, which declare nothing and leave
        ' mbHasReturn False.
        Dim sArr As String = CParserUtils.TempArrayVarName(mnVarNum, False)

        Select Case nType
            Case enumVBAScriptType.Number, enumVBAScriptType.timeSeries, enumVBAScriptType.dateTimeSeries
                ' 1 dimension
                msHeadcode &= vbTab & "Dim " & sArr & "(" & msNumRec & "-1) As Single" & vbCrLf
                mnNewLineNumbCounter += 1
                mbHasReturn = True
            Case enumVBAScriptType.Boolean, enumVBAScriptType.BooleanTS, enumVBAScriptType.Flag, enumVBAScriptType.FlagTS, enumVBAScriptType.dateTimeBoolean
                ' 1 dimension
                msHeadcode &= vbTab & "Dim " & sArr & "(" & msNumRec & "-1) As Boolean" & vbCrLf
                mnNewLineNumbCounter += 1
                mbHasReturn = True
            Case enumVBAScriptType.singleBar
            Case enumVBAScriptType.doubleBar
                ' two dimensions
        End Select

        Return sArr
    End Function
#End Region

    Private Function ReplaceIIFInExpWithVars(ByVal sExp As String, ByVal anPos() As Integer) As String
        Dim i, j, k As Integer
        Dim sRightExp As String
        Dim sResultExp As String = sExp
        Dim sVarName As String
        For i = 0 To anPos.Length - 1

            ' The offset 3 is used as given. It is the point where the search for the matching
            ' closing parenthesis starts.
            k = anPos(i) + 3
            ' Positions come from the unmodified sExp, while replacements go into sResultExp.
            ' anPos must therefore index the input as passed.
            j = CParserUtils.FindClosingPosition(sExp, k)
            ' The captured text runs from one character after anPos(i) through the closing
            ' position j. For example, anPos 4 and j 20 give Substring(5, 16), which covers
            ' characters 5 to 20.
            sRightExp = sExp.Substring(anPos(i) + 1, j - anPos(i))

            ' replace the code with a variable name
            sVarName = CParserUtils.TempArrayVarName(mnVarNum, False).Trim
            ' Declare the new variable.
            msHeadcode &= vbTab & "Dim " & sVarName & "(" & msNumRec & "-1) As Single" & vbCrLf
            mnNewLineNumbCounter += 1
            ' add the iif expression into a table.
            If Not moVarIIFs.ContainsKey(sVarName) Then
                moVarIIFs.Add(sVarName, sRightExp)
            End If

            sResultExp = CParserUtils.ReplaceStringWith(sResultExp, sRightExp, sVarName)

        Next i


        Return sResultExp.Trim

    End Function

    Private Function ReplaceKeyPairs(ByVal sInputFile As String) As String
        If moKeyConvPairs Is Nothing Then Return sInputFile
        Dim i As Integer
        ' Pairs are applied in SortedList key order. Later pairs see the output of earlier ones.
        For i = 0 To moKeyConvPairs.Count - 1

            sInputFile = CParserUtils.ReplaceStringWith(sInputFile, moKeyConvPairs.GetKey(i), moKeyConvPairs.GetByIndex(i), False)

        Next i

        Return sInputFile
    End Function


#Region "Private Sub UpdateExpList(ByVal sOld As String, ByVal sNew As String, ByVal bPatternWithBracket As Boolean)"
    Private Sub UpdateExpList(ByVal sOld As String, ByVal sNew As String, ByVal bPatternWithBracket As Boolean)

        ' Search the moExpList Exp part and update each value first.
        Dim i, j As Integer
        Dim anTemp() As String
        Dim bUpdated As Boolean


        For i = 0 To moExpList.Count - 1
            bUpdated = False

            anTemp = CStr(moExpList.GetByIndex(i)).Split("|"c)

            For j = 0 To anTemp.Length - 1

                If InStr(anTemp(j).Trim, sOld.Trim, CompareMethod.Text) > 0 Then
                    ' Only updated entries are rewritten, and those are trimmed. SetByIndex keeps
                    ' each key.
                    anTemp(j) = CParserUtils.ReplaceStringWith(anTemp(j).Trim, sOld.Trim, sNew.Trim, bPatternWithBracket)
                    bUpdated = True
                End If

            Next j

            If bUpdated Then

                moExpList.SetByIndex(i, String.Join("|", anTemp).Trim)

            End If

        Next i
    End Sub
#End Region

#Region "Private Function FindBarAssignment(ByVal sLeft As String, ByVal sExp As String, ByVal sLoopVar As String) As String"
    '********************************************************************************
    '   Description     : Find the line-no line in the original file and return
    '                           the result (assignment line).
    '   Parameters      :
    '   Returns         :   
    '   Created         :   3/2/2010
    '********************************************************************************
    Private Function FindBarAssignment(ByVal sLeft As String, ByVal sExp As String, ByVal sLoopVar As String) As String
        ' Find from the moOriFile;
        Dim sLine As String
        ' Hashtable key order is not fixed. When several keys match, which one is returned can
        ' vary.
        For Each sKey As String In moOriFile.Keys
            ' Keys holding an apostrophe are skipped.
            If InStr(sKey, sLeft, CompareMethod.Text) > 0 _
                    AndAlso sKey.IndexOf("'"c) = -1 Then
                ' If the two expression equal, RETURN the line.
                If StrComp(sExp, moUtils.ReplaceBar(sKey, sLoopVar), CompareMethod.Text) = 0 Then
                    sLine = sKey
                    Return sLine
                End If
            End If
        Next
        Return Nothing
    End Function
#End Region

#Region "Private Sub IncrementBar(ByVal asTemps() As String, ByRef sResult As String,ByVal nBar As Integer, ByVal sLoopVar As String)"
    '********************************************************************************
    '   Description     :   Increment the bar, so that you can execute a loop
    '                           to do the changes.
    '                       If the bar sign is at the end of an expression, add a
    '                           bar, or after the bar sign as a new level bar.
    '   Parameters      :
    '   Returns         :   
    '   Created         :   3/1/2010
    '********************************************************************************
    Private Sub IncrementBar(ByVal asTemps() As String, ByRef sResult As String, ByVal nBar As Integer, ByVal sLoopVar As String)
        Dim i, j As Integer
        Dim s1, s2, s3 As String
        For i = 0 To asTemps.Length - 1

            asTemps(i) = asTemps(i).Trim

            j = asTemps(i).IndexOf(")")     ' check ending parentheses
            ' An operand with a closing parenthesis but no opening one carries a stray ")" from
            ' the operand split. Either the array variable is picked out, or the text is cut at
            ' the first ")".
            If (asTemps(i).IndexOf("(") = -1) AndAlso asTemps(i)(asTemps(i).Length - 1) = ")" Then
                ' if there is a matched closing "]"
                s1 = moUtils.PickArrayVar(asTemps(i), True, mnOriLineNum)
                If s1 Is Nothing Then ' remove parentheses, s1 = "a) * b"
                    asTemps(i) = asTemps(i).Substring(0, j)
                Else
                    asTemps(i) = s1
                End If
            End If

            ' nBar is never reset inside the loop. Each bar operand's offset is added onto it, so
            ' later operands see the accumulated value. With nBar 1, an operand whose offset is 2
            ' becomes [3], and a following plain operand also gets [3].
            j = asTemps(i).LastIndexOf("[")
            If j = -1 Then
                ' this is a non-bar expression
                sResult = sResult.Replace(asTemps(i), asTemps(i) & "[" & CStr(nBar) & "]")
            Else
                ' It's a bar expression:  s1 = s2 & s3; s2 = a*b; s3 = [cId...];
                s2 = asTemps(i).Substring(j, asTemps(i).Length - j)
                s3 = moUtils.GetBarNum(s2, sLoopVar, mnOriLineNum)
                ' Integer.Parse throws unless GetBarNum returns plain integer text.
                nBar += Integer.Parse(s3)
                s3 = "[" & CStr(nBar) & "]"
                s3 = asTemps(i).Replace(s2, s3)
                sResult = sResult.Replace(asTemps(i), s3)
            End If
        Next i
    End Sub
#End Region



#Region "Private Function EvaluateExp(ByVal sline As String, ByVal sLoopVar As String) As String"
    '********************************************************************************
    '   Description     :   Evaluate Exp
    '   Parameters      :
    '   Returns         :   
    '   Created         :   8/26/2010
    '********************************************************************************
    Private Function EvaluateExp(ByVal sline As String, ByVal sLoopVar As String) As String
        Dim asTemps() As String
        Dim result As String = Nothing
        Dim bNeedPakit As Boolean
        Dim i As Integer, s As String
        asTemps = ParseOperands(sline, result, True, sLoopVar, bNeedPakit)
        ' Nothing is returned when ParseOperands reports that no packing is needed. A line without
        ' operands comes back unchanged.
        If Not bNeedPakit Then Return Nothing
        If asTemps Is Nothing Then Return sline
        For i = 0 To asTemps.Length - 1
            asTemps(i) = asTemps(i).Trim

            ' Only operands that end in "]" and contain an operator character from manOpts are
            ' rewritten.
            If asTemps(i)(asTemps(i).Length - 1) = "]" AndAlso asTemps(i).IndexOfAny(manOpts) <> -1 Then

                asTemps(i) = moUtils.RemoveParentheses(asTemps(i), True)
                s = ReplaceExp(asTemps(i), sLoopVar)
                sline = sline.Replace(asTemps(i), s)

            End If

        Next i
        Return sline
    End Function


#End Region

#Region " Private Function ReplaceExp(ByVal sExp As String) As String"
    '********************************************************************************
    '   Description     :   
    '   Parameters      :
    '   Returns         :   
    '   Created         :   8/26/2010
    '********************************************************************************
    Private Function ReplaceExp(ByVal sExp As String, ByVal sloopvar As String) As String
        Dim asTemps() As String
        Dim result As String = Nothing
        Dim f As Boolean = True
        sExp = CParserUtils.RemoveOuterParentheses(sExp, True).Trim
        Dim bNeedPackit As Boolean
        Dim i As Integer
        asTemps = ParseOperands(sExp, result, True, sloopvar, bNeedPackit)
        If Not bNeedPackit Then Return Nothing
        If asTemps Is Nothing Then Return sExp
        For i = 0 To asTemps.Length - 1
            asTemps(i) = asTemps(i).Trim
        Next i
        Return Nothing
    End Function
#End Region

#Region "Private Function ProcessExpression(ByVal result As String, ByVal output_indexes() As Integer, ByVal sExp As String) As String"
    '********************************************************************************
    '   Description
    '       Pertains to Exp-Var Cases: handling how to pick all elements in sExp
    '                       if it includes indicator codes
    '   Parameters      :
    '   Returns         :   
    '   Created         :   4/24/2010
    '********************************************************************************
    Private Function ProcessExpression(ByVal sExp As String, ByVal bRela As Boolean, ByVal sLoopVar As String) As String
        sExp = sExp.Trim
        Dim asOperands() As String
        Dim bCalcExp As Boolean    ' used for calling functions.
        Dim bNeedPackit As Boolean
        Dim nCalcExp As Integer    ' used for calling functions.
        Dim sInnerAssignName As String = Nothing
        Dim sAssign As String
        ' Deal with each of the indicator function.
        ' Use expression as an input
        If bRela Then  ' For assignment expression
            ' Assignment expressions go to PickIndicatorExp with no target name.
            sExp = PickIndicatorExp(sExp, sExp, Nothing, sLoopVar)
        Else
            ' With no "=", the expression is scanned only for built-in indicator calls. sExp
            ' itself is returned unchanged in that branch.
            nCalcExp = sExp.IndexOf("=")
            If nCalcExp = -1 Then
                bCalcExp = True
                '  deal with the built-in indicator calculation codes
                asOperands = Me.ParseOperands(sExp, sInnerAssignName, False, sLoopVar, bNeedPackit)
                If Not bNeedPackit Then Return Nothing
                For nCalcExp = 0 To asOperands.Length - 1
                    If asOperands(nCalcExp).Length > 0 Then
                        If IsBuiltInIndiFn(asOperands(nCalcExp)) Then
                            Me.InvokeExpParser(sExp, asOperands(nCalcExp), Nothing, sLoopVar, False)
                        End If
                    End If
                Next nCalcExp
            Else

                bCalcExp = False
                ' The text before the first "=" is the assignment target.
                sAssign = Left(sExp, nCalcExp)
                sExp = PickIndicatorExp(sExp, sExp, sAssign, sLoopVar)
            End If
        End If

        Return sExp
    End Function
#End Region

#Region "Private Function ParseReferSelf(ByVal sVarLeft As String, ByVal sExpRight As String, ByVal sNumRec As String, ByVal sVarRightExp As String) As String"
    '********************************************************************************
    '   Description     :
    '   Parameters      :
    '   Returns         :   
    '   Created         :   6/27/2010
    '********************************************************************************
    Private Function ParseReferSelf(ByVal sVarLeft As String, ByVal sExpRight As String, ByVal sNumRec As String, ByVal sVarRightExp As String) As String
        Dim bIsArray As Boolean = False
        Dim nIndex As Integer    ' index of the sVarRightExp in the sExpRight variable
        Dim sOutput As String
        Dim sVarName As String = moUtils.RemoveParentheses(sVarLeft, False)
        Dim sTempValue As String
        Dim sVarType As String
        ' Array names are checked before plain variables, so an array type takes precedence when a
        ' name appears in both lists.
        If moArrVarNamesList.ContainsKey(sVarName) Then
            bIsArray = True
            sVarType = moArrVarNamesList(sVarName)
        ElseIf moVarList.ContainsKey(sVarName) Then
            sVarType = moVarList(sVarName)
        End If
        ' in expression array varname. - processing.
        ' do "SELF = .."
        ' method:  0. Get array type
        '           a. Get array type join dim for it.
        '          c. Replace self array in exp to self(numrec -1)
        '          b. Formatting where SELF is ARRAY
        '          d. Concat as: If nBar = 0 Then SELF(nBar) = exp(nBar) Else SELF(nBar) = exp(nBar - 1);
        '--------------------------------------
        Dim sArr As String = ""
        sVarRightExp = sVarRightExp.Replace(vbTab, "")
        ' Tabs are removed and the text reformatted so it can be found inside sExpRight.
        sVarRightExp = CParserUtils.ReformatString(sVarRightExp).Trim
        nIndex = InStr(sExpRight, sVarRightExp, CompareMethod.Text)
        If nIndex > 0 Then
            ' InStr is 1-based, hence nIndex - 1. The match ignores case, but Substring takes the
            ' text as written in sExpRight, so the later replacement finds it exactly.
            sArr = sExpRight.Substring(nIndex - 1, sVarRightExp.Length)
        End If
        sTempValue = Nothing
        If bIsArray Then
            sOutput = moUtils.ReplaceArrayVariable(sVarLeft, sNumRec, "1") ' to keep the structure of the code
            sTempValue = "If " & sNumRec & " = 0 Then" & vbCrLf & vbTab & vbTab _
                & sVarRightExp & " = " & sExpRight & vbCrLf & vbTab _
                & "Else" & vbCrLf & vbTab & vbTab _
                & sVarRightExp & " = " & CParserUtils.ReplaceStringWith(sExpRight, sArr, sOutput) & vbCrLf & vbTab & "End If"
        Else

            ' Bar 0 has no previous element, so the full expression is assigned. On later bars the
            ' self reference is swapped for the previous element. For example, x(i) = x(i) + c
            ' becomes x(i) = x(i-1) + c in the Else branch.
            sTempValue = "If " & sNumRec & " = 0 Then" & vbCrLf & vbTab & vbTab _
                & sVarRightExp & " = " & sExpRight & vbCrLf & vbTab _
                & "Else" & vbCrLf & vbTab & vbTab _
                & sVarRightExp & " = " & CParserUtils.ReplaceStringWith(sExpRight, sArr, sVarLeft & "(" & sNumRec & "-1)") & vbCrLf & vbTab & "End If"
        End If
        Return sTempValue
    End Function
#End Region

End Class
