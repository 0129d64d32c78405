' Keeps an ordered, COM-visible list of CCriteriaRule objects in the inner List that
' CollectionBase provides. The AddRule_ factories each build a rule of one kind, append it at the
' end and return that same instance so the caller can keep setting it up. Every member except the
' Item setter runs its List call inside a Try whose filter calls FilterNativeException to fill
' sNativeInfo. When that filter returns True, the exception is passed to LogError and not
' rethrown, so the member returns its type's default value: Nothing, 0 or False.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports AlbeTix.modOTError

''' <summary>
''' ComClass uses the three constants below as the COM class, interface and events identifiers, so
''' changing any of them changes the identity that COM clients bind to.
''' </summary>
<ComClass(CCriteriaRuleCollection.ClassId, CCriteriaRuleCollection.InterfaceId, CCriteriaRuleCollection.EventsId)> _
Public Class CCriteriaRuleCollection
    Inherits System.Collections.CollectionBase
#Region "COM GUIDs"
    Public Const ClassId As String = "F8F04DE9-15DA-477C-9E80-52AB5EBFA09C"
    Public Const InterfaceId As String = "0433DD69-63D5-4860-8063-85488F940152"
    Public Const EventsId As String = "0B66B39D-02C8-4333-A6B8-50F81E135ACC"
#End Region
    ''' <summary>
    ''' Indexes start at zero, as in CollectionBase. With Option Strict Off, the Object from List is
    ''' converted to CCriteriaRule implicitly.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As CCriteriaRule
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' An out-of-range index throws here; if the filter accepts that exception, the
                ' getter returns Nothing instead.
                Item = List(index)
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As CCriteriaRule)
            ' The setter has no handler, so a bad index or a rejected value reaches the caller
            ' without being logged.
            List(index) = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the same instance it was given. Duplicates are accepted, but CollectionBase's
    ''' default validation rejects Nothing, and that exception goes through the filter.
    ''' </summary>
    Public Overloads Function Add(ByVal value As CCriteriaRule) As CCriteriaRule
        Dim sNativeInfo As String = String.Empty
        Try
            List.Add(value)
            Add = value
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' Creates a placeholder rule with the text "[New Criteria]", the enuBlank type and a
    ''' SymbolCount of 0.
    ''' </summary>
    Public Function AddRule_Blank() As CCriteriaRule
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oNewCriteria As CCriteriaRule

            oNewCriteria = New CCriteriaRule("[New Criteria]")
            oNewCriteria.CriteriaRuleType = enuCriteriaRuleType.enuBlank
            oNewCriteria.SymbolCount = 0
            List.Add(oNewCriteria)
            AddRule_Blank = oNewCriteria
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' Passes sRuleText to the constructor unchanged; it differs from AddRule_TechnicalFormula only
    ''' in the CriteriaRuleType it sets.
    ''' </summary>
    Public Function AddRule_FundamentalFormula(ByVal sRuleText As String) As CCriteriaRule
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oNewCriteria As CCriteriaRule

            oNewCriteria = New CCriteriaRule(sRuleText)
            oNewCriteria.CriteriaRuleType = enuCriteriaRuleType.enuFundamentalFormula
            List.Add(oNewCriteria)
            AddRule_FundamentalFormula = oNewCriteria
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    Public Function AddRule_TechnicalFormula(ByVal sRuleText As String) As CCriteriaRule
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oNewCriteria As CCriteriaRule

            oNewCriteria = New CCriteriaRule(sRuleText)
            oNewCriteria.CriteriaRuleType = enuCriteriaRuleType.enuTechnicalFormula
            List.Add(oNewCriteria)
            AddRule_TechnicalFormula = oNewCriteria
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' Uses the four-argument constructor with True as the flag; AddRule_LowerRange makes the same
    ''' call with False. For example, ("PE", "P/E", 20) becomes New CCriteriaRule("PE", "P/E", 20,
    ''' True).
    ''' </summary>
    Public Function AddRule_UpperRange(ByVal sFieldShortName As String, ByVal sFieldDisplayName As String, ByVal decUpperValue As Decimal) As CCriteriaRule
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oNewCriteria As CCriteriaRule

            oNewCriteria = New CCriteriaRule(sFieldShortName, sFieldDisplayName, decUpperValue, True)
            List.Add(oNewCriteria)
            AddRule_UpperRange = oNewCriteria
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    Public Function AddRule_LowerRange(ByVal sFieldShortName As String, ByVal sFieldDisplayName As String, ByVal decLowerValue As Decimal) As CCriteriaRule
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oNewCriteria As CCriteriaRule

            oNewCriteria = New CCriteriaRule(sFieldShortName, sFieldDisplayName, decLowerValue, False)
            List.Add(oNewCriteria)
            AddRule_LowerRange = oNewCriteria
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' The method takes the lower bound first, but the constructor receives the upper bound first,
    ''' so AddRule_Range(a, b, 5, 10) calls New CCriteriaRule(a, b, 10, 5). No CriteriaRuleType is
    ''' set here.
    ''' </summary>
    Public Function AddRule_Range(ByVal sFieldShortName As String, ByVal sFieldDisplayName As String, ByVal decLowerValue As Decimal, ByVal decUpperValue As Decimal) As CCriteriaRule
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oNewCriteria As CCriteriaRule

            oNewCriteria = New CCriteriaRule(sFieldShortName, sFieldDisplayName, decUpperValue, decLowerValue)
            List.Add(oNewCriteria)
            AddRule_Range = oNewCriteria
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' Returns -1 when the rule is not in the list; entries are matched with Equals.
    ''' </summary>
    Public Function IndexOf(ByVal oCriteriaRule As CCriteriaRule) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            IndexOf = List.IndexOf(oCriteriaRule)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' An index equal to Count appends at the end; a larger index throws, and that exception goes
    ''' through the filter.
    ''' </summary>
    Public Sub Insert(ByVal index As Integer, ByVal oCriteriaRule As CCriteriaRule)
        Dim sNativeInfo As String = String.Empty
        Try
            List.Insert(index, oCriteriaRule)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    ''' <summary>
    ''' The inner bare Catch takes every exception from List.Remove, so the outer filter never sees
    ''' one. CollectionBase throws when the rule is absent or is Nothing, and in those cases the
    ''' result is False.
    ''' </summary>
    Public Function Remove(ByVal oCriteriaRule As CCriteriaRule) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Try
                List.Remove(oCriteriaRule)
                Remove = True
                Exit Function
            Catch
                Remove = False
                Exit Function
            End Try
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' Matches with Equals, like IndexOf, and returns False when nothing matches.
    ''' </summary>
    Public Function Contains(ByVal oCriteriaRule As CCriteriaRule) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Contains = List.Contains(oCriteriaRule)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
End Class
