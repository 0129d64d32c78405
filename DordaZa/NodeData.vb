' Adds one private Integer field to partial NodeData.
Imports AlbeTix

Partial Public Class NodeData

#Region "Refx Control Field Data Members"

    ''' <summary>
    ''' Dim here means Private; it starts at zero.
    ''' </summary>
    Dim m_LastControlFieldKey As Integer = 0

#End Region

End Class
