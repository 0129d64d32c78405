Option Strict Off
Option Explicit On

''' <summary>
''' How an alert window shows itself.
''' </summary>
Public Enum _enuAlertType
    cnAlertBackground = 0
End Enum

''' <summary>
''' The area of a chart pane a colour rule paints.
''' </summary>
Public Enum enuArea
    enuAreaNone = 0
End Enum

''' <summary>
''' Error numbers the strategy finder raises (Err.Raise) while it tests its error handling.
''' </summary>
Public Enum enuError
    err_Resume_Queue_Processing = vbObjectError + 1
End Enum
Public Enum enuErrorNoInternals
    ERR_TEST_ERROR_HANDLING_NOT_SOLVED = vbObjectError + 2
End Enum

''' <summary>
''' The program's base library object (its COM class identity is CBaseLibClassId).
''' </summary>
<System.Runtime.InteropServices.Guid(CBaseLibClassId)> Public Class CBaseLib
End Class

''' <summary>
''' One bar's prices.
''' </summary>
Public Structure TypeQuoteInfo
    Dim fOpen As Single
    Dim fHigh As Single
    Dim fLow As Single
    Dim fClose As Single
    Dim fVolume As Single
    Dim fOpenInt As Single
End Structure

''' <summary>
''' One bar with its date, as an analysis stores its last bar beside its results so it can tell
''' later whether the data moved on: ToBinary and FromBinary use the same layout.
''' </summary>
Public Structure TypeBarInfo
    Dim dDate As Date
    Dim tQuote As TypeQuoteInfo

    Public Sub ToBinary(ByVal oBin As System.IO.BinaryWriter)
        oBin.Write(dDate.ToOADate)
        oBin.Write(tQuote.fOpen)
        oBin.Write(tQuote.fHigh)
        oBin.Write(tQuote.fLow)
        oBin.Write(tQuote.fClose)
        oBin.Write(tQuote.fVolume)
        oBin.Write(tQuote.fOpenInt)
    End Sub

    Public Sub FromBinary(ByVal oBin As System.IO.BinaryReader)
        dDate = Date.FromOADate(oBin.ReadDouble)
        tQuote.fOpen = oBin.ReadSingle
        tQuote.fHigh = oBin.ReadSingle
        tQuote.fLow = oBin.ReadSingle
        tQuote.fClose = oBin.ReadSingle
        tQuote.fVolume = oBin.ReadSingle
        tQuote.fOpenInt = oBin.ReadSingle
    End Sub

    ''' <summary>
    ''' Orders by date; with bCompareQuote, bars of the same date are then ordered by open, high,
    ''' low, close, volume and open interest. 0 means the same bar.
    ''' </summary>
    Public Function CompareTo(ByVal tOther As TypeBarInfo, ByVal bCompareQuote As Boolean) As Integer
        Dim nResult As Integer = dDate.CompareTo(tOther.dDate)
        If nResult <> 0 OrElse Not bCompareQuote Then Return nResult
        For Each anPair As Single() In New Single()() { _
            New Single() {tQuote.fOpen, tOther.tQuote.fOpen}, New Single() {tQuote.fHigh, tOther.tQuote.fHigh}, _
            New Single() {tQuote.fLow, tOther.tQuote.fLow}, New Single() {tQuote.fClose, tOther.tQuote.fClose}, _
            New Single() {tQuote.fVolume, tOther.tQuote.fVolume}, New Single() {tQuote.fOpenInt, tOther.tQuote.fOpenInt}}
            nResult = anPair(0).CompareTo(anPair(1))
            If nResult <> 0 Then Return nResult
        Next
        Return 0
    End Function
End Structure

''' <summary>
''' The user scales of a chart picture (IOTPicture.UserScales, WithinArea, YUserToDev): the chevron
''' strip beside the price scale, whose user Y is the price (CChart's enuChartAreaChevron). Used by
''' OTTradePlanEngine2008 CTradePlanPlotManager, which draws a trade plan's chevrons there.
''' </summary>
Public Enum enuUserScales
    UserScaleAgY = enuPCDChartZone.enuChartZoneChevron
End Enum

''' <summary>
''' The nFlags of IOTPicture.Line: a line, a filled box, a filled box with a border line.
''' Used by OTTradePlanEngine2008 CTradePlanPlotManager.
''' </summary>
Public Enum enuDrawingTools
    NoFill = 0
    FilledBox = 1
    FilledBoxWithLine = 2
End Enum
