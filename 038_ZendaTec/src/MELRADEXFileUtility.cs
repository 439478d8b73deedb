/*
 * Carries one file-utility request or its reply as a data contract: the operation, a seek offset
 * with its SeekOrigin, three file times, two stream byte counts, a hash and a set of bit flags.
 * ToString renders every field for tracing, and Clone returns a copy whose hash bytes are held in
 * their own array.
 */
using System;
using System.Runtime.Serialization;
using System.IO;
using LandaRia;

namespace ZendaTec
{
	[DataContract]
	public class MELRADEXFileUtility
	{
		[DataMember(Order = 1)] public MELRADEXBase.EventCategory EventCategory { get; set; }
		[DataMember(Order = 2)] public int ErrorCode { get; set; }
		[DataMember(Order = 3)] public MELRADEX_File_Utility_Req Request { get; set; }
		[DataMember(Order = 4)] public long FileOffset { get; set; }
		[DataMember(Order = 6)] public long CreationTime { get; set; }
		[DataMember(Order = 7)] public long LastAccessTime { get; set; }
		[DataMember(Order = 8)] public long LastWriteTIme { get; set; }
		/// <summary>
		/// DataMember Order, not declaration position, fixes the wire order, so MoveMethod is
		/// written between FileOffset and CreationTime.
		/// </summary>
		[DataMember(Order = 5)] public SeekOrigin MoveMethod { get; set; }
		[DataMember(Order = 9)] public long cbDataStream { get; set; }
		[DataMember(Order = 10)] public long cbAllStreams { get; set; }
		[DataMember(Order = 11)] public byte[] HashValue { get; set; }
		[DataMember(Order = 12)] public MELRADEX_File_Utility_Flags Flags { get; set; }
		[DataMember(Order = 13)] public int Version { get; set; }

		public enum MELRADEX_File_Utility_Req
		{
			ioReqNone = 0,
			ioReqPosition = 1,
			ioReqClose = 2,

			ioReqSetDates = 3,
			ioReqGetStatstics = 4,
			ioReqReComputeCRC = 6
		}

		/// <summary>
		/// Each value is its own bit, so several can be set at once; the two narrower enums below
		/// take their values from these members, which keeps their bits identical.
		/// </summary>
		[System.Flags] public enum MELRADEX_File_Utility_Flags
		{
			ioNone = 0,
			ioCreationTime = 1,
			ioLastAccessTime = 2,
			ioLastWriteTime = 4,
			ioDeleteFile = 8,
			ioDontReposition = 16,
			ioCloseSuccess = 64,
			ioIsArchiveFile = 256,
			KEEP_FILE_OPEN = 0x200,				// Close request: the file stays open
			SPECIAL_FILE_NAME_EXTRACT = 0x400,
			ExportFromNetAchieve = 0x800,
			ImportToNetAchieve = 0x1000
		}

		/// <summary>
		/// The Flags bits under the names the agent tests.
		/// </summary>
		[System.Flags] public enum MELRADEXFileIOFlags
		{
			None = 0,
			KEEP_FILE_OPEN = MELRADEX_File_Utility_Flags.KEEP_FILE_OPEN,
			SPECIAL_FILE_NAME_EXTRACT = MELRADEX_File_Utility_Flags.SPECIAL_FILE_NAME_EXTRACT
		}

		[System.Flags] public enum UtilityFlags
		{
			None = 0,
			/// <summary>
			/// PreserveDates covers all three date bits together: 1 | 2 | 4 = 7.
			/// </summary>
			PreserveDates = MELRADEX_File_Utility_Flags.ioCreationTime | MELRADEX_File_Utility_Flags.ioLastAccessTime | MELRADEX_File_Utility_Flags.ioLastWriteTime,
			ExportFromNetAchieve = MELRADEX_File_Utility_Flags.ExportFromNetAchieve,
			ImportToNetAchieve = MELRADEX_File_Utility_Flags.ImportToNetAchieve
		}

		public override string ToString()
		{
			string HashString = "";
			// A null hash leaves HashString empty; only a non-null array is passed to the hex
			// helper.
			if (this.HashValue != null) HashString = MELRADEXBase.DisplayHexFromBytes(this.HashValue);

			// Times are printed as raw long values, while the offset and byte counts use n0, so
			// 1234567 prints with group separators, such as 1,234,567 under an English culture.
			return string.Format("MELRADEXFileUtility: StructVersion={0}, MELRADEXBase.EventCategory={1}" + Environment.NewLine + "    ErrorCode={2}, Request={3}, FileOffset={4:n0}, MoveMethod={5}" + Environment.NewLine + "    CreationTime={6}, LastAccessTime={7}, LastWriteTime={8}" + Environment.NewLine + "    cbDataStream={9:n0}, cbAllStreams={10:n0}, HashValue={11}" + Environment.NewLine + "    Flags={12}", 
				this.Version, 
				this.EventCategory, 
				this.ErrorCode, 
				this.Request.ToString(), 
				this.FileOffset, 
				this.MoveMethod.ToString(),
				this.CreationTime, 
				this.LastAccessTime,
				this.LastWriteTIme,
				this.cbDataStream,
				this.cbAllStreams,
				HashString,
				this.Flags.ToString()
			);
		}

		public MELRADEXFileUtility Clone()
		{
			MELRADEXFileUtility TempStruct = null;
			TempStruct = (MELRADEXFileUtility) this.MemberwiseClone();
			// MemberwiseClone leaves both objects sharing one hash array; copying it into a new
			// array lets either copy's bytes change without touching the other. A null hash stays
			// null.
			if (this.HashValue != null)
			{
				TempStruct.HashValue = new byte[this.HashValue.Length];
				Array.Copy(this.HashValue, TempStruct.HashValue, this.HashValue.Length);
			}
			return TempStruct;
		}
	}
}
