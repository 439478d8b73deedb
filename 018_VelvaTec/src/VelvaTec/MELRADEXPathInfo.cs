/*
 * Parses one path string into a drive or share, a directory, a file name, an extension and an
 * optional root prefix, and answers questions about those pieces. The FullPath setter does the
 * parsing. It clears every derived field, strips one trailing separator and any \\?\ prefix, and
 * sorts the path into one of these forms: UNC, drive letter, FTP/FTPS/SFTP URL, a
 * colon-before-backslash form flagged as Azure blob, or a plain relative path. The character
 * indexes it records are what Directory, FileName, FileExt and the other accessors slice from.
 * ServerName, LocalPath, InternalPath, SetUNCPath and SetDFSRoot call Windows networking APIs on
 * demand and cache their results in fields that stay valid until FullPath is set again. The
 * constructor must set the separator and root length before it assigns FullPath, because the
 * setter reads both.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using LandaRia;
using SPIStdBaseWLib;
using ElvaVo;
using System.Runtime.Serialization;

namespace VelvaTec
{
    /// <summary>
    /// Holds one parsed path. The index fields are positions in m_FullPath and only match the
    /// string the setter last parsed.
    /// </summary>
    [DataContract()]
    public class MELRADEXPathInfo
    {
        [DataMember(Order = 1)]
        private const string ModuleName = "MELRADEXPathInfo";
        /// <summary>
        /// Path after the setter's normalization. Every index field counts characters in this
        /// string.
        /// </summary>
        [DataMember(Order = 2)]
        private string m_FullPath = "";
        /// <summary>
        /// Length of a caller-chosen prefix of m_FullPath that RootPath returns. The setter reduces
        /// it when it strips a \\?\ prefix, and drops a trailing separator from it.
        /// </summary>
        [DataMember(Order = 3)]
        private int m_RootPathLen = 0;
        /// <summary>
        /// For UNC paths, the index of the separator after the server name, or the path length if
        /// there is none. Only the UNC branch of the setter assigns it.
        /// </summary>
        [DataMember(Order = 4)]
        private int m_IdxShare = 0;
        /// <summary>
        /// Start of the directory part. For "C:\a\b.txt" it is 2, the first index after "C:".
        /// </summary>
        [DataMember(Order = 5)]
        private int m_IdxDirectory = 0;
        /// <summary>
        /// First character of the file name. It equals the path length when there is no file name.
        /// </summary>
        [DataMember(Order = 6)]
        private int m_IdxFileName = 0;
        /// <summary>
        /// Index of the extension's dot, or the path length when there is none. FileName is the
        /// slice between this and m_IdxFileName.
        /// </summary>
        [DataMember(Order = 7)]
        private int m_IdxFileExt = 0;
        /// <summary>
        /// Backslash by default. The constructor and the FTP branch switch it to "/", and the
        /// drive-letter branch forces it back to backslash.
        /// </summary>
        [DataMember(Order = 8)]
        private string m_PathSeparator = @"\";
        [DataMember(Order = 9)]
        private bool m_IsUNC = false;
        [DataMember(Order = 10)]
        private bool m_IsFTP = false;
        [DataMember(Order = 11)]
        private bool m_IsNDS = false;
        [DataMember(Order = 12)]
        private bool m_IsBanyan = false;
        [DataMember(Order = 13)]
        private int m_NetType = 0;
        /// <summary>
        /// Provider name string, taken from WNetGetProviderName or from the buffer filled by
        /// WNetGetResourceInformation. ServerName compares it with "NetWare" and "Banyan".
        /// </summary>
        [DataMember(Order = 14)]
        private string m_ptrProvider = "";
        /// <summary>
        /// "C:" for a drive, "\\server\share" for UNC, and the scheme plus host for FTP. For
        /// relative paths the setter may store the whole path here.
        /// </summary>
        [DataMember(Order = 15)]
        private string m_DriveOrShare = "";
        [DataMember(Order = 16)]
        private string m_ServerName = "";
        /// <summary>
        /// Cache for InternalPath. It is empty until that method first runs after a FullPath
        /// assignment.
        /// </summary>
        [DataMember(Order = 17)]
        private string m_InternalPath = "";
        /// <summary>
        /// Set once SetDFSRoot has run, so InternalPath(true) queries DFS at most once per parsed
        /// path.
        /// </summary>
        [DataMember(Order = 18)]
        private bool m_TestedDFS = false;
        [DataMember(Order = 19)]
        private string m_LocalPath = "";
        /// <summary>
        /// Filled by SetUNCPath or SetDFSRoot. While it is empty, UNCPath falls back to m_FullPath.
        /// </summary>
        [DataMember(Order = 20)]
        private string m_UNCPath = "";
        /// <summary>
        /// Status from the last WNetGetConnection or NetShareGetInfo call. SetUNCPath resets it to
        /// 0 after it records a failure message.
        /// </summary>
        [DataMember(Order = 21)]
        private int m_LastError = 0;
        [DataMember(Order = 22)]
        private string m_LastErrorMessage = "";
        [DataMember(Order = 23)]
        private bool m_IsDFS = false;
        [DataMember(Order = 24)]
        private bool m_IsAzureBlob = false;


        public MELRADEXPathInfo() { }

        /// <summary>
        /// Order matters here. m_PathSeparator and m_RootPathLen are set before FullPath, because
        /// the setter searches with the separator and adjusts the root length. SrvrName is stored
        /// after FullPath, because the setter clears m_ServerName.
        /// </summary>
        public MELRADEXPathInfo(string FilePath, bool ExpandVariables = false, bool SetServerName = false, int RootPathLength = 0, bool SetUNCPath = false, int NetType = 0, string SrvrName = "")
        {
            if (FilePath == null)
            {
                FilePath = "";
            }
            // Only a path with forward slashes and no backslash switches to "/". A mixed path such
            // as "a/b\c" keeps the backslash.
            if (FilePath.Contains("/") && !FilePath.Contains(@"\"))
            {
                m_PathSeparator = "/";
            }

            if (FilePath.EndsWith(m_PathSeparator))
            {
                //Strip trailing path separator
                FilePath = FilePath.Substring(0, FilePath.Length - 1);
            }
            m_RootPathLen = RootPathLength;
            // The setter checks for a trailing separator again after expansion, so a variable that
            // expands to a value ending in a separator is also trimmed.
            if (ExpandVariables)
            {
                FullPath = System.Environment.ExpandEnvironmentVariables(FilePath);
            }
            else
            {
                FullPath = FilePath;
            }
            m_NetType = NetType;
            //If m_IsDFS is true there is no need to calculate the SrvrName or UNCPath
            if (!m_IsDFS)
            {
                // A null or empty SrvrName leaves in place whatever server name the setter parsed,
                // for example from a UNC path.
                if ((SrvrName ?? "").Length > 0)
                {
                    m_ServerName = SrvrName;
                }
                // SetUNCPath runs before ServerName so that the provider lookup and the fallback
                // parse inside ServerName see the mapped UNC form. For a mapped drive "Z:\x", the
                // server then comes from "\\srv\share\x".
                if (SetUNCPath)
                {
                    this.SetUNCPath();
                }
                if (SetServerName)
                {
                    // The return value is discarded. The call is made to cache m_ServerName and,
                    // on Windows, to possibly update the provider, the NDS/Banyan flags,
                    // m_IdxDirectory and m_DriveOrShare.
                    this.ServerName();
                }
            }

        }

        public bool IsUNC
        {
            get
            {
                return m_IsUNC;
            }
        }
        public bool IsDFS
        {
            get
            {
                return m_IsDFS;
            }
        }

        public bool IsNDS
        {
            get
            {
                return m_IsNDS;
            }
        }

        public bool IsBanyan
        {
            get
            {
                return m_IsBanyan;
            }
        }

        public bool IsFTP
        {
            get
            {
                return m_IsFTP;
            }
        }
        public int NetType
        {
            get
            {
                return m_NetType;
            }
            set
            {
                m_NetType = value;
            }
        }

        /// <summary>
        /// The setter assigns the value as is. It does not trim a trailing separator the way the
        /// FullPath setter does.
        /// </summary>
        public int RootPathLength
        {
            get
            {
                return m_RootPathLen;
            }
            set
            {
                m_RootPathLen = value;
            }
        }
        public int LastError
        {
            get
            {
                return m_LastError;
            }
        }
        public string LastErrorMessage
        {
            get
            {
                return m_LastErrorMessage;
            }
        }

        public bool IsAzureBlob
        {
            get
            {
                return m_IsAzureBlob;
            }
        }

        public string FullPath
        {
            get
            {
                return m_FullPath;
            }
            set
            {
                // Null is treated as empty. Every cached or derived field is reset so that nothing
                // from the previous path survives. m_RootPathLen, m_PathSeparator, m_NetType and
                // m_ptrProvider are not reset and carry over.
                value = value ?? "";
                m_DriveOrShare = "";
                m_IdxDirectory = 0;
                m_IdxFileExt = 0;
                m_IdxFileName = 0;
                m_IdxShare = 0;
                m_InternalPath = "";
                m_IsBanyan = false;
                m_IsDFS = false;
                m_IsNDS = false;
                m_IsUNC = false;
                m_IsFTP = false;
                m_LastError = 0;
                m_LastErrorMessage = "";
                m_LocalPath = "";
                m_ServerName = "";
                m_TestedDFS = false;
                m_UNCPath = "";
                m_IsAzureBlob = false;
                // Only one trailing separator is removed, so "C:\dir\" becomes "C:\dir".
                if (value.EndsWith(m_PathSeparator))
                {
                    // Strip trailing path separator
                    m_FullPath = value.Substring(0, value.Length - 1);
                }
                else
                {
                    m_FullPath = value;
                }
                // Remove any \\?\ at the beginning of a full pathname.
                if (m_FullPath.StartsWith(@"\\?\UNC\"))
                {
                    // "\\?\UNC\srv\sh": Substring(7) gives "\srv\sh", and the added "\" makes
                    // "\\srv\sh". The result is six characters shorter, so the root length drops
                    // by 6.
                    m_FullPath = @"\" + m_FullPath.Substring(7);
                    if (m_RootPathLen >= 6)
                    {
                        m_RootPathLen -= 6;
                    }
                }
                else if (m_FullPath.StartsWith(@"\\?\") && m_FullPath[5] == ':')
                {
                    // "\\?\C:\x" becomes "C:\x", four characters shorter. Index 5 is where the
                    // drive colon sits after the four-character prefix.
                    m_FullPath = m_FullPath.Substring(4);
                    if (m_RootPathLen >= 4)
                    {
                        m_RootPathLen -= 4;
                    }
                }
                // A path of 0 or 1 characters is stored whole as the drive or share. Every index
                // stays 0, and the classification and file-name steps below are skipped.
                if (m_FullPath.Length < 2)
                {
                    m_DriveOrShare = m_FullPath;
                    return;
                }
                if (m_FullPath.StartsWith(@"\\"))
                {
                    //Found UNC Path
                    m_IsUNC = true;
                    // Worked example for "\\srv\share\dir\f.txt". The share separator is at 5, so
                    // the server is "srv". The directory separator is at 11, so DriveOrShare is
                    // "\\srv\share". Later steps give file name index 16 and extension index 17.
                    m_IdxShare = m_FullPath.IndexOf(m_PathSeparator, 2);
                    if (m_IdxShare == -1)
                    {
                        m_IdxShare = m_FullPath.Length;
                        m_IdxDirectory = m_FullPath.Length;
                        m_DriveOrShare = m_FullPath;
                        m_ServerName = m_FullPath.Substring(2);
                    }
                    else
                    {
                        m_ServerName = m_FullPath.Substring(2, m_IdxShare - 2);
                        m_IdxDirectory = m_FullPath.IndexOf(m_PathSeparator, m_IdxShare + 1);
                        if (m_IdxDirectory == -1)
                        {
                            m_IdxDirectory = m_FullPath.Length;
                            m_DriveOrShare = m_FullPath;
                        }
                        else
                        {
                            m_DriveOrShare = m_FullPath.Substring(0, m_IdxDirectory);
                        }
                    }
                    // Slashes are converted only after the indexes are computed. Replacing one
                    // character with one character keeps every index valid.
                    m_FullPath = m_FullPath.Replace("/", @"\");
                }
                else if (m_FullPath.Substring(1, 1) == ":")
                {
                    //Found Drivename
                    m_DriveOrShare = m_FullPath.Substring(0, 2);
                    // The directory starts right after "X:". For "C:\a\b.txt", Directory is "\a\"
                    // and FileNameAndExt is "b.txt". The separator is forced to backslash even if
                    // the constructor chose "/".
                    m_IdxDirectory = 2;
                    m_FullPath = m_FullPath.Replace("/", @"\");
                    m_PathSeparator = @"\";
                }
                else
                {
                    m_IsFTP = m_FullPath.ToLower().StartsWith("ftp://") || m_FullPath.ToLower().StartsWith("ftps://") || m_FullPath.ToLower().StartsWith("sftp://");
                    if (m_IsFTP)
                    {
                        m_PathSeparator = "/";
                        // Backslashes become "/" so that all following searches and slices use one
                        // separator.
                        m_FullPath = m_FullPath.Replace(@"\", "/");
                        if (m_FullPath.ToLower().StartsWith("ftp://"))
                        {
                            m_IdxDirectory = m_FullPath.IndexOf(m_PathSeparator, 6);
                            if (m_IdxDirectory == -1)
                            {
                                m_IdxDirectory = m_FullPath.Length;
                            }
                            m_ServerName = MELRADEXBase.Mid(m_DriveOrShare, 7);
                            m_DriveOrShare = m_FullPath.Substring(0, m_IdxDirectory);
                        }
                        else
                        {
                            // SFTP
                            m_IdxDirectory = m_FullPath.IndexOf(m_PathSeparator, 7);
                            if (m_IdxDirectory == -1)
                            {
                                m_IdxDirectory = m_FullPath.Length;
                            }
                            m_ServerName = MELRADEXBase.Mid(m_DriveOrShare, 8);
                            m_DriveOrShare = m_FullPath.Substring(0, m_IdxDirectory);

                        }
                    }
                    else
                    {
                        // With no scheme, drive or UNC prefix, a backslash at index 3 or later
                        // with a colon just before it marks the Azure-blob form. For "abc:\x", aa
                        // is 4, m_IdxDirectory is 4 and DriveOrShare is "abc:".
                        int aa = m_FullPath.IndexOf(@"\");
                        if (aa >= 3)
                        {
                            if (m_FullPath[aa - 1] == ':')
                            {
                                m_IsAzureBlob = true;
                                m_IdxDirectory = aa;
                                m_DriveOrShare = m_FullPath.Substring(0, m_IdxDirectory);
                            }
                        }
                        // A rooted "/dir/file" path (off Windows) has no drive: its directory
                        // starts at 0.
                        else if (!m_FullPath.StartsWith("/"))
                        {
                            // Reached when no backslash sits at index 3 or later. The whole path
                            // becomes the drive or share, so "file.txt" gives DriveOrShare
                            // "file.txt" and an empty FileName.
                            m_IdxDirectory = m_FullPath.Length;
                            m_DriveOrShare = m_FullPath.Substring(0, m_IdxDirectory);
                        }
                    }
                }
                // A separator inside the drive or share part does not count. For "\\srv\share",
                // m_IdxDirectory equals the length, so the last separator at 5 is ignored and
                // there is no file name.
                m_IdxFileName = m_FullPath.LastIndexOf(m_PathSeparator);
                if (m_IdxFileName == -1 || m_IdxFileName < m_IdxDirectory)
                {
                    m_IdxFileName = m_FullPath.Length;
                    m_IdxFileExt = m_FullPath.Length;
                }
                else
                {
                    m_IdxFileName += 1;
                    // A dot before the last separator is ignored. For "C:\a.b\c", the extension
                    // index is the length and FileExt is "".
                    m_IdxFileExt = m_FullPath.LastIndexOf(".");
                    if ((m_IdxFileExt == -1) || (m_IdxFileExt < m_IdxFileName))
                    {
                        m_IdxFileExt = m_FullPath.Length;
                    }
                }
                // A root length that ends on a separator is shortened by one. For "C:\root\x" with
                // root length 8, character 7 is "\", so the length becomes 7 and RootPath returns
                // "C:\root". A root length longer than the path makes this indexing throw.
                if (m_RootPathLen > 0)
                {
                    if (m_FullPath[m_RootPathLen - 1].ToString() == m_PathSeparator[0].ToString())
                    {
                        m_RootPathLen = m_RootPathLen - 1;
                    }
                }
            }
        }

        /// <summary>
        /// A UNC path is returned as is. Otherwise the result is the mapped or DFS form stored by
        /// SetUNCPath or SetDFSRoot, or the full path if neither has stored one.
        /// </summary>
        public string UNCPath
        {
            get
            {
                if (IsUNC)
                {
                    return m_FullPath;
                }
                if (string.IsNullOrEmpty(m_UNCPath))
                {
                    return m_FullPath;
                }
                else
                {
                    return m_UNCPath;
                }
            }
        }

        /// <summary>
        /// Builds the \\?\ long-path form and caches it. "C:\a" gives "\\?\C:\a", and "\\srv\sh\a"
        /// gives "\\?\UNC\srv\sh\a", because UNCPath.Substring(1) drops one leading backslash. FTP
        /// URLs are returned unchanged.
        /// </summary>
        public string InternalPath(bool ConvertDFS = false)
        {
            // Only a DFS lookup that resolves reassigns FullPath, which clears the cache and
            // forces a rebuild. Otherwise any earlier cached value is kept.
            if (ConvertDFS && !m_TestedDFS)
            {
                SetDFSRoot();
            }
            if ((m_InternalPath ?? "").Length == 0)
            {
                if (m_IsFTP)
                {
                    m_InternalPath = m_FullPath;
                }
                else if (m_FullPath.StartsWith(@"\\?\"))
                {
                    // A path that still starts with \\?\ after the setter's stripping, such as a
                    // volume path, is already in long form. Checking this before the UNC branch
                    // prevents a second prefix.
                    m_InternalPath = m_FullPath;
                }
                else if (m_IsUNC || m_IsDFS)
                {
                    m_InternalPath = @"\\?\UNC" + UNCPath.Substring(1);
                }
                else
                {
                    m_InternalPath = @"\\?\" + m_FullPath;
                }
            }
            return m_InternalPath;
        }

        /// <summary>
        /// Returns the first m_RootPathLen characters. Suffixed adds one separator, so "C:\root"
        /// becomes "C:\root\". A root length of 0 gives "".
        /// </summary>
        public string RootPath(bool Suffixed = false)
        {
            if (m_RootPathLen == 0)
            {
                return "";
            }
            else
            {
                if (Suffixed)
                {
                    return m_FullPath.Substring(0, m_RootPathLen) + m_PathSeparator;
                }
                else
                {
                    return m_FullPath.Substring(0, m_RootPathLen);
                }
            }
        }

        /// <summary>
        /// Suffixed appends one separator, so "C:" becomes "C:\". When m_DriveOrShare is empty, the
        /// result is just the separator.
        /// </summary>
        public string DriveOrShare(bool Suffixed = false)
        {
            if (Suffixed)
            {
                return m_DriveOrShare + m_PathSeparator;
            }
            else
            {
                return m_DriveOrShare;
            }
        }

        public string Directory
        {
            get
            {
                // The result includes both surrounding separators, for example "\dir\". A gap of 0
                // or 1 between the indexes, as in "C:\f.txt" with indexes 2 and 3, returns the
                // separator alone.
                if (m_IdxFileName - m_IdxDirectory <= 1)
                {
                    return m_PathSeparator;
                }
                else
                {
                    return m_FullPath.Substring(m_IdxDirectory, m_IdxFileName - m_IdxDirectory);
                }
            }
        }

        public string FileNameAndExt
        {
            get
            {
                // Empty when there is no file name, because the index then equals the length.
                return m_FullPath.Substring(m_IdxFileName);
            }
        }

        public string FileName
        {
            get
            {
                // Cuts at the last dot only, so "b.tar.gz" gives "b.tar".
                return m_FullPath.Substring(m_IdxFileName, m_IdxFileExt - m_IdxFileName);
            }
        }

        public string FileExt
        {
            get
            {
                // The extension keeps its dot, for example ".gz", and is "" when the extension
                // index is at the end.
                if (m_IdxFileExt >= m_FullPath.Length)
                {
                    return "";
                }
                else
                {
                    return m_FullPath.Substring(m_IdxFileExt);
                }
            }
        }

        /// <summary>
        /// Resolution order: the cached m_ServerName; then, on Windows, WNetGetResourceInformation
        /// on UNCPath for the provider; then NDS, FTP and Banyan parsing; and finally the host
        /// after "\\" or "://", or the machine name. The name found is cached, and Prefixed only
        /// affects the returned copy.
        /// </summary>
        public string ServerName(bool Prefixed = false)
        {
            string ServerName = null;
            string LocalUNCPath = null;
            string SharePath = null;
            string FinalServerName = null;
            var LocalNetResource = new WinAPIs.NETRESOURCE();
            IntPtr ptrNetworkProvider = IntPtr.Zero;
            IntPtr ptrNetResource = IntPtr.Zero;
            try
            {
                if (!string.IsNullOrEmpty(m_ServerName))
                {
                    // The cached name is returned before any buffer is allocated. Prefixed turns
                    // "srv" into "\\srv".
                    ServerName = Prefixed ? "\\\\" + m_ServerName : m_ServerName;
                    return ServerName;
                }
                LocalUNCPath = UNCPath;
                LocalNetResource.dwScope = 0;
                LocalNetResource.dwType = 1;
                LocalNetResource.dwDisplayType = 0;
                LocalNetResource.dwUsage = 0;
                LocalNetResource.lpLocalName = null;
                LocalNetResource.lpRemoteName = LocalUNCPath;
                LocalNetResource.lpComment = null;
                LocalNetResource.lpProvider = m_ptrProvider;
                // Start with buffer size of 4k
                int dwBuffer = 4096;
                // 4096 bytes of unmanaged memory for the NETRESOURCE result. The finally block
                // frees it on every path, including when an exception is rethrown.
                ptrNetResource = Marshal.AllocHGlobal((int)dwBuffer);
                // Only Windows has network providers to ask; elsewhere the fallbacks below name the server.
                if (SPIBaseW.IsWindows && WinAPIs.WNetGetResourceInformation(ref LocalNetResource, ptrNetResource, ref dwBuffer, ref ptrNetworkProvider) == 0)
                {
                    // The string at the returned pointer is taken as the tail of the path after
                    // the network resource. Its length counted back from the end gives the
                    // directory start: for "\\srv\sh\d\f" with tail "\d\f", the index is 8.
                    if (ptrNetworkProvider != IntPtr.Zero)
                    {
                        // Get the NetPath
                        string NetworkProvider = Marshal.PtrToStringUni(ptrNetworkProvider);
                        m_IdxDirectory = m_FullPath.Length - NetworkProvider.Length;
                    }
                    else
                    {
                        m_IdxDirectory = m_FullPath.Length;
                    }
                    // The provider is taken from the returned structure only if none is stored
                    // yet.
                    SetProviderName(ptrNetResource);
                    // Exact, case-insensitive comparisons. Any other provider leaves both flags
                    // false.
                    m_IsNDS = string.Compare(m_ptrProvider, "NetWare", true) == 0;
                    m_IsBanyan = string.Compare(m_ptrProvider, "Banyan", true) == 0;
                    m_DriveOrShare = m_FullPath.Substring(0, m_IdxDirectory);
                }
                if (m_IsNDS)
                {
                    // Extract the name following the last "." 
                    SharePath = LocalUNCPath.Substring(LocalUNCPath.IndexOf(m_PathSeparator, 2));
                    int np = 0;
                    int NetPath = 0;
                    int Dot = 0;
                    int Slash = 0;
                    while (true)
                    {
                        // A single pass, since every route ends in break. With SharePath
                        // "\a.srv_b.c\d", the underscore is at 6, the next dot at 8 comes before
                        // the backslash at 10, the last dot before the underscore is at 2, and the
                        // name is "srv".
                        NetPath = SharePath.IndexOf("_");
                        if (NetPath == -1)
                        {
                            break;
                        }
                        Dot = SharePath.IndexOf(".", NetPath);
                        Slash = SharePath.IndexOf(@"\\", NetPath);
                        np = SharePath.IndexOf(@"\", NetPath);
                        if (np == -1)
                        {
                            np = SharePath.Length;
                        }
                        if (Dot > 0)
                        {
                            if (Dot < np)
                            {
                                np = SharePath.LastIndexOf(".", NetPath);
                                if (np < Slash)
                                {
                                    np = Slash;
                                }
                                m_ServerName = SharePath.Substring(np + 1, NetPath - (np + 1));
                            }
                        }
                        break;
                    }
                }
                if (m_IsFTP)
                {
                    if (m_FullPath.ToLower().StartsWith("ftp://"))
                    {
                        m_ServerName = MELRADEXBase.Mid(m_DriveOrShare, 7);
                    }
                    else
                    {
                        // SFTP
                        m_ServerName = MELRADEXBase.Mid(m_DriveOrShare, 8);
                    }
                }

                // SharePath begins at the separator after the server. For "\svc@grp@org\dir", the
                // first backslash is at 0 and the next at 12, so the "@" at 4 falls before it and
                // the name becomes "svc".
                if (string.IsNullOrEmpty(m_ServerName) && m_IsBanyan)
                {
                    SharePath = LocalUNCPath.Substring(LocalUNCPath.IndexOf(m_PathSeparator, 2));
                    int NetPath = 0;
                    NetPath = SharePath.IndexOf("@");
                    if (NetPath != -1)
                    {
                        int Slash = 0;
                        Slash = SharePath.IndexOf("\\");
                        if (Slash == -1)
                        {
                            Slash = SharePath.Length;
                        }
                        if (NetPath < Slash)
                        {
                            m_ServerName = SharePath.Substring(0, NetPath);
                        }
                        else
                        {
                            int SlashSlash = 0;
                            SlashSlash = SharePath.IndexOf("\\", Slash + 1);
                            if (SlashSlash == -1)
                            {
                                SlashSlash = SharePath.Length;
                            }
                            if (NetPath < SlashSlash)
                            {
                                m_ServerName = SharePath.Substring(Slash + 1, NetPath - Slash - 1);
                            }
                        }
                    }
                }
                if (m_ServerName.Length == 0)
                {
                    //Get ServerName in the normal way
                    if (LocalUNCPath.StartsWith(@"\\"))
                    {
                        int idx = 0;
                        idx = LocalUNCPath.IndexOf(@"\", 2);
                        if (idx == -1)
                        {
                            m_ServerName = LocalUNCPath.Substring(2);
                        }
                        else
                        {
                            m_ServerName = LocalUNCPath.Substring(2, idx - 2);
                        }
                    }
                    else
                    {
                        int idx = 0;
                        idx = LocalUNCPath.IndexOf("://");
                        if (idx == -1)
                        {
                            //Not FTP get MachineName
                            m_ServerName = System.Environment.MachineName;
                        }
                        else
                        {
                            int starts = 0;
                            starts = LocalUNCPath.IndexOf("/", idx + 3);
                            if (starts == -1)
                            {
                                m_ServerName = LocalUNCPath.Substring(idx + 3);
                            }
                            else
                            {
                                m_ServerName = LocalUNCPath.Substring(idx + 3, starts - idx - 3);
                            }
                        }
                    }
                }

                if (Prefixed)
                {
                    FinalServerName = "\\\\" + m_ServerName;
                }
                else
                {
                    FinalServerName = m_ServerName;
                }
            }
            catch (Exception ex)
            {
                // The exception is passed to MELRADEXBaseSource and then rethrown. The finally
                // block still frees the buffer.
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex, "", "");
                throw;
            }
            finally
            {
                if (ptrNetResource != IntPtr.Zero)
                {
                    Marshal.FreeHGlobal(ptrNetResource);
                }
            }
            return FinalServerName;
        }

        /// <summary>
        /// Overrides the cache, so later ServerName calls return this value without any lookup. The
        /// next FullPath assignment clears it.
        /// </summary>
        public void SetServerName(string Srvname)
        {
            m_ServerName = Srvname;
        }

        /// <summary>
        /// Asks for the provider name only when a nonzero type is given and no provider is stored
        /// yet. On failure, m_NetType is reset to 0.
        /// </summary>
        private void SetProviderName(int NetType)
        {
            if ((NetType != 0) && string.IsNullOrEmpty(m_ptrProvider))
            {
                var NetworkProvider1 = new System.Text.StringBuilder(256);
                int cchNetworkProvider = 256;
                if (WinAPIs.WNetGetProviderName(NetType, ref NetworkProvider1, ref cchNetworkProvider) != 0)
                {
                    m_NetType = 0;
                }
                else
                {
                    m_NetType = NetType;
                    m_ptrProvider = NetworkProvider1.ToString();
                }
            }
        }

        private void SetProviderName(IntPtr ptrNetResource)
        {
            // Reads the NETRESOURCE at the start of the buffer that WNetGetResourceInformation
            // filled. A provider that is already set is kept.
            WinAPIs.NETRESOURCE NetResource = (WinAPIs.NETRESOURCE)Marshal.PtrToStructure(ptrNetResource, typeof(WinAPIs.NETRESOURCE));

            // Get network type if not already set
            if (string.IsNullOrEmpty(m_ptrProvider) && !string.IsNullOrEmpty(NetResource.lpProvider))
            {
                m_ptrProvider = NetResource.lpProvider;
            }
        }

        public int Segments()
        {
            // Forward slashes are converted and the leading "\\" of a UNC path is dropped before
            // splitting on backslash. "\\srv\sh\f" gives 3 and "C:\a\b" gives 3. An empty path
            // gives 1, since Split returns one empty element.
            string TempLocalPath = m_FullPath.Replace("/", "\\");
            if (m_IsUNC)
            {
                TempLocalPath = TempLocalPath.Substring(2);
            }
            return TempLocalPath.Split(@"\".ToCharArray()).Count();
        }

        /// <summary>
        /// Index is 1-based over the same pieces Segments counts. Segment(2) of "C:\a\b" is "a",
        /// and an index above the count returns "".
        /// </summary>
        public string Segment(int Index)
        {
            string Result = null;
            string TempLocalPath = m_FullPath.Replace("/", "\\");
            if (m_IsUNC)
            {
                TempLocalPath = TempLocalPath.Substring(2);
            }
            string[] Parms = TempLocalPath.Split(@"\".ToCharArray());
            if (Parms.Count() == 0 || Index > Parms.Count())
            {
                Result = string.Empty;
            }
            else
            {
                Result = Parms[Index - 1];
            }
            return Result;
        }

        /// <summary>
        /// A non-UNC path returns itself. A UNC path on another machine returns the UNC path. A UNC
        /// path naming this machine asks NetShareGetInfo for the share's local folder. The result
        /// is cached. On failure the UNC path is returned and the error is kept in LastError and
        /// LastErrorMessage.
        /// </summary>
        public string LocalPath()
        {
            string FinalLocalPath = null;
            string LocalUNCPath = "";
            IntPtr ptrShareInfo = IntPtr.Zero;
            try
            {
                if (string.IsNullOrEmpty(m_LocalPath))
                {
                    LocalUNCPath = UNCPath;
                    if (!LocalUNCPath.StartsWith(@"\\"))
                    {
                        m_LocalPath = m_FullPath;
                    }
                    else
                    {
                        if (string.IsNullOrEmpty(m_ServerName))
                        {
                            m_ServerName = ServerName(false);
                        }
                        if (string.Compare(m_ServerName, System.Environment.MachineName, true) != 0)
                        {
                            m_LocalPath = LocalUNCPath;
                        }
                        else
                        {
                            m_LocalPath = LocalUNCPath;
                            var objPathInfo = new MELRADEXPathInfo(LocalUNCPath);
                            // The share name is DriveOrShare minus "\\", the server and "\". For
                            // "\\pc\data\x\f.txt", Substring(2 + 3) gives "data". The info level 2
                            // matches the SHARE_INFO_2 cast below.
                            m_LastError = WinAPIs.NetShareGetInfo(objPathInfo.ServerName(true), objPathInfo.DriveOrShare().Substring(objPathInfo.ServerName().Length + 3), 2, ref ptrShareInfo);
                            if (m_LastError != 0)
                            {
                                m_LastErrorMessage = string.Format("NetShareGetInfo error=0x{0:x}", m_LastError);
                                if (m_LastError == 5)
                                {
                                    // Error Access denied, must be shared resource
                                    // 5 = &H5 (5) 
                                    // ERROR_ACCESS_DENIED
                                    m_LastErrorMessage = m_LastErrorMessage + Environment.NewLine + " ERROR_ACCESS_DENIED.  User must be a member of Administrators, Server Operators, Power Users local group or Print or Server Operator group.";
                                }
                            }
                            else
                            {
                                // Access successful, get path
                                var shi2 = new WinAPIs.SHARE_INFO_2();
                                shi2 = (WinAPIs.SHARE_INFO_2)Marshal.PtrToStructure(ptrShareInfo, typeof(WinAPIs.SHARE_INFO_2));
                                // A share folder "D:\Shares\data\" is trimmed to "D:\Shares\data",
                                // then "\x\" and "f.txt" are appended, giving
                                // "D:\Shares\data\x\f.txt".
                                m_LocalPath = shi2.shi2_path.TrimEnd(new char[] { '\\' });
                                m_LocalPath = m_LocalPath + objPathInfo.Directory + objPathInfo.FileNameAndExt;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex, "", "");
                throw;
            }
            finally
            {
                if (ptrShareInfo != IntPtr.Zero)
                {
                    // The share buffer is allocated by the API and must be released with
                    // NetApiBufferFree, never FreeHGlobal.
                    WinAPIs.NetApiBufferFree(ptrShareInfo);
                }
                FinalLocalPath = m_LocalPath;
            }
            return FinalLocalPath;
        }

        private void SetDFSRoot()
        {
            string SubPath = null;
            // Set first, so InternalPath does not retry even when the path turns out not to be
            // DFS.
            m_TestedDFS = true;
            // Find Share
            int First2Slashes = FullPath.IndexOf(@"\", 2);
            if (First2Slashes != -1)
            {
                // Looks for the third backslash after index 2. For "\\dom\dfs\dir\f", the result
                // is 13, so Part1 is "\\dom\dfs\dir" and SubPath is "\f". Paths with fewer
                // separators are not checked.
                First2Slashes = FullPath.IndexOf(@"\", First2Slashes + 1);
                if (First2Slashes != -1)
                {
                    First2Slashes = FullPath.IndexOf(@"\", First2Slashes + 1);
                }
            }
            if (First2Slashes != -1)
            {
                // Test for DFS on first 2 path parameters            
                var ResultPtr = IntPtr.Zero;
                string Part1 = FullPath.Substring(0, First2Slashes);
                SubPath = FullPath.Substring(First2Slashes);
                // Info level 3 matches the DFS_INFO_3 cast. Only a link with exactly one storage
                // target is rewritten. The result buffer is freed whenever the call succeeds.
                if (WinAPIs.NetDfsGetInfo(Part1, string.Empty, string.Empty, 3, ref ResultPtr) == 0)
                {
                    WinAPIs.DFS_INFO_3 DFSInfo = (WinAPIs.DFS_INFO_3)Marshal.PtrToStructure(ResultPtr, typeof(WinAPIs.DFS_INFO_3));

                    if (DFSInfo.NumberOfStorages == 1)
                    {
                        WinAPIs.DFS_STORAGE_INFO Storage = (WinAPIs.DFS_STORAGE_INFO)Marshal.PtrToStructure(DFSInfo.Storages, typeof(WinAPIs.DFS_STORAGE_INFO));
                        m_IsDFS = true;
                        m_ServerName = Storage.ServerName;
                        // With target server "fs1" and share "data", the UNC path becomes
                        // "\\fs1\data", plus "\f" from SubPath.
                        m_UNCPath = @"\\" + Storage.ServerName + @"\" + Storage.ShareName;
                        m_DriveOrShare = m_UNCPath;
                        if (SubPath.Length > 0)
                        {
                            m_UNCPath += SubPath;
                        }
                        // The setter re-parses the new path and clears the DFS fields, so they are
                        // set again after it.
                        string DfsUNCPath = m_UNCPath;
                        string DfsDriveOrShare = m_DriveOrShare;
                        int DfsRootLen = m_RootPathLen;
                        // The root length is zeroed during the re-parse so that the setter's root
                        // checks do not index the new, possibly shorter, string with the old
                        // length. It is restored right after.
                        m_RootPathLen = 0;
                        FullPath = DfsUNCPath;
                        m_RootPathLen = DfsRootLen;
                        m_TestedDFS = true;
                        m_IsDFS = true;
                        m_ServerName = Storage.ServerName;
                        m_UNCPath = DfsUNCPath;
                        m_DriveOrShare = DfsDriveOrShare;
                        m_IdxDirectory = DfsDriveOrShare.Length;
                    }
                    WinAPIs.NetApiBufferFree(ResultPtr);
                }
            }
        }

        private void SetUNCPath()
        {
            string DriveOrShareLocal = null;
            // Capacity in characters that WNetGetConnection may write into szDeviceName.
            int BufSize = 260;
            System.Text.StringBuilder szDeviceName = null;
            string SubPath = null;

            // A UNC path needs no mapping. m_UNCPath stays empty, and UNCPath returns the full
            // path.
            if (IsUNC)
            {
                return;
            }

            //Get unique UNC path for the input path
            if (MELRADEXBase.Mid(m_FullPath, 2, 1) != ":")
            {
                // A path without a drive colon is copied unchanged as its own UNC form.
                m_UNCPath = m_FullPath;
                return;
            }
            DriveOrShareLocal = MELRADEXBase.Left(m_FullPath, 2).ToUpper();
            SubPath = MELRADEXBase.Mid(m_FullPath, 3);
            szDeviceName = new System.Text.StringBuilder(260);
            // For a drive mapped to "\\srv\share", szDeviceName receives "\\srv\share" and the
            // rest of the path is appended to it.
            m_LastError = WinAPIs.WNetGetConnection(DriveOrShareLocal, szDeviceName, ref BufSize);
            // A drive that is not a network connection makes the call fail. The message is kept,
            // LastError is reset to 0 and the path is used unchanged.
            if (m_LastError != 0)
            {
                m_LastErrorMessage = string.Format("WNetGetConnection Error={0} 0x{0:x} trying to convert to UNC path.", m_LastError, SPIBaseW.DecodeAPIError(m_LastError));
                m_UNCPath = m_FullPath;
                m_LastError = 0;
            }
            else
            {
                m_UNCPath = szDeviceName.ToString() + SubPath;
            }
        }

        public int ClassSize
        {
            get
            {
                int FixedFields = 512;
                var EncodeObj = new System.Text.UTF8Encoding();
                // An estimate: the fixed count plus 16, plus the UTF-8 byte count of all string
                // fields together. A fresh object holding only "C:\a" gives 512 + 16 + 4 = 532.
                int Chars = 16 + EncodeObj.GetByteCount(m_FullPath + m_ptrProvider + m_DriveOrShare + m_ServerName + m_InternalPath + m_LocalPath + m_UNCPath + m_LastErrorMessage);
                return FixedFields + Chars;
            }
        }

        public MELRADEXPathInfo Clone()
        {
            // A shallow copy. Every field is a string, int or bool, so reassigning FullPath on the
            // copy does not change the original.
            return (MELRADEXPathInfo)this.MemberwiseClone();
        }

        public override string ToString()
        {
            // The placeholders are not in field order. IsAzureBlob is {22}, the last argument.
            // Formatting also computes ClassSize.
            return string.Format(@"MELRADEXPathInfo: FullPath={0}" + Environment.NewLine + 
                "    RootPathLength={1}, IdxShare={2}, IdxDirectory={3}, IdxFileName={4}, IdxFileExt={5}, " + Environment.NewLine + 
                @"    PathSeparator={6}, IsUNC={7}, IsFTP={8}, IsNDS={9}, IsBanyan={10}, NetType={11}, Provider={12}, " + Environment.NewLine +
                @"    DriveOrShare={13}, ServerName={14}, InternalPath={15}, IsDFS={16}, IsAzureBlob={22} " + Environment.NewLine +
                @"    LocalPath={17}, UNCPath={18}, LastError={19}, LastErrorMessage={20}, ClassSize={21:n0}",
                m_FullPath, m_RootPathLen, m_IdxShare, m_IdxDirectory, m_IdxFileName, m_IdxFileExt, m_PathSeparator,
                m_IsUNC, m_IsFTP, m_IsNDS, m_IsBanyan, m_NetType, m_ptrProvider, m_DriveOrShare, m_ServerName, m_InternalPath,
                m_IsDFS, m_LocalPath, m_UNCPath, m_LastError, m_LastErrorMessage, ClassSize, m_IsAzureBlob);
        }
    }
}
