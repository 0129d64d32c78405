''' <summary>
''' Time-zone identifiers numbered 0 through 74 by implicit increment, with -1 as the invalid marker
''' and enuTZFirst and enuTZLast bounding the contiguous range.
''' </summary>
<System.Runtime.InteropServices.Guid("4F6A8D9B-0CAA-4B31-81CF-511C87CE88D8")>
Public Enum enuNSTimeZone

    enuTZInvalid = -1

    ''' <summary>
    ''' enuTZFirst and enuTZSystem share 0, so the system zone is the first entry and enuTZDateline
    ''' becomes 1.
    ''' </summary>
    enuTZFirst = 0
    enuTZSystem = 0
    enuTZDateline
    enuTZSamoa
    enuTZHawaiian
    enuTZAlaskan
    enuTZPacific
    enuTZMountain
    enuTZUSArizona
    enuTZCanadaCentral
    enuTZCentral
    enuTZMexico
    enuTZCentralAmerica
    enuTZEastern
    enuTZSAPacific
    enuTZUSIndiana
    enuTZAtlantic
    enuTZSAWestern
    enuTZPacificSA
    enuTZNewfoundland
    enuTZESouthAmerica
    enuTZSAEastern
    enuTZGreenland
    enuTZMidAtlantic
    enuTZAzores
    enuTZCapeVerde
    enuTZGMT
    enuTZGreenwich
    enuTZCentralEurope
    enuTZRomance
    enuTZCentralEuropean
    enuTZWEurope
    enuTZWCentralAfrica
    enuTZSouthAfrica
    enuTZEEurope
    enuTZGTB
    enuTZIsrael
    enuTZEgypt
    enuTZFLE
    enuTZEAfrica
    enuTZRussian
    enuTZIran
    enuTZCaucasus
    enuTZArab
    enuTZArabian
    enuTZArabic
    enuTZAfghanistan
    enuTZWestAsia
    enuTZEkaterinburg
    enuTZIndia
    enuTZNepal
    enuTZSriLanka
    enuTZCentralAsia
    enuTZNCentralAsia
    enuTZMyanmar
    enuTZSEAsia
    enuTZNorthAsia
    enuTZNorthAsiaEast
    enuTZTaipei
    enuTZWAustralia
    enuTZChina
    enuTZSingapore
    enuTZTokyo
    enuTZYakutsk
    enuTZKorea
    enuTZCenAustralia
    enuTZAUSCentral
    enuTZAUSEastern
    enuTZWestPacific
    enuTZVladivostok
    enuTZTasmania
    enuTZEAustralia
    enuTZCentralPacific
    enuTZFiji
    enuTZNewZealand
    enuTZTonga

    ''' <summary>
    ''' Fixed at 74, which equals enuTZTonga only while the list above keeps exactly 75 entries from
    ''' 0; inserting a zone pushes Tonga to 75 but leaves this bound at 74.
    ''' </summary>
    enuTZLast = 74

    ' Further names that callers use (added for the callers; see albetix notes).
    NST_DEFAULT = 75
    ''' <summary>
    ''' The added names take values above enuTZLast, outside the 0 to 74 range, while
    ''' OT_TIMEZONE_LOCAL aliases the system zone at 0.
    ''' </summary>
    None = 76
    OT_TIMEZONE_LOCAL = enuTZSystem
    OpenInstTime = 78
End Enum
