' Wraps the prebuilt NSP-31 strategy as a voting block whose settings cannot be edited.
' LoadSettings points the inner strategy moStrategy at a fixed .otnsp file under the application's
' Data folder and gives it a unique ID. CompileStrategy compiles the matching block name through
' CompileNSPBlock, and Analyze passes work to the base class only when goSecurity authorizes
' NSP-31. Every method except CompileStrategy catches the exceptions that
' ModOTError.FilterNativeException accepts, logs them with any native detail, and returns
' normally. When targetFramework is "4.0", only an empty CBlockNSP class is compiled.
#If targetFramework <> "4.0" Then
Imports System.Windows.Forms
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Math
Imports AlbeTix
Imports OTUtility2008
Imports OTStops2008
Imports System.Security.Permissions

<Serializable()> Public Class CBlockNSP
    Inherits CBlockNSPBase
    Implements System.Runtime.Serialization.ISerializable


#Region " Public Interface "

    ''' <summary>
    ''' This block keeps no state of its own, so it writes only the base class's data. A filtered
    ''' exception is logged, and oData keeps whatever the base class added before the failure.
    ''' </summary>
    <SecurityPermission(SecurityAction.Demand, SerializationFormatter:=True)> _
    Public Overloads Sub GetObjectData(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Dim sError As String = String.Empty

        Try
            MyBase.GetObjectData(oData, oContext)
        Catch ex As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sError)
            ModOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & _
               "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError))
        End Try

    End Sub

    ''' <summary>
    ''' Returns the short name "NSP". If a filtered exception is caught, the function returns its
    ''' default value of Nothing.
    ''' </summary>
    Public Overrides Function Name() As String

        Dim sError As String = String.Empty

        Try

            Name = "NSP"

        Catch ex As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sError)
            ModOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & _
               "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError))
        End Try

    End Function

    ''' <summary>
    ''' The description carries the block number, which Name leaves out.
    ''' </summary>
    Public Overrides Function Description() As String

        Dim sError As String = String.Empty

        Try

            Description = "NSP-31"

        Catch ex As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sError)
            ModOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & _
               "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError))
        End Try

    End Function

    ''' <summary>
    ''' The strategy settings come from a fixed file rather than from sStrategyPath, which only
    ''' feeds the unique ID. If any step throws a filtered exception, it is logged and the method
    ''' returns with moStrategy partly set.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As DAO.Database, ByVal oADOConn As JetOleDb.OleDbConnection)

        Dim sError As String = String.Empty

        Try
            Dim sPath As String
            ' The path is the application folder's Data subfolder joined with fixed name pieces.
            ' The file name uses the same number, 31, as CompileStrategy.
            sPath = AppPath() & "\Data" & Mid("ABCDEFGHIJKLMNOPQRSTUVWXYZ", 2, 1) & "ase\" & "N"  'ABORTSTRATEGY
            sPath = sPath & "SP-" & 31.ToString & ".otnsp"    'ABORTSTRATEGY

            ' The ID comes from the strategy file name unless both a DAO database and an OLE DB
            ' connection are given, in which case it comes from the database name. For example,
            ' sStrategyPath "C:\S\Trend.ots" with msUniqueID "7" gives "Trend^7". Or evaluates
            ' both sides, which does no harm here because both are plain Nothing tests.
            If oDB Is Nothing Or oADOConn Is Nothing Then
                moStrategy.UniqueID = System.IO.Path.GetFileNameWithoutExtension(sStrategyPath) & "^" & msUniqueID
            Else
                moStrategy.UniqueID = System.IO.Path.GetFileNameWithoutExtension(oDB.Name) & "^" & msUniqueID
            End If

            ' The inner strategy gets Nothing for both the database and the connection, so it
            ' loads from the file in sPath. Its key argument is built in place from fixed pieces.
            moStrategy.LoadSettings(sPath, sProfilePath, sResultsPath, Mid("ABCDEFGHIJKLMNOPQRSTUVWXYZ", 17, 2) & 124.ToString & "wkucbaerk" & Mid("wkucbaerk", 3, 1) & "534", Nothing, Nothing)
            ' This line is reached only when loading succeeded, so a failed load leaves the
            ' earlier dirty flag in place.
            mbDirty = False
        Catch ex As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sError)
            ModOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & _
               "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError))
        End Try

    End Sub

    ''' <summary>
    ''' There is no handler here, so compile errors reach the caller. The block name is a fixed
    ''' prefix followed by "NSP-31"; it is handed to CompileNSPBlock, and that result is returned.
    ''' </summary>
    Friend Overrides Function CompileStrategy() As Boolean

        Dim sUserBlock As String

        sUserBlock = "_" & Chr(126) & "N"     'ABORTSTRATEGY
        sUserBlock = sUserBlock & "SP-" & 31.ToString

        CompileStrategy = CompileNSPBlock(sUserBlock)

    End Function

    ''' <summary>
    ''' Without NSP-31 authorization the method returns at once and shows no message. oResult and
    ''' oSignals stay as the caller passed them, so the block adds no votes.
    ''' </summary>
    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase)

        Dim sError As String = String.Empty

        Try

            If goSecurity.AuthorizedNSP31 = False Then
                Exit Sub
            End If

            MyBase.Analyze(oDP, nPeriodicity, nCompression, nStartRec, nNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals)
        Catch ex As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sError)
            ModOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & _
               "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError))
        End Try

    End Sub

    ''' <summary>
    ''' Forwards with no Strategy Wizard delegate, so the user only ever sees one of the two
    ''' authorization notices in EditSettingsEx.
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
    ''' Never opens a settings form: every path shows a message and returns False, telling the
    ''' caller nothing changed. A Strategy Wizard call is refused before authorization is even
    ''' checked.
    ''' </summary>
    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter) As Boolean

        Dim sError As String = String.Empty

        Try
            If delAddParam IsNot Nothing Then
                MsgBox(TL("This block does not have any parameters which can be added to a Strategy Wizard experiment."), MsgBoxStyle.Information, TL("Strategy Wizard"))
                Return False
            End If
            ' Authorized users are told the block is proprietary, and others are told they lack
            ' authorization. Both get False.
            If goSecurity.AuthorizedNSP31 = True Then
                MsgBox(TL("NSP is a proprietary block. You cannot edit settings."), MsgBoxStyle.Exclamation, "Can't edit")
            Else
                MsgBox(TL("You are not authorized to use NSP."), MsgBoxStyle.Exclamation, "Not Authorized")
            End If
            Return False

        Catch ex As Exception When ModOTError.FilterNativeException(IntPtr.Zero, sError)
            ModOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & _
               "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError))
        End Try

    End Function

#End Region

End Class
#Else
Public Class CBlockNSP
End Class
#End If
