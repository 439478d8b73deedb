using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using Microsoft.Win32.SafeHandles;
using FILETIME = System.Runtime.InteropServices.ComTypes.FILETIME;

namespace ElvaVo {
    /// <summary>
    /// A find handle from FindFirstFile/FindFirstFileEx; closing it calls FindClose.
    /// </summary>
    public sealed class MELRADEXSafeFindHandle : SafeHandleZeroOrMinusOneIsInvalid {
        public MELRADEXSafeFindHandle() : base(true) { }
        public IntPtr HandlePtr => handle;

        protected override bool ReleaseHandle() {
            return WinAPIs.FindClose(handle);
        }
    }

    /// <summary>
    /// The Windows API declarations the parts call: kernel32 file, stream and security calls,
    /// advapi32 token, SID and crypto calls, netapi32/mpr network calls, the filter manager and a
    /// few user32/gdi32 calls, with the structures and codes they pass. Handles are SafeFileHandle
    /// where the callers keep one; flags are Integer so Visual Basic callers may pass the enums
    /// or plain numbers. These are Windows DLLs: they are declared here and run on Windows only.
    /// </summary>
    public class WinAPIs {
        public const int GENERIC_READ = unchecked((int)0x80000000);
        public const int GENERIC_WRITE = 0x40000000;
        public const int FILE_SHARE_READ = 0x00000001;
        public const int FILE_SHARE_WRITE = 0x00000002;
        public const int FILE_SHARE_DELETE = 0x00000004;
        public const int OPEN_EXISTING = 3;
        public const int FILE_FLAG_BACKUP_SEMANTICS = 0x02000000;
        public const int FILE_FLAG_OPEN_REPARSE_POINT = 0x00200000;
        public const int NO_ERROR = 0;
        public const int ERROR_IO_PENDING = 997;
        public const int ERROR_NONE_MAPPED = 1332;
        public const int MAX_SID_SIZE = 68;

        /// <summary>
        /// Win32 error codes (and the filter manager's HRESULTs) under the names the callers use.
        /// </summary>
        public enum APIErrors : int {
            ERROR_SUCCESS                     = 0,
            Success                           = ERROR_SUCCESS,
            ErrorSuccess                      = ERROR_SUCCESS,
            NO_ERROR                          = ERROR_SUCCESS,
            ERROR_INVALID_FUNCTION            = 1,
            ERROR_FILE_NOT_FOUND              = 2,
            FileNotFound                      = ERROR_FILE_NOT_FOUND,
            ErrorFileNotFound                 = ERROR_FILE_NOT_FOUND,
            ERROR_PATH_NOT_FOUND              = 3,
            ErrPathNotFound                   = ERROR_PATH_NOT_FOUND,
            ERROR_ACCESS_DENIED               = 5,
            AccessDenied                      = ERROR_ACCESS_DENIED,
            ErrorAccessDenied                 = ERROR_ACCESS_DENIED,
            ERROR_INVALID_HANDLE              = 6,
            ERROR_INVALID_DATA                = 13,
            ErrorInvalidData                  = ERROR_INVALID_DATA,
            ErrorNoMoreFiles                  = 18,
            ERROR_NOT_READY                   = 21,
            ERROR_SHARING_VIOLATION           = 32,
            ShareViolation                    = ERROR_SHARING_VIOLATION,
            ErrorSharingViolation             = ERROR_SHARING_VIOLATION,
            LockViolation                     = 33,
            ERROR_NETNAME_DELETED             = 64,
            ErrNetNameDeleted                 = ERROR_NETNAME_DELETED,
            ErrorNetNameDeleted               = ERROR_NETNAME_DELETED,
            ErrFileExists                     = 80,
            ErrorDirNotEmpty                  = 145,
            ERROR_ALREADY_EXISTS              = 183,
            AlreadyExists                     = ERROR_ALREADY_EXISTS,
            ERROR_IO_PENDING                  = 997,
            ERROR_SERVICE_ALREADY_RUNNING     = 1056,
            ERROR_SESSION_CREDENTIAL_CONFLICT = 1219,
            ERROR_CANCELLED                   = 1223,
            ErrorCancelled                    = ERROR_CANCELLED,
            ERROR_NO_SUCH_LOGON_SESSION       = 1312,
            ERROR_PRIVILEGE_NOT_HELD          = 1314,
            FLT_E_INSTANCE_NAME_COLLISION     = unchecked((int)0x801F0012),
            FLTP_ALREADY_ATTACHED             = unchecked((int)0x801F0028),
        }

