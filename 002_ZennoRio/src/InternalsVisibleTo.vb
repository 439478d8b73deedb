' The tests of 002 (002_ZennoRio/tests) reach the lock manager and the journal job (Friend types).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ZennoRio.Tests")>
