Option Strict Off
Option Explicit On

Namespace Strategyform

    ''' <summary>
    ''' The Strategy Finder's file names (namespace OTStrategyWizard2008.Strategyform, which OTCore2008 imports).
    ''' </summary>
    Public Module modStrategyForm

        ''' <summary>Extension of the files Load / Copy keep the Strategy Finder settings in.</summary>
        Public Const SF_SETTINGS_EXT As String = "sfs"

    End Module

End Namespace
