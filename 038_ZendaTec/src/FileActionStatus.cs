using LandaRia;
using System;
using System.Runtime.Serialization;
using System.Text;


namespace ZendaTec
{
    /// <summary>
    /// Contains all of the information about an individual file within a job.  It's all the information needed to create
    /// and show a row in a FileStatusDisplayRows list.  It's also all the information needed to communicate status from
    /// a remote client to a localhost server and then show in the FileStatusDisplayRows list.
    /// </summary>
    [DataContract]
    public class FileActionStatus
    {
        [DataMember(Order = 1)]
        public FileTaskRequest.ActionRequests FileAction { get; set; }

        public string FileActionTypeDisplay
        {
            get
            {
                string Result = null;

                Result = "";
                // For SQLBackupDb the label comes from the SQL flags, checked in this order, so
                // when several are set the first match wins. With none of them set the result
                // stays empty and falls through to the general switch below.
                if (FileAction == FileTaskRequest.ActionRequests.SQLBackupDb)
                {
                    if ((Flags & FileActionFlags.SQLBackupDb) != 0)
                        Result = "Backup SQL Database";
                    else if ((Flags & FileActionFlags.SQLBackupCopy) != 0)
                        Result = "Copy SQL Backup";
                    else if ((Flags & FileActionFlags.SQLRestore) != 0)
                        Result = "Restore SQL Database";
                    else if ((Flags & FileActionFlags.SQLVerifyBackup) != 0)
                        Result = "Verifying SQL backup file";
                }
                // Null or empty both mean no SQL-specific label was picked.
                if ((Result ?? "").Length == 0)
                {
                    switch (FileAction)
                    {
                        case FileTaskRequest.ActionRequests.Alter:
                            Result = "Alter";
                            break;
                        case FileTaskRequest.ActionRequests.ArchiveAdd:
                            Result = "Archive Folder";
                            break;
                        case FileTaskRequest.ActionRequests.ArchiveAlter:
                            Result = "Archive Alter";
                            break;
                        case FileTaskRequest.ActionRequests.ArchiveDelete:
                            Result = "Archive Delete";
                            break;
                        case FileTaskRequest.ActionRequests.Compare:
                            Result = "Compare";
                            break;
                        case FileTaskRequest.ActionRequests.Copy:
                            // Copy, Delete and Rename read the IsFolder flag to choose a folder
                            // wording; other actions ignore it.
                            if ((Flags & FileActionFlags.IsFolder) != 0)
                                Result = "Add Folder";
                            else
                                Result = "Copy";
                            break;
                        case FileTaskRequest.ActionRequests.Delete:
                            if ((Flags & FileActionFlags.IsFolder) != 0)
                                Result = "Delete Folder";
                            else
                                Result = "Delete";
                            break;
                        case FileTaskRequest.ActionRequests.Move:
                            Result = "Move";
                            break;
                        case FileTaskRequest.ActionRequests.Rename:
                            if ((Flags & FileActionFlags.IsFolder) != 0)
                                Result = "Rename Folder";
                            else
                                Result = "Rename";
                            break;
                        default:
                            // Any action without its own label shows its enum name.
                            Result = FileAction.ToString();
                            break;
                    }
                }

                return Result;
            }
        }

        [DataMember(Order = 2)]
        public string SubFolder { get; set; }

        [DataMember(Order = 3)]
        public string SourceRoot { get; set; }

        /// <summary>
        /// Part 2 of the source path.  Can be up to five dest roots.
        /// </summary>
        [DataMember(Order = 4)]
        public string[] DestRoots { get; set; }

        [DataMember(Order = 5)]
        public string FileName { get; set; }

        //These last 5 are the values that get updated in the client as the file copies.
        //This class is more or less designed around these last 5 being active properties being in some way synced to the client.

        private DateTime _StartTime;
        [DataMember(Order = 6)]
        public DateTime StartTime
        {
            get
            {
                return _StartTime;
            }
            set
            {
                // Kind is forced to Unspecified so the value goes through serialization unchanged
                // rather than being shifted as local or UTC time.
                _StartTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified);   //copied from MELRADEXClientSync
            }
        }

        [DataMember(Order = 7)]
        public long FileSize { get; set; }

        /// <summary>
        /// The number of bytes actually copyied to the destination.  GUI only cares about the first root.  But this is used in the statuses.  
        /// Jobserver is watching that the post-zero is not zero... so there's some retry logic there.  (Eg. use for info messages.)
        /// </summary>
        [DataMember(Order = 8)]
        public long BytesCopied { get; set; }

        /// <summary>
        /// The number of bytes maintained by the INFO file.
        /// </summary>
        [DataMember(Order = 9)]
        public long BytesTransmitted { get; set; }

        /// <summary>
        /// Some extra unrelated flags.
        /// </summary>
        [Flags]
        public enum FileActionFlags
        {
            None = 0,
            AllDestsReplaces = 1,          //The status should be replace for all destinations
            AllDestsAdds = 2,              //The status should be add for all destinations
            SQLBackupDb = 4,               //The status should be an SQL DB backup
            SQLBackupCopy = 8,             //The status should be an SQL Backup copy.
            SQLRestore = 16,               //The status should be an SQL DataBase restore.
            SQLVerifyBackup = 32,          //The status should be an SQL DataBase verify.
            DeltaStatus = 64,
            IncompleteCopyProgress = 128,  //This was stoped during the copy before it was complete.
            IsFolder = 256,                 //Eg. used banners for screen display
            VSSOpenInProgress = 512,       //Used banners for screen display
            VssPathIsInUse = VSSOpenInProgress,
            SqlRestoreDifferential = 1024, //The status should be an SQL differential backup restore.
            SqlRestoreTransactionLog = 2048, //The status should be an SQL transaction log restore.
        }

