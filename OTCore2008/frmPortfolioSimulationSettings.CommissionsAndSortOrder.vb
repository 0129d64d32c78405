' Validates the commission inputs on the portfolio simulation settings form, and moves sort-order
' choices between a pair of combo boxes and an enuPortSimCompareField plus direction flag.
' ValidateCommissions checks each commission text box in a fixed order and stops at the first bad
' value. FillSortOrderUI loads a field combo and a direction combo from a default choice.
' GetSortOrder reads the two combos back, and it depends on FillSortOrderUI using the same display
' strings for fields and the same translated "Ascending" label.
Imports AlbeTix
Imports OTReportingEngine2008

Partial Friend Class frmPortfolioSimulationSettings
    Inherits AlbeTix.frmBase
#Region "Windows Form Designer generated code "
#End Region

    ''' <summary>
    ''' Each check reports only the first failing box and returns False, so the user fixes one value
    ''' at a time. An empty or non-numeric box fails because IsNumeric is False, and OrElse keeps
    ''' CSng from running on that text.
    ''' </summary>
    Private Function ValidateCommissions() As Boolean
        'UPGRADE_WARNING: Couldn't resolve default property of object txtStocks.Text. Click for more: 'ms-help://MS.VSCC.2003/commoner/redir/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        If IsNumeric(txtStocks.Text) = False OrElse CSng(txtStocks.Text) < 0 Then
            MsgBox(modLocalize.TL("The stocks commission value must be a non-negative numeric value.", New Object() {}), MsgBoxStyle.Information, modLocalize.TL("Invalid Stocks Commission", New Object() {}))
            Return False
        End If

        ' When the option's checkbox is unchecked and the box is blank, a default is written in
        ' first, so the check below passes. When the checkbox is ticked, a blank box still fails
        ' the check.
        If Not chkIncremental.Checked And txtIncremental.Text.Trim.Length = 0 Then
            txtIncremental.Text = "0.005"
        End If
        'UPGRADE_WARNING: Couldn't resolve default property of object txtIncremental.Text. Click for more: 'ms-help://MS.VSCC.2003/commoner/redir/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        If IsNumeric(txtIncremental.Text) = False OrElse CSng(txtIncremental.Text) < 0 Then
            MsgBox(modLocalize.TL("The incremental commission value must be a non-negative numeric value.", New Object() {}), MsgBoxStyle.Information, modLocalize.TL("Invalid Incremental Commission", New Object() {}))
            Return False
        End If

        ' The same fill-then-validate pattern is used here: an unchecked option with a blank box
        ' gets 500.
        If Not chkIncremental.Checked And txtIncrementalLimit.Text.Trim.Length = 0 Then
            txtIncrementalLimit.Text = "500"
        End If
        'UPGRADE_WARNING: Couldn't resolve default property of object txtIncrementalLimit.Text. Click for more: 'ms-help://MS.VSCC.2003/commoner/redir/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        If IsNumeric(txtIncrementalLimit.Text) = False OrElse CSng(txtIncrementalLimit.Text) < 0 Then
            MsgBox(modLocalize.TL("The number of shares limit for the incremental commission must be a non-negative numeric value.", New Object() {}), MsgBoxStyle.Information, modLocalize.TL("Invalid Incremental Commission Limit", New Object() {}))
            Return False
        End If

        ' For example, an unchecked max-per-trade with a blank box becomes "10" and passes. A
        ' ticked one with "-2" fails the check below.
        If Not chkMaxPerTrade.Checked And txtMaxPerTrade.Text.Trim.Length = 0 Then
            txtMaxPerTrade.Text = "10"
        End If
        'UPGRADE_WARNING: Couldn't resolve default property of object txtMaxPerTrade.Text. Click for more: 'ms-help://MS.VSCC.2003/commoner/redir/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        If IsNumeric(txtMaxPerTrade.Text) = False OrElse CSng(txtMaxPerTrade.Text) < 0 Then
            MsgBox(modLocalize.TL("The maximum commission per trade value must be a non-negative numeric value.", New Object() {}), MsgBoxStyle.Information, modLocalize.TL("Invalid Max Commission", New Object() {}))
            Return False
        End If

        If Not chkMinPerTrade.Checked And txtMinPerTrade.Text.Trim.Length = 0 Then
            txtMinPerTrade.Text = "1"
        End If
        'UPGRADE_WARNING: Couldn't resolve default property of object txtMinPerTrade.Text. Click for more: 'ms-help://MS.VSCC.2003/commoner/redir/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        If IsNumeric(txtMinPerTrade.Text) = False OrElse CSng(txtMinPerTrade.Text) < 0 Then
            MsgBox(modLocalize.TL("The minimum commission per trade value must be a non-negative numeric value.", New Object() {}), MsgBoxStyle.Information, modLocalize.TL("Invalid Min Commission", New Object() {}))
            Return False
        End If

        'UPGRADE_WARNING: Couldn't resolve default property of object txtFunds.Text. Click for more: 'ms-help://MS.VSCC.2003/commoner/redir/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        If IsNumeric(txtFunds.Text) = False OrElse CSng(txtFunds.Text) < 0 Then
            MsgBox(modLocalize.TL("The funds commission value must be a non-negative numeric value.", New Object() {}), MsgBoxStyle.Information, modLocalize.TL("Invalid Funds Commission", New Object() {}))
            Return False
        End If

        'UPGRADE_WARNING: Couldn't resolve default property of object txtOptions.Text. Click for more: 'ms-help://MS.VSCC.2003/commoner/redir/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        If IsNumeric(txtOptions.Text) = False OrElse CSng(txtOptions.Text) < 0 Then
            MsgBox(modLocalize.TL("The options commission value must be a non-negative numeric value.", New Object() {}), MsgBoxStyle.Information, modLocalize.TL("Invalid Options Commission", New Object() {}))
            Return False
        End If

        'UPGRADE_WARNING: Couldn't resolve default property of object txtFutures.Text. Click for more: 'ms-help://MS.VSCC.2003/commoner/redir/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        If IsNumeric(txtFutures.Text) = False OrElse CSng(txtFutures.Text) < 0 Then
            MsgBox(modLocalize.TL("The futures commission value must be a non-negative numeric value.", New Object() {}), MsgBoxStyle.Information, modLocalize.TL("Invalid Futures Commission", New Object() {}))
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' The field combo and the direction combo are filled as a pair. With eNone as the default, no
    ''' direction is selected.
    ''' </summary>
    Private Sub FillSortOrderUI(ByVal oCmb As ComboBox, ByVal oCmbDirection As ComboBox, _
        ByVal nDefaultField As enuPortSimCompareField, ByVal bAscending As Boolean)

        ' setup the fields (no previous field selected).
        oCmb.Items.Clear()
        ' With Sorted set, the list is ordered alphabetically by display text, not by enum value,
        ' so item indexes do not match enum values.
        oCmb.Sorted = True
        oCmb.BeginUpdate()
        Dim nField As enuPortSimCompareField
        ' Every integer value from 0 through eAlgoValue is turned into its display string.
        ' BeginUpdate and EndUpdate hold back redraws while the items are added.
        For nField = 0 To enuPortSimCompareField.eAlgoValue
            oCmb.Items.Add(CEquityComparer.PortSimCompareFieldToString(nField))
        Next
        oCmb.EndUpdate()
        ' The default is chosen by matching its text, not by index, because sorting changed the
        ' order of the items.
        oCmb.Text = CEquityComparer.PortSimCompareFieldToString(nDefaultField)

        ' setup Direction with two choices.
        oCmbDirection.Items.Clear()
        oCmbDirection.Sorted = True
        oCmbDirection.Items.Add(TL("Ascending", New Object() {}))
        oCmbDirection.Items.Add(TL("Descending", New Object() {}))
        ' With eNone there is no direction to show, so the direction combo is left with no
        ' selection.
        If nDefaultField = enuPortSimCompareField.eNone Then
            oCmbDirection.SelectedIndex = -1
        Else
            If bAscending = True Then
                oCmbDirection.Text = TL("Ascending", New Object() {})
            Else
                oCmbDirection.Text = TL("Descending", New Object() {})
            End If
        End If
    End Sub

    ''' <summary>
    ''' This reverses FillSortOrderUI. The field comes from parsing the combo text, and bAscending
    ''' is True only when the direction text matches the translated "Ascending" label, ignoring
    ''' case. A blank direction, as left for eNone, gives False.
    ''' </summary>
    Private Sub GetSortOrder(ByVal oCmb As ComboBox, ByVal oCmbDirection As ComboBox, _
        ByRef nField As enuPortSimCompareField, ByRef bAscending As Boolean)
        nField = CEquityComparer.StringToPortSimCompareField(oCmb.Text)
        bAscending = StrComp(oCmbDirection.Text, TL("Ascending", New Object() {}), vbTextCompare) = 0
    End Sub


End Class
