/*
 * Holds one directory entry from a file search: name, attributes, three FILETIME stamps, size,
 * security bytes, reparse path, archive dates and an FRN. Both Win32 constructors copy the
 * structure's fields, run FixBadDates, and then may shift the times to UTC; when both switches are
 * true, ConvertToUTC is applied and FixZone is not. The private m_ properties are what the data
 * contract serializes, and the public wrappers expose them as raw FILETIME values, DateTime values
 * or System.IO attributes. ClassSize estimates the entry's size, Clone deep-copies its arrays and
 * FRN, and ToString writes a multi-line trace.
 */
using System;
using System.Text;
using System.Runtime.Serialization;
using LandaRia;
using ElvaVo;

namespace ZendaTec
{
	[DataContract]
	public class MELRADEXFindDataMember
	{
		public MELRADEXFindDataMember()
		{
		}

		public MELRADEXFindDataMember(ElvaVo.WinAPIs.WIN32_FIND_DATA WinFindData, Boolean ConvertToUTC = false, Boolean FixZone = false)
		{
			// The name goes straight to the backing property, so unlike the FileName setter it
			// keeps any trailing spaces.
			m_FileName = WinFindData.cFileName;
			m_FileAttributes = WinFindData.dwFileAttributes;
			m_CreationTime = WinFindData.ftCreationTime;
			m_LastAccessTime = WinFindData.ftLastAccessTime;
			m_LastWriteTime = WinFindData.ftLastWriteTime;
			FileSize = MELRADEXBase.MELRADEX_IntegersToLong(WinFindData.nFileSizeHigh, WinFindData.nFileSizeLow);
			// Dates are repaired before any zone shift, so the shift starts from stamps between
			// MinFileTime and MaxFileTime.
			FixBadDates();
			if (ConvertToUTC)
			{
				ConvertTimeToUTC();
			}
			else if (FixZone)
			{
				FixTimeZone();
			}
		}

		/// <summary>
		/// This structure has no file name, so FileName keeps the empty string from its
		/// initializer.
		/// </summary>
		public MELRADEXFindDataMember(ElvaVo.WinAPIs.WIN32_FILE_ATTRIBUTE_DATA WinFindData, Boolean ConvertToUTC = false, Boolean FixZone = false)
		{
			m_FileAttributes = (WinAPIs.FileAttributes)WinFindData.dwFileAttributes;
			m_CreationTime = WinFindData.ftCreationTime;
			m_LastAccessTime = WinFindData.ftLastAccessTime;
			m_LastWriteTime = WinFindData.ftLastWriteTime;
			FileSize = MELRADEXBase.MELRADEX_IntegersToLong(WinFindData.nFileSizeHigh, WinFindData.nFileSizeLow);
			FixBadDates();
			if (ConvertToUTC)
			{
				ConvertTimeToUTC();
			}
			else if (FixZone)
			{
				FixTimeZone();
			}
		}

