' Keeps typed settings, grouped by section and item, in a two-level case-insensitive SortedList,
' and in database mode mirrors each write to a DAO table that has one column per value kind.
' Initialize and Init open or create the database and table, and BuildDataList then loads every
' row into memory. From then on the LoadData overloads read only memory through LoadTypedData, and
' the SaveData overloads go through SaveTypedData, which updates memory first and then the
' recordset. Delete and copy methods change the table with SQL, requery the recordset and then
' patch the memory lists. Shared helpers read and write plain INI files apart from any instance
' state, and nearly every public member logs filtered exceptions through LogError and returns its
' type's default value.
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization

<Serializable(), _
  ComClass("4581A585-F5FC-4426-B13B-DABC7CA6D897", "C7814A25-245C-42F2-AEA8-49E358F94E21")> _
Partial Public Class CIni
  Implements IComparable, ISerializable
  Implements INSINI
  Implements INSDisplaySettings

  '--- increment this when Init and/or CreateIniDatabase is modified
  Public Const INI_VERSION As String = "2005 R1"

  ''' <summary>
  ''' Section and item of the row that CreateINITable inserts into each table it creates, holding
  ''' INI_VERSION as text; BuildDataList loads it like any other item, so LoadData("Default",
  ''' "Version", "") returns it.
  ''' </summary>
  Private Const DEFAULT_SECTION As String = "Default"
  Private Const DEFAULT_ITEM_VERSION As String = "Version"

#Region "Module Variables"

  '----- Used to Identify Type of Data Store
  Private Enum enuIniType
    ''' <summary>
    ''' The integer of each member is what goes into the Type column and what BuildDataList casts
    ''' back, so the order must stay fixed: None 0, Boolean 1, Date 2, Long 3, String 4, Single 5,
    ''' Double 6, Currency 7, Blob 8. Rows with Type 0 are skipped on load.
    ''' </summary>
    enuIniNone = 0
    enuIniBoolean
    enuIniDate
    ''' <summary>
    ''' Byte, Integer and Long values all use this tag; SaveTypedData writes them through CInt into
    ''' the DataLong column.
    ''' </summary>
    enuIniLong
    enuIniString
    enuIniSingle
    enuIniDouble
    enuIniCurrency
    ''' <summary>
    ''' Byte arrays, written unchanged into the LONGBINARY DataBlob column.
    ''' </summary>
    enuIniBlob
  End Enum

  ' Data stored key = Section, Data = SortedList
  Private mcolData As SortedList

  '----- Database storage
  Private mbDatabase As Boolean = False ' Database or memory
  ''' <summary>
  ''' Open database for the table; Cleanup closes it only when it was not handed in from outside.
  ''' </summary>
  Private moDB As dao.Database = Nothing
  ''' <summary>
  ''' Dynaset over the whole table ordered by Section and Item. BuildDataList reads it to EOF, and
  ''' SaveTypedData positions it with FindFirst before Edit or AddNew, so any SQL that changes the
  ''' table is followed by Requery.
  ''' </summary>
  Private mrsData As dao.Recordset = Nothing
  ''' <summary>
  ''' Survives Cleanup, which lets Reload reopen the same file after Dispose; when it is empty,
  ''' Reload does nothing.
  ''' </summary>
  Private msDatabasePath As String = ""
  Private msTable As String = ""
  ''' <summary>
  ''' Engine used by DatabaseOpen, ConnectDB and CreateDatabase; Init replaces it with its argument
  ''' or goDBEngine, and Cleanup sets it to Nothing.
  ''' </summary>
  Private moDBEngine As dao.DBEngine = goDBEngine
  ''' <summary>
  ''' True when Init received an already open Database; Cleanup then drops the reference without
  ''' closing it, and SwitchToMemory and SwitchToDB return at once.
  ''' </summary>
  Private mbExternalDatabase As Boolean = False
  ''' <summary>
  ''' Passed as ";pwd=" by DatabaseOpen; ConnectDB passes it only when it is not empty.
  ''' </summary>
  Private msPassword As String = ""

#End Region

  '-> 07/20/2005
  Public Shared mnLoadCount As Long
  ''' <summary>
  ''' Shared by all instances: mnLoadCount grows on each LoadTypedData call, defaults included,
  ''' while mnSaveCount grows only after a recordset Update, so saves made in memory-only mode are
  ''' not counted.
  ''' </summary>
  Public Shared mnSaveCount As Long

#Region "API Declarations"

  ' Get and Save to INI files

#If False Then ' kernel32 is not here: GPPS and WPPS are managed, in OTUtility2008's CIni
  ''' <summary>
  ''' Excluded from compilation by #If False; the declaration records the argument order that the
  ''' GPPS calls below use: section, item, default, receiving buffer, buffer size, file path.
  ''' </summary>
  Private Declare Function GPPS Lib "kernel32" _
        Alias "GetPrivateProfileStringA" _
        (ByVal sSection As String, _
         ByVal sItem As String, _
         ByVal sDefault As String, _
         ByVal lpReturnedString As String, _
         ByVal nSize As Integer, _
         ByVal lpFileName As String) As Integer

  ''' <summary>
  ''' Also excluded; WPPS takes section, item, new value and file path, and SaveStringToIni treats a
  ''' zero return as failure.
  ''' </summary>
  Private Declare Function WPPS Lib "kernel32" _
        Alias "WritePrivateProfileStringA" _
        (ByVal sSection As String, _
         ByVal sItem As String, _
         ByVal sNewValue As String, _
         ByVal lpFileName As String) As Integer
#End If

#End Region

#Region "Dispose"

  ''' <summary>
  ''' Releases the recordset, database and in-memory data through Cleanup; msDatabasePath, msTable
  ''' and mbDatabase keep their values, which Reload relies on to reopen the same table.
  ''' </summary>
  Public Sub Dispose() Implements INSINI.Dispose
    Dim sNativeInfo As String = String.Empty
    Try
      Cleanup()

    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

#End Region

#Region "Shared Methods"

  ''' <summary>
  ''' Reads one value from an INI file, with no use of instance state; the result is cut at the
  ''' first null character and trimmed. When a logged exception is caught, the function returns
  ''' Nothing.
  ''' </summary>
  Public Shared Function LoadStringFromIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal sDefault As String) As String
    Const MY_MAX_STRING As Integer = 50

    '----- Get an item from the .INI file with default value
    ' sPath     path and filename of ini file
    ' sSection  application to read from INI file (eg. "uSoftware")
    ' sItem     item to be read from INI file. (eg "cSoundBite")
    ' sDefault  default to be returned if not found
    ' I.e. Returns setting from section "Software", field "soft1" as set in the file INI29.INI
    Dim size As Integer
    Dim sz As String
    Dim code As Integer
    Dim sNativeInfo As String = String.Empty

    Try
      ' The buffer grows by 50 characters per pass (50, 100, 150, ...) until the returned count is
      ' below size minus 1. A count of 49 with a 50-character buffer is treated as possibly cut
      ' off, so a second pass with 100 runs; a 60-character value then returns 60 and the loop
      ' ends.
      Do
        '   receiving string with size
        size = size + MY_MAX_STRING

        '   create string with length and fill with null chars
        sz = New String(Microsoft.VisualBasic.Chr(0), size)

        ' call API GetPrivateProfileString
        code = GPPS(sSection, sItem, sDefault, sz, size, sPath)

        ' loop until receiving buffer is large enough
      Loop Until code < size - 1

      ' CString drops the unused tail of null characters, and Trim$ then removes surrounding
      ' spaces, so a stored " abc " comes back as "abc".
      Return Trim$(CString(sz))

    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' The default goes to the file read as the text "True" or "False", so a missing item yields the
  ''' default's text and round-trips to the same Boolean.
  ''' </summary>
  Public Shared Function LoadStringBooleanFromIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal bDefault As Boolean) As Boolean
    Dim sTemp As String
    Dim bResult As Boolean
    Dim sNativeInfo As String = String.Empty
    '   if found StrComp returns 0  if bDefault = True then set sTemp = "True" 
    '   in IIf function and tests that are result is 0 for compare
    Try
      sTemp = LoadStringFromIni(sPath, sSection, sItem, CStr(IIf(bDefault, "True", "False")))
      ' Only text equal to "true", ignoring case, gives True; "1", "yes" or any other text gives
      ' False.
      bResult = (StrComp(sTemp, "True", CompareMethod.Text) = 0)
      Return bResult
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' Reads every key name of a section by passing a null item to GPPS, then fetches each value with
  ''' LoadStringFromIni into a case-insensitive SortedList.
  ''' </summary>
  Public Shared Function LoadSectionFromIni(ByVal sPath As String, ByVal sSection As String, ByVal sDefault As String) As SortedList
    Const MY_MAX_STRING As Integer = 50

    '-> if return NOTHING -> have error (11/11/2004)
    ' [SectionName]
    ' key1=value
    ' key2=value

    Dim size As Integer
    Dim sz As String
    Dim code As Integer, lenRet As Integer
    Dim strItems() As String
    Dim i As Integer
    Dim sNativeInfo As String = String.Empty

    Try
      Dim collItems As New SortedList(New CaseInsensitiveComparer())

      ' Same growing buffer as LoadStringFromIni, but the loop stops only when the count is below
      ' size minus 2: with a 50-character buffer, a count of 48 still triggers another pass.
      Do
        '   receiving string with size
        size = size + MY_MAX_STRING

        '   create string with length and fill with null chars
        sz = New String(Microsoft.VisualBasic.Chr(0), size)

        ' call API GetPrivateProfileString
        lenRet = GPPS(sSection, vbNullString, sDefault, sz, size, sPath)

        ' loop until receiving buffer is large enough
      Loop Until lenRet < size - 2

      ' Keeps lenRet - 1 characters before splitting on null. If the buffer starts "a", NUL, "bb",
      ' NUL and lenRet is 5, this keeps "a", NUL, "bb", and Split yields "a" and "bb" with no
      ' empty final entry.
      sz = Left(sz, lenRet - 1)

      strItems = Split(sz, vbNullChar)

      For i = 0 To strItems.GetLength(0) - 1
        ' SortedList.Add throws ArgumentException on a duplicate key, and with the
        ' case-insensitive comparer "Key" and "key" count as duplicates. Each value costs one more
        ' GPPS read.
        collItems.Add(strItems(i), LoadStringFromIni(sPath, sSection, strItems(i), sDefault))
      Next

      Return collItems

    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' Returns the text before the first null character, or the whole string when there is none: "ab"
  ''' followed by two nulls becomes "ab".
  ''' </summary>
  Private Shared Function CString(ByVal sz As String) As String
    Dim iPos As Integer
    '   get string
    iPos = InStr(sz, vbNullChar)
    If iPos > 0 Then
      sz = Left$(sz, iPos - 1)
    End If
    Return sz
  End Function

  ''' <summary>
  ''' Writes one value to an INI file. A zero return from WPPS counts as failure: LastDllError 5
  ''' raises the read-only message, any other code raises a message with that number, and the raised
  ''' error reaches the filtered Catch below.
  ''' </summary>
  Public Shared Sub SaveStringToIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal sValue As String)
    Dim nCode As Long
    Dim sNativeInfo As String = String.Empty
    '   save value to INI
    Try
      nCode = WPPS(sSection, sItem, sValue, sPath)
      If nCode = 0 Then
        If Err.LastDllError = 5 Then
          Err.Raise(-1, "CIni.SaveStringToIni", "Access denied!" & vbCrLf & vbCrLf & "Is the file " & sPath & " read-only?")
        Else
          '-> 08/02/06
          Err.Raise(-1, "CIni.SaveStringToIni", "Failed to save to " & sPath & " with error code " & CStr(Err.LastDllError) & ".")
        End If
      End If
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' Writes the text "True" or "False", the exact words LoadStringBooleanFromIni tests for.
  ''' </summary>
  Public Shared Sub SaveStringBooleanToIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal bNewValue As Boolean)
    Dim sNativeInfo As String = String.Empty
    Try
      SaveStringToIni(sPath, sSection, sItem, CStr(IIf(bNewValue, "True", "False")))
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

