''' <summary>The keys held with a mouse click, as the chart passes them to ClickVote (Shift 1, Ctrl 2).</summary>
Public Enum enuShiftHeldDown
    shNoShift = 0
    shShift = 1
    shCTRLShift = 3
End Enum