        /// <summary>
        /// The Flags bits under the names the desktop tests.
        /// </summary>
        [Flags]
        public enum FileActionStatusFlags
        {
            None = 0,
            SqlRestoreDatabase = FileActionFlags.SQLRestore,
            SqlRestoreDifferential = FileActionFlags.SqlRestoreDifferential,
            SqlRestoreTransactionLog = FileActionFlags.SqlRestoreTransactionLog,
            SqlVerifyBackup = FileActionFlags.SQLVerifyBackup
        }

        [DataMember(Order = 10)]
        public FileActionFlags Flags { get; set; }

        [DataMember(Order = 11)]
        public Guid RequestId { get; set; }

        public FileActionStatus()
        {
            // Both times start at MELRADEXBase.DBDateZero rather than DateTime.MinValue; the
            // setters pass them through SpecifyKind as well.
            StartTime = MELRADEXBase.DBDateZero;
            LastActionActivityCheck = MELRADEXBase.DBDateZero;
        }

        private int _ClassSize;
        /// <summary>
        /// A rough byte estimate worked out once on first read and then cached. Changing SubFolder,
        /// SourceRoot, FileName or DestRoots afterwards does not update it. The total is never 0
        /// after the first read because of the fixed 8 + 96 bytes.
        /// </summary>
        public int ClassSize
        {
            get
            {
                System.Text.UTF8Encoding bz = new System.Text.UTF8Encoding();
                if (_ClassSize == 0)
                {
                    _ClassSize += 8; //ref
                                     //base class + new stuff:
                    _ClassSize += 16 + 40 + 24 + 16; //always counts, basecalass (on client)
                    // Concatenating the strings treats nulls as empty. For example, SubFolder
                    // "ab", SourceRoot "c" and FileName "d.txt" give 6 + 8 = 14 bytes.
                    _ClassSize += 6 + bz.GetByteCount(SubFolder + SourceRoot + FileName);  //UTF
                    if (DestRoots != null)
                    {
                        // 8 bytes per array reference plus 2 bytes and the UTF-8 length of each
                        // root, with null entries counted as empty. Two roots "x" and "yz" add 16
                        // + 3 + 4 = 23.
                        _ClassSize += 8 * DestRoots.Length; //ref
                        for (int d = 0; d <= DestRoots.GetUpperBound(0); d++)
                            _ClassSize += 2 + bz.GetByteCount(DestRoots[d] ?? ""); //UTF
                    }
                }
                return _ClassSize;
            }
        }

        //Internally used during the File Copy.
        private DateTime _LastActionActivityCheck;
        [DataMember(Order = 12)]     //now the server can see when the last heartbeat was. (copied from MELRADEXClientSync)
        public DateTime LastActionActivityCheck
        {
            get
            {
                return _LastActionActivityCheck;
            }
            set
            {
                _LastActionActivityCheck = DateTime.SpecifyKind(value, DateTimeKind.Unspecified);
            }
        }

        /// <summary>
        /// Used to monitor long transfers of big files.  Dig further if this gets up over 10-15/sec for a long time on one file.
        /// </summary>
        public float RetransmitsPerSec { get; set; }


        public FileActionStatus Clone()
        {
            // A shallow copy, so DestRoots is the same array in both instances.
            return (FileActionStatus)this.MemberwiseClone();
        }

        public override string ToString()
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder(1024);

            sb.Append("FileActionStatus ");
            sb.AppendFormat("FileAction={0}, SourceRoot={1}, SubFolder={2}, FileName={3}", FileAction.ToString(), SourceRoot, SubFolder, FileName);
            sb.AppendFormat(", RequestId={0}", RequestId.ToString());
            sb.AppendFormat(", ClassSize={0:n0}", ClassSize);
            // The serialized size is only computed when tracing is switched on, because it means
            // serializing the whole object.
            if (SharedHelper.TraceSerializedSizes == true)
                sb.AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize(this));

            sb.Append(Environment.NewLine);
            sb.Append("    ");
            sb.AppendFormat("StartTime={0:yyyy-MM-dd HH:mm:ss}, FileSize={1:n0}, BytesCopied={2:n0}, BytesTransmitted={3:n0}, Flags={4}", StartTime, FileSize, BytesCopied, BytesTransmitted, Flags.ToString());

            sb.Append(System.Environment.NewLine);
            sb.Append("    ");
            sb.AppendFormat("LastActionActivityCheck={0}", _LastActionActivityCheck);
            sb.AppendFormat(", RetransmitsPerSec={0:n1}", RetransmitsPerSec);
            if (DestRoots != null)
                foreach (string tDestroot in DestRoots)
                {
                    sb.Append(System.Environment.NewLine);
                    sb.Append("    ");
                    sb.Append("DestRoot=");
                    sb.Append(tDestroot);
                }

            return sb.ToString();
        }
    }
}
