' Shared constants for the program: product identifiers, folder-relative INI and log paths, a
' registry key path, INI section names, and a line style enum.
Option Strict On
Option Explicit On

Public Module modConstants
   Public Const PRODUCT_VERSION_FULL As String = "13.4.44.0"

   'External Application Names
   Public Const PRODUCTEXENAME As String = "OT2008"
   Public Const PRODUCT As String = "OmniTrader"
   Public Const PRODUCT_NAME_FULL_SHORT As String = "VCheck"

   'General Ini files used by programs
   Public Const CLEAN_INI As String = "Database\otcln.ini" 'CLEANINI
   ''' <summary>
   ''' A bare file name with no folder, unlike CLEAN_INI and ERROR_LOG.
   ''' </summary>
   Public Const CLEAN_LOG As String = "otclnlog.txt" 'CLN log file path

   'These should be used as referecne-able constansts
   Public Const SECT_GENERAL As String = "GENERAL"

   Public Const ERROR_LOG As String = "Logs\VCheck.log" 'Error Logs
   ''' <summary>
   ''' 30000 bytes is roughly 29 KB.
   ''' </summary>
   Public Const LIMITLOGSIZE As Integer = 30000 ' Max Size of Log file in bytes

   'ApplicationPath 
   Public Const REG_APP_PATH As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\"

   ''' <summary>
   ''' Section names used to look up groups of entries in the INI files.
   ''' </summary>
   Public Const INI_SECT_PROD As String = "OTDIR"
   Public Const INI_SECT_PRODDLLS As String = "OTDIRDlls"
   Public Const INI_SECT_PLUGINS As String = "PLUGINS"
   Public Const INI_SECT_SYS As String = "WINSYSDIR"
   Public Const INI_SECT_ADO As String = "MSADO"
   Public Const INI_SECT_DAO As String = "MSDAO"
   Public Const INI_SECT_WIN As String = "WINDIR"
   Public Const INI_SECT_TEMP As String = "TEMPDIR"
   Public Const INI_SECT_ROOT As String = "ROOTDIR"
   Public Const INI_SECT_SYSADO As String = "SYSADO"
   Public Const INI_SECT_REG As String = "REG"
   Public Const INI_SECT_REGVER As String = "REGVER"


   ''' <summary>
   ''' The fixed Guid keeps the enum's identity stable when it is exposed through COM.
   ''' </summary>
   <System.Runtime.InteropServices.Guid("16841EA0-0907-4bda-A0C5-201C703216EF")> _
   Public Enum enuLineStyle
      ''' <summary>
      ''' Explicit values 0 to 4 keep stored or passed numbers meaningful if members are reordered.
      ''' </summary>
      enuLineStyleSolid = 0
      enuLineStyleDash = 1
      enuLineStyleDot = 2
      enuLineStyleDashDot = 3
      enuLineStyleDashDotDot = 4
   End Enum

End Module
