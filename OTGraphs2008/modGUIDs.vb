' Defines constant GUID strings: one for the assembly and, for each of eleven names, a class
' identifier paired with an interface identifier. Each is stored as hyphenated text without
' braces, so anything using it receives a string rather than a Guid value. Being Friend, they are
' visible only inside this assembly.
Option Explicit On

Friend Module modGUIDs
    ''' <summary>
    ''' Every value in this module should stay distinct, because a duplicate would give two
    ''' identities the same GUID.
    ''' </summary>
    Friend Const ASSEMBLY_GUID As String = "C1A6BDF4-D5F2-4A64-B7D3-83EB92253C0B"
    
    Friend Const CDrawAlertClassId As String = "857008AD-16C0-4F95-B6AC-EAF2C51A7307"
    Friend Const CDrawAlertInterfaceId As String = "AFFF6332-D902-41D3-86E6-B01EDD34EB8D"
    
    Friend Const CDrawEightsClassId As String = "7679AF6F-5C32-4A02-9D61-9B066274CDD4"
    Friend Const CDrawEightsInterfaceId As String = "1D82489E-9396-4067-8AF5-562345F8976A"
    
    Friend Const CDrawEquityCurveClassId As String = "A0E306D2-4537-4F02-8371-6D8A50E66851"
    Friend Const CDrawEquityCurveInterfaceId As String = "E3F71E41-3AFA-4CEC-B9C6-0FC8D60241F3"
    
    ''' <summary>
    ''' The lowercase hex digits here and in the StrategyFinderCurve pair still parse as a Guid, but
    ''' an ordinal string comparison against an uppercase form would not match.
    ''' </summary>
    Friend Const CDrawFulcrumClassId As String = "F7C9A07B-41C1-4ae7-A9B0-8DF76665C4FC"
    Friend Const CDrawFulcrumInterfaceId As String = "33E08B28-AB41-4498-A700-641D9F2C032F"
    
    Friend Const CDrawRewardRiskClassId As String = "8CB2BFD5-914D-423E-AD32-224F956DC840"
    Friend Const CDrawRewardRiskInterfaceId As String = "DF42E252-749F-4367-A8EA-9A2592369451"
    
    Friend Const CDrawSignalClassId As String = "2DD9ED5D-75FA-4B51-93FC-060A2C1DF6C4"
    Friend Const CDrawSignalInterfaceId As String = "A680123E-2940-424D-B1B8-FD6BDC31E6E6"
    
    Friend Const CDrawStrategyFinderCurveClassId As String = "22A0F794-67AB-432c-91CB-23DBAA8534FC"
    Friend Const CDrawStrategyFinderCurveInterfaceId As String = "0E6ACF2E-3D96-407d-B0E6-AA4FB9A93AE2"
    
    Friend Const CDrawTrendlineClassId As String = "305CE89E-93C3-442B-933A-A74E0E7C84DD"
    Friend Const CDrawTrendlineInterfaceId As String = "70D4F5C4-117A-47C8-8EF5-BE0382F0971A"
    
    Friend Const COTGraphsLibClassId As String = "9E62AA14-5EB2-454A-81A9-455FBF346E02"
    Friend Const COTGraphsLibInterfaceId As String = "4C4D5D45-D380-472C-AE7F-AD8AEE8C0BBA"
    
    Friend Const CSystemPlotClassId As String = "016C1F51-2E05-4C11-A85D-7313E491D8EF"
    Friend Const CSystemPlotInterfaceId As String = "099D90EA-44EC-4AFE-ACA0-CD5C7E527947"
    
    Friend Const CSystemPlotObjClassId As String = "57221A16-8F77-477D-AF6A-F388DB2E5E50"
    Friend Const CSystemPlotObjInterfaceId As String = "DA3B6DFB-E79B-4D74-A532-A806D1450B24"
    
End Module