		[DataMember(Order = 1)] private Int64 m_CreationTime { get; set; }
		[DataMember(Order = 2)] private Int64 m_LastAccessTime { get; set; }
		[DataMember(Order = 3)] private Int64 m_LastWriteTime { get; set; }
		[DataMember(Order = 4)] private WinAPIs.FileAttributes m_FileAttributes { get; set; }
		[DataMember(Order = 6)] private string m_FileName { get; set; } = string.Empty;
		[DataMember(Order = 7)] private byte[] m_Security { get; set; }
		[DataMember(Order = 8)] public long FileSize { get; set; }
		[DataMember(Order = 9)] public int SecurityError { get; set; }
		[DataMember(Order = 10)] public string ReparsePath { get; set; }
		[DataMember(Order = 11)] public byte[] ArchiveSecurity { get; set; }
		/// <summary>
		/// Archive dates start at DBDateZero, and the setters strip the kind to Unspecified, so
		/// neither value carries a UTC or local marker when serialized.
		/// </summary>
		private DateTime _ArchiveCreateDate = MELRADEXBase.DBDateZero;
		[DataMember(Order = 12)] public DateTime ArchiveCreateDate
		{
			get { return _ArchiveCreateDate; }
			set { _ArchiveCreateDate = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
		}
		private DateTime _ArchiveEventDate = MELRADEXBase.DBDateZero;
		[DataMember(Order = 13)] public DateTime ArchiveEventDate
		{
			get { return _ArchiveEventDate; }
			set { _ArchiveEventDate = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
		}
		[DataMember(Order = 14)] public FRN FRN { get; set; }

		/// <summary>
		/// FileId has no DataMember attribute, so the data contract does not carry it; only FRN is
		/// serialized.
		/// </summary>
		public Int64 FileId { get; set; }

		public Int64 ftCreationTime
		{
			get { return m_CreationTime; }
			set { m_CreationTime = value; }
		}

		public Int64 ftLastAccessTime
		{
			get { return m_LastAccessTime; }
			set { m_LastAccessTime = value; }
		}

		public Int64 ftLastWriteTime
		{
			get { return m_LastWriteTime; }
			set { m_LastWriteTime = value; }
		}

		public WinAPIs.FileAttributes dwFileAttributes
		{
			get { return m_FileAttributes; }
			set { m_FileAttributes = value; }
		}

		/// <summary>
		/// A plain cast between the two enums, so the bit values pass through unchanged in both
		/// directions.
		/// </summary>
		public System.IO.FileAttributes FileIOAttributes
		{
			get { return (System.IO.FileAttributes)m_FileAttributes; }
			set { m_FileAttributes = (WinAPIs.FileAttributes)value; }
		}

		public string FileName
		{
			get { return m_FileName; }
			// Null becomes empty and trailing spaces are removed, so "a.txt  " is stored as
			// "a.txt".
			set { m_FileName = (value ?? string.Empty).TrimEnd(' '); }
		}

		public DateTime Modified
		{
			get
			{
				DateTime TempDate = new DateTime();
				// A zero stamp is reported as DBDateZero instead of 1601-01-01; any other value
				// becomes a DateTime of Utc kind.
				if (m_LastWriteTime == 0) return MELRADEXBase.DBDateZero;

				TempDate = System.DateTime.FromFileTimeUtc(m_LastWriteTime);
				return TempDate;
			}
		}

		public DateTime Created
		{
			get
			{
				if (m_CreationTime == 0)
				{
					return MELRADEXBase.DBDateZero;
				}
				else
				{
					return System.DateTime.FromFileTimeUtc(m_CreationTime);
				}
			}
		}

		public DateTime Accessed
		{
			get
			{
				DateTime TempDate = new DateTime();
				if (m_LastAccessTime == 0) return MELRADEXBase.DBDateZero;

				TempDate = System.DateTime.FromFileTimeUtc(m_LastAccessTime);
				return TempDate;
			}
		}

		public byte[] Security
		{
			get { return m_Security; }
			set { m_Security = value; }
		}

		/// <summary>
		/// Brings all three stamps between MinFileTime and MaxFileTime. A write time below the
		/// minimum first takes the creation time, then is clamped to MinFileTime if that is also
		/// out of range, and a write time above the maximum goes straight to MinFileTime. Creation
		/// and access times are clamped on their own. For example, write 0 with a valid creation
		/// time leaves write equal to creation.
		/// </summary>
		private void FixBadDates()
		{
			// check write time
			if (m_LastWriteTime < MELRADEXBase.MinFileTime)
			{
				// if write is out of range, set to create
				// commonly  happens when searching system folders
				m_LastWriteTime = m_CreationTime;
			}

			// recheck write vs create
			if ((m_LastWriteTime < MELRADEXBase.MinFileTime) || (m_LastWriteTime > MELRADEXBase.MaxFileTime))
			{
				// if still out of range, set all to minimum
				m_LastWriteTime = MELRADEXBase.MinFileTime;
			}

			//create
			if ((m_CreationTime < MELRADEXBase.MinFileTime) || (m_CreationTime > MELRADEXBase.MaxFileTime))
			{
				// if out of range, set to minimum
				m_CreationTime = MELRADEXBase.MinFileTime;
			}

			//access
			if ((m_LastAccessTime < MELRADEXBase.MinFileTime) || (m_LastAccessTime > MELRADEXBase.MaxFileTime))
			{
				//if out of range, set to minimum
				m_LastAccessTime = MELRADEXBase.MinFileTime;

			}
		}

		/// <summary>
		/// Reads each stored stamp as local wall-clock time and converts it to UTC, using the local
		/// zone's rules for that date. At UTC+2, a stamp reading 12:00 becomes 10:00, which
		/// subtracts 72,000,000,000 ticks.
		/// </summary>
		private void ConvertTimeToUTC()
		{
			DateTime LocalTime = System.DateTime.SpecifyKind(System.DateTime.FromFileTimeUtc(m_LastWriteTime), DateTimeKind.Local);
			LocalTime = LocalTime.ToUniversalTime();
			m_LastWriteTime = LocalTime.ToFileTimeUtc();

			LocalTime = System.DateTime.SpecifyKind(System.DateTime.FromFileTimeUtc(m_CreationTime), DateTimeKind.Local);
			LocalTime = LocalTime.ToUniversalTime();
			m_CreationTime = LocalTime.ToFileTimeUtc();

			LocalTime = System.DateTime.SpecifyKind(System.DateTime.FromFileTimeUtc(m_LastAccessTime), DateTimeKind.Local);
			LocalTime = LocalTime.ToUniversalTime();
			m_LastAccessTime = LocalTime.ToFileTimeUtc();
		}

		private void FixTimeZone()
		{
			// A single current offset is applied to every date; its ticks are FILETIME's 100 ns units.
			long OffsetTicks = System.TimeZone.CurrentTimeZone.GetUtcOffset(System.DateTime.Now).Ticks;
			// Unlike ConvertTimeToUTC, a date in another daylight-saving period gets the same
			// shift: with a current offset of +1 h, each stamp drops by 36,000,000,000 ticks.
			m_LastWriteTime -= OffsetTicks;
			m_CreationTime -= OffsetTicks;
			m_LastAccessTime -= OffsetTicks;
		}

		public int ClassSize
		{
			get
			{
				int ClassSize = 0;
				UTF8Encoding enc = new UTF8Encoding();

				ClassSize = 548; //each string, etc can vary in length, hard code the rest
				ClassSize += 24;
				ClassSize += 16;
				// Null strings join as empty, so FileName "a.txt" with no reparse path and no
				// security bytes gives 548 + 24 + 16 + 4 + 5 = 597.
				ClassSize += 4 + enc.GetByteCount(this.FileName + this.ReparsePath);
				ClassSize += (m_Security == null) ? 0 : m_Security.Length;
				ClassSize += (ArchiveSecurity == null) ? 0 : ArchiveSecurity.Length;
				return ClassSize;
			}
		}

		public MELRADEXFindDataMember Clone()
		{
			MELRADEXFindDataMember TempStruct = null;
			TempStruct = (MELRADEXFindDataMember)this.MemberwiseClone();
			// FRN is rebuilt from its two parts, so the clone holds its own FRN object.
			TempStruct.FRN = new FRN() { FRN1 = this.FRN.FRN1, FRN2 = this.FRN.FRN2 };
			TempStruct.Security = null;
			// An empty security array becomes null in the clone; only a non-empty array is copied
			// byte for byte into a new one.
			if ((this.Security != null) && (this.Security.Length > 0))
			{
				TempStruct.Security = new byte[this.Security.Length];
				System.Array.Copy(this.Security, 0, TempStruct.Security, 0, this.Security.Length);
			}
			TempStruct.ArchiveSecurity = null;
			if ((this.ArchiveSecurity != null) && (this.ArchiveSecurity.Length > 0))
			{
				TempStruct.ArchiveSecurity = new byte[this.ArchiveSecurity.Length];
				System.Array.Copy(this.ArchiveSecurity, 0, TempStruct.ArchiveSecurity, 0, this.ArchiveSecurity.Length);
			}
			return TempStruct;
		}

		public override string ToString()
		{
			System.Text.StringBuilder SB = new System.Text.StringBuilder();
			SB.Append("MELRADEXFindDataMember ");
			// Created is stored as a UTC FILETIME and is shown here converted to local time.
			SB.AppendFormat("Created.ToLocal={0:yyyy-MM-dd HH:mm:ss.FFF}", this.Created.ToLocalTime());
			// FileId, the serialized size and the FRN are appended only when they say something: a
			// nonzero id, the trace switch turned on, or either FRN part nonzero.
			if (this.FileId != 0)
			{
				SB.AppendFormat(", FileId={0:n0}", this.FileId);
			}
			SB.AppendFormat(", Accessed.ToLocal={0:yyyy-MM-dd HH:mm:ss}", this.Accessed.ToLocalTime());
			SB.AppendFormat(", ClassSize={0:n0}", this.ClassSize);
			if (SharedHelper.TraceSerializedSizes)
			{
				SB.AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize<MELRADEXFindDataMember>(this));
			}
			SB.Append(Environment.NewLine);
			SB.Append("    ");
			SB.AppendFormat("Modified.ToLocal={0:yyyy-MM-dd HH:mm:ss.FFF}", this.Modified.ToLocalTime());
			SB.Append(Environment.NewLine);
			SB.Append("    ");
			SB.AppendFormat("FileSize={0:n0}", this.FileSize);
			SB.AppendFormat(", FileIOAttributes={0}", this.FileIOAttributes.ToString());
			SB.Append(Environment.NewLine);
			SB.Append("    ");
			SB.AppendFormat("FileName=\"{0}\"", m_FileName);
			SB.AppendFormat(", ReparsePath={0}", ReparsePath);
			SB.AppendFormat(", SecurityError={0}", SecurityError);
			if (this.m_Security != null)
			{
				SB.AppendFormat(", Security.Length={0:n0}", this.m_Security.Length);
			}
			else
			{
				SB.Append(", Security=(none)");
			}
			SB.Append(Environment.NewLine);
			SB.Append("    ");
			if (ArchiveSecurity != null)
			{
				SB.AppendFormat("ArchiveSecurity.Length={0:n0}", ArchiveSecurity.Length);
			}
			else
			{
				SB.Append("ArchiveSecurity=(none)");
			}
			SB.AppendFormat(", ArchiveCreateDate={0:yyyy-MM-dd HH:mm:ss}", ArchiveCreateDate);
			SB.AppendFormat(", ArchiveEventDate={0:yyyy-MM-dd HH:mm:ss}", ArchiveEventDate);
			if ((this.FRN.FRN1 != 0) ||
				(this.FRN.FRN2 != 0))
			{
				SB.AppendFormat(", {0}", this.FRN);
			}

			return SB.ToString();
		}
	}
}
