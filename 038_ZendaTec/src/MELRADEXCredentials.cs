/*
 * Holds one job's set of credentials, one MELRADEXCredential per entry, with the job ids, client
 * machine, connection text and latency, as a data contract. ToString builds a multi-line trace
 * that nests each credential's own ToString output.
 */
namespace ZendaTec;

using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Text;

[DataContract]
public class MELRADEXCredentials
{
    [DataMember(Order = 1)] public System.Guid JobId { get; set; }

    [DataMember(Order = 2)] public string JobDisplayId { get; set; }

    [DataMember(Order = 3)] public CredentialsFlags Flags { get; set; }

    [DataMember(Order = 4)] public string ClientMachine { get; set; }

    [DataMember(Order = 5)] public List<MELRADEXCredential> Credentials { get; set; }

    [DataMember(Order = 6)] public string ConnectionDB { get; set; }

    [DataMember(Order = 7)] public double Latency { get; set; }

    public enum CredentialsFlags
    {
        None = 0,
        UseWindowsCredential = 1
    }

    public override string ToString()
    {
        var TraceStr = new StringBuilder(4096);
        TraceStr.AppendFormat("MELRADEXCredentials ClientMachine={0}", this.ClientMachine);
        TraceStr.AppendFormat(", JobDisplayId={0}", this.JobDisplayId);
        TraceStr.AppendFormat(", JobId={0}", this.JobId);
        // The n0 format rounds to a whole number with group separators, so 1234.6 prints as
        // "1,235" under a culture that uses commas.
        TraceStr.AppendFormat(", Latency={0:n0}", this.Latency);
        TraceStr.AppendFormat(", Flags={0}", this.Flags.ToString());
        TraceStr.Append(System.Environment.NewLine);
        // The connection text is written whole; null or empty shows as Nothing.
        if (!string.IsNullOrEmpty(this.ConnectionDB))
        {
            TraceStr.Append("    ConnectionDB=");
            TraceStr.Append(this.ConnectionDB);
        }
        else
        {
            TraceStr.Append("    ConnectionDB=Nothing");
        }

        if (this.Credentials != null)
        {
            // Each credential is preceded by a blank line, and a final newline is added only when
            // the list is not null.
            foreach (var cred in this.Credentials)
            {
                TraceStr.Append(System.Environment.NewLine);
                TraceStr.Append(System.Environment.NewLine);
                TraceStr.Append(cred.ToString());
            }

            TraceStr.Append(System.Environment.NewLine);
        }

        return TraceStr.ToString();
    }
}
