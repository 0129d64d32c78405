Imports AlbeTix

''' <summary>
''' A symbol as the OmniScan lists and groups pass it around.
''' </summary>
<ComClass(CNSSymbolClassId, CNSSymbolInterfaceId, CNSSymbolEventID)> Public Class CNSSymbol

    ''' <summary>
    ''' Holds the symbol text that AddSymbol compares, ignoring case, to keep a group's members
    ''' unique.
    ''' </summary>
    Private msSymbol As String = ""
    Private msCountry As String = ""
    Private msExchange As String = ""
    Private mnSymbolType As enuSymbolType

    ''' <summary>
    ''' A public parameterless constructor lets COM clients create the object; they then fill it
    ''' through Initialize or the properties.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        msSymbol = sSymbol
        msCountry = sCountry
        msExchange = sExchange
        mnSymbolType = nSymbolType
    End Sub

    ''' <summary>
    ''' Sets the same four fields as the four-argument constructor, for an instance that was created
    ''' empty.
    ''' </summary>
    Public Sub Initialize(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        msSymbol = sSymbol
        msCountry = sCountry
        msExchange = sExchange
        mnSymbolType = nSymbolType
    End Sub

    Public Property Symbol() As String
        Get
            Return msSymbol
        End Get
        Set(ByVal Value As String)
            msSymbol = Value
        End Set
    End Property

    Public Property Country() As String
        Get
            Return msCountry
        End Get
        Set(ByVal Value As String)
            msCountry = Value
        End Set
    End Property

    Public Property Exchange() As String
        Get
            Return msExchange
        End Get
        Set(ByVal Value As String)
            msExchange = Value
        End Set
    End Property

    Public Property SymbolType() As enuSymbolType
        Get
            Return mnSymbolType
        End Get
        Set(ByVal Value As enuSymbolType)
            mnSymbolType = Value
        End Set
    End Property

End Class

''' <summary>
''' A custom group: a composite symbol (its ID) made of member symbols, shown under a name.
''' </summary>
Public Class CCustomGroup

    ''' <summary>
    ''' The group's key in CCustomGroupManager and its list ID, such as GROUP1; it is fixed once
    ''' constructed, while msName can change through Rename.
    ''' </summary>
    Private msSymbol As String = ""
    Private msName As String = ""
    ''' <summary>
    ''' Members keep insertion order; AddSymbol keeps their symbols unique regardless of case.
    ''' </summary>
    Private moSymbols As New List(Of CNSSymbol)

    Public Sub New(ByVal sSymbol As String, ByVal sName As String)
        msSymbol = sSymbol
        msName = sName
    End Sub

    Public ReadOnly Property Symbol() As String
        Get
            Return msSymbol
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return msName
        End Get
    End Property

    ''' <summary>
    ''' Same value as Name, since both read msName, so a Rename changes both.
    ''' </summary>
    Public ReadOnly Property DisplayName() As String
        Get
            Return msName
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list, not a copy: members added through it skip the duplicate check in
    ''' AddSymbol.
    ''' </summary>
    Public ReadOnly Property Symbols() As List(Of CNSSymbol)
        Get
            Return moSymbols
        End Get
    End Property

    ''' <summary>The group's members in aoSymbols; returns their number.</summary>
    Public Function GetSymbols(ByRef aoSymbols() As CNSSymbol) As Integer
        ' ToArray gives a new array, so resizing or reassigning it leaves the group unchanged,
        ' though its elements are the same CNSSymbol objects.
        aoSymbols = moSymbols.ToArray()
        Return aoSymbols.Length
    End Function

    Public Sub Rename(ByVal sNewName As String)
        msName = sNewName
    End Sub

    Public Sub AddSymbol(ByVal oSymbol As CNSSymbol)
        ' Only the symbol text is compared, ignoring case; country, exchange and type play no
        ' part, so adding "msft" after "MSFT" keeps the first member and drops the new one.
        For Each oMember As CNSSymbol In moSymbols
            If String.Compare(oMember.Symbol, oSymbol.Symbol, True) = 0 Then Exit Sub
        Next
        moSymbols.Add(oSymbol)
    End Sub

End Class

''' <summary>
''' The custom groups, keyed by their symbol (the list ID of their group list).
''' </summary>
<ComClass(CCustomGroupManagerClassId, CCustomGroupManagerInterfaceId, CCustomGroupManagerEventID)> Public Class CCustomGroupManager

    ''' <summary>
    ''' Keys compare ordinally ignoring case, so "group1" finds the group stored under GROUP1.
    ''' </summary>
    Private moGroups As New Dictionary(Of String, CCustomGroup)(StringComparer.OrdinalIgnoreCase)

    Public ReadOnly Property Groups() As Dictionary(Of String, CCustomGroup)
        Get
            Return moGroups
        End Get
    End Property

    Public Function GroupExists(ByVal sGroupID As String) As Boolean
        Return moGroups.ContainsKey(sGroupID)
    End Function

    Public Function GroupNameExists(ByVal sName As String) As Boolean
        ' Linear scan over every group; names compare ignoring case, so "my group" matches "My
        ' Group".
        For Each oGroup As CCustomGroup In moGroups.Values
            If String.Compare(oGroup.Name, sName, True) = 0 Then Return True
        Next
        Return False
    End Function

    Public Sub RemoveGroup(ByVal sGroupID As String)
        ' Dictionary.Remove returns False for a missing key, so removing an unknown ID does
        ' nothing.
        moGroups.Remove(sGroupID)
    End Sub

    ''' <summary>
    ''' Asks for the new group's name and members and adds it; Nothing when cancelled.
    ''' </summary>
    Public Function CreateGroup() As CCustomGroup
        Dim nNumber As Integer = 1
        Dim sName As String
        Dim sSymbol As String
        Dim oGroup As CCustomGroup

        sName = "My Group"
        ' Offers the first free default name: with "My Group" and "My Group (2)" taken, the loop
        ' stops at "My Group (3)".
        Do While GroupNameExists(sName)
            nNumber += 1
            sName = "My Group (" & nNumber & ")"
        Loop
        ' InputBox returns an empty string on Cancel, so Cancel and a blank or all-space entry
        ' both end in Nothing below.
        sName = InputBox("Name of the new custom group:", "Custom Group", sName).Trim
        If sName.Length = 0 Then Return Nothing
        ' The typed name is checked again because the user may replace the offered name with one
        ' already in use.
        If GroupNameExists(sName) Then
            NSMsgBox(String.Format("The Custom Group name '{0}' has already been used.", sName), MsgBoxStyle.Exclamation, "Custom Group")
            Return Nothing
        End If
        ' The group's symbol is its list ID: GROUP1, GROUP2, ...
        nNumber = 1
        ' Takes the lowest free number and fills gaps: with GROUP1 and GROUP3 present, the new
        ' symbol is GROUP2.
        Do While moGroups.ContainsKey("GROUP" & nNumber)
            nNumber += 1
        Loop
        sSymbol = "GROUP" & nNumber
        oGroup = New CCustomGroup(sSymbol, sName)
        moGroups.Add(sSymbol, oGroup)
        Return oGroup
    End Function

    ''' <summary>
    ''' A copy of the group under a new symbol and a free name.
    ''' </summary>
    Public Function DuplicateGroup(ByVal sGroupID As String) As CCustomGroup
        If Not moGroups.ContainsKey(sGroupID) Then Return Nothing
        Dim oSource As CCustomGroup = moGroups(sGroupID)
        Dim nCopy As Integer = 1
        Dim sSymbol As String
        ' A post-test loop, so the suffix starts at _1: copying GROUP2 gives GROUP2_1, or GROUP2_2
        ' if that is taken.
        Do
            sSymbol = oSource.Symbol & "_" & nCopy
            nCopy += 1
        Loop While moGroups.ContainsKey(sSymbol)
        Dim sName As String = oSource.Name & " (Copy)"
        nCopy = 2
        ' The name sequence is "X (Copy)", then "X (Copy 2)", "X (Copy 3)" and so on, until no
        ' group uses it.
        Do While GroupNameExists(sName)
            sName = oSource.Name & " (Copy " & nCopy & ")"
            nCopy += 1
        Loop
        Dim oCopy As New CCustomGroup(sSymbol, sName)
        For Each oMember As CNSSymbol In oSource.Symbols
            ' Each member is a new CNSSymbol with the same values, so later edits to the copy's
            ' members leave the source's members untouched.
            oCopy.AddSymbol(New CNSSymbol(oMember.Symbol, oMember.Country, oMember.Exchange, oMember.SymbolType))
        Next
        moGroups.Add(sSymbol, oCopy)
        Return oCopy
    End Function

End Class
