Imports AlbeTix
''' <summary>What frmFormulaBuilder hands its listeners: the formula, its description, whether it changed, the symbol.</summary>
Public Class FormulaBuilderEventArgs
    Inherits EventArgs

    Private msFormulaText As String
    Private msDescription As String
    Private mbIsDirty As Boolean
    Private msSymbol As String

    Public Sub New(ByVal sFormulaText As String, ByVal sDescription As String, ByVal bIsDirty As Boolean, ByVal sSymbol As String)
        msFormulaText = sFormulaText
        msDescription = sDescription
        mbIsDirty = bIsDirty
        msSymbol = sSymbol
    End Sub

    Public ReadOnly Property FormulaText() As String
        Get
            Return msFormulaText
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return msDescription
        End Get
    End Property

    Public ReadOnly Property IsDirty() As Boolean
        Get
            Return mbIsDirty
        End Get
    End Property

    Public ReadOnly Property Symbol() As String
        Get
            Return msSymbol
        End Get
    End Property
End Class

''' <summary>
''' An object that holds delegates into the compiled scripts: the IDE asks it to fetch them again
''' after each build (UpdateDelegate), keyed by Key; StackTrace tells where it was registered.
''' </summary>
Public Interface ICompileNotification
    ReadOnly Property Key() As String
    ReadOnly Property StackTrace() As String
    Sub UpdateDelegate(ByVal nCompileType As enuVBACompileProject)
End Interface

''' <summary>Trace listener that feeds what scripts write with Debug/Trace into the IDE's Debug tab.</summary>
Public Class CListener
    Inherits TraceListener

    Private mdelWrite As Action(Of String)

    Public Sub New(ByVal delWrite As Action(Of String))
        mdelWrite = delWrite
        Trace.Listeners.Add(Me)
    End Sub

    Public Overrides Sub Write(ByVal sMessage As String)
        If mdelWrite IsNot Nothing Then mdelWrite(sMessage)
    End Sub

    Public Overrides Sub WriteLine(ByVal sMessage As String)
        Write(sMessage & vbCrLf)
    End Sub

    Protected Overrides Sub Dispose(ByVal bDisposing As Boolean)
        Trace.Listeners.Remove(Me)
        mdelWrite = Nothing
        MyBase.Dispose(bDisposing)
    End Sub
End Class
