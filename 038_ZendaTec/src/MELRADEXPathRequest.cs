/*
 * Carries a path request as a WCF data contract whose members serialize in their Order values;
 * Clone copies it along with its nested FilePathInfo, and ToString renders the fields for tracing.
 */
using System;
using System.Runtime.Serialization;

using VelvaTec;

namespace ZendaTec {
	[DataContract()]
	public class MELRADEXPathRequest {
		[DataMember(Order = 1)]
		public Int32 ErrorCode { get; set; }
		[DataMember(Order = 2)]
		public Int32 NetType { get; set; }
		[DataMember(Order = 3)]
		public string ServerName { get; set; }
		[DataMember(Order = 4)]
		public MELRADEX_PathParts_Flags Flags { get; set; }
		[DataMember(Order = 5)]
		public Int32 RootPathLength { get; set; }
		[DataMember(Order = 6)]
		public string FilePath { get; set; }
		[DataMember(Order = 7)]
		public MELRADEXPathInfo FilePathInfo { get; set; }
		public MELRADEXPathRequest Clone() {
			MELRADEXPathRequest NewVal = null;
			NewVal = (MELRADEXPathRequest)this.MemberwiseClone();
			// MemberwiseClone shares the FilePathInfo reference, so it is replaced by its own
			// Clone to keep the copy independent; a null one stays null.
			if (FilePathInfo != null) {
				NewVal.FilePathInfo = FilePathInfo.Clone();
			}
			return NewVal;
		}
		[Flags()]
		public enum MELRADEX_PathParts_Flags {
			None = 0,
			MELRADEX_PathParts_Flag_SetServer = 1,   /* set server */
			MELRADEX_PathParts_Flag_Expand = 2,      /* expand env vars */
			MELRADEX_PathParts_Flag_MakeUNC = 4      /* Make the path a UNC one */
		}
		public override string ToString() {
			string S1 = null;
			// Flags is argument 5 but is placed after the newline (argument 6), so the text spans
			// two lines, or three with FilePathInfo.
			S1 = string.Format( "MELRADEXPathRequest: ErrorCode={0}, NetType={1}, ServerName={2}, RootPathLength={3}, FilePath={4}{6}    Flags={5}",this.ErrorCode,this.NetType.ToString(),this.ServerName,this.RootPathLength,this.FilePath,this.Flags.ToString(),Environment.NewLine);
			if (FilePathInfo != null) {
				S1 += Environment.NewLine;
				S1 = S1 + "    FilePathInfo="+ FilePathInfo.ToString();
			}
			return S1;
		}
	}
}
