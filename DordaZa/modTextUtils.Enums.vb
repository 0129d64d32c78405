Option Explicit On
Option Strict On

Namespace Global.DordaZa

''' <summary>
''' enuNone is 0 and the rest count 1 to 5 in order. Inserting a member renumbers those after it.
''' </summary>
Public Enum enuCheckBoxState
    enuNone = 0
    enuUnchecked
    enuChecked
    enuMixed
    enuForceChecked
    enuLocked
End Enum

Public Enum enuConnectionType
    enuClient
    enuServer
End Enum

Public Enum enuConnectionTimeout
    ''' <summary>
    ''' Integer.MaxValue.
    ''' </summary>
    enuInfinite = 2147483647 ' Max Integer value.
End Enum

Public Enum enuCriteriaRuleType
    enuBlank
    enuFundamentalFormula
    enuTechnicalFormula
    enuFundamentalRangeUpperOnly
    enuFundamentalRangeLowerOnly
    enuFundamentalRangeBoth
End Enum

Public Enum enuCriteriaRuleEditOptions
    enuEditLocalCopy
    enuEditGlobalFormula
    enuReplaceFromLibrary

End Enum

Public Enum enuEventClass
    enuNormal
    enuWarning
    enuFatal
End Enum

''' <summary>
''' Stored as Short, so values must fit in 16 bits.
''' </summary>
Public Enum enuEventCategory As Short
    enuSystem = 0
    enuCommunication
    enuSecurity
    enuOther
End Enum

Public Enum enuIconIndex
    enuFOLDER
    enuLIST
    enuLISTFOLDER
    enuAddList
End Enum

Public Enum enuListType
    enuSystemList
    enuCustomList
    enuIndustryGroupList
    enuStaticSymbolList
    enuCustomGroup ' tag.  Not same as 'list group'
End Enum

''' <summary>
''' Values count up from enuNoError = 0 in declaration order, for example enuTimeout is 14. New
''' codes belong at the end to keep existing numbers.
''' </summary>
Public Enum enuNSError
    enuNoError = 0 ' Successful
    enuNotInitialized ' Library not initialized
    enuUserAbort ' User aborted the operation
    enuServerNotAvailable
    enuDistrServerNotAvailable
    enuHistServerNotAvailable
    enuServerBusy ' Server busy, try again
    enuInvalidUserPassword ' Invalid user password
    enuInvalidCookie ' Invalid user/password cookie
    enuAccountViolation ' Account violation
    enuAccessDenied ' Services access denied
    enuNotEntitled ' Not entitled for subscription data
    enuInvalidSymbol ' Invalid symbol syntax
    enuTooManySymbols ' Too many symbols given
    enuTimeout ' Database timeout expired
    enuWinSock ' Unrecoverable WinSock error
    enuOutOfMemory ' Runtime system out of memory
    enuSystemException ' Unexpected run-time exception
    enuParsingError ' Error parsing server response
    enuInvalidPC ' Invalid property code
    enuNoDataAvailable ' No data available in the case of a non-error condition
    enuConfigError ' Configuration error
    enuNotConnected ' Not connected to server
    enuBadData ' Bad data file parameters supplied to getData
    enuInvalidArgument ' Invalid argument error
    enuServerDisconnect ' Server disconnected
    enuUnknown ' Unknown error
    enuInternetError ' Internet link/dialup error
End Enum

''' <summary>
''' The order differs from the enuFundamentalRange members of enuCriteriaRuleType (Both is 0 here
''' but last there), so the two do not map by value.
''' </summary>
Public Enum enuRangeType
    enuBothUpperandLower
    enuUpperRangeOnly
    enuLowerRangeOnly
End Enum

End Namespace
