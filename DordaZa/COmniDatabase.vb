Imports System.IO
Imports AlbeTix

''' <summary>
''' Base of the file database (CFileDatabase): the handling of files that fail to decode, which
''' CFileDatabase overrides to back the file up and request it again.
''' </summary>
Public MustInherit Class COmniDatabase

    ''' <summary>
    ''' Reports a file that failed to load. Always throws, wrapping e.
    ''' </summary>
    Friend Overridable Sub HandleDecodingException(ByVal sSource As String, ByVal e As Exception, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal sFileName As String, ByVal nFileType As enuFileType)
        Throw New System.ApplicationException("DECODING FILE ERROR: " & e.Message, e)
    End Sub

    ''' <summary>
    ''' True when e (or an exception it wraps) comes from reading a file whose contents do not
    ''' match its layout: the data ran out, a value is out of range, or a header was refused as
    ''' corrupted.
    ''' </summary>
    Protected Overridable Function IsDecodingException(ByVal e As Exception) As Boolean
        Do While e IsNot Nothing
            If TypeOf e Is EndOfStreamException OrElse TypeOf e Is ArgumentException OrElse _
               TypeOf e Is OverflowException OrElse TypeOf e Is InvalidCastException OrElse TypeOf e Is IndexOutOfRangeException Then Return True
            If TypeOf e Is ApplicationException AndAlso e.Message.IndexOf("corrupted file", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            e = e.InnerException
        Loop
        Return False
    End Function

End Class
