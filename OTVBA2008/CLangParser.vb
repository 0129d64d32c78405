Option Compare Text

Imports System.IO
Imports OTUtility2008
Imports AlbeTix

Partial Friend Class CLangParser  
    ' *****************************************************************
    ' * Special characters use by the Parser:
    ' *  
    ' * ~: Delimiter for parameters.
    ' * $: Delimiter in a string vaiable
    ' *****************************************************************/

#Region " Variables "

    Private Const gNew As Boolean = False
    Public Shared mnNewLineNumbCounter As Integer 'The newly allocate line number for converted VBA code.
    'The new allocated line numbers are in an ascending order.
    Public Shared moSortedLineNumTable As SortedList
    Private mdelIsValidKeyword As CIDE.DelegateIsValidKeyword
    Private mdelGetOriFnPrototype As CIDE.DelegateGetOriFunctionPrototype
    Private mdelGetRealFnName As CIDE.DelegateGetRealFuncName

    'After the parsing the following fields need to be updated:
    '1. moParaParser.LineNums()
    '     moSortedLineNumTable
    ' moParaParser.PlotLines
    ' mbHasReturn


    'Variable mnCalls is used in LoopparseTest to display the conversion result, the value of mCalls
    'will always be 0, so don't need to GetInscance of CParserUtils 

    '** Variables related to getting function prototypes.
    Private mnCalls As Integer

    Private moBarArrVarList As SortedList

    Private moNNumVarList As SortedList 'List for all the variables has a name ends in number 
    '(all variables with _Index ends, such as H, Var1_0, ...

    Private moVarList As SortedList
    Private moExpList As SortedList 'Hashtable moExpList to store all the expressions found, and 
    'the expressions' variable names.

    Private moArrVarList As SortedList
    Private moExpParser As CExpParser
    Private msRelaExp As String
    Private moRelaExp As SortedList
    Private msFuncHeader, msFootage As String
    Private moLineNum As SortedList

    Private mnLineCounter As Integer 'Counting 'lines as in the new converted code, if there is a big function
    'it also 'counts the lines in the big function, so mnLineCounter will have the total number of lines of the converted.

    Private msOpen As String
    Private msHigh As String
    Private msLow As String
    Private msVol As String
    Private msBar As String
    Private msNumRec As String
    Private msGlobalParameters As String
    Private moErrors As ArrayList
    Private moOriFile As Hashtable
    Private mnVarNum As Integer

    Private msCode As String 'msCode to hold all the converted code
    'Hashtable moExpFunc to hold a list of functions which need to be appended to the converted script. 
    Private moExpFunc As SortedList

    'This is a temporary storage to hold all the variables added during this parsing, 
    'so to separate from the global ones
    Private moVarFunc As ArrayList

    Private msHeadcode As String 'msHeadcode to hold function headers and new declarations  
    Private msReturns As String
    Private moInitInDecl As SortedList 'temporary arraylist to hold the initialization in declaration to exclude from Init.
    Private moUtils As New CParserUtils
    Private moParaParser As New CParamParser
    Private manOpts() As Char = {"+"c, "-"c, "*"c, "/"c}

    'mbFinished: Function has been parsed including sub-functions
    Private msFuncName, msFnProtoType As String
    Private moArrVarNamesList As SortedList
    Private moPassedinVars As ArrayList

    '0.0.4.1, For perfomance riseing, moved all the loop related variables here.
    Private msLoopHeader As String

    Private moAloneVars As SortedList
    Private moConstVars As ArrayList
    Private msLoopBody As String
    Private mbLoopFlag As Boolean
    Private moTempCode As SortedList
    Private mnStartLine, mnEndLine As Integer
    Private moOriExpList As SortedList
    Private moKeysToLoop As ArrayList

    'When subroutine used in a loop, the loop will no be able to convert in the usual way, we
    'have to convert it to a simple loop for each of the record. mbstructLoop is True , when
    'subroutine is in the loop 
    Private mbstructLoop As Boolean

    'During the parsing if mScriptType = StopLoss then mbStopType will be set to 
    'True, and it's used to test if a line need to be changed.
    Private mnScriptType As enumVBAScriptType


    '*******************************************************************************
    ' The following variables are used in handling IfElse condition statement in 
    ' expressions.
    '*******************************************************************************
    Private moKeyWordTable As SortedList
    Private msInitialization As String
    Private mbLeftInLoop As Boolean
    Private msInnerLoopHeader As String

    '0.0.4.8, Added new fields for collecting line numbers for different sections. So the ratio between 
    'the total line numbers and the Initialiation line numbers can be compared, so we know how much
    'optimization can do with the script codes.
    Private mnInitLineNum, mnLoopHeadLineNum, mnInnerLoopLineNum, mnLoopBodyLineNum As Integer
    Private moSortedInitLineTable, moSortedLargeFnLineTable, moSortedReturnLineTable, moSortedCodeLineTable As SortedList
    Private mnCodeLineNum, mnReturnLineNum, mnLargeFnLineNum, mnFootageLineNum As Integer
    'The line number is used to display the original code in OT Language Editor:
    'moLineNum: List to hold Code to it's orignal code line numbers
    'msAppendFootage used in handling output statement in SUBs
    Private msAppendFootage As String

    Private moSortedFootageLineTable, moSortedLoopHeadLineTable, moSortedInnerLoopLineTable, moSortedLoopBodyLineTable As SortedList

    Private msGlobalFnCalls As String
    Private moSortedIndFnNameAndLine As SortedList
    ' moLineNumbers, List of variables represent each converted line numbers in ascending order. Used
    ' to display the original code hooked to the converted code.

    Private msIIFLineNumbers As String
    Private mnOriLineNum As Integer

    Private moReadAssebmly As CReadAssembly
    Private msReturnVarName As String
    Private mbHasReturn As Boolean
    Private moFnArgs As SortedList

    '0.0.4.9 Added to hold the variables generated in grouping variable Name pairs' Var1 = Var 
    Private moVarIIFs As SortedList

    ' Added at 0.1.4.08
    Private mbBoolFn As Boolean


    ' 0.1.5.39 Support for 2008 high performance VBA 
    Private moKeyConvPairs As SortedList
    Private masOTObjects() As String
    ' 0.1.5.40 Pass the burden for logging to CLangParse
    Private msFilePath As String


    '********************************************
    ' 0.1.5.45 added to ignore bar related exp 
    ' in Mins & Secs functions.
    Private moIgnoreList As ArrayList
    Private mbStopType As Boolean

    ' Added at 0.1.5.49
    Private mbRepeatCondition As Boolean
    Private msRepeatedCondition As String

    ' Added at 0.1.5.51
    Private moVarDeclaredForBar As ArrayList


