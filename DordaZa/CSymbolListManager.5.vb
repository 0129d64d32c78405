Option Strict On
Option Explicit On

Partial Public Class CSymbolListManager

End Class
