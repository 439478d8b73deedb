/*
 * Carries one job's transfer counters for a URI path: read and write counts, each with encoded and
 * data byte totals, formatted for logs by ToString.
 */
using System;
using System.Runtime.Serialization;
using ElvaVo;

namespace ZendaTec
{
    [Serializable]
    [DataContract]
    public class TransmissionStatistics
    {
        [DataMember(Order = 1)]
        public Guid JobId{ set; get; }          /* Job ID in SQL VarBinary(16) format. */

        [DataMember(Order = 2)]
        public String JobDisplayId { set; get; }

        [DataMember(Order = 3)]
        public String URIPath { set; get; }     /* Primary URI for File I/O or Log access .*/
 
        [DataMember(Order = 4)]
        public Int64 ReadCount { set; get; }    /* These are for service performance monitoring.*/

        [DataMember(Order = 5)]
        public Int64 ReadEncodedBytes { set; get; }

        [DataMember(Order = 6)]
        public Int64 ReadDataBytes { set; get; }

        [DataMember(Order = 7)]
        public Int64 WriteCount { set; get; }

        [DataMember(Order = 8)]
        public Int64 WriteEncodedBytes { set; get; }

        [DataMember(Order = 9)]
        public Int64 WriteDataBytes { set; get; }

        /// <summary>
        /// Not a DataMember, so data contract serialization leaves it out and a receiver gets null;
        /// ToString still prints it.
        /// </summary>
        public string JobJournalLogTaskId { get; set; }

        public override string ToString()
        {
            // The {n0} formats print the Int64 counters in the current culture with group
            // separators and no decimals, so 1234567 prints as 1,234,567 under en-US. Null strings
            // print as empty.
            return String.Format("TransmissionStatistics JobId={0}, JobDisplayId={1}, URIPath={2}"
                + Environment.NewLine
                + "    ReadCount={3:n0}, ReadEncodedBytes={4:n0}, ReadDataBytes={5:n0}"
                + Environment.NewLine
                + "    WriteCount={6:n0}, WriteEncodedBytes={7:n0}, WriteDataBytes={8:n0}, "
                + "JobJournalLogTaskId={9}",
                JobId.ToString(), JobDisplayId, URIPath,
                ReadCount, ReadEncodedBytes, ReadDataBytes, 
                WriteCount, WriteEncodedBytes, WriteDataBytes,
                JobJournalLogTaskId);
        }
    }
}