#End Region

#Region " Public Properties "
    Public Property FunctPrototypeOnly() As String
        Get
            Return msFnProtoType
        End Get

        Set(ByVal Value As String)
            msFnProtoType = Value
        End Set

    End Property

    ' 0.1.5.39 Support for 2008 high performance VBA 
    Public Property KeyReplacePair() As SortedList
        Get
            Return moKeyConvPairs
        End Get

        Set(ByVal Value As SortedList)
            moKeyConvPairs = Value
        End Set

    End Property

    Public Property OTObjects() As String()
        Get
            Return masOTObjects
        End Get

        Set(ByVal Value As String())
            masOTObjects = Value
        End Set

    End Property


    ' Added at 0.1.4.07
    Public Property FunctName() As String
        Get
            Return msFuncHeader
        End Get

        Set(ByVal Value As String)
            msFuncHeader = Value
        End Set

    End Property

    ''' <summary>
    ''' Gets and sets msFootage, the text written after the main code and the Return line.
    ''' </summary>
    Public Property ReturnType() As String
        Get
            Return msFootage
        End Get

        Set(ByVal Value As String)
            msFootage = Value
        End Set

    End Property

    Public ReadOnly Property Parameters() As String()
        Get
            Return moParaParser.Parameters ' Parameters               
        End Get
    End Property


#End Region

#Region " Overloading Instructor "
    Friend Sub New()
        moExpParser = New CExpParser
        moErrors = New ArrayList

        ' Variables to hold results
        moBarArrVarList = New SortedList(New CaseInsensitiveComparer)
        moRelaExp = New SortedList(New CaseInsensitiveComparer)
        moVarFunc = New ArrayList

        moExpFunc = New SortedList(New CaseInsensitiveComparer)
        moVarList = New SortedList(New CaseInsensitiveComparer)
        moArrVarList = New SortedList(New CaseInsensitiveComparer)
        moInitInDecl = New SortedList(New CaseInsensitiveComparer)

        moNNumVarList = New SortedList(New CaseInsensitiveComparer)
        moArrVarNamesList = New SortedList(New CaseInsensitiveComparer)
        moAloneVars = New SortedList(New CaseInsensitiveComparer)
        moConstVars = New ArrayList
        moPassedinVars = New ArrayList
        moKeysToLoop = New ArrayList
        moIgnoreList = New ArrayList

        moTempCode = New SortedList(New CaseInsensitiveComparer)
        moOriExpList = New SortedList(New CaseInsensitiveComparer)
        moKeyWordTable = New SortedList(New CaseInsensitiveComparer)

        ' for Loops 
        moSortedInitLineTable = New SortedList(New CaseInsensitiveComparer)
        moSortedLargeFnLineTable = New SortedList(New CaseInsensitiveComparer)
        moSortedReturnLineTable = New SortedList(New CaseInsensitiveComparer)
        moSortedCodeLineTable = New SortedList(New CaseInsensitiveComparer)
        moSortedFootageLineTable = New SortedList(New CaseInsensitiveComparer)
        moSortedLoopHeadLineTable = New SortedList(New CaseInsensitiveComparer)
        moSortedInnerLoopLineTable = New SortedList(New CaseInsensitiveComparer)
        moSortedLoopBodyLineTable = New SortedList(New CaseInsensitiveComparer)
        moSortedIndFnNameAndLine = New SortedList(New CaseInsensitiveComparer)

        ' 0.0.4.3, Added to count function arguments, used to handle GetLastActionFailureInfo
        moFnArgs = New SortedList(New CaseInsensitiveComparer)

        ' 0.0.4.9, Added to hold the generated variables during Assignment equation
        moVarIIFs = New SortedList(New CaseInsensitiveComparer)

        ' 0.0.4.5 moved to the top for clean up 
        mnNewLineNumbCounter = 0

        ' Added at 0.1.5.51
        moVarDeclaredForBar = New ArrayList

        ' moSortedLineNumTable and mnNewLineNumbCounter are Shared, so constructing any parser
        ' resets the line map and the counter for every instance. CleanAll resets neither, so a
        ' second PreProcess on the same instance keeps counting from where the first run stopped.
        If moSortedLineNumTable Is Nothing Then
            moSortedLineNumTable = New SortedList(New CaseInsensitiveComparer)
        Else
            moSortedLineNumTable.Clear()
        End If
        moReadAssebmly = New CReadAssembly(AppPath & masLanguageDll(0))
    End Sub

    Friend Sub New(ByVal delIsValidKeyword As CIDE.DelegateIsValidKeyword, _
                   ByVal delGetOriFnPrototype As CIDE.DelegateGetOriFunctionPrototype, _
                   ByVal delGetRealFunctName As CIDE.DelegateGetRealFuncName)
        ' Runs first so the collections exist and the shared line table is reset before the
        ' delegates are stored.
        Me.New()
        mdelGetOriFnPrototype = delGetOriFnPrototype
        mdelIsValidKeyword = delIsValidKeyword
        mdelGetRealFnName = delGetRealFunctName
    End Sub
#End Region

#Region " Init "
    ''' <summary>
    ''' Add throws on a key that is already present, and moKeyWordTable is never cleared in this
    ''' class, so this may run only once per instance. The comparer is case-insensitive, so "c" and
    ''' "C" are the same key. The current string values are stored, so the global names must be set
    ''' before this runs.
    ''' </summary>
    Private Sub InitKeyWordTable()
        moKeyWordTable.Add("C", msClose)
        moKeyWordTable.Add("H", msHigh)
        moKeyWordTable.Add("L", msLow)
        moKeyWordTable.Add("O", msOpen)
        moKeyWordTable.Add("V", msVol)
        moKeyWordTable.Add("Bar", msBar)
    End Sub

    ''' <summary>
    ''' Must be called before PreProcess, because CleanAll, InitLoopValues and
    ''' InitConstsVarAndNewLineNum all read these names. Call it only once per instance because of
    ''' InitKeyWordTable.
    ''' </summary>
    Friend Sub InitGlobalVariablesNames(ByVal sOpenName As String, _
                                        ByVal sCloseName As String, _
                                        ByVal sHighName As String, _
                                        ByVal sLowName As String, _
                                        ByVal sVolName As String, _
                                        ByVal sBarName As String, _
                                        ByVal sNumRec As String, _
                                        ByVal sFuncname As String)
        msOpen = sOpenName
        msClose = sCloseName
        msHigh = sHighName
        msLow = sLowName
        msVol = sVolName
        msBar = sBarName
        msNumRec = sNumRec
        ' For example "Scripts\MyFn.txt" gives "MyFn", and ParseLine then treats a line "MyFn =
        ' ..." as the Return statement.
        msFuncName = Path.GetFileNameWithoutExtension(sFuncname)

        InitKeyWordTable()
        If moUtils Is Nothing Then moUtils = CParserUtils.GetInstance
        moUtils.KeyWordPairTable = moKeyWordTable
        moUtils.SetBarVarName(msBar)

    End Sub

    Private Sub InitConstsVarAndNewLineNum()
        moConstVars.Add("H")
        moConstVars.Add("C")
        moConstVars.Add("L")
        moConstVars.Add("V")
        moConstVars.Add("O")
        moConstVars.Add("Bar")
        moConstVars.Add(msBar)
        moConstVars.Add(msHigh)
        moConstVars.Add(msLow)
        moConstVars.Add(msOpen)
        moConstVars.Add(msVol)
        moConstVars.Add(msClose)
        moConstVars.Add(msNumRec)

        Dim m As Integer
        Dim nLinesToAdd As Integer
        For m = 0 To moParaParser.Parameters.Length - 1
            moConstVars.Add(moParaParser.Parameters(m))
        Next

        Dim a() As String
        ' Update the CONST variable
        ' To Take care of the extra line: Inputs, and value separated by "|"
        nLinesToAdd = moUtils.CountLines(msFuncHeader)
        ' The counter is advanced by the header's line count because msHeadcode starts with
        ' msFuncHeader.
        mnNewLineNumbCounter += nLinesToAdd

        If moParaParser.GetPlugInCode IsNot Nothing Then

            a = Split(moParaParser.GetPlugInCode, Constants.vbCrLf)
            ' Splitting text that ends in a line break gives an empty last element, so m runs once
            ' per line: "a" & vbCrLf & "b" & vbCrLf splits into 3 parts and loops m = 0 and 1.
            ' Entries are read by index from the shared table, which must already hold at least
            ' that many entries.
            For m = 0 To a.Length - 2
                ' Update the sorted line table by adding the new entries in
                ' sorted order.
                moUtils.UpdateLineTable(CType(moSortedLineNumTable.GetByIndex(m), Integer))
            Next

        End If
    End Sub
