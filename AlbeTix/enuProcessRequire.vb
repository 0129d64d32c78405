<System.Runtime.InteropServices.Guid("40EE5B26-CC2D-43a3-BDD0-13323296D562")>
Public Enum enuProcessRequire
    None = 0
    NotInDataEvent = 1
    NotInAnalysisEvent = 2
    SameProfile = 4
    SameMode = 8
    ''' <summary>
    ''' ALL is &amp;HF, the four flags above combined. AllowDuringExiting and every later bit lie
    ''' outside it and must be added separately.
    ''' </summary>
    ALL = &HF
    AllowDuringExiting = &H10
    AllowOnlyOnce = &H20
    EmptyCallstack = &H40 ' the form will be loaded only if it the callstack is not empty --> to be used typical for decision forms that should be modal
    NoUserInteraction = &H80 ' the form will be loaded only if no form will be auto loaded. Forms with this option will be skipped if any other form with the same methodhandle is auto loaded.
    AlwaysRunThroughTheQueue = &H100 ' the formobject is set not active, so it will be loaded in the queuing mechanism (it can cause much delay in opening the form!)
    ' Further names that callers use (added for the callers; see albetix notes).
    AllButRTDataserver = 512
    AlwaysSuspended = 1024
    BUSINESS_LAYER = &H2000
    PERSISTENCE_LAYER = 2048
    PROCESS_APPMESSAGE = &H4000
    enuDataAndSignals = &H8000
    prBusy = &H10000
    prCommit = 4096
    prEnd = &H20000
End Enum
