' Lets the program's tests (tests/OT2008.Tests) reach this library's Friend members.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("OT2008.Tests")>
