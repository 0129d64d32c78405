''' <summary>Gold-link data of a strategy (declared by CStrategyManager.LoadStrategies; it holds nothing yet).</summary>
Friend Class CGoldLinkInfo
End Class
