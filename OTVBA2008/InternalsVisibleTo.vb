' The tests (tests/OTVBA2008) reach the IDE window's Friend members and the translator's rules.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("OT2008.Tests")>
