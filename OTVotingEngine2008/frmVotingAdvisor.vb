' Builds a fixed-size advisor dialog whose height is worked out at run time from its content. The
' constructor fills in the advisor texts, wraps them with AdjustLabelHeight and picks the long or
' short rating label. It then lays out two optional tables below the advisor values: the exit
' order's trade plan from SetTradePlanInfo and the active stops from SetStopInfo. Each layout
' function takes the current bottom edge in pixels, adds rows as new labels on the form and
' returns the new bottom edge, so the calls must run in this order.
Option Strict On
Option Explicit On

Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports AlbeTix
Imports OTUtility2008


Friend Class frmVotingAdvisor
    Inherits AlbeTix.frmBase
    '================================================================================
    ' frmVotingAdvisor
    '================================================================================

#Region "Interface"
    '********************************************************************************
    ' Interface
    '********************************************************************************
    Public Sub New(ByVal sCaption As String, ByVal sAdvisor As String, ByVal sAdvisorValues As String, ByVal enuType As Short, ByVal nRating As Short, ByVal oEntryOrder As AlbeTix.COrderStrategy, ByVal oExitOrder As AlbeTix.COrderStrategy, ByVal oDP As AlbeTix.CNSDPBase, ByVal sCurrency As String)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' nBottomOld holds the bottom edge after the advisor values or the trade plan; nBottom
        ' holds the edge after the stop table.
        Dim nBottom As Integer = 0
        Dim nBottomOld As Integer = 0

        Me.Text = sCaption

        lblAdvisor.Text = sAdvisor
        lblAdvisorValues.Text = sAdvisorValues

        ' Both rating labels get the same value; enuType below decides which one is shown.
        lblLong.Text = nRating.ToString
        lblShort.Text = nRating.ToString

        AdjustLabelHeight(lblAdvisor.Width, lblAdvisor)
        AdjustLabelHeight(lblAdvisorValues.Width, lblAdvisorValues)

        ' When the wrapped values text is shorter than the picture plus a 30 pixel margin, it is
        ' narrowed by the picture's width and wrapped again, so it sits beside the picture.
        ' Example: a width of 300 and a picture 64 wide re-measure the text at 236.
        If lblAdvisorValues.Height < (picAdvisor.Height + 30) Then
            lblAdvisorValues.Width = lblAdvisorValues.Width - picAdvisor.Width
            AdjustLabelHeight(lblAdvisorValues.Width, lblAdvisorValues)
        End If

        ' enuType 1 shows the long label, -1 the short label and any other value neither; the
        ' panel grows by the shown label's height.
        If enuType = 1 Then
            lblLong.Visible = True
            lblShort.Visible = False
            pnlAdvisor.Height = picAdvisor.Height + lblLong.Height
        ElseIf enuType = -1 Then
            lblLong.Visible = False
            lblShort.Visible = True
            pnlAdvisor.Height = picAdvisor.Height + lblShort.Height
        Else
            lblLong.Visible = False
            lblShort.Visible = False
            pnlAdvisor.Height = picAdvisor.Height
        End If

        ' The trade plan is read only from the exit order. Without an exit order its headers are
        ' hidden and the stop table starts right under the advisor values.
        If Not oExitOrder Is Nothing Then
            nBottomOld = SetTradePlanInfo(oExitOrder.aoOrderTradePlan, CType(oDP, COTDPBase), sCurrency, lblAdvisorValues.Top + lblAdvisorValues.Height)
        Else
            nBottomOld = lblAdvisorValues.Top + lblAdvisorValues.Height
            Me.lblTradePlanInfo.Visible = False
            Me.lblStep.Visible = False
            Me.lblCondition.Visible = False
            Me.lblDate.Visible = False
            Me.lblTradeSize.Visible = False
            Me.lblPrice.Visible = False
        End If

        ' SetStopInfo weighs both orders, so it runs even when there is no exit order.
        nBottom = SetStopInfo(oEntryOrder, oExitOrder, sCurrency, nBottomOld)

        ' The form is sized to whichever ends lower, the dynamic tables or the advisor panel. The
        ' fixed-dialog caption height is added because Form.Height includes the title bar, and 10
        ' pixels are kept as a bottom margin.
        If nBottom > pnlAdvisor.Top + pnlAdvisor.Height Then
            Me.Height = nBottom + cmdOK.Height + GetCaptionHeight(Windows.Forms.FormBorderStyle.FixedDialog) + 10
        Else
            Me.Height = pnlAdvisor.Top + pnlAdvisor.Height + cmdOK.Height + GetCaptionHeight(Windows.Forms.FormBorderStyle.FixedDialog) + 10
        End If

    End Sub
