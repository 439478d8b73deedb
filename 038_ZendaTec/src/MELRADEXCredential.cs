/*
 * Data contracts carrying per-machine credentials and, under each, per-root-path credentials,
 * serialized in the DataMember order shown. Both classes only hold values. Their ToString
 * overrides build trace text that shows a short prefix of user names and hides secrets behind
 * "***". MELRADEXCredential appends the text of every PathCredential in its list.
 */
namespace ZendaTec;

using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Text;

[DataContract]
public class MELRADEXCredential
{
    [DataMember(Order = 1)] public string MachineNameUpper { get; set; }

    [DataMember(Order = 2)] public ElvaVo.MELRADEXEnums.TokenPrivileges RequiredPrivileges { get; set; }

    [DataMember(Order = 3)] public CredentialFlags Flags { get; set; }

    [DataMember(Order = 4)] public string AgentReg1 { get; set; }

    [DataMember(Order = 5)] public string AgentReg2 { get; set; }

    [DataMember(Order = 6)] public System.Collections.Generic.List<PathCredential> PathCredentials { get; set; }

    public enum CredentialFlags
    {
        None = 0
    }

    public override string ToString()
    {
        var sb = new StringBuilder(2048);
        sb.AppendFormat("MELRADEXCredential MachineNameUpper={0}", this.MachineNameUpper);
        sb.Append(", AgentReg1=");
        // A null value, or one of two characters or fewer, prints nothing after the label; a
        // longer one prints only its first two characters, so "admin" gives "ad...".
        if ((this.AgentReg1 ?? "").Length > 2)
        {
            sb.AppendFormat("{0}...", this.AgentReg1.Substring(0, 2));
        }

        sb.Append(", PathP=");
        // AgentReg2 is never printed: a value longer than two characters shows as "***" after the
        // PathP label, and otherwise the label stays empty.
        if ((this.AgentReg2 ?? "").Length > 2)
        {
            sb.Append("***");
        }

        sb.AppendFormat(", Flags={0}", this.Flags.ToString());
        sb.AppendFormat(", RequiredPrivileges={0}", this.RequiredPrivileges.ToString());
        // Each PathCredential goes on its own line; a null list adds nothing.
        if (this.PathCredentials != null)
        {
            foreach (var pcred in this.PathCredentials)
            {
                sb.Append(System.Environment.NewLine);
                sb.Append(pcred.ToString());
            }
        }

        return sb.ToString();
    }
}

[DataContract]
public class PathCredential
{
    [DataMember(Order = 1)] public string RootPath { get; set; }

    [DataMember(Order = 2)] public PathFlags Flags { get; set; }

    [DataMember(Order = 3)] public string PathUserId { get; set; }

    [DataMember(Order = 4)] public string PathPassword { get; set; }

    public enum PathFlags
    {
        None = 0
    }

    public override string ToString()
    {
        var sb = new StringBuilder(1024);
        sb.AppendFormat("PathCredential RootPath={0}", this.RootPath);
        sb.Append(", PathUserId=");
        if ((this.PathUserId ?? "").Length > 2)
        {
            sb.AppendFormat("{0}...", this.PathUserId.Substring(0, 2));
        }

        sb.Append(", PathP=");
        // PathPassword is masked the same way, while PathUserId above keeps its first two
        // characters.
        if ((this.PathPassword ?? "").Length > 2)
        {
            sb.Append("***");
        }

        sb.AppendFormat(", Flags={0}", this.Flags.ToString());
        return sb.ToString();
    }
}
