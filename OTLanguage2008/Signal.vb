''' <summary>
''' The signals a system script writes, bar by bar (generated code: Signal.Type(Bar),
''' Signal.ExitLevel(Bar), Signal.ProfitLevel(Bar)), and the bars a stop script runs between
''' (Signal.EntryRecord to Signal.ExitRecord). Sized to the symbol when SymbolData is set.
''' </summary>
Public Module Signal

    Public [Type]() As Integer = New Integer() {}
    Public ExitLevel() As Single = New Single() {}
    Public ProfitLevel() As Single = New Single() {}
    Public EntryRecord As Integer
    Public ExitRecord As Integer

    ''' <summary>Empty signals for nNumRec bars; the stop range is the whole series.</summary>
    Public Sub Initialize(ByVal nNumRec As Integer)
        [Type] = New Integer(Math.Max(0, nNumRec) - 1) {}
        ExitLevel = New Single(Math.Max(0, nNumRec) - 1) {}
        ProfitLevel = New Single(Math.Max(0, nNumRec) - 1) {}
        EntryRecord = 0
        ExitRecord = Math.Max(0, nNumRec - 1)
    End Sub

End Module
