Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>
''' The brokerage engine's price and trend-line alerts. Keeping, watching, editing and showing the alerts is a job of its own that
''' is not written yet (those members throw NotImplementedException).
''' </summary>
Public Class CAlertManager
    Implements IAlertManager

    Private moDataManager As IDataManager
    Private moAnalyzeManager As IAnalyzeManager
    Private moOTUtility As IOTUtility
    Private msBrokerageDBPath As String

    Public Sub New(ByVal oDataManager As IDataManager, ByVal oAnalyzeManager As IAnalyzeManager, ByVal oOTUtility As IOTUtility, ByVal sBrokerageDBPath As String)
        moDataManager = oDataManager
        moAnalyzeManager = oAnalyzeManager
        moOTUtility = oOTUtility
        msBrokerageDBPath = sBrokerageDBPath
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moDataManager = Nothing
        moAnalyzeManager = Nothing
        moOTUtility = Nothing
    End Sub

    Public Function AddRegularAlert(ByVal oSymbol As INSSymbol, ByVal fPrice As Single, ByRef nAlertID As Integer) As Boolean Implements IAlertManager.AddRegularAlert
        Throw New NotImplementedException()
    End Function

    Public Sub AddTrendlineAlert(ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dCreateDate As Date, ByVal dX1 As Date, ByVal fY1 As Single, ByVal dX2 As Date, ByVal fY2 As Single, ByRef nAlertID As Integer, ByRef nRTField As IAlertManager.enuAlertType) Implements IAlertManager.AddTrendlineAlert
        Throw New NotImplementedException()
    End Sub

    Public Function AddTrendlineAlertEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dCreationDate As Date, ByVal dX1 As Date, ByVal fY1 As Single, ByVal dX2 As Date, ByVal fY2 As Single, ByVal nNumBands As Short, ByRef nAlertBand As Short, ByRef bPriceAbove As Boolean) As Integer Implements IAlertManager.AddTrendlineAlertEx
        Throw New NotImplementedException()
    End Function

    Public Sub EditAlert(ByVal nAlertID As Integer, ByRef nRTField As IAlertManager.enuAlertType, ByVal oSymbol As INSSymbol) Implements IAlertManager.EditAlert
        Throw New NotImplementedException()
    End Sub

    Public Sub EditTrendlineAlert(ByVal nAlertID As Integer, ByVal dX1 As Date, ByVal fY1 As Single, ByVal dX2 As Date, ByVal fY2 As Single, ByVal nNumBands As Short, ByRef nAlertBand As Short, ByVal bAutoPriceCalc As Boolean, ByRef bPriceAbove As Boolean) Implements IAlertManager.EditTrendlineAlert
        Throw New NotImplementedException()
    End Sub

    Public Sub UpdateAlert(ByVal nAlertID As Integer, ByVal dX1 As Date, ByVal fY1 As Single, ByVal dX2 As Date, ByVal fY2 As Single) Implements IAlertManager.UpdateAlert
        Throw New NotImplementedException()
    End Sub

    Public Sub RemoveAlert(ByVal nAlertID As Integer, ByVal bRemoveChart As Boolean) Implements IAlertManager.RemoveAlert
        Throw New NotImplementedException()
    End Sub

    Public Sub ViewAlerts() Implements IAlertManager.ViewAlerts
        Throw New NotImplementedException()
    End Sub

    Public Sub ImportAlerts(ByVal sPortfolioDBPath As String, ByVal sOTDBPath As String) Implements IAlertManager.ImportAlerts
        Throw New NotImplementedException()
    End Sub

End Class
