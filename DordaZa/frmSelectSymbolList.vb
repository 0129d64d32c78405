Imports System.Windows.Forms

''' <summary>
''' Picks start lists for a scan: every list of the folders but the scan itself, checked ones
''' returned in SelectedLists on OK.
''' </summary>
Public Class frmSelectSymbolList
    Inherits Form

    Private WithEvents clbLists As New CheckedListBox
    Private WithEvents cmdOK As New Button
    Private WithEvents cmdCancel As New Button
    ''' <summary>
    ''' Filled in the same order as the check box items, so an item's index is also the index of its
    ''' list here.
    ''' </summary>
    Private maoLists As New List(Of CSymbolList)
    ''' <summary>
    ''' Stays an empty array until OK is clicked, so after Cancel SelectedLists returns no lists
    ''' rather than Nothing.
    ''' </summary>
    Private maoSelected(-1) As CSymbolList

    Public Sub New()
        Me.Text = "Select Symbol Lists"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.ClientSize = New System.Drawing.Size(320, 340)
        clbLists.SetBounds(10, 10, 300, 280)
        clbLists.CheckOnClick = True
        cmdOK.SetBounds(150, 300, 75, 28) : cmdOK.Text = "OK"
        cmdCancel.SetBounds(235, 300, 75, 28) : cmdCancel.Text = "Cancel"
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdCancel
        Me.Controls.AddRange(New Control() {clbLists, cmdOK, cmdCancel})
    End Sub

    ''' <summary>
    ''' Clears both the lists and the items before refilling, which keeps their indexes in step when
    ''' the form is initialized again.
    ''' </summary>
    Public Sub Initialize(ByVal oFolders As CSymbolListFolderCollection, ByVal oCurrentList As CSymbolList)
        maoLists.Clear()
        clbLists.Items.Clear()
        For Each oFolder As CSymbolListFolder In oFolders
            AddLists(oFolder.Lists, oCurrentList)
        Next
    End Sub

    Private Sub AddLists(ByVal oLists As CSymbolListCollection, ByVal oCurrentList As CSymbolList)
        For Each oList As CSymbolList In oLists
            ' Skips the scan itself and any list already among its start lists.
            If oList IsNot oCurrentList AndAlso Not oCurrentList.StartLists.Contains(oList) Then
                maoLists.Add(oList)
                clbLists.Items.Add(oList.ListName)
            End If
            ' Recursion runs even for a skipped list, so its sublists can still appear. Items come
            ' out depth-first, with each list followed by its sublists.
            AddLists(oList.Lists, oCurrentList)
        Next
    End Sub

    Public ReadOnly Property SelectedLists() As CSymbolList()
        Get
            Return maoSelected
        End Get
    End Property

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        Dim aoSelected As New List(Of CSymbolList)
        ' CheckedIndices are positions in clbLists, and they index maoLists because both were
        ' filled together.
        For Each nIndex As Integer In clbLists.CheckedIndices
            aoSelected.Add(maoLists(nIndex))
        Next
        maoSelected = aoSelected.ToArray()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class

''' <summary>
''' The "save to library" dialog of a technical rule (the naming is done by OTVBA2008's frmSaveAs).
''' </summary>
Public Class frmSaveToLibrary
    Inherits Form
End Class
