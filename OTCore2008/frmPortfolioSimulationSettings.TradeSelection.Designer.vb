Partial Class frmPortfolioSimulationSettings
    Inherits AlbeTix.frmBase

    Friend WithEvents chkTradeinIncrementsOf As System.Windows.Forms.CheckBox
    Friend WithEvents chkMaxAmount As System.Windows.Forms.CheckBox
    Friend WithEvents chkMinAmount As System.Windows.Forms.CheckBox
    Friend WithEvents chkMaxShares As System.Windows.Forms.CheckBox
    Friend WithEvents chkMinShares As System.Windows.Forms.CheckBox
    Friend WithEvents chkMinPercent As System.Windows.Forms.CheckBox
    Friend WithEvents tabTradeSelection As System.Windows.Forms.TabPage
    Friend WithEvents fraRankTradesBy As System.Windows.Forms.GroupBox
    Friend WithEvents cmbDirection4 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbRank4 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbDirection3 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbRank3 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbDirection2 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbRank2 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbDirection1 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbRank1 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbDirection0 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbRank0 As System.Windows.Forms.ComboBox
    Friend WithEvents chkReUseIntradayMoney As System.Windows.Forms.CheckBox

End Class
