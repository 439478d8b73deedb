/*
 * Carries the result of a file attribute query as a data contract: version, error code, Windows
 * attribute bits, option flags and the file's path. IOAttributes is not serialized; it reads and
 * writes the same Attributes value through a cast to System.IO.FileAttributes.
 */
using System;
using System.Runtime.Serialization;
using VelvaTec;
using ElvaVo;
using LandaRia;

namespace ZendaTec
{
    /// <summary>
    /// Returns File Attributes and Information
    /// </summary>
   [DataContract]
	public class MELRADEXAttributes
	{
		[Flags]
		public enum Attribute_Flags : int
		{
			None = 0,
			AttrFlag_GetNetwareAttr = 1,
			AttrFlag_UseNTFSCmprSetting = 2
		}

		/// <summary>
		/// The Flags bits under the names the agent tests.
		/// </summary>
		[Flags]
		public enum SetFlags : int
		{
			None = 0,
			/// <summary>
			/// Holds value 2, the same bit as AttrFlag_UseNTFSCmprSetting, so a Flags value cast to
			/// SetFlags keeps that bit under this name.
			/// </summary>
			IOAttributes = Attribute_Flags.AttrFlag_UseNTFSCmprSetting
		}

		[DataMember(Order = 1)]
		public short Version {get; set;}
		[DataMember(Order = 2)]
		public int ErrorCode {get; set;}
		[DataMember(Order = 3)]
		public WinAPIs.FileAttributes Attributes {get; set;}
		public System.IO.FileAttributes IOAttributes { get { return (System.IO.FileAttributes)Attributes; } set { Attributes = (WinAPIs.FileAttributes)value; } }

		[DataMember(Order = 5)]
		public Attribute_Flags Flags {get; set;}
		[DataMember(Order = 6)]
		public MELRADEXPathInfo FilePath {get; set;}
	}
}
