/*
 * Defines the data contracts passed over the service boundary: a reply message, a file version
 * record, a service status snapshot, a file reference number made of two 64-bit halves, a job
 * group status, and two sets of job counters. Each type is a property bag marked for DataContract
 * serialization, and the DataMember Order values set the sequence of members on the wire. DateTime
 * setters force DateTimeKind.Unspecified, so dates are stored and sent without a kind. ToString
 * methods build multi-line trace text. FileVersion, JobGroupStatus and both statistics classes
 * also append an estimated ClassSize, and they add SharedHelper.SerializedSize only when
 * SharedHelper.TraceSerializedSizes is on.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Runtime.Serialization;
using System.ServiceModel;

using MELRADEXEnums = ElvaVo.MELRADEXEnums;
using WinAPIs = ElvaVo.WinAPIs;
using MELRADEXBase = LandaRia.MELRADEXBase;

namespace ZendaTec
{
  /// <summary>
  /// Reply contract whose only serialized member is the Message string, so any outcome a caller
  /// reads comes through that text.
  /// </summary>
  [DataContract()]
  public class FileTaskRequestReply
  {
    [DataMember(Order = 1)]
    public String Message
    {
      get;
      set;
    }
  }

  /// <summary>
  /// Describes one version of a file: its root id, name and version number, dates, size, archive
  /// type and attribute bits. Only members marked DataMember are serialized, so FileIOAttributes
  /// and ClassSize are computed locally and never travel.
  /// </summary>
  [DataContract()]  
  public class FileVersion
  {
    [DataMember(Order = 1)]
    public Guid RootPathId
    {
      get;
      set;
    }
    [DataMember(Order = 2)]
    public String FileName
    {
      get;
      set;
    }
    [DataMember(Order = 3)]
    public int VersionNumber
    {
      get;
      set;
    }
    /// <summary>
    /// Backing field, so the setter can normalize the kind before storing.
    /// </summary>
    private DateTime _ModDate;
    [DataMember(Order = 4)]
    public DateTime ModDate
    {
      get
      {
        return (_ModDate);
      }
      // SpecifyKind keeps the ticks and only clears the kind, so a Utc or Local value is stored as
      // the same clock reading, not converted. Without it, the serializer would write the kind or
      // an offset into the value.
      set
      {
        _ModDate = DateTime.SpecifyKind(value, DateTimeKind.Unspecified);
      }
    }
    private DateTime _CreateDate;
    [DataMember(Order = 5)]
    public DateTime CreateDate
    {
      get
      {
        return (_CreateDate);
      }
      // Same normalization as ModDate: a Utc value reading 12:00 is stored as 12:00 with
      // Unspecified kind.
      set
      {
        _CreateDate = DateTime.SpecifyKind(value, DateTimeKind.Unspecified);
      }
    }
    [DataMember(Order = 6)]
    public Int64 FileSize
    {
      get;
      set;
    }
    [DataMember(Order = 7)]
    public MELRADEXEnums.ArchInternalTypes ArchiveType
    {
      get;
      set;
    }
    /// <summary>
    /// Serialized attribute bits in the WinAPIs enum form; FileIOAttributes is a view onto this
    /// same stored value.
    /// </summary>
    [DataMember(Order = 8)]
    public WinAPIs.FileAttributes FileAttributes
    {
      get;
      set;
    }
    /// <summary>
    /// Unserialized view that casts the stored bits to and from System.IO.FileAttributes. The cast
    /// copies the integer unchanged, so a flag keeps its meaning only where both enums give it the
    /// same value.
    /// </summary>
    public System.IO.FileAttributes FileIOAttributes
    {
      get
      {
        return ((System.IO.FileAttributes)FileAttributes);
      }
      set
      {
        FileAttributes = (WinAPIs.FileAttributes)value;
      }
    }

    /// <summary>
    /// Builds three trace lines. The n0 format adds group separators, so FileSize 1234567 prints as
    /// 1,234,567 under an en-US culture, and dates print in 24-hour form with no zone or kind.
    /// </summary>
    public override String ToString()
    {
      System.Text.StringBuilder var = new System.Text.StringBuilder(1024);
      var.Append("FileVersion ");
      var.AppendFormat("RootPathId={0}, FileName={1}", RootPathId, FileName);
      var.Append(Environment.NewLine);
      var.Append("    ");
      var.AppendFormat("VersionNumber={0:n0}, ModDate={1:yyyy-MM-dd HH:mm:ss}, CreateDate={2:yyyy-MM-dd HH:mm:ss}, FileSize={3:n0}", VersionNumber, ModDate, CreateDate, FileSize);
      var.AppendFormat(", ClassSize={0:n0}", ClassSize);
      // With the flag off, SerializedSize is never called, and ToString only formats fields.
      if (SharedHelper.TraceSerializedSizes)
      {
        var.AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize<FileVersion>(this));
      }
      var.Append(Environment.NewLine);
      var.Append("    ");
      // Enum ToString prints member names, and for combined attribute bits it prints a
      // comma-separated list of names.
      var.AppendFormat("ArchiveType={0}, FileIOAttributes={1}", ArchiveType.ToString(), FileIOAttributes.ToString());
      return (var.ToString());
    }

    /// <summary>
    /// An estimate, not a measured memory or wire size. The fixed part is 5*4 + 8 + 4*4 = 44 bytes,
    /// plus 2 bytes (sizeof UInt16) and the UTF-8 byte count of FileName. For "report.txt" (10
    /// bytes) the result is 44 + 2 + 10 = 56.
    /// </summary>
    public int ClassSize
    {
      get
      {
        int SizeBase = (sizeof(int) * 5)                                      // int             VersionNumber;
          + (sizeof(Int64) * 1)                                               // Int64           FileSize;
          + (sizeof(int) * 4);                                                // 4 enums;

        System.Text.UTF8Encoding coder = new System.Text.UTF8Encoding();
        // A null FileName is replaced by empty, so GetByteCount never receives null and the result
        // is 46. Multibyte characters count per encoded byte, so "é" adds 2.
        SizeBase += sizeof(UInt16) + coder.GetByteCount(FileName ?? String.Empty);          // FileName
        return (SizeBase);
      }
    }
    
    /// <summary>
    /// Both dates start at MELRADEXBase.DBDateZero instead of the default DateTime.MinValue.
    /// Because they are set through the setters, they are stored with Unspecified kind.
    /// </summary>
    public FileVersion()
    {
      ModDate = MELRADEXBase.DBDateZero;
      CreateDate = MELRADEXBase.DBDateZero;
    }
    /// <summary>
    /// Shallow copy. Every member is a value type, an enum or an immutable string, so the copy
    /// shares nothing that can change under the original.
    /// </summary>
    public FileVersion Clone()
    {
      return ((FileVersion)base.MemberwiseClone());
    }
  }

  /// <summary>
  /// Snapshot a file I/O service reports about itself: version numbers, clock and zero-date values,
  /// feature flags, OS text, RDC version bounds, a status message and per-connection latencies.
  /// </summary>
  [DataContract()]
  public class IOServiceStatus
  {
    [DataMember(Order = 1)]
    public String ServiceVersionString
    {
      get;
      set;
    }
    [DataMember(Order = 2)]
    public Int32 ServiceVersion
    {
      get;
      set;
    }
    [DataMember(Order = 3)]
    public Int32 ServiceRelease
    {
      get;
      set;
    }
    /// <summary>
    /// Carries the service's zero-date value; its setter clears the kind like the other dates here.
    /// </summary>
    private DateTime _DBDateZero;
    [DataMember(Order = 4)]
    public DateTime DBDateZero         
    {
      get
      {
        return (_DBDateZero);
      }
      set
      {
        _DBDateZero = DateTime.SpecifyKind(value, DateTimeKind.Unspecified);
      }
    }
    [DataMember(Order = 5)]
    public System.Int32 TimeZoneUtcOffset        
    {
      get;
      set;
    }
    /// <summary>
    /// Stored with Unspecified kind despite the name; ToString relies on ToLocalTime treating an
    /// Unspecified value as UTC when it converts.
    /// </summary>
    private DateTime _CurrentUTCTime;
    [DataMember(Order = 6)]
    public DateTime CurrentUTCTime
    {
      get
      {
        return (_CurrentUTCTime);
      }
      set
      {
        _CurrentUTCTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified);
      }
    }
    private DateTime _ServiceStartTime;
    [DataMember(Order = 7)]
    public DateTime ServiceStartTime     
    {
      get
      {
        return (_ServiceStartTime);
      }
      set
      {
        _ServiceStartTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified);
      }
    }
    /// <summary>
    /// Bit flags that combine by OR. For example, LockingInstalled | SharedServices is 0x0005, and
    /// its ToString prints "LockingInstalled, SharedServices".
    /// </summary>
    [Flags]
    public enum SystemFeatures
    {
      None = 0,
      LockingInstalled = 0x0001,
      DelayFileCopies = 0x0002,
      SharedServices = 0x0004,    // the file I/O service runs shared services (the desktop mirrors it in Servers.Flags)
    }
    [DataMember(Order = 8)]
    public SystemFeatures SystemFeatureFlags
    {
      get;
      set;
    }
    [DataMember(Order = 9)]
    public String OSVersionString
    {
      get;
      set;
    }
    [DataMember(Order = 10)]
    public Int32 RDCVersion
    {
      get;
      set;
    }
    /// <summary>
    /// Both versions are plain integers; nothing in this class compares RDCVersion with
    /// MinimumRDCVersion.
    /// </summary>
    [DataMember(Order = 11)]
    public Int32 MinimumRDCVersion
    {
      get;
      set;
    }
    [DataMember(Order = 12)]
    public String StatusMessage
    {
      get;
      set;
    }
    /// <summary>
    /// May be null, and ToString allows for that. Each key is printed as the latency target, and
    /// each value is printed with three decimals and an ms label.
    /// </summary>
    [DataMember(Order = 13)]
    public Dictionary<String, float> ConnectionsLatency
    {
      get;
      set;
    }

    /// <summary>
    /// ServiceStartTime and CurrentUTCTime are printed through ToLocalTime, which reads an
    /// Unspecified value as UTC. A stored 12:00 prints as 14:00 on a UTC+2 machine, while
    /// CurrentUTCTime is also printed raw beside its local form.
    /// </summary>
    public override String ToString()
    {
      System.Text.StringBuilder var = new System.Text.StringBuilder(1024);
      var.Append(String.Format("IOServiceStatus ServiceVersionString={0}, ServiceVersion={1}, ServiceRelease={2}"
      + Environment.NewLine
      + "    ServiceStartTime.ToLocalTime={3:yyyy-MM-dd HH:mm:ss}, SystemFeatureFlags={4}, OSVersionString={5}", ServiceVersionString, ServiceVersion, ServiceRelease, ServiceStartTime.ToLocalTime(), SystemFeatureFlags.ToString(), OSVersionString));
      var.Append(Environment.NewLine + String.Format("    CurrentUTCTime={0:yyyy-MM-dd HH:mm:ss}, .ToLocalTime={1:yyyy-MM-dd HH:mm:ss}, DBDateZero={2:yyyy-MM-dd HH:mm:ss}, TimeZoneUtcOffset={3}, RDCVersion={4}, MinimumRDCVersion={5}", CurrentUTCTime, CurrentUTCTime.ToLocalTime(), DBDateZero, TimeZoneUtcOffset, RDCVersion, MinimumRDCVersion));
      // A null dictionary is skipped rather than iterated. Each entry gets its own line, so key
      // "srv1" with 2.5 prints "Latency to srv1 = 2.500ms".
      if (ConnectionsLatency != null)
      {
        foreach (KeyValuePair<String, float> connL in ConnectionsLatency)
        {
          var.Append(Environment.NewLine);
          var.AppendFormat("    Latency to {0} = {1:n3}ms", connL.Key, connL.Value);
        }
      }
      // Null and empty messages are treated alike, and neither produces a StatusMessage line.
      if ((StatusMessage ?? String.Empty).Length > 0)
      {
        var.Append(Environment.NewLine);
        var.Append("    StatusMessage=");
        var.Append(StatusMessage);
      }
      return (var.ToString());
    }

    /// <summary>
    /// All three dates go through their setters to MELRADEXBase.DBDateZero with Unspecified kind.
    /// The strings and the latency dictionary stay null until set.
    /// </summary>
    public IOServiceStatus()
    {
      DBDateZero = MELRADEXBase.DBDateZero;
      CurrentUTCTime = MELRADEXBase.DBDateZero;
      ServiceStartTime = MELRADEXBase.DBDateZero;
    }
  }

  /// <summary>
  /// As a value type, default(FRN) has both halves 0, and assigning an FRN copies both halves.
  /// </summary>
  [DataContract()]
  // structure equivalent for RDC_FRN to support serialization
  public struct FRN : IComparable<FRN>
  {
    [DataMember(Order = 1)]
    public Int64 FRN1
    {
      get;
      set;
    }
    [DataMember(Order = 2)]
    public Int64 FRN2
    {
      get;
      set;
    }
    /// <summary>
    /// Orders by FRN1 first and uses FRN2 only to break ties, as signed Int64 comparisons. So
    /// {FRN1=1, FRN2=9} sorts before {FRN1=2, FRN2=0}, and a negative half sorts before any
    /// positive one.
    /// </summary>
    public int CompareTo(FRN other)
    {
      int var = 0;
      var = FRN1.CompareTo(other.FRN1);
      if (var == 0)
      {
        var = FRN2.CompareTo(other.FRN2);
      }
      return (var);
    }
    /// <summary>
    /// When FRN2 is zero, FRN1 is printed as 16 hex digits, so FRN1=0x1a gives
    /// FRN=0x000000000000001a. Otherwise FRN1 is printed without padding and FRN2 is padded to 16
    /// digits, so FRN1=1, FRN2=2 gives FRN=0x10000000000000002.
    /// </summary>
    public override string ToString()
    {
      if (FRN2 == 0)
      {
        return (String.Format("FRN=0x{0:x16}", FRN1));
      }
      else
      {
        return (String.Format("FRN=0x{0:x}{1:x16}", FRN1, FRN2));
      }
    }
  }
  /// <summary>
  /// Status of one job group, with both Guid and integer identities for the group and its parent,
  /// plus an object status, flag bits and descriptive strings. The Order values leave gaps (5 to
  /// 10, 11 to 20), but the serializer uses only their relative order.
  /// </summary>
  [DataContract()]
  public class JobGroupStatus
  {
    [DataMember(Order = 1)]
    public Guid DBGuid
    {
      get;
      set;
    }
    [DataMember(Order = 2)]
    public Guid GroupIdGuid
    {
      get;
      set;
    }
    [DataMember(Order = 3)]
    public Guid ParentGroupIdGuid
    {
      get;
      set;
    }
    [DataMember(Order = 4)]
    public int GroupId
    {
      get;
      set;
    }
    [DataMember(Order = 5)]
    public int ParentGroupId
    {
      get;
      set;
    }
    [DataMember(Order = 10)]
    public MELRADEXEnums.JobObjectStatus ObjectStatus
    {
      get;
      set;
    }
    /// <summary>
    /// Serialized flag bits that combine by OR; Deleted | Scheduled is 3.
    /// </summary>
    [Flags]
    public enum JobGroupStatus_Flags : int
    {
      None = 0,
      Deleted = 0x00000001,
      Scheduled = 0x00000002
    }
    /// <summary>
    /// The Flags bits under the names the status monitor tests.
    /// </summary>
    [Flags]
    public enum CmdGroupStatusFlags : int
    {
      None = 0,
      /// <summary>
      /// Values are taken from JobGroupStatus_Flags, so casting Flags to this enum keeps each bit:
      /// Deleted stays 0x1, and Scheduled reads as HasGroupSchedule at 0x2.
      /// </summary>
      Deleted = JobGroupStatus_Flags.Deleted,
      HasGroupSchedule = JobGroupStatus_Flags.Scheduled
    }
    [DataMember(Order = 11)]
    public JobGroupStatus_Flags Flags
    {
      get;
      set;
    }
    [DataMember(Order = 20)]
    public String GroupName
    {
      get;
      set;
    }
    [DataMember(Order = 21)]
    public String GroupDescription
    {
      get;
      set;
    }
    [DataMember(Order = 22)]
    public String SchedulerName
    {
      get;
      set;
    }
    /// <summary>
    /// Shallow copy. The members are Guids, ints, enums and immutable strings, so the copy is
    /// independent of the original.
    /// </summary>
    public JobGroupStatus Clone()
    {
      return ((JobGroupStatus)base.MemberwiseClone());
    }

    public override string ToString()
    {
      System.Text.StringBuilder var = new System.Text.StringBuilder(1024);
      var.Append("JobGroupStatus ");
      // Prints the Guid ids when GroupId is 0 and the integer ids otherwise, so a group with
      // GroupId 0 appears in the trace only by its Guids.
      if (GroupId == 0)
      {
        var.AppendFormat("GroupIdGuid={0}", GroupIdGuid);
        var.AppendFormat(", ParentGroupIdGuid={0}", ParentGroupIdGuid);
      }
      else
      {
        var.AppendFormat("GroupId={0:n0}", GroupId);
        var.AppendFormat(", ParentGroupId={0:n0}", ParentGroupId);
      }
      var.AppendFormat(", DBGuid={0}", DBGuid);

      var.Append(Environment.NewLine);
      var.Append("    ");
      var.AppendFormat("ObjectStatus={0}", ObjectStatus);
      var.AppendFormat(", Flags={0}", Flags);
      var.AppendFormat(", ClassSize={0:n0}", ClassSize);
      if (SharedHelper.TraceSerializedSizes)
      {
        var.AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize<JobGroupStatus>(this));
      }

      var.Append(Environment.NewLine);
      var.Append("    ");
      var.AppendFormat("GroupName={0}", GroupName);
      var.AppendFormat(", GroupDescription={0}", GroupDescription);
      var.AppendFormat(", SchedulerName={0}", SchedulerName);
      return (var.ToString());
    }

    /// <summary>
    /// An estimate, not a measured size. The fixed part is 4*4 + 8*4 + 3*16 = 96 bytes, plus 3*2
    /// bytes and the UTF-8 byte count of the three strings joined. With GroupName "A",
    /// GroupDescription null and SchedulerName "Sch", the joined text is "ASch" (4 bytes), so the
    /// result is 96 + 6 + 4 = 106.
    /// </summary>
    public int ClassSize
    {
      get
      {
        int SizeBase = (sizeof(int) * 4)
          + (sizeof(int) * 8)
          + (16 * 3);                                                   // 3 Guids

        System.Text.UTF8Encoding coder = new System.Text.UTF8Encoding();
        // Concatenation turns null into empty, so null members add nothing and GetByteCount never
        // sees null.
        SizeBase += (sizeof(UInt16) * 3) + coder.GetByteCount(GroupName + GroupDescription + SchedulerName);          // 3 Strings
        return (SizeBase);
      }
    }

    /// <summary>
    /// No initialization: the Guids are Guid.Empty, the ints 0, and the strings null until set.
    /// </summary>
    public JobGroupStatus()
    {

    }
  }

  /// <summary>
  /// Counters for one job: byte totals, journal item counts, file and folder tallies, exception,
  /// warning and alert counts, lock and task counts, and queue depths.
  /// </summary>
  [DataContract()]
  public class JobStatistics
  {
    [DataMember(Order = 1)]
    public Int64 BytesTransmitted
    {
      get;
      set;
    }
    [DataMember(Order = 2)]
    public Int64 BytesCopied
    {
      get;
      set;
    }
    [DataMember(Order = 3)]
    public Int64 JournalItemsProcessed
    {
      get;
      set;
    }
    [DataMember(Order = 4)]
    public Int64 JournalItemsSkipped
    {
      get;
      set;
    }
    [DataMember(Order = 5)]
    public int FilesScanned
    {
      get;
      set;
    }
    [DataMember(Order = 6)]
    public int FilesAdded
    {
      get;
      set;
    }
    [DataMember(Order = 7)]
    public int FilesReplaced
    {
      get;
      set;
    }
    [DataMember(Order = 8)]
    public int FilesDeleted
    {
      get;
      set;
    }
    [DataMember(Order = 9)]
    public int FilesAltered
    {
      get;
      set;
    }
    [DataMember(Order = 10)]
    public int FoldersScanned
    {
      get;
      set;
    }
    [DataMember(Order = 11)]
    public int FoldersAdded
    {
      get;
      set;
    }
    [DataMember(Order = 12)]
    public int FoldersDeleted
    {
      get;
      set;
    }
    [DataMember(Order = 13)]
    public int FoldersAltered
    {
      get;
      set;
    }
    [DataMember(Order = 14)]
    public int NumExceptions
    {
      get;
      set;
    }
    [DataMember(Order = 15)]
    public int NumWarnings
    {
      get;
      set;
    }
    [DataMember(Order = 16)]
    public int FolderRootScans
    {
      get;
      set;
    }
    [DataMember(Order = 17)]
    public int FolderAndSubScans
    {
      get;
      set;
    }
    [DataMember(Order = 18)]
    public int FolderSingleScans
    {
      get;
      set;
    }
    [DataMember(Order = 19)]
    public int NumLocks
    {
      get;
      set;
    }
    [DataMember(Order = 20)]
    public int NumActiveTasks
    {
      get;
      set;
    }
    [DataMember(Order = 21)]
    public int NumQueuedTasks
    {
      get;
      set;
    }
    [DataMember(Order = 22)]
    public int NumQueuedForRetry
    {
      get;
      set;
    }
    [DataMember(Order = 23)]
    public int QueuedFolderScans
    {
      get;
      set;
    }
    [DataMember(Order = 24)]
    public int QueuedJrnlEvents
    {
      get;
      set;
    }
    [DataMember(Order = 25)]
    public int QueuedFolderItems
    {
      get;
      set;
    }
    [DataMember(Order = 26)]
    public int NumAlerts
    {
      get;
      set;
    }
    [DataMember(Order = 27)]
    public int NumResolvedAlerts
    {
      get;
      set;
    }
    [DataMember(Order = 28)]
    public int TotalAlerts
    {
      get;
      set;
    }
    /// <summary>
    /// Order jumps from 28 to 33. The serializer uses only the relative order, so these two members
    /// still come last.
    /// </summary>
    [DataMember(Order = 33)]
    public Int64 ActiveBytesTransmitted
    {
      get;
      set;
    }
    [DataMember(Order = 34)]
    public Int64 ActiveBytesCopied
    {
      get;
      set;
    }

    /// <summary>
    /// Every member is a value type, so MemberwiseClone yields a full independent snapshot, and
    /// later increments on the original do not show in the copy.
    /// </summary>
    public JobStatistics Clone()
    {
      return ((JobStatistics)base.MemberwiseClone());
    }

    /// <summary>
    /// Writes one trace line per group of counters, byte totals first and queue depths last, with
    /// the estimate and optional serialized size at the end.
    /// </summary>
    public override string ToString()
    {
      System.Text.StringBuilder var = new System.Text.StringBuilder(1024);
      var.Append("JobStatistics ");
      var.AppendFormat("BytesTransmitted={0:n0}, BytesCopied={1:n0}, JournalItemsProcessed={2:n0}, JournalItemsSkipped={3:n0}", BytesTransmitted, BytesCopied, JournalItemsProcessed, JournalItemsSkipped);
      var.Append(Environment.NewLine);
      var.AppendFormat("    ActiveBytesTransmitted={0:n0}, ActiveBytesCopied={1:n0}", ActiveBytesTransmitted, ActiveBytesCopied);
      var.Append(Environment.NewLine);
      var.AppendFormat("    FilesScanned={0:n0}, FilesAdded={1:n0}, FilesReplaced={2:n0}, FilesDeleted={3:n0}, FilesAltered={4:n0}", FilesScanned, FilesAdded, FilesReplaced, FilesDeleted, FilesAltered);
      var.Append(Environment.NewLine);
      var.AppendFormat("    FoldersScanned={0:n0}, FoldersAdded={1:n0}, FoldersDeleted={2:n0}, FoldersAltered={3:n0}", FoldersScanned, FoldersAdded, FoldersDeleted, FoldersAltered);
      var.Append(Environment.NewLine);
      var.AppendFormat("    NumExceptions={0:n0}, NumWarnings={1:n0}", NumExceptions, NumWarnings);
      var.AppendFormat(", NumAlerts={0:n0}, NumResolvedAlerts={1:n0}, TotalAlerts={2:n0}", NumAlerts, NumResolvedAlerts, TotalAlerts);
      var.Append(Environment.NewLine);
      var.AppendFormat("    FolderRootScans={0:n0}, FolderAndSubScans={1:n0}, FolderSingleScans={2:n0}", FolderRootScans, FolderAndSubScans, FolderSingleScans);
      var.Append(Environment.NewLine);
      var.AppendFormat("    NumLocks={0:n0}, NumActiveTasks={1:n0}, NumQueuedTasks={2:n0}, NumQueuedForRetry={3:n0}", NumLocks, NumActiveTasks, NumQueuedTasks, NumQueuedForRetry);
      var.Append(Environment.NewLine);
      var.AppendFormat("    QueuedFolderScans={0:n0}, QueuedJrnlEvents={1:n0}, QueuedFolderItems={2:n0}", QueuedFolderScans, QueuedJrnlEvents, QueuedFolderItems);
      var.AppendFormat(", ClassSize={0:n0}", ClassSize);
      if (SharedHelper.TraceSerializedSizes)
      {
        var.AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize<JobStatistics>(this));
      }

      return (var.ToString());
    }

    /// <summary>
    /// A fixed estimate that ignores the current values: 6*8 + 20*4 = 128 bytes for every instance.
    /// </summary>
    public int ClassSize
    {
      get
      {
        int SizeBase = (sizeof(Int64) * 6)                                // Int64           BytesTransmitted;
        + (sizeof(int) * 20);                                             // int             FilesScanned;
        return (SizeBase);
      }
    }

    /// <summary>
    /// All counters start at 0.
    /// </summary>
    public JobStatistics()
    {

    }
  }

  /// <summary>
  /// A wider counter set that uses Int64 for item and queue counts and adds hub-side queue and
  /// activity counters.
  /// </summary>
  [DataContract()]
  // version of JobStatistics for ClientManager only
  public class JobStatisticsL
  {
    [DataMember(Order = 1)]
    public Int64 BytesTransmitted
    {
      get;
      set;
    }
    [DataMember(Order = 2)]
    public Int64 BytesCopied
    {
      get;
      set;
    }
    [DataMember(Order = 3)]
    public Int64 JournalItemsProcessed
    {
      get;
      set;
    }
    [DataMember(Order = 4)]
    public Int64 JournalItemsSkipped
    {
      get;
      set;
    }
    [DataMember(Order = 5)]
    public Int64 ItemsScanned
    {
      get;
      set;
    }
    [DataMember(Order = 6)]
    public Int64 ItemsAdded
    {
      get;
      set;
    }
    [DataMember(Order = 7)]
    public Int64 ItemsReplaced
    {
      get;
      set;
    }
    [DataMember(Order = 8)]
    public Int64 ItemsDeleted
    {
      get;
      set;
    }
    [DataMember(Order = 9)]
    public Int64 ItemsAltered
    {
      get;
      set;
    }
    [DataMember(Order = 10)]
    public Int64 QueuedCopies
    {
      get;
      set;
    }
    [DataMember(Order = 11)]
    public Int64 QueuedDeletes
    {
      get;
      set;
    }
    [DataMember(Order = 12)]
    public Int64 QueuedAlters
    {
      get;
      set;
    }
    [DataMember(Order = 13)]
    public Int64 QueuedDestBytes
    {
      get;
      set;
    }
    [DataMember(Order = 14)]
    public Int64 QueuedFolderScans
    {
      get;
      set;
    }
    [DataMember(Order = 15)]
    public Int64 QueuedFileStateScans
    {
      get;
      set;
    }
    [DataMember(Order = 16)]
    public Int64 FileStateCompares
    {
      get;
      set;
    }
    [DataMember(Order = 17)]
    public Int64 FoldersScanned
    {
      get;
      set;
    }
    [DataMember(Order = 18)]
    public int NumExceptions
    {
      get;
      set;
    }
    [DataMember(Order = 19)]
    public int NumWarnings
    {
      get;
      set;
    }
    [DataMember(Order = 20)]
    public int NumLocks
    {
      get;
      set;
    }
    [DataMember(Order = 21)]
    public int NumActiveActions
    {
      get;
      set;
    }
    [DataMember(Order = 22)]
    public int NumPendingActions
    {
      get;
      set;
    }
    [DataMember(Order = 23)]
    public int QueuedRetries
    {
      get;
      set;
    }
    [DataMember(Order = 24)]
    public int NumUnresolvedAlerts
    {
      get;
      set;
    }
    [DataMember(Order = 25)]
    public int NumResolvedAlerts
    {
      get;
      set;
    }
    [DataMember(Order = 26)]
    public int TotalUnresolvedAlerts
    {
      get;
      set;
    }
    [DataMember(Order = 27)]
    public Int64 NumFileStateFolderScans
    {
      get;
      set;
    }
    [DataMember(Order = 28)]
    public Int64 NumDelayedStateScans
    {
      get;
      set;
    }
    [DataMember(Order = 29)]
    public int NumActiveFolderScans
    {
      get;
      set;
    }
    [DataMember(Order = 30)]
    public int NumActiveFileStateScans
    {
      get;
      set;
    }
    [DataMember(Order = 31)]
    public Int64 DataBytesCopied
    {
      get;
      set;
    }
    [DataMember(Order = 32)]
    public Int64 DeltaLocalBytes
    {
      get;
      set;
    }
    [DataMember(Order = 33)]
    public Int64 ActiveBytesTransmitted
    {
      get;
      set;
    }
    [DataMember(Order = 34)]
    public Int64 ActiveBytesCopied
    {
      get;
      set;
    }
    /// <summary>
    /// The hub counters start at Order 35. The jump from 36 to 40 does not change their relative
    /// sequence.
    /// </summary>
    [DataMember(Order = 35)]
    public Int64 HubQueuedFolderScans
    {
      get;
      set;
    }
    [DataMember(Order = 36)]
    public Int64 HubQueuedFileStateScans
    {
      get;
      set;
    }
    [DataMember(Order = 40)]
    public int HubActiveFolderScans
    {
      get;
      set;
    }
    [DataMember(Order = 41)]
    public int HubActiveStateScans
    {
      get;
      set;
    }
    [DataMember(Order = 42)]
    public int HubActiveActions
    {
      get;
      set;
    }
    [DataMember(Order = 43)]
    public int HubActionsQueued
    {
      get;
      set;
    }
    [DataMember(Order = 44)]
    public Int64 HubDestBytesQueued
    {
      get;
      set;
    }

    /// <summary>
    /// Every member is an Int64 or an int, so the shallow copy is a complete, independent snapshot.
    /// </summary>
    public JobStatisticsL Clone()
    {
      return ((JobStatisticsL)base.MemberwiseClone());
    }

    /// <summary>
    /// Lays out the counters in groups, byte totals first and hub counters last. The ItemsAltered
    /// value appears under the label itemsAltered.
    /// </summary>
    public override string ToString()
    {
      System.Text.StringBuilder var = new System.Text.StringBuilder(1024);
      var.Append("JobStatisticsL ");
      var.AppendFormat("BytesTransmitted={0:n0}, BytesCopied={1:n0}, DataBytesCopied={2:n0}, DeltaLocalBytes={3:n0}", BytesTransmitted, BytesCopied, DataBytesCopied, DeltaLocalBytes);
      var.Append(Environment.NewLine);
      var.AppendFormat("    ActiveBytesTransmitted={0:n0}, ActiveBytesCopied={1:n0}", ActiveBytesTransmitted, ActiveBytesCopied);
      var.Append(Environment.NewLine);
      var.AppendFormat("    JournalItemsProcessed={0:n0}, JournalItemsSkipped={1:n0}", JournalItemsProcessed, JournalItemsSkipped);
      var.Append(Environment.NewLine);
      var.AppendFormat("    ItemsScanned={0:n0}, ItemsAdded={1:n0}, ItemsReplaced={2:n0}, ItemsDeleted={3:n0}, itemsAltered={4:n0}", ItemsScanned, ItemsAdded, ItemsReplaced, ItemsDeleted, ItemsAltered);
      var.Append(Environment.NewLine);
      var.AppendFormat("    NumExceptions={0:n0}, NumWarnings={1:n0}", NumExceptions, NumWarnings);
      var.AppendFormat(", FoldersScanned={0:n0}", FoldersScanned);
      var.AppendFormat(", NumFileStateFolderScans={0:n0}", NumFileStateFolderScans);
      var.Append(Environment.NewLine);
      var.AppendFormat("    NumUnresolvedAlerts={0:n0}, NumResolvedAlerts={1:n0}, TotalUnresolvedAlerts={2:n0}", NumUnresolvedAlerts, NumResolvedAlerts, TotalUnresolvedAlerts);
      var.Append(Environment.NewLine);
      var.AppendFormat("    QueuedCopies={0:n0}, QueuedDeletes={1:n0}, QueuedAlters={2:n0}", QueuedCopies, QueuedDeletes, QueuedAlters);
      var.AppendFormat(", QueuedDestBytes={0:n0}", QueuedDestBytes);
      var.Append(Environment.NewLine);
      var.AppendFormat("    QueuedFolderScans={0:n0}", QueuedFolderScans);
      var.AppendFormat(", NumActiveFolderScans={0:n0}", NumActiveFolderScans);
      var.AppendFormat(", QueuedFileStateScans={0:n0}", QueuedFileStateScans);
      var.AppendFormat(", NumActiveFileStateScans={0:n0}", NumActiveFileStateScans);
      var.Append(Environment.NewLine);
      var.AppendFormat("    QueuedRetries={0:n0}", QueuedRetries);
      var.AppendFormat(", NumDelayedStateScans={0:n0}", NumDelayedStateScans);
      var.Append(Environment.NewLine);
      var.AppendFormat("    FileStateCompares={0:n0}", FileStateCompares);
      var.AppendFormat(", NumLocks={0:n0}, NumActiveActions={1:n0}", NumLocks, NumActiveActions);
      var.AppendFormat(", NumPendingActions={0:n0}", NumPendingActions);
      var.AppendFormat(", HubActiveActions={0:n0}", HubActiveActions);
      var.Append(Environment.NewLine);
      var.AppendFormat("    HubActiveFolderScans={0:n0}", HubActiveFolderScans);
      var.AppendFormat(", HubActiveStateScans={0:n0}", HubActiveStateScans);
      var.AppendFormat(", HubQueuedFolderScans={0:n0}", HubQueuedFolderScans);
      var.AppendFormat(", HubQueuedFileStateScans={0:n0}", HubQueuedFileStateScans);
      var.Append(Environment.NewLine);
      var.AppendFormat("    HubActionsQueued={0:n0}", HubActionsQueued);
      var.AppendFormat(", HubDestBytesQueued={0:n0}", HubDestBytesQueued);
      var.AppendFormat(", ClassSize={0:n0}", ClassSize);
      if (SharedHelper.TraceSerializedSizes)
      {
        var.AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize<JobStatisticsL>(this));
      }

      return (var.ToString());
    }

    /// <summary>
    /// Returns the fixed figure 227 for every instance, whatever the counter values.
    /// </summary>
    public int ClassSize
    {
      get
      {
        int SizeBase = 65
        + 162;
        return (SizeBase);
      }
    }

    /// <summary>
    /// All counters start at 0.
    /// </summary>
    public JobStatisticsL()
    {

    }
  }
}
