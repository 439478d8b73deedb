/*
 * Holds the state of one file path for an action: its outcome, SQL restore settings, cloud and FTP
 * details, credentials and change-journal position. The properties marked DataMember are
 * serialized in a fixed Order. Members without DataMember stay with the local instance, and
 * MergeUnSerializedMembers copies them, together with RootIndex and FRN, from another instance
 * onto this one. Clone returns a copy that shares none of the nested result, open-parameter, FTP,
 * statistics or SQL relocation objects, and it drops FileHistoryRow. ToString(int, …) builds a
 * multi-line log entry that shows only short prefixes of the registration and user strings and
 * masks the password.
 */
using LandaRia;
using ElvaVo;
using System;
using System.Linq;
using System.Runtime.Serialization;
using System.Text;

namespace ZendaTec
{
	/// <summary>
	/// Order fixes where each member appears in the serialized form, so renumbering an existing
	/// member changes that form for both ends.
	/// </summary>
	[DataContract]
	public class ActionPath
	{
		/// <summary>
		/// Backing field for ComServerName; its setter also refreshes ComServerNameUpper.
		/// </summary>
		string _ComServerName;
		/// <summary>
		/// Backing field for USNDate, whose setter always stores DateTimeKind.Unspecified.
		/// </summary>
		DateTime _USNDate;

		[DataMember(Order = 1)]
		public int IdxPath
		{ get; set; }

		[DataMember(Order = 2)]
		public ActionResults ActionResult
		{ get; set; }

		[DataMember(Order = 3)]
		public int ArchiveVersion
		{ get; set; }

		[DataMember(Order = 4)]
		public int ArchiveVersionPrior
		{ get; set; }

		[DataMember(Order = 5)]
		public bool IsSourcePath
		{ get; set; }

		[DataMember(Order = 6)]
		public bool IsFTP
		{ get; set; }

		/// <summary>
		/// Not a DataMember, so it is lost in serialization; MergeUnSerializedMembers copies it
		/// back from another instance.
		/// </summary>
		public DestinationTypeFlags DestinationTypeFlag
		{ get; set; }

		/// <summary>
		/// Not serialized and not restored by MergeUnSerializedMembers; only ResultExData at Order
		/// 7 is serialized.
		/// </summary>
		public MELRADEXException ResultEx
		{ get; set; }

		[DataMember(Order = 7)]
		public MELRADEXExceptionData ResultExData
		{ get; set; }

		[DataMember(Order = 8)]
		public string ComServiceAccessName
		{ get; set; }

		[DataMember(Order = 9)]
		public string ServerName
		{ get; set; }

		[DataMember(Order = 10)]
		public string RootPath
		{ get; set; }

		[DataMember(Order = 11)]
		public string FileName
		{ get; set; }

		[DataMember(Order = 12)]
		public string ArchAttrFileName
		{ get; set; }

		[DataMember(Order = 13)]
		public string NewFileName
		{ get; set; }

		[DataMember(Order = 14)]
		public ActionPathFlags Flags
		{ get; set; }

		public FileHistoryFlags FileHistFlags
		{ get; set; }

		[DataMember(Order = 15)]
		public MELRADEXFileRequest.MELRADEX_File_Request_Flags OpenFlags
		{ get; set; }

		[DataMember(Order = 16)]
		public MELRADEXFileRequest2 SuperOpenParams
		{ get; set; }

		[DataMember(Order = 17)]
		public long BytesDeleted
		{ get; set; }

		[DataMember(Order = 18)]
		public TimeSpan AgentTimeDiff
		{ get; set; }

		[DataMember(Order = 19)]
		public MELRADEXFtpProperties FtpProperties
		{ get; set; }

		[DataMember(Order = 20)]
		public Guid FileIOGuid
		{ get; set; } = Guid.Empty;

		[DataMember(Order = 21)]
		public MELRADEXEnums.TokenPrivileges RequiredPrivileges
		{ get; set; }

		[DataMember(Order = 22)]
		public string AgentReg1
		{ get; set; }

