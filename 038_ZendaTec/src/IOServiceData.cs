using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Runtime.Serialization;
using System.Text;
using VelvaTec;
using LandaRia;

namespace ZendaTec
{
//==============================================================================================
//==============================================================================================
	[DataContract(Namespace = "http://BravaDor.com/FileIOService")]
	public class CloudObject : System.ComponentModel.INotifyPropertyChanged
	{
		/// <summary>
		/// ObjType is carried as an int and cast to this enum. Members are numbered by position, so
		/// new kinds must go at the end, as AzureFolder was, or stored values change meaning.
		/// </summary>
		public enum ObjTypes
		{
			Unspecified,

			// Containers
			AmazonBucket,
			AzureContainer,
			GoogleBucket,

			// Objects
			AmazonFolder,
			AmazonFile,

			AzureBlob,
			GoogleFile,

			AzureFolder
		}
		/// <summary>
		/// Order numbers fix each member's position for DataContract serialization and are used as
		/// field numbers by protobuf-net. They must stay unique and unchanged.
		/// </summary>
		[DataMember(Order = 1)]
		public string 	Name { get; set; }
		[DataMember(Order = 2)]
		public DateTime CreateDate { get; set; }

		[DataMember(Order = 3)]
		public DateTime ModificationDate { get; set; }

		[DataMember(Order = 4)]
		public int ObjType { get; set; }

		[DataMember(Order = 5)]
		public string FullPath { get; set; }

		[DataMember(Order = 6)]
		public long ObjLength { get; set; }
	
		/// <summary>
		/// Children, ParentObject and the UI state fields are not DataMembers. A deserialized
		/// object arrives with no tree links, and with load on demand enabled because of the field
		/// initializer.
		/// </summary>
		private System.Collections.ObjectModel.ObservableCollection<CloudObject>	m_Children;

		private bool	m_IsSelected,
						m_IsExpanded;

		private bool m_IsLoadOnDemandIsEnabled = true;

		public CloudObject()
		{
		}

		public System.Collections.ObjectModel.ObservableCollection<CloudObject> Children
		{
			get { return m_Children; }

			// Raises the change event on every assignment, even when the same collection is
			// assigned again.
			set
			{
				m_Children = value;
				OnPropertyChanged("Children");
			}
		}

		public bool IsSelected
		{
			get { return m_IsSelected; }
			set
			{
				if (value != m_IsSelected)
				{
					m_IsSelected = value;
					OnPropertyChanged("IsSelected");
				}
			}
		}

		/* Called when an item is expanded */
		public bool IsExpanded
		{
			get { return m_IsExpanded; }
			set
			{
				// Any change, collapse as well as expand, forces every ancestor to expanded. The
				// walk upward stops at the first ancestor already expanded, because that
				// ancestor's setter does nothing.
				if (value != m_IsExpanded)
				{
					m_IsExpanded = value;

					if (ParentObject != null)
					{
						// Auto expand the parent so user knows tree level that object is at
						ParentObject.IsExpanded = true;
					}
					OnPropertyChanged("IsExpanded");
				}
			}
		}

		// Useful for UI bindings added properties below
		public bool IsLoadOnDemandEnabled
		{
			get { return m_IsLoadOnDemandIsEnabled; }
			set
			{
				if (value != m_IsLoadOnDemandIsEnabled)
				{
					m_IsLoadOnDemandIsEnabled = value;
					OnPropertyChanged("IsLoadOnDemandEnabled");
				}
			}
		}

		public CloudObject ParentObject { get; set; }
	
		/* Implementation of INotifyPropertyChanged */
		public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
		
		public override string ToString()
		{
			StringBuilder	sb = new StringBuilder(2048);

			// An int with no matching member prints as the bare number.
			sb.AppendFormat("CloudObject: ObjType={0}", (ObjTypes) ObjType);
			sb.AppendFormat(", Name={0}", Name);
			sb.AppendFormat(", CreateDate={0:d} {0:hh:mm:ss.FFF}", CreateDate);
			sb.AppendFormat(", ModificationDate={0:d} {0:hh:mm:ss.FFF}", ModificationDate);
			sb.AppendFormat(", FullPath={0}", FullPath);
			sb.AppendFormat(", ObjLength={0}", ObjLength);
			sb.Append(Environment.NewLine);
			sb.AppendFormat("    Children={0}", Children == null ? "Nothing" : Children.Count.ToString());
			sb.AppendFormat(", ParentObject={0}", ParentObject == null ? "None" : ParentObject.Name);
			sb.AppendFormat(", IsExpanded={0}", IsExpanded);
			sb.AppendFormat(", IsLoadOnDemandEnabled={0}", IsLoadOnDemandEnabled);
			sb.AppendFormat(", IsSelected={0}", IsSelected);
			return sb.ToString();
		}

