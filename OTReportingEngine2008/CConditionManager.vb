Option Strict Off
Option Explicit On

''' <summary>
''' Interns the condition strings of the trade-plan legs, so each order blob stores an index in
''' place of the text. The table is kept in the results database (_Conditions), so blobs written in
''' one session read back in the next.
''' </summary>
Public Class CConditionManager

    Private Const CONDITIONS_TABLE As String = "_Conditions"

    Private moDB As dao.Database
    Private ReadOnly moIndex As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
    Private ReadOnly moConditions As New List(Of String)
    Private mnConditionIndex As Integer = -1

    ''' <summary>oDB Nothing keeps the conditions in memory only.</summary>
    Public Sub New(ByVal oDB As dao.Database)
        Dim oRS As dao.Recordset

        moDB = oDB
        If moDB Is Nothing Then Exit Sub

        If Not DAOTableExists(moDB, CONDITIONS_TABLE) Then
            moDB.Execute("CREATE TABLE [" & CONDITIONS_TABLE & "] ([ConditionIndex] INT NOT NULL, [Condition] MEMO, Primary Key ([ConditionIndex]))")
        End If

        oRS = moDB.OpenRecordset("Select [ConditionIndex], [Condition] From [" & CONDITIONS_TABLE & "] Order By [ConditionIndex]", dao.RecordsetTypeEnum.dbOpenSnapshot)
        While Not oRS.EOF
            Add(CInt(oRS.Fields("ConditionIndex").Value), CStr(IIf(IsDBNull(oRS.Fields("Condition").Value), String.Empty, oRS.Fields("Condition").Value)))
            oRS.MoveNext()
        End While
        oRS.Close()
    End Sub

    ''' <summary>Makes sCondition the current one (ConditionIndex), adding it when new.</summary>
    Public Sub SetCondition(ByVal sCondition As String)
        Dim nIndex As Integer
        Dim oRS As dao.Recordset

        If sCondition Is Nothing Then sCondition = String.Empty
        If Not moIndex.TryGetValue(sCondition, nIndex) Then
            nIndex = moConditions.Count
            Add(nIndex, sCondition)
            If Not moDB Is Nothing Then
                oRS = moDB.OpenRecordset(CONDITIONS_TABLE, dao.RecordsetTypeEnum.dbOpenDynaset)
                oRS.AddNew()
                oRS.Fields("ConditionIndex").Value = nIndex
                oRS.Fields("Condition").Value = sCondition
                oRS.Update()
                oRS.Close()
            End If
        End If
        mnConditionIndex = nIndex
    End Sub

    Public ReadOnly Property ConditionIndex() As Integer
        Get
            Return mnConditionIndex
        End Get
    End Property

    ''' <summary>The text stored under nIndex; an unknown index gives an empty string.</summary>
    Public Function GetCondition(ByVal nIndex As Integer) As String
        If nIndex < 0 OrElse nIndex >= moConditions.Count Then Return String.Empty
        Return moConditions(nIndex)
    End Function

    Private Sub Add(ByVal nIndex As Integer, ByVal sCondition As String)
        While moConditions.Count <= nIndex
            moConditions.Add(String.Empty)
        End While
        moConditions(nIndex) = sCondition
        moIndex(sCondition) = nIndex
    End Sub

End Class
