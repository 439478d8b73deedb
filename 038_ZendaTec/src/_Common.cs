/*
 * Defines the data-contract messages that a scheduler service, run-time instances and status
 * requestors exchange: job status, journaling service, job and volume statistics, license updates
 * and file-lock lists. Every DateTime setter re-stamps its value as DateTimeKind.Unspecified
 * without changing the ticks, and constructors start dates at DBDateZero through those setters.
 * Several classes compute a ClassSize byte estimate from fixed constants plus UTF-8 string
 * lengths. LockList.MoveLockStatus uses LockStatus.ClassSize to move locks into an outgoing
 * LockList in batches that fit a byte budget. Clone and ToString methods give copies and
 * multi-line diagnostic text.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Runtime.Serialization;
using System.ServiceModel;
using System.Text;
using SPILicense = SPILicenseLib.SPILicense;
using static LandaRia.MELRADEXBase;
using static ElvaVo.MELRADEXEnums;
using static VelvaTec.IOHelper;
#pragma warning disable CS0162 // Unreachable code detected
#pragma warning disable IDE0036 // Order modifiers
#pragma warning disable IDE0079 // Remove unnecessary suppression
#pragma warning disable CA1034 // Nested types should not be visible
#pragma warning disable CS0660, CS0661
#pragma warning disable IDE1006 // Naming Styles
#pragma warning disable IDE0079 // Remove unnecessary suppression
#pragma warning disable CA1034 // Nested types should not be visible

namespace ZendaTec
{
  //  JobStatus sent from a MELRADEX File I/O Extended Scheduler scheduler service to a MELRADEXFileIO/Journaling Run-time Instance.
  [DataContract]
  public class JobStatus
  {
    /// <summary>
    /// The DataContractSerializer writes members in Order sequence, so these numbers fix the wire
    /// layout that both ends must share; renumbering an existing member changes that layout.
    /// </summary>
    [DataMember(Order = 1)]
    public Guid DBGuid { get; set; }
    [DataMember(Order = 2)]
    public int FolderId { get; set; }
    [DataMember(Order = 3)]
    public int ScheduleId { get; set; }
    [DataMember(Order = 4)]
    public int ExecId { get; set; }
    [DataMember(Order = 5)]
    public string JobDisplayId { get; set; }
    [DataMember(Order = 6)]
    public int NumSteps { get; set; }
    [DataMember(Order = 7)]
    public int CurStep { get; set; }
    [DataMember(Order = 8)]
    public string JobName { get; set; }
    [DataMember(Order = 9)]
    public SyncObjectTypes JobType { get; set; }
    /// <summary>
    /// Only the setter below writes this backing field, so the stored value always has Unspecified
    /// kind.
    /// </summary>
    private DateTime _JobStartTime;
    [DataMember(Order = 10)]
    public DateTime JobStartTime
    {
      get { return this._JobStartTime; }
      // SpecifyKind keeps the ticks and drops any Utc or Local marking, so 10:00 UTC is stored as
      // plain 10:00; the serializer then writes it without a zone suffix or offset, and no
      // conversion happens on either end.
      set { this._JobStartTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
    }

    private DateTime _JobCompletedTime;
    [DataMember(Order = 11)]
    public DateTime JobCompletedTime
    {
      get { return this._JobCompletedTime; }
      set { this._JobCompletedTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
    }

    private DateTime _NextExecution;
    [DataMember(Order = 12)]
    public DateTime NextExecution
    {
      get { return this._NextExecution; }
      set { this._NextExecution = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
    }

    [DataMember(Order = 13)]
    public int RelationId { get; set; }
    [DataMember(Order = 14)]
    public string RelationName { get; set; }
    private DateTime _RelationStartTime;
    [DataMember(Order = 15)]
    public DateTime RelationStartTime
    {
      get { return this._RelationStartTime; }
      set { this._RelationStartTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
    }

    [DataMember(Order = 16)]
    public string ServerName { get; set; }
    [DataMember(Order = 17)]
    public JobObjectStatus Status { get; set; }
    [DataMember(Order = 18)]
    public string PromptForStartMessage { get; set; }
    [DataMember(Order = 19)]
    public string PromptForStopMessage { get; set; }

    [DataMember(Order = 20)]
    public string PreferredSchedulerName { get; set; }
    [DataMember(Order = 21)]
    public Guid DesktopFolderId { get; set; }
    [DataMember(Order = 22)]
    public string DesktopFolderName { get; set; }

    [DataMember(Order = 23)]
    public short RuleSetSeq { get; set; }
    [DataMember(Order = 24)]
    public long MFTExecId { get; set; }

    [DataMember(Order = 25)]
    public List<int> ParentFolderIds { get; set; }
    [DataMember(Order = 26)]
    public List<string> ParentFolderNames { get; set; }

    public
                JobStatus
                              Clone()
    {
      JobStatus ReturnValue = default;

      // MemberwiseClone copies every field shallowly; strings are immutable and can be shared, but
      // the two lists would be shared too, hence the copies below.
      ReturnValue = (JobStatus)this.MemberwiseClone();
      if (this.ParentFolderIds != null)
      {
        // The lists are handled as a pair and only ParentFolderIds is tested, so ParentFolderNames
        // must be non-null whenever ParentFolderIds is; a null names list makes the List
        // constructor throw ArgumentNullException.
        ReturnValue.ParentFolderIds = new List<int>(this.ParentFolderIds);
        ReturnValue.ParentFolderNames = new List<string>(this.ParentFolderNames);
      }
      return ReturnValue;
    }

    public override string ToString()
    {
      StringBuilder StrBld = default;


      StrBld = new StringBuilder(1024);
      StrBld.Append("JobStatus ");
      StrBld.AppendFormat("ScheduleId={0}", this.ScheduleId);
      // Only one execution id is shown: ExecId when it is non-zero, otherwise MFTExecId.
      if (this.ExecId != 0)
      {
        // The n0 format groups digits by the current culture with no decimals, e.g. 1234567
        // becomes "1,234,567" under en-US.
        StrBld.AppendFormat(", ExecId={0:n0}", this.ExecId);
      }
      else
      {
        StrBld.AppendFormat(", MFTExecId={0:n0}", this.MFTExecId);
      }
      StrBld.AppendFormat(", JobDisplayId={0}, NumSteps={1:n0}, CurStep={2:n0}", this.JobDisplayId, this.NumSteps, this.CurStep);

      StrBld.Append(Environment.NewLine); StrBld.Append("    ");
      StrBld.AppendFormat("DesktopFolderName={0}", this.DesktopFolderName);
      StrBld.AppendFormat(", DesktopFolderId={0}", this.DesktopFolderId);

      StrBld.Append(Environment.NewLine); StrBld.Append("    ");
      StrBld.AppendFormat("FolderId={0}", this.FolderId);
      StrBld.AppendFormat(", RuleSetSeq={0:n0}", this.RuleSetSeq);
      StrBld.AppendFormat(", DBGuid={0}", this.DBGuid);

      StrBld.Append(Environment.NewLine); StrBld.Append("    ");
      StrBld.AppendFormat("JobName={0}, JobType={1}, JobStartTime={2:yyyy-MM-dd HH:mm:ss}", this.JobName, this.JobType.ToString(), this.JobStartTime);

      StrBld.Append(Environment.NewLine); StrBld.Append("    ");
      StrBld.AppendFormat("JobCompletedTime={0:yyyy-MM-dd HH:mm:ss}, NextExecution={1:yyyy-MM-dd HH:mm:ss}", this.JobCompletedTime, this.NextExecution);

      StrBld.Append(Environment.NewLine); StrBld.Append("    ");
      StrBld.AppendFormat("RelationId={0}, RelationName={1}, RelationStartTime={2:yyyy-MM-dd HH:mm:ss}", this.RelationId, this.RelationName, this.RelationStartTime);

      StrBld.Append(Environment.NewLine); StrBld.Append("    ");
      StrBld.AppendFormat("ServerName={0}, Status={1}", this.ServerName, this.Status.ToString());
      // ClassSize is the computed estimate below, not a measurement; the serialized size is only
      // added when SharedHelper.TraceSerializedSizes is set.
      StrBld.AppendFormat(", ClassSize={0:n0}", this.ClassSize);
      if (SharedHelper.TraceSerializedSizes)
        StrBld.AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize(this));
      // The ?? "" turns a null prompt into an empty one, so null and empty prompts are both left
      // out of the text.
      if ((PromptForStartMessage ?? "").Length > 0)
      {
        StrBld.Append(Environment.NewLine); StrBld.Append("    ");
        StrBld.Append("PromptForStartMessage="); StrBld.Append(this.PromptForStartMessage);
      }
      if ((PromptForStopMessage ?? "").Length > 0)
      {
        StrBld.Append(Environment.NewLine); StrBld.Append("    ");
        StrBld.Append("PromptForStopMessage="); StrBld.Append(this.PromptForStopMessage);
      }
      if (this.ParentFolderIds != null && this.ParentFolderIds.Count > 0)
      {
        // ParentFolderNames is indexed in step with ParentFolderIds, so it needs at least as many
        // entries, or the indexer throws ArgumentOutOfRangeException.
        for (int Idx = 0, loopTo = this.ParentFolderIds.Count - 1; Idx <= loopTo; Idx++)
        {
          StrBld.Append(Environment.NewLine); StrBld.Append("    ");
          StrBld.AppendFormat("ParentFolderId={0:n0}", this.ParentFolderIds[Idx]);
          StrBld.AppendFormat(", ParentFolderName={0}", this.ParentFolderNames[Idx]);
        }
      }
      return StrBld.ToString();
    }

    public int ClassSize
    {
      get
      {
        int ReturnValue = default;
        System.Text.UTF8Encoding Utf8 = default;

        // Fixed part for the non-string members: 36 + 56 + 40 + 32 = 164 bytes.
        ReturnValue = 36 /* 3*12 */ + 56 /* 7*8 */ + 40 /* 5*8 */ + 32 /* 4*8 */;
        Utf8 = new System.Text.UTF8Encoding();
        // Adds 2 bytes for each of the seven strings and the UTF-8 length of all of them joined;
        // concatenation treats null as empty. Example: JobDisplayId "J1", JobName "Copy", the rest
        // null gives 164 + 14 + 6 = 184.
        ReturnValue += 14 /* 7*2 */ + Utf8.GetByteCount(this.JobDisplayId + this.JobName + this.RelationName + this.ServerName + this.DesktopFolderName + this.PromptForStartMessage + this.PromptForStopMessage);
        return ReturnValue;
      }
    }

    public
                      JobStatus()
    {
      // Going through the property setters gives the four dates Unspecified kind; without this
      // they would stay DateTime.MinValue.
      this.JobStartTime = DBDateZero; this.JobCompletedTime = DBDateZero; this.NextExecution = DBDateZero; this.RelationStartTime = DBDateZero;
    }

    /// <summary>
    /// Pulls the text after "StartPrompt:" and "StopPrompt:" up to the next Environment.NewLine, or
    /// to the end of Comment. Example: "StartPrompt: Insert tape" + NewLine + "StopPrompt: Done."
    /// gives "Insert tape. " and "Done. ". Markers are case-sensitive and only the first of each is
    /// used.
    /// </summary>
    public
              void ParseStartStopMessages(string Comment)
    {
      int Idx = default;
      int Idx2 = default;

      // Both prompts are reset first, so a value from an earlier call does not survive when
      // Comment is empty or lacks a marker.
      this.PromptForStartMessage = null;
      this.PromptForStopMessage = null;
      if ((Comment ?? "").Length == 0)
        return;
      Idx = Comment.IndexOf("StartPrompt:");
      if (Idx >= 0)
      {
        Idx += "StartPrompt:".Length;
        // If Comment breaks lines with characters other than Environment.NewLine, the search fails
        // and the prompt runs to the end of Comment, taking any later lines with it.
        Idx2 = Comment.IndexOf(Environment.NewLine, Idx);
        if (Idx2 < 0)
          Idx2 = Comment.Length;
        // A marker at the very end, or one followed directly by a line break, leaves the prompt
        // null; text made only of spaces still passes and becomes ". " after trimming.
        if (Idx2 > Idx)
        {
          // Trim(' ') removes only spaces, so tabs stay in the message.
          this.PromptForStartMessage = Comment.Substring(Idx, Idx2 - Idx).Trim(' ');
          // Each prompt ends as a sentence with one trailing space: a final period is kept,
          // otherwise ". " is appended.
          if (!this.PromptForStartMessage.EndsWith("."))
            this.PromptForStartMessage += ". ";
          else
            this.PromptForStartMessage += " ";
        }
      }
      Idx = Comment.IndexOf("StopPrompt:");
      if (Idx >= 0)
      {
        Idx += "StopPrompt:".Length;
        Idx2 = Comment.IndexOf(Environment.NewLine, Idx);
        if (Idx2 < 0)
          Idx2 = Comment.Length;
        if (Idx2 > Idx)
        {
          this.PromptForStopMessage = Comment.Substring(Idx, Idx2 - Idx).Trim(' ');
          if (!this.PromptForStopMessage.EndsWith("."))
            this.PromptForStopMessage += ". ";
          else
            this.PromptForStopMessage += " ";
        }
      }
    }
  }



  //  Progress Log Journaling status sent from a MELRADEX File I/O Extended Scheduler parent service to a Status requestor such as the Scheduler Administrator.
  [DataContract]
  public class JrnlJobStatistics
  {
    private DateTime _JobStart;
    [DataMember(Order = 1)]
    public Guid JobId { get; set; }
    [DataMember(Order = 2)]
    public string JobDisplayId { get; set; }
    [DataMember(Order = 3)]
    public int NumRecsReturned { get; set; }
    [DataMember(Order = 4)]
    public DateTime JobStart
    {
      get { return this._JobStart; }
      set { this._JobStart = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
    }

    [DataMember(Order = 5)]
    public string LockDriverVersion { get; set; }
    [DataMember(Order = 6)]
    public long LockRecordsProcessed { get; set; }
    [DataMember(Order = 7)]
    public long LocksCreated { get; set; }
    [DataMember(Order = 8)]
    public long LockBlockedOpens { get; set; }

    public override string ToString()
    {
      // ToLocalTime treats the Unspecified JobStart as UTC and shifts it by the local zone offset,
      // so the printed time is local only if JobStart held UTC.
      return string.Format("JrnlJobStatistics JobId={0}, JobDisplayId={1}, NumRecsReturned={2:n0}, JobStart.ToLocalTime={3:yyyy-MM-dd HH:mm:ss}" + Environment.NewLine + "    LockDriverVersion={4}, LockRecordsProcessed={5:n0}, LocksCreated={6:n0}, LockBlockedOpens={7:n0}", this.JobId.ToString(), this.JobDisplayId, this.NumRecsReturned, this.JobStart.ToLocalTime(), this.LockDriverVersion, this.LockRecordsProcessed, this.LocksCreated, this.LockBlockedOpens);
    }

    public
                      JrnlJobStatistics()
    {
      // Sets JobStart through its setter, so it starts with Unspecified kind instead of
      // DateTime.MinValue.
      this.JobStart = DBDateZero;
    }
  }

  //  Progress Log Journaling status sent from a MELRADEX File I/O Extended Scheduler parent service to a Status requestor such as the Scheduler Administrator.
  [DataContract]
  public class JrnlServiceStatus
  {
    [DataMember(Order = 1)]
    public string ServiceVersionString { get; set; }
    [DataMember(Order = 2)]
    public int ServiceVersion { get; set; }
    [DataMember(Order = 3)]
    public int ServiceRelease { get; set; }
    private DateTime _CurrentUTCTime;
    [DataMember(Order = 4)]
    public DateTime CurrentUTCTime
    {
      get { return this._CurrentUTCTime; }
      set { this._CurrentUTCTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
    }

    /// <summary>
    /// This property has the same name as the statically imported DBDateZero, so inside this class
    /// the bare name DBDateZero means the property.
    /// </summary>
    private DateTime _DBDateZero;
    [DataMember(Order = 5)]
    public DateTime DBDateZero
    {
      get { return this._DBDateZero; }
      set { this._DBDateZero = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
    }

    [DataMember(Order = 6)]
    public int TimeZoneUtcOffset { get; set; }
    private DateTime _ServiceStartTime;
    [DataMember(Order = 7)]
    public DateTime ServiceStartTime
    {
      get { return this._ServiceStartTime; }
      set { this._ServiceStartTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
    }

    [DataMember(Order = 8)]
    public List<JrnlJobStatistics> Jobs { get; set; }
    [DataMember(Order = 9)]
    public List<JrnlVolumeStatistics> Volumes { get; set; }
    [DataMember(Order = 10)]
    public string StatusMessage { get; set; }
    [DataMember(Order = 11)]
    public JrnlStatus_Flags Flags { get; set; }

    /// <summary>
    /// The values are single bits so they can be combined; ToString of a combination lists the
    /// names, e.g. "ClientMustUpgrade, FullStatus".
    /// </summary>
    [Flags]
    public enum JrnlStatus_Flags : int
    {
      None = 0,
      ClientMustUpgrade = 1,
      ClientUpgradeRecommended = 2,
      FullStatus = 4
    }

    public
                          override
              string ToString()
    {
      var Ary = default(JrnlJobStatistics[]);
      var Ary2 = default(JrnlVolumeStatistics[]);
      StringBuilder StrBld = default;


      StrBld = new StringBuilder(1024);
      StrBld.Append(string.Format("JrnlServiceStatus ServiceVersionString={0}, ServiceVersion={1}, ServiceRelease={2}, ServiceStartTime.ToLocalTime={3:yyyy-MM-dd HH:mm:ss}", this.ServiceVersionString, this.ServiceVersion, this.ServiceRelease, this.ServiceStartTime.ToLocalTime()));
      StrBld.Append(Environment.NewLine);
      // CurrentUTCTime is printed raw and again through ToLocalTime, which treats its Unspecified
      // kind as UTC.
      StrBld.AppendFormat("    CurrentUTCTime={0:yyyy-MM-dd HH:mm:ss}, .ToLocalTime={1:yyyy-MM-dd HH:mm:ss}, DBDateZero={2:yyyy-MM-dd HH:mm:ss}, TimeZoneUtcOffset={3}, Flags={4}", this.CurrentUTCTime, this.CurrentUTCTime.ToLocalTime(), this.DBDateZero, this.TimeZoneUtcOffset, this.Flags.ToString());
      if ((this.StatusMessage ?? "").Length > 0)
      {
        StrBld.Append(Environment.NewLine);
        StrBld.Append("    StatusMessage="); StrBld.Append(this.StatusMessage);
      }
      // A blank line separates the header from the job entries, and the same is done for the
      // volume entries below.
      if (this.Jobs != null)
      {
        StrBld.Append(Environment.NewLine);
        // The loop walks an array copy of Jobs, not the list itself.
        Ary = Jobs.ToArray();
        foreach (var Stats in Ary)
        {
          StrBld.Append(Environment.NewLine);
          StrBld.Append(Stats.ToString());
        }
      }
      if (this.Volumes != null)
      {
        StrBld.Append(Environment.NewLine);
        Ary2 = Volumes.ToArray();
        foreach (var Stats in Ary2)
        {
          StrBld.Append(Environment.NewLine);
          StrBld.Append(Stats.ToString());
        }
      }
      return StrBld.ToString();
    }

    public
                  JrnlServiceStatus()
    {
      // Qualified with the class name because the bare DBDateZero would resolve to this object's
      // own DBDateZero property.
      this.CurrentUTCTime = LandaRia.MELRADEXBase.DBDateZero; this.DBDateZero = LandaRia.MELRADEXBase.DBDateZero; this.ServiceStartTime = LandaRia.MELRADEXBase.DBDateZero;
    }
  }

  //  Progress Log Journaling status sent from a MELRADEX File I/O Extended Scheduler parent service to a Status requestor such as the Scheduler Administrator.
  [DataContract]
  public class 
                JrnlVolumeStatistics
  {
    [DataMember(Order = 1)]
    public long FRNLookups { get; set; }
    [DataMember(Order = 2)]
    public long FRNSearchRecords { get; set; }
    [DataMember(Order = 3)]
    public string DriveLetter { get; set; }
    [DataMember(Order = 4)]
    public bool UsingLocking { get; set; }
    [DataMember(Order = 5)]
    public int NumCashedFRNs { get; set; }
    [DataMember(Order = 6)]
    public int FRNSearchFailures { get; set; }

    public override string ToString()
    {
      return string.Format("JrnlVolumeStatistics DriveLetter={0}, UsingLocking={1}, NumCashedFRNs={2:n0}," + Environment.NewLine + "    FRNLookups={3:n0}, FRNSearchRecords={4:n0}, FRNSearchFailures={5:n0}", this.DriveLetter, this.UsingLocking, this.NumCashedFRNs, this.FRNLookups, this.FRNSearchRecords, this.FRNSearchFailures);
    }
  }

  //  Progress Log Journaling status sent from a MELRADEX File I/O Extended Scheduler parent service to a Status requestor such as the Scheduler Administrator.
  [DataContract]
  public class LicenseUpdate
  {
    [DataMember(Order = 1)]
    public ProductIds ProductIntId { get; set; }
    [DataMember(Order = 2)]
    public LicenseUpdate_Flags Flags { get; set; }
    [DataMember(Order = 3)]
    public int ServersAvailable { get; set; }
    [DataMember(Order = 4)]
    public int WorkstationsAvailable { get; set; }
    [DataMember(Order = 5)]
    public List<SPILicense.SPI_ActiveMachine> Activations { get; set; }
    [DataMember(Order = 6)]
    public System.Guid RequestId { get; set; }

    /// <summary>
    /// None is the only value, so Flags can only print as "None" unless other bits are cast in.
    /// </summary>
    [Flags]
    public enum LicenseUpdate_Flags : int
    {
      None = 0
    }

    public override string ToString()
    {
      StringBuilder StrBld = default;
      var arrayObj0 = default(SPILicense.SPI_ActiveMachine[]);


      StrBld = new StringBuilder(2048);
      StrBld.Append("LicenseUpdate ");
      StrBld.AppendFormat("ProductIntId={0}", this.ProductIntId.ToString());
      StrBld.AppendFormat(", Flags={0}", this.Flags.ToString());
      StrBld.AppendFormat(", ServersAvailable={0:n0}", this.ServersAvailable);
      StrBld.AppendFormat(", WorkstationsAvailable={0:n0}", this.WorkstationsAvailable);
      StrBld.AppendFormat(", RequestId={0}", this.RequestId);
      // A blank line is written before each activation's text.
      if (this.Activations != null)
      {
        arrayObj0 = Activations.ToArray();
        foreach (var Machine in arrayObj0)
        {
          StrBld.Append(Environment.NewLine);
          StrBld.Append(Environment.NewLine);
          StrBld.Append(Machine.ToString());
        }
      }
      return StrBld.ToString();
    }
  }


  //  Lock status sent from a MELRADEX File I/O Extended Scheduler service to a MELRADEXFileIO/Journaling Run-time Instance
  [DataContract]
  public class LockList
  {
    [DataMember(Order = 1)]
    public System.Guid ComServiceId { get; set; }
    [DataMember(Order = 2)]
    public System.Guid JobKey { get; set; }
    private DateTime _TimeStamp;
    [DataMember(Order = 3)]
    public DateTime TimeStamp
    {
      get { return this._TimeStamp; }
      set { this._TimeStamp = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
    }

    [DataMember(Order = 4)]
    public LockList_Flags Flags { get; set; }
    /// <summary>
    /// The initializer gives a newly constructed LockList an empty list; the DataContractSerializer
    /// runs no constructors or initializers, so after deserialization Locks holds only what was
    /// sent, or null.
    /// </summary>
    [DataMember(Order = 5)]
    public List<LockStatus> Locks { get; set; } = new List<LockStatus>();
    [DataMember(Order = 6)]
    public bool ViaServiceBus { get; set; }
    [DataMember(Order = 7)]
    public long BlockNumber { get; set; }
    [DataMember(Order = 8)]
    public int ClientVersion { get; set; }
    [DataMember(Order = 9)]
    public System.Guid RequestId { get; set; }

    /// <summary>
    /// Single-bit values that combine; MoveLockStatus sets and clears EndOfCompleteList.
    /// </summary>
    [Flags]
    public enum LockList_Flags : int
    {
      None = 0,
      ReturnLockList = 1,
      LocksFromService = 2,
      StartOfCompleteList = 4,
      EndOfCompleteList = 8,
      FullLockListRequest = 16,
      FullLockListIncluded = 32,
      RunCleanup = 64,
      ComServiceSync = 128
    }

    public
                      LockList()
    {
      this.TimeStamp = DBDateZero;
    }

    /// <summary>
    /// Moves locks from the front of this list into the target LockList until the next lock's
    /// ClassSize would exceed the remaining MaxBytes, and returns the bytes moved. Example: sizes
    /// 300, 250, 400 with MaxBytes 600 move the first two (550 returned, 50 left), keep the third
    /// here, and clear EndOfCompleteList on the target. Moving stops at the first lock that does
    /// not fit, even if a later one would, so the order is kept.
    /// </summary>
    public
                  int MoveLockStatus(LockList LockList, int MaxBytes)
    {
      int ReturnValue = default;
      var Ary = default(LockStatus[]);
      int ThisClassSize = default;
      int I = default;

      ReturnValue = 0;
      // The target's earlier locks are discarded; its other flag bits are kept because
      // EndOfCompleteList is OR-ed in.
      LockList.Locks.Clear();
      LockList.Flags |= ZendaTec.LockList.LockList_Flags.EndOfCompleteList;
      // With nothing to move the target is left empty, marked as end of list, and 0 is returned.
      if (this.Locks.Count == 0)
        return ReturnValue;
      // Setting Capacity is allowed here because the target was just cleared and its Count is 0.
      LockList.Locks.Capacity = this.Locks.Count;
      I = 0;
      for (var loopTo = this.Locks.Count - 1; I <= loopTo; I++)
      {
        ThisClassSize = this.Locks[I].ClassSize;
        // If even the first lock exceeds MaxBytes nothing moves, 0 is returned, and RemoveRange(0,
        // 0) below leaves this list unchanged.
        if (ThisClassSize > MaxBytes)
          break;
        ReturnValue += ThisClassSize;
        // LockStatus is a class, so the same object goes into the target and the flag set below
        // also shows on it wherever else it is referenced.
        LockStatus Locky = this.Locks[I];
        Locky.Flags |= LockStatus.LockStatus_Flags.LockWasReportedToJob;
        LockList.Locks.Add(Locky);
        // MaxBytes is a by-value parameter, so only the local budget shrinks; the caller's value
        // stays as it was.
        MaxBytes -= ThisClassSize;
      }
      if (I >= this.Locks.Count)
      {
        this.Locks.Clear();
      }
      else
      {
        // Some locks remain, so the target is not the end of the list; they are sent by a later
        // call.
        LockList.Flags &= ~LockList_Flags.EndOfCompleteList;
        this.Locks.RemoveRange(0, I);
      }
      return ReturnValue;
    }

    public
          int ClassSize
    {
      get
      {
        int ReturnValue = default;
        var Ary = default(LockStatus[]);

        // Fixed part: 12 + 8 + 8 + 8 + 48 = 84 bytes, to which each lock's own ClassSize is added.
        ReturnValue = 12 /* 3 ints */ + 8 /* 1 long */ + 8 /* 1 DateTime */;   // assumes DateTime is a 64-bit int
        ReturnValue += 8 /* 1 Enum */;
        ReturnValue += 48;
        if (this.Locks != null)
        {
          Ary = Locks.ToArray();
          foreach (var LockStatus in Ary)
            ReturnValue += LockStatus.ClassSize;
        }
        return ReturnValue;
      }
    }

    public override
          string ToString()
    {

      // The parameterless form includes every lock.
      return this.ToString(true);
    }

    public
                  string ToString(bool IncludeLocks)
    {
      StringBuilder StrBld = default;
      var Ary = default(LockStatus[]);

      StrBld = new StringBuilder(4096);
      StrBld.AppendFormat("LockList JobKey={0}, TimeStamp={1}", this.JobKey.ToString(), this.TimeStamp);
      StrBld.Append(Environment.NewLine); StrBld.Append("    ");
      StrBld.AppendFormat("Flags={0}, ComServiceId={1}", this.Flags.ToString(), this.ComServiceId.ToString());
      StrBld.AppendFormat(", RequestId={0}", this.RequestId);
      StrBld.AppendFormat(", ClassSize={0:n0}", this.ClassSize);
      if (SharedHelper.TraceSerializedSizes)
        StrBld.AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize(this));
      StrBld.Append(Environment.NewLine);
      StrBld.Append("    ");
      // Locks.Count is read without a null check, unlike ClassSize and Clone. ClientVersion prints
      // in hex, e.g. 26 as 0x1a.
      StrBld.AppendFormat("Locks.Count={0:n0}, BlockNumber={1:n0}, ViaServiceBus={2}, ClientVersion=0x{3:x}", this.Locks.Count, this.BlockNumber, this.ViaServiceBus, ClientVersion);
      if (IncludeLocks)
      {
        for (int Idx = 0, loopTo = this.Locks.Count - 1; Idx <= loopTo; Idx++)
        {
          StrBld.Append(Environment.NewLine);
          StrBld.Append(Environment.NewLine);
          // Each lock is indented four spaces and preceded by a blank line.
          StrBld.Append(Locks[Idx].ToString(4));
        }
      }
      return StrBld.ToString();
    }

    public
                LockList Clone()
    {
      LockList ReturnValue = default;
      var Ary = default(LockStatus[]);

      ReturnValue = (LockList)this.MemberwiseClone();
      // The copy gets a new RequestId, so it never carries the original's id.
      ReturnValue.RequestId = Guid.NewGuid();
      if (this.Locks != null)
      {
        // Each lock is cloned, so flag changes on the copy's locks do not reach the original's;
        // each lock clone is itself shallow.
        ReturnValue.Locks = new List<LockStatus>(this.Locks.Count);
        Ary = this.Locks.ToArray();
        foreach (var Lock in Ary)
          ReturnValue.Locks.Add(Lock.Clone());
      }
      return ReturnValue;
    }
  }

  //  Lock status sent from a MELRADEXFileIO/Journaling Run-time Instance to a MELRADEXFileIO/Journaling Extended Scheduler service
  [DataContract]
  public class LockStatus
  {
    /// <summary>
    /// Caches ClassSize; 0 means not yet computed. Once set it is not recomputed, so later changes
    /// to the strings or BlockedUsers do not update it.
    /// </summary>
    private int _ClassSize;
    private DateTime _LockStartTime;
    [DataMember(Order = 1)]
    public DateTime LockStartTime
    {
      get { return this._LockStartTime; }
      set { this._LockStartTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
    }

    [DataMember(Order = 2)]
    public string LockingServiceSID { get; set; }
    [DataMember(Order = 3)]
    public string ComputerName { get; set; }
    [DataMember(Order = 4)]
    public int RelationId { get; set; }
    [DataMember(Order = 5)]
    public int RootIndex { get; set; }
    [DataMember(Order = 6)]
    public int RuleIndex { get; set; }
    [DataMember(Order = 7)]
    public string Folder { get; set; }
    [DataMember(Order = 8)]
    public string FileName { get; set; }
    [DataMember(Order = 9)]
    public string LockOwner { get; set; }
    [DataMember(Order = 10)]
    public string[] BlockedUsers { get; set; }
    [DataMember(Order = 11)]
    public LockStatus_Flags Flags { get; set; }
    [DataMember(Order = 12)]
    public System.Guid LockId { get; set; }
    [DataMember(Order = 13)]
    public System.Guid JobKey { get; set; }

    // Time value meaningful only on client.
    private DateTime _NextLockTestTime;
    /// <summary>
    /// No DataMember attribute, so this value and the two properties below are not serialized and
    /// start at their defaults on the receiving side.
    /// </summary>
    public DateTime NextLockTestTime
    {
      get { return this._NextLockTestTime; }
      set { this._NextLockTestTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
    }

    // A LinkedList<LockStatus>.LinkedListNode. 
    public LinkedListNode<LockStatus> LockTestNode { get; set; }

    // Log Service Job Key (GUID) that created the LockTestNode. 
    public Guid ActiveJobKeyForLockTestNode { get; set; }

    /// <summary>
    /// Bits up to 0x400 and from 0x800 on combine freely; the aliases at the end reuse existing
    /// bits, so ToString of a value with an aliased bit may print either name.
    /// </summary>
    [Flags]
    public enum LockStatus_Flags : int
    {
      None = 0,
      ContainsSubfolder = 1,
      MonitorForClose = 2,
      CloseSentToJob = 4,
      ForceLockRelease = 8,
      MultipleLocks = 16,
      FileClosedEvent = 32,
      TestedForFolder = 64,
      LockRelease = 128,
      NoTriggerEventNeeded = 256,
      FolderLockNeeded = 512,
      LockWasReportedToJob = 1024,

      // States the lock manager keeps.
      CheckCloseOnReopen = 0x800,
      CloseTestPending = 0x1000,
      Deleted = 0x2000,
      FailedToOpen = 0x4000,
      IsClosed = 0x8000,
      LockClosed = 0x10000,
      LockItem = 0x20000,
      LockLostRequiresUserAttentionSupressed = 0x40000,
      LockLostRequiresUserAttentionWasNotified = 0x80000,
      NeedsLockTest = 0x100000,
      ShowAll = 0x200000,
      ShowDeleted = 0x400000,
      Unlocked = 0x800000,
      UseMasterlist = 0x1000000,
      NotReallyBlocked = 0x2000000,

      // Other names the lock manager uses for the same bits.
      LockSubfolders = ContainsSubfolder,
      LockReleased = LockRelease,
      Released = LockRelease,
      ReportedToJob = LockWasReportedToJob
    }

    /// <summary>
    /// The Flags bits under the name the status service tests.
    /// </summary>
    [Flags]
    public enum StatusFlags : int
    {
      None = 0,
      NotReallyBlocked = LockStatus_Flags.NotReallyBlocked
    }

    public
                  LockStatus Clone()
    {
      // A shallow copy: BlockedUsers, LockTestNode and the cached _ClassSize are all shared with
      // or copied from the original.
      return (LockStatus)this.MemberwiseClone();
    }

    public override string ToString()
    {

      return this.ToString(0);
    }

    public
                  string ToString(int Indent)
    {
      StringBuilder StrBld = default;
      string IndentString = "";

      if (Indent > 0)
        IndentString = new string(' ', Indent);
      StrBld = new StringBuilder(1024);
      StrBld.Append(IndentString); StrBld.Append("LockStatus ");
      StrBld.AppendFormat("ComputerName={0}, Folder={1}, FileName={2}", this.ComputerName, this.Folder, this.FileName);
      StrBld.Append(Environment.NewLine); StrBld.Append(IndentString); StrBld.Append("    ");
      StrBld.AppendFormat("LockOwner={0}, LockingServiceSID={1}, LockStartTime.ToLocalTime={2:yyyy-MM-dd HH:mm:ss}", this.LockOwner, this.LockingServiceSID, this.LockStartTime.ToLocalTime());
      StrBld.Append(Environment.NewLine); StrBld.Append(IndentString); StrBld.Append("    ");
      // NextLockTestTime.ToLocalTime treats the Unspecified value as UTC before shifting it to
      // local time.
      StrBld.AppendFormat("RelationId={0}, RootIndex={1}, Flags={2}, NextLockTestTime.ToLocalTime={3:yyyy-MM-dd HH:mm:ss}, ActiveJobKeyForLockTestNode={4}", this.RelationId, this.RootIndex, this.Flags.ToString(), this.NextLockTestTime.ToLocalTime(), this.ActiveJobKeyForLockTestNode);
      StrBld.Append(Environment.NewLine); StrBld.Append(IndentString); StrBld.Append("    ");
      StrBld.AppendFormat("LockId={0}, JobKey={1}", this.LockId.ToString(), this.JobKey.ToString());
      StrBld.AppendFormat(", ClassSize={0:n0}", this.ClassSize);
      if (SharedHelper.TraceSerializedSizes)
        StrBld.AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize(this));
      // The BlockedUsers line only appears when the array is non-null.
      if (this.BlockedUsers != null)
      {
        StrBld.Append(Environment.NewLine); StrBld.Append(IndentString); StrBld.Append("    ");
        StrBld.AppendFormat("BlockedUsers={0}", DisplayArray(this.BlockedUsers, true));
      }
      return StrBld.ToString();
    }

    public
          int ClassSize
    {
      get
      {
        // A real size is never 0, because the fixed part below is already 138 bytes, so 0 can
        // safely mean not computed.
        if (this._ClassSize == 0)
        {
          // Fixed part: 16 + 8 + 48 + 8 + 48 = 128 bytes.
          this._ClassSize = 16 /* (3 ints + pad)  */ + 8 /* 1*8 */ + 48 /* 6*8 */ + 8 /* 1*8 */ + 48 /* 6*8 */;
          System.Text.UTF8Encoding Utf8 = new System.Text.UTF8Encoding();
          // Adds 2 bytes for each of the five strings and the UTF-8 length of all of them joined
          // (null counts as empty). Example: strings totaling 40 bytes give 128 + 10 + 40 = 178.
          this._ClassSize += 10 /* 5*2 */ + Utf8.GetByteCount(this.LockingServiceSID + this.ComputerName + this.Folder + this.FileName + this.LockOwner);
          if (this.BlockedUsers != null)
          {
            // Each blocked user costs 8 bytes, plus 2 and its UTF-8 length below. Continuing the
            // example with "ann" and "bo": 178 + 16 + 5 + 4 = 203.
            this._ClassSize += 8 * this.BlockedUsers.Length;
            // GetUpperBound(0) is Length - 1, so an empty array adds nothing in this loop; null
            // entries count as empty strings.
            for (int Idx = 0, loopTo = this.BlockedUsers.GetUpperBound(0); Idx <= loopTo; Idx++)
              this._ClassSize += 2 /* 1*2 */ + Utf8.GetByteCount(this.BlockedUsers[Idx] ?? "");
          }
        }
        return this._ClassSize;
      }
    }

    public
                      LockStatus()
    {
      // Both dates go through their setters, so they start at DBDateZero with Unspecified kind.
      this.LockStartTime = DBDateZero; this.NextLockTestTime = DBDateZero;
    }
  }
}
