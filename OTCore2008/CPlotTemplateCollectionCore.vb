' Keeps plot templates in a keyed collection built on CNSCollection. Each template gets a string
' key derived from its plot type. GenerateKey asks GetKey for a fixed key and falls back to a
' numbered key from the shared counter mnPlotIDCounter only when there is none. Every Add overload
' reaches the base Add, either directly or through Add(CPlotTemplate). Dispose and Clear both
' dispose each template's plottable, empty the collection and reset the counter, so numbering
' restarts afterwards.
Imports OTUtility2008
Imports AlbeTix
Imports OTProcess2008
Imports OTEditor2008
Imports OTPatternEngine2008
Imports OTVotingEngine2008
Imports OTGraphs2008
Imports OTToolbars2008
Imports OTVBA2008
Imports System.Runtime.InteropServices

<Guid("9A88451F-2E5D-4E5B-BDE1-5FC4F75DDCF4")> _
Public Class CPlotTemplateCollectionCore
    Inherits CNSCollection
    Implements IDisposable

    ''' <summary>
    ''' Last number handed out for counter keys. It starts at 0, rises only for plot types without a
    ''' fixed key, and returns to 0 in Dispose.
    ''' </summary>
    Private mnPlotIDCounter As Integer

    ''' <summary>
    ''' Returns the fixed key from GetKey when there is one. Otherwise it increments the counter and
    ''' formats it to seven digits, then adds an underscore and the plottable's name. Example: with
    ''' the counter at 4 and a plottable named SMA, the counter becomes 5 and the key is
    ''' 0000005_SMA; with no plottable the key is 0000005_.
    ''' </summary>
    Private Function GenerateKey(ByVal nPlotType As enuPlotType, ByVal oPlottable As INSPlottable) As String

        Dim sKey As String = GetKey(nPlotType)

        If sKey Is Nothing Then

            mnPlotIDCounter += 1

            sKey = mnPlotIDCounter.ToString("0000000") & "_" & If(oPlottable Is Nothing, String.Empty, oPlottable.Name)
        End If

        Return sKey
    End Function

    ''' <summary>
    ''' Fixed keys start with an underscore, while counter keys start with digits, so the two kinds
    ''' cannot coincide. Nothing tells GenerateKey to number the key instead, and Nothing is also
    ''' what comes back after a caught exception has been logged.
    ''' </summary>
    Public Function GetKey(ByVal nPlotType As enuPlotType) As String

        Dim sErr As String = String.Empty

        Try

            Select Case nPlotType
                Case enuPlotType.DrawStops
                    Return "_DrawStops"

                Case enuPlotType.DrawPatterns
                    Return "_DrawPatterns"

                Case enuPlotType.DrawTradePlan
                    Return "_DrawTradePlan"
                Case Else
                    Return Nothing
            End Select

        Catch exc As Exception When modOTError.FilterNativeException(IntPtr.Zero, sErr) = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try

    End Function

    ''' <summary>
    ''' The key comes from the template's own Type and Plottable. The three drawing types always map
    ''' to one fixed key, so a second template of such a type reuses that key, and the base Add
    ''' decides what follows. Exceptions the filter rejects are not caught and reach the caller.
    ''' </summary>
    Public Overloads Sub Add(ByVal oPlotTemplate As CPlotTemplate)
        Dim sErr As String = String.Empty

        Try

            'dan szablonu PlotTemplate jest unikalny
            'można mieć wiele templejtów dla danej typu Drawstops

            'trzymamy unikalne klucze dla całej kolekcji,
            'klucze można potem użyć jako pozycje do obiektów w innych kolekcjach

            MyBase.Add(GenerateKey(oPlotTemplate.Type, oPlotTemplate.Plottable), oPlotTemplate)

            Exit Sub

        Catch exc As Exception When modOTError.FilterNativeException(IntPtr.Zero, sErr) = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Sub

    Public Overloads Sub Add(ByVal nPlotType As enuPlotType)

        Dim sErr As String = String.Empty

        Try

            'dan szablonu PlotTemplate jest unikalny
            'można mieć wiele templejtów dla danej typu Drawstops

            'trzymamy unikalne klucze dla całej kolekcji,
            'klucze można potem użyć jako pozycje do obiektów w innych kolekcjach

            Dim oPlotTemplate As New CPlotTemplate(nPlotType)

            ' No plottable is passed here. DrawStops, DrawPatterns and DrawTradePlan get fixed
            ' keys; any other type gets a counter key with no name after the underscore.
            MyBase.Add(GenerateKey(nPlotType, Nothing), oPlotTemplate)

            Exit Sub

        Catch exc As Exception When modOTError.FilterNativeException(IntPtr.Zero, sErr) = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to Add(CPlotTemplate), so keying and its logging happen there. This outer handler
    ''' sees only constructor failures or exceptions the inner handler lets through.
    ''' </summary>
    Public Overloads Sub Add(ByVal nPlotArea As enuPCDChartZone, ByVal nType As enuPlotType, ByVal oPlottable As INSPlottable, ByVal sProgId As String)

        Dim sErr As String = String.Empty

        Try

            Add(New CPlotTemplate(nPlotArea, nType, oPlottable, sProgId))

            Exit Sub

        Catch exc As Exception When modOTError.FilterNativeException(IntPtr.Zero, sErr) = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try

    End Sub

    ''' <summary>
    ''' Same as the four-argument overload, except that a sub program id is also passed to the
    ''' template constructor.
    ''' </summary>
    Public Overloads Sub Add(ByVal nPlotArea As enuPCDChartZone, ByVal nType As enuPlotType, ByVal oPlottable As INSPlottable, ByVal sProgId As String, ByVal nSubProgId As Integer)

        Dim sErr As String = String.Empty

        Try

            Add(New CPlotTemplate(nPlotArea, nType, oPlottable, sProgId, nSubProgId))

            Exit Sub

        Catch exc As Exception When modOTError.FilterNativeException(IntPtr.Zero, sErr) = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try

    End Sub

    ''' <summary>
    ''' Templates without a plottable are skipped. Resetting the counter makes the next counter key
    ''' 0000001 again.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose

        Dim sErr As String = String.Empty

        Try

            Dim oPlotTemplate As CPlotTemplate

            For Each oPlotTemplate In Me.Values

                If oPlotTemplate.Plottable IsNot Nothing Then
                    oPlotTemplate.Plottable.Dispose()
                End If

            Next

            ' Calls MyBase.Clear because Clear is overridden to call Dispose, and going through
            ' the override here would recurse without end.
            MyBase.Clear()

            mnPlotIDCounter = 0

            Exit Sub

        Catch exc As Exception When modOTError.FilterNativeException(IntPtr.Zero, sErr) = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Sub

    ''' <summary>
    ''' Routed through Dispose so plottables are released and numbering is reset, not just the
    ''' entries removed.
    ''' </summary>
    Public Overrides Sub Clear()

        Dim sErr As String = String.Empty

        Try

            Dispose()

            Exit Sub

        Catch exc As Exception When modOTError.FilterNativeException(IntPtr.Zero, sErr) = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try

    End Sub
    ''' <summary>
    ''' Typed access by position; a caught exception is logged and Nothing is returned.
    ''' </summary>
    Default Public Shadows ReadOnly Property Item(ByVal nInteger As Integer) As CPlotTemplate

        Get
            Dim sErr As String = String.Empty

            Try

                Return MyBase.Item(nInteger)

            Catch exc As Exception When modOTError.FilterNativeException(IntPtr.Zero, sErr) = True
                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Typed access by key, such as _DrawStops or a counter key like 0000003_SMA; a caught
    ''' exception is logged and Nothing is returned.
    ''' </summary>
    Default Public Shadows ReadOnly Property Item(ByVal sKey As String) As CPlotTemplate

        Get
            Dim sErr As String = String.Empty

            Try

                Return MyBase.Item(sKey)

            Catch exc As Exception When modOTError.FilterNativeException(IntPtr.Zero, sErr) = True
                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
            End Try
        End Get
    End Property
    Public Shadows ReadOnly Property Count() As Integer

        Get
            Dim sErr As String = String.Empty

            Try

                Return MyBase.Count

            Catch exc As Exception When modOTError.FilterNativeException(IntPtr.Zero, sErr) = True
                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
            End Try
        End Get
    End Property
End Class