#End Region

#Region "Class Implementation"

    '********************************************************************************
    ' Class Implementation
    '********************************************************************************

#Region "Translation"
    '******************************************************************************
    'Translation
    '******************************************************************************
    Protected Overrides Sub TranslateForm()
        ' Only the OK button's caption goes through TL here.
        cmdOK.Text = TL("&OK")

    End Sub
#End Region

#Region "Event Handling"
    '******************************************************************************
    'Event Handling
    '******************************************************************************
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sNativeExceptionInfo As String = String.Empty

        ' The catch takes only exceptions for which FilterNativeException returns True. The filter
        ' runs before the stack unwinds, and whatever sNativeExceptionInfo holds afterwards is
        ' appended to the logged stack trace.
        Try
            Me.Close()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf + vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Lays out a title row, a column header row and one row per plan step, starting one row below
    ''' nHeight, and returns the bottom edge of the last row. Each row is placed below the previous
    ''' one by that row's height, so a wrapped condition or date pushes the next row down.
    ''' </summary>
    Private Function SetTradePlanInfo(ByVal aoOrderTradePlan() As COrderTradePlan, ByVal oDP As COTDPBase, ByVal sCurrency As String, ByVal nHeight As Integer) As Integer
        Dim fCumAmount As Single
        Dim nRowHeight As Integer
        Dim nRecord As Integer
        Dim oLabel As System.Windows.Forms.Label = Nothing
        Dim sString As String
        Dim sTradeSize As String

        If aoOrderTradePlan Is Nothing Then
            Me.lblTradePlanInfo.Visible = False
            Me.lblStep.Visible = False
            Me.lblCondition.Visible = False
            Me.lblDate.Visible = False
            Me.lblTradeSize.Visible = False
            Me.lblPrice.Visible = False

            Return nHeight
        End If

        ' The first data row is spaced by the header label's height. Later rows use the tallest
        ' wrapped cell of the row before.
        nRowHeight = Me.lblStep.Height

        nHeight = nHeight + nRowHeight
        Me.lblTradePlanInfo.Top = nHeight

        nHeight = nHeight + nRowHeight
        Me.lblStep.Top = nHeight
        Me.lblCondition.Top = nHeight
        Me.lblDate.Top = nHeight
        Me.lblTradeSize.Top = nHeight
        Me.lblPrice.Top = nHeight

        For nOrder As Integer = 0 To aoOrderTradePlan.Length - 1
            nHeight = nHeight + nRowHeight

            ' The step's bar is found by its TBO value. Its date is shown, with the time added for
            ' intraday and minute data.
            nRecord = oDP.FindRecordByTBO(aoOrderTradePlan(nOrder).nTBO)
            If CType(oDP, CNSDPBase).Periodicity = enuPeriodicity.Intraday Or CType(oDP, CNSDPBase).Periodicity = enuPeriodicity.Minute Then
                sString = Format(CType(oDP, CNSDPBase).Date(nRecord), "Short Date") & " " & Format(CType(oDP, CNSDPBase).Date(nRecord), "Short Time")
            Else
                sString = Format(CType(oDP, CNSDPBase).Date(nRecord), "Short Date")
            End If
            ' The verb depends on the step's sign and on the position built up by earlier steps in
            ' fCumAmount, which starts at 0. Example: quantities 0.5, -0.5, -0.5 give Buy 50% (cum
            ' 0), Sell 50% (cum 0.5) and Sell Short 50% (cum 0). A zero quantity falls into the
            ' selling branch.
            If aoOrderTradePlan(nOrder).fQuantity > 0 Then
                If fCumAmount >= 0 Then
                    sTradeSize = TL("Buy %1%", Math.Abs(aoOrderTradePlan(nOrder).fQuantity) * 100)
                Else
                    sTradeSize = TL("Cover %1%", Math.Abs(aoOrderTradePlan(nOrder).fQuantity) * 100)
                End If
            Else
                If fCumAmount <= 0 Then
                    sTradeSize = TL("Sell Short %1%", Math.Abs(aoOrderTradePlan(nOrder).fQuantity) * 100)
                Else
                    sTradeSize = TL("Sell %1%", Math.Abs(aoOrderTradePlan(nOrder).fQuantity) * 100)
                End If
            End If
            ' Updated only after the wording is chosen, so each step is judged against the
            ' position before it.
            fCumAmount = fCumAmount + aoOrderTradePlan(nOrder).fQuantity

            oLabel = New System.Windows.Forms.Label
            oLabel.Font = Me.lblAdvisor.Font
            oLabel.Left = Me.lblStep.Left
            oLabel.Top = nHeight
            oLabel.Size = Me.lblStep.Size
            ' Step numbers are shown zero-based.
            oLabel.Text = nOrder.ToString
            Me.Controls.Add(oLabel)

            oLabel = New System.Windows.Forms.Label
            oLabel.Font = Me.lblAdvisor.Font
            oLabel.Left = Me.lblCondition.Left
            oLabel.Top = nHeight
            oLabel.Size = Me.lblCondition.Size
            oLabel.Text = aoOrderTradePlan(nOrder).sCondition
            ' Grows the label by one line for each full label width of text, using integer
            ' division. Example: a preferred width of 250 on a 100 pixel label gives 1 + 2 = 3
            ' line heights.
            oLabel.Height = oLabel.Height * (1 + oLabel.PreferredWidth \ oLabel.Width)
            Me.Controls.Add(oLabel)

            ' The next row's spacing starts from the condition cell and is raised below if the
            ' date cell is taller; the size and price cells are not wrapped.
            nRowHeight = oLabel.Height

            oLabel = New System.Windows.Forms.Label
            oLabel.Font = Me.lblAdvisor.Font
            oLabel.Left = Me.lblDate.Left
            oLabel.Top = nHeight
            oLabel.Size = Me.lblDate.Size
            oLabel.Text = sString
            oLabel.Height = oLabel.Height * (1 + oLabel.PreferredWidth \ oLabel.Width)
            Me.Controls.Add(oLabel)
            If oLabel.Height > nRowHeight Then nRowHeight = oLabel.Height

            oLabel = New System.Windows.Forms.Label
            oLabel.Font = Me.lblAdvisor.Font
            oLabel.Left = Me.lblTradeSize.Left
            oLabel.Top = nHeight
            oLabel.Size = Me.lblTradeSize.Size
            oLabel.Text = sTradeSize
            Me.Controls.Add(oLabel)

            oLabel = New System.Windows.Forms.Label
            oLabel.Font = Me.lblAdvisor.Font
            oLabel.Left = Me.lblPrice.Left
            oLabel.Top = nHeight
            oLabel.Size = Me.lblPrice.Size
            ' The price is the currency prefix followed by the Single's default string form.
            oLabel.Text = sCurrency & aoOrderTradePlan(nOrder).fPrice.ToString
            Me.Controls.Add(oLabel)
        Next

        ' oLabel is still Nothing only for an empty array. The bottom of the headers is
        ' returned and the headers stay visible.
        If oLabel Is Nothing Then
            Return nHeight + nRowHeight
        Else
            Return nHeight + nRowHeight
        End If

    End Function

    ''' <summary>
    ''' Picks one order, then lays out a title row, a column header row and one row per active stop
    ''' below nHeight. Returns the bottom edge of the last row, or nHeight unchanged when the
    ''' section is hidden. Every stop row uses lblStop's height.
    ''' </summary>
    Private Function SetStopInfo(ByVal oEntryOrder As AlbeTix.COrderStrategy, ByVal oExitOrder As AlbeTix.COrderStrategy, ByVal sCurrency As String, ByVal nHeight As Integer) As Integer
        Dim bStop As Boolean
        Dim i As Integer
        Dim nRowHeight As Integer
        Dim oLabel As System.Windows.Forms.Label
        Dim oOrder As AlbeTix.COrderStrategy

        ' With both orders present, the entry order is used only when both its signal entry and
        ' signal exit records are at or after the exit order's. Example: entry 10/12 against exit
        ' 10/11 picks entry; entry 10/12 against exit 11/12 picks exit.
        If Not oEntryOrder Is Nothing Then
            If Not oExitOrder Is Nothing Then
                If oEntryOrder.nSigEntryRec >= oExitOrder.nSigEntryRec And _
                   oEntryOrder.nSigExitRec >= oExitOrder.nSigExitRec Then
                    oOrder = oEntryOrder
                Else
                    oOrder = oExitOrder
                End If
            Else
                oOrder = oEntryOrder
            End If
        Else
            oOrder = oExitOrder
        End If

        If oOrder.asStops Is Nothing OrElse oOrder.asStops.Length <= 0 Then
            Me.lblStopInfo.Visible = False
            Me.lblStop.Visible = False
            Me.lblStopLevel.Visible = False

            Return nHeight
        End If

        ' ORs every active flag; the section is shown only if at least one stop is active.
        For i = 0 To oOrder.abStopActive.Length - 1
            bStop = bStop Or oOrder.abStopActive(i)
        Next i

        If bStop = False Then
            Me.lblStopInfo.Visible = False
            Me.lblStop.Visible = False
            Me.lblStopLevel.Visible = False

            Return nHeight
        End If

        nRowHeight = Me.lblStop.Height

        nHeight = nHeight + nRowHeight
        Me.lblStopInfo.Top = nHeight

        nHeight = nHeight + nRowHeight
        Me.lblStop.Top = nHeight
        Me.lblStopLevel.Top = nHeight

        ' Loops over the stop names and indexes abStopActive and afStopLevels with the same index,
        ' so those arrays must be at least as long as asStops. Inactive stops leave no gap.
        For i = 0 To oOrder.asStops.Length - 1
            If oOrder.abStopActive(i) Then
                nHeight = nHeight + nRowHeight

                oLabel = New System.Windows.Forms.Label
                oLabel.Font = Me.lblAdvisor.Font
                oLabel.Left = Me.lblStop.Left
                oLabel.Top = nHeight
                oLabel.Size = Me.lblStop.Size
                oLabel.Text = oOrder.asStops(i)
                Me.Controls.Add(oLabel)

                oLabel = New System.Windows.Forms.Label
                oLabel.Font = Me.lblAdvisor.Font
                oLabel.Left = Me.lblStopLevel.Left
                oLabel.Top = nHeight
                oLabel.Size = Me.lblStopLevel.Size
                ' A level of exactly 0 is shown as N/A instead of a price.
                If oOrder.afStopLevels(i) <> 0 Then
                    oLabel.Text = sCurrency & oOrder.afStopLevels(i).ToString
                Else
                    oLabel.Text = TL("N/A")
                End If
                Me.Controls.Add(oLabel)
            End If
        Next i

        Return nHeight + nRowHeight

    End Function

    ''' <summary>
    ''' Estimates how many lines the label's text wraps to at fAreaWidth by simulating word wrap
    ''' with MeasureString. It then sets the height to that line count times one measured line
    ''' height. Empty text gives height 0, and the Graphics object is disposed on both exits.
    ''' </summary>
    Private Sub AdjustLabelHeight(ByVal fAreaWidth As Single, ByVal oLabel As Label)
        Dim asWords() As String
        Dim sText As String
        Dim sChar As String
        Dim sWord As String
        Dim sTemp As String
        Dim nWords As Integer
        Dim nWordPos As Integer
        Dim nCRPos As Integer

        Dim g As Graphics = Me.CreateGraphics

        Dim sAreaSize As SizeF

        sText = oLabel.Text
        sWord = ""
        sChar = ""
        sTemp = ""
        ' nWords counts lines, starting with the first one; sWord is the text of the current line
        ' so far.
        nWords = 1
        nWordPos = 0
        nCRPos = 0
        ReDim asWords(0)

        ' Get the area size of the display area
        If Len(oLabel.Text) = 0 Then
            oLabel.Height = 0

            g.Dispose()
            Return
        Else
            ' Only the height of this sample is used, as the height of one line in the label's
            ' font.
            sAreaSize = g.MeasureString("TEST STRING", oLabel.Font)
        End If

        ' Split text into words and add words into the array as needed
        Do While sText <> ""
            sChar = ""
            ' InStr is 1-based and returns 0 when nothing is found, so the branches below treat 0
            ' as absent.
            nWordPos = InStr(sText, " ")
            nCRPos = InStr(sText, vbCrLf)

            ' Parse the next word
            If nWordPos <> 0 And (nWordPos < nCRPos Or nCRPos = 0) Then
                ' A space comes first, so the next chunk is the word with its trailing space,
                ' which RTrim drops when measuring.
                sChar = Mid(sText, 1, nWordPos)
                sText = Mid(sText, (nWordPos + 1))
            ElseIf nCRPos <> 0 And (nCRPos < nWordPos Or nWordPos = 0) Then
                ' A line break comes first and ends the current line. If the current line plus the
                ' word before the break is too wide, that word wraps and one more line is counted.
                ' sWord is cleared and the CR LF pair is skipped.
                nWords = nWords + 1
                ReDim Preserve asWords(asWords.GetLength(0))
                asWords(asWords.GetLength(0) - 1) = sWord

                'Check if the last word before the CR does not fit into the line
                If g.MeasureString(sWord & Mid(sText, 1, (nCRPos - 1)), oLabel.Font).Width > fAreaWidth Then
                    nWords = nWords + 1
                End If

                sWord = ""
                sChar = ""
                sText = Mid(sText, (nCRPos + 2))
            Else
                ' No space or break is left, so the rest of the text is the last chunk.
                sChar = sText
                sText = ""
            End If

            'Check if the word fits into the display area
            If g.MeasureString(RTrim(sWord & sChar), oLabel.Font).Width <= fAreaWidth Then
                sWord = sWord & sChar
            Else
                'Check if the word is longer then the display area
                If g.MeasureString(RTrim(sChar), oLabel.Font).Width > fAreaWidth Then
                    sTemp = "" ' Reset the temp mod
                    If sWord <> "" Then nWords = nWords + 1
                    For nChar As Integer = 0 To sChar.Length - 1
                        sTemp = sTemp & sChar.Chars(nChar)

                        If g.MeasureString(RTrim(sTemp), oLabel.Font).Width > fAreaWidth Then
                            ReDim Preserve asWords(asWords.GetLength(0))
                            asWords(asWords.GetLength(0) - 1) = Mid(sTemp, 1, (Len(sTemp) - 1))
                            nWords = nWords + 1
                            sTemp = sChar.Chars(nChar)
                        End If
                    Next nChar

                    sWord = sTemp
                Else
                    ReDim Preserve asWords(asWords.GetLength(0))
                    asWords(asWords.GetLength(0) - 1) = sWord
                    nWords = nWords + 1
                    sWord = sChar
                End If
            End If
        Loop

        ' Example: 3 lines with a sample height of 13.6 give CInt(40.8) = 41 pixels.
        oLabel.Height = CInt(nWords * sAreaSize.Height)
        g.Dispose()
    End Sub
#End Region
End Class
