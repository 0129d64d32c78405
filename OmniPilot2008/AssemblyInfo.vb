Option Strict Off
Option Explicit On

' The tests reach the IDE's Friend classes (CNotify, CScriptQueue).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("OT2008.Tests")>
