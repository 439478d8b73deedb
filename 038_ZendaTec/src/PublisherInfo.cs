/*
 * PublisherInfo is a serializable record of one publisher's job status, split into optional
 * sections such as connection info, permissions, job status, object changes, statistics, file
 * actions, retry queue and locks. StatusChange carries one bit per section that still has to be
 * sent. Clone with flags copies only the requested sections, while Clone without arguments copies
 * all of them. MoveStatus carves a send-sized piece off this instance: each section that fits
 * within a byte budget moves into the returned object and is cleared here, so later calls can send
 * whatever is left. ClassSize supplies the byte estimates that drive that budget, and ToString
 * renders the record as a multi-line trace.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Runtime.Serialization;
using ElvaVo;
using System.Linq;

using static LandaRia.MELRADEXBase;

using MELRADEXBase = LandaRia.MELRADEXBase;

namespace ZendaTec {
	/// <summary>
	/// The Order values fix the sequence in which the serializer writes members; the highest used
	/// is 34, and LockStatusList carries no DataMember, so it is never serialized.
	/// </summary>
	[DataContract]
	public class PublisherInfo {

		[DataMember(Order = 1)]
		public MELRADEXBase.MELRADEXProgramIds PublisherType { set; get; }

		[DataMember(Order = 2)]
		public SubscribeRequest.StatusDetailFlags PublisherDetailLevel { set; get; }
		[DataMember(Order = 3)]
		public bool SendImmediately { set; get; }
		[DataMember(Order = 4)]
		public Guid JobId { set; get; }
		[DataMember(Order = 5)]
		public Guid ComServiceId { set; get; }
		[DataMember(Order = 6)]
		public string JobDisplayId { set; get; }
		[DataMember(Order = 7)]
		public string PublisherUserId { set; get; }
		[DataMember(Order = 8)]
		public string PublisherMachine { set; get; }
		[DataMember(Order = 9)]
		public int ScheduleId { set; get; }
		[DataMember(Order = 10)]
		public Guid DBGuid { set; get; }
		[DataMember(Order = 11)]
		public DBConnectInfo DBConnectInfo { set; get; }
		[DataMember(Order = 12)]
		public JobStatus JobStatus { set; get; }
		[DataMember(Order = 13)]
		public ObjectChange ObjectChange { set; get; }
		[DataMember(Order = 14)]
		public JobStatistics JobStatistics { set; get; }
		[DataMember(Order = 15)]
		public JobStatistics RelationStatistics { set; get; }
		[DataMember(Order = 16)]
		public FileActionStatus[] FileActionStatuses { set; get; }
		[DataMember(Order = 17)]
		public FileActionStatus[] PendingActions { set; get; }
		[DataMember(Order = 18)]
		public string[] QueuedForRetry { set; get; }
		[DataMember(Order = 19)]
		public LockStatus[] LockStatuses { set; get; }
		[DataMember(Order = 20)]
		public string ScanSubFolder { set; get; }
		[DataMember(Order = 21)]
		public string Messages { set; get; }

		/// <summary>
		/// Each bit names one section of the record whose data is pending to send; All (0x3FFF)
		/// covers bits 0x1 through 0x2000 only, so Schedule_JobChange, Schedule_UnitChange,
		/// JobParameters and MELRADEXServicesRunning lie outside it.
		/// </summary>
		[Flags]
		public enum StatusChangeFlags {
			None = 0,
			Basic = 1,
			JobStatus = 2,
			ObjectChange = 4,
			JobStatistics = 8,
			RelationStatistics = 0x10,
			FileActionStatuses = 0x20,
			PendingActions = 0x40,
			QueuedForRetry = 0x80,
			LockStatuses = 0x100,
			DBConnectInfo = 0x200,
			Refresh = 0x400,
			ClientMachines = 0x800,
			JobStatisticsL = 0x1000,
			PermissionsDictionary = 0x2000,
			All = 0x3FFF,

			Schedule_JobChange = 0x4000,			// A schedule step starts a job (scheduler)
			Schedule_UnitChange = 0x8000,			// A schedule unit changed (scheduler)
			JobParameters = 0x10000,
			MELRADEXServicesRunning = 0x20000,

			// Other names the programs use for the flags above (same bits).
			AllPublisherSendFlags = All,
			RelationRunTime = Basic,
			JobStatusChanged = JobStatus,
			ObjChanged = ObjectChange,
			/// <summary>
			/// ObjChanged and SchedulerStatusChanged both share the ObjectChange bit, and
			/// StatsChanged and SPIStatistics both share the JobStatistics bit, so setting either
			/// name of a pair sets the same bit.
			/// </summary>
			SchedulerStatusChanged = ObjectChange,
			StatsChanged = JobStatistics,
			SPIStatistics = JobStatistics,
			FileActions = FileActionStatuses,
			RetryAlertData = QueuedForRetry,
			LockStatus = LockStatuses,
			DBConnectionChanged = DBConnectInfo,
			Permissions = PermissionsDictionary,
		}

		// The Flags bits the scheduler adds for a schedule's job and relation status.
		public const StatusPackage.StatusPkg_Flags StatusPkg_Job = StatusPackage.StatusPkg_Flags.JobStatusPkg;
		/// <summary>
		/// Both constants are plain copies of StatusPackage.StatusPkg_Flags values, so they can be
		/// combined with or tested against the Flags property without a cast.
		/// </summary>
		public const StatusPackage.StatusPkg_Flags StatusPkg_Rel = StatusPackage.StatusPkg_Flags.RelationStatusPkg;

		// The Flags bits (StatusPackage.StatusPkg_Flags) under the names the status service tests.
		[Flags]
		public enum PubInfoFlags {
			None = 0,
			/// <summary>
			/// Each member takes its numeric value from a StatusPackage.StatusPkg_Flags member, so
			/// casting between this enum and Flags keeps the same bit.
			/// </summary>
			UpdatingMaster = StatusPackage.StatusPkg_Flags.UpdatingMaster
		}
		[Flags]
		public enum PIFlags {
			None = 0,
			EndPointDetails = StatusPackage.StatusPkg_Flags.EndPointDetails
		}
		[Flags]
		public enum Flags_Values {
			None = 0,
			Log = StatusPackage.StatusPkg_Flags.Log,
			InvokeJobs = StatusPackage.StatusPkg_Flags.InvokeJobs
		}

		[DataMember(Order = 22)]
		public StatusChangeFlags StatusChange { set; get; }
		[DataMember(Order = 23)]
		public StatusPackage.StatusPkg_Flags Flags { set; get; }
		[DataMember(Order = 24)]
		public bool ViaServiceBus { set; get; }
		[DataMember(Order = 25)]
		public Guid RuleSetId { set; get; }
		[DataMember(Order = 26)]
		public int ClientVersion { set; get; }
		[DataMember(Order = 27)]
		public JobStatisticsL JobStatisticsL { set; get; }
		[DataMember(Order = 28)]
		public Guid JobKey { set; get; }
		[DataMember(Order = 29)]
		public Dictionary<Guid, int> RemoteToLocalScheduleId { set; get; }
		[DataMember(Order = 30)]
		public Dictionary<Guid, int> RemoteToLocalExecId { set; get; }
		[DataMember(Order = 31)]
		public List<ObjectChange> ObjectChangeList { set; get; }
		[DataMember(Order = 32)]
		public Guid RequestId { set; get; }

		[DataMember(Order = 33)]
		public Dictionary<string, MELRADEXEnums.PermissionGrantedFlags> PermissionsDictionary { set; get; }

		// Add a number of system unresolved alerts.
		[DataMember(Order = 34)]
		public int NumSystemUnresolvedAlerts { set; get; }

		/// <summary>
		/// The full current set of locks keyed by LockId; MoveStatus compares it against the
		/// caller's LockStatusSent map to decide which lock records to send, and both Clone(flags)
		/// and MoveStatus set it to null on the object they return.
		/// </summary>
		public Dictionary<Guid, LockStatus> LockStatusList { set; get; }

		/// <summary>
		/// Builds a copy that holds only the sections selected by StatusNeeded: each non-null
		/// section is replaced by its own Clone when its bit is set and by null otherwise, while
		/// sections that are null here stay null. Scalars and strings come over through the
		/// memberwise copy, the copy gets a fresh RequestId, and both remote-to-local maps are
		/// copied whatever the flags say.
		/// </summary>
		public PublisherInfo Clone( StatusChangeFlags StatusNeeded ) {
			PublisherInfo NewPubInfo = null;

			// MemberwiseClone shares every reference with this instance; the branches below
			// replace each shared section reference with a copy or with null.
			NewPubInfo = ( PublisherInfo ) MemberwiseClone();
			NewPubInfo.RequestId = Guid.NewGuid();
			NewPubInfo.LockStatusList = null;
			// Refresh is removed from the copy; for example, StatusNeeded = JobStatus | Refresh
			// (0x402) gives the copy StatusChange = 0x002.
			NewPubInfo.StatusChange = StatusNeeded & ~StatusChangeFlags.Refresh;

			if (DBConnectInfo != null)
			{
				if ((StatusNeeded & StatusChangeFlags.DBConnectInfo) != 0) {
					NewPubInfo.DBConnectInfo = DBConnectInfo.Clone();
				}
				else {
					NewPubInfo.DBConnectInfo = null;
				}
			}

			if (PermissionsDictionary != null)
			{
				if ((StatusNeeded & StatusChangeFlags.PermissionsDictionary) != 0) {
					NewPubInfo.PermissionsDictionary = new Dictionary<string, MELRADEXEnums.PermissionGrantedFlags>( PermissionsDictionary );
				}
				else {
					NewPubInfo.PermissionsDictionary = null;
				}
			}

			if (JobStatus!=null) {
				if ((StatusNeeded & StatusChangeFlags.JobStatus) != 0)
				{
					NewPubInfo.JobStatus = JobStatus.Clone();
				}
				else {
					NewPubInfo.JobStatus = null;
				}
			}

			if (ObjectChange != null) {
				if ((StatusNeeded & StatusChangeFlags.ObjectChange) != 0) {
					NewPubInfo.ObjectChange = ObjectChange.Clone();
				}
				else {
					NewPubInfo.ObjectChange = null;
				}
			}

			// The list shares the ObjectChange bit with the single ObjectChange field, so the bit
			// either brings both or drops both.
			if (ObjectChangeList != null) {
				if ((StatusNeeded & StatusChangeFlags.ObjectChange) != 0) {
					NewPubInfo.ObjectChangeList = new List<ObjectChange>();
					foreach (var oc in ObjectChangeList) {
						NewPubInfo.ObjectChangeList.Add( oc.Clone() );
					}
				}
				else {
					NewPubInfo.ObjectChangeList = null;
				}
			}

			if (JobStatistics!=null) {
				if ((StatusNeeded & StatusChangeFlags.JobStatistics) != 0) {
					NewPubInfo.JobStatistics = JobStatistics.Clone();
				}
				else {
					NewPubInfo.JobStatistics = null;
				}
			}

			if (JobStatisticsL != null) {
				if ((StatusNeeded & StatusChangeFlags.JobStatisticsL) != 0) {
					NewPubInfo.JobStatisticsL = JobStatisticsL.Clone();
				}
				else {
					NewPubInfo.JobStatisticsL = null;
				}
			}

			if (RelationStatistics != null) {
				if ((StatusNeeded & StatusChangeFlags.RelationStatistics) != 0) {
					NewPubInfo.RelationStatistics = RelationStatistics.Clone();
				}
				else {
					NewPubInfo.RelationStatistics = null;
				}
			}

			if (FileActionStatuses != null) {
				// These array sections test the copy's StatusChange rather than StatusNeeded;
				// since that value differs only by the Refresh bit, the outcome is the same.
				if ((NewPubInfo.StatusChange & StatusChangeFlags.FileActionStatuses) != 0) {
					NewPubInfo.FileActionStatuses = new FileActionStatus[FileActionStatuses.GetUpperBound(0) + 1];
					for (int i = 0; i <= FileActionStatuses.GetUpperBound(0); i++) {
						NewPubInfo.FileActionStatuses[i] = FileActionStatuses[i].Clone();
					}
				}
				else {
					NewPubInfo.FileActionStatuses = null;
				}
			}

			if (PendingActions != null ) {
				if ((NewPubInfo.StatusChange & StatusChangeFlags.PendingActions) != 0) {
					NewPubInfo.PendingActions = new FileActionStatus[PendingActions.GetUpperBound(0) + 1];
					for (int i = 0; i <= PendingActions.GetUpperBound(0); i++) {
						NewPubInfo.PendingActions[i] = PendingActions[i].Clone();
					}
				}
				else {
					NewPubInfo.PendingActions = null;
				}
			}

			if (QueuedForRetry != null ) {
				if ((NewPubInfo.StatusChange & StatusChangeFlags.QueuedForRetry) != 0) {
					NewPubInfo.QueuedForRetry = new string[QueuedForRetry.GetUpperBound(0) + 1];
					for (int i = 0; i <= QueuedForRetry.GetUpperBound(0); i++) {
						// The strings themselves are placed by reference into a new array of the
						// same length.
						NewPubInfo.QueuedForRetry[i] = QueuedForRetry[i];
					}
				}
				else {
					NewPubInfo.QueuedForRetry = null;
				}
			}

			if (LockStatuses != null) {
				if ((NewPubInfo.StatusChange & StatusChangeFlags.LockStatuses) != 0) {
					NewPubInfo.LockStatuses = new LockStatus[LockStatuses.GetUpperBound(0) + 1];
					for (int i = 0; i <= LockStatuses.GetUpperBound(0); i++) {
						NewPubInfo.LockStatuses[i] = LockStatuses[i].Clone();
					}
				}
				else {
					NewPubInfo.LockStatuses = null;
				}
			}

			// Unlike the sections above, this map and the next are copied whatever bits
			// StatusNeeded carries.
			if (RemoteToLocalScheduleId != null) {
				NewPubInfo.RemoteToLocalScheduleId = new Dictionary<Guid, int>( RemoteToLocalScheduleId );
			}

			if (RemoteToLocalExecId != null) {
				NewPubInfo.RemoteToLocalExecId = new Dictionary<Guid, int>( RemoteToLocalExecId );
			}

			return NewPubInfo;
		}

		/// <summary>
		/// Moves as much pending status as fits in BytesAvail into a new object and removes it from
		/// this one. When there is no LockStatusList and the whole record fits, everything moves in
		/// one step; otherwise sections are tried in a fixed order and moved only if their
		/// estimated size fits the remaining budget. LockStatusSent belongs to the caller and is
		/// updated in place to record which lock data has been sent. AllLocks widens which newly
		/// seen locks are included.
		/// </summary>
		public PublisherInfo MoveStatus( int BytesAvail, Dictionary<Guid, LockStatus> LockStatusSent, bool AllLocks ) {
			PublisherInfo NewPubInfo = null;

			NewPubInfo = ( PublisherInfo ) MemberwiseClone();
			NewPubInfo.LockStatusList = null;

			// Fast path: for example, BytesAvail = 10000, ClassSize = 4000 and no LockStatusList
			// hands the whole memberwise copy to the caller in one piece.
			if ((LockStatusList == null) && (ClassSize <= BytesAvail)) {
				// The copy keeps every other pending bit, so the receiver sees all sections it was
				// given.
				NewPubInfo.StatusChange &= ~StatusChangeFlags.LockStatuses;
				// Every section is handed over by reference, so this instance drops them and is
				// left with no pending bits; scalar and string fields stay as they were.
				StatusChange = StatusChangeFlags.None;

				DBConnectInfo = null;
				FileActionStatuses = null;
				JobStatistics = null;
				JobStatisticsL = null;
				JobStatus = null;
				LockStatuses = null;
				ObjectChange = null;
				ObjectChangeList = null;
				PendingActions = null;
				PermissionsDictionary = null;
				QueuedForRetry = null;
				RelationStatistics = null;
				RemoteToLocalScheduleId = null;
				RemoteToLocalExecId = null;

				return NewPubInfo;
			}

			// Slow path: the copy starts with no bits and gains one for each section that moves
			// below.
			NewPubInfo.StatusChange = StatusChangeFlags.None;

			// The Basic bit moves without a size check, because the header fields travel in every
			// copy.
			if (( StatusChange & StatusChangeFlags.Basic ) != 0) {
				NewPubInfo.StatusChange = StatusChangeFlags.Basic;
				StatusChange &= ~StatusChangeFlags.Basic;
			}


				// The memberwise copy shares every section, so all of them are cleared here first
				// and reassigned only when they fit the budget.
				NewPubInfo.DBConnectInfo = null;
				NewPubInfo.FileActionStatuses = null;
				NewPubInfo.JobStatistics = null;
				NewPubInfo.JobStatisticsL = null;
				NewPubInfo.JobStatus = null;
				NewPubInfo.LockStatuses = null;
				NewPubInfo.ObjectChange = null;
				NewPubInfo.ObjectChangeList = null;
				NewPubInfo.PendingActions = null;
				NewPubInfo.PermissionsDictionary = null;
				NewPubInfo.QueuedForRetry = null;
				NewPubInfo.RelationStatistics = null;
				NewPubInfo.RemoteToLocalScheduleId = null;
				NewPubInfo.RemoteToLocalExecId = null;

			// With its sections cleared, the copy's ClassSize now counts only the fixed header and
			// the five strings, which are charged against the budget first.
			BytesAvail = BytesAvail - NewPubInfo.ClassSize;

			// Both maps move with no size check and set no StatusChange bit; each costs 8 plus 20
			// per entry, the same formula as ClassSize, so 3 entries cost 68. The budget can
			// therefore go negative here, and then every later check fails.
			if (RemoteToLocalScheduleId != null) {
				NewPubInfo.RemoteToLocalScheduleId = new Dictionary<Guid, int>( RemoteToLocalScheduleId );
				RemoteToLocalScheduleId = null;
				BytesAvail = BytesAvail - ( 8 + ( NewPubInfo.RemoteToLocalScheduleId.Count * 20 ) );
			}

			if (RemoteToLocalExecId != null) {
				NewPubInfo.RemoteToLocalExecId = new Dictionary<Guid, int>( RemoteToLocalExecId );
				RemoteToLocalExecId = null;
				BytesAvail = BytesAvail - ( 8 + ( NewPubInfo.RemoteToLocalExecId.Count * 20 ) );
			}

			// Single sections follow one pattern: the reference moves only if its size is strictly
			// less than the remaining budget, so a section of exactly the remaining size stays
			// behind; once moved, the field and its bit are cleared here and the size is
			// subtracted.
			if (DBConnectInfo != null) {
				int DCISize = DBConnectInfo.ClassSize;
				if (DCISize < BytesAvail) {
					NewPubInfo.DBConnectInfo = DBConnectInfo;
					NewPubInfo.StatusChange |= StatusChangeFlags.DBConnectInfo;
					DBConnectInfo = null;
					StatusChange &= ~StatusChangeFlags.DBConnectInfo;
					BytesAvail -= DCISize;
				}
			}

			if (PermissionsDictionary != null) {
					// Permissions are estimated at 40 bytes per entry, as in ClassSize; for
					// example, 5 entries cost 200.
					int SzPermissions = PermissionsDictionary.Count * 40;
					if (SzPermissions < BytesAvail) {
					NewPubInfo.PermissionsDictionary = PermissionsDictionary;
					NewPubInfo.StatusChange |= StatusChangeFlags.PermissionsDictionary;
					PermissionsDictionary = null;
					StatusChange &= ~StatusChangeFlags.PermissionsDictionary;
					BytesAvail -= SzPermissions;
				}
			}

			if (ObjectChange != null) {
				int OCSize = ObjectChange.ClassSize;
				if (OCSize < BytesAvail) {
					NewPubInfo.ObjectChange = ObjectChange;
					NewPubInfo.StatusChange |= StatusChangeFlags.ObjectChange;
					ObjectChange = null;
					StatusChange &= ~StatusChangeFlags.ObjectChange;
					BytesAvail -= OCSize;
				}
			}

			// The list moves item by item, each item costing its ClassSize plus 8, and the loop
			// stops at the first item that does not fit. For example, with 300 bytes left and
			// items of 100, 150 and 100, the first two cost 108 and 158 and leave 34, so the third
			// item (108) stays behind and index becomes 2. An empty list is not moved at all.
			if ((ObjectChangeList != null) && (ObjectChangeList.Count > 0)) {
				NewPubInfo.ObjectChangeList = new List<ObjectChange>();
				int index = -1;

				for (int i = 0; i < ObjectChangeList.Count; i++) {
					int OCSize = ObjectChangeList[i].ClassSize + 8;
					if (OCSize > BytesAvail) {
						index = i;
					    break;
					}
					NewPubInfo.ObjectChangeList.Add( ObjectChangeList[i] );
					NewPubInfo.StatusChange |= StatusChangeFlags.ObjectChange;
					BytesAvail -= OCSize;
				}

				// An index of -1 means every item moved, so the list and the ObjectChange bit are
				// cleared here; otherwise the unsent tail becomes this instance's list and the bit
				// stays set for a later call.
				if (index == -1) {
					ObjectChangeList = null;
					StatusChange &= ~StatusChangeFlags.ObjectChange;
				}
				else {
					var NewList = new List<ObjectChange>();
					for (int i = index; i < ObjectChangeList.Count; i++) {
						NewList.Add( ObjectChangeList[i] );
					}
					this.ObjectChangeList = NewList;
				}
			}

			// The remaining single sections follow the same fits-strictly-below-the-budget rule as
			// DBConnectInfo.
			if (JobStatistics != null) {
				int JSSize = JobStatistics.ClassSize;
				if (JSSize < BytesAvail) {
					NewPubInfo.JobStatistics = JobStatistics;
					NewPubInfo.StatusChange |= StatusChangeFlags.JobStatistics;
					JobStatistics = null;
					StatusChange &= ~StatusChangeFlags.JobStatistics;
					BytesAvail -= JSSize ;
				}
			}

			if (JobStatisticsL != null) {
				int JSSize = JobStatisticsL.ClassSize;
				if (JSSize < BytesAvail) {
					NewPubInfo.JobStatisticsL = JobStatisticsL;
					NewPubInfo.StatusChange |= StatusChangeFlags.JobStatisticsL;
					JobStatisticsL = null;
					StatusChange &= ~StatusChangeFlags.JobStatisticsL;
					BytesAvail -= JSSize ;
				}
			}

			if (JobStatus != null) {
				int JSSize = JobStatus.ClassSize;
				if (JSSize < BytesAvail) {
					NewPubInfo.JobStatus = JobStatus;
					NewPubInfo.StatusChange |= StatusChangeFlags.JobStatus;
					JobStatus = null;
					StatusChange &= ~StatusChangeFlags.JobStatus;
					BytesAvail -= JSSize;
				}
			}
			
			if (RelationStatistics != null) {
				int JSSize = RelationStatistics.ClassSize;
				if (JSSize < BytesAvail) {
					NewPubInfo.RelationStatistics = RelationStatistics;
					NewPubInfo.StatusChange |= StatusChangeFlags.RelationStatistics;
					RelationStatistics = null;
					StatusChange &= ~StatusChangeFlags.RelationStatistics;
					BytesAvail -= JSSize ;
				}
			}

			// Locks are sent as changes against LockStatusSent rather than as the full set, and
			// only while the LockStatuses bit is still pending here.
			if ((LockStatusList != null) && ( ( StatusChange & StatusChangeFlags.LockStatuses ) != 0 )) {
				var lss = new List<LockStatus>();
				bool LocksNotSentComplete = false;

				// On a refresh the caller's record of sent locks is wiped, so every current lock
				// counts as unsent; an entry with LockId Guid.Empty goes first in the list, and
				// its cost is charged without a budget check.
				if ( ( StatusChange & StatusChangeFlags.Refresh ) != 0 ) {
					LockStatusSent.Clear();

					var LS = new LockStatus();
					LS.LockId = Guid.Empty;
					lss.Add( LS );
					BytesAvail = BytesAvail - ( LS.ClassSize + 8 );
				}

				// Walks the sent map from its last position to its first; for each lock no longer
				// in LockStatusList, an entry carrying only its LockId is queued and the lock is
				// removed from LockStatusSent. ElementAtOrDefault enumerates Values on every pass,
				// so each step costs time linear in the map size.
				for (int i = LockStatusSent.Count - 1; i >= 0; i--) {
					LockStatus LockId;
					LockId = LockStatusSent.Values.ElementAtOrDefault( i );

					if ( ! LockStatusList.ContainsKey( LockId.LockId ) ) {
						var LS = new LockStatus();
						LS.LockId = LockStatusSent.Values.ElementAtOrDefault( i ).LockId;
						int LSSize = LS.ClassSize + 8;

						// When an entry does not fit, the walk stops and LocksNotSentComplete
						// keeps the LockStatuses bit set, so the rest goes out on a later call.
						if (LSSize > BytesAvail) {
							LocksNotSentComplete = true;
							break;
						}
						lss.Add( LS );
						BytesAvail -= LSSize;
						LockStatusSent.Remove( LockId.LockId );
					} 
				}

				// A lock that was already sent is sent again only when its NextLockTestTime is
				// later than the sent copy's; the clone then replaces the entry in LockStatusSent,
				// so the next comparison uses it.
				foreach (LockStatus LS in LockStatusList.Values) {
					LockStatus LSSent = null;
					if (LockStatusSent.TryGetValue( LS.LockId, out LSSent )) {
						if (LS.NextLockTestTime > LSSent.NextLockTestTime) {
							int LSSize = LS.ClassSize + 8;
							if (LSSize > BytesAvail) {
								LocksNotSentComplete = true;
								break;
							}
							LockStatus NewLS = LS.Clone();
							lss.Add( NewLS );
							BytesAvail -= LSSize;
							LockStatusSent[NewLS.LockId] = NewLS;
						}
					}
					else {
						// MultipleLocks and WebViewLocks are sent to maintain Locked Label in FPUI
						// Do not delete this code that sends locks to FPUI.
						if (AllLocks || 
							((( null != LS.BlockedUsers ) && ( Enumerable.Count( LS.BlockedUsers ) != 0 )) || 
							((LS.Flags& LockStatus.LockStatus_Flags.MultipleLocks) != 0))) { 

							// A lock never sent before is included only when AllLocks is set, when
							// BlockedUsers is non-empty, or when the MultipleLocks flag is set,
							// and it still has to fit the budget.
							int LSSize = LS.ClassSize + 8;
							if (LSSize > BytesAvail) {
								LocksNotSentComplete = true;
								break;
							}
							LockStatus NewLS = LS.Clone();
							lss.Add( NewLS );
							BytesAvail -= LSSize;
							LockStatusSent.Add( NewLS.LockId, NewLS );
						}
					}
				}

				// The copy gets the lock array and its bit only when at least one entry was
				// collected, so an empty change set leaves its LockStatuses null.
				if (lss.Count > 0) { 
					NewPubInfo.StatusChange |= StatusChangeFlags.LockStatuses;
					BytesAvail = BytesAvail - ClassSize;
					NewPubInfo.LockStatuses = lss.ToArray();
				}

				// The bit is cleared here only when every needed entry fitted; otherwise it stays
				// set, and LockStatusSent already records what went out, so the next call sends
				// only the rest.
				if (!LocksNotSentComplete) {
					StatusChange &= ~StatusChangeFlags.LockStatuses;
				}
				
			}

			// A pending bit with no array is turned into an empty array, so the copy can carry an
			// empty set under the bit; its size of 0 fits whenever the budget is above 0.
			if ((( StatusChange & StatusChangeFlags.FileActionStatuses ) != 0) && (FileActionStatuses == null)) {
				FileActionStatuses = new FileActionStatus[0];
			}
			// The array moves whole or not at all, sized as the sum of each item's ClassSize plus
			// 8; for example, three items of 50 cost 174.
			if (FileActionStatuses != null) {
				int FASSize = 0;
				for (int i = 0; i <= FileActionStatuses.GetUpperBound( 0 ); i++) {
					FASSize = FASSize + ( FileActionStatuses[i].ClassSize + 8 );
				}
				if (FASSize < BytesAvail) {
					NewPubInfo.FileActionStatuses = FileActionStatuses;
					NewPubInfo.StatusChange |= StatusChangeFlags.FileActionStatuses;
					FileActionStatuses = null;
					StatusChange &= ~StatusChangeFlags.FileActionStatuses;
					BytesAvail -= FASSize;
				}
			}

			if ((( StatusChange & StatusChangeFlags.PendingActions ) != 0) && (PendingActions == null)) {
				PendingActions = new FileActionStatus[0];
			}
			if (PendingActions != null) {
				int FASSize = 0;
				for (int i = 0; i <= PendingActions.GetUpperBound( 0 ); i++) {
					FASSize = FASSize + ( PendingActions[i].ClassSize + 8 );
				}
				if (FASSize < BytesAvail) {
					NewPubInfo.PendingActions = PendingActions;
					NewPubInfo.StatusChange |= StatusChangeFlags.PendingActions;
					PendingActions = null;
					StatusChange &= ~StatusChangeFlags.PendingActions;
					BytesAvail -= FASSize;
				}
			}


			if (( ( StatusChange & StatusChangeFlags.QueuedForRetry ) != 0) && (QueuedForRetry == null)) {
				QueuedForRetry = new string[0];
			}
			if(QueuedForRetry != null) {
				int QFRSize = 0;
				UTF8Encoding enc = new UTF8Encoding();
				for (int i = 0; i <= QueuedForRetry.GetUpperBound( 0 ); i++) {
					// Each string is charged 2 plus its UTF-8 byte count, and a null string counts
					// as empty; for example, "abc" costs 5.
					QFRSize = QFRSize + ( 2 + enc.GetByteCount( QueuedForRetry[i] ?? "" ) );
				}
				if (QFRSize < BytesAvail) {
					NewPubInfo.QueuedForRetry = QueuedForRetry;
					NewPubInfo.StatusChange |= StatusChangeFlags.QueuedForRetry;
					QueuedForRetry = null;
					StatusChange &= ~StatusChangeFlags.QueuedForRetry;
					BytesAvail -= QFRSize;
				}
			}

			// Refresh is cleared at the end whether or not the lock section ran, so only the first
			// call after a refresh wipes LockStatusSent and adds the Guid.Empty entry.
			StatusChange &= ~StatusChangeFlags.Refresh;

			return NewPubInfo;
		}

		/// <summary>
		/// Produces a multi-line trace: the header fields come first, then each non-null section
		/// after a blank line. Reading ClassSize here walks every section, and SerializedSize is
		/// computed only while SharedHelper.TraceSerializedSizes is set.
		/// </summary>
		public override string ToString() {
			var sb = new StringBuilder(2048);
			sb.Append("PublisherInfo ");
			sb.AppendFormat("PublisherType={0}, PublisherDetailLevel={1}", PublisherType.ToString(), PublisherDetailLevel.ToString());
			sb.Append(System.Environment.NewLine);
			sb.AppendFormat("    JobId={0}, ComServiceId={1}, JobDisplayId={2}", JobId.ToString(), ComServiceId.ToString(), JobDisplayId);
			sb.Append(System.Environment.NewLine);
			sb.AppendFormat("    ScheduleId={0}, DBGuid={1}", ScheduleId, DBGuid.ToString());
			sb.AppendFormat(", NumSystemUnresolvedAlerts={0:n0}", NumSystemUnresolvedAlerts);
			sb.Append(System.Environment.NewLine);
			sb.AppendFormat("    PublisherUserId={0}, PublisherMachine={1}",PublisherUserId, PublisherMachine);
			sb.AppendFormat( ", ClassSize={0:n0}, SendImmediately={1}", ClassSize, SendImmediately );
			sb.Append(System.Environment.NewLine);
			sb.AppendFormat( "    ClientVersion=0x{0:x}", ClientVersion );
			sb.AppendFormat( ", RequestId={0}", RequestId );
			if (SharedHelper.TraceSerializedSizes) {
				sb.AppendFormat( ", SerializedSize={0:n0}", SharedHelper.SerializedSize( this ) );
			}
			sb.Append( System.Environment.NewLine );
			sb.AppendFormat("    StatusChange={0}", StatusChange.ToString());
			sb.Append(System.Environment.NewLine);
			sb.AppendFormat("    Flags={0}, ViaServiceBus={1}, RuleSetId={2}", Flags.ToString(), ViaServiceBus, RuleSetId);
			sb.AppendFormat(", JobKey={0}", JobKey);
			// A null or empty ScanSubFolder or Messages adds no line.
			if ((ScanSubFolder ?? String.Empty).Length > 0) {
				sb.Append(System.Environment.NewLine);
				sb.AppendFormat("    ScanSubFolder={0}", ScanSubFolder);
			}
			if ((Messages ?? String.Empty).Length > 0) {
				sb.Append(System.Environment.NewLine);
				sb.AppendFormat("    Messages={0}", Messages);
			}

			if (RemoteToLocalScheduleId != null) {
				sb.Append( System.Environment.NewLine );
				sb.Append( System.Environment.NewLine );
				sb.Append( "RemoteToLocalScheduleId: " );
				// The unqualified DisplayDictionary call resolves through the using static import
				// of LandaRia.MELRADEXBase, the same method named explicitly for
				// PermissionsDictionary below.
				sb.Append( DisplayDictionary( RemoteToLocalScheduleId, true ) );
			}

			if (RemoteToLocalExecId != null) {
				sb.Append( System.Environment.NewLine );
				sb.Append( System.Environment.NewLine );
				sb.Append( "RemoteToLocalExecId: " );
				sb.Append( DisplayDictionary( RemoteToLocalExecId, true ) );
			}

			if (DBConnectInfo != null) {
				sb.Append( System.Environment.NewLine );
				sb.Append( System.Environment.NewLine );
				sb.Append( DBConnectInfo.ToString() );
			}

			if (PermissionsDictionary != null) {
				sb.Append( Environment.NewLine );
				sb.Append( Environment.NewLine );
				sb.Append( "PermissionsDictionary: " );
				sb.Append( MELRADEXBase.DisplayDictionary( PermissionsDictionary, false ) );
			}			

			if (JobStatus != null) {
				sb.Append( System.Environment.NewLine );
				sb.Append( System.Environment.NewLine );
				sb.Append( JobStatus.ToString() );
			}

			if (ObjectChange != null) {
				sb.Append( System.Environment.NewLine );
				sb.Append( System.Environment.NewLine );
				sb.Append( ObjectChange.ToString() );
			}

			if (ObjectChangeList != null) {
				bool First = true;
				foreach (var oc in ObjectChangeList) {
					sb.Append( System.Environment.NewLine );
					sb.Append( System.Environment.NewLine );
					if (First) {
						First = false;
						// The count heading is written once, before the first item.
						sb.AppendFormat("ObjectChangeList.Count={0:n0}", ObjectChangeList.Count );
						sb.Append( System.Environment.NewLine );
					}
					sb.Append( oc.ToString() );
				}
			}

			if (JobStatistics != null) {
				sb.Append( System.Environment.NewLine );
				sb.Append( System.Environment.NewLine );
				sb.Append( JobStatistics.ToString() );
			}

			if (JobStatisticsL != null) {
				sb.Append( System.Environment.NewLine );
				sb.Append( System.Environment.NewLine );
				sb.Append( JobStatisticsL.ToString() );
			}

			if (RelationStatistics != null) {
				sb.Append( System.Environment.NewLine );
				sb.Append( System.Environment.NewLine );
				sb.Append( "RelationStatistics " );
				sb.Append( RelationStatistics.ToString() );
			}

			if (FileActionStatuses != null) {
				sb.Append( System.Environment.NewLine );
				sb.Append( System.Environment.NewLine );
				sb.AppendFormat( "FileActionStatuses: ({0:n0} items)", FileActionStatuses.Count() );
				bool First = true;
				foreach (var FAS in FileActionStatuses) {
					if (First) {
						First = false;
					}
					else {
						sb.Append( System.Environment.NewLine );
					}
					sb.Append( System.Environment.NewLine );
					sb.Append( FAS.ToString() );
				}
			}

			if (PendingActions != null) {
				sb.Append( System.Environment.NewLine );
				sb.Append( System.Environment.NewLine );
				sb.AppendFormat( "PendingActions: ({0:n0} items)", PendingActions.Count() );
				bool First = true;
				foreach (var FAS in PendingActions) {
					if (First) {
						First = false;
					}
					else {
						sb.Append( System.Environment.NewLine );
					}
					sb.Append( System.Environment.NewLine );
					sb.Append( FAS.ToString() );
				}
			}

			if (QueuedForRetry != null) {
				sb.Append( System.Environment.NewLine );
				sb.Append( System.Environment.NewLine );
				sb.AppendFormat( "QueuedForRetry: ({0:n0} items)", QueuedForRetry.Count() );
				foreach (var s in QueuedForRetry) {
					sb.Append( System.Environment.NewLine );
					sb.Append( s );
				}
			}

			if (LockStatuses != null) {
				sb.Append( System.Environment.NewLine );
				sb.Append( System.Environment.NewLine );
				sb.AppendFormat( "LockStatuses: ({0:n0} items)", LockStatuses.Count() );
				bool First = true;
				foreach (var LS in LockStatuses) {
					if (First) {
						First = false;
					}
					else {
						sb.Append( System.Environment.NewLine );
					}
					sb.Append( System.Environment.NewLine );
					sb.Append( LS.ToString() );
				}
			}

			if (LockStatusList != null) {
				sb.Append( System.Environment.NewLine );
				sb.Append( System.Environment.NewLine );
				sb.AppendFormat( "LockStatusList: ({0:n0} items)", LockStatusList.Count );
				bool First = true;
				foreach (var LS in LockStatusList.Values) {
					if (First) {
						First = false;
					}
					else {
						sb.Append( System.Environment.NewLine );
					}
					sb.Append( System.Environment.NewLine );
					sb.Append( LS.ToString() );
				}
			}

			return sb.ToString();
		}

		/// <summary>
		/// An estimate of the serialized size, not a measurement. The fixed part is 28 + 8 + 136 +
		/// 96 = 268 bytes, plus 10 and the UTF-8 bytes of the five strings joined, where a null
		/// string joins as empty. Each section then adds its own estimate: 8 plus 20 per map entry,
		/// 40 per permission, and 8 per list or array item plus that item's ClassSize. For example,
		/// five two-byte strings and no sections give 268 + 10 + 10 = 288. MoveStatus charges its
		/// budget with the same formulas.
		/// </summary>
		public int ClassSize {
			get {
				int Size = 0;
				Size = 28;						// ScheduleId,ClientVersion,NumSystemUnresolvedAlerts,Flags,StatusChange,PublisherType,PublisherDetailLevel,JobStatus, SendImmediately
				Size = Size + 8;
				Size = Size + 136;
				Size = Size + 96;
				UTF8Encoding enc = new UTF8Encoding();
				Size = Size + ( 10 + enc.GetByteCount( JobDisplayId + PublisherUserId + PublisherMachine + ScanSubFolder + Messages ) );	// 10 = 2 (short string length) + 2 (lenghh string null term) + 2 0or4 (long string length) + 2 or4 long string null term
				if (RemoteToLocalScheduleId != null) { Size = Size + 8 + RemoteToLocalScheduleId.Count * 20; }
				if (RemoteToLocalExecId != null) { Size = Size + 8 + RemoteToLocalExecId.Count * 20; }
				if (DBConnectInfo != null) { Size = Size + DBConnectInfo.ClassSize; }

				if (PermissionsDictionary != null) { Size = Size + PermissionsDictionary.Count * 40; }

				if (JobStatus != null) { Size = Size + JobStatus.ClassSize; }
				if (ObjectChange != null) { Size = Size + ObjectChange.ClassSize; }
				if (ObjectChangeList != null) {
					Size = Size + 8 * ObjectChangeList.Count;
					foreach ( var oc in ObjectChangeList ) {
						Size = Size + oc.ClassSize;
					}
				}
				if (JobStatistics != null) { Size = Size + JobStatistics.ClassSize; }
				if (JobStatisticsL != null) { Size = Size + JobStatisticsL.ClassSize; }
				if (RelationStatistics != null) { Size = Size + RelationStatistics.ClassSize; }
				if (FileActionStatuses != null) {
					Size = Size + ( 8 * FileActionStatuses.Count() );
					foreach (var FAS in FileActionStatuses) {
						Size = Size + FAS.ClassSize;
					}
				}
				if (PendingActions != null) {
					Size = Size + ( 8 * PendingActions.Count() );
					foreach (var FAS in PendingActions) {
						Size = Size + FAS.ClassSize;
					}
				}
				if (QueuedForRetry != null) {
					Size = Size + 8 * QueuedForRetry.Length;
					for (int i = 0; i <= QueuedForRetry.GetUpperBound( 0 ); i++) {
						Size = Size + ( 2 + enc.GetByteCount( QueuedForRetry[i] ?? "" ) );
					}
				}
				if (LockStatuses != null) {
					Size = Size + ( 8 * LockStatuses.Count() );
					foreach (var Lock in LockStatuses) {
						Size = Size + ( Lock.ClassSize );
					}
				}

				return Size;
			}
		}

		/// <summary>
		/// Copies every section whatever StatusChange holds, leaves StatusChange as it is, and
		/// gives the copy a fresh RequestId; unlike Clone with flags, it also copies
		/// LockStatusList.
		/// </summary>
		public PublisherInfo Clone() {
			PublisherInfo NewPubInfo = null;

			NewPubInfo = (PublisherInfo)MemberwiseClone();
			NewPubInfo.RequestId = Guid.NewGuid();
			NewPubInfo.LockStatusList = null;

			if (DBConnectInfo != null) {
				NewPubInfo.DBConnectInfo = DBConnectInfo.Clone();
			}

			if (PermissionsDictionary != null)
			{
					NewPubInfo.PermissionsDictionary = new Dictionary<string, MELRADEXEnums.PermissionGrantedFlags>( PermissionsDictionary );
			}

			if (JobStatus != null) {
				NewPubInfo.JobStatus = JobStatus.Clone();
			}

			if (ObjectChange != null) {
				NewPubInfo.ObjectChange = ObjectChange.Clone();
			}

			if (ObjectChangeList != null) {
				NewPubInfo.ObjectChangeList = new List<ObjectChange>( ObjectChangeList.Count );
				foreach (var oc in ObjectChangeList) {
					NewPubInfo.ObjectChangeList.Add( oc.Clone() );
				}
			}

			if (JobStatistics != null) {
				NewPubInfo.JobStatistics = JobStatistics.Clone();
			}

			if (RelationStatistics != null) {
				NewPubInfo.RelationStatistics = RelationStatistics.Clone();
			}

			if (FileActionStatuses != null) {
				NewPubInfo.FileActionStatuses = new FileActionStatus[FileActionStatuses.GetUpperBound(0) + 1];
				for (int i = 0; i <= FileActionStatuses.GetUpperBound(0); i++) {
					NewPubInfo.FileActionStatuses[i] = FileActionStatuses[i].Clone();
				}
			}

			if (PendingActions != null) {
				NewPubInfo.PendingActions = new FileActionStatus[PendingActions.GetUpperBound(0) + 1];
				for (int i = 0; i <= PendingActions.GetUpperBound(0); i++) {
					NewPubInfo.PendingActions[i] = PendingActions[i].Clone();
				}
			}

			if (QueuedForRetry != null) {
				NewPubInfo.QueuedForRetry = new string[QueuedForRetry.GetUpperBound(0) + 1];
				for (int i = 0; i <= QueuedForRetry.GetUpperBound(0); i++) {
					NewPubInfo.QueuedForRetry[i] = QueuedForRetry[i];
				}
			}

			if (LockStatuses != null) {
				NewPubInfo.LockStatuses = new LockStatus[LockStatuses.GetUpperBound(0) + 1];
				for (int i = 0; i <= LockStatuses.GetUpperBound(0); i++) {
					NewPubInfo.LockStatuses[i] = LockStatuses[i].Clone();
				}
			}


			if (JobStatisticsL != null) {
				NewPubInfo.JobStatisticsL = JobStatisticsL.Clone();
			}

			if (LockStatusList != null) {
				// The dictionary is new, but its LockStatus values are the same instances as this
				// object's, not clones.
				NewPubInfo.LockStatusList = new Dictionary<Guid, LockStatus>( LockStatusList );
			}

			if (RemoteToLocalScheduleId != null) {
				NewPubInfo.RemoteToLocalScheduleId = new Dictionary<Guid, int>( RemoteToLocalScheduleId );
			}

			if (RemoteToLocalExecId != null) {
				NewPubInfo.RemoteToLocalExecId = new Dictionary<Guid, int>( RemoteToLocalExecId );
			}

			return NewPubInfo;
		}

	}

}