#End Region

#Region "Public Methods"

  '------------------------------ Set up storage methods

  Public Sub SwitchToMemory()
    ' Closes the recordset and database and clears path and table but keeps mcolData, so later
    ' loads and saves act on memory alone and SaveTypedData stops at its mbDatabase check. For an
    ' external database nothing changes.
    Dim sNativeInfo As String = String.Empty
    Try
      '   m1/3/03  One argument would have complained in VB6
      If mbExternalDatabase Then
        Return
      End If
      If Not mrsData Is Nothing Then
        mrsData.Close()
        mrsData = Nothing
      End If

      If Not moDB Is Nothing Then
        moDB.Close()
        moDB = Nothing
      End If
      mbDatabase = False
      msDatabasePath = ""
      msTable = ""
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub


  ''' <summary>
  ''' Moves the current in-memory data into sTable of sPath and replaces whatever that table held.
  ''' The old list is kept in oData and mcolData starts empty; ConnectDB then sets mbDatabase so
  ''' DropTable is allowed. DropTable also disposes the object, after which Initialize recreates the
  ''' file and table with its version row and reloads it. Each kept item is then written back
  ''' through SaveTypedData. Without oData, the Dispose inside DropTable would lose the items before
  ''' they were written.
  ''' </summary>
  Public Sub SwitchToDB(ByVal sPath As String, ByVal sTable As String)
    '   m1/3/03  One argument would have complained in VB6
    '10/15/2004 - DBEngine is new information to this, so keep it (m3.3.20)
    Dim sNativeInfo As String = String.Empty
    Try
      If mbExternalDatabase Then
        Return
      End If

      Dim oData As System.Collections.SortedList
      Dim oData2 As System.Collections.SortedList
      Dim eType As enuIniType
      Dim i As Integer, j As Integer
      Dim vData As Object
      Dim sKey As String
      Dim sKey2 As String

      '   keep data
      oData = mcolData
      '   create new data
      mcolData = New SortedList(New CaseInsensitiveComparer())

      '   Add data to DB
      '   turn on DB mode
      '   open DB and recordset
      ConnectDB(sPath, sTable)

      '   clean database
      DropTable()

      ''   create DB
      If mbExternalDatabase Then
        Initialize(sPath, sTable, vbNullString, moDB, goDBEngine)
      Else
        Initialize(sPath, sTable)
      End If

      '   save items in new database
      For i = 0 To oData.Count - 1
        ' A kept Default/Version item meets the version row that Initialize just loaded, so
        ' SaveTypedData takes its update path and overwrites that row.
        oData2 = oData.GetByIndex(i)
        sKey2 = CStr(oData.GetKey(i))
        For j = 0 To oData2.Count - 1
          sKey = CStr(oData2.GetKey(j))
          vData = oData2.GetByIndex(j)
          ' The tag comes from the value's runtime type: Byte, Int32 and Int64 share enuIniLong,
          ' Decimal becomes enuIniCurrency, and any type not listed, such as Int16, becomes
          ' enuIniNone, which SaveTypedData writes to DataString as text.
          If vData.GetType.Equals(GetType(System.Single)) Then
            eType = enuIniType.enuIniSingle
          ElseIf vData.GetType.Equals(GetType(System.Boolean)) Then
            eType = enuIniType.enuIniBoolean
          ElseIf vData.GetType.Equals(GetType(System.DateTime)) Then
            eType = enuIniType.enuIniDate
          ElseIf vData.GetType.Equals(GetType(System.Byte)) Then
            eType = enuIniType.enuIniLong
          ElseIf vData.GetType.Equals(GetType(System.Int32)) Then
            eType = enuIniType.enuIniLong
          ElseIf vData.GetType.Equals(GetType(System.Int64)) Then
            eType = enuIniType.enuIniLong
          ElseIf vData.GetType.Equals(GetType(System.String)) Then
            eType = enuIniType.enuIniString
          ElseIf vData.GetType.Equals(GetType(System.Double)) Then
            eType = enuIniType.enuIniDouble
          ElseIf vData.GetType.Equals(GetType(System.Decimal)) Then
            eType = enuIniType.enuIniCurrency
          ElseIf vData.GetType.Equals(GetType(System.Byte())) Then
            eType = enuIniType.enuIniBlob
          Else
            eType = enuIniType.enuIniNone
          End If

          SaveTypedData(sKey2, sKey, eType, vData)
        Next
      Next

      '   save old data to free
      oData.Clear() : oData = Nothing


    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' Opens the file in shared, read-write mode with the password in the connect string. Only an
  ''' error whose HelpLink ends in the four digits 3050 is retried; any other error is rethrown at
  ''' once. Each such failure adds 1 to RetryCount and sleeps 50 ms, so the sixth failure in a row
  ''' makes the count 6, which exceeds 5 and rethrows: six attempts and 300 ms of sleeping at most.
  ''' </summary>
  Private Function DatabaseOpen(ByVal sDatabasePath As String, ByVal sPassword As String) As dao.Database
    Const MY_CONST_NUM_RETRY As Integer = 5

    Dim RetryCount As Integer
    Dim Retried As Boolean = False

    Do

      Try
        DatabaseOpen = moDBEngine.OpenDatabase(sDatabasePath, False, False, ";pwd=" & sPassword)

      Catch exc As Exception
        Log("CIni.OpenDatabase Exception: " & sDatabasePath)
        ' The error number is read from the last four characters of HelpLink; a HelpLink of four
        ' characters or fewer, or one not ending in digits, counts as any other error.
        If Not exc.HelpLink Is Nothing _
           AndAlso exc.HelpLink.Length > 4 _
           AndAlso IsNumeric(Right(exc.HelpLink, 4)) _
           AndAlso CInt(Right(exc.HelpLink, 4)) = 3050 Then

          If Not Retried Then
            Retried = True
            RetryCount = 0
          End If

          Log("CIni.OpenDatabase Exception: Error 3050, Retry... -  " & sDatabasePath)
          RetryCount = RetryCount + 1
          System.Threading.Thread.Sleep(50)
          ' after 5 retry
          If RetryCount > MY_CONST_NUM_RETRY Then
            Log("CIni.OpenDatabase Exception: Error 3050 Retried 5 times. -  " & sDatabasePath)
            Throw exc
          End If
        Else
          Throw exc
        End If
        ' Skips the Exit Do below so the open runs again; a successful open falls through to Exit
        ' Do with the database assigned to the function name.
        Continue Do

      End Try

      Exit Do

    Loop

  End Function

  ''' <summary>
  ''' Same as the three-argument form with no password.
  ''' </summary>
  Public Sub Initialize(ByVal sPath As String, ByVal sTable As String)
    Dim sNativeInfo As String = String.Empty
    Try
      Initialize(sPath, sTable, vbNullString)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' Creates the database file when it is missing, then hands over to Init, which opens the file,
  ''' ensures the table exists and loads all rows into memory.
  ''' </summary>
  Public Sub Initialize(ByVal sPath As String, ByVal sTable As String, ByVal sPassword As String)
    Dim sNativeInfo As String = String.Empty
    Try
      ' The file is looked for as the database engine finds it (Dir matches case under Mono, so the lower-cased
      ' profile name was not found and the existing profile database was created again).
      If Not IO.File.Exists(JetEngine.CJetFile.ResolvePath(sPath)) Then
        If Not moDB Is Nothing Then
          moDB.Close()
          moDB = Nothing
        End If

        'DAO was strongly typed
        moDBEngine = goDBEngine

        ' The new file is closed straight away, because Init opens it again through DatabaseOpen
        ' with the password and engine it chooses.
        moDB = moDBEngine.CreateDatabase( _
                                  sPath, _
                                  ";LANGID=0x0409;CP=1252;COUNTRY=0")

        moDB.Close()
        moDB = Nothing
      End If
      ' Passing Nothing for both database and engine makes Init open the file by path with
      ' goDBEngine, so the object owns that database.
      Init(sPath, sTable, sPassword, Nothing, Nothing)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' With oDB set, the object works on the caller's open database: the path is taken from oDB.Name,
  ''' and Cleanup never closes that database.
  ''' </summary>
  <CLSCompliant(False)> _
  Public Sub Initialize(ByVal sPath As String, ByVal sTable As String, ByVal sPassword As String, ByVal oDB As dao.Database, ByVal oDBEngine As dao.DBEngine)
    Dim sNativeInfo As String = String.Empty
    Try
      Init(sPath, sTable, sPassword, oDB, oDBEngine)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' Binds the object to one table and fills mcolData from it; the steps run in a fixed order
  ''' because each one depends on state set by the one before.
  ''' </summary>
  Private Sub Init(ByVal sPath As String, ByVal sTable As String, ByVal sPassword As String, ByVal oDB As dao.Database, ByVal oDBEngine As dao.DBEngine)

    ' Without an engine argument the shared goDBEngine is used, so a value set earlier through the
    ' DBEngine property is replaced here.
    If oDBEngine Is Nothing Then
      moDBEngine = goDBEngine
    Else
      moDBEngine = oDBEngine
    End If

    ' A database already held is closed before the new one is taken.
    If Not moDB Is Nothing Then
      moDB.Close()
      moDB = Nothing
    End If
    msPassword = sPassword

    If oDB Is Nothing Then

      '----- Initialize with seperate db
      msDatabasePath = sPath ' store this for MailMerge function
      ' The path is stored before opening so that DatabasePath and Reload see the file this object
      ' uses.
      moDB = DatabaseOpen(msDatabasePath, msPassword)

      mbExternalDatabase = False
    Else
      '----- Initialize with an external handle to a db
      msDatabasePath = oDB.Name ' store this for MailMerge function
      moDB = oDB
      mbExternalDatabase = True
    End If

    ' msTable and mbDatabase must be set before GetTableRecordSet, which queries msTable and may
    ' call CreateINITable, which throws unless mbDatabase is True.
    msTable = sTable
    mbDatabase = True


    GetTableRecordSet()
    ' BuildDataList reads the recordset from its first row to EOF, so it has to follow
    ' GetTableRecordSet; it leaves the recordset at EOF, which SaveTypedData handles by searching
    ' with FindFirst.
    BuildDataList()
  End Sub

  ''' <summary>
  ''' Rebuilds mcolData from the rows and picks each value from the column named by the row's Type:
  ''' a row with Section "Main", Item "Width", Type 3 and DataLong 800 becomes
  ''' mcolData("Main")("Width") = 800.
  ''' </summary>
  Private Sub BuildDataList()
    Dim eType As enuIniType
    Dim oData As System.Collections.SortedList
    Dim vData As Object
    Dim sKey As String

    If Not mcolData Is Nothing Then
      mcolData.Clear()
      mcolData = Nothing
    End If

    mcolData = New SortedList(New CaseInsensitiveComparer())

    Do Until mrsData.EOF
      ' Rows tagged 0 are skipped. A section entry is created before its value is checked, so a
      ' section whose rows all hold Null still exists as an empty section.
      eType = CType(mrsData.Fields("Type").Value, enuIniType)
      If eType <> enuIniType.enuIniNone Then
        '----- Section
        sKey = mrsData.Fields("Section").Value
        If Not mcolData.Contains(sKey) Then
          oData = New SortedList(New CaseInsensitiveComparer())
          mcolData.Add(sKey, oData)
        Else
          oData = mcolData(sKey)
        End If
        '----- Item
        sKey = mrsData.Fields("Item").Value

        Select Case eType
          Case enuIniType.enuIniBoolean
            vData = mrsData.Fields("DataBoolean").Value
          Case enuIniType.enuIniDate
            vData = mrsData.Fields("DataDate").Value
          Case enuIniType.enuIniLong
            vData = mrsData.Fields("DataLong").Value
          Case enuIniType.enuIniString
            vData = mrsData.Fields("DataString").Value
          Case enuIniType.enuIniSingle
            vData = mrsData.Fields("DataSingle").Value
          Case enuIniType.enuIniDouble
            vData = mrsData.Fields("DataDouble").Value
          Case enuIniType.enuIniCurrency
            vData = mrsData.Fields("DataCurrency").Value
          Case enuIniType.enuIniBlob
            vData = mrsData.Fields("DataBlob").Value
          Case Else
            vData = Nothing
        End Select

        ' A Null in the chosen column is not added, so LoadData returns the caller's default for
        ' it while IsExistSection still finds the section.
        If Not vData Is Nothing AndAlso Not IsDBNull(vData) Then
          oData.Add(sKey, vData)
        End If
      End If

      mrsData.MoveNext()
    Loop
  End Sub

  ''' <summary>
  ''' Creates the table with its version row when it is missing, then opens it in Section, Item
  ''' order.
  ''' </summary>
  Private Sub GetTableRecordSet()
    Dim sSQL As String

    If Not TableExists(msTable) Then
      '----- Table doesn't exist - Create the table
      CreateINITable(msTable)
    End If

    '----- Set the Recordset to the contents of the table
    sSQL = "SELECT * FROM [" & msTable & "] ORDER BY Section ASC, Item ASC"
    ' A dynaset is used because SaveTypedData calls Edit, AddNew, FindFirst and Requery on this
    ' recordset.
    mrsData = moDB.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)
  End Sub

  ''' <summary>
  ''' Used by SwitchToDB. For a non-external store it opens sPath, creating the file first when
  ''' missing, and records path and table; for an external store it only switches on database mode.
  ''' </summary>
  Private Sub ConnectDB(ByVal sPath As String, ByVal sTable As String)
    '----- Connects to the Database

    If Not mbExternalDatabase Then

      ' Dir returns an empty string when no file matches sPath, so a missing file is created here;
      ' that handle is closed by the next step and the file reopened with the password.
      If Len(Dir(sPath)) = 0 Then
        moDB = moDBEngine.CreateDatabase( _
                                  sPath, _
                                  ";LANGID=0x0409;CP=1252;COUNTRY=0")
      End If

      If Not moDB Is Nothing Then
        moDB.Close()
        moDB = Nothing
      End If

      ' The password goes into the connect string only when it is not empty; otherwise Nothing is
      ' passed.
      If Not msPassword Is Nothing AndAlso msPassword.Length > 0 Then
        moDB = moDBEngine.OpenDatabase(sPath, False, False, ";pwd=" & msPassword)
      Else
        moDB = moDBEngine.OpenDatabase(sPath, False, False, Nothing)
      End If

      msDatabasePath = sPath ' store this for mailmerge function
      msTable = sTable
    End If

    mbDatabase = True
  End Sub

  ''' <summary>
  ''' The composite primary key allows one row per Section/Item pair. Each value kind has its own
  ''' nullable column, and Type selects which one BuildDataList reads.
  ''' </summary>
  Private Sub CreateINITable(ByVal sTableName As String)
    Dim sSQL As String

    If Not mbDatabase Then
      Throw New Exception("CreateINIDatable called in memory-only mode")
    End If

    sSQL = "CREATE TABLE [" & sTableName & "] (" & _
           "[Section] TEXT(255) NOT NULL, " & _
           "[Item] TEXT(255) NOT NULL, " & _
           "[Type] INT NOT NULL, " & _
           "[Description] TEXT(255), " & _
           "[DataBoolean] BIT, " & _
           "[DataDate] DATETIME, " & _
           "[DataLong] LONG, " & _
           "[DataString] MEMO, " & _
           "[DataSingle] SINGLE, " & _
           "[DataDouble] DOUBLE, " & _
           "[DataCurrency] CURRENCY, " & _
           "[DataBlob] LONGBINARY, " & _
           "Primary Key([Section], [Item]))"

    ' The table must exist before the version row is inserted.
    moDB.Execute(sSQL)

    '----- Add Version in the table
    sSQL = "INSERT INTO [" & sTableName & "] " & _
       "([Section], " & _
        "[Item], " & _
        "[Type], " & _
        "[Description], " & _
        "[DataString]) " & _
       "Values('" & DEFAULT_SECTION & "', '" & DEFAULT_ITEM_VERSION & "', " & _
        CInt(enuIniType.enuIniString) & ", " & _
        "'Version for this INI table.', " & _
        "'" & INI_VERSION & "')"

    ' The inserted row has Type 4 (enuIniString), the fixed description text and INI_VERSION in
    ' DataString, so every new table starts with exactly one item.
    moDB.Execute(sSQL)

  End Sub

  ''' <summary>
  ''' Closes everything and rebuilds memory from the table, so items that exist only in memory are
  ''' lost. For memory-only objects msDatabasePath is empty and nothing happens.
  ''' </summary>
  Public Sub Reload()
    Dim sNativeInfo As String = String.Empty
    Try
      '----- Refreshes the contents of the object - Must be connected to the DB
      If msDatabasePath = vbNullString Then
        Return
      End If
      Dispose()

      If Not mbExternalDatabase Then
        Initialize(msDatabasePath, msTable)
      Else
        Initialize(msDatabasePath, msTable, vbNullString, moDB, goDBEngine)
      End If
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' Throws in memory-only mode. Otherwise it removes the table and then disposes, leaving no
  ''' recordset, data or engine, so Initialize has to run before the next load or save.
  ''' </summary>
  Public Sub DropTable()
    Dim sSQL As String
    Dim sNativeInfo As String = String.Empty

    Try
      If Not mbDatabase Then
        Throw New Exception("DropTable called in memory-only mode")
      End If

      ' The recordset is closed first so that it no longer holds the table when the table is
      ' dropped.
      If Not mrsData Is Nothing Then
        mrsData.Close()
        mrsData = Nothing
      End If

      ' TableExists searches moDB, so the database must still be open here; Dispose and Cleanup
      ' close it only afterwards.
      If TableExists(msTable) Then
        sSQL = "DROP TABLE [" & msTable & "]"
        moDB.Execute(sSQL)
      End If

      ' Both paths end in Cleanup; Dispose only adds its own exception logging.
      If Not mbExternalDatabase Then
        Dispose()
      Else
        Cleanup()
      End If
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' Linear, case-insensitive scan of TableDefs, so "ini" finds a table named "INI"; returns False
  ''' when a logged exception is caught.
  ''' </summary>
  Public Function TableExists(ByVal sTableName As String) As Boolean
    Dim oTDef As dao.TableDef
    Dim bExists As Boolean
    Dim i As Integer
    Dim sNativeInfo As String = String.Empty

    Try
      For i = 0 To moDB.TableDefs.Count - 1
        oTDef = moDB.TableDefs(i)
        If StrComp(UCase(oTDef.Name), UCase(sTableName), CompareMethod.Text) = 0 Then
          ' Found the table
          bExists = True
          Exit For
        End If
      Next i
      TableExists = bExists
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  '------------------------------ Load Data Methods
  '       Methods for loading data are Overloaded.
  '       Arguments are the Data Identifier and the default in case not retrieved

  Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal bDefault As Boolean) As Boolean
    ' The LoadData overloads read only the in-memory data through LoadTypedData, and the Object
    ' result is converted to each overload's return type on return. A stored Int32 0 read here
    ' gives False and any other number gives True, while stored text such as "abc" makes the
    ' conversion throw InvalidCastException.
    Dim sNativeInfo As String = String.Empty
    Try
      Return LoadTypedData(sSection, sItem, bDefault)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal dDefault As Date) As Date
    Dim sNativeInfo As String = String.Empty
    Try
      Return LoadTypedData(sSection, sItem, dDefault)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal sDefault As String) As String
    Dim sNativeInfo As String = String.Empty
    Try
      Return LoadTypedData(sSection, sItem, sDefault)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' Converting a stored number outside 0 to 255, such as 300, to Byte throws OverflowException.
  ''' </summary>
  Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal nDefault As Byte) As Byte
    Dim sNativeInfo As String = String.Empty
    Try
      Return LoadTypedData(sSection, sItem, nDefault)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' A Short passed to SaveData widens to the Integer overload and is stored as enuIniLong; this
  ''' overload narrows it back on return.
  ''' </summary>
  Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal nDefault As Short) As Short
    Dim sNativeInfo As String = String.Empty
    Try
      Return LoadTypedData(sSection, sItem, nDefault)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal nDefault As Integer) As Integer
    Dim sNativeInfo As String = String.Empty
    Try
      Return LoadTypedData(sSection, sItem, nDefault)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' A Long goes through CInt in SaveTypedData when written to the table, so only values within the
  ''' Int32 range can be saved in database mode.
  ''' </summary>
  Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal lDefault As Long) As Long
    Dim sNativeInfo As String = String.Empty
    Try
      Return LoadTypedData(sSection, sItem, lDefault)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal fDefault As Single) As Single
    Dim sNativeInfo As String = String.Empty
    Try
      Return LoadTypedData(sSection, sItem, fDefault)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal dDefault As Double) As Double
    Dim sNativeInfo As String = String.Empty
    Try
      Return LoadTypedData(sSection, sItem, dDefault)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' Decimal values are stored in the CURRENCY column, which keeps four decimal places.
  ''' </summary>
  Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal fDefault As Decimal) As Decimal
    Dim sNativeInfo As String = String.Empty
    Try
      Return LoadTypedData(sSection, sItem, fDefault)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' A stored blob is returned as the array held in memory, so changing its bytes changes the
  ''' in-memory value without any database write.
  ''' </summary>
  Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal abDefault() As Byte) As Byte()
    Dim sNativeInfo As String = String.Empty
    Try
      Return LoadTypedData(sSection, sItem, abDefault)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  <CLSCompliant(False)> _
  Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal oDefaultFont As stdole.Font) As stdole.Font
    ' Builds a new StdFont from four items whose suffixes match those written by the font overload
    ' of SaveData; oDefaultFont must not be Nothing, because its properties supply every default.
    Dim sNativeInfo As String = String.Empty
    Try
      Dim oStdFont As stdole.StdFont
      Dim oFont As stdole.Font

      oStdFont = New stdole.StdFont
      oFont = oStdFont
      oFont.Size = LoadData(sSection, sItem & "_FontHeight", oDefaultFont.Size)
      oFont.Name = LoadData(sSection, sItem & "_FontName", oDefaultFont.Name)
      oFont.Size = LoadData(sSection, sItem & "_FontHeight", oDefaultFont.Size)
      oFont.Bold = LoadData(sSection, sItem & "_FontBold", oDefaultFont.Bold)
      oFont.Italic = LoadData(sSection, sItem & "_FontItalic", oDefaultFont.Italic)
      LoadData = oFont
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  Public Function LoadData(ByVal sSection As String, ByVal sItem As String, ByVal oColor As System.Drawing.Color) As System.Drawing.Color
    ' The color is stored as its ARGB Integer: Color.White reads and writes -1. FromArgb rebuilds
    ' an unnamed color, so the result is not Equal to Color.White even though the ARGB values
    ' match.
    Dim sNativeInfo As String = String.Empty
    Try
      Return System.Drawing.Color.FromArgb(LoadData(sSection, sItem, oColor.ToArgb))
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  Public Function LoadCustomColors(ByVal sSection As String) As System.Drawing.Color()
    ' Reads 16 entries, CustomColor_0 to CustomColor_15, using White for any that are missing.
    Dim sNativeInfo As String = String.Empty
    Try
      Dim oColors(15) As System.Drawing.Color
      Dim nIndex As Integer

      For nIndex = 0 To oColors.Length - 1
        oColors(nIndex) = LoadData(sSection, "CustomColor_" & nIndex, System.Drawing.Color.White)
      Next

      Return oColors
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  '------------------------------ Save Data Methods
  '       Methods for saving data are Overloaded.
  '       Arguments are the Data Identifier and the data to be saved

  Public Sub SaveCustomColors(ByVal sSection As String, ByVal aoColor() As System.Drawing.Color)
    ' Writes one entry per array element: more than 16 are saved, but LoadCustomColors reads back
    ' only the first 16. A Nothing array fails at Length.
    Dim sNativeInfo As String = String.Empty
    Try
      Dim nIndex As Integer

      For nIndex = 0 To aoColor.Length - 1
        SaveData(sSection, "CustomColor_" & nIndex, aoColor(nIndex))
      Next
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Sub SaveData(ByVal sSection As String, ByVal sItem As String, ByVal bData As Boolean)
    ' The SaveData overloads tag the value with an enuIniType and pass it to SaveTypedData. Memory
    ' keeps the value's own .NET type, while the tag decides which column the row uses.
    Dim sNativeInfo As String = String.Empty
    Try
      SaveTypedData(sSection, sItem, enuIniType.enuIniBoolean, bData)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Sub SaveData(ByVal sSection As String, ByVal sItem As String, ByVal dData As Date)
    Dim sNativeInfo As String = String.Empty
    Try
      SaveTypedData(sSection, sItem, enuIniType.enuIniDate, dData)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Sub SaveData(ByVal sSection As String, ByVal sItem As String, ByVal sData As String)
    ' Nothing becomes "" because SaveTypedData ignores Nothing values; saving Nothing therefore
    ' stores an empty string instead of leaving the old value.
    Dim sNativeInfo As String = String.Empty
    Try
      If sData Is Nothing Then
        sData = ""
      End If
      SaveTypedData(sSection, sItem, enuIniType.enuIniString, sData)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Sub SaveData(ByVal sSection As String, ByVal sItem As String, ByVal nData As Byte)
    ' Memory keeps the Byte, but a reload returns the DataLong value, so CompareSections can see a
    ' different type name before and after a reload.
    Dim sNativeInfo As String = String.Empty
    Try
      SaveTypedData(sSection, sItem, enuIniType.enuIniLong, nData)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Sub SaveData(ByVal sSection As String, ByVal sItem As String, ByVal nData As Integer)
    Dim sNativeInfo As String = String.Empty
    Try
      SaveTypedData(sSection, sItem, enuIniType.enuIniLong, nData)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Sub SaveData(ByVal sSection As String, ByVal sItem As String, ByVal lData As Long)
    ' In database mode, CInt in SaveTypedData throws OverflowException for values outside the
    ' Int32 range, after memory already holds the new value.
    Dim sNativeInfo As String = String.Empty
    Try
      SaveTypedData(sSection, sItem, enuIniType.enuIniLong, lData)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Sub SaveData(ByVal sSection As String, ByVal sItem As String, ByVal fData As Single)
    Dim sNativeInfo As String = String.Empty
    Try
      SaveTypedData(sSection, sItem, enuIniType.enuIniSingle, fData)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Sub SaveData(ByVal sSection As String, ByVal sItem As String, ByVal dData As Double)
    Dim sNativeInfo As String = String.Empty
    Try
      SaveTypedData(sSection, sItem, enuIniType.enuIniDouble, dData)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Sub SaveData(ByVal sSection As String, ByVal sItem As String, ByVal fData As Decimal)
    ' Stored with the enuIniCurrency tag in the CURRENCY column.
    Dim sNativeInfo As String = String.Empty
    Try
      SaveTypedData(sSection, sItem, enuIniType.enuIniCurrency, fData)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Sub SaveData(ByVal sSection As String, ByVal sItem As String, ByVal abData() As Byte)
    ' A Nothing array is ignored by SaveTypedData, which leaves any stored blob unchanged.
    Dim sNativeInfo As String = String.Empty
    Try
      SaveTypedData(sSection, sItem, enuIniType.enuIniBlob, abData)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  <CLSCompliant(False)> _
  Public Sub SaveData(ByVal sSection As String, ByVal sItem As String, ByVal oFont As stdole.Font)
    ' Writes four items named after sItem, each through the overload that matches its property
    ' type, for LoadData's font overload to read back.
    Dim sNativeInfo As String = String.Empty
    Try
      SaveData(sSection, sItem & "_FontName", oFont.Name)
      SaveData(sSection, sItem & "_FontHeight", oFont.Size)
      SaveData(sSection, sItem & "_FontBold", oFont.Bold)
      SaveData(sSection, sItem & "_FontItalic", oFont.Italic)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Sub SaveData(ByVal sSection As String, ByVal sItem As String, ByVal oColor As System.Drawing.Color)
    ' Goes through the Integer overload, so a color is stored as enuIniLong.
    Dim sNativeInfo As String = String.Empty
    Try
      SaveData(sSection, sItem, oColor.ToArgb)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