        /// <summary>
        /// Null or empty names are ignored. Exceptions thrown by handlers are swallowed, so a
        /// failing handler cannot break a property setter.
        /// </summary>
        void OnPropertyChanged(string propname)
        {
            try
            {
	            if (string.IsNullOrEmpty(propname))
	            {
		            return;
	            }

	            if (PropertyChanged != null)
	            {
		            PropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propname));
	            }
            }
            catch (Exception)
            {
            }
        }

	}
//========================================================================================
//========================================================================================
	[DataContract]
	public class CommandRequest
	{
		// ---------------------------------------------------------------
		[Flags]
		public enum CommandFlags
		{
			None					= 0x0,
			MoreData				= 0x1,
			PreserveLocks			= 0x2,
			IncludeStandAloneJobs	= 0x4,

			ForLogReceiver = 0x8,					// Running for log receiver--used by scheduling service
			ReturnLogDetails = 0x10,				// If true then log adds/deletes etc entries returned with version histories
			ReturnLogWithoutAdds = 0x20,			// If true, but ReturnLogDetails not set, then don't return logs for add/deletes/replaces
			ReturnLogWithoutReplaces = 0x40,		// If true, but ReturnLogDetails not set, then don't return logs for replaces
			ReturnLogWithoutDeletes = 0x80,			// If true, but ReturnLogDetails not set, then don't return logs for deletes
		
			ReturnLogWithoutAlters = 0x100,			// If true, but ReturnLogDetails not set, then don't return logs for alters
			ReturnLogTraceItems = 0x200,			// If true then LogRecord TraceItems are set

			RelayedRequest = 0x400,					// Relayed requests do not get action processing, unless they are host names

			FindJobByName	= 0x800,				// Find Backup/Restore Job by name
		
			FindByGroupName	= 0x1000,				// Find Backup/Restore Job by name or group
		
			ForceStateScans = 0x2000,				// Will pass DomainScanStates.ForceStateScan to GetNodeStatus

			ExternalJob = 0x4000,					// Log event of a job run outside the scheduler
			LeaveDsiabledSchedulers = 0x8000,		// Registering a status provider leaves disabled schedulers disabled
			TermDependent = 0x10000,				// Command valid only for a terminal-dependent object

			MoreSegmentsComing = MoreData,			// A command sent in segments: more segments follow
		}

		/// <summary>
		/// The CommandFlags bits the scheduler tests under these names.
		/// </summary>
		[Flags]
		public enum CommandFlagMask
		{
			None = 0x0,
			StandAlone = CommandFlags.IncludeStandAloneJobs,
			TermDependent = CommandFlags.TermDependent,
		}

		[Flags]
		public enum GetConfigurationOptions
		{
			None = 0x0,
			Schedulers = 0x1,
			ServicesAgentsConnections = 0x2,		// The configuration subset also copies the other services' agents and connections
			FullConfigDatabase = 0x4				// The whole configuration database
		}
	// ---------------------------------------------------------------
		public enum CommandTypes
		{
			None,

			RescanFiles,
			/// <summary>
			/// CancelJob is pinned to 3, so no command uses 2. Every later member counts up from 3,
			/// which means inserting or reordering members shifts the numbers sent on the wire.
			/// </summary>
			CancelJob = 3,
			RefreshDB,
			PreviewIsReady,
			StartJob,

			PermissionInquiry,
			Trace,
			Versions,								// Return Versions
			Reply,									// Reply to previous request
			SendJobStatus,							// Returns job status
			Ping,								     // Ping the service to see if it is up
			BrowseFolder,							// Return files in folder
			ReleaseLock,							// Used to unlock files using LockId on FileIntegrityService
			JobRequest,								// Job related request - will see JobRequest enumeration
			StatusAlertQuery,
			JobLog,									// Job Log for a given job id or a date range
			SyncEndpointJobEnable,					// Synchronize endpoint job started
			SyncEndpointJobDisable,					// Synchronize endpoint job stopped
			SatisfyAlert,
			RetryAlert,
			RescanBackupFolder,						// Used to apply a filter to the last job

			EnableRuleSet,							// Enable or Disable a running RuleSet

			EnableRootPath,							// Requests Service to enable a disable root path
			DisableRootPath,						// Requests Service to disable a enabled root path
			ReturnLogRecords,						// Requests service to return log records
			ReturnLogJobList,						// Requests service to return list of jobs
			DisableActions,							// Requests scheduling service to disablec actions
			ScheduleStart,							// Requests scheduling service to start running a schedule/calendar
			ScheduleHold,							// Requests scheduling service to put a schedule/calendar on hold
			ScheduleSkipStep,							// Requests scheduling service to skip a step and run the next step in the schedule
			ResetRuleSetStatistics,
			PingScheduler,							// ping the scheduling service
			
			RescanStates,							// Refresh file/folder states and determine latest states, but no other actions

			// Commands the programs send under their own names; each is sent and handled only here.
			CommandFailed,							// Callback of a command that failed (status service)
			CommandSyncJob,							// Synchronize endpoint job run (scheduler)
			DeleteServiceDetection,
			GetStatus,
			LogEvent,
			OutgoingAlertStatus,
			PrepareJob,
			PreviewRunSync,
			RefreshAlerts,
			RegisterStatusProviderEx,
			StatusPublish,
			SyncOutputMsg,
			UpdateAlertStatistics,
			ConnectionVerification,					// A service checks that the preview program still answers (the preview replies)
			JobException,							// The job behind a preview ended on an error (the preview replies and closes)

			// Other names the programs use for the commands above (same values, so the sender's
			// name and the scheduler's name meet).
			StyRescanQry = RescanFiles,
			ReScanRoot = RescanFiles,
			CommandEndScheduleJob = CancelJob,
			StyCancelQry = CancelJob,
			CommandStartScheduleJob = StartJob,
			StyLaunchQry = StartJob,
			CommandSetTrace = Trace,
			Command_ChangeJobLogDetailLevel = Trace,
			REQUEST_STATUS = SendJobStatus,
			CommandSubmitJob = JobRequest,
			CommandAlertQuery = StatusAlertQuery,
			cGetFilterAlerts = StatusAlertQuery,
			CommandSubmitLogRecord = JobLog,
			CommandEnableSyncEndpoint = SyncEndpointJobEnable,
			CommandHoldSyncEndpointJob = SyncEndpointJobDisable,
			CommandAlertSatisfy = SatisfyAlert,
			cSatisfyAlerts = SatisfyAlert,
			CommandAlertRetry = RetryAlert,
			cRetryAlerts = RetryAlert,
			ScanBackupFolders = RescanBackupFolder,
			CommandResyncLog = ReturnLogRecords,
			CommandResyncLogMetadata = ReturnLogJobList,
		}
	// ---------------------------------------------------------------
		[DataMember(Order = 1)]
		public CommandTypes 		CommandType { get; set; }	// What type of command this is

		[DataMember(Order = 2)]
		public MELRADEXBase.MELRADEXProgramIds ProgramType { get; set; }	// Which program id type is sending the request

		[DataMember(Order = 3)]
		public Guid				RequestId{ get; set; }		// Used to test for out-of-sequence reply messages

		[DataMember(Order = 4)]
		public string 				RequestorUserId { get; set; }
		/// <summary>
		/// Alias of RequestorUserId with the same storage. It is not a DataMember, so it is never
		/// serialized twice. The other Requester* properties follow the same pattern.
		/// </summary>
		public string RequesterUserId
		{
			get
			{
				return this.RequestorUserId;
			}
			set
			{
				this.RequestorUserId = value;
			}
		}

		[DataMember(Order = 5)]
		public string 				RequestorMachine { get; set; }
		public string				RequesterMachine
		{
			get
			{
				return this.RequestorMachine;
			}
			set
			{
				this.RequestorMachine = value;
			}
		}

		[DataMember(Order = 6)]
		public string 				RequestorGroups	 { get; set; }
		public string				RequesterGroups
		{
			get
			{
				return this.RequestorGroups;
			}
			set
			{
				this.RequestorGroups = value;
			}
		}

		[DataMember(Order = 7)]
		public Guid				JobId { get; set; }		// Must match job id setup by FileIOEngine

		[DataMember(Order = 8)]
		public Guid				RequestorJobId { get; set; }			// JobId of a job this client has is running
		public Guid				RequesterJobId
		{
			get
			{
				return this.RequestorJobId;
			}
			set
			{
				this.RequestorJobId = value;
			}
		}

		[DataMember(Order = 9)]
		public Guid				ComServiceId { get; set; }			// ComServiceId (originator sets this)

		[DataMember(Order = 10)]
		public int FolderId { get; set; }

		[DataMember(Order = 11)]
		public int ScheduleId { get; set; }		// ScheduleId being enabled or disabled

		[DataMember(Order = 12)]
		public int RelationId { get; set; }		// RelationId Filter

		[DataMember(Order = 13)]
		public int NodeId { get; set; }			// NodeId being enabled or disabled

		[DataMember(Order = 14)]
		public string			FileName { get; set; }// Name of file, is used in FileReceive, we do send yet

		[DataMember(Order = 15)]
		public Guid				DBGuid { get; set; }	// Which DB is being sent (in case we send more than one)

		[DataMember(Order = 16)]
		public Guid				LockId { get; set; }	// Something we ask the client to setup to lock
	
		[DataMember(Order = 17)]
		public string 			CommandText { get; set; }	// Used for the Change Stream in MELRADEXRequest (upcast from base class)

		[DataMember(Order = 18)]
		public ElvaVo.MELRADEXEnums.PermissionGrantedFlags	PermissionsGranted { get; set; }	// Used for permission replies

		[DataMember(Order = 19)]
		public CommandFlags Flags { get; set; }						// Various flag indicators
	
		[DataMember(Order = 20)]
		public RequestTrace 	RequestTrace { get; set; }					// For trace reply items

		[DataMember(Order = 21)]
		public FileVersion[] FileVerisons { get; set; }				// For version restore processing

		[DataMember(Order = 22)]
		public MELRADEXExceptionData ExData { get; set; }				// For exception reporting

		[DataMember(Order = 23)]
		public LogRecord[] LogRecords { get; set; }					// For log record reporting

		[DataMember(Order = 24)]
		public bool ViaServiceBus { get; set; }						// If true, then directly sent from the cloud (no ComService involved)

		/// <summary>
		/// Both are short, so a request can be split into at most 32,767 segments.
		/// </summary>
		[DataMember(Order = 25)]
		public short NumberOfSegments { get; set; }					// Used when large MELRADEXRequest are being sent in chunks
	
		[DataMember(Order = 26)]
		public short SegmentNumber { get; set; }						// Used when large MELRADEXRequest are being sent in chunks

		[DataMember(Order = 27)]
		public StatusAlertQuery StatusAlertQuery { get; set; }

		[DataMember(Order = 28)]
		public List<StatusAlert> StatusAlerts { get; set; }
		
		[DataMember(Order = 29)]
		public Guid RootPathId { get; set; }							// Indicates if RequestTrace filtered to a root path

		[DataMember(Order = 30)]
		public Guid JobKey { get; set; }			// DesktopJobKey or SchedulerJobKey or JobKey--whichever needed

		[DataMember(Order = 31)]
		public JobStatistics JobStatistics { get; set; }
		
		[DataMember(Order = 32)]
		public int RangeStart { get; set; }

		[DataMember(Order = 33)]
		public int RangeCount { get; set; }

		[DataMember(Order = 34)]
		public List<Guid> RuleSetIds { get; set; }		// Used for DisableRuleSet
	
		[DataMember(Order = 35)]
		public Guid DesktopFolderId { get; set; }

		[DataMember(Order = 36)]
		public long ExecId { get; set; }		// DesktopExecId (or some other exec id)

		[DataMember(Order = 37)]
		public int NumSystemUnresolvedAlerts { get; set; }	// Used to display abend reason
		/// <summary>
		/// MemberwiseClone first, then the nested members are replaced with their own clones so
		/// that the copy can be changed independently. RuleSetIds is not rebuilt, so the clone and
		/// the original share one list.
		/// </summary>
		public CommandRequest Clone()
		{
			CommandRequest cmd = null;

			cmd = (CommandRequest) MemberwiseClone();
			if (RequestTrace != null)
			{
				cmd.RequestTrace = RequestTrace.Clone();
			}

			if (FileVerisons != null)
			{
				// Each array element is cloned in turn, so every entry must be non-null. The same
				// holds for LogRecords and StatusAlerts.
				cmd.FileVerisons = new FileVersion[FileVerisons.GetUpperBound(0) + 1];
				for (int Ptr = 0; Ptr <= FileVerisons.GetUpperBound(0); Ptr++)
				{
					cmd.FileVerisons[Ptr] = FileVerisons[Ptr].Clone();
				}
			}

			if (ExData != null)
			{
				cmd.ExData = ExData.Clone();
			}

			if (LogRecords != null)
			{
				cmd.LogRecords = new LogRecord[LogRecords.GetUpperBound(0) + 1];
				for (int Ptr = 0; Ptr <= LogRecords.GetUpperBound(0); Ptr++)
				{
					cmd.LogRecords[Ptr] = LogRecords[Ptr].Clone();
				}
			}
			if (StatusAlertQuery != null)
			{
				cmd.StatusAlertQuery = StatusAlertQuery.Clone();
			}

			if (StatusAlerts != null)
			{
				cmd.StatusAlerts = new List<StatusAlert>(StatusAlerts.Count);
				foreach (StatusAlert saEntry in StatusAlerts)
				{
					cmd.StatusAlerts.Add(saEntry.Clone());
				}
			}
			if (JobStatistics != null)
			{
				cmd.JobStatistics = JobStatistics.Clone();
			}
			return cmd;
		}

		public override string ToString()
		{
			StringBuilder	sb = new StringBuilder(2048);

			sb.Append("CommandRequest ");
			sb.AppendFormat("CommandType={0}, ProgramType={1}, RequestId={2}" + "\r\n" +
			                "    RequesterUserId={3}, RequesterMachine={4}",
			                CommandType.ToString(), ProgramType.ToString(),
							RequestId.ToString(), RequesterUserId, RequesterMachine);
			sb.Append(Environment.NewLine);

			sb.AppendFormat("    JobId={0}, RequesterJobId={1}" + "\r\n" + 
			                "    ComServiceId={2}, LockId={3}" + "\r\n" +
							"    ViaServiceBus={4}, SegmentNumber={5:n0}, NumberOfSegments={6:n0}",
			                JobId.ToString(), RequesterJobId.ToString(), 
							ComServiceId.ToString(), LockId.ToString(), 
							ViaServiceBus, SegmentNumber, NumberOfSegments);
			sb.Append(Environment.NewLine);

			sb.AppendFormat("    FolderId={0}, ScheduleId={1}, RelationId={2}, NodeId={3}, FileName={4}, RootPathId={5}", FolderId, ScheduleId, RelationId, NodeId, FileName, RootPathId);
			sb.Append(Environment.NewLine);

			sb.AppendFormat("    JobKey={0}", JobKey);
			sb.AppendFormat(", ExecId={0:n0}", ExecId);
			sb.AppendFormat(", NumSystemUnresolvedAlerts={0:n0}", NumSystemUnresolvedAlerts);

			// The groups text itself is never written. Only three states are shown: empty or null,
			// containing "ADMIN" in any case, or anything else.
			if ((RequesterGroups ?? string.Empty).Length == 0)
			{
				sb.Append(", RequesterGroups=(none)");
			}
			else if (RequesterGroups.ToUpperInvariant().Contains("ADMIN"))
			{
				sb.Append(", RequesterGroups=(present)");
			}
			else
			{
				sb.Append(", RequesterGroups=(some)");
			}
			sb.Append(Environment.NewLine);

			sb.AppendFormat("    DBGuid={0}, Flags={1}", DBGuid.ToString(), Flags.ToString());
			sb.AppendFormat(", DesktopFolderId={0}", DesktopFolderId);
			sb.Append(Environment.NewLine);

			sb.AppendFormat("    RangeStart={0:n0}, RangeCount={1:n0}, PermissionsGranted={2}", RangeStart, RangeCount, PermissionsGranted.ToString());
			sb.Append(Environment.NewLine);
			sb.Append("    CommandText=");
			sb.Append(CommandText);

			if (RequestTrace != null)
			{
				sb.Append(Environment.NewLine);
				sb.Append(Environment.NewLine);
				sb.Append(RequestTrace.ToString());
			}
			if (StatusAlertQuery != null)
			{
				sb.Append(Environment.NewLine);
				sb.Append(Environment.NewLine);
				sb.Append(StatusAlertQuery.ToString());
			}
			if (StatusAlerts != null)
			{
				sb.Append(Environment.NewLine);
				sb.Append(Environment.NewLine);
				sb.AppendFormat("StatusAlerts: ({0:n0} items)", StatusAlerts.Count);

				// Each alert after the first is set off by a blank line. The first follows the
				// count line directly.
				bool isFirst = true;
				foreach (StatusAlert saEntry in StatusAlerts)
				{
					if (isFirst)
					{
						isFirst = false;
					}
					else
					{
						sb.Append(Environment.NewLine);
					}
					sb.Append(Environment.NewLine);
					sb.Append(saEntry.ToString());
				}
			}
			if (FileVerisons != null)
			{
				sb.Append(Environment.NewLine);
				sb.Append(Environment.NewLine);
				sb.Append("FileVerisons");
				foreach (FileVersion FV in FileVerisons)
				{
					sb.Append(Environment.NewLine);
					sb.Append(FV.ToString());
				}
			}
			if (RuleSetIds != null)
			{
				sb.Append(Environment.NewLine);
				sb.Append(Environment.NewLine);
				sb.Append("RuleSetIds=");
				sb.Append(string.Join(",", RuleSetIds));
			}

			if (JobStatistics != null)
			{
				sb.Append(Environment.NewLine);
				sb.Append(Environment.NewLine);
				sb.Append(JobStatistics.ToString());
			}

			// Only the number of log records is printed, never their contents.
			if (LogRecords != null)
			{
				sb.Append(Environment.NewLine);
				sb.AppendFormat("{0:n0} LogRecords are present", LogRecords.Length);
			}
			if (ExData != null)
			{
				sb.Append(Environment.NewLine);
				sb.Append(ExData.ToString());
			}
			return sb.ToString();
		}
	}
