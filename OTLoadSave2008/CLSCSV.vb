Imports System.Globalization
Imports System.IO
Imports AlbeTix

''' <summary>
''' Loads price bars from a comma separated text file (File > Import data file). One bar per
''' line: date, optional time, open, high, low, close, optional volume and open interest. A first
''' line that names the columns (Date, Time, Open, High, Low, Close, Vol/Volume, OI/OpenInt) sets
''' their order. With no path given, and the loader interactive, the user picks the file. The
''' symbol is the file's name unless the caller names one; an INFERRED periodicity is taken from
''' the spacing of the dates.
''' </summary>
Public Class CLSCSV

    Private moTradePeriodMgr As OTUtility2008.ITradePeriodMgr
    Private moDPMgr As IOTDPMgr
    Private mbInteractive As Boolean

    Private msSymbolKey As String = ""
    Private msSymbol As String = ""
    Private msDescription As String = ""
    Private mnSymbolType As enuSymbolType
    Private mnPeriodicity As enuPeriodicity
    Private mnCompression As Short

    Public Sub Initialize(ByVal oTradePeriodMgr As OTUtility2008.ITradePeriodMgr, ByVal oDPMgr As IOTDPMgr, ByVal bInteractive As Boolean)
        moTradePeriodMgr = oTradePeriodMgr
        moDPMgr = oDPMgr
        mbInteractive = bInteractive
    End Sub

    ''' <summary>
    ''' Reads the file into the arrays (oldest bar first) and returns the number of bars; 0 when
    ''' no file was chosen or it holds no bars. lMaxNumRec above 0 keeps only the newest bars.
    ''' </summary>
    Public Function LoadData(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sPath As String, ByVal nProfileMode As enuProfileMode, ByVal lMaxNumRec As Integer, ByVal dMarketDate As System.DateTime, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef adDate() As System.DateTime, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByRef dLastUpdated As System.DateTime) As Integer
        Dim sFile As String = sPath
        Dim colBars As New List(Of Object())
        Dim anColumn() As Integer = {0, -1, 1, 2, 3, 4, 5, 6}  ' date, time, open, high, low, close, volume, open interest
        Dim bFirst As Boolean = True
        Dim nCount, i As Integer

        If String.IsNullOrEmpty(sFile) Then
            If Not mbInteractive Then Return 0
            Using oDialog As New System.Windows.Forms.OpenFileDialog
                oDialog.Title = "Import Data File"
                oDialog.Filter = "Data files (*.csv;*.txt)|*.csv;*.txt|All files (*.*)|*.*"
                If oDialog.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return 0
                sFile = oDialog.FileName
            End Using
        ElseIf Directory.Exists(sFile) Then
            sFile = Path.Combine(sFile, sSymbol & ".csv")
        End If
        If Not File.Exists(sFile) Then Return 0

        For Each sLine As String In File.ReadAllLines(sFile)
            Dim asField() As String = sLine.Split(New Char() {","c, ";"c, ControlChars.Tab})
            If sLine.Trim.Length = 0 Then Continue For
            For i = 0 To asField.Length - 1
                asField(i) = asField(i).Trim.Trim(""""c)
            Next
            If bFirst Then
                bFirst = False
                If ParseDate(asField(0), "") = Date.MinValue Then
                    anColumn = HeaderColumns(asField)
                    Continue For
                End If
                ' Without a header a time column shows itself by its colon.
                If asField.Length > 1 AndAlso asField(1).Contains(":") Then anColumn = New Integer() {0, 1, 2, 3, 4, 5, 6, 7}
            End If
            Dim dDate As Date = ParseDate(Field(asField, anColumn(0)), Field(asField, anColumn(1)))
            If dDate = Date.MinValue Then Continue For
            Dim aoBar(6) As Object
            aoBar(0) = dDate
            For i = 1 To 6
                aoBar(i) = ParseNumber(Field(asField, anColumn(i + 1)))
            Next
            colBars.Add(aoBar)
        Next
        colBars.Sort(Function(a, b) CDate(a(0)).CompareTo(CDate(b(0))))
        If lMaxNumRec > 0 AndAlso colBars.Count > lMaxNumRec Then colBars.RemoveRange(0, colBars.Count - lMaxNumRec)

        nCount = colBars.Count
        ReDim adDate(nCount - 1)
        ReDim afOpen(nCount - 1)
        ReDim afHigh(nCount - 1)
        ReDim afLow(nCount - 1)
        ReDim afClose(nCount - 1)
        ReDim afVolume(nCount - 1)
        ReDim afOpenInt(nCount - 1)
        For i = 0 To nCount - 1
            adDate(i) = CDate(colBars(i)(0))
            afOpen(i) = CSng(colBars(i)(1))
            afHigh(i) = CSng(colBars(i)(2))
            afLow(i) = CSng(colBars(i)(3))
            afClose(i) = CSng(colBars(i)(4))
            afVolume(i) = CSng(colBars(i)(5))
            afOpenInt(i) = CSng(colBars(i)(6))
        Next
        dLastUpdated = File.GetLastWriteTime(sFile)

        msSymbol = If(String.IsNullOrEmpty(sSymbol), Path.GetFileNameWithoutExtension(sFile).ToUpperInvariant, sSymbol)
        msSymbolKey = msSymbol
        msDescription = msSymbol
        mnSymbolType = nSymbolType
        mnPeriodicity = nPeriodicity
        mnCompression = nCompression
        If nPeriodicity = enuPeriodicity.INFERRED Then InferPeriodicity(adDate, mnPeriodicity, mnCompression)
        Return nCount
    End Function

    ''' <summary>The symbol and period of the data the last LoadData read.</summary>
    Public Sub GetSymbolInfo(ByRef sSymbolKey As String, ByRef sSymbol As String, ByRef sDescription As String, ByRef nSymbolType As enuSymbolType, ByRef nPeriodicity As enuPeriodicity, ByRef nCompression As Short)
        sSymbolKey = msSymbolKey
        sSymbol = msSymbol
        sDescription = msDescription
        nSymbolType = mnSymbolType
        nPeriodicity = mnPeriodicity
        nCompression = mnCompression
    End Sub

#Region "Private Functions"

    Private Shared Function Field(ByVal asField() As String, ByVal nIndex As Integer) As String
        If nIndex < 0 OrElse nIndex >= asField.Length Then Return ""
        Return asField(nIndex)
    End Function

    Private Shared Function HeaderColumns(ByVal asHeader() As String) As Integer()
        Dim anColumn() As Integer = {-1, -1, -1, -1, -1, -1, -1, -1}
        For i As Integer = 0 To asHeader.Length - 1
            Select Case asHeader(i).ToUpperInvariant.Replace("<", "").Replace(">", "").Replace(" ", "")
                Case "DATE" : anColumn(0) = i
                Case "TIME" : anColumn(1) = i
                Case "OPEN", "O" : anColumn(2) = i
                Case "HIGH", "H" : anColumn(3) = i
                Case "LOW", "L" : anColumn(4) = i
                Case "CLOSE", "C", "LAST" : anColumn(5) = i
                Case "VOLUME", "VOL", "V" : anColumn(6) = i
                Case "OPENINT", "OPENINTEREST", "OI" : anColumn(7) = i
            End Select
        Next
        If anColumn(0) < 0 Then anColumn(0) = 0
        Return anColumn
    End Function

    Private Shared ReadOnly masDateFormats() As String = {"yyyyMMdd", "yyyy-MM-dd", "yyyy/MM/dd", "MM/dd/yyyy", "M/d/yyyy", "MM/dd/yy", "M/d/yy", "dd.MM.yyyy", "yyMMdd"}
    Private Shared ReadOnly masTimeFormats() As String = {"HH:mm", "H:mm", "HH:mm:ss", "H:mm:ss", "HHmm", "HHmmss"}

    ''' <summary>Date.MinValue when the text is no date.</summary>
    Private Shared Function ParseDate(ByVal sDate As String, ByVal sTime As String) As Date
        Dim dDate, dTime As Date

        If Not Date.TryParseExact(sDate, masDateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, dDate) Then
            If Not Date.TryParseExact(sDate, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, dDate) AndAlso _
               Not Date.TryParseExact(sDate, "yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture, DateTimeStyles.None, dDate) Then Return Date.MinValue
        End If
        If sTime.Length > 0 AndAlso Date.TryParseExact(sTime, masTimeFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, dTime) Then
            dDate = dDate.Date.Add(dTime.TimeOfDay)
        End If
        Return dDate
    End Function

    Private Shared Function ParseNumber(ByVal sValue As String) As Single
        Dim fValue As Single
        If Single.TryParse(sValue, NumberStyles.Float, CultureInfo.InvariantCulture, fValue) Then Return fValue
        Return 0
    End Function

    ''' <summary>
    ''' The usual gap between bars decides: under a day gives minutes of that length, then daily,
    ''' weekly, monthly, quarterly and yearly.
    ''' </summary>
    Private Shared Sub InferPeriodicity(ByVal adDate() As Date, ByRef nPeriodicity As enuPeriodicity, ByRef nCompression As Short)
        Dim adGap As New List(Of Double)

        nPeriodicity = enuPeriodicity.enuPeriodDaily
        nCompression = 1
        For i As Integer = 1 To adDate.Length - 1
            If adDate(i) > adDate(i - 1) Then adGap.Add((adDate(i) - adDate(i - 1)).TotalDays)
        Next
        If adGap.Count = 0 Then Exit Sub
        adGap.Sort()
        Dim dGap As Double = adGap(adGap.Count \ 2)
        If dGap < 1 Then
            nPeriodicity = enuPeriodicity.enuPeriodMinutes
            nCompression = CShort(Math.Max(1, Math.Round(adGap(0) * 1440)))
        ElseIf dGap <= 4 Then
            nPeriodicity = enuPeriodicity.enuPeriodDaily
        ElseIf dGap <= 10 Then
            nPeriodicity = enuPeriodicity.enuPeriodWeekly
        ElseIf dGap <= 45 Then
            nPeriodicity = enuPeriodicity.enuPeriodMonthly
        ElseIf dGap <= 120 Then
            nPeriodicity = enuPeriodicity.enuPeriodQuarterly
        Else
            nPeriodicity = enuPeriodicity.enuPeriodYearly
        End If
    End Sub

#End Region

End Class
