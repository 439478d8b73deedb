' The test assembly reaches the Friend start members (AppInitializeDesktop's command-line parsing).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("SyncDesktop.Tests")>