		[DataMember(Order = 23)]
		public string AgentReg2
		{ get; set; }

		[DataMember(Order = 24)]
		public string PathUserId
		{ get; set; }

		/// <summary>
		/// ToString never prints this value; it writes *** when the value has more than two
		/// characters.
		/// </summary>
		[DataMember(Order = 25)]
		public string PathPassword
		{ get; set; }

		[DataMember(Order = 26)]
		public long FileRecoverySize
		{ get; set; }

		[DataMember(Order = 27)]
		public DateTime FileRecoveryLastWriteTime
		{ get; set; }

		[DataMember(Order = 28)]
		public CopyStats CopyStats
		{ get; set; }

		[DataMember(Order = 29)]
		public bool IsSQLDb
		{ get; set; }

		[DataMember(Order = 30)]
		public int SQLBackupFileType
		{ get; set; }

		[DataMember(Order = 31)]
		public int SQLAuthType
		{ get; set; }

		[DataMember(Order = 32)]
		public string SQLSeedFileName
		{ get; set; }

		[DataMember(Order = 33)]
		public SqlFileItem[] SQLRelocationFiles
		{ get; set; }

		/// <summary>
		/// The setter keeps ComServerNameUpper equal to the invariant upper-case of the value, or
		/// null when the value is null, so the two never drift apart when this property is
		/// assigned.
		/// </summary>
		[DataMember(Order = 34)]
		public string ComServerName
		{
			get => _ComServerName;
			set
			{
				_ComServerName = value;
				if (_ComServerName != null)
					ComServerNameUpper = _ComServerName.ToUpperInvariant();
				else
					ComServerNameUpper = null;
			}
		}

		[DataMember(Order = 35)]
		public long FileId
		{ get; set; }

		[DataMember(Order = 36)]
		public long InstanceId
		{ get; set; }

		[DataMember(Order = 37)]
		public long VolumeId
		{ get; set; }

		[DataMember(Order = 38)]
		public long ParentFolderId
		{ get; set; }

		[DataMember(Order = 39)]
		public int RootIndex
		{ get; set; }

		[DataMember(Order = 40)]
		public int AgentVersion
		{ get; set; }

		[DataMember(Order = 41)]
		public string BackupFolder
		{ get; set; }

		[DataMember(Order = 42)]
		public int StorageType
		{ get; set; }

		[DataMember(Order = 43)]
		public string AltRootPath
		{ get; set; }

		[DataMember(Order = 44)]
		public float MaxDiskBusyForVolume
		{ get; set; }

		[DataMember(Order = 45)]
		public int ArchiveAttrVersionNum
		{ get; set; }

		[DataMember(Order = 46)]
		public string AmazonRegionName
		{ get; set; }

		/// <summary>
		/// Serialized, yet MergeUnSerializedMembers also copies it; in ToString its FRN1 and FRN2
		/// parts decide, together with USN, whether the journal line appears.
		/// </summary>
		[DataMember(Order = 47)]
		public FRN FRN
		{ get; set; }

		[DataMember(Order = 48)]
		public float DestLimitBytesPerMS
		{ get; set; }
		
		// Non-serialized fields -->
		public string ComServerNameUpper		// used for faster matching of names
		{ get; set; }

		string _VolumeKey = "";
		/// <summary>
		/// Stored upper-cased with the invariant culture, e.g. "c:" is kept as "C:"; a null value
		/// throws NullReferenceException in the setter. The field starts as an empty string rather
		/// than null.
		/// </summary>
		public string VolumeKey 
		{ 
			get => _VolumeKey;
			set
			{
				_VolumeKey = value.ToUpperInvariant();
			}
		}

		public long USN
		{ get; set; }

		/// <summary>
		/// The setter relabels the Kind as Unspecified without shifting ticks: a UTC value of 10:00
		/// stays 10:00, and only its Kind changes.
		/// </summary>
		public DateTime USNDate
		{
			get => _USNDate;
			set => _USNDate = DateTime.SpecifyKind(value, DateTimeKind.Unspecified);
		}

