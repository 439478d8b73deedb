using System;
using System.Runtime.Serialization;
using System.Text;
using ElvaVo;

namespace ZendaTec
{
    /// <summary>
    /// A SQL Server backup file found by a browse of a backup folder, with the database files
    /// that it holds.
    /// </summary>
    [DataContract(Namespace = "http://BravaDor.com/FileIOService")]
    public class MELRADEXSqlBackupFile
    {
        /// <summary>
        /// The kind of backup file a restore path carries in ActionPath.SQLBackupFileType.
        /// </summary>
        public enum SQLBackupFileTypes
        {
            Missing = 0,
            FullBackup = 1,
            TransactionLogBackup = 2,
            DifferentialLogBackup = 3
        }

        [DataMember(Order = 1)]
        public string BkupFileName { get; set; }

        [DataMember(Order = 2)]
        public MELRADEXEnums.SQL_BackupTypes BackupType { get; set; }

        [DataMember(Order = 3)]
        public SqlFileItem[] FileItems { get; set; }

        public override string ToString()
        {
            StringBuilder returnText = new StringBuilder(512);

            returnText.AppendFormat("MELRADEXSqlBackupFile: BkupFileName={0}, BackupType={1}", BkupFileName, BackupType);
            if (FileItems != null)
            {
                foreach (SqlFileItem item in FileItems)
                {
                    returnText.Append(Environment.NewLine);
                    returnText.Append("    ");
                    returnText.Append(item.ToString());
                }
            }
            return returnText.ToString();
        }
    }
}
