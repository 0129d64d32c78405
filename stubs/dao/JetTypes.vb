' Stand-in for the Microsoft Jet 4.0 data types: the Jet type of a column is its SQLite declared type (TEXT(50),
' LONG, SMALLINT, BIT, DATETIME, SINGLE, DOUBLE, CURRENCY, LONGTEXT, LONGBINARY, COUNTER, ...); dates are stored
' as "yyyy-MM-dd HH:mm:ss" text (so they compare as dates), Yes/No as -1/0.
Option Strict Off
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports dao

Namespace JetEngine

    Public NotInheritable Class CJetTypes

        Public Const ISO_DATE As String = "yyyy-MM-dd HH:mm:ss"
        Private Shared ReadOnly moIsoDate As New Regex("^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}$")

        Public Shared Function FormatDate(ByVal d As Date) As String
            Return d.ToString(ISO_DATE, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The DAO type of an SQLite declared type (0 when none is declared).</summary>
        Public Shared Function FromDeclared(ByVal sDeclared As String) As Integer
            If String.IsNullOrEmpty(sDeclared) Then Return 0
            Dim s As String = sDeclared.Trim().ToUpperInvariant()
            Dim n As Integer = s.IndexOfAny(New Char() {"("c, " "c})
            If n > 0 Then s = s.Substring(0, n)
            Select Case s
                Case "BIT", "YESNO", "LOGICAL", "LOGICAL1", "BOOLEAN", "BOOL"
                    Return DataTypeEnum.dbBoolean
                Case "BYTE", "TINYINT", "INTEGER1"
                    Return DataTypeEnum.dbByte
                Case "SHORT", "SMALLINT", "INTEGER2"
                    Return DataTypeEnum.dbInteger
                Case "LONG", "INT", "INTEGER", "INTEGER4", "COUNTER", "AUTOINCREMENT", "IDENTITY"
                    Return DataTypeEnum.dbLong
                Case "CURRENCY", "MONEY"
                    Return DataTypeEnum.dbCurrency
                Case "SINGLE", "REAL", "FLOAT4", "IEEESINGLE"
                    Return DataTypeEnum.dbSingle
                Case "DOUBLE", "FLOAT", "FLOAT8", "IEEEDOUBLE", "NUMBER"
                    Return DataTypeEnum.dbDouble
                Case "DECIMAL", "NUMERIC", "DEC"
                    Return DataTypeEnum.dbDecimal
                Case "DATETIME", "DATE", "TIME", "TIMESTAMP", "SMALLDATETIME"
                    Return DataTypeEnum.dbDate
                Case "TEXT", "VARCHAR", "CHAR", "CHARACTER", "STRING", "NVARCHAR", "NCHAR", "ALPHANUMERIC", "VARYING"
                    Return DataTypeEnum.dbText
                Case "LONGTEXT", "MEMO", "NOTE", "LONGCHAR", "NTEXT"
                    Return DataTypeEnum.dbMemo
                Case "LONGBINARY", "IMAGE", "OLEOBJECT", "GENERAL", "BLOB"
                    Return DataTypeEnum.dbLongBinary
                Case "BINARY", "VARBINARY"
                    Return DataTypeEnum.dbBinary
                Case "GUID", "UNIQUEIDENTIFIER"
                    Return DataTypeEnum.dbGUID
                Case "BIGINT"
                    Return DataTypeEnum.dbBigInt
            End Select
            Return 0
        End Function

        ''' <summary>The declared size: characters of a text column, bytes of the fixed types.</summary>
        Public Shared Function SizeOf(ByVal sDeclared As String, ByVal nType As Integer) As Integer
            Dim oMatch As Match = Regex.Match(If(sDeclared, ""), "\(\s*(\d+)")
            Select Case nType
                Case DataTypeEnum.dbText, DataTypeEnum.dbBinary, DataTypeEnum.dbChar, DataTypeEnum.dbVarBinary
                    If oMatch.Success Then Return CInt(oMatch.Groups(1).Value)
                    Return 255
                Case DataTypeEnum.dbBoolean, DataTypeEnum.dbByte : Return 1
                Case DataTypeEnum.dbInteger : Return 2
                Case DataTypeEnum.dbLong, DataTypeEnum.dbSingle : Return 4
                Case DataTypeEnum.dbCurrency, DataTypeEnum.dbDouble, DataTypeEnum.dbDate, DataTypeEnum.dbBigInt : Return 8
                Case DataTypeEnum.dbGUID : Return 16
                Case DataTypeEnum.dbDecimal : Return 16
            End Select
            Return 0
        End Function

        ''' <summary>The Jet DDL type for a DAO type.</summary>
        Public Shared Function DeclaredFor(ByVal nType As Integer, ByVal nSize As Integer) As String
            Select Case nType
                Case DataTypeEnum.dbText : Return "TEXT(" & CStr(If(nSize > 0, nSize, 255)) & ")"
                Case DataTypeEnum.dbChar : Return "CHAR(" & CStr(If(nSize > 0, nSize, 255)) & ")"
                Case DataTypeEnum.dbMemo : Return "MEMO"
                Case DataTypeEnum.dbBoolean : Return "BIT"
                Case DataTypeEnum.dbByte : Return "BYTE"
                Case DataTypeEnum.dbInteger : Return "SMALLINT"
                Case DataTypeEnum.dbLong : Return "LONG"
                Case DataTypeEnum.dbCurrency : Return "CURRENCY"
                Case DataTypeEnum.dbSingle : Return "SINGLE"
                Case DataTypeEnum.dbDouble, DataTypeEnum.dbFloat : Return "DOUBLE"
                Case DataTypeEnum.dbDate, DataTypeEnum.dbTime, DataTypeEnum.dbTimeStamp : Return "DATETIME"
                Case DataTypeEnum.dbBinary : Return "BINARY(" & CStr(If(nSize > 0, nSize, 255)) & ")"
                Case DataTypeEnum.dbVarBinary : Return "VARBINARY(" & CStr(If(nSize > 0, nSize, 255)) & ")"
                Case DataTypeEnum.dbLongBinary : Return "LONGBINARY"
                Case DataTypeEnum.dbGUID : Return "GUID"
                Case DataTypeEnum.dbDecimal, DataTypeEnum.dbNumeric : Return "DECIMAL"
                Case DataTypeEnum.dbBigInt : Return "BIGINT"
            End Select
            Throw CJetError.Make(3259, "Invalid field data type.")
        End Function

        Public Shared Function IsText(ByVal nType As Integer) As Boolean
            Return nType = DataTypeEnum.dbText OrElse nType = DataTypeEnum.dbMemo OrElse nType = DataTypeEnum.dbChar
        End Function

        ''' <summary>The DAO type of a .NET value (for expression columns).</summary>
        Public Shared Function TypeOfValue(ByVal oValue As Object) As Integer
            If TypeOf oValue Is Boolean Then Return DataTypeEnum.dbBoolean
            If TypeOf oValue Is Byte Then Return DataTypeEnum.dbByte
            If TypeOf oValue Is Short Then Return DataTypeEnum.dbInteger
            If TypeOf oValue Is Integer OrElse TypeOf oValue Is Long Then Return DataTypeEnum.dbLong
            If TypeOf oValue Is Decimal Then Return DataTypeEnum.dbCurrency
            If TypeOf oValue Is Single Then Return DataTypeEnum.dbSingle
            If TypeOf oValue Is Double Then Return DataTypeEnum.dbDouble
            If TypeOf oValue Is Date Then Return DataTypeEnum.dbDate
            If TypeOf oValue Is Byte() Then Return DataTypeEnum.dbLongBinary
            Return DataTypeEnum.dbText
        End Function

        Public Shared Function ToDate(ByVal oValue As Object) As Date
            If TypeOf oValue Is Date Then Return CDate(oValue)
            If TypeOf oValue Is String Then
                Dim s As String = CStr(oValue).Trim()
                Dim d As Date
                If Date.TryParseExact(s, New String() {ISO_DATE, "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
                If IsNumeric(s) Then Return Date.FromOADate(CDbl(s))
                Return CDate(s)
            End If
            If TypeOf oValue Is Byte() Then Throw New InvalidCastException()
            Return Date.FromOADate(Convert.ToDouble(oValue))
        End Function

        Private Shared Function ToBool(ByVal oValue As Object) As Boolean
            If TypeOf oValue Is String Then
                Dim s As String = CStr(oValue).Trim()
                If String.Equals(s, "Yes", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(s, "On", StringComparison.OrdinalIgnoreCase) Then Return True
                If String.Equals(s, "No", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(s, "Off", StringComparison.OrdinalIgnoreCase) Then Return False
            End If
            Return CBool(oValue)
        End Function

        ''' <summary>A value (as stored, or as a caller gives it) as the .NET value of the Jet type nType;
        ''' nType 0 (no declared type) keeps the value, with ISO date text read as a date.</summary>
        Public Shared Function ToJet(ByVal oValue As Object, ByVal nType As Integer) As Object
            If oValue Is Nothing OrElse TypeOf oValue Is DBNull Then Return DBNull.Value
            Try
                Select Case nType
                    Case 0
                        If TypeOf oValue Is Long AndAlso CLng(oValue) >= Integer.MinValue AndAlso CLng(oValue) <= Integer.MaxValue Then Return CInt(oValue)
                        If TypeOf oValue Is String AndAlso moIsoDate.IsMatch(CStr(oValue)) Then Return ToDate(oValue)
                        Return oValue
                    Case DataTypeEnum.dbBoolean : Return ToBool(oValue)
                    Case DataTypeEnum.dbByte : Return CByte(oValue)
                    Case DataTypeEnum.dbInteger : Return CShort(oValue)
                    Case DataTypeEnum.dbLong : Return CInt(oValue)
                    Case DataTypeEnum.dbBigInt : Return CLng(oValue)
                    Case DataTypeEnum.dbCurrency, DataTypeEnum.dbDecimal, DataTypeEnum.dbNumeric : Return CDec(oValue)
                    Case DataTypeEnum.dbSingle : Return CSng(oValue)
                    Case DataTypeEnum.dbDouble, DataTypeEnum.dbFloat : Return CDbl(oValue)
                    Case DataTypeEnum.dbDate, DataTypeEnum.dbTime, DataTypeEnum.dbTimeStamp : Return ToDate(oValue)
                    Case DataTypeEnum.dbText, DataTypeEnum.dbMemo, DataTypeEnum.dbChar
                        If TypeOf oValue Is Byte() Then Return Encoding.Unicode.GetString(CType(oValue, Byte()))
                        If TypeOf oValue Is Char() Then Return New String(CType(oValue, Char()))
                        Return CStr(oValue)
                    Case DataTypeEnum.dbBinary, DataTypeEnum.dbLongBinary, DataTypeEnum.dbVarBinary
                        If TypeOf oValue Is String Then Return Encoding.Unicode.GetBytes(CStr(oValue))
                        Return CType(oValue, Byte())
                    Case DataTypeEnum.dbGUID
                        If TypeOf oValue Is Guid Then Return "{" & oValue.ToString().ToUpperInvariant() & "}"
                        Return CStr(oValue)
                End Select
            Catch ex As Exception When Not CJetError.IsJet(ex)
                Throw CJetError.Make(3421, "Data type conversion error.", ex)
            End Try
            Return oValue
        End Function

        ''' <summary>A .NET value as SQLite stores it: dates as ISO text, Yes/No as -1/0.</summary>
        Public Shared Function ToStore(ByVal oValue As Object) As Object
            If oValue Is Nothing OrElse TypeOf oValue Is DBNull Then Return DBNull.Value
            If TypeOf oValue Is Boolean Then Return If(CBool(oValue), -1L, 0L)
            ' Dates are written as text to whole seconds, so any fraction of a second is dropped.
            ' Jet instead stores a date as an 8-byte double that keeps the fraction.
            If TypeOf oValue Is Date Then Return FormatDate(CDate(oValue))
            If TypeOf oValue Is [Enum] Then Return Convert.ToInt64(oValue)
            If TypeOf oValue Is Single OrElse TypeOf oValue Is Decimal Then Return Convert.ToDouble(oValue)
            If TypeOf oValue Is Byte OrElse TypeOf oValue Is Short OrElse TypeOf oValue Is Integer OrElse TypeOf oValue Is SByte OrElse
               TypeOf oValue Is UShort OrElse TypeOf oValue Is UInteger Then Return Convert.ToInt64(oValue)
            If TypeOf oValue Is Char Then Return oValue.ToString()
            If TypeOf oValue Is Char() Then Return New String(CType(oValue, Char()))
            If TypeOf oValue Is Guid Then Return "{" & oValue.ToString().ToUpperInvariant() & "}"
            Return oValue
        End Function

        ''' <summary>Compares two Jet values as Jet orders them (Null first, text without regard to case).</summary>
        Public Shared Function Compare(ByVal a As Object, ByVal b As Object) As Integer
            Dim bNullA As Boolean = a Is Nothing OrElse TypeOf a Is DBNull
            Dim bNullB As Boolean = b Is Nothing OrElse TypeOf b Is DBNull
            If bNullA OrElse bNullB Then Return If(bNullA, 0, 1) - If(bNullB, 0, 1)
            If TypeOf a Is String OrElse TypeOf b Is String Then Return String.Compare(CStr(a), CStr(b), StringComparison.OrdinalIgnoreCase)
            If TypeOf a Is Date OrElse TypeOf b Is Date Then Return ToDate(a).CompareTo(ToDate(b))
            If TypeOf a Is Boolean Then a = If(CBool(a), -1, 0)
            If TypeOf b Is Boolean Then b = If(CBool(b), -1, 0)
            Return Convert.ToDouble(a).CompareTo(Convert.ToDouble(b))
        End Function

    End Class

End Namespace
