' The tests (tests/OTVotingEngine2008) reach the part's Friend signal and tree classes.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("OT2008.Tests")>
