' Maintains a Jet database file and its schema through DAO and OLE DB, and converts values to and
' from fixed US-culture text. CompactDatabase runs three steps in order: NeedToCompact bumps an
' open counter and decides, DBCompact rebuilds the file through a .cmp/.old swap, and
' UpdateCompactedStatistics records the new size as the baseline for the next check. These steps
' share the compaction keys kept through a CIni object. The remaining routines screen DBNull from
' readers and DAO fields, build SQL column lists and SELECT text, and create, link or delete DAO
' tables, fields and the Version table's values. Every routine catches errors through a
' FilterNativeException filter and logs them, so a failure yields whatever result was set so far
' rather than an exception.
Option Explicit On
Option Strict On

Imports System.Text
Imports System.Globalization
Imports System.IO
Imports JetOleDb

Public Module modDBUtils

    ''' <summary>
    ''' Jet 4.0 OLE DB connection string that ends with an empty "Data Source=", so a caller
    ''' completes it by appending the database path; the Share Deny None mode leaves the file open
    ''' to other connections.
    ''' </summary>
    Public Const gsDSN As String = "Provider=""Microsoft.Jet.OLEDB.4.0"";" & _
                                   "Jet OLEDB:Engine Type=5;" & _
                                   "Jet OLEDB:Compact Without Replica Repair=False;" & _
                                   "Jet OLEDB:Create System Database=False;" & _
                                   "Jet OLEDB:Database Locking Mode=1;" & _
                                   "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                                   "Jet OLEDB:Encrypt Database=False;" & _
                                   "Jet OLEDB:Global Bulk Transactions=1;" & _
                                   "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                                   "Jet OLEDB:Registry Path=;" & _
                                   "Jet OLEDB:SFP=False;" & _
                                   "Jet OLEDB:System database=;" & _
                                   "Extended Properties=;" & _
                                   "Mode=Share Deny None;" & _
                                   "Persist Security Info=False;" & _
                                   "Data Source="

    ''' <summary>
    ''' Section and item names for the compaction statistics; NeedToCompact reads them and
    ''' UpdateCompactedStatistics resets them, so both sides must keep using the same keys.
    ''' </summary>
    Private Const INI_SECT_COMPACT As String = "Compact Database"
    ''' <summary>
    ''' Force flag: when True, NeedToCompact asks for a compaction whatever the size;
    ''' UpdateCompactedStatistics sets it back to False after a successful compact.
    ''' </summary>
    Private Const INI_ITEM_COMPACTFORCED As String = "Force"
    ''' <summary>
    ''' File size in bytes recorded right after the last successful compact; NeedToCompact compares
    ''' the current size against it.
    ''' </summary>
    Private Const INI_ITEM_COMPACTSIZE As String = "Last file size"
    ''' <summary>
    ''' Count of compaction checks since the last successful compact; it is incremented on every
    ''' check and reset to 0, but the decision itself does not use it.
    ''' </summary>
    Private Const INI_ITEM_COMPACTCOUNT As String = "Open count"

    Private Const MAX_DB_SIZE As Long = 2000000000

    ''' <summary>
    ''' Entry point for compaction: does nothing for a missing file, otherwise checks the statistics
    ''' and compacts only when they ask for it.
    ''' </summary>
    Public Sub CompactDatabase(ByVal sDBPath As String, ByVal sINITable As String)

        Dim sPreviousError As String = String.Empty

        Try
            Dim fiDB As New FileInfo(sDBPath)

            If fiDB.Exists = False Then
                Return
            End If

            ' The statistics store is opened per database path and table, so each database keeps
            ' its own counter, flag and baseline size.
            Dim oIni As New CIni(sDBPath, sINITable)

            ' NeedToCompact has already saved the incremented open count by the time it returns,
            ' even when the answer is False.
            If NeedToCompact(oIni, INI_SECT_COMPACT, sDBPath) = True Then

                ' Release the ini before compacting.
                oIni.Dispose()

                ' Statistics are refreshed only when DBCompact returns True; after a failure the
                ' old baseline and Force flag stay, so the next call asks for a compaction again.
                If DBCompact(sDBPath) = True Then
                    oIni = New CIni(sDBPath, sINITable)
                    UpdateCompactedStatistics(oIni, INI_SECT_COMPACT, sDBPath)
                End If

            End If

            ' Disposes whichever store is current: the first one when no compaction was needed, or
            ' the one reopened after a successful compact.
            oIni.Dispose()

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            ' FilterNativeException runs as an exception filter before the stack unwinds; only
            ' when it returns True is the error logged here with sPreviousError added to the stack
            ' trace, otherwise the exception goes on to the caller.
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Sub

    ''' <summary>
    ''' Compacts the database into a sibling file, then swaps it in: original to .old, compacted
    ''' .cmp to the original name, .old deleted. nStatus records the stage reached so the catch
    ''' block knows whether the original must be put back. Returns True only when every step
    ''' including the final delete succeeded.
    ''' </summary>
    Public Function DBCompact(ByVal sPath As String) As Boolean

        Dim fiNew As FileInfo
        ' Starts as Nothing because the catch block refers to it; the catch only uses it at stage
        ' 4, when it has already been assigned.
        Dim fiOld As FileInfo = Nothing
        Dim fiDB As FileInfo
        Dim sOldPath As String
        Dim sNewPath As String
        Dim sPreviousError As String = String.Empty
        Dim nStatus As Integer

        Try
            Try
                ' Stage 0: nothing on disk has been touched yet, so a failure here is only logged.
                nStatus = 0

                fiDB = New FileInfo(sPath)

                ' A missing file ends the function with its default result of False.
                If fiDB.Exists = False Then Exit Function

                ' Example: for "app.mdb" the backup path is "app.old" and the compaction target is
                ' "app.cmp", both in the same folder as the original.
                sOldPath = Path.ChangeExtension(sPath, ".old")
                sNewPath = Path.ChangeExtension(sPath, ".cmp")

                fiOld = New FileInfo(sOldPath)
                ' Files left from an earlier run are removed first, because a rename onto an
                ' existing .old path fails.
                If fiOld.Exists Then fiOld.Delete()

                fiNew = New FileInfo(sNewPath)
                ' The compaction target must not exist beforehand, so any leftover .cmp is
                ' deleted.
                If fiNew.Exists Then fiNew.Delete()

                ' Stage 2: the engine writes a new compacted copy in version 4.0 format; the
                ' original file is still untouched if this fails.
                nStatus = 2
                goDBEngine.CompactDatabase(sPath, sNewPath, ";LANGID=0x0409;CP=1252;COUNTRY=0", dao.DatabaseTypeEnum.dbVersion40)
                ' Mono's FileInfo moves and deletes by the state it last read (missing, above): read it again.
                fiNew.Refresh()

                ' Stage 3: the original is renamed to .old; the refresh lets the later Delete and
                ' MoveTo on fiOld act on the file now there, not on the earlier "missing" state.
                nStatus = 3
                fiDB.MoveTo(sOldPath)
                fiOld.Refresh()

                ' Stage 4: the database path is now expected to be empty; any error from here
                ' until the .cmp rename finishes makes the catch block move .old back into place.
                nStatus = 4
                ' Any file still found at the original path is logged and deleted so that the
                ' rename of the compacted copy does not fail on an existing target.
                If File.Exists(sPath) = True Then
                    Log("DBCompact (I): The file " & sPath & " should not exist after renaming it to .OLD")
                    File.Delete(sPath)
                End If

                ' The compacted copy takes the original name; once this succeeds, the database
                ' path holds the compacted file.
                fiNew.MoveTo(sPath)

                ' Stage 5: if deleting the backup fails, the compacted database is already in
                ' place but the result stays False and the .old file remains until the next run
                ' deletes it.
                nStatus = 5
                fiOld.Delete()

                ' Success is set only after the backup is gone, so True means the swap finished
                ' completely.
                DBCompact = True

            Catch ex As Exception
                If nStatus = 1 Then
                    Log("")
                    Log("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                    Log("DBCompact: The database '" & sPath & "' is CORRUPT!" & vbCrLf & _
                        "It cannot be repaired: " & Err.Description)
                    Log("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                Else
                    ' Logs the stage number and the description VB placed in Err when the
                    ' exception was caught, which shows which step of the swap failed.
                    Log("DBCompact: nLabel=" & Format(nStatus) & " " & Err.Description)
                End If

                ' Rollback for stage 4: any partial file at the database path is removed and the
                ' .old backup is renamed back, leaving the uncompacted original where callers
                ' expect it; a failure here reaches the outer filter.
                If nStatus = 4 Then
                    If File.Exists(sPath) Then
                        Log("DBCompact (II): The file " & sPath & " should not exist after renaming it to .OLD")
                        File.Delete(sPath)
                    End If
                    fiOld.MoveTo(sPath)
                End If

            End Try

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ''<summary>
    ''Returns true/false if the given database requires compacting
    ''</summary>
    Public Function NeedToCompact(ByVal oINI As CIni, ByVal sSection As String, ByVal sPathDB As String) As Boolean

        ' Decides from the file size and stored statistics whether a compaction is due; it also
        ' increments and saves the open counter as a side effect on every call where the file
        ' exists.
        Dim nCount As Long
        Dim bForceCompact As Boolean
        Dim nLastSize As Long
        Dim nCurrentSize As Long
        ' Compaction is due above 1,900,000,000 bytes whatever the history, or when the file has
        ' grown to more than MIN_BENEFIT times the size recorded after the last compact.
        Const MAX_DB_LENGTH = 1900000000L
        Const MIN_BENEFIT = 6.0
        Dim sPreviousError As String = String.Empty

        Try
            Dim fiDB As New FileInfo(sPathDB)
            If fiDB.Exists = False Then
                ' A missing file never asks for a compaction and leaves the counter unchanged.
                NeedToCompact = False
                Exit Function
            End If

            ' The counter is read with 0 as the fallback and saved back right away, before the
            ' decision is made.
            nCount = oINI.LoadData(sSection, INI_ITEM_COMPACTCOUNT, 0) + 1
            oINI.SaveData(sSection, INI_ITEM_COMPACTCOUNT, nCount)
            bForceCompact = oINI.LoadData(sSection, INI_ITEM_COMPACTFORCED, False)
            nCurrentSize = fiDB.Length
            ' The baseline is read with 0 as the fallback; with no recorded size, any file larger
            ' than 0 bytes gives True below.
            nLastSize = CLng(oINI.LoadData(sSection, INI_ITEM_COMPACTSIZE, 0))

            ' "/" gives a Double, so the ratio is not truncated. Example: baseline 10,000,000
            ' bytes; a 60,000,000-byte file gives 60,000,000 / 6 = 10,000,000, which is not
            ' greater, so False; at 60,000,006 bytes the quotient is 10,000,001, so True. Or
            ' evaluates all three parts.
            NeedToCompact = bForceCompact Or nCurrentSize > MAX_DB_LENGTH Or (nCurrentSize / MIN_BENEFIT) > nLastSize

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ''<summary>
    ''When a database has been successfully compacted, use this method to update the INI file
    ''</summary>
    Public Sub UpdateCompactedStatistics(ByVal oIni As CIni, ByVal sSection As String, ByVal sPathDB As String)

        Dim nSize As Long
        Dim fiDB As FileInfo
        Dim sPreviousError As String = String.Empty

        Try
            ' Runs after a successful DBCompact with a freshly opened store; a file missing at
            ' this point leaves the statistics unchanged.
            fiDB = New FileInfo(sPathDB)
            If fiDB.Exists = False Then Exit Sub

            ' Clears the Force flag and restarts the counter so the next NeedToCompact starts from
            ' a clean state.
            oIni.SaveData(sSection, INI_ITEM_COMPACTFORCED, False)
            oIni.SaveData(sSection, INI_ITEM_COMPACTCOUNT, 0)
            nSize = fiDB.Length
            ' The compacted size becomes the baseline that the MIN_BENEFIT ratio in NeedToCompact
            ' is measured against.
            oIni.SaveData(sSection, INI_ITEM_COMPACTSIZE, nSize)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Sub

    ' Prepare a string for insertion into an SQL statement.
    Public Function SQLFixup(ByVal sStr As String) As String

        Dim sPreviousError As String = String.Empty

        Try
            ' Nothing becomes an empty string, so callers can concatenate the result without a
            ' null check.
            If sStr Is Nothing Then
                SQLFixup = ""
                Exit Function
            End If

            ' Each single quote is doubled so the text can sit inside a quoted SQL literal: O'Neil
            ' becomes O''Neil.
            SQLFixup = sStr.Replace("'", "''")
            Exit Function

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Convert a number to a string using US formatting.
    Public Function NumericToUS(ByVal fValue As Single) As String

        Dim sPreviousError As String = String.Empty

        Try
            ' CultureInfo with useUserOverride False ignores the machine's regional settings, so
            ' the decimal separator is always "." and 1234.5 gives "1234.5" on any machine.
            Dim ciUS As New CultureInfo("EN-US", False)
            NumericToUS = fValue.ToString(ciUS)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Convert a number to a string using US formatting.
    Public Function NumericToUS(ByVal dValue As Double) As String

        Dim sPreviousError As String = String.Empty

        Try
            Dim ciUS As New CultureInfo("EN-US", False)
            ' Same culture rule for Double; no number format is given, so the default general
            ' format has no thousands separators, and very large or very small values come out in
            ' exponent form.
            NumericToUS = dValue.ToString(ciUS)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Convert a number to a string using US formatting.
    Public Function NumericToUS(ByVal nValue As Integer) As String

        Dim sPreviousError As String = String.Empty

        Try
            Dim ciUS As New CultureInfo("EN-US", False)
            ' Integers give plain digits with a leading "-" when negative, with no group
            ' separators: 1234567 gives "1234567".
            NumericToUS = nValue.ToString(ciUS)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Convert a number to a string using US formatting.
    Public Function NumericToUS(ByVal cValue As Decimal) As String

        Dim sPreviousError As String = String.Empty

        Try
            Dim ciUS As New CultureInfo("EN-US", False)
            ' Decimal formatting keeps the stored scale, so 1.50D gives "1.50" rather than "1.5".
            NumericToUS = cValue.ToString(ciUS)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Convert a boolean to its US string form.
    Public Function BooleanToUS(ByVal bValue As Boolean) As String

        Dim sPreviousError As String = String.Empty

        Try
            ' Returns fixed English words that do not depend on the culture; IIf evaluates both
            ' branches, which is harmless here because both are constants.
            BooleanToUS = CStr(IIf(bValue, "True", "False"))

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Parse a US formatted string into a single.
    Public Function StringToNumericUS(ByVal sData As String) As Single

        Dim sPreviousError As String = String.Empty

        Try
            Dim ciUS As New CultureInfo("EN-US", False)
            ' NumberStyles.Any accepts thousands separators, a currency symbol, parentheses and
            ' exponents, so "1,234.5" gives 1234.5 and "(5)" gives -5; text that does not parse
            ' goes to the filter and the result stays 0.
            StringToNumericUS = Single.Parse(sData, NumberStyles.Any, ciUS)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Parse a US formatted string into a double.
    Public Function StringToDoubleUS(ByVal sData As String) As Double

        Dim sPreviousError As String = String.Empty

        Try
            Dim ciUS As New CultureInfo("EN-US", False)
            ' Same accepted forms as the Single parser but with Double precision; unparsable text
            ' leaves 0.
            StringToDoubleUS = Double.Parse(sData, NumberStyles.Any, ciUS)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Parse a US formatted string into an integer.
    Public Function StringToIntegerUS(ByVal sData As String) As Integer

        Dim sPreviousError As String = String.Empty

        Try
            Dim ciUS As New CultureInfo("EN-US", False)
            ' With NumberStyles.Any a fractional part is allowed only if it is zero: "12.0" gives
            ' 12, "1,234" gives 1234, and "12.5" raises an overflow error that leaves 0.
            StringToIntegerUS = Integer.Parse(sData, NumberStyles.Any, ciUS)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Format a date as MM/DD/YYYY HH:MM:SS.
    Public Function DateFormatToUS(ByVal dDate As DateTime) As String

        Dim sPreviousError As String = String.Empty

        Try
            ' Each part is zero-padded to a fixed width, month first, with hours from 0 to 23, so
            ' the output always has 19 characters; DateStringToUS reads these exact positions
            ' back.
            DateFormatToUS = Format(Month(dDate), "00") & "/" & _
                             Format(DateAndTime.Day(dDate), "00") & "/" & _
                             Format(Year(dDate), "0000") & " " & _
                             Format(Hour(dDate), "00") & ":" & _
                             Format(Minute(dDate), "00") & ":" & _
                             Format(Second(dDate), "00")

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Parse a date in the form MM/DD/YYYY [HH:MM:SS].
    Public Function DateStringToUS(ByVal sDate As String) As DateTime

        Dim sPreviousError As String = String.Empty

        Try
            ' Mid counts from 1: month is characters 1-2, day 4-5 and year 7-10, so the separators
            ' at positions 3 and 6 are skipped and never checked.
            Dim nMonth As Integer = Integer.Parse(Mid(sDate, 1, 2))
            Dim nDay As Integer = Integer.Parse(Mid(sDate, 4, 2))
            Dim nYear As Integer = Integer.Parse(Mid(sDate, 7, 4))
            Dim nHour As Integer
            Dim nMinute As Integer
            Dim nSecond As Integer

            ' Any text longer than ten characters is taken to carry a time at positions 12-13,
            ' 15-16 and 18-19, matching DateFormatToUS; a shorter tail makes Mid return too few
            ' digits, Parse fails, and the result stays DateTime.MinValue.
            If sDate.Length > 10 Then
                nHour = Integer.Parse(Mid(sDate, 12, 2))
                nMinute = Integer.Parse(Mid(sDate, 15, 2))
                nSecond = Integer.Parse(Mid(sDate, 18, 2))
                ' The time is added to midnight of the parsed date; a value such as hour 24 is
                ' rejected by TimeSpan and logged.
                DateStringToUS = New DateTime(nYear, nMonth, nDay).Add(New TimeSpan(nHour, nMinute, nSecond))
                Exit Function
            End If

            DateStringToUS = New DateTime(nYear, nMonth, nDay)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Strip characters that are not allowed in a table name.
    Public Function SafeTableName(ByVal sTableName As String) As String

        Dim sPreviousError As String = String.Empty

        Try
            ' Removes quote, bracket, pipe, backtick, period and exclamation characters, which Jet
            ' uses as delimiters in names: "[Order.Items]" becomes "OrderItems"; other characters,
            ' spaces included, are left as they are.
            sTableName = sTableName.Replace("'", "")
            sTableName = sTableName.Replace("""", "")
            sTableName = sTableName.Replace("[", "")
            sTableName = sTableName.Replace("]", "")
            sTableName = sTableName.Replace("|", "")
            sTableName = sTableName.Replace("`", "")
            sTableName = sTableName.Replace(".", "")
            sTableName = sTableName.Replace("!", "")

            SafeTableName = sTableName

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Return the default value if the field is null.
    Public Function ScreenForNull(ByVal oField As Object, ByVal oDefault As Object) As Object

        Dim sPreviousError As String = String.Empty

        Try
            ' Only DBNull is replaced; a Nothing argument is not DBNull and is returned unchanged.
            If IsDBNull(oField) Then
                ScreenForNull = oDefault
                Exit Function
            End If

            ScreenForNull = oField

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Parse a date in the form YYYYMMDD.
    Public Function DateStringToNS(ByVal sNSDate As String) As DateTime

        Dim sPreviousError As String = String.Empty

        Try
            ' A non-digit first character returns DateTime.MinValue as a "no date" value; an empty
            ' string fails on sNSDate(0) and is logged instead.
            If Not Char.IsDigit(sNSDate(0)) Then
                DateStringToNS = DateTime.MinValue
                Exit Function
            End If

            ' Fixed offsets: year at 0-3, month at 4-5, day at 6-7; characters after the eighth
            ' are ignored and shorter input makes Substring fail.
            Dim nYear As Integer = Integer.Parse(sNSDate.Substring(0, 4))
            Dim nMonth As Integer = Integer.Parse(sNSDate.Substring(4, 2))
            Dim nDay As Integer = Integer.Parse(sNSDate.Substring(6, 2))

            DateStringToNS = New DateTime(nYear, nMonth, nDay)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Override the default GetString() method from a data reader return a default
    ' value (or an empty string) if the field is null.
    Public Function StringScreenForNull(ByVal rd As OleDbDataReader, ByVal nOrdinal As Integer, _
                                        ByVal sDefaultValue As String) As String

        Dim sPreviousError As String = String.Empty

        Try
            ' The null check must come first because GetString throws on a DBNull column;
            ' GetString also does no conversion, so a non-text column fails and is logged.
            If rd.IsDBNull(nOrdinal) Then
                StringScreenForNull = sDefaultValue
                Exit Function
            End If

            StringScreenForNull = rd.GetString(nOrdinal)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Override the default GetString() method from a data reader return a default
    ' value (or an empty string) if the field is null.
    Public Function StringScreenForNull(ByVal rd As OleDbDataReader, ByVal sField As String, _
                                        ByVal sDefaultValue As String) As String

        Dim sPreviousError As String = String.Empty

        Try
            ' Resolves the column name to an ordinal and defers to the ordinal overload; an
            ' unknown name makes GetOrdinal fail here, so the result is Nothing.
            StringScreenForNull = StringScreenForNull(rd, rd.GetOrdinal(sField), sDefaultValue)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Override the default GetDateTime() method for a dataset and return a default
    ' value (or an epoch date) if the field is null.
    Public Function DateScreenForNull(ByVal rd As OleDbDataReader, _
                                      ByVal nOrdinal As Integer, _
                                      ByVal dDefaultValue As Date) As DateTime

        Dim sPreviousError As String = String.Empty

        Try
            ' DBNull gives the caller's default; GetDateTime is used only on a non-null value and
            ' expects a date column.
            If rd.IsDBNull(nOrdinal) Then
                DateScreenForNull = dDefaultValue
                Exit Function
            End If

            DateScreenForNull = rd.GetDateTime(nOrdinal)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Override the default GetDateTime() method for a dataset and return a default
    ' value (or an epoch date) if the field is null.
    Public Function DateScreenForNull(ByVal rd As OleDbDataReader, _
                                      ByVal sField As String, _
                                      ByVal dDefaultValue As Date) As DateTime

        Dim sPreviousError As String = String.Empty

        Try
            ' Name lookup for the date reader; an unknown column name is logged and the result
            ' stays DateTime.MinValue.
            DateScreenForNull = DateScreenForNull(rd, rd.GetOrdinal(sField), dDefaultValue)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Override the default GetInt32 method for a dataset and return a default
    ' value (or zero) if the field is null.
    Public Function Int32ScreenForNull(ByVal rd As OleDbDataReader, _
                                       ByVal nOrdinal As Integer, _
                                       ByVal nDefaultValue As Integer) As Integer

        Dim sPreviousError As String = String.Empty

        Try
            ' GetInt32 does not widen or narrow, so a Short or Double column fails even when it is
            ' not null and the result is 0.
            If rd.IsDBNull(nOrdinal) Then
                Int32ScreenForNull = nDefaultValue
                Exit Function
            End If

            Int32ScreenForNull = rd.GetInt32(nOrdinal)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function
    ' Override the default GetInt32 method for a dataset and return a default
    ' value (or zero) if the field is null.
    Public Function Int32ScreenForNull(ByVal rd As OleDbDataReader, _
                                       ByVal sField As String, _
                                       ByVal nDefaultValue As Integer) As Integer

        Dim sPreviousError As String = String.Empty

        Try
            ' Name-based form of the Int32 reader; the ordinal overload has its own handler, so
            ' errors there are logged inside it.
            Int32ScreenForNull = Int32ScreenForNull(rd, rd.GetOrdinal(sField), nDefaultValue)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Override the default GetInt16 method for a dataset and return a default
    ' value (or zero) if the field is null.
    Public Function Int16ScreenForNull(ByVal rd As OleDbDataReader, _
                                       ByVal nOrdinal As Integer, _
                                       ByVal nDefaultValue As Short) As Short

        Dim sPreviousError As String = String.Empty

        Try
            ' Reads the column as Short; as with the Int32 version, the column type must match
            ' exactly.
            If rd.IsDBNull(nOrdinal) Then
                Int16ScreenForNull = nDefaultValue
                Exit Function
            End If

            Int16ScreenForNull = rd.GetInt16(nOrdinal)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function
    ' Override the default GetInt16 method for a dataset and return a default
    ' value (or zero) if the field is null.
    Public Function Int16ScreenForNull(ByVal rd As OleDbDataReader, _
                                       ByVal sField As String, _
                                       ByVal nDefaultValue As Short) As Short

        Dim sPreviousError As String = String.Empty

        Try
            ' Name lookup for Short values; an unknown column name leaves 0.
            Int16ScreenForNull = Int16ScreenForNull(rd, rd.GetOrdinal(sField), nDefaultValue)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Override the default GetDouble method for a dataset and return a default
    ' value (or zero) if the field is null.
    Public Function DoubleScreenForNull(ByVal rd As OleDbDataReader, _
                                        ByVal nOrdinal As Integer, _
                                        ByVal nDefaultValue As Double) As Double

        Dim sPreviousError As String = String.Empty

        Try
            ' Reads the column as Double; DBNull gives the caller's default, and a non-Double
            ' column fails and leaves 0.
            If rd.IsDBNull(nOrdinal) Then
                DoubleScreenForNull = nDefaultValue
                Exit Function
            End If

            DoubleScreenForNull = rd.GetDouble(nOrdinal)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function
    ' Override the default GetDouble method for a dataset and return a default
    ' value (or zero) if the field is null.
    Public Function DoubleScreenForNull(ByVal rd As OleDbDataReader, _
                                        ByVal sField As String, _
                                        ByVal nDefaultValue As Double) As Double

        Dim sPreviousError As String = String.Empty

        Try
            ' Name-based wrapper for Double columns; the behaviour is the same as the ordinal
            ' overload once the name is resolved.
            DoubleScreenForNull = DoubleScreenForNull(rd, rd.GetOrdinal(sField), nDefaultValue)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Build a list of column names, prefixed by the tables to which the columns belong.
    Public Sub BuildSQLColumnList(ByVal asSourceCols() As String, ByVal asDestCols() As String, _
                                  ByVal asTables() As String, ByVal bSameColumns As Boolean, _
                                  ByRef sColumnList As String)

        Dim asCol() As String
        Dim i As Integer
        Dim j As Integer

        Dim sPreviousError As String = String.Empty

        Try
            ' Each entry is "Table.Column" and is split on "."; the column is used only when its
            ' table part matches an entry in asTables, compared with case-sensitive CompareTo.
            ' Output is appended to the caller's existing sColumnList.
            For i = 0 To asSourceCols.Length - 1

                ' Split the column name from the table name.
                asCol = asSourceCols(i).Split(".".ToCharArray)

                ' See if the table names is one of the desired tables.
                For j = 0 To asTables.Length - 1

                    If asCol(0).CompareTo(asTables(j)) = 0 Then

                        ' Example: asSourceCols {"Orders.Id","Cust.Name"} and asTables {"Orders"}
                        ' give "Orders.[Id]" when bSameColumns is True, or "[OrderId]" if
                        ' asDestCols(0) is "OrderId". A table listed twice in asTables adds the
                        ' column twice.
                        If bSameColumns Then

                            sColumnList = sColumnList & SQLFixup(asCol(0).ToString) & ".[" & _
                                          SQLFixup(asCol(1).ToString) & "],"

                        Else
                            ' Use the destination columns.

                            sColumnList = sColumnList & "[" & SQLFixup(asDestCols(i).ToString) & "],"

                        End If

                    End If

                Next

            Next

            ' Drops the trailing comma; if nothing was appended and sColumnList started empty,
            ' Substring gets length -1 and the error is logged, leaving the string empty.
            sColumnList = sColumnList.Substring(0, sColumnList.Length - 1)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Sub

    ''' <summary>
    ''' Appends every key in asColumnKey, then, for each row, the trimmed values at the positions in
    ''' anColumnPosn, each as " [name],". A value equal to the first key is skipped so it is not
    ''' listed twice: keys {"ID"} with row values "Name" and "ID" give " [ID], [Name]". Key names
    ''' are not passed through SQLFixup but row values are; a DBNull cell fails in CStr and is
    ''' logged.
    ''' </summary>
    Public Sub BuildSQLColumnList(ByVal drcSelectRows As DataRowCollection, ByVal anColumnPosn() As Integer, _
                                  ByVal asColumnKey() As String, ByRef sColumnList As String)

        Dim sPreviousError As String = String.Empty

        Dim drRow As DataRow
        Dim i As Integer
        Dim j As Integer
        Dim str As String

        Try
            For j = 0 To asColumnKey.Length - 1

                sColumnList = sColumnList & " [" & asColumnKey(j) & "],"

            Next

            For i = 0 To drcSelectRows.Count - 1

                drRow = drcSelectRows(i)

                For j = 0 To anColumnPosn.Length - 1

                    str = CStr(drRow(anColumnPosn(j))).Trim

                    If (str.CompareTo(asColumnKey(0)) <> 0) Then
                        sColumnList = sColumnList & " [" & SQLFixup(str) & "],"
                    End If

                Next

            Next

            sColumnList = sColumnList.Substring(0, sColumnList.Length - 1)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Sub

    ' Outputs an SQL statement to select all specified columns from all tables
    ' joined by the given key, with the specified filter and ordering conditions.
    Public Function BuildOrderSelectQuery(ByVal asTables() As String, ByVal sColumnList As String, _
                                          ByVal sFunKey As String, ByVal sFilterCondition As String, _
                                          ByVal sOrderCondition As String, ByRef sOrderStmt As String) As Boolean

        Dim sTmp As String
        Dim i As Integer

        Dim sPreviousError As String = String.Empty

        Try
            ' An empty table array returns False and leaves sOrderStmt as it was.
            If asTables.Length < 1 Then
                Return False
            End If

            sTmp = String.Empty
            sTmp = asTables(0)

            ' Tables are chained so each one joins to the previous entry on the same key column:
            ' {"A","B","C"} with key "K" gives "A INNER JOIN B ON A.K=B.K INNER JOIN C ON
            ' B.K=C.K"; empty entries after the first are not joined.
            For i = 1 To asTables.Length - 1

                If asTables(i).Length > 0 Then

                    sTmp = sTmp & " INNER JOIN " & asTables(i) & " ON " & _
                                  asTables(i - 1) & "." & sFunKey & "=" & _
                                  asTables(i) & "." & sFunKey
                End If

            Next

            ' An empty column list selects all columns; sColumnList is ByVal, so the caller's
            ' string is not changed.
            If sColumnList.Length = 0 Then
                sColumnList = " * "
            End If

            ' Select all stations for the selected route.
            sOrderStmt = "SELECT " & sColumnList & " FROM " & sTmp

            ' Add the filter condition if necessary.
            If sFilterCondition.Length > 0 Then
                ' The condition is inserted as given, so any literals inside it must already be
                ' escaped, for example with SQLFixup.
                sOrderStmt = sOrderStmt & " WHERE " & sFilterCondition
            End If

            ' Add the ordering condition.
            If sOrderCondition.Length > 0 Then
                ' ORDER BY is appended after WHERE, which is the order SQL requires.
                sOrderStmt = sOrderStmt & " ORDER BY " & sOrderCondition
            End If

            Return True

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Outputs an SQL statement to select all specified columns from all tables
    ' joined by the given key, with the specified filter condition.
    Public Function BuildSelectQuery(ByVal asTables() As String, ByVal sColumnList As String, _
                                     ByVal sFunKey As String, ByVal sFilterCond As String, _
                                     ByRef sSQL As String) As Boolean

        Dim sTables As String
        Dim i As Integer

        Dim sPreviousError As String = String.Empty

        Try
            ' Builds the same join chain as BuildOrderSelectQuery but with no ORDER BY; an empty
            ' table array returns False and sSQL is not assigned.
            If asTables.Length < 1 Then
                Return False
            End If

            sTables = String.Empty
            sTables = asTables(0)

            For i = 1 To asTables.Length - 1

                If asTables(i).Length > 0 Then

                    sTables = sTables & " INNER JOIN " & asTables(i) & " ON " & _
                                  asTables(i - 1) & "." & sFunKey & "=" & _
                                  asTables(i) & "." & sFunKey
                End If

            Next

            If sColumnList.Length = 0 Then
                sColumnList = " * "
            End If

            ' Add a filter condition if necessary.
            If sFilterCond.Length > 0 Then
                ' The WHERE prefix is added to the local ByVal copy, so an empty filter adds
                ' nothing to the statement.
                sFilterCond = " WHERE " & sFilterCond
            End If

            sSQL = "SELECT " & sColumnList & " FROM " & sTables & sFilterCond

            Return True

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    'Check if a column name is a key to a table or not.
    Public Function IsKeyColumn(ByVal sColumnName As String, ByVal asKeyList() As String) As Boolean

        Dim i As Integer

        Dim sPreviousError As String = String.Empty

        Try
            ' Uses CompareTo, which is case-sensitive, so "id" does not match "ID"; an empty key
            ' list returns False.
            For i = 0 To asKeyList.Length - 1

                If sColumnName.CompareTo(asKeyList(i)) = 0 Then
                    Return True
                End If

            Next

            Return False

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Add a description to a field in a database.
    <CLSCompliant(False)> _
    Public Sub SetDBFieldDescription(ByVal fldField As dao.Field, ByVal sDescription As String)

        Dim i As Integer
        Dim prop As dao.Property
        Dim sPreviousError As String = String.Empty

        Try
            ' DAO members are reached through the dao._Field interface, and collections are
            ' indexed with Object. The Description property does not exist on a field until it is
            ' created, so the existing properties are searched case-insensitively first and the
            ' value is set in place if one is found.
            For i = 0 To CType(fldField, dao._Field).Properties.Count - 1

                If LCase(CType(fldField, dao._Field).Properties(CType(i, Object)).Name) = "description" Then
                    CType(fldField, dao._Field).Properties(CType(i, Object)).Value = sDescription
                    Exit Sub
                End If

            Next

            ' No Description property was found, so one is created as text with the value and
            ' appended; Missing.Value fills the optional DDL argument.
            prop = CType(fldField, dao._Field).CreateProperty("Description", _
                dao.DataTypeEnum.dbText, sDescription, System.Reflection.Missing.Value)
            CType(fldField, dao._Field).Properties.Append(prop)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Sub

    'Does a table exist already with sTable name
    <CLSCompliant(False)> _
    Public Function DAOTableExists(ByVal oDB As dao.Database, ByVal sTable As String) As Boolean

        Dim i As Integer

        Dim sPreviousError As String = String.Empty

        Try
            ' Linear, case-insensitive search through every TableDef, system tables included;
            ' "orders" matches "Orders".
            For i = 0 To CType(oDB, dao._Database).TableDefs.Count - 1

                If String.Compare(CType(oDB, dao._Database).TableDefs(CObj(i)).Name, sTable, True) = 0 Then
                    Return True
                End If
            Next

            Return False

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Does the given field exist in the table?
    <CLSCompliant(False)> _
    Public Function DAOFieldExists(ByVal oDB As dao.Database, ByVal sTable As String, _
                                   ByVal sField As String) As Boolean

        Dim i As Integer

        Dim sPreviousError As String = String.Empty

        Try

            ' List all of the fields in all of the tables of the database.
            For i = 0 To CType(oDB, dao._Database).TableDefs.Count - 1

                If StrComp(CType(oDB, dao._Database).TableDefs(CObj(i)).Name, sTable, CompareMethod.Text) = 0 Then
                    Return DAOFieldExists(oDB.TableDefs(CType(i, Object)), sField)
                End If

            Next

            Return False

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function
    <CLSCompliant(False)> _
    Public Function DAOFieldExists(ByVal oTD As dao.TableDef, ByVal sField As String) _
             As Boolean

        Dim nFieldIndex As Integer
        Dim sPreviousError As String = String.Empty

        Try
            ' Field names are compared with StrComp in text mode, so the match ignores case.
            For nFieldIndex = 0 To CType(oTD, dao._TableDef).Fields.Count - 1
                If StrComp(CType(oTD, dao._TableDef).Fields(CObj(nFieldIndex)).Name, sField, CompareMethod.Text) = 0 Then
                    Return True
                End If
            Next

            Return False

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function
    ' Select a field already in the table.
    <CLSCompliant(False)> _
    Public Sub DAOCreateField(ByVal oDB As dao.Database, ByVal sTable As String, ByVal sField As String, _
                              ByVal nType As dao.DataTypeEnum, ByVal bRequired As Boolean, _
                              ByVal oDefaultValue As Object)

        Dim oNewField As dao.Field
        Dim oTD As dao.TableDef

        Dim sPreviousError As String = String.Empty

        Try

            ' A missing table makes the call a silent no-op, with nothing logged.
            If DAOTableExists(oDB, sTable) = False Then
                Exit Sub
            End If

            oTD = oDB.TableDefs(CType(sTable, Object))

            ' An existing field of the same name is deleted first, which drops its data, so the
            ' new definition replaces it instead of failing on a duplicate name.
            If DAOFieldExists(oDB, sTable, sField) Then
                oTD.Fields.Delete(sField)
            End If

            oNewField = CType(oTD, dao._TableDef).CreateField(CType(sField, Object), CType(nType, Object))
            CType(oNewField, dao._Field).Required = bRequired
            CType(oNewField, dao._Field).DefaultValue = oDefaultValue

            ' Appending to the Fields of a table already stored in the database adds the column at
            ' once.
            CType(oTD, dao._TableDef).Fields.Append(oNewField)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Sub
    ' Create a new text field.
    <CLSCompliant(False)> _
    Public Sub CreateDBFieldText(ByVal tbTable As dao.TableDef, ByVal sName As String, _
                                 ByVal nSize As Integer, ByVal bRequired As Boolean, _
                                 ByVal sDefaultValue As String)

        Dim fldDBField As dao.Field
        Dim sPreviousError As String = String.Empty

        Try
            ' Creates and appends a sized text field; there is no existence check, so a duplicate
            ' name fails at Append and is logged.
            fldDBField = CType(tbTable, dao._TableDef).CreateField(CType(sName, Object), dao.DataTypeEnum.dbText)
            CType(fldDBField, dao._Field).Required = bRequired
            CType(fldDBField, dao._Field).Size = nSize
            CType(fldDBField, dao._Field).DefaultValue = sDefaultValue

            CType(tbTable, dao._TableDef).Fields.Append(fldDBField)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Sub

    ' Create a new field.
    <CLSCompliant(False)> _
    Public Sub CreateDBField(ByVal tbTable As dao.TableDef, ByVal sName As String, _
                             ByVal nType As dao.DataTypeEnum, ByVal bRequired As Boolean, _
                             ByVal oDefaultValue As Object)

        Dim fldDBField As dao.Field
        Dim sPreviousError As String = String.Empty

        Try
            fldDBField = CType(tbTable, dao._TableDef).CreateField(CType(sName, Object), CType(nType, Object))

            CType(fldDBField, dao._Field).Required = bRequired

            ' If this is a 'date' field, make sure the date format is consistent.
            If nType = dao.DataTypeEnum.dbDate And IsDate(oDefaultValue) Then
                CType(fldDBField, dao._Field).DefaultValue = DateFormatToUS(CType(oDefaultValue, Date))
            Else
                CType(fldDBField, dao._Field).DefaultValue = oDefaultValue
            End If

            CType(tbTable, dao._TableDef).Fields.Append(fldDBField)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Sub
    ' Define a linked table.
    <CLSCompliant(False)> _
    Public Sub DAOCreateLinkedTable(ByVal oDB As dao.Database, ByVal sLocalTable As String, _
                             ByVal sRemoteTable As String, ByVal sDataBasePath As String)
        Dim oNewTable As dao.TableDef
        Dim sPreviousError As String = String.Empty

        Try
            ' An existing local table of the same name is deleted first, along with any local data
            ' it held, so the link can take its name.
            If DAOTableExists(oDB, sLocalTable) Then
                oDB.TableDefs.Delete(sLocalTable)
            End If

            oNewTable = oDB.CreateTableDef(sLocalTable)

            ' A Connect string of ";DATABASE=" plus a path links to a table in another Jet
            ' database; SourceTableName names the table there, and Append creates the link.
            CType(oNewTable, dao._TableDef).Connect = ";DATABASE=" & sDataBasePath
            CType(oNewTable, dao._TableDef).SourceTableName = sRemoteTable

            oDB.TableDefs.Append(oNewTable)

            oNewTable = Nothing

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Sub

    ' Delete a table from the database.
    <CLSCompliant(False)> _
    Public Sub DAODeleteTable(ByVal oDB As dao.Database, ByVal sTable As String)
        Dim sPreviousError As String = String.Empty

        Try
            ' Checking first means a missing table is skipped instead of raising a DAO error.
            If DAOTableExists(oDB, sTable) Then
                oDB.TableDefs.Delete(sTable)
            End If

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Sub

    ' Create a new table and return a def.
    <CLSCompliant(False)> _
    Public Function DAOCreateTable(ByVal oDB As dao.Database, _
                                   ByVal sTableName As String) As dao.TableDef
        Dim ncolsTable As dao.TableDef
        Dim sPreviousError As String = String.Empty

        Try
            ' Any table of that name is dropped, then a new TableDef is returned that is not yet
            ' in oDB.TableDefs; fields can be added with CreateDBField or CreateDBFieldText before
            ' the caller appends it.
            If DAOTableExists(oDB, sTableName) Then
                oDB.TableDefs.Delete(sTableName)
            End If

            ncolsTable = oDB.CreateTableDef(sTableName)

            DAOCreateTable = ncolsTable

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ' Transfer a value from a source field to a destination field.
    <CLSCompliant(False)> _
    Public Sub DAOCopyField(ByVal rsDest As dao.Recordset, ByVal rsSource As dao.Recordset, _
                            ByVal sDestField As String, ByVal sSourceField As String)

        Dim sPreviousError As String = String.Empty

        Try
            ' Text columns are handled separately so the value can be cut to the destination's
            ' declared size and a null can become text; other types get 0 for null.
            If CType(rsSource.Fields(CObj(sSourceField)), dao._Field).Type = dao.DataTypeEnum.dbText Then
                Dim sData As String

                ' Sizes compared are the declared column sizes: with source size 50 and
                ' destination size 20, a 26-character value keeps its first 20 characters.
                If CType(rsSource.Fields(CObj(sSourceField)), dao._Field).Size > CType(rsDest.Fields(CObj(sDestField)), dao._Field).Size Then
                    sData = Microsoft.VisualBasic.Left( _
                            CStr(ScreenForNull(CType(rsSource.Fields(CObj(sSourceField)), dao._Field).Value, "")), _
                            CType(rsDest.Fields(CObj(sDestField)), dao._Field).Size)
                Else
                    sData = CStr(ScreenForNull(CType(rsSource.Fields(CObj(sSourceField)), dao._Field).Value, ""))
                End If

                ' If the screen for null returns a "" then replace that with a space since
                ' the column may have the 'no zero length string' flag set.
                If sData = "" Then
                    sData = " "
                End If

                ' Assigning a field value needs rsDest to be in Edit or AddNew mode; this routine
                ' does not call Update, so the caller must.
                CType(rsDest.Fields(CObj(sDestField)), dao._Field).Value = sData

            Else
                CType(rsDest.Fields(CObj(sDestField)), dao._Field).Value = _
                    ScreenForNull(CType(rsSource.Fields(CObj(sSourceField)), dao._Field).Value, 0)
            End If

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Sub

    <CLSCompliant(False)> _
    Public Sub DAOCopyFields(ByVal rsSrc As dao.Recordset, ByVal rsDst As dao.Recordset)

        Dim sPreviousError As String = String.Empty

        Try
            ' Copies every source field into the destination field with the same name, nulls
            ' included; a name missing in the destination stops the loop there, leaving the fields
            ' before it already copied.
            For Each field As dao.Field In rsSrc.Fields

                rsDst.Fields(field.Name).Value = rsSrc.Fields(field.Name).Value
            Next

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Sub
    ' Set the zero length attribute on a text field.
    <CLSCompliant(False)> _
    Public Sub DAOFieldAllowZero(ByVal ds As dao.Database, ByVal sTableName As String, _
                                 ByVal sFieldName As String, ByVal bAllowZero As Boolean)

        Dim sPreviousError As String = String.Empty

        Try
            ' AllowZeroLength decides whether an empty string is accepted in a text field;
            ' DAOCopyField writes a space instead of "" for the case where it is False.
            ds.TableDefs(CType(sTableName, Object)).Fields(CType(sFieldName, Object)).AllowZeroLength = bAllowZero

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Sub

    ' Create a primary key for a table.
    <CLSCompliant(False)> _
    Public Sub CreatePrimaryKey(ByRef db As dao.Database, ByVal sTableName As String, ByRef asFields() As String)
        Dim i As Integer
        Dim sPreviousError As String = String.Empty
        Dim ssql As String

        Try
            ' Builds a Jet DDL statement: fields {"A","B"} on table Orders give "Alter Table
            ' Orders Add Primary Key ([A], [B]) PrimaryKey". The loop adds every field except the
            ' last with a trailing comma, and the last one closes the list.
            ssql = "Alter Table " & sTableName & " Add Primary Key ("

            For i = 0 To asFields.Length - 2
                ssql = ssql & "[" & asFields(i) & "], "
            Next

            ' A single field skips the loop; an empty array makes the index -1 fail, which is
            ' logged.
            ssql = ssql & "[" & asFields(asFields.Length - 1) & "]) PrimaryKey"
            db.Execute(ssql)

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the Version table and reads Number from the record it is positioned on, the first one;
    ''' a null gives "", and an empty table fails with no current record, which is logged and leaves
    ''' Nothing.
    ''' </summary>
    Public Function GetVersionNumber(ByVal db As dao.Database) As String

        Dim rs As dao.Recordset

        Dim sPreviousError As String = String.Empty

        Try

            rs = db.OpenRecordset("Version")

            GetVersionNumber = CStr(ScreenForNull(rs.Fields("Number").Value, ""))

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

    ''<summary>
    ''Set the version number of the VERSION table
    ''</summary>
    Public Sub SetVersionNumber(ByVal db As dao.Database, ByVal sVersion As String)

        Dim rs As dao.Recordset

        Dim sPreviousError As String = String.Empty

        Try

            ' Edit, assignment and Update must come in this order for DAO to write the change;
            ' only the first record of Version is changed.
            rs = db.OpenRecordset("Version")

            rs.Edit()
            rs.Fields("Number").Value = sVersion
            rs.Update()

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Sub

    ''' <summary>
    ''' Databases whose Version table lacks a Content column give 0 instead of an error; a null
    ''' Content also gives 0, and other values go through CInt.
    ''' </summary>
    Public Function GetContentNumber(ByVal db As dao.Database) As Integer

        Dim rs As dao.Recordset

        Dim sPreviousError As String = String.Empty

        Try

            If DAOFieldExists(db, "Version", "Content") Then

                rs = db.OpenRecordset("Version")

                GetContentNumber = CInt(ScreenForNull(rs.Fields("Content").Value, 0))
            Else
                GetContentNumber = 0
            End If

        Catch odbcEx As Exception When FilterNativeException(IntPtr.Zero, _
                                                             sPreviousError)
            LogError(odbcEx, Err.Number, Err.Description, _
                     odbcEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPreviousError, False)
        End Try

    End Function

End Module
