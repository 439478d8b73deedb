using LandaRia;
using System;
using System.Linq;
using System.Runtime.Serialization;
using System.Text;

namespace ZendaTec
{
    /// <summary>
    /// Data returned from MELRADEXFileIOServer.FiOIConnect().  
    /// This is the data sent from the server back to the client when the client connect back to the server.  
    /// </summary>
    [DataContract]
    public class FileIOConnectData
    {
        /// <summary>
        /// Bits that can be passed both directions.
        /// </summary>
        [Flags]
        public enum ConnectFlags
        {
            None = 0,
            ClientMustUpgrade = 0x1,
            ClientUpgradeRecommended = 0x2,
            UseWindowsCredential = 0x4,
            /// <summary>
            /// These flags go in both directions on the same field, so each bit has to keep the
            /// same meaning on the client and the server.
            /// </summary>
            DropOldCallbacks = 0x8         //See MasterFile.SharedData.DataSets.GlobalSPIswitchesDataTable.DROPOLDCALLBACKS_Column           
        }

        [DataMember(Order = 1)]
        public MELRADEXExceptionData ExData { get; set; }

        [DataMember(Order = 2)]
        public string PublicCert { get; set; }

        [DataMember(Order = 3)]
        public string VersionString { get; set; }

        /// <summary>
        /// A flag passed both directions containing ConnectFlags.  
        /// 
        /// ClientMustUpgrade (indicates the incoming client must upgrade in order to connect)
        /// UseWindowsCredential: Client uses credential.  
        /// DropOldCallbacks: Drop any old callbacks such as the ones still maintained by the GUIs and SMB.
        /// </summary>
        [DataMember(Order = 4)]
        public ConnectFlags Flags { get; set; }

        [DataMember(Order = 5)]
        public string ComputerName { get; set; }

        [DataMember(Order = 6)]
        public Guid JobKey { get; set; }

        [DataMember(Order = 7)]
        public bool ViaServiceBus { get; set; }

        /// <summary>
        /// Compressed xml setup for configuring a new client connection.
        /// </summary>
        [DataMember(Order = 8)]
        public string ConnectionConfig { get; set; }

        [DataMember(Order = 9)]
        public MELRADEXBase.ProductIds ProductId { get; set; }

        [DataMember(Order = 10)]
        public Int32 VersionInt { get; set; }

        [DataMember(Order = 11)]
        public MELRADEXBase.MELRADEXProgramIds ProgramId { get; set; }

        public override string ToString()
        {
            StringBuilder result = new StringBuilder(4096);

            result.AppendFormat("FileIOConnectData Flags={0}", Flags.ToString());
            result.AppendFormat(", VersionString={0}", VersionString);
            result.AppendFormat(", ComputerName={0}", ComputerName);
            result.AppendFormat(", JobKey={0}", JobKey.ToString());
            result.AppendFormat(", ViaServiceBus={0}", ViaServiceBus);
            // Only whether a config is present is logged, not its contents.
            result.AppendFormat(", ConnectionConfig={0}", ((ConnectionConfig ?? "").Length == 0 ? "Nothing" : "Present"));

            result.Append(Environment.NewLine);
            result.Append("    ");
            result.AppendFormat("ProductId={0}", ProductId);
            result.AppendFormat(", ProgramId={0}", ProgramId);
            result.Append(", VersionInt=");
            // BitConverter writes the bytes in machine order, which is little-endian on the
            // platforms .NET Framework runs on. Reversing them prints the most significant byte
            // first, so 0x01020304 shows as 1.2.3.4.
            System.Collections.Generic.IEnumerable<byte> tReversed = BitConverter.GetBytes(VersionInt).Reverse();
            foreach (byte b in tReversed)
            {
                result.Append(b.ToString());
                result.Append(".");
            }
            // Drops the trailing dot left after the last byte. The four bytes from BitConverter
            // mean there is always a dot to remove.
            result.Remove(result.Length - 1, 1);
            result.AppendFormat(", PublicCert={0}", PublicCert);
            if (ExData != null)
            {
                result.Append(Environment.NewLine);
                result.Append(ExData.ToString(4));
            }

            return result.ToString();
        }

    }
}
