/*
 * Describes one step of a Start, Continue and Close sequence for file, SQL Server, SQL database
 * and SQL staging-path enumerations, and carries the returned items in EnumeratedObjects. The
 * DataMember properties form the serialized contract, while SourceMachine and SourceId are not
 * DataMembers and stay with the local instance. ToString writes a multi-line log entry that
 * shortens credential values to two characters and lists each enumerated item.
 */
using ElvaVo;
using System;
using System.Linq;
using System.Runtime.Serialization;
using System.Text;

namespace ZendaTec
{
	/// <summary>
	/// EnumeratedObjects is typed object[], so the data contract serializer can handle these
	/// runtime element types only because they are listed here; a new element type must be added as
	/// another KnownType.
	/// </summary>
	[KnownType(typeof(ShellObject))]
	[KnownType(typeof(SPISQLServer))]
	[KnownType(typeof(MELRADEXSqlBackupFile))]
	[KnownType(typeof(MELRADEXSqlDatabase))]
	[KnownType(typeof(CloudObject))]
	[DataContract(Namespace = "http://vendor.example/FileIOService")]
	public class BrowseRequest
	{
		[DataMember(Order = 1)]
		public Guid BrowseClassId { get; set; } = Guid.Empty;

		[DataMember(Order = 2)]
		public RequestTypes RequestType
		{ get; set; }

		[DataMember(Order = 3)]
		public BrowseFlags Flags
		{ get; set; }

		[DataMember(Order = 4)]
		public string Path
		{ get; set; }

		[DataMember(Order = 5)]
		public int NumberToReturn
		{ get; set; }

		/// <summary>
		/// Each item is expected to be one of the KnownType classes above; ToString prints the
		/// count and each item's own ToString.
		/// </summary>
		[DataMember(Order = 6)]
		public object[] EnumeratedObjects
		{ get; set; }

		[DataMember(Order = 7)]
		public string AgentReg1
		{ get; set; }

		[DataMember(Order = 8)]
		public string AgentReg2
		{ get; set; }

		[DataMember(Order = 9)]
		public MELRADEXExceptionData ExceptionData
		{ get; set; }

		[DataMember(Order = 10)]
		public Guid RequestId
		{ get; set; }	// used to detect dup requests

		[DataMember(Order = 11)]
		public byte[] PidlFromDesktop
		{ get; set; }

		[DataMember(Order = 12)]
		public string SQLServer
		{ get; set; }

		[DataMember(Order = 13)]
		public string SQLDb
		{ get; set; }

		[DataMember(Order = 14)]
		public string SQLReg1
		{ get; set; }

		[DataMember(Order = 15)]
		public string SQLReg2
		{ get; set; }

		[DataMember(Order = 16)]
		public string JobDisplayId
		{ get; set; }

		[DataMember(Order = 17)]
		public bool ViaServiceBus
		{ get; set; }

		[DataMember(Order = 18)]
		public int StorageType
		{ get; set; }

		[DataMember(Order = 19)]
		public string StorageAccessName
		{ get; set; }

		[DataMember(Order = 20)]
		public string StorageRegion
		{ get; set; }

		/// <summary>
		/// Not a DataMember, so it does not survive serialization; the same holds for SourceId.
		/// </summary>
		public string SourceMachine
		{ get; set; }

		public Guid SourceId
		{ get; set; }

		/// <summary>
		/// Each enumeration kind uses three consecutive values: Start, Continue and Close. The
		/// aliases map onto these and add no values, so a switch cannot list an alias and its
		/// target as separate cases.
		/// </summary>
		public enum RequestTypes
		{
			None = 0,
			StartEnumeration = 1,
			ContinueEnumeration = 2,
			CloseEnumeration = 3,
			StartSQLEnumeration = 4,
			ContinueSQLEnumeration = 5,
			CloseSQLEnumeration = 6,
			StartSQLDbEnumeration = 7,
			ContinueSQLDbEnumeration = 8,
			CloseSQLDbEnumeration = 9,
			StartSQLStagingPathEnumeration = 10,
			ContinueSQLStagingPathEnumeration = 11,
			CloseSQLStagingPathEnumeration = 12,

			// Other names the programs use for the same requests (same values).
			BrowseFirst = StartEnumeration,
			Browse = StartEnumeration,
			StartSearch = StartEnumeration,
			GetNextSet = ContinueEnumeration,
			EndServerBrowse = CloseEnumeration,
			CancelSearch = CloseEnumeration,
			BrowseForSqlServers = StartSQLEnumeration,
			GetNextSqlServerSet = ContinueSQLEnumeration,
			EndSqlServerBrowse = CloseSQLEnumeration,
			BrowseSqlServerDbs = StartSQLDbEnumeration,
			ContinueBrowseSqlServerDbs = ContinueSQLDbEnumeration,
			CloseBrowseSqlServers = CloseSQLDbEnumeration,
            CloseRequest = CloseEnumeration,
            EnumerateDatabases = StartSQLDbEnumeration,
            EnumerateDatabasesMore = ContinueSQLDbEnumeration,
            EnumerateDatabasesDone = CloseSQLDbEnumeration,
            SelectSQLDbFiles = StartSQLStagingPathEnumeration,
            SelectSQLDbFilesMore = ContinueSQLStagingPathEnumeration,
            SelectSqlDbFilesDone = CloseSQLStagingPathEnumeration,
        }