        /// <summary>
        /// File attributes, bit for bit as System.IO.FileAttributes.
        /// </summary>
        [Flags]
        public enum FileAttributes : int {
            None                               = 0x00000000,
            ReadOnly                           = 0x00000001,
            FILE_ATTRIBUTE_READONLY            = ReadOnly,
            Hidden                             = 0x00000002,
            FILE_ATTRIBUTE_HIDDEN              = Hidden,
            System                             = 0x00000004,
            FILE_ATTRIBUTE_SYSTEM              = System,
            Directory                          = 0x00000010,
            FILE_ATTRIBUTE_DIRECTORY           = Directory,
            Archive                            = 0x00000020,
            FILE_ATTRIBUTE_ARCHIVE             = Archive,
            Device                             = 0x00000040,
            Normal                             = 0x00000080,
            FILE_ATTRIBUTE_NORMAL              = Normal,
            Temporary                          = 0x00000100,
            SparseFile                         = 0x00000200,
            ReparsePoint                       = 0x00000400,
            FILE_ATTRIBUTE_REPARSE_POINT       = ReparsePoint,
            Compressed                         = 0x00000800,
            Offline                            = 0x00001000,
            FILE_ATTRIBUTE_OFFLINE             = Offline,
            NotContentIndexed                  = 0x00002000,
            FILE_ATTRIBUTE_NOT_CONTENT_INDEXED = NotContentIndexed,
            Encrypted                          = 0x00004000,
        }

        /// <summary>
        /// CreateFile attributes and flags together.
        /// </summary>
        [Flags]
        public enum FileAttributesAndFlags : int {
            NONE                       = 0x00000000,
            FILE_ATTRIBUTE_ARCHIVE     = 0x00000020,
            FILE_ATTRIBUTE_NORMAL      = 0x00000080,
            FILE_FLAG_OPEN_REPARSE_POINT = 0x00200000,
            FILE_FLAG_BACKUP_SEMANTICS = 0x02000000,
            FILE_FLAG_SEQUENTIAL_SCAN  = 0x08000000,
        }

        [Flags]
        public enum FileFlagsAndAttributeFlags : int {
            NONE                       = 0x00000000,
            FILE_FLAG_BACKUP_SEMANTICS = 0x02000000,
            FILE_FLAG_SEQUENTIAL_SCAN  = 0x08000000,
        }

        [Flags]
        public enum SECURITY_INFORMATION : int {
            NO_SECURITY_SET                        = 0x00000000,
            OWNER_SECURITY_INFORMATION             = 0x00000001,
            GROUP_SECURITY_INFORMATION             = 0x00000002,
            DACL_SECURITY_INFORMATION              = 0x00000004,
            SACL_SECURITY_INFORMATION              = 0x00000008,
            LABEL_SECURITY_INFORMATION             = 0x00000010,
            UNPROTECTED_SACL_SECURITY_INFORMATION  = 0x10000000,
            UNPROTECTED_DACL_SECURITY_INFORMATION  = 0x20000000,
            PROTECTED_SACL_SECURITY_INFORMATION    = 0x40000000,
            PROTECTED_DACL_SECURITY_INFORMATION    = unchecked((int)0x80000000),
        }

        public enum SE_OBJECT_TYPE {
            SE_UNKNOWN_OBJECT_TYPE = 0,
            SE_FILE_OBJECT,
            SE_SERVICE,
            SE_PRINTER,
            SE_REGISTRY_KEY,
            SE_LMSHARE,
            SE_KERNEL_OBJECT,
        }

        /// <summary>
        /// Server types of SERVER_INFO_101 (sv101_type). ftp and async_disconnect are no Windows
        /// bits: the program marks FTP servers and disconnected machines with them.
        /// </summary>
        [Flags]
        public enum SV_101_TYPES : int {
            SV_TYPE_NONE      = 0x00000000,
            Null              = SV_TYPE_NONE,
            SV_TYPE_WORKSTATION = 0x00000001,
            SV_TYPE_SERVER    = 0x00000002,
            SV_TYPE_NT        = 0x00001000,
            SV_TYPE_SERVER_NT = 0x00008000,
            ftp               = 0x00100000,
            async_disconnect  = 0x00200000,
        }

