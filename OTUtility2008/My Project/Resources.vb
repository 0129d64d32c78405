Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>The project's resources, embedded as files (Resources\*).</summary>
    Friend Module Resources

        Private Function GetBytes(ByVal sName As String) As Byte()
            Using oStream As System.IO.Stream = GetType(Resources).Assembly.GetManifestResourceStream("OTUtility2008." & sName)
                If oStream Is Nothing Then Return Nothing
                Dim abData(CInt(oStream.Length) - 1) As Byte
                oStream.Read(abData, 0, abData.Length)
                Return abData
            End Using
        End Function

        ''' <summary>The cursor shown while a symbol is dragged onto a target that accepts it (a blank placeholder).</summary>
        Friend ReadOnly Property FL_DragSymbolCursor() As Byte()
            Get
                Return GetBytes("FL_DragSymbolCursor.cur")
            End Get
        End Property

    End Module

End Namespace
