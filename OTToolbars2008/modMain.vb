' Holds the library's shared layout constants, enums and global objects, plus two small helpers.
' The size constants build on each other, so changing TB_BORDER, TB_SIZE_X or TB_SIZE_Y also moves
' the derived border, tool pad and overlap sizes. Every global is Nothing until assigned, except
' goFLToolBar, which is created when the module initializes. Option Strict Off lets Single-valued
' expressions feed Integer constants.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Imports AlbeTix
Imports OTUtility2008
Imports OTVotingEngine2008.VEFunctions2008

Public Module modMain

    Friend Const PROJECT_NAME As String = "Toolbar Library"
    Friend Const PROJECT_ASSEMBLY_KEY As String = "X:\VB60\Dlls\Toolbars.snk"

    '------------------------------------------------------------------------------ 
    'TOOLBAR CONSTANTS
    Friend Const TB_MODEBAR_SIZE_X As Single = 40 * (4 / 3)
	Friend Const TB_SIZE_X As Integer = 25
    Friend Const TB_SIZE_Y As Integer = 24
    Friend Const TB_SPACE As Integer = 1
    Friend Const TB_BORDER As Integer = 3
    Private Const TB_BORDER_SIDE As Integer = 5
    ''' <summary>
    ''' Derived from TB_BORDER: 3 × 4 = 12, compared with 5 for the classic side border.
    ''' </summary>
    Private Const TB_BORDER_SIDE_FLAT As Integer = (TB_BORDER * 4)
    Friend Const TB_OFFSET As Single = (5 * (4 / 3))
    Friend Const CAPTION_HEIGHT As Single = (10 * (4 / 3))
    ''' <summary>
    ''' 11.25 × 4/3 = 15, which is a whole number, so storing it in an Integer constant loses
    ''' nothing.
    ''' </summary>
    Friend Const TITLEHEIGHT As Integer = (11.25! * (4 / 3))

    Friend Const TB_ICON_OVERLAP_SIZE_X As Single = TB_SIZE_X
    Friend Const TB_ICON_OVERLAP_SIZE_Y As Single = TB_SIZE_Y

    Friend Const TOOLPADBORDER As Single = TB_BORDER
    ''' <summary>
    ''' The tool pad size adds the border on both sides: 28 + 3×2 = 34 wide and 27 + 3×2 = 33 high.
    ''' </summary>
    Friend Const TOOLPADSIZEX As Single = (28) + (TOOLPADBORDER * 2)
    Friend Const TOOLPADSIZEY As Single = (27) + (TOOLPADBORDER * 2)
    Friend Const TOOLSIZEX As Single = 12
    Friend Const TOOLSIZEY As Single = 12 - 0.5

    '------------------------------------------------------------------------------ 
    'PUBLIC ENUMS 
    <Guid("8194AA11-4340-481e-A2A8-9079E4E8F9F7")> _
Public Enum enuTB_Align
		TB_FLOATING
		TB_ALIGN_TOP
		TB_ALIGN_BOTTOM
		TB_ALIGN_LEFT
		TB_ALIGN_RIGHT
	End Enum

	Friend Enum enuTB_Orientation
		''' <summary>
		''' Values start at 3, giving TB_VERT = 4, TB_FLOAT = 5 and TB_REDRAW = 6, so they don't
		''' overlap enuTB_Align's 0 to 4.
		''' </summary>
		TB_HORIZ = 3
		TB_VERT
		TB_FLOAT
		TB_REDRAW
	End Enum

	Friend Enum enuTB_Type
		TB_TOOLBAR = 1
		TB_FORM = 2
	End Enum

    <Guid("88DAFCE0-F8CD-4596-94FA-A17AE56BC052")> _
    Public Enum enuTB_Size
        TB_ICON_TEXT
        TB_ICON_ONLY
    End Enum


#Region "OTToolbarInfo"
    '------------------------------------------------------------------------------ 
    Friend gaoPicToolPad() As INSToolPad
	
	'-------------------------------------------------- 
	'PUBLIC VARIABLES 
    Friend goFLToolBar As CToolBar = New CToolBar(False)


    Public goOTCallBack As INSToolbarsInfo
	Public goToolbarExecute As INSToolbarExecute
	Public goToolBars As CToolBars


#End Region

    '--------------------------------------------------
    'GLOBAL VARIABLES 
    Friend goIni As CIni
    Friend gfrmToolbars As frmToolBars
    Friend gfrmTBRemote As frmTBRemote
    Friend goPersist As CPersistToolBar
    Friend goSecurity As CSecurity

    ''' <summary>
    ''' Classic style returns 5. Flat and any other value return 12, so an unrecognised style falls
    ''' back to the flat border.
    ''' </summary>
    Friend Function Get_TB_BORDER_SIDE(ByVal nStyle As enuToolbarStyle) As Integer
        Select Case nStyle
            Case enuToolbarStyle.enuClassic
                Get_TB_BORDER_SIDE = TB_BORDER_SIDE
            Case enuToolbarStyle.enuFlat
                Get_TB_BORDER_SIDE = TB_BORDER_SIDE_FLAT
            Case Else
                Get_TB_BORDER_SIDE = TB_BORDER_SIDE_FLAT
        End Select

    End Function

    ''' <summary>
    ''' When the two values are equal, f2 is returned, which is the same value.
    ''' </summary>
    Friend Function MaxVal(ByVal f1 As Single, ByVal f2 As Single) As Single
        '---------------------------------------------------------------------------------
        'Returns The Maximum Of F1 Or F2
        '---------------------------------------------------------------------------------

        If f1 > f2 Then MaxVal = f1 Else MaxVal = f2

    End Function

    Public Enum enuToolbarStyle
        enuClassic
        enuFlat
    End Enum
End Module