		public object FileHistoryRow
		{ get; set; }
		// <--- Non-serialized fields

		public ActionPath()
		{
			// Assigns through the USNDate setter, so the starting value also has Unspecified Kind.
			USNDate = MELRADEXBase.DBDateZero;
		}

		#region Flags and Enums -->
		/// <summary>
		/// The aliases below reuse existing bits rather than adding new ones, so InvokeSqlVerify
		/// and SqlVerifyBackupFile test the same 0x200 bit; a new flag needs the next unused power
		/// of two, as NO_SEC_FILE takes 0x4000000 after 0x2000000.
		/// </summary>
		[Flags]
		public enum ActionPathFlags
		{
			None = 0,
			CanSetCompression = 0x01,
			UseGetFindData = 0x02,
			WriteSecurity = 0x04,
			WriteSecurityAfter = 0x08,
			ParentFolderExists = 0x10,
			IsArchivePath = 0x20,
			DeleteContents = 0x40,
			CopyEvenIfStreams = 0x80,
			ArchiveVersionSet = 0x100,
			SqlVerifyBackupFile = 0x200,
			SqlLeaveDbStateUnrecovered = 0x400,
			SqlRestoreRelocateAllFiles = 0x800,
			SqlRestoreToRelocatonFiles = 0x1000,
			UsesChangeJournal = 0x2000,
			NoSymbolicLinkCheck = 0x4000,
			SqlRestoreInStandby = 0x8000,
			SqlCloseExistingConnections = 0x10000,
			ArchiveAttrFileCreated = 0x20000,
			ParentIdInPath = 0x40000,
			TraceSecurity = 0x80000,
			UseLocalSystemForIO = 0x100000,
			InvokeSqlRecovery = 0x200000,					// Restore: recover the database after the restore
			ProcessingMultiStreamArchAttr = 0x400000,
			UseFullFileName = 0x800000,						// Cloud storage: FileName holds the full (deep) name
			Exclusive = 0x1000000,							// Task queue: the path was opened exclusively
			SelfGeneratedEvent = 0x2000000,					// Task queue: the action raises a journal event of its own

			// Other names the programs use for the same bits.
			InvokeSqlVerify = SqlVerifyBackupFile,
			InvokeSqlRelocation = SqlRestoreRelocateAllFiles,
			RelocateSqlFilesToPassedPaths = SqlRestoreToRelocatonFiles,
            NO_SEC_FILE = 0x4000000,
        }

		/// <summary>
		/// The Flags bits under the names the task queue tests.
		/// </summary>
		[Flags]
		public enum PathFlags
		{
			None = 0,
			/// <summary>
			/// Same value as ActionPathFlags.DeleteContents (0x40), so casting Flags to PathFlags
			/// tests the same bit.
			/// </summary>
			DeleteFolder = ActionPathFlags.DeleteContents
		}

		[Flags]
		public enum PathActionFlags
		{
			None = 0,
			/// <summary>
			/// Each value equals its ActionPathFlags namesake, 0x1000000 and 0x2000000.
			/// </summary>
			Exclusive = ActionPathFlags.Exclusive,
			SelfGeneratedEvent = ActionPathFlags.SelfGeneratedEvent
		}

		/// <summary>
		/// Values run from 0 in declaration order, with NoAction as 0. The aliases add no new
		/// values, and Enum.ToString on a value with several names may return any of them, so logs
		/// can show an alias.
		/// </summary>
		public enum ActionResults
		{
			NoAction,
			Busy,
			Success,
			NeedsRetry,
			NeedsOpenRetry,
			PathLost,
			Failure,
			PathOffline,
			ReevaluateRule,

			// Results only the task queue, the agent and the desktop use.
			ErrorComServiceNotFound,
			Skipped,
			Comparison,
			Copy,
			Remove,
			frFileLostServerCrash,
			Does_Not_Exist,

			// Other names the programs use for the same results (same values).
			None = NoAction,
			NotAttempted = NoAction,
			NotDone = NoAction,
			ToDo = NoAction,
			Unknown = NoAction,
			Pending = Busy,
			Completed = Success,
			SuccessfulComplete = Success,
			Finished = Success,
			Failed = Failure,
			Unreachable = PathLost,
			Offline = PathOffline
		}

