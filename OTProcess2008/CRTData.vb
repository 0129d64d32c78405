' Holds the identity, data-source choice and bookmarks of one real-time symbol as a COM-visible
' object. It links that symbol to handles kept by native code in modDLLs. SetDataSource or
' SetDataSourceDirect picks a load/save object through goOTProcessCallback, and DataSource,
' DataPath and DataPathFull read from that object. TP and DPObject find per-period objects from
' the local period array, the trade period manager or the native layer. ShutDown, run directly or
' by the finalizer, closes the DP handle and unregisters the data handle. Most getters catch
' native exceptions, log them and return the type's default value.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports AlbeTix
Imports AlbeTix.SharedConstants
Imports OTUtility2008

<ComClass("D6AD8E0E-F094-469e-A8FB-0B35509DB095", "A4F5D780-441B-46d3-B69A-2572D4C1189E")> Partial Public Class CRTData
    Implements AlbeTix.IOTRTData
    Implements AlbeTix.IOTDataNotify

    ''' <summary>
    ''' Each member has an explicit numeric value. mnDataStatus holds one of them and DataStatus
    ''' returns it; until it is assigned, the field is 0, which is odsNoDef.
    ''' </summary>
    Public Enum enuDataStatus
        odsNoDef = 0
        odsDataOK = 1
        odsFirstDataAlert = 2
        odsDataAlert = 3
        odsDataOKPreviousLate = 4
        enuRealTime = 5
        enuDelayed = 6
    End Enum


    ''' <summary>
    ''' These plain-text identity fields are passed as they stand to goTradePeriodMgr and moLoadSave
    ''' to find data for this symbol.
    ''' </summary>
    Private msName As String
    Private msExchange As String
    Private msGroup As String
    Private msCountry As String
    Private msSymbol As String
    Private msBaseSymbol As String
    Private mnSymbolType As AlbeTix.enuSymbolType

    ''' <summary>
    ''' These bookmark fields are set from Object arguments and read back as strings. Option Strict
    ''' Off allows the implicit conversion.
    ''' </summary>
    Private msWatchBookMark As String
    Private msFocusBookMark As String
    Private msGroupBookMark As String

    ''' <summary>
    ''' Dirty only stores this flag and returns it; nothing else here reads it.
    ''' </summary>
    Private mbDirty As Boolean
    ''' <summary>
    ''' The name as given to SetDataSourceDirect, or as remapped by SetDataSource, kept alongside
    ''' the load/save object.
    ''' </summary>
    Private msDataSource As String  'eg, nirvana
    Private msDataPath As String    'eg, "OmniData\Nirvana\db\wk";
    ''' <summary>
    ''' Handle sets this value and DestroyData passes it to modDLLs.UnRegisterRTData.
    ''' </summary>
    Private mnHandle As Integer     'the handle we got from the DLL

    ''' <summary>
    ''' Sets the upper bound of the TP search over maryPCS. Entries at this index and above are
    ''' ignored even if the array is larger.
    ''' </summary>
    Private mnPCCount As Integer

    ''' <summary>
    ''' Period records searched by periodicity and compression. The constructor gives the array one
    ''' slot, so it is never Nothing.
    ''' </summary>
    Private maryPCS() As PCDef

    Private msOldParameters As String
    ''' <summary>
    ''' True only when moLoadSave exists and its VendorName equals "Nirvana", ignoring case. Both
    ''' SetDataSource methods recompute it.
    ''' </summary>
    Private mbNativeDataSource As Boolean   'are we loading from our 'native' data source (nirvana db)?
    'thus we know whether we need to do a dataload request at real time
    Private moLoadSave As AlbeTix.INSLoadSave    'reference to our source for load/save
    Private mlAddCount As Integer
    Private mbDPIsMine As Boolean
    Private mbOrphanedHandle As Boolean
    ''' <summary>
    ''' Stays at odsNoDef (0) until something assigns it.
    ''' </summary>
    Private mnDataStatus As enuDataStatus
    Private mbBadSymbol As Boolean
    Private mlFLFieldInterestHandle As Integer
    ''' <summary>
    ''' DP handle passed to modDLLs for period lookups and closed in ShutDown.
    ''' </summary>
    Private mlDP As Integer
    Private mbIsProxy As Boolean
    Private mdFirstAdded As Double
    Private mdLastSaved As Double

    ''' <summary>
    ''' Resizes maryPCS to a single element at index 0. TP can then index it safely while mnPCCount
    ''' is still 0.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        ReDim maryPCS(0)
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()

        Call ShutDown()

    End Sub
    ''' <summary>
    ''' Runs ShutDown when the object is collected. ShutDown then suppresses finalization, so an
    ''' object already shut down is not cleaned up a second time.
    ''' </summary>
    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub

    ''' <summary>
    ''' Closes the DP handle and unregisters the data handle, in that order. It then calls
    ''' GC.SuppressFinalize so the finalizer does not repeat this work. It can be called directly
    ''' before release.
    ''' </summary>
    Public Sub ShutDown()

        Dim bIsDP As Boolean

        ' The Boolean returned by CloseHandle is stored in bIsDP, which nothing reads.
        bIsDP = modDLLs.CloseHandle(Me.mlDP)

        Me.DestroyData()

        GC.SuppressFinalize(Me)

    End Sub

    Public Sub ClosePages()

    End Sub

    ''' <summary>
    ''' Returns the C_INSTANCE_CRTDATA constant, which identifies the object's kind through
    ''' IOTPrimitive.
    ''' </summary>
    Public Function InstanceOf() As String Implements AlbeTix.IOTPrimitive.InstanceOf

        InstanceOf = C_INSTANCE_CRTDATA

    End Function

    ''' <summary>
    ''' Each getter in this class follows the same pattern. A native exception that
    ''' FilterNativeException accepts is logged along with the native info it fills in, and the
    ''' getter returns its default value. Other exceptions pass to the caller. Setters only store
    ''' the value.
    ''' </summary>
    Public Property Symbol() As String Implements AlbeTix.IOTRTData.Symbol
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Symbol = msSymbol
            Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal sSymbol As String)
            msSymbol = sSymbol
        End Set
    End Property

    Public Property BaseSymbol() As String Implements AlbeTix.IOTRTData.BaseSymbol
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                BaseSymbol = msBaseSymbol
            Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal sBaseSymbol As String)
            msBaseSymbol = sBaseSymbol
        End Set
    End Property

    Public Property Country() As String Implements AlbeTix.IOTRTData.Country
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Country = msCountry
            Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal sCountry As String)
            msCountry = sCountry
        End Set
    End Property

    Public Property Exchange() As String Implements AlbeTix.IOTRTData.Exchange
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Exchange = msExchange
            Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal sExchange As String)
            msExchange = sExchange
        End Set
    End Property

    Public Property SymbolType() As AlbeTix.enuSymbolType Implements AlbeTix.IOTRTData.SymbolType
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                SymbolType = mnSymbolType
            Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal nSymbolType As AlbeTix.enuSymbolType)
            mnSymbolType = nSymbolType
        End Set
    End Property

    Public Property Name() As String Implements AlbeTix.IOTRTData.Name
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Name = msName
            Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal sName As String)
            msName = sName
        End Set
    End Property

    Public Property Group() As String Implements AlbeTix.IOTRTData.Group
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Group = msGroup
            Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal sGroup As String)
            msGroup = sGroup
        End Set
    End Property

    ''' <summary>
    ''' True when the symbol type is onctGroup or onctWatchGroup. Both comparisons are always
    ''' evaluated because Or does not short-circuit.
    ''' </summary>
    Public ReadOnly Property IsGroupSymbol() As Boolean Implements AlbeTix.IOTRTData.IsGroupSymbol
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                IsGroupSymbol = mnSymbolType = AlbeTix.enuSymbolType.onctGroup Or mnSymbolType = AlbeTix.enuSymbolType.onctWatchGroup
            Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Tests only bit value 2 of mnSymbolClass. For example, a class value of 3 gives True and 4
    ''' gives False.
    ''' </summary>
    Public ReadOnly Property IsGroupSymbolClass() As Boolean Implements AlbeTix.IOTRTData.IsGroupSymbolClass
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                IsGroupSymbolClass = (mnSymbolClass And 2) <> 0
            Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

    End Property

    Public Property Dirty() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dirty = mbDirty
            Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bDirty As Boolean)
            mbDirty = bDirty
        End Set
    End Property

    ''' <summary>
    ''' Option Strict Off converts the argument to String when it is assigned. Nothing becomes
    ''' Nothing, and a value that cannot convert raises InvalidCastException, which reaches the
    ''' catch filter.
    ''' </summary>
    Public Sub SetFocusBookMark(ByVal vFocusBookMark As Object)
        Dim sNativeInfo As String = String.Empty
        Try
            msFocusBookMark = vFocusBookMark
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Function GetFocusBookMark() As String
        Dim sNativeInfo As String = String.Empty
        Try
            GetFocusBookMark = msFocusBookMark
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' The argument is ByRef but is only read, never written back.
    ''' </summary>
    Public Sub SetWatchBookMark(ByRef vWatchBookMark As Object)
        Dim sNativeInfo As String = String.Empty
        Try
            msWatchBookMark = vWatchBookMark
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Function GetWatchBookMark() As String
        Dim sNativeInfo As String = String.Empty
        Try
            GetWatchBookMark = msWatchBookMark
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Sub SetGroupBookMark(ByRef vGroupBookMark As Object)
        Dim sNativeInfo As String = String.Empty
        Try
            msGroupBookMark = vGroupBookMark
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Function GetGroupBookMark() As String
        Dim sNativeInfo As String = String.Empty
        Try
            GetGroupBookMark = msGroupBookMark
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Sub CreateCache()

    End Sub

    Public Sub DestroyCache()

        Exit Sub

    End Sub

    ''' <summary>
    ''' Releases the native registration for the current Handle value. ShutDown calls it after
    ''' closing the DP handle.
    ''' </summary>
    Public Sub DestroyData()

        Call modDLLs.UnRegisterRTData(Me.Handle)

    End Sub

    ''' <summary>
    ''' Looks for a matching period object in the local array, then falls back to the trade period
    ''' manager. Both the TradePeriodPC and TP interface members map to this one property.
    ''' </summary>
    Public ReadOnly Property TP(ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short) As AlbeTix.INSTradePeriodPC Implements AlbeTix.IOTRTData.TradePeriodPC, AlbeTix.IOTRTData.TP
        Get
            Dim sNativeInfo As String = String.Empty
            Dim i As Integer
            Dim o As AlbeTix.INSTradePeriodPC

            Try
                ' A linear scan of the first mnPCCount records. A record matches only when both
                ' periodicity and compression are equal, and the first match wins.
                For i = 0 To mnPCCount - 1
                    ' The two comparisons are joined with And, so both are always evaluated; the
                    ' result is the same as AndAlso.
                    If nPeriodicity = maryPCS(i).Periodicity And nCompression = maryPCS(i).Compression Then
                        o = maryPCS(i).oTradePeriodPC
                        Exit For
                    End If
                Next i

                ' The manager is also used when no record matched, or when the matching record
                ' holds no object. For example, with mnPCCount 0 the loop never runs and every
                ' call goes to GetReference using this symbol, country and exchange.
                If o Is Nothing Then
                    o = goTradePeriodMgr.GetReference(msSymbol, msCountry, msExchange, nPeriodicity, nCompression, 0, Nothing)
                End If

                TP = o
            Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    Public Property Handle() As Integer Implements AlbeTix.IOTRTData.Handle
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Handle = mnHandle
            Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal nHandle As Integer)
            ' Setting a new handle also clears mbBadSymbol.
            mnHandle = nHandle
            mbBadSymbol = False
        End Set
    End Property

    ''' <summary>
    ''' Finds the native DP for a period under mlDP and returns its object from modDLLs.
    ''' </summary>
    Public ReadOnly Property DPObject(ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short) As AlbeTix.IOTDP Implements AlbeTix.IOTRTData.DPObject
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dim ndp As Integer = modDLLs.GetPeriodDP(mlDP, nPeriodicity, nCompression)
                Dim rc As Integer
                Dim DP As AlbeTix.IOTDP = modDLLs.GetDPObject(ndp)
                ' When no object exists, PCRecord is called with -1, per the inline comment. The
                ' value returned to the caller is still DP as it was fetched above.
                If DP Is Nothing Then
                    rc = PCRecord(nPeriodicity, nCompression, -1)     'create it
                End If

                DPObject = DP
            Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the raw period DP handle from modDLLs without turning it into an object, unlike
    ''' DPObject.
    ''' </summary>
    Public ReadOnly Property PeriodDP(ByVal nPeriodicity As AlbeTix.enuPeriodicity, ByVal nCompression As Short) As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                PeriodDP = modDLLs.GetPeriodDP(mlDP, nPeriodicity, nCompression)
            Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property DataStatus() As enuDataStatus
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                DataStatus = mnDataStatus
            Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Without a load/save object this is an empty string; otherwise it is the vendor name reported
    ''' by the load/save object.
    ''' </summary>
    Public ReadOnly Property DataSource() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If moLoadSave Is Nothing Then
                    DataSource = ""
                Else
                    DataSource = moLoadSave.VendorName
                End If
            Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Asks the load/save object for a path built from this symbol's identity and msDataPath. The
    ''' request is always for end-of-day periodicity with compression 1, whatever the periods in
    ''' use.
    ''' </summary>
    Public ReadOnly Property DataPathFull() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If moLoadSave Is Nothing Then
                    DataPathFull = ""
                Else
                    ' Sources that are not directory-based have no path, so an empty string is
                    ' returned for them and for a missing load/save object.
                    If moLoadSave.DirectoryBased Then    'we NEED a handle on LoadSave to return directory based calls
                        DataPathFull = moLoadSave.DataPath(msSymbol, msCountry, msExchange, mnSymbolType, msDataPath, AlbeTix.enuPeriodicity.onepEoD, 1)
                    Else
                        DataPathFull = ""
                    End If
                End If
            Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Unlike DataPathFull, this returns the stored msDataPath unchanged, but only for a
    ''' directory-based load/save object.
    ''' </summary>
    Public ReadOnly Property DataPath() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If moLoadSave Is Nothing Then
                    DataPath = ""
                Else
                    If moLoadSave.DirectoryBased Then    'we NEED a handle on LoadSave to return directory based calls
                        DataPath = msDataPath
                    Else
                        DataPath = ""
                    End If
                End If
            Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Stores the source and path exactly as given and fetches the load/save object, without the
    ''' OmniData/Nirvana remapping that SetDataSource applies.
    ''' </summary>
    Public Sub SetDataSourceDirect(ByVal sDataSource As String, ByVal sDataPath As String)
        Dim sNativeInfo As String = String.Empty

        Try
            msDataSource = sDataSource
            msDataPath = sDataPath
            ' The callback may return Nothing. In that case the getters that depend on moLoadSave
            ' return empty strings.
            moLoadSave = goOTProcessCallback.GetLoadSave(sDataSource, sDataPath)

            If moLoadSave Is Nothing Then
                mbNativeDataSource = False
            Else
                ' With CompareMethod.Text, a vendor name of "NIRVANA" or "nirvana" also counts as
                ' native.
                mbNativeDataSource = StrComp(moLoadSave.VendorName, "Nirvana", CompareMethod.Text) = 0
            End If
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Remaps the source name from the login provider before fetching the load/save object. After
    ''' that it does the same steps as SetDataSourceDirect.
    ''' </summary>
    Public Sub SetDataSource(ByVal sDataSource As String, ByVal sDataPath As String)
        'used only to describe the level 2 data service 'vendor'
        'actual loadsave object is internal to class

        Dim sNativeInfo As String = String.Empty

        ' NOTE: [ 20040820 ]
        'here we patch up the problem with data SOURCE versus data PROVIDER
        '-currently the language is overloaded, might need to resolve this ever
        '- but for this phenomena of OmniData[both as SOURCE and PROVIDER] we just check to see if
        'the data source is Omni data and that they do not want a Database object
        'if so, the supply us with a NIRVANA data provider to avoid troubles down the line,
        'specifically this will fix the 'CLOSED PAGE' end of day back populate problem..
        '
        'ALSO needed to fix the 'Lazy load' detection which is when db vendor is checked

        Dim nAssetClass As Short
        ' These variables are filled by GetLoginInfo. Only sProviderName affects the result.
        Dim sProviderName As String
        Dim sEnvironmentName As String
        Dim sDataServerName As String
        Dim sDatabasePrefix As String
        Dim sDataSourceId As String
        Dim sAsOfDate As String


        Try
            ' The login provider has to be known before the source name is chosen, because the
            ' mapping below depends on it.
            goOTProcessCallback.GetLoginInfo(sProviderName, sEnvironmentName, sDataServerName, sDatabasePrefix, sDataSourceId, sAsOfDate, nAssetClass)


            'special patch for OmniData source type overload clash below
            If StrComp((sProviderName), "OmniData", CompareMethod.Text) = 0 Then
                ' When the provider is OmniData and the source is exactly "Nirvana", the source
                ' becomes "OmniData". Any other source name stays unchanged under that provider.
                If sDataSource = "Nirvana" Then
                    sDataSource = "OmniData"
                End If


            ElseIf StrComp(sDataSource, "OmniData", CompareMethod.Text) = 0 Then

                ' When the provider is not OmniData but the source is OmniData in any case, the
                ' request is switched to "Nirvana". For example, "omnidata" under another provider
                ' becomes "Nirvana", and mbNativeDataSource then depends on the vendor that object
                ' reports.
                sDataSource = "Nirvana"

                'for now we need to setup the new boys with a 'fake' nirvana db provider that 'really' calls omni INSTEAD

            End If

            ' The remapped name is what gets stored, so msDataSource may differ from the argument
            ' passed in.
            msDataSource = sDataSource
            msDataPath = sDataPath
            moLoadSave = goOTProcessCallback.GetLoadSave(sDataSource, sDataPath)

            If moLoadSave Is Nothing Then
                mbNativeDataSource = False
            Else
                mbNativeDataSource = StrComp(moLoadSave.VendorName, "Nirvana", CompareMethod.Text) = 0
            End If
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Property OldParameters() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                OldParameters = msOldParameters
            Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal sOldParameters As String)
            msOldParameters = sOldParameters
        End Set
    End Property

    ''' <summary>
    ''' Stores an interest handle and returns it unchanged; nothing here acquires or releases it.
    ''' </summary>
    Public Property FLFieldInterestHandle() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                FLFieldInterestHandle = mlFLFieldInterestHandle
            Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
                AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal lFLFieldInterestHandle As Integer)
            mlFLFieldInterestHandle = lFLFieldInterestHandle
        End Set
    End Property
End Class
