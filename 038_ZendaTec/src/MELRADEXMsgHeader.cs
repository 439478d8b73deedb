/*
 * Typed values travel as WCF message headers under one fixed namespace: GetCurrent reads the
 * incoming headers of the given or current operation context through ValueFromHeaders, and
 * SetCurrent writes the outgoing ones.
 */
using System.ServiceModel;
using System.ServiceModel.Channels;

namespace ZendaTec {
	// C# equivalent of MELRADEXMsgHeader in headers.h
	public class MELRADEXMsgHeader<T> {
		private static string HeaderNamespace = "MELRADEX";

		public static T GetCurrent(string HeaderName, OperationContext Context = null) {
			if (Context == null) {
				Context = OperationContext.Current;
			}
			if (Context == null) {
				return default(T);
			}
			return ValueFromHeaders(Context.IncomingMessageHeaders, HeaderName);
		}
		public static void SetCurrent(string HeaderName, T value, OperationContext Context = null) {
			if (Context == null) {
				Context = OperationContext.Current;
			}
			// Just in case?  There shouldn't be any
			Context.OutgoingMessageHeaders.RemoveAll(HeaderName, HeaderNamespace);

			// Same-named headers were just removed, so each call leaves a single header holding
			// the latest value.
			MessageHeader<T> NewHeader = new MessageHeader<T>(value);
			Context.OutgoingMessageHeaders.Add(NewHeader.GetUntypedHeader(HeaderName, HeaderNamespace));
		}
		public static T ValueFromHeaders(MessageHeaders Headers, string HeaderName) {
			int HeaderIndex = Headers.FindHeader(HeaderName, HeaderNamespace);
			// A negative index means no header matched, so a missing header gives default(T), such
			// as null or 0.
			if (HeaderIndex >= 0) {
				return Headers.GetHeader<T>(HeaderIndex);
			} else {
				return default(T);
			}
		}
	}
}
