' Declares a list box that draws its own rows: rows are added by type or by text with optional
' font and color, and BeginUpdate and EndUpdate come as a pair.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
<Runtime.InteropServices.Guid("360B14AD-BEEC-4BCC-9D24-63D2BF70ABBA")> _
Public Interface IOTListBoxOwnerDrawn
    <Runtime.InteropServices.Guid("883292EE-591C-4106-8DAC-DDE9F0DE69ED")> _
    Enum enuOwnerDrawn
        enuText = 0
        enuLine = 1
        enuEmpty = 2
        enuEmptyHalf = 3
    ' Further names that callers use (added for the callers; see albetix notes).
    eHR = enuLine
    eHRTop = 5
    eNone = 6
    End Enum
    Sub Clear()
    Sub BeginUpdate()
    Sub EndUpdate()
    ''' <summary>
    ''' The Add overloads go from a bare row type, to one or two texts, to two texts with a style
    ''' and color, a style, size and color, or a ready Font and color.
    ''' </summary>
    Sub Add(ByVal nType As enuOwnerDrawn)
    Sub Add(ByVal sText As String)
    Sub Add(ByVal sText1 As String, ByVal sText2 As String)
    Sub Add(ByVal sText1 As String, ByVal sText2 As String, ByVal nFontStyle As System.Drawing.FontStyle, ByVal oColor As System.Drawing.Color)
    Sub Add(ByVal sText1 As String, ByVal sText2 As String, ByVal nFontStyle As System.Drawing.FontStyle, ByVal fFontSize As Single, ByVal oColor As System.Drawing.Color)
    Sub Add(ByVal sText1 As String, ByVal sText2 As String, ByVal oFont As System.Drawing.Font, ByVal oColor As System.Drawing.Color)
End Interface
