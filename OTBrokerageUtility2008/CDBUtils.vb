' Shared helpers for the brokerage data layer build file paths under the application folder,
' search a DAO database's tables by name, and move binary data between DAO fields and memory
' streams. They also apply a sort clause to a TrueDBGrid's first split and trim dates to whole
' seconds. The methods share no state beyond the CHUNK_SIZE constant and can be called in any
' order. Each public method wraps its body in the same filtered catch that passes the exception to
' LogError; when that catch runs, a function returns its type's default value, such as Nothing or
' False.
Option Compare Text
'**********************************************************************
'   Manage data object specific objects
'**********************************************************************
Option Strict On

Imports C1.Win.C1TrueDBGrid
Imports dao
Imports AlbeTix.modOTError


Public Class CDBUtils

   ''' <summary>
   ''' Largest piece, in bytes, that AppendBinaryData hands to one AppendChunk call.
   ''' </summary>
   Private Const CHUNK_SIZE As Integer = 16384

   ''' <summary>
   ''' Private constructor: the class cannot be instantiated, and all its members are Shared.
   ''' </summary>
   Private Sub New()
   End Sub


   '**********************************************************************
   ' Purpose : Return OT.otd's path and filename
   ' Output  : Proper path and file name
   '**********************************************************************
   Public Shared Function OTDBPath() As String

      Dim sError As String
      sError = String.Empty

      Try
         ' The file name is joined to AppPath with a backslash, so the database is expected
         ' directly in the application folder.
         OTDBPath = OTUtility2008.modAppUtils.AppPath & "\OT.otd"

      Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
      End Try

   End Function

   '**********************************************************************
   ' Purpose : Return Brokerage.otd's path and filename
   ' Output  : Proper path and file name
   '**********************************************************************
   Public Shared Function BrokerageDBPath() As String

      Dim sError As String
      sError = String.Empty

      Try
         ' Same pattern one level down, in the Brokerage subfolder.
         BrokerageDBPath = OTUtility2008.modAppUtils.AppPath & "\Brokerage\Brokerage.otd"

      Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
      End Try

   End Function

   '**********************************************************************
   ' Purpose : Return 32bit profile db's path and filename
   ' Output  : Proper path and file name
   '**********************************************************************
   Public Shared Function ProfileDBPath(ByVal sProfile As String) As String

      Dim sError As String
      sError = String.Empty

      Try
         ' sProfile is inserted as is: "Default" gives AppPath\Profiles\Default.otp, while Nothing
         ' concatenates as an empty string and gives AppPath\Profiles\.otp.
         ProfileDBPath = OTUtility2008.modAppUtils.AppPath & "\Profiles\" & sProfile & ".otp"
      Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
      End Try

   End Function

   '**********************************************************************
   ' Purpose : Return INI Table Name
   '**********************************************************************
   Public Shared Function INITableName() As String

      Dim sError As String
      sError = String.Empty

      Try
         INITableName = "INI"

      Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
      End Try

   End Function

   <CLSCompliant(False)> _
   Public Shared Function TableExists(ByVal oDB As Database, _
                                      ByVal sTableName As String) As Boolean
      Dim nTableIndex As Integer
      Dim bFinished As Boolean
      Dim sError As String
      sError = String.Empty

      Try

         ' Linear, case-insensitive scan of TableDefs that stops at the first name match; a
         ' database with no tables, or no match, leaves bFinished False.
         For nTableIndex = 0 To oDB.TableDefs.Count - 1
            If StrComp(oDB.TableDefs(nTableIndex).Name, sTableName, CompareMethod.Text) = 0 Then
               bFinished = True
               Exit For
            End If
         Next
         TableExists = bFinished

      Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
      End Try

   End Function

   '**********************************************************************
   ' Purpose : Read binary data from a DAO 3.6 OLE field
   ' Inputs  : dao.Field
   ' Outputs : BinaryReader
   '**********************************************************************
   <CLSCompliant(False)> _
   Public Shared Function ReadBinaryData(ByVal oField As dao.Field) As System.IO.BinaryReader

      Dim oReader As System.IO.BinaryReader
      Dim nSize As Integer
      Dim aBuffer() As Byte
      Dim oStream As System.IO.MemoryStream
      Dim sError As String
      sError = String.Empty

      Try
         aBuffer = Nothing
         ' A Nothing or DBNull value returns Nothing at once, so callers must check the result
         ' before reading from it.
         If IsDBNull(oField.Value) Or oField.Value Is Nothing Then
            ReadBinaryData = Nothing
            Exit Function
         End If

         'First - find the nSize of the OLE object
         nSize = oField.FieldSize
         'Second - read in the contents up to the nSize of the memo
         aBuffer = CType(oField.GetChunk(0, nSize), Byte())
         'Build a binary reader
         oStream = New System.IO.MemoryStream(aBuffer)
         ' The buffer holds GetChunk's bytes from offset 0 up to FieldSize. The reader wraps a
         ' MemoryStream over it, positioned at its start, and neither is closed here, so disposing
         ' the reader is left to the caller.
         oReader = New System.IO.BinaryReader(oStream)
         ReadBinaryData = oReader
      Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
      End Try

   End Function

    <CLSCompliant(False)> _
    Public Shared Sub AppendBinaryData(ByVal oStream As System.IO.MemoryStream, ByVal oField As dao.Field)
        Dim nLen As Integer = 0
        Dim aBuf() As Byte

        Dim sError As String = String.Empty

        Try

            nLen = CHUNK_SIZE
            ' Rewinding to 0 makes the whole stream be appended whatever its current position was,
            ' and Position ends at the stream's end. An empty stream skips the loop and appends
            ' nothing.
            oStream.Position = 0

            While oStream.Position < oStream.Length
                ' The last piece shrinks to the bytes left: a 40000-byte stream goes out as 16384,
                ' 16384 and 7232 bytes.
                If oStream.Position + nLen > oStream.Length Then
                    nLen = CType(oStream.Length - oStream.Position, Integer)
                End If
                ' ReDim sizes the buffer to exactly nLen bytes, so each AppendChunk call receives
                ' only real data and no trailing zeros.
                ReDim aBuf(nLen - 1)
                oStream.Read(aBuf, 0, nLen)
                oField.AppendChunk(aBuf)
            End While

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
        End Try

    End Sub

    ' The code assumes just one sort key
   Public Shared Sub SetSort(ByVal sSort As String, _
                       ByVal oGrid As C1.Win.C1TrueDBGrid.C1TrueDBGrid)

      Dim nDir As C1.Win.C1TrueDBGrid.SortDirEnum
      Dim sSortColumnName As String
      Dim sError As String
      sError = String.Empty

      Try
         If sSort Is Nothing OrElse sSort.Length = 0 Then Exit Sub

         ' A clause ending in " DESC", in any case, selects descending. Otherwise " Asc" is stripped
         ' and ascending is used.
         If sSort.TrimEnd.EndsWith(" DESC", StringComparison.OrdinalIgnoreCase) Then
            nDir = SortDirEnum.Descending
            sSortColumnName = Replace(sSort, " Desc", "", 1, -1, CompareMethod.Text)
         Else
            nDir = SortDirEnum.Ascending
            sSortColumnName = Replace(sSort, " Asc", "", 1, -1, CompareMethod.Text)
         End If

         ' With the suffix gone, stripping brackets turns "[Price] desc" into "Price", the key
         ' used to look up the display column.
         sSortColumnName = Replace(sSortColumnName, "[", "", 1, -1, CompareMethod.Text)
         sSortColumnName = Replace(sSortColumnName, "]", "", 1, -1, CompareMethod.Text)

         ' Only split 0 is changed, and the column is found by its display column name; no other
         ' column's SortDirection is reset here.
         oGrid.Splits(0).DisplayColumns(sSortColumnName).DataColumn.SortDirection = nDir

      Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
      End Try
   End Sub

   '***************************************************************
   ' Purpose   : Clean any milliseconds off of a date object
   ' Inputs    : date to clean
   ' Outputs   : cleaned date
   ' Note      : date time have precision to milliseconds
   '             clean date is to seconds. This is important when
   '             comparing times with db times
   '***************************************************************
   Public Shared Function CleanDate(ByVal dDate As Date) As Date

      Dim dTmp As Date
      Dim sError As String
      sError = String.Empty

      Try
         ' Rebuilding from the parts drops milliseconds and smaller ticks, so 10:15:30.789 becomes
         ' 10:15:30.000. This constructor gives DateTimeKind.Unspecified, so a Utc or Local kind
         ' on the input is not kept.
         dTmp = New DateTime(dDate.Year, dDate.Month, dDate.Day, dDate.Hour, dDate.Minute, dDate.Second)
         CleanDate = dTmp
      Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
      End Try

   End Function

End Class
