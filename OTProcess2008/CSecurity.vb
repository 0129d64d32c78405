Option Strict Off
Option Explicit On

''' <summary>
''' The process library's licence object (modMain.goSecurity). The library reads no licence flag of its own,
''' so Initialize has nothing to ask the host for; the licensed products are checked by the parts that sell them.
''' </summary>
Friend Class CSecurity

    Public Sub Initialize()
    End Sub

End Class
