' Declares the public module modVendorUtils, which has no members and only imports shared error,
' string, storage and utility namespaces.
Imports AlbeTix.modOTError
Imports AlbeTix.modOTDebug
Imports AlbeTix.modOTString
Imports AlbeTix.enuSymbolType
Imports DordaZa.modNSDataStorage
Imports OTNSDatastorage2008.CBreadthDatabase.modBreadthUtils
Imports DordaZa.modGeneral
Imports AlbeTix
Imports OTUtility2008.modAppUtils
Imports OTUtility2008.CCollectionUtils
Imports AlbeTix.modOTEnum
Imports DordaZa.modTemplates

Public Module modVendorUtils


End Module