		[Flags]
		public enum FileHistoryFlags
		{
			None,
			HistError = 0x1,
			MultiChanges = 0x2,
			DiffSizes = 0x4,
			Invalidated = 0x8,
			CantMove = 0x10,
			NoSource = 0x20,
			NoAccess = 0x40,
			UnknownSource = 0x80,
			SecurSourceDefaulted = 0x100,
			CopyPer = 0x00040000,
			CopyAudit = 0x00080000,
			CopyOwner = 0x00100000,
			Rename = 0x00200000,
			CopySecurity = 0x00400000,
			SizeFiltered = 0x00800000,
			No1stFolder = 0x01000000,
			NoFolder = 0x02000000,
			NoFile = 0x04000000,
			Skip = 0x10000000,
			ParentAction = 0x20000000,
			ResolvedChange = 0x40000000
		}

		[Flags]
		public enum DestinationTypeFlags
		{
			None,
			IsEFS = 0x1,
			IsDeltas = 0x2,
			IsCompressed = 0x3,
			IsArchive = 0x4,
			IsSlow = 0x5,
			NoType = None
		}
		#endregion

		public override string ToString()
		{
			return (ToString(0));
		}

		/// <summary>
		/// Each line starts with Indent spaces, with none when Indent is 0 or negative. Nested
		/// objects are rendered with Indent + 4, and DetailLevel is passed only to SuperOpenParams.
		/// </summary>
		public string ToString(int Indent, MELRADEXEnums.LogDetailLevels DetailLevel = MELRADEXEnums.LogDetailLevels.None)
		{
			string Spaces = "";

			if (Indent > 0)
				Spaces = new string(' ', Indent);

			StringBuilder sb = new StringBuilder(1024);
			sb.Append($"{Spaces}ActionPath ");
			sb.AppendFormat("ActionResult={0}", ActionResult.ToString());
			sb.Append($", RootIndex={RootIndex:n0}");
			sb.Append($", IdxPath={IdxPath:n0}");
			sb.Append($", BytesDeleted={BytesDeleted:n0}");
			sb.Append($", AgentTimeDiff={AgentTimeDiff}");
			sb.Append(Environment.NewLine);
			sb.Append(Spaces);
			sb.Append($"    IsSourcePath={IsSourcePath}");
			sb.Append($", ServerName={ServerName}");
			sb.Append($", RootPath={RootPath}");
			sb.Append($", FileName={FileName}");
			sb.Append(Environment.NewLine);
			sb.Append(Spaces);
			sb.Append($"    BackupFolder={BackupFolder}");
			sb.Append($", AltRootPath={AltRootPath}");
			if (SharedHelper.TraceSerializedSizes)
			{
				long nSize = SharedHelper.SerializedSize(this);
				sb.Append($", SerializedSize={nSize:n0}");
			}
			sb.Append(Environment.NewLine);
			sb.Append(Spaces);
			sb.Append($"    VolumeId={VolumeId:n0}");
			sb.Append($", FileId={FileId:n0}");
			sb.Append($", InstanceId={InstanceId:n0}");
			sb.Append($", ParentFolderId={ParentFolderId:n0}");
			sb.Append($", MaxDiskBusyForVolume={MaxDiskBusyForVolume:n0}");
			sb.Append($", DestLimitBytesPerMS={DestLimitBytesPerMS:n0}");
			sb.Append(Environment.NewLine);
			sb.Append(Spaces);
			sb.Append($"    ComServerName={ComServerName}");
			sb.Append($", ComServiceAccessName={ComServiceAccessName}");
			// Reverses the bytes of AgentVersion before splitting it into four parts; on a
			// little-endian machine 0x01020304 prints as 1.2.3.4.
			var ltAgentVersion = BitConverter.GetBytes(AgentVersion).Reverse().ToList();
			if (ltAgentVersion.Count() == 4)
				sb.Append($", AgentVersion={ltAgentVersion[0]}.{ltAgentVersion[1]}.{ltAgentVersion[2]}.{ltAgentVersion[3]}");
			sb.Append(Environment.NewLine);
			sb.Append(Spaces);
			sb.Append($"    FileIOGuid={FileIOGuid.ToString()}");
			sb.Append($", ArchiveVersion={ArchiveVersion}");
			sb.Append($", ArchiveVersionPrior={ArchiveVersionPrior}");
			sb.Append($", ArchiveAttrVersionNum={ArchiveAttrVersionNum}");
			sb.Append($", IsFTP={IsFTP}");
			sb.Append(Environment.NewLine);
			sb.Append(Spaces);
			sb.Append($"    DestinationTypeFlag={DestinationTypeFlag.ToString()}");
			sb.Append($", Flags={Flags.ToString()}");
			sb.Append($", OpenFlags={OpenFlags.ToString()}");
			sb.Append($", FileHistFlags={FileHistFlags.ToString()}");
			sb.Append(Environment.NewLine);
			sb.Append(Spaces);
			sb.Append($"    IsSQLDb={IsSQLDb}, SQLBackupFileType={SQLBackupFileType}, SQLAuthType={SQLAuthType}, SQLSeedFileName={SQLSeedFileName}");
			sb.Append(Environment.NewLine);
			sb.Append(Spaces);
			sb.Append($"    RequiredPrivileges={RequiredPrivileges.ToString()}, AgentReg1=");
			// Registration and user values print only their first two characters, e.g. "abcdef"
			// gives "ab..."; a null value, or one of two characters or fewer, prints nothing after
			// the equals sign.
			if ((AgentReg1 ?? String.Empty).Length > 2) sb.Append($"{AgentReg1.Substring(0, 2)}...");
			sb.Append($", AgentReg2=");
			if ((AgentReg2 ?? String.Empty).Length > 2) sb.Append($"{AgentReg2.Substring(0, 2)}...");
			sb.Append($", PathUserId=");
			if ((PathUserId ?? String.Empty).Length > 2) sb.Append($"{PathUserId.Substring(0, 2)}...");
			sb.Append($", PathP=");
			if ((PathPassword ?? String.Empty).Length > 2) sb.Append("***");
			// The int is cast to MFTEnums.StorageTypes for display; a number with no matching name
			// prints as the number.
			sb.Append($", StorageType={(MFTEnums.StorageTypes)StorageType}");
			sb.Append($", AmazonRegionName={AmazonRegionName}");
			sb.Append(Environment.NewLine);
			sb.Append(Spaces);
			sb.Append($"    FileRecoverySize={FileRecoverySize:n0}");
			sb.Append($", FileRecoveryLastWriteTime={FileRecoveryLastWriteTime:yyyy-MM-dd HH:mm:ss}");
			if (FileHistoryRow == null)
				sb.Append($", FileHistoryRow=(Nothing)");
			else
				sb.Append($", FileHistoryRow=(Present)");

			// The extra name line is written only when NewFileName or ArchAttrFileName is
			// non-empty; ?? String.Empty covers null.
			if ((NewFileName ?? String.Empty).Length > 0 || (ArchAttrFileName ?? String.Empty).Length > 0)
			{
				sb.Append(Environment.NewLine);
				sb.Append(Spaces);
				sb.Append($"    NewFileName={NewFileName}");
				sb.Append($", ArchAttrFileName={ArchAttrFileName}");
			}

			// The journal line appears when USN or either FRN part is non-zero; USN is printed in
			// hex, e.g. 4096 as 0x1000.
			if (USN != 0 || FRN.FRN1 != 0 || FRN.FRN2 != 0)
			{
				sb.Append(Environment.NewLine);
				sb.Append(Spaces);
				sb.Append($"    VolumeKey={VolumeKey}");
				sb.Append($", USN=0x{USN:x}");
				sb.Append($", USNDate={USNDate:yyyy-MM-dd HH:mm:ss}");
				sb.Append($", {FRN.ToString()}");
			}

			if (CopyStats != null)
			{
				sb.Append(Environment.NewLine).Append(Environment.NewLine);
				sb.Append(CopyStats.ToString(Indent + 4));
			}

			if (FtpProperties != null)
			{
				sb.Append(Environment.NewLine).Append(Environment.NewLine);
				sb.Append(FtpProperties.ToString(Indent + 4));
			}

			// SuperOpenParams is shown only when ActionResult is not NoAction (value 0) or when
			// this is the source path.
			if (ActionResult != 0 || IsSourcePath)
			{
				if (SuperOpenParams != null)
				{
					sb.Append(Environment.NewLine).Append(Environment.NewLine);
					sb.Append(SuperOpenParams.ToString(Indent + 4, DetailLevel));
				}
			}

			if (ResultEx != null)
			{
				sb.Append(Environment.NewLine).Append(Environment.NewLine);
				sb.Append(ResultEx.ToString(Indent + 4));
			}

			if (ResultExData != null)
			{
				sb.Append(Environment.NewLine).Append(Environment.NewLine);
				sb.Append(ResultExData.ToString(Indent + 4));
			}

			if (SQLRelocationFiles != null)
			{
				// Relocation entries start on new lines without the Indent prefix.
				sb.Append(Environment.NewLine).Append(Spaces);

				foreach (var SQLRelocationFile in SQLRelocationFiles)
				{
					sb.Append(Environment.NewLine);
					sb.Append($"RelocationFile: {SQLRelocationFile.ToString()}");
				}
			}

			return (sb.ToString());
		}

