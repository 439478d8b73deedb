/*
 * Describes one directory-search request and its reply: the request kind, the path to search with
 * its connection details, how many entries to return, flags, and the entries found in
 * FindDataMembers. The constructor sets FindDataMembers to an empty array, so a new object starts
 * with no null there, which matters because the contract marks that member required.
 * ClassSizeWithoutDataMembers estimates the object's size without the entries, Clone deep-copies
 * the nested objects, and ToString builds a multi-line trace that hides the password and shortens
 * the user name.
 */
using System;
using System.Text;
using System.Runtime.Serialization;
using System.Collections.Generic;
using ElvaVo;
using LandaRia;
using VelvaTec;
using WinAPIs = ElvaVo.WinAPIs;
using MFTEnums = ElvaVo.MFTEnums;

namespace ZendaTec
{
	[DataContract]
	public class MELRADEXFindData
	{
		public MELRADEXFindData()
		{
			FindDataMembers = new MELRADEXFindDataMember[] { }; 
		}
		[DataMember(Order = 1)] public MELRADEXFindData_Requests RequestType { get; set; } = 0;
		[DataMember(Order = 2)] public int ErrorCode { get; set; } = 0;
		[DataMember(Order = 3)] public int NetType { get; set; } = 0;
		[DataMember(Order = 4)] public MELRADEXPathInfo SearchPath { get; set; } = null;
		[DataMember(Order = 5)] public bool IsArchivePath { get; set; }
		[DataMember(Order = 6)] public bool IsFTPPath { get; set; }
		[DataMember(Order = 7)] public WinAPIs.SECURITY_INFORMATION SecurityToReturn { get; set; }
		/// <summary>
		/// IsRequired makes deserialization fail when this element is absent from the input.
		/// </summary>
		[DataMember(Order = 8, IsRequired = true)] public MELRADEXFindDataMember[] FindDataMembers { get; set; }
		[DataMember(Order = 9)] public int FilesToReturn { get; set; } = 0;
		[DataMember(Order = 10)] public MELRADEXFindData_Flags Flags { get; set; }
		[DataMember(Order = 11)] public ElvaVo.MELRADEXEnums.TokenPrivileges RequiredPrivileges { get; set; }
		[DataMember(Order = 12)] public string ServerName { get; set; }
		[DataMember(Order = 13)] public string PathUserName { get; set; }
		[DataMember(Order = 14)] public string PathPassword { get; set; }
		[DataMember(Order = 15)] public MELRADEXFtpProperties FtpProperties { get; set; }
		[DataMember(Order = 16)] public int Version { get; set; }
		[DataMember(Order = 17)] public Guid FileIOGuid { get; set; }
		[DataMember(Order = 18)] public int StorageType { get; set; }
		[DataMember(Order = 19)] public string AmazonRegionName { get; set; }
		[DataMember(Order = 20)] public Int64 ParentFolderId { get; set; } = 0;
		[DataMember(Order = 21)] public string VolumePath { get; set; }
		[DataMember(Order = 22)] public List<MonitorRule> Rules { get; set; }
		[DataMember(Order = 23)] public Guid JobId { get; set; } = Guid.Empty;
		[DataMember(Order = 24)] public string JobDisplayId { get; set; }

		/// <summary>
		/// Size estimate that leaves out FindDataMembers: a hard-coded base of 1296, plus 6 and the
		/// UTF-8 byte count of five strings joined, plus the ClassSize of the path, the FTP
		/// properties and each rule. Null strings join as empty, so ServerName "srv" with the other
		/// strings null and no path, FTP data or rules gives 1296 + 6 + 3 = 1305.
		/// </summary>
		public int ClassSizeWithoutDataMembers
		{
			get
			{
				int ClassSize = 0;
				UTF8Encoding enc = new UTF8Encoding();

				ClassSize = 1296;
				ClassSize += 6 + enc.GetByteCount(ServerName + PathUserName + PathPassword + VolumePath + JobDisplayId);
				if (SearchPath != null) { ClassSize += SearchPath.ClassSize; };
				if (FtpProperties != null) { ClassSize += FtpProperties.ClassSize; };
				if (Rules != null)
				{
					foreach (var rule in Rules)
					{
						ClassSize += rule.ClassSize;
					}
				}
				return ClassSize;
			}
		}


		public MELRADEXFindData Clone()
		{
			// MemberwiseClone copies value fields and shares the strings, which cannot change; the
			// array, path, FTP properties and rules are then replaced with copies so edits to the
			// clone do not reach the source.
			MELRADEXFindData TempStruct = (MELRADEXFindData)this.MemberwiseClone();

			//Deep Copy
			if (this.FindDataMembers != null)
			{
				// GetUpperBound(0) + 1 equals Length for this zero-based array; null slots stay
				// null in the copy instead of being cloned.
				TempStruct.FindDataMembers = new MELRADEXFindDataMember[this.FindDataMembers.GetUpperBound(0) + 1];
				for (int Ptr = 0; Ptr <= this.FindDataMembers.Length - 1; Ptr += 1)
				{
					if (this.FindDataMembers[Ptr] != null)
					{
						TempStruct.FindDataMembers[Ptr] = this.FindDataMembers[Ptr].Clone();
					}
				}
			}
			if (this.SearchPath != null)
			{
				TempStruct.SearchPath = this.SearchPath.Clone();
			}
			if (FtpProperties != null)
			{
				TempStruct.FtpProperties = FtpProperties.Clone();
			}
			if (Rules != null)
			{
				// A new list is built, so adding or removing rules on the clone leaves the
				// source's list unchanged.
				TempStruct.Rules = new List<MonitorRule>();
				foreach (var rule in Rules)
				{
					TempStruct.Rules.Add(rule.Clone());
				}
			}
			return TempStruct;
		}

