' The tests reach the brokerage database's upgrade steps (modDBUpdates.UpdateDB) as the broker manager's start runs them.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("OT2008.Tests")>
