''' <summary>
''' Holds an ordered list of statements and writes them one per line, serving as the body container
''' that loops, If and Select Case wrap. GenerateCode writes the node's own comment first, tags each
''' statement's first line with LINE_MARK and its script line, and ends every statement's output
''' with exactly one newline. The other members edit the list, remove empty statements recursively,
''' and flatten it for tree walks.
''' </summary>
Class CStatements
  Inherits CStatementBase

  Private maoStatements As Generic.List(Of CStatementBase)
  ''' <summary>Ends a generated line with the script line (0-based) it comes from; CParser takes it off.</summary>
  Friend Const LINE_MARK As String = " '#ScriptLine "

  Public Sub New()
    maoStatements = New Generic.List(Of CStatementBase)
  End Sub

  Public Sub New(ByVal oStatement As CStatementBase)
    maoStatements = New Generic.List(Of CStatementBase)
    Add(oStatement)
  End Sub

  Public Overrides Function Clone() As CExprBase
    Dim oClone As New CStatements

    Dim i As Integer
    For i = 0 To maoStatements.Count() - 1
      oClone.Add(DirectCast(maoStatements(i).Clone(), CStatementBase))
    Next
    InternalClone(oClone)
    Return oClone
  End Function

  Public Overrides Function GenerateCode(ByVal nIndent As Integer) As String
    Dim sThisCode As String
    Dim sComment As String = ""

    ' The block's own comment goes on its own line before the statements, and only if it is not
    ' blank.
    If Comment.Trim().Length > 0 Then
      sComment = GetIndentation(nIndent) & Comment & vbNewLine
    End If

    Dim i As Integer
    For i = 0 To maoStatements.Count - 1
      sThisCode = maoStatements(i).GenerateCode(nIndent)
      ' The first line of a statement's code carries its script line, for CParser's line table.
      If maoStatements(i).nLine >= 0 AndAlso sThisCode.Trim().Length > 0 Then
        ' The mark goes at the end of the first line: before the first vbCr, or at the end of the
        ' right-trimmed text when there is only one line. For example, "x = 1" with nLine 4
        ' becomes "x = 1 '#ScriptLine 4".
        Dim nEnd As Integer = sThisCode.IndexOf(vbCr)
        If nEnd < 0 Then nEnd = sThisCode.TrimEnd().Length
        ' The mark is skipped if the first line already has one, for example when the child is
        ' itself a CStatements whose first statement was already tagged.
        If sThisCode.IndexOf(LINE_MARK, 0, nEnd) < 0 Then sThisCode = sThisCode.Insert(nEnd, LINE_MARK & maoStatements(i).nLine)
      End If
      ' Empty output is dropped. Any other output has its trailing whitespace trimmed and gets
      ' exactly one newline, so children may end with or without a newline.
      If sThisCode.Length > 0 Then
        sComment &= sThisCode.TrimEnd() & vbNewLine
      End If
    Next
    Return sComment
  End Function

  Public Overrides Property TopExpressions() As CExprBase()
    Get
      Return {}
    End Get
    Set(ByVal aoValue() As CExprBase)

    End Set
  End Property

  Public Overrides ReadOnly Property Expressions() As CExprBase()
    Get
      Dim aoExpressions() As CExprBase = {}
      Dim i As Integer
      For i = 0 To maoStatements.Count - 1
        AddExpressions(aoExpressions, maoStatements(i).Expressions)
      Next
      Return aoExpressions
    End Get
  End Property

  Public Sub Add(ByVal oStatement As CStatementBase)
    maoStatements.Add(oStatement)
  End Sub

  Public Sub Insert(ByVal nIndex As Integer, ByVal oStatement As CStatementBase)
    maoStatements.Insert(nIndex, oStatement)
  End Sub

  ''' <summary>
  ''' Adds the same instances, not clones, so both lists share them afterwards.
  ''' </summary>
  Public Sub Append(ByVal oStatements As CStatements)
    Dim i As Integer
    For i = 0 To oStatements.Count() - 1
      Dim oStatement As CStatementBase = oStatements.Item(i)
      Add(oStatement)
    Next
  End Sub

  Public Sub Remove(ByVal nIndex As Integer)
    maoStatements.RemoveAt(nIndex)
  End Sub

  Default Public ReadOnly Property Item(ByVal nIndex As Integer) As CStatementBase
    Get
      Return maoStatements.Item(nIndex)
    End Get
  End Property

  Public Function Count() As Integer
    Return maoStatements.Count
  End Function

  ''' <summary>
  ''' Removes CStatementEmpty entries, and nested CStatements that are empty after their own
  ''' cleanup, returning True if anything was removed. The index i advances only when nothing was
  ''' removed at i, so the element that slides into position i is checked next.
  ''' </summary>
  Public Function RemoveEmpty() As Boolean
    Dim bChanged As Boolean = False
    Dim i As Integer
    While (i < maoStatements.Count)
      If TypeOf (maoStatements(i)) Is CStatementEmpty Then
        maoStatements.RemoveAt(i)
        bChanged = True
      ElseIf TypeOf (maoStatements(i)) Is CStatements Then
        ' Or, not OrElse, so the recursive cleanup always runs even when bChanged is already True.
        bChanged = bChanged Or DirectCast(maoStatements(i), CStatements).RemoveEmpty()
        If DirectCast(maoStatements(i), CStatements).Count() = 0 Then
          maoStatements.RemoveAt(i)
          bChanged = True
        Else
          i += 1
        End If
      Else
        i += 1
      End If
    End While
    Return bChanged
  End Function

  Public Overrides Property TopStatements() As CStatementBase()
    Get
      ' Lists only the direct children in order, without anything nested inside them.
      Dim aoStatements() As CStatementBase = {}
      Dim i As Integer
      For i = 0 To maoStatements.Count - 1
        AddStatements(aoStatements, maoStatements(i))
      Next
      Return aoStatements
    End Get
    Set(ByVal values() As CStatementBase)
      Dim aoStatements() As CStatementBase = {}
      Dim i As Integer
      Dim oStatement As CStatementBase = Nothing
      i = 0
      Dim j As Integer
      ' Each slot j is overwritten with what oStatement holds after its SetStatements call. The
      ' same index variable i is used for every call.
      For j = 0 To maoStatements.Count - 1
        SetStatements(values, i, oStatement)
        maoStatements(j) = oStatement
      Next
    End Set

  End Property

  ''' <summary>
  ''' Pre-order flattening: each child is followed by every statement nested inside it.
  ''' </summary>
  Public Overrides ReadOnly Property Statements() As CStatementBase()
    Get
      Dim aoStatement As CStatementBase()
      Dim aoStatements() As CStatementBase = {}
      Dim i As Integer
      For i = 0 To maoStatements.Count - 1
        AddStatements(aoStatements, maoStatements(i))
        aoStatement = maoStatements(i).Statements()
        AddStatements(aoStatements, aoStatement)
      Next
      Return aoStatements
    End Get
  End Property

End Class