#Region "Position, Size and Color Saves"

  'Save/Restore Width/Height/Left/Top in INI file
  '   Use standard section name 'FormPos'
  Public Sub SaveFormPosition(ByVal oFrm As System.Windows.Forms.Form)
    '----- Note that we are saving the forms from the Pro Document (System? & Packages Folder)
    '----- and Pro Suite (Default Project)
    '----- Specify that we request the section name to be the same as the Form
    Dim sNativeInfo As String = String.Empty

    ' The form's Name is the section, so forms sharing a Name share one set of position entries.
    Try
      SaveFormPosition(oFrm, oFrm.Name)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Sub SaveFormPosition(ByVal oFrm As System.Windows.Forms.Form, ByVal sSectionName As String)
    ' Only a form in Normal state is saved; minimized or maximized forms leave the previous
    ' values, so a restore gets the last normal bounds.
    Dim sNativeInfo As String = String.Empty
    '   if form in normal state then save position
    Try
      If oFrm.WindowState = System.Windows.Forms.FormWindowState.Normal Then
        SaveData(sSectionName, "Width", oFrm.Width)
        SaveData(sSectionName, "Height", oFrm.Height)
        SaveData(sSectionName, "Left", oFrm.Left)
        SaveData(sSectionName, "Top", oFrm.Top)
      End If
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Sub RestoreFormPosition(ByVal oFrm As System.Windows.Forms.Form, ByVal oLocationDefault As System.Drawing.Point, ByVal oSizeDefault As System.Drawing.Size)
    '----- Note that we are saving the forms from the Pro Document (System? & Packages Folder)
    '----- and Pro Suite (Default Project)
    '----- Specify that we request the section name to be the same as the Form
    Dim sNativeInfo As String = String.Empty

    Try
      ' Uses the form's Name as the section, matching SaveFormPosition.
      RestoreFormPosition(oFrm, oFrm.Name, oLocationDefault, oSizeDefault)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Sub RestoreFormPosition(ByVal oFrm As System.Windows.Forms.Form, ByVal sSectionName As String, ByVal oLocationDefault As System.Drawing.Point, ByVal oSizeDefault As System.Drawing.Size)
    '----- Retrieve form sizes from INI file in top of screen
    '----- when restoring a window that was outside his monitor offer the user the ability
    '----- to move it to another monitor (11/23/00)
    Dim sNativeInfo As String = String.Empty
    ' Reads Left and Top, moves the point back onto the display when it lies outside, and applies
    ' Width and Height only for sizable borders.
    Try
      Dim oSize As System.Drawing.Size
      Dim oLocation As System.Drawing.Point
      Dim oRectBound As System.Drawing.Rectangle

      oSize = New System.Drawing.Size
      oLocation = New System.Drawing.Point

      With oLocation
        .X = LoadData(sSectionName, "Left", oLocationDefault.X)
        .Y = LoadData(sSectionName, "Top", oLocationDefault.Y)
        ' The bounds are those of the display for that point. With one display at 0,0 of size
        ' 1920x1080, a saved Left of -3000 becomes X 0, while a saved Top of 500 stays 500.
        oRectBound = System.Windows.Forms.Screen.GetBounds(oLocation)

        '   if the restored form is outside one of the monitors of the user
        '    then reposition the form in the top-left corner of His main monitor
        If (.X < oRectBound.X Or .X > oRectBound.Right) Then .X = oRectBound.X
        If (.Y < oRectBound.Top Or .Y > oRectBound.Bottom) Then .Y = oRectBound.Y
      End With

      oFrm.Location = oLocation

      ' Fixed-size forms keep their designed size; only Sizable and SizableToolWindow borders take
      ' stored values.
      If oFrm.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable Or oFrm.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow Then
        With oSize
          .Width = LoadData(sSectionName, "Width", oSizeDefault.Width)
          .Height = LoadData(sSectionName, "Height", oSizeDefault.Height)
        End With
        oFrm.Size = oSize
      End If
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' The control's Name is the section, so controls with the same Name share entries.
  ''' </summary>
  Public Sub SaveControlSize(ByVal oControl As System.Windows.Forms.Control)
    Dim sNativeInfo As String = String.Empty
    Try
      SaveData(oControl.Name, "Width", oControl.Width)
      SaveData(oControl.Name, "Height", oControl.Height)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' Missing items fall back to the given default size.
  ''' </summary>
  Public Sub RestoreControlSize(ByVal oControl As System.Windows.Forms.Control, ByVal oSizeDefault As System.Drawing.Size)
    Dim sNativeInfo As String = String.Empty
    Try
      oControl.Width = LoadData(oControl.Name, "Width", oSizeDefault.Width)
      oControl.Height = LoadData(oControl.Name, "Height", oSizeDefault.Height)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub
#End Region

#Region "Overloaded routines must be called from these routines-----------------------------------------------------------------------"

  ''' <summary>
  ''' Reads only memory, with the same case-insensitive lookup as saving: "MAIN" and "width" find a
  ''' value saved under "Main" and "Width". A missing section, a missing item or a DBNull value all
  ''' return vDefault unchanged, and each call adds 1 to mnLoadCount.
  ''' </summary>
  Public Function LoadTypedData(ByVal sSection As String, ByVal sItem As String, ByVal vDefault As Object) As Object
    Dim vData As Object
    Dim hSection As System.Collections.SortedList
    Dim sNativeInfo As String = String.Empty
    Try
      '----- Instead of trapping the error when the Section doesn't exist
      '----- capture each case and store the default value if the section doesn't exist
      '----- 20030102
      If mcolData.Contains(sSection) Then
        '----- Load in memory
        hSection = mcolData(sSection)
        If hSection.Contains(sItem) Then
          vData = hSection(sItem)
          If IsDBNull(vData) Then
            '----- Bang - Data does not contain the Variant
            vData = vDefault
          End If
        Else
          '----- Item doesn't exist - Store the Default Value 20030102
          vData = vDefault
        End If
      Else
        '----- Seccion doesn't exist - Store the Default Value - 20030102
        vData = vDefault
      End If
      '-> 07/20/2005
      mnLoadCount = mnLoadCount + 1
      '-> -----
      Return vData
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' On success oList receives the internal list itself, not a copy, so changes made through it
  ''' alter memory without touching the table. When the section is missing, oList is left as it was
  ''' and False is returned.
  ''' </summary>
  Public Function GetItemListInSection(ByVal sSection As String, ByRef oList As System.Collections.SortedList) As Boolean
    Dim bFound As Boolean
    Dim sNativeInfo As String = String.Empty
    Try
      'm2.4.68  Bug fix - reset bFound
      bFound = False
      '----- Check if a section exist in the INI file
      If mcolData.Contains(sSection) Then
        'm2.4.68  Bug fix - use System.Collections.SortedList as the type
        Dim hList As System.Collections.SortedList
        hList = mcolData(sSection)
        oList = hList  ' oList is the destination list
        bFound = True
      End If

      Return bFound
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' Merges every section whose name, after leading spaces are removed, starts with sSearch
  ''' ignoring case into the caller's oList, which must already exist; returns True when any section
  ''' matched.
  ''' </summary>
  Public Function GetItemListSectionStartWith(ByVal sSearch As String, ByRef oList As System.Collections.SortedList) As Boolean
    Dim hListSource As System.Collections.SortedList
    Dim hListDestination As System.Collections.SortedList
    Dim iSection As Integer
    Dim iItem As Integer
    Dim sCurrentSection As String
    Dim sCurrentItem As String
    Dim sTemp As String
    Dim bFound As Boolean
    Dim oData As Object
    Dim sNativeInfo As String = String.Empty

    Try
      '-> More easy to use and work faster
      Dim oSectionList As System.Collections.IList
      oSectionList = mcolData.GetKeyList

      For iSection = 0 To oSectionList.Count - 1
        sCurrentSection = oSectionList(iSection)
        sTemp = sCurrentSection.TrimStart.ToUpper
        ' With sSearch "form", the sections " FormMain" and "Formats" both match, while "MainForm"
        ' does not.
        If sTemp.StartsWith(sSearch.ToUpper) Then
          bFound = True
          hListDestination = mcolData(sCurrentSection)
          ' New sections are added as references to the internal lists; for sections already in
          ' oList, only items missing there are copied, so values already in oList are kept.
          If Not oList.Contains(sCurrentSection) Then
            oList.Add(sCurrentSection, hListDestination)
          Else
            hListSource = oList(sCurrentSection)
            For iItem = 0 To hListDestination.Count - 1
              sCurrentItem = hListDestination.GetKey(iItem)
              If Not hListSource.Contains(sCurrentItem) Then
                oData = hListDestination.GetByIndex(iItem)
                hListSource.Add(sCurrentItem, oData)
              End If
            Next
          End If
        End If
      Next

      Return bFound
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' True only when the item exists and is not DBNull, which is the same test LoadTypedData uses to
  ''' decide between the stored value and the default.
  ''' </summary>
  Public Function IsExistData(ByVal sSection As String, ByVal sItem As String) As Boolean
    Dim bExists As Boolean
    Dim hSection As System.Collections.SortedList
    Dim vData As Object
    Dim sNativeInfo As String = String.Empty

    Try
      bExists = False
      If mcolData.Contains(sSection) Then
        hSection = mcolData(sSection)
        If hSection.Contains(sItem) Then
          vData = hSection(sItem)
          If Not IsDBNull(vData) Then
            bExists = True
          End If
        End If
      End If

      Return bExists
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  '--------------------------------- Is Existing Sections

  Public Function IsExistSection(ByVal sSection As String) As Boolean
    ' True even for a section with no items left, such as one whose rows all held Null when
    ' loaded.
    Dim bExists As Boolean
    Dim sNativeInfo As String = String.Empty

    Try
      '-> 10/08/2004 ------------>
      bExists = False
      If mcolData.Contains(sSection) Then
        bExists = True
      End If
      Return bExists
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  '------------------------------  Save Data Methods private part:
  Private Sub SaveTypedData(ByVal sSection As String, ByVal sItem As String, ByVal nType As enuIniType, ByVal vData As Object)
    '----- Two Scenarios:
    'A:   DB exists:    Add to array AND DB
    '     DB only:      Add to array and DB
    '     No DB:        Add to the array

    'B:   Item exists:  Update record
    '     No Item:      Add Record

    Dim hSection As System.Collections.SortedList
    ' Memory is updated first and the table afterwards, so a failing table write leaves memory
    ' already changed. When an existing row changes type, its old data column is not cleared;
    ' BuildDataList reads only the column named by Type.
    Dim bAddNew As Boolean

    ' Nothing returns before memory or the table is touched, so any stored value stays as it was.
    If vData Is Nothing Then
      Exit Sub
    End If

    '----- Update Array in Memory 
    '-> 30/08/2002
    If mcolData.Contains(sSection) Then
      hSection = mcolData(sSection)
      If hSection.Contains(sItem) Then
        hSection.Remove(sItem)
        'When Remove, the collection move up the item rapidly and
        'we are loosing a lot of time retrieving item (collection.insert take too long)
        'so we remove and add again. This way, the search is alway fast
      Else
        bAddNew = True
      End If
    Else
      ' New sections get the same case-insensitive comparer that BuildDataList uses, so sections
      ' created by saving and by loading are looked up alike.
      hSection = New System.Collections.SortedList(New CaseInsensitiveComparer())
      mcolData.Add(sSection, hSection)
      bAddNew = True
    End If
    ' Because the old entry was removed first, the new key spelling wins: saving "WIDTH" over
    ' "Width" leaves the memory key as "WIDTH".
    hSection.Add(sItem, vData)

    ' In memory-only mode the save ends here and mnSaveCount is not increased.
    If Not mbDatabase Then
      '----- Nothing else to do
      Exit Sub
    End If

    '----- Fix field names if item name contains a single quote character. 
    '      16/05/03

    '----- Add a new record if the Item wasn't in memory, otherwise update
    If bAddNew Then
      ' The row may have been added through another CIni of the same table since this recordset was read.
      mrsData.Requery()
      '-> Faster search
      mrsData.FindFirst("Section='" & SQLFixup(sSection) & "' AND Item='" & SQLFixup(sItem) & "'")
      ' An existing row is edited; otherwise a new row is added with an empty Description.
      If Not mrsData.NoMatch Then
        mrsData.Edit()
      Else
        mrsData.AddNew()
        '-> 01/03/2004 -> Empty Description raise error (need a minimum of one char or more)
        mrsData.Fields("Description").Value = ""
      End If
    Else
      ' The item was already in memory, so its row is taken to exist; FindFirst locates it without
      ' a Requery and Edit changes it.
      mrsData.FindFirst("Section='" & SQLFixup(sSection) & "' AND Item='" & SQLFixup(sItem) & "'")
      mrsData.Edit()
    End If

    mrsData.Fields("Section").Value = sSection
    mrsData.Fields("Item").Value = sItem
    ' Type is written on every save so that a changed type also changes which column BuildDataList
    ' reads.
    mrsData.Fields("Type").Value = nType

    Select Case nType
      Case enuIniType.enuIniBoolean
        mrsData.Fields("DataBoolean").Value = CBool(vData)
      Case enuIniType.enuIniDate
        mrsData.Fields("DataDate").Value = CDate(vData)
      Case enuIniType.enuIniLong
        ' Byte and Integer always fit; a Long outside the Int32 range throws OverflowException
        ' here.
        mrsData.Fields("DataLong").Value = CInt(vData)
      Case enuIniType.enuIniString
        mrsData.Fields("DataString").Value = CStr(vData)
      Case enuIniType.enuIniSingle
        mrsData.Fields("DataSingle").Value = CSng(vData)
      Case enuIniType.enuIniDouble
        mrsData.Fields("DataDouble").Value = CDbl(vData)
      Case enuIniType.enuIniCurrency
        mrsData.Fields("DataCurrency").Value = CDec(vData)
      Case enuIniType.enuIniBlob
        mrsData.Fields("DataBlob").Value = vData
      Case Else
        ' enuIniNone lands here: the text form goes into DataString while Type stays 0.
        mrsData.Fields("DataString").Value = CStr(vData)
    End Select

    ' Update commits the Edit or AddNew to the table; the save counter then counts one database
    ' write.
    mrsData.Update()

    '-> 07/20/2005
    mnSaveCount = mnSaveCount + 1
    '-> ----
  End Sub

#End Region

  '------------------------------  Data Properties

#Region "Properties"

  ''' <summary>
  ''' The file stored by Init or ConnectDB (for an external database, oDB.Name); SwitchToMemory
  ''' resets it to "".
  ''' </summary>
  Public ReadOnly Property DatabasePath() As String
    Get
      Dim sNativeInfo As String = String.Empty
      Try
        Return msDatabasePath
      Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
        '-> 01/04/07
        LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  Public ReadOnly Property Table() As String
    Get
      Dim sNativeInfo As String = String.Empty
      Try
        Return msTable
      Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
        '-> 01/04/07
        LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' A value set here is used by ConnectDB and DatabaseOpen only until the next Init, which takes
  ''' its engine from its argument or goDBEngine.
  ''' </summary>
  <CLSCompliant(False)> _
  Public Property DBEngine() As dao.DBEngine
    Get
      Dim sNativeInfo As String = String.Empty
      Try
        Return moDBEngine
      Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
        '-> 01/04/07
        LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
    Set(ByVal Value As dao.DBEngine)
      moDBEngine = Value
    End Set
  End Property

#End Region

  '------------------------------  Data Deletion Methods
  Public Sub DeleteSection(ByVal sSection As String) Implements INSINI.DeleteSection
    ' Deletes the table rows first, then requeries so the recordset no longer holds them before
    ' SaveTypedData searches it, and finally drops the memory section; a missing section changes
    ' nothing.
    Dim sSQL As String
    Dim sNativeInfo As String = String.Empty
    Try
      If mbDatabase Then
        sSQL = "DELETE * FROM [" & msTable & _
            "] WHERE Section='" & SQLFixup(sSection) & "'"
        moDB.Execute(sSQL)

        mrsData.Requery()
      End If

      If mcolData.Contains(sSection) Then
        mcolData.Remove(sSection)
      End If
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' Removes items whose names begin with param_. In the Jet LIKE pattern, * matches any run of
  ''' characters and _ is a literal character. In memory, keys are trimmed and lower-cased first, so
  ''' "Param_1" also matches.
  ''' </summary>
  Public Sub DeleteParamInOneSection(ByVal sSection As String)
    Dim sNativeInfo As String = String.Empty
    Try
      Dim nListToDelete As New ArrayList
      Dim nCount As Integer
      Dim sSQL As String
      Dim hList As System.Collections.SortedList

      If mbDatabase Then
        sSQL = "DELETE * FROM [" & msTable & _
            "] WHERE Section='" & SQLFixup(sSection) & "' AND Item LIKE 'param_*'"
        moDB.Execute(sSQL)

        mrsData.Requery()
      End If

      If mcolData.Contains(sSection) Then
        hList = mcolData(sSection)
        For nCount = 0 To hList.Count - 1
          If CStr(hList.GetKey(nCount)).Trim.ToLower.StartsWith("param_") Then nListToDelete.Add(nCount)
        Next
        ' Indexes are removed from the end: with matches at 1 and 3, index 3 goes before 1,
        ' whereas removing 1 first would shift the second match down to 2.
        For nCount = nListToDelete.Count - 1 To 0 Step -1
          hList.RemoveAt(nListToDelete(nCount))
        Next
        ' Stores back the same list object that was already changed in place.
        mcolData(sSection) = hList
      End If
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' Counts param_ items in the memory data only, without querying the table: -1 when the section
  ''' is missing, 0 when it exists with no such items, and 2 for items "param_a" and "PARAM_b".
  ''' </summary>
  Public Function GetNumberOfParametersFromDB(ByVal sSection As String) As Integer
    Dim sNativeInfo As String = String.Empty
    Try
      Dim nCount As Integer
      Dim nItem As Integer
      Dim hList As System.Collections.SortedList

      If mcolData.ContainsKey(sSection) Then
        hList = mcolData(sSection)
        For nCount = 0 To hList.Count - 1
          If CStr(hList.GetKey(nCount)).Trim.ToLower.StartsWith("param_") Then
            nItem += 1
          End If
        Next
      Else
        nItem = -1
      End If
      Return nItem
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' Deletes the row in the table and requeries the recordset, then removes the item from memory;
  ''' missing sections or items are ignored.
  ''' </summary>
  Public Sub DeleteItem(ByVal sSection As String, ByVal sItem As String) Implements INSINI.DeleteItem
    Dim hSection As System.Collections.SortedList
    Dim sSQL As String
    Dim sNativeInfo As String = String.Empty
    Try
      If mbDatabase Then
        sSQL = "DELETE * FROM [" & msTable & _
               "] WHERE Section='" & SQLFixup(sSection) & _
               "' AND Item='" & SQLFixup(sItem) & "'"

        moDB.Execute(sSQL)

        mrsData.Requery()
      End If

      If mcolData.Contains(sSection) Then
        hSection = mcolData(sSection)
        If hSection.Contains(sItem) Then
          hSection.Remove(sItem)
        End If
      End If
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  '------------------------------  Data Duplicates Methods

