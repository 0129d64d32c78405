' The tests reach the form's results grid and parameter helpers.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("OT2008.Tests")>
