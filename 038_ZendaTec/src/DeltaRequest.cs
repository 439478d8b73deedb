using LandaRia;
using System;
using System.Runtime.Serialization;

namespace ZendaTec
{
    /// <summary>
    /// This is the request passed from the MELRADEXFileTaskWorker to the MELRADEXFileUtility.
    /// Its sole purpose is to serialize the delta needs.
    /// </summary>
    [DataContract]
    public class DeltaRequest
    {
        public enum RequestTypes
        {
            NotSet = 0,
            SignatureRequest = 1,
            FileDataRequest = 2,
            StatusUpdate = 3,
        }

        [DataMember(Order = 1)]
        public RequestTypes RequestType { get; set; }

        [Flags]
        public enum DeltaRequestFlags
        {
            notset = 0,
            ForceEOFFlag = 1,                                 //Eg. delete   (MELRADEXFileIOWCF.FileBuffer.sectDescFlags)
            ReadFromSource = 2,
            ReadFromSeed = 4,
            ReadingHeaderOnly = 8,
            SQLVerifyStatus = 16,
            SQLRestoreStatus = 32,
        }

        [DataMember(Order = 2)]
        public DeltaRequestFlags Flags { get; set; }

        [DataMember(Order = 3)]
        public int SignatureLevel { get; set; }
        [DataMember(Order = 4)]
        public int NeedsCount { get; set; }
        [DataMember(Order = 5)]
        public byte[] Needs { get; set; }                       //byte array buffer for the different need blocks. Needs is brokenup because it can get too big for the WCF maximum contract transfer size.
        [DataMember(Order = 6)]
        public long BytesCopied { get; set; }
        [DataMember(Order = 7)]
        public long ActivityCounter { get; set; }
        [DataMember(Order = 8)]
        public Guid StartDeltaReqId { get; set; }   //aka UDPReqId


        /// <summary>
        /// This value is used in a lot of the Dictionaries
        /// </summary>
        [Serializable]
        public struct DeltaRequestKey : IComparable<DeltaRequestKey>
        {
            public int SignatureLevel { get; set; }
            public long ActivityCounter { get; set; }

            public int CompareTo(DeltaRequestKey other)
            {
                //This function is used in "SortedList" from the client to the server.
                //This sorts the delta requests from the client so that the higher signature level requests
                //are done first. This is a top down method to reduce the number of calls, especially on
                //large files (to 2MB).
                //It compares the signature level and then the counter, for syncing multiple delta requests.

                int Result = default;
                // Signature level is compared first, so in a sorted collection lower levels order
                // before higher ones; ActivityCounter only breaks ties within one level. Two keys
                // equal in both fields compare as 0, and a SortedList rejects such a duplicate
                // key.
                Result = SignatureLevel.CompareTo(other.SignatureLevel);
                if (Result == 0)
                    Result = ActivityCounter.CompareTo(other.ActivityCounter);
                return Result;
            }
        }

        /// <summary>
        /// Builds a fresh key from the current SignatureLevel and ActivityCounter on every read, so
        /// changing either property after the request is stored under a key makes the stored key
        /// stale.
        /// </summary>
        public DeltaRequestKey DeltaRequestKeyValue
        {
            get
            {
                return new DeltaRequestKey { SignatureLevel = SignatureLevel, ActivityCounter = ActivityCounter };
            }
        }

        public DeltaRequest Clone()
        {
            DeltaRequest ret = null;
            // MemberwiseClone copies value fields and the Guid outright, but Needs would still be
            // the same array shared with the original.
            ret = (DeltaRequest)MemberwiseClone();                     //a shallow copy.  this deep copies all non-referenced types.

            //manually add referenced items to the duplicated object:
            if (Needs != null && Needs.Length > 0)
            {
                // Needs gets its own buffer of the same length so the copy can be changed or
                // returned independently; a null or empty Needs stays as the shared reference.
                ret.Needs = BufferManager.GetBuffer(Needs.Length, false);
                System.Array.Copy(Needs, 0, ret.Needs, 0, Needs.Length);
            }

            return ret;
        }

        public override string ToString()
        {
            System.Text.StringBuilder result = new System.Text.StringBuilder(512);

            result.AppendFormat("DeltaRequest RequestType={0}", RequestType.ToString());
            result.AppendFormat(", SignatureLevel={0:n0}", SignatureLevel);
            result.AppendFormat(", NeedsCount={0:n0}", NeedsCount);
            result.AppendFormat(", BytesCopied={0:n0}", BytesCopied);
            result.Append(Environment.NewLine);
            result.Append("    ");
            result.AppendFormat("ActivityCounter={0:n0}", ActivityCounter);
            result.AppendFormat(", StartDeltaReqId={0}", StartDeltaReqId);
            result.AppendFormat(", Flags={0}", Flags);

            // Needs.Length is logged only when NeedsCount is positive, so a populated Needs with a
            // zero count does not show up in the summary.
            if (NeedsCount > 0)
                if (Needs != null)
                    result.AppendFormat(", Needs.Length={0:n0}", Needs.Length);

            return result.ToString();
        }
    }

}