		/// <summary>
		/// MemberwiseClone copies every field, so nested objects would otherwise be shared. Each
		/// non-null nested object is replaced by its own Clone, and FileHistoryRow is cleared so
		/// the copy carries no row; strings stay shared.
		/// </summary>
		public ActionPath Clone()
		{
			ActionPath CloneObj = null;

			CloneObj = (ActionPath) MemberwiseClone();
			CloneObj.FileHistoryRow = null;

			if (ResultEx != null) CloneObj.ResultEx = ResultEx.Clone();
			if (ResultExData != null) CloneObj.ResultExData = ResultExData.Clone();
			if (SuperOpenParams != null) CloneObj.SuperOpenParams = SuperOpenParams.Clone();
			if (FtpProperties != null) CloneObj.FtpProperties = FtpProperties.Clone();
			if (CopyStats != null) CloneObj.CopyStats = CopyStats.Clone();

			if (SQLRelocationFiles != null)
			{
				// Builds a new array with each element cloned, so editing one copy's relocation
				// entries leaves the other copy's unchanged; a null element throws on Clone.
				CloneObj.SQLRelocationFiles = new SqlFileItem[SQLRelocationFiles.Length];

				for (int nIdx = 0; nIdx < SQLRelocationFiles.Length; nIdx++)
				{
					CloneObj.SQLRelocationFiles[nIdx] = SQLRelocationFiles[nIdx].Clone();
				}
			}

			return (CloneObj);
		}	// public Clone

		// Take those members not serialized from the passed Source ActionPath
		// and move them into this ActionPath

		public void MergeUnSerializedMembers(ActionPath SourceActnPath)
		{
			// Copies the local-only members plus RootIndex and FRN from SourceActnPath,
			// overwriting this instance's values; SourceActnPath must not be null.
			DestinationTypeFlag = SourceActnPath.DestinationTypeFlag;
			FileHistFlags = SourceActnPath.FileHistFlags;
			RootIndex = SourceActnPath.RootIndex;

			// Assigned to the field directly, bypassing the setter, so a null source value is
			// copied as null instead of throwing.
			_VolumeKey = SourceActnPath.VolumeKey;
			USN = SourceActnPath.USN;
			USNDate = SourceActnPath.USNDate;
			FRN = SourceActnPath.FRN;

			// An existing row on this instance is kept; the source's row is taken only when this
			// one has none.
			if (FileHistoryRow == null)
				FileHistoryRow = SourceActnPath.FileHistoryRow;
		}
	}
}
