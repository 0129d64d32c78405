Imports System.Runtime.Remoting.Messaging
Imports Xunit
Imports AlbeTix
Imports OTIndi2008

''' <summary>Point-and-figure and relative strength of OTIndi2008 on hand-made bars.</summary>
Public Class CCalculationsTests

    ''' <summary>Bars with equal high, low and close; GetDPEx hands back oRef and keeps the symbol asked for.</summary>
    Private Shared Function Bars(Of T)(ByVal afClose() As Single, ByVal adDate() As Date, ByVal oRef As INSDP, ByVal asAsked As List(Of String)) As T
        ' Builds a transparent proxy of interface T that routes each call to a handler by member
        ' name, so property getters arrive as "get_" names. High, low and close all return the
        ' same array, so every bar has equal high, low and close. GetDPEx records its first
        ' argument in asAsked and returns oRef whatever symbol is asked for.
        Return CBarsProxy.Make(Of T)(Function(sName, aoArgs)
                                    Select Case sName
                                        Case "get_NumRec" : Return afClose.Length
                                        Case "get_ArrHigh", "get_ArrLow", "get_ArrClose" : Return afClose
                                        Case "get_Close" : Return afClose(CInt(aoArgs(0)))
                                        Case "get_Date" : Return adDate(CInt(aoArgs(0)))
                                        Case "GetDPEx" : asAsked.Add(CStr(aoArgs(0))) : Return oRef
                                    End Select
                                    ' Any other member yields Nothing, which CBarsProxy.Invoke
                                    ' turns into the default value when the member returns a value
                                    ' type.
                                    Return Nothing
                                End Function)
    End Function

    <Fact>
    Public Sub PointAndFigureColumnsAndBoxes()
        ' Close basis, 10 % boxes from 100 (110, 121 / 90.9), reversal of 2 boxes.
        Dim oCalc As New CCalc_PointAndFigure, atColumns() As CPNFColumn = Nothing, atBoxes() As CPNFBox = Nothing, nColumns As Integer, nBoxes As Integer
        oCalc.ParameterValue(0) = 1 : oCalc.ParameterValue(1) = 10 : oCalc.ParameterValue(2) = 2
        ' Only closes are supplied here; dates, the reference and the lookup list are all Nothing.
        oCalc.Calculate(Bars(Of IOTDP)({100, 111, 125, 120, 100, 95}, Nothing, Nothing, Nothing), 0)
        oCalc.PointAndFigureData(atColumns, nColumns, atBoxes, nBoxes, Nothing)

        ' Traced: 111 passes 110 (first box) and 125 passes 121 (second), so the first column
        ' rises. 120 is not two boxes under 121. 100 reaches two boxes down (110, 100) and opens a
        ' falling column. 95 stays above 90.9, so no further box is added.
        Assert.Equal(2, nColumns)
        Assert.Equal({enuDirection.Up, enuDirection.Down}, {CType(atColumns(0).nDirection, enuDirection), CType(atColumns(1).nDirection, enuDirection)})
        ' Row numbers fall as price rises (row 0 is 100, -1 is 110, -2 is 121). Column 0 spans
        ' rows -2 to -1 and owns entries 0 to 1 of atBoxes.
        Assert.Equal({-2, -1, 0, 1, 2}, {atColumns(0).anBox(0), atColumns(0).anBox(1), atColumns(0).nFirstBoxIndex, atColumns(0).nLastBoxIndex, atColumns(0).nNumBoxes})
        ' Column 1 spans rows -1 (110) to 0 (100) and owns entries 2 to 3 of atBoxes, continuing
        ' the numbering of column 0.
        Assert.Equal({-1, 0, 2, 3, 2}, {atColumns(1).anBox(0), atColumns(1).anBox(1), atColumns(1).nFirstBoxIndex, atColumns(1).nLastBoxIndex, atColumns(1).nNumBoxes})
        ' Row, column, index in column, record, next record: 120 is no reversal, 100 reverses with two boxes on one bar, 95 is less than a box.
        Dim anExpected(,) As Integer = {{-1, 0, 0, 1, 2}, {-2, 0, 1, 2, 3}, {-1, 1, 0, 4, 4}, {0, 1, 1, 4, 5}}
        ' The two boxes of the falling column both sit on record 4. The first of them keeps 4 as
        ' its next record; the others point one bar past their own.
        Assert.Equal(4, nBoxes)
        For i As Integer = 0 To 3
            Assert.Equal({anExpected(i, 0), anExpected(i, 1), anExpected(i, 2), anExpected(i, 3), anExpected(i, 4)}, {atBoxes(i).nBox, atBoxes(i).nColumn, atBoxes(i).nBoxColIndex, atBoxes(i).nPriceIndex, atBoxes(i).nPriceIndexNextBox})
        Next
        ' 110 = 100 × 1.1 and 121 = 110 × 1.1, and the falling column repeats 110 before reaching
        ' 100. SingleNear allows 0.01 for the float rounding.
        Assert.Equal({110.0F, 121.0F, 110.0F, 100.0F}, {atBoxes(0).fBoxPrice, atBoxes(1).fBoxPrice, atBoxes(2).fBoxPrice, atBoxes(3).fBoxPrice}, New SingleNear)
    End Sub

    <Fact>
    Public Sub RelativeStrengthLinesTheReferenceUpByDate()
        ' asAsked is shared by both proxies, but only oDP's GetDPEx can be reached, so it collects
        ' the symbols the calculation looks up.
        Dim d As New Date(2024, 1, 8), asAsked As New List(Of String)
        ' The reference has a bar before the symbol's first and none on the third day.
        Dim oRef As INSDP = Bars(Of INSDP)({50, 100, 100, 110, 110}, {d.AddDays(-3), d, d.AddDays(1), d.AddDays(3), d.AddDays(4)}, Nothing, asAsked)
        ' The symbol's GetDPEx hands back oRef, so the reference series reaches the calculation
        ' only through that call.
        Dim oDP As INSDP = Bars(Of INSDP)({10, 10, 11, 12, 12}, {d, d.AddDays(1), d.AddDays(2), d.AddDays(3), d.AddDays(4)}, oRef, asAsked)
        Dim oRS As New CRelativeStrength, afLong() As Single = Nothing, afShort() As Single = Nothing, bSeparate As Boolean
        oRS.ParameterValue(0) = 1
        Assert.True(oRS.GetEntryFilterData(oDP, New CIndicatorLib, afLong, afShort, bSeparate))
        ' The calculation made exactly one reference lookup, for "$SPX".
        Assert.Equal({"$SPX"}, asAsked.ToArray())
        ' The values match the symbol's one-bar percent change minus the reference's. On the third
        ' day it is 10 % against 0 %, with the reference's 100 carried over the missing day. On
        ' the fourth it is 9.09 % against 10 %, which gives -100/110. The reference's earlier bar
        ' at 50 changes nothing.
        Assert.Equal({0.0F, 0.0F, 10.0F, -100 / 110.0F, 0.0F}, afLong, New SingleNear)
    End Sub

    ''' <summary>Serves an interface's calls from a handler (method name, arguments).</summary>
    Private Class CBarsProxy
        Inherits System.Runtime.Remoting.Proxies.RealProxy
        ''' <summary>
        ''' Handler receiving the method name and argument array of each intercepted call.
        ''' </summary>
        Private ReadOnly mfnHandler As Func(Of String, Object(), Object)
        Private Sub New(ByVal oType As Type, ByVal fnHandler As Func(Of String, Object(), Object))
            MyBase.New(oType)
            mfnHandler = fnHandler
        End Sub
        Public Shared Function Make(Of T)(ByVal fnHandler As Func(Of String, Object(), Object)) As T
            ' The RealProxy is built for T and its transparent proxy cast to T, so callers see an
            ' ordinary object implementing the interface.
            Return DirectCast(New CBarsProxy(GetType(T), fnHandler).GetTransparentProxy(), T)
        End Function
        Public Overrides Function Invoke(ByVal oMessage As IMessage) As IMessage
            Dim oCall As IMethodCallMessage = DirectCast(oMessage, IMethodCallMessage)
            ' The declared return type is read from the call's MethodBase so the handler's result
            ' can be fitted to it.
            Dim oResult As Object = mfnHandler(oCall.MethodName, oCall.Args), oType As Type = DirectCast(oCall.MethodBase, Reflection.MethodInfo).ReturnType
            ' A Nothing returned for a value type such as Integer or Single becomes its default,
            ' for example 0. Void is excluded because it has no instance.
            If oResult Is Nothing AndAlso oType.IsValueType AndAlso oType IsNot GetType(Void) Then oResult = Activator.CreateInstance(oType)
            ' Returns the handler's result with the original arguments, so ByRef arguments come
            ' back unchanged.
            Return New ReturnMessage(oResult, oCall.Args, oCall.ArgCount, oCall.LogicalCallContext, oCall)
        End Function
    End Class

    ''' <summary>
    ''' Compares floats within 0.01. GetHashCode returns 0 so that near-equal values always share a
    ''' hash bucket.
    ''' </summary>
    Private Class SingleNear
        Implements IEqualityComparer(Of Single)
        Public Overloads Function Equals(ByVal x As Single, ByVal y As Single) As Boolean Implements IEqualityComparer(Of Single).Equals
            Return Math.Abs(x - y) < 0.01
        End Function
        Public Overloads Function GetHashCode(ByVal obj As Single) As Integer Implements IEqualityComparer(Of Single).GetHashCode
            Return 0
        End Function
    End Class
End Class
