' Wraps the prebuilt NSP-33 strategy as a voting block with one user setting, mbNSPFilter, which
' picks between two strategy variants. LoadSettings reads the flag from the strategy's INI data
' and then loads the matching .otnsp file into moStrategy, and SaveSettings writes the flag back.
' CompileStrategy compiles a block name with the same " ARM" suffix when the flag is False, so the
' flag has to be loaded before either the file path or the name is built. EditSettingsEx lets
' users holding NSP-33 and an ARM2 authorization toggle the flag, and it marks the block dirty on
' a real change. Under targetFramework "4.0", only an empty CBlockNSP33 class is compiled.
#If targetFramework <> "4.0" Then
Imports System.Windows.Forms
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Math
Imports AlbeTix
Imports OTUtility2008
Imports OTStops2008
Imports System.Security.Permissions

<Serializable()> Public Class CBlockNSP33
    Inherits CBlockNSPBase
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' True selects the plain NSP-33 strategy file and block name, and False selects the variant
    ''' with " ARM" appended. The flag is persisted by SaveSettings and GetObjectData.
    ''' </summary>
    Private mbNSPFilter As Boolean

#Region " Public Interface "

    ''' <summary>
    ''' The base data is written first, then the flag under the key "mbNSPFilter", so code reading
    ''' it back needs that same key. If the base call throws a filtered exception, the flag is never
    ''' written.
    ''' </summary>
    <SecurityPermission(SecurityAction.Demand, SerializationFormatter:=True)> _
    Public Overloads Sub GetObjectData(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Dim sError As String = String.Empty

        Try
            MyBase.GetObjectData(oData, oContext)
            oData.AddValue("mbNSPFilter", mbNSPFilter)
        Catch ex As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sError)
            ModOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & _
               "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError))
        End Try

    End Sub

    ''' <summary>
    ''' Returns the same text as Description, so the block number appears wherever the name is
    ''' shown.
    ''' </summary>
    Public Overrides Function Name() As String

        Dim sError As String = String.Empty

        Try

            Name = "NSP-33"

        Catch ex As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sError)
            ModOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & _
               "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError))
        End Try

    End Function

    Public Overrides Function Description() As String

        Dim sError As String = String.Empty

        Try

            Description = "NSP-33"

        Catch ex As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sError)
            ModOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & _
               "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError))
        End Try

    End Function

    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As DAO.Database, ByVal oADOConn As JetOleDb.OleDbConnection)

        Dim sError As String = String.Empty

        Try
            Dim oIni As CIni
            ' The flag is read from the INI data opened on the strategy path under this block's
            ' unique ID, with True supplied as the default.
            oIni = New CIni(sStrategyPath, msUniqueID)
            mbNSPFilter = oIni.LoadData(Of Boolean)("NSPFilter", "Value", True)

            oIni.Dispose()

            Dim sPath As String
            ' The file name is built only after the flag is read. For example, True ends the name
            ' in "SP-33.otnsp" and False ends it in "SP-33 ARM.otnsp".
            sPath = AppPath() & "\Data" & Mid("ABCDEFGHIJKLMNOPQRSTUVWXYZ", 2, 1) & "ase\" & "_" & Chr(126)    'ABORTSTRATEGY
            sPath = sPath & Mid("ABCDEFGHIJKLMNOPQRSTUVWXYZ", 14, 1)    'ABORTSTRATEGY

            sPath = sPath & "SP-" & 33.ToString & IIf(mbNSPFilter, "", " ARM") & ".otnsp"    'ABORTSTRATEGY

            ' As in the NSP-31 block, the ID takes the database name only when both a database and
            ' a connection are given; otherwise it takes the strategy file name, joined with "^"
            ' to msUniqueID.
            If oDB Is Nothing Or oADOConn Is Nothing Then
                moStrategy.UniqueID = System.IO.Path.GetFileNameWithoutExtension(sStrategyPath) & "^" & msUniqueID
            Else
                moStrategy.UniqueID = System.IO.Path.GetFileNameWithoutExtension(oDB.Name) & "^" & msUniqueID
            End If

            ' The inner strategy gets Nothing for both the database and the connection, so it
            ' loads the chosen variant file with a fixed key argument built in place.
            moStrategy.LoadSettings(sPath, sProfilePath, sResultsPath, Mid("ABCDEFGHIJKLMNOPQRSTUVWXYZ", 17, 2) & 132.ToString & "wkucbaerk" & Mid("wkucbaerk", 3, 1) & "534", Nothing, Nothing)
            ' This line is reached only after a successful load, so a failure leaves mbDirty
            ' unchanged.
            mbDirty = False
        Catch ex As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sError)
            ModOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & _
               "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError))
        End Try

    End Sub

    ''' <summary>
    ''' Writes only the flag, into the same INI location that LoadSettings reads. The base class is
    ''' not called here, and mbDirty is left as it is.
    ''' </summary>
    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)

        Dim sError As String = String.Empty

        Try
            Dim oIni As CIni

            oIni = New CIni(sPath, msUniqueID)
            oIni.SaveData("NSPFilter", "Value", mbNSPFilter)

            oIni.Dispose()

        Catch ex As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sError)
            ModOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & _
               "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError))
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same suffix rule as LoadSettings, so the name compiled is the variant for the
    ''' current flag, including a flag just changed in EditSettingsEx before any reload. There is no
    ''' handler, so errors propagate.
    ''' </summary>
    Friend Overrides Function CompileStrategy() As Boolean

        Dim sUserBlock As String

        sUserBlock = "_" & Chr(126) & "N"     'ABORTSTRATEGY
        sUserBlock = sUserBlock & "SP-" & 33.ToString & IIf(mbNSPFilter, "", " ARM")

        CompileStrategy = CompileNSPBlock(sUserBlock)

    End Function

    ''' <summary>
    ''' Gated on NSP-33 authorization. An unauthorized block returns silently, leaving oResult and
    ''' oSignals untouched.
    ''' </summary>
    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase)

        Dim sError As String = String.Empty

        Try
            If goSecurity.AuthorizedNSP33 = False Then
                Exit Sub
            End If

            MyBase.Analyze(oDP, nPeriodicity, nCompression, nStartRec, nNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals)
        Catch ex As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sError)
            ModOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & _
               "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError))
        End Try

    End Sub

    ''' <summary>
    ''' Forwards without a delegate, so the settings-dialog path in EditSettingsEx can be reached
    ''' from here.
    ''' </summary>
    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String) As Boolean

        Dim sError As String = String.Empty

        Try
            EditSettings = EditSettingsEx(sProfileName, sStrategyPath, Nothing)
        Catch ex As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sError)
            ModOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & _
               "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError))
        End Try

    End Function

    ''' <summary>
    ''' The checks run in order: Strategy Wizard calls are refused first, then users without NSP-33
    ''' authorization, then users holding none of the three ARM2 authorizations. Only past all three
    ''' does the dialog open.
    ''' </summary>
    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter) As Boolean

        Dim sError As String = String.Empty

        Try

            If delAddParam IsNot Nothing Then
                MsgBox(TL("This block does not have any parameters which can be added to a Strategy Wizard experiment."), MsgBoxStyle.Information, TL("Strategy Wizard"))
                Return False
            End If

            If goSecurity.AuthorizedNSP33 = False Then
                MsgBox(TL("You are not authorized to use NSP."), MsgBoxStyle.Exclamation, "Not Authorized")
                Return False
            End If

            ' The Then branch is empty, so holding any one of the ARM2 authorizations lets the
            ' call continue. Or evaluates all three calls.
            If goSecurity.AuthorizedARM2Stocks() Or goSecurity.AuthorizedARM2Futures() Or goSecurity.AuthorizedARM2Funds Then
            Else
                MsgBox(TL("NSP is a proprietary block. You cannot edit settings."), MsgBoxStyle.Exclamation, "Can't edit")
                Return False
            End If

            ' The old value is kept so that dirtiness reflects a real change. If the user chooses
            ' OK without changing the setting, mbDirty keeps its earlier value.
            Dim bTempNSPFilter As Boolean = mbNSPFilter

            ' The form is seeded with the current flag. On OK, GetValues is given the field itself
            ' to fill with the chosen value.
            Dim frmSettings As New frmNSPFilter
            frmSettings.Initialize(mbNSPFilter)
            If frmSettings.ShowDialog = Windows.Forms.DialogResult.OK Then
                frmSettings.GetValues(mbNSPFilter)
                ' A change sets mbDirty and any earlier dirty state is kept. Cancel leaves mbDirty and
                ' mbNSPFilter unchanged.
                mbDirty = mbDirty Or (bTempNSPFilter <> mbNSPFilter)
            End If

            ' Returns False even after an accepted change, so callers learn of the change only
            ' through mbDirty.
            EditSettingsEx = False

        Catch ex As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sError)
            ModOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & _
               "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError))
        End Try

    End Function

#End Region

End Class
#Else
Public Class CBlockNSP33
End Class
#End If