#Region "CopySection"

  ''' <summary>
  ''' Replaces the destination section with a copy of the source in both the table and memory.
  ''' Destination rows and the memory entry are removed first, so the copy neither adds to old items
  ''' nor collides with them.
  ''' </summary>
  Public Sub CopySection(ByVal sSectionSource As String, ByVal sSectionDestination As String)
    Dim iItem As Integer
    Dim sSQL As String
    Dim colSource As System.Collections.SortedList
    Dim colDestination As System.Collections.SortedList
    Dim sItem As String
    Dim sNativeInfo As String = String.Empty

    Try
      If mbDatabase Then
        sSQL = "DELETE * FROM [" & msTable & _
               "] WHERE Section='" & SQLFixup(sSectionDestination) & "'"
        moDB.Execute(sSQL)
      End If
      '   Clear the existing destination section and copy values
      '   over table regardless of whether there is a table
      If mcolData.Contains(sSectionDestination) Then
        mcolData.Remove(sSectionDestination)
      End If
      If mbDatabase Then
        ' INSERT...SELECT copies each source row with the destination name as a literal and keeps
        ' Type and every data column, so value types survive the copy.
        sSQL = "INSERT INTO [" & msTable & _
               "] (Section, Item, Type, Description, DataBoolean, DataDate, " & _
               "DataLong, DataString, DataSingle, DataDouble, DataCurrency, DataBlob) " & _
               "SELECT '" & SQLFixup(sSectionDestination) & "'" & _
               ", Item, Type, Description, DataBoolean, DataDate, " & _
               "DataLong, DataString, DataSingle, DataDouble, DataCurrency, DataBlob " & _
               "FROM [" & msTable & _
               "] WHERE Section='" & SQLFixup(sSectionSource) & "'"

        moDB.Execute(sSQL)

        mrsData.Requery()
      End If

      '----- Populate data array
      If Not mcolData.Contains(sSectionSource) Then
        ' When the source is not in memory, the destination stays absent from memory as well.
        Return
      End If
      colSource = mcolData(sSectionSource)
      colDestination = New System.Collections.SortedList(New CaseInsensitiveComparer())
      For iItem = 0 To colSource.Count - 1
        sItem = colSource.GetKey(iItem)
        ' Values are copied by reference, so a Byte() value is shared between both sections in
        ' memory.
        colDestination.Add(sItem, colSource(sItem))
      Next
      mcolData.Add(sSectionDestination, colDestination)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' Copies a section from another database file into this table. The destination rows here are
  ''' deleted, the source object inserts its rows into this file through CopyDBSectionTo, and this
  ''' object is then initialized again by path so memory shows the copied rows.
  ''' </summary>
  Public Sub CopySection(ByVal sSourcePath As String, ByVal sSectionSource As String, ByVal sSectionDestination As String)
    '---------------------- Copy from single file to another ini16 file
    Dim oIni As CIni
    Dim sSQL As String
    Dim sNativeInfo As String = String.Empty

    'm2.3.11 - if did not support it, make a error sign
    'm3.3.9  -> 09/12/2004 -> Solution is to support it
    Try
      oIni = New CIni(sSourcePath, "INI")

      '----- Assume there's a Database, otherwise raise an error
      If Not mbDatabase Then
        Throw New System.NotSupportedException("CopySection is not supported for non-database Ini objects")
      End If

      '----- Copy section from source
      sSQL = "DELETE * FROM [" & msTable & _
             "] WHERE Section='" & SQLFixup(sSectionDestination) & "'"
      moDB.Execute(sSQL)

      oIni.CopyDBSectionTo(msDatabasePath, msTable, sSectionSource, sSectionDestination)

      '-> Reload array with new data (after copy)
      oIni.Dispose()
      oIni = Nothing

      'If this ini is a link DB ReLoad from DataBase with the good DBEngine
      Initialize(msDatabasePath, msTable, vbNullString, Nothing, goDBEngine)

    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