		public override string ToString()
		{
			StringBuilder SBSB = new StringBuilder();

			// A null SearchPath prints as an empty path.
			SBSB.AppendFormat("MELRADEXFindData SearchPath={0}", SearchPath?.FullPath ?? "");
			SBSB.Append(Environment.NewLine);
			SBSB.AppendFormat("    RequestType={0}", RequestType.ToString());
			SBSB.AppendFormat(", Flags={0}", Flags.ToString());
			SBSB.AppendFormat(", ErrorCode={0}", ErrorCode);
			SBSB.AppendFormat(", NetType={0}", NetType.ToString());
			SBSB.AppendFormat(", FilesToReturn={0:n0}", FilesToReturn);
			SBSB.AppendFormat(", IsArchivePath={0}", IsArchivePath);
			SBSB.Append(Environment.NewLine);
			SBSB.AppendFormat("    SecurityToReturn={0}", SecurityToReturn.ToString());
			SBSB.AppendFormat(", JobId={0}", JobId);
			SBSB.AppendFormat(", JobDisplayId={0}", JobDisplayId);
			SBSB.Append(Environment.NewLine);
			SBSB.AppendFormat("    ServerName={0}", ServerName);
			SBSB.AppendFormat(", ParentFolderId={0:n0}", ParentFolderId);
			SBSB.AppendFormat(", RequiredPrivileges={0}", RequiredPrivileges.ToString());
			{
				SBSB.Append(", PathUserId=");
				// A user name longer than two characters shows only its first two followed by
				// "...", so "admin" prints as "ad..."; a shorter or null name shows nothing after
				// the equals sign.
				if ((PathUserName ?? string.Empty).Length > 2)
				{
					SBSB.AppendFormat("{0}...", PathUserName.Substring(0, 2));
				}
			}
			{
				SBSB.Append(", PathPassword=");
				// The password text is not written: one longer than two characters shows as "***",
				// and any other shows nothing.
				if ((PathPassword ?? string.Empty).Length > 2)
				{
					SBSB.Append("***");
				}
			}
			SBSB.AppendFormat(Environment.NewLine);
			SBSB.AppendFormat("    FileIOGuid={0}", FileIOGuid.ToString());
			// StorageType is stored as an int and cast here only so the enum name is printed.
			SBSB.AppendFormat(", StorageType={0}", (MFTEnums.StorageTypes)this.StorageType);
			SBSB.AppendFormat(", AmazonRegionName={0}", AmazonRegionName);
			SBSB.AppendFormat(", VolumePath={0}", VolumePath);

			// A null array prints the same length, 0, as an empty one.
			if (this.FindDataMembers != null)
			{
				SBSB.AppendFormat(", FindDataMembers.Length={0:n0}", this.FindDataMembers.Length);
			}
			else
			{
				SBSB.Append(", FindDataMembers.Length=0");
			}

			if (this.Rules != null)
			{
				SBSB.AppendFormat(Environment.NewLine);
				SBSB.AppendFormat("    Rules.Count={0:n0}", Rules.Count);
				foreach (var rule in Rules)
				{
					SBSB.AppendFormat(Environment.NewLine);
					SBSB.Append(rule.ToString());
				}
			}
			// Each entry goes on its own line after a blank line, with a placeholder text for a
			// null slot.
			if (this.FindDataMembers != null && this.FindDataMembers.Length > 0)
			{
				SBSB.Append(Environment.NewLine);
				foreach (MELRADEXFindDataMember Member in this.FindDataMembers)
				{
					SBSB.Append(Environment.NewLine);
					if (Member == null)
					{
						SBSB.Append("FindDataMember is Nothing");
					}
					else
					{
						SBSB.Append(Member.ToString());
					}
				}
			}

			if (this.FtpProperties != null)
			{
				SBSB.AppendFormat(Environment.NewLine);
				SBSB.Append(FtpProperties.ToString());
			}

			return SBSB.ToString();
		}

		public enum MELRADEXFindData_Requests
		{
			None = 0,
			FindFirst,
			FindNext,
			FindClose,
			FindData
		}

		[System.Flags] public enum MELRADEXFindData_Flags
		{
			None = 0,
			ConvertToUTC = 0x1,
			FixZone = 0x2,
			NoSymbolicLinkCheck = 0x4,
			ParentIdInPath = 0x8
		}
	}
}
