Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008
Imports OTUtility2008.modMain

' The piece of CDataServer that holds the open profile's data settings (Edit > Data Settings): section
' INI_SECT_DATA of the profile's INI.
Partial Public Class CDataServer

    Private msDataSource As String = ""
    Private msDataPath As String = ""

    ''' <summary>The data source (a name of goOTProcessCallback.GetLoadSaveDataSources) that end-of-day data loads from.</summary>
    Public Property DataSource() As String
        Get
            Return msDataSource
        End Get
        Set(ByVal Value As String)
            msDataSource = Value
        End Set
    End Property

    ''' <summary>The path handed to the data source's loader.</summary>
    Public Property DataPath() As String
        Get
            Return msDataPath
        End Get
        Set(ByVal Value As String)
            msDataPath = Value
        End Set
    End Property

    ''' <summary>Reads the data settings; a profile without them gets the program's own store and 500 saved bars.</summary>
    Public Sub LoadSettings(ByVal oIni As CIni)
        msDataSource = oIni.LoadData(INI_SECT_DATA, "DataSource", "Nirvana")
        msDataPath = oIni.LoadData(INI_SECT_DATA, "DataPath", "")
        mnMaxBarsSaved = oIni.LoadData(INI_SECT_DATA, "MaxBarsSaved", 500)
        mbRequestPrePostMarketData = oIni.LoadData(INI_SECT_DATA, "PrePostMarketData", False)
        goGlobals.OnDemand = oIni.LoadData(INI_SECT_DATA, "OnDemand", False)
    End Sub

    Public Sub SaveSettings(ByVal oIni As CIni)
        oIni.SaveData(INI_SECT_DATA, "DataSource", msDataSource)
        oIni.SaveData(INI_SECT_DATA, "DataPath", msDataPath)
        oIni.SaveData(INI_SECT_DATA, "MaxBarsSaved", mnMaxBarsSaved)
        oIni.SaveData(INI_SECT_DATA, "PrePostMarketData", mbRequestPrePostMarketData)
        oIni.SaveData(INI_SECT_DATA, "OnDemand", goGlobals.OnDemand)
    End Sub

End Class
