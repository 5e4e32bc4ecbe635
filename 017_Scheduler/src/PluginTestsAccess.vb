' The energy-monitor plug-in's tests (014_HSPITENHSECM12XX/tests, assembly tenHsEcm12xx.Tests) run
' the core in a domain of their own and read its Friend members (the API object, the plug-in
' manager, the web server's ASP.NET host) the way the program's start-up does.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("tenHsEcm12xx.Tests")>
