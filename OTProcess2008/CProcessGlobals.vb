' Exposes the process-wide shared objects held in the modMain modules to COM clients as properties
' of one class, so VB6 code can read and replace them through a single object. Each getter returns
' the module field. When the read throws and FilterNativeException accepts the exception, the
' error is logged through LogError and the getter returns its type's default (Nothing or False)
' instead of raising. Setters write straight into the module fields with no Try block, so any
' failure, including a failed CType, reaches the caller. COTData and Seasonality are read-only and
' stay Nothing until CProcessLib.Init has created them.
Option Strict On
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' ComClass exposes the public members of this class to COM through the generated class interface,
''' which is how VB6 callers see these properties.
''' </summary>
<ComClass(CProcessGlobals.ClassId, CProcessGlobals.InterfaceId)> _
Public Class CProcessGlobals
  'Supporting multiple interfaces used to be done
  'through the implements command in VB. However,
  'COM classes cannot support more than one interface
  'when dealing with VB6 and ComClass. So this is the
  'hack way to get around that.
  Public Const ClassId As String = "3974FD30-04A9-4c18-82CF-ED81CED91766"
  ''' <summary>
  ''' These are the class and interface GUIDs registered for COM. Compiled VB6 clients bind to these
  ''' values, so changing either one breaks existing callers until they are rebuilt against the new
  ''' registration.
  ''' </summary>
  Public Const InterfaceId As String = "5D0CF6D9-F781-431c-BAA6-1A1457D3E74B"

  ''' <summary>
  ''' The Obsolete attribute only raises compiler warnings for .NET callers. COM clients still reach
  ''' the property normally.
  ''' </summary>
  <ObsoleteAttribute("Please use goProfile directly.")>
  Public Property goProfile() As CProfile
    Get
      ' ProcedureName starts empty and is handed to the exception filter. Whatever it holds
      ' afterwards is appended to the logged text below the native-exception header.
      Dim ProcedureName As String = String.Empty
      Try
        goProfile = OTUtility2008.modMain.goProfile
      Catch e As Exception When FilterNativeException(IntPtr.Zero, _
                                                      ProcedureName)
        ' This handler runs only when FilterNativeException returns True; otherwise the exception
        ' passes up to the caller. Because the property value was never assigned, the getter then
        ' returns Nothing.
        LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                 "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcedureName, False)
      End Try
    End Get
    Set(ByVal goProfileLocal As CProfile)
      OTUtility2008.modMain.goProfile = goProfileLocal
      ' Setting the profile also replaces goWorld with the same object, so a world assigned
      ' earlier through goWorld is overwritten. This assignment compiles under Option Strict only
      ' because CProfile converts implicitly to IWorld.
      OTUtility2008.modMain.goWorld = goProfileLocal
    End Set
  End Property

  <ObsoleteAttribute("Please use goWorld directly.")>
  Public Property goWorld() As AlbeTix.IWorld
    Get
      Dim ProcedureName As String = String.Empty
      Try
        goWorld = OTUtility2008.modMain.goWorld
      Catch e As Exception When FilterNativeException(IntPtr.Zero, _
                                                      ProcedureName)
        LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                 "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcedureName, False)
      End Try
    End Get
    Set(ByVal goWorldLocal As AlbeTix.IWorld)
      ' Only goWorld changes here and goProfile keeps its previous value, so after this call the
      ' two fields can refer to different objects.
      OTUtility2008.modMain.goWorld = goWorldLocal
    End Set
  End Property

  <ObsoleteAttribute("Please use goProfileIni directly.")>
  Public Property goProfileIni() As INSINI
    Get
      Dim ProcedureName As String = String.Empty
      Try
        goProfileIni = OTUtility2008.modMain.goProfileIni
      Catch e As Exception When FilterNativeException(IntPtr.Zero, _
                                                      ProcedureName)
        LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                 "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcedureName, False)
      End Try
    End Get
    Set(ByVal goProfileIniLocal As INSINI)
      ' CType from the INSINI interface to the concrete CIni throws InvalidCastException when the
      ' passed object is some other INSINI implementation. Nothing passes through and clears the
      ' field.
      OTUtility2008.modMain.goProfileIni = CType(goProfileIniLocal, OTUtility2008.CIni)
    End Set
  End Property

  <ObsoleteAttribute("Please use goVote directly")>
  Public Property goVote() As INSStrategyBlock
    Get
      Dim ProcedureName As String = String.Empty
      Try
        ' The stored strategy manager is cast to INSStrategyBlock. If the stored object does not
        ' implement that interface, the cast throws into the filtered catch below and the getter
        ' returns Nothing.
        goVote = CType(OTUtility2008.modMain.goVote, INSStrategyBlock)
      Catch e As Exception When FilterNativeException(IntPtr.Zero, _
                                                      ProcedureName)
        LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                 "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcedureName, False)
      End Try
    End Get
    Set(ByVal goVoteLocal As INSStrategyBlock)
      ' This narrows the argument to IStrategyManager. An INSStrategyBlock that does not also
      ' implement that interface makes the setter throw to the caller, because the setter has no
      ' Try block.
      OTUtility2008.modMain.goVote = CType(goVoteLocal, OTUtility2008.IStrategyManager)
    End Set
  End Property

  <ObsoleteAttribute("Please use goTradePeriodMgr directly")>
  Public Property goTradePeriodMgr() As OTExchangeMgr2008.CTradePeriodMgr
    Get
      Dim ProcedureName As String = String.Empty
      Try
        ' The module field is cast to CTradePeriodMgr, so any other stored type makes the cast
        ' fail into the filtered catch.
        goTradePeriodMgr = _
        CType(OTUtility2008.modMain.goTradePeriodMgr, OTExchangeMgr2008.CTradePeriodMgr)
      Catch e As Exception When FilterNativeException(IntPtr.Zero, _
                                                      ProcedureName)
        LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                 "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcedureName, False)
      End Try
    End Get
    Set(ByVal goTradePeriodMgrLocal As OTExchangeMgr2008.CTradePeriodMgr)
      OTUtility2008.modMain.goTradePeriodMgr = goTradePeriodMgrLocal
    End Set
  End Property

  <ObsoleteAttribute("Please use goOmniScans directly.")>
  Public Property goOmniScans() As DordaZa.COmniScans
    Get
      Dim ProcedureName As String = String.Empty
      Try
        goOmniScans = modMain.goOmniScans
      Catch e As Exception When FilterNativeException(IntPtr.Zero, _
                                                      ProcedureName)
        LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                 "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcedureName, False)
      End Try
    End Get
    Set(ByVal goOmniScansLocal As DordaZa.COmniScans)
      modMain.goOmniScans = goOmniScansLocal
    End Set
  End Property

  <ObsoleteAttribute("Please use goOTProcessCallback directly.")>
  Public Property OTProcessCallback() As IOTProcessCallback
    Get
      Dim ProcedureName As String = String.Empty
      Try
        OTProcessCallback = OTUtility2008.modMain.goOTProcessCallback
      Catch e As Exception When FilterNativeException(IntPtr.Zero, _
                                                      ProcedureName)
        LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                 "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcedureName, False)
      End Try
    End Get
    Set(ByVal goOTProcessCallbackLocal As IOTProcessCallback)
      OTUtility2008.modMain.goOTProcessCallback = goOTProcessCallbackLocal
    End Set
  End Property

  <ObsoleteAttribute("Please use goDataSymbolObjectOTProcessCallback directly.")>
  Public Property goDataSymbolObject() As CSymbol
    Get
      Dim ProcedureName As String = String.Empty
      Try
        goDataSymbolObject = modMain.goDataSymbolObject
      Catch e As Exception When FilterNativeException(IntPtr.Zero, _
                                                      ProcedureName)
        LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                 "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcedureName, False)
      End Try
    End Get
    Set(ByVal goDataSymbolObjectLocal As CSymbol)
      ' The current symbol is disposed only when it exists and is a different instance from the
      ' new one. Example: holding A and setting B disposes A and then stores B. Setting B again
      ' disposes nothing. Setting Nothing disposes B and leaves the field empty. Callers must not
      ' keep using an object after it has been replaced here.
      If Not IsNothing(modMain.goDataSymbolObject) AndAlso _
         Not modMain.goDataSymbolObject Is goDataSymbolObjectLocal Then
        modMain.goDataSymbolObject.Dispose()
      End If
      modMain.goDataSymbolObject = goDataSymbolObjectLocal
    End Set
  End Property

  <ObsoleteAttribute("Please use goDataServer directly.")>
  Public Property goDataServer() As CDataServer
    Get
      Dim ProcedureName As String = String.Empty
      Try
        goDataServer = modMain.goDataServer
      Catch e As Exception When FilterNativeException(IntPtr.Zero, _
                                                      ProcedureName)
        LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                 "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcedureName, False)
      End Try
    End Get
    Set(ByVal goDataServerLocal As CDataServer)
      modMain.goDataServer = goDataServerLocal
    End Set
  End Property

  <ObsoleteAttribute("Please use goAnalyzeServer directly.")>
  Public Property goAnalyzeServer() As CAnalyzeServer
    Get
      Dim ProcedureName As String = String.Empty
      Try
        goAnalyzeServer = modMain.goAnalyzeServer
      Catch e As Exception When FilterNativeException(IntPtr.Zero, _
                                                      ProcedureName)
        LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                 "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcedureName, False)
      End Try
    End Get
    Set(ByVal goAnalyzeServerLocal As CAnalyzeServer)
      modMain.goAnalyzeServer = CType(goAnalyzeServerLocal, CAnalyzeServer)
    End Set
  End Property

  <ObsoleteAttribute("Please use goGraphicalObjects directly.")>
  Public Property goGraphicalObjects() As CGraphicalObjects
    Get
      Dim ProcedureName As String = String.Empty
      Try
        goGraphicalObjects = modMain.goGraphicalObjects
      Catch e As Exception When FilterNativeException(IntPtr.Zero, _
                                                      ProcedureName)
        LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                 "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcedureName, False)
      End Try
    End Get
    Set(ByVal goGraphicalObjectsLocal As CGraphicalObjects)
      modMain.goGraphicalObjects = goGraphicalObjectsLocal
    End Set
  End Property

  <ObsoleteAttribute("Please use goSymbolMgr directly.")>
  Public Property goSymbolMgr() As CSymbolMgr
    Get
      Dim ProcedureName As String = String.Empty
      Try
        goSymbolMgr = modMain.goSymbolMgr
      Catch e As Exception When FilterNativeException(IntPtr.Zero, _
                                                      ProcedureName)
        LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                 "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcedureName, False)
      End Try
    End Get
    Set(ByVal goGraphicalSymbolMgrLocal As CSymbolMgr)
      modMain.goSymbolMgr = goGraphicalSymbolMgrLocal
    End Set
  End Property

  <ObsoleteAttribute("Please use gbTraceData directly.")>
  Public Property TraceData() As Boolean
    Get
      Dim ProcedureName As String = String.Empty
      Try
        ' If the read is caught, TraceData returns False, the Boolean default.
        TraceData = OTUtility2008.modMain.gbTraceData
      Catch e As Exception When FilterNativeException(IntPtr.Zero, _
                                                      ProcedureName)
        LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                 "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcedureName, False)
      End Try
    End Get
    Set(ByVal bTraceData As Boolean)
      OTUtility2008.modMain.gbTraceData = bTraceData
    End Set
  End Property

  ''' <summary>
  ''' This property is read-only. The object is created by CProcessLib.Init and released and cleared
  ''' by CProcessLib.Dispose, so it returns Nothing before Init or after Dispose.
  ''' </summary>
  <ObsoleteAttribute("Please use goCOTData directly.")>
  Public ReadOnly Property COTData() As CCOTData
    Get
      Dim ProcedureName As String = String.Empty
      Try
        COTData = modMain.goCOTData
      Catch e As Exception When FilterNativeException(IntPtr.Zero, _
                                                      ProcedureName)
        LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                 "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcedureName, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Like COTData, this value exists only between CProcessLib.Init and CProcessLib.Dispose.
  ''' </summary>
  <ObsoleteAttribute("Please use goSeasonality directly.")>
  Public ReadOnly Property Seasonality() As CSeasonality
    Get
      Dim ProcedureName As String = String.Empty
      Try
        Seasonality = modMain.goSeasonality
      Catch e As Exception When FilterNativeException(IntPtr.Zero, _
                                                      ProcedureName)
        LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                 "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcedureName, False)
      End Try
    End Get
  End Property
End Class
