' The tests of tests/004_PM.Tests reach the program's Friend members (MainModule, My.Settings).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("004_PM.Tests")>
