''' <summary>
''' A genetic algorithm run of a strategy block: its name, population size and the folder of
''' its knowledge bases. OTVotingEngine2008 CTesting asks CheckKBs whether the long and short knowledge bases
''' were trained and whether any data was collected. The knowledge bases are the files
''' "name_Long.kb" and "name_Short.kb" in that folder: training writes them from the data it
''' collected, so a file that is there holds the data, and one with content a trained base.
''' </summary>
Public Class CGeneticAlgorithm

    Private msName As String
    Private mnPopulation As Integer
    Private msPath As String

    Public Sub New(ByVal sName As String, ByVal nPopulation As Integer, ByVal sPath As String)
        msName = sName
        mnPopulation = nPopulation
        msPath = sPath
    End Sub

    Public Sub CheckKBs(ByRef bLongTrained As Boolean, ByRef bShortTrained As Boolean, ByRef bDataCollected As Boolean)
        Dim oLong As New System.IO.FileInfo(KBPath(True))
        Dim oShort As New System.IO.FileInfo(KBPath(False))
        bLongTrained = oLong.Exists AndAlso oLong.Length > 0
        bShortTrained = oShort.Exists AndAlso oShort.Length > 0
        bDataCollected = oLong.Exists OrElse oShort.Exists
    End Sub

    ''' <summary>The knowledge-base file of the long (bLong) or the short side.</summary>
    Public Function KBPath(ByVal bLong As Boolean) As String
        Return System.IO.Path.Combine(msPath, msName & If(bLong, "_Long.kb", "_Short.kb"))
    End Function

End Class
