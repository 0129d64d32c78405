Imports AlbeTix

Partial Public Class PositionData
End Class
