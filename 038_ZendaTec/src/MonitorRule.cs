/*
 * Describes one monitoring rule as a data contract: flag bits, include and exclude attribute
 * masks, and lists of file masks and subfolder masks, each of which can mark an exclusion.
 * Read-only properties test single flag bits, and the IO attribute properties view the WinAPIs
 * masks as System.IO.FileAttributes. Clone copies both lists element by element. ToString prints
 * the lists with a minus sign before exclusions, and ClassSize sums a byte estimate over them.
 */
using System;
using System.Runtime.Serialization;
using System.Text;

using ElvaVo;
using LandaRia;
namespace ZendaTec
{
    [DataContract]
    public class MonitorRule
    {
        [DataMember(Order = 1)]
        public int RuleNumber { get; set; }
        [DataMember(Order = 2)]
        public MonitorRule_Flags Flags { get; set; }
        /// <summary>
        /// Each of these three properties tests one bit of Flags; ProcessOpenFiles has no such
        /// property.
        /// </summary>
        public bool ProcessSubfolders
        {
            get { return (this.Flags & MonitorRule_Flags.ProcessSubfolders) != 0; }
        }
        public bool ReturnPermissionChanges
        {
            get { return (this.Flags & MonitorRule_Flags.ReturnPermissionChanges) != 0; }
        }
        public bool Skip
        {
            get { return (this.Flags & MonitorRule_Flags.Skip) != 0; }
        }
        [DataMember(Order = 3)]
        public WinAPIs.FileAttributes IncludeAttr { get; set; }
        /// <summary>
        /// This is not serialized. It is a numeric cast to and from IncludeAttr, so both views
        /// share one stored value; ExcludeIOAttr works the same way.
        /// </summary>
        public System.IO.FileAttributes IncludeIOAttr
        {
            get { return (System.IO.FileAttributes)this.IncludeAttr; }
            set { this.IncludeAttr = (WinAPIs.FileAttributes)value; }
        }
        [DataMember(Order = 4)]
        public WinAPIs.FileAttributes ExcludeAttr { get; set; }
        public System.IO.FileAttributes ExcludeIOAttr
        {
            get { return (System.IO.FileAttributes)this.ExcludeAttr; }
            set { this.ExcludeAttr = (WinAPIs.FileAttributes)value; }
        }
        [DataMember(Order = 5)]
        public TFileMask[] FileMasks { get; set; }
        [DataMember(Order = 6)]
        public TSubfolder[] Subfolders { get; set; }
        [DataContract]
        public class TFileMask
        {
            [DataMember(Order = 1)]
            public string Mask { get; set; }
            [DataMember(Order = 2)]
            public bool Exclude { get; set; }
            public MonitorRule.TFileMask Clone()
            {
                return (MonitorRule.TFileMask)this.MemberwiseClone();
            }
        }
        [DataContract]
        public class TSubfolder
        {
            [DataMember(Order = 1)]
            public string SubfolderMask { get; set; }
            [DataMember(Order = 2)]
            public bool Exclude { get; set; }
            public MonitorRule.TSubfolder Clone()
            {
                return (MonitorRule.TSubfolder)this.MemberwiseClone();
            }
        }
        [Flags]
        public enum MonitorRule_Flags
        {
            None = 0,
            ProcessSubfolders = 0x01,
            ReturnPermissionChanges = 0x02,
            ProcessOpenFiles = 0x04,
            Skip = 0x08
        }
        /// <summary>
        /// This needs Subfolders and FileMasks to be non-null, since both are enumerated directly.
        /// Entries are joined with " | ", and excluded ones get a leading "-": subfolder Logs
        /// (included) and Temp (excluded) print as "Logs | -Temp".
        /// </summary>
        public override string ToString()
        {
            string sReturn = null;
            StringBuilder SB = null;
            sReturn = string.Format("MonitorRule RuleNumber={0}, Flags={1}", RuleNumber,
                this.Flags.ToString()) + Environment.NewLine +
                string.Format("    IncludeIOAttr={0}, ExcludeIOAttr={1}", this.IncludeIOAttr.ToString(), this.ExcludeIOAttr.ToString());
            SB = new StringBuilder(1024);
            foreach (TSubfolder TS in this.Subfolders)
            {
                if (SB.Length > 0)
                    SB.Append(" | ");
                if (TS.Exclude == true)
                    SB.Append("-");
                SB.Append(TS.SubfolderMask);
            }
            sReturn += (Environment.NewLine + "    Subfolders=" + SB.ToString());
            // Emptying the builder lets the file masks start a fresh list; otherwise the separator
            // check would still see the subfolder text.
            SB.Clear();
            foreach (TFileMask TF in this.FileMasks)
            {
                if (SB.Length > 0)
                    SB.Append(" | ");
                if (TF.Exclude == true)
                    SB.Append("-");
                SB.Append(TF.Mask);
            }
            sReturn += (Environment.NewLine + "    FileMasks=" + SB.ToString());
            return sReturn;

        }
        /// <summary>
        /// After the shallow copy, each non-null array is replaced by a new array of cloned
        /// elements, so editing entries on the copy leaves the original's alone. A null array stays
        /// null.
        /// </summary>
        public MonitorRule Clone()
        {
            MonitorRule LocalClone = (MonitorRule)this.MemberwiseClone();
            if (this.FileMasks != null)
            {
                LocalClone.FileMasks = new TFileMask[this.FileMasks.GetUpperBound(0) + 1];
                for (int i = 0; i <= this.FileMasks.GetUpperBound(0); i++)
                    LocalClone.FileMasks[i] = this.FileMasks[i].Clone();
            }
            if (this.Subfolders != null)
            {
                LocalClone.Subfolders = new TSubfolder[this.Subfolders.GetUpperBound(0) + 1];
                for (int i = 0; i <= this.Subfolders.GetUpperBound(0); i++)
                    LocalClone.Subfolders[i] = this.Subfolders[i].Clone();
            }
            return LocalClone;
        }
        public int ClassSize
        {
            get
            {
                // This estimate is recomputed on each read: 40, plus 8 and the UTF-8 length of
                // each mask. For example, file masks "*.txt" and "*.log" and subfolder "Data" give
                // 40 + 13 + 13 + 12 = 78.
                int lngSize = 40;
                UTF8Encoding UTF8ENcoding = new UTF8Encoding();
                if (this.FileMasks != null)
                    foreach (TFileMask TF in this.FileMasks)
                        lngSize += 8 + UTF8ENcoding.GetByteCount(TF.Mask);
                if (this.Subfolders != null)
                    foreach (TSubfolder TS in this.Subfolders)
                        lngSize += 8 + UTF8ENcoding.GetByteCount(TS.SubfolderMask);
                return lngSize;
            }
        }
    }
}
