Imports AlbeTix

''' <summary>
''' Two-byte value type whose key depends only on Periodicity and Compression.
''' </summary>
Public Structure tPC
    Dim Periodicity As Byte
    Dim Compression As Byte

    Public Function Key() As Integer
        Dim sMsg$ = String.Empty

        Dim lKey As Integer

        Try
            lKey = tPC.Key(Periodicity, Compression)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

        ' Zero if the filter accepted a failure; exceptions it rejects propagate.
        Return lKey

    End Function

    Public Shared Function Key(ByVal nPeriodicity As Byte, ByVal nCompression As Byte) As Integer
        '***************************************************************************************'
        'Purpose: Generates the tPC soft key from the provided periodicity and compression
        '         This is the only programatically manner to generate this key. Altering the
        '         key generation for this struct would suggest a revision to the file version
        '
        'PARAMS: [nPeriodicity]   Periodicity component of the key
        '        [nCompression]   Compression component of the key
        '
        'RETURNS: An Integer key for the tPC Struct
        '
        '***************************************************************************************'

        Dim sMsg$ = String.Empty

        Dim lKey As Integer

        Try
            ' The separator keeps pairs apart: 1,11 gives "1;11" and 11,1 gives "11;1", not both
            ' "111".
            Dim sKey$ = nPeriodicity.ToString & ";" & nCompression.ToString
            ' String hashes can differ between 32-bit and 64-bit runtimes, so stored keys may not
            ' match elsewhere.
            lKey = (sKey.GetHashCode)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

        Return lKey

    End Function

End Structure
