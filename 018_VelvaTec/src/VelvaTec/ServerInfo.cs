/*
 * Data contract describing a server: its name, version, domain, SID, network provider details,
 * flags and required privileges. It offers a shallow Clone and a multi-line ToString for logs.
 */
namespace VelvaTec
{
    using ElvaVo;
    using static ElvaVo.WinAPIs;
    using System;
    using System.Linq;
    using System.Runtime.Serialization;
    using System.Text;

    /// <summary>
    /// The Order values fix the member order in serialized data, so renumbering or renaming members
    /// changes the format that any peer using this contract expects.
    /// </summary>
    [DataContract()]
    public class ServerInfo
    {
        [DataMember(Order = 1)]
        public int ErrorCode { get; set; } = 0;
        [DataMember(Order = 2)]
        public string ServerName { get; set; } = "";
        [DataMember(Order= 3)]
        public int PlatformID { get; set; } = 0;
        [DataMember(Order = 4)]
        public int VersionMajor { get; set; } = 0;
        [DataMember(Order = 5)]
        public int VersionMinor { get; set; } = 0;
        [DataMember(Order = 6)]
        public SV_101_TYPES SV_Type { get; set; }
        [DataMember(Order = 7)]
        public string Comment { get; set; } = "";
        [DataMember(Order = 8)]
        public string SID { get; set; } = "";
        [DataMember(Order = 9)]
        public string DomainName { get; set; } = "";
        [DataMember(Order = 10)]
        public string Provider { get; set; } = "";
        [DataMember(Order = 11)]
        public int NetType { get; set; } = 0;
        [DataMember(Order = 12)]
        public int ProviderVersion { get; set; } = 0;
        [DataMember(Order = 13)]
        public SID_NAME_USE SIDNameUse { get; set; }

        [DataMember(Order = 14)]
        public MELRADEXServerInfoFlags Flags { get; set; } = MELRADEXServerInfoFlags.MELRADEX_Server_Info_Flag_None;
        [DataMember(Order = 15)]
        public MELRADEXEnums.TokenPrivileges RequiredPrivileges { get; set; }

        /// <summary>
        /// Stored as int with two defined values; the Flags property starts at None.
        /// </summary>
        public enum MELRADEXServerInfoFlags : int
        {
            MELRADEX_Server_Info_Flag_None = 0,
            MELRADEX_Server_Info_Flag_IsServer = 1
        }

        /// <summary>
        /// MemberwiseClone copies each property value; strings and ints end up independent, while
        /// any reference-typed value is shared with the original.
        /// </summary>
        public ServerInfo Clone()
        {
            return (ServerInfo)this.MemberwiseClone();
        }

        /// <summary>
        /// Builds three lines of name=value pairs for logs; enum-typed members print through their
        /// ToString text.
        /// </summary>
        public override string ToString()
        {
            StringBuilder s = new StringBuilder();
            s.AppendFormat("ServerInfo: ErrorCode={0}, ServerName={1}, DomainName={2}, Comment={3}, Flags={4}, RequiredPrivilieges={5},", this.ErrorCode, this.ServerName, this.DomainName, this.Comment, this.Flags.ToString(), this.RequiredPrivileges.ToString());
            s.Append(Environment.NewLine);
            s.AppendFormat("    SV_Type={0}, Version={1}.{2}, NetType={3}", this.SV_Type.ToString(), this.VersionMajor, this.VersionMinor, this.NetType.ToString());
            s.Append(Environment.NewLine);
            s.AppendFormat("    SID={0}, PlatformID={1}, Provider={2}, ProviderVersion={3}", this.SID, this.PlatformID, this.Provider, this.ProviderVersion);
            return s.ToString();
        }
    }
}
