' The tests set the globals that Main sets (Common is a Friend module).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("SupportAntenna.Tests")>
