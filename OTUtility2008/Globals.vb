' Holds two helpers: a serializable wrapper that writes a DataTable's columns and rows into
' serialization data and reads one back through a binary formatter with a custom binder, and a
' mouse-pointer manager that also relays progress status. CBusy keeps a stack of pointer entries
' whose bottom slot is the default. HourGlass, Busy, and the Pointer and MouseIcon setters push;
' Done pops. Every push or pop goes through UpdateMouse, which paints the top entry onto the
' attached form and tells each registered callback, so each push should be balanced by one Done.
' Status calls, whether through IOTProcessStatus or the public wrappers, forward to the object
' UIProcessStatus holds and do nothing while it is Nothing.
Option Strict Off
Option Explicit On

Imports AlbeTix
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Data
Imports System.Security.Permissions
Imports C1.Win.C1TrueDBGrid
Imports System.IO
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' Custom ISerializable wrapper around a DataTable; the serialized form is three lists rather than
''' the DataTable's own serialization.
''' </summary>
<Serializable()> _
Public Class CBinaryDataTable
    Implements ISerializable

    ''' <summary>
    ''' The table GetObjectData reads; it must be non-Nothing before serialization, since the loops
    ''' dereference its Columns and Rows.
    ''' </summary>
    Private moDataTable As DataTable

    ''' <summary>
    ''' Returns the wrapped table reference itself, so changes made through it affect what is later
    ''' serialized.
    ''' </summary>
    Public ReadOnly Property DataTable() As DataTable
        Get
            Dim sProcName As String = "DataTable_Get"
            Dim sNativeET As String = String.Empty
            Try
                DataTable = moDataTable
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeET)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeET, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The demand requires callers up the stack to hold serialization-formatter permission under
    ''' code access security before the table contents are exposed.
    ''' </summary>
    <SecurityPermission(SecurityAction.Demand, SerializationFormatter:=True)> _
    Protected Sub GetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext) Implements ISerializable.GetObjectData
        Dim oColumn As DataColumn
        Dim oRow As DataRow
        Dim aColNames As New ArrayList
        Dim aColTypes As New ArrayList
        Dim aRows As New ArrayList

        'create a list of column data
        For Each oColumn In moDataTable.Columns
            aColNames.Add(oColumn.ColumnName)
            aColTypes.Add(oColumn.DataType.FullName)
        Next oColumn

        ' Each row contributes its ItemArray, an object array in column order; row state, table
        ' name and constraints are not written, so they are not carried.
        For Each oRow In moDataTable.Rows
            aRows.Add(oRow.ItemArray)
        Next oRow

        ' These three keys are the whole serialized payload; whatever reads it back must use the
        ' same names.
        oData.AddValue("ColNames", aColNames)
        oData.AddValue("ColTypes", aColTypes)
        oData.AddValue("DataRows", aRows)

    End Sub

    ''' <summary>
    ''' Reads one object from the stream's current position and casts it to CBinaryDataTable; a
    ''' payload of another type fails the cast and reaches the Catch.
    ''' </summary>
    Public Shared Function Deserialize(ByRef oStream As Stream) As CBinaryDataTable
        Dim sProcName As String = "Deserialize"
        Dim sNativeET As String = String.Empty

        Try


            Dim oFormatter As New BinaryFormatter()
            ' The binder is set before Deserialize so that type resolution during reading goes
            ' through CDeserializationBinder instead of the formatter's default lookup.
            oFormatter.Binder = New CDeserializationBinder()
            Deserialize = CType(oFormatter.Deserialize(oStream), CBinaryDataTable)


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeET)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeET, False)
        End Try
    End Function
End Class


