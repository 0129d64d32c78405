' Holds analysis results as plain public fields with no logic: two equity statistics objects, the
' analysis settings, equity parameters, six deviation scores, an overall deviation and a fitness
' value.
Option Strict Off
Option Explicit On


Public Class CStatistics


	Public moBTEquityStatistics As AlbeTix.CEquityStatistics
	Public moFTEquityStatistics As AlbeTix.CEquityStatistics

	Public mtSettings As AlbeTix.TypeAnalyzeSettings
	Public moEquityParameters As AlbeTix.CEquityParameters

	Public mfDeviationROIWDD As Single
	Public mfDeviationROI As Single
	Public mfDeviationPPT As Single
	Public mfDeviationHR As Single
	Public mfDeviationAvgWin As Single
	Public mfDeviationAvgWinAvgLoss As Single
	Public mfFitness As Single

	Public mfDeviation As Single

End Class
