' Adds one private Integer field to partial PointData.
Imports AlbeTix
Imports OTUtility2008

Partial Public Class PointData

#Region "Refx Control Field Data Members"

    ''' <summary>
    ''' Dim here means Private; it starts at zero.
    ''' </summary>
    Dim m_LastControlFieldKey As Integer = 0

#End Region
    
End Class
