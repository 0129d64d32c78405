' Stand-in for the OLE Automation library "stdole" (StdFont, IFont, Font, IPictureDisp).
' The real assembly is only a COM interop wrapper; this keeps the font fields in managed code
' so that New StdFont works without COM.
Option Strict On

Namespace stdole

    ''' <summary>The dispatch view of an OLE font: the fields the callers read and write.</summary>
    Public Interface Font
        Property Name() As String
        Property Size() As Decimal
        Property Bold() As Boolean
        Property Italic() As Boolean
        Property Underline() As Boolean
        Property Strikethrough() As Boolean
        Property Weight() As Short
        Property Charset() As Short
    End Interface

    ''' <summary>The OLE font interface; Clone hands back an independent copy.</summary>
    Public Interface IFont
        Property Name() As String
        Property Size() As Decimal
        Property Bold() As Boolean
        Property Italic() As Boolean
        Property Underline() As Boolean
        Property Strikethrough() As Boolean
        Property Weight() As Short
        Property Charset() As Short
        Sub Clone(ByRef ppFont As IFont)
        Function IsEqual(ByVal pFontOther As IFont) As Boolean
    End Interface

    ''' <summary>An OLE picture: handle, type and size in HIMETRIC units.</summary>
    Public Interface IPictureDisp
        ReadOnly Property Handle() As Integer
        ReadOnly Property hPal() As Integer
        ReadOnly Property Type() As Short
        ReadOnly Property Width() As Integer
        ReadOnly Property Height() As Integer
    End Interface

    ''' <summary>A standard OLE font kept in managed fields.</summary>
    Public Class StdFont
        Implements Font, IFont

        Private Const FW_NORMAL As Short = 400
        Private Const FW_BOLD As Short = 700

        Private msName As String = "MS Sans Serif"
        Private mcSize As Decimal = 8D
        Private mnWeight As Short = FW_NORMAL
        Private mbItalic As Boolean
        Private mbUnderline As Boolean
        Private mbStrikethrough As Boolean
        Private mnCharset As Short

        Public Property Name() As String Implements Font.Name, IFont.Name
            Get
                Return msName
            End Get
            Set(ByVal value As String)
                msName = value
            End Set
        End Property

        ' Points, held as currency (four decimals) like the OLE font.
        Public Property Size() As Decimal Implements Font.Size, IFont.Size
            Get
                Return mcSize
            End Get
            Set(ByVal value As Decimal)
                mcSize = Decimal.Round(value, 4)
            End Set
        End Property

        ' Bold and Weight are one value: bold is a weight of 700 or more.
        Public Property Bold() As Boolean Implements Font.Bold, IFont.Bold
            Get
                Return mnWeight >= FW_BOLD
            End Get
            Set(ByVal value As Boolean)
                mnWeight = If(value, FW_BOLD, FW_NORMAL)
            End Set
        End Property

        Public Property Weight() As Short Implements Font.Weight, IFont.Weight
            Get
                Return mnWeight
            End Get
            Set(ByVal value As Short)
                mnWeight = value
            End Set
        End Property

        Public Property Italic() As Boolean Implements Font.Italic, IFont.Italic
            Get
                Return mbItalic
            End Get
            Set(ByVal value As Boolean)
                mbItalic = value
            End Set
        End Property

        Public Property Underline() As Boolean Implements Font.Underline, IFont.Underline
            Get
                Return mbUnderline
            End Get
            Set(ByVal value As Boolean)
                mbUnderline = value
            End Set
        End Property

        Public Property Strikethrough() As Boolean Implements Font.Strikethrough, IFont.Strikethrough
            Get
                Return mbStrikethrough
            End Get
            Set(ByVal value As Boolean)
                mbStrikethrough = value
            End Set
        End Property

        Public Property Charset() As Short Implements Font.Charset, IFont.Charset
            Get
                Return mnCharset
            End Get
            Set(ByVal value As Short)
                mnCharset = value
            End Set
        End Property

        Public Sub Clone(ByRef ppFont As IFont) Implements IFont.Clone
            ppFont = DirectCast(MemberwiseClone(), IFont)
        End Sub

        Public Function IsEqual(ByVal pFontOther As IFont) As Boolean Implements IFont.IsEqual
            If pFontOther Is Nothing Then Return False
            Return String.Equals(msName, pFontOther.Name, StringComparison.OrdinalIgnoreCase) AndAlso mcSize = pFontOther.Size AndAlso
                mnWeight = pFontOther.Weight AndAlso mbItalic = pFontOther.Italic AndAlso mbUnderline = pFontOther.Underline AndAlso
                mbStrikethrough = pFontOther.Strikethrough AndAlso mnCharset = pFontOther.Charset
        End Function

    End Class

    ''' <summary>The creatable class of StdFont, as the interop assembly names it.</summary>
    Public Class StdFontClass
        Inherits StdFont
    End Class

End Namespace
