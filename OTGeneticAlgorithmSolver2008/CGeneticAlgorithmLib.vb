''' <summary>
''' Library object of the genetic algorithm solver; OTVotingEngine2008 keeps one in goGeneticAlgorithmLib and
''' imports the class. No caller uses a member of it.
''' </summary>
<ComClass()> _
Public Class CGeneticAlgorithmLib
End Class
