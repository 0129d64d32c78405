' The tests reach the toolbar layout and persistence (CToolBar's members are Friend).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("OT2008.Tests")>
