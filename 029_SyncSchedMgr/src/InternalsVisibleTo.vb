' The test project reads the scheduler helpers of SchedMgrGlobals (a Friend module).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("SyncSchedMgr.Tests")>