''' <summary>
''' Exposed to COM with a fixed GUID and no generated class interface, so COM clients reach it only
''' through the interfaces it implements.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<GuidAttribute("83B89642-1A01-4ece-907A-6107842F9DEC")> _
Public Class CBusy
    Implements INSMouse
    Implements IOTProcessStatus

    ''' <summary>
    ''' One stack slot: the pointer to show and, for custom pointers, the cursor to use.
    ''' </summary>
    Private Structure MouseType
        Dim nMousePointer As enuMousePointers
        Dim icMouseIcon As Cursor
    End Structure

    ''' <summary>
    ''' Highest index mnIndex may reach; a push attempted at this depth is skipped without error,
    ''' while its later Done still pops one entry.
    ''' </summary>
    Private Const MAX_DEPTH As Integer = 500
    Private mfrmMouseForm As INSMouseForm
    ''' <summary>
    ''' Top-of-stack index; 0 means only the default entry is in effect, which is what IsBusy tests.
    ''' </summary>
    Private mnIndex As Integer
    Private maMouse() As MouseType
    Private mbDragging As Boolean
    Private mbDropSupported As Boolean
    ''' <summary>
    ''' Callbacks keyed by caller-chosen strings; as a SortedList, UpdateMouse notifies them in key
    ''' order and each key appears once.
    ''' </summary>
    Private mcolCBObjects As SortedList(Of String, INSMouseCB)
    ''' <summary>
    ''' Set through IOTProcessStatus.GameSymbol and read only by the ProcessMajor setter to mask the
    ''' symbol in Production mode.
    ''' </summary>
    Private msGameSymbol As String

    ''' <summary>
    ''' Status target every relay forwards to; while Nothing, setters do nothing and getters return
    ''' the type default.
    ''' </summary>
    Private moProcess As IOTProcessStatus

    ' The pointer stack (the base entry plus MAX_DEPTH pushes) and the listener list exist from the start.
    Public Sub New()
        MyBase.New()
        ReDim maMouse(MAX_DEPTH)
        maMouse(0).nMousePointer = enuMousePointers.omDefault
        mcolCBObjects = New SortedList(Of String, INSMouseCB)
    End Sub

    ''' <summary>
    ''' Applies the top slot to the form, then notifies every callback; it is the only path by which
    ''' pointer changes reach callbacks, so Reset, which bypasses it, leaves them unaware.
    ''' </summary>
    Private Sub UpdateMouse()
        Dim oObject As INSMouseCB

        Dim nIndex As Integer
        nIndex = mnIndex

        '--- By default, VB only sets the mousepointer button if you use 'Screen.MousePointer'
        '    or 'Screen.MouseIcon'.  If you set any other Screen properties, the MousePointer 

        '    button is not set, therefore we must do it ourselves.

        If mfrmMouseForm IsNot Nothing Then
            ' Writes only when different, avoiding reassignment of the same pointer on each push
            ' or pop.
            If mfrmMouseForm.MousePointer <> maMouse(nIndex).nMousePointer Then
                mfrmMouseForm.MousePointer = maMouse(nIndex).nMousePointer
            End If
            If maMouse(nIndex).nMousePointer = enuMousePointers.omCustom Then
                If mfrmMouseForm.MouseIcon IsNot maMouse(nIndex).icMouseIcon Then
                    ' A custom cursor is converted to an IPictureDisp by COleConvertor before
                    ' being given to the form's MouseIcon.
                    mfrmMouseForm.MouseIcon = COleConvertor.IPictureDispFromCursor(maMouse(nIndex).icMouseIcon)
                End If
            End If
        End If

        If mnIndex = 0 Then
            If mfrmMouseForm IsNot Nothing Then
                mfrmMouseForm.MousePointer = maMouse(0).nMousePointer
            End If
        End If

        '       Notify undeground stuff such as child windows and listview
        '      objects that the screen state has updated.

        For Each oObject In mcolCBObjects.Values
            ' Every callback receives the top pointer after each push or pop, whether or not a
            ' form is attached; only the pointer is passed, not the custom cursor.
            oObject.UpdatePointer(maMouse(mnIndex).nMousePointer)
        Next

    End Sub
    ''' <summary>
    ''' Reads and writes slot 0, the base, rather than the top of the stack.
    ''' </summary>
    Public Property DefaultMousePointer() As enuMousePointers Implements INSMouse.DefaultMousePointer
        Get
            Dim sProcName As String = "DefaultMousePointer_Get"
            Dim sNativeET As String = String.Empty
            Try
                DefaultMousePointer = maMouse(0).nMousePointer
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeET)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeET, False)
            End Try
        End Get
        Set(ByVal nPointer As enuMousePointers)
            maMouse(0).nMousePointer = nPointer

            ' A change made while pushes are outstanding is stored but not shown; it appears once
            ' Done calls unwind mnIndex back to 0.
            If mnIndex = 0 Then
                UpdateMouse()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Drops every outstanding push at once and restores the default base. It writes the form
    ''' directly instead of calling UpdateMouse, so registered callbacks are not notified, and
    ''' cursor references in higher slots remain until those slots are reused.
    ''' </summary>
    Public Sub Reset() Implements INSMouse.Reset
        Dim sProcName As String = "Reset"
        Dim sNativeET As String = String.Empty
        Try
            mnIndex = 0
            maMouse(0).nMousePointer = enuMousePointers.omDefault
            If mfrmMouseForm IsNot Nothing Then
                mfrmMouseForm.MousePointer = enuMousePointers.omDefault
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeET)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeET, False)
        End Try
    End Sub

    ''' <summary>
    ''' Pops one entry and clears that slot's cursor reference; at depth 0 nothing is popped but the
    ''' display is still refreshed. After HourGlass then Pointer = omCopy (depth 2), one Done shows
    ''' the hourglass again and a second shows the base pointer.
    ''' </summary>
    Public Sub done() Implements INSMouse.Done
        Dim sProcName As String = "done"
        Dim sNativeET As String = String.Empty

        Try

            If mnIndex > 0 Then
                maMouse(mnIndex).icMouseIcon = Nothing
                mnIndex = mnIndex - 1
            End If
            UpdateMouse()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeET)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeET, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same effect as HourGlass; pair it with Done.
    ''' </summary>
    Public Sub Busy() Implements INSMouse.Busy
        Dim sProcName As String = "Busy"
        Dim sNativeET As String = String.Empty

        Try

            HourGlass()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeET)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeET, False)
        End Try
    End Sub
    ''' <summary>
    ''' True for any outstanding push, including those from Pointer, MouseIcon and Dragging, not
    ''' only hourglass pushes.
    ''' </summary>
    Public ReadOnly Property IsBusy() As Boolean
        Get
            Dim sProcName As String = "IsBusy_Get"
            Dim sNativeET As String = String.Empty

            Try

                IsBusy = mnIndex > 0

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeET)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeET, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Pushes rather than sets, so nested busy sections each need their own Done.
    ''' </summary>
    Public Sub HourGlass() Implements INSMouse.HourGlass
        Dim sProcName As String = "HourGlass"
        Dim sNativeET As String = String.Empty

        Try

            If mnIndex < MAX_DEPTH Then
                mnIndex = mnIndex + 1
                ' The value 11 is stored as given; Option Strict Off lets an Integer be assigned
                ' to the enum field directly.
                maMouse(mnIndex).nMousePointer = 11
                UpdateMouse()
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeET)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeET, False)
        End Try
    End Sub

    ''' <summary>
    ''' The getter reads the top slot, but the setter pushes a new slot instead of replacing the
    ''' top, so every assignment needs a matching Done; assigning twice needs two Done calls.
    ''' </summary>
    Public Property Pointer() As enuMousePointers Implements INSMouse.Pointer
        Get
            Dim sProcName As String = "Pointer_Get"
            Dim sNativeET As String = String.Empty

            Try

                Pointer = maMouse(mnIndex).nMousePointer

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeET)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeET, False)
            End Try
        End Get
        Set(ByVal nMousePointer As enuMousePointers)
            If mnIndex < MAX_DEPTH Then
                mnIndex = mnIndex + 1
                maMouse(mnIndex).nMousePointer = nMousePointer
                UpdateMouse()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter pushes a custom-pointer slot holding the given cursor; the getter returns the
    ''' cursor stored in the current top slot.
    ''' </summary>
    Public Property MouseIcon() As Cursor Implements INSMouse.MouseIcon
        Get
            Dim sProcName As String = "MouseIcon_Get"
            Dim sNativeET As String = String.Empty

            Try

                MouseIcon = maMouse(mnIndex).icMouseIcon

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeET)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeET, False)
            End Try
        End Get
        Set(ByVal oIcon As Cursor)
            If mnIndex < MAX_DEPTH Then
                mnIndex = mnIndex + 1
                maMouse(mnIndex).nMousePointer = enuMousePointers.omCustom
                maMouse(mnIndex).icMouseIcon = oIcon
                UpdateMouse()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Drag state is one extra stack entry: starting a drag pushes it and ending one pops it
    ''' through Done, so Dragging must be set back to False to keep the stack balanced.
    ''' </summary>
    Public Property Dragging() As Boolean Implements INSMouse.Dragging
        Get
            Dim sProcName As String = "Dragging_Get"
            Dim sNativeET As String = String.Empty

            Try

                Dragging = mbDragging

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeET)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeET, False)
            End Try
        End Get
        Set(ByVal bDragging As Boolean)
            ' Setting the current value again neither pushes nor pops.
            If mbDragging <> bDragging Then
                If bDragging = True Then
                    If mbDropSupported Then
                        ' With drop support the drag cursor is built from an embedded resource
                        ' through a memory stream and pushed as a custom pointer; otherwise the
                        ' copy pointer is pushed.
                        Dim oStream As New MemoryStream(My.Resources.FL_DragSymbolCursor)
                        MouseIcon = New Cursor(oStream)
                        oStream.Dispose()
                    Else
                        Pointer = enuMousePointers.omCopy
                    End If

                Else
                    Call done()
                End If
            End If
            mbDragging = bDragging
        End Set
    End Property

    ''' <summary>
    ''' Changing this during a drag replaces the drag entry in place: Done pops the old one and the
    ''' other variant is pushed, so depth is unchanged. Outside a drag only the flag changes, and it
    ''' takes effect when the next drag starts.
    ''' </summary>
    Public Property DropSupported() As Boolean Implements INSMouse.DropSupported
        Get
            Dim sProcName As String = "DropSupported_Get"
            Dim sNativeET As String = String.Empty

            Try

                DropSupported = mbDropSupported

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeET)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeET, False)
            End Try
        End Get
        Set(ByVal bDropSupported As Boolean)
            ' And binds more loosely than <>, so this reads as mbDragging And (old value differs
            ' from new).
            If mbDragging And mbDropSupported <> bDropSupported Then
                Call done()
                If bDropSupported Then
                    Dim oStream As New MemoryStream(My.Resources.FL_DragSymbolCursor)
                    MouseIcon = New Cursor(oStream)
                    oStream.Dispose()
                Else
                    Pointer = enuMousePointers.omCopy
                End If
            End If
            mbDropSupported = bDropSupported
        End Set
    End Property

    ''' <summary>
    ''' Setting the form does not repaint it; the stack top is applied on the next push or pop.
    ''' </summary>
    Public Property MouseForm() As INSMouseForm
        Get
            Dim sProcName As String = "MouseForm_Get"
            Dim sNativeET As String = String.Empty

            Try

                MouseForm = mfrmMouseForm

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeET)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeET, False)
            End Try
        End Get
        Set(ByVal frmForm As INSMouseForm)
            mfrmMouseForm = frmForm
        End Set
    End Property

    ''' <summary>
    ''' An existing key is left alone, so the first callback registered under a key is kept and a
    ''' later one is ignored without error.
    ''' </summary>
    Public Sub AddNotify(ByVal oMouseCB As INSMouseCB, ByVal sKey As String) Implements INSMouse.AddNotify
        Dim sProcName As String = "AddNotify"
        Dim sNativeET As String = String.Empty

        Try

            If mcolCBObjects.ContainsKey(sKey) Then Exit Sub

            mcolCBObjects.Add(sKey, oMouseCB)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeET)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeET, False)
        End Try
    End Sub

    ''' <summary>
    ''' An unknown key is ignored.
    ''' </summary>
    Public Sub RemoveNotify(ByVal sKey As String) Implements INSMouse.RemoveNotify
        Dim sProcName As String = "RemoveNotify"
        Dim sNativeET As String = String.Empty

        Try

            If mcolCBObjects.ContainsKey(sKey) Then
                mcolCBObjects.Remove(sKey)
                Exit Sub
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeET)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeET, False)
        End Try
    End Sub

    ''' <summary>
    ''' Target of every status relay, both the public wrappers below and the private
    ''' IOTProcessStatus members; a change takes effect on the next call.
    ''' </summary>
    Public Property UIProcessStatus() As IOTProcessStatus
        Get
            Dim sProcName As String = "UIProcessStatus_Get"
            Dim sNativeET As String = String.Empty

            Try

                UIProcessStatus = moProcess

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeET)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeET, False)
            End Try
        End Get
        Set(ByVal oUIProcessStatus As IOTProcessStatus)
            moProcess = oUIProcessStatus
        End Set
    End Property

    ''' <summary>
    ''' The getter returns Nothing when no target is set.
    ''' </summary>
    Public Property ProcessMajor() As String
        Get
            Dim sProcName As String = "ProcessMajor_Get"
            Dim sNativeET As String = String.Empty

            Try

                If moProcess IsNot Nothing Then ProcessMajor = moProcess.ProcessMajor

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeET)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeET, False)
            End Try
        End Get
        Set(ByVal sProcessMajor As String)
            If moProcess IsNot Nothing Then
                ' In Production mode the game symbol is masked in two forms, between spaces or
                ' followed by a colon. With symbol ABC, 'Loading ABC data' becomes 'Loading Game
                ' Symbol data' and 'ABC: ready' becomes 'Game Symbol: ready', while ' ABCD '
                ' matches neither pattern.
                If goGlobals.Mode = enuMode.Production Then
                    If msGameSymbol.Length > 0 Then
                        sProcessMajor = Replace(sProcessMajor, " " & msGameSymbol & " ", " Game Symbol ")
                        sProcessMajor = Replace(sProcessMajor, msGameSymbol & ": ", "Game Symbol: ")
                    End If
                End If

                ' Writes only when the masked text differs, sparing the target redundant updates.
                If moProcess.ProcessMajor <> sProcessMajor Then
                    moProcess.ProcessMajor = sProcessMajor
                End If

            End If

        End Set
    End Property

    ''' <summary>
    ''' Maps to the target's ProcessPercent; no separate major percent is kept.
    ''' </summary>
    Public Property ProcessMajorPercent() As Single
        Get
            Dim sProcName As String = "ProcessMajorPercent_Get"
            Dim sNativeET As String = String.Empty

            Try

                If moProcess IsNot Nothing Then ProcessMajorPercent = moProcess.ProcessPercent

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeET)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeET, False)
            End Try
        End Get
        Set(ByVal fProcessMajorPercent As Single)

            If moProcess IsNot Nothing Then
                moProcess.ProcessPercent = fProcessMajorPercent
            End If

        End Set
    End Property


    ''' <summary>
    ''' The private members from here implement IOTProcessStatus explicitly and are reachable only
    ''' through that interface; each forwards to moProcess when set and otherwise does nothing, so
    ''' CBusy can be handed out as a status sink before a real target is attached.
    ''' </summary>
    Private Sub AnalyzeTime(ByVal nNumMiliSeconds As Integer) Implements IOTProcessStatus.AnalyzeTime

        If moProcess IsNot Nothing Then
            moProcess.AnalyzeTime(nNumMiliSeconds)
        End If
    End Sub

    Private Sub PatternsTime(ByVal nNumMiliSeconds As Integer) Implements IOTProcessStatus.PatternsTime
        If moProcess IsNot Nothing Then
            moProcess.PatternsTime(nNumMiliSeconds)
        End If
    End Sub

    Private Sub CancelProcess() Implements IOTProcessStatus.CancelProcess
        If moProcess IsNot Nothing Then
            moProcess.CancelProcess()
        End If
    End Sub

    Private Sub DebugStats(ByVal sStats As String) Implements IOTProcessStatus.DebugStats
        If moProcess IsNot Nothing Then
            moProcess.DebugStats(sStats)
        End If
    End Sub

    Private Sub ProcessError(ByVal sErrorMessage As String) Implements IOTProcessStatus.ProcessError
        If moProcess IsNot Nothing Then
            moProcess.ProcessError(sErrorMessage)
        End If
    End Sub

    Private Property ProcessIsCancelable() As Boolean Implements IOTProcessStatus.ProcessIsCancelable
        Get
            If moProcess IsNot Nothing Then ProcessIsCancelable = moProcess.ProcessIsCancelable

        End Get
        Set(ByVal Value As Boolean)
            If moProcess IsNot Nothing Then
                moProcess.ProcessIsCancelable = Value
            End If
        End Set
    End Property

    Private Property ProcessIsCanceled() As Boolean Implements IOTProcessStatus.ProcessIsCanceled
        Get
            If moProcess IsNot Nothing Then ProcessIsCanceled = moProcess.ProcessIsCanceled

        End Get
        Set(ByVal Value As Boolean)
            If moProcess IsNot Nothing Then
                moProcess.ProcessIsCanceled = Value
            End If
        End Set
    End Property

    Private Property ProcessIsDone() As Boolean Implements IOTProcessStatus.ProcessIsDone
        Get
            If moProcess IsNot Nothing Then ProcessIsDone = moProcess.ProcessIsDone

        End Get
        Set(ByVal Value As Boolean)
            If moProcess IsNot Nothing Then
                moProcess.ProcessIsDone = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Interface route to ProcessMajor; unlike the public property it forwards the text without
    ''' masking the game symbol.
    ''' </summary>
    Private Property IOTProcessStatus_ProcessMajor() As String Implements IOTProcessStatus.ProcessMajor
        Get
            If moProcess IsNot Nothing Then IOTProcessStatus_ProcessMajor = moProcess.ProcessMajor

        End Get
        Set(ByVal Value As String)
            If moProcess IsNot Nothing Then
                moProcess.ProcessMajor() = Value
            End If
        End Set
    End Property

    Private Property ProcessMinorPercent() As Single Implements IOTProcessStatus.ProcessMinorPercent
        Get
            If moProcess IsNot Nothing Then ProcessMinorPercent = moProcess.ProcessMinorPercent

        End Get
        Set(ByVal Value As Single)
            If moProcess IsNot Nothing Then
                moProcess.ProcessMinorPercent() = Value
            End If
        End Set
    End Property

    Private Property ProcessPercent() As Single Implements IOTProcessStatus.ProcessPercent
        Get
            If moProcess IsNot Nothing Then ProcessPercent = moProcess.ProcessPercent

        End Get
        Set(ByVal Value As Single)
            If moProcess IsNot Nothing Then
                moProcess.ProcessPercent() = Value
            End If
        End Set
    End Property

    Private Sub ProcessThrowTopIfCanceled() Implements IOTProcessStatus.ProcessThrowTopIfCanceled
        If moProcess IsNot Nothing Then
            moProcess.ProcessThrowTopIfCanceled()
        End If
    End Sub

    Private Sub RTTimeSinceLastUpdate(ByVal nNumSecond As Integer) Implements IOTProcessStatus.RTTimeSinceLastUpdate
        If moProcess IsNot Nothing Then
            moProcess.RTTimeSinceLastUpdate(nNumSecond)
        End If
    End Sub

    Private Sub PauseQueue(ByVal bPause As Boolean) Implements IOTProcessStatus.PauseQueue
        If moProcess IsNot Nothing Then
            moProcess.PauseQueue(bPause)
        End If
    End Sub

    ''' <summary>
    ''' Pumps the message queue directly whether or not a target is set; bPauseQueue is not used.
    ''' </summary>
    Private Sub DoEvents(ByVal bPauseQueue As Boolean) Implements IOTProcessStatus.DoEvents
        Application.DoEvents()
    End Sub

    Private Sub PauseDataServer(ByVal bPause As Boolean) Implements IOTProcessStatus.PauseDataServer
        If moProcess IsNot Nothing Then
            moProcess.PauseDataServer(bPause)
        End If
    End Sub
    ''' <summary>
    ''' Kept locally instead of forwarded, so the public ProcessMajor setter can mask it.
    ''' </summary>
    Private Property GameSymbol() As String Implements IOTProcessStatus.GameSymbol
        Get
            Return msGameSymbol
        End Get
        Set(ByVal value As String)
            msGameSymbol = value
        End Set
    End Property

    ' The status members IOTProcessStatus gained, relayed to moProcess like the others.
    Public Event StatusSet(ByVal strInfo As String, ByVal strRefId As String) Implements IOTProcessStatus.StatusSet

    Private Sub FileExit() Implements IOTProcessStatus.FileExit
        If moProcess IsNot Nothing Then
            moProcess.FileExit()
        End If
    End Sub

    ''' <summary>
    ''' Forwards to the target when one is set, then raises StatusSet in every case, so event
    ''' subscribers hear status even with no target attached.
    ''' </summary>
    Private Sub SetProcessStatus(ByVal entry As String, ByVal strRefId As String) Implements IOTProcessStatus.SetProcessStatus
        If moProcess IsNot Nothing Then
            moProcess.SetProcessStatus(entry, strRefId)
        End If
        RaiseEvent StatusSet(entry, strRefId)
    End Sub
End Class
