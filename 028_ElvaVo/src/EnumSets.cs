namespace ElvaVo {
    /// <summary>
    /// The enums under the name the database conversion imports (SPIEnums for the base W library).
    /// </summary>
    public class SPIEnumsBW : MELRADEXEnums {
    }

    /// <summary>
    /// All the enums in one class, with the Windows access defines the lock manager passes.
    /// </summary>
    public class MELRADEXAllEnums : SureSyncEnums {
        public static class WinAPIDefines {
            public const int GENERIC_READ = WinAPIs.GENERIC_READ;
            public const int GENERIC_WRITE = WinAPIs.GENERIC_WRITE;
        }
    }

    /// <summary>
    /// Imported by the desktop's Common.vb, which takes no member from it.
    /// </summary>
    public static class FilePath {
    }

    /// <summary>
    /// Include sets a flag on the caller's own variable (SyncCmd's agent test: With opt: .Include(...)).
    /// </summary>
    public static class EnumFlagExtensions {
        public static void Include(ref this MFTEnums.TestConnection_Options value, MFTEnums.TestConnection_Options flag) {
            value |= flag;
        }
    }
}
