' The tests of the remote clients (006_VelnoFen/tests, 016_galteRel/tests) run the core in their own
' process and drive its Friend members (the globals, the users, the device list) the way the
' program's start-up does, as the core's own tests do (TestsAccess.vb).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("VelnoFen.Tests")>
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("galteRel.Tests")>
