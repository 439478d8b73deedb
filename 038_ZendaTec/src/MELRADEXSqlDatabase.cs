/*
 * Describes one SQL database as a data contract: its name, numeric status, last full, differential
 * and log backup times, and its data files and backup files. Two selection properties always
 * return true. DisplayTextWithStatus and ToString format the values for display and tracing.
 */
using System;
using System.Linq;
using System.Runtime.Serialization;
using System.Text;

namespace ZendaTec
{
    [DataContract(Namespace = "http://BravaDor.com/FileIOService")]
    public class MELRADEXSqlDatabase
    {
        [DataMember(Order = 1)]
        public string DBName { get; set; }

        [DataMember(Order = 2)]
        public int Status { get; set; }

        [DataMember(Order = 3)]
        public DateTime LastBkupDate { get; set; }
        [DataMember(Order = 4)]
        public DateTime LastDiffBackupDate { get; set; }
        [DataMember(Order = 5)]
        public DateTime LastLogBackupDate { get; set; }

        [DataMember(Order = 6)]
        public SqlFileItem[] FileList { get; set; }
        [DataMember(Order = 6)]
        public MELRADEXSqlBackupFile[] BackupFileList { get; set; }

        /// <summary>
        /// Neither selection property depends on Status or any other state; both always return
        /// true.
        /// </summary>
        public bool CanSelectForBkup { get { return true; } }

        public bool CanSelectForRestore { get { return true; } }

        /// <summary>
        /// DBName "Sales" with Status 1 gives "Sales - 1"; the status is shown as its raw number.
        /// </summary>
        public string DisplayTextWithStatus { get { return String.Format("{0} - {1}", DBName, Status); } }


        public override string ToString()
        {
            StringBuilder returnText = new StringBuilder(512);

            returnText.AppendFormat("MELRADEXSqlDatabase: DBName={0}", DBName);
            returnText.AppendFormat(", Status={0}", Status);
            returnText.AppendFormat(", CanSelectForBackup={0}", CanSelectForBkup);
            returnText.AppendFormat(", CanSelectForRestore={0}", CanSelectForRestore);
            returnText.Append(Environment.NewLine);

            // Dates use a fixed yyyy-MM-dd HH:mm:ss pattern. A date never set prints as 0001-01-01
            // 00:00:00.
            returnText.AppendFormat("    LastBkupDate={0:yyyy-MM-dd HH:mm:ss}", LastBkupDate);
            returnText.AppendFormat(", LastDiffBackupDate={0:yyyy-MM-dd HH:mm:ss}", LastDiffBackupDate);
            returnText.AppendFormat(", LastLogBackupDate={0:yyyy-MM-dd HH:mm:ss}", LastLogBackupDate);

            // A null or empty BackupFileList adds nothing. FileList is never printed.
            if (BackupFileList != null ? BackupFileList.Count() > 0 : false)
            {
                returnText.Append(Environment.NewLine);

                foreach (MELRADEXSqlBackupFile rec in BackupFileList)
                {
                    returnText.Append(Environment.NewLine);
                    returnText.Append(rec.ToString());
                }
            }

            return returnText.ToString();
        }
    }
}
