Imports System.Runtime.InteropServices
Imports AlbeTix
Imports OTUtility2008
Imports OTWeb2008
Imports OTVendorUtils2008


''
''This class wraps the vendor symbol translation so that it can be called
'' from VBScript.
Public Class CVendorUtils

    Implements IDisposable

    ''' <summary>
    ''' This path is not referenced anywhere in this class.
    ''' </summary>
    Const VENDORSDATABASE As String = "\Dlls\Vendors.otd"
    ''' <summary>
    ''' This sentinel is added as an extra entry by GetForexSpotForwardRateCodes and turned back
    ''' into an empty string by GalvevanSymbol, so both places must keep using the same constant.
    ''' Matching is case-insensitive.
    ''' </summary>
    Const DEFAULT_FOREX_SPOT_CODE As String = "Default"
    ''' <summary>
    ''' This sentinel is added by GetForexContributors and blanked by GalvevanSymbol in the same way
    ''' as the spot code.
    ''' </summary>
    Const DEFAULT_FOREX_CONTRIBUTOR As String = "Default"


    Private moTranslation As OTVendorUtils
    ''' <summary>
    ''' Zero means no translation database is registered. Every translating method then passes
    ''' symbols through unchanged instead of calling moTranslation.
    ''' </summary>
    Private mnTranslation As Integer


    'PURPOSE: To terminate the class
    'PARAMETERS:
    '   <none>
    'RETURNS:
    '<none>
    '
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sErrDesc As String = String.Empty

        Try
            ' The database is unregistered only when a handle and a translator are both held. If
            ' this call throws, SuppressFinalize is skipped.
            If Not moTranslation Is Nothing And mnTranslation <> 0 Then moTranslation.UnregisterDatabase(mnTranslation)

            GC.SuppressFinalize(Me)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrDesc)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
        End Try
    End Sub

    'PURPOSE: To convert an TelviVel symbol to its equivalent which is needed
    '            for this data vendor
    'PARAMETERS:
    '   sOTSymbol - [in] - Symbol in TelviVel style symbology
    '   sCountry - [in] - Country code for the symbol
    '   sExchange - [in] - exchange on which this symbol is traded
    '   nSymbolType - Symbol type
    '   sBase - [in/out] - TelviVel symbol is returned in sBase
    'RETURNS:
    '   <function name> = Vendor Symbol

    '''<summary>
    ''' To convert an TelviVel symbol to its equivalent which is needed for this
    ''' data vendor
    '''</summary>
    '''
    '''<param name="sOTSymbol">
    '''[in] - Symbol in TelviVel format
    '''</param>
    '''<param name="sCountry">
    '''[in] - Country code for the symbol
    '''</param>
    '''<param name="sExchange">
    '''[in] - exchange on which this symbol is traded
    '''</param>
    '''<param name="nSymbolType">
    '''nSymbolType
    '''</param>
    '''<param name="sBase">
    '''[in/out] - TelviVel symbol is returned in sBase
    '''</param>
    Public Function VendorSymbol( _
        ByVal sOTSymbol As String, _
        ByVal sCountry As String, _
        ByVal sExchange As String, _
        ByVal nSymbolType As enuSymbolType, _
        ByVal sFutureTranslationID As String, _
        ByVal sIndexTranslationID As String, _
        ByRef sBase As String _
    ) As String
        Dim sErrDesc As String = String.Empty

        Try
            ' With no registered translation, the symbol comes back unchanged and sBase keeps
            ' whatever the caller passed in.
            If (mnTranslation <> 0) And (Not moTranslation Is Nothing) Then
                Select Case nSymbolType
                    ' Futures, forex, options and commodities use the future translation ID. Every
                    ' other symbol type uses the index translation ID.
                    Case enuSymbolType.Future, _
                         enuSymbolType.Forex, _
                         enuSymbolType.Option, _
                         enuSymbolType.Commodity
                    VendorSymbol = moTranslation.VendorSymbolEx(mnTranslation, sFutureTranslationID, sOTSymbol, sCountry, sExchange, nSymbolType, sBase)


                Case Else
                    VendorSymbol = moTranslation.VendorSymbolEx(mnTranslation, sIndexTranslationID, sOTSymbol, sCountry, sExchange, nSymbolType, sBase)

                End Select

            Else
                VendorSymbol = sOTSymbol
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrDesc)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
        End Try
    End Function

    'PURPOSE: To convert data vendor's symbol to TelviVel Symbol.
    '   This symbol will be in TelviVel future style symbology.
    'PARAMETERS:
    '   sVendorSymbol - [in] Symbol in future style symbology
    '   sCountry - [in] Country
    '   nSymbolType - Symbol type
    '   sDefaultContract - Default contract to use
    '   sDefaultContributor - Default contributor which is being used
    'RETURNS:
    '   <function name> TelviVel symbol
    Public Function GalvevanSymbol( _
        ByVal sFutureTranslationID As String, _
        ByVal sVendorSymbol As String, _
        ByVal sCountry As String, _
        ByVal nSymbolType As enuSymbolType, _
        ByVal sDefaultContract As String, _
        ByVal sDefaultContributor As String _
     ) As String
        Dim sErrDesc As String = String.Empty

        Try
            ' "Default", in any case, becomes an empty string, so the translator receives an empty
            ' contract for spot. A Nothing value passes through as Nothing.
            If Not sDefaultContract Is Nothing AndAlso StrComp(sDefaultContract, DEFAULT_FOREX_SPOT_CODE, vbTextCompare) = 0 Then
                sDefaultContract = ""
            End If

            If Not sDefaultContributor Is Nothing AndAlso StrComp(sDefaultContributor, DEFAULT_FOREX_CONTRIBUTOR, vbTextCompare) = 0 Then
                sDefaultContributor = ""
            End If

            ' Only Future and Forex are translated. The default contract and contributor matter
            ' only for Forex.
            If (mnTranslation <> 0) And (Not moTranslation Is Nothing) Then
                Select Case nSymbolType
                    Case enuSymbolType.Future
                        ' Country and exchange are passed as empty strings here, so sCountry has
                        ' no effect on futures.
                        GalvevanSymbol = moTranslation.GalvevanSymbol(mnTranslation, sFutureTranslationID, sVendorSymbol, "", "", nSymbolType)

                    Case enuSymbolType.Forex
                        GalvevanSymbol = moTranslation.GalvevanSymbol_Forex(mnTranslation, sFutureTranslationID, sVendorSymbol, sDefaultContributor, sDefaultContract)

                    Case Else
                        GalvevanSymbol = sVendorSymbol

                End Select

            Else
                GalvevanSymbol = sVendorSymbol
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrDesc)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
        End Try
    End Function


    'PURPOSE: To parse a forex GalvevanSymbol into FirstCurrency SecondCurrency, Contributor, Contract
    '
    'RETURNS: true or false
    Public Function ParseForexSymbol(ByVal sGalvevanSymbol As String, ByRef sFirstCurrency As String, ByRef sSecondCurrency As String, ByRef sContributor As String, ByRef sContract As String) As Boolean
        Dim sErrDesc As String = String.Empty

        Try
            ' This call has no handle check and no pass-through fallback, so moTranslation must
            ' already be set. A caught exception returns False.
            ParseForexSymbol = moTranslation.ParseForexSymbol(sGalvevanSymbol, sFirstCurrency, sSecondCurrency, sContributor, sContract)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrDesc)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
        End Try
    End Function

    'PURPOSE: To return a list of all available Forex Spot and Forward Rate codes
    '
    'RETURNS: Sorted list of forward codes.  The list code is the code ("ECU Mar05"), and the data
    '           is a description of the code ("ECU March 2005")
    Public Function GetForexSpotForwardRateCodes() As SortedList
        Dim sCodes() As String
        Dim sDesc() As String
        Dim nCountCodes As Integer
        Dim i As Integer
        Dim sl As SortedList
        Dim sErrDesc As String = String.Empty

        Try
            ' With no registered translation, an empty list comes back, without the Default entry.
            ' A caught exception returns Nothing rather than a list.
            sl = New SortedList

            If (mnTranslation <> 0) And (Not moTranslation Is Nothing) Then
                ' The translator fills both arrays. Each one must hold at least nCountCodes
                ' entries, and a count of zero adds only the Default entry.
                nCountCodes = moTranslation.GetForexSpotForwardRateCodes(mnTranslation, sCodes, sDesc)

                For i = 0 To nCountCodes - 1
                    ' SortedList.Add throws on a duplicate key, so repeated codes from the vendor
                    ' abort the whole list.
                    sl.Add(sCodes(i), sDesc(i))
                Next i

                ' The list is ordered by key, so "Default" sorts among the vendor codes rather
                ' than landing at the end. A vendor code spelled exactly "Default" would make this
                ' Add throw.
                sl.Add(DEFAULT_FOREX_SPOT_CODE, "(Spot Contract)")
            End If

            GetForexSpotForwardRateCodes = sl

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrDesc)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
        End Try
    End Function

    'PURPOSE: To return a list of all available Forex Contributors
    '
    'RETURNS: Sorted list of contributors.  The list code is the code ("BOA"), and the data
    '           is a description of the code ("Bank of America")
    Public Function GetForexContributors() As SortedList
        Dim sCodes() As String
        Dim sDesc() As String
        Dim nCountCodes As Integer
        Dim i As Integer
        Dim sl As SortedList
        Dim sErrDesc As String = String.Empty

        Try
            sl = New SortedList

            If (mnTranslation <> 0) And (Not moTranslation Is Nothing) Then
                nCountCodes = moTranslation.GetForexContributors(mnTranslation, sCodes, sDesc)

                For i = 0 To nCountCodes - 1
                    sl.Add(sCodes(i), sDesc(i))
                Next i

                ' The same ordering and duplicate-key rule as the spot code list applies here.
                sl.Add(DEFAULT_FOREX_CONTRIBUTOR, "(Composite)")
            End If

            GetForexContributors = sl

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrDesc)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
        End Try
    End Function

    ''' <summary>
    ''' This exposes the sentinel so callers can compare a selected code against it without
    ''' hard-coding the text.
    ''' </summary>
    Public Shared ReadOnly Property DefaultForexSpotCode() As String
        Get
            Dim sErrDesc As String = String.Empty

            Try
                DefaultForexSpotCode = DEFAULT_FOREX_SPOT_CODE

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrDesc)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
            End Try
        End Get
    End Property

    Public Shared ReadOnly Property DefaultForexContributor() As String
        Get
            Dim sErrDesc As String = String.Empty

            Try
                DefaultForexContributor = DEFAULT_FOREX_CONTRIBUTOR

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sErrDesc)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
            End Try
        End Get
    End Property

End Class
