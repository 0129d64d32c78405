Option Explicit On
Option Strict On

Imports System.Management
Imports AlbeTix.modOTError
Imports AlbeTix.enuBaseError
Imports OTUtility2008.modTextIO

''' <summary>
''' Base64 and culture-aware number conversions.
''' </summary>
Module modTextUtils

    ''' <summary>
    ''' Invalid base64 throws FormatException. Bytes above 127 decode as "?".
    ''' </summary>
    Public Function ConvertBase64StringToASCII(ByVal sBase64String As String) As String

        Dim byteArray() As Byte = CType(Convert.FromBase64String(sBase64String), Byte())
        Dim sResults As String = System.Text.Encoding.ASCII.GetString(byteArray)
        Return sResults

    End Function

    ''' <summary>
    ''' This function will change a string of ASCII characters into a base 64 string so that 
    ''' it can use for transmitting or storing. 
    ''' </summary>

    Public Function ConvertASCIIStringToBase64(ByVal sASCIIString As String) As String

        ' Characters outside ASCII become "?", so a round trip loses them. Use the UTF8 pair for
        ' arbitrary text.
        Dim byteArray() As Byte = System.Text.Encoding.ASCII.GetBytes(sASCIIString)
        Return Convert.ToBase64String(byteArray)

    End Function

    Public Function ConvertBase64StringToUTF8(ByVal sBase64String As String) As String

        Dim byteArray As Byte() = Convert.FromBase64String(sBase64String)
        Dim sResults As String = System.Text.Encoding.UTF8.GetString(byteArray)
        Return sResults

    End Function

    Public Function ConvertUTF8StringToBase64(ByVal sUTF8String As String) As String

        Dim byteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(sUTF8String)
        Return Convert.ToBase64String(byteArray)

    End Function

    ''' <returns>Returns nothing in failure conditions.</returns>
    Public Function USDecimalValue(ByVal sValue As String) As Decimal

        ' 0 is returned for empty or non-numeric text. Nothing input throws on Length.
        Dim decValue As Decimal = 0

        ' US cultureinfo-
        '   decimal separator is '.'
        '   thousands separator is ','
        '   currency is us currency ($)
        Dim oNAmerCultureInfo As New Globalization.CultureInfo("EN-US", False)

        ' Local cultureinfo-
        '   decimal separator is determined by Windows regional settings control panel.
        Dim oLocalCultureInfo As New Globalization.CultureInfo(Globalization.CultureInfo.CurrentCulture.Name)

        If sValue.Length > 0 AndAlso IsNumeric(sValue) Then

            ' This throws if the text does not parse under the local culture.
            Dim decTest As Decimal = Decimal.Parse(sValue, oLocalCultureInfo)

            ' The text is in the local format, so it is read under the local culture.
            decValue = CType(Decimal.Parse(sValue, oLocalCultureInfo), Decimal)

        End If

        Return decValue

    End Function

    Public Function DecimalToLocalString(ByVal decValue As Decimal) As String

        ' The culture is rebuilt by name, so user regional overrides apply.
        Dim oLocalCultureInfo As New Globalization.CultureInfo(Globalization.CultureInfo.CurrentCulture.Name)
        DecimalToLocalString = decValue.ToString(oLocalCultureInfo)

    End Function

End Module
