Option Strict Off
Option Explicit On

''' <summary>
''' Library IDs of the licensed system libraries (200-223) that CSecurity.AuthorizedSystem treats specially.
''' NSP31 and NSP33 are 215 and 220 (CSecurity.InitializeSystem); the ARM2/ARM3 stock IDs are not named
''' anywhere else in the files.
''' </summary>
Public Enum enuLibraryID
    CFuturesPro_ARM2Stocks = 201
    CFuturesPro_ARM3Stocks = 202
    CFuturesPro_NSP31 = 215
    CFuturesPro_NSP33 = 220
End Enum
