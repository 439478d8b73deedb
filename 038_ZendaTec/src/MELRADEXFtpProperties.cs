using System;
using System.Runtime.Serialization;
using System.Text;

namespace ZendaTec {

	// This is the control data supplied by a caller to move data. This is what tells this service what
	//  FTP server or (eventually transfer relay server to use).
	// However, much of this information will originate in local (to the DM) resources.
	[DataContract()]
	public class MELRADEXFtpProperties {
		private const string ModuleName = "MELRADEXFtp";
		public int FtpConnectionType {
			get {
				return m_FtpType;
			}
			set {
				m_FtpType = value;
			}
		}
		/// <summary>
		/// Only the SFTP value of ConnectionType counts here; None and FTP both read as not SFTP.
		/// </summary>
		public bool IsSftp => m_FtpType == 2;
		public string HostName {
			get {
				return m_HostName;
			}
			set {
				m_HostName = value;
			}
		}
		public int PortNumber {
			get {
				return m_FtpPort;
			}
			set {
				m_FtpPort = value;
			}
		}
		public string UserName {
			get {
				return m_UserName;
			}
			set {
				m_UserName = value;
			}
		}
		public string UserPassword {
			get {
				return m_UserPassword;
			}
			set {
				m_UserPassword = value;
			}
		}
		public bool UsePassive {
			get {
				return m_UsePassive;
			}
			set {
				m_UsePassive =value;
			}
		}
		public int FtpSecurityType {
			get {
				return m_FTPSecurityType;
			}
			set {
				m_FTPSecurityType = value;
			}
		}

		public bool UseClearChannelCmds {
			get {
				return m_UseClearChannelCmds;
			}
			set {
				m_UseClearChannelCmds = value;
			}
		}

		public long AllowedTlsCipherSuites {
			get {
				return m_AllowedTlsSuites;
			}
			set {
				m_AllowedTlsSuites = value;
			}
		}

		public int AllowedTlsProtocols {
			get {
				return m_AllowedTlsProtocols;
			}
			set {
				m_AllowedTlsProtocols = value;
			}
		}

		public int ProxyType {
			get {
				return m_ProxyType;
			}
			set {
				m_ProxyType = value;
			}
		}
		public string ProxyHostName {
			get {
				return m_ProxyHostName;
			}
			set {
				m_ProxyHostName = value;
			}
		}
		public int ProxyPortNumber {
			get {
				return m_ProxyPort;
			}
			set {
				m_ProxyPort = value;
			}
		}
		public string ProxyUserName {
			get {
				return m_ProxyUserName;
			}
			set {
				m_ProxyUserName = value;
			}
		}
		public string ProxyPassword {
			get {
				return m_ProxyPassword;
			}
			set {
				m_ProxyPassword = value;
			}
		}

		public string ProxyBypass {
			get {
				return m_ProxyBypass;
			}
			set {
				m_ProxyBypass = value;
			}
		}

		public bool CanSetModTime {
			get {
				return m_SupportsMFMT;
			}
			set {
				m_SupportsMFMT = value;
			}
		}
		public bool UseTempFolder {
			get {
				return m_UseTempFolder;
			}
			set {
				m_UseTempFolder = value;
			}
		}
		public bool IgnoreCertificateErrors {
			get {
				return m_IgnoreCertErrors;
			}
			set {
				m_IgnoreCertErrors = value;
			}
		}

		public bool FtpPathIsAbsolute {
			get {
				return m_FtpPathIsAbsolute;
			}
			set {
				m_FtpPathIsAbsolute = value;
			}
		}
		public int Flags {
			get {
				return m_Flags;
			}
			set {
				m_Flags = value;
			}
		}

		/// <summary>
		/// These two read single bits of Flags, so setting Flags replaces them along with every
		/// other bit.
		/// </summary>
		public bool IsFileCatalystServer => ((m_Flags & (int)MELRADEXFtpProperties_Flags.IsFileCatalystServer) != 0);
		public bool ForceUDP => ((m_Flags & (int)MELRADEXFtpProperties_Flags.ForceUDP) != 0);

