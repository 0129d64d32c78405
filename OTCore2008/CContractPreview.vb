' Declares a public class that has no members and no behaviour of its own.
Option Strict Off
Option Explicit On

Public Class CContractPreview
End Class
