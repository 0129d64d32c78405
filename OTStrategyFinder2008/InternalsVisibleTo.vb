' OTStrategyWizard2008's Strategy Finder form (the one the main menu opens) runs this part's CExperiment and frmParamValues.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("OTStrategyWizard2008")>
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("OT2008.Tests")>
