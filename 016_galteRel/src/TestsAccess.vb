' The program's tests (016_galteRel/tests, assembly galteRel.Tests) open its forms and read its
' modules (G, Util) the way the program does.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("galteRel.Tests")>
