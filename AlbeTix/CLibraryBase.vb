Option Strict Off
Option Explicit On

''' <summary>
''' Base of the plug-in libraries of indicators and systems: the program sets AppPath and starts the
''' library's error log with InitError after loading it; the library supplies its Name.
''' </summary>
Public MustInherit Class CLibraryBase
    Private msAppPath As String = String.Empty

    Public MustOverride ReadOnly Property Name() As String

    Public Overridable Property AppPath() As String
        Get
            Return msAppPath
        End Get
        Set(ByVal Value As String)
            msAppPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts the error log of the library's assembly in sPath under sLogFileName.
    ''' </summary>
    Public Overridable Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        modOTError.InitError(sPath, sLogFileName, Me.GetType().Assembly)
    End Sub
End Class