#End Region

  ''' <summary>
  ''' Uses the IN clause to insert this table's rows of one section into a table in another file
  ''' over this object's connection. The destination table must already exist with these columns,
  ''' and any open object on that file does not see the rows until it reloads.
  ''' </summary>
  Public Sub CopyDBSectionTo(ByVal sDestinationPath As String, ByVal sDestinationTable As String, ByVal sSectionSource As String, ByVal sSectionDestination As String)
    Dim sSQL As String
    Dim sNativeInfo As String = String.Empty

    Try
      If Not mbDatabase Then
        Throw New System.NotSupportedException("CopySection is not supported for non-database Ini objects")
      End If

      '10/14/2004 - Fixed searchString for special characters (m3.3.20)
      sSQL = "INSERT INTO [" & sDestinationTable & _
        "] (Section, Item, Type, Description, DataBoolean, DataDate, " & _
        "DataLong, DataString, DataSingle, DataDouble, DataCurrency, DataBlob) " & _
        "IN '" & SQLFixup(sDestinationPath) & "'" & _
        " SELECT '" & SQLFixup(sSectionDestination) & _
        "', Item, Type, Description, DataBoolean, DataDate, " & _
        "DataLong, DataString, DataSingle, DataDouble, DataCurrency, DataBlob " & _
        "FROM [" & msTable & _
        "] WHERE [Section]='" & SQLFixup(sSectionSource) & "'"

      moDB.Execute(sSQL)

    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub


  '------------------------------  Clone methods
  Public Function Clone() As CIni
    ' Copies only sections and items into a new object; database path, table and connection are
    ' not carried over. The item lists are new, but the values themselves, arrays included, are
    ' shared.
    Dim sNativeInfo As String = String.Empty
    Try
      Dim hValue As System.Collections.SortedList
      Dim hValue2 As System.Collections.SortedList
      Dim iSection As Integer
      Dim iItem As Integer

      Dim oNew As CIni

      oNew = New CIni
      oNew.mcolData.Clear() ' Clean SortedList
      For iSection = 0 To mcolData.Count - 1
        hValue = mcolData.GetByIndex(iSection)
        hValue2 = New System.Collections.SortedList(New CaseInsensitiveComparer())
        For iItem = 0 To hValue.Count - 1
          hValue2.Add(hValue.GetKey(iItem), hValue.GetByIndex(iItem))
        Next
        oNew.mcolData.Add(mcolData.GetKey(iSection), hValue2)
      Next

      Return oNew
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

#End Region

#Region "Comparable methods"

  ''' <summary>
  ''' A missing section counts as an empty list, so two missing sections, or a missing and an empty
  ''' one, compare as 0.
  ''' </summary>
  Public Function CompareSections(ByVal sSection1 As String, ByVal sSection2 As String) As Integer
    '---> Used for open and update window position. (m3.4.19)
    Dim hSection1 As System.Collections.SortedList
    Dim hSection2 As System.Collections.SortedList
    Dim iComp As Integer
    Dim sNativeInfo As String = String.Empty
    Try
      If mcolData.Contains(sSection1) Then
        hSection1 = mcolData(sSection1)
      Else
        hSection1 = New System.Collections.SortedList(New CaseInsensitiveComparer())
      End If

      If mcolData.Contains(sSection2) Then
        hSection2 = mcolData(sSection2)
      Else
        hSection2 = New System.Collections.SortedList(New CaseInsensitiveComparer())
      End If

      iComp = CompareSections(hSection1, hSection2)
      Return iComp
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' Orders two sections by item count first, then item by item by key, by type name and by value;
  ''' the first difference decides.
  ''' </summary>
  Private Function CompareSections(ByVal oSection1 As System.Collections.SortedList, ByVal oSection2 As System.Collections.SortedList) As Integer
    Dim iItem As Integer
    Dim vData1 As Object
    Dim vData2 As Object
    Dim iComp As Integer
    Dim bDate1 As Date
    Dim bBoolean1 As Boolean
    Dim bByte1 As Byte
    Dim bDecimal1 As Decimal
    Dim lLong1 As Long
    Dim fSingle1 As Single
    Dim dDouble1 As Double
    Dim dDouble2 As Double
    Dim abBlob1() As Byte
    Dim abBlob2() As Byte
    Dim iPos As Integer

    iComp = oSection1.Count.CompareTo(oSection2.Count)
    If iComp <> 0 Then
      Return iComp
    End If

    ' Both lists are sorted case-insensitively, so equal indexes pair up; keys are compared with
    ' String.CompareTo, which is case-sensitive, so "Width" and "width" at the same index differ.
    For iItem = 0 To oSection1.Count - 1
      '----- Compare Item Name
      iComp = CStr(oSection1.GetKey(iItem)).CompareTo(CStr(oSection2.GetKey(iItem)))
      If iComp <> 0 Then
        Return iComp
      End If
      '----- Compare Item Values
      vData1 = oSection1.GetByIndex(iItem)
      vData2 = oSection2.GetByIndex(iItem)

      ' Type names are compared as text: an Int32 value against a String value compares
      ' "System.Int32" with "System.String" and gives a negative result.
      iComp = vData1.GetType.ToString.CompareTo(vData2.GetType.ToString)
      If iComp <> 0 Then Return iComp

      If vData1.GetType Is GetType(System.DateTime) Then
        bDate1 = vData1
        iComp = bDate1.CompareTo(CDate(vData2))
      ElseIf vData1.GetType Is GetType(System.Boolean) Then
        bBoolean1 = vData1
        iComp = bBoolean1.CompareTo(CBool(vData2))
      ElseIf vData1.GetType Is GetType(System.Byte) Then
        bByte1 = vData1
        iComp = bByte1.CompareTo(CByte(vData2))
      ElseIf vData1.GetType Is GetType(System.Int32) Then
        iComp = (CInt(vData1)).CompareTo(CInt(vData2))
      ElseIf vData1.GetType Is GetType(System.Decimal) Then
        bDecimal1 = vData1
        iComp = bDecimal1.CompareTo(CDec(vData2))
      ElseIf vData1.GetType Is GetType(System.Int64) Then
        lLong1 = vData1
        iComp = lLong1.CompareTo(CLng(vData2))
      ElseIf vData1.GetType Is GetType(System.String) Then
        iComp = (CStr(vData1)).CompareTo(CStr(vData2))
      ElseIf vData1.GetType Is GetType(System.Single) Then
        fSingle1 = vData1
        iComp = fSingle1.CompareTo(CSng(vData2))
      ElseIf vData1.GetType Is GetType(System.Double) Then
        dDouble1 = vData1
        dDouble2 = vData2
        iComp = dDouble1.CompareTo(dDouble2)
        ' Nonzero doubles count as equal within a relative 1e-6 of the first value: 100 and
        ' 100.00005 differ by 5e-7 relative and are equal, while 0 and 1e-12 still differ because
        ' one of them is zero.
        If iComp <> 0 AndAlso dDouble1 <> 0 AndAlso dDouble2 <> 0 Then
          If Math.Abs((dDouble1 - dDouble2) / dDouble1) < 0.000001 Then
            iComp = 0
          End If
        End If
      ElseIf vData1.GetType Is GetType(System.Byte()) Then
        abBlob1 = vData1
        abBlob2 = vData2
        ' A Nothing array sorts before a non-null one; two Nothing arrays are equal, and otherwise
        ' length and then each byte decide.
        If abBlob1 Is Nothing Or abBlob2 Is Nothing Then
          If abBlob1 Is Nothing And abBlob2 Is Nothing Then
            iComp = 0
          ElseIf abBlob1 Is Nothing Then
            iComp = -1
          Else
            iComp = 1
          End If
        Else
          iComp = abBlob1.Length.CompareTo(abBlob2.Length)
          If iComp = 0 Then
            '----- Compare the contents of both Arrays
            For iPos = 0 To abBlob1.Length - 1
              iComp = abBlob1(iPos).CompareTo(abBlob2(iPos))
              If iComp <> 0 Then
                Exit For
              End If
            Next
          End If
        End If
      Else
        ' A type outside this list, such as Int16, returns 1 at once, even when the two values are
        ' equal.
        Return 1
      End If
      If iComp <> 0 Then
        Return iComp
      End If
    Next iItem
    '----- If all items equal - both are equal
    Return 0
  End Function

  ''' <summary>
  ''' Compares two whole stores: section count, then section names in index order, then each pair of
  ''' sections through CompareSections.
  ''' </summary>
  Private Function CompareData(ByVal oData1 As System.Collections.SortedList, ByVal oData2 As System.Collections.SortedList) As Integer
    Dim iSection As Integer
    Dim sKey1 As String
    Dim sKey2 As String
    Dim iComp As Integer
    Dim colItems1 As System.Collections.SortedList
    Dim colItems2 As System.Collections.SortedList

    iComp = oData1.Count.CompareTo(oData2.Count)
    If iComp <> 0 Then Return iComp

    For iSection = 0 To oData1.Count - 1
      sKey1 = CStr(oData1.GetKey(iSection))
      sKey2 = CStr(oData2.GetKey(iSection))
      iComp = sKey1.CompareTo(sKey2)
      If iComp <> 0 Then Return iComp

      colItems1 = oData1.GetByIndex(iSection)
      colItems2 = oData2.GetByIndex(iSection)

      iComp = CompareSections(colItems1, colItems2)
      If iComp <> 0 Then Return iComp
    Next iSection
    '----- If same number of sections and all equal - both Data are equal
    Return 0
  End Function

  ''' <summary>
  ''' Only in-memory data is compared; database path, table and mode play no part. Nothing sorts
  ''' first, and a non-CIni argument throws ArgumentException.
  ''' </summary>
  Public Function CompareTo(ByVal oObj As Object) As Integer _
   Implements IComparable.CompareTo
    Dim sNativeInfo As String = String.Empty
    Try
      If oObj Is Nothing Then Return 1
      If Not TypeOf oObj Is CIni Then Throw New ArgumentException("Invalid object type (!=CIni).", oObj.ToString)

      Dim oIni As CIni

      oIni = oObj
      Return CompareData(mcolData, oIni.mcolData)
    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

#End Region

#Region "Interface implementations"

  ''' <summary>
  ''' Only mcolData is serialized; the Demand requires callers to hold the SerializationFormatter
  ''' permission.
  ''' </summary>
  <System.Security.Permissions.SecurityPermissionAttribute(System.Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> _
  Protected Sub GetObjectData(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
    oData.AddValue("mcolData", mcolData, GetType(System.Collections.SortedList))
  End Sub

  ''' <summary>
  ''' Field initializers run here as in any constructor, so a deserialized object is memory-only:
  ''' mbDatabase is False and the path is empty, which makes Reload do nothing and keeps saves in
  ''' memory.
  ''' </summary>
  Protected Sub New(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext)
    MyBase.New()
    mcolData = oData.GetValue("mcolData", GetType(System.Collections.SortedList))
  End Sub

  ''' <summary>
  ''' With no database this disposes the object; otherwise it binds to the caller's open database
  ''' with the table name "Ini".
  ''' </summary>
  Private Sub Initialize(ByVal oDB As dao.Database, ByVal sPath As String) Implements INSINI.Initialize
    If oDB Is Nothing Then
      Dispose()
    Else
      Initialize(sPath, "Ini", vbNullString, oDB, goDBEngine)
    End If
  End Sub