#End Region

    Public Function PreProcess(ByVal sPath As String, _
                               ByVal bFile As Boolean, _
                               ByRef oErrors As ArrayList, _
                               ByVal nScriptType As enumVBAScriptType, _
                               ByVal sFunctionNameInitialize As String, _
                               ByVal nStartingLineCount As Integer, _
                               ByVal sFilePath As String _
                               ) As String

        '0.1.5.40
        msFilePath = sFilePath
        CleanAll()

        Dim bStopLooping As Boolean 'Used by exit statement in the program.
        Dim nWholeLine As Integer, nLineNum As Integer, nCount As Integer
        Dim sScript As String
        Dim sOriCode As String

        If bFile Then
            sScript = CParserUtils.LoadFile(sPath)
        Else
            sScript = sPath
        End If

        ' Terminates the last script line like the others, so line-based reading also returns it.
        sScript = sScript & Chr(13) & Chr(10)
        sScript = CParserUtils.ReplaceString(sScript, vbTab, " ")
        sScript = CParserUtils.ReplaceString(sScript, "  ", " ")

        '0.1.5.39 Replace the OT key words with their VBA language equivalents
        sScript = ReplaceKeyPairs(sScript)

        ' Here, we added Chr (13 & 10) to the end of the scripts, we need to clean it up before returning.

        moUtils.InitDelegate(mdelGetRealFnName, mdelGetOriFnPrototype, mdelIsValidKeyword)


        ' sOriCode is taken before underscores are removed and before Bar is replaced. It is
        ' passed with the script to InitLineNumberAndCheckReturn for the line map and the Return
        ' check.
        sOriCode = CleanExpression(sScript, True)

        ' 0.0.3.3
        sScript = moUtils.RemoveUnderScore(sScript)

        'With the script free of underscore, the len of the line could be 
        ' stretched up to 100s of chars (mostly the string validation statement
        ' So we have to stop automating non necessary additional spaces. 
        sScript = CParserUtils.ReplaceString(sScript, "  ", " ")

        '*******************************************************************
        ' Initializing line numbers and declare variables related to line numbers
        '********************************************************************
        If moUtils.InitLineNumberAndCheckReturn(sScript, sOriCode) = False Then
            'to see if the script needs Return statement
            If CParserUtils.NeedReturnStmt(nScriptType) Then
                ' When moUtils already holds errors, HasError hands back its list and the message
                ' is appended to it. A fresh list is created only when there are none.
                If HasError(oErrors) = False Then oErrors = New ArrayList
                oErrors.Add("Missing ""Return"" statement")
                Return Nothing 'Just return, with error(s).
            End If
        Else
            If CParserUtils.NeedReturnStmt(nScriptType) = False Then
                If HasError(oErrors) = False Then oErrors = New ArrayList
                oErrors.Add("Shouldn't have ""Return"" statement")
                Return Nothing
            End If
        End If

        ' Added at 0.09
        moUtils.KeyWordPairTable = moKeyWordTable 'this will init the moReverseTable in moUtil.
        moOriFile = moUtils.OriFile

        '*****************************************************************************************
        ' Modifications to remove instances of Bar
        ' Modifying the script itself, so all the variables are fitted in the new script file.
        '*****************************************************************************************
        Dim sNewLoopVar As String

        ' This loop variable name replaces every Bar in the script and is declared in msHeadcode
        ' further down. ReplaceBar must run before ReplaceCombinedOpts and ReverseBack, which work
        ' on the replaced text.
        sNewLoopVar = CParserUtils.TempVarName(mnVarNum, False, True)
        moKeysToLoop.Add(sNewLoopVar)
        sScript = moUtils.ReplaceBar(sScript, sNewLoopVar)
        moUtils.SetBarReplacementVarName(sNewLoopVar)

        sScript = ReplaceCombinedOpts(sScript, False)

        sScript = moUtils.ReverseBack(sScript)


        'Stop scripts need to stop when the condition is met by the first record starting from 
        'the last record. This variable checks if the script is of type Stop, need to treat in
        'in special way.
        'Note: As each of them needs to be handled in a special way, so we have one variable for
        'each type. Although for the time being, we just have mbStopType need to be worried 
        'about. Whenever a variable is added in the future, the logic is needed to be 
        'checked to check if they need to be added anywhere in this function.
        InitLoopValues(nScriptType)

        moParaParser.Utils = moUtils
        moExpParser.Utils = moUtils
        InitParamParserAndPlotLineNames(sFunctionNameInitialize, sScript, nScriptType)
        ' InitParamParserAndPlotLineNames reports plot-line errors only through moUtils and exits
        ' early, so this check is what stops conversion.
        If HasError(oErrors) Then Return Nothing

        sScript = moParaParser.ParseDirectives(sScript, nStartingLineCount)

        msHeadcode &= msFuncHeader & moParaParser.GetPlugInCode

        ' Runs after msHeadcode holds the header and plug-in code, matching the lines it adds to
        ' the counter.
        InitConstsVarAndNewLineNum()
        ParseFnPrototype()

        'Collecting the variable names for each of the array variables which are declared
        'in this function. Tehre are three categorys:1. Declared in "Dim" statement similar as
        'other variables. 2. Declared in "ReDim" statement with size not 0 and 3. Declared in
        '"SimArray" statement.
        If CreateVarArrayList() Then
            ' Giving the settings to the Expression parser
            moExpParser.Parameters = moParaParser.Parameters()
            moExpParser.ArrayVariableLink = moArrVarList
            moExpParser.ArrayVariableNames = moArrVarNamesList
            moExpParser.VariableList = moVarList

            msReturnVarName = CreateRightReturnType(nScriptType) 'Output variable name

            'New line added in function header and parameters
            msHeadcode &= Constants.vbTab & "Dim " & sNewLoopVar & " as Integer" & Constants.vbCrLf
            ' Keeps the counter in step with the Dim line just appended. Every line added to the
            ' generated text needs a matching increment, or the mapped line numbers shift.
            mnNewLineNumbCounter += 1

            ' Start Parsing
            ' Upgraded to allow Plugin code at 0.1
            'Initialize the global and function prototype parts!
            '**************************************************
            ' MAIN PROCESS
            ' sScript loaded the original script, parsed as we go and converted into msCode!
            '**************************************************
            If sScript IsNot Nothing Then
                sScript = ParseAllExpressions(sScript, sNewLoopVar)
            End If

            ' Single Line conversion
            Dim sLines As String
            If sScript IsNot Nothing Then
                sLines = moUtils.ReadLine(sScript, nWholeLine, nCount)

                Do While sLines IsNot Nothing
                    ' The nCount returned by ReadLine is added on top of the one line read, then
                    ' zeroed so it is counted only once.
                    mnLineCounter += 1 + nCount ' Added the linecounter update 
                    mnOriLineNum += nCount
                    nCount = 0

                    If nLineNum = 0 Then
                        mnOriLineNum += 1
                    End If

                    ' Take steps to collecting line numbers before handling each line
                    sLines = ParseLine(sLines, sNewLoopVar, True, bStopLooping)

                    If HasError(oErrors) Then Return Nothing

                    ' Added this condition at 0.1.5.49 to solve the issues with shifted 
                    ' line numbers introduced by the problems of looper where it sand the 
                    ' last line as part of the loop span. 
                    If bStopLooping Then
                        ' A set bStopLooping (ParseLine's bError, for example unmatched
                        ' parentheses after break or debugmsg) ends conversion with Nothing.
                        Return Nothing
                    End If

                    ' For Loop Special handling: When a loop sparn more than one line, all 
                    ' of the element need to be in msLoopBody
                    If sLines IsNot Nothing AndAlso sLines.Length > 0 Then
                        ' While mbLoopFlag is set, a line goes only into msLoopBody. It reaches
                        ' msCode later as part of the wrapped loop, never on its own.
                        If mbLoopFlag Then
                            ' Saving code in msLoopBody for loop handling
                            msLoopBody &= Constants.vbTab & sLines.Trim & Constants.vbCrLf

                            ' Save to Loop Body table 
                            ' 0.0.4.7 Fixed bug
                            UpdateTableFromCode(EnumLocalTables.LoopBody, mnOriLineNum, sLines.Trim & vbCrLf)
                        End If

                        ' Check if the current line is the last line need to parse before seeing
                        ' continue statement, then the program need to move to the next record.
                        ' Updated at 0.1.5.49
                        If mnLineCounter = mnEndLine Then
                            mbLoopFlag = False
                        End If

                        '0.1.5.39 Moved the existing condition & statement of mbLoopFlag to the CLangParser level
                        ' what to pass the lead for handling language specfic syntax of expressions to OTVBA2008
                        If mbLoopFlag = False Then
                            ' To check if it's the end of the statement list for the current loop
                            ' Either the next statement is not an Expression, or the next Expression
                            ' is a new line before outputing the lines. 
                            If isANewLoop() Then
                                Dim sCleanCode As String
                                ' Prepare the equation for looping statements
                                ' Take out "" for ParseEquation  
                                sCleanCode = WrapEquation(msLoopBody, sNewLoopVar, False, True, False).Trim & vbCrLf

                                ' 0.1.5.4
                                msLoopBody = Nothing
                                ClearLocalTable(EnumLocalTables.LoopBody)

                                mnEndLine = 0 ' Reset the value to 0

                                ' The current line is already inside msLoopBody and would
                                ' otherwise be written twice.
                                sLines = Nothing ' This statement has been added to msLoopBody and no longer need to be appended to targeted script(msCode)

                                msCode &= Constants.vbTab & sCleanCode

                                '0.1.5.6
                                If Not sCleanCode.EndsWith(Constants.vbCrLf) Then
                                    msCode &= Constants.vbCrLf
                                End If
                            End If

                            ' Save everything to msCode (targeted script) if any changes are necessary,
                            ' have to make according changes to corresponding variables 
                            ' Removed unnecessary field update: "moLineNumbers" at 0.0.4.1
                            If sLines IsNot Nothing Then
                                ' Only StopLongLoss sets mbStopType. In those scripts, lines that
                                ' mention _NALoopVar are wrapped on their own, outside any loop
                                ' body.
                                If mbStopType AndAlso sLines.IndexOf("_NALoopVar") <> -1 Then
                                    sLines = WrapEquation(sLines, sNewLoopVar, True, False, False)
                                End If

                                ' Every piece appended to msCode must end with vbCrLf. Otherwise
                                ' the next piece joins its line and the line map shifts.
                                If sLines.EndsWith(Constants.vbCrLf) = False Then
                                    sLines &= Constants.vbCrLf
                                End If

                                msCode &= Constants.vbTab & sLines

                                ' Update the table for holding lines of main code
                                ' Modified to fix mnOriLineNum as oppose to mnLineCounter at 0.0.4.9 
                                ' 0.4.7, Moved to the last to avoid overwriting the line numbers by Inner Loop
                                UpdateTableFromCode(EnumLocalTables.MainCode, mnOriLineNum, sLines)
                            End If
                        End If
                    ElseIf mbLoopFlag = False AndAlso msLoopBody IsNot Nothing Then
                        ' Last line is part of a loop, so is this line, we need to add the loop code before
                        ' adding the current line into main code (msCode)

                        Dim sCleanCode As String
                        ' Prepare the equation for looping statements
                        sCleanCode = WrapEquation(msLoopBody, sNewLoopVar, False, True, False).Trim & vbCrLf

                        'Now Save Loop code to final destination:msCode
                        msCode &= Constants.vbTab & sCleanCode

                        If Not sCleanCode.EndsWith(Constants.vbCrLf) Then
                            msCode &= Constants.vbCrLf
                        End If

                        ' 0.0.4.1 reordered fields in moLineNum and removed none necessary condition
                        ' Reset all the variables while leaving the loop!! (0.0.3.7)
                        msLoopBody = Nothing
                        ClearLocalTable(EnumLocalTables.LoopBody)

                        mnEndLine = 0
                        mbLoopFlag = False
                        ' End of the last section of Loop Handling 2
                    End If

                    sLines = moUtils.ReadLine(sScript, nWholeLine, nCount)
                Loop
            End If
        End If

        If HasError(oErrors) Then
            ' 0.09 Added so that this file can be used as library for other applications.
            ' 0.0.2.4, with this added, the intialization part from this function will be eliminated.
            Return Nothing
        End If

        ' Lets finish up!
        FinishUp()
        Return msCode
    End Function

    ''' <summary>
    ''' As a side effect, this refreshes moErrors from moUtils.ErrorList and, when errors exist,
    ''' replaces the caller's oErrors with that list.
    ''' </summary>
    Private Function HasError(ByRef oError As ArrayList) As Boolean
        moErrors = moUtils.ErrorList
        If (Not (moErrors Is Nothing)) AndAlso moErrors.Count > 0 Then
            oError = moErrors ' Preparing for going back to the UI inscance
            Return True ' Found some errors, so return right away.
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Assembles the final text in this order: parameter FunctionCode, msHeadcode, a blank line,
    ''' initialization, loop header, main code, optional Return, msFootage, msAppendFootage, then
    ''' expression functions and large functions. Each mnNewLineNumbCounter step matches a line
    ''' added here, and each IntegratePieces call follows its text, so reordering the pieces shifts
    ''' the line map.
    ''' </summary>
    Private Sub FinishUp()
        ' Sub to display result statemens
        Dim sInsertLoop As Boolean = False
        Dim nLineNum As Integer
        Dim sMainMSCode As String

        sMainMSCode = msCode
        msCode = " "

        'Add global function calls to head of the script
        If (msGlobalFnCalls IsNot Nothing) AndAlso msGlobalFnCalls.Length > 0 Then
            ' Pending global calls go into the header, together with their line count.
            nLineNum = moUtils.CountLines(msGlobalFnCalls)
            msHeadcode &= msGlobalFnCalls
            mnNewLineNumbCounter += nLineNum
        End If

        ' First Part of the function
        ' Removed the insertion of initialization statement here

        mnNewLineNumbCounter += 1

        'Add the Begin part
        msCode = msInitialization & msLoopHeader & Constants.vbCrLf

        ' Save data to tables: EnumLocalTables.InitTable, 
        '                      EnumLocalTables.LoopHeader

        IntegratePieces(EnumLocalTables.InitTable) ' Intialization & Declaration
        IntegratePieces(EnumLocalTables.LoopHeader) ' Loop Header Line

        mnNewLineNumbCounter += 1

        ' Insert code to declare variables before the sMSCode part!
        msCode = msHeadcode & Constants.vbCrLf & msCode
        msCode &= sMainMSCode
        msCode = moParaParser.FunctionCode & msCode

        ' Save data to tables: EnumLocalTables.MainCode
        IntegratePieces(EnumLocalTables.MainCode) ' Main Code

        If mbHasReturn Then
            ' Display scripts never get a Return line, even when mbHasReturn is set.
            Select Case mnScriptType
                Case enumVBAScriptType.Display
                    ' Do nothing for this type!
                Case Else
                    msCode &= Constants.vbTab & "Return " & msReturnVarName & Constants.vbCrLf
                    mnNewLineNumbCounter += 1
            End Select

        End If

        ' Added for footage checking
        mnNewLineNumbCounter += 1


        ' Added at 0.0.0.9 only add line footage if it's not empty
        If InStr(msFootage, Constants.vbCrLf) > 0 Then
            mnNewLineNumbCounter += moUtils.CountLines(msFootage)
        End If

        msCode = msCode & Constants.vbCrLf & msFootage & Constants.vbCrLf
        mnNewLineNumbCounter += 1
        msCode = msCode & msAppendFootage & Constants.vbCrLf
        ' End of this section!

        ' Save data to tables: EnumLocalTables.Footage
        IntegratePieces(EnumLocalTables.Footage) ' Footage


        mnNewLineNumbCounter += 1
        ' The part to append all the functions to the script, input globally.
        msCode &= moExpParser.FunctionCodes

        ' UpdateFromExpParser runs after FunctionCodes is appended and before LargeFunctionCodes.
        Me.UpdateFromExpParser()
        msCode &= moExpParser.LargeFunctionCodes

        moExpParser.FunctionCodes = Nothing

    End Sub

    ''' <summary>
    ''' Resets per-run state. It reads msNumRec, so InitGlobalVariablesNames must run first.
    ''' moKeyWordTable, moSortedInitLineTable, mbHasReturn, mbBoolFn and the Shared line table are
    ''' not touched here.
    ''' </summary>
    Private Sub CleanAll()
        ' 0.09 Added so that this file can be used as library for other applications.
        ' Init all the values.
        '**************************************************************************

        msCode = Nothing
        msGlobalParameters = msNumRec & "|"
        mnVarNum = 0
        mnCalls = 0
        msLoopHeader = Nothing
        moIgnoreList.Clear()
        moOriExpList.Clear()
        moErrors.Clear()
        moExpFunc.Clear()
        moFnArgs.Clear()

        mbLoopFlag = False
        mbStopType = False
        mbstructLoop = False
        mnScriptType = 0
        mnEndLine = 0
        mnFootageLineNum = 0
        mnInitLineNum = 0
        mnInnerLoopLineNum = 0
        mnLargeFnLineNum = 0
        mnLineCounter = 0
        mnLoopBodyLineNum = 0
        mnLoopHeadLineNum = 0
        mnCodeLineNum = 0
        mnOriLineNum = 0
        mnReturnLineNum = 0
        mnVarNum = 0

        moAloneVars.Clear()
        moArrVarList.Clear()
        moArrVarNamesList.Clear()
        moBarArrVarList.Clear()
        moConstVars.Clear()
        moInitInDecl.Clear()
        moKeysToLoop.Clear()
        moRelaExp.Clear()

        moSortedFootageLineTable.Clear()
        moSortedIndFnNameAndLine.Clear()
        moSortedInnerLoopLineTable.Clear()
        moSortedLargeFnLineTable.Clear()
        moSortedLoopBodyLineTable.Clear()
        moSortedLoopHeadLineTable.Clear()
        moSortedReturnLineTable.Clear()
        moSortedCodeLineTable.Clear()
        moTempCode.Clear()
        moVarFunc.Clear()
        moVarIIFs.Clear()
        moVarList.Clear()

        msInnerLoopHeader = Nothing
        msLoopBody = Nothing
        msRelaExp = Nothing
        msHeadcode = Nothing
        msGlobalFnCalls = Nothing

        msInitialization = Nothing
        msReturnVarName = Nothing

        moUtils.LoopConditionVariables.Clear()

        msRepeatedCondition = Nothing

        mbRepeatCondition = False

        ' Added at 0.1.5.51
        moVarDeclaredForBar.Clear()

    End Sub

    ''' <summary>
    ''' When plot line names have errors, this logs them and returns before CleanUp and before
    ''' Prefix, Suffix and VarReference are set. PreProcess checks HasError right after.
    ''' </summary>
    Private Sub InitParamParserAndPlotLineNames(ByVal sFunctionNameInitialize As String, _
                                                ByVal sScript As String, _
                                                ByVal nScriptType As enumVBAScriptType)
        'this section is about plotLine names
        Dim asPlotLineNames As String()
        Dim sPlotLineNames As String
        ' Despite its name this is a String. It is Nothing when there is no error and otherwise
        ' holds the text reported; for InvalidInStop that is the keyword.
        Dim nErrorLineCounter As String
        Dim eErrorType As enumErrorFlag
        Dim i As Integer
        Dim sFnHeaderCode As String
        Dim sFnFooterCode As String
        Dim sObjName As String

        sPlotLineNames = Nothing
        asPlotLineNames = CParserUtils.GetPlotLineNames(sScript, nErrorLineCounter, nScriptType, eErrorType)
        If nErrorLineCounter IsNot Nothing Then
            Select Case eErrorType
                Case enumErrorFlag.DuplicatdLineName
                    'This error flag is handled in moUtils.CleanExpression
                    'because it's easier to add to EirrorList from here
                    moUtils.AddToErrors(nErrorLineCounter, "Can't have duplicated line names for different lines", mnOriLineNum)
                Case enumErrorFlag.InvalidInStop
                    moUtils.AddToErrors(nErrorLineCounter, " is invalid in Stop scripts", mnOriLineNum)
                    'nErrorLineCounter contains the KeyWOrd
                Case enumErrorFlag.MissingLineName
                    moUtils.AddToErrors(nErrorLineCounter, " missing plot line name", mnOriLineNum)
            End Select
            Exit Sub
        End If
        ' Quotes and joins the names: {"Fast", "Slow"} gives "Fast", "Slow", and the header line
        ' becomes oPlottable.InitLineNames(2, "Fast", "Slow"). A non-Nothing array must hold at
        ' least one name, because the last element is read at Length - 1.
        If Not (asPlotLineNames Is Nothing) Then
            For i = 0 To asPlotLineNames.Length - 2
                sPlotLineNames &= Chr(34) & asPlotLineNames(i) & Chr(34) & ", "
            Next
            sPlotLineNames &= Chr(34) & asPlotLineNames(asPlotLineNames.Length - 1) & Chr(34)
        End If

        moParaParser.CleanUp()
        '0.0.4.0
        'this section is about the inits for the function
        ' Added prefix and suffix codes to make the script compile-able!

        ' 0.0.5.4 Clean up all the code section, include remove the Prefix and Suffix codes for Parameters.
        ' Create Prefix and Suffix codes for function to be compile-able now.

        sFnHeaderCode = Space(4) & "' Initialization back to OT: parameter information, lines, etc" & vbCrLf & _
            Space(4) & "Public Overloads Sub " & sFunctionNameInitialize & "(ByVal oPlottable As IVBAPlottable)"

        If Not (asPlotLineNames Is Nothing) Then
            sFnHeaderCode = sFnHeaderCode & vbCrLf & Space(8) & "oPlottable.InitLineNames(" & asPlotLineNames.Length _
            & ", " & sPlotLineNames & ")"
        End If

        sFnFooterCode = Space(4) & "End Sub" & Constants.vbCrLf

        sObjName = "oPlottable"
        moParaParser.Prefix = sFnHeaderCode ' sParaCode
        moParaParser.Suffix = sFnFooterCode
        moParaParser.VarReference = sObjName
    End Sub

    ''' <summary>
    ''' Sets the record range the generated loop runs over. Types not listed keep whatever bounds
    ''' moUtils already holds.
    ''' </summary>
    Private Sub InitLoopValues(ByVal nScriptType As enumVBAScriptType)
        mnScriptType = nScriptType
        mbStopType = False
        'Stop scripts need to stop when the condition is met by the first record starting from 
        'the last record. This variable checks if the script is of type Stop, need to treat in
        'in special way.
        Select Case nScriptType
            ' A long stop runs only over the trade, from Signal.EntryRecord to Signal.ExitRecord +
            ' 1. It is the only type that sets mbStopType; StopShortLoss uses 0 to msNumRec.
            Case enumVBAScriptType.StopLongLoss
                moUtils.LoopEndValue = "Signal.ExitRecord + 1"
                moUtils.LoopInitValue = "Signal.EntryRecord "
                mbStopType = True
            Case enumVBAScriptType.Display
                ' Display starts one record before msNumRec instead of at 0.
                moUtils.LoopEndValue = msNumRec
                moUtils.LoopInitValue = msNumRec & "-1"
            Case enumVBAScriptType.Pricer
                moUtils.LoopEndValue = msNumRec
                moUtils.LoopInitValue = "_StartRec"
            Case enumVBAScriptType.Dialogue, enumVBAScriptType.Formula, enumVBAScriptType.Indicator
                moUtils.LoopEndValue = msNumRec
                moUtils.LoopInitValue = "0"
            Case enumVBAScriptType.Alert, enumVBAScriptType.StopShortLoss, enumVBAScriptType.MACrossover, _
             enumVBAScriptType.Wizard, enumVBAScriptType.PrefIndicator
                moUtils.LoopEndValue = msNumRec
                moUtils.LoopInitValue = "0"
                ' mbBoolFn is not reset by CleanAll or for other types, so once set it stays True
                ' for later runs on this instance.
                mbBoolFn = True ' all wizards plug-into the entry signal
        End Select

    End Sub

