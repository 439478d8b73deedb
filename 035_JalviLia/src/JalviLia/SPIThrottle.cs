namespace JalviLia
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Runtime.CompilerServices;
    using System.ServiceModel;
    using System.ServiceModel.Channels;
    using System.Threading;
    using System.Xml;
    using ZendaTec;
    using LandaRia;
    using SPIStdBaseWLib;
    using ElvaVo;
    using System.Text;
    using LogDetailLevels = ElvaVo.MELRADEXEnums.LogDetailLevels;

	public class SPIThrottle
	{

#region "Class Data"

		// Single instance of this class
		private static SPIThrottle	_cSPIThrottle	= null;
		public static SPIThrottle	cSPIThrottle
		{
			get {return _cSPIThrottle;}
		}

		public static MELRADEXBase.EnterExitTraceLevels RoutineTraceLevel
		{
			get {return _RoutineTraceLevel;}
		}
		
		// Start time of the current timer interval
		private double m_LastTimerStart;

		// Structure to hold the performance counter and adapter name
		private class PerfCounters
		{
			public string AdapterName { get; set; }
			public PerformanceCounter BytesPerSecond { get; set; }
		}

		// Holds transmission statistics
		private class TransmissionStats
		{
			public double LimitBytesPerMS { get; set; } // Limit Bytes per Millisecond
			public double LimitPercentOfNet { get; set; } = 1.0; // Limit as percent of network bandwidth
			public double LimitDynBytesPerMS { get; set; } // Limit Bytes per Millisecond
			public string LimitSource { get; set; }  // Which adapter name the limit comes from
			public double BytesInInterval { get; set; }
			public double CurrentBytesPerMS { get; set; }
			public double MaxBytesPerMS { get; set; }
			public Dictionary<Guid, TransmissionStatistics> TransStatsByTask { get; set; } = new Dictionary<Guid, TransmissionStatistics>();
			// The key is the endpoint name and the value is the EndpointStatsForJob.
			public Dictionary<string, EndpointStatsForJob> JobEndpointDict { get; set; }
			public double LastWriteStartTime { get; set; }
			public long LastWriteReadBytes { get; set; }
			public long TimedMsgNumber { get; set; }
			public string TimedMsgSessionId { get; set; }
			public double TimedMsgStart { get; set; }
			public long TimedMsgBytes { get; set; }
			public long TimedMsgReadBytes { get; set; }
			public long TimedMsgWriteBytes { get; set; }
			public double TimedMsgBytesMSAccum { get; set; }
			public int TimedMsgBytesCount { get; set; }

			// Statistics for a job or endpoint
			public TransmissionStatistics  TransStats { get; set; } = new TransmissionStatistics();
			
			public override string ToString()
			{
				StringBuilder sb = new StringBuilder(1024);
				sb.AppendFormat("TransmissionStats LimitKbps={0:n0}, LimitPercentOfNet={1:n0}%, LimitDynKbps={2:n0}", 
					this.LimitBytesPerMS * 8.0, this.LimitPercentOfNet * 100.0, this.LimitDynBytesPerMS * 8.0);
				sb.Append("\r\n");
				sb.AppendFormat("BytesInInterval={0:n0}, CurrentKbps={1:n0}, MaxKbps={2:n0}", 
					this.BytesInInterval, this.CurrentBytesPerMS * 8.0, this.MaxBytesPerMS * 8.0);
				// Append TransStats
				sb.Append("\r\n");
				sb.Append(this.TransStats.ToString());

				return sb.ToString();
			}

		}
		
		// Holds the endpoint statistics kept for each job.
		private class EndpointStatsForJob
		{
			// Holds the current calculated dynamic limit. If the limit is greater than 0,
			// it will delay a transmission to keep a limit at the percentage supplied of
			// the network bandwidth.
			public double LimitDynBytesPerMS { get; set; }
			// When this node sends a message into an endpoint, it stores the time it was sent.
			// When a message is sent back as a response, it can compare the response time 
			// against the time the message was sent to determine the data rate.
			public double LastWriteStartTime { get; set; }
			// When this node sends a message into an endpoint, it stores the amount read + written.
			// When a message is sent back as a response, it can compare the response size 
			// against the size of the sent message to determine the data rate.
			public long LastWriteReadBytes { get; set; }
			public double BytesInInterval { get; set; }
			public TransmissionStats EndpointData { get; set; }
		}

		// This Dictionary is used to hold the TransmissionStats indicating the most recent statistics for
		// each job.
		private Dictionary<Guid, TransmissionStats> m_TransStatsByJob = new Dictionary<Guid, TransmissionStats>();

		// This Dictionary is used to hold the TransmissionStats indicating the most recent statistics for
		// each endpoint.
		private Dictionary<string, TransmissionStats> m_TransStatsByEndpoint = new Dictionary<string,TransmissionStats>(256, StringComparer.OrdinalIgnoreCase);

		// Holds TransmissionStats for the entire System
		private TransmissionStats m_TransStatsForSystem = new TransmissionStats();
		
		// Holds minimum dynamic throttle to keep from totally stalling communications.
		private double m_SystemMinLimitBytesMS = 62.5;
		
		// Holds the timer used in scheduling
		[AccessedThroughProperty("m_Timer")]
		private System.Timers.Timer _m_Timer;
		private System.Timers.Timer m_Timer
		{
			[DebuggerNonUserCode()]
			get
			{
				return this._m_Timer;
			}
			// The setter moves the Elapsed handler from the old timer to the new one, so there is
			// never more than one subscription.
			[MethodImpl(MethodImplOptions.Synchronized), DebuggerNonUserCode()]
			set
			{
				if (this._m_Timer != null)
				{
					this._m_Timer.Elapsed -= new System.Timers.ElapsedEventHandler(this.m_Timer_Elapsed);
				}
				this._m_Timer = value;
				if (value != null)
				{
					this._m_Timer.Elapsed += new System.Timers.ElapsedEventHandler(this.m_Timer_Elapsed);
				}
			}
		}

		// Trace routine entry/exit with local log only
		private static MELRADEXBase.EnterExitTraceLevels _RoutineTraceLevel = MELRADEXBase.EnterExitTraceLevels.None;
		private const string ModuleName = "SPIThrottle";
		private static object m_LockObj = new object();
		internal static string BaseLogTaskId;
		
#endregion

#region "Private Methods"

		protected SPIThrottle(): base()
		{
		}
		
		// Add the TCP header overhead for each packet
		private int TCPTransmissionLoad (int DataLength)
		{
			int MaxMtuSize = 1460;
			int ControlSerivceHeaderSize = 114;
			
			// Adds one header of 114 bytes for every started 1460-byte segment. Example: 3000
			// bytes is 3 segments, so 3000 + 3 * 114 = 3342. A DataLength of 0 gives (−1 / 1460) +
			// 1 = 1 segment, so it returns 114. The checked context throws on overflow instead of
			// wrapping for lengths near int.MaxValue.
			return checked((((DataLength - 1) / MaxMtuSize) + 1) * ControlSerivceHeaderSize + DataLength);
		}

		internal void InitForClient()
		{
			// Initialize the throttle for use as the client portion of a control channel.
			// This method will conditionally set debugging. It is an alternative to calling InitializePerformanceCounters.
			if (MELRADEXBaseSource.cMELRADEX.DebugMode)
			{
				MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel |= (int)LogDetailLevels.T_0200;
			}

			if (
				(MELRADEXBaseSource.cMELRADEX.DebugMode)
				&&
				((MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel & (int)LogDetailLevels.T_0400) != 0)
			)
			{
				_RoutineTraceLevel = MELRADEXBase.EnterExitTraceLevels.O;
			}
		}

		public void InitializePerformanceCounters()
		{
			// Set up debugging and start the rate calculation timer

			int RetVal = 0;

			try
			{
				
				RetVal = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("SPIThrottle.InitializePerformanceCounters", MELRADEXBase.EnterExitTraceLevels.O);
				
				if (MELRADEXBaseSource.cMELRADEX.DebugMode)
				{
					// If set Detail Log to include throttle details
					MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel |= (int)LogDetailLevels.T_0200;
					_RoutineTraceLevel = MELRADEXBase.EnterExitTraceLevels.O;
				}
				
				if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
				{
					MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format(
						"DebugMode={0}, DetailLevel={1}", 
						MELRADEXBaseSource.cMELRADEX.DebugMode, 
						(LogDetailLevels)MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel), 
						true, true);
				}

			}
			catch (Exception ex)
			{
				MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex, "Performance Counters are probably corrupted. ");
			}
			finally
			{
				// The timer is started even if setup failed, so rate recalculation always runs.
				// Calling this again reuses the existing timer and only restarts its interval.
				lock (m_LockObj)
				{
					if (m_Timer == null)
					{
						// Set synchronization interval at 1000 ms
						m_Timer = new System.Timers.Timer(1000.0);
						m_Timer.AutoReset = false;
					}

					m_LastTimerStart = SPIBaseW.HighResTimer();
					m_Timer.Start();
				}

				MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RetVal);
			}
			
		}

		public void SaveJobInfo(Guid JobId, string JobDisplayId, double LimitBytesPerMS, double LimitPercentOfNet)
		{
			// Saves transmission information for a job

			TransmissionStats TransStats = null;

			try
			{
				lock (m_LockObj)
				{
					// If supplied JobId is Guid.Empty, then it is not associated with a job but is a general system
					// throttle setting.
					if (JobId == Guid.Empty)
					{
						TransStats = m_TransStatsForSystem;
					}
					else
					{
						if (m_TransStatsByJob.TryGetValue(JobId, out TransStats) == false)
						{
							// Adding new one
							TransStats = new TransmissionStats();
							TransStats.TransStats.JobId = JobId;
							TransStats.TransStats.JobJournalLogTaskId = JobDisplayId == null ? "" : JobDisplayId;
							// JobEndpointDict is keyed by machine name and holds the EndpointStatsForJob
							// for each endpoint of the job.
							TransStats.JobEndpointDict = new Dictionary<string, EndpointStatsForJob>(256, StringComparer.OrdinalIgnoreCase);
							m_TransStatsByJob.Add(JobId, TransStats);
						}
					}
				
					TransStats.TransStats.JobDisplayId = JobDisplayId == null ? "" : JobDisplayId;
					TransStats.LimitBytesPerMS = LimitBytesPerMS;
					TransStats.LimitPercentOfNet = LimitPercentOfNet; 
					// A percent of 0 is taken as 100%, meaning no dynamic limit. Any value below
					// 1.0 turns on the dynamic limit.
					if (TransStats.LimitPercentOfNet == 0.0)
					{
						TransStats.LimitPercentOfNet = 1.0;
					}
				}

				if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
				{
					MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(
						"SaveJobInfo: " + TransStats.ToString() + "\r\n" +
						string.Format("LogDetailLevels={0}", (LogDetailLevels)MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel),
						true,
						true);
				}

			}
			catch (Exception ex)
			{
				MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.Unknown, MELRADEXBase.EventCategory.Unknown, ex);
				throw;
			}
		}
		
		public void SaveJournalJobInfo(Guid JobId)
		{
			// Called from Journal Service when a journal file comes in
			
			int RetVal = 0;

			try
			{
				RetVal = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("SPIThrottle." + System.Reflection.MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.O);
				
				if (JobId == Guid.Empty)
				{
					if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
					{
						MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("JobId was not supplied."), true, true);
					}
				}
				else
				{
				
					TransmissionStats TransStats = null;
					lock (m_LockObj)
					{
						if (!m_TransStatsByJob.TryGetValue(JobId, out TransStats))
						{
							// Adding new one
							TransStats = new TransmissionStats();
							TransStats.TransStats.JobId = JobId;
							TransStats.TransStats.JobDisplayId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
							TransStats.JobEndpointDict = new Dictionary<string, EndpointStatsForJob>(256, StringComparer.OrdinalIgnoreCase);
							m_TransStatsByJob.Add(JobId, TransStats);
						}
				
						TransStats.TransStats.JobJournalLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
						// Journals are always out-bound so no limits. Set to zero to allow Reads to Fall through and not get throttled.
						TransStats.LimitBytesPerMS = 0;
						TransStats.LimitPercentOfNet = 1.0; // 100% of network speed
						if (TransStats.LimitPercentOfNet == 0.0)
						{
							TransStats.LimitPercentOfNet = 1.0;
						}
					}

					if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
					{
						MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(
							"SaveJobInfo: " + TransStats.ToString() + "\r\n" +
							string.Format("LogDetailLevels={0}", (LogDetailLevels)MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel),
							true,
							true);
					}
				
				}
			}
			catch (Exception ex)
			{
				MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
				throw;
			}
			finally
			{
				MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RetVal);
			}
		}

		public void ReleaseJob(Guid JobId)
		{
			// Releases resources for a job
			
			try
			{
				lock (m_LockObj)
				{
					TransmissionStats TransStats = null;
					if (m_TransStatsByJob.TryGetValue(JobId, out TransStats) == true)
					{
						// The job's endpoint entries point to shared endpoint stats. Clearing them
						// does not remove those endpoint stats.
						TransStats.TransStatsByTask.Clear();
						TransStats.JobEndpointDict.Clear();
						m_TransStatsByJob.Remove(JobId);
					}
				}

				if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
				{
					MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("SPIThrottle.ReleaseJob complete for JobId={0}", JobId), true, true);
				}
			}
			catch (Exception ex)
			{
				MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.Unknown, MELRADEXBase.EventCategory.Unknown, ex);
				throw;
			}

		}
		public void ReleaseTask(Guid TaskId, Guid JobId)
		{
			// Releases resources for a task
			
			try
			{
				lock (m_LockObj)
				{
					TransmissionStats TransStats = null;
					if (m_TransStatsByJob.TryGetValue(JobId, out TransStats) == true)
					{
						if (TransStats.TransStatsByTask.ContainsKey(TaskId))
						{
							TransStats.TransStatsByTask.Remove(TaskId);
						}
					}
				}

				if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
				{
					MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("SPIThrottle.ReleaseTask complete for JobId={0}, TaskId={1}", JobId, TaskId), true, true);
				}
			}
			catch (Exception ex)
			{
				MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.Unknown, MELRADEXBase.EventCategory.Unknown, ex);
				throw;
			}

		}
		
		public ZendaTec.TransmissionStatistics StatisticsForJob(Guid JobId)
		{
			// Returns Statistics
			ZendaTec.TransmissionStatistics RetVal = null;

			RetVal = new ZendaTec.TransmissionStatistics();
			RetVal.JobId = JobId;
			RetVal.JobDisplayId = "";
			RetVal.JobJournalLogTaskId = "";

			try
			{
				lock (m_LockObj)
				{
					TransmissionStats TransStats = null;
					// If supplied JobId is Guid.Empty, then it is not associated with a job but is a general system
					// throttle setting.
					if (JobId == Guid.Empty)
					{
						TransStats = m_TransStatsForSystem;
					}
					else
					{
                        if (m_TransStatsByJob.TryGetValue(JobId, out TransStats) == false)
                        {
                            // An unknown job returns an entry with zero counts and empty ids, not
                            // null.
                            return RetVal;
                        }
                    }

                    RetVal.JobDisplayId = TransStats.TransStats.JobDisplayId;
					RetVal.JobJournalLogTaskId = TransStats.TransStats.JobJournalLogTaskId;
					// Most of the throttle statistics are correct at the Job level. Assigns a zero Task level.
					RetVal.ReadCount = TransStats.TransStats.ReadCount;
					RetVal.ReadDataBytes = TransStats.TransStats.ReadDataBytes;
					RetVal.ReadEncodedBytes = TransStats.TransStats.ReadEncodedBytes;
					RetVal.URIPath = "";
					RetVal.WriteCount = TransStats.TransStats.WriteCount;
					RetVal.WriteDataBytes = TransStats.TransStats.WriteDataBytes;
					RetVal.WriteEncodedBytes = TransStats.TransStats.WriteEncodedBytes;
				}
			}
			catch (Exception ex)
			{
				MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.Unknown, MELRADEXBase.EventCategory.Unknown, ex);
				throw;
			}
			finally
			{
				if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
				{
					if (JobId == Guid.Empty)
					{
						MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("StatisticsForSystem: " + RetVal.ToString(), true, true);
					}
					else
					{
						MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("StatisticsForJob: " + RetVal.ToString(), true, true);
					}
				}
			}

            return RetVal;
        }

		/// <summary>
		/// Returns the transfer statistics and the current and maximum rates for an endpoint.
		/// </summary>
		public ZendaTec.TransmissionStatistics StatisticsForEndpoint(string MachineName, ref double CurrentBytesPerMS, ref double MaxBytesPerMS)
		{
			
			ZendaTec.TransmissionStatistics RetVal = null;

			int RetCode = 0;
			try
			{
				RetCode = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(ModuleName + ".StatisticsForEndpoint", MELRADEXBase.EnterExitTraceLevels.O);
				
				// Endpoint keys are already case-insensitive. Uppercasing makes the stored URIPath
				// consistent.
				MachineName = MachineName.ToUpperInvariant();
				
				RetVal = new ZendaTec.TransmissionStatistics();
				CurrentBytesPerMS = 0;
				MaxBytesPerMS = 0;
				RetVal.URIPath = MachineName;
				RetVal.JobDisplayId = "";
				RetVal.JobJournalLogTaskId = "";

				lock (m_LockObj)
				{
					SPIThrottle.TransmissionStats TransStats = null;
					if (m_TransStatsByEndpoint.TryGetValue(MachineName, out TransStats))
					{
						CurrentBytesPerMS = TransStats.CurrentBytesPerMS;
						MaxBytesPerMS = TransStats.MaxBytesPerMS;
						RetVal.ReadCount             = TransStats.TransStats.ReadCount;
						RetVal.ReadDataBytes         = TransStats.TransStats.ReadDataBytes;
						RetVal.ReadEncodedBytes      = TransStats.TransStats.ReadEncodedBytes;
						RetVal.WriteCount            = TransStats.TransStats.WriteCount;
						RetVal.WriteDataBytes        = TransStats.TransStats.WriteDataBytes;
						RetVal.WriteEncodedBytes     = TransStats.TransStats.WriteEncodedBytes;
					}
				}

				if ((MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive) && ((MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel & (int)LogDetailLevels.T_0200) != 0))
				{
					MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("StatisticsForEndpoint: " + RetVal.ToString(), true, true);
				}
				
			}
			catch (Exception ex)
			{
				MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.Unknown, MELRADEXBase.EventCategory.Unknown, ex);
				throw;
			}
			finally
			{
				MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RetCode);
			}
			
			return RetVal;
		}

		public ZendaTec.TransmissionStatistics StatisticsForTask(Guid TaskId, Guid JobId)
		{
			// Returns Statistics
			ZendaTec.TransmissionStatistics RetVal = null;

			RetVal = new ZendaTec.TransmissionStatistics();
			RetVal.JobDisplayId = "";
			RetVal.JobJournalLogTaskId = "";

			try
			{
				lock (m_LockObj)
				{
					TransmissionStats JobTransStats = null;
					if (m_TransStatsByJob.TryGetValue(JobId, out JobTransStats))
					{
						RetVal.JobDisplayId = JobTransStats.TransStats.JobDisplayId;
						RetVal.JobJournalLogTaskId = JobTransStats.TransStats.JobJournalLogTaskId;
						TransmissionStatistics TransStats = null;
						if (JobTransStats.TransStatsByTask.TryGetValue(TaskId, out TransStats))
						{
							RetVal.JobDisplayId = TransStats.JobDisplayId;
							RetVal.JobJournalLogTaskId = TransStats.JobJournalLogTaskId;
							RetVal.JobId = TransStats.JobId;
							RetVal.ReadCount = TransStats.ReadCount;
							RetVal.ReadDataBytes = TransStats.ReadDataBytes;
							RetVal.ReadEncodedBytes = TransStats.ReadEncodedBytes;
							RetVal.URIPath = "";
							RetVal.WriteCount = TransStats.WriteCount;
							RetVal.WriteDataBytes = TransStats.WriteDataBytes;
							RetVal.WriteEncodedBytes = TransStats.WriteEncodedBytes;
						}
					}
				}
			}
			catch (Exception ex)
			{
				MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.Unknown, MELRADEXBase.EventCategory.Unknown, ex);
				throw;
			}
			finally
			{
				if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive && ((MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel & (int)LogDetailLevels.T_0200) != 0))
				{
					MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("StatisticsForTask: " + RetVal.ToString(), true, true);
				}
			}

			return RetVal;
		}

		public void SaveConnectionInfo(string MachineName, double LimitBytesPerMS, double LimitPercentOfNet)
		{
			// Saves transmission information for an endpoint

			try
			{
				MachineName = MachineName.ToUpperInvariant();

				TransmissionStats TransStats = null;
				lock (m_LockObj)
				{
					if (m_TransStatsByEndpoint.TryGetValue(MachineName, out TransStats) == false)
					{
						// Adding new one
						TransStats = new TransmissionStats();
						TransStats.TransStats.URIPath = MachineName;
						TransStats.TransStats.JobDisplayId = "";
						// Setting limits creates an endpoint entry before any traffic, so the
						// limit is in force on the first write.
						TransStats.TransStats.JobJournalLogTaskId = "";
						m_TransStatsByEndpoint.Add(MachineName, TransStats);
					}

					TransStats.LimitBytesPerMS = LimitBytesPerMS;
					TransStats.LimitPercentOfNet = LimitPercentOfNet;
					if (TransStats.LimitPercentOfNet == 0.0)
					{
						TransStats.LimitPercentOfNet = 1.0;
					}
				}

				
				if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
				{
					MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("SaveConnectionInfo: " + TransStats.ToString(), true, true);
				}
				
			}
			catch (Exception ex)
			{
				MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.Unknown, MELRADEXBase.EventCategory.Unknown, ex);
				throw;
			}
		}
		
		internal void SaveReadStatistics(int EncodedBytesRead, Message Message, ref StringBuilder TraceMsg, ref LogDetailLevels LogDetailLevel, ref CountingEncoderBindingElement.ServiceTypes ServiceType)
		{
			// Update throttling statistics

			try
			{
				// Read counts include the TCP header overhead, so read and write totals are on the
				// same scale as the throttle limits.
				EncodedBytesRead = TCPTransmissionLoad(EncodedBytesRead);
				
				Guid JobId = MELRADEXMsgHeader<Guid>.ValueFromHeaders(Message.Headers, "JobId");
				Guid TaskId = MELRADEXMsgHeader<Guid>.ValueFromHeaders(Message.Headers, "TaskIdR");
				string DestMachine = MELRADEXMsgHeader<string>.ValueFromHeaders(Message.Headers, "SourceMachine");
				bool FilterTimed;
				// Empty and fault messages are not tied to an endpoint here. The branch below uses
				// this flag to handle them differently.
				if (Message.IsEmpty || Message.IsFault)
				{
					// Empty messages are typically ack messages.
					FilterTimed = false;
				}
				else
				{
					FilterTimed = true;
				}

				SPIThrottle.TransmissionStats JobSchedule = null;
				TransmissionStatistics TaskStats = null;
				SPIThrottle.TransmissionStats EndpointStats = null;
				bool TimedProcessed = false;
				string WorkingTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;

				lock (m_LockObj)
				{
					if (JobId != Guid.Empty)
					{
						if (m_TransStatsByJob.TryGetValue(JobId, out JobSchedule) == false)
						{
							// First saved for this JobId
							JobSchedule = new TransmissionStats();
							JobSchedule.TransStats.JobId = JobId;
							JobSchedule.TransStats.JobDisplayId = "";
							JobSchedule.TransStats.JobJournalLogTaskId = "";
							JobSchedule.LimitPercentOfNet = 1.0;
							JobSchedule.JobEndpointDict = new Dictionary<string, EndpointStatsForJob>(256, StringComparer.OrdinalIgnoreCase);
							m_TransStatsByJob.Add(JobId, JobSchedule);
						}

						{
							var withBlock = JobSchedule.TransStats;
							withBlock.ReadCount = withBlock.ReadCount + 1;
							withBlock.ReadEncodedBytes = withBlock.ReadEncodedBytes + EncodedBytesRead;
							// For the journal and file I/O services, log under the job's id instead of the task id.
							if ((MELRADEXBaseSource.cMELRADEX.MELRADEXProgramId == MELRADEXBase.MELRADEXProgramIds.JournalService) || (MELRADEXBaseSource.cMELRADEX.MELRADEXProgramId == MELRADEXBase.MELRADEXProgramIds.SPIFileIOServices))
							{
								if ((ServiceType == CountingEncoderBindingElement.ServiceTypes.FileIOService) && ((withBlock.JobDisplayId ?? "").Length > 0))
								{
									WorkingTaskId = JobSchedule.TransStats.JobDisplayId;
								}
								else if ((ServiceType == CountingEncoderBindingElement.ServiceTypes.JournalService) && ((withBlock.JobJournalLogTaskId ?? "").Length > 0))
								{
									WorkingTaskId = JobSchedule.TransStats.JobJournalLogTaskId;
								}
							}

							// ReadDataBytes gets the same encoded, overhead-adjusted count as
							// ReadEncodedBytes. No separate unencoded length is given for reads.
							withBlock.ReadDataBytes = withBlock.ReadDataBytes + EncodedBytesRead;
						}
						
						JobSchedule.BytesInInterval += EncodedBytesRead;

						if (TaskId != Guid.Empty)
						{
							if (JobSchedule.TransStatsByTask.TryGetValue(TaskId, out TaskStats) == false)
							{
								// First time reading this task
								TaskStats = new TransmissionStatistics();
								TaskStats.JobId = JobId;
								TaskStats.JobDisplayId = JobSchedule.TransStats.JobDisplayId;
								TaskStats.JobJournalLogTaskId = JobSchedule.TransStats.JobJournalLogTaskId;
								JobSchedule.TransStatsByTask.Add(TaskId, TaskStats);
							}

							{
								var withBlock = TaskStats;
								withBlock.ReadCount = withBlock.ReadCount + 1;
								withBlock.ReadEncodedBytes = withBlock.ReadEncodedBytes + EncodedBytesRead;
								withBlock.ReadDataBytes = withBlock.ReadDataBytes + EncodedBytesRead;
							}
							
						}
					}

					// System is always set
					{
						var withBlock = m_TransStatsForSystem.TransStats;
						withBlock.ReadCount = withBlock.ReadCount + 1;
						withBlock.ReadEncodedBytes = withBlock.ReadEncodedBytes + EncodedBytesRead;
						withBlock.ReadDataBytes = withBlock.ReadDataBytes + EncodedBytesRead;
					}

					m_TransStatsForSystem.BytesInInterval += EncodedBytesRead;

					{
						var withBlock1 = m_TransStatsForSystem;
						withBlock1.LastWriteReadBytes = withBlock1.LastWriteReadBytes + EncodedBytesRead;
					}
					
					// Empty or fault messages (typically acks) have no source endpoint to credit.
					// Their bytes go to every endpoint that has a timing in progress, so each
					// round trip includes the ack.
					if (!FilterTimed)
					{
						// Add the bytes to every endpoint that is running a timed message
						foreach (TransmissionStats TransStatsData in m_TransStatsByEndpoint.Values)
						{
							if (TransStatsData.TimedMsgNumber > 0)
							{
								EndpointStats = TransStatsData;
								// increment timed message read bytes if we are collecting counters.
								TransStatsData.LastWriteReadBytes = TransStatsData.LastWriteReadBytes + EncodedBytesRead;
								TimedProcessed = true;
							}
						}
					}
					else
					{
						// Track based on the source machine name.
						// Create the new stat block if needed and save to it
						if (DestMachine != null && DestMachine.Length > 0)
						{
							if (m_TransStatsByEndpoint.TryGetValue(DestMachine, out EndpointStats) == false)
							{
								// First saved for this SystemName
								EndpointStats = new TransmissionStats();
								EndpointStats.TransStats.URIPath = DestMachine;
								EndpointStats.TransStats.JobDisplayId = "";
								EndpointStats.TransStats.JobJournalLogTaskId = "";
								EndpointStats.LimitPercentOfNet = 1.0;
								m_TransStatsByEndpoint.Add(DestMachine, EndpointStats);
							}

							{
								var withBlock2 = EndpointStats.TransStats;
								withBlock2.ReadCount = withBlock2.ReadCount + 1;
								withBlock2.ReadEncodedBytes = withBlock2.ReadEncodedBytes + EncodedBytesRead;
								withBlock2.ReadDataBytes = withBlock2.ReadDataBytes + EncodedBytesRead;
							}
							EndpointStats.BytesInInterval += EncodedBytesRead;
							
							{
								var withBlock3 = EndpointStats;
								withBlock3.LastWriteReadBytes = withBlock3.LastWriteReadBytes + EncodedBytesRead;
							}
							
							if (JobSchedule != null)
							{
								// Also create based on service machine name limits
								EndpointStatsForJob EndpointStatsForJob = null;
								if (JobSchedule.JobEndpointDict.TryGetValue(DestMachine, out EndpointStatsForJob) == false)
								{
									EndpointStatsForJob = new EndpointStatsForJob();
									EndpointStatsForJob.EndpointData = EndpointStats;
									JobSchedule.JobEndpointDict.Add(DestMachine, EndpointStatsForJob);
								}

								EndpointStatsForJob.BytesInInterval += EncodedBytesRead;
								EndpointStatsForJob.LastWriteReadBytes = EndpointStatsForJob.LastWriteReadBytes + EncodedBytesRead;
							}

							if (EndpointStats.TimedMsgNumber > 0)
							{
								// increment timed message read bytes if we are collecting counters.
								TimedProcessed = true;
							}
						} // DestMachine.Length > 0
					}
				}

				// LogTaskId is changed for the calling thread's logging context and is not
				// restored here.
				if ((WorkingTaskId ?? "").Length > 0)
				{
					MELRADEXBaseSource.cMELRADEX.LogTaskId = WorkingTaskId;
					// during a logging session we need to show how many bytes are being processed for each service
					if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
					{
						TraceMsg = new StringBuilder(2048);
						LogDetailLevel = (LogDetailLevels)MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel;
					}
				}
				else
				{
					if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
					{
						TraceMsg = new StringBuilder(2048);
						LogDetailLevel = (LogDetailLevels)MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel;
					}
				}

				if (TraceMsg != null)
				{
					// If we're logging and the new source leve is set enough...
					if (JobSchedule != null)
					{
						if (TraceMsg.Length > 0)
						{
							TraceMsg.Append("\r\n");
						}
						TraceMsg.Append("SPIThrottle.SaveReadStatistics");
						TraceMsg.AppendFormat(" JobId={0}", JobId.ToString());
						TraceMsg.AppendFormat(", EncodedBytesRead={0:n0}", EncodedBytesRead);
						TraceMsg.AppendFormat(", Total Job Reads={0:n0}", JobSchedule.TransStats.ReadCount);
						TraceMsg.AppendFormat(", Total Job Read Bytes={0}", MELRADEXBaseSource.cMELRADEX.MELRADEX_FormatByteCount(JobSchedule.TransStats.ReadEncodedBytes));
					}
					
					if (TaskStats != null)
					{
						if (TraceMsg.Length > 0)
						{
							TraceMsg.Append("\r\n");
						}
						TraceMsg.Append("SPIThrottle.SaveReadStatistics");
						TraceMsg.AppendFormat(" TaskId={0}", TaskId.ToString());
						TraceMsg.AppendFormat(", EncodedBytesRead={0:n0}", EncodedBytesRead);
						TraceMsg.AppendFormat(", Total Task Reads={0:n0}", TaskStats.ReadCount);
						TraceMsg.AppendFormat(", Total Task Read Bytes={0}", MELRADEXBaseSource.cMELRADEX.MELRADEX_FormatByteCount(TaskStats.ReadEncodedBytes));
					}

					if (EndpointStats != null)
					{
						if (TraceMsg.Length > 0)
						{
							TraceMsg.Append("\r\n");
						}
						TraceMsg.Append("SPIThrottle.SaveReadStatistics");
						TraceMsg.AppendFormat(" Machine={0}", DestMachine);
						TraceMsg.AppendFormat(", EncodedBytesRead={0:n0}", EncodedBytesRead);
						TraceMsg.AppendFormat(", Total Endpoint Reads={0:n0}", EndpointStats.TransStats.ReadCount);
						TraceMsg.AppendFormat(", Total Endpoint Read Bytes={0}", MELRADEXBaseSource.cMELRADEX.MELRADEX_FormatByteCount(EndpointStats.TransStats.ReadEncodedBytes));
					}

					if (TraceMsg.Length > 0)
					{
						TraceMsg.Append("\r\n");
					}
					TraceMsg.Append("SPIThrottle.SaveReadStatistics");
					TraceMsg.AppendFormat(" EncodedBytesRead={0:n0}", EncodedBytesRead);
					TraceMsg.AppendFormat(", Total System Reads={0:n0}", m_TransStatsForSystem.TransStats.ReadCount);
					TraceMsg.AppendFormat(", Total System Read Bytes={0}", MELRADEXBaseSource.cMELRADEX.MELRADEX_FormatByteCount(m_TransStatsForSystem.TransStats.ReadEncodedBytes));
					TraceMsg.AppendFormat(", TransStatsByJob.Count={0:n0}", m_TransStatsByJob.Count);
				}

				if (TimedProcessed)
				{
					this.ProcessTimedBlock(EndpointStats, Message, TraceMsg, LogDetailLevel, EncodedBytesRead);
				}

			}
			catch (Exception ex)
			{
				// Any failure while counting forces debug mode and starts the log before the error
				// is recorded and rethrown.
				MELRADEXBaseSource.cMELRADEX.DebugMode = true;
				MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogStart(true, true, 0);
				MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.Unknown, MELRADEXBase.EventCategory.Unknown, ex);
				throw;
			}
			finally
			{
				if (TraceMsg != null)
				{
					TraceMessageHeaders(Message, TraceMsg, LogDetailLevel, "r:");
				}
			}
		}
		
		/// <summary>
		/// Expects a non-null EndpointStats. It is only called when TimedProcessed is set, and that
		/// happens only after an endpoint entry was assigned.
		/// </summary>
		private void ProcessTimedBlock(SPIThrottle.TransmissionStats EndpointStats, Message Message, StringBuilder TraceMsg, LogDetailLevels LogDetailLevel, int EncodedBytesRead)
		{
			// If the received messages acknowledges a whole number or more messages that have been written to MessageQueue, then
			// the TimedMsgNumber is used to figure the roundtrip time and the MaxBytesPerMS is adjusted if appropriate. After the 
			// timing is complete, the TimedMsgNumber is cleared so a processed slot opens up for another message to start a timed sequence.
			
			bool KeepTiming = false;
			try
			{
				// Include the response that is being read to try to account for total round trip timing of the message.
				EndpointStats.TimedMsgReadBytes += EncodedBytesRead;
				
				// Figure out if we should track this as a timed message
				long LowMsgNum = 0;
				string AckSession = null;
				long MsgNum = GetSeqAck(Message, ref LowMsgNum, ref AckSession, "r:");
                double MessageDuration = SPIBaseW.HighResTimer() - EndpointStats.TimedMsgStart;
                // The acknowledgement has to cover the timed message and belong to the same
                // reliable session. Otherwise the timing stays open for a later ack.
                if (MsgNum < EndpointStats.TimedMsgNumber || AckSession != EndpointStats.TimedMsgSessionId)
                {
                    // A timing past the 1000 ms scope can give no measurement, so it is not kept.
                    KeepTiming = MessageDuration <= 1000.0;
                    return;
                }

                // We have a hit, figure out how many KBytes/sec the transmission was at
				// Make sure the time isn't outside of the desired scope, or the calculate would be too
				// inaccurate for purposes of throttling.
                if (((LowMsgNum > EndpointStats.TimedMsgNumber) || (MessageDuration > 1000.0)))
                {
                    EndpointStats.TimedMsgNumber = 0L;
                    return;
                }

                // The bytes of every message covered by the ack are counted as the size of the
                // timed message, plus the response bytes read. Example: 50,000 bytes with ack 10
                // covering timed 8 counts 3 messages, so 150,000 + 2,000 read bytes in 100 ms
                // gives 1,520 bytes/ms.
                var BytesPerMS = (double)((EndpointStats.TimedMsgBytes * (MsgNum - EndpointStats.TimedMsgNumber + 1)) + EndpointStats.TimedMsgReadBytes) / MessageDuration;
				EndpointStats.TimedMsgBytesMSAccum += BytesPerMS;
				EndpointStats.TimedMsgBytesCount += 1;
				if (BytesPerMS > EndpointStats.MaxBytesPerMS)
				{
					EndpointStats.MaxBytesPerMS = BytesPerMS;
					if ((TraceMsg != null) && (((int)LogDetailLevel & (int)LogDetailLevels.T_0200) != 0))
					{
						TraceMsg.Append("\r\n");
						TraceMsg.Append(string.Format("TimedBlock New MaxKbps={0:n0}, TimedMsgNumber={1:n0}, AckHigh={2:n0}, Endpoint={3}, TimedMsgBytesCount={4:n0}, MessageDuration={5:n3}, TimedMsgBytes={6:n0}, TimedMsgReadBytes={7:n0}, TimedMsgWriteBytes={8:n0}",
							EndpointStats.MaxBytesPerMS * 8.0, EndpointStats.TimedMsgNumber, MsgNum, EndpointStats.TransStats.URIPath, EndpointStats.TimedMsgBytesCount, MessageDuration, EndpointStats.TimedMsgBytes, EndpointStats.TimedMsgReadBytes, EndpointStats.TimedMsgWriteBytes));
					}
				}
				else if ((TraceMsg != null) && (((int)LogDetailLevel & (int)LogDetailLevels.T_0200) != 0))
				{
					TraceMsg.Append("\r\n");
					TraceMsg.Append(string.Format("TimedBlock Kbps={0:n0}, TimedMsgNumber={1:n0}, AckHigh={2:n0}, Endpoint={3}, TimedMsgBytesCount={4:n0}, MessageDuration={5:n3}, TimedMsgBytes={6:n0}, TimedMsgReadBytes={7:n0}, TimedMsgWriteBytes={8:n0}",
						BytesPerMS * 8.0, EndpointStats.TimedMsgNumber, MsgNum, EndpointStats.TransStats.URIPath, EndpointStats.TimedMsgBytesCount, MessageDuration, EndpointStats.TimedMsgBytes, EndpointStats.TimedMsgReadBytes, EndpointStats.TimedMsgWriteBytes));
				}
				
				// And track information on the whole
				m_TransStatsForSystem.TimedMsgBytesMSAccum += BytesPerMS;
				m_TransStatsForSystem.TimedMsgBytesCount += 1;
				if (BytesPerMS > m_TransStatsForSystem.MaxBytesPerMS)
				{
					m_TransStatsForSystem.MaxBytesPerMS = BytesPerMS;
					if ((TraceMsg != null) && (((int)LogDetailLevel & (int)LogDetailLevels.T_0200) != 0))
					{
						TraceMsg.Append("\r\n");
						TraceMsg.Append(string.Format("TimedBlock New System MaxKbps={0:n0}", m_TransStatsForSystem.MaxBytesPerMS * 8.0));
					}
				}
			}
			catch (Exception ex)
			{
				MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "Unexpected error in SPIThrottle.ProcessTimedBlock", false, -1, false, MELRADEXBase.EventSeverity.Unknown, MELRADEXBase.EventCategory.Unknown, ex);
			}
			finally
			{
				// The slot is cleared after a measurement, an error or an out-of-scope ack, so the
				// next large write can start a new timing. It stays open for a later covering ack.
				if (!KeepTiming)
				{
					EndpointStats.TimedMsgNumber = 0L;
				}
			}
		}

		internal void SaveWriteStatistics(int EncodedBytesWritten, Message Message, int UnencodedLength, ref StringBuilder TraceMsg, ref LogDetailLevels LogDetailLevel
			, ref CountingEncoderBindingElement.ServiceTypes ServiceType, int MaxMessageSize)
		{
			// Update throttling statistics

			try
			{
				EncodedBytesWritten = TCPTransmissionLoad(EncodedBytesWritten);
				Guid JobId = MELRADEXMsgHeader<Guid>.ValueFromHeaders(Message.Headers, "JobId");
				Guid TaskId = MELRADEXMsgHeader<Guid>.ValueFromHeaders(Message.Headers, "TaskId");
				string DestMachine = MELRADEXMsgHeader<string>.ValueFromHeaders(Message.Headers, "DestMachine");
				string AckSession = null;
				long MessageNumber = GetMessageNumber(Message, ref AckSession, "");
				bool FilterTimed;
				if ((Message.IsEmpty == true) || (Message.IsFault == true))
				{
					// Don't throttle empty messages - these are typically ack messages
					FilterTimed = false;
				}
				else
				{
					FilterTimed = true;
				}

				SPIThrottle.TransmissionStats JobSchedule = null;
				TransmissionStatistics TaskStats = null;
				bool AddedNewTransStats = false;
				SPIThrottle.TransmissionStats EndpointStats = null;
				double CurrentTimer = 0.0;
				double SleepInterval = 0.0;
				CurrentTimer = SPIBaseW.HighResTimer();
				string WorkingTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
				double LastWrite;
				long LastRead;
				
				lock (m_LockObj)
				{
					if (JobId != Guid.Empty)
					{
						if (m_TransStatsByJob.TryGetValue(JobId, out JobSchedule) == false)
						{
							// First saved for this JobId
							JobSchedule = new TransmissionStats();
							JobSchedule.TransStats.JobId = JobId;
							JobSchedule.TransStats.JobDisplayId = "";
							JobSchedule.TransStats.JobJournalLogTaskId = "";
							JobSchedule.LimitPercentOfNet = 1.0;
							JobSchedule.JobEndpointDict = new Dictionary<string, EndpointStatsForJob>(256, StringComparer.OrdinalIgnoreCase);
							m_TransStatsByJob.Add(JobId, JobSchedule);
						}

						{
							var withBlock = JobSchedule.TransStats;
							withBlock.WriteCount = withBlock.WriteCount + 1;
							withBlock.WriteEncodedBytes = withBlock.WriteEncodedBytes + EncodedBytesWritten;
							withBlock.WriteDataBytes = withBlock.WriteDataBytes + UnencodedLength;
							if ((MELRADEXBaseSource.cMELRADEX.MELRADEXProgramId == MELRADEXBase.MELRADEXProgramIds.JournalService) || (MELRADEXBaseSource.cMELRADEX.MELRADEXProgramId == MELRADEXBase.MELRADEXProgramIds.SPIFileIOServices))
							{
								if ((ServiceType == CountingEncoderBindingElement.ServiceTypes.FileIOService) && (withBlock.JobDisplayId ?? "").Length > 0)
								{
									WorkingTaskId = JobSchedule.TransStats.JobDisplayId;
								}
								else if ((ServiceType == CountingEncoderBindingElement.ServiceTypes.JournalService) && (withBlock.JobJournalLogTaskId ?? "").Length > 0)
								{
									WorkingTaskId = JobSchedule.TransStats.JobJournalLogTaskId;
								}
							}
						}
						
						JobSchedule.BytesInInterval += EncodedBytesWritten;
						if (TaskId != Guid.Empty)
						{
							if (JobSchedule.TransStatsByTask.TryGetValue(TaskId, out TaskStats) == false)
							{
								// First time writing this task
								TaskStats = new TransmissionStatistics();
								TaskStats.JobId = JobId;
								TaskStats.JobDisplayId = JobSchedule.TransStats.JobDisplayId;
								TaskStats.JobJournalLogTaskId = JobSchedule.TransStats.JobJournalLogTaskId;
								JobSchedule.TransStatsByTask.Add(TaskId, TaskStats);
								AddedNewTransStats = true;
							}

							{
								var withBlock1 = TaskStats;
								withBlock1.WriteCount = withBlock1.WriteCount + 1;
								withBlock1.WriteEncodedBytes = withBlock1.WriteEncodedBytes + EncodedBytesWritten;
								withBlock1.WriteDataBytes = withBlock1.WriteDataBytes + UnencodedLength;
							}
						}
					}

					// System is always set
					{
						var withBlock2 = m_TransStatsForSystem.TransStats;
						withBlock2.WriteCount = withBlock2.WriteCount + 1;
						withBlock2.WriteEncodedBytes = withBlock2.WriteEncodedBytes + EncodedBytesWritten;
						withBlock2.WriteDataBytes = withBlock2.WriteDataBytes + UnencodedLength;
					}
					
					m_TransStatsForSystem.BytesInInterval += EncodedBytesWritten;

					// Track based on service machine name limits
					if (DestMachine == null)
					{
						DestMachine = "";
					}
					// Empty and fault messages are left out of per-endpoint counts and timing.
					// They are still counted at job, task and system level above.
					if (FilterTimed && DestMachine.Length > 0)
					{
						if (m_TransStatsByEndpoint.TryGetValue(DestMachine, out EndpointStats) == false)
						{
							// First saved for this DestMachine
							EndpointStats = new TransmissionStats();
							EndpointStats.TransStats.URIPath = DestMachine;
							EndpointStats.TransStats.JobDisplayId = "";
							EndpointStats.TransStats.JobJournalLogTaskId = "";
							EndpointStats.LimitPercentOfNet = 1.0;
							m_TransStatsByEndpoint.Add(DestMachine, EndpointStats);
						}

						{
							var withBlock3 = EndpointStats.TransStats;
							withBlock3.WriteCount = withBlock3.WriteCount + 1;
							withBlock3.WriteEncodedBytes = withBlock3.WriteEncodedBytes + EncodedBytesWritten;
							withBlock3.WriteDataBytes = withBlock3.WriteDataBytes + UnencodedLength;
						}

						EndpointStats.BytesInInterval += EncodedBytesWritten;

						if (JobSchedule != null)
						{
							// Also create based on service machine name limits
							EndpointStatsForJob EndpointStatsForJob = null;
							if (JobSchedule.JobEndpointDict.TryGetValue(DestMachine, out EndpointStatsForJob) == false)
							{
								EndpointStatsForJob = new EndpointStatsForJob();
								EndpointStatsForJob.EndpointData = EndpointStats;
								JobSchedule.JobEndpointDict.Add(DestMachine, EndpointStatsForJob);
							}

							EndpointStatsForJob.BytesInInterval += EncodedBytesWritten;
						}

						// Only one timed message per endpoint is in flight at a time. While it
						// runs, later writes are added so the measured rate covers all data sent
						// during the round trip.
						if (EndpointStats.TimedMsgNumber > 0)
						{
							// If we are already running a timed test, include writes in the resulting time calculation.
							EndpointStats.TimedMsgWriteBytes = EndpointStats.TimedMsgWriteBytes + EncodedBytesWritten;
						}
						else 
						{
							// Check to see if we should start a timed test to throttle the outgoing messages.
							if (
								(EndpointStats.LimitPercentOfNet < 1.0) || ((JobSchedule != null) && (JobSchedule.LimitPercentOfNet < 1.0)) || (m_TransStatsForSystem.LimitPercentOfNet < 1.0)
							)
							{
								// Only writes of at least 40,000 bytes (after the header overhead)
								// are timed. Smaller messages would give round-trip times
								// dominated by latency rather than bandwidth.
								if (EncodedBytesWritten >= 40000)
								{
									EndpointStats.TimedMsgNumber = MessageNumber;
									EndpointStats.TimedMsgSessionId = AckSession;
									// GetMessageNumber returns 0 when there is no
									// reliable-messaging Sequence header. In that case
									// TimedMsgNumber stays 0 and no timing starts.
									if (EndpointStats.TimedMsgNumber > 0)
									{
										EndpointStats.TimedMsgStart = CurrentTimer;
										EndpointStats.TimedMsgBytes = EncodedBytesWritten;
										EndpointStats.TimedMsgWriteBytes = EncodedBytesWritten;
										EndpointStats.TimedMsgReadBytes = 0L;
									}
								}
							}
						}
					}
				}

				if ((WorkingTaskId ?? "").Length > 0)
				{
					MELRADEXBaseSource.cMELRADEX.LogTaskId = WorkingTaskId;
					if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
					{
						TraceMsg = new StringBuilder(2048);
						LogDetailLevel = (LogDetailLevels)MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel;
					}
				}
				else
				{
					if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
					{
						TraceMsg = new StringBuilder(2048);
						LogDetailLevel = (LogDetailLevels)MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel;
					}
				}
				
				// An oversized message forces detailed logging on and dumps the wrap trace, even
				// if logging was off. This raises the shared detail level for all later traffic.
				if (EncodedBytesWritten > MaxMessageSize)
				{
					if (TraceMsg == null)
					{
						TraceMsg = new System.Text.StringBuilder(2048);
					}
					MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel |= (int)LogDetailLevels.T_0400;
					if (!(MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive))
					{
						MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogStart(true, true, 1000);
					}
					TraceMsg.Append(Environment.NewLine);
					TraceMsg.AppendFormat("*** _Warning: MaxMessageSize={0:n0} Exceeded", MaxMessageSize);
					MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DumpWrapTrace(false);
				}

				if (JobSchedule != null)
				{
					// Throttle based on job level...

					{
						EndpointStatsForJob EndpointStatsForJob = null;
						if (EndpointStats != null)
						{
							JobSchedule.JobEndpointDict.TryGetValue(DestMachine, out EndpointStatsForJob);
						}
						
						if (EndpointStatsForJob != null)
						{
							LastWrite = EndpointStatsForJob.LastWriteStartTime;
							LastRead = EndpointStatsForJob.LastWriteReadBytes;
							// Note the reliance on JobId even though there is also a LimitSource.
							// This will cause the limit to track with the job for this endpoint.
							this.ThrottleWrite(EncodedBytesWritten, JobSchedule.LimitBytesPerMS, EndpointStatsForJob.LimitDynBytesPerMS, ref LastWrite, ref LastRead, EndpointStatsForJob.BytesInInterval,
								JobSchedule.TransStats.JobId, DestMachine, TraceMsg, LogDetailLevel, CurrentTimer, ref SleepInterval);
							EndpointStatsForJob.LastWriteReadBytes = LastRead;
							EndpointStatsForJob.LastWriteStartTime = LastWrite;
							JobSchedule.LastWriteStartTime = 0;
							JobSchedule.LastWriteReadBytes = 0;
						}
						else
						{
							LastWrite = JobSchedule.LastWriteStartTime;
							LastRead = JobSchedule.LastWriteReadBytes;
							// Note the reliance on JobId even though there is also a LimitSource.
							// This will cause the limit to track with the job for this endpoint.
							this.ThrottleWrite(EncodedBytesWritten, JobSchedule.LimitBytesPerMS, JobSchedule.LimitDynBytesPerMS, ref LastWrite, ref LastRead, JobSchedule.BytesInInterval,
								JobSchedule.TransStats.JobId, JobSchedule.TransStats.URIPath, TraceMsg, LogDetailLevel, CurrentTimer, ref SleepInterval);
							JobSchedule.LastWriteReadBytes = LastRead;
							JobSchedule.LastWriteStartTime = LastWrite;
						}
					}
				}

				if (EndpointStats != null)
				{
					// Throttle based on endpoint level...

					LastWrite = EndpointStats.LastWriteStartTime;
					LastRead = EndpointStats.LastWriteReadBytes;
					// Note the reliance on the URIPath even if there is also a LimitSource.
					// This will cause the limit to track with traffic in general against the specified endpoint.
					// Provides a limit by service machine name.
					this.ThrottleWrite(EncodedBytesWritten, EndpointStats.LimitBytesPerMS, EndpointStats.LimitDynBytesPerMS, ref LastWrite, ref LastRead, EndpointStats.BytesInInterval,
						EndpointStats.TransStats.JobId, EndpointStats.TransStats.URIPath, TraceMsg, LogDetailLevel, CurrentTimer, ref SleepInterval);
					EndpointStats.LastWriteReadBytes = LastRead;
					EndpointStats.LastWriteStartTime = LastWrite;

				}

				LastWrite = m_TransStatsForSystem.LastWriteStartTime;
				LastRead = m_TransStatsForSystem.LastWriteReadBytes;
				// An overall system than can be set to limit the traffic generated
				this.ThrottleWrite(EncodedBytesWritten, m_TransStatsForSystem.LimitBytesPerMS, m_TransStatsForSystem.LimitDynBytesPerMS, ref LastWrite, ref LastRead, m_TransStatsForSystem.BytesInInterval,
					m_TransStatsForSystem.TransStats.JobId, m_TransStatsForSystem.TransStats.URIPath, TraceMsg, LogDetailLevel, CurrentTimer, ref SleepInterval);
				m_TransStatsForSystem.LastWriteReadBytes = LastRead;
				m_TransStatsForSystem.LastWriteStartTime = LastWrite;

				if (TraceMsg != null)
				{
					// If we're logging and the new source leve is set enough...
					// Captue the data who's source was the WriteChannel side of the TCP connection
					if (JobSchedule != null)
					{
						TraceMsg.Append("\r\n");
						TraceMsg.Append("SPIThrottle.SaveWriteStatistics");
						TraceMsg.AppendFormat(" JobId={0}", JobId.ToString());
						TraceMsg.AppendFormat(", EncodedBytesWritten={0:n0}", EncodedBytesWritten);
						TraceMsg.AppendFormat(", Total Job Writes={0:n0}", JobSchedule.TransStats.WriteCount);
						TraceMsg.AppendFormat(", Total Job Write Bytes={0}", MELRADEXBaseSource.cMELRADEX.MELRADEX_FormatByteCount(JobSchedule.TransStats.WriteEncodedBytes));
						TraceMsg.AppendFormat(", TransStatsByTask.Count={0:n0}", JobSchedule.TransStatsByTask.Count);
					}
					
					if (TaskStats != null)
					{
						TraceMsg.Append("\r\n");
						if (AddedNewTransStats)
						{
							TraceMsg.Append("New Task Statistics added for job.");
							TraceMsg.Append("\r\n");
						}
						TraceMsg.Append("SPIThrottle.SaveWriteStatistics");
						TraceMsg.AppendFormat(" TaskId={0}", TaskId.ToString());
						TraceMsg.AppendFormat(", EncodedBytesWritten={0:n0}", EncodedBytesWritten);
						TraceMsg.AppendFormat(", Total Task Writes={0:n0}", TaskStats.WriteCount);
						TraceMsg.AppendFormat(", Total Task Write Bytes={0}", MELRADEXBaseSource.cMELRADEX.MELRADEX_FormatByteCount(TaskStats.WriteEncodedBytes));
					}

					if (EndpointStats != null)
					{
						TraceMsg.Append("\r\n");
						TraceMsg.Append("SPIThrottle.SaveWriteStatistics");
						TraceMsg.AppendFormat(" Machine={0}", DestMachine);
						TraceMsg.AppendFormat(", EncodedBytesWritten={0:n0}", EncodedBytesWritten);
						TraceMsg.AppendFormat(", Total Endpoint Writes={0:n0}", EndpointStats.TransStats.WriteCount);
						TraceMsg.AppendFormat(", Total Endpoint Write Bytes={0}", MELRADEXBaseSource.cMELRADEX.MELRADEX_FormatByteCount(EndpointStats.TransStats.WriteEncodedBytes));
						TraceMsg.AppendFormat(", MessageNumber={0:n0}", MessageNumber);
					}

					TraceMsg.Append("\r\n");
					TraceMsg.Append("SPIThrottle.SaveWriteStatistics");
					TraceMsg.Append(" AgentTotals");
					TraceMsg.AppendFormat(" EncodedBytesWritten={0:n0}", EncodedBytesWritten);
					TraceMsg.AppendFormat(", Total System Writes={0:n0}", m_TransStatsForSystem.TransStats.WriteCount);
					TraceMsg.AppendFormat(", Total System Write Bytes={0}", MELRADEXBaseSource.cMELRADEX.MELRADEX_FormatByteCount(m_TransStatsForSystem.TransStats.WriteEncodedBytes));
					TraceMsg.AppendFormat(", TransStatsByJob.Count={0:n0}", m_TransStatsByJob.Count);
					
				}

				// The sleep happens outside m_LockObj. A sleeping writer therefore never blocks
				// other threads' statistics updates or the timer recalculation.
				SPIBaseW.SleepHighRes(SleepInterval, false);

			}
			catch (Exception ex)
			{
				MELRADEXBaseSource.cMELRADEX.DebugMode = true;
				MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogStart(true, true, 0);
				MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.Unknown, MELRADEXBase.EventCategory.Unknown, ex);
				throw;
			}
			finally
			{
				TraceMessageHeaders(Message, TraceMsg, LogDetailLevel, "");
			}

		}
		
		private void ThrottleWrite(int EncodedBytesWritten, double  EndpointLimitBytesPerMS, double EndpointLimitDynBytesPerMS, ref double EndpointLastWriteStartTime
			, ref long EndpointLastWriteReadBytes, double EndpointBytesInInterval, Guid JobId, string EndpointName, StringBuilder TraceMsg, LogDetailLevels LogDetailLevel
			, double CurrentTimer, ref double SleepInterval)
		{
			// The essence here is that the dynamic limit (or if dynamic is not enabled, the fixed authorized limit) is used to calculate
			// the amount of time needed to transmit for the last parcel of data. The time since the last write is compared
			// against the time the last parcel should have taken at the limit, then it remains to just wait (possibly zero)
			// time before allowing the next transmission. The longest delay requested by any caller is kept.
			
			if ((EndpointLimitBytesPerMS > 0.0) || (EndpointLimitDynBytesPerMS > 0.0))
			{
				// A limit has been placed on this write of some type.
				if (EndpointLastWriteStartTime > 0)
				{
					// Figure out which limit to use...
					double EffLimit = EndpointLimitBytesPerMS;
					if (EndpointLimitDynBytesPerMS > 0.0)
					{
						// When both limits are set, the smaller one wins. A fixed limit of zero
						// means "no fixed limit", so a positive dynamic limit replaces it.
						if ((EndpointLimitDynBytesPerMS < EffLimit) || (EffLimit == 0.0))
						{
							EffLimit = EndpointLimitDynBytesPerMS;
						}
					}
					
					double NewSleepInterval = 0.0;
					// If so, calculate the time it should have taken to complete the trip for the data sent
					double TimeSpentSending = CurrentTimer - EndpointLastWriteStartTime;
					// EndpointLastWriteReadBytes is divided by EffLimit, and EffLimit is above
					// zero here: either the fixed limit is positive, or the dynamic limit is
					// positive and replaces a zero fixed limit. Example: 50,000 bytes at 100
					// bytes/ms should take 500 ms, so if 200 ms have passed the sleep is 300 ms.
					double ThrottledDuration = EndpointLastWriteReadBytes / EffLimit;
					if (TimeSpentSending < ThrottledDuration)
					{
						// Where sent data was received before throttled time has expired, there is a need to...
						// Wait the remaining time
						NewSleepInterval = ThrottledDuration - TimeSpentSending;
					}

					// Compare that to the time it should have taken based on interval averaging,
					// once at least 250 ms of the current timer interval have elapsed.

					var IntervalTimerDuration = CurrentTimer - m_LastTimerStart;
					// The interval-average check is only trusted once 250 ms of the current
					// one-second timer interval have passed. Earlier than that, too few bytes have
					// been counted for the average to mean anything.
					if (IntervalTimerDuration >= 250.0)
					{
						// The bytes of the current write are taken off, because the caller has
						// already added them to BytesInInterval. This way only earlier traffic in
						// the interval sets the delay. Example: 60,000 bytes in the interval minus
						// a 10,000-byte write at 100 bytes/ms gives 500 ms. At 300 ms into the
						// interval that means 200 more ms of sleep.
						var AveragedDuration = ((double)EndpointBytesInInterval - EncodedBytesWritten) / EffLimit;
						if (IntervalTimerDuration < AveragedDuration)
						{
							var IntervalSleepInterval = AveragedDuration - IntervalTimerDuration;
							if (IntervalSleepInterval > NewSleepInterval)
							{
								if (TraceMsg != null)
								{
									TraceMsg.Append("\r\n");
									TraceMsg.Append(string.Format("ThrottleWrite Using Interval delay={0:n3}ms instead of block delay of {1:n3}ms, BytesInInterval={2:n0}, IntervalTimerDuration={3:n1}ms",
										IntervalSleepInterval, NewSleepInterval, ((double)EndpointBytesInInterval) - EncodedBytesWritten, IntervalTimerDuration));
								}
								NewSleepInterval = IntervalSleepInterval;
							}
						}
					}
					
					if (NewSleepInterval < 0.0)
					{
						// Sanity check
						if (TraceMsg != null)
						{
							TraceMsg.Append("\r\n");
							TraceMsg.Append(string.Format("ThrottleWrite encountered invalid NewSleepInterval={0:n3}", NewSleepInterval));
						}
						NewSleepInterval = 0.0;
					}
					else if (NewSleepInterval > 1500.0)
					{
						if (TraceMsg != null)
						{
							TraceMsg.Append("\r\n");
							TraceMsg.Append(string.Format("ThrottleWrite NewSleepInterval={0:n3} reset to maximum of 1500. ", NewSleepInterval));
						}
						NewSleepInterval = 1500.0;
					}
					
					if (NewSleepInterval > 0.0)
					{
						if (TraceMsg != null && ((int)LogDetailLevel & (int)LogDetailLevels.T_0200) != 0)
						{
							TraceMsg.Append("\r\n");
							if (JobId == Guid.Empty)
							{
								TraceMsg.Append(string.Format("ThrottleWrite Delay={0:n3}ms", NewSleepInterval));
								TraceMsg.Append(string.Format(", MachineName={0}", EndpointName));
							}	
							else 
							{
								TraceMsg.Append(string.Format("ThrottleWrite Delay={0:n3}ms", NewSleepInterval));
								TraceMsg.Append(string.Format(", JobId={0}", JobId));
								TraceMsg.Append(string.Format(", LimitSource={0}", EndpointName));
							}
							TraceMsg.Append(string.Format(", LimitKbps={0:n0}", EndpointLimitBytesPerMS * 8.0));
							TraceMsg.Append(string.Format(", LimitDynKbps={0:n0}", EndpointLimitDynBytesPerMS * 8.0));
							TraceMsg.Append(string.Format(", ClockedInterval={0:n3}", TimeSpentSending));
							TraceMsg.Append(string.Format(", LastWriteReadBytes={0:n0}", EndpointLastWriteReadBytes));
						}
						
						// ThrottleWrite runs up to three times per write (job, endpoint, system)
						// and shares SleepInterval across them. Only the longest delay is kept,
						// and the delays are never added together.
						if (NewSleepInterval > SleepInterval)
						{
							SleepInterval = NewSleepInterval;
						}
					}
					else
					{
						// No sleep required
						if (TraceMsg != null && (LogDetailLevel & LogDetailLevels.T_0200) != 0)
						{
							TraceMsg.Append("\r\n");
							if (JobId == Guid.Empty)
							{
								TraceMsg.Append(string.Format("ThrottleWrite MachineName={0}", EndpointName));
							}
							else 
							{
								TraceMsg.Append(string.Format("ThrottleWrite JobId={0}", JobId));
							}
							TraceMsg.Append(string.Format(", LimitKbps={0:n0}", EndpointLimitBytesPerMS * 8.0));
							TraceMsg.Append(string.Format(", LimitDynKbps={0:n0}", EndpointLimitDynBytesPerMS * 8.0));
							TraceMsg.Append(string.Format(", ClockedInterval={0:3}ms", TimeSpentSending));
							TraceMsg.Append(string.Format(", LastWriteBytes={0:n0}", EndpointLastWriteReadBytes));
						}

					}
				}

				// The start time and byte count are always recorded while a limit exists, even
				// when no sleep was computed. This makes the current write the parcel that the
				// next call measures. On the very first call (start time 0), only this recording
				// happens.
				EndpointLastWriteStartTime = CurrentTimer;
				EndpointLastWriteReadBytes = EncodedBytesWritten;
			}
		}
		
		internal void IncrementWriteStreamCounters(Guid JobId, Guid TaskId, string DestMachine, int EncodedBytesWritten, 
			LogDetailLevels LogDetailLevel, StringBuilder TraceMsg)
		{
			// Counts the bytes a CountingStream writes. The stream path passes no buffer size to
			// SaveWriteStatistics, so its bytes reach the job, task, endpoint and system totals here.
			// The message itself is counted (and throttled) by SaveWriteStatistics.
			int LoadBytes = TCPTransmissionLoad(EncodedBytesWritten);
			lock (m_LockObj)
			{
				TransmissionStats JobSchedule = null;
				if ((JobId != Guid.Empty) && m_TransStatsByJob.TryGetValue(JobId, out JobSchedule))
				{
					JobSchedule.TransStats.WriteEncodedBytes += LoadBytes;
					JobSchedule.TransStats.WriteDataBytes += EncodedBytesWritten;
					JobSchedule.BytesInInterval += LoadBytes;
					TransmissionStatistics TaskStats = null;
					if ((TaskId != Guid.Empty) && JobSchedule.TransStatsByTask.TryGetValue(TaskId, out TaskStats))
					{
						TaskStats.WriteEncodedBytes += LoadBytes;
						TaskStats.WriteDataBytes += EncodedBytesWritten;
					}
				}

				TransmissionStats EndpointStats = null;
				if (!string.IsNullOrEmpty(DestMachine))
				{
					if (m_TransStatsByEndpoint.TryGetValue(DestMachine, out EndpointStats) == false)
					{
						// First saved for this DestMachine
						EndpointStats = new TransmissionStats();
						EndpointStats.TransStats.URIPath = DestMachine;
						EndpointStats.TransStats.JobDisplayId = "";
						EndpointStats.TransStats.JobJournalLogTaskId = "";
						m_TransStatsByEndpoint.Add(DestMachine, EndpointStats);
					}
					EndpointStats.TransStats.WriteEncodedBytes += LoadBytes;
					EndpointStats.TransStats.WriteDataBytes += EncodedBytesWritten;
					EndpointStats.BytesInInterval += LoadBytes;
					if (EndpointStats.TimedMsgNumber > 0)
					{
						EndpointStats.TimedMsgWriteBytes += LoadBytes;
					}
					if (JobSchedule != null)
					{
						EndpointStatsForJob EndpointStatsForJob = null;
						if (JobSchedule.JobEndpointDict.TryGetValue(DestMachine, out EndpointStatsForJob))
						{
							EndpointStatsForJob.BytesInInterval += LoadBytes;
						}
					}
				}

				m_TransStatsForSystem.TransStats.WriteEncodedBytes += LoadBytes;
				m_TransStatsForSystem.TransStats.WriteDataBytes += EncodedBytesWritten;
				m_TransStatsForSystem.BytesInInterval += LoadBytes;
			}

			if ((TraceMsg != null) && ((LogDetailLevel & LogDetailLevels.bkgrndthrottle) != 0))
			{
				TraceMsg.AppendFormat("SPIThrottle.IncrementWriteStreamCounters JobId={0}, TaskId={1}, Machine={2}, EncodedBytesWritten={3:n0}, Total System Write Bytes={4}",
					JobId, TaskId, DestMachine, LoadBytes, MELRADEXBaseSource.cMELRADEX.MELRADEX_FormatByteCount(m_TransStatsForSystem.TransStats.WriteEncodedBytes));
				MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(TraceMsg.ToString(), true, true);
			}
		}
		
		private void m_Timer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
		{
			// Timer to handle dynamic rate updates

			int RetVal = 0;
			string WorkingTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
			// Timer callbacks run on a thread-pool thread. They log under the base task id, and
			// the caller's id is put back in the finally block.
			MELRADEXBaseSource.cMELRADEX.LogTaskId = BaseLogTaskId;
			
			try
			{
				
				RetVal = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(ModuleName + ".m_Timer_Elapsed", _RoutineTraceLevel);
				
				// The timer is one-shot (AutoReset false) and is only restarted at the end of this
				// handler. Recalculations therefore never overlap.
				m_Timer.Stop();

				// Always update...
				double CurrentTimer = SPIBaseW.HighResTimer();
				// This is the measured interval length, not a fixed 1000 ms, so late timer ticks
				// still give correct per-ms averages.
				double IntervalTimerDuration = CurrentTimer - m_LastTimerStart;
				StringBuilder TraceMsg;
				if (MELRADEXBaseSource.cMELRADEX != null && MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
				{
					TraceMsg = new StringBuilder(4096);
				}
				else
				{
					TraceMsg = null;
				}

				lock (m_LockObj)
				{
					foreach (TransmissionStats TransStatsData in m_TransStatsByEndpoint.Values)
					{
						// Calculate instantaneous rate per second
						if (TransStatsData.TimedMsgBytesCount > 0)
						{
							// We had one or more timed messages come in without restarting a new timing sequence - thus
							// we know that the TimedMsgBytes is proportionate to the instance.
							
							// However, further optimization we might want to think about is to trim off the small or large sample
							// Or use history and pecent of history to make the calculation.
							TransStatsData.CurrentBytesPerMS = TransStatsData.TimedMsgBytesMSAccum / Convert.ToDouble(TransStatsData.TimedMsgBytesCount);
							if (TransStatsData.CurrentBytesPerMS > TransStatsData.MaxBytesPerMS)
							{
								TransStatsData.MaxBytesPerMS = TransStatsData.CurrentBytesPerMS;
							}
						}
						else
						{
							// Outside of our collection frame we reset the value to zero so a new long term rate can be calculated
							TransStatsData.CurrentBytesPerMS = 0.0;
						}
						
						// Reset the accumulation for next interval
						TransStatsData.TimedMsgBytesMSAccum = 0.0;
						TransStatsData.TimedMsgBytesCount = 0;

						// If using a dynamic limit to increase bandwidth above the data rate we set a limit below, we need to recalculate
						// the new dynamic throttle rate.
						var EndpointSureSync = TransStatsData.BytesInInterval / IntervalTimerDuration;
						if (TransStatsData.LimitPercentOfNet < 1.0)
						{
							// We need a dynamic limiter
							if (TransStatsData.MaxBytesPerMS < m_SystemMinLimitBytesMS)
							{
								// It's too low to make any sense
								TransStatsData.LimitDynBytesPerMS = 0.0;
							}
							else
							{
								// Allowed rate = (peak speed − the part of the current speed that
								// isn't our own traffic) × percent. Example: max 1,000, current
								// 600 and own 400 bytes/ms at 50% gives (1000 − 200) × 0.5 = 400
								// bytes/ms. The result is held up to the floor so traffic never
								// stalls completely.
								TransStatsData.LimitDynBytesPerMS = (TransStatsData.MaxBytesPerMS - (TransStatsData.CurrentBytesPerMS - EndpointSureSync)) * TransStatsData.LimitPercentOfNet;
								if (TransStatsData.LimitDynBytesPerMS < m_SystemMinLimitBytesMS)
								{
									// Ensure this is okay to try to limit down to
									TransStatsData.LimitDynBytesPerMS = m_SystemMinLimitBytesMS;
								}
							}
						}
						else
						{
							TransStatsData.LimitDynBytesPerMS = 0.0;
						}
						
						if (TraceMsg != null)
						{
							if ((MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel & (int)LogDetailLevels.T_0200) != 0)
							{
								if (TraceMsg.Length > 0)
								{
									TraceMsg.Append("\r\n");
								}
								TraceMsg.Append(string.Format("m_Timer MachineName={0}, CurrentKbps={1:n0}, MaxKbps={2:n0}, LimitKbps={3:n0}, LimitDynKbps={4:n0}, SureSyncKbps={5:n0}",
									TransStatsData.TransStats.URIPath, TransStatsData.CurrentBytesPerMS * 8.0, 
									TransStatsData.MaxBytesPerMS * 8.0, TransStatsData.LimitBytesPerMS * 8.0, 
									TransStatsData.LimitDynBytesPerMS * 8.0, EndpointSureSync * 8.0));
							}
						}

						// Reset collection of data read/written... we just measured it
						TransStatsData.BytesInInterval = 0;
					}
					
					// Do for full system...
					if (m_TransStatsForSystem.TimedMsgBytesCount > 0)
					{
						m_TransStatsForSystem.CurrentBytesPerMS = m_TransStatsForSystem.TimedMsgBytesMSAccum / Convert.ToDouble(m_TransStatsForSystem.TimedMsgBytesCount);
						if (m_TransStatsForSystem.CurrentBytesPerMS > m_TransStatsForSystem.MaxBytesPerMS)
						{
							m_TransStatsForSystem.MaxBytesPerMS = m_TransStatsForSystem.CurrentBytesPerMS;
						}
					}
					else
					{
						m_TransStatsForSystem.CurrentBytesPerMS = 0.0;
					}
					m_TransStatsForSystem.TimedMsgBytesCount = 0;
					m_TransStatsForSystem.TimedMsgBytesMSAccum = 0.0;
					
					// If we have a dynamic limit set...
					var SystemSureSync = m_TransStatsForSystem.BytesInInterval / IntervalTimerDuration;
					if (m_TransStatsForSystem.LimitPercentOfNet < 1.0)
					{
						// We need a dynamic limiter
						if (m_TransStatsForSystem.MaxBytesPerMS < m_SystemMinLimitBytesMS)
						{
							// It's too low to make any sense
							m_TransStatsForSystem.LimitDynBytesPerMS = 0.0;
						}
						else
						{
							// The system uses the same formula as each endpoint, with system-wide
							// samples and byte counts.
							m_TransStatsForSystem.LimitDynBytesPerMS = (m_TransStatsForSystem.MaxBytesPerMS - (m_TransStatsForSystem.CurrentBytesPerMS - SystemSureSync)) * m_TransStatsForSystem.LimitPercentOfNet;
							if (m_TransStatsForSystem.LimitDynBytesPerMS < m_SystemMinLimitBytesMS)
							{
								// Ensure this is okay to try to limit down to
								m_TransStatsForSystem.LimitDynBytesPerMS = m_SystemMinLimitBytesMS;
							}
						}
					}
					else
					{
						m_TransStatsForSystem.LimitDynBytesPerMS = 0.0;
					}
					
					if (TraceMsg != null)
					{
						if ((MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel & (int)LogDetailLevels.T_0200) != 0)
						{
							if (TraceMsg.Length > 0)
							{
								TraceMsg.Append("\r\n");
							}
							TraceMsg.Append(string.Format("m_Timer System CurrentKbps={0:n0}, MaxKbps={1:n0}, LimitKbps={2:n0}, LimitDynKbps={3:n0}, SureSyncKbps={4:n0}",
								m_TransStatsForSystem.CurrentBytesPerMS * 8.0, m_TransStatsForSystem.MaxBytesPerMS * 8.0,
								m_TransStatsForSystem.LimitBytesPerMS * 8.0, m_TransStatsForSystem.LimitDynBytesPerMS * 8.0, SystemSureSync * 8.0));
						}
					}

					// Reset collection of data read/written... we just measured it
					m_TransStatsForSystem.BytesInInterval = 0;

					// Calulate down for each job if on a dynamic limit as a percent of the network rate...
					foreach (TransmissionStats TransStats in m_TransStatsByJob.Values)
					{
						TransmissionStats TransDetails = TransStats;
						// The job-wide dynamic limit is always zero. Only the per-endpoint entries
						// of a job get a dynamic limit, based on the endpoint's measured speed and
						// the job's own bytes to that endpoint.
						TransDetails.LimitDynBytesPerMS = 0.0;
						if (TransDetails.LimitPercentOfNet < 1.0)
						{
							// Uses these to come to the same answer that we got for the overall endpoint
							foreach (EndpointStatsForJob EndpointStatsForJob in TransDetails.JobEndpointDict.Values)
							{
								var EndpointSureSync = EndpointStatsForJob.BytesInInterval / IntervalTimerDuration;
								// If the endpoint's maximum speed is at or below the floor, the
								// per-job dynamic limit from the previous interval is left
								// unchanged.
								if (EndpointStatsForJob.EndpointData.MaxBytesPerMS > m_SystemMinLimitBytesMS)
								{
									EndpointStatsForJob.LimitDynBytesPerMS = (EndpointStatsForJob.EndpointData.MaxBytesPerMS - (EndpointStatsForJob.EndpointData.CurrentBytesPerMS - EndpointSureSync)) * TransStats.LimitPercentOfNet;
									if (EndpointStatsForJob.LimitDynBytesPerMS < m_SystemMinLimitBytesMS)
									{
										// Ensure this is okay to try to limit down to
										EndpointStatsForJob.LimitDynBytesPerMS = m_SystemMinLimitBytesMS;
									}
								}

								if (TraceMsg != null)
								{
									if ((MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel & (int)LogDetailLevels.T_0200) != 0)
									{
										double SureSyncPercent = 0.0;
										if (EndpointStatsForJob.EndpointData.CurrentBytesPerMS > 0.0)
										{
											SureSyncPercent = EndpointSureSync * 100.0 / EndpointStatsForJob.EndpointData.CurrentBytesPerMS;
										}
										double CurPercentMax = 0.0;
										if (EndpointStatsForJob.EndpointData.MaxBytesPerMS > 0.0)
										{
											CurPercentMax = (EndpointStatsForJob.EndpointData.CurrentBytesPerMS * 100) / EndpointStatsForJob.EndpointData.MaxBytesPerMS;
										}

										if (TraceMsg.Length > 0)
										{
											TraceMsg.Append("\r\n");
										}
										TraceMsg.Append(string.Format("m_Timer JobId={0}, LimitKbps={1:n0}, LimitDynKbps={2:n0}, LimitSource={3}, LimitSureSyncKbps={4:n0}\r\nLimitCurKbps={5:n0}, SureSync/Cur={6:n1}%, MaxKbps={7:n0}, Cur/Max={8:n1}%",
											TransStats.TransStats.JobId.ToString(), TransStats.LimitBytesPerMS * 8.0, EndpointStatsForJob.LimitDynBytesPerMS * 8.0, EndpointStatsForJob.EndpointData.TransStats.URIPath, EndpointSureSync * 8.0,
											EndpointStatsForJob.EndpointData.CurrentBytesPerMS * 8.0, SureSyncPercent, 
											EndpointStatsForJob.EndpointData.MaxBytesPerMS * 8.0, CurPercentMax));
									}
								}

								// Per-job endpoint byte counts are reset every interval, whether
								// or not a dynamic limit is in use. Otherwise interval averaging
								// in ThrottleWrite would keep growing.
								EndpointStatsForJob.BytesInInterval = 0;
							}
						}
						else
						{
							// Still need to clear the sure sync field
							foreach (EndpointStatsForJob EndpointStatsForJob in TransDetails.JobEndpointDict.Values)
							{
								EndpointStatsForJob.BytesInInterval = 0;
							}
						}

						// Reset collection of data read/written... we just measured it
						TransDetails.BytesInInterval = 0;
					}
				}
				
				if ((TraceMsg != null) && (TraceMsg.Length > 0))
				{
					MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(TraceMsg.ToString(), true, true);
				}

				// Restart timer
				m_LastTimerStart = CurrentTimer;
				m_Timer.Start();

			}
			catch (Exception ex)
			{
				MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.Unknown, MELRADEXBase.EventCategory.Unknown, ex);
			}
            finally
            {
				MELRADEXBaseSource.cMELRADEX.MELRADEXExit(RetVal);
				MELRADEXBaseSource.cMELRADEX.LogTaskId = WorkingTaskId;
			}
			
		}
		
		private long GetMessageNumber (Message Message, ref string SessionId, string Prefix)
		{
			// Reads the message number and the sequence identifier from the reliable messaging Sequence header.
			
			long RetVal = 0L;
			RetVal = 0L;
			SessionId = "";

			MessageHeaders Headers = Message.Headers;
			// The reliable messaging Sequence header gives the message number and the sequence
			// Identifier. These match the entry with its acknowledgement.
			int HeaderIndex = Headers.FindHeader("Sequence", "http://schemas.xmlsoap.org/ws/2005/02/rm");
			if (HeaderIndex >= 0)
			{
				// Get the actual XmlReader for the header.
				XmlDictionaryReader sr = Headers.GetReaderAtHeader(HeaderIndex);

				while (! (sr.EOF))
				{
					// Pick the items we are interested in
					switch (sr.NodeType)
					{
						case XmlNodeType.Element:
							if (sr.Name == Prefix + "MessageNumber")
							{
								sr.Read();
								// Reading moves to the text node, so this expects a simple text
								// element and throws on a value that isn't numeric.
								RetVal = Convert.ToInt64(sr.Value);
							}
							else if (sr.Name == Prefix + "Identifier")
							{
								sr.Read();
								SessionId = sr.Value;
							}
							break;
						case XmlNodeType.EndElement:
							if (sr.Name == Prefix + "Sequence")
							{
								return RetVal;
							}
							break;
					}
					
					if (! (sr.Read()))
					{
						break;
					}
				}
			}

			return RetVal;
		}

		private long GetSeqAck (Message Message, ref long LowMsgNum, ref string AckSession, string Prefix)
		{
			
			long RetVal = 0L;
			LowMsgNum = 0L;
			RetVal = 0L;
			AckSession = "";
			
			MessageHeaders Headers = Message.Headers;
			int HeaderIndex = Headers.FindHeader("SequenceAcknowledgement", "http://schemas.xmlsoap.org/ws/2005/02/rm");
			if (HeaderIndex >= 0)
			{
				// Get the actual XmlReader for the header.
				XmlDictionaryReader sr = Headers.GetReaderAtHeader(HeaderIndex);

				while (! (sr.EOF))
				{
					// Pick the items we are interested in
					switch (sr.NodeType)
					{
						case XmlNodeType.Element:
							// The Lower and Upper attributes are taken from the last
							// AcknowledgementRange read. Upper is returned as the highest
							// acknowledged number.
							if (sr.Name == Prefix + "AcknowledgementRange")
							{
								while (sr.MoveToNextAttribute())
								{
									if (sr.Name == "Lower")
									{
										LowMsgNum = Convert.ToInt64(sr.Value);
									}
									else if (sr.Name == "Upper")
									{
										RetVal = Convert.ToInt64(sr.Value);
									}
								}
							}
							else if (sr.Name == Prefix + "Identifier")
							{
								sr.Read();
								AckSession = sr.Value;
							}
							break;
						case XmlNodeType.EndElement:
							if (sr.Name == Prefix + "SequenceAcknowledgement")
							{
								return RetVal;
							}
							break;
					}
					
					if (! (sr.Read()))
					{
						break;
					}
				}
			}

			return RetVal;
		}
		
		private void TraceMessageHeaders(Message Message, StringBuilder TraceMsg, LogDetailLevels LogDetailLevel, string Prefix)
		{
			// Write the Message Header contents (to throttle significance) if the log detail level permits
			if (TraceMsg == null)
			{
				return;
			}

			if ((((int)LogDetailLevel & (int)LogDetailLevels.T_0400) == 0))
			{
				return;
			}

			try
			{
				TraceMsg.Append(Environment.NewLine);
				TraceMsg.Append("SPI Headers: ");
				string Action = MELRADEXMsgHeader<string>.ValueFromHeaders(Message.Headers, "Action");
				if ((Action ?? "").Length > 0)
				{
					TraceMsg.Append(string.Format("Action={0}, ", Action));
				}
				Guid RequestId = MELRADEXMsgHeader<Guid>.ValueFromHeaders(Message.Headers, "RequestId");
				if (RequestId != Guid.Empty)
				{
					TraceMsg.Append(string.Format("RequestId={0}, ", RequestId));
				}
				int ClassSize = MELRADEXMsgHeader<int>.ValueFromHeaders(Message.Headers, "ClassSize");
				if (ClassSize > 0)
				{
					TraceMsg.Append(string.Format("ClassSize={0:n0}, ", ClassSize));
				}
				Guid JobId = MELRADEXMsgHeader<Guid>.ValueFromHeaders(Message.Headers, "JobId");
				if (JobId != Guid.Empty)
				{
					TraceMsg.Append(string.Format("JobId={0}, ", JobId));
				}
				Guid TaskId = MELRADEXMsgHeader<Guid>.ValueFromHeaders(Message.Headers, "TaskId");
				if (TaskId != Guid.Empty)
				{
					TraceMsg.Append(string.Format("TaskId={0}, ", TaskId));
				}
				Guid TaskIdR = MELRADEXMsgHeader<Guid>.ValueFromHeaders(Message.Headers, "TaskIdR");
				if (TaskIdR != Guid.Empty)
				{
					TraceMsg.Append(string.Format("TaskIdR={0}, ", TaskIdR));
				}
				string SourceMachine = MELRADEXMsgHeader<string>.ValueFromHeaders(Message.Headers, "SourceMachine");
				if ((SourceMachine ?? "").Length > 0)
				{
					TraceMsg.Append(string.Format("SourceMachine={0}, ", SourceMachine));
				}
				string DestMachine = MELRADEXMsgHeader<string>.ValueFromHeaders(Message.Headers, "DestMachine");
				if ((DestMachine ?? "").Length > 0)
				{
					TraceMsg.Append(string.Format("DestMachine={0}, ", DestMachine));
				}
				Guid SourceId = MELRADEXMsgHeader<Guid>.ValueFromHeaders(Message.Headers, "SourceId");
				if (SourceId != Guid.Empty)
				{
					TraceMsg.Append(string.Format("SourceId={0}, ", SourceId));
				}
				// Removes the trailing ", " left by the last appended field. If no field was
				// added, this removes the trailing ": " of the label instead.
				TraceMsg.Length = TraceMsg.Length - 2;

				if ((((int)LogDetailLevel & (int)LogDetailLevels.T_0100) != 0))
				{
					if (Message.Headers == null)
					{
						TraceMsg.Append("\r\n");
						TraceMsg.Append("No Headers present.");
					}
					else
					{
						string AckSession = null;
						long MsgNum = 0L;
						long AckHigh = 0L;

						MsgNum = GetMessageNumber(Message, ref AckSession, Prefix);
						long AckLow = 0L;
						string Session = null;
						AckHigh = GetSeqAck(Message, ref AckLow, ref Session, Prefix);
						
						TraceMsg.Append("\r\n");
						TraceMsg.Append(string.Format("Message.Headers MessageId={0}, RelatesTo={1}, Action={2}, Count={3:n0}", UniqueMsgIdString(Message.Headers.MessageId), UniqueMsgIdString(Message.Headers.RelatesTo), Message.Headers.Action, Message.Headers.Count));
						TraceMsg.Append("\r\n");
						TraceMsg.Append(string.Format("MessageNumber={0:n0}, SessionId={1}, AckLow={2:n0}, AckHigh={3:n0}, AckSession={4}", MsgNum, AckSession, AckLow, AckHigh, Session));
						TraceMsg.Append("\r\n");
						// Trace To, From, ReplyTo
						if (Message.Headers.To != (Uri) null)
						{
							TraceMsg.AppendFormat("To={0}", Message.Headers.To.AbsoluteUri);
						}
						if (Message.Headers.From != (EndpointAddress) null)
						{
							TraceMsg.AppendFormat(", Headers.From={0}", Message.Headers.From.Uri.AbsoluteUri);
						}
						if (Message.Headers.ReplyTo != (EndpointAddress) null)
						{
							TraceMsg.AppendFormat(", ReplyTo={0}", Message.Headers.ReplyTo.Uri.AbsoluteUri);
						}
						// The dump starts at the first header and keeps reading past it through
						// all following XML. Indentation grows 4 spaces per element and shrinks at
						// end elements.
						XmlDictionaryReader NodeDump = Message.Headers.GetReaderAtHeader(0);
						int FieldIndent = 0;
						while (! (NodeDump.EOF))
						{
							XmlNodeType nType = NodeDump.NodeType;
							TraceMsg.Append("\r\n");
							string OutStr;
							switch (nType)
							{
								case XmlNodeType.Element:
									if (FieldIndent > 0)
									{
										TraceMsg.Append("".PadRight(FieldIndent));
									}
									OutStr = null;
									if (((NodeDump.Value ?? "").Length) > 300)
									{
										OutStr = MELRADEXBase.Left(NodeDump.Value ?? "", 300) + "... ";
									}
									else
									{
										OutStr = NodeDump.Value;
									}
									TraceMsg.AppendFormat("Header Name={0}, Value={1}, NodeType={2}, AttributeCount={3:n0}"
										, NodeDump.Name, OutStr, NodeDump.NodeType.ToString(), NodeDump.AttributeCount);
									// Attributes of elements named "proto" are not dumped.
									if (NodeDump.Name != "proto")
									{
										while (NodeDump.MoveToNextAttribute())
										{
											TraceMsg.Append("\r\n");
											if (FieldIndent > 0)
											{
												TraceMsg.Append("".PadRight(FieldIndent));
											}
											if (((NodeDump.Value ?? "").Length) > 300)
											{
												OutStr = MELRADEXBase.Left(NodeDump.Value ?? "", 300) + "... ";
											}
											else
											{
												OutStr = NodeDump.Value;
											}
											TraceMsg.AppendFormat("  Attribute Name={0}, Value={1}, NodeType={2}",
												NodeDump.Name, OutStr, NodeDump.NodeType.ToString());
										}
									}

									FieldIndent = FieldIndent + 4;
									break;
								case XmlNodeType.EndElement:
									if (FieldIndent > 0)
									{
										FieldIndent = FieldIndent - 4;
									}
									if (FieldIndent > 0)
									{
										TraceMsg.Append("".PadRight(FieldIndent));
									}
									TraceMsg.Append(string.Format("EndElement Name={0}", NodeDump.Name));
									TraceMsg.Append("\r\n");
									break;
								case XmlNodeType.Text:
									if (FieldIndent > 0)
									{
										TraceMsg.Append("".PadRight(FieldIndent));
									}
									OutStr = null;
									if (((NodeDump.Value ?? "").Length) > 300)
									{
										OutStr = MELRADEXBase.Left(NodeDump.Value ?? "", 300) + "... ";
									}
									else
									{
										OutStr = NodeDump.Value;
									}
									TraceMsg.AppendFormat("Value={0}, AttributeCount={1:n0}", OutStr, NodeDump.AttributeCount);
									break;
								default:
									OutStr = null;
									if (((NodeDump.Value ?? "").Length) > 300)
									{
										OutStr = MELRADEXBase.Left(NodeDump.Value ?? "", 300) + "... ";
									}
									else
									{
										OutStr = NodeDump.Value;
									}
									TraceMsg.AppendFormat("NodeType={0}, Name={1}, Value={2},  AttributeCount={3:n0}",
										NodeDump.NodeType.ToString(), NodeDump.Name, OutStr, NodeDump.AttributeCount);
									while (NodeDump.MoveToNextAttribute())
									{
										TraceMsg.Append("\r\n");
										if (FieldIndent > 0)
										{
											TraceMsg.Append("".PadRight(FieldIndent));
										}
										if (((NodeDump.Value ?? "").Length) > 300)
										{
											OutStr = MELRADEXBase.Left(NodeDump.Value ?? "", 300) + "... ";
										}
										else
										{
											OutStr = NodeDump.Value;
										}
										TraceMsg.AppendFormat("  Attribute Name={0}, Value={1}, NodeType={2}",
											NodeDump.Name, OutStr, NodeDump.NodeType.ToString());
									}
									break;
							}

							if (! (NodeDump.Read()))
							{
								break;
							}
						}
					}
				}

			}
			catch (Exception ex)
			{
				MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.Unknown, MELRADEXBase.EventCategory.Unknown, ex);
			}

		}
		private string UniqueMsgIdString(UniqueId MessageId)
		{
			if (MessageId == (UniqueId) null)
			{
				return "";
			}
			else
			{
				return MessageId.ToString();
			}
		}


		#endregion

		#region "Public Methods"

		/// <summary>
		/// Creates the shared throttle instance used by all modules.
		/// </summary>
		public static void CreateThrottleClass(LandaRia.MELRADEXBase clsSPI)
		{
			
			// Use a shared instance so all modules get the same throttling
			lock (m_LockObj)
			{
				if (_cSPIThrottle == null)
				{
					_cSPIThrottle = new SPIThrottle();
					// The system entry is labeled "System" so its trace and throttle output can be
					// told apart from machine endpoints.
					_cSPIThrottle.m_TransStatsForSystem.TransStats.URIPath = "System";
					MELRADEXBaseSource.cMELRADEX = clsSPI;
					BaseLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
					MELRADEXBaseSource.cMELRADEX.TraceDLLVersion();
				}
			}

		}

		#endregion

	}
}
