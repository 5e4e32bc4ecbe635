' The core's own tests (017_Scheduler/tests, assembly Scheduler.Tests) drive its Friend members
' (the globals, the device list, the Z-Wave code) the way the program's start-up does.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Scheduler.Tests")>