        /// <summary>
        /// Stream ids of WIN32_STREAM_ID, as BackupRead returns them.
        /// </summary>
        public enum StreamIds : int {
            Invalid               = 0,
            BACKUP_DATA           = 1,
            DataStream            = BACKUP_DATA,
            BACKUP_EA_DATA        = 2,
            BACKUP_SECURITY_DATA  = 3,
            BACKUP_ALTERNATE_DATA = 4,
            BACKUP_LINK           = 5,
            BACKUP_PROPERTY_DATA  = 6,
            BACKUP_OBJECT_ID      = 7,
            BACKUP_REPARSE_DATA   = 8,
            BACKUP_SPARSE_BLOCK   = 9,
            BACKUP_TXFS_DATA      = 10,
        }

        [Flags]
        public enum StreamAttributes : int {
            STREAM_NORMAL_ATTRIBUTE    = 0x00000000,
            STREAM_MODIFIED_WHEN_READ  = 0x00000001,
            STREAM_CONTAINS_SECURITY   = 0x00000002,
            STREAM_CONTAINS_PROPERTIES = 0x00000004,
            STREAM_SPARSE_ATTRIBUTE    = 0x00000008,
        }

        [Flags]
        public enum StandardAccessMask : int {
            TOKEN_QUERY             = 0x00000008,
            TOKEN_ADJUST_PRIVILEGES = 0x00000020,
        }

        public enum ResourceScopes : int {
            RESOURCE_CONNECTED  = 1,
            RESOURCE_GLOBALNET  = 2,
            RESOURCE_REMEMBERED = 3,
        }

        public enum ResourceTypes : int {
            RESOURCETYPE_ANY   = 0,
            RESOURCETYPE_DISK  = 1,
            RESOURCETYPE_PRINT = 2,
        }

        public enum ResourceDisplayTypes : int {
            RESOURCEDISPLAYTYPE_GENERIC = 0,
            RESOURCEDISPLAYTYPE_DOMAIN  = 1,
            RESOURCEDISPLAYTYPE_SERVER  = 2,
            RESOURCEDISPLAYTYPE_SHARE   = 3,
        }

        [Flags]
        public enum ResourceUsages : int {
            RESOURCEUSAGE_CONNECTABLE = 0x00000001,
            RESOURCEUSAGE_CONTAINER   = 0x00000002,
        }

        [Flags]
        public enum NETINFOFLAGS : int {
            CONNECT_UPDATE_PROFILE = 0x00000001,
            CONNECT_INTERACTIVE    = 0x00000008,
            CONNECT_PROMPT         = 0x00000010,
            CONNECT_REDIRECT       = 0x00000080,
        }

        /// <summary>
        /// Network provider types (WNNC_NET_*) that WNetGetProviderName takes.
        /// </summary>
        public enum NetworkTypes : int {
            WNNC_NET_Server        = 0x00020000,
            WNNC_NET_NFS           = 0x000A0000,
            WNNC_NET_Office_Access = 0x00240000,
        }

        [Flags]
        public enum MoveFileOptions : int {
            MOVEFILE_REPLACE_EXISTING = 0x00000001,
            MOVEFILE_COPY_ALLOWED     = 0x00000002,
            MOVEFILE_WRITE_THROUGH    = 0x00000008,
        }

        public enum FindExInfoLevels : int {
            FindExInfoStandard = 0,
            FindExInfoBasic    = 1,
        }

        public enum FindExSearchOps : int {
            FindExSearchNameMatch = 0,
        }

        [Flags]
        public enum FindExFlags : int {
            None                      = 0,
            FIND_FIRST_EX_LARGE_FETCH = 0x00000002,
        }

        public enum GET_FILEEX_INFO_LEVELS : int {
            GetFileExInfoStandard  = 0,
            GET_FILE_INFO_STANDARD = GetFileExInfoStandard,
        }

        public enum EIOControlCode : int {
            FSCTL_SET_SPARSE      = 0x000900C4,
            FsctlGetReparsePoint  = 0x000900A8,
        }