//===========================================================================================
//===========================================================================================
	[DataContract]
	public class ConnectionStatus
	{
	// --------------------------------------------------------
		[Flags]
		public enum ConnectionStatuses
		{
			NotConnected					= 0x0,				// Not connected
			Connected						= 0x1,				// Connected
			RecoveredConnection				= 0x2,				// Connection lost and now recovered
			SourceIsService					= 0x4,
			SendingToSource					= 0x8,				// Sending to source data provider (server connecting to client)
			DelayFileCopies					= 0x10,				// Used to delay rule set processing
			TestConnectionResponse			= 0x20				// Reply to client ProbeConnectivity request
		}

		/// <summary>
		/// Declared first but serialized fifth. Serializers order by DataMember Order, not by
		/// declaration, and changing an Order breaks peers built with the old numbers.
		/// </summary>
		[DataMember(Order = 5)]
		public string ViaMachineName { get; set; } = "";
	// --------------------------------------------------------
		[DataMember(Order = 1)]
		public string ClientMachineName { get; set; }			// Client machine that connected

		[DataMember(Order = 2)]
		public string DestMachineName { get; set; }			// Machine the connection is to

		[DataMember(Order = 3)]
		public ConnectionStatuses ConnStatus { get; set; }		// Connection Status

		[DataMember(Order = 4)]
		public MELRADEXExceptionData exData { get; set; }				// For exception indication

		[DataMember(Order = 6)]
		public Guid RequestId { get; set; }						// From ConnectionRequest class
		/// <summary>
		/// Only exData is cloned deeply; the strings are shared.
		/// </summary>
		public ConnectionStatus Clone()
		{
			ConnectionStatus cs = null;

			cs = (ConnectionStatus) this.MemberwiseClone();
			if (this.exData != null)
			{
				cs.exData = this.exData.Clone();
			}
			return cs;
		}
		public override string ToString()
		{
			StringBuilder	sb = new StringBuilder(1024);

			sb.AppendFormat("ConnectionStatus ClientMachineName={0}", ClientMachineName);
			sb.Append("    ");
			sb.AppendFormat(", DestMachineName={0}",		 DestMachineName);

			sb.Append(Environment.NewLine);
			sb.Append("    ");
			sb.AppendFormat("ViaMachineName={0}", ViaMachineName);
			sb.AppendFormat(", ConnStatus={0}", ConnStatus.ToString());
			sb.AppendFormat(", RequestId={0}", RequestId);

			if (exData != null)
			{
				sb.Append(Environment.NewLine);
				// Indented by four to line up under the status lines.
				sb.Append(exData.ToString(4));
			}
		
			return sb.ToString();
		}
	}
