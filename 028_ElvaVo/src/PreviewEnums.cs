using System;

namespace ElvaVo {
    /// <summary>
    /// What the preview found for a file or folder; 0 is no action.
    /// </summary>
    public enum SQL_EventAction_enum {
        None = 0,
        Included,
        Matched,
        UnChanged,
        Changed,
        Copied,
        Conflict,
        Replace,
        Deleted,
        MovedOld,
        MovedNew,
        RenamedOld,
        RenamedNew,
    }

    /// <summary>
    /// File attribute bits of a preview item, as Windows sets them.
    /// </summary>
    [Flags]
    public enum FileAttrb_enum {
        None         = 0x00000000,
        ReadOnly     = 0x00000001,
        Hidden       = 0x00000002,
        System       = 0x00000004,
        Directory    = 0x00000010,
        Archive      = 0x00000020,
        Device       = 0x00000040,
        Normal       = 0x00000080,
        Temporary    = 0x00000100,
        SparseFile   = 0x00000200,
        ReparsePoint = 0x00000400,
        Compressed   = 0x00000800,
        Offline      = 0x00001000,
        NotContent   = 0x00002000,
        Encrypted    = 0x00004000,
        Integrity    = 0x00008000,
        NoScrub      = 0x00020000,
    }

    /// <summary>
    /// Flag bits of a preview item.
    /// </summary>
    [Flags]
    public enum FileFlagsLG3_enum {
        None       = 0x00000000,
        Overridden = 0x00000001,
    }

    /// <summary>
    /// File-or-folder bits of a preview item's attributes.
    /// </summary>
    [Flags]
    public enum FileDirFlagsLG3_enum {
        None     = 0x00000000,
        IsFolder = 0x00000010,
    }
}
