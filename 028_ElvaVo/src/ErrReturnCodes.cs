using System;

namespace ElvaVo {
    /// <summary>
    /// Codes the database conversion sets while it carries old records over.
    /// </summary>
    public class ErrReturnCodes {
        /// <summary>
        /// RelationJobs.Flags bits that tell which of the job's nullable old columns held a value.
        /// </summary>
        [Flags]
        public enum RelationFlagsEnum {
            None                              = 0x00000000,
            Nullable_Not_Null                 = 0x00010000,
            LastNotifyDate_Not_Null           = 0x00020000,
            LastNotifyNumDays_Not_Null        = 0x00040000,
            LastTruncateLogFilesDate_Not_Null = 0x00080000,
        }
    }
}