#Region "  Main Process: RINEs "
    ' ***** Main Engine *****
    ' LoadFile loaded file into sScript variable
    ' <<PreProcess>>
    ' ProcessFnDefinition : Start parsing, progress in the below order!
    '         ReadLine: read in one line of the original code.
    '         moParseFnString: parse sub-function
    '         ParseExpression: parse IF/Else if/Else/And, or Or token.
    '         AddLimitToLoop: uses loop to limit the IF 
    ' Save variables to affected variables
    Private Function ParseLine(ByVal sLine As String, _
                            ByVal sVarName As String, _
                            ByVal bEquation As Boolean, _
                            ByRef bError As Boolean) As String

        Dim nEqualPOs As Integer
        Dim sFuncName, sWholeLine As String

        Dim sExpLine As String
        Dim sEquation As String
        Dim sExp As String = ""

        ' The order of the checks matters: blank line, comment, subroutine, declaration, special
        ' handling, then the call, Return and assignment forms.
        If sLine = "" Then
            Return ""
        End If

        ' Comment lines, even indented ones, go into msHeadcode rather than the main code, and
        ' each one is counted as a header line.
        If sLine.Replace(" ", "").StartsWith("'") Then
            msHeadcode &= Constants.vbTab & sLine & Constants.vbCrLf
            mnNewLineNumbCounter += 1
            Return ""
        End If

        If CheckSubRoutines(sLine) Then Return Nothing ' Utility to check if they are subs.

        ' A line starting with the word "Dim" or "ReDim" in any case is handled as a
        ' declaration and produces no code here.
        If moUtils.IsBeginKeyword(sLine, "Dim", mnOriLineNum) OrElse moUtils.IsBeginKeyword(sLine, "ReDim", mnOriLineNum) Then
            ' Parse variable declaration
            ParseVarDecl(sLine, sVarName) ' Get all the locally declared variables
            Return Nothing
        End If

        ' First, moved the lines from the end of msGlobalFnCalls in previous line
        '  to the end of msHeadcode
        msHeadcode &= msGlobalFnCalls
        mnNewLineNumbCounter += moUtils.CountLines(msGlobalFnCalls)
        msGlobalFnCalls = ""

        sWholeLine = sLine
        sLine = CleanExpression(sLine, True)
        sLine = CParserUtils.ReformatString(sLine)

        ' The first "=" splits the target from the expression. For "MyFn = C > O" this gives 5,
        ' and sFuncName is "MyFn ".
        nEqualPOs = sLine.IndexOf("="c)

        ' 0.1.6.4, simply keep the scripts starting with functions names!  
        If IsSpecialHandle(sLine, sVarName, nEqualPOs, sWholeLine, sExp, bError) Then
            Return sExp
        Else
            ' Continue to process the lines!
            If moUtils.IsBeginKeyword(sLine, "break", mnOriLineNum) OrElse moUtils.IsBeginKeyword(sLine, "debugmsg", mnOriLineNum) Then
                If sLine.IndexOf("("c) > 0 Then
                    If CParserUtils.FindClosingPosition(sLine, sLine.IndexOf("("c)) > 0 Then
                        sLine = ParseExpression(sLine, sVarName, sExpLine, False)
                        sLine = IIf(sExpLine Is Nothing, "", sExpLine & Constants.vbTab) & sLine
                        ' First inserting the generated expression, then the line!
                        Return sLine
                    End If

                End If

                bError = True
                moUtils.AddToErrors(sLine, "Non-matching parentheses", mnLineCounter)
                Return sLine
            End If

            If nEqualPOs = -1 Then
                ' No assignment or boolean
                ' can be only a Function with possible Expressions in the inputs
                ' to be processed!
                sLine = ParseExpression(sLine, sVarName, sExpLine, False)
                sLine = IIf(sExpLine Is Nothing, "", sExpLine & Constants.vbTab) & sLine
                ' First inserting the generated expression, then the line!

                Return sLine
            End If

            sFuncName = sLine.Substring(0, nEqualPOs)

            ' A line that assigns to the script's own file name is its Return statement. The text
            ' left of the first "=" is trimmed and compared case-insensitively with msFuncName.
            If Not (msFuncName Is Nothing) AndAlso StrComp(sFuncName.Trim, msFuncName.Trim, CompareMethod.Text) = 0 Then
                'Return statement encountered, handle it
                sExp = HandleReturn(sLine, sVarName, sWholeLine, sVarName)
                Return sExp
            End If
            'Equation without if/else, and/or
            sEquation = ParseEquation(sLine, sVarName, bEquation)
            Return sEquation
        End If
    End Function

#End Region

End Class