//========================================================
	[DataContract]
	public class CopyProgressRequest
	{
		[DataMember(Order = 1)]
		public Guid JobId { get; set; }
		[DataMember(Order = 2)]
		public Guid ComServiceId { get; set; }
		[DataMember(Order = 3)]
		public bool ViaServiceBus { get; set; }
		[DataMember(Order = 4)]
		public Guid RequestId { get; set; }

		public override string ToString()
		{
			StringBuilder	sb = new StringBuilder(512);
			sb.Append("CopyProgressRequest ");
			sb.AppendFormat("JobId={0}, ComServiceId={1}, ViaServiceBus={2}", JobId.ToString(), ComServiceId.ToString(), 
							ViaServiceBus);
			sb.AppendFormat(", RequestId={0}", RequestId);
			return sb.ToString();
		}
	}
	
	[DataContract]
	public class CopyStats
	{
		[DataMember(Order = 1)]
		public long BytesCopied { get; set; }		// How many bytes were copied (total for file)

		[DataMember(Order = 2)]
		public int BlocksCopied { get; set; }		// How many data blocks were copied for the file

		[DataMember(Order = 3)]
		public int DeltaBlocks { get; set; }		// Number of blocks that were not matched which required copy

		[DataMember(Order = 4)]
		public int DataBlocks { get; set; }		// Number of blocks that were matched (2+ were verified)

		[DataMember(Order = 5)]
		public long DeltaBytes { get; set; }		// Number of bytes not matched (and requiring copy)

		[DataMember(Order = 6)]
		public long DataBytes { get; set; }		// Number of bytes matched (2+ were verified)

		[DataMember(Order = 7)]
		public long BytesFromLocal { get; set; }	// Number of bytes copied from the source file (same place on disk)

		[DataMember(Order = 8)]
		public byte[]  HashValue { get; set; }	// Hash of entire file (used to make sure delayed files same as when enumerated)

		[DataMember(Order = 9)]
		public long BytesProcessedAllStreams { get; set; }	// Number of bytes processed on all streams

		[DataMember(Order = 10)]
		public long BytesProcessedDataStream { get; set; }	// Number of bytes processed for the Data stream only
		[DataMember(Order = 11)]
		public int NumFolders { get; set; }		// Number of folders un the delta rule set

		[DataMember(Order = 12)]
		public int NumFiles { get; set; }		// Number of files un the delta rule set

		[DataMember(Order = 13)]
		public int HashProvider { get; set; }	// Which System.Security.Crypto.HashAlgorithmX provider was used
		/// <summary>
		/// HashValue is copied into a new array so that changing the clone's bytes does not alter
		/// the original's. All other members are value types.
		/// </summary>
		public CopyStats Clone()
		{
			CopyStats cs = null;
			cs = (CopyStats) this.MemberwiseClone();
			if (this.HashValue != null)
			{
				cs.HashValue = new byte[this.HashValue.Length];
				Array.Copy(this.HashValue, cs.HashValue, this.HashValue.Length);
			}
			return cs;
		}

		public override string ToString()
		{
			return ToString(0);
		}
		public string ToString(int Indent)
		{
			string		strPrefix = "";
			// Zero or a negative value gives no indentation. For example, an indent of 4 prefixes
			// each of the three lines with four spaces.
			if (Indent > 0)
			{
				strPrefix = new string(' ', Indent);
			}
			StringBuilder	sb = new StringBuilder(512);
			sb.Append(strPrefix);
			sb.AppendFormat("CopyStats: BytesCopied={0:n0}", BytesCopied);
			sb.AppendFormat(", BlocksCopied={0:n0}", BlocksCopied);
			sb.AppendFormat(", DeltaBlocks={0:n0}", DeltaBlocks);
			sb.AppendFormat(", DataBlocks={0:n0}", DataBlocks);
			
			sb.AppendFormat("\r\n");
			sb.Append(strPrefix);
			sb.AppendFormat("    DeltaBytes={0:n0}", DeltaBytes);
			sb.AppendFormat(", DataBytes={0:n0}", DataBytes);
			sb.AppendFormat(", BytesFromLocal={0:n0}", BytesFromLocal);
			sb.AppendFormat(", NumFolders={0:n0}, NumFiles={1:n0}", NumFolders, NumFiles);

			sb.AppendFormat("\r\n");
			sb.Append(strPrefix);
			sb.AppendFormat("    BytesProcessedAllStreams={0:n0}", BytesProcessedAllStreams);
			sb.AppendFormat(", BytesProcssedDataStream={0:n0}", BytesProcessedDataStream);

			if (HashValue != null)
			{
				sb.AppendFormat(", HashValue={0}", BitConverter.ToString(HashValue).Replace(" ", ""));
			}
			else
			{
				sb.Append(", HashValue=Nothing");
			}
			// Printed as the raw int.
			sb.AppendFormat(", HashProvider={0}", HashProvider);
			return sb.ToString();
		}
	}