        public enum FILE_INFO_BY_HANDLE_CLASS : int {
            FileBasicInfo          = 0,
            FileIoPriorityHintInfo = 12,
        }

        public enum PRIORITY_HINT : int {
            IoPriorityHintVeryLow = 0,
            IoPriorityHintLow     = 1,
            IoPriorityHintNormal  = 2,
        }

        public enum LogonType : int {
            LOGON32_LOGON_INTERACTIVE = 2,
            LOGON32_LOGON_NETWORK     = 3,
            LOGON32_LOGON_SERVICE     = 5,
        }

        public enum LogonProvider : int {
            LOGON32_PROVIDER_DEFAULT = 0,
        }

        public enum SID_NAME_USE : int {
            SidTypeNone = 0,   // not looked up yet (a new ServerInfo): a value serialization can send
            SidTypeUser = 1,
            SidTypeGroup,
            SidTypeDomain,
            SidTypeAlias,
            SidTypeWellKnownGroup,
            SidTypeDeletedAccount,
            SidTypeInvalid,
            SidTypeUnknown,
            SidTypeComputer,
        }

        public enum WELL_KNOWN_SID_TYPE : int {
            WinWorldSid                 = 1,
            WinAuthenticatedUserSid     = 17,
            WinBuiltinAdministratorsSid = 26,
            WinAccountDomainAdminsSid   = 41,
        }