#Region "LoadData"

  ''' <summary>
  ''' These INSINI members only pick the matching LoadData overload, so they share its memory-only
  ''' lookup and its default handling.
  ''' </summary>
  Private Function LoadBoolean(ByVal sSection As String, ByVal sItem As String, ByVal bDefaultData As Boolean) As Boolean Implements INSINI.LoadBoolean
    Return LoadData(sSection, sItem, bDefaultData)
  End Function

  Private Function LoadDate(ByVal sSection As String, ByVal sItem As String, ByVal dDefaultData As Date) As Date Implements INSINI.LoadDate
    Return LoadData(sSection, sItem, dDefaultData)
  End Function

  Private Function LoadLong(ByVal sSection As String, ByVal sItem As String, ByVal nDefaultData As Integer) As Integer Implements INSINI.LoadLong
    Return LoadData(sSection, sItem, nDefaultData)
  End Function

  Private Function LoadSingle(ByVal sSection As String, ByVal sItem As String, ByVal fDefaultData As Single) As Single Implements INSINI.LoadSingle
    Return LoadData(sSection, sItem, fDefaultData)
  End Function

  Private Function LoadString(ByVal sSection As String, ByVal sItem As String, ByVal sDefaultData As String) As String Implements INSINI.LoadString
    Return LoadData(sSection, sItem, sDefaultData)
  End Function

  ''' <summary>
  ''' CType throws InvalidCastException when the default is neither Nothing nor a Byte array.
  ''' </summary>
  Private Function LoadBlob(ByVal sSection As String, ByVal sItem As String, ByVal oDefaultBlob As Object) As Object Implements INSINI.LoadBlob
    Return LoadData(sSection, sItem, CType(oDefaultBlob, Byte()))
  End Function

#End Region

#Region "SaveData"

  ''' <summary>
  ''' These INSINI members only pick the matching SaveData overload and its type tag.
  ''' </summary>
  Private Sub SaveBoolean(ByVal sSection As String, ByVal sItem As String, ByVal bData As Boolean) Implements INSINI.SaveBoolean
    SaveData(sSection, sItem, bData)
  End Sub

  Private Sub SaveDate(ByVal sSection As String, ByVal sItem As String, ByVal dData As Date) Implements INSINI.SaveDate
    SaveData(sSection, sItem, dData)
  End Sub

  Private Sub SaveLong(ByVal sSection As String, ByVal sItem As String, ByVal nData As Integer) Implements INSINI.SaveLong
    SaveData(sSection, sItem, nData)
  End Sub

  Private Sub SaveSingle(ByVal sSection As String, ByVal sItem As String, ByVal fData As Single) Implements INSINI.SaveSingle
    SaveData(sSection, sItem, fData)
  End Sub

  Private Sub SaveString(ByVal sSection As String, ByVal sItem As String, ByVal sData As String) Implements INSINI.SaveString
    SaveData(sSection, sItem, sData)
  End Sub

  ''' <summary>
  ''' A Nothing blob reaches SaveTypedData as Nothing and leaves the stored item unchanged.
  ''' </summary>
  Private Sub SaveBlob(ByVal sSection As String, ByVal sItem As String, ByVal oBlob As Object) Implements INSINI.SaveBlob
    SaveData(sSection, sItem, CType(oBlob, Byte()))
  End Sub

#End Region

#Region "INSDisplaySettings Methods"

  ''' <summary>
  ''' Colors here are plain Integers read through the Integer overload.
  ''' </summary>
  Private Function INSDisplaySettings_LineColor(ByVal sSection As String, ByVal sItem As String, ByVal lDefaultColor As Integer) As Integer Implements INSDisplaySettings.LineColor
    Return LoadData(sSection, sItem, lDefaultColor)
  End Function

  ''' <summary>
  ''' Stored as an Integer and cast back, so any stored number is returned even if no enuLineStyle
  ''' member has that value.
  ''' </summary>
  Private Function INSDisplaySettings_LineStyle(ByVal sSection As String, ByVal sItem As String, ByVal nDefaultLineStyle As modConstants.enuLineStyle) As modConstants.enuLineStyle Implements INSDisplaySettings.LineStyle
    Return CType(LoadData(sSection, sItem, CType(nDefaultLineStyle, Integer)), modConstants.enuLineStyle)
  End Function

  ''' <summary>
  ''' Reads through the Short overload, which narrows the stored number on return.
  ''' </summary>
  Private Function INSDisplaySettings_LineWidth(ByVal sSection As String, ByVal sItem As String, ByVal nDefaultLineWidth As Short) As Short Implements INSDisplaySettings.LineWidth
    Return LoadData(sSection, sItem, nDefaultLineWidth)
  End Function

#End Region

  ''' <summary>
  ''' These members pass straight to the shared INI file helpers and do not use the object's data.
  ''' </summary>
  Private Function LoadStringFromIniVB6(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal sDefault As String) As String Implements INSINI.LoadStringFromIniVB6
    Return LoadStringFromIni(sPath, sSection, sItem, sDefault)
  End Function

  Private Sub SaveStringToIniVB6(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal sValue As String) Implements INSINI.SaveStringToIniVB6
    SaveStringToIni(sPath, sSection, sItem, sValue)
  End Sub

  Private Function INSINI_LoadStringBooleanFromIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal bDefault As Boolean) As Boolean Implements INSINI.LoadStringBooleanFromIni
    Return LoadStringBooleanFromIni(sPath, sSection, sItem, bDefault)
  End Function

  Private Sub INSINI_SaveStringBooleanToIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal bNewValue As Boolean) Implements INSINI.SaveStringBooleanToIni
    SaveStringBooleanToIni(sPath, sSection, sItem, bNewValue)
  End Sub

  ''' <summary>
  ''' Works entirely on dbDest, not on this object's database or memory. It links the source file's
  ''' table, replaces the section's rows in dest from it and reports whether the insert copied any
  ''' row.
  ''' </summary>
  <CLSCompliant(False)> _
  Public Function CopyTableDataFromExternalDB(ByVal dbDest As dao.Database, ByVal sTable As String, ByVal sSourceName As String, ByVal sSection As String) As Boolean _
  Implements INSINI.CopyTableDataFromExternalDB
    Dim sSQL As String
    Dim tdf As dao.TableDef
    Dim sNativeInfo As String = String.Empty
    Try
      '-> We copy the complete table sTable from sSourceName database to section sSection in the destinationDB
      '-> if the destination section exist, cleanup all the item before copy
      CopyTableDataFromExternalDB = True

      dbDest.TableDefs.Refresh()
      ' Create the linked table.
      If DAOTableExists(dbDest, "LinkedTable") Then
        ' An existing table named LinkedTable in the destination is deleted so the link can be
        ' created under that name.
        dbDest.TableDefs.Delete("LinkedTable")
      End If
      ' The linked table points at sTable inside sSourceName, which lets a single INSERT...SELECT
      ' in dbDest read rows from the other file.
      tdf = dbDest.CreateTableDef("LinkedTable")
      tdf.Connect = ";DATABASE=" & sSourceName
      tdf.SourceTableName = sTable
      dbDest.TableDefs.Append(tdf)
      ' Copy all the data from the linked table to your table.
      sSQL = "DELETE * FROM " & sTable & " WHERE Section='" & SQLFixup(sSection) & "'"
      ' Rows of the section already in dest are removed first, so copied rows do not meet old rows
      ' of the same section.
      dbDest.Execute(sSQL)
      sSQL = "INSERT INTO " & sTable & _
        " SELECT * FROM LinkedTable WHERE Section ='" & SQLFixup(sSection) & "'"
      dbDest.Execute(sSQL)

      ' RecordsAffected reflects the last Execute, the INSERT, so 0 copied rows gives False.
      If dbDest.RecordsAffected = 0 Then
        CopyTableDataFromExternalDB = False ' nothing to copy
      Else
        CopyTableDataFromExternalDB = True
      End If
      ' Delete the linked table.
      dbDest.Execute("DROP TABLE LinkedTable")

    Catch exc As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
      '-> 01/04/07
      LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

#End Region

#Region "Private methods"

  ''' <summary>
  ''' The recordset is closed before its database. An external database is only released, never
  ''' closed. mcolData and the engine become Nothing while mbDatabase, msTable and msDatabasePath
  ''' keep their values.
  ''' </summary>
  Private Sub Cleanup()
    If Not mrsData Is Nothing Then
      '----- Cleanup Recordset
      mrsData.Close()
      mrsData = Nothing
    End If

    If Not moDB Is Nothing Then
      '----- Cleanup Database
      If Not mbExternalDatabase Then
        '----- Only close if created within the Instance - otherwise let client destroy
        moDB.Close()
      End If
      moDB = Nothing
    End If

    If Not mcolData Is Nothing Then
      '----- Cleanup array
      mcolData.Clear()
      mcolData = Nothing
    End If

    moDBEngine = Nothing
  End Sub

#End Region

End Class
