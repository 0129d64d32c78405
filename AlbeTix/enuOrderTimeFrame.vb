''' <summary>
''' Order duration choices numbered 1 to 5; no member is 0, so an unset field holds none of them.
''' </summary>
<System.Runtime.InteropServices.Guid("CAECFA05-A0DC-494D-AF0C-53F7CE3FBC84")>
Public Enum enuOrderTimeFrame
    enuOrderTimeFrameGoodForDay = 1
    enuOrderTimeFrameGoodTillCancelled
    enuOrderTimeFrameGoodForDayAfterHours
    enuOrderTimeFrameGoodTillCancelledAfterHours
    enuOrderTimeFrameImmediateOrCancel
End Enum
