' Loads an assembly from a file path and reports which parameters of one public method carry
' custom attributes. A lookup picks the first method whose name matches case-insensitively and
' whose parameter count matches. It returns one "0" or "1" flag per parameter, in order, joined by
' pipes.
Option Strict On
Option Explicit On 

Imports System.Reflection

Public Class CReadAssembly


    Dim moAssembly As System.Reflection.Assembly

    Friend Sub New(ByVal sAssemblyName As String)

        moAssembly = System.Reflection.Assembly.LoadFrom(sAssemblyName)

    End Sub

    ''' <summary>
    ''' Types and methods are scanned in the order reflection returns them, so the first match wins.
    ''' Nothing is returned when no method matches.
    ''' </summary>
    Friend Function GetParamterAttributes(ByVal sMethod As String, ByVal nParameterNum As Integer) As String

        Dim i As Integer
        Dim aoMethods() As MethodInfo
        Dim aoTypes() As System.Type
        Dim oType As System.Type
        Dim sParamAttr As String
        Dim j As Integer

        aoTypes = moAssembly.GetTypes()
        For j = 0 To aoTypes.Length - 1
            oType = aoTypes(j)
            aoMethods = oType.GetMethods()

            For i = 0 To aoMethods.Length - 1
                If StrComp(aoMethods(i).Name, sMethod, CompareMethod.Text) = 0 Then
                    If aoMethods(i).GetParameters.Length = nParameterNum Then
                        sParamAttr = GetParameters(aoMethods(i))
                        GetParamterAttributes = sParamAttr
                        Exit Function
                    End If
                End If
            Next i
        Next

        GetParamterAttributes = Nothing

    End Function

    Private Function GetParameters(ByVal oMethodInfo As MethodInfo) As String

        Dim aoParameters() As ParameterInfo
        Dim i As Integer
        Dim j As Integer
        Dim sParamAttr As String = String.Empty

        aoParameters = oMethodInfo.GetParameters()
        For i = 0 To aoParameters.Length - 1
            j = Attribute.GetCustomAttributes(aoParameters(i)).Length
            If j = 0 Then
                sParamAttr = sParamAttr & "0" & "|"
            Else
                sParamAttr = sParamAttr & "1" & "|"
            End If
        Next

        ' Drops the trailing pipe, so three parameters with only the second attributed give
        ' "0|1|0". A method with no parameters gives an empty string.
        If sParamAttr.Length > 0 Then sParamAttr = Left(sParamAttr, sParamAttr.Length - 1)
        Return sParamAttr

    End Function

End Class
