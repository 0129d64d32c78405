' The tests reach the program's own steps below its dialogs (e.g. COTProcessCallback.ImportPriorInstallation).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("OT2008.Tests")>
