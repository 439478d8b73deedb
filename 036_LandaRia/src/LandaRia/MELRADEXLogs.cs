using System;

namespace LandaRia
{
    /// <summary>Names of the log's detail bits (MELRADEXLog.DetailLevel) that LandaRia's callers test.</summary>
    public static class MELRADEXLogs
    {
        [Flags]
        public enum MSG_Details
        {
            None = 0,
            /// <summary>Implementation detail of file security (the FileSecurity bit of the detail level).</summary>
            IMPL = 0x00040000
        }
    }

    /// <summary>The constants class callers name by alias; they use none of it yet.</summary>
    public static class SPIConstants
    {
    }
}