        /// <summary>
        /// Process priority classes, as SetPriorityClass takes them.
        /// </summary>
        public enum TaskPriorities : int {
            Normal_Priority       = 0x00000020,
            IDLE_Priority         = 0x00000040,
            High_Priority         = 0x00000080,
            BELOW_Normal_Priority = 0x00004000,
            Above_Normal_Priority = 0x00008000,
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode, Pack = 4)]
        public struct WIN32_FIND_DATA {
            public FileAttributes dwFileAttributes;
            public long ftCreationTime;
            public long ftLastAccessTime;
            public long ftLastWriteTime;
            public int nFileSizeHigh;
            public int nFileSizeLow;
            public int dwReserved0;
            public int dwReserved1;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
            public string cFileName;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 14)]
            public string cAlternateFileName;
        }

        [StructLayout(LayoutKind.Sequential, Pack = 4)]
        public struct WIN32_FILE_ATTRIBUTE_DATA {
            public FileAttributes dwFileAttributes;
            public long ftCreationTime;
            public long ftLastAccessTime;
            public long ftLastWriteTime;
            public int nFileSizeHigh;
            public int nFileSizeLow;
        }

        [StructLayout(LayoutKind.Sequential, Pack = 4)]
        public struct BY_HANDLE_FILE_INFORMATION {
            public FileAttributes dwFileAttributes;
            public long ftCreationTime;
            public long ftLastAccessTime;
            public long ftLastWriteTime;
            public int dwVolumeSerialNumber;
            public int nFileSizeHigh;
            public int nFileSizeLow;
            public int nNumberOfLinks;
            public int nFileIndexHigh;
            public int nFileIndexLow;
        }

        /// <summary>
        /// The header BackupRead puts before each stream (20 bytes; the name follows).
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 4)]
        public struct WIN32_STREAM_ID {
            public StreamIds dwStreamId;
            public StreamAttributes dwStreamAttributes;
            public long Size;
            public int dwStreamNameSize;
        }

        /// <summary>
        /// Header of a simulated stream record in an archive file: the same shape as
        /// WIN32_STREAM_ID, with Type one of MELRADEXEnums.MELRADEX_SimStreamTypes. DataLength bytes
        /// of data follow the header (and NameLength bytes of name before them).
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 4)]
        public struct MELRADEX_SimStream {
            public MELRADEXEnums.MELRADEX_SimStreamTypes Type;
            public int Flags;
            public long DataLength;
            public int NameLength;
        }

        /// <summary>
        /// The data of an ArchiveDates simulated stream.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 4)]
        public struct MELRADEX_ArchiveDates {
            public long CreateDateTicks;
            public long EventDateTicks;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct FILE_IO_PRIORITY_HINT_INFO {
            public PRIORITY_HINT PriorityHint;
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct NETRESOURCE {
            public int dwScope;
            public int dwType;
            public int dwDisplayType;
            public int dwUsage;
            public string lpLocalName;
            public string lpRemoteName;
            public string lpComment;
            public string lpProvider;

            /// <summary>Clears every field, as a fresh structure.</summary>
            public void Init() {
                this = new NETRESOURCE();
            }
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct SHARE_INFO_2 {
            public string shi2_netname;
            public int shi2_type;
            public string shi2_remark;
            public int shi2_permissions;
            public int shi2_max_uses;
            public int shi2_current_uses;
            public string shi2_path;
            public string shi2_passwd;
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct SERVER_INFO_101 {
            public int sv101_platform_id;
            public string sv101_name;
            public int sv101_version_major;
            public int sv101_version_minor;
            public int sv101_type;
            public string sv101_comment;
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct FILE_INFO_3 {
            public int fi3_id;
            public int fi3_permissions;
            public int fi3_num_locks;
            public string fi3_pathname;
            public string fi3_username;
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct DFS_INFO_3 {
            public string EntryPath;
            public string Comment;
            public int State;
            public int NumberOfStorages;
            public IntPtr Storages;
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct DFS_STORAGE_INFO {
            public int State;
            public string ServerName;
            public string ShareName;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct USER_MODALS_INFO_2 {
            public IntPtr ptrDomainName;
            public IntPtr ptrDomainId;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct LUID {
            public int LowPart;
            public int HighPart;
        }

        /// <summary>
        /// TOKEN_PRIVILEGES with one LUID_AND_ATTRIBUTES entry.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 4)]
        public struct TOKEN_PRIVILEGES {
            public int PrivilegeCount;
            public LUID TheLuid;
            public int Attributes;
        }

        /// <summary>
        /// An account found for a well-known SID: its name, domain, kind and SID string.
        /// </summary>
        public struct WellKnownSidInfo {
            public string UserName;
            public string RefDomainName;
            public SID_NAME_USE PeUse;
            public string SIDString;
        }

        // kernel32: files and streams
        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern SafeFileHandle CreateFile(string lpFileName, int dwDesiredAccess, int dwShareMode, IntPtr lpSecurityAttributes,
                                                       int dwCreationDisposition, int dwFlagsAndAttributes, IntPtr hTemplateFile);

        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern bool ReadFile(SafeFileHandle hFile, IntPtr lpBuffer, int nNumberOfBytesToRead, ref int lpNumberOfBytesRead, IntPtr lpOverlapped);

        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern bool WriteFile(SafeFileHandle hFile, IntPtr lpBuffer, int nNumberOfBytesToWrite, ref int lpNumberOfBytesWritten, IntPtr lpOverlapped);

        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern bool WriteFile(SafeFileHandle hFile, byte[] lpBuffer, int nNumberOfBytesToWrite, ref int lpNumberOfBytesWritten, IntPtr lpOverlapped);

        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern bool SetFilePointerEx(SafeFileHandle hFile, long liDistanceToMove, ref long lpNewFilePointer, SeekOrigin dwMoveMethod);

        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern bool SetEndOfFile(SafeFileHandle hFile);

        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern bool SetFileTime(SafeFileHandle hFile, ref FILETIME lpCreationTime, ref FILETIME lpLastAccessTime, ref FILETIME lpLastWriteTime);

        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern bool SetFileTime(SafeFileHandle hFile, ref long lpCreationTime, ref long lpLastAccessTime, ref long lpLastWriteTime);

        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern bool GetFileTime(SafeFileHandle hFile, ref long lpCreationTime, ref long lpLastAccessTime, ref long lpLastWriteTime);
        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern bool GetFileTime(SafeFileHandle hFile, ref FILETIME lpCreationTime, ref FILETIME lpLastAccessTime, ref FILETIME lpLastWriteTime);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern int GetFileAttributes(string lpFileName);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool SetFileAttributes(string lpFileName, int dwFileAttributes);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool GetFileAttributesEx(string lpFileName, GET_FILEEX_INFO_LEVELS fInfoLevelId, ref WIN32_FILE_ATTRIBUTE_DATA lpFileInformation);

        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern bool GetFileInformationByHandle(SafeFileHandle hFile, ref BY_HANDLE_FILE_INFORMATION lpFileInformation);

        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern bool SetFileInformationByHandle(SafeFileHandle hFile, FILE_INFO_BY_HANDLE_CLASS FileInformationClass,
                                                             ref FILE_IO_PRIORITY_HINT_INFO lpFileInformation, int dwBufferSize);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern MELRADEXSafeFindHandle FindFirstFile(string lpFileName, ref WIN32_FIND_DATA lpFindFileData);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern MELRADEXSafeFindHandle FindFirstFileEx(string lpFileName, FindExInfoLevels fInfoLevelId, ref WIN32_FIND_DATA lpFindFileData,
                                                                    FindExSearchOps fSearchOp, IntPtr lpSearchFilter, FindExFlags dwAdditionalFlags);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool FindNextFile(MELRADEXSafeFindHandle hFindFile, ref WIN32_FIND_DATA lpFindFileData);

        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern bool FindClose(IntPtr hFindFile);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool CreateDirectory(string lpPathName, IntPtr lpSecurityAttributes);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool CreateDirectoryEx(string lpTemplateDirectory, string lpNewDirectory, IntPtr lpSecurityAttributes);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool RemoveDirectory(string lpPathName);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool DeleteFile(string lpFileName);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool MoveFile(string lpExistingFileName, string lpNewFileName);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool MoveFileEx(string lpExistingFileName, string lpNewFileName, int dwFlags);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern int GetShortPathName(string lpszLongPath, StringBuilder lpszShortPath, int cchBuffer);

        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern bool DeviceIoControl(SafeFileHandle hDevice, EIOControlCode dwIoControlCode, IntPtr lpInBuffer, int nInBufferSize,
                                                  IntPtr lpOutBuffer, int nOutBufferSize, ref int lpBytesReturned, IntPtr lpOverlapped);

        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern bool BackupRead(SafeFileHandle hFile, IntPtr lpBuffer, int nNumberOfBytesToRead, ref int lpNumberOfBytesRead,
                                             bool bAbort, bool bProcessSecurity, ref IntPtr lpContext);

        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern bool BackupWrite(SafeFileHandle hFile, IntPtr lpBuffer, int nNumberOfBytesToWrite, ref int lpNumberOfBytesWritten,
                                              bool bAbort, bool bProcessSecurity, ref IntPtr lpContext);

        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern bool BackupSeek(SafeFileHandle hFile, int dwLowBytesToSeek, int dwHighBytesToSeek, ref int lpdwLowByteSeeked,
                                             ref int lpdwHighByteSeeked, ref IntPtr lpContext);

        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern bool CancelIo(SafeFileHandle hFile);

        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern bool CloseHandle(IntPtr hObject);

        [DllImport("kernel32.dll")]
        public static extern void SetLastError(int dwErrCode);

        [DllImport("kernel32.dll")]
        public static extern int GetCurrentProcessId();

        [DllImport("kernel32.dll")]
        public static extern IntPtr GetCurrentThread();

        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern IntPtr LocalFree(IntPtr hMem);

        [DllImport("kernel32.dll", EntryPoint = "RtlMoveMemory", CharSet = CharSet.Unicode)]
        public static extern void MoveMemory(IntPtr Destination, string Source, int Length);

        // advapi32: security descriptors, tokens, SIDs
        [DllImport("advapi32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool GetFileSecurity(string lpFileName, SECURITY_INFORMATION RequestedInformation, IntPtr pSecurityDescriptor,
                                                  int nLength, ref int lpnLengthNeeded);

        [DllImport("advapi32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern int GetNamedSecurityInfo(string pObjectName, SE_OBJECT_TYPE ObjectType, SECURITY_INFORMATION SecurityInfo, IntPtr ppsidOwner,
                                                      IntPtr ppsidGroup, IntPtr ppDacl, IntPtr ppSacl, ref IntPtr ppSecurityDescriptor);

        [DllImport("advapi32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern int SetNamedSecurityInfo(string pObjectName, SE_OBJECT_TYPE ObjectType, SECURITY_INFORMATION SecurityInfo, IntPtr psidOwner,
                                                      IntPtr psidGroup, IntPtr pDacl, IntPtr pSacl);

        [DllImport("advapi32.dll", SetLastError = true)]
        public static extern int GetSecurityDescriptorLength(IntPtr pSecurityDescriptor);

        [DllImport("advapi32.dll", SetLastError = true)]
        public static extern bool IsValidSecurityDescriptor(IntPtr pSecurityDescriptor);

        [DllImport("advapi32.dll", SetLastError = true)]
        public static extern bool OpenProcessToken(IntPtr ProcessHandle, int DesiredAccess, ref IntPtr TokenHandle);

        [DllImport("advapi32.dll", SetLastError = true)]
        public static extern bool OpenThreadToken(IntPtr ThreadHandle, int DesiredAccess, bool OpenAsSelf, ref IntPtr TokenHandle);

        [DllImport("advapi32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool LookupPrivilegeValue(string lpSystemName, string lpName, ref LUID lpLuid);

        [DllImport("advapi32.dll", SetLastError = true)]
        public static extern bool AdjustTokenPrivileges(IntPtr TokenHandle, bool DisableAllPrivileges, ref TOKEN_PRIVILEGES NewState, int BufferLength,
                                                        IntPtr PreviousState, IntPtr ReturnLength);

        [DllImport("advapi32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool LogonUser(string lpszUsername, string lpszDomain, string lpszPassword, LogonType dwLogonType,
                                            LogonProvider dwLogonProvider, ref IntPtr phToken);

        [DllImport("advapi32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool LookupAccountName(string lpSystemName, string lpAccountName, IntPtr Sid, ref int cbSid,
                                                    StringBuilder ReferencedDomainName, ref int cchReferencedDomainName, ref SID_NAME_USE peUse);

        [DllImport("advapi32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool LookupAccountSid(string lpSystemName, IntPtr Sid, StringBuilder lpName, ref int cchName,
                                                   StringBuilder ReferencedDomainName, ref int cchReferencedDomainName, ref SID_NAME_USE peUse);

        [DllImport("advapi32.dll", SetLastError = true)]
        public static extern bool CreateWellKnownSid(WELL_KNOWN_SID_TYPE WellKnownSidType, IntPtr DomainSid, IntPtr pSid, ref int cbSid);

        [DllImport("advapi32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool ConvertSidToStringSid(IntPtr Sid, ref IntPtr StringSid);

        [DllImport("advapi32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool ConvertStringSidToSid(string StringSid, ref IntPtr Sid);

        // advapi32: the base crypto provider
        [DllImport("advapi32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool CryptAcquireContext(ref IntPtr phProv, string szContainer, string szProvider, int dwProvType, int dwFlags);

        [DllImport("advapi32.dll", SetLastError = true)]
        public static extern bool CryptCreateHash(IntPtr hProv, int Algid, IntPtr hKey, int dwFlags, ref IntPtr phHash);

        [DllImport("advapi32.dll", SetLastError = true)]
        public static extern bool CryptDeriveKey(IntPtr hProv, int Algid, IntPtr hBaseData, int dwFlags, ref IntPtr phKey);

        [DllImport("advapi32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern bool CryptDecrypt(IntPtr hKey, IntPtr hHash, bool Final, int dwFlags, StringBuilder pbData, ref int pdwDataLen);

        [DllImport("advapi32.dll", SetLastError = true)]
        public static extern bool CryptDestroyKey(IntPtr hKey);

        // netapi32 and mpr: shares, servers, DFS, network connections
        [DllImport("netapi32.dll", CharSet = CharSet.Unicode)]
        public static extern int NetApiBufferFree(IntPtr Buffer);

        [DllImport("netapi32.dll", CharSet = CharSet.Unicode)]
        public static extern int NetShareGetInfo(string servername, string netname, int level, ref IntPtr bufptr);

        [DllImport("netapi32.dll", CharSet = CharSet.Unicode)]
        public static extern int NetServerGetInfo(string servername, int level, ref IntPtr bufptr);

        [DllImport("netapi32.dll", CharSet = CharSet.Unicode)]
        public static extern int NetFileEnum(string servername, string basepath, string username, int level, ref IntPtr bufptr, int prefmaxlen,
                                             ref int entriesread, ref int totalentries, IntPtr resume_handle);

        [DllImport("netapi32.dll", CharSet = CharSet.Unicode)]
        public static extern int NetFileClose(string servername, int fileid);

        [DllImport("netapi32.dll", CharSet = CharSet.Unicode)]
        public static extern int NetDfsGetInfo(string DfsEntryPath, string ServerName, string ShareName, int Level, ref IntPtr Buffer);

        [DllImport("netapi32.dll", CharSet = CharSet.Unicode)]
        public static extern int NetGetDCName(string servername, string domainname, ref IntPtr bufptr);

        [DllImport("netapi32.dll", CharSet = CharSet.Unicode)]
        public static extern int NetUserModalsGet(string servername, int level, ref IntPtr bufptr);

        [DllImport("mpr.dll", CharSet = CharSet.Unicode)]
        public static extern int WNetGetResourceInformation(ref NETRESOURCE lpNetResource, IntPtr lpBuffer, ref int lpcbBuffer, ref IntPtr lplpSystem);

        [DllImport("mpr.dll", CharSet = CharSet.Unicode)]
        public static extern int WNetOpenEnum(int dwScope, int dwType, int dwUsage, ref NETRESOURCE lpNetResource, out IntPtr lphEnum);

        [DllImport("mpr.dll", CharSet = CharSet.Unicode)]
        public static extern int WNetEnumResource(IntPtr hEnum, ref int lpcCount, IntPtr lpBuffer, ref int lpBufferSize);

        [DllImport("mpr.dll")]
        public static extern int WNetCloseEnum(IntPtr hEnum);

        [DllImport("mpr.dll", CharSet = CharSet.Unicode)]
        public static extern int WNetGetResourceParent(ref NETRESOURCE lpNetResource, IntPtr lpBuffer, ref int lpcbBuffer);

        [DllImport("mpr.dll", CharSet = CharSet.Unicode, EntryPoint = "WNetGetProviderName")]
        private static extern int WNetGetProviderNameW(int dwNetType, StringBuilder lpProviderName, ref int lpBufferSize);

        /// <summary>
        /// The callers pass the name buffer by reference; a StringBuilder cannot be marshalled
        /// that way, so it goes to the API by value.
        /// </summary>
        public static int WNetGetProviderName(int dwNetType, ref StringBuilder lpProviderName, ref int lpBufferSize) {
            return WNetGetProviderNameW(dwNetType, lpProviderName, ref lpBufferSize);
        }

        [DllImport("mpr.dll", CharSet = CharSet.Unicode)]
        public static extern int WNetGetConnection(string lpLocalName, StringBuilder lpRemoteName, ref int lpnLength);

        [DllImport("mpr.dll", CharSet = CharSet.Unicode)]
        public static extern int WNetAddConnection3(IntPtr hwndOwner, ref NETRESOURCE lpNetResource, string lpPassword, string lpUserName, int dwFlags);

        [DllImport("mpr.dll", CharSet = CharSet.Unicode)]
        public static extern int WNetCancelConnection2(string lpName, int dwFlags, bool fForce);

        // fltlib: the file-system filter manager (the locking driver)
        [DllImport("fltlib.dll", CharSet = CharSet.Unicode)]
        public static extern int FilterLoad(string lpFilterName);

        [DllImport("fltlib.dll", CharSet = CharSet.Unicode)]
        public static extern int FilterUnload(string lpFilterName);

        [DllImport("fltlib.dll", CharSet = CharSet.Unicode)]
        public static extern int FilterDetach(string lpFilterName, string lpVolumeName, string lpInstanceName);

        [DllImport("fltlib.dll", CharSet = CharSet.Unicode)]
        public static extern int FilterConnectCommunicationPort(string lpPortName, int dwOptions, [MarshalAs(UnmanagedType.AsAny)] object lpContext,
                                                                int wSizeOfContext, IntPtr lpSecurityAttributes, ref SafeFileHandle hPort);

        // user32 and gdi32
        [DllImport("user32.dll")]
        public static extern IntPtr GetOpenClipboardWindow();

        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        public static extern int GetWindowTextLength(IntPtr hWnd);

        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        public static extern int GetWindowText(IntPtr hWnd, StringBuilder lpString, int nMaxCount);

        [DllImport("gdi32.dll")]
        public static extern bool DeleteObject(IntPtr hObject);
    }
}