		/// <summary>
		/// EndOfEnumeration (0x1) has several alias names; DisableLogging (0x20) and ReturnAll
		/// (0x40) are the only bits added after the alias list.
		/// </summary>
		[Flags]
		public enum BrowseFlags
		{
			None = 0,
			EndOfEnumeration = 0x1,
			UseSQLAuthorization = 0x2,
			SQLBrowseLocalServersOnly = 0x4,
			ReturnFiles = 0x8,
			ProcessingFindData = 0x10,

			// Other names the programs use for the same bits.
			EndOfDirectory = EndOfEnumeration,
			CloseBrowser = EndOfEnumeration,
			FinalBatch = EndOfEnumeration,
			AtEOF = EndOfEnumeration,
			UseSQLAuth = UseSQLAuthorization,
			LocalSqlOnly = SQLBrowseLocalServersOnly,
			FilesOnly = ReturnFiles,
			ReturnFileFindData = ProcessingFindData,
			UseSQLPasswdCred = UseSQLAuthorization,
			AllObjectsReturned = EndOfEnumeration,
            DisableLogging = 0x20,
            ReturnAll = 0x40,
        }


		public override string ToString()
        {
			StringBuilder sb = new StringBuilder(512);

			sb.Append($"BrowseRequest: RequestType={RequestType}");
			sb.Append($", RequestId={RequestId}");
			sb.Append($", ViaServiceBus={ViaServiceBus}");
			sb.Append(Environment.NewLine);
			sb.Append($"    BrowseClassId={BrowseClassId}");
			sb.Append($", SourceMachine={SourceMachine}");
			sb.Append($", SourceId={SourceId}");
			sb.Append(Environment.NewLine);
			sb.Append($"    Flags={Flags}");
			sb.Append($", SQLServer={SQLServer}");
			sb.Append($", SQLDb={SQLDb}");
			sb.Append($", NumberToReturn={NumberToReturn:n0}");
			sb.Append($", JobDisplayId={JobDisplayId}");
			sb.Append(Environment.NewLine);
			sb.Append($"    StorageType={(MFTEnums.StorageTypes)StorageType}");
			sb.Append($", StorageAccessName={StorageAccessName}");
			sb.Append($", StorageRegion={StorageRegion}");
			// Concatenating null strings yields empty text, so this test is null-safe and is true
			// when any of the four values is set.
			if ((AgentReg1 + AgentReg2 + SQLReg1 + SQLReg2).Length > 0)
            {
				sb.Append(Environment.NewLine);
				// strReg begins with four spaces, so a length above 4 means an earlier value has
				// already been written and needs a separating comma.
				string strReg = $"    ";
				// Each non-empty value must be at least two characters long, because Substring(0,
				// 2) throws ArgumentOutOfRangeException on a one-character value.
				if (string.IsNullOrEmpty(AgentReg1) == false)
					strReg += $"AgentReg1={AgentReg1.Substring(0, 2)}...";
				if (string.IsNullOrEmpty(AgentReg2) == false)
				{
					if ((strReg ?? String.Empty).Length > 4)
						strReg += ", ";
					strReg += $"AgentReg2={AgentReg2.Substring(0, 2)}...";
				}
				if (string.IsNullOrEmpty(SQLReg1) == false)
				{
					if ((strReg ?? String.Empty).Length > 4)
						strReg += ", ";
					strReg += $"SQLReg1={SQLReg1.Substring(0, 2)}...";
				}

				if (string.IsNullOrEmpty(SQLReg2) == false)
				{
					if ((strReg ?? String.Empty).Length > 4)
						strReg += ", ";
					strReg += $"SQLReg2={SQLReg2.Substring(0, 2)}...";
				}

				sb.Append(strReg);
			}
			sb.Append(Environment.NewLine);
			sb.Append($"    Path={Path}");

			sb.Append(Environment.NewLine);

			// Only the byte count of the PIDL is logged, not its content.
			if (PidlFromDesktop != null)
				sb.Append($"    PidlFromDesktop={PidlFromDesktop.Length:n0} bytes");
			else
				sb.Append($"    PidlFromDesktop is NOTHING");

			if (EnumeratedObjects != null)
			{
				sb.Append(Environment.NewLine);
				int nCnt = EnumeratedObjects.Count();
				sb.Append($"    NumberReturned={nCnt:n0}");
				foreach (object ObjectLoop in EnumeratedObjects)
				{
					sb.Append(Environment.NewLine);
					sb.Append(ObjectLoop.ToString());
				}
			}

			if (ExceptionData != null)
			{
				sb.Append(Environment.NewLine);
				sb.Append(ExceptionData.ToString());
			}

			return (sb.ToString());
		}
	}
}
