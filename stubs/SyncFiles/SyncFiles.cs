// Plain stand-in for the job engine SyncFiles.exe, which is not in the tree (a whole engine is not rebuilt here).
// The scheduler (RunJob, a start command) and SyncPreview start it with a job's command line; this stand-in
// writes that command line to its trace (<yyMMdd> <HHmmss> SyncFiles <MACHINE>.MELRADEX_Log in the shared Traces folder)
// and ends. It synchronizes nothing.
using System;
using LandaRia;

internal static class SyncFiles
{
    private static void Main()
    {
        var cMELRADEX = new MELRADEXBase("SPI", MELRADEXBase.ProductIds.NotSet, "", "", false, MELRADEXBase.MELRADEXProgramIds.SPI_SyncFiles);
        cMELRADEX.cMELRADEXLog.LogFileNamePrefix = "SyncFiles";
        cMELRADEX.cMELRADEXLog.LogStart(true, true, 0);
        cMELRADEX.cMELRADEXLog.InsertMsg("Job command line: " + Environment.CommandLine, true);
        cMELRADEX.cMELRADEXLog.LogStop();
    }
}
