Option Explicit On

''' <summary>
''' One pad along a side of the main window, where docked toolbars sit (OTCore2008 mdiMain.InitToolPads
''' makes one per enuTB_Align side, CToolPadMDI). CToolBars puts the toolbar forms into PadControl
''' and gives the pad its depth through SetPadSize (0 hides it).
''' </summary>
Public Interface INSToolPad
    ReadOnly Property PadControl() As System.Windows.Forms.Control
    Sub SetPadSize(ByVal nSize As Integer)
End Interface
