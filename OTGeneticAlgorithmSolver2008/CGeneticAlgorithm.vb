''' <summary>
''' A genetic algorithm run of a strategy block: its name, population size and the folder of
''' its knowledge bases. 001 CTesting asks CheckKBs whether the long and short knowledge bases
''' were trained and whether any data was collected.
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
        Throw New NotImplementedException()
    End Sub

End Class
