' Turns the text of a VB-style script into a tree of statement objects. Public Tokenize seeds a
' case-insensitive variable table; the private Tokenize trims lines, joins ' _' continuations,
' classifies lines and splits them on ':', checks nesting, parentheses and quotes, then
' TokenizeLines builds statements, recursing through the block tokenizers for each body.
' Expressions go from words to reverse Polish tokens to CExpr trees. Declarations and #Param lines
' extend the table, so a name is a variable only after its declaring line; errors go to
' oInfo.oStatus, whose bOK flag the loops check. Option Compare Text makes string comparisons
' case-insensitive.
Option Compare Text

Imports System.IO

'----------------------------------------------------------------------------
' Module         : CTokenize
' Description    : Tokenize VBA code and parse it into statements
'----------------------------------------------------------------------------

Friend Class CTokenize
    ''' <summary>
    ''' Categories of reverse Polish tokens made by ConvertToRPN. ConvertRPNToExpr turns numeric and
    ''' string-literal tokens into literals, variables into variable references, operators into
    ''' operator nodes and functions into calls.
    ''' </summary>
    Private Enum enuTokenType
        enuNumeric
        enuVariable
        enuFunction
        enuOperator

        enuStringLiteral
    End Enum

    ''' <summary>
    ''' One token of the reverse Polish sequence. ConvertToRPN builds these in output order, and it
    ''' also keeps pending operators, function names and '(' markers on its stack in the same form.
    ''' </summary>
    Private Structure TypeRPN
        Public sToken As String
        Public nType As enuTokenType
        ''' <summary>
        ''' Argument count for a function token. ConvertToRPN writes it when the call's closing ')'
        ''' is read, and ConvertRPNToExpr takes exactly this many preceding operands. It stays 0 for
        ''' other tokens and for a bare name written without parentheses.
        ''' </summary>
        Public nNumArguments As Integer

        Public Sub New(ByVal sToken As String, ByVal nType As enuTokenType)
            Me.New(sToken, nType, 0)
        End Sub

        Public Sub New(ByVal sToken As String, ByVal nType As enuTokenType, ByVal nNumArguments As Integer)
            Me.sToken = sToken
            Me.nType = nType
            Me.nNumArguments = nNumArguments
        End Sub
    End Structure

    ''' <summary>
    ''' Classification of one source line, chosen by DetermineVBStatements from its leading
    ''' keywords. ValidateStructure checks how the block openers and closers pair up, and
    ''' TokenizeLines dispatches on it. The values from enuContinue onward exist only so that those
    ''' keywords can be rejected with a specific message.
    ''' </summary>
    Private Enum enuVBStatements
        enuUnknown
        enuDeclaration

        enuIfThenSingleLine
        enuIfThen
        enuIfElse
        enuIfElseIf
        enuEndIf

        enuSelect
        enuCase
        enuCaseElse
        enuExitSelect
        enuSelectEndSelect

        enuFor
        enuForEach
        enuExitFor
        enuNext

        enuWhile
        enuExitWhile
        enuEndWhile

        enuDoWhile
        enuDoUntil
        enuExitDo
        enuLoop
        enuDo
        enuLoopWhile
        enuLoopUntil

        enuComment
        enuEmptyLine
        enuReturn

        enuCallStatement
        enuAssignment
        enuPragma

        ' Not allowed commands in the script language, just generates error message
        enuContinue
        enuGoto
        enuWith
        enuSynchLock
        enuUsing

        enuTry
        enuCatch
        enuFinally
        enuEndTry

        enuResume
        enuOnError
    End Enum

    ''' <summary>
    ''' Entry point. It seeds the variable table, tokenizes the whole script, then rewrites the
    ''' finished tree in two passes: function names and arguments first, Bar offsets second. When an
    ''' error is caught before tokenizing, the result is an empty CStatements, and the caller reads
    ''' oInfo.oStatus for the outcome.
    ''' </summary>
    Public Shared Function Tokenize(ByVal sCode As String, ByVal oInfo As CParseInfo) As CStatements
        ' The comparer makes variable lookups ignore case, so "close" and "Close" are the same
        ' key. FixVariableCase later returns the spelling stored in the TypeDeclInfo.
        Dim colVars As New SortedList(Of String, TypeDeclInfo)(StringComparer.CurrentCultureIgnoreCase)
        SetDefaultVariables(colVars, oInfo.oReturnType)

        Dim oVBA As CStatements = Tokenize(sCode, colVars, oInfo)
        ' The post passes run here, once, after the whole tree exists. The private overload is
        ' also re-entered for single-line If bodies, and it does not run them.
        FixFunctionNames(oVBA, oInfo.delTranslate)
        FixBarDereference(oVBA)

        Return oVBA
    End Function

    ''' <summary>
    ''' Runs the full pipeline on a piece of text: line reading, continuation joining,
    ''' classification, validation and statement building. It shares colVars and oInfo with its
    ''' caller, so declarations made inside a single-line If body, which comes through here again,
    ''' stay visible afterwards.
    ''' </summary>
    Private Shared Function Tokenize(ByVal sCode As String, ByVal colVars As SortedList(Of String, TypeDeclInfo), _
                             ByVal oInfo As CParseInfo) As CStatements
        Dim asLines() As String
        Dim anStatements() As enuVBStatements = Nothing
        Dim anLineNumber() As Integer
        Dim nNumLines As Integer
        Dim i As Integer
        Dim nStartLine As Integer

        ' Count lines
        oInfo.oStatus.bOK = True
        ' The status is reset on every call, including the nested calls that GetIfExpressions
        ' makes for single-line If bodies. An error from an earlier call must therefore be acted
        ' on before the next call here.
        oInfo.oStatus.nLine = -1
        oInfo.oStatus.sErrorMsg = Nothing

        ' A first pass only counts lines so that the arrays can be sized exactly. A StringReader
        ' cannot rewind, so a fresh reader is opened for the second pass.
        Dim sr As New StringReader(sCode)
        While Not sr.ReadLine Is Nothing
            nNumLines += 1
        End While
        sr.Close()
        sr = New StringReader(sCode)

        ' Read new lines
        ReDim asLines(nNumLines - 1)
        ReDim anLineNumber(nNumLines - 1)
        For i = 0 To nNumLines - 1
            ' Each line is trimmed, which lets later checks test EndsWith and the first word
            ' directly. anLineNumber starts as the identity map from array index to source line.
            asLines(i) = sr.ReadLine.Trim
            anLineNumber(i) = i
        Next

        ' If there are lines that end with " _" then appends next line
        For i = nNumLines - 1 To 0 Step -1
            ' The scan runs backwards so that chains merge. With the lines "a = 1 + _", "2 + _"
            ' and "3", the second line first becomes "2 + 3", then the first becomes "a = 1 + 2 +
            ' 3". A line carrying an apostrophe comment outside strings is not treated as
            ' continued.
            If asLines(i).EndsWith("_") AndAlso Not CommentWithinLine(asLines(i)) Then
                If asLines(i).EndsWith(" _") OrElse asLines(i).EndsWith(vbTab & "_") Then
                    asLines(i) = asLines(i).Substring(0, asLines(i).Length - 1)
                    If i + 1 <= nNumLines - 1 Then
                        asLines(i) &= asLines(i + 1)
                        ' The consumed line is blanked rather than removed. Every later line keeps
                        ' its index, so error positions still match the source, and a blank line
                        ' classifies as an empty line.
                        asLines(i + 1) = ""
                    End If
                Else
                    ' An underscore glued to the character before it, as in a line ending with
                    ' "x_", is rejected here instead of being joined.
                    SetStatus(oInfo, i, "Space or tab is required before '_' character!")

                    Return New CStatements
                End If
            End If
        Next

        ' Determine line type
        anStatements = DetermineVBStatements(asLines, anLineNumber, oInfo)
        ' Validation runs over the whole script before any statement is built, so the block
        ' tokenizers below only see scripts whose openers and closers already pair up.
        If ValidCode(anStatements, asLines, anLineNumber, oInfo) = False Then
            Return New CStatements
        End If

        ' Tokenize lines
        nStartLine = 0
        ' asLines.Length is used here rather than nNumLines because DetermineVBStatements may have
        ' grown the array while splitting lines on ':'.
        Return TokenizeLines(asLines, anStatements, nStartLine, asLines.Length - 1, colVars, 0, oInfo)
    End Function

    ''' <summary>
    ''' Classifies every line by its first one or two words. Through ProcessLineSeparator it also
    ''' splits a line at its first top-level ':' into two array entries. The arrays are ByRef
    ''' because that split replaces them with longer ones, and the caller must see the new arrays.
    ''' </summary>
    Private Shared Function DetermineVBStatements(ByRef asLines() As String, _
                                          ByRef anLineNumber() As Integer, _
                                          ByVal oInfo As CParseInfo) As enuVBStatements()
        Dim sComment As String = ""
        Dim anSyntax() As enuVBStatements
        ReDim anSyntax(asLines.Length - 1)
        Dim i As Integer
        Dim j As Integer
        Dim asWords() As String

        i = 0
        ' The length is re-read on every pass, so a line inserted by a ':' split is classified on
        ' the next iteration. The loop also ends once oInfo.oStatus.bOK turns False.
        Do While i < asLines.Length AndAlso oInfo.oStatus.bOK
            asWords = GetWords(asLines(i), sComment)

            If asWords.Length > 0 Then
                ' Under Option Compare Text these cases ignore case, so "dim" or "END IF" classify
                ' the same as their usual spelling.
                Select Case asWords(0)
                    Case "Dim", "Const"
                        anSyntax(i) = enuVBStatements.enuDeclaration
                    Case "Call"
                        anSyntax(i) = enuVBStatements.enuCallStatement
                    Case "Return"
                        anSyntax(i) = enuVBStatements.enuReturn

                    Case "If"
                        ' "If x Then y = 1" on one line is a complete statement. An If whose Then
                        ' ends the line, or is followed by ':', opens a block that needs End If.
                        If IsIfSingleLine(asWords) Then
                            anSyntax(i) = enuVBStatements.enuIfThenSingleLine
                        Else
                            anSyntax(i) = enuVBStatements.enuIfThen
                        End If
                    Case "Else"
                        anSyntax(i) = enuVBStatements.enuIfElse
                        ' "Else If" written as two words is treated exactly like "ElseIf".
                        If asWords.Length >= 2 AndAlso asWords(1) = "If" Then
                            anSyntax(i) = enuVBStatements.enuIfElseIf
                        End If
                    Case "ElseIf"
                        anSyntax(i) = enuVBStatements.enuIfElseIf
                    Case "End"
                        ' 'End' alone, or 'End' with an unsupported second word, records an error
                        ' and leaves the entry at its default, enuUnknown.
                        If asWords.Length >= 2 Then
                            Select Case asWords(1)
                                Case "If"
                                    anSyntax(i) = enuVBStatements.enuEndIf
                                Case "While"
                                    anSyntax(i) = enuVBStatements.enuEndWhile
                                Case "Select"
                                    anSyntax(i) = enuVBStatements.enuSelectEndSelect

                                Case "Try"
                                    anSyntax(i) = enuVBStatements.enuEndTry

                                Case Else
                                    SetStatus(oInfo, i, "'End' statement not valid (" & "'" & asWords(1) & "')" & ".")
                            End Select
                        Else
                            SetStatus(oInfo, i, "'End' must be followed by 'If', 'While' or 'Select'.")
                        End If

                    Case "For"
                        If asWords.Length >= 2 AndAlso asWords(1) = "Each" Then
                            anSyntax(i) = enuVBStatements.enuForEach
                        Else
                            anSyntax(i) = enuVBStatements.enuFor
                        End If
                    Case "Next"
                        anSyntax(i) = enuVBStatements.enuNext

                    Case "Do"
                        If asWords.Length >= 2 AndAlso asWords(1) = "While" Then
                            anSyntax(i) = enuVBStatements.enuDoWhile
                        ElseIf asWords.Length >= 2 AndAlso asWords(1) = "Until" Then
                            anSyntax(i) = enuVBStatements.enuDoUntil
                        Else
                            anSyntax(i) = enuVBStatements.enuDo
                        End If
                    Case "Loop"
                        If asWords.Length >= 2 AndAlso asWords(1) = "While" Then
                            anSyntax(i) = enuVBStatements.enuLoopWhile
                        ElseIf asWords.Length >= 2 AndAlso asWords(1) = "Until" Then
                            anSyntax(i) = enuVBStatements.enuLoopUntil
                        Else
                            anSyntax(i) = enuVBStatements.enuLoop
                        End If
                    Case "While"
                        anSyntax(i) = enuVBStatements.enuWhile
                    Case "Select"
                        anSyntax(i) = enuVBStatements.enuSelect
                    Case "Case"
                        If asWords.Length >= 2 AndAlso asWords(1) = "Else" Then
                            anSyntax(i) = enuVBStatements.enuCaseElse
                        Else
                            anSyntax(i) = enuVBStatements.enuCase
                        End If

                    Case "Exit"
                        If asWords.Length >= 2 Then
                            Select Case asWords(1)
                                Case "Do"
                                    anSyntax(i) = enuVBStatements.enuExitDo
                                Case "For"
                                    anSyntax(i) = enuVBStatements.enuExitFor
                                Case "While"
                                    anSyntax(i) = enuVBStatements.enuExitWhile
                                Case "Select"
                                    anSyntax(i) = enuVBStatements.enuExitSelect

                                Case Else
                                    SetStatus(oInfo, i, "'Exit' statement not valid (" & "'" & asWords(1) & "')" & ".")
                            End Select
                        Else
                            SetStatus(oInfo, i, "'Exit' must be followed by 'Do', 'While', 'For' or 'Select'.")
                        End If

                    ' GetWords splits '#' off as a word of its own, so a directive such as
                    ' "#Param" arrives as "#" followed by "Param". Only the names listed below are
                    ' accepted; TokenizePragma interprets them later.
                    Case "#"
                        If asWords.Length >= 2 Then
                            Select Case asWords(1)
                                Case "Indicator", "System", "Stop", "NamedFormula", "Float", "Boolean", "Filter", _
                                    "ColorCharts", "TradePlans", "TechnicalFormula", "Measurement", "OmniPilot", _
                                    "PARAM", "Description", "ShortName"
                                    anSyntax(i) = enuVBStatements.enuPragma
                                Case Else
                                    SetStatus(oInfo, i, "Invalid '#' directive ('#" & asWords(1) & "')!")
                            End Select
                        Else
                            SetStatus(oInfo, i, "Invalid '#' directive!")
                        End If

                    Case "Continue"
                        anSyntax(i) = enuVBStatements.enuContinue
                    Case "GoTo"
                        anSyntax(i) = enuVBStatements.enuGoto
                    Case "SynchLock"
                        anSyntax(i) = enuVBStatements.enuSynchLock
                    Case "With"
                        anSyntax(i) = enuVBStatements.enuWith
                    Case "Using"
                        anSyntax(i) = enuVBStatements.enuUsing

                    Case "Try"
                        anSyntax(i) = enuVBStatements.enuTry
                    Case "Catch"
                        anSyntax(i) = enuVBStatements.enuCatch
                    Case "Finally"
                        anSyntax(i) = enuVBStatements.enuFinally

                    ' Any line starting with 'On' is classed as On Error, whatever follows, so it
                    ' is rejected during validation.
                    Case "On"
                        anSyntax(i) = enuVBStatements.enuOnError
                    Case "Resume"
                        anSyntax(i) = enuVBStatements.enuResume

                    Case Else
                        ' A line with no leading keyword is an assignment when a top-level '=' or
                        ' compound-operator word appears after its first word; otherwise it is a
                        ' procedure call. The index that IsAssignment returns is not needed here
                        ' and is discarded.
                        If IsAssignment(asWords, j) Then
                            anSyntax(i) = enuVBStatements.enuAssignment
                        Else
                            anSyntax(i) = enuVBStatements.enuCallStatement
                        End If
                End Select

                ' This runs after classification, so the single-line If decision is already stored
                ' in anSyntax. For other lines, the part after ':' becomes a new entry that is
                ' classified next.
                ProcessLineSeparator(asWords, sComment, i, asLines, anLineNumber, anSyntax)
            Else
                ' A line with no words had only a comment or nothing at all. GetWords has already
                ' moved any comment text into sComment.
                If sComment.Length > 0 Then
                    anSyntax(i) = enuVBStatements.enuComment
                Else
                    anSyntax(i) = enuVBStatements.enuEmptyLine
                End If
            End If

            i += 1
        Loop

        Return anSyntax
    End Function

    ''' <summary>
    ''' Splits line nLine at its first ':' word. The left part stays in place, and the right part,
    ''' with the line's comment appended, becomes a new line right after it. Only asLines and
    ''' anLineNumber entries need shifting; anStatements entries after nLine have not been
    ''' classified yet, so growing that array is enough.
    ''' </summary>
    Private Shared Sub ProcessLineSeparator(ByVal asWords() As String, _
                                    ByVal sComment As String, _
                                    ByVal nLine As Integer, _
                                    ByRef asLines() As String, _
                                    ByRef anLineNumber() As Integer, _
                                    ByRef anStatements() As enuVBStatements)
        ' Colons in a single-line If belong to its Then part. They are split later, when
        ' GetIfExpressions tokenizes that part as text of its own.
        If anStatements(nLine) <> enuVBStatements.enuIfThenSingleLine Then
            Dim nIndex As Integer = -1
            Dim i As Integer

            ' Get first line separator in string
            For i = 0 To asWords.Length - 1
                If StrComp(asWords(i).Trim, ":", vbTextCompare) = 0 Then
                    nIndex = i
                    Exit For
                End If
            Next

            ' Copy right part if found
            If nIndex >= 0 Then
                ' asLines grows by one, and the other two arrays are then sized to match its new
                ' length.
                ReDim Preserve asLines(asLines.Length)
                ReDim Preserve anLineNumber(asLines.Length - 1)
                ReDim Preserve anStatements(asLines.Length - 1)

                ' Moves every line after nLine down by one, starting from the end so that no entry
                ' is overwritten before it is copied.
                For i = asLines.Length - 2 To nLine + 1 Step -1
                    asLines(i + 1) = asLines(i)
                    anLineNumber(i + 1) = anLineNumber(i)
                Next

                ' For "a = 1 : b = 2 ' note", the words before ':' give "a = 1" for this line, and
                ' the new line is "b = 2 ' note", so the comment stays with the last part.
                asLines(nLine + 1) = (String.Join(" ", asWords, nIndex + 1, asWords.Length - nIndex - 1).Trim & " " & sComment).Trim
                asLines(nLine) = String.Join(" ", asWords, 0, nIndex).Trim
                ' The new entry records nLine as its line number, so errors in the split-off part
                ' report the line it came from.
                anLineNumber(nLine + 1) = nLine
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when a 'Then' word is followed by further words that are not ':' or a
    ''' comment. "If a Then b = 1" gives True; "If a Then" and "If a Then : b = 1" give False. A
    ''' line with no Then at all also gives False and counts as a block If.
    ''' </summary>
    Private Shared Function IsIfSingleLine(ByVal asWords() As String) As Boolean
        Dim nThenIndex As Integer = -1
        Dim i As Integer

        For i = 0 To asWords.Length - 1
            If StrComp(asWords(i).Trim, "Then", vbTextCompare) = 0 Then
                nThenIndex = i
                Exit For
            End If
        Next
        If nThenIndex >= 0 Then
            If nThenIndex < asWords.Length - 1 AndAlso _
                asWords(nThenIndex + 1) <> ":" AndAlso _
                Not IsComment(asWords(nThenIndex + 1)) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Scans the characters, flipping an in-string flag at each double quote, and returns True at
    ''' the first apostrophe met outside a string. A doubled quote inside a literal flips the flag
    ''' twice and leaves it unchanged.
    ''' </summary>
    Private Shared Function CommentWithinLine(ByVal sLine As String) As Boolean
        Dim asChars() As Char = sLine.ToCharArray
        Dim i As Integer
        Dim bWithinString As Boolean

        For i = 0 To asChars.Length - 1
            If asChars(i) = """"c Then
                bWithinString = Not bWithinString
            ElseIf asChars(i) = "'"c AndAlso Not bWithinString Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Runs three checks in order and stops at the first failure, so only one error is reported.
    ''' The order is block structure over the whole script, then parentheses per line, then double
    ''' quotes per line.
    ''' </summary>
    Private Shared Function ValidCode(ByVal anStatements() As enuVBStatements, _
                              ByVal asLines() As String, _
                              ByVal anLineNumber() As Integer, _
                              ByVal oInfo As CParseInfo) As Boolean
        Dim nIndex As Integer

        If ValidateStructure(anStatements, anLineNumber, oInfo, nIndex) = False Then
            Return False
        ElseIf ValidParenthesis(asLines, anLineNumber, oInfo) = False Then
            Return False
        ElseIf ValidDoubleQuotes(asLines, anLineNumber, oInfo) = False Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Checks block nesting recursively. Each frame tracks one open block in enuPrevStatement. When
    ''' another opener appears inside it, a new frame starts at that opener's index and returns once
    ''' it has read the matching closer. nLineIndex is ByRef and shared, so the outer frame resumes
    ''' after the nested block.
    ''' </summary>
    Private Shared Function ValidateStructure(ByVal anStatements() As enuVBStatements, _
                                      ByVal anLineNumber() As Integer, _
                                      ByVal oInfo As CParseInfo, _
                                      ByRef nLineIndex As Integer) As Boolean
        ' Only the outermost call starts at index 0, because nested frames start at an opener that
        ' follows an earlier one. The outermost frame resets itself after each closer and keeps
        ' scanning for further top-level blocks, while a nested frame returns instead.
        Dim bFirstCall As Boolean = (nLineIndex = 0)
        Dim nPrevLine As Integer
        Dim enuPrevStatement As enuVBStatements = enuVBStatements.enuUnknown
        Dim bElseFound As Boolean

        nPrevLine = 0
        bElseFound = False

        If anStatements.Length = 0 Then
            Return True
        End If

        Do While nLineIndex < anStatements.Length
            Select Case anStatements(nLineIndex)
                ' These lines need no pairing check and are simply passed over.
                Case enuVBStatements.enuUnknown, enuVBStatements.enuDeclaration

                Case enuVBStatements.enuComment, enuVBStatements.enuEmptyLine
                    ' nop

                Case enuVBStatements.enuPragma

                Case enuVBStatements.enuReturn

                Case enuVBStatements.enuCallStatement, enuVBStatements.enuAssignment, enuVBStatements.enuIfThenSingleLine, _
                    enuVBStatements.enuExitDo, enuVBStatements.enuExitFor, enuVBStatements.enuExitWhile, enuVBStatements.enuExitSelect

                    ' Currently not handled statements that generate error message
                Case enuVBStatements.enuContinue
                    Return SetStatus(oInfo, nLineIndex, "'Continue' statement is not allowed in OmniLanguage/OmniScript.")
                Case enuVBStatements.enuGoto
                    Return SetStatus(oInfo, nLineIndex, "'GoTo' statement is not allowed in OmniLanguage/OmniScript.")
                Case enuVBStatements.enuWith
                    Return SetStatus(oInfo, nLineIndex, "'With' statement is not allowed in OmniLanguage/OmniScript.")
                Case enuVBStatements.enuSynchLock
                    Return SetStatus(oInfo, nLineIndex, "'SynchLock' statement is not allowed in OmniLanguage/OmniScript.")
                Case enuVBStatements.enuUsing
                    Return SetStatus(oInfo, nLineIndex, "'Using' statement is not allowed in OmniLanguage/OmniScript.")
                Case enuVBStatements.enuTry
                    Return SetStatus(oInfo, nLineIndex, "'Try' statement is not allowed in OmniLanguage/OmniScript.")
                Case enuVBStatements.enuCatch
                    Return SetStatus(oInfo, nLineIndex, "'Catch' statement is not allowed in OmniLanguage/OmniScript.")
                Case enuVBStatements.enuFinally
                    Return SetStatus(oInfo, nLineIndex, "'Finally' statement is not allowed in OmniLanguage/OmniScript.")
                Case enuVBStatements.enuEndTry
                    Return SetStatus(oInfo, nLineIndex, "'End Try' statement is not allowed in OmniLanguage/OmniScript.")

                Case enuVBStatements.enuOnError
                    Return SetStatus(oInfo, nLineIndex, "'On Error' statement is not allowed in OmniLanguage/OmniScript.")
                Case enuVBStatements.enuResume
                    Return SetStatus(oInfo, nLineIndex, "'Resume' statement is not allowed in OmniLanguage/OmniScript.")

                Case enuVBStatements.enuIfThen, enuVBStatements.enuSelect, enuVBStatements.enuFor, _
                    enuVBStatements.enuForEach, enuVBStatements.enuWhile, enuVBStatements.enuDoWhile, _
                    enuVBStatements.enuDoUntil, enuVBStatements.enuDo
                    ' With no block open, the opener is recorded in this frame; otherwise a nested
                    ' frame handles it. Example: for If, For, Next and End If at indexes 0 to 3,
                    ' the top frame records the If. A nested frame starts at 1, records the For
                    ' and returns at 2 on Next, and the top frame then matches End If at 3.
                    If enuPrevStatement <> enuVBStatements.enuUnknown Then
                        If Not ValidateStructure(anStatements, anLineNumber, oInfo, nLineIndex) Then
                            Return False
                        End If
                    Else
                        enuPrevStatement = anStatements(nLineIndex)
                        nPrevLine = anLineNumber(nLineIndex)
                    End If
                Case enuVBStatements.enuCase
                    ' A Case is valid only directly inside the innermost open Select, and not
                    ' after a Case Else of that same Select.
                    If enuPrevStatement <> enuVBStatements.enuSelect Then
                        Return SetStatus(oInfo, anLineNumber(nLineIndex), MissingStatement(anStatements(nLineIndex)))
                    ElseIf bElseFound Then
                        Return SetStatus(oInfo, anLineNumber(nLineIndex), "'Case' cannot follow 'Case Else' in the same 'Select' statement.")
                    End If
                Case enuVBStatements.enuCaseElse
                    If enuPrevStatement <> enuVBStatements.enuSelect Then
                        Return SetStatus(oInfo, anLineNumber(nLineIndex), MissingStatement(anStatements(nLineIndex)))
                    End If
                    ' bElseFound serves both Select and If. That works because each frame tracks
                    ' only one open block.
                    bElseFound = True
                Case enuVBStatements.enuSelectEndSelect
                    If enuPrevStatement <> enuVBStatements.enuSelect Then
                        Return SetStatus(oInfo, anLineNumber(nLineIndex), MissingStatement(anStatements(nLineIndex)))
                    ElseIf Not bFirstCall Then
                        Return True
                    Else
                        ' The outermost frame clears its block so that the next top-level opener
                        ' can be recorded.
                        enuPrevStatement = enuVBStatements.enuUnknown
                        bElseFound = False
                    End If

                Case enuVBStatements.enuIfElse
                    If enuPrevStatement <> enuVBStatements.enuIfThen Then
                        Return SetStatus(oInfo, anLineNumber(nLineIndex), MissingStatement(anStatements(nLineIndex)))
                    End If
                    bElseFound = True
                Case enuVBStatements.enuIfElseIf
                    If enuPrevStatement <> enuVBStatements.enuIfThen Then
                        Return SetStatus(oInfo, anLineNumber(nLineIndex), MissingStatement(anStatements(nLineIndex)))
                    ElseIf bElseFound Then
                        Return SetStatus(oInfo, anLineNumber(nLineIndex), "'ElseIf' cannot follow 'Else' in the same 'If' statement.")
                    End If
                Case enuVBStatements.enuEndIf
                    If enuPrevStatement <> enuVBStatements.enuIfThen Then
                        Return SetStatus(oInfo, anLineNumber(nLineIndex), MissingStatement(anStatements(nLineIndex)))
                    ElseIf Not bFirstCall Then
                        Return True
                    Else
                        enuPrevStatement = enuVBStatements.enuUnknown
                        bElseFound = False
                    End If

                Case enuVBStatements.enuNext
                    If enuPrevStatement <> enuVBStatements.enuFor AndAlso _
                        enuPrevStatement <> enuVBStatements.enuForEach Then
                        Return SetStatus(oInfo, anLineNumber(nLineIndex), MissingStatement(anStatements(nLineIndex)))
                    ElseIf Not bFirstCall Then
                        Return True
                    Else
                        enuPrevStatement = enuVBStatements.enuUnknown
                    End If

                Case enuVBStatements.enuEndWhile
                    If enuPrevStatement <> enuVBStatements.enuWhile Then
                        Return SetStatus(oInfo, anLineNumber(nLineIndex), MissingStatement(anStatements(nLineIndex)))
                    ElseIf Not bFirstCall Then
                        Return True
                    Else
                        enuPrevStatement = enuVBStatements.enuUnknown
                    End If

                Case enuVBStatements.enuLoop
                    If enuPrevStatement <> enuVBStatements.enuDoWhile AndAlso _
                        enuPrevStatement <> enuVBStatements.enuDoUntil AndAlso _
                        enuPrevStatement <> enuVBStatements.enuDo Then
                        Return SetStatus(oInfo, anLineNumber(nLineIndex), MissingStatement(anStatements(nLineIndex)))
                    ElseIf Not bFirstCall Then
                        Return True
                    Else
                        enuPrevStatement = enuVBStatements.enuUnknown
                    End If
                Case enuVBStatements.enuLoopWhile
                    ' Loop While and Loop Until may only close a plain 'Do'. A loop whose Do
                    ' already has a While or Until condition must end with a plain Loop.
                    If enuPrevStatement <> enuVBStatements.enuDo Then
                        Return SetStatus(oInfo, anLineNumber(nLineIndex), MissingStatement(anStatements(nLineIndex)))
                    ElseIf Not bFirstCall Then
                        Return True
                    Else
                        enuPrevStatement = enuVBStatements.enuUnknown
                    End If
                Case enuVBStatements.enuLoopUntil
                    If enuPrevStatement <> enuVBStatements.enuDo Then
                        Return SetStatus(oInfo, anLineNumber(nLineIndex), MissingStatement(anStatements(nLineIndex)))
                    ElseIf Not bFirstCall Then
                        Return True
                    Else
                        enuPrevStatement = enuVBStatements.enuUnknown
                    End If

                Case Else
                    SetStatus(oInfo, anLineNumber(nLineIndex), "Invalid statement.")
            End Select

            nLineIndex += 1
        Loop

        ' Reaching the end with a block still open means its closer is missing. The error points
        ' at the line where that block opened.
        If enuPrevStatement <> enuVBStatements.enuUnknown Then
            Return SetStatus(oInfo, nPrevLine, MissingStatement(enuPrevStatement))
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Checks each line on its own for balanced parentheses. It ignores parentheses inside string
    ''' literals and everything after an apostrophe outside strings. Continuation lines are already
    ''' merged, so an expression split with " _" is checked as one line.
    ''' </summary>
    Private Shared Function ValidParenthesis(ByVal asLines() As String, _
                                     ByVal anLineNumber() As Integer, _
                                     ByVal oInfo As CParseInfo) As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim nNumParen As Integer
        Dim bInString As Boolean
        Dim asChars() As Char

        For i = 0 To asLines.Length - 1
            ' Lines without any parenthesis are skipped without scanning.
            If asLines(i).Contains("(") Or asLines(i).Contains(")") Then
                nNumParen = 0
                bInString = False
                asChars = asLines(i).Trim.ToCharArray

                For j = 0 To asChars.Length - 1
                    ' Parentheses and apostrophes inside a string literal do not count.
                    If asChars(j) = """"c Then bInString = Not bInString
                    ' The quote that opens a literal flips the flag and is skipped. The closing
                    ' quote flips it back and is then tested as an ordinary character, which
                    ' matches nothing below.
                    If bInString Then Continue For

                    If asChars(j) = "(" Then
                        nNumParen += 1
                    End If

                    If asChars(j) = ")" Then
                        nNumParen -= 1
                    End If

                    If asChars(j) = "'" Then
                        'Skip rest of commented section
                        Exit For
                    End If

                    ' The check runs after every character, so ")(" fails at the first ')' even
                    ' though the totals balance.
                    If nNumParen < 0 Then
                        SetStatus(oInfo, anLineNumber(i), "Too many closing parenthesis ')'.")

                        Return False
                    End If
                Next

                If nNumParen <> 0 Then
                    SetStatus(oInfo, anLineNumber(i), "Missing closing parenthesis ')'.")

                    Return False
                End If
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Counts double quotes on each line, up to the first apostrophe met while the count is even,
    ''' which means outside a string, and reports an odd total. An escaped quote inside a literal
    ''' adds two, so x = "a""b" has four quotes and passes.
    ''' </summary>
    Private Shared Function ValidDoubleQuotes(ByVal asLines() As String, _
                                      ByVal anLineNumber() As Integer, _
                                      ByVal oInfo As CParseInfo) As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim nNumParen As Integer
        Dim asChars() As Char

        For i = 0 To asLines.Length - 1
            If asLines(i).Contains("""") Then
                nNumParen = 0
                asChars = asLines(i).Trim.ToCharArray

                For j = 0 To asChars.Length - 1
                    If asChars(j) = """"c Then
                        nNumParen += 1
                    End If

                    If asChars(j) = "'"c AndAlso nNumParen Mod 2 = 0 Then
                        'Skip rest of commented section
                        Exit For
                    End If
                Next

                ' An odd count means a literal is never closed on that line.
                If nNumParen Mod 2 = 1 Then
                    SetStatus(oInfo, anLineNumber(i), "Missing double quote.")

                    Return False
                End If
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Builds the message for a block keyword that lacks its partner. Openers get a "must end with"
    ''' text, used for blocks left open. Closers and middle keywords get a "must be preceded by"
    ''' text, used when no matching opener is open.
    ''' </summary>
    Private Shared Function MissingStatement(ByVal nPrevStatement As enuVBStatements) As String
        Select Case nPrevStatement
            Case enuVBStatements.enuIfThen
                Return "'If' must end with a matching 'End If'."
            Case enuVBStatements.enuSelect
                Return "'Select Case' must end with a matching 'End Select'."
            Case enuVBStatements.enuFor
                Return "'For' must end with a matching 'Next'."
            Case enuVBStatements.enuForEach
                Return "'For Each' must end with a matching 'Next'."
            Case enuVBStatements.enuWhile
                Return "'While' must end with a matching 'End While'."
            Case enuVBStatements.enuDoWhile
                Return "'Do While' must end with a matching 'Loop'."
            Case enuVBStatements.enuDoUntil
                Return "'Do Until' must end with a matching 'Loop'."
            Case enuVBStatements.enuDo
                Return "'Do' must end with a matching 'Loop While' or 'Loop Until'."

            Case enuVBStatements.enuCase
                Return "'Case' can only appear inside a 'Select Case' statement."
            Case enuVBStatements.enuCaseElse
                Return "'Case Else' can only appear inside a 'Select Case' statement."
            Case enuVBStatements.enuSelectEndSelect
                Return "'End Select' must be preceded by a matching 'Select Case'."

            Case enuVBStatements.enuIfElse
                Return "'Else' must be preceded by a matching 'If' or 'ElseIf'."
            Case enuVBStatements.enuIfElseIf
                Return "'ElseIf' must be preceded by a matching 'If' or 'ElseIf'."
            Case enuVBStatements.enuEndIf
                Return "'End If' must be preceded by a matching 'If'."

            Case enuVBStatements.enuNext
                Return "'Next' must be preceded by a matching 'For'."
            Case enuVBStatements.enuEndWhile
                Return "'End While' must be preceded by a matching 'While'."

            Case enuVBStatements.enuLoop
                Return "'Loop' must be preceded by a matching 'Do'."
            Case enuVBStatements.enuLoopWhile
                Return "'Loop While' must be preceded by a matching 'Do'."
            Case enuVBStatements.enuLoopUntil
                Return "'Loop Until' must be preceded by a matching 'Do'."

            Case Else
                Return "Missing statement: " & CInt(nPrevStatement)
        End Select
    End Function

    ''' <summary>
    ''' Builds statements for lines nStartLine to nEndLine. A block opener hands its index to a
    ''' block tokenizer, which scans to the matching closer, tokenizes the body by calling this
    ''' method on the inner range, and moves i to the closer, so the loop continues after the block.
    ''' nStartLine comes back as the index where scanning stopped.
    ''' </summary>
    Private Shared Function TokenizeLines(ByVal asLines() As String, _
                                  ByVal anStatements() As enuVBStatements, _
                                  ByRef nStartLine As Integer, _
                                  ByVal nEndLine As Integer, _
                                  ByVal colVars As SortedList(Of String, TypeDeclInfo), _
                                  ByRef nParamIndex As Integer, _
                                  ByVal oInfo As CParseInfo) As CStatements
        Dim oVBA As New CStatements
        Dim oLine As CStatementBase = Nothing
        Dim asWords() As String
        Dim i As Integer
        Dim sComment As String = ""

        For i = nStartLine To nEndLine
            ' Scanning stops at the first error, so no statements are built after a failure.
            If asLines(i) Is Nothing OrElse oInfo.oStatus.bOK = False Then
                Exit For
            End If

            asWords = GetWords(asLines(i), sComment)
            oLine = Nothing
            ' The script line the statement starts on (a block's tokenizer moves i to its end).
            Dim nFirstLine As Integer = i

            ' Each case turns one classified line, or a whole block starting at it, into a single
            ' statement object. A declaration with several names comes back as one CStatements
            ' holding one statement per name.
            Select Case anStatements(i)
                Case enuVBStatements.enuDeclaration
                    oLine = TokenizeVariableDeclaration(asLines, anStatements, asWords, i, colVars, oInfo)
                Case enuVBStatements.enuReturn
                    oLine = TokenizeReturn(asLines, anStatements, asWords, i, colVars, oInfo)

                Case enuVBStatements.enuCallStatement
                    oLine = TokenizeCallStatement(asLines, anStatements, asWords, i, colVars, oInfo)
                Case enuVBStatements.enuAssignment
                    oLine = TokenizeAssignment(asLines, anStatements, asWords, i, colVars, oInfo)

                Case enuVBStatements.enuComment
                    ' Comment-only and empty lines still yield an empty literal, so their comment
                    ' text can be attached below.
                    oLine = New CStatementLiteral("")
                Case enuVBStatements.enuEmptyLine
                    oLine = New CStatementLiteral("")

                Case enuVBStatements.enuUnknown
                    ' Lines left at enuUnknown, because classification reported an error or
                    ' stopped early, become invalid-syntax statements.
                    oLine = New CStatementInvalidSyntax(asLines(i))
                Case enuVBStatements.enuPragma
                    oLine = TokenizePragma(asLines(i), asWords, i, colVars, oInfo, nParamIndex)

                Case enuVBStatements.enuIfThenSingleLine
                    ' The line index is passed twice: once as the error line and once as the ByRef
                    ' start line, which a single-line If does not move.
                    oLine = TokenizeIfSingleLine(asLines, anStatements, asWords, i, sComment, i, colVars, oInfo)
                Case enuVBStatements.enuIfThen
                    ' Block tokenizers receive i ByRef and set it to the line of the block's
                    ' closer.
                    oLine = TokenizeIfThenElse(asLines, anStatements, asWords, i, nEndLine, colVars, oInfo)
                Case enuVBStatements.enuIfElse
                    ' Middle and closing keywords of blocks are normally consumed by their
                    ' opener's tokenizer. They land here only when reached on their own.
                    oLine = New CStatementInvalidSyntax(asLines(i))
                Case enuVBStatements.enuIfElseIf
                    oLine = New CStatementInvalidSyntax(asLines(i))
                Case enuVBStatements.enuEndIf
                    oLine = New CStatementInvalidSyntax(asLines(i))

                Case enuVBStatements.enuFor
                    oLine = TokenizeFor(asLines, anStatements, asWords, i, nEndLine, colVars, oInfo)
                Case enuVBStatements.enuForEach
                    oLine = TokenizeFor(asLines, anStatements, asWords, i, nEndLine, colVars, oInfo)
                Case enuVBStatements.enuExitFor
                    oLine = New CStatementExit(CStatementExit.enuExitType.enuExitFor)
                Case enuVBStatements.enuNext
                    oLine = New CStatementInvalidSyntax(asLines(i))

                Case enuVBStatements.enuWhile
                    oLine = TokenizeWhile(asLines, anStatements, asWords, i, nEndLine, colVars, oInfo)
                Case enuVBStatements.enuExitWhile
                    oLine = New CStatementExit(CStatementExit.enuExitType.enuExitWhile)
                Case enuVBStatements.enuEndWhile
                    oLine = New CStatementInvalidSyntax(asLines(i))

                Case enuVBStatements.enuDo
                    oLine = TokenizeDo(asLines, anStatements, asWords, i, nEndLine, colVars, oInfo)
                Case enuVBStatements.enuDoWhile
                    oLine = TokenizeDo(asLines, anStatements, asWords, i, nEndLine, colVars, oInfo)
                Case enuVBStatements.enuDoUntil
                    oLine = TokenizeDo(asLines, anStatements, asWords, i, nEndLine, colVars, oInfo)
                Case enuVBStatements.enuExitDo
                    oLine = New CStatementExit(CStatementExit.enuExitType.enuExitDo)
                Case enuVBStatements.enuLoop
                    oLine = New CStatementInvalidSyntax(asLines(i))
                Case enuVBStatements.enuLoopWhile
                    oLine = New CStatementInvalidSyntax(asLines(i))
                Case enuVBStatements.enuLoopUntil
                    oLine = New CStatementInvalidSyntax(asLines(i))

                Case enuVBStatements.enuSelect
                    oLine = TokenizeSelectCase(asLines, anStatements, asWords, i, nEndLine, colVars, oInfo)
                Case enuVBStatements.enuSelectEndSelect
                    oLine = New CStatementInvalidSyntax(asLines(i))
                Case enuVBStatements.enuCase
                    oLine = New CStatementInvalidSyntax(asLines(i))
                Case enuVBStatements.enuCaseElse
                    oLine = New CStatementInvalidSyntax(asLines(i))
                Case enuVBStatements.enuExitSelect
                    oLine = New CStatementExit(CStatementExit.enuExitType.enuExitSelect)

                Case Else
                    ' Reached only for the disallowed keywords, which ValidCode rejects before
                    ' tokenizing starts. The placeholder keeps oLine non-null for the lines below.
                    oLine = New CStatementLiteral("Not Handled: " & CInt(anStatements(i)))
                    SetStatus(oInfo, i, "Invalid parser limitation: case statement not handled: " & CInt(anStatements(i)))
            End Select

            ' Every statement gets the comment of its first line. For a block that is the opener's
            ' comment, because sComment was read before the block tokenizer ran.
            oLine.Comment = sComment
            ' A statement that did not set a line of its own, shown by a negative nLine, is
            ' stamped with the line its text started on.
            If oLine.nLine < 0 Then oLine.nLine = nFirstLine
            oVBA.Add(oLine)
        Next

        ' After a full run i equals nEndLine + 1; after an early stop it is the index where
        ' scanning ended.
        nStartLine = i
        Return oVBA
    End Function

    '-------------------------------------------------------------------------
    ' Getting CStatements from corresponding statements
    '-------------------------------------------------------------------------

    Private Shared Function TokenizeVariableDeclaration(ByVal asLines() As String, _
                                                ByVal anStatements() As enuVBStatements, _
                                                ByVal asWords() As String, _
                                                ByRef nStartLine As Integer, _
                                                ByVal colVars As SortedList(Of String, TypeDeclInfo), _
                                                ByVal oInfo As CParseInfo) As CStatementBase
        ' Turns a Dim or Const line into one CStatementVariableDeclaration per declared name,
        ' collected in a CStatements. It adds each name to colVars so later lines see it as a
        ' variable. The line is read clause by clause: each clause ends at its type name or at the
        ' end of its initializer, and nStartIndex marks where the next clause starts.
        Dim i As Integer
        Dim j As Integer
        Dim nAccessType As CStatementVariableDeclaration.enuAccess
        Dim oStmts As New CStatements
        Dim oType As Type
        Dim sExpr As String
        Dim nStartIndex As Integer
        Dim oExpr As CExprBase
        Dim sVariable As String

        nAccessType = CStatementVariableDeclaration.enuAccess.enuDim
        ' Index 0 holds Dim or Const, so the first clause starts at word 1.
        nStartIndex = 1

        ' A bare "Dim" or "Const" has nothing to declare.
        If asWords.Length < 2 Then
            SetStatus(oInfo, nStartLine, "Invalid syntax for variable declaration.")
            Return New CStatementInvalidSyntax(asLines(nStartLine))
        End If

        Select Case asWords(0)
            Case "Dim"
                nAccessType = CStatementVariableDeclaration.enuAccess.enuDim
            Case "Const"
                nAccessType = CStatementVariableDeclaration.enuAccess.enuConst
            Case Else
                SetStatus(oInfo, nStartLine, "Invalid syntax for variable declaration.")
                Return New CStatementInvalidSyntax(asLines(nStartLine))
        End Select

        Do
            oType = Nothing

            ' The scan stops one word early so that asWords(i + 1) always exists. If 'As' is the
            ' last word, the loop ends with i on it, and the checks below report a missing type.
            For i = nStartIndex To asWords.Length - 2
                If asWords(i) = "As" Then
                    ' VB type keywords are mapped to framework names before the lookup: Integer to
                    ' Int32, Long to Int64 and Date to DateTime. Under Option Compare Text,
                    ' "integer" maps as well.
                    If asWords(i + 1) = "Integer" Then
                        asWords(i + 1) = "Int32"
                    End If

                    If asWords(i + 1) = "Long" Then
                        asWords(i + 1) = "Int64"
                    End If

                    If asWords(i + 1) = "Date" Then
                        asWords(i + 1) = "DateTime"
                    End If

                    ' Type.GetType is asked to ignore case and not to throw. A bare name such as
                    ' "Double" is not found without its namespace, so the second lookup tries
                    ' "System.Double".
                    oType = Type.GetType(FixTypeCase(asWords(i + 1)), False, True)

                    If oType Is Nothing Then
                        oType = Type.GetType(FixTypeCase("System." & asWords(i + 1)), False, True)
                    End If

                    Exit For
                End If
            Next

            ' The checks run in this order: no 'As' in the clause, 'As' without a type, no name
            ' before 'As' in the first clause, and a type name that resolved to nothing.
            If asWords(i) <> "As" Then
                SetStatus(oInfo, nStartLine, "'As' expected.")
                Return New CStatementInvalidSyntax(asLines(nStartLine))
            ElseIf i + 1 >= asWords.Length Then
                SetStatus(oInfo, nStartLine, "Type expected.")
                Return New CStatementInvalidSyntax(asLines(nStartLine))
            ElseIf i = 1 Then
                SetStatus(oInfo, nStartLine, "Variable name expected.")
                Return New CStatementInvalidSyntax(asLines(nStartLine))
            ElseIf oType Is Nothing Then
                SetStatus(oInfo, nStartLine, "Type '" & asWords(i + 1) & "' is not defined.")
                Return New CStatementInvalidSyntax(asLines(nStartLine))
            End If

            ' Exactly one name before "As". An initializer "= expr" may follow, running to the
            ' next ',' outside its brackets (a call's arguments stay in it) or to the end of the
            ' line. For "c As Int32 = 5", i points at As, the expression starts at i + 3 and has
            ' j - i - 3 words.
            If i - nStartIndex = 1 Then
                If i + 3 < asWords.Length AndAlso asWords(i + 2) = "=" Then
                    ' When the initializer itself starts with '(', the loop below begins after
                    ' that word, so the depth starts at 1 to count it.
                    Dim nDepth As Integer = If(asWords(i + 3) = "(", 1, 0)
                    For j = i + 4 To asWords.Length - 1
                        If asWords(j) = "(" Then nDepth += 1
                        If asWords(j) = ")" Then nDepth -= 1
                        If asWords(j) = "," AndAlso nDepth = 0 Then
                            Exit For
                        End If
                    Next

                    sVariable = FixVariableNames(asWords(i - 1))
                    ' The name is checked before the initializer is parsed, so an invalid or
                    ' duplicate name is reported first.
                    If Not ValidateVariable(sVariable, nStartLine, colVars, oInfo) Then
                        Return New CStatementInvalidSyntax(asLines(nStartLine))
                    End If

                    sExpr = String.Join(" ", asWords, i + 3, j - i - 3)
                    oExpr = TokenizeExpression(sExpr, colVars, oInfo, nStartLine)
                    If oExpr Is Nothing Then
                        Return New CStatementInvalidSyntax(asLines(nStartLine))
                    End If
                    oStmts.Add(New CStatementVariableDeclaration(sVariable, oType, nAccessType, oExpr))
                    ' The name is added only after its initializer is parsed, so in "Dim x As
                    ' Int32 = x" the right-hand x is not seen as the new variable.
                    colVars.Add(sVariable, New TypeDeclInfo(sVariable, True, False, False, oType, Nothing))

                    ' j stops on the ',' that ends this clause, or at asWords.Length. The next
                    ' clause therefore starts after the comma, or the loop ends.
                    nStartIndex = j + 1
                Else
                    sVariable = FixVariableNames(asWords(i - 1))
                    If Not ValidateVariable(sVariable, nStartLine, colVars, oInfo) Then
                        Return New CStatementInvalidSyntax(asLines(nStartLine))
                    End If
                    oStmts.Add(New CStatementVariableDeclaration(sVariable, oType, nAccessType))
                    colVars.Add(sVariable, New TypeDeclInfo(sVariable, False, False, False, oType, Nothing))

                    ' Skips 'As', the type and the following comma. At the end of the line this
                    ' moves past asWords.Length, and the loop ends.
                    nStartIndex = i + 3
                End If
            Else
                ' Several names share one type and take no initializer. Names sit at every second
                ' word, each followed by ',' or by 'As'. For "Dim a, b As Int32", words 1 and 3
                ' are declared, and nStartIndex becomes 7, past the last word.
                For j = nStartIndex To i - 1 Step 2
                    If j + 1 = i OrElse asWords(j + 1) = "," Then
                        sVariable = FixVariableNames(asWords(j))
                        If Not ValidateVariable(sVariable, nStartLine, colVars, oInfo) Then
                            Return New CStatementInvalidSyntax(asLines(nStartLine))
                        End If

                        oStmts.Add(New CStatementVariableDeclaration(sVariable, oType, nAccessType))
                        colVars.Add(sVariable, New TypeDeclInfo(sVariable, False, False, False, oType, Nothing))
                    ElseIf asWords(j + 1) = "(" Then
                        SetStatus(oInfo, nStartLine, "Array declarations are not supported.")
                        Return New CStatementInvalidSyntax(asLines(nStartLine))
                    Else
                        SetStatus(oInfo, nStartLine, "Invalid syntax for variable declaration.")
                        Return New CStatementInvalidSyntax(asLines(nStartLine))
                    End If
                Next

                nStartIndex = i + 3
            End If

            ' A clause list ending in a comma, as in "Dim a As Int32,", leaves nothing after it.
            ' That line has five words, the next clause would start at 5, and word 4 is ','.
            If asWords.Length - nStartIndex = 0 AndAlso asWords(nStartIndex - 1) = "," Then
                SetStatus(oInfo, nStartLine, "Variable declaration expected.")
                Return New CStatementInvalidSyntax(asLines(nStartLine))
            End If
        Loop While asWords.Length - nStartIndex > 0

        ' One CStatements holds all the names of the line, and TokenizeLines adds it to its list
        ' as a single entry.
        Return oStmts
    End Function

    ''' <summary>
    ''' Records an error and returns False when the name is empty, is not a valid undotted
    ''' identifier, is reserved, or is already in colVars. The lookup ignores case, so "Total" and
    ''' "total" clash.
    ''' </summary>
    Private Shared Function ValidateVariable(ByVal sVariable As String, _
                                     ByVal nLine As Integer, _
                                     ByVal colVars As SortedList(Of String, TypeDeclInfo), _
                                     ByVal oInfo As CParseInfo) As Boolean
        ' The length test must come first, because IsName reads the first character without
        ' checking that one exists.
        If sVariable.Length = 0 OrElse Not IsName(sVariable, False) Then
            SetStatus(oInfo, nLine, "Identifier expected.")
            Return False
        End If

        If IsReservedKeyword(oInfo, sVariable, oInfo.oReturnType) Then
            SetStatus(oInfo, nLine, "Keyword '" & sVariable & "' is a reserved keyword, and is not valid as an identifier.")
            Return False
        End If

        If colVars.ContainsKey(sVariable) Then
            SetStatus(oInfo, nLine, "Local variable '" & sVariable & "' is already declared in the current block.")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds a directive statement from a '#' line. Most directives are kept as text. #Param
    ''' declares a Single parameter, registers it in colVars and records its default words.
    ''' #Description and #ShortName keep their single argument. nParamIndex is ByRef, so consecutive
    ''' #Param lines in one TokenizeLines call get the indexes 0, 1, 2 and so on.
    ''' </summary>
    Private Shared Function TokenizePragma(ByVal sLine As String, _
                                   ByVal asWords() As String, _
                                   ByVal nLine As Integer, _
                                   ByVal colVars As SortedList(Of String, TypeDeclInfo), _
                                   ByVal oInfo As CParseInfo, _
                                   ByRef nParamIndex As Integer) As CStatementBase
        If asWords.Length >= 2 Then
            Dim nParamName As String
            Dim anParamExpr() As String

            Select Case asWords(1)
                Case "Indicator", "System", "Stop", "NamedFormula", "Float", "Boolean", "Filter", _
                    "ColorCharts", "TradePlans", "TechnicalFormula", "Measurement", "OmniPilot"
                    Return New CStatementPragma(CStatementPragma.enuPragmaType.enuOther, sLine)
                Case "Param"
                    ' Word 2 must be a quoted name. GetWords keeps a string literal as a single
                    ' word, quotes included.
                    nParamName = If(asWords.Length > 2, asWords(2).Trim, "")
                    ' A quoted name of at least one character is unwrapped, so "Len" in quotes
                    ' becomes Len. An empty pair of quotes, a half-quoted word or a missing name
                    ' is rejected.
                    If nParamName.StartsWith("""") AndAlso nParamName.EndsWith("""") AndAlso nParamName.Length > 2 Then
                        nParamName = nParamName.Substring(1, nParamName.Length - 2)
                    ElseIf nParamName.StartsWith("""") OrElse nParamName.EndsWith("""") OrElse nParamName.Length < 1 Then
                        SetStatus(oInfo, nLine, "Parameter name '" & nParamName & "' needs to be enclosed in double quotes!")
                        Return New CStatementInvalidSyntax(sLine)
                    End If
                    If Not IsName(nParamName, False) Then
                        SetStatus(oInfo, nLine, "Invalid parameter name '" & nParamName & "'.")
                        Return New CStatementInvalidSyntax(sLine)
                    End If
                    If colVars.ContainsKey(nParamName) Then
                        SetStatus(oInfo, nLine, "Parameter '" & nParamName & "' is already declared.")
                        Return New CStatementInvalidSyntax(sLine)
                    End If
                    ' From here on, the parameter is a variable of type Single for all later
                    ' lines.
                    colVars.Add(nParamName, New TypeDeclInfo(nParamName, True, False, False, GetType(System.Single), Nothing))

                    ' Everything after the name, starting at word 3, is kept as the parameter's
                    ' expression words; for #Param "Len", 14 these are "," and "14". With only the
                    ' name present, the array is empty.
                    ReDim anParamExpr(asWords.Length - 4)
                    Array.Copy(asWords, 3, anParamExpr, 0, anParamExpr.Length)
                    Dim i As Integer
                    For i = 0 To anParamExpr.Length - 1
                        ' A word is rejected if it names a known variable or parameter, is a
                        ' reserved keyword, or contains a dot while being neither a number nor a
                        ' string literal. In #Param "A", B * 2, for example, the word B fails if B
                        ' was declared earlier.
                        If IsVariable(anParamExpr(i), colVars) OrElse _
                            IsReservedKeyword(oInfo, anParamExpr(i), Nothing) OrElse _
                            (Not IsNumber(anParamExpr(i)) AndAlso _
                             Not IsStringLiteral(anParamExpr(i)) AndAlso _
                             InStr(anParamExpr(i), ".") > 0) Then
                            SetStatus(oInfo, nLine, "Parameters cannot reference other variables or parameters: '" & _
                                anParamExpr(i) & "'.")
                            Return New CStatementInvalidSyntax(sLine)
                        End If
                    Next
                    ' The returned statement receives the index from before the increment, so the
                    ' first parameter gets 0.
                    nParamIndex += 1
                    Return New CStatementPragma(nParamName, nParamIndex - 1, anParamExpr)
                Case "Description"
                    ' More than three words means more than one argument. A quoted description
                    ' counts as a single word.
                    If asWords.Length > 3 Then
                        SetStatus(oInfo, nLine, "#Description takes only one parameter.")
                        Return New CStatementInvalidSyntax(sLine)
                    End If
                    Dim sDescr As String = String.Join(" ", asWords, 2, asWords.Length - 2)
                    Return New CStatementPragma(CStatementPragma.enuPragmaType.enuDescription, sDescr)
                Case "ShortName"
                    If asWords.Length > 3 Then
                        SetStatus(oInfo, nLine, "#ShortName takes only one parameter.")
                        Return New CStatementInvalidSyntax(sLine)
                    End If
                    Dim sShortName As String = String.Join(" ", asWords, 2, asWords.Length - 2)
                    Return New CStatementPragma(CStatementPragma.enuPragmaType.enuShortName, sShortName)

                Case Else
                    SetStatus(oInfo, nLine, "Invalid # directive ('#" & asWords(1) & ").")
                    Return New CStatementInvalidSyntax(sLine)
            End Select
        Else
            SetStatus(oInfo, nLine, "Invalid # directive!")
            Return New CStatementInvalidSyntax(sLine)
        End If
    End Function

    ''' <summary>
    ''' Builds a Return. When oInfo.oReturnType is Nothing, the script may not return a value, and a
    ''' bare Return gets an empty literal; otherwise a value expression is required.
    ''' </summary>
    Private Shared Function TokenizeReturn(ByVal asLines() As String, _
                                   ByVal anStatements() As enuVBStatements, _
                                   ByVal asWords() As String, _
                                   ByRef nStartLine As Integer, _
                                   ByVal colVars As SortedList(Of String, TypeDeclInfo), _
                                   ByVal oInfo As CParseInfo) As CStatementBase
        Dim sReturnExpr As String = String.Join(" ", asWords, 1, asWords.Length - 1).Trim
        Dim oExprRet As CExprBase

        If oInfo.oReturnType Is Nothing Then
            If sReturnExpr.Trim.Length = 0 Then
                Return New CStatementReturn(New CExprLiteral(""))
            Else
                SetStatus(oInfo, nStartLine, "'Return' statement cannot return a value.")
                Return New CStatementInvalidSyntax(asLines(nStartLine))
            End If
        ElseIf sReturnExpr.Length = 0 Then
            SetStatus(oInfo, nStartLine, "'Return' statement must return a value.")
            Return New CStatementInvalidSyntax(asLines(nStartLine))
        Else
            oExprRet = TokenizeExpression(sReturnExpr, colVars, oInfo, nStartLine)
            If oExprRet Is Nothing Then
                Return New CStatementInvalidSyntax(asLines(nStartLine))
            Else
                Return New CStatementReturn(oExprRet)
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds a call statement, with or without a leading 'Call'. The rest must parse to a function
    ''' call: "Foo" alone becomes a zero-argument call, while something like "x + 1" is rejected.
    ''' </summary>
    Private Shared Function TokenizeCallStatement(ByVal asLines() As String, _
                                          ByVal anStatements() As enuVBStatements, _
                                          ByVal asWords() As String, _
                                          ByRef nStartLine As Integer, _
                                          ByVal colVars As SortedList(Of String, TypeDeclInfo), _
                                          ByVal oInfo As CParseInfo) As CStatementBase
        Dim nStartIndex As Integer
        Dim oExpr As CExprBase

        If asWords(0) = "Call" Then
            nStartIndex = 1
        Else
            nStartIndex = 0
        End If

        Dim sExpr As String = String.Join(" ", asWords, nStartIndex, asWords.Length - nStartIndex)

        ' Reached for a line that holds only 'Call'.
        If sExpr.Length = 0 Then
            SetStatus(oInfo, nStartLine, "Expression expected.")
            Return New CStatementInvalidSyntax(asLines(nStartLine))
        End If

        oExpr = TokenizeExpression(sExpr, colVars, oInfo, nStartLine)

        If oExpr Is Nothing Then
            Return New CStatementInvalidSyntax(asLines(nStartLine))
        ElseIf Not TypeOf (oExpr) Is CExprFunctionCall Then
            SetStatus(oInfo, nStartLine, "Expression is not a method.")
            Return New CStatementInvalidSyntax(asLines(nStartLine))
        End If

        Return New CStatementCall(DirectCast(oExpr, CExprFunctionCall))
    End Function

    ''' <summary>
    ''' Splits the line at the operator word that IsAssignment finds and parses both sides. A
    ''' compound operator is expanded into a plain assignment, so "x += 2" becomes x = x + 2.
    ''' </summary>
    Private Shared Function TokenizeAssignment(ByVal asLines() As String, _
                                       ByVal anStatements() As enuVBStatements, _
                                       ByVal asWords() As String, _
                                       ByRef nStartLine As Integer, _
                                       ByVal colVars As SortedList(Of String, TypeDeclInfo), _
                                       ByVal oInfo As CParseInfo) As CStatementBase
        Dim nAssignment As Integer
        Dim oLeftExpr As CExprBase
        Dim oValue As CExprBase
        Dim sLeftExpr As String
        Dim sValue As String

        ' The line was classified as an assignment, so IsAssignment is known to succeed. It is
        ' called again only to get the operator's index.
        IsAssignment(asWords, nAssignment)

        ' Both sides are rebuilt as space-joined text for TokenizeExpression, and the operator
        ' word itself is left out of both.
        sLeftExpr = String.Join(" ", asWords, 0, nAssignment)
        sValue = String.Join(" ", asWords, nAssignment + 1, asWords.Length - nAssignment - 1)

        oLeftExpr = TokenizeExpression(sLeftExpr, colVars, oInfo, nStartLine)

        If oLeftExpr Is Nothing Then
            SetStatus(oInfo, nStartLine, "Syntax error. No expression found to assign to.")
            Return New CStatementInvalidSyntax(asLines(nStartLine))
        ElseIf UsesBaroffset(oLeftExpr) Then
            SetStatus(oInfo, nStartLine, "Syntax error. Left hand side of an assignment cannot use the bar-offset operator.")
            Return New CStatementInvalidSyntax(asLines(nStartLine))
        End If

        oValue = TokenizeExpression(sValue, colVars, oInfo, nStartLine)

        If oValue Is Nothing Then
            SetStatus(oInfo, nStartLine, "Expression expected. No assignment expression found.")
            Return New CStatementInvalidSyntax(asLines(nStartLine))
        End If

        Select Case asWords(nAssignment)
            Case "="
                ' We already have what we need to assign
            Case "+="
                ' For "x -= 2" the value becomes the operator tree x - 2, whose left operand is
                ' built from oLeftExpr.Clone rather than from the target node itself.
                oValue = New CExprOperator(oLeftExpr.Clone, CExprOperator.enuOperator.enuAdd, oValue)
            Case "-="
                oValue = New CExprOperator(oLeftExpr.Clone, CExprOperator.enuOperator.enuSubstract, oValue)
            Case "*="
                oValue = New CExprOperator(oLeftExpr.Clone, CExprOperator.enuOperator.enuMultiply, oValue)
            Case "/="
                oValue = New CExprOperator(oLeftExpr.Clone, CExprOperator.enuOperator.enuDivide, oValue)
            Case "\="
                oValue = New CExprOperator(oLeftExpr.Clone, CExprOperator.enuOperator.enuIntDivide, oValue)
            Case "^="
                oValue = New CExprOperator(oLeftExpr.Clone, CExprOperator.enuOperator.enuPowerOf, oValue)
            Case "<<="
                oValue = New CExprOperator(oLeftExpr.Clone, CExprOperator.enuOperator.enuBitwiseShiftLeft, oValue)
            Case ">>="
                oValue = New CExprOperator(oLeftExpr.Clone, CExprOperator.enuOperator.enuBitwiseShiftRight, oValue)

            ' Any other word ending in '=', such as '<=', '>=' or '&=', lands here, because
            ' IsAssignment accepts every word with that ending.
            Case Else
                SetStatus(oInfo, nStartLine, "Syntax error. '" & asWords(nAssignment) & "' is an improper assignment.")
                Return New CStatementInvalidSyntax(asLines(nStartLine))
        End Select

        Return New CStatementAssignment(oLeftExpr, oValue)
    End Function

    ''' <summary>
    ''' Builds a one-line If. GetIfExpressions tokenizes the condition and the Then and Else parts,
    ''' and the result is a CStatementIf with a single condition and branch.
    ''' </summary>
    Private Shared Function TokenizeIfSingleLine(ByVal asLines() As String, _
                                         ByVal anStatements() As enuVBStatements, _
                                         ByVal asWords() As String, _
                                         ByVal nLine As Integer, _
                                         ByVal sComment As String, _
                                         ByRef nStartLine As Integer, _
                                         ByVal colVars As SortedList(Of String, TypeDeclInfo), _
                                         ByVal oInfo As CParseInfo) As CStatementBase
        Dim oIfExpr As CExprBase = Nothing
        Dim oThenStatement As CStatementBase = Nothing
        Dim oElseStatement As CStatementBase = Nothing

        If Not GetIfExpressions(asWords, nLine, sComment, True, oIfExpr, oThenStatement, oElseStatement, _
                                colVars, oInfo) Then
            Return New CStatementInvalidSyntax(asLines(nStartLine))
        End If

        Return New CStatementIf(New CExprBase() {oIfExpr}, _
                                New CStatementBase() {oThenStatement}, _
                                oElseStatement)
    End Function

    ''' <summary>
    ''' Builds a block If, from its opening line up to the matching End If. Nested Ifs only change
    ''' nLevel. At level 1, each ElseIf or Else closes the previous section, whose lines are
    ''' tokenized by a recursive TokenizeLines call. Conditions and sections are kept in parallel
    ''' arrays, and the Else section is kept separately.
    ''' </summary>
    Private Shared Function TokenizeIfThenElse(ByVal asLines() As String, _
                                       ByVal anStatements() As enuVBStatements, _
                                       ByVal asWords() As String, _
                                       ByRef nStartLine As Integer, _
                                       ByVal nEndLine As Integer, _
                                       ByVal colVars As SortedList(Of String, TypeDeclInfo), _
                                       ByVal oInfo As CParseInfo) As CStatementBase
        Dim i As Integer
        Dim oIfExprs() As CExprBase = Nothing
        Dim oThenStmts() As CStatementBase = Nothing
        Dim nNumIf As Integer
        Dim nPrevIfLine As Integer
        Dim nLevel As Integer
        Dim bFoundElse As Boolean
        Dim oElseStmt As CStatementBase = Nothing
        Dim sComment As String = ""

        nPrevIfLine = -1
        nNumIf = 0
        nLevel = 0

        For i = nStartLine To nEndLine
            Select Case anStatements(i)
                Case enuVBStatements.enuIfThen
                    ' Every If opener in the range, including nested ones, changes nLevel, but
                    ' only level 1 is parsed here.
                    nLevel += 1
                    If nLevel = 1 Then
                        nPrevIfLine = i
                        ' The plain ReDim runs once, at the outermost If, and creates the first
                        ' slot.
                        ReDim oIfExprs(nNumIf)
                        ReDim oThenStmts(nNumIf)
                        If Not GetIfExpressions(asWords, i, sComment, False, oIfExprs(nNumIf), Nothing, Nothing, _
                                                colVars, oInfo) Then
                            Return New CStatementInvalidSyntax(asLines(i))
                        End If
                    End If
                Case enuVBStatements.enuIfElseIf
                    If nLevel = 1 Then
                        If nPrevIfLine < 0 Then
                            SetStatus(oInfo, i, "'ElseIf' must be preceded by a matching 'If' or 'ElseIf'.")
                            Return New CStatementInvalidSyntax(asLines(i))
                        End If
                        ' The lines strictly between the previous If or ElseIf line and this one
                        ' become that branch's statements.
                        oThenStmts(nNumIf) = TokenizeLines(asLines, anStatements, nPrevIfLine + 1, i - 1, colVars, _
                                                           0, oInfo)
                        nNumIf += 1
                        nPrevIfLine = i
                        ReDim Preserve oIfExprs(nNumIf)
                        ReDim Preserve oThenStmts(nNumIf)
                        ' asWords holds the opening line's words, so an ElseIf line has to be
                        ' split into words here.
                        asWords = GetWords(asLines(i), sComment)
                        If Not GetIfExpressions(asWords, i, sComment, False, oIfExprs(nNumIf), Nothing, Nothing, _
                                                colVars, oInfo) Then
                            Return New CStatementInvalidSyntax(asLines(i))
                        End If
                    End If
                Case enuVBStatements.enuIfElse
                    If nLevel = 1 Then
                        If nPrevIfLine < 0 Then
                            SetStatus(oInfo, i, "'Else' must be preceded by a matching 'If' or 'ElseIf'.")
                            Return New CStatementInvalidSyntax(asLines(i))
                        End If
                        ' The last Then section ends at Else. The lines after it go to oElseStmt
                        ' when End If is reached.
                        oThenStmts(nNumIf) = TokenizeLines(asLines, anStatements, nPrevIfLine + 1, i - 1, colVars, 0, oInfo)
                        nPrevIfLine = i
                        bFoundElse = True
                    End If
                Case enuVBStatements.enuEndIf
                    nLevel -= 1
                    If nLevel = 0 Then
                        If nPrevIfLine < 0 Then
                            SetStatus(oInfo, i, "'End If' must be preceded by a matching 'If' or 'ElseIf'.")
                            Return New CStatementInvalidSyntax(asLines(i))
                        ElseIf bFoundElse Then
                            oElseStmt = TokenizeLines(asLines, anStatements, nPrevIfLine + 1, i - 1, colVars, 0, oInfo)
                        Else
                            oThenStmts(nNumIf) = TokenizeLines(asLines, anStatements, nPrevIfLine + 1, i - 1, colVars, 0, oInfo)
                        End If
                        ' Leaving the loop here keeps i on the End If line.
                        Exit For
                    End If
            End Select
        Next

        If nLevel > 0 Then
            SetStatus(oInfo, i, "Missing 'End If'.")
            Return New CStatementInvalidSyntax(asLines(i))
        End If

        ' nStartLine is set to the End If line, so TokenizeLines resumes after the block.
        nStartLine = i
        Return New CStatementIf(oIfExprs, oThenStmts, oElseStmt)
    End Function

    ''' <summary>
    ''' Finds the condition and, for a one-line If, the Then and Else parts. It locates the first
    ''' 'Then' and the first 'Else' after it. In block form, the condition is whatever follows If,
    ''' ElseIf or "Else If", and nothing may follow Then. The one-line parts are tokenized as full
    ''' text through the private Tokenize, so each part may hold several ':'-separated statements.
    ''' </summary>
    Private Shared Function GetIfExpressions(ByVal asWords() As String, _
                                     ByVal nLine As Integer, _
                                     ByVal sComment As String, _
                                     ByVal bSingleLine As Boolean, _
                                     ByRef oIfExpr As CExprBase, _
                                     ByRef oThenStatement As CStatementBase, _
                                     ByRef oElseStatement As CStatementBase, _
                                     ByVal colVars As SortedList(Of String, TypeDeclInfo), _
                                     ByVal oInfo As CParseInfo) As Boolean
        Dim i As Integer
        Dim nThenIndex As Integer
        Dim nElseIndex As Integer
        Dim sExpr As String
        Dim sThenStatement As String
        Dim sElseStatement As String

        nThenIndex = -1
        nElseIndex = -1
        oThenStatement = Nothing
        oElseStatement = Nothing

        ' Starting at word 1 skips the leading keyword, so the 'Else' of "Else If" is not taken as
        ' an Else branch.
        For i = 1 To asWords.Length - 1
            If asWords(i) = "Then" AndAlso nThenIndex <= -1 Then
                nThenIndex = i
            End If
            If asWords(i) = "Else" AndAlso nElseIndex <= -1 AndAlso nThenIndex >= 1 Then
                nElseIndex = i
            End If
        Next

        If bSingleLine Then
            If nThenIndex < 0 Then
                SetStatus(oInfo, nLine, "Missing 'Then'.")
                Return False
            End If

            ' For "If a > 1 Then b = 2 Else b = 3", Then is word 4. The condition is words 1 to 3,
            ' "a > 1", the Then part is "b = 2", and the Else part is "b = 3".
            sExpr = String.Join(" ", asWords, 1, nThenIndex - 1)

            If nElseIndex >= 0 Then
                sThenStatement = String.Join(" ", asWords, nThenIndex + 1, nElseIndex - nThenIndex - 1)
                oThenStatement = Tokenize(sThenStatement, colVars, oInfo)
                ' The private Tokenize resets the status on entry. An error in the Then part must
                ' therefore be caught before the Else part is tokenized, or it would be lost.
                If Not oInfo.oStatus.bOK Then Return False
                sElseStatement = String.Join(" ", asWords, nElseIndex + 1, asWords.Length - nElseIndex - 1)
                oElseStatement = Tokenize(sElseStatement, colVars, oInfo)
            Else
                sThenStatement = String.Join(" ", asWords, nThenIndex + 1, asWords.Length - nThenIndex - 1)
                oThenStatement = Tokenize(sThenStatement, colVars, oInfo)
            End If
        ElseIf nThenIndex >= 0 Then
            ' In block form Then must be the last word, and anything after it is an error.
            If nThenIndex < asWords.Length - 1 Then
                SetStatus(oInfo, nLine, "Syntax error: found words after 'Then' keyword.")
                Return False
            ElseIf asWords.Length >= 2 AndAlso asWords(0) = "Else" AndAlso asWords(1) = "If" Then
                sExpr = String.Join(" ", asWords, 2, nThenIndex - 2)
            Else
                sExpr = String.Join(" ", asWords, 1, nThenIndex - 1)
            End If
        Else
            ' A block If or ElseIf without 'Then' is accepted, and everything after the keyword is
            ' taken as the condition.
            If asWords.Length >= 2 AndAlso asWords(0) = "Else" AndAlso asWords(1) = "If" Then
                sExpr = String.Join(" ", asWords, 2, asWords.Length - 2)
            Else
                sExpr = String.Join(" ", asWords, 1, asWords.Length - 1)
            End If
        End If

        oIfExpr = TokenizeExpression(sExpr, colVars, oInfo, nLine)
        If oIfExpr Is Nothing Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds a Select Case block, up to its matching End Select. Nested Selects only change
    ''' nLevel. At level 1, each Case or Case Else closes the previous section, which is tokenized
    ''' by a recursive TokenizeLines call. The selector, the Case value lists and their sections are
    ''' kept separately, with the Case Else section stored as oElseStmt.
    ''' </summary>
    Private Shared Function TokenizeSelectCase(ByVal asLines() As String, _
                                       ByVal anStatements() As enuVBStatements, _
                                       ByVal asWords() As String, _
                                       ByRef nStartLine As Integer, _
                                       ByVal nEndLine As Integer, _
                                       ByVal colVars As SortedList(Of String, TypeDeclInfo), _
                                       ByVal oInfo As CParseInfo) As CStatementBase
        Dim i As Integer
        Dim oExprOn As CExprBase = Nothing
        Dim oExprsCase() As CExprBase = Nothing
        Dim oStmtsCase() As CStatementBase = Nothing
        Dim nNumCase As Integer
        Dim nPrevCaseLine As Integer
        Dim nLevel As Integer
        Dim bFoundElse As Boolean
        Dim oElseStmt As CStatementBase = Nothing
        Dim oCaseExpr As CExprFunctionCall = Nothing
        Dim sComment As String = ""
        Dim sSelectExpr As String

        nPrevCaseLine = -1
        nNumCase = 0
        nLevel = 0

        For i = nStartLine To nEndLine
            Select Case anStatements(i)
                Case enuVBStatements.enuSelect
                    nLevel += 1
                    If nLevel = 1 Then
                        ' Both "Select Case x" and "Select x" are accepted.
                        If asWords.Length >= 2 AndAlso asWords(1) = "Case" Then
                            sSelectExpr = String.Join(" ", asWords, 2, asWords.Length - 2).Trim
                        Else
                            sSelectExpr = String.Join(" ", asWords, 1, asWords.Length - 1).Trim
                        End If
                        If sSelectExpr.Length = 0 Then
                            SetStatus(oInfo, nStartLine, "Expression expected.")
                            Return New CStatementInvalidSyntax(asLines(nStartLine))
                        Else
                            oExprOn = TokenizeExpression(sSelectExpr, colVars, oInfo, nStartLine)
                            If oExprOn Is Nothing Then
                                SetStatus(oInfo, nStartLine, "Expression expected.")
                                Return New CStatementInvalidSyntax(asLines(nStartLine))
                            End If
                        End If
                    End If
                Case enuVBStatements.enuCase
                    If nLevel = 1 Then
                        ' The first Case has no section before it, so lines between Select and the
                        ' first Case are not tokenized.
                        If nPrevCaseLine >= 0 Then
                            oStmtsCase(nNumCase) = TokenizeLines(asLines, anStatements, nPrevCaseLine + 1, i - 1, colVars, _
                                                                 0, oInfo)
                            nNumCase += 1
                        End If

                        nPrevCaseLine = i
                        ReDim Preserve oExprsCase(nNumCase)
                        ReDim Preserve oStmtsCase(nNumCase)
                        asWords = GetWords(asLines(i), sComment)
                        sSelectExpr = String.Join(" ", asWords, 1, asWords.Length - 1).Trim
                        If sSelectExpr.Length = 0 Then
                            SetStatus(oInfo, nStartLine, "Expression expected.")
                            Return New CStatementInvalidSyntax(asLines(nStartLine))
                        Else
                            ' Wrapping the Case list as a call lets commas separate values. "Case
                            ' 1, 3 To 5" becomes func ( 1, 3 To 5 ), a call whose arguments are 1
                            ' and a 'To' range. Clearing the name leaves the call as a plain
                            ' holder of those values.
                            oCaseExpr = DirectCast(TokenizeExpression("func ( " & sSelectExpr & " )", colVars, oInfo, _
                                                                      nStartLine), CExprFunctionCall)
                            If oCaseExpr IsNot Nothing Then oCaseExpr.FunctionName = ""
                            oExprsCase(nNumCase) = oCaseExpr
                            If oCaseExpr Is Nothing Then
                                SetStatus(oInfo, nStartLine, "Expression expected.")
                                Return New CStatementInvalidSyntax(asLines(nStartLine))
                            End If
                        End If
                    End If
                Case enuVBStatements.enuCaseElse
                    If nLevel = 1 Then
                        If nPrevCaseLine >= 0 Then
                            oStmtsCase(nNumCase) = TokenizeLines(asLines, anStatements, nPrevCaseLine + 1, i - 1, colVars, 0, oInfo)
                        End If
                        nPrevCaseLine = i
                        bFoundElse = True
                    End If
                Case enuVBStatements.enuSelectEndSelect
                    nLevel -= 1
                    If nLevel = 0 Then
                        ' The final section goes to the Case Else body when one was seen,
                        ' otherwise to the last Case.
                        If nPrevCaseLine >= 0 Then
                            If bFoundElse Then
                                oElseStmt = TokenizeLines(asLines, anStatements, nPrevCaseLine + 1, i - 1, colVars, _
                                                          0, oInfo)
                            Else
                                oStmtsCase(nNumCase) = TokenizeLines(asLines, anStatements, nPrevCaseLine + 1, i - 1, _
                                                                     colVars, 0, oInfo)
                            End If
                        End If

                        nPrevCaseLine = i
                        Exit For
                    End If
            End Select
        Next

        If nLevel > 0 Then
            SetStatus(oInfo, i, "Missing 'End Select'.")
            Return New CStatementInvalidSyntax(asLines(i))
        End If

        ' nStartLine is left on the End Select line, so TokenizeLines continues after it.
        nStartLine = i
        Return New CStatementSelectCase(oExprOn, oExprsCase, oStmtsCase, oElseStmt)
    End Function

    ''' <summary>
    ''' Builds a For or For Each loop, up to its matching Next. For and For Each share one nesting
    ''' counter, so each Next closes the innermost open loop of either kind. The header of the
    ''' outermost loop is parsed when first seen, and its body is built by a recursive TokenizeLines
    ''' call at the matching Next.
    ''' </summary>
    Private Shared Function TokenizeFor(ByVal asLines() As String, _
                                ByVal anStatements() As enuVBStatements, _
                                ByVal asWords() As String, _
                                ByRef nStartLine As Integer, _
                                ByVal nEndLine As Integer, _
                                ByVal colVars As SortedList(Of String, TypeDeclInfo), _
                                ByVal oInfo As CParseInfo) As CStatementBase
        Dim nForStart As Integer
        Dim nForLine As Integer
        Dim i As Integer
        Dim oStmts As CStatements
        Dim oVariable As CExprVariableReference
        Dim oStartExpr As CExprBase
        Dim oEndExpr As CExprBase
        Dim oStepExpr As CExprBase
        Dim oType As Type
        Dim oGroup As CExprBase

        oType = Nothing
        oVariable = Nothing
        oStartExpr = Nothing
        oEndExpr = Nothing
        oStepExpr = Nothing
        oGroup = Nothing
        oStmts = Nothing

        i = 0
        For nForLine = nStartLine To nEndLine
            Select Case anStatements(nForLine)
                Case enuVBStatements.enuFor
                    i += 1
                    If i = 1 Then
                        nForStart = nForLine
                        If Not GetForExpression(asWords, nForLine, colVars, oInfo, oVariable, oType, oStartExpr, oEndExpr, _
                                                oStepExpr) Then
                            Return New CStatementInvalidSyntax(asLines(nForLine))
                        End If
                    End If
                Case enuVBStatements.enuForEach
                    i += 1
                    If i = 1 Then
                        nForStart = nForLine
                        If Not GetForEachExpression(asWords, nForLine, colVars, oInfo, oVariable, oType, oGroup) Then
                            Return New CStatementInvalidSyntax(asLines(nForLine))
                        End If
                    End If
                Case enuVBStatements.enuNext
                    i -= 1
                    If i = 0 Then
                        If nForStart < 0 Then
                            SetStatus(oInfo, nForLine, "'Next' must be preceded by a matching 'For'.")
                            Return New CStatementInvalidSyntax(asLines(nForLine))
                        End If
                        ' The body is the lines strictly between the loop header and its Next.
                        oStmts = TokenizeLines(asLines, anStatements, nForStart + 1, nForLine - 1, colVars, 0, oInfo)
                        Exit For
                    End If
            End Select
        Next

        If i > 0 Then
            SetStatus(oInfo, nForLine, "Missing 'Next'.")
            Return New CStatementInvalidSyntax(asLines(nForLine))
        ElseIf Not oType Is Nothing Then
            SetStatus(oInfo, nForLine, "Variable declaration within a 'For' statement is not supported.")
            Return New CStatementInvalidSyntax(asLines(nForLine))
        End If

        ' The opener's own classification picks the constructor. Counter loops carry start, end
        ' and step expressions; For Each loops carry the collection expression.
        If anStatements(nStartLine) = enuVBStatements.enuFor Then
            nStartLine = nForLine
            Return New CStatementForLoop(oVariable, oType, oStartExpr, oEndExpr, oStepExpr, oStmts, False)
        ElseIf anStatements(nStartLine) = enuVBStatements.enuForEach Then
            nStartLine = nForLine
            Return New CStatementForLoop(oVariable, oType, oGroup, oStmts)
        Else
            nStartLine = nForLine
            Throw New Exception("Tokenize failed to tokenize For Loop properly!")
        End If
    End Function

    ''' <summary>
    ''' Splits "For v [As T] = start To end [Step s]" into its parts. '=' is found at a fixed
    ''' position, and 'To' and 'Step' are found by scanning forward. The loop variable is taken from
    ''' word 1 as written and is not looked up in colVars here.
    ''' </summary>
    Private Shared Function GetForExpression(ByVal asWords() As String, _
                                     ByVal nLine As Integer, _
                                     ByVal colVars As SortedList(Of String, TypeDeclInfo), _
                                     ByVal oInfo As CParseInfo, _
                                     ByRef oVariable As CExprVariableReference, _
                                     ByRef oType As Type, _
                                     ByRef oStartExpr As CExprBase, _
                                     ByRef oEndExpr As CExprBase, _
                                     ByRef oStepExpr As CExprBase) As Boolean
        Dim i As Integer
        Dim nAssignment As Integer = -1
        Dim nTo As Integer = -1
        Dim nStep As Integer = -1
        Dim sExpr As String

        oVariable = Nothing
        oType = Nothing
        oStartExpr = Nothing
        oEndExpr = Nothing
        oStepExpr = Nothing

        ' The shortest valid header, "For i = 1 To 10", has six words; with 'As' and a type it
        ' needs eight.
        If asWords.Length < 6 Then
            SetStatus(oInfo, nLine, "Invalid Syntax.")
            Return False
        End If

        oVariable = New CExprVariableReference(asWords(1))
        If asWords(2) = "As" Then
            If asWords.Length < 8 Then
                SetStatus(oInfo, nLine, "Invalid Syntax.")
                Return False
            End If

            If asWords(3) = "Integer" Then
                asWords(3) = "Int32"
            End If

            oType = Type.GetType(FixTypeCase(asWords(3)), False, True)
            If oType Is Nothing Then
                oType = Type.GetType(FixTypeCase("System." & asWords(3)), False, True)
            End If

            nAssignment = 4
        Else
            nAssignment = 2
        End If

        ' '=' must be word 2, or word 4 after "As Type".
        If asWords(nAssignment) <> "=" Then
            SetStatus(oInfo, nLine, "'=' expected in 'For' statement.")
            Return False
        End If

        For i = nAssignment + 1 To asWords.Length - 1
            If asWords(i) = "To" Then
                nTo = i
                Exit For
            End If
        Next

        If nTo < 0 Then
            SetStatus(oInfo, nLine, "'To' expected in 'For' statement.")
            Return False
        End If

        ' Step is searched for only after To, so the start expression always ends at the first To.
        For i = nTo + 1 To asWords.Length - 1
            If asWords(i) = "Step" Then
                nStep = i
                Exit For
            End If
        Next

        ' Example: "For i = 1 To n - 1 Step 2" has '=' at 2, To at 4 and Step at 8. The start is
        ' "1", the end is words 5 to 7, "n - 1", and the step is "2".
        sExpr = String.Join(" ", asWords, nAssignment + 1, nTo - (nAssignment + 1)).Trim
        If sExpr.Length = 0 Then
            SetStatus(oInfo, nLine, "Expression expected.")
            Return False
        Else
            oStartExpr = TokenizeExpression(sExpr, colVars, oInfo, nLine)
            If oStartExpr Is Nothing Then
                SetStatus(oInfo, nLine, "Expression expected.")
                Return False
            End If
        End If

        If nStep >= 0 Then
            sExpr = String.Join(" ", asWords, nStep + 1, asWords.Length - (nStep + 1)).Trim
            If sExpr.Length = 0 Then
                SetStatus(oInfo, nLine, "Expression expected.")
                Return False
            Else
                oStepExpr = TokenizeExpression(sExpr, colVars, oInfo, nLine)
                If oStepExpr Is Nothing Then
                    SetStatus(oInfo, nLine, "Expression expected.")
                    Return False
                End If
            End If
        Else
            ' With no Step, the end expression runs to the last word.
            nStep = asWords.Length
        End If

        sExpr = String.Join(" ", asWords, nTo + 1, nStep - (nTo + 1)).Trim
        If sExpr.Length = 0 Then
            SetStatus(oInfo, nLine, "Expression expected.")
            Return False
        Else
            oEndExpr = TokenizeExpression(sExpr, colVars, oInfo, nLine)
            If oEndExpr Is Nothing Then
                SetStatus(oInfo, nLine, "Expression expected.")
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Splits "For Each v [As T] In group" into the variable, an optional type and the group
    ''' expression. 'In' must be word 3, or word 5 after "As Type".
    ''' </summary>
    Private Shared Function GetForEachExpression(ByVal asWords() As String, _
                                         ByVal nLine As Integer, _
                                         ByVal colVars As SortedList(Of String, TypeDeclInfo), _
                                         ByVal oInfo As CParseInfo, _
                                         ByRef oVariable As CExprVariableReference, _
                                         ByRef oType As Type, _
                                         ByRef oGroupExpr As CExprBase) As Boolean
        Dim nAssignment As Integer = -1
        Dim sExpr As String

        ' "For Each x In list" is the shortest form, at five words; with "As Type" it needs seven.
        If asWords.Length < 5 Then
            SetStatus(oInfo, nLine, "Invalid Syntax.")
            Return False
        End If

        oVariable = New CExprVariableReference(asWords(2))
        If asWords(3) = "As" Then
            If asWords.Length < 7 Then
                SetStatus(oInfo, nLine, "Invalid Syntax.")
                Return False
            End If

            If asWords(4) = "Integer" Then
                asWords(4) = "Int32"
            End If

            oType = Type.GetType(asWords(4), False, True)
            If oType Is Nothing Then
                oType = Type.GetType(FixTypeCase("System." & asWords(4)), False, True)
            End If

            nAssignment = 5
        Else
            nAssignment = 3
        End If

        If asWords(nAssignment) <> "In" Then
            SetStatus(oInfo, nLine, "'In' expected in 'For Each' statement.")
            Return False
        End If

        sExpr = String.Join(" ", asWords, nAssignment + 1, asWords.Length - (nAssignment + 1)).Trim
        If sExpr.Length = 0 Then
            SetStatus(oInfo, nLine, "Expression expected.")
            Return False
        Else
            oGroupExpr = TokenizeExpression(sExpr, colVars, oInfo, nLine)
            If oGroupExpr Is Nothing Then
                SetStatus(oInfo, nLine, "Expression expected.")
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds a While loop, up to its matching End While. The condition comes from the opener's
    ''' words, which TokenizeLines passes in. Nested Whiles only change nLevel, and the body between
    ''' the outer While and its End While is tokenized recursively.
    ''' </summary>
    Private Shared Function TokenizeWhile(ByVal asLines() As String, _
                                  ByVal anStatements() As enuVBStatements, _
                                  ByVal asWords() As String, _
                                  ByRef nStartLine As Integer, _
                                  ByVal nEndLine As Integer, _
                                  ByVal colVars As SortedList(Of String, TypeDeclInfo), _
                                  ByVal oInfo As CParseInfo) As CStatementBase
        Dim i As Integer
        Dim oExpr As CExprBase = Nothing
        Dim oStmts As CStatementBase = Nothing
        Dim nStart As Integer
        Dim nLevel As Integer
        Dim sExpr As String

        nStart = -1
        nLevel = 0

        For i = nStartLine To nEndLine
            Select Case anStatements(i)
                Case enuVBStatements.enuWhile
                    nLevel += 1
                    If nLevel = 1 Then
                        nStart = i
                        ' The opener's words come from the caller's asWords, where word 0 is
                        ' While.
                        sExpr = String.Join(" ", asWords, 1, asWords.Length - 1).Trim
                        If sExpr.Length = 0 Then
                            ' A 'While' with no condition gets an empty literal as its condition
                            ' instead of an error.
                            oExpr = New CExprLiteral("")
                        Else
                            oExpr = TokenizeExpression(sExpr, colVars, oInfo, nStartLine)
                            If oExpr Is Nothing Then
                                SetStatus(oInfo, nStartLine, "Expression expected.")
                                Return New CStatementInvalidSyntax(asLines(nStartLine))
                            End If
                        End If
                    End If
                Case enuVBStatements.enuEndWhile
                    nLevel -= 1
                    If nLevel = 0 Then
                        If nStart < 0 Then
                            SetStatus(oInfo, i, "'End While' must be preceded by a matching 'While'.")
                            Return New CStatementInvalidSyntax(asLines(i))
                        End If

                        oStmts = TokenizeLines(asLines, anStatements, nStart + 1, i - 1, colVars, 0, _
                                               oInfo)
                        Exit For
                    End If
            End Select
        Next

        If nLevel > 0 Then
            SetStatus(oInfo, i, "Missing 'End While'.")
            Return New CStatementInvalidSyntax(asLines(i))
        End If

        nStartLine = i
        Return New CStatementLoop(CStatementLoop.enuLoopType.enuWhile, oExpr, oStmts)
    End Function

    ''' <summary>
    ''' Builds a Do loop, up to its matching Loop. The condition is read from the opener for Do
    ''' While and Do Until, or from the closer for Loop While and Loop Until. The loop type follows
    ''' from which line carried it, and plain Do with plain Loop has no condition.
    ''' </summary>
    Private Shared Function TokenizeDo(ByVal asLines() As String, _
                               ByVal anStatements() As enuVBStatements, _
                               ByVal asWords() As String, _
                               ByRef nStartLine As Integer, _
                               ByVal nEndLine As Integer, _
                               ByVal colVars As SortedList(Of String, TypeDeclInfo), _
                               ByVal oInfo As CParseInfo) As CStatementBase
        Dim i As Integer
        Dim oExpr As CExprBase = Nothing
        Dim oStmts As CStatementBase = Nothing
        Dim nStart As Integer
        Dim nLevel As Integer
        Dim nType As CStatementLoop.enuLoopType
        Dim sComment As String = ""
        Dim sExpr As String

        nStart = -1
        nLevel = 0
        nType = CStatementLoop.enuLoopType.enuDoLoop

        For i = nStartLine To nEndLine
            Select Case anStatements(i)
                Case enuVBStatements.enuDo
                    nLevel += 1
                    If nLevel = 1 Then
                        nStart = i
                    End If
                ' Loop While and Loop Until close only a plain Do, which ValidateStructure has
                ' already checked. The closer's own words give the condition.
                Case enuVBStatements.enuLoopWhile, enuVBStatements.enuLoopUntil
                    nLevel -= 1
                    If nLevel = 0 Then
                        If anStatements(i) = enuVBStatements.enuLoopWhile Then
                            nType = CStatementLoop.enuLoopType.enuDoLoopWhile
                        ElseIf anStatements(i) = enuVBStatements.enuLoopUntil Then
                            nType = CStatementLoop.enuLoopType.enuDoLoopUntil
                        End If

                        If nStart < 0 Then
                            SetStatus(oInfo, i, "'Loop' must be preceded by a matching 'Do'.")
                            Return New CStatementInvalidSyntax(asLines(i))
                        End If
                        ' The closer is a different line from the one TokenizeLines split, so its
                        ' words are read here. Word 0 is Loop and word 1 is While or Until, so
                        ' "Loop Until x > 3" gives "x > 3".
                        asWords = GetWords(asLines(i), sComment)
                        If asWords.Length >= 2 Then
                            sExpr = String.Join(" ", asWords, 2, asWords.Length - 2).Trim
                        Else
                            sExpr = ""
                        End If
                        If sExpr.Length = 0 Then
                            SetStatus(oInfo, i, "Expression expected.")
                            Return New CStatementInvalidSyntax(asLines(i))
                        Else
                            oExpr = TokenizeExpression(sExpr, colVars, oInfo, nStartLine)
                            If oExpr Is Nothing Then
                                SetStatus(oInfo, i, "Expression expected.")
                                Return New CStatementInvalidSyntax(asLines(i))
                            End If
                        End If

                        oStmts = TokenizeLines(asLines, anStatements, nStart + 1, i - 1, colVars, 0, oInfo)
                        Exit For
                    End If
                ' Do While and Do Until also open a level. At the outer level they take their
                ' condition from the words after the second one.
                Case enuVBStatements.enuDoWhile, enuVBStatements.enuDoUntil
                    nLevel += 1
                    If nLevel = 1 Then
                        nStart = i
                        If anStatements(i) = enuVBStatements.enuDoWhile Then
                            nType = CStatementLoop.enuLoopType.enuDoWhile
                        Else
                            nType = CStatementLoop.enuLoopType.enuDoUntil
                        End If
                        If asWords.Length >= 2 Then
                            sExpr = String.Join(" ", asWords, 2, asWords.Length - 2).Trim
                        Else
                            sExpr = ""
                        End If
                        If sExpr.Length = 0 Then
                            SetStatus(oInfo, i, "Expression expected.")
                            Return New CStatementInvalidSyntax(asLines(i))
                        Else
                            oExpr = TokenizeExpression(sExpr, colVars, oInfo, i)
                            If oExpr Is Nothing Then
                                SetStatus(oInfo, i, "Expression expected.")
                                Return New CStatementInvalidSyntax(asLines(i))
                            End If
                        End If
                    End If
                ' A plain Loop closes the innermost Do of any kind.
                Case enuVBStatements.enuLoop
                    nLevel -= 1
                    If nLevel = 0 Then
                        If nStart < 0 Then
                            SetStatus(oInfo, i, "'Loop' must be preceded by a matching 'Do'.")
                            Return New CStatementInvalidSyntax(asLines(i))
                        End If

                        oStmts = TokenizeLines(asLines, anStatements, nStart + 1, i - 1, colVars, _
                                               0, oInfo)
                        Exit For
                    End If
            End Select
        Next

        If nLevel > 0 Then
            SetStatus(oInfo, i, "Missing 'Loop'.")
            Return New CStatementInvalidSyntax(asLines(i))
        End If

        nStartLine = i
        ' Plain Do with plain Loop keeps enuDoLoop and a Nothing condition.
        Return New CStatementLoop(nType, oExpr, oStmts)
    End Function

    '-------------------------------------------------------------------------
    ' Convert expression to CExprXXX
    '-------------------------------------------------------------------------

    Private Shared Function TokenizeExpression(ByVal sExpr As String, _
                                       ByVal colVars As SortedList(Of String, TypeDeclInfo), _
                                       ByVal oInfo As CParseInfo, _
                                       ByVal nLine As Integer) As CExprBase
        ' Parses one expression: ConvertToRPN turns the text into reverse Polish tokens, and
        ' ConvertRPNToExpr builds the tree. It returns Nothing when either step fails. The text
        ' must consist of words separated by single spaces, as String.Join over GetWords output
        ' gives, because the tokenizer finds function calls by looking one character past a name.
        Dim oRPN As List(Of TypeRPN)

        oRPN = ConvertToRPN(sExpr.ToCharArray, colVars, oInfo, nLine)

        If oRPN Is Nothing OrElse oInfo.oStatus.bOK = False Then
            Return Nothing
        End If

        Return ConvertRPNToExpr(oRPN, nLine, oInfo)
    End Function

    ''' <summary>
    ''' Shunting-yard conversion of an expression into reverse Polish order. Operands go straight to
    ''' the output. Operators wait on a stack until one of lower or equal precedence arrives. '('
    ''' and function names stay on the stack until the matching ')', which pops the function into
    ''' the output with its argument count. A unary '+' or '-' becomes binary through an inserted 0
    ''' operand.
    ''' </summary>
    Private Shared Function ConvertToRPN(ByVal asChars() As Char, _
                                 ByVal colVars As SortedList(Of String, TypeDeclInfo), _
                                 ByVal oInfo As CParseInfo, _
                                 ByVal nLine As Integer) As List(Of TypeRPN)
        Dim oStack As New Stack(Of TypeRPN)
        Dim oRPN As New List(Of TypeRPN)
        Dim oNextToken As TypeRPN
        Dim i As Integer
        Dim anNumParameters() As Int32
        Dim nCurParamIndex As Integer
        ' bIsValue is True right after a complete operand, such as a number, variable, literal or
        ' closing bracket. It decides whether a '+' or '-' is binary or unary.
        Dim bIsValue As Boolean

        nCurParamIndex = -1
        Dim sToken As String = ""
        Dim nStartIndex As Integer = 0
        Dim nEndIndex As Integer = asChars.Length - 1
        Dim sValue As String

        bIsValue = False

        If asChars Is Nothing OrElse asChars.Length <= 0 Then
            SetStatus(oInfo, nLine, "Missing expression.")
            Return Nothing
        End If

        ' One counter per open function call, indexed by call-nesting depth through
        ' nCurParamIndex. The character count is an upper bound on that depth.
        ReDim anNumParameters(asChars.Length - 1)

        For i = nStartIndex To nEndIndex
            ' GetNextToken advances i to the whitespace after the token, or past the end, and the
            ' loop's own increment then steps onto the next character.
            sToken = GetNextToken(asChars, i).Trim
            If sToken.Length = 0 Then
                Continue For
            ElseIf IsNumber(sToken) Then
                oRPN.Add(New TypeRPN(sToken, enuTokenType.enuNumeric))
                bIsValue = True
            ElseIf IsStringLiteral(sToken) Then
                oRPN.Add(New TypeRPN(sToken, enuTokenType.enuStringLiteral))
                bIsValue = True
            ElseIf IsVariable(sToken, colVars) Then
                sValue = FixVariableCase(FixVariableNames(sToken), colVars)
                oRPN.Add(New TypeRPN(sValue, enuTokenType.enuVariable))
                bIsValue = True
            ElseIf IsOperator(sToken) Then
                ' Operators are left-associative: an incoming operator pops stacked operators of
                ' higher or equal precedence, so "8 - 3 - 2" is (8 - 3) - 2. Not is the exception
                ' on equal precedence, so "Not Not x" nests.
                While oStack.Count > 0 AndAlso IsOperator(oStack.Peek.sToken) AndAlso _
                    LowerPrecedence(sToken, oStack.Peek.sToken, bIsValue)

                    oRPN.Add(oStack.Pop)
                End While
                ' A '+' or '-' with no operand before it gets a 0. For "2 * -3", the output
                ' becomes 2 0 3 - *, that is 2 * (0 - 3).
                If sToken = "-" OrElse sToken = "+" Then
                    If Not bIsValue Then
                        oRPN.Add(New TypeRPN("0", enuTokenType.enuNumeric))
                    End If
                End If
                oStack.Push(New TypeRPN(sToken, enuTokenType.enuOperator))
                ' '[' is pushed with a '(' marker above it, so ']' can pop back to the marker. The
                ' '[' itself then stays on the stack as the bar-offset operator, so "Close [ 1 ]"
                ' gives Close 1 [.
                If sToken = "[" Then
                    oStack.Push(New TypeRPN("(", enuTokenType.enuOperator))
                End If
                bIsValue = False
            ElseIf IsFunctionWithParenthesis(sToken, asChars, i) Then
                oStack.Push(New TypeRPN(sToken, enuTokenType.enuFunction))

                nCurParamIndex += 1
                ' When '( )' follows right after the name, the call has no arguments and already
                ' counts as a value. Otherwise counting starts at 1, and each top-level comma adds
                ' one. Close to the end of the text, the count starts at 0.
                If i + 3 < asChars.Length - 1 Then
                    If asChars(i + 1) = "(" AndAlso asChars(i + 2) = " " AndAlso asChars(i + 3) = ")" Then
                        ' Empty parameter function like "Time()"
                        anNumParameters(nCurParamIndex) = 0
                        bIsValue = True
                    Else
                        ' Function like "Min(x,y)"
                        anNumParameters(nCurParamIndex) = 1
                        bIsValue = False
                    End If
                Else
                    anNumParameters(nCurParamIndex) = 0
                    bIsValue = True
                End If
            ElseIf IsVBConstant(oInfo, sToken) Then
                oRPN.Add(New TypeRPN(sToken, enuTokenType.enuNumeric))
                bIsValue = True
            ElseIf IsName(sToken, True) Then
                oRPN.Add(New TypeRPN(sToken, enuTokenType.enuFunction, 0))
                bIsValue = True
            ElseIf sToken = "," Then
                While oStack.Count > 0 AndAlso oStack.Peek.sToken <> "("
                    oRPN.Add(oStack.Pop)
                End While
                If oStack.Count = 0 Then
                    SetStatus(oInfo, nLine, "Missing '(', or invalid ','.")
                    Return Nothing
                End If
                bIsValue = False

                anNumParameters(nCurParamIndex) += 1
            ElseIf sToken = "(" Then
                oStack.Push(New TypeRPN(sToken, enuTokenType.enuOperator))
                bIsValue = False
            ElseIf sToken = "]" Then
                While oStack.Count > 0 AndAlso oStack.Peek.sToken <> "("
                    oRPN.Add(oStack.Pop)
                End While
                If oStack.Count = 0 Then
                    SetStatus(oInfo, nLine, "Missing '[' or parenthesis mismatch.")
                    Return Nothing
                Else
                    oStack.Pop()
                    bIsValue = True
                End If
            ElseIf sToken = ")" Then
                While oStack.Count > 0 AndAlso oStack.Peek.sToken <> "("
                    oRPN.Add(oStack.Pop)
                End While
                If oStack.Count = 0 Then
                    SetStatus(oInfo, nLine, "Missing '(' or parenthesis mismatch.")
                    Return Nothing
                Else
                    oStack.Pop()
                    If oStack.Count > 0 AndAlso oStack.Peek.nType = enuTokenType.enuFunction Then
                        oNextToken = oStack.Pop
                        oNextToken.nNumArguments = anNumParameters(nCurParamIndex)
                        oRPN.Add(oNextToken)
                        nCurParamIndex -= 1
                    End If
                    bIsValue = True
                End If
            Else
                ' Token not found
                SetStatus(oInfo, nLine, "Invalid token '" & sToken & "' in expression.")
                Return Nothing
            End If
        Next

        ' Operators left on the stack are appended in pop order, and any '(' still there means an
        ' unclosed parenthesis.
        While oStack.Count > 0
            If oStack.Peek.sToken = "(" OrElse oStack.Peek.sToken = ")" Then
                SetStatus(oInfo, nLine, "Parenthesis mismatch.")
                Return Nothing
            Else
                oRPN.Add(oStack.Pop)
            End If
        End While

        Return oRPN
    End Function

    ''' <summary>
    ''' Reads one token starting at nIndex and stops at whitespace, leaving nIndex on that
    ''' whitespace or past the end. A token that starts with a quote keeps its spaces until it holds
    ''' an even number of quotes, so a quoted "a b" comes back whole.
    ''' </summary>
    Private Shared Function GetNextToken(ByVal asChars() As Char, ByRef nIndex As Integer) As String
        Dim sToken As String = ""
        Dim i As Integer
        Dim nCount As Integer
        Dim asQuotes() As Char
        Dim nLastIndex As Integer = asChars.Length - 1

        Do While nIndex <= nLastIndex
            If Char.IsWhiteSpace(asChars(nIndex)) = False Then
                sToken = sToken & asChars(nIndex)
            ElseIf sToken.StartsWith("""") Then
                ' We are in a string literal
                If (nIndex < asChars.Length - 1) AndAlso asChars(nIndex + 1) = """"c Then
                    ' There is another quote next to this one, so it must be part of the string and is not
                    ' a closing quote
                    sToken &= asChars(nIndex)
                Else
                    ' An even count means the literal's opening and closing quotes, plus any
                    ' doubled quotes, are all present.
                    nCount = 0
                    asQuotes = sToken.ToCharArray
                    For i = 0 To asQuotes.Length - 1
                        If asQuotes(i) = """"c Then
                            nCount += 1
                        End If
                    Next
                    If nCount Mod 2 = 0 Then
                        ' If we are here, then we've reached the end of a string literal
                        Return sToken
                    Else
                        ' If we are here, we've found a white-space in a string literal
                        sToken = sToken & asChars(nIndex)
                    End If
                End If
            Else
                ' Whitespace ends an ordinary token. A leading space returns an empty token, which
                ' ConvertToRPN skips.
                Return sToken
            End If

            nIndex += 1
        Loop

        Return sToken
    End Function

    ''' <summary>
    ''' Builds the tree from reverse Polish tokens, using an array with one slot per token. Operands
    ''' occupy their own slot. An operator combines the nearest filled slot to its left with the
    ''' filled slot before that, stores the result in the earlier slot and clears the later one.
    ''' When the expression is well formed, only slot 0 is filled at the end.
    ''' </summary>
    Private Shared Function ConvertRPNToExpr(ByVal oRPN As List(Of TypeRPN), ByVal nLine As Integer, _
                                     ByVal oInfo As CParseInfo) As CExprBase
        Dim oSubTree() As CExprBase
        Dim i As Integer
        Dim oExpr(oRPN.Count - 1) As CExprBase
        Dim nStartIndex As Integer
        Dim nEndIndex As Integer
        Dim oOp As CExprOperator.enuOperator
        Dim j As Integer

        For i = 0 To oRPN.Count - 1
            Select Case oRPN.Item(i).nType
                Case enuTokenType.enuOperator
                    oOp = OperatorToEnum(oRPN.Item(i).sToken)
                    ' The nearest filled slot before the operator is its right operand.
                    For nEndIndex = i - 1 To 0 Step -1
                        If Not oExpr(nEndIndex) Is Nothing Then
                            Exit For
                        End If
                    Next
                    If oOp <> CExprOperator.enuOperator.enuNot Then
                        For nStartIndex = nEndIndex - 1 To 0 Step -1
                            If Not oExpr(nStartIndex) Is Nothing Then
                                Exit For
                            End If
                        Next
                        If nStartIndex < 0 OrElse nEndIndex < 0 OrElse nStartIndex >= nEndIndex Then
                            SetStatus(oInfo, nLine, "Syntax error, missing operand.")
                            Return Nothing
                        End If
                        ' Example: for 1 2 3 * +, the '*' at index 3 combines slots 1 and 2 into
                        ' slot 1. Then the '+' at index 4 combines slots 0 and 1 into slot 0,
                        ' giving 1 + (2 * 3).
                        oExpr(nStartIndex) = New CExprOperator(oExpr(nStartIndex), oOp, oExpr(nEndIndex))
                        oExpr(nEndIndex) = Nothing
                    Else
                        If nEndIndex < 0 Then
                            SetStatus(oInfo, nLine, "Syntax error, missing operand.")
                            Return Nothing
                        End If
                        ' Not is unary. It wraps its operand with an empty literal as the left
                        ' side and keeps the operand's slot.
                        oExpr(nEndIndex) = New CExprOperator(New CExprLiteral(""), oOp, oExpr(nEndIndex))
                    End If

                Case enuTokenType.enuFunction
                    ' A function takes the nNumArguments nearest filled slots and fills the
                    ' argument array from its end, so the argument order matches the source order.
                    ' The call is stored in the earliest slot taken, or in its own slot when it
                    ' has no arguments.
                    ReDim oSubTree(oRPN.Item(i).nNumArguments - 1)
                    nStartIndex = i
                    For j = oRPN.Item(i).nNumArguments - 1 To 0 Step -1
                        For nStartIndex = nStartIndex - 1 To 0 Step -1
                            If Not oExpr(nStartIndex) Is Nothing Then
                                Exit For
                            End If
                        Next
                        If nStartIndex < 0 Then
                            SetStatus(oInfo, nLine, "Syntax error, missing operands for function.")
                            Return Nothing
                        Else
                            oSubTree(j) = oExpr(nStartIndex)
                            oExpr(nStartIndex) = Nothing
                        End If
                    Next
                    oExpr(nStartIndex) = New CExprFunctionCall(oRPN.Item(i).sToken, oSubTree)
                Case enuTokenType.enuNumeric
                    oExpr(i) = New CExprLiteral(oRPN.Item(i).sToken)
                Case enuTokenType.enuStringLiteral
                    oExpr(i) = New CExprLiteral(oRPN.Item(i).sToken)
                Case enuTokenType.enuVariable
                    oExpr(i) = New CExprVariableReference(oRPN.Item(i).sToken)

                Case Else
                    SetStatus(oInfo, nLine, "Syntax error: enuTokenType not implemented: " & CInt(oRPN.Item(0).nType))
                    Return Nothing
            End Select
        Next

        ' An empty result records an error and returns a literal 0 rather than Nothing.
        If oExpr Is Nothing OrElse oExpr(0) Is Nothing Then
            SetStatus(oInfo, nLine, "Syntax error: no valid expression found.")

            Return New CExprLiteral("0")
        End If
        ' Any second filled slot means operands with no operator joining them, as in "a b".
        For i = 1 To oExpr.Length - 1
            If oExpr(i) IsNot Nothing Then
                SetStatus(oInfo, nLine, "Syntax error: invalid expression.")
            End If
        Next
        Return oExpr(0)
    End Function

    '-------------------------------------------------------------------------
    ' Miscellaneous functions
    '-------------------------------------------------------------------------

    Private Shared Function GetWords(ByVal sLine As String, ByRef sComment As String) As String()
        ' Splits one line into words and moves its comment into sComment. Every operator and
        ' punctuation character outside string literals is padded with spaces, runs of spaces and
        ' tabs are collapsed, padded compound operators are rejoined, and each string literal,
        ' quotes included, becomes one word. For example, x>=f(1,"a b") gives x, >=, f, (, 1, the
        ' comma, the quoted a b, and ).
        Dim sRed() As String
        Dim sFinal() As String = New String() {}
        Dim sItem As String
        ' Characters in this set are split off as words of their own. '.' is not among them, so
        ' dotted names such as Signal.ExitLevel stay whole.
        Dim sParameters() As Char = "^+-*/\&<>={}()[],:#".ToCharArray
        Dim nStartIndex As Integer
        Dim bAlreadyString As Boolean = False
        Dim bHasStrings As Boolean
        Dim nIndex As Integer
        Dim nQuote As Integer = 0
        Dim i As Integer

        ' Removes anything after the ' character
        sComment = GetComment(sLine)

        ' Determines if there are quotes on the string
        bHasStrings = sLine.IndexOf(""""c, 0) >= 0

        ' Searches for the first appearance of the specified parameters
        nStartIndex = sLine.IndexOfAny(sParameters, 0)

        While nStartIndex >= 0 'while still finding the parameters

            If (bHasStrings = True) Then
                'Determines if the parameter is between two quotes
                Do
                    ' Counts the quotes from the last checked position up to the character found.
                    ' Each quote passed flips bAlreadyString, so an odd number before the
                    ' character means it is inside a literal and is left untouched.
                    nQuote = sLine.IndexOf(""""c, nQuote)

                    If nQuote >= 0 Then
                        If nQuote <= nStartIndex Then
                            'If previously was already a string, it's no longer,
                            'otherwise it is
                            bAlreadyString = Not bAlreadyString
                        End If
                        'We go to the next "
                        nQuote = nQuote + 1
                    End If
                Loop Until nQuote = -1 OrElse nQuote > nStartIndex
                nQuote = nStartIndex
            End If

            'if the parameter found is not in quotes or the first position in
            'quotes, then we have to add a space before and after it
            If bAlreadyString = False Then
                ' This part of code adds two spaces before and after the character
                ' found in-order to indentify the different words in the oLine.
                sItem = sLine.Substring(nStartIndex, 1)
                ' Padding shifts the rest of the line by two, so the next search starts just after
                ' the padded character.
                sLine = sLine.Substring(0, nStartIndex) & " " & _
                    sItem & " " & sLine.Substring(nStartIndex + 1)

                nStartIndex = sLine.IndexOfAny(sParameters, nStartIndex + 2)
            Else
                ' In case the character is in-between 2 quotes, it skips to the next
                ' one without adding any spaces
                nStartIndex = sLine.IndexOfAny(sParameters, nStartIndex + 1)
            End If
        End While

        ' Splitting on quotes puts the text outside literals in even segments and the literal
        ' contents in odd ones, so the clean-up below never touches literal text.
        Dim asSegments() As String = sLine.Split(""""c)

        For i = 0 To asSegments.Length - 1
            If i Mod 2 = 0 Then
                ' We are not in a string anymore

                ' Now that the string has been divided, remove all the
                ' duplicate spaces, tabs, etcc...
                If asSegments(i).Length > 0 Then
                    asSegments(i) = InfiniteReplace(asSegments(i), vbTab, " ")
                    asSegments(i) = InfiniteReplace(asSegments(i), "  ", " ")

                    ' The spacing step broke compound operators such as "<=" into "< =", and these
                    ' replacements join them again. "& H" is joined only before hex digits, so a
                    ' hex literal like "&HFF" stays one word and "& High" stays a concatenation.
                    asSegments(i) = asSegments(i).Replace("^ =", "^=")
                    asSegments(i) = asSegments(i).Replace("* =", "*=")
                    asSegments(i) = asSegments(i).Replace("/ =", "/=")
                    asSegments(i) = asSegments(i).Replace("\ =", "\=")
                    asSegments(i) = asSegments(i).Replace("+ =", "+=")
                    asSegments(i) = asSegments(i).Replace("- =", "-=")
                    asSegments(i) = asSegments(i).Replace("& =", "&=")
                    asSegments(i) = asSegments(i).Replace("> >", ">>")
                    asSegments(i) = asSegments(i).Replace("< <", "<<")
                    asSegments(i) = asSegments(i).Replace("< >", "<>")
                    asSegments(i) = asSegments(i).Replace("> =", ">=")
                    asSegments(i) = asSegments(i).Replace("= >", "=>")
                    asSegments(i) = asSegments(i).Replace("< =", "<=")
                    asSegments(i) = asSegments(i).Replace("= <", "=<")
                    asSegments(i) = Text.RegularExpressions.Regex.Replace(asSegments(i), "& H(?=[0-9A-Fa-f]+[SILUsilu]*\b)", "&H")
                End If
            End If
        Next

        ' Converts string to array.
        For i = 0 To asSegments.Length - 1
            If i Mod 2 = 0 Then
                If asSegments(i).Length > 0 Then
                    ' Outside literals the words are now separated by single spaces, so a plain
                    ' split gives them.
                    sRed = asSegments(i).Split(New String() {" ", vbTab}, StringSplitOptions.RemoveEmptyEntries)
                    nIndex = sFinal.Length
                    ReDim Preserve sFinal(sFinal.Length + sRed.Length - 1)
                    Array.ConstrainedCopy(sRed, 0, sFinal, nIndex, sRed.Length)
                End If
            Else
                ' An empty even segment between two odd ones comes from a doubled quote inside a
                ' literal. The second part is glued to the previous word, so "a""b" in the source
                ' stays one word with its inner doubled quote.
                If i <> 0 AndAlso asSegments(i - 1).Length = 0 AndAlso sFinal.Length > 0 Then
                    ' Do nothing
                Else
                    ReDim Preserve sFinal(sFinal.Length)
                    sFinal(sFinal.Length - 1) = ""
                End If

                sFinal(sFinal.Length - 1) &= """" & asSegments(i) & """"
            End If
        Next

        Return sFinal
    End Function

    ''' <summary>
    ''' Cuts sLine, which is ByRef, at the first apostrophe outside a string literal and returns the
    ''' cut part, apostrophe included; the remaining line is trimmed. Without such an apostrophe,
    ''' the line is left as it is and "" is returned.
    ''' </summary>
    Private Shared Function GetComment(ByRef sLine As String) As String
        Dim i As Integer
        Dim bWithinString As Boolean
        Dim sComment As String = ""
        Dim asChars() As Char = sLine.ToCharArray

        For i = 0 To asChars.Length - 1
            If asChars(i) = """"c Then
                bWithinString = Not bWithinString
            ElseIf Not bWithinString AndAlso asChars(i) = "'"c Then
                sComment = sLine.Substring(i)
                sLine = sLine.Substring(0, i).Trim
                Exit For
            End If
        Next

        Return sComment
    End Function

    ''' <summary>
    ''' Replaces repeatedly until the text stops changing, because one Replace pass can leave new
    ''' matches: four spaces become two, and then one.
    ''' </summary>
    Private Shared Function InfiniteReplace(ByVal sLine As String, _
                                    ByVal sSearch As String, _
                                    ByVal sReplace As String) As String
        Dim sBefore As String

        Do
            sBefore = sLine
            sLine = sBefore.Replace(sSearch, sReplace)
        Loop Until sLine = sBefore

        Return sLine
    End Function

    ''' <summary>
    ''' A token counts as a string literal when it is at least two characters long and starts and
    ''' ends with a double quote.
    ''' </summary>
    Private Shared Function IsStringLiteral(ByVal sToken As String) As Boolean
        Dim c() As Char = sToken.Trim.ToCharArray

        If sToken.Length < 2 OrElse c(0) <> """" OrElse c(c.Length - 1) <> """" Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns True for an identifier: a letter or '_' first, then letters, digits, '_' and, when
    ''' bAllowDots is set, '.' anywhere but last. A leading '_' needs at least one letter or digit
    ''' after it, and names longer than 1023 characters are rejected. The token must not be empty,
    ''' because its first character is read directly.
    ''' </summary>
    Friend Shared Function IsName(ByVal sToken As String, ByVal bAllowDots As Boolean) As Boolean
        Dim i As Integer
        Dim asChars() As Char = sToken.ToCharArray
        Dim bHasUnderscoreMinimumCond As Boolean

        ' "_" alone and "1a" fail, as does "a."; "_1", "a_b" and, with dots allowed, "a.b" pass.
        If Not (Char.IsLetter(asChars(0)) Or asChars(0) = "_"c) Then
            Return False
        End If

        For i = 1 To asChars.Length - 1
            If Not (Char.IsLetterOrDigit(asChars(i)) Or asChars(i) = "_"c) Then
                ' '.' is valid only if dots are allowed and it isn't the last char
                If asChars(i) <> "." OrElse Not bAllowDots OrElse i >= asChars.Length - 1 Then
                    Return False
                End If
            End If
        Next

        ' we need to check for the '_' underscore minimum condition
        If asChars(0) = "_"c Then
            For i = 1 To asChars.Length - 1
                If Char.IsLetterOrDigit(asChars(i)) Then
                    bHasUnderscoreMinimumCond = True
                    Exit For
                End If
            Next
            If Not bHasUnderscoreMinimumCond Then
                Return False
            End If
        End If

        If sToken.Length > 1023 Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' A token is a variable when its name, after one-letter shortcuts such as C for Close are
    ''' expanded, is in colVars and the token is an undotted identifier.
    ''' </summary>
    Private Shared Function IsVariable(ByVal sToken As String, ByVal colVars As SortedList(Of String, TypeDeclInfo)) As Boolean
        If Not colVars.ContainsKey(FixVariableNames(sToken)) Then
            Return False
        ElseIf Not IsName(sToken, False) Then
            Return False
        End If

        Return True
    End Function

    ' Returns true if the token is a name and is followed by a parenthesis
    Private Shared Function IsFunctionWithParenthesis(ByVal sToken As String, ByVal asChars() As Char, ByVal nIndex As Integer) As Boolean
        ' nIndex is where GetNextToken stopped, the space after the name, so nIndex + 1 is the
        ' first character of the next word. This relies on words being separated by single spaces.
        If nIndex + 1 < asChars.Length Then
            If Not IsName(sToken, True) OrElse asChars(nIndex + 1) <> "(" Then
                Return False
            End If
        Else
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Accepts whatever VB's IsNumeric accepts, plus a number followed by one type-suffix
    ''' character: "10!" and "5L" pass because "10" and "5" are numeric and the last character is a
    ''' suffix. Text starting with "&amp;H" whose part before the last character is numeric also
    ''' passes. Option Compare Text lets the suffix cases match both letter cases.
    ''' </summary>
    Friend Shared Function IsNumber(ByVal sToken As String) As Boolean
        Dim sPart1 As String
        Dim sPart2 As String

        ' Try to test natural format that includes exponentiation "1e-4"
        ' or literals that are not complete test "1." and ".1"
        If IsNumeric(sToken) Then
            Return True
        End If

        If sToken.Length >= 2 Then
            sPart1 = sToken.Substring(0, sToken.Length - 1)

            ' Test without trailing character
            If Not IsNumeric(sPart1) Then
                Return False
            Else
                sPart2 = sToken.Substring(sToken.Length - 1)

                ' Check for VB numeric suffixes
                '  S I % L & R F ! D # (and same lowercase)
                Select Case sPart2
                    Case "s", "i", "%", "l", "&", "f", "!", "r", "#", "d"
                        Return True
                    Case Else
                        ' Also test for hexadecimal numbers
                        If sPart1.StartsWith("&H") Then
                            Return True
                        End If
                End Select
            End If
        End If

        Return False
    End Function

    Private Shared Function IsComment(ByVal sLine As String) As Boolean
        Return sLine.StartsWith("'")
    End Function

    ''' <summary>
    ''' Finds the first word after word 0 that is '=' or ends with '=' outside parentheses, and
    ''' returns its index in nAssignment, which is -1 otherwise. In "f(a = b)" the '=' is inside
    ''' parentheses, so that line is not an assignment.
    ''' </summary>
    Private Shared Function IsAssignment(ByVal asWords() As String, ByRef nAssignment As Integer) As Boolean
        Dim i As Integer
        Dim nNumPar As Integer

        nNumPar = 0
        nAssignment = -1

        For i = 1 To asWords.Length - 1
            If asWords(i) = "(" Then
                nNumPar += 1
            ElseIf asWords(i) = ")" Then
                nNumPar -= 1
            ElseIf nNumPar = 0 Then
                ' Compound operators were rejoined into single words by GetWords, so "+=" and "<="
                ' both end with '=' and both match here.
                If asWords(i) = "=" OrElse asWords(i).EndsWith("=") Then
                    nAssignment = i
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Walks the expression tree through TopExpressions and reports whether any node is a
    ''' bar-offset operator.
    ''' </summary>
    Private Shared Function UsesBaroffset(ByVal oExpr As CExprBase) As Boolean
        Dim i As Integer
        Dim oTmp() As CExprBase

        If TypeOf (oExpr) Is CExprOperator AndAlso _
            DirectCast(oExpr, CExprOperator).Operand = CExprOperator.enuOperator.enuBarOffset Then
            Return True
        End If

        oTmp = oExpr.TopExpressions
        For i = 0 To oTmp.Length - 1
            If UsesBaroffset(oTmp(i)) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Names that cannot be declared as variables: the fixed price, bar and signal names, the
    ''' return-variable name for oReturnType, and whatever the optional keyword callbacks in oInfo
    ''' report. The comparisons ignore case.
    ''' </summary>
    Private Shared Function IsReservedKeyword(ByVal oInfo As CParseInfo, ByVal sName As String, _
                                       ByVal oReturnType As Type) As Boolean
        Select Case sName
            Case "Open", "High", "Low", "Close", "Volume", "Bar"
                Return True
            Case "Signal", "LongSignal", "ShortSignal", "ExitSignal"
                Return True
            Case "NumRec"
                Return True
            Case GetReturnVarName(oReturnType)
                Return True
        End Select

        ' Each callback is consulted only when it is set, so with neither set only the fixed names
        ' count as reserved.
        If Not oInfo.delIsNETKeyword Is Nothing AndAlso oInfo.delIsNETKeyword(sName) Then
            Return True
        End If
        If Not oInfo.delIsOmniLanguageKeyword Is Nothing AndAlso oInfo.delIsOmniLanguageKeyword(sName) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Asks the optional constant callback about the token; without a callback, nothing is a
    ''' constant. The type the callback reports is not used.
    ''' </summary>
    Private Shared Function IsVBConstant(ByVal oInfo As CParseInfo, ByVal sToken As String) As Boolean
        Dim Handled As Boolean = False
        Dim RetType As Type = Nothing
        If Not oInfo.delIsNETConstant Is Nothing Then
            Handled = oInfo.delIsNETConstant(sToken, RetType)
        End If
        Return Handled
    End Function

    ''' <summary>
    ''' Looks the token up in a ';'-delimited list with ';' added on both sides, so only whole
    ''' entries match: '&gt;' does not match inside '&gt;&gt;'. The comparison ignores case, so
    ''' 'mod' and 'AND' count.
    ''' </summary>
    Private Shared Function IsOperator(ByVal sToken As String) As Boolean
        Return (InStr(";+;-;*;/;\;&;^;>>;<<;<;>;=;>=;=>;<=;=<;<>;Mod;Not;And;AndAlso;Or;OrElse;" & _
            "XOR;To;[;", ";" & sToken & ";", CompareMethod.Text) > 0)
    End Function

    ''' <summary>
    ''' Maps operator text to the operator enum, and text it does not know gives enuNone. Under
    ''' Option Compare Text, the "OR" case also matches "Or".
    ''' </summary>
    Private Shared Function OperatorToEnum(ByVal sToken As String) As CExprOperator.enuOperator
        Select Case sToken
            Case "+"
                Return CExprOperator.enuOperator.enuAdd
            Case "-"
                Return CExprOperator.enuOperator.enuSubstract
            Case "*"
                Return CExprOperator.enuOperator.enuMultiply
            Case "/"
                Return CExprOperator.enuOperator.enuDivide
            Case "\"
                Return CExprOperator.enuOperator.enuIntDivide
            Case "^"
                Return CExprOperator.enuOperator.enuPowerOf
            Case "<<"
                Return CExprOperator.enuOperator.enuBitwiseShiftLeft
            Case ">>"
                Return CExprOperator.enuOperator.enuBitwiseShiftRight
            Case "Mod"
                Return CExprOperator.enuOperator.enuModulo
            Case "And"
                Return CExprOperator.enuOperator.enuAND
            Case "AndAlso"
                Return CExprOperator.enuOperator.enuANDALSO
            Case "OR"
                Return CExprOperator.enuOperator.enuOR
            Case "OrElse"
                Return CExprOperator.enuOperator.enuORELSE
            Case "XOR"
                Return CExprOperator.enuOperator.enuXOR
            Case "Not"
                Return CExprOperator.enuOperator.enuNot
            Case ">"
                Return CExprOperator.enuOperator.enuLarger
            Case ">="
                Return CExprOperator.enuOperator.enuLargerOrEqual
            Case "="
                Return CExprOperator.enuOperator.enuEqual
            Case "<"
                Return CExprOperator.enuOperator.enuSmaller
            Case "<="
                Return CExprOperator.enuOperator.enuSmallerOrEqual
            Case "<>"
                Return CExprOperator.enuOperator.enuUnEqual
            Case "&"
                Return CExprOperator.enuOperator.enuConcatenate
            Case "["
                Return CExprOperator.enuOperator.enuBarOffset

                ' That's not an operator really but we don't really have a better place to handle it
            Case "To"
                Return CExprOperator.enuOperator.enuSelectCaseTo

            Case Else
                Return CExprOperator.enuOperator.enuNone
        End Select
    End Function

    ''' <summary>
    ''' True when the incoming operator sToken1 should pop sToken2 off the stack: its precedence is
    ''' lower, or equal while it is not Not. The stacked operator is always rated as binary.
    ''' </summary>
    Private Shared Function LowerPrecedence(ByVal sToken1 As String, _
                                            ByVal sToken2 As String, _
                                            ByVal bPriorTokenIsValue As Boolean) As Boolean
        Return (OperatorPrecendence(sToken1, bPriorTokenIsValue) < OperatorPrecendence(sToken2, True) OrElse _
            (OperatorPrecendence(sToken1, bPriorTokenIsValue) = OperatorPrecendence(sToken2, True) AndAlso _
            sToken1 <> "Not"))
    End Function

    ''' <summary>
    ''' Higher numbers bind tighter. '[' is highest, so a bar offset attaches to its operand first.
    ''' 'To' is lowest, so "3 To 5" in a Case list keeps whole expressions on each side.
    ''' </summary>
    Private Shared Function OperatorPrecendence(ByVal sToken As String, _
                                                ByVal bPriorTokenIsValue As Boolean) As Int32
        Select Case sToken
            Case "["
                Return 13
            Case "^"
                Return 12
            Case "*", "/"
                Return 11
            Case "\"
                Return 10
            Case "Mod"
                Return 9
            Case "+", "-"
                If bPriorTokenIsValue Then
                    Return 8
                Else
                    ' A unary sign is rated 50 only as the incoming token, so it never pops
                    ' anything and waits on the stack. Once stacked it is rated as binary 8, so
                    ' "-2 ^ 2" becomes 0 2 2 ^ -, that is -(2 ^ 2).
                    Return 50
                End If
            Case "&"
                Return 7
            Case ">>", "<<"
                Return 6
            Case "=", "<>", "<", "<=", "=<", ">", ">=", "=>"
                Return 5
            Case "Not"
                Return 4
            Case "And", "AndAlso"
                Return 3
            Case "Or", "OrElse"
                Return 2
            Case "XOR"
                Return 1
            Case "To"
                Return -1

                ' Not an operator
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Expands the one-letter shortcuts O, H, L, C and V to the price names and returns any other
    ''' text unchanged. Because Select Case ignores case here, a lowercase "c" expands too.
    ''' </summary>
    Private Shared Function FixVariableNames(ByVal sVariable As String) As String
        Select Case sVariable
            Case "O"
                Return "Open"
            Case "H"
                Return "High"
            Case "L"
                Return "Low"
            Case "C"
                Return "Close"
            Case "V"
                Return "Volume"
            Case Else
                Return sVariable
        End Select
    End Function

    ''' <summary>
    ''' Post-pass over every expression in oVBA.Expressions that is a function call. Signal becomes
    ''' Signal.Type with Bar as an added argument. ExitLevel and ProfitLevel, with or without the
    ''' Signal prefix, get Bar only when called with no arguments. Other names go through
    ''' delTranslate when it is given; the result, or the unchanged name without a callback, is
    ''' prefixed with '_' when it starts with "plot" but does not end with "trendline", ignoring
    ''' case.
    ''' </summary>
    Private Shared Sub FixFunctionNames(ByVal oVBA As CStatements, _
                                ByVal delTranslate As CParser.DelegateTranslateFunctionName)
        Dim oTop As CExprBase()
        Dim oAllExprs As CExprBase() = oVBA.Expressions
        Dim i As Integer
        Dim oExpr As CExprBase()
        Dim old As CExprFunctionCall
        Dim sNewName As String

        For i = 0 To oAllExprs.Length - 1
            If TypeOf (oAllExprs(i)) Is CExprFunctionCall Then
                sNewName = ""
                old = DirectCast(oAllExprs(i), CExprFunctionCall)
                oTop = old.TopExpressions
                oExpr = Nothing
                Select Case old.FunctionName
                    Case "Signal"
                        sNewName = "Signal.Type"
                        CExprBase.AddExpressions(oExpr, New CExprVariableReference("Bar"))
                    Case "ExitLevel", "Signal.ExitLevel"
                        sNewName = "Signal.ExitLevel"
                        If old.NumParameters = 0 Then
                            CExprBase.AddExpressions(oExpr, New CExprVariableReference("Bar"))
                        End If
                    Case "ProfitLevel", "Signal.ProfitLevel"
                        sNewName = "Signal.ProfitLevel"
                        If old.NumParameters = 0 Then
                            CExprBase.AddExpressions(oExpr, New CExprVariableReference("Bar"))
                        End If

                    Case Else
                        If Not delTranslate Is Nothing Then
                            sNewName = delTranslate(old.FunctionName, True)
                            If sNewName.ToLower.StartsWith("plot") AndAlso Not sNewName.ToLower.EndsWith("trendline") Then
                                sNewName = "_" & sNewName
                            End If
                        Else
                            If old.FunctionName.ToLower.StartsWith("plot") AndAlso Not old.FunctionName.ToLower.EndsWith("trendline") Then
                                sNewName = "_" & old.FunctionName
                            End If
                        End If

                End Select

                ' We always go here to fix the parameters
                CExprBase.AddExpressions(oExpr, oTop)
                old.TopExpressions = oExpr
                If sNewName.Length > 0 Then
                    old.FunctionName = sNewName
                End If
            End If
        Next
    End Sub

    ' This method changes bar-offset expressions on the Bar variable:
    ' Bar[n] is turned into Bar - n, so that it refers to the bar index n bars back.
    ' This is needed especially for security loops when using Bar[0] to refer
    ' to one chart of security with the GetSecurity function.
    Private Shared Sub FixBarDereference(ByVal oVBA As CStatements)
        Dim oExprOp As CExprOperator
        Dim oAllExprs As CExprBase() = oVBA.Expressions
        Dim i As Integer

        For i = 0 To oAllExprs.Length - 1
            If TypeOf (oAllExprs(i)) Is CExprOperator Then
                oExprOp = DirectCast(oAllExprs(i), CExprOperator)
                If oExprOp.Operand = CExprOperator.enuOperator.enuBarOffset AndAlso _
                    oExprOp.LeftExpression.GenerateCode = "Bar" Then
                    oExprOp.Operand = CExprOperator.enuOperator.enuSubstract
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the name as stored in the matching TypeDeclInfo, so a variable declared as "myTotal"
    ''' and written "MYTOTAL" is emitted as declared. Unknown names are returned unchanged.
    ''' </summary>
    Private Shared Function FixVariableCase(ByVal sVariable As String, ByVal colVars As SortedList(Of String, TypeDeclInfo)) As String
        If Not colVars.ContainsKey(sVariable) Then
            Return sVariable
        Else
            Return colVars(sVariable).sVarName
        End If
    End Function

    ''' <summary>
    ''' Lower-cases each dot-separated part and upper-cases its first letter, so "system.double"
    ''' becomes "System.Double". "DateTime" becomes "Datetime", which Type.GetType still resolves
    ''' because its callers ask for a case-insensitive lookup.
    ''' </summary>
    Private Shared Function FixTypeCase(ByVal sType As String) As String
        Dim asWords() As String
        Dim i As Integer

        asWords = sType.Split("."c)

        For i = 0 To asWords.Length - 1
            asWords(i) = asWords(i).ToLower
            Mid(asWords(i), 1, 1) = Mid(asWords(i), 1, 1).ToUpper
        Next

        Return String.Join(".", asWords)
    End Function

    '---------------------------------------------------------------------------
    ' Debug code
    '---------------------------------------------------------------------------

    Private Shared Function DumpRPN(ByVal oRPN As List(Of TypeRPN)) As String
        ' Debug helper that returns the tokens of a reverse Polish list separated by spaces, for
        ' example "1 2 3 * +".
        Dim i As Integer
        Dim sResult As String = ""

        For i = 0 To oRPN.Count - 1
            sResult &= oRPN(i).sToken & " "
        Next

        Return sResult.Trim
    End Function

    ''' <summary>
    ''' Debug helper that lists each expression from oVBA.Expressions by its ToString, one per line.
    ''' </summary>
    Public Shared Function DumpExpressionsFromStatements(ByVal oVBA As CStatements) As String
        Dim oAllExprs As CExprBase()
        Dim i As Integer
        Dim sRet As String = ""

        oAllExprs = oVBA.Expressions
        For i = 0 To oAllExprs.Length - 1
            sRet &= oAllExprs(i).ToString & vbNewLine
        Next

        Return sRet.Trim
    End Function

    ''' <summary>
    ''' Debug helper that lists each statement in oVBA.Statements by its ToString, one per line.
    ''' </summary>
    Public Shared Function DumpTokens(ByVal oVBA As CStatements) As String
        Dim i As Integer
        Dim oStmts As CStatementBase()
        Dim sRet As String = ""

        oStmts = oVBA.Statements
        For i = 0 To oStmts.Length - 1
            sRet &= oStmts(i).ToString & vbNewLine
        Next

        Return sRet.Trim
    End Function
End Class
