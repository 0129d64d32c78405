''' <summary>
''' Marks a method or property of a language dll as a function of the script language. The
''' catalogue (TextEditorControl.IsValidKeyWord, GetSignatures...) is built from these.
''' </summary>
<AttributeUsage(AttributeTargets.Method Or AttributeTargets.Property, AllowMultiple:=False, Inherited:=True)> _
Public Class COTLanguageFunctionsAttribute
    Inherits Attribute
End Class

''' <summary>
''' Describes a script-language function: its short name, the class it plots through, its
''' category in the building blocks, default parameters, description, price inputs, the kind it
''' belongs to and the namespace it is called through.
''' </summary>
<AttributeUsage(AttributeTargets.Method Or AttributeTargets.Property, AllowMultiple:=False, Inherited:=True)> _
Public Class CProperty
    Inherits Attribute

    ' Callers spell the same kind in several ways (VB names are case-insensitive); the aliases
    ' share one value.
    Public Enum enuLongsShorts
        None = 0
        [Long] = 1
        Longs = 1
        enuLong = 1
        LongModeOnly = 1
        [Short] = 2
        Shorts = 2
        _SHORT = 2
        ShortModeOnly = 2
        Both = 3
        enuBoth = 3
        LongsAndShorts = 3
        All = 4
        Medium = 5
        misc = 6
        SHORTS_NONE = 7
        SHORTS_COMMAND = 8
        SHORT_INDI = 9
        SHORT_TYPE = 10
        SHORT_GRAPH = 11
        LONG_GRAPH = 12
        shrtNegative = 13
        shrtPositive = 14
    End Enum

    Private msName As String
    Private msClass As String
    Private msCategory As String
    Private msParams As String
    Private msDescription As String
    Private msInputs As String
    Private menuLongsShorts As enuLongsShorts
    Private msNamespace As String

    Public Sub New(ByVal sName As String, Optional ByVal sClass As String = "", Optional ByVal sCategory As String = "", _
            Optional ByVal sParams As String = "", Optional ByVal sDescription As String = "", _
            Optional ByVal sInputs As String = "", _
            Optional ByVal enuLongsShorts As enuLongsShorts = enuLongsShorts.None, _
            Optional ByVal sNamespace As String = "")
        msName = sName
        msClass = sClass
        msCategory = sCategory
        msParams = sParams
        msDescription = sDescription
        msInputs = sInputs
        menuLongsShorts = enuLongsShorts
        msNamespace = sNamespace
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return msName
        End Get
    End Property

    Public ReadOnly Property ClassName() As String
        Get
            Return msClass
        End Get
    End Property

    Public ReadOnly Property Category() As String
        Get
            Return msCategory
        End Get
    End Property

    Public ReadOnly Property Params() As String
        Get
            Return msParams
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return msDescription
        End Get
    End Property

    Public ReadOnly Property Inputs() As String
        Get
            Return msInputs
        End Get
    End Property

    Public ReadOnly Property LongsShorts() As enuLongsShorts
        Get
            Return menuLongsShorts
        End Get
    End Property

    Public ReadOnly Property NameSpaceName() As String
        Get
            Return msNamespace
        End Get
    End Property
End Class

''' <summary>One overload of a language function: its parameter types and return type.</summary>
Public Class CMethodSignature
    Public ParamTypes() As Type
    Public ReturnType As Type

    Public Sub New(ByVal aoParamTypes() As Type, ByVal oReturnType As Type)
        ParamTypes = aoParamTypes
        ReturnType = oReturnType
    End Sub
End Class

Public Class Enums
    ' The user levels the building blocks are shown for; OTTradePlanEngine2008 combines enuAdmin Or enuUser.
    <Flags()> _
    Public Enum UserType
        RegularUser = 1
        enuUser = 1
        Rsls = 2
        Other = 4
        Trader = 8
        ProfessionalEdition = 16
        enuAdmin = 32
    End Enum
End Class

Namespace Document
    ''' <summary>The text of an editor and its undo state.</summary>
    Public Class DefaultDocument
        Friend moOwner As Global.Editor.TextEditorControl

        Public ReadOnly Property TextContent() As String
            Get
                Return moOwner.GetCurrentText()
            End Get
        End Property

        Public ReadOnly Property TotalNumberOfLines() As Integer
            Get
                Return moOwner.LineCount()
            End Get
        End Property

        Public ReadOnly Property UndoStack() As UndoStack
            Get
                Return moOwner.moUndoStack
            End Get
        End Property
    End Class

    ''' <summary>Snapshots of the text; Undo steps back, Redo forward.</summary>
    Public Class UndoStack
        Friend molUndo As New List(Of String)
        Friend molRedo As New List(Of String)

        Public ReadOnly Property CanUndo() As Boolean
            Get
                Return molUndo.Count > 0
            End Get
        End Property

        Public ReadOnly Property CanRedo() As Boolean
            Get
                Return molRedo.Count > 0
            End Get
        End Property

        Public Sub ClearAll()
            molUndo.Clear()
            molRedo.Clear()
        End Sub
    End Class

    Public Class DocumentEventArgs
        Inherits EventArgs
        Private moDocument As DefaultDocument

        Public Sub New(ByVal oDocument As DefaultDocument)
            moDocument = oDocument
        End Sub

        Public ReadOnly Property Document() As DefaultDocument
            Get
                Return moDocument
            End Get
        End Property
    End Class
End Namespace