//===========================================================
	[DataContract]
	public class DBConnectInfo
	{
		private int _ClassSize = 0;
		// --------------------------------------------
		[DataMember(Order = 1)]
		public Guid		DBGuid { get; set; }

		[DataMember(Order = 2)]
		public string 	JetPath { get; set; }			// Local Jet 3.51 Database

		[DataMember(Order = 3)]
		public string 	SQLServerName { get; set; }	// SQL Server instance name

		[DataMember(Order = 4)]
		public string 	SQLDBName { get; set; }		// SQL Server database name

		[DataMember(Order = 5)]
		public string[] PermissionsGroups { get; set; }	// Groups which can access/modify this database

		[DataMember(Order = 6)]
		public MELRADEXEnumerations.PermissionGrantedFlags[] PermissionsGranted { get; set; }

		[DataMember(Order = 7)]
		public string Register1 { get; set; }			// User Name for SQLServer database

		[DataMember(Order = 8)]
		public string Register2 { get; set; }			// Password for SQLServer

		[DataMember(Order = 9)]
		public string SQLFailServer { get; set; }
		
		/// <summary>
		/// Computed once and cached in _ClassSize, so later changes to the strings or arrays are
		/// not reflected. The sum is 64 + 16 + 12 plus the UTF-8 byte count of the six strings
		/// joined together; null strings add nothing. For example, with all strings null, groups
		/// "Admins" and "Users", and two granted entries, the result is 92 + 16 + (2+6) + (2+5) + 8
		/// = 131.
		/// </summary>
		public int ClassSize
		{
			get
			{
				// Zero is the "not yet computed" marker. Since the sum is at least 92, it can
				// never land on zero once computed.
				if (_ClassSize == 0)
				{
					_ClassSize = 0;
					_ClassSize += 64;
					_ClassSize += 16;
					System.Text.UTF8Encoding	u8 = new System.Text.UTF8Encoding();
					_ClassSize += 12 + u8.GetByteCount(this.JetPath + this.SQLServerName + this.SQLDBName + this.Register1 + this.Register2 +
										 SQLFailServer);
									  
					if (PermissionsGroups != null)
					{
						// Eight bytes per array slot, plus two per group further down. A null
						// group entry counts as an empty string rather than throwing.
						_ClassSize += unchecked(8 * PermissionsGroups.Length);			// For pointer entries
						for (int Ptr = 0;Ptr <= PermissionsGroups.GetUpperBound(0);Ptr ++)
						{
							_ClassSize += 2 + u8.GetByteCount(PermissionsGroups[Ptr] ?? "");
						}
					}
					if (PermissionsGranted != null)
					{
						_ClassSize += unchecked(4 * PermissionsGranted.Length);
					}
				}
				return _ClassSize;
			}
		}
		public DBConnectInfo()
		{
			PermissionsGroups = new string[0];
			PermissionsGranted = new MELRADEXEnumerations.PermissionGrantedFlags[0];
		}
		/// <summary>
		/// MemberwiseClone shares every reference. Only the two permission arrays are rebuilt, and
		/// only when PermissionsGroups is non-null. Otherwise the clone shares the original's
		/// PermissionsGranted array.
		/// </summary>
		public DBConnectInfo Clone()
		{
			DBConnectInfo dbc=null;
			dbc = (DBConnectInfo) MemberwiseClone();
			if (this.PermissionsGroups != null)
			{
				dbc.PermissionsGroups = new string[this.PermissionsGroups.GetUpperBound(0) + 1];
				// The granted array is sized to the group count, keeping the two arrays parallel
				// by index. Slots with no source value stay at the enum's zero value.
				dbc.PermissionsGranted = new MELRADEXEnumerations.PermissionGrantedFlags[this.PermissionsGroups.GetUpperBound(0) + 1];
				Array.Copy(this.PermissionsGroups, dbc.PermissionsGroups, this.PermissionsGroups.Length);
				if (this.PermissionsGranted != null)
				{
					for (int Ptr = 0;Ptr < this.PermissionsGranted.Length && Ptr < dbc.PermissionsGranted.Length;Ptr ++)
					{
						dbc.PermissionsGranted[Ptr] = this.PermissionsGranted[Ptr];
					}
				}
			}

			return dbc;
		}

		public override string ToString()
		{
			StringBuilder	sb = new StringBuilder(1024);

			sb.Append("DBConnectInfo ");
			sb.AppendFormat("DBGuid={0}, JetPath={1}", DBGuid.ToString(), JetPath);
			sb.AppendFormat(", ClassSize={0:n0}", ClassSize);
			if (SharedHelper.TraceSerializedSizes)
			{
				sb.AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize(this));
			}
			sb.Append("\r\n");
			sb.AppendFormat("    SQLServerName={0}, SQLDBName={1}, SQLFailServer={2}",
						    SQLServerName, SQLDBName, SQLFailServer);
			// Register1 and Register2 are never written out. The text only records whether
			// Register1 is non-empty.
			if ((Register1 ?? string.Empty).Length > 0)
			{
				sb.Append(", SQL account used");
			}
	
			if (PermissionsGroups != null)
			{
				// Groups are paired with their granted flags only when both arrays have the same
				// length. Otherwise only the group names are listed.
				if (PermissionsGranted == null || PermissionsGranted.Length != PermissionsGroups.Length)
				{
					for (int Ptr = 0;Ptr <= PermissionsGroups.GetUpperBound(0);Ptr ++)
					{
						sb.AppendFormat("\r\n" + "    Permissions Group={0}", PermissionsGroups[Ptr]);
					}
					
				}
				else
				{
					for (int Ptr = 0;Ptr <= PermissionsGroups.GetUpperBound(0);Ptr ++)
					{
						sb.AppendFormat("\r\n" + "    Permissions Group={0}, Granted={1}", PermissionsGroups[Ptr], PermissionsGranted[Ptr]);
					}
				}
			}
			return sb.ToString();
		}
	}
}
