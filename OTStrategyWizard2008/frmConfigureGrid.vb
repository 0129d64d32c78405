' Lets the user choose which output grid columns are shown. Initialize lists the columns of the
' grid's first split, each checked when it is visible. After the dialog closes, GetValue reports
' whether a given column name was left checked. TranslateForm sets the translated caption and
' tooltips.
Option Strict Off
Option Explicit On

Imports AlbeTix

Public Class frmConfigureGrid

    Public Sub Initialize(ByVal oGrid As C1.Win.C1TrueDBGrid.C1TrueDBGrid)
        '--- Error Handling Code ---
        Dim sCurrentError As String = ""
        '--- End of Error Handling Code ---
        Try

            Dim oCol As C1.Win.C1TrueDBGrid.C1DisplayColumn
            For Each oCol In oGrid.Splits(0).DisplayColumns
                ' The list item is the column name itself, which is the string GetValue looks for
                ' later.
                clbColumns.Items.Add(oCol.Name, oCol.Visible)
            Next


        Catch oEx As Exception When FilterNativeException(IntPtr.Zero, sCurrentError)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False for a name that was never added or is unchecked.
    ''' </summary>
    Public Function GetValue(ByVal sName As String) As Boolean
        '--- Error Handling Code ---
        Dim sCurrentError As String = ""
        '--- End of Error Handling Code ---
        Try
            GetValue = clbColumns.CheckedItems.Contains(sName)

        Catch oEx As Exception When FilterNativeException(IntPtr.Zero, sCurrentError)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Configure Output Grid")


        cmdCancel.Text = TL("&Cancel")
        cmdOK.Text = TL("&OK")


        Me.ToolTip1.SetToolTip(cmdCancel, TL("Cancel the changes."))
        Me.ToolTip1.SetToolTip(cmdOK, TL("Accept the changes."))
        Me.ToolTip1.SetToolTip(clbColumns, TL("Select which columns to display."))


    End Sub


End Class
