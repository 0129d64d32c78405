' Tracks one sorted column across a C1 TrueDBGrid's display columns, keeping its direction in the
' data column's Tag and showing an up or down bitmap in its header. GetSort reads a column's
' stored direction and returns the next sort clause, such as "[Name] DESC". SetSort parses such a
' clause back, marks the matching column and clears every other one, so only matching columns keep
' a direction for GetSort to toggle. Dispose releases the two header bitmaps that SetSort assigns.
Option Compare Text
'**********************************************************************
' Support for custom sort images
'**********************************************************************
Option Strict On

Imports C1.Win.C1TrueDBGrid
Imports AlbeTix.modOTError

Public Class CCustomSort
   Implements IDisposable

   Private Const SORT_UP_NAME As String = ".SortUp.bmp"
   Private Const SORT_DOWN_NAME As String = ".SortDn.bmp"

   Private moSortUp As System.Drawing.Bitmap
   Private moSortDown As System.Drawing.Bitmap

   '**********************************************************************
   '   Used Methods
   '**********************************************************************
   Public Overloads Sub Dispose() Implements IDisposable.Dispose
      Dim sError As String
      sError = String.Empty

      Try
         If moSortUp IsNot Nothing Then moSortUp.Dispose()
         If moSortDown IsNot Nothing Then moSortDown.Dispose()

         ' Setting the fields to Nothing means a second Dispose call skips both checks instead of
         ' disposing the bitmaps again.
         moSortUp = Nothing
         moSortDown = Nothing
         System.GC.SuppressFinalize(Me)
      Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
      End Try

   End Sub

   Public Function GetSort(ByVal oDisplayColumn As C1.Win.C1TrueDBGrid.C1DisplayColumn) As String

      Dim nDir As C1.Win.C1TrueDBGrid.SortDirEnum
      Dim sSort As String
      Dim sError As String
      sError = String.Empty

      Try
         nDir = SortDirEnum.None
         ' Toggles the stored direction: None or Descending gives Ascending, and any other Tag
         ' value, such as Ascending, gives Descending. If the handler below catches, the function
         ' returns Nothing.
         Select Case CType(oDisplayColumn.DataColumn.Tag, Integer)
         Case SortDirEnum.None
            nDir = SortDirEnum.Ascending
         Case SortDirEnum.Descending
            nDir = SortDirEnum.Ascending
         Case Else
            nDir = SortDirEnum.Descending
         End Select
         'Set the sort column
         sSort = "[" & oDisplayColumn.DataColumn.DataField & "] "
         ' Example: Tag Ascending and DataField Name give "[Name] DESC", the bracketed form that
         ' this class's SetSort and CDBUtils.SetSort parse.
         If nDir = SortDirEnum.Ascending Then
            sSort = sSort & "ASC"
         Else
            sSort = sSort & "DESC"
         End If
         GetSort = sSort
      Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
      End Try

   End Function

   Public Sub SetSort(ByVal colDisplayColumns As C1DisplayColumnCollection, _
                ByVal sSort As String)

      Dim sCurSort As String
      Dim nDir As C1.Win.C1TrueDBGrid.SortDirEnum
      Dim oColumn As C1DisplayColumn
      Dim sError As String
      sError = String.Empty

      Try
         ' An empty or Nothing clause leaves every column's Tag and header image as they were.
         If sSort Is Nothing OrElse sSort.Length = 0 Then Exit Sub
         ' TrimEnd lets a clause with trailing spaces still count as descending; a clause with
         ' neither suffix, such as "[Name]", falls through to ascending.
         If sSort.TrimEnd.EndsWith(" DESC", StringComparison.OrdinalIgnoreCase) Then
            nDir = SortDirEnum.Descending
            sCurSort = Replace(sSort, " Desc", "", 1, -1, CompareMethod.Text)
         Else
            nDir = SortDirEnum.Ascending
            sCurSort = Replace(sSort, " Asc", "", 1, -1, CompareMethod.Text)
         End If
         ' With the suffix gone, stripping both brackets turns "[Name] desc" into "Name", the form
         ' compared against column names.
         sCurSort = Replace(sCurSort, "[", "", 1, -1, CompareMethod.Text)
         sCurSort = Replace(sCurSort, "]", "", 1, -1, CompareMethod.Text)
         'Set all the column sorts
         For Each oColumn In colDisplayColumns
            ' Matched case-insensitively against the display column's Name, not its DataField,
            ' which is what GetSort writes into the clause.
            If StrComp(oColumn.Name, sCurSort, CompareMethod.Text) = 0 Then
               'Set the sort column
               oColumn.DataColumn.Tag = nDir
               If nDir = SortDirEnum.Ascending Then
                  oColumn.HeadingStyle.ForegroundImage = moSortUp
               Else
                  oColumn.HeadingStyle.ForegroundImage = moSortDown
               End If
               oColumn.HeadingStyle.ForeGroundPicturePosition = C1.Win.C1TrueDBGrid.ForeGroundPicturePositionEnum.RightOfText
            Else
               ' Every non-matching column is reset to None with no image, so a later GetSort on
               ' it starts again from ascending.
               oColumn.DataColumn.Tag = SortDirEnum.None
               oColumn.HeadingStyle.ForegroundImage = Nothing
            End If
         Next
      Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
      End Try

   End Sub

End Class
