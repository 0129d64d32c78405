' Stand-in for the Microsoft Jet 4.0 SQL dialect: translates the Jet SQL the program writes into SQLite SQL
' (bracketed names, #date# literals and "MM/dd/yyyy HH:mm:ss" strings as ISO dates, True/False, PARAMETERS
' clauses, SELECT INTO, SELECT TOP n, DELETE * / joined DELETE and UPDATE, CREATE TABLE with Jet types and
' COUNTER, CREATE/DROP INDEX ... ON, ALTER TABLE ADD/DROP, Jet functions, DAO's * and ? LIKE wildcards).
Option Strict Off
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace JetEngine

    Friend Enum enuTok
        Space
        Word
        Bracket
        Str
        Num
        Param
        Op
    End Enum

    Friend Class CTok
        Public Kind As enuTok
        Public Text As String
        Public Value As String
        Public Slot As String

        Public Sub New(ByVal nKind As enuTok, ByVal sText As String, Optional ByVal sValue As String = Nothing)
            Kind = nKind
            Text = sText
            Value = If(sValue, sText)
        End Sub

        Public Function IsWord(ByVal s As String) As Boolean
            Return Kind = enuTok.Word AndAlso String.Equals(Value, s, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Function IsOp(ByVal s As String) As Boolean
            Return Kind = enuTok.Op AndAlso Text = s
        End Function

        Public ReadOnly Property IsName As Boolean
            Get
                Return Kind = enuTok.Word OrElse Kind = enuTok.Bracket
            End Get
        End Property
    End Class

    Public NotInheritable Class CJetSql

        Private Shared ReadOnly msFunctions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "IIF", "NZ", "FORMAT", "VAL", "UCASE", "LCASE", "LEFT", "RIGHT", "MID", "LEN", "INSTR", "NOW", "DATE", "TIME",
            "DATEVALUE", "YEAR", "MONTH", "DAY", "HOUR", "MINUTE", "SECOND", "WEEKDAY", "DATEADD", "DATEDIFF",
            "DATESERIAL", "CINT", "CLNG", "CDBL", "CSNG", "CSTR", "CDATE", "CBOOL", "CCUR", "INT", "FIX", "SGN", "SQR",
            "ISNULL", "SPACE", "STR", "CHR", "ASC", "STRCOMP", "SWITCH", "CHOOSE"}

        Private Shared ReadOnly moUSDate As New Regex("^\s*\d{1,2}/\d{1,2}/\d{4}(\s+\d{1,2}:\d{2}(:\d{2})?(\s*[AP]M)?)?\s*$", RegexOptions.IgnoreCase)

        Public Shared Function QuoteName(ByVal s As String) As String
            If s.Contains("]") Then Return """" & s.Replace("""", """""") & """"
            Return "[" & s & "]"
        End Function

        Public Shared Function QuoteString(ByVal s As String) As String
            Return "'" & s.Replace("'", "''") & "'"
        End Function

        ''' <summary>A Jet date literal's text (#...#, month first) as a date, or Nothing.</summary>
        Public Shared Function ParseJetDate(ByVal s As String) As Date?
            Dim d As Date
            If Date.TryParse(s, CultureInfo.GetCultureInfo("en-US"), DateTimeStyles.AllowWhiteSpaces, d) Then Return d
            If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d) Then Return d
            Return Nothing
        End Function

        Private Shared Function Tokenize(ByVal s As String) As List(Of CTok)
            Dim oToks As New List(Of CTok)
            Dim i As Integer = 0
            Dim n As Integer = s.Length
            While i < n
                Dim c As Char = s(i)
                Dim j As Integer
                If Char.IsWhiteSpace(c) Then
                    j = i
                    While j < n AndAlso Char.IsWhiteSpace(s(j))
                        j += 1
                    End While
                    oToks.Add(New CTok(enuTok.Space, " "))
                    i = j
                ElseIf c = "'"c OrElse c = """"c Then
                    Dim oValue As New StringBuilder()
                    j = i + 1
                    While j < n
                        If s(j) = c Then
                            If j + 1 < n AndAlso s(j + 1) = c Then
                                oValue.Append(c)
                                j += 2
                                Continue While
                            End If
                            Exit While
                        End If
                        oValue.Append(s(j))
                        j += 1
                    End While
                    Dim sValue As String = oValue.ToString()
                    ' Jet leaves a quoted string literal as it is, but this stub rewrites any
                    ' string literal whose whole text looks like a month-first date or date-time
                    ' (for example '1/2/2020 3:04 PM') into the ISO date text from
                    ' CJetTypes.FormatDate. This happens even where the literal is never compared
                    ' with a date, such as a value inserted into a text column.
                    If moUSDate.IsMatch(sValue) Then
                        Dim d As Date? = ParseJetDate(sValue)
                        If d.HasValue Then sValue = CJetTypes.FormatDate(d.Value)
                    End If
                    oToks.Add(New CTok(enuTok.Str, QuoteString(sValue), sValue))
                    i = j + 1
                ElseIf c = "["c OrElse c = "`"c Then
                    j = s.IndexOf(If(c = "["c, "]"c, "`"c), i + 1)
                    If j < 0 Then j = n
                    Dim sName As String = s.Substring(i + 1, j - i - 1)
                    oToks.Add(New CTok(enuTok.Bracket, QuoteName(sName), sName))
                    i = j + 1
                ElseIf c = "#"c AndAlso s.IndexOf("#"c, i + 1) > 0 AndAlso s.IndexOf("#"c, i + 1) - i < 40 Then
                    j = s.IndexOf("#"c, i + 1)
                    Dim d As Date? = ParseJetDate(s.Substring(i + 1, j - i - 1))
                    If d.HasValue Then
                        Dim sIso As String = CJetTypes.FormatDate(d.Value)
                        oToks.Add(New CTok(enuTok.Str, QuoteString(sIso), sIso))
                        i = j + 1
                    Else
                        oToks.Add(New CTok(enuTok.Op, "#"))
                        i += 1
                    End If
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(s(i + 1))) Then
                    j = i
                    While j < n AndAlso (Char.IsDigit(s(j)) OrElse s(j) = "."c)
                        j += 1
                    End While
                    If j < n AndAlso (s(j) = "e"c OrElse s(j) = "E"c) AndAlso j + 1 < n AndAlso (Char.IsDigit(s(j + 1)) OrElse ((s(j + 1) = "+"c OrElse s(j + 1) = "-"c) AndAlso j + 2 < n AndAlso Char.IsDigit(s(j + 2)))) Then
                        j += 2
                        While j < n AndAlso Char.IsDigit(s(j))
                            j += 1
                        End While
                    End If
                    oToks.Add(New CTok(enuTok.Num, s.Substring(i, j - i)))
                    i = j
                ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c Then
                    j = i + 1
                    While j < n AndAlso (Char.IsLetterOrDigit(s(j)) OrElse s(j) = "_"c OrElse s(j) = "@"c OrElse s(j) = "$"c)
                        j += 1
                    End While
                    oToks.Add(New CTok(enuTok.Word, s.Substring(i, j - i)))
                    i = j
                ElseIf c = "?"c Then
                    oToks.Add(New CTok(enuTok.Param, "?"))
                    i += 1
                Else
                    Dim sTwo As String = If(i + 1 < n, s.Substring(i, 2), "")
                    If sTwo = "<>" OrElse sTwo = "<=" OrElse sTwo = ">=" OrElse sTwo = "!=" OrElse sTwo = "||" Then
                        oToks.Add(New CTok(enuTok.Op, sTwo))
                        i += 2
                    Else
                        oToks.Add(New CTok(enuTok.Op, c.ToString()))
                        i += 1
                    End If
                End If
            End While
            Return oToks
        End Function

        ' ---------- helpers over token lists ----------

        Private Shared Function NextSig(ByVal oToks As List(Of CTok), ByVal i As Integer) As Integer
            Dim j As Integer = i + 1
            While j < oToks.Count AndAlso oToks(j).Kind = enuTok.Space
                j += 1
            End While
            Return j
        End Function

        Private Shared Function PrevSig(ByVal oToks As List(Of CTok), ByVal i As Integer) As Integer
            Dim j As Integer = i - 1
            While j >= 0 AndAlso oToks(j).Kind = enuTok.Space
                j -= 1
            End While
            Return j
        End Function

        Private Shared Function SigAt(ByVal oToks As List(Of CTok), ByVal i As Integer) As CTok
            If i < 0 OrElse i >= oToks.Count Then Return New CTok(enuTok.Space, "")
            Return oToks(i)
        End Function

        Private Shared Function Emit(ByVal oToks As IEnumerable(Of CTok)) As String
            Dim oText As New StringBuilder()
            For Each oTok As CTok In oToks
                oText.Append(oTok.Text)
            Next
            Return oText.ToString().Trim()
        End Function

        ''' <summary>Finds the first depth-0 word sWord at or after nStart (-1 if none).</summary>
        Private Shared Function FindWord(ByVal oToks As List(Of CTok), ByVal sWord As String, ByVal nStart As Integer, Optional ByVal nEnd As Integer = -1) As Integer
            Dim nDepth As Integer = 0
            If nEnd < 0 Then nEnd = oToks.Count
            For i As Integer = nStart To nEnd - 1
                If oToks(i).IsOp("(") Then nDepth += 1
                If oToks(i).IsOp(")") Then nDepth -= 1
                If nDepth = 0 AndAlso oToks(i).IsWord(sWord) Then Return i
            Next
            Return -1
        End Function

        Private Shared Function ContainsWord(ByVal oToks As List(Of CTok), ByVal sWord As String, ByVal nStart As Integer, ByVal nEnd As Integer) As Boolean
            For i As Integer = nStart To Math.Min(nEnd, oToks.Count) - 1
                If oToks(i).IsWord(sWord) Then Return True
            Next
            Return False
        End Function

        ''' <summary>Splits tokens nStart..nEnd-1 at depth-0 commas.</summary>
        Private Shared Function SplitCommas(ByVal oToks As List(Of CTok), ByVal nStart As Integer, ByVal nEnd As Integer) As List(Of List(Of CTok))
            Dim oParts As New List(Of List(Of CTok))
            Dim oCur As New List(Of CTok)
            Dim nDepth As Integer = 0
            For i As Integer = nStart To nEnd - 1
                Dim oTok As CTok = oToks(i)
                If oTok.IsOp("(") Then nDepth += 1
                If oTok.IsOp(")") Then nDepth -= 1
                If nDepth = 0 AndAlso oTok.IsOp(",") Then
                    oParts.Add(oCur)
                    oCur = New List(Of CTok)
                Else
                    oCur.Add(oTok)
                End If
            Next
            oParts.Add(oCur)
            Return oParts
        End Function

        Private Shared Function Sig(ByVal oToks As List(Of CTok)) As List(Of CTok)
            Dim oList As New List(Of CTok)
            For Each oTok As CTok In oToks
                If oTok.Kind <> enuTok.Space Then oList.Add(oTok)
            Next
            Return oList
        End Function

        Private Shared Function IndexName(ByVal sTable As String, ByVal sIndex As String, ByVal bPrimary As Boolean) As String
            Return sTable & "|" & sIndex & If(bPrimary, "|P", "")
        End Function

        ' ---------- translation ----------

        ''' <summary>Translates one Jet SQL text. oExtraParams names undeclared parameters (found by the caller).</summary>
        Public Shared Function Translate(ByVal sSql As String, ByVal bAnsi89 As Boolean, ByVal oFile As CJetFile, ByVal oExtraParams As IList(Of String), ByVal bFailOnError As Boolean) As CJetBatch
            Dim oBatch As New CJetBatch()
            oBatch.Original = sSql
            Dim oToks As List(Of CTok) = Tokenize(sSql)

            ' PARAMETERS name type, ... ;
            Dim nFirst As Integer = NextSig(oToks, -1)
            If SigAt(oToks, nFirst).IsWord("PARAMETERS") Then
                Dim nSemi As Integer = nFirst
                While nSemi < oToks.Count AndAlso Not oToks(nSemi).IsOp(";")
                    nSemi += 1
                End While
                For Each oDecl As List(Of CTok) In SplitCommas(oToks, nFirst + 1, nSemi)
                    Dim oSig As List(Of CTok) = Sig(oDecl)
                    If oSig.Count = 0 Then Continue For
                    oBatch.ParamNames.Add(oSig(0).Value)
                    oBatch.ParamTypes.Add(If(oSig.Count > 1, CJetTypes.FromDeclared(oSig(1).Value), 0))
                Next
                oToks.RemoveRange(0, Math.Min(nSemi + 1, oToks.Count))
            End If
            If oExtraParams IsNot Nothing Then
                For Each sName As String In oExtraParams
                    oBatch.ParamNames.Add(sName)
                    oBatch.ParamTypes.Add(0)
                Next
            End If
            While oToks.Count > 0 AndAlso (oToks(oToks.Count - 1).Kind = enuTok.Space OrElse oToks(oToks.Count - 1).IsOp(";"))
                oToks.RemoveAt(oToks.Count - 1)
            End While
            nFirst = NextSig(oToks, -1)
            Dim sVerb As String = SigAt(oToks, nFirst).Value.ToUpperInvariant()
            Dim bDDL As Boolean = (sVerb = "CREATE" OrElse sVerb = "ALTER" OrElse sVerb = "DROP")

            ' [table] IN 'other file' -> the table of that file, attached
            If oFile IsNot Nothing Then
                For i As Integer = oToks.Count - 1 To 0 Step -1
                    If Not oToks(i).IsWord("IN") Then Continue For
                    Dim nPath As Integer = NextSig(oToks, i)
                    Dim nTable As Integer = PrevSig(oToks, i)
                    If SigAt(oToks, nPath).Kind <> enuTok.Str OrElse Not SigAt(oToks, nTable).IsName Then Continue For
                    Dim sSchema As String = oFile.AttachExternal(oToks(nPath).Value)
                    oToks(nTable) = New CTok(enuTok.Word, sSchema & "." & QuoteName(oToks(nTable).Value))
                    oToks.RemoveRange(i, nPath - i + 1)
                Next
            End If

            ' token by token
            For i As Integer = 0 To oToks.Count - 1
                Dim oTok As CTok = oToks(i)
                Dim oPrev As CTok = SigAt(oToks, PrevSig(oToks, i))
                Dim oNext As CTok = SigAt(oToks, NextSig(oToks, i))
                Select Case oTok.Kind
                    Case enuTok.Word, enuTok.Bracket
                        If oPrev.IsOp(".") OrElse oNext.IsOp(".") Then Continue For
                        Dim sParam As String = FindParam(oBatch.ParamNames, oTok.Value)
                        If oTok.Kind = enuTok.Word AndAlso Not oNext.IsOp("(") AndAlso (oTok.IsWord("TRUE") OrElse oTok.IsWord("FALSE")) Then
                            oToks(i) = New CTok(enuTok.Num, If(oTok.IsWord("TRUE"), "-1", "0"))
                        ElseIf oTok.IsWord("MOD") Then
                            oToks(i) = New CTok(enuTok.Op, "%")
                        ElseIf oTok.IsWord("DISTINCTROW") Then
                            oToks(i) = New CTok(enuTok.Word, "DISTINCT")
                        ElseIf oTok.Kind = enuTok.Word AndAlso Not bDDL AndAlso oNext.IsOp("(") AndAlso msFunctions.Contains(oTok.Value) Then
                            oToks(i) = New CTok(enuTok.Word, "J_" & oTok.Value.ToUpperInvariant())
                        ElseIf sParam IsNot Nothing AndAlso Not oNext.IsOp("(") AndAlso Not bDDL Then
                            oToks(i) = New CTok(enuTok.Param, "?") With {.Slot = sParam}
                        ElseIf oTok.Kind = enuTok.Word AndAlso oTok.Value.StartsWith("@") AndAlso Not bDDL Then
                            oBatch.ParamNames.Add(oTok.Value)
                            oBatch.ParamTypes.Add(0)
                            oToks(i) = New CTok(enuTok.Param, "?") With {.Slot = oTok.Value}
                        End If
                    Case enuTok.Str
                        If bAnsi89 AndAlso oPrev.IsWord("LIKE") Then
                            ' Only the * and ? wildcards are mapped. Jet's # (any single digit)
                            ' and its [charlist] and [!charlist] classes pass through unchanged to
                            ' SQLite's LIKE, which treats them as literal characters, so such
                            ' patterns match differently than under Jet.
                            Dim sPattern As String = oTok.Value.Replace("*"c, "%"c).Replace("?"c, "_"c)
                            oToks(i) = New CTok(enuTok.Str, QuoteString(sPattern), sPattern)
                        End If
                    Case enuTok.Op
                        ' Jet's & treats a Null operand as an empty string, so "a" & Null gives
                        ' "a". SQLite's || yields NULL when either operand is NULL, so a
                        ' concatenation involving a Null field gives NULL here.
                        If oTok.IsOp("&") Then oToks(i) = New CTok(enuTok.Op, "||")
                End Select
            Next

            Dim oMain As New CJetStatement()
            Select Case sVerb
                Case "SELECT"
                    TranslateSelect(oToks, nFirst, oBatch, oMain)
                Case "DELETE"
                    TranslateDelete(oToks, nFirst)
                Case "UPDATE"
                    TranslateUpdate(oToks, nFirst, bFailOnError)
                Case "INSERT"
                    If Not bFailOnError Then oToks.Insert(nFirst + 1, New CTok(enuTok.Word, " OR IGNORE"))
                Case "CREATE"
                    Dim oNext As CTok = SigAt(oToks, NextSig(oToks, nFirst))
                    If oNext.IsWord("TABLE") Then
                        TranslateCreateTable(oToks, nFirst, oBatch)
                        Return Finish(oBatch)
                    ElseIf oNext.IsWord("INDEX") OrElse oNext.IsWord("UNIQUE") Then
                        TranslateCreateIndex(oToks, nFirst)
                    End If
                Case "DROP"
                    Dim nWhat As Integer = NextSig(oToks, nFirst)
                    Dim nName As Integer = NextSig(oToks, nWhat)
                    Dim sName As String = SigAt(oToks, nName).Value
                    If SigAt(oToks, nWhat).IsWord("TABLE") Then
                        If oFile IsNot Nothing AndAlso oFile.IsLink(sName) Then
                            oBatch.Statements.Add(New CJetStatement() With {.Kind = enuStmtKind.DropLink, .Target = sName})
                        Else
                            oBatch.Statements.Add(New CJetStatement() With {.Sql = "DROP TABLE " & QuoteName(sName)})
                            oBatch.Statements.Add(New CJetStatement() With {.Kind = enuStmtKind.DropTableProps, .Target = sName})
                        End If
                        Return Finish(oBatch)
                    ElseIf SigAt(oToks, nWhat).IsWord("INDEX") Then
                        Dim nOn As Integer = FindWord(oToks, "ON", nName + 1)
                        If nOn > 0 Then
                            Dim sTable As String = SigAt(oToks, NextSig(oToks, nOn)).Value
                            Dim sReal As String = If(oFile IsNot Nothing, oFile.RealIndexName(sTable, sName), Nothing)
                            If sReal Is Nothing Then sReal = IndexName(sTable, sName, False)
                            oBatch.Statements.Add(New CJetStatement() With {.Sql = "DROP INDEX " & QuoteName(sReal)})
                            Return Finish(oBatch)
                        End If
                    End If
                Case "ALTER"
                    TranslateAlter(oToks, nFirst, oBatch, oFile)
                    Return Finish(oBatch)
            End Select
            SetSlots(oMain, oToks)
            oMain.Sql = Emit(oToks)
            oBatch.Statements.Insert(0, oMain)
            Return Finish(oBatch)
        End Function

        Private Shared Function FindParam(ByVal oNames As List(Of String), ByVal sName As String) As String
            For Each s As String In oNames
                If String.Equals(s, sName, StringComparison.OrdinalIgnoreCase) Then Return s
            Next
            Return Nothing
        End Function

        ''' <summary>Collects each statement's parameter slots from its '?' markers.</summary>
        Private Shared Function Finish(ByVal oBatch As CJetBatch) As CJetBatch
            For Each oStmt As CJetStatement In oBatch.Statements
                oStmt.Declared = oBatch.ParamNames
                If oStmt.Sql Is Nothing Then Continue For
                If oStmt.Slots.Count = 0 Then
                    For Each oTok As CTok In Tokenize(oStmt.Sql)
                        If oTok.Kind = enuTok.Param Then oStmt.Slots.Add(Nothing)
                    Next
                End If
            Next
            Return oBatch
        End Function

        Private Shared Sub SetSlots(ByVal oStmt As CJetStatement, ByVal oToks As List(Of CTok))
            oStmt.Slots.Clear()
            For Each oTok As CTok In oToks
                If oTok.Kind = enuTok.Param Then oStmt.Slots.Add(oTok.Slot)
            Next
        End Sub

        Private Shared Sub TranslateSelect(ByVal oToks As List(Of CTok), ByVal nFirst As Integer, ByVal oBatch As CJetBatch, ByVal oMain As CJetStatement)
            oBatch.IsSelect = True
            ' TOP n -> LIMIT n
            Dim nAfter As Integer = NextSig(oToks, nFirst)
            Dim bDistinct As Boolean = False
            If SigAt(oToks, nAfter).IsWord("DISTINCT") OrElse SigAt(oToks, nAfter).IsWord("ALL") Then
                bDistinct = SigAt(oToks, nAfter).IsWord("DISTINCT")
                nAfter = NextSig(oToks, nAfter)
            End If
            Dim sLimit As String = Nothing
            ' In Jet, TOP n with an ORDER BY also returns every row tied with the last one, and
            ' TOP n PERCENT returns that share of the rows. Here PERCENT is removed and n becomes
            ' a plain LIMIT row count, so TOP 10 PERCENT over 200 rows gives 10 rows rather than
            ' Jet's 20, and ties beyond n are cut off.
            If SigAt(oToks, nAfter).IsWord("TOP") Then
                Dim nNum As Integer = NextSig(oToks, nAfter)
                sLimit = SigAt(oToks, nNum).Text
                Dim nEnd As Integer = nNum
                If SigAt(oToks, NextSig(oToks, nNum)).IsWord("PERCENT") Then nEnd = NextSig(oToks, nNum)
                oToks.RemoveRange(nAfter, nEnd - nAfter + 1)
            End If
            ' SELECT ... INTO target FROM ...
            Dim nFrom As Integer = FindWord(oToks, "FROM", nFirst)
            Dim nInto As Integer = FindWord(oToks, "INTO", nFirst, If(nFrom < 0, oToks.Count, nFrom))
            If nInto > 0 Then
                Dim nName As Integer = NextSig(oToks, nInto)
                oMain.Kind = enuStmtKind.SelectInto
                oMain.Target = oToks(nName).Value
                oMain.Counts = True
                oToks.RemoveRange(nInto, nName - nInto + 1)
                oBatch.IsSelect = False
                nFrom = FindWord(oToks, "FROM", nFirst)
            End If
            If sLimit IsNot Nothing Then oToks.Add(New CTok(enuTok.Word, " LIMIT " & sLimit))
            ' a plain one-table SELECT can carry rowids for DAO updates
            If nFrom > 0 AndAlso Not bDistinct AndAlso oMain.Kind = enuStmtKind.Normal Then
                Dim nTable As Integer = NextSig(oToks, nFrom)
                Dim nRest As Integer = NextSig(oToks, nTable)
                Dim oRest As CTok = SigAt(oToks, nRest)
                If SigAt(oToks, nTable).IsName AndAlso (nRest >= oToks.Count OrElse oRest.IsWord("WHERE") OrElse oRest.IsWord("ORDER") OrElse oRest.IsWord("LIMIT")) AndAlso
                   Not ContainsWord(oToks, "GROUP", nFrom, oToks.Count) AndAlso Not ContainsWord(oToks, "UNION", 0, oToks.Count) Then
                    Dim bAggregate As Boolean = False
                    For i As Integer = nFirst To nFrom - 1
                        If oToks(i).Kind = enuTok.Word AndAlso SigAt(oToks, NextSig(oToks, i)).IsOp("(") AndAlso
                           (oToks(i).IsWord("COUNT") OrElse oToks(i).IsWord("SUM") OrElse oToks(i).IsWord("MIN") OrElse oToks(i).IsWord("MAX") OrElse oToks(i).IsWord("AVG")) Then bAggregate = True
                    Next
                    If Not bAggregate Then
                        oBatch.BaseTable = oToks(nTable).Value
                        oBatch.IsSimple = True
                    End If
                End If
            End If
            SetSlots(oMain, oToks)
        End Sub

        ''' <summary>The SELECT with the base table's rowid as first column (for updatable DAO recordsets).</summary>
        Public Shared Function WithRowid(ByVal sSql As String, ByVal sTable As String) As String
            Dim oToks As List(Of CTok) = Tokenize(sSql)
            Dim nFirst As Integer = NextSig(oToks, -1)
            oToks.Insert(nFirst + 1, New CTok(enuTok.Word, " " & QuoteName(sTable) & ".rowid AS [__jet_rowid],"))
            Return Emit(oToks)
        End Function

        Private Shared Sub TranslateDelete(ByVal oToks As List(Of CTok), ByVal nFirst As Integer)
            Dim nFrom As Integer = FindWord(oToks, "FROM", nFirst)
            If nFrom < 0 Then Return
            Dim oTarget As List(Of CTok) = Sig(oToks.GetRange(nFirst + 1, nFrom - nFirst - 1))
            Dim bJoin As Boolean = ContainsWord(oToks, "JOIN", nFrom, oToks.Count)
            If bJoin Then
                Dim sTable As String = Nothing
                If oTarget.Count > 0 AndAlso oTarget(0).IsName Then
                    sTable = oTarget(0).Value
                Else
                    Dim nTable As Integer = NextSig(oToks, nFrom)
                    While nTable < oToks.Count AndAlso oToks(nTable).IsOp("(")
                        nTable = NextSig(oToks, nTable)
                    End While
                    sTable = oToks(nTable).Value
                End If
                Dim oRest As List(Of CTok) = oToks.GetRange(nFrom + 1, oToks.Count - nFrom - 1)
                oToks.Clear()
                oToks.Add(New CTok(enuTok.Word, "DELETE FROM " & QuoteName(sTable) & " WHERE rowid IN (SELECT " & QuoteName(sTable) & ".rowid FROM"))
                oToks.AddRange(oRest)
                oToks.Add(New CTok(enuTok.Op, ")"))
            Else
                oToks.RemoveRange(nFirst + 1, nFrom - nFirst - 1)
                oToks.Insert(nFirst + 1, New CTok(enuTok.Space, " "))
            End If
        End Sub

        Private Shared Sub TranslateUpdate(ByVal oToks As List(Of CTok), ByVal nFirst As Integer, ByVal bFailOnError As Boolean)
            Dim nSet As Integer = FindWord(oToks, "SET", nFirst)
            If nSet < 0 Then Return
            Dim nWhere As Integer = FindWord(oToks, "WHERE", nSet)
            Dim nSetEnd As Integer = If(nWhere < 0, oToks.Count, nWhere)
            ' SET [t].[c] = ... : SQLite takes the bare column name on the left
            Dim oAssigns As List(Of List(Of CTok)) = SplitCommas(oToks, nSet + 1, nSetEnd)
            Dim oNewSet As New List(Of CTok)
            For Each oAssign As List(Of CTok) In oAssigns
                If oNewSet.Count > 0 Then oNewSet.Add(New CTok(enuTok.Op, ","))
                Dim nEq As Integer = oAssign.FindIndex(Function(t) t.IsOp("="))
                If nEq > 0 Then
                    Dim oLeft As List(Of CTok) = Sig(oAssign.GetRange(0, nEq))
                    oNewSet.Add(New CTok(enuTok.Space, " "))
                    oNewSet.Add(oLeft(oLeft.Count - 1))
                    oNewSet.Add(New CTok(enuTok.Space, " "))
                    oNewSet.AddRange(oAssign.GetRange(nEq, oAssign.Count - nEq))
                Else
                    oNewSet.AddRange(oAssign)
                End If
            Next
            oNewSet.Add(New CTok(enuTok.Space, " "))
            Dim oWhere As List(Of CTok) = If(nWhere < 0, New List(Of CTok), oToks.GetRange(nWhere + 1, oToks.Count - nWhere - 1))
            Dim oHead As List(Of CTok) = oToks.GetRange(nFirst + 1, nSet - nFirst - 1)
            Dim nJoin As Integer = oHead.FindIndex(Function(t) t.IsWord("JOIN"))
            Dim oResult As New List(Of CTok)
            oResult.Add(New CTok(enuTok.Word, If(bFailOnError, "UPDATE ", "UPDATE OR IGNORE ")))
            If nJoin < 0 Then
                oResult.AddRange(oHead)
                oResult.Add(New CTok(enuTok.Word, " SET"))
                oResult.AddRange(oNewSet)
                If nWhere >= 0 Then
                    oResult.Add(New CTok(enuTok.Word, "WHERE "))
                    oResult.AddRange(oWhere)
                End If
            Else
                ' UPDATE a INNER JOIN b ON cond SET ... WHERE w  ->  UPDATE a SET ... FROM b WHERE (cond) AND (w)
                Dim oSigHead As List(Of CTok) = Sig(oHead)
                Dim nJ As Integer = oSigHead.FindIndex(Function(t) t.IsWord("JOIN"))
                Dim nTargetEnd As Integer = nJ
                If nTargetEnd > 0 AndAlso (oSigHead(nTargetEnd - 1).IsWord("INNER") OrElse oSigHead(nTargetEnd - 1).IsWord("LEFT") OrElse oSigHead(nTargetEnd - 1).IsWord("RIGHT")) Then nTargetEnd -= 1
                Dim nOn As Integer = oSigHead.FindIndex(nJ, Function(t) t.IsWord("ON"))
                oResult.AddRange(Spaced(oSigHead.GetRange(0, nTargetEnd)))
                oResult.Add(New CTok(enuTok.Word, " SET"))
                oResult.AddRange(oNewSet)
                oResult.Add(New CTok(enuTok.Word, "FROM "))
                oResult.AddRange(Spaced(oSigHead.GetRange(nJ + 1, nOn - nJ - 1)))
                oResult.Add(New CTok(enuTok.Word, " WHERE ("))
                oResult.AddRange(Spaced(oSigHead.GetRange(nOn + 1, oSigHead.Count - nOn - 1)))
                oResult.Add(New CTok(enuTok.Word, ")"))
                If nWhere >= 0 Then
                    oResult.Add(New CTok(enuTok.Word, " AND ("))
                    oResult.AddRange(oWhere)
                    oResult.Add(New CTok(enuTok.Word, ")"))
                End If
            End If
            oToks.RemoveRange(nFirst, oToks.Count - nFirst)
            oToks.AddRange(oResult)
        End Sub

        Private Shared Function Spaced(ByVal oToks As List(Of CTok)) As List(Of CTok)
            Dim oList As New List(Of CTok)
            For Each oTok As CTok In oToks
                If oList.Count > 0 Then oList.Add(New CTok(enuTok.Space, " "))
                oList.Add(oTok)
            Next
            Return oList
        End Function

        ' ---------- DDL ----------

        Private Shared ReadOnly msMemo As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"MEMO", "NOTE", "LONGCHAR", "LONGTEXT", "NTEXT"}

        ''' <summary>A Jet column definition as SQLite text; reports primary/unique/counter flags.</summary>
        Private Shared Function ColumnDef(ByVal oItem As List(Of CTok), ByVal bAlter As Boolean, ByRef sName As String, ByRef bPrimary As Boolean, ByRef bUnique As Boolean, ByRef bCounter As Boolean) As String
            Dim oSig As List(Of CTok) = Sig(oItem)
            sName = oSig(0).Value
            Dim oText As New StringBuilder(QuoteName(sName))
            Dim i As Integer = 1
            Dim nType As Integer = 0
            If i < oSig.Count AndAlso oSig(i).Kind = enuTok.Word Then
                Dim sType As String = oSig(i).Value
                i += 1
                Dim sSize As String = ""
                If i < oSig.Count AndAlso oSig(i).IsOp("(") Then
                    Dim j As Integer = oSig.FindIndex(i, Function(t) t.IsOp(")"))
                    If j < 0 Then j = oSig.Count - 1
                    For k As Integer = i To j
                        sSize &= oSig(k).Text
                    Next
                    i = j + 1
                End If
                If msMemo.Contains(sType) Then
                    oText.Append(" LONGTEXT")
                ElseIf String.Equals(sType, "COUNTER", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(sType, "AUTOINCREMENT", StringComparison.OrdinalIgnoreCase) Then
                    oText.Append(" COUNTER")
                    bCounter = True
                Else
                    oText.Append(" " & sType & sSize)
                End If
                nType = CJetTypes.FromDeclared(sType)
            End If
            Dim bNotNull As Boolean = False
            Dim bDefault As Boolean = False
            Dim oRest As New StringBuilder()
            While i < oSig.Count
                Dim oTok As CTok = oSig(i)
                If oTok.IsWord("PRIMARY") Then
                    bPrimary = True
                    i += 2
                ElseIf oTok.IsWord("UNIQUE") Then
                    bUnique = True
                    i += 1
                ElseIf oTok.IsWord("CONSTRAINT") Then
                    i += 2
                ElseIf oTok.IsWord("WITH") Then
                    i += 2
                ElseIf oTok.IsWord("NOT") AndAlso i + 1 < oSig.Count AndAlso oSig(i + 1).IsWord("NULL") Then
                    bNotNull = True
                    i += 2
                Else
                    If oTok.IsWord("DEFAULT") Then bDefault = True
                    oRest.Append(" " & oTok.Text)
                    i += 1
                End If
            End While
            If bNotNull AndAlso Not bCounter AndAlso Not (bAlter AndAlso Not bDefault) Then oText.Append(" NOT NULL")
            oText.Append(oRest.ToString())
            If CJetTypes.IsText(nType) Then oText.Append(" COLLATE NOCASE")
            Return oText.ToString()
        End Function

        ''' <summary>
        ''' Jet's COUNTER and AUTOINCREMENT fields hand out values from their own seed and do not
        ''' reuse the number of a deleted row. This trigger instead sets an inserted row whose
        ''' column is NULL to MAX(column)+1. Deleting the row with the highest value, say 7, makes
        ''' the next insert get 7 again, and a value supplied explicitly is kept as given.
        ''' </summary>
        Private Shared Function CounterTrigger(ByVal sTable As String, ByVal sColumn As String) As CJetStatement
            Dim sT As String = QuoteName(sTable)
            Dim sC As String = QuoteName(sColumn)
            Return New CJetStatement() With {.Counts = False, .Sql =
                "CREATE TRIGGER " & QuoteName(sTable & "|" & sColumn & "|counter") & " AFTER INSERT ON " & sT &
                " FOR EACH ROW WHEN NEW." & sC & " IS NULL BEGIN UPDATE " & sT & " SET " & sC & " = (SELECT IFNULL(MAX(" & sC & "), 0) + 1 FROM " & sT &
                ") WHERE rowid = NEW.rowid; END"}
        End Function

        Private Shared Function IndexStatement(ByVal sTable As String, ByVal sIndex As String, ByVal bPrimary As Boolean, ByVal bUnique As Boolean, ByVal sColumns As String) As CJetStatement
            Return New CJetStatement() With {.Counts = False, .Sql =
                "CREATE " & If(bPrimary OrElse bUnique, "UNIQUE ", "") & "INDEX " & QuoteName(IndexName(sTable, sIndex, bPrimary)) & " ON " & QuoteName(sTable) & " " & sColumns}
        End Function

        ''' <summary>The text of a parenthesised list starting at token nOpen of oSig.</summary>
        Private Shared Function ParenText(ByVal oSig As List(Of CTok), ByVal nOpen As Integer) As String
            Dim oText As New StringBuilder()
            Dim nDepth As Integer = 0
            For k As Integer = nOpen To oSig.Count - 1
                If oSig(k).IsOp("(") Then nDepth += 1
                If oSig(k).IsOp(")") Then nDepth -= 1
                oText.Append(oSig(k).Text)
                If oSig(k).IsOp(",") Then oText.Append(" ")
                If nDepth = 0 Then Exit For
            Next
            Return oText.ToString()
        End Function

        ''' <summary>A table constraint (PRIMARY KEY/UNIQUE [CONSTRAINT name]) as an index; False if it is none.</summary>
        Private Shared Function ConstraintIndex(ByVal oSig As List(Of CTok), ByVal sTable As String, ByVal oBatch As CJetBatch) As Boolean
            Dim i As Integer = 0
            Dim sName As String = Nothing
            If oSig(0).IsWord("CONSTRAINT") Then
                sName = oSig(1).Value
                i = 2
            End If
            If i >= oSig.Count Then Return False
            Dim bPrimary As Boolean = oSig(i).IsWord("PRIMARY")
            If Not bPrimary AndAlso Not oSig(i).IsWord("UNIQUE") Then Return False
            Dim nOpen As Integer = oSig.FindIndex(i, Function(t) t.IsOp("("))
            If nOpen < 0 Then Return False
            Dim sColumns As String = ParenText(oSig, nOpen)
            ' Jet's "ADD PRIMARY KEY (cols) name" form names the index after the list.
            Dim nClose As Integer = nOpen
            Dim nDepth As Integer = 0
            For k As Integer = nOpen To oSig.Count - 1
                If oSig(k).IsOp("(") Then nDepth += 1
                If oSig(k).IsOp(")") Then nDepth -= 1
                If nDepth = 0 Then
                    nClose = k
                    Exit For
                End If
            Next
            If sName Is Nothing AndAlso nClose + 1 < oSig.Count AndAlso oSig(nClose + 1).IsName Then sName = oSig(nClose + 1).Value
            If sName Is Nothing Then sName = If(bPrimary, "PrimaryKey", "Index_" & CStr(oBatch.Statements.Count + 1))
            oBatch.Statements.Add(IndexStatement(sTable, sName, bPrimary, True, sColumns))
            Return True
        End Function

        Private Shared Sub TranslateCreateTable(ByVal oToks As List(Of CTok), ByVal nFirst As Integer, ByVal oBatch As CJetBatch)
            Dim nTable As Integer = NextSig(oToks, nFirst)
            Dim nName As Integer = NextSig(oToks, nTable)
            Dim sTable As String = oToks(nName).Value
            Dim nOpen As Integer = NextSig(oToks, nName)
            Dim nClose As Integer = oToks.Count - 1
            While nClose > nOpen AndAlso Not oToks(nClose).IsOp(")")
                nClose -= 1
            End While
            Dim oColumns As New List(Of String)
            Dim oAfter As New List(Of CJetStatement)
            Dim oIndexBatch As New CJetBatch()
            For Each oItem As List(Of CTok) In SplitCommas(oToks, nOpen + 1, nClose)
                Dim oSig As List(Of CTok) = Sig(oItem)
                If oSig.Count = 0 Then Continue For
                If ConstraintIndex(oSig, sTable, oIndexBatch) Then Continue For
                If oSig(0).IsWord("CONSTRAINT") OrElse oSig(0).IsWord("FOREIGN") OrElse oSig(0).IsWord("CHECK") Then
                    oColumns.Add(Emit(oItem))
                    Continue For
                End If
                Dim sColumn As String = Nothing
                Dim bPrimary As Boolean = False, bUnique As Boolean = False, bCounter As Boolean = False
                oColumns.Add(ColumnDef(oItem, False, sColumn, bPrimary, bUnique, bCounter))
                If bPrimary OrElse bUnique Then oIndexBatch.Statements.Add(IndexStatement(sTable, If(bPrimary, "PrimaryKey", sColumn), bPrimary, True, "(" & QuoteName(sColumn) & ")"))
                If bCounter Then oAfter.Add(CounterTrigger(sTable, sColumn))
            Next
            oBatch.Statements.Add(New CJetStatement() With {.Sql = "CREATE TABLE " & QuoteName(sTable) & " (" & String.Join(", ", oColumns.ToArray()) & ")", .Counts = False})
            oBatch.Statements.AddRange(oIndexBatch.Statements)
            oBatch.Statements.AddRange(oAfter)
        End Sub

        Private Shared Sub TranslateCreateIndex(ByVal oToks As List(Of CTok), ByVal nFirst As Integer)
            Dim oSig As List(Of CTok) = Sig(oToks)
            Dim i As Integer = 1
            Dim bUnique As Boolean = False
            If oSig(i).IsWord("UNIQUE") Then
                bUnique = True
                i += 1
            End If
            Dim sIndex As String = oSig(i + 1).Value
            Dim sTable As String = oSig(i + 3).Value
            Dim nOpen As Integer = oSig.FindIndex(i, Function(t) t.IsOp("("))
            Dim sColumns As String = ParenText(oSig, nOpen)
            Dim bPrimary As Boolean = False
            Dim nWith As Integer = oSig.FindIndex(Function(t) t.IsWord("WITH"))
            If nWith > 0 Then bPrimary = oSig.FindIndex(nWith, Function(t) t.IsWord("PRIMARY")) > 0
            Dim oStmt As CJetStatement = IndexStatement(sTable, sIndex, bPrimary, bUnique, sColumns)
            oToks.Clear()
            oToks.Add(New CTok(enuTok.Word, oStmt.Sql))
        End Sub

        Private Shared Sub TranslateAlter(ByVal oToks As List(Of CTok), ByVal nFirst As Integer, ByVal oBatch As CJetBatch, ByVal oFile As CJetFile)
            Dim oSig As List(Of CTok) = Sig(oToks)
            ' ALTER TABLE name ADD|DROP|ALTER ...
            Dim sTable As String = oSig(2).Value
            Dim sAction As String = oSig(3).Value.ToUpperInvariant()
            Dim nBody As Integer = 4
            Dim nStart As Integer = oToks.IndexOf(oSig(3)) + 1
            If sAction = "ADD" Then
                If ConstraintIndex(oSig.GetRange(nBody, oSig.Count - nBody), sTable, oBatch) Then Return
                If oSig(nBody).IsWord("COLUMN") Then nStart = oToks.IndexOf(oSig(nBody)) + 1
                For Each oItem As List(Of CTok) In SplitCommas(oToks, nStart, oToks.Count)
                    If Sig(oItem).Count = 0 Then Continue For
                    Dim sColumn As String = Nothing
                    Dim bPrimary As Boolean = False, bUnique As Boolean = False, bCounter As Boolean = False
                    Dim sDef As String = ColumnDef(oItem, True, sColumn, bPrimary, bUnique, bCounter)
                    oBatch.Statements.Add(New CJetStatement() With {.Sql = "ALTER TABLE " & QuoteName(sTable) & " ADD COLUMN " & sDef, .Counts = False})
                    If bPrimary OrElse bUnique Then oBatch.Statements.Add(IndexStatement(sTable, If(bPrimary, "PrimaryKey", sColumn), bPrimary, True, "(" & QuoteName(sColumn) & ")"))
                    If bCounter Then oBatch.Statements.Add(CounterTrigger(sTable, sColumn))
                Next
            ElseIf sAction = "DROP" Then
                If oSig(nBody).IsWord("CONSTRAINT") Then
                    Dim sReal As String = If(oFile IsNot Nothing, oFile.RealIndexName(sTable, oSig(nBody + 1).Value), Nothing)
                    oBatch.Statements.Add(New CJetStatement() With {.Sql = "DROP INDEX " & QuoteName(If(sReal, IndexName(sTable, oSig(nBody + 1).Value, False))), .Counts = False})
                    Return
                End If
                If oSig(nBody).IsWord("COLUMN") Then nStart = oToks.IndexOf(oSig(nBody)) + 1
                For Each oItem As List(Of CTok) In SplitCommas(oToks, nStart, oToks.Count)
                    Dim oCol As List(Of CTok) = Sig(oItem)
                    If oCol.Count = 0 Then Continue For
                    oBatch.Statements.Add(New CJetStatement() With {.Sql = "ALTER TABLE " & QuoteName(sTable) & " DROP COLUMN " & QuoteName(oCol(0).Value), .Counts = False})
                Next
            Else
                ' Jet 4.0 SQL accepts ALTER TABLE ... ALTER COLUMN to change a column's type or
                ' size. This stub supports only ADD and DROP, and raises error 3293 for ALTER or
                ' for any other action word.
                Throw CJetError.Make(3293, "Syntax error in ALTER TABLE statement. (ALTER COLUMN is not supported by this engine.)")
            End If
        End Sub

    End Class

End Namespace
