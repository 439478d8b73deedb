using System;
using System.Runtime.Serialization;

namespace ZendaTec
{
    /// <summary>
    /// One file of a SQL Server database or backup: its logical name, physical file name and file
    /// group. Restores send these in ActionPath.SQLRelocationFiles to say where each file goes.
    /// </summary>
    [DataContract(Namespace = "http://BravaDor.com/FileIOService")]
    public class SqlFileItem
    {
        [DataMember(Order = 1)]
        public string LogicalName { get; set; }

        [DataMember(Order = 2)]
        public string FileName { get; set; }

        [DataMember(Order = 3)]
        public string GroupName { get; set; }

        [DataMember(Order = 4)]
        public bool IsLogFile { get; set; }

        [DataMember(Order = 5)]
        public Guid RootPathId { get; set; }

        /// <summary>
        /// Edit state kept by the desktop while the item is mapped; it is not sent.
        /// </summary>
        public int State { get; set; }

        public SqlFileItem Clone()
        {
            return (SqlFileItem)MemberwiseClone();
        }

        public override string ToString()
        {
            return String.Format("SqlFileItem: LogicalName={0}, FileName={1}, GroupName={2}, IsLogFile={3}, RootPathId={4}",
                LogicalName, FileName, GroupName, IsLogFile, RootPathId);
        }
    }
}