		// Target transfer rate in kb/sec. 0 - no limit
		public int TargetTransferRate {
			get {
				return m_TargetTransferRate;
			}
			set {
				// The guard changes nothing in behaviour; assigning an equal value would leave the
				// field the same.
				if (value != m_TargetTransferRate) {
					m_TargetTransferRate = value;
				}
			}
		}
		/// <summary>
		/// Bit values for Flags; each member is a separate power of two so they can be combined
		/// with bitwise OR.
		/// </summary>
		[Flags()]
		public enum MELRADEXFtpProperties_Flags {
			None = 0x00,
			IgnoreCertificateErrors = 0x01,
			FtpAllowAllCipherSuites = 0x02,
			FtpAllowSecureCihperSuitsOnly = 0x04,
			IsFileCatalystServer = 0x08,
			ForceUDP = 0x10,
			UseCongestionControl = 0x20,
			PacketLoss = 0x40
		}

		/// <summary>
		/// IsRequired members must be present when deserializing, so a sender that omits one makes
		/// the message fail rather than fall back to these initial values.
		/// </summary>
		[DataMember(Order = 1, IsRequired = true)]
		private int m_FtpType = (int)ConnectionType.FTP;
		[DataMember(Order = 2)]
		private string m_HostName = "";
		[DataMember(Order = 3, IsRequired = true)]
		private int m_FtpPort = 21;
		[DataMember(Order = 4)]
		private string m_UserName = "";
		[DataMember(Order = 5)]
		private string m_UserPassword = "";
		[DataMember(Order = 6, IsRequired = true)]
		private bool m_UsePassive = true;
		[DataMember(Order = 7, IsRequired = true)]
		private int m_FTPSecurityType;
		[DataMember(Order = 8, IsRequired = true)]
		private bool m_UseClearChannelCmds;
		[DataMember(Order = 9, IsRequired = true)]
		private long m_AllowedTlsSuites = 873483661670875136;
		[DataMember(Order = 10, IsRequired = true)]
		private int m_AllowedTlsProtocols = 14;
		// Proxy is the server that the connection will go through ... hide the actual FTP server name
		//  But, proxy type is still client based; ie. what protocol will the client use to connect to the proxy server.
		[DataMember(Order = 11, IsRequired = true)]
		private int m_ProxyType;
		[DataMember(Order = 12)]
		private string m_ProxyHostName = "";
		[DataMember(Order = 13)]
		private int m_ProxyPort;
		[DataMember(Order = 14)]
		private string m_ProxyUserName = "";
		[DataMember(Order = 15)]
		private string m_ProxyPassword = "";
		[DataMember(Order = 16)]
		private string m_ProxyBypass = "";
		[DataMember(Order = 17, IsRequired = true)]
		private bool m_SupportsMFMT = true;
		[DataMember(Order = 18)]
		private bool m_UseTempFolder = false;
		[DataMember(Order = 19)]
		private bool m_IgnoreCertErrors = false;
		[DataMember(Order = 20)]
		private bool m_FtpPathIsAbsolute;
		/// <summary>
		/// Raw bit set from MELRADEXFtpProperties_Flags; several members also exist as separate
		/// bool fields, and the two are not kept in step.
		/// </summary>
		[DataMember(Order = 21)]
		private int m_Flags;
		[DataMember(Order = 22)]
		private int m_TargetTransferRate;
		/// <summary>
		/// Buffer size estimate: 512 plus 14 plus the UTF-8 byte count of the seven strings, e.g.
		/// 526 when all are empty and 536 with a ten-character ASCII host name only.
		/// </summary>
		public int ClassSize {
			get {
				// This is the actual size with room for the serialize object overhead
				// when you do make changes to this class, run with trace serialized size on and
				// confirm the actual size!
				int BaseSize = 512;
				System.Text.UTF8Encoding UTF8 = new System.Text.UTF8Encoding();
				// GetByteCount includes '\0', but serializer only uses what is necessary.
				//  This 14 is a bare minimum the serialzier requires
				return checked(BaseSize + 14 + UTF8.GetByteCount(HostName + UserName + UserPassword + ProxyHostName + ProxyUserName + ProxyPassword + ProxyBypass));
			}
		}
		public override string ToString() {
			return ToString(0);
		}
		/// <summary>
		/// Each line after the first gets the caller's indent plus four spaces; a zero or negative
		/// indent means none.
		/// </summary>
		public string ToString(int Indent) {
			string s;
			if (Indent > 0) {
				s = new String(' ', Indent);
			} else {
				s = "";
			}
			System.Text.StringBuilder sb = new System.Text.StringBuilder(1024);
			sb.Append(s + "MELRADEXFtpProperties " );
			sb.Append("HostName=");
			sb.Append(HostName);
			sb.Append(", PortNumber=");
			sb.Append(PortNumber);
			sb.Append(", IsSftp=");
			sb.Append(IsSftp);
			sb.AppendFormat(", IsFileCatalystServer={0}", IsFileCatalystServer);
			sb.AppendFormat(", FtpPathIsAbsolute={0}", FtpPathIsAbsolute);
			sb.Append(Environment.NewLine);
			sb.Append(s + "    ");
			sb.Append("UseClearChannelCmds=");
			sb.Append(UseClearChannelCmds);
			sb.Append(", UsePassive=");
			sb.Append(UsePassive);
			sb.Append(", UserName=");
			sb.Append(UserName);
			sb.Append(", UserPassword present=");
			// Only whether a password is set is written, never its text, so the result can go into
			// logs.
			sb.Append(!String.IsNullOrEmpty(UserPassword));
			sb.AppendFormat(", Flags={0}", m_Flags);
			sb.Append(Environment.NewLine);
			sb.Append(s + "    ");
			sb.Append("ProxyHostName=");
			sb.Append(ProxyHostName);
			sb.Append(", ProxyPortNumber=");
			sb.Append(ProxyPortNumber);
			sb.Append(", ProxyType=");
			sb.Append(ProxyType);
			sb.Append(", ProxyBypass=");
			sb.Append(ProxyBypass);
			sb.Append(", ProxyUserName=");
			sb.Append(ProxyUserName);
			sb.Append(", ProxyPassword present=");
			sb.Append(!String.IsNullOrEmpty(ProxyPassword));
			sb.Append(Environment.NewLine);
			sb.Append(s + "    ");
			sb.AppendFormat("AllowedTlsCipherSuites={0}", (ElvaVo.MELRADEXEnums.TlsCipherSuite)AllowedTlsCipherSuites);
			sb.AppendFormat(", AllowedTlsProtocols={0}", (ElvaVo.MELRADEXEnums.TlsVersion)AllowedTlsProtocols);
			sb.AppendFormat(", FtpConnectionType={0}", (ConnectionType)FtpConnectionType);
			sb.AppendFormat(", FtpSecurityType={0}", (ElvaVo.MELRADEXEnums.SslMode)FtpSecurityType);
			sb.Append(Environment.NewLine);
			sb.Append(s + "    ");
			sb.Append("CanSetModTime=");
			sb.Append(CanSetModTime);
			sb.Append(", UseTempFolder=");
			sb.Append(m_UseTempFolder);
			sb.AppendFormat(", IgnoreCertificateErrors={0}", IgnoreCertificateErrors);
			sb.AppendFormat(", ClassSize={0:n0}", this.ClassSize);
			if (SharedHelper.TraceSerializedSizes) {
				// Serializes the whole object each time, so it is done only while size tracing is
				// on.
				sb.AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize<MELRADEXFtpProperties>(this));
			}
			return sb.ToString();
		}
		public MELRADEXFtpProperties Clone() {
			// Shallow copy: all members are value types or immutable strings, so the copy shares
			// nothing that can change.
			return (MELRADEXFtpProperties)this.MemberwiseClone();
		}

		public enum ConnectionType {
			None = 0,
			FTP = 1,
			SFTP = 2,
			ctFTP = FTP,
			ctSFTP = SFTP
		}

		/// <summary>
		/// Data channel security as FtpSecurityType holds it (the values of MELRADEXEnums.SslMode).
		/// </summary>
		public enum DataSecurity {
			dsDataUnsecure = ElvaVo.MELRADEXEnums.SslMode.None,
			dsDataSecImplicit = ElvaVo.MELRADEXEnums.SslMode.Implicit,
			dsDataSecExplicit = ElvaVo.MELRADEXEnums.SslMode.Explicit
		}

		/// <summary>
		/// The TLS cipher suites a profile allows: all of them, or the secure ones only.
		/// </summary>
		public enum TlsCipherSuite {
			tcSecureSuitesOnly = 1,
			tcAllSuites = int.MaxValue
		}
	}
}
